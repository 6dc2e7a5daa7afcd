' Works out the catalog length window (minimum, preferred and maximum fastener length) for a screw
' or dowel in a two-sided join and stores it on a RoboJoinLengthInfo.
' BuildJoinLengthInfoFromFastenerRequest sums gap, embedments and head/washer stack into a
' required length, hands the info to ApplyJoinCatalogWindowPolicy, then rounds the window up to
' whole millimetres and logs it. The screw and dowel policies split the required length into a
' base part and a critical embedment part, size the critical part from per-diameter policy values,
' and cap it by physical hole depths found in the per-side session stores. Each helper finds the
' active side the same way, from ctx.ActiveJoinSourceSide or else ResolveActiveJoinSourceSide; the
' request's source hole belongs to the active side and the target request's hole to the opposite
' side.
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Decides whether the screw's critical carrier hole passes right through its part. The active
    ''' side is judged from the request's own source hole; the opposite side is judged first from a
    ''' thread-kind target session hole, then from the target request's intent. Any other carrier
    ''' side gives False, and so does any carrier when no active side can be found.
    ''' </summary>
    Private Function ResolveJoinScrewCriticalCarrierIsThrough(
    ctx As RoboHoleExecutionContext,
    req As RoboJoinFastenerRequest,
    carrierSide As RoboJoinLogicalSide
) As Boolean

        ' An Unknown carrier could never match a side below, so it is rejected up front.
        If req Is Nothing Then Return False
        If carrierSide = RoboJoinLogicalSide.Unknown Then Return False

        ' If no active side can be found, its opposite is Unknown too, neither side test below can
        ' match, and the final False is returned.
        Dim activeSide = RoboJoinLogicalSide.Unknown
        If ctx IsNot Nothing Then
            activeSide = ctx.ActiveJoinSourceSide
            If activeSide = RoboJoinLogicalSide.Unknown Then
                activeSide = ResolveActiveJoinSourceSide(ctx)
            End If
        End If

        Dim oppositeSide As RoboJoinLogicalSide =
            ResolveJoinOppositeLogicalSide(activeSide)

        ' ------------------------------------------------------------
        ' 1) współosiowe wiercenie z aktywnej belki:
        '    sam screw ma zajść IS_THROUGH po aktywnej stronie
        ' ------------------------------------------------------------
        If carrierSide = activeSide Then
            ' Carrier on the active side: the answer comes only from the source session hole, and
            ' a missing session hole means not through.
            If req.SourceSessionHole IsNot Nothing Then
                Return req.SourceSessionHole.IsThrough
            End If

            Return False
        End If

        ' ------------------------------------------------------------
        ' 2) współosiowe wiercenie z passive:
        '    IS_THROUGH po passive możemy wziąć TYLKO z tej samej osi,
        '    która ma być gwintowana przez screw
        ' ------------------------------------------------------------
        If carrierSide = oppositeSide Then

            ' 2.1) TARGET SessionHole jest gwintem tej samej osi
            If req.TargetRequest IsNot Nothing AndAlso
           req.TargetRequest.SourceSessionHole IsNot Nothing Then

                ' A target session hole counts only when it is a thread; a hole of any other kind
                ' falls through to the intent logic below.
                Dim targetHole As SessionHole = req.TargetRequest.SourceSessionHole

                If targetHole.HoleKind = RoboJoinHoleKind.Thread Then
                    Return targetHole.IsThrough
                End If
            End If

            ' 2.2) Fallback: logika targetRequest
            If req.TargetRequest Is Nothing Then
                ' Without a target request nothing on the passive side describes the carrier.
                Return False
            End If

            Select Case req.TargetRequest.Intent

                Case RoboJoinTargetHoleIntent.ThreadOnTarget
                    ' A thread intended on the target is through only when the target request
                    ' itself says so; the thread depth and engagement checks below return False
                    ' just as the last line does.
                    If req.TargetRequest.IsThrough Then Return True

                    ' Bez SessionHole nie robimy thru "na ślepo".
                    If req.TargetRequest.ThreadDepthMm > 0 Then Return False
                    If req.TargetRequest.EngagementMm > 0 Then Return False

                    Return False

                Case RoboJoinTargetHoleIntent.ClearanceOnTarget
                    ' Jeżeli TargetRequest zawiera thread depth / engagement,
                    ' to nie jest to przejście na wylot.
                    If req.TargetRequest.ThreadDepthMm > 0 Then Return False
                    If req.TargetRequest.EngagementMm > 0 Then Return False

                    ' A clearance intent with no positive thread depth and no positive engagement
                    ' counts as a through passage: ThreadDepthMm 0 and EngagementMm 0 gives True,
                    ' while EngagementMm 8 gives False.
                    Return True

                Case Else
                    Return False

            End Select
        End If

        ' Reached when the carrier side is neither the active side nor its opposite.
        Return False

    End Function


    ''' <summary>
    ''' Fills the screw window on info. The required length minus the carrier's depth gives a base
    ''' length; the policy's min, preferred and max embedments for nominalD are added to that base,
    ''' limited by how deep the carrier can take the screw. A thread insert length or a recorded
    ''' physical thread depth then caps the window before warnings run and validity is checked. Each
    ''' failure exit after the null checks sets ValidationMessage, and none of them sets
    ''' IsWindowValid.
    ''' </summary>
    Private Sub ApplyJoinScrewCatalogWindowPolicy(
    ctx As RoboHoleExecutionContext,
    req As RoboJoinFastenerRequest,
    info As RoboJoinLengthInfo
)

        If req Is Nothing Then Exit Sub
        If info Is Nothing Then Exit Sub

        ' Negative diameters are clamped to zero, so the single check below catches both zero and
        ' negative input.
        Dim nominalD As Double = Math.Max(0.0, req.NominalDiameterMm)

        If nominalD <= 0 Then
            info.ValidationMessage = "Screw nominal diameter <= 0."
            Exit Sub
        End If

        ' ------------------------------------------------------------
        ' SCREW = GWINT / THREAD_INSERT / CRITICAL CARRIER
        '
        ' Okno długości screw liczymy od głębokości gwintu nośnego:
        '   min / preferred / max embedment z polityki dla nominalD.
        ' ------------------------------------------------------------
        Dim carrierSide As RoboJoinLogicalSide = ResolveJoinScrewCriticalCarrierSide(ctx, req)
        ' These three values depend only on nominalD; for the worked examples below, suppose they
        ' give min 6, preferred 9 and max 12 for nominalD 6.
        Dim minEmbedmentMm As Double = ResolveJoinScrewMinEngagementMm(nominalD)
        Dim preferredEmbedmentMm As Double = ResolveJoinScrewPreferredEngagementMm(nominalD)
        Dim maxGripEmbedmentMm As Double = ResolveJoinScrewMaxEngagementMm(nominalD)
        Dim carrierThrough As Boolean = ResolveJoinScrewCriticalCarrierIsThrough(ctx, req, carrierSide)

        ' This is the depth the screw currently needs inside the carrier, taken from the source or
        ' target embedment in info according to carrierSide.
        Dim carrierDepthMm As Double = ResolveJoinScrewCriticalDepthMm(ctx, req, info, carrierSide)

        ' A through carrier with no measured depth is given the policy minimum so a window can
        ' still be built; a blind carrier with no depth fails at the next check.
        If carrierDepthMm <= 0 AndAlso carrierThrough Then
            carrierDepthMm = minEmbedmentMm
        End If

        ' CriticalCarrierSide is still recorded on this failure, so the debug text shows which
        ' side lacked depth.
        If carrierDepthMm <= 0 Then
            info.ValidationMessage = "Screw critical engagement depth <= 0."
            info.CriticalCarrierSide = carrierSide
            Exit Sub
        End If

        ' The base is the part of the required length outside the carrier. With required 40 and
        ' carrier depth 10 the base is 30; a carrier depth larger than the required length gives
        ' 0, not a negative base.
        Dim baseLengthWithoutCriticalMm As Double =
        Math.Max(0.0, info.RequiredLengthMm - carrierDepthMm)

        info.CriticalCarrierSide = carrierSide
        info.CurrentCriticalDepthMm = carrierDepthMm
        info.BaseLengthWithoutCriticalMm = baseLengthWithoutCriticalMm

        Dim availableCarrierDepthMm As Double
        ' A through carrier is limited only by the policy maximum. For a blind carrier the
        ' measured depth is the limit, so depth 10 with policy max 12 gives an available depth of
        ' 10.
        If carrierThrough Then
            ' Przy współosiowym screw THROUGH grubość belki nie ogranicza
            ' grip-u screw; ogranicza go maksymalny embedment z polityki.
            availableCarrierDepthMm = maxGripEmbedmentMm
        Else
            availableCarrierDepthMm = carrierDepthMm
        End If

        If availableCarrierDepthMm <= 0 Then
            info.ValidationMessage = "Screw available critical depth <= 0."
            Exit Sub
        End If

        ' With available 10 and max 12 the effective depth is 10; with a through carrier both
        ' values are the policy max.
        Dim effectiveCriticalDepthMm As Double =
        Math.Min(maxGripEmbedmentMm, availableCarrierDepthMm)

        If effectiveCriticalDepthMm <= 0 Then
            info.ValidationMessage = "Screw effective critical depth <= 0."
            Exit Sub
        End If

        ' ------------------------------------------------------------
        ' Jeżeli osiągalna głębokość jest poniżej minimum polityki,
        ' okno schodzi do zdegradowanego zakresu; w przeciwnym razie
        ' preferred jest ograniczone do przedziału min..effective.
        ' ------------------------------------------------------------
        If effectiveCriticalDepthMm + 0.001 < minEmbedmentMm Then
            ' The degraded window is used when the reachable depth is below the policy minimum by
            ' more than 0.001 mm. Its minimum drops to the reachable depth or one diameter,
            ' whichever is smaller, and the preferred target is JoinDegradedPreferredEngagementD
            ' times nominalD, clamped into that range. Example: carrier depth 4, nominalD 6,
            ' required 40 gives base 36, min min(4,6)=4 and max 4, so preferred is forced to 4 and
            ' all three catalog lengths are 40.
            Dim degradedMinMm As Double = Math.Min(effectiveCriticalDepthMm, nominalD)
            Dim degradedPreferredTargetMm As Double =
        RoboHoleLimitPolicy.JoinDegradedPreferredEngagementD * nominalD
            Dim degradedPreferredMm As Double =
        ClampJoinValue(degradedPreferredTargetMm, degradedMinMm, effectiveCriticalDepthMm)

            info.MinCriticalEmbedmentMm = degradedMinMm
            info.PreferredCriticalEmbedmentMm = degradedPreferredMm
            info.MaxCriticalEmbedmentMm = effectiveCriticalDepthMm
            info.MinCatalogLengthMm = baseLengthWithoutCriticalMm + degradedMinMm
            info.PreferredCatalogLengthMm = baseLengthWithoutCriticalMm + degradedPreferredMm
            info.MaxCatalogLengthMm = baseLengthWithoutCriticalMm + effectiveCriticalDepthMm
        Else
            ' In the normal window, preferred is the policy value clamped to min..effective. With
            ' base 30, min 6, preferred 9 and effective 10 the catalog lengths are 36, 39 and 40;
            ' if effective were 8, preferred would drop to 8 and the lengths would be 36, 38 and
            ' 38.
            Dim preferredFitMm As Double =
        ClampJoinValue(preferredEmbedmentMm, minEmbedmentMm, effectiveCriticalDepthMm)

            info.MinCriticalEmbedmentMm = minEmbedmentMm
            info.PreferredCriticalEmbedmentMm = preferredFitMm
            info.MaxCriticalEmbedmentMm = effectiveCriticalDepthMm
            info.MinCatalogLengthMm = baseLengthWithoutCriticalMm + minEmbedmentMm
            info.PreferredCatalogLengthMm = baseLengthWithoutCriticalMm + preferredFitMm
            info.MaxCatalogLengthMm = baseLengthWithoutCriticalMm + effectiveCriticalDepthMm
        End If

        ' ------------------------------------------------------------
        ' CRITICAL HOLE PHYSICAL CAP DLA SCREW
        '
        ' Jeżeli SessionHole dla krytycznego gwintu ma zapisaną fizyczną
        ' głębokość, to ogranicza ona górny limit okna.
        ' ------------------------------------------------------------
        Dim threadCriticalSessionHole As SessionHole =
    ResolveJoinCarrierSessionHole(ctx, req, carrierSide)

        ' This physical depth is read from the carrier's session hole as found in the carrier
        ' side's store; only a positive value acts as a cap below.
        Dim threadCriticalPhysicalDepthMm As Double =
    ResolveJoinPhysicalThreadDepthMm(threadCriticalSessionHole)

        ' ------------------------------------------------------------
        ' THREAD_INSERT HARD CAP DLA SCREW
        '
        ' Jeżeli na wierceniu nośnym ustawiony jest Thread_Insert,
        ' to jego długość jest twardym limitem osiągalnego gwintu
        ' krytycznego dla Screw.
        ' ------------------------------------------------------------
        Dim threadInsertScrewHardCapMm As Double =
    ResolveJoinThreadInsertScrewHardCapMm(ctx, req, carrierSide)

        ' These defaults reach the warnings step unchanged when no thread insert is set: the
        ' policy minimum as the lower fit and the policy maximum as the preferred fit.
        Dim minCriticalFitMm As Double = minEmbedmentMm
        Dim preferredCriticalFitMm As Double = maxGripEmbedmentMm
        Dim physicalThreadDepthCapMm As Double = 0.0
        Dim availableThreadDepthForCatalogWindowMm As Double = 0.0

        ' With a thread insert, the insert length is the hard cap, tightened further by a positive
        ' physical depth: insert 10 with physical 8 gives 8. This branch also sets the fit minimum
        ' passed to the warnings to one diameter and uses the capped depth as preferred fit, cap
        ' and available depth.
        If threadInsertScrewHardCapMm > 0.0 Then
            Dim threadInsertCriticalDepthMm As Double = threadInsertScrewHardCapMm

            If threadCriticalPhysicalDepthMm > 0.0 Then
                threadInsertCriticalDepthMm =
            Math.Min(
                threadInsertCriticalDepthMm,
                threadCriticalPhysicalDepthMm)
            End If

            info.AvailableCriticalDepthMm = threadInsertCriticalDepthMm

            ApplyJoinThreadInsertScrewPolicyWindow(
        info,
        nominalD,
        threadInsertCriticalDepthMm)

            minCriticalFitMm = nominalD
            preferredCriticalFitMm = threadInsertCriticalDepthMm
            physicalThreadDepthCapMm = threadInsertCriticalDepthMm
            availableThreadDepthForCatalogWindowMm = threadInsertCriticalDepthMm

            ' The log is written after ApplyJoinThreadInsertScrewPolicyWindow, so the catalog
            ' values shown are the ones that call left on info.
            JoinLog(
        "THREAD INSERT SCREW POLICY | req=" & req.DebugName &
        " | carrier=" & carrierSide.ToString() &
        " | insertLenMm=" & threadInsertScrewHardCapMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | physicalMm=" & threadCriticalPhysicalDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | effectiveMm=" & threadInsertCriticalDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | baseLenMm=" & info.BaseLengthWithoutCriticalMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | minCatalogMm=" & info.MinCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | prefCatalogMm=" & info.PreferredCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | maxCatalogMm=" & info.MaxCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))

        ElseIf threadCriticalPhysicalDepthMm > 0.0 Then

            ' Bez Thread_Insert fizyczna głębokość SessionHole jest
            ' twardym górnym limitem okna katalogowego.
            info.AvailableCriticalDepthMm = threadCriticalPhysicalDepthMm

            ' Without an insert, a positive physical depth sets the physical maximum length as
            ' base plus depth, e.g. 30 + 8 = 38. The floor length is the base plus
            ' JoinCompensationWarningFloorD diameters, and both are passed with the warning text
            ' to the compensation helper.
            Dim physicalMaxLengthMm As Double =
        baseLengthWithoutCriticalMm + threadCriticalPhysicalDepthMm

            Dim lowFallbackFloorLengthMm As Double =
        baseLengthWithoutCriticalMm +
        RoboHoleLimitPolicy.JoinCompensationWarningFloorD * nominalD

            ApplyJoinCatalogWindowCompensationByPhysicalMax(
        info,
        physicalMaxLengthMm,
        lowFallbackFloorLengthMm,
        "Po kompensacji długości realne wejście gwintu spada poniżej 0,5D.")

            physicalThreadDepthCapMm = threadCriticalPhysicalDepthMm
            ' For the catalog window the physical depth is still limited by the policy maximum:
            ' physical 15 with max 12 gives 12, while the cap passed to the warnings stays 15.
            availableThreadDepthForCatalogWindowMm = Math.Min(maxGripEmbedmentMm, threadCriticalPhysicalDepthMm)
        Else
            ' With neither an insert nor a physical depth, the carrier's available depth from
            ' above serves as the cap and, limited by the policy max, as the catalog depth.
            info.AvailableCriticalDepthMm = availableCarrierDepthMm

            physicalThreadDepthCapMm = availableCarrierDepthMm
            availableThreadDepthForCatalogWindowMm = Math.Min(maxGripEmbedmentMm, availableCarrierDepthMm)
        End If

        ' This is called after every window edit above, with info as the branches left it.
        ApplyJoinScrewCriticalDepthWarnings(
        info,
        nominalD,
        minCriticalFitMm,
        preferredCriticalFitMm,
        physicalThreadDepthCapMm,
        availableThreadDepthForCatalogWindowMm)

        ' The window is marked valid only after HasCatalogWindow accepts it; otherwise the message
        ' says why and IsWindowValid is not set.
        If Not info.HasCatalogWindow() Then
            info.ValidationMessage = "Screw catalog window invalid."
            Exit Sub
        End If

        info.IsWindowValid = True
        info.ValidationMessage = "OK"

    End Sub

    ''' <summary>
    ''' Fills the dowel window on info. A projection-like insert context takes the required length
    ''' as the window directly. Otherwise each blind side that has depth adds its own policy
    ''' embedment range on top of the gap. A physical depth from the session holes may then cap the
    ''' window, and the effective critical depth is derived from the final maximum and base before
    ''' validity is checked.
    ''' </summary>
    Private Sub ApplyJoinDowelCatalogWindowPolicy(
        ctx As RoboHoleExecutionContext,
        req As RoboJoinFastenerRequest,
        info As RoboJoinLengthInfo
    )

        If req Is Nothing Then Exit Sub
        If info Is Nothing Then Exit Sub

        ' The target diameter wins over the nominal diameter when both are positive; a
        ' non-positive value is skipped, and if both are non-positive the policy stops with a
        ' message.
        Dim nominalD As Double = 0.0
        If req.TargetDiameterMm > 0.0 Then
            nominalD = req.TargetDiameterMm
        ElseIf req.NominalDiameterMm > 0.0 Then
            nominalD = req.NominalDiameterMm
        End If

        If nominalD <= 0 Then
            info.ValidationMessage = "Dowel nominal diameter <= 0."
            Exit Sub
        End If

        ' ------------------------------------------------------------
        ' JOIN DOWEL STYLE SIDE DECISION
        '
        ' Każda strona kołka ma własne okno embedmentu; strona przelotowa
        ' lub bez głębokości nie dokłada nic do okna.
        ' ------------------------------------------------------------
        Dim sourceEmbedmentMm As Double = Math.Max(0.0, info.SourceEmbedmentMm)
        Dim targetEmbedmentMm As Double = Math.Max(0.0, info.TargetEmbedmentMm)
        ' The source through flag comes from the source session hole, and the target flag from the
        ' target request itself rather than its session hole; a missing hole or request counts as
        ' not through.
        Dim sourceThrough As Boolean = False
        If req.SourceSessionHole IsNot Nothing Then sourceThrough = req.SourceSessionHole.IsThrough
        Dim targetThrough As Boolean = False
        If req.TargetRequest IsNot Nothing Then targetThrough = req.TargetRequest.IsThrough


        Dim minEmbedmentMm As Double = ResolveJoinDowelMinEmbedmentMm(nominalD)
        Dim preferredEmbedmentMm As Double = ResolveJoinDowelPreferredEmbedmentMm(nominalD)
        Dim maxEmbedmentMm As Double = ResolveJoinDowelMaxEmbedmentMm(nominalD)

        ' Only a gap object that reports IsValid contributes, and a negative gap is treated as
        ' zero.
        Dim gapMm As Double = 0.0
        If req.Gap IsNot Nothing AndAlso req.Gap.IsValid() Then
            gapMm = Math.Max(0.0, req.Gap.GapMm)
        End If

        ' The projection branch is taken only when the required length is positive; with a
        ' required length of 0 the per-side branch runs even in a projection-like context.
        If IsProjectionLikeInsertContext(ctx) AndAlso info.RequiredLengthMm > 0.0 Then
            ' Projection-insert: min/pref/max są całkowitymi długościami
            ' wyznaczonymi z wymaganej długości i nominalD.
            Dim projectedFasteningLengthMm As Double = Math.Max(0.0, info.RequiredLengthMm)
            ' This is the sum of both embedments, falling back to the whole required length when
            ' that sum is zero, in which case the base becomes 0.
            Dim mixedPhysicalGeometryRays As Double = Math.Max(0.0, info.SourceEmbedmentMm) + Math.Max(0.0, info.TargetEmbedmentMm)
            If mixedPhysicalGeometryRays <= 0.0 Then mixedPhysicalGeometryRays = projectedFasteningLengthMm
            ' Example: required 30, nominalD 8, embedments 10 and 12. Min catalog is 30 - 8 = 22,
            ' preferred and max are 30, current and available depth are 22, base is 8, effective
            ' depth is 30 - 8 = 22, and effective depth in diameters is 2.75. In this branch the
            ' critical embedment fields hold whole lengths, not embedments.
            Dim projectedCriticalEmbedmentMm As Double = Math.Max(0.0, projectedFasteningLengthMm - nominalD)
            Dim projectedPreferredLengthMm As Double = projectedFasteningLengthMm
            Dim projectedMaxLengthMm As Double = projectedFasteningLengthMm
            info.CriticalCarrierSide = RoboJoinLogicalSide.Unknown
            info.AvailableCriticalDepthMm = mixedPhysicalGeometryRays
            info.MinCriticalEmbedmentMm = projectedCriticalEmbedmentMm
            info.PreferredCriticalEmbedmentMm = projectedPreferredLengthMm
            info.MaxCriticalEmbedmentMm = projectedMaxLengthMm
            info.CurrentCriticalDepthMm = mixedPhysicalGeometryRays
            info.BaseLengthWithoutCriticalMm = Math.Max(0.0, projectedFasteningLengthMm - mixedPhysicalGeometryRays)
            info.MinCatalogLengthMm = projectedCriticalEmbedmentMm
            info.PreferredCatalogLengthMm = projectedPreferredLengthMm
            info.MaxCatalogLengthMm = projectedMaxLengthMm
            info.EffectiveCriticalDepthMm = Math.Max(0.0, info.MaxCatalogLengthMm - info.BaseLengthWithoutCriticalMm)
            If nominalD > 0.0 Then info.EffectiveCriticalDepthD = info.EffectiveCriticalDepthMm / nominalD Else info.EffectiveCriticalDepthD = 0.0
            info.IsWindowValid = True
            info.ValidationMessage = "OK"
            JoinLog(
            "PROJ-INSERT GWINT DOWEL WINDOW | physical-capped window | req=" & req.DebugName &
            " | requiredMm=" & projectedFasteningLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | minMm=" & info.MinCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | prefMm=" & info.PreferredCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | maxMm=" & info.MaxCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | sourceEmbedMm=" & info.SourceEmbedmentMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | targetEmbedMm=" & info.TargetEmbedmentMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
        Else
            ' A side is critical only when it is blind and has more than 0.001 mm of embedment; a
            ' through side, or one without depth, adds nothing to the window.
            Dim sourceIsThreadInsertCritical As Boolean = (Not sourceThrough AndAlso sourceEmbedmentMm > 0.001)
            Dim targetIsThreadInsertCritical As Boolean = (Not targetThrough AndAlso targetEmbedmentMm > 0.001)

            ' With no critical side, the window is the plain policy range on top of the gap: gap 1
            ' with min 10, preferred 15 and max 20 gives 11, 16 and 21.
            If Not sourceIsThreadInsertCritical AndAlso Not targetIsThreadInsertCritical Then
                info.CriticalCarrierSide = RoboJoinLogicalSide.Unknown
                info.AvailableCriticalDepthMm = 0.0
                info.MinCriticalEmbedmentMm = minEmbedmentMm
                info.PreferredCriticalEmbedmentMm = preferredEmbedmentMm
                info.MaxCriticalEmbedmentMm = maxEmbedmentMm
                info.MinCatalogLengthMm = gapMm + minEmbedmentMm
                info.PreferredCatalogLengthMm = gapMm + preferredEmbedmentMm
                info.MaxCatalogLengthMm = gapMm + maxEmbedmentMm
            Else
                ' Each critical side adds the policy minimum, a maximum limited by its own
                ' embedment, and a preferred value clamped between those two; a non-critical side
                ' adds zeros. Example: gap 1, policy 10/15/20, blind source 18 and through target
                ' give a source range of 10..18 with preferred 15, so the catalog lengths are 11,
                ' 16 and 19.
                Dim sourceMinExtraMm As Double = If(sourceIsThreadInsertCritical, minEmbedmentMm, 0.0)
                Dim sourcePreferredExtraMm As Double = 0.0
                Dim sourceMaxExtraMm As Double = If(sourceIsThreadInsertCritical, Math.Min(maxEmbedmentMm, sourceEmbedmentMm), 0.0)

                Dim targetMinExtraMm As Double = If(targetIsThreadInsertCritical, minEmbedmentMm, 0.0)
                Dim targetPreferredExtraMm As Double = 0.0
                Dim targetMaxExtraMm As Double = If(targetIsThreadInsertCritical, Math.Min(maxEmbedmentMm, targetEmbedmentMm), 0.0)

                ' A critical side whose embedment is below the policy minimum by more than 0.001
                ' mm stops the policy, with that side's depth recorded as available; the source
                ' side is checked first.
                If sourceIsThreadInsertCritical AndAlso
       sourceMaxExtraMm + 0.001 < sourceMinExtraMm Then
                    info.ValidationMessage = "Dowel source embedment depth is smaller than policy minimum."
                    info.AvailableCriticalDepthMm = sourceEmbedmentMm
                    Exit Sub
                End If

                If targetIsThreadInsertCritical AndAlso
       targetMaxExtraMm + 0.001 < targetMinExtraMm Then
                    info.ValidationMessage = "Dowel target embedment depth is smaller than policy minimum."
                    info.AvailableCriticalDepthMm = targetEmbedmentMm
                    Exit Sub
                End If

                ' Because clamping happens after the checks above, max is at least min minus
                ' 0.001; if max is just below min, ClampJoinValue returns min.
                If sourceIsThreadInsertCritical Then
                    sourcePreferredExtraMm =
            ClampJoinValue(
                preferredEmbedmentMm,
                sourceMinExtraMm,
                sourceMaxExtraMm)
                End If

                If targetIsThreadInsertCritical Then
                    targetPreferredExtraMm =
            ClampJoinValue(
                preferredEmbedmentMm,
                targetMinExtraMm,
                targetMaxExtraMm)
                End If

                info.CriticalCarrierSide = RoboJoinLogicalSide.Unknown

                ' The available depth is the shallower side when both sides are critical,
                ' otherwise the critical side's own embedment.
                If sourceIsThreadInsertCritical AndAlso targetIsThreadInsertCritical Then
                    info.AvailableCriticalDepthMm = Math.Min(sourceEmbedmentMm, targetEmbedmentMm)
                ElseIf sourceIsThreadInsertCritical Then
                    info.AvailableCriticalDepthMm = sourceEmbedmentMm
                ElseIf targetIsThreadInsertCritical Then
                    info.AvailableCriticalDepthMm = targetEmbedmentMm
                Else
                    info.AvailableCriticalDepthMm = 0.0
                End If

                ' The critical fields report the larger side, while the catalog lengths below sum
                ' both sides. Two blind sides of 18 and 12 with policy 10/15/20 give max extras 18
                ' and 12, so MaxCriticalEmbedmentMm is 18 and the max catalog length is gap + 30.
                info.MinCriticalEmbedmentMm = Math.Max(sourceMinExtraMm, targetMinExtraMm)
                info.PreferredCriticalEmbedmentMm = Math.Max(sourcePreferredExtraMm, targetPreferredExtraMm)
                info.MaxCriticalEmbedmentMm = Math.Max(sourceMaxExtraMm, targetMaxExtraMm)

                info.MinCatalogLengthMm =
        gapMm + sourceMinExtraMm + targetMinExtraMm
                info.PreferredCatalogLengthMm =
        gapMm + sourcePreferredExtraMm + targetPreferredExtraMm
                info.MaxCatalogLengthMm =
        gapMm + sourceMaxExtraMm + targetMaxExtraMm
            End If

            ' The current depth is the sum of both embedments regardless of the through flags; the
            ' base is the rest of the required length and is never negative.
            Dim currentCriticalDepthMm As Double =
        Math.Max(0.0, info.SourceEmbedmentMm) +
        Math.Max(0.0, info.TargetEmbedmentMm)

            Dim baseLengthWithoutCriticalMm As Double =
        Math.Max(0.0, info.RequiredLengthMm - currentCriticalDepthMm)

            info.CurrentCriticalDepthMm = currentCriticalDepthMm
            info.BaseLengthWithoutCriticalMm = baseLengthWithoutCriticalMm

            ' ------------------------------------------------------------
            ' KOMPENSACJA DOWEL
            '
            ' Dostępna fizyczna głębokość kołka ogranicza górę okna;
            ' poniżej progu ostrzegawczego okno dostaje ostrzeżenie.
            ' ------------------------------------------------------------
            Dim compensationAvailableCriticalDepthMm As Double =
    ResolveJoinDowelCompensationAvailableMm(ctx, req)

            ' A physical depth replaces the available depth and caps the window only when both it
            ' and the required length are positive; the maximum length passed on is base plus that
            ' depth, e.g. 8 + 20 = 28.
            If compensationAvailableCriticalDepthMm > 0.0 AndAlso
   info.RequiredLengthMm > 0.0 Then

                info.AvailableCriticalDepthMm = compensationAvailableCriticalDepthMm

                Dim typicalFitMaxLengthMm As Double =
        baseLengthWithoutCriticalMm +
        compensationAvailableCriticalDepthMm

                Dim lowFallbackFloorLengthMm As Double =
        baseLengthWithoutCriticalMm +
        RoboHoleLimitPolicy.JoinCompensationWarningFloorD * nominalD

                ApplyJoinCatalogWindowCompensationByPhysicalMax(
            info,
            typicalFitMaxLengthMm,
            lowFallbackFloorLengthMm,
            "Po kompensacji długości realne osadzenie kołka spada poniżej 0,5D.")

            End If

            ' The effective depth is what the maximum length leaves after the base: max 21 with
            ' base 1 gives 20, and dividing by nominalD 8 gives 2.5 diameters.
            info.EffectiveCriticalDepthMm =
        Math.Max(0.0, info.MaxCatalogLengthMm - info.BaseLengthWithoutCriticalMm)

            If nominalD > 0.0 Then
                info.EffectiveCriticalDepthD = info.EffectiveCriticalDepthMm / nominalD
            Else
                info.EffectiveCriticalDepthD = 0.0
            End If

            ' The projection branch above sets IsWindowValid without this check; here only a
            ' window that HasCatalogWindow accepts is marked valid.
            If Not info.HasCatalogWindow() Then
                info.ValidationMessage = "Dowel catalog window invalid."
                Exit Sub
            End If

            info.IsWindowValid = True
            info.ValidationMessage = "OK"
        End If
    End Sub

    ''' <summary>
    ''' Picks which side carries the screw's thread. A thread-kind source hole makes the active side
    ''' the carrier; otherwise a target request with a thread or clearance intent makes the opposite
    ''' side the carrier. Without a context the active side is Unknown, so both routes return
    ''' Unknown.
    ''' </summary>
    Private Function ResolveJoinScrewCriticalCarrierSide(
    ctx As RoboHoleExecutionContext,
    req As RoboJoinFastenerRequest
) As RoboJoinLogicalSide

        If req Is Nothing Then
            Return RoboJoinLogicalSide.Unknown
        End If

        Dim activeSide = RoboJoinLogicalSide.Unknown
        If ctx IsNot Nothing Then
            activeSide = ctx.ActiveJoinSourceSide
            If activeSide = RoboJoinLogicalSide.Unknown Then
                activeSide = ResolveActiveJoinSourceSide(ctx)
            End If
        End If

        ' ------------------------------------------------------------
        ' SCREW / GWINT / THREAD_INSERT
        '
        '   - aktywne wiercenie nośne to sam source jako GWINT,
        '   - w przeciwnym razie nośna jest strona przeciwległa.
        ' ------------------------------------------------------------
        If req.SourceSessionHole IsNot Nothing AndAlso
       req.SourceSessionHole.HoleKind = RoboJoinHoleKind.Thread Then
            Return activeSide
        End If

        ' Other target intents, or a missing target request, leave the carrier Unknown.
        If req.TargetRequest IsNot Nothing Then
            Select Case req.TargetRequest.Intent

                Case RoboJoinTargetHoleIntent.ThreadOnTarget,
                 RoboJoinTargetHoleIntent.ClearanceOnTarget

                    Return ResolveJoinOppositeLogicalSide(activeSide)

            End Select
        End If

        Return RoboJoinLogicalSide.Unknown

    End Function

    ''' <summary>
    ''' Estimates the physical depth available to a dowel from its source hole and the matching
    ''' passive-side hole. The passive hole is looked up in the passive side's store by SessionId,
    ''' then by the lowest mount-reference match score, and otherwise falls back to the target's own
    ''' session hole. The source and passive depths are then combined according to their through
    ''' flags. The function returns 0 without a context or request.
    ''' </summary>
    Private Function ResolveJoinDowelCompensationAvailableMm(
        ctx As RoboHoleExecutionContext,
        req As RoboJoinFastenerRequest
    ) As Double

        If ctx Is Nothing Then Return 0.0
        If req Is Nothing Then Return 0.0

        Dim activeSide As RoboJoinLogicalSide = ctx.ActiveJoinSourceSide
        If activeSide = RoboJoinLogicalSide.Unknown Then
            activeSide = ResolveActiveJoinSourceSide(ctx)
        End If

        Dim passiveSide As RoboJoinLogicalSide =
        ResolveJoinOppositeLogicalSide(activeSide)

        ' Only dowel-kind holes are used; a hole of any other kind leaves that side Nothing.
        Dim sourceDowel As SessionHole = Nothing
        If req.SourceSessionHole IsNot Nothing AndAlso
       req.SourceSessionHole.HoleKind = RoboJoinHoleKind.Dowel Then
            sourceDowel = req.SourceSessionHole
        End If

        Dim targetDowel As SessionHole = Nothing
        If req.TargetRequest IsNot Nothing AndAlso
       req.TargetRequest.SourceSessionHole IsNot Nothing AndAlso
       req.TargetRequest.SourceSessionHole.HoleKind = RoboJoinHoleKind.Dowel Then
            targetDowel = req.TargetRequest.SourceSessionHole
        End If

        Dim passiveDowel As SessionHole = Nothing

        If targetDowel IsNot Nothing Then

            ' The store lookup runs only when a dowel target hole exists; a missing or empty store
            ' goes straight to the fallback.
            Dim passiveStore = GetJoinSessionStore(passiveSide)
            If passiveStore IsNot Nothing AndAlso
           passiveStore.Count > 0 Then

                ' 1) Najpierw: passive SH o tym samym SessionId.
                If Not String.IsNullOrWhiteSpace(targetDowel.SessionId) Then
                    For Each sh In passiveStore
                        If sh Is Nothing Then Continue For
                        If sh.HoleKind <> RoboJoinHoleKind.Dowel Then Continue For

                        ' The SessionId comparison ignores case and surrounding white space, and
                        ' the first dowel hole that matches is used.
                        If String.Equals(
                        If(sh.SessionId, "").Trim(),
                        If(targetDowel.SessionId, "").Trim(),
                        StringComparison.OrdinalIgnoreCase) Then
                            passiveDowel = sh
                            Exit For
                        End If
                    Next
                End If

                ' 2) Potem: najlepiej dopasowany passive SH dla tej samej osi.
                If passiveDowel Is Nothing Then

                    Dim passiveBestSh As SessionHole = Nothing
                    Dim passiveBestScore As Double = Double.MaxValue

                    For Each sh In passiveStore
                        If sh Is Nothing Then Continue For
                        If sh.HoleKind <> RoboJoinHoleKind.Dowel Then Continue For

                        Dim score As Double = 0.0
                        If Not TryGetJoinMountRefMatchScore(targetDowel, sh, score) Then Continue For

                        ' Only a strictly lower score replaces the best, so on equal scores the
                        ' earlier store entry is kept; holes for which no score is produced are
                        ' skipped.
                        If score < passiveBestScore Then
                            passiveBestScore = score
                            passiveBestSh = sh
                        End If
                    Next

                    passiveDowel = passiveBestSh
                End If
            End If

            ' 3) Fallback: sam target SH.
            If passiveDowel Is Nothing Then
                ' With no match in the store, the target hole itself supplies the passive depth
                ' and through flag.
                passiveDowel = targetDowel
            End If
        End If

        Dim sourceDepthMm As Double =
        ResolveJoinPhysicalDowelDepthMm(sourceDowel)

        Dim passiveDepthMm As Double =
        ResolveJoinPhysicalDowelDepthMm(passiveDowel)

        Dim sourceIsThrough As Boolean = False
        Dim passiveIsThrough As Boolean = False

        If sourceDowel IsNot Nothing Then
            sourceIsThrough = sourceDowel.IsThrough
        End If

        If passiveDowel IsNot Nothing Then
            passiveIsThrough = passiveDowel.IsThrough
        End If

        ' When both sides are through, the result comes from MinPositiveJoin of the two depths.
        If sourceIsThrough AndAlso passiveIsThrough Then
            Return MinPositiveJoin(sourceDepthMm, passiveDepthMm)
        End If

        ' When exactly one side is through, only the other side's depth counts: a through source
        ' with a blind passive hole of 15 gives 15.
        If sourceIsThrough AndAlso Not passiveIsThrough Then
            Return Math.Max(0.0, passiveDepthMm)
        End If

        If Not sourceIsThrough AndAlso passiveIsThrough Then
            Return Math.Max(0.0, sourceDepthMm)
        End If

        ' When both sides are blind their depths add, e.g. 12 + 15 = 27; a negative depth counts
        ' as 0 here.
        Return Math.Max(0.0, sourceDepthMm) + Math.Max(0.0, passiveDepthMm)

    End Function

    ''' <summary>
    ''' Returns the depth the screw needs in its carrier: info's source embedment when the carrier
    ''' is the active side, or its target embedment when the carrier is the opposite side. If that
    ''' embedment is not positive, or the carrier is Unknown, the only positive embedment is used,
    ''' and otherwise the larger of the two.
    ''' </summary>
    Private Function ResolveJoinScrewCriticalDepthMm(
    ctx As RoboHoleExecutionContext,
    req As RoboJoinFastenerRequest,
    info As RoboJoinLengthInfo,
    carrierSide As RoboJoinLogicalSide
) As Double

        If req Is Nothing Then Return 0.0
        If info Is Nothing Then Return 0.0

        Dim activeSide = RoboJoinLogicalSide.Unknown
        If ctx IsNot Nothing Then
            activeSide = ctx.ActiveJoinSourceSide
            If activeSide = RoboJoinLogicalSide.Unknown Then
                activeSide = ResolveActiveJoinSourceSide(ctx)
            End If
        End If

        Dim oppositeSide As RoboJoinLogicalSide =
        ResolveJoinOppositeLogicalSide(activeSide)

        If carrierSide <> RoboJoinLogicalSide.Unknown Then
            If carrierSide = activeSide AndAlso
           info.SourceEmbedmentMm > 0.0 Then
                Return info.SourceEmbedmentMm
            End If

            If carrierSide = oppositeSide AndAlso
           info.TargetEmbedmentMm > 0.0 Then
                Return info.TargetEmbedmentMm
            End If
        End If

        If info.TargetEmbedmentMm > 0.0 AndAlso
       info.SourceEmbedmentMm <= 0.0 Then
            Return info.TargetEmbedmentMm
        End If

        If info.SourceEmbedmentMm > 0.0 AndAlso
       info.TargetEmbedmentMm <= 0.0 Then
            Return info.SourceEmbedmentMm
        End If

        ' Example: an Unknown carrier with source 6 and target 14 gives 14. Both embedments at
        ' zero give 0, which stops the screw policy unless the carrier is through.
        Return Math.Max(info.SourceEmbedmentMm, info.TargetEmbedmentMm)

    End Function

    ''' <summary>
    ''' Maps SideA and SideB to each other; Unknown and any other value map to Unknown, which
    ''' callers treat as no side.
    ''' </summary>
    Private Function ResolveJoinOppositeLogicalSide(
        side As RoboJoinLogicalSide
    ) As RoboJoinLogicalSide

        Select Case side
            Case RoboJoinLogicalSide.SideA
                Return RoboJoinLogicalSide.SideB

            Case RoboJoinLogicalSide.SideB
                Return RoboJoinLogicalSide.SideA

            Case Else
                Return RoboJoinLogicalSide.Unknown
        End Select

    End Function

    ''' <summary>
    ''' Limits value to the range minValue..maxValue. An inverted range returns minValue, e.g.
    ''' ClampJoinValue(9, 6, 4) gives 6.
    ''' </summary>
    Private Function ClampJoinValue(
        value As Double,
        minValue As Double,
        maxValue As Double
    ) As Double

        If maxValue < minValue Then Return minValue
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value

    End Function

    ''' <summary>
    ''' Builds a one-line summary of the request and its window for JoinLog. Numbers use the
    ''' invariant culture with up to three decimals, so 38.5 prints as 38.5 and 12 as 12.
    ''' </summary>
    Private Function BuildJoinLengthWindowDebugText(
        req As RoboJoinFastenerRequest,
        info As RoboJoinLengthInfo
    ) As String

        If req Is Nothing Then
            Return "JOIN LENGTH WINDOW | req = Nothing"
        End If

        If info Is Nothing Then
            Return "JOIN LENGTH WINDOW | info = Nothing"
        End If

        Return "JOIN LENGTH WINDOW | req=" & req.DebugName &
        " | kind=" & req.Kind.ToString &
        " | required=" & info.RequiredLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | min=" & info.MinCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | pref=" & info.PreferredCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | max=" & info.MaxCatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | carrier=" & info.CriticalCarrierSide.ToString &
        " | avail=" & info.AvailableCriticalDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | currentCrit=" & info.CurrentCriticalDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | effCrit=" & info.EffectiveCriticalDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | effCritD=" & info.EffectiveCriticalDepthD.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | valid=" & info.IsWindowValid.ToString() &
        " | msg=" & info.ValidationMessage &
        " | warn=" & info.WarningMessage

    End Function

    ''' <summary>
    ''' Finds the session hole that stands for the carrier: the request's source hole when the
    ''' carrier is the active side, otherwise the target request's hole. That hole is looked up in
    ''' the carrier side's store, first by SessionId and then by the lowest mount-reference match
    ''' score; the matching store entry is returned if there is one, and the request's own hole
    ''' otherwise.
    ''' </summary>
    Private Function ResolveJoinCarrierSessionHole(
    ctx As RoboHoleExecutionContext,
    req As RoboJoinFastenerRequest,
    carrierSide As RoboJoinLogicalSide
) As SessionHole

        If ctx Is Nothing Then Return Nothing
        If req Is Nothing Then Return Nothing
        If carrierSide = RoboJoinLogicalSide.Unknown Then Return Nothing

        Dim activeSide As RoboJoinLogicalSide = ctx.ActiveJoinSourceSide
        If activeSide = RoboJoinLogicalSide.Unknown Then
            activeSide = ResolveActiveJoinSourceSide(ctx)
        End If

        Dim carrierHole As SessionHole = Nothing

        If carrierSide = activeSide Then
            carrierHole = req.SourceSessionHole
        ElseIf req.TargetRequest IsNot Nothing Then
            carrierHole = req.TargetRequest.SourceSessionHole
        End If

        If carrierHole Is Nothing Then Return Nothing

        Dim store = GetJoinSessionStore(carrierSide)
        If store Is Nothing OrElse store.Count = 0 Then
            Return carrierHole
        End If

        ' Unlike the dowel lookup, this SessionId match accepts a hole of any kind.
        If Not String.IsNullOrWhiteSpace(carrierHole.SessionId) Then
            For Each sh In store
                If sh Is Nothing Then Continue For

                If String.Equals(
                If(sh.SessionId, "").Trim(),
                If(carrierHole.SessionId, "").Trim(),
                StringComparison.OrdinalIgnoreCase) Then

                    Return sh
                End If
            Next
        End If

        Dim bestHole As SessionHole = Nothing
        Dim bestScore As Double = Double.MaxValue

        ' On equal scores the first entry with the lowest score is kept.
        For Each sh In store
            If sh Is Nothing Then Continue For

            Dim score As Double = 0.0
            If Not TryGetJoinMountRefMatchScore(carrierHole, sh, score) Then
                Continue For
            End If

            If score < bestScore Then
                bestScore = score
                bestHole = sh
            End If
        Next

        If bestHole IsNot Nothing Then Return bestHole

        Return carrierHole

    End Function

    ''' <summary>
    ''' Builds a length info for a screw or dowel request, returning Nothing for a missing context
    ''' or request or for any other fastener kind. Projection-insert slot contexts are handed to
    ''' BuildProjectionInsertSlotLengthInfo and return without the rounding and logging below.
    ''' </summary>
    Private Function BuildJoinLengthInfoFromFastenerRequest(
        ctx As RoboHoleExecutionContext,
        req As RoboJoinFastenerRequest
    ) As RoboJoinLengthInfo

        If ctx Is Nothing Then Return Nothing
        If req Is Nothing Then Return Nothing

        If IsProjectionInsertSlotContext(ctx) Then
            Return BuildProjectionInsertSlotLengthInfo(ctx, req)
        End If

        Dim info As New RoboJoinLengthInfo()
        Dim gapMm As Double = 0.0
        If req.Gap IsNot Nothing AndAlso req.Gap.IsValid() Then
            gapMm = Math.Max(0.0, req.Gap.GapMm)
        End If

        Select Case req.Kind
            Case RoboJoinFastenerKind.Screw
                Dim sourceEmbedmentMm As Double = ResolveJoinSourceScrewEmbedmentMm(req)
                Dim targetEmbedmentMm As Double = ResolveJoinTargetScrewEmbedmentMm(ctx, req)
                ' A negative head/washer stack counts as 0.
                Dim headWasherStackMm As Double = Math.Max(0.0, req.HeadWasherStackMm)

                info.SourceEmbedmentMm = sourceEmbedmentMm
                info.TargetEmbedmentMm = targetEmbedmentMm
                ' For screws the engagement is the target-side embedment alone, while the required
                ' length adds gap, both embedments and the stack: gap 1, source 0, target 12 and
                ' stack 3 give 16.
                info.EngagementMm = targetEmbedmentMm
                info.RequiredLengthMm = gapMm + sourceEmbedmentMm + targetEmbedmentMm + headWasherStackMm

                If headWasherStackMm > 0.0 Then
                    JoinLog(
        "[JOIN] REGULATION LENGTH ADD | req=" & req.DebugName &
        " | washerStackMm=" & headWasherStackMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | requiredAfterAdd=" & info.RequiredLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
                End If

            Case RoboJoinFastenerKind.Dowel
                Dim sourceEmbedmentMm As Double = ResolveJoinSourceDowelEmbedmentMm(ctx, req)
                Dim targetEmbedmentMm As Double = ResolveJoinTargetDowelEmbedmentMm(ctx, req)

                info.SourceEmbedmentMm = sourceEmbedmentMm
                info.TargetEmbedmentMm = targetEmbedmentMm
                info.EngagementMm = 0.0
                ' Dowels have no engagement, and their required length is the gap plus both
                ' embedments.
                info.RequiredLengthMm = gapMm + sourceEmbedmentMm + targetEmbedmentMm

            Case Else
                Return Nothing
        End Select

        ' Rounding runs after the policy, so the whole-millimetre window is derived from the
        ' unrounded values.
        ApplyJoinCatalogWindowPolicy(ctx, req, info)

        NormalizeJoinCatalogWindowToWholeMillimeters(info)
        JoinLog(BuildJoinLengthWindowDebugText(req, info))
        Return info
    End Function

    ''' <summary>
    ''' Rounds the required, min, preferred and max lengths up to whole millimetres, then restores
    ''' min &lt;= preferred &lt;= max. Values of 0 or less are left as they are and take no part in
    ''' the ordering checks.
    ''' </summary>
    Private Sub NormalizeJoinCatalogWindowToWholeMillimeters(
    info As RoboJoinLengthInfo
)

        If info Is Nothing Then Exit Sub

        ' ------------------------------------------------------------
        ' FINAL RULE:
        ' Catalog length windows are whole mm values.
        ' Every final JOIN catalog length is normalized UP
        ' to an integer mm value.
        '
        ' Examples:
        '   11,16 -> 12
        '   14,59 -> 15
        '   16,00 -> 16
        ' ------------------------------------------------------------
        If info.RequiredLengthMm > 0.0 Then
            ' Subtracting 0.000001 stops a value that is whole apart from a tiny floating-point
            ' excess from jumping a millimetre: 16.0000004 becomes 16, while 16.01 becomes 17.
            info.RequiredLengthMm = Math.Ceiling(info.RequiredLengthMm - 0.000001)
        End If

        If info.MinCatalogLengthMm > 0.0 Then
            info.MinCatalogLengthMm = Math.Ceiling(info.MinCatalogLengthMm - 0.000001)
        End If

        If info.PreferredCatalogLengthMm > 0.0 Then
            info.PreferredCatalogLengthMm = Math.Ceiling(info.PreferredCatalogLengthMm - 0.000001)
        End If

        If info.MaxCatalogLengthMm > 0.0 Then
            info.MaxCatalogLengthMm = Math.Ceiling(info.MaxCatalogLengthMm - 0.000001)
        End If

        ' The ordering fixes run after rounding: min 36, preferred 35 and max 40 become 36, 36 and
        ' 40. The next check then raises a max that is below preferred up to preferred.
        If info.MinCatalogLengthMm > 0.0 AndAlso
       info.PreferredCatalogLengthMm > 0.0 AndAlso
       info.PreferredCatalogLengthMm < info.MinCatalogLengthMm Then
            info.PreferredCatalogLengthMm = info.MinCatalogLengthMm
        End If

        If info.PreferredCatalogLengthMm > 0.0 AndAlso
       info.MaxCatalogLengthMm > 0.0 AndAlso
       info.MaxCatalogLengthMm < info.PreferredCatalogLengthMm Then
            info.MaxCatalogLengthMm = info.PreferredCatalogLengthMm
        End If

        ' This is needed when preferred is 0 or less and so skipped by both checks above; a max
        ' below min then sets both max and preferred to min, e.g. min 20, preferred 0 and max 18
        ' become 20, 20 and 20.
        If info.MinCatalogLengthMm > 0.0 AndAlso
       info.MaxCatalogLengthMm > 0.0 AndAlso
       info.MaxCatalogLengthMm < info.MinCatalogLengthMm Then
            info.MaxCatalogLengthMm = info.MinCatalogLengthMm
            info.PreferredCatalogLengthMm = info.MinCatalogLengthMm
        End If

    End Sub

    ''' <summary>
    ''' Source embedment for a screw counts only when the source hole is a thread; a missing source
    ''' hole, or one of any other kind, gives 0, and a thread hole's usable depth is resolved with
    ''' the request's nominal diameter.
    ''' </summary>
    Private Function ResolveJoinSourceScrewEmbedmentMm(
        req As RoboJoinFastenerRequest
) As Double

        If req Is Nothing Then Return 0.0
        If req.SourceSessionHole Is Nothing Then Return 0.0

        Dim sh = req.SourceSessionHole

        If sh.HoleKind <> RoboJoinHoleKind.Thread Then
            Return 0.0
        End If

        Return ResolveJoinUsableThreadDepthMmFromSessionHole(
        sh,
        req.NominalDiameterMm)

    End Function

End Class
