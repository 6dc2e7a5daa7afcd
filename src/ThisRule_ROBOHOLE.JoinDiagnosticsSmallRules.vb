Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "JOIN_DIAGNOSTICS_AND_SMALL_RULES"

    Private Function BuildJoinEdgeShortInfo(edgeProxy As EdgeProxy) As String
        If edgeProxy Is Nothing Then Return "EDGE=Nothing"
        Return "EDGE=" & JoinEdgeText(edgeProxy)
    End Function

    Private Function BuildJoinConnectionDebugSummary(ctx As RoboHoleExecutionContext) As String
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return "JOIN CONNECTION | ctx/req = Nothing"
        Dim req = ctx.Req
        Return "JOIN CONNECTION | kind=" & ResolveJoinConnectionKindFromContext(ctx).ToString() &
               " | pattern=" & req.SelectedPattern.ToString() &
               " | screw=" & If(req.Wz IsNot Nothing, req.Wz.ScrewSize, "") &
               " | through=" & If(req.Wz IsNot Nothing, req.Wz.Through.ToString(), "") &
               " | primaryFit=" & req.PrimaryFitName & " | cboreFit=" & req.CounterboreFitName &
               " | threadInsert=" & req.UseThreadInsert.ToString() & " | regulation=" & req.UseRegulation.ToString() &
               " | source=" & JoinOccurrenceDebugName(req.JoinSourceOccurrence) &
               " | target=" & JoinOccurrenceDebugName(req.TargetOccurrence) &
               " | session=" & BuildJoinSessionSummary(ctx.JoinSession)
    End Function

    ''' <summary>
    ''' One log line per insert plan; shown too while the insert-plan switch is on.
    ''' </summary>
    Private Sub ShowJoinInsertPlanDiagnostics(plans As List(Of RoboJoinInsertPlan), label As String)
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("INSERT PLANS | " & label & " | count=" & If(plans Is Nothing, 0, plans.Count).ToString())
        If plans IsNot Nothing Then
            Dim i = 0
            For Each plan In plans
                i += 1
                If plan Is Nothing Then
                    sb.AppendLine("  [" & i.ToString() & "] Nothing")
                    Continue For
                End If
                sb.AppendLine("  [" & i.ToString() & "] " & plan.DebugName & " | kind=" & plan.FastenerKind.ToString() &
                              " | thread=" & plan.ThreadDesignation &
                              " | Dmm=" & plan.DiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
                              " | Lmm=" & plan.LengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
                              " | file=" & plan.FilePath & " | insert=" & BuildJoinEdgeShortInfo(plan.InsertRefEdge) &
                              " | seat=" & DescribeFaceProxySurface(plan.SeatFace))
            Next
        End If
        JoinLog(sb.ToString())
        If ENABLE_JOINMODE_INSERTPLAN_MSGBOX Then MsgBox(sb.ToString(), MsgBoxStyle.Information, "JOIN MODE")
    End Sub

    ''' <summary>
    ''' Drops what the catalogue resolution of an earlier run remembered.
    ''' </summary>
    Private Sub ResetJoinCatalogResolutionRuntimeCaches()
        _joinCatalogProbeCache.Clear()
        _joinResolvedFamilyRuntimeCache.Clear()
        _joinPurchasedFileRuntimeCache.Clear()
        _joinCatalogResolutionLastErrorUserMessage = ""
        _joinCatalogResolutionLastErrorDebugMessage = ""
        _joinNormaliaBrowserPane = Nothing
        _joinNormaliaBrowserFolder = Nothing
    End Sub

    ''' <summary>
    ''' The source side carries the screw's clearance holes (POD ŚRUBĘ, also fitted).
    ''' </summary>
    Private Function IsJoinSideBSourceModePodSrube(ctx As RoboHoleExecutionContext) As Boolean
        Dim kind = ResolveJoinConnectionKindFromContext(ctx)
        Return kind = RoboJoinConnectionKind.PodSrube OrElse kind = RoboJoinConnectionKind.PodSrubeFit
    End Function

    ''' <summary>
    ''' Centre and radius (cm) of a circular edge or arc; False for any other edge.
    ''' </summary>
    Private Function TryGetManualCircularEdgeCenterAndRadius(edge As Edge, ByRef center As Point, ByRef radiusCm As Double) As Boolean
        center = Nothing
        radiusCm = 0.0
        If edge Is Nothing Then Return False
        Try
            Dim circle = TryCast(edge.Geometry, Circle)
            If circle IsNot Nothing Then
                center = circle.Center
                radiusCm = circle.Radius
            Else
                Dim arc = TryCast(edge.Geometry, Arc3d)
                If arc Is Nothing Then Return False
                center = arc.Center
                radiusCm = arc.Radius
            End If
        Catch
            Return False
        End Try
        Return center IsNot Nothing AndAlso radiusCm > 0.0
    End Function

    ''' <summary>
    ''' The hole is threaded and its thread is the given one (compared in Inventor's form, so "M8"
    ''' matches "M8x1.25").
    ''' </summary>
    Private Function JoinCarrierHoleMatchesThread(hole As SessionHole, threadDesignation As String) As Boolean
        If hole Is Nothing OrElse hole.HoleKind <> RoboJoinHoleKind.Thread Then Return False
        If String.IsNullOrWhiteSpace(threadDesignation) Then Return True
        Return String.Equals(NormalizeMetricThreadDesignationForInventor(hole.ThreadDesignation),
                             NormalizeMetricThreadDesignationForInventor(threadDesignation), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The thread for a fitted screw measured on its cylinder: a whole millimetre size (within
    ''' 0.05 mm) gives M and that size in Inventor's form, e.g. 8.0 gives M8x1.25; otherwise "".
    ''' </summary>
    Private Function BuildProjectionFitThreadDesignationFromMeasuredDiameterMm(diameterMm As Double) As String
        Dim nominal = Math.Round(diameterMm)
        If nominal <= 0 OrElse Math.Abs(diameterMm - nominal) > 0.05 Then Return ""
        Return NormalizeMetricThreadDesignationForInventor("M" & nominal.ToString(Globalization.CultureInfo.InvariantCulture))
    End Function

#End Region

End Class
