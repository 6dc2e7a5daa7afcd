Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "JOIN_LOG"

    ' The log and text helpers live in Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics, which only
    ' ThisRule_ROBOHOLE.vb imports; these give every piece of the class the same names.
    Private Shared Sub JoinLog(text As String)
        Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.JoinLog(text)
    End Sub

    Private Shared Sub JoinLogSep(Optional title As String = Nothing)
        Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.JoinLogSep(title)
    End Sub

    Private Shared Sub ManualInsertLog(text As String)
        Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.ManualInsertLog(text)
    End Sub

    Private Shared Sub ManualInsertLogSep(Optional title As String = Nothing)
        Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.ManualInsertLogSep(title)
    End Sub

    Private Shared Function JoinPoint3dText(p As Point) As String
        Return Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.JoinPoint3dText(p)
    End Function

    Private Shared Function JoinPoint2dText(p As Point2d) As String
        Return Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.JoinPoint2dText(p)
    End Function

    Private Shared Function JoinFaceText(f As Face) As String
        Return Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.JoinFaceText(f)
    End Function

    Private Shared Function JoinEdgeText(e As Edge) As String
        Return Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.JoinEdgeText(e)
    End Function

    Private Shared Function DescribeFaceProxySurface(f As Face) As String
        Return Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics.DescribeFaceProxySurface(f)
    End Function

#End Region

#Region "JOIN_SESSION_STORE"

    ''' <summary>
    ''' Join contexts opened by BeginJoinExecutionContext, innermost last. Each entry keeps the
    ''' context that was current before it, so EndJoinExecutionContext puts that one back.
    ''' </summary>
    Private ReadOnly _joinExecutionContextStack As New Stack(Of RoboJoinRuntimeContextSnapshot)()

    ''' <summary>
    ''' The live list of captured holes of one side (SideB, or SideA for any other value).
    ''' Callers may change it in place.
    ''' </summary>
    Private Function GetJoinSessionStore(side As RoboJoinLogicalSide) As List(Of SessionHole)
        If side = RoboJoinLogicalSide.SideB Then Return _sessionHolesSideB
        Return _sessionHoles
    End Function

    ''' <summary>
    ''' Stores a hole in the list of its own LogicalSide. Nothing is ignored.
    ''' </summary>
    Private Sub AddSessionHole(sh As SessionHole)
        If sh Is Nothing Then Exit Sub
        GetJoinSessionStore(sh.LogicalSide).Add(sh)
    End Sub

    Private Sub ClearJoinSessionHoles()
        _sessionHoles.Clear()
        _sessionHolesSideB.Clear()
    End Sub

    Private Sub ClearJoinRawSessionBySide(side As RoboJoinLogicalSide)
        GetJoinSessionStore(side).Clear()
    End Sub

    ''' <summary>
    ''' A new list with the side's holes as they are now; later changes to the store do not reach
    ''' it.
    ''' </summary>
    Private Function GetJoinSessionHolesSnapshotBySide(side As RoboJoinLogicalSide) As List(Of SessionHole)
        Return GetJoinSessionStore(side).Where(Function(x) x IsNot Nothing).ToList()
    End Function

    Private ReadOnly Property JoinSessionHoleCount As Integer
        Get
            Return _sessionHoles.Count
        End Get
    End Property

    Private ReadOnly Property JoinSessionHoleCountSideB As Integer
        Get
            Return _sessionHolesSideB.Count
        End Get
    End Property

    ''' <summary>
    ''' A copy with every property of the hole; the objects it refers to (axis, faces, feature)
    ''' are shared.
    ''' </summary>
    Private Function CloneJoinSessionHole(sh As SessionHole) As SessionHole
        If sh Is Nothing Then Return Nothing
        Dim copy As New SessionHole()
        For Each p In GetType(SessionHole).GetProperties()
            If p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then p.SetValue(copy, p.GetValue(sh))
        Next
        Return copy
    End Function

    Private Function CloneJoinSessionList(list As IEnumerable(Of SessionHole)) As List(Of SessionHole)
        Dim result As New List(Of SessionHole)()
        If list Is Nothing Then Return result
        For Each sh In list
            Dim copy = CloneJoinSessionHole(sh)
            If copy IsNot Nothing Then result.Add(copy)
        Next
        Return result
    End Function

    Private Function GenerateJoinSessionHoleId() As String
        Return "SH_" & Guid.NewGuid().ToString("N")
    End Function

#End Region

#Region "JOIN_EXECUTION_CONTEXT"

    Private ReadOnly Property JoinCurrentTargetOccurrence As ComponentOccurrence
        Get
            Return _joinCurrentTargetOccurrence
        End Get
    End Property

    Private ReadOnly Property JoinCurrentTargetFace As FaceProxy
        Get
            Return _joinCurrentTargetFace
        End Get
    End Property

    Private ReadOnly Property JoinCurrentTargetFaceSeed As RoboStablePlanarFaceSeed
        Get
            Return _joinCurrentTargetFaceSeed
        End Get
    End Property

    Private ReadOnly Property JoinCurrentHeadSide As RoboJoinHeadSide
        Get
            Return _joinCurrentHeadSide
        End Get
    End Property

    Private ReadOnly Property JoinCurrentLogicalSide As RoboJoinLogicalSide
        Get
            Return _joinCurrentLogicalSide
        End Get
    End Property

    Private ReadOnly Property JoinCurrentConnectionKind As RoboJoinConnectionKind
        Get
            Return _joinCurrentConnectionKind
        End Get
    End Property

    ''' <summary>
    ''' Holes made now are captured into the join session: a join tool session or a
    ''' projection-insert capture is running and capture is not suppressed.
    ''' </summary>
    Private Function IsJoinCaptureModeActive() As Boolean
        Return (_joinToolSessionActive OrElse _projectionInsertJoinCaptureActive) AndAlso Not _suppressJoinCapture
    End Function

    ''' <summary>
    ''' A join context is current: one opened by BeginJoinExecutionContext, or the side a
    ''' recapture after an apply sets for itself (its target occurrence).
    ''' </summary>
    Private Function HasJoinExecutionContext() As Boolean
        Return _joinExecutionContextStack.Count > 0 OrElse _joinCurrentTargetOccurrence IsNot Nothing
    End Function

    Private Function CaptureJoinRuntimeContextSnapshot() As RoboJoinRuntimeContextSnapshot
        Return New RoboJoinRuntimeContextSnapshot() With {
            .TargetOccurrence = _joinCurrentTargetOccurrence,
            .TargetFace = _joinCurrentTargetFace,
            .HeadSide = _joinCurrentHeadSide,
            .LogicalSide = _joinCurrentLogicalSide,
            .ConnectionKind = _joinCurrentConnectionKind,
            .PrimaryFitName = _joinCurrentPrimaryFitName,
            .CounterboreFitName = _joinCurrentCounterboreFitName}
    End Function

    Private Sub RestoreJoinRuntimeContextSnapshot(snap As RoboJoinRuntimeContextSnapshot)
        If snap Is Nothing Then Exit Sub
        _joinCurrentTargetOccurrence = snap.TargetOccurrence
        _joinCurrentTargetFace = snap.TargetFace
        _joinCurrentHeadSide = snap.HeadSide
        _joinCurrentLogicalSide = snap.LogicalSide
        _joinCurrentConnectionKind = snap.ConnectionKind
        _joinCurrentPrimaryFitName = snap.PrimaryFitName
        _joinCurrentCounterboreFitName = snap.CounterboreFitName
    End Sub

    ''' <summary>
    ''' Makes the request's target, connection and fits the current join context for the given
    ''' side. A request of Nothing still opens a context, with only the side set.
    ''' </summary>
    Private Sub BeginJoinExecutionContext(req As RoboHoleOperationRequest, side As RoboJoinLogicalSide)
        _joinExecutionContextStack.Push(CaptureJoinRuntimeContextSnapshot())
        _joinCurrentLogicalSide = side
        If req Is Nothing Then
            JoinLog("BeginJoinExecutionContext | req = Nothing | side=" & side.ToString())
            Exit Sub
        End If
        _joinCurrentTargetOccurrence = req.TargetOccurrence
        _joinCurrentTargetFace = req.TargetFace
        _joinCurrentTargetFaceSeed = req.TargetFaceSeed
        _joinCurrentConnectionKind = req.ConnectionKind
        _joinCurrentPrimaryFitName = If(req.PrimaryFitName, "").Trim().ToUpperInvariant()
        _joinCurrentCounterboreFitName = If(req.CounterboreFitName, "").Trim().ToUpperInvariant()
        _joinCurrentUseRegulation = req.UseRegulation
        JoinLog("BeginJoinExecutionContext | side=" & side.ToString() & " | kind=" & req.ConnectionKind.ToString() &
                " | depth=" & _joinExecutionContextStack.Count.ToString())
    End Sub

    ''' <summary>
    ''' Closes the innermost context and restores the one before it; with none open it does
    ''' nothing.
    ''' </summary>
    Private Sub EndJoinExecutionContext()
        If _joinExecutionContextStack.Count = 0 Then Exit Sub
        RestoreJoinRuntimeContextSnapshot(_joinExecutionContextStack.Pop())
        JoinLog("EndJoinExecutionContext | depth=" & _joinExecutionContextStack.Count.ToString())
    End Sub

#End Region

End Class
