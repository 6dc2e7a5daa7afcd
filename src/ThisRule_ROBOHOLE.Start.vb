Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "START"

    ''' <summary>
    ''' Creates the toolbar and the picker of one ROBO HOLE session and connects their events;
    ''' Main starts the session.
    ''' </summary>
    Public Sub New(app As Inventor.Application, button As MyButton)
        ThisApplication = app
        myButton = button
        _sessionHoles = New List(Of SessionHole)()
        _sessionHolesSideB = New List(Of SessionHole)()
        ' The three caches compare keys with StringComparer.OrdinalIgnoreCase, so keys that differ
        ' only in letter case share one entry.
        _joinCatalogProbeCache = New Dictionary(Of String, RoboJoinCatalogProbeCacheEntry)(StringComparer.OrdinalIgnoreCase)
        _joinResolvedFamilyRuntimeCache = New Dictionary(Of String, RoboJoinResolvedFamilyCacheEntry)(StringComparer.OrdinalIgnoreCase)
        _joinPurchasedFileRuntimeCache = New Dictionary(Of String, RoboJoinPurchasedFileCacheEntry)(StringComparer.OrdinalIgnoreCase)
        _manualInsertUserMessages = New List(Of String)()

        miniToolBar = New Toolbar_ROBOHOLE(app)
        AddHandler miniToolBar.ToolbarChanged, AddressOf OnToolbarChanged
        AddHandler miniToolBar.RequestClose, AddressOf OnToolbarRequestClose
        ' The toolbar gets a delegate rather than a list, so it can ask for the manual insert
        ' catalog lengths whenever it needs them.
        miniToolBar.SetManualInsertLengthSource(AddressOf GetManualInsertCatalogLengths)

        ' OnToolbarRequestClose removes every handler attached here, one by one, so any handler
        ' added here needs a matching RemoveHandler there.
        _picker = New RoboPicker(app)
        AddHandler _picker.TargetFacePicked, AddressOf OnPickerTargetFacePicked
        AddHandler _picker.PickCancelled, AddressOf OnPickerTargetFaceCancelled
        AddHandler _picker.MeasureHotkeyPressed, AddressOf OnPickerMeasureHotkeyPressed
        AddHandler _picker.StatusChanged, AddressOf OnPickerStatusChanged
        AddHandler _picker.SourceFacePicked, AddressOf OnPickerSourceFacePicked
        AddHandler _picker.SourceFacePickingFinished, AddressOf OnPickerSourceFacePickingFinished
        AddHandler _picker.EdgePicked, AddressOf OnPickerEdgePicked
        AddHandler _picker.EdgePickCancelled, AddressOf OnPickerEdgePickCancelled
        AddHandler _picker.VertexPicked, AddressOf OnPickerVertexPicked
        AddHandler _picker.VertexPickCancelled, AddressOf OnPickerVertexPickCancelled
        AddHandler _picker.SketchPointPicked, AddressOf OnPickerSketchPointPicked
        AddHandler _picker.SketchCirclePicked, AddressOf OnPickerSketchCirclePicked
        AddHandler _picker.SketchEntityPickCancelled, AddressOf OnPickerSketchEntityPickCancelled
        AddHandler _picker.SketchPointBatchPicked, AddressOf OnPickerSketchPointBatchPicked
        AddHandler _picker.SketchPointBatchFinished, AddressOf OnPickerSketchPointBatchFinished
        AddHandler _picker.ProjectionInsertFirstFacePicked, AddressOf OnPickerProjectionInsertFirstFacePicked
        AddHandler _picker.ProjectionInsertFirstPickFinished, AddressOf OnPickerProjectionInsertFirstPickFinished
    End Sub

    ''' <summary>
    ''' Starts the session in the active assembly and waits for the first target face; returns
    ''' while the toolbar stays open. Without an assembly the toolbar closes again.
    ''' </summary>
    Public Sub Main()
        ' TryCast gives Nothing for any active document that is not an assembly, including when no
        ' document is open.
        asmDoc = TryCast(ThisApplication.ActiveDocument, AssemblyDocument)
        If asmDoc Is Nothing Then
            MsgBox("ROBO HOLE działa w złożeniu (IAM). Otwórz złożenie i uruchom narzędzie ponownie.", MsgBoxStyle.Exclamation, "ROBO HOLE")
            ' This goes through the normal close path, so the handlers attached in New are
            ' detached and the ribbon button is shown as not pressed.
            OnToolbarRequestClose(Me, EventArgs.Empty)
            Exit Sub
        End If
        ' This must be set before BeginPickTargetFace, which exits at once while continueLoop is
        ' False.
        continueLoop = True
        _joinToolSessionActive = (miniToolBar.ActiveMode = RoboHoleMode.JoinMode)
        miniToolBar.IsInputLocked = False
        BeginPickTargetFace()
    End Sub

    ''' <summary>
    ''' A changed setting ends the pick and the half-collected join state of the old settings and
    ''' starts picking again for the new ones.
    ''' </summary>
    Private Sub OnToolbarChanged(sender As Object, e As EventArgs)
        ' Changes are ignored during shutdown, while an operation runs, and after StopLoop has
        ' cleared continueLoop.
        If _isShuttingDown OrElse _isRunningOperation OrElse Not continueLoop Then Exit Sub
        _joinToolSessionActive = (miniToolBar.ActiveMode = RoboHoleMode.JoinMode)
        ' Passing True also stops an active pick, and drops any pending deferred face, so a pick
        ' made under the old settings never runs.
        ClearJoinModeTransientRuntimeState(True)
        ' This is wrapped in its own Try so that a failure here still lets picking restart below.
        Try : ClearProjectionInsertPrzelotFirstPickRuntime(True) : Catch : End Try
        ' The pick is stopped explicitly, because BeginPickTargetFace returns without doing
        ' anything while the picker is still active.
        StopPickTargetFace()
        miniToolBar.IsInputLocked = False
        BeginPickTargetFace()
    End Sub

#End Region

End Class
