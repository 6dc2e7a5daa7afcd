Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "JOIN_SESSION_MATCHING"

    Private Const JOIN_MOUNT_MATCH_MAX_OFFSET_CM As Double = 0.1
    Private Const JOIN_MOUNT_MATCH_MIN_DIRECTION_DOT As Double = 0.999

    ''' <summary>
    ''' Copies of the side's complete holes (SessionHole.IsValid), the form a join step executes;
    ''' with refreshMountRefs their insert edges and seat faces are first re-read from the live
    ''' model.
    ''' </summary>
    Private Function BuildExecutableJoinSessionSnapshotForSide(side As RoboJoinLogicalSide, refreshMountRefs As Boolean) As List(Of SessionHole)
        Dim snapshot = CloneJoinSessionList(GetJoinSessionStore(side).Where(Function(h) h IsNot Nothing AndAlso h.IsValid()))
        If refreshMountRefs AndAlso snapshot.Count > 0 Then RefreshJoinMountRefsForSessionHoles(snapshot)
        JoinLog("EXECUTABLE SNAPSHOT | side=" & side.ToString() & " | refresh=" & refreshMountRefs.ToString() & " | count=" & snapshot.Count.ToString())
        Return snapshot
    End Function

    ''' <summary>
    ''' How well a candidate hole matches a reference hole: both axes parallel (within about 2.5
    ''' degrees) and the candidate's axis point at most 1 mm off the reference axis. The score is
    ''' that offset in cm plus the direction deviation; lower is better.
    ''' </summary>
    Private Function TryGetJoinMountRefMatchScore(reference As SessionHole, candidate As SessionHole, ByRef score As Double) As Boolean
        score = Double.MaxValue
        If reference Is Nothing OrElse candidate Is Nothing Then Return False
        If reference.Axis Is Nothing OrElse Not reference.Axis.IsValid() Then Return False
        If candidate.Axis Is Nothing OrElse Not candidate.Axis.IsValid() Then Return False
        Dim dirDot = GetJoinAxisDirectionDotAbs(reference.Axis.Direction, candidate.Axis.Direction)
        If dirDot < JOIN_MOUNT_MATCH_MIN_DIRECTION_DOT Then Return False
        Dim offsetCm = DistancePointToAxisCm(candidate.Axis.Origin, reference.Axis)
        If offsetCm > JOIN_MOUNT_MATCH_MAX_OFFSET_CM Then Return False
        score = offsetCm + (1.0 - dirDot)
        Return True
    End Function

#End Region

End Class
