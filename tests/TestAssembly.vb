' The tests share My.Settings (one user config file), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
