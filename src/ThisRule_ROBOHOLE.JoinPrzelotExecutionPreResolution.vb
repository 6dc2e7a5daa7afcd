' Prepares and runs the through-join (przelot) inserts. Pre-resolution first clears two lists of
' resolved pairs that live as long as the rule. It then snapshots the Side A and Side B session
' holes, filters them into main and dowel candidates, and pairs them into those lists. The washer
' plan builders read the main-pair list, so pre-resolution must run before them. The execution
' loop re-points each plan's insert edge and seat face at live geometry just before inserting it,
' and updates the assembly between inserts.
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

#Region "JOIN NEW - MOUNT REF REFRESH"
    ''' <summary>
    ''' Brings a plan's insert edge and seat face up to date before insertion. Fork-nut-side plans
    ''' re-acquire their edge from the occurrence and derive the seat face from that edge. Other
    ''' plans look up their source session hole in the side's live store, first by session id and
    ''' then by lowest mount-ref score. Returns True only when the plan ends with both references
    ''' set.
    ''' </summary>
    Private Function RefreshJoinPrzelotInsertPlanMountRefsLocal(
        ByVal plan As RoboJoinInsertPlan,
        ByVal side As RoboJoinLogicalSide
    ) As Boolean

        If plan Is Nothing Then Return False
        If plan.SourceSessionHole Is Nothing Then Return False

        ' This branch never touches the session store, so an empty live store does not fail a
        ' fork-nut-side plan.
        If IsJoinPrzelotFitForkNutSidePlan(plan) Then
            ' When re-acquisition yields Nothing, the plan keeps its earlier edge instead of
            ' failing at this point.
            Dim liveNutFaceEdge As Inventor.EdgeProxy = ReacquireLiveOccurrenceCircularEdge(plan.InsertRefEdge)
            If liveNutFaceEdge IsNot Nothing Then
                plan.InsertRefEdge = liveNutFaceEdge
            End If

            ' The seat face is resolved from the edge just refreshed above, so these two steps
            ' must stay in this order.
            Dim liveNutSeatFace As Inventor.FaceProxy = ResolveLiveSeatFaceFromHostEdge(plan.InsertRefEdge, plan.SeatFace)
            If liveNutSeatFace IsNot Nothing Then
                plan.SeatFace = liveNutSeatFace
            End If

            JoinLog("PRZELOT LOCAL REFRESH | FORK NUT SIDE preserved | plan=" & plan.DebugName &
                    " | insert=" & BuildJoinEdgeShortInfoSafe(plan.InsertRefEdge) &
                    " | seat=" & DescribeFaceProxySurface(plan.SeatFace))

            ' Even after a successful re-acquisition, a plan whose edge or seat face is still
            ' Nothing reports failure here.
            Return (plan.InsertRefEdge IsNot Nothing AndAlso plan.SeatFace IsNot Nothing)
        End If

        Dim liveStore As List(Of SessionHole) = GetJoinSessionStore(side)
        If liveStore Is Nothing OrElse liveStore.Count = 0 Then
            JoinLog("PRZELOT LOCAL REFRESH | liveStore empty | side=" & side.ToString())
            Return False
        End If

        Dim src As SessionHole = plan.SourceSessionHole
        ' A Nothing id becomes an empty string and whitespace is trimmed, so " Ab1 " and "AB1"
        ' compare equal below under the case-insensitive comparison.
        Dim sourceSessionId As String = (If(src.SessionId, "")).Trim()

        Dim liveMatch As SessionHole = Nothing

        ' A blank id skips id matching entirely, so such plans are always matched by score.
        If Not String.IsNullOrWhiteSpace(sourceSessionId) Then
            For Each kvp In liveStore
                If kvp Is Nothing Then Continue For

                If String.Equals((If(kvp.SessionId, "")).Trim(), sourceSessionId, StringComparison.OrdinalIgnoreCase) Then
                    liveMatch = kvp
                    Exit For
                End If
            Next
        End If

        ' Score fallback: candidates for which TryGetJoinMountRefMatchScore returns False are
        ' excluded, and the lowest score wins. Because the comparison is strict, ties keep the
        ' earlier candidate; scores 2.0, 0.5, 0.5 pick the second entry.
        If liveMatch Is Nothing Then
            Dim bestLiveMatch As SessionHole = Nothing
            Dim bestScore As Double = Double.MaxValue

            For Each candidate In liveStore
                If candidate Is Nothing Then Continue For

                Dim mountScore As Double = 0.0
                If Not TryGetJoinMountRefMatchScore(src, candidate, mountScore) Then
                    Continue For
                End If

                If mountScore < bestScore Then
                    bestScore = mountScore
                    bestLiveMatch = candidate
                End If
            Next

            liveMatch = bestLiveMatch
        End If

        If liveMatch Is Nothing Then
            JoinLog("PRZELOT LOCAL REFRESH | liveMatch = Nothing | plan=" & plan.DebugName &
                    " | side=" & side.ToString())
            Return False
        End If

        ' A match without usable references fails the plan; the plan's previous references are not
        ' kept as a fallback.
        If liveMatch.InsertRefEdge Is Nothing OrElse liveMatch.SeatFace Is Nothing Then
            JoinLog("PRZELOT LOCAL REFRESH | liveMatch refs invalid | plan=" & plan.DebugName &
                    " | side=" & side.ToString() &
                    " | insert=" & BuildJoinEdgeShortInfoSafe(liveMatch.InsertRefEdge) &
                    " | seat=" & DescribeFaceProxySurface(liveMatch.SeatFace))
            Return False
        End If

        ' The source hole is replaced along with its references, so a later refresh of this plan
        ' matches against the live entry's id and refs.
        plan.SourceSessionHole = liveMatch
        plan.InsertRefEdge = liveMatch.InsertRefEdge
        plan.SeatFace = liveMatch.SeatFace

        JoinLog("PRZELOT LOCAL REFRESH | plan=" & plan.DebugName &
                " | side=" & side.ToString() &
                " | sessionId=" & sourceSessionId &
                " | insert=" & BuildJoinEdgeShortInfoSafe(plan.InsertRefEdge) &
                " | seat=" & DescribeFaceProxySurface(plan.SeatFace))

        Return True

    End Function
    ''' <summary>
    ''' Runs the plans in list order and stops at the first null plan, empty store, failed refresh
    ''' or failed insert, returning False. Inserts already made stay in place. With a non-empty
    ''' list, True therefore means every plan succeeded.
    ''' </summary>
    Private Function ExecuteJoinPrzelotInsertPlansLocal(
        ByVal ctx As RoboHoleExecutionContext,
        ByVal plans As List(Of RoboJoinInsertPlan)
    ) As Boolean

        If ctx Is Nothing Then Return False
        If plans Is Nothing OrElse plans.Count = 0 Then Return False

        Dim anySuccess As Boolean = False
        Dim planIdx As Integer = 0

        ' Plans without their own side fall back to this side. It comes from the context, or is
        ' resolved from the context when the context reports Unknown.
        Dim defaultSide As RoboJoinLogicalSide = ctx.ActiveJoinSourceSide
        If defaultSide = RoboJoinLogicalSide.Unknown Then
            defaultSide = ResolveActiveJoinSourceSide(ctx)
        End If

        For Each plan In plans
            planIdx += 1

            If plan Is Nothing Then
                JoinLog("ExecuteJoinPrzelotInsertPlansLocal | PLAN[" & planIdx.ToString() & "] = Nothing")
                Return False
            End If

            ' From the second plan on, the assembly is updated first so that the previous insert
            ' is reflected in the model before references are re-acquired. No update runs before
            ' the first plan.
            If anySuccess Then
                UpdateJoinAssemblySafe()
            End If

            Dim resolvedPlanSide As RoboJoinLogicalSide = ResolveJoinPrzelotPlanLogicalSideLocal(plan, defaultSide)

            Dim liveStore As List(Of SessionHole) = GetJoinSessionStore(resolvedPlanSide)
            If liveStore Is Nothing OrElse liveStore.Count = 0 Then
                JoinLog("ExecuteJoinPrzelotInsertPlansLocal | PLAN[" & planIdx.ToString() & "] liveStore empty | side=" & resolvedPlanSide.ToString())
                Return False
            End If

            ' The store-wide refresh runs before the per-plan refresh because the per-plan step
            ' copies references out of these store entries. It is skipped only under the legacy
            ' Side A projection condition.
            If ShouldSkipProjectionPrzelotSideAMountRefRefreshLegacy(ctx, plan, resolvedPlanSide) Then
                JoinLog("[JOIN2020] PROJ PRZELOT/FIT SideA: skip RefreshJoinMountRefsForSessionHoles | plan=" & plan.DebugName)
            Else
                RefreshJoinMountRefsForSessionHoles(liveStore)
            End If

            ' Any plan that cannot get live references aborts the whole batch before anything is
            ' inserted for it.
            If Not RefreshJoinPrzelotInsertPlanMountRefsLocal(plan, resolvedPlanSide) Then
                JoinLog("ExecuteJoinPrzelotInsertPlansLocal | PLAN[" & planIdx.ToString() & "] refresh FAILED | side=" & resolvedPlanSide.ToString())
                Return False
            End If

            JoinLog("ExecuteJoinPrzelotInsertPlansLocal | PLAN[" & planIdx.ToString() & "] START | " &
                    plan.DebugName & " | side=" & resolvedPlanSide.ToString())
            JoinLog("ExecuteJoinPrzelotInsertPlansLocal | PLAN[" & planIdx.ToString() & "] host=" & BuildJoinEdgeShortInfoSafe(plan.InsertRefEdge))
            JoinLog("ExecuteJoinPrzelotInsertPlansLocal | PLAN[" & planIdx.ToString() & "] seat=" & DescribeFaceProxySurface(plan.SeatFace))

            If Not ExecuteSingleJoinInsertPlan(ctx, plan) Then
                JoinLog("ExecuteJoinPrzelotInsertPlansLocal | PLAN[" & planIdx.ToString() & "] FAILED")
                Return False
            End If

            anySuccess = True
        Next

        ' The final update runs only on the all-success path; every failure returns earlier
        ' without it.
        If anySuccess Then
            UpdateJoinAssemblySafe()
        End If

        Return anySuccess

    End Function
    ''' <summary>
    ''' Builds one washer plan per resolved main pair on its Side A hole, using that hole's insert
    ''' edge and seat face. Every plan shares one representative washer hole diameter and one thread
    ''' text. Pairs missing Side A references, or plans that fail IsValid, are skipped, so the
    ''' result can be shorter than the pair list. Null inputs, no pairs or a non-positive diameter
    ''' give an empty list.
    ''' </summary>
    Private Function BuildJoinPrzelotHeadWasherDirectInsertPlans(
        ByVal ctx As RoboHoleExecutionContext,
        ByVal resolved As RoboJoinResolvedFastener
    ) As List(Of RoboJoinInsertPlan)

        Dim result As New List(Of RoboJoinInsertPlan)()

        If ctx Is Nothing Then Return result
        If resolved Is Nothing Then Return result
        ' Depends on pre-resolution having filled the main-pair list; before that, or after it is
        ' cleared, no plans are built.
        If _joinPrzelotResolvedMainPairs Is Nothing OrElse _joinPrzelotResolvedMainPairs.Count = 0 Then Return result

        Dim washerHoleDiaMm As Double = ResolveJoinPrzelotRepresentativeWasherHoleDiameterMm()
        If washerHoleDiaMm <= 0.0 Then
            JoinLog("BuildJoinPrzelotHeadWasherDirectInsertPlans | washerHoleDiaMm <= 0")
            Return result
        End If

        Dim sideAWasherThreadText As String = ResolveJoinPrzelotRepresentativeThreadText()

        For Each pair In _joinPrzelotResolvedMainPairs
            If pair Is Nothing Then Continue For
            If pair.SideAHole Is Nothing Then Continue For
            If pair.SideAHole.InsertRefEdge Is Nothing Then Continue For
            If pair.SideAHole.SeatFace Is Nothing Then Continue For

            ' LiveLogicalSide is not set here, unlike the nut builder which sets SideB, so this
            ' plan's side is left to the execution-time resolution.
            Dim plan As New RoboJoinInsertPlan()

            plan.SourceSessionHole = pair.SideAHole
            plan.SourceFastenerRequest = Nothing

            plan.FastenerKind = RoboJoinInsertFastenerKind.Washer
            plan.ConnectionType = RoboJoinInsertConnectionType.Washer
            plan.GeometryFlavor = pair.SideAHole.GeometryFlavor

            ' Concatenating with an empty string turns Nothing into an empty string before Trim,
            ' so a missing path, thread or iMate name becomes empty rather than throwing.
            plan.FilePath = (resolved.PurchasedFilePath & "").Trim()
            plan.ThreadDesignation = (sideAWasherThreadText & "").Trim()
            plan.DiameterMm = washerHoleDiaMm
            ' The washer length is fixed at 1.0 mm rather than measured from the geometry.
            plan.LengthMm = 1.0
            plan.FitName = ""

            plan.InsertRefEdge = pair.SideAHole.InsertRefEdge
            plan.SeatFace = pair.SideAHole.SeatFace

            plan.PrimaryIMateName = (resolved.PrimaryIMateName & "").Trim()
            plan.SecondaryIMateName = (resolved.SecondaryIMateName & "").Trim()

            plan.DebugName = "JOIN_PRZELOT_HEAD_WASHER_DIRECT"

            ' Invalid plans are logged with their pair index and dropped, while the remaining
            ' pairs still produce plans.
            If Not plan.IsValid() Then
                JoinLog("BuildJoinPrzelotHeadWasherDirectInsertPlans | INVALID plan | pairIndex=" & pair.PairIndex.ToString(Globalization.CultureInfo.InvariantCulture))
                Continue For
            End If

            result.Add(plan)
        Next

        Return result

    End Function
    ''' <summary>
    ''' Mirror of the head washer builder, using each pair's Side B hole and marking every plan as
    ''' SideB, so execution resolves these plans to the nut side's store.
    ''' </summary>
    Private Function BuildJoinPrzelotNutWasherDirectInsertPlans(
        ByVal ctx As RoboHoleExecutionContext,
        ByVal resolved As RoboJoinResolvedFastener
    ) As List(Of RoboJoinInsertPlan)

        Dim result As New List(Of RoboJoinInsertPlan)()

        If ctx Is Nothing Then Return result
        If resolved Is Nothing Then Return result
        If _joinPrzelotResolvedMainPairs Is Nothing OrElse _joinPrzelotResolvedMainPairs.Count = 0 Then Return result

        Dim washerHoleDiaMm As Double = ResolveJoinPrzelotRepresentativeWasherHoleDiameterMm()
        If washerHoleDiaMm <= 0.0 Then
            JoinLog("BuildJoinPrzelotNutWasherDirectInsertPlans | washerHoleDiaMm <= 0")
            Return result
        End If

        Dim representativeThreadText As String = ResolveJoinPrzelotRepresentativeThreadText()

        For Each pair In _joinPrzelotResolvedMainPairs
            If pair Is Nothing Then Continue For
            If pair.SideBHole Is Nothing Then Continue For
            If pair.SideBHole.InsertRefEdge Is Nothing Then Continue For
            If pair.SideBHole.SeatFace Is Nothing Then Continue For

            Dim plan As New RoboJoinInsertPlan()

            plan.SourceSessionHole = pair.SideBHole
            plan.SourceFastenerRequest = Nothing

            plan.FastenerKind = RoboJoinInsertFastenerKind.Washer
            plan.ConnectionType = RoboJoinInsertConnectionType.Washer
            plan.GeometryFlavor = pair.SideBHole.GeometryFlavor

            plan.FilePath = (resolved.PurchasedFilePath & "").Trim()
            plan.ThreadDesignation = (representativeThreadText & "").Trim()
            plan.DiameterMm = washerHoleDiaMm
            plan.LengthMm = 1.0
            plan.FitName = ""

            plan.InsertRefEdge = pair.SideBHole.InsertRefEdge
            plan.SeatFace = pair.SideBHole.SeatFace

            plan.PrimaryIMateName = (resolved.PrimaryIMateName & "").Trim()
            plan.SecondaryIMateName = (resolved.SecondaryIMateName & "").Trim()

            ' Setting the side explicitly ties these plans to the Side B store during refresh and
            ' execution.
            plan.LiveLogicalSide = RoboJoinLogicalSide.SideB
            plan.DebugName = "JOIN_PRZELOT_NUT_WASHER_DIRECT"

            If Not plan.IsValid() Then
                JoinLog("BuildJoinPrzelotNutWasherDirectInsertPlans | INVALID plan | pairIndex=" & pair.PairIndex.ToString(Globalization.CultureInfo.InvariantCulture))
                Continue For
            End If

            result.Add(plan)
        Next

        Return result

    End Function
    ''' <summary>
    ''' Prepares the selected dowel, builds its insert plans, shows diagnostics and executes them. A
    ''' missing dowel or an empty plan list shows a warning box and returns False before any insert
    ''' is attempted.
    ''' </summary>
    Private Function ExecuteJoinPrzelotDowelOnlyDirectInsert(ByVal ctx As RoboHoleExecutionContext) As Boolean

        JoinLogSep("PRZELOT DOWEL-ONLY DIRECT INSERT START")

        Dim resolvedDowel As RoboJoinResolvedFastener = BuildJoinPrzelotSelectedResolvedDowel(ctx)

        If resolvedDowel Is Nothing Then
            MsgBox(
            "PRZELOT: nie udało się przygotować konkretnego membera kołka." & vbCrLf &
            "Sprawdź binding kołka i snapshot rodziny.",
            MsgBoxStyle.Exclamation,
            "PRZELOT")

            Return False
        End If

        Dim plans As List(Of RoboJoinInsertPlan) = BuildJoinPrzelotDowelDirectInsertPlans(ctx, resolvedDowel)
        If plans Is Nothing OrElse plans.Count = 0 Then
            MsgBox(
            "PRZELOT: nie udało się zbudować InsertPlan dla kołków.",
            MsgBoxStyle.Exclamation,
            "PRZELOT")

            Return False
        End If

        ' The length is written with at most three decimals in invariant culture, so 12.5 logs as
        ' "12.5".
        JoinLog("PRZELOT DOWEL-ONLY DIRECT INSERT | selected dowel | " &
                "row=" & resolvedDowel.CatalogMatch.RowIndex.ToString(Globalization.CultureInfo.InvariantCulture) &
                " | lenMm=" & resolvedDowel.CatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
                " | file=" & resolvedDowel.PurchasedFilePath)

        ' Diagnostics are shown before execution, so they reflect the plans as built, not as
        ' refreshed.
        ShowJoinInsertPlanDiagnostics(plans, "PRZELOT_DOWEL_ONLY_DIRECT_INSERT")

        Return ExecuteJoinPrzelotInsertPlansLocal(ctx, plans)

    End Function
    ''' <summary>
    ''' Returns True only when every condition holds: Inventor older than 2024, Otwor mode,
    ''' projection insert fasteners on, head not on the source side, a Przelot or PrzelotFit
    ''' connection, a Side A plan, and a source hole that already has a created hole feature. A null
    ''' context, request, plan or source hole gives False, so the store-wide refresh still runs.
    ''' </summary>
    Private Function ShouldSkipProjectionPrzelotSideAMountRefRefreshLegacy(
        ByVal ctx As RoboHoleExecutionContext,
        ByVal plan As RoboJoinInsertPlan,
        ByVal planSide As RoboJoinLogicalSide
    ) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If plan Is Nothing OrElse plan.SourceSessionHole Is Nothing Then Return False
        If Not RoboInventorVersion.IsOlderThan(ThisApplication, 2024) Then Return False
        If ctx.Req.ActiveMode <> RoboHoleMode.Otwor Then Return False
        If Not ctx.Req.UseProjectionInsertFasteners Then Return False
        If ctx.Req.ProjectionInsertHeadOnSourceSide Then Return False
        If ctx.Req.ConnectionKind <> RoboJoinConnectionKind.Przelot AndAlso
           ctx.Req.ConnectionKind <> RoboJoinConnectionKind.PrzelotFit Then Return False
        If planSide <> RoboJoinLogicalSide.SideA Then Return False

        Return (plan.SourceSessionHole.CreatedHoleFeature IsNot Nothing)
    End Function

#End Region

#Region "JOIN PRZELOT - RUNTIME RESOLUTION"
    ''' <summary>
    ''' Required dowel length is the largest positive span among dowel pairs. Each span is clamped
    ''' at zero, rounded to three decimals away from zero, and zeros are dropped. Before 2024 the
    ''' outer-face span is used; otherwise the plain span is used. Spans 12.3456, -1 and 12.3449
    ''' become 12.346, dropped and 12.345, so the result is 12.346.
    ''' </summary>
    Private Function ResolveJoinPrzelotRequiredDowelLengthMm() As Double
        If Me._joinPrzelotResolvedDowelPairs Is Nothing OrElse Me._joinPrzelotResolvedDowelPairs.Count = 0 Then
            Return 0.0
        End If

        Dim useAssignOtherPrzelotBody As Boolean = RoboInventorVersion.IsOlderThan(Me.ThisApplication, 2024)

        Dim values As List(Of Double)
        If useAssignOtherPrzelotBody Then
            values = (
            From x In Me._joinPrzelotResolvedDowelPairs
            Where x IsNot Nothing
            Let v1 = System.Math.Round(System.Math.Max(0.0, x.OuterFaceSpanMm), 3, MidpointRounding.AwayFromZero)
            Where v1 > 0.0
            Select v1
        ).ToList()
        Else
            values = (From x In Me._joinPrzelotResolvedDowelPairs
            Where x IsNot Nothing
            Let v1 = System.Math.Round(System.Math.Max(0.0, x.SpanMm), 3, MidpointRounding.AwayFromZero)
            Where v1 > 0.0
            Select v1
        ).ToList()
        End If

        ' Zero is the result both when there are no pairs and when no span is positive.
        If values.Count = 0 Then
            Return 0.0
        End If

        Return values.Max()
    End Function
    ''' <summary>
    ''' Both lists live as long as the rule; each join starts with them empty.
    ''' </summary>
    Private Sub ClearJoinPrzelotRuntimeResolutionState()
        Me._joinPrzelotResolvedMainPairs.Clear()
        Me._joinPrzelotResolvedDowelPairs.Clear()
    End Sub
    ''' <summary>
    ''' Copying the list means callers can add or remove entries without touching the stored list,
    ''' but the pair objects are shared, so changing a pair's fields is visible here.
    ''' </summary>
    Private Function GetJoinPrzelotResolvedMainPairsSnapshot() As List(Of RoboJoinPrzelotResolvedMainPair)
        Return New List(Of RoboJoinPrzelotResolvedMainPair)(Me._joinPrzelotResolvedMainPairs)
    End Function
    Private Function GetJoinPrzelotResolvedDowelPairsSnapshot() As List(Of RoboJoinPrzelotResolvedDowelPair)
        Return New List(Of RoboJoinPrzelotResolvedDowelPair)(Me._joinPrzelotResolvedDowelPairs)
    End Function
    ''' <summary>
    ''' Clears the stored pairs, snapshots both sides, splits the snapshots into main and dowel
    ''' candidates and resolves both pair lists. It then derives main outer spans from the dowel
    ''' outer spans. Because a failed step can return after some pairs were added, the lists hold
    ''' partial results until the next call clears them.
    ''' </summary>
    Private Function ExecuteJoinPrzelotPreResolution(ByVal ctx As RoboHoleExecutionContext) As Boolean

        ' Clearing happens before the null check, so even a call with a missing context leaves
        ' both lists empty.
        ClearJoinPrzelotRuntimeResolutionState()

        JoinLogSep("PRZELOT PRE-RESOLUTION START")

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("PRZELOT PRE-RESOLUTION | FAIL | ctx/req is Nothing")
            Return False
        End If

        JoinLog("PRZELOT PRE-RESOLUTION | activeSide=" & ctx.ActiveJoinSourceSide.ToString() &
            " | activeSessionCount=" & (If(ctx.ActiveJoinSourceSession Is Nothing, 0, ctx.ActiveJoinSourceSession.Count)).ToString(Globalization.CultureInfo.InvariantCulture))

        Dim sideASnapshot As List(Of SessionHole) =
            BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideA, False)

        Dim sideBSnapshot As List(Of SessionHole) =
            BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideB, False)

        Dim sideAMainCandidates As List(Of SessionHole) =
            FilterJoinPrzelotMainCandidates(sideASnapshot, RoboJoinLogicalSide.SideA)

        Dim sideBMainCandidates As List(Of SessionHole) =
            FilterJoinPrzelotMainCandidates(sideBSnapshot, RoboJoinLogicalSide.SideB)

        Dim sideADowelCandidates As List(Of SessionHole) =
            FilterJoinPrzelotDowelCandidates(sideASnapshot, RoboJoinLogicalSide.SideA)

        Dim sideBDowelCandidates As List(Of SessionHole) =
            FilterJoinPrzelotDowelCandidates(sideBSnapshot, RoboJoinLogicalSide.SideB)

        JoinLog("PRZELOT PRE-RESOLUTION | candidates" &
            " | mainSideA=" & sideAMainCandidates.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
            " | mainSideB=" & sideBMainCandidates.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
            " | dowelSideA=" & sideADowelCandidates.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
            " | dowelSideB=" & sideBDowelCandidates.Count.ToString(Globalization.CultureInfo.InvariantCulture))

        Dim allowProjectionInsertDowelOnly As Boolean =
            IsProjectionInsertPrzelotDowelOnlyAllowed(ctx)

        Dim hasMainCandidates As Boolean =
            (sideAMainCandidates.Count > 0 OrElse sideBMainCandidates.Count > 0)

        Dim hasDowelCandidates As Boolean =
            (sideADowelCandidates.Count > 0 OrElse sideBDowelCandidates.Count > 0)

        ' Main candidates, when present, must pair fully. With none, the run continues only if
        ' projection-insert dowel-only is allowed and dowel candidates exist; otherwise it fails.
        If hasMainCandidates Then
            If Not ResolveJoinPrzelotMainPairs(sideAMainCandidates, sideBMainCandidates) Then
                Return False
            End If
        Else
            If allowProjectionInsertDowelOnly AndAlso hasDowelCandidates Then
                JoinLog("PRZELOT PRE-RESOLUTION | MAIN | skipped for projection-insert dowel-only")
            Else
                JoinLog("PRZELOT PRE-RESOLUTION | FAIL | main candidates = 0")
                Return False
            End If
        End If

        ' Dowel resolution runs on every path that reaches this point, and its failure fails the
        ' whole pre-resolution even when the main pairs resolved.
        If Not ResolveJoinPrzelotDowelPairs(sideADowelCandidates, sideBDowelCandidates) Then
            Return False
        End If

        ' Runs after both lists are filled because it works from the dowel outer spans.
        NormalizeJoinPrzelotMainOuterSpansFromDowelOuterSpansLegacy()

        JoinLog("PRZELOT PRE-RESOLUTION | READY" &
            " | mainResolved=" & Me._joinPrzelotResolvedMainPairs.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
            " | dowelResolved=" & Me._joinPrzelotResolvedDowelPairs.Count.ToString(Globalization.CultureInfo.InvariantCulture))

        ' With dowel-only allowed, zero main pairs and two dowel pairs give True. With dowel-only
        ' allowed but zero dowel pairs, the result is False.
        Return (Me._joinPrzelotResolvedMainPairs.Count > 0) OrElse
           (allowProjectionInsertDowelOnly AndAlso Me._joinPrzelotResolvedDowelPairs.Count > 0)

    End Function
    ''' <summary>
    ''' Pairs main holes greedily. Both sides must have the same non-zero count. Each Side A hole,
    ''' in list order, takes its best match from the Side B holes not yet used, so earlier Side A
    ''' holes get first pick.
    ''' </summary>
    Private Function ResolveJoinPrzelotMainPairs(
        ByVal sideAMainCandidates As List(Of SessionHole),
        ByVal sideBMainCandidates As List(Of SessionHole)) As Boolean

        If sideAMainCandidates Is Nothing Then sideAMainCandidates = New List(Of SessionHole)()
        If sideBMainCandidates Is Nothing Then sideBMainCandidates = New List(Of SessionHole)()

        If sideAMainCandidates.Count = 0 Then
            JoinLog("PRZELOT PRE-RESOLUTION | FAIL | mainSideA candidates = 0")
            Return False
        End If

        If sideBMainCandidates.Count = 0 Then
            JoinLog("PRZELOT PRE-RESOLUTION | FAIL | mainSideB candidates = 0")
            Return False
        End If

        If sideAMainCandidates.Count <> sideBMainCandidates.Count Then
            JoinLog("PRZELOT PRE-RESOLUTION | FAIL | main count mismatch" &
                " | sideA=" & sideAMainCandidates.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
                " | sideB=" & sideBMainCandidates.Count.ToString(Globalization.CultureInfo.InvariantCulture))
            Return False
        End If

        ' Works on a copy so the caller's Side B list is not changed while matches are taken out.
        Dim remainingSideB As New List(Of SessionHole)(sideBMainCandidates)
        For i As Integer = 0 To sideAMainCandidates.Count - 1

            Dim sideAHole As SessionHole = sideAMainCandidates(i)
            If sideAHole Is Nothing Then
                JoinLog("PRZELOT PRE-RESOLUTION | FAIL | main sideAHole is Nothing | idx=" & (i + 1).ToString())
                Return False
            End If

            Dim sideBHole As SessionHole = PopBestMatchingJoinPrzelotHole(sideAHole, remainingSideB)
            If sideBHole Is Nothing Then
                JoinLog("PRZELOT PRE-RESOLUTION | FAIL | no main SideB match" &
                    " | idx=" & (i + 1).ToString(Globalization.CultureInfo.InvariantCulture) &
                    " | sideA=" & BuildJoinPrzelotResolutionHoleShort(sideAHole))
                Return False
            End If

            ' PairIndex is one-based, matching the idx values written to the failure logs.
            Dim item As New RoboJoinPrzelotResolvedMainPair() With {
                .PairIndex = i + 1,
                .ScrewSizeText = ResolveJoinPrzelotMainScrewSizeText(sideAHole, sideBHole),
                .SpanMm = ComputeJoinPrzelotSpanMm(sideAHole, sideBHole),
                .OuterFaceSpanMm = ComputePrzelotOuterFaceSpanMm(sideAHole, sideBHole),
                .SideAHole = sideAHole,
                .SideBHole = sideBHole
            }

            ' Each pair is stored as soon as it is made, so a failure on a later hole leaves the
            ' earlier pairs in the list.
            Me._joinPrzelotResolvedMainPairs.Add(item)

            JoinLog("PRZELOT PRE-RESOLUTION | MAIN ITEM " & item.PairIndex.ToString(Globalization.CultureInfo.InvariantCulture) &
                " | screw=" & item.ScrewSizeText &
                " | spanMm=" & item.SpanMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
                " | sideA=" & BuildJoinPrzelotResolutionHoleShort(item.SideAHole) &
                " | sideB=" & BuildJoinPrzelotResolutionHoleShort(item.SideBHole))
        Next

        ' Given equal counts, this passes only if each lookup took one hole out of the remaining
        ' list; any Side B hole left over fails the pairing.
        If remainingSideB.Count <> 0 Then
            JoinLog("PRZELOT PRE-RESOLUTION | FAIL | unmatched main SideB remaining=" & remainingSideB.Count.ToString(Globalization.CultureInfo.InvariantCulture))
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Only Clearance and Thread holes (the screws' holes) count as main candidates. Other kinds
    ''' and null entries are dropped without a log entry.
    ''' </summary>
    Private Function FilterJoinPrzelotMainCandidates(ByVal sessionHoles As List(Of SessionHole), ByVal side As RoboJoinLogicalSide) As List(Of SessionHole)
        Dim result As New List(Of SessionHole)

        ' A null or empty input logs a count of zero and returns an empty list, which
        ' pre-resolution treats as no main candidates for that side.
        If sessionHoles Is Nothing OrElse sessionHoles.Count = 0 Then
            JoinLog("PRZELOT PRE-RESOLUTION | MAIN FILTER | side=" & side.ToString() & " | count=0")
            Return result
        End If

        For Each kvp In sessionHoles
            If kvp Is Nothing Then Continue For

            Select Case kvp.HoleKind
                Case RoboJoinHoleKind.Clearance,
                     RoboJoinHoleKind.Thread

                    result.Add(kvp)

            End Select
        Next

        JoinLog("PRZELOT PRE-RESOLUTION | MAIN FILTER | side=" & side.ToString() &
            " | count=" & result.Count.ToString(Globalization.CultureInfo.InvariantCulture))

        Return result
    End Function
#End Region
End Class
