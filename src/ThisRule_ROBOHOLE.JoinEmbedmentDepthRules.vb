' Computes how deep a join fastener can sit in its source and target holes, and turns those depths
' into catalog length windows on a RoboJoinLengthInfo. Each depth resolver walks an ordered
' fallback chain. It tries seed session hole geometry first, preferring the opposite seed over the
' target's own source hole, then request values, then context defaults. It returns 0.0 when
' nothing positive is found, and callers test for that. The window methods change the passed
' RoboJoinLengthInfo in place and keep the preferred length clamped between min and max. The
' thread insert cap and the Gwint fit fastener read results cached earlier in
' _joinThreadInsertLastPreResolution and _joinGwintFitLastPreResolution, so those fields must
' already be filled.
Imports System.Globalization
Partial Public Class ThisRule_ROBOHOLE

    ''' <summary>
    ''' Returns the screw embedment depth on the target side. If the seed hole counts as threaded,
    ''' its geometry is tried first. When the seed is missing, not threaded, or has no positive
    ''' depth, the result comes from the target request's intent. Example: intent ThreadOnTarget, no
    ''' thread or engagement depth, through target, nominal 6 mm gives 12 mm. Any intent other than
    ''' ThreadOnTarget or ClearanceOnTarget ends at 0.0.
    ''' </summary>
    Private Function ResolveJoinTargetScrewEmbedmentMm(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal req As RoboJoinFastenerRequest) As Double

        If ctx Is Nothing Then Return 0.0
        If req Is Nothing Then Return 0.0
        If req.TargetRequest Is Nothing Then Return 0.0

        Dim targetSeed As SessionHole = Nothing
        If req.TargetRequest IsNot Nothing Then
            If req.TargetRequest.OppositeSeedSessionHole IsNot Nothing Then
                targetSeed = req.TargetRequest.OppositeSeedSessionHole
            Else
                targetSeed = req.TargetRequest.SourceSessionHole
            End If
        End If
        If targetSeed IsNot Nothing Then
            Dim isThread As Boolean = False

            ' A hole counts as threaded either by its kind or by any non-blank ThreadDesignation,
            ' so a hole whose kind is not Thread can still take the thread path.
            If targetSeed.HoleKind = RoboJoinHoleKind.Thread Then
                isThread = True
            ElseIf Not String.IsNullOrWhiteSpace(If(targetSeed.ThreadDesignation, "").Trim()) Then
                isThread = True
            End If

            If isThread Then
                ' The usable depth from the session hole helper wins whenever it is positive. The
                ' raw hole fields below are used only when it gives zero.
                Dim threadUsableDepthMm As Double =
                ResolveJoinUsableThreadDepthMmFromSessionHole(targetSeed, req.NominalDiameterMm)

                If threadUsableDepthMm > 0.0 Then
                    Return threadUsableDepthMm
                End If

                ' A through seed uses its available depth as is. A blind seed first passes its
                ' available depth through NormalizeJoinBlindThreadUsableDepthMm, then falls back
                ' to the stored thread depth and then the engagement.
                If targetSeed.IsThrough Then
                    If targetSeed.AvailableHoleDepthMm > 0.0 Then
                        Return Math.Max(0.0, targetSeed.AvailableHoleDepthMm)
                    End If
                Else
                    If targetSeed.AvailableHoleDepthMm > 0.0 Then
                        Dim normalizedBlindThreadUsableDepthMm As Double =
                        NormalizeJoinBlindThreadUsableDepthMm(targetSeed.AvailableHoleDepthMm)

                        If normalizedBlindThreadUsableDepthMm > 0.0 Then
                            Return normalizedBlindThreadUsableDepthMm
                        End If
                    End If
                    If targetSeed.ThreadDepthMm > 0.0 Then
                        Return targetSeed.ThreadDepthMm
                    End If

                    If targetSeed.EngagementMm > 0.0 Then
                        Return targetSeed.EngagementMm
                    End If
                End If
            End If
        End If

            ' Reached when the seed path returned nothing. Request values are used from here on,
            ' and the seed is no longer consulted.
            Select Case req.TargetRequest.Intent

                Case RoboJoinTargetHoleIntent.ThreadOnTarget
                    If req.TargetRequest.ThreadDepthMm > 0.0 Then
                        Return req.TargetRequest.ThreadDepthMm
                    End If

                    If req.TargetRequest.EngagementMm > 0.0 Then
                        Return req.TargetRequest.EngagementMm
                    End If

                    ' With no explicit depth, a through target uses twice the nominal diameter (M8
                    ' gives 16 mm). A blind target uses the context's TapDepthMm instead.
                    If req.TargetRequest.IsThrough Then
                        If req.NominalDiameterMm > 0.0 Then
                            Return req.NominalDiameterMm * 2.0
                        End If
                        Return 0.0
                    End If

                    If ctx.Req IsNot Nothing AndAlso ctx.Req.TapDepthMm > 0.0 Then
                        Return ctx.Req.TapDepthMm
                    End If

                    Return 0.0

                ' A clearance target falls back to twice the nominal diameter whether or not it is
                ' a through hole.
                Case RoboJoinTargetHoleIntent.ClearanceOnTarget
                    If req.TargetRequest.ThreadDepthMm > 0.0 Then
                        Return req.TargetRequest.ThreadDepthMm
                    End If

                    If req.TargetRequest.EngagementMm > 0.0 Then
                        Return req.TargetRequest.EngagementMm
                    End If

                    If req.NominalDiameterMm > 0.0 Then
                        Return req.NominalDiameterMm * 2.0
                    End If

                    Return 0.0

            End Select

            Return 0.0

    End Function

    ''' <summary>
    ''' True only in Otwor mode with projection insert fasteners enabled and a connection kind,
    ''' resolved from the context, of Gwint. This check reads ctx.ActiveMode, not
    ''' ctx.Req.ActiveMode.
    ''' </summary>
    Private Function IsProjectionInsertGwintContext(
    ByVal ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing Then Return False
        If ctx.Req Is Nothing Then Return False

        Return (ctx.ActiveMode = RoboHoleMode.Otwor AndAlso
            ctx.Req.UseProjectionInsertFasteners AndAlso
            ResolveJoinConnectionKindFromContext(ctx) = RoboJoinConnectionKind.Gwint)

    End Function

    ''' <summary>
    ''' True only in Fasolka mode with slot insert fasteners enabled. The connection kind is not
    ''' checked.
    ''' </summary>
    Private Function IsProjectionInsertSlotContext(
    ByVal ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing Then Return False
        If ctx.Req Is Nothing Then Return False

        Return (ctx.ActiveMode = RoboHoleMode.Fasolka AndAlso
            ctx.Req.UseSlotInsertFasteners)

    End Function

    ''' <summary>
    ''' Delegates only to the Gwint projection check. A Fasolka slot context therefore does not
    ''' count as projection-like for the dowel depth resolvers that call this.
    ''' </summary>
    Private Function IsProjectionLikeInsertContext(
    ByVal ctx As RoboHoleExecutionContext) As Boolean

        If IsProjectionInsertGwintContext(ctx) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Source dowel depth. It applies only to holes of Dowel kind and returns 0.0 for anything
    ''' else. A blind hole uses the usable blind depth helper. A through hole yields its physical
    ''' depth only in a projection-like context and returns 0.0 otherwise.
    ''' </summary>
    Private Function ResolveJoinSourceDowelEmbedmentMm(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal req As RoboJoinFastenerRequest) As Double

        If req Is Nothing Then Return 0.0
        If req.SourceSessionHole Is Nothing Then Return 0.0

        Dim sh As SessionHole = req.SourceSessionHole
        If sh.HoleKind <> RoboJoinHoleKind.Dowel Then
            Return 0.0
        End If

        If Not sh.IsThrough Then
            Return ResolveJoinUsableBlindDowelDepthMmFromSessionHole(sh)
        End If

        If IsProjectionLikeInsertContext(ctx) Then
            Return ResolveJoinPhysicalDowelDepthMm(sh)
        End If

        Return 0.0

    End Function

    ''' <summary>
    ''' Target dowel depth, computed only when the target intent is DowelOnTarget. Seed geometry is
    ''' tried first: a through seed gives its physical depth, but only in a projection-like context,
    ''' and a blind seed gives its usable depth. After that the order is the request's
    ''' DowelEmbedmentMm, then the context's DowelDepthMm, then 0.0.
    ''' </summary>
    Private Function ResolveJoinTargetDowelEmbedmentMm(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal req As RoboJoinFastenerRequest) As Double

        If ctx Is Nothing Then Return 0.0
        If req Is Nothing Then Return 0.0
        If req.TargetRequest Is Nothing Then Return 0.0
        If req.TargetRequest.Intent <> RoboJoinTargetHoleIntent.DowelOnTarget Then Return 0.0

        Dim targetDowelSeed As SessionHole = Nothing

        If req.TargetRequest.OppositeSeedSessionHole IsNot Nothing Then
            targetDowelSeed = req.TargetRequest.OppositeSeedSessionHole
        Else
            targetDowelSeed = req.TargetRequest.SourceSessionHole
        End If

        If targetDowelSeed IsNot Nothing AndAlso targetDowelSeed.HoleKind = RoboJoinHoleKind.Dowel Then
            If targetDowelSeed.IsThrough Then
                If IsProjectionLikeInsertContext(ctx) Then
                    Dim physicalThroughDepthMm As Double =
                    ResolveJoinPhysicalDowelDepthMm(targetDowelSeed)

                    If physicalThroughDepthMm > 0.0 Then
                        Return physicalThroughDepthMm
                    End If
                End If
            Else
                Dim usableDepthMm As Double =
            ResolveJoinUsableBlindDowelDepthMmFromSessionHole(targetDowelSeed)

                If usableDepthMm > 0.0 Then
                    Return usableDepthMm
                End If

            End If
        End If
        If req.TargetRequest.DowelEmbedmentMm > 0.0 Then
            Return req.TargetRequest.DowelEmbedmentMm
        End If

        If ctx.Req IsNot Nothing AndAlso ctx.Req.DowelDepthMm > 0.0 Then
            Return ctx.Req.DowelDepthMm
        End If
        If req.TargetRequest.IsThrough Then
            Return 0.0
        End If

        Return 0.0

    End Function

    ''' <summary>
    ''' Any exception from building the edge description becomes the fixed text "EDGE=ERR", so log
    ''' lines built from it never throw.
    ''' </summary>
    Private Function BuildJoinEdgeShortInfoSafe(
    ByVal edgeProxy As Inventor.EdgeProxy) As String

        Try
            Return BuildJoinEdgeShortInfo(edgeProxy)
        Catch
            Return "EDGE=ERR"
        End Try

    End Function

    ''' <summary>
    ''' Lowers the window's maximum to the physical maximum when the physical maximum is positive
    ''' and at least 0.001 mm below the current catalog max. Example: max 40, physical 30, floor 25
    ''' gives a window of 25 to 30. The same case with floor 32 collapses the window to 30 and
    ''' raises the below-one-D warning.
    ''' </summary>
    Private Sub ApplyJoinCatalogWindowCompensationByPhysicalMax(
    ByVal info As RoboJoinLengthInfo,
    ByVal physicalMaxTotalMm As Double,
    ByVal warningFloorTotalMm As Double,
    ByVal belowOneDMessage As String)

        If info Is Nothing Then Exit Sub
        If physicalMaxTotalMm <= 0.0 Then Exit Sub
        ' The 0.001 mm tolerance keeps a window whose max already equals the physical limit, give
        ' or take rounding, from being rewritten.
        If physicalMaxTotalMm + 0.001 >= info.MaxCatalogLengthMm Then Exit Sub

        info.MaxCatalogLengthMm = physicalMaxTotalMm

        ' The warning floor replaces the previous minimum outright, even when the earlier minimum
        ' was higher. Preferred is then re-clamped into the new range.
        If warningFloorTotalMm > 0.0 AndAlso
       physicalMaxTotalMm + 0.001 >= warningFloorTotalMm Then

            info.MinCatalogLengthMm = warningFloorTotalMm
            info.PreferredCatalogLengthMm =
            ClampJoinValue(info.PreferredCatalogLengthMm, info.MinCatalogLengthMm, info.MaxCatalogLengthMm)

        Else
            ' When the physical limit cannot reach the floor, or no floor is given, min, preferred
            ' and max all become the physical maximum, and the below-one-D flag is set.
            info.MinCatalogLengthMm = physicalMaxTotalMm
            info.PreferredCatalogLengthMm = physicalMaxTotalMm
            info.MaxCatalogLengthMm = physicalMaxTotalMm
            info.HasBelowOneDWarning = True

            ' The warning text is appended only when it is not already present, found by a
            ' case-insensitive search. Repeated calls therefore do not duplicate it.
            If String.IsNullOrWhiteSpace(info.WarningMessage) Then
                info.WarningMessage = belowOneDMessage

            ElseIf InStr(1, info.WarningMessage, belowOneDMessage, vbTextCompare) = 0 Then
                info.WarningMessage &= " " & belowOneDMessage
            End If
        End If

    End Sub

    ''' <summary>
    ''' Physical depth of a thread hole, returning 0.0 for other kinds. A positive available depth
    ''' is used first: through holes use it as is, and blind holes return whatever the normalizer
    ''' gives, including zero, without falling back. The stored thread depth, then the engagement,
    ''' are tried only for a blind hole with no available depth.
    ''' </summary>
    Private Function ResolveJoinPhysicalThreadDepthMm(ByVal sh As SessionHole) As Double

        If sh Is Nothing Then Return 0.0
        If sh.HoleKind <> RoboJoinHoleKind.Thread Then Return 0.0

        Dim usableDepthMm As Double = Math.Max(0.0, sh.AvailableHoleDepthMm)

        If usableDepthMm > 0.0 Then
            If sh.IsThrough Then
                Return usableDepthMm
            Else
                Return NormalizeJoinBlindThreadUsableDepthMm(usableDepthMm)
            End If
        End If

        If Not sh.IsThrough Then
            If sh.ThreadDepthMm > 0.0 Then
                Return sh.ThreadDepthMm
            End If

            If sh.EngagementMm > 0.0 Then
                Return sh.EngagementMm
            End If
        End If

        Return 0.0

    End Function

    ''' <summary>
    ''' Hard cap for a screw in a thread insert. It is the length of the insert picked in the cached
    ''' pre-resolution, and only when every guard passes. The fastener must be a screw, the side
    ''' must be known, the insert must be enabled, and the connection must be Gwint or PodSrube. The
    ''' cached carrier side must also equal the one requested. Any failed guard yields 0.0, meaning
    ''' no cap.
    ''' </summary>
    Private Function ResolveJoinThreadInsertScrewHardCapMm(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal req As RoboJoinFastenerRequest,
    ByVal carrierSide As RoboJoinLogicalSide) As Double

        If ctx Is Nothing Then Return 0.0
        If req Is Nothing Then Return 0.0
        If req.Kind <> RoboJoinFastenerKind.Screw Then Return 0.0
        If carrierSide = RoboJoinLogicalSide.Unknown Then Return 0.0
        If Not ShouldUseJoinThreadInsert(ctx) Then Return 0.0

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        If connectionKind <> RoboJoinConnectionKind.Gwint AndAlso
       connectionKind <> RoboJoinConnectionKind.PodSrube Then
            Return 0.0
        End If

        Dim pre As RoboJoinThreadInsertPreResolutionResult = _joinThreadInsertLastPreResolution
        If pre Is Nothing Then Return 0.0
        If pre.SelectedMatch Is Nothing Then Return 0.0
        If pre.CarrierLogicalSide = RoboJoinLogicalSide.Unknown Then Return 0.0
        ' The cached result describes one carrier side only, so asking for the other side gives no
        ' cap rather than reusing the wrong insert length.
        If pre.CarrierLogicalSide <> carrierSide Then Return 0.0

        Return Math.Max(0.0, pre.SelectedMatch.LengthMm)

    End Function

    ''' <summary>
    ''' Replaces the catalog window with base plus nominal diameter as the minimum, and base plus
    ''' hard cap as the maximum. Example: base 20, nominal 6, cap 10 gives 26 to 30. A cap of 4
    ''' lowers nominal to 4, giving 24 to 24. Any earlier min and max are overwritten, and preferred
    ''' is clamped into the new range.
    ''' </summary>
    Private Sub ApplyJoinThreadInsertScrewPolicyWindow(
    ByVal info As RoboJoinLengthInfo,
    ByVal nominalDiameterMm As Double,
    ByVal insertCriticalLimitMm As Double)

        If info Is Nothing Then Exit Sub

        Dim baseLengthWithoutCriticalMm As Double =
        Math.Max(0.0, info.BaseLengthWithoutCriticalMm)

        Dim hardCapMm As Double =
        Math.Max(0.0, insertCriticalLimitMm)

        If hardCapMm <= 0.0 Then
            Exit Sub
        End If

        Dim nominalMm As Double =
        Math.Max(0.0, nominalDiameterMm)

        ' A missing nominal diameter falls back to the cap, which makes the window a single
        ' length.
        If nominalMm <= 0.0 Then
            nominalMm = hardCapMm
        End If

        ' The nominal is lowered to the cap so the minimum can never exceed the maximum.
        If hardCapMm + 0.001 < nominalMm Then
            nominalMm = hardCapMm
        End If

        Dim minTotalLengthMm As Double =
        baseLengthWithoutCriticalMm + nominalMm

        Dim maxTotalLengthMm As Double =
        baseLengthWithoutCriticalMm + hardCapMm

        If maxTotalLengthMm <= 0.0 Then
            Exit Sub
        End If

        info.MinCatalogLengthMm = minTotalLengthMm
        info.MaxCatalogLengthMm = maxTotalLengthMm

        info.PreferredCatalogLengthMm =
        ClampJoinValue(
            info.PreferredCatalogLengthMm,
            info.MinCatalogLengthMm,
            info.MaxCatalogLengthMm)

    End Sub

    ''' <summary>
    ''' Physical dowel depth, returning 0.0 for holes not of Dowel kind. The available hole depth is
    ''' tried first, then the stored dowel embedment.
    ''' </summary>
    Private Function ResolveJoinPhysicalDowelDepthMm(ByVal sh As SessionHole) As Double

        If sh Is Nothing Then Return 0.0
        If sh.HoleKind <> RoboJoinHoleKind.Dowel Then Return 0.0

        If sh.AvailableHoleDepthMm > 0.0 Then
            Return Math.Max(0.0, sh.AvailableHoleDepthMm)
        End If

        If sh.DowelEmbedmentMm > 0.0 Then
            Return Math.Max(0.0, sh.DowelEmbedmentMm)
        End If

        Return 0.0

    End Function

    ''' <summary>
    ''' Returns the smaller of the two values that are positive, with negatives treated as zero.
    ''' Examples: (5, 8) gives 5, (0, 8) gives 8, and (-1, -2) gives 0.
    ''' </summary>
    Private Function MinPositiveJoin(
    ByVal a As Double,
    ByVal b As Double) As Double

        Dim safeA As Double = Math.Max(0.0, a)
        Dim safeB As Double = Math.Max(0.0, b)

        If safeA > 0.0 AndAlso safeB > 0.0 Then
            Return Math.Min(safeA, safeB)
        End If

        If safeA > 0.0 Then Return safeA
        If safeB > 0.0 Then Return safeB

        Return 0.0

    End Function

    ''' <summary>
    ''' Finds the dowel hole in the store that corresponds to the seed. If the seed has a SessionId,
    ''' the first dowel whose trimmed id matches, ignoring case, is returned. Otherwise, or when no
    ''' id matches, the dowel with the lowest mount-ref match score is returned. On a tie the
    ''' earlier hole is kept. Returns Nothing when no dowel can be scored.
    ''' </summary>
    Private Function ResolveBestMatchingDowelSessionHoleInStore(
        ByVal seed As SessionHole,
        ByVal store As List(Of SessionHole)) As SessionHole

        If seed Is Nothing Then Return Nothing
        If store Is Nothing OrElse store.Count = 0 Then Return Nothing

        If Not String.IsNullOrWhiteSpace(seed.SessionId) Then
            For Each sh As SessionHole In store
                If sh Is Nothing Then
                    Continue For
                End If

                If sh.HoleKind <> RoboJoinHoleKind.Dowel Then
                    Continue For
                End If

                If String.Equals(
                    If(sh.SessionId, "").Trim(),
                    If(seed.SessionId, "").Trim(),
                    StringComparison.OrdinalIgnoreCase) Then

                    Return sh
                End If
            Next
        End If
        Dim bestMatch As SessionHole = Nothing
        ' The maximum value is used as the starting score so that the first dowel that can be
        ' scored always becomes the first candidate.
        Dim bestFeatureScore As Double = Double.MaxValue

        For Each sh As SessionHole In store
            If sh Is Nothing Then
                Continue For
            End If

            If sh.HoleKind <> RoboJoinHoleKind.Dowel Then
                Continue For
            End If

            Dim score As Double = 0.0
            If Not TryGetJoinMountRefMatchScore(seed, sh, score) Then
                Continue For
            End If

            If score < bestFeatureScore Then
                bestFeatureScore = score
                bestMatch = sh
            End If
        Next

        Return bestMatch

    End Function

    ''' <summary>
    ''' Decides whether a regulation head washer applies, which requires UseRegulation. In JoinMode
    ''' it applies to Gwint and PodSrube connections. In Otwor mode with projection inserts it
    ''' applies to PodSrube only. This reads mode and connection kind from ctx.Req directly, not
    ''' from the resolved context values.
    ''' </summary>
    Private Function ShouldUseRegulationHeadWasherForRequest(
    ByVal ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not ctx.Req.UseRegulation Then Return False

        If ctx.Req.ActiveMode = RoboHoleMode.JoinMode Then
            Return (ctx.Req.ConnectionKind = RoboJoinConnectionKind.Gwint OrElse
            ctx.Req.ConnectionKind = RoboJoinConnectionKind.PodSrube)
        End If

        If ctx.Req.ActiveMode = RoboHoleMode.Otwor AndAlso
       ctx.Req.UseProjectionInsertFasteners Then
            Return (ctx.Req.ConnectionKind = RoboJoinConnectionKind.PodSrube)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Resolves the axial height of the regulation head washer stack for the screw thread text.
    ''' Steps run in order: binding name, binding row, washer hole diameter from the thread, washer
    ''' member for that diameter, then stack resolution. Each failure is logged and returns False.
    ''' </summary>
    Private Function TryResolveRegulationHeadWasherStackMm(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal screwThreadText As String,
    ByRef washerStackMm As Double) As Boolean

        ' Reset first so that every False return, including the exception path, leaves the output
        ' at zero.
        washerStackMm = 0.0

        Try
            If Not ShouldUseRegulationHeadWasherForRequest(ctx) Then
                Return False
            End If

            If ctx Is Nothing OrElse ctx.Req Is Nothing Then
                Return False
            End If

            Dim bindingName As String = If(ctx.Req.JoinSelectedHeadWasherBindingDisplayName, "").Trim()
            If String.IsNullOrWhiteSpace(bindingName) Then
                JoinLog("[JOIN] REGULATION WASHER STACK | SKIP | binding empty")
                Return False
            End If

            Dim washerBinding As FastenerBindingRow =
            ResolveJoinSelectedWasherBindingCore(bindingName, "REGULATION HEAD WASHER")

            If washerBinding Is Nothing Then
                JoinLog("[JOIN] REGULATION WASHER STACK | FAIL | binding not resolved | binding=" & bindingName)
                Return False
            End If

            Dim requestedHoleDiameterMm As Double =
            ResolveJoinRepresentativeWasherHoleDiameterMmFromThreadText(screwThreadText)

            If requestedHoleDiameterMm <= 0.0 Then
                JoinLog("[JOIN] REGULATION WASHER STACK | FAIL | requestedHoleDiameterMm <= 0 | screw=" & screwThreadText)
                Return False
            End If

            Dim resolvedWasher As RoboJoinResolvedFastener =
             BuildJoinSelectedResolvedWasherByDiameter(
            washerBinding,
            requestedHoleDiameterMm,
            "JOIN_REGULATION_HEAD_WASHER",
            "REGULATION HEAD WASHER")

            If resolvedWasher Is Nothing Then
                JoinLog("[JOIN] REGULATION WASHER STACK | FAIL | washer member not resolved | binding=" & bindingName &
                    " | requestedHoleDiameterMm=" & requestedHoleDiameterMm.ToString(CultureInfo.InvariantCulture))
                Return False
            End If

            Dim resolvedStackMm As Double = 0.0

            ' AxialStackMm is read only after this call succeeds, since the call is what prepares
            ' the resolved washer's stack.
            If Not EnsureJoinPrzelotResolvedWasherStack(
            resolvedWasher,
            "REGULATION HEAD WASHER") Then

                JoinLog("[JOIN] REGULATION WASHER STACK | FAIL | stack not resolved | binding=" & bindingName)
                Return False
            End If

            resolvedStackMm = Math.Max(0.0, resolvedWasher.AxialStackMm)

            If resolvedStackMm <= 0.0 Then
                JoinLog("[JOIN] REGULATION WASHER STACK | FAIL | stackMm <= 0 | binding=" & bindingName)
                Return False
            End If

            washerStackMm = resolvedStackMm

            JoinLog("[JOIN] REGULATION WASHER STACK | OK | binding=" & bindingName &
                " | screw=" & screwThreadText &
                " | stackMm=" & washerStackMm.ToString("0.###", CultureInfo.InvariantCulture))

            Return True

        Catch ex As Exception
            JoinLog("[JOIN] REGULATION WASHER STACK | EXCEPTION | " & ex.Message)
            washerStackMm = 0.0
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the slot insert length window. The target depth is the fixed part, and the source
    ''' depth is the critical part that the length varies over. Maximum is target plus source.
    ''' Minimum and preferred are target plus the policy engagement multipliers times the diameter,
    ''' then capped to the maximum. Example: target 10, source 15, diameter 8 gives a maximum of 25.
    ''' If the minimum multiplier times 8 exceeds 15, min and preferred both become 25.
    ''' </summary>
    Private Function BuildProjectionInsertSlotLengthInfo(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal req As RoboJoinFastenerRequest) As RoboJoinLengthInfo

        If ctx Is Nothing Then Return Nothing
        If req Is Nothing Then Return Nothing

        Dim info As New RoboJoinLengthInfo()
        Dim sourceDepthMm As Double = 0.0
        Dim targetDepthMm As Double = 0.0
        Dim fastenerDiameterMm As Double = 0.0

        ' Dowels prefer the target diameter. Any kind other than Screw or Dowel leaves the
        ' diameter at zero and returns at the validation check below.
        If req.Kind = RoboJoinFastenerKind.Screw Then
            fastenerDiameterMm = Math.Max(0.0, req.NominalDiameterMm)
        ElseIf req.Kind = RoboJoinFastenerKind.Dowel Then
            If req.TargetDiameterMm > 0.0 Then
                fastenerDiameterMm = req.TargetDiameterMm
            Else
                fastenerDiameterMm = Math.Max(0.0, req.NominalDiameterMm)
            End If
        End If

        ' Early returns still hand back a new info object carrying only a validation message. The
        ' window flag keeps its default, so callers must not treat the object as valid just
        ' because it is not Nothing.
        If fastenerDiameterMm <= 0.0 Then
            info.ValidationMessage = "Slot fastener nominal diameter <= 0."
            Return info
        End If

        sourceDepthMm = ResolveProjectionInsertSlotSourceDepthMm(ctx, req)
        targetDepthMm = ResolveProjectionInsertSlotTargetDepthMm(ctx, req)

        info.SourceEmbedmentMm = Math.Max(0.0, sourceDepthMm)
        info.TargetEmbedmentMm = Math.Max(0.0, targetDepthMm)

        Dim totalSourceEmbedmentMm As Double = info.SourceEmbedmentMm
        Dim firstDepthMm As Double = info.TargetEmbedmentMm

        If totalSourceEmbedmentMm <= 0.0 Then
            info.ValidationMessage = "Slot source depth <= 0."
            Return info
        End If

        If firstDepthMm <= 0.0 Then
            info.ValidationMessage = "Slot target depth <= 0."
            Return info
        End If

        Dim maxTotalLengthMm As Double = firstDepthMm + totalSourceEmbedmentMm
        Dim minTotalLengthMm As Double = firstDepthMm + RoboHoleLimitPolicy.SlotInsertMinEngagementD * fastenerDiameterMm
        Dim preferredTotalLengthMm As Double = firstDepthMm + RoboHoleLimitPolicy.SlotInsertPreferredEngagementD * fastenerDiameterMm
        Dim catalogMaxTotalLengthMm As Double = maxTotalLengthMm

        ' Capping the minimum at the physical maximum keeps the clamp below working on an ordered
        ' range when the source depth is shorter than the minimum engagement.
        If minTotalLengthMm > catalogMaxTotalLengthMm Then
            minTotalLengthMm = catalogMaxTotalLengthMm
        End If

        preferredTotalLengthMm = ClampJoinValue(preferredTotalLengthMm, minTotalLengthMm, catalogMaxTotalLengthMm)

        info.RequiredLengthMm = preferredTotalLengthMm
        info.EngagementMm = Math.Max(0.0, preferredTotalLengthMm - firstDepthMm)
        ' The source side is recorded as the critical carrier, SideA. The critical embedment
        ' values are the window lengths minus the fixed target depth.
        info.CriticalCarrierSide = RoboJoinLogicalSide.SideA
        info.AvailableCriticalDepthMm = totalSourceEmbedmentMm
        info.CurrentCriticalDepthMm = totalSourceEmbedmentMm
        info.BaseLengthWithoutCriticalMm = firstDepthMm
        info.MinCriticalEmbedmentMm = Math.Max(0.0, minTotalLengthMm - firstDepthMm)
        info.PreferredCriticalEmbedmentMm = Math.Max(0.0, preferredTotalLengthMm - firstDepthMm)
        info.MaxCriticalEmbedmentMm = Math.Max(0.0, catalogMaxTotalLengthMm - firstDepthMm)
        info.MinCatalogLengthMm = minTotalLengthMm
        info.PreferredCatalogLengthMm = preferredTotalLengthMm
        info.MaxCatalogLengthMm = catalogMaxTotalLengthMm
        info.EffectiveCriticalDepthMm = totalSourceEmbedmentMm
        info.EffectiveCriticalDepthD =
        If(fastenerDiameterMm > 0.0, totalSourceEmbedmentMm / fastenerDiameterMm, 0.0)
        info.IsWindowValid = True
        info.ValidationMessage = "OK"

        ' Rounding to whole millimetres happens after every field is set, so the logged lengths
        ' show the rounded window.
        NormalizeJoinCatalogWindowToWholeMillimeters(info)

        JoinLog("[SLOT-INSERT] SLOT LENGTH INFO | req=" & req.DebugName &
            " | kind=" & req.Kind.ToString() &
            " | sourceMm=" & info.SourceEmbedmentMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | targetMm=" & info.TargetEmbedmentMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | requiredMm=" & info.RequiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | minMm=" & info.MinCatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | prefMm=" & info.PreferredCatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | maxMm=" & info.MaxCatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture))

        Return info

    End Function

    ''' <summary>
    ''' Source depth for a slot fastener. The available hole depth comes first. Screws then use
    ''' thread depth, then engagement, and dowels use dowel embedment.
    ''' </summary>
    Private Function ResolveProjectionInsertSlotSourceDepthMm(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal req As RoboJoinFastenerRequest) As Double

        If ctx Is Nothing Then Return 0.0
        If req Is Nothing Then Return 0.0
        If req.SourceSessionHole Is Nothing Then Return 0.0

        Dim sh As SessionHole = req.SourceSessionHole
        If sh.AvailableHoleDepthMm > 0.0 Then
            Return Math.Max(0.0, sh.AvailableHoleDepthMm)
        End If

        If req.Kind = RoboJoinFastenerKind.Screw Then
            If sh.ThreadDepthMm > 0.0 Then Return Math.Max(0.0, sh.ThreadDepthMm)
            If sh.EngagementMm > 0.0 Then Return Math.Max(0.0, sh.EngagementMm)
        ElseIf req.Kind = RoboJoinFastenerKind.Dowel Then
            If sh.DowelEmbedmentMm > 0.0 Then Return Math.Max(0.0, sh.DowelEmbedmentMm)
        End If

        Return 0.0

    End Function

    ''' <summary>
    ''' Target depth for a slot fastener, tried in the reverse order from the source. Depths on the
    ''' target request come first, and only then the seed hole's geometry, with the opposite seed
    ''' preferred over the target's source hole.
    ''' </summary>
    Private Function ResolveProjectionInsertSlotTargetDepthMm(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal req As RoboJoinFastenerRequest) As Double

        If ctx Is Nothing Then Return 0.0
        If req Is Nothing Then Return 0.0
        If req.TargetRequest Is Nothing Then Return 0.0

        Dim requestedDepthMm As Double = 0.0
        If req.Kind = RoboJoinFastenerKind.Screw Then
            If req.TargetRequest.ThreadDepthMm > 0.0 Then
                requestedDepthMm = req.TargetRequest.ThreadDepthMm
            ElseIf req.TargetRequest.EngagementMm > 0.0 Then
                requestedDepthMm = req.TargetRequest.EngagementMm
            End If
        ElseIf req.Kind = RoboJoinFastenerKind.Dowel Then
            If req.TargetRequest.DowelEmbedmentMm > 0.0 Then
                requestedDepthMm = req.TargetRequest.DowelEmbedmentMm
            End If
        End If

        If requestedDepthMm > 0.0 Then
            Return Math.Max(0.0, requestedDepthMm)
        End If

        Dim seed As SessionHole = Nothing
        If req.TargetRequest.OppositeSeedSessionHole IsNot Nothing Then
            seed = req.TargetRequest.OppositeSeedSessionHole
        ElseIf req.TargetRequest.SourceSessionHole IsNot Nothing Then
            seed = req.TargetRequest.SourceSessionHole
        End If

        If seed IsNot Nothing Then
            If seed.AvailableHoleDepthMm > 0.0 Then
                Return Math.Max(0.0, seed.AvailableHoleDepthMm)
            End If

            If req.Kind = RoboJoinFastenerKind.Screw Then
                If seed.ThreadDepthMm > 0.0 Then Return Math.Max(0.0, seed.ThreadDepthMm)
                If seed.EngagementMm > 0.0 Then Return Math.Max(0.0, seed.EngagementMm)
            ElseIf req.Kind = RoboJoinFastenerKind.Dowel Then
                If seed.DowelEmbedmentMm > 0.0 Then Return Math.Max(0.0, seed.DowelEmbedmentMm)
            End If
        End If

        Return 0.0

    End Function

    ''' <summary>
    ''' Returns the first non-blank thread designation in list order, comparing duplicates without
    ''' regard to case. Every non-null hole in the list is considered. Returns an empty string when
    ''' the list is empty or no hole has a designation.
    ''' </summary>
    Private Function ResolveJoinRepresentativeThreadDesignationFromSideASession(
    ByVal joinSession As List(Of SessionHole)) As String

        If joinSession Is Nothing OrElse joinSession.Count = 0 Then
            Return ""
        End If

        Dim threadDesignations As List(Of String) =
        (From sh In joinSession
         Where sh IsNot Nothing
         Select If(sh.ThreadDesignation, "").Trim()).Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Distinct(
        StringComparer.OrdinalIgnoreCase).ToList()
        If threadDesignations.Count = 0 Then
            Return ""
        End If

        Return threadDesignations(0)

    End Function

    ''' <summary>
    ''' Builds a resolved screw socket fastener from the cached Gwint fit pre-resolution, which must
    ''' hold a binding and a selected match. Text fields are copied trimmed, with null becoming
    ''' empty. Returns Nothing when the content family or the purchased file cannot be resolved.
    ''' </summary>
    Private Function BuildJoinGwintFitSelectedResolvedFastener(
    ByVal ctx As RoboHoleExecutionContext) As RoboJoinResolvedFastener

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return Nothing

        Dim pre As RoboJoinFittedPreResolutionResult = _joinGwintFitLastPreResolution
        If pre Is Nothing Then Return Nothing
        If pre.Binding Is Nothing Then Return Nothing
        If pre.SelectedMatch Is Nothing Then Return Nothing

        Dim selectedBinding As FastenerBindingRow = pre.Binding

        Dim resolved As New RoboJoinResolvedFastener()
        resolved.Binding = selectedBinding
        resolved.ConnectionType = RoboJoinInsertConnectionType.ScrewSocket
        resolved.GeometryFlavor = RoboJoinHoleGeometryFlavor.FittedPlainHole

        resolved.BindingDisplayName =
        (If(selectedBinding.DisplayName, "")).Trim()

        resolved.BindingKind =
        (If(selectedBinding.Kind, "")).Trim()

        resolved.FamilyDisplayName =
        (If(selectedBinding.FamilyDisplayName, "")).Trim()

        resolved.FamilyFullPath =
        (If(selectedBinding.FamilyFullPath, "")).Trim()

        resolved.FamilyInternalName =
        (If(selectedBinding.FamilyInternalName, "")).Trim()

        resolved.FamilyContentIdentifier =
        (If(selectedBinding.FamilyContentIdentifier, "")).Trim()

        resolved.PrimaryColumnName =
        (If(selectedBinding.PrimaryColumnName, "")).Trim()

        resolved.LengthColumnName =
        (If(selectedBinding.LengthColumnName, "")).Trim()

        resolved.CatalogMatch = pre.SelectedMatch

        ' The requested primary size is rounded to three decimals and formatted with the invariant
        ' culture, so 8.0004 becomes "8" regardless of the machine locale.
        resolved.PrimaryNormalized =
        Math.Round(pre.RequestedPrimaryMm, 3).ToString(CultureInfo.InvariantCulture)

        resolved.CatalogLengthMm = pre.SelectedMatch.LengthMm

        resolved.PrimaryIMateName =
        (If(selectedBinding.InsertiMateName, "")).Trim()

        resolved.SecondaryIMateName =
        (If(selectedBinding.SeatiMateName, "")).Trim()

        resolved.DebugName =
        "JOIN_GWINTFIT_RESOLVED_SELECTED_ROW"

        Dim family As Inventor.ContentFamily = ResolveJoinContentFamilyForBinding(selectedBinding)
        If family Is Nothing Then
            JoinLog("BuildJoinGwintFitSelectedResolvedFastener | ResolveJoinContentFamilyForBinding = Nothing")
            Return Nothing
        End If

        resolved.ResolvedFamily = family
        resolved.HasResolvedFamily = True
        resolved.ResolvedFamilyDisplayName =
        (If(selectedBinding.FamilyDisplayName, "")).Trim()

        resolved.ResolvedFamilyInternalName =
        (If(selectedBinding.FamilyInternalName, "")).Trim()

        ' The purchased file is ensured only after the family is attached, because the resolved
        ' fastener passed in carries that family.
        If Not EnsureJoinPurchasedFileForResolvedFastener(resolved) Then
            JoinLog("BuildJoinGwintFitSelectedResolvedFastener | EnsureJoinPurchasedFileForResolvedFastener FAILED")
            Return Nothing
        End If

        JoinLog("BuildJoinGwintFitSelectedResolvedFastener | OK | row=" & resolved.CatalogMatch.RowIndex.ToString() &
            " | lenMm=" & resolved.CatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | file=" & resolved.PurchasedFilePath)

        Return resolved

    End Function

End Class
