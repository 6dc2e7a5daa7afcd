Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "JOIN_CONTEXT_HELPERS"

    ''' <summary>
    ''' The request's connection kind, else the toolbar's.
    ''' </summary>
    Private Function ResolveJoinConnectionKindFromContext(ctx As RoboHoleExecutionContext) As RoboJoinConnectionKind
        ' The request's kind wins only when it is set to something other than Unknown. Otherwise
        ' the toolbar's selection is used, and Unknown is returned when there is no toolbar
        ' either.
        If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing AndAlso ctx.Req.ConnectionKind <> RoboJoinConnectionKind.Unknown Then
            Return ctx.Req.ConnectionKind
        End If
        If miniToolBar IsNot Nothing Then Return miniToolBar.SelectedConnectionKind
        Return RoboJoinConnectionKind.Unknown
    End Function

    ''' <summary>
    ''' Gives the context's side when it has one. A Nothing context or an Unknown side falls back to
    ''' SideA, so the session lookup below then reads side A's stored holes.
    ''' </summary>
    Private Function ResolveActiveJoinSourceSide(ctx As RoboHoleExecutionContext) As RoboJoinLogicalSide
        If ctx IsNot Nothing AndAlso ctx.ActiveJoinSourceSide <> RoboJoinLogicalSide.Unknown Then Return ctx.ActiveJoinSourceSide
        Return RoboJoinLogicalSide.SideA
    End Function

    ''' <summary>
    ''' The session the current step works from: the context's active source session, its join
    ''' session, else the stored holes of the active side.
    ''' </summary>
    Private Function ResolveActiveJoinSourceSession(ctx As RoboHoleExecutionContext) As List(Of SessionHole)
        If ctx IsNot Nothing Then
            ' Empty lists are skipped just like Nothing ones. An empty active session therefore
            ' falls through to the join session, and then to the stored snapshot.
            If ctx.ActiveJoinSourceSession IsNot Nothing AndAlso ctx.ActiveJoinSourceSession.Count > 0 Then Return ctx.ActiveJoinSourceSession
            If ctx.JoinSession IsNot Nothing AndAlso ctx.JoinSession.Count > 0 Then Return ctx.JoinSession
        End If
        ' ctx may still be Nothing here. ResolveActiveJoinSourceSide handles that by answering
        ' SideA.
        Return GetJoinSessionHolesSnapshotBySide(ResolveActiveJoinSourceSide(ctx))
    End Function

    ''' <summary>
    ''' Every hole must be complete (SessionHole.IsValid); an empty session fails too.
    ''' </summary>
    Private Function ValidateJoinSessionForExecution(session As List(Of SessionHole), showMessage As Boolean) As Boolean
        Dim problem As String = ""
        If session Is Nothing OrElse session.Count = 0 Then
            problem = "brak otworów w sesji połączenia."
        Else
            ' Nothing entries count as invalid. For 5 holes of which 2 are Nothing or incomplete,
            ' the message reports 2 of 5.
            Dim invalid = session.Where(Function(h) h Is Nothing OrElse Not h.IsValid()).ToList()
            If invalid.Count > 0 Then problem = "niekompletne otwory w sesji: " & invalid.Count.ToString() & " z " & session.Count.ToString() & "."
        End If
        ' An empty problem text means the session passed. A failure is always logged, but the
        ' message box appears only when showMessage is True.
        If problem = "" Then Return True
        JoinLog("ValidateJoinSessionForExecution | " & problem)
        If showMessage Then MsgBox("JOIN MODE: " & problem, MsgBoxStyle.Exclamation, "JOIN MODE")
        Return False
    End Function

    ''' <summary>
    ''' Forgets the side-A resolution cached by an earlier fitted-thread run. The head side is an
    ''' enum, so it is reset to StartSide instead of Nothing.
    ''' </summary>
    Private Sub ClearJoinGwintFitRuntimeResolutionState()
        _joinGwintFitLastPreResolution = Nothing
        _joinGwintFitSideAFeatureNames = Nothing
        _joinGwintFitSideATargetOccurrence = Nothing
        _joinGwintFitSideATargetFace = Nothing
        _joinGwintFitSideAHeadSide = RoboJoinHeadSide.StartSide
    End Sub

    ''' <summary>
    ''' The two resolved-pair collections are emptied in place rather than replaced, so they must
    ''' already exist when this runs.
    ''' </summary>
    Private Sub ClearJoinPrzelotFitRuntimeResolutionState()
        _joinPrzelotFitLastRequirements = Nothing
        _joinPrzelotFitResolvedPairs = Nothing
        _joinPrzelotResolvedMainPairs.Clear()
        _joinPrzelotResolvedDowelPairs.Clear()
    End Sub

#End Region

#Region "JOIN_SESSION_TEXT"

    Private Function BuildJoinSessionSummary(session As List(Of SessionHole)) As String
        If session Is Nothing Then Return "holes=0"
        ' The per-kind counter skips Nothing entries, while "holes=" uses the full Count. With 4
        ' entries, one Nothing, 2 Thread and 1 Dowel, the result is "holes=4 | thread=2 |
        ' clearance=0 | dowel=1".
        Dim count = Function(kind As RoboJoinHoleKind) session.Where(Function(h) h IsNot Nothing AndAlso h.HoleKind = kind).Count().ToString()
        Return "holes=" & session.Count.ToString() & " | thread=" & count(RoboJoinHoleKind.Thread) &
               " | clearance=" & count(RoboJoinHoleKind.Clearance) & " | dowel=" & count(RoboJoinHoleKind.Dowel)
    End Function

    Private Function BuildJoinSessionDebugDump(session As List(Of SessionHole), label As String) As String
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("JOIN SESSION | " & label & " | " & BuildJoinSessionSummary(session))
        ' The header line is still written for a Nothing session, so the dump is never empty.
        If session Is Nothing Then Return sb.ToString()
        Dim i = 0
        For Each h In session
            ' The index is 1-based and is incremented before the Nothing check, so each number
            ' matches the entry's position in the list.
            i += 1
            If h Is Nothing Then
                sb.AppendLine("  [" & i.ToString() & "] Nothing")
                Continue For
            End If
            ' The diameter prints in invariant culture with up to three decimals: 8.5 gives "8.5"
            ' and 10 gives "10".
            sb.AppendLine("  [" & i.ToString() & "] " & h.DebugName & " | id=" & h.SessionId & " | side=" & h.LogicalSide.ToString() &
                          " | kind=" & h.HoleKind.ToString() & " | Dmm=" & h.DiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
                          " | thread=" & h.ThreadDesignation & " | fit=" & h.FitName & " | through=" & h.IsThrough.ToString() &
                          " | axis=" & If(h.Axis Is Nothing, "Nothing", JoinPoint3dText(h.Axis.Origin)) &
                          " | occ=" & JoinOccurrenceDebugName(h.SourceOccurrence) & " | valid=" & h.IsValid().ToString())
        Next
        Return sb.ToString()
    End Function

    Private Sub LogJoinBothSessions(label As String)
        ' Both sides are dumped from their stored snapshots, whichever side is active.
        JoinLog(BuildJoinSessionDebugDump(GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA), label & " | SideA"))
        JoinLog(BuildJoinSessionDebugDump(GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB), label & " | SideB"))
    End Sub

    ''' <summary>
    ''' Logs the text; shows it too while the JOIN MODE info switch is on.
    ''' </summary>
    Private Sub ShowJoinInfo(text As String, Optional title As String = "JOIN MODE")
        JoinLog(title & " | " & text)
        If ENABLE_JOINMODE_INFO_MSGBOX Then MsgBox(text, MsgBoxStyle.Information, title)
    End Sub

    ''' <summary>
    ''' Collects a message for the user at the end of WSTAW NORMALIA; each text once.
    ''' </summary>
    Private Sub AddManualInsertUserMessage(message As String)
        If String.IsNullOrWhiteSpace(message) Then Exit Sub
        If _manualInsertUserMessages Is Nothing Then _manualInsertUserMessages = New List(Of String)()
        ' Duplicates are found by exact, case-sensitive string comparison. The log line below is
        ' still written for a duplicate.
        If Not _manualInsertUserMessages.Contains(message) Then _manualInsertUserMessages.Add(message)
        ManualInsertLog("USER MESSAGE | " & message)
    End Sub

#End Region

#Region "GEOMETRY_HELPERS"

    ''' <summary>
    ''' The occurrence path of a proxy ("" for a part's own face or edge).
    ''' </summary>
    Private Function GetOccurrencePathKey(entity As Object) As String
        If entity Is Nothing Then Return ""
        Try
            ' Late binding lets any proxy type supply ContainingOccurrence. An object without that
            ' property throws, and the exception is swallowed so the result is "".
            Dim occ = TryCast(CallByName(entity, "ContainingOccurrence", CallType.Get), ComponentOccurrence)
            If occ IsNot Nothing Then Return RoboLog.OccFullPath(occ)
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Only a FaceProxy is unwrapped. Edge proxies and every other object come back unchanged.
    ''' </summary>
    Private Shared Function NativeOf(entity As Object) As Object
        If entity Is Nothing Then Return Nothing
        Dim proxy = TryCast(entity, FaceProxy)
        If proxy IsNot Nothing Then Return proxy.NativeObject
        Return entity
    End Function

    ''' <summary>
    ''' Two faces are the same when they come from the same occurrence and are one face of the
    ''' part (same body, same transient key).
    ''' </summary>
    Private Function AreSameNativeFace(a As Face, b As Face) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a Is b Then Return True
        ' The paths are compared first, so the same part face seen through two different
        ' occurrences is not treated as one face.
        If GetOccurrencePathKey(a) <> GetOccurrencePathKey(b) Then Return False
        Dim na = DirectCast(NativeOf(a), Face)
        Dim nb = DirectCast(NativeOf(b), Face)
        If na Is nb Then Return True
        ' A transient key is compared together with the parent body, so equal keys on different
        ' bodies do not match.
        Return na.TransientKey = nb.TransientKey AndAlso na.Parent Is nb.Parent
    End Function

    ''' <summary>
    ''' Any exception from the comparison yields False instead of reaching the caller. This includes
    ''' a failed cast of a non-face native object.
    ''' </summary>
    Private Function AreSameNativeFaceSafe(a As Face, b As Face) As Boolean
        Try
            Return AreSameNativeFace(a, b)
        Catch
            Return False
        End Try
    End Function

    Private Sub AddFaceProxyUnique(list As List(Of FaceProxy), face As FaceProxy)
        If list Is Nothing OrElse face Is Nothing Then Exit Sub
        ' Uniqueness is by face identity, not by reference: a second proxy of a face already in
        ' the list is skipped. Each add scans the whole list.
        If list.Any(Function(x) AreSameNativeFaceSafe(x, face)) Then Exit Sub
        list.Add(face)
    End Sub

    Private Sub AddSimplifiedFeatureUnique(list As List(Of RoboSimplifiedSourceFeature), feature As RoboSimplifiedSourceFeature)
        ' Contains relies on the feature type's Equals.
        If list Is Nothing OrElse feature Is Nothing OrElse list.Contains(feature) Then Exit Sub
        list.Add(feature)
    End Sub

    ''' <summary>
    ''' Adds the object unless it is already in the list; False when it was.
    ''' </summary>
    Private Function AddSketchObjectUnique(list As List(Of Object), item As Object) As Boolean
        If list Is Nothing OrElse item Is Nothing Then Return False
        ' Uses reference identity with Is, not Equals, so two distinct objects that compare equal
        ' are both kept.
        If list.Any(Function(x) x Is item) Then Return False
        list.Add(item)
        Return True
    End Function

    Private Function EdgeBelongsToFace(edge As Edge, face As Face) As Boolean
        If edge Is Nothing OrElse face Is Nothing Then Return False
        ' Each face of the edge goes through the occurrence-path check. An edge and a face in
        ' different contexts, such as a native edge and a proxy face, therefore never match.
        For Each f As Face In edge.Faces
            If AreSameNativeFaceSafe(f, face) Then Return True
        Next
        Return False
    End Function

    Private Function GetCircularEdgeCenterSafe(edge As Edge) As Point
        If edge Is Nothing Then Return Nothing
        Try
            ' Only Circle and Arc3d geometry yield a centre. Other curve types and any failure
            ' give Nothing.
            Dim circle = TryCast(edge.Geometry, Circle)
            If circle IsNot Nothing Then Return circle.Center
            Dim arc = TryCast(edge.Geometry, Arc3d)
            If arc IsNot Nothing Then Return arc.Center
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An axis line through origin along direction (made unit length); Nothing when either is
    ''' missing or the direction has no length.
    ''' </summary>
    Private Function CreateJoinAxisLine(origin As Point, direction As Object) As RoboJoinAxisLine
        If origin Is Nothing OrElse direction Is Nothing Then Return Nothing
        ' X, Y and Z are read late bound, so any object exposing them, for example a Vector or a
        ' UnitVector, can serve as the direction.
        Dim x = CDbl(CallByName(direction, "X", CallType.Get))
        Dim y = CDbl(CallByName(direction, "Y", CallType.Get))
        Dim z = CDbl(CallByName(direction, "Z", CallType.Get))
        Dim length = Math.Sqrt(x * x + y * y + z * z)
        ' A direction of (0,3,4) has length 5 and becomes the unit vector (0,0.6,0.8). Lengths at
        ' or below 1e-7 are rejected as having no direction.
        If length <= 0.0000001 Then Return Nothing
        Dim tg = ThisApplication.TransientGeometry
        ' A new point is built from the coordinates, so the axis holds its own Point rather than
        ' the caller's object.
        Return New RoboJoinAxisLine() With {
            .Origin = tg.CreatePoint(origin.X, origin.Y, origin.Z),
            .Direction = tg.CreateUnitVector(x / length, y / length, z / length)}
    End Function

    ''' <summary>
    ''' Distance of a point from the axis line, in cm.
    ''' </summary>
    Private Function DistancePointToAxisCm(p As Point, axis As RoboJoinAxisLine) As Double
        ' Bad input returns Double.MaxValue, so a search for the nearest axis never picks it.
        If p Is Nothing OrElse axis Is Nothing OrElse Not axis.IsValid() Then Return Double.MaxValue
        Dim v = axis.Origin.VectorTo(p)
        ' With a unit direction, the length of the cross product is the perpendicular distance.
        ' For origin (0,0,0), direction (0,0,1) and p (3,4,7), the result is 5.
        Return v.CrossProduct(axis.Direction.AsVector()).Length
    End Function

    ''' <summary>
    ''' The absolute dot product is 1 for parallel or opposite axes and 0 for perpendicular ones. A
    ''' missing vector gives 0, the same as perpendicular.
    ''' </summary>
    Private Function GetJoinAxisDirectionDotAbs(a As UnitVector, b As UnitVector) As Double
        If a Is Nothing OrElse b Is Nothing Then Return 0.0
        Return Math.Abs(a.DotProduct(b))
    End Function

    ''' <summary>
    ''' Lets Inventor finish redrawing and pending UI messages after a pick or a toolbar change.
    ''' </summary>
    Private Sub SettleAfterInteractiveTransition()
        Try
            ' Pending messages are pumped before the view is updated. A failure of either call is
            ' ignored, so the caller continues regardless.
            System.Windows.Forms.Application.DoEvents()
            ThisApplication.ActiveView.Update()
        Catch
        End Try
    End Sub

#End Region

End Class
