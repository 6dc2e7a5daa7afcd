Imports Xunit.Abstractions

' The tests share My.Settings (one user config file), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCollectionOrderer("EVTAVO.Tests.RunsLast", "EVTAVO.Tests")>

''' <summary>
''' Under Mono, CreateObject("Excel.Application") (ROBO SAVE's BOM lookup) finds its class by loading
''' every type of the calling assembly. The WPF windows fail to load there, and from then on so does
''' every class that holds one in a field (MyButton, and the jobs that hold MyButton). The collection
''' that reaches CreateObject therefore runs after all the others; a collection whose jobs hold MyButton
''' and reach CreateObject too runs just before it, so that its classes are loaded first.
''' </summary>
Public Class RunsLast
    Implements ITestCollectionOrderer

    Public Const Name As String = "Runs last: CreateObject loads every type"
    Public Const BeforeLast As String = "Runs before the last: holds MyButton, reaches CreateObject"

    Public Function OrderTestCollections(testCollections As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return testCollections.OrderBy(Function(c) If(c.DisplayName = Name, 2, If(c.DisplayName = BeforeLast, 1, 0))).ToList()
    End Function
End Class
