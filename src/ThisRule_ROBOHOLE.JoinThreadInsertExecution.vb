' Handles the thread-insert variant of a two-part join. It applies the catalog row chosen by an
' earlier pre-resolution to the remembered side-B hole features, then rebuilds a side's hole
' session from those features, then places insert components into the carrier side's threaded
' holes. Every step reads the shared cached _joinThreadInsertLastPreResolution and the per-side
' remembered occurrence, face, head side and feature names, so those must be filled before these
' methods run. Each entry step returns True as a no-op when thread insert or the connection kind
' does not apply, and keeps False for real failures.
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor


    ''' <summary>
    ''' Pushes the cached selected row onto side B: it reads the carrier thread designation and the
    ''' required thread and blind-hole depths from the pre-resolution, validates the thread depth
    ''' against side B, and hands the remembered feature names to
    ''' ApplyJoinThreadInsertToRememberedFeatures.
    ''' </summary>
    Private Function ApplyJoinThreadInsertSelectedRowToSideBGeometry(ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not ShouldUseJoinThreadInsert(ctx) Then Return True

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        ' In Otwor mode with projection-insert fasteners, a Gwint connection still threads side B,
        ' the same case that ResolveJoinThreadInsertCarrierSide maps to SideB.
        Dim isProjectionInsertWithFasteners As Boolean =
        (ctx.Req.ActiveMode = RoboHoleMode.Otwor AndAlso ctx.Req.UseProjectionInsertFasteners AndAlso connectionKind = RoboJoinConnectionKind.Gwint)

        ' Only PodSrube or the projection-insert case puts the carrier thread on side B. Plain
        ' Gwint threads side A, which this method does not touch, so it reports success; for
        ' example, Gwint without projection returns True with nothing changed.
        If connectionKind <> RoboJoinConnectionKind.PodSrube AndAlso Not isProjectionInsertWithFasteners Then Return True

        ' The selected row comes from the last pre-resolution run, not from ctx, so a missing
        ' result or a result with no SelectedMatch is treated as a failure.
        Dim pre As RoboJoinThreadInsertPreResolutionResult = _joinThreadInsertLastPreResolution
        If pre Is Nothing OrElse pre.SelectedMatch Is Nothing Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideBGeometry | preResolution result empty")
            Return False
        End If

        If _joinThreadInsertSideBTargetOccurrence Is Nothing Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideBGeometry | _joinThreadInsertSideBTargetOccurrence = Nothing")
            Return False
        End If

        If _joinThreadInsertSideBFeatureNames Is Nothing OrElse _joinThreadInsertSideBFeatureNames.Count = 0 Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideBGeometry | no remembered SideB features")
            Return False
        End If

        Dim targetDef As Inventor.PartComponentDefinition = TryCast(_joinThreadInsertSideBTargetOccurrence.Definition, Inventor.PartComponentDefinition)
        If targetDef Is Nothing Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideBGeometry | targetDef = Nothing")
            Return False
        End If

        ' A Nothing designation becomes an empty string before Trim, so a missing value fails the
        ' whitespace check instead of throwing.
        Dim carrierThreadDesignation As String = If(pre.ResolvedCarrierThreadDesignation, "").Trim()
        If String.IsNullOrWhiteSpace(carrierThreadDesignation) Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideBGeometry | carrierThreadDesignation empty")
            Return False
        End If

        ' The blind-hole depth is passed through unchecked; only the thread depth must be positive
        ' below.
        Dim isThrough As Boolean = ResolveJoinThreadInsertIsThrough(ctx)
        Dim requiredThreadDepthMm As Double = ResolveJoinThreadInsertRequiredCarrierThreadDepthMm(pre)
        Dim requiredBlindHoleDepthMm As Double = ResolveJoinThreadInsertRequiredBlindHoleDepthMm(pre)

        If requiredThreadDepthMm <= 0.0R Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideBGeometry | requiredThreadDepthMm <= 0")
            Return False
        End If

        ' The validator produces its own outcome for an insufficient carrier depth; this method
        ' only stops with False.
        If Not ValidateJoinThreadInsertCarrierDepth(ctx, RoboJoinLogicalSide.SideB, requiredThreadDepthMm, isThrough) Then
            Return False
        End If

        Return ApplyJoinThreadInsertToRememberedFeatures(
        targetDef,
        _joinThreadInsertSideBFeatureNames,
        carrierThreadDesignation,
        requiredThreadDepthMm,
        requiredBlindHoleDepthMm,
        isThrough,
        "THREAD INSERT APPLY TO SIDE B")
    End Function
    ''' <summary>
    ''' Rebuilds one side's session after the insert geometry was applied. Every remembered hole
    ''' feature is looked up by name, the side's non-thread session holes are kept, and each feature
    ''' is registered again as Thread holes carrying the carrier designation. The join "current"
    ''' fields point at this side only for the duration, and the Finally block puts them back
    ''' whether the method returns True, returns False or throws.
    ''' </summary>
    Private Function RefreshJoinThreadInsertSideSessionAfterApplyCore(
    ctx As RoboHoleExecutionContext,
    side As RoboJoinLogicalSide,
    targetOccurrence As Inventor.ComponentOccurrence,
    targetFace As Inventor.FaceProxy,
    targetFaceSeed As RoboStablePlanarFaceSeed,
    targetHeadSide As RoboJoinHeadSide,
    rememberedFeatureNames As List(Of String),
    connectionKind As RoboJoinConnectionKind) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If targetOccurrence Is Nothing Then Return False

        ' The stable face is resolved first, but a Nothing targetFace still fails at the check
        ' below even when the seed alone yields a live face.
        Dim stableTargetFace As Inventor.FaceProxy =
        ResolveThreadInsertStableTargetFaceForRecapture(
            targetOccurrence,
            targetFace,
            targetFaceSeed,
            "THREAD INSERT recapture " & side.ToString())

        If stableTargetFace Is Nothing Then
            JoinLog("RefreshJoinThreadInsertSideSessionAfterApplyCore | stableTargetFace = Nothing")
            Return False
        End If

        If targetFace Is Nothing Then
            Return False
        End If

        If rememberedFeatureNames Is Nothing OrElse rememberedFeatureNames.Count = 0 Then
            Return False
        End If

        Dim pre As RoboJoinThreadInsertPreResolutionResult = _joinThreadInsertLastPreResolution
        If pre Is Nothing OrElse pre.SelectedMatch Is Nothing Then Return False

        Dim carrierThreadDesignation As String = If(pre.ResolvedCarrierThreadDesignation, "").Trim()
        If String.IsNullOrWhiteSpace(carrierThreadDesignation) Then
            JoinLog("RefreshJoinThreadInsertSideSessionAfterApplyCore | carrierThreadDesignation empty")
            Return False
        End If

        Dim targetDef As Inventor.PartComponentDefinition = TryCast(targetOccurrence.Definition, Inventor.PartComponentDefinition)
        If targetDef Is Nothing Then Return False

        Dim featuresToRecapture As New List(Of Inventor.HoleFeature)()

        ' All features are resolved before the session is touched, so a missing name returns False
        ' with the session unchanged; blank names are skipped.
        For Each nm In rememberedFeatureNames

            If String.IsNullOrWhiteSpace(nm) Then Continue For

            Dim feat As Inventor.HoleFeature =
            FindJoinHoleFeatureByName(targetDef, nm)

            If feat Is Nothing Then
                JoinLog("RefreshJoinThreadInsertSideSessionAfterApplyCore | feature not found | " & nm)
                Return False
            End If

            featuresToRecapture.Add(feat)
        Next

        ' Reached only when every remembered name was blank.
        If featuresToRecapture.Count = 0 Then
            JoinLog("RefreshJoinThreadInsertSideSessionAfterApplyCore | featuresToRecapture.Count = 0")
            Return False
        End If

        ' The snapshot must be taken before the current fields below are overwritten, or the
        ' restore in Finally would bring back this side's values.
        Dim runtimeSnapshot As RoboJoinRuntimeContextSnapshot = CaptureJoinRuntimeContextSnapshot()

        Try
            _joinCurrentTargetOccurrence = targetOccurrence
            _joinCurrentTargetFace = stableTargetFace
            _joinCurrentTargetFaceSeed = targetFaceSeed
            _joinCurrentHeadSide = targetHeadSide
            _joinCurrentLogicalSide = side
            _joinCurrentConnectionKind = connectionKind
            ' Fit names are blanked so that no fit name is in effect while the thread holes are
            ' recaptured.
            _joinCurrentPrimaryFitName = ""
            _joinCurrentCounterboreFitName = ""

            Dim sessionStore As List(Of SessionHole) = GetJoinSessionStore(side)

            ' zachowaj nie-gwintowe holes
            Dim preservedNonThreadHoles As List(Of SessionHole) = sessionStore.
            Where(Function(x)
                      Return x IsNot Nothing AndAlso
                             x.HoleKind <> RoboJoinHoleKind.Thread
                  End Function).
            ToList()

            ' Removes every hole of this side, including the old Thread entries that are about to
            ' be recaptured.
            ClearJoinRawSessionBySide(side)

            For Each hole In preservedNonThreadHoles
                sessionStore.Add(hole)
            Next

            Dim isThrough As Boolean = ResolveJoinThreadInsertIsThrough(ctx)

            ' Through holes register with a known depth of 0; blind holes use the required carrier
            ' depth. For example, a blind insert needing 12 mm registers 12, and a through one
            ' registers 0.
            Dim knownThreadDepthMm As Double =
            If(isThrough,
               0.0R,
               ResolveJoinThreadInsertRequiredCarrierThreadDepthMm(pre))

            ' The mode label stored with each recaptured hole tells through and blind tapping
            ' apart.
            Dim tappedDepthMode As String =
            If(isThrough,
               "JOIN_THREADINSERT_TAPPED_THROUGH",
               "JOIN_THREADINSERT_TAPPED_BLIND")

            JoinLog("RefreshJoinThreadInsertSideSessionAfterApplyCore | " &
                "side=" & side.ToString() &
                " | thread=" & carrierThreadDesignation &
                " | knownThreadDepthMm=" & knownThreadDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
                " | preservedNonThread=" & preservedNonThreadHoles.Count.ToString())

            For Each feat In featuresToRecapture

                ' Each feature must yield at least one session hole. The first feature that yields
                ' none returns False, and holes already registered from earlier features remain in
                ' the store.
                Dim createdCount As Integer =
                RegisterJoinSessionHolesFromCapturedFeature(
                    feat,
                    RoboJoinHoleKind.Thread,
                    knownThreadDepthMm,
                    0.0R,
                    0.0R,
                    isThrough,
                    carrierThreadDesignation,
                    "",
                    Nothing,
                    tappedDepthMode,
                    RoboJoinHoleGeometryFlavor.DefaultGeometry)

                If createdCount <= 0 Then
                    JoinLog("RefreshJoinThreadInsertSideSessionAfterApplyCore | recapture failed | feature=" & SafeGetHoleFeatureName(feat))
                    Return False
                End If
            Next

            JoinLogSep("THREAD INSERT SESSION REFRESH")
            ' The dump lists the side's holes after refresh, both preserved non-thread holes and
            ' recaptured thread holes.
            JoinLog(BuildJoinSessionDebugDump(GetJoinSessionHolesSnapshotBySide(side), "AFTER_APPLY_THREADINSERT | " & side.ToString()))
            Return True

        Finally
            ' Restores the runtime fields saved before this side's values were set.
            RestoreJoinRuntimeContextSnapshot(runtimeSnapshot)
        End Try

    End Function

    ''' <summary>
    ''' Side A is refreshed only for Gwint. No face seed is kept for side A, so Nothing is passed
    ''' and the stable-face lookup falls back to the remembered face.
    ''' </summary>
    Private Function RefreshJoinThreadInsertSideASessionAfterApply(ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not ShouldUseJoinThreadInsert(ctx) Then Return True

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        ' Non-Gwint kinds leave side A alone and count as success.
        If connectionKind <> RoboJoinConnectionKind.Gwint Then Return True

        Return RefreshJoinThreadInsertSideSessionAfterApplyCore(
        ctx,
        RoboJoinLogicalSide.SideA,
        _joinThreadInsertSideATargetOccurrence,
        _joinThreadInsertSideATargetFace,
        Nothing,
        _joinThreadInsertSideAHeadSide,
        _joinThreadInsertSideAFeatureNames,
        RoboJoinConnectionKind.Gwint)
    End Function
    ''' <summary>
    ''' Uses the same applicability test as ApplyJoinThreadInsertSelectedRowToSideBGeometry and
    ''' passes the real connection kind: PodSrube, or Gwint in the projection-insert case.
    ''' </summary>
    Private Function RefreshJoinThreadInsertSideBSessionAfterApply(ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not ShouldUseJoinThreadInsert(ctx) Then Return True

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        Dim isProjectionInsertWithFasteners As Boolean =
        (ctx.Req.ActiveMode = RoboHoleMode.Otwor AndAlso ctx.Req.UseProjectionInsertFasteners AndAlso connectionKind = RoboJoinConnectionKind.Gwint)

        If connectionKind <> RoboJoinConnectionKind.PodSrube AndAlso Not isProjectionInsertWithFasteners Then Return True

        Return RefreshJoinThreadInsertSideSessionAfterApplyCore(
        ctx,
        RoboJoinLogicalSide.SideB,
        _joinThreadInsertSideBTargetOccurrence,
        _joinThreadInsertSideBTargetFace,
        _joinThreadInsertSideBTargetFaceSeed,
        _joinThreadInsertSideBHeadSide,
        _joinThreadInsertSideBFeatureNames,
        connectionKind)
    End Function
    ''' <summary>
    ''' Returns a face usable for recapture. A seed-based live face is tried first, then the given
    ''' face if it is readable, otherwise Nothing.
    ''' </summary>
    Private Function ResolveThreadInsertStableTargetFaceForRecapture(
        targetOccurrence As Inventor.ComponentOccurrence,
        targetFace As Inventor.FaceProxy,
        targetFaceSeed As RoboStablePlanarFaceSeed,
        logPrefix As String) As Inventor.FaceProxy

        If targetOccurrence Is Nothing Then Return Nothing

        ' The seed path runs only on versions older than 2024 and only when a seed exists; newer
        ' versions go straight to the given face.
        If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) AndAlso targetFaceSeed IsNot Nothing Then

            Dim stableFace As Inventor.FaceProxy =
            ResolveStablePlanarFaceSeedToLiveFace(
                targetFaceSeed,
                targetOccurrence,
                targetFace)

            If stableFace IsNot Nothing Then
                JoinLog("[JOIN2020] " & logPrefix & " stable target face resolved | face=" & JoinFaceText(stableFace))
                Return stableFace
            End If

            ' A seed miss is logged and then falls through to the plain face check rather than
            ' failing at once.
            JoinLog("[JOIN2020] " & logPrefix & " stable target face MISS")
        End If

        ' A face that fails the basic readability check gives Nothing, which the caller treats as
        ' a failure.
        If IsFaceProxyReadableBasic(targetFace) Then
            Return targetFace
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Picks the side that carries the thread. An explicit side from the pre-resolution wins;
    ''' otherwise the side is derived from ctx the same way as in the single-argument overload.
    ''' </summary>
    Private Function ResolveJoinThreadInsertCarrierSide(
    ctx As RoboHoleExecutionContext,
    res As RoboJoinThreadInsertPreResolutionResult) As RoboJoinLogicalSide

        ' Unknown in the result means it has no opinion, and the side is then derived from the
        ' connection kind.
        If res IsNot Nothing AndAlso res.CarrierLogicalSide <> RoboJoinLogicalSide.Unknown Then
            Return res.CarrierLogicalSide
        End If

        ' ------------------------------------------------------------------
        ' Jeżeli kliknięto dokładnie otwór wciskany (Pod śrubę) dla Insert z
        ' "Generuj otwory pod złączki", to z definicji chwytamy za gwint 
        ' na mocowanej części wciskanej (SideB), niezależnie czy to SeatTable 
        ' dał opcję Pod śrubę czy Gwint.
        ' ------------------------------------------------------------------
        If IsProjectionInsertGwintThreadInsert(ctx) Then Return RoboJoinLogicalSide.SideB

        ' Gwint maps to SideA, PodSrube to SideB, and any other kind to Unknown, which makes the
        ' plan builder return no plans.
        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        Select Case connectionKind
            Case RoboJoinConnectionKind.Gwint
                Return RoboJoinLogicalSide.SideA
            Case RoboJoinConnectionKind.PodSrube
                Return RoboJoinLogicalSide.SideB
        End Select

        Return RoboJoinLogicalSide.Unknown
    End Function

    ''' <summary>
    ''' Never returns Nothing: a missing result or designation gives an empty string, trimmed
    ''' otherwise.
    ''' </summary>
    Private Function ResolveJoinThreadInsertCarrierThreadDesignation(
        res As RoboJoinThreadInsertPreResolutionResult) As String

        If res Is Nothing Then Return ""
        Return If(res.ResolvedCarrierThreadDesignation, "").Trim()
    End Function

    ''' <summary>
    ''' Derives the insert diameter from the carrier thread designation via TryParseJoinDiameterMm,
    ''' rounded to three decimals. For example, a parsed 7.9996 becomes 8.0. An empty designation or
    ''' a failed parse gives 0, which the plan builder rejects.
    ''' </summary>
    Private Function ResolveJoinThreadInsertInsertDiameterMm(
        res As RoboJoinThreadInsertPreResolutionResult) As Double

        Dim carrierThreadDesignation As String = ResolveJoinThreadInsertCarrierThreadDesignation(res)
        Dim carrierMajorDiameter As Double = 0.0R

        If Not String.IsNullOrWhiteSpace(carrierThreadDesignation) Then
            If TryParseJoinDiameterMm(carrierThreadDesignation, carrierMajorDiameter) Then
                Return Math.Round(carrierMajorDiameter, 3, MidpointRounding.AwayFromZero)
            End If
        End If

        Return 0.0R
    End Function
    ''' <summary>
    ''' Builds the fastener description for the selected row from the cached binding and match,
    ''' resolves its content family, and ensures a purchased file. Any missing piece logs and
    ''' returns Nothing.
    ''' </summary>
    Private Function BuildJoinThreadInsertSelectedResolvedFastener(
    ctx As RoboHoleExecutionContext) As RoboJoinResolvedFastener

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return Nothing
        If Not ShouldUseJoinThreadInsert(ctx) Then Return Nothing

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        If connectionKind <> RoboJoinConnectionKind.Gwint AndAlso connectionKind <> RoboJoinConnectionKind.PodSrube Then
            Return Nothing
        End If

        Dim pre As RoboJoinThreadInsertPreResolutionResult = _joinThreadInsertLastPreResolution
        If pre Is Nothing Then
            JoinLog("BuildJoinThreadInsertSelectedResolvedFastener | preResolution = Nothing")
            Return Nothing
        End If

        If pre.Binding Is Nothing Then
            JoinLog("BuildJoinThreadInsertSelectedResolvedFastener | Binding = Nothing")
            Return Nothing
        End If

        If pre.SelectedMatch Is Nothing Then
            JoinLog("BuildJoinThreadInsertSelectedResolvedFastener | SelectedMatch = Nothing")
            Return Nothing
        End If

        Dim b As FastenerBindingRow = pre.Binding
        ' Only bindings whose trimmed Kind equals "Insert", ignoring case, are accepted; a Nothing
        ' Kind is treated as empty and rejected.
        If Not String.Equals(If(b.Kind, "").Trim(), "Insert", StringComparison.OrdinalIgnoreCase) Then
            JoinLog("BuildJoinThreadInsertSelectedResolvedFastener | binding.Kind <> Insert | kind=" & b.Kind)
            Return Nothing
        End If

        Dim resolved As New RoboJoinResolvedFastener()
        resolved.Binding = b
        ' The insert uses the Dowel connection type and default geometry, the same values each
        ' direct plan sets below.
        resolved.ConnectionType = ThisRule_ROBOHOLE.RoboJoinInsertConnectionType.Dowel
        resolved.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry

        resolved.BindingDisplayName = If(b.DisplayName, "").Trim()
        resolved.BindingKind = If(b.Kind, "").Trim()
        resolved.FamilyDisplayName = If(b.FamilyDisplayName, "").Trim()
        resolved.FamilyFullPath = If(b.FamilyFullPath, "").Trim()
        resolved.FamilyInternalName = If(b.FamilyInternalName, "").Trim()
        resolved.FamilyContentIdentifier = If(b.FamilyContentIdentifier, "").Trim()
        resolved.PrimaryColumnName = If(b.PrimaryColumnName, "").Trim()
        resolved.LengthColumnName = If(b.LengthColumnName, "").Trim()

        ' Catalog length and normalized primary value come from the selected match, not the
        ' binding; CatalogLengthMm later becomes each plan's LengthMm.
        resolved.CatalogMatch = pre.SelectedMatch
        resolved.PrimaryNormalized = If(pre.SelectedMatch.PrimaryNormalized, "").Trim()
        resolved.CatalogLengthMm = pre.SelectedMatch.LengthMm

        ' The insert-side iMate is primary and the seat-side iMate is secondary.
        ' ExecuteJoinThreadInsertDirectInsert refuses to continue when the primary is empty.
        resolved.PrimaryIMateName = If(b.InsertiMateName, "").Trim()
        resolved.SecondaryIMateName = If(b.SeatiMateName, "").Trim()
        resolved.DebugName = "JOIN_THREADINSERT_RESOLVED_SELECTED_ROW"

        ' Without a resolved content family, no purchased file can be produced, so the build stops
        ' here.
        Dim fam As Inventor.ContentFamily = ResolveJoinContentFamilyForBinding(b)
        If fam Is Nothing Then
            JoinLog("BuildJoinThreadInsertSelectedResolvedFastener | ResolveJoinContentFamilyForBinding = Nothing")
            Return Nothing
        End If

        resolved.ResolvedFamily = fam
        resolved.HasResolvedFamily = True
        resolved.ResolvedFamilyDisplayName = If(b.FamilyDisplayName, "").Trim()
        resolved.ResolvedFamilyInternalName = If(b.FamilyInternalName, "").Trim()

        ' If the purchased file cannot be ensured, the build aborts. Each plan later copies its
        ' FilePath from resolved.PurchasedFilePath.
        If Not EnsureJoinPurchasedFileForResolvedFastener(resolved) Then
            JoinLog("BuildJoinThreadInsertSelectedResolvedFastener | EnsureJoinPurchasedFileForResolvedFastener FAILED")
            Return Nothing
        End If

        JoinLog("BuildJoinThreadInsertSelectedResolvedFastener | OK | row=" & resolved.CatalogMatch.RowIndex.ToString() &
            " | lenMm=" & resolved.CatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | file=" & resolved.PurchasedFilePath)

        Return resolved
    End Function
    ''' <summary>
    ''' Builds one insert plan per usable thread hole on the carrier side. It always returns a list,
    ''' never Nothing, and that list is empty when any prerequisite is missing.
    ''' </summary>
    Private Function BuildJoinThreadInsertDirectInsertPlans(
    ctx As RoboHoleExecutionContext,
    resolved As RoboJoinResolvedFastener) As List(Of RoboJoinInsertPlan)

        Dim plans As New List(Of RoboJoinInsertPlan)()

        If ctx Is Nothing Then Return plans
        If resolved Is Nothing Then Return plans

        Dim pre As RoboJoinThreadInsertPreResolutionResult = _joinThreadInsertLastPreResolution
        If pre Is Nothing Then
            JoinLog("BuildJoinThreadInsertDirectInsertPlans | preResolution = Nothing")
            Return plans
        End If

        Dim carrierSide As RoboJoinLogicalSide = ResolveJoinThreadInsertCarrierSide(ctx, pre)
        If carrierSide = RoboJoinLogicalSide.Unknown Then
            JoinLog("BuildJoinThreadInsertDirectInsertPlans | carrierSide = Unknown")
            Return plans
        End If

        Dim carrierThreadDesignation As String = ResolveJoinThreadInsertCarrierThreadDesignation(pre)
        If String.IsNullOrWhiteSpace(carrierThreadDesignation) Then
            JoinLog("BuildJoinThreadInsertDirectInsertPlans | carrierThreadDesignation empty")
            Return plans
        End If

        Dim insertDiameterMm As Double = ResolveJoinThreadInsertInsertDiameterMm(pre)
        If insertDiameterMm <= 0.0R Then
            JoinLog("BuildJoinThreadInsertDirectInsertPlans | insert diameter <= 0")
            Return plans
        End If

        ' ------------------------------------------------------------------
        ' Nie bierzemy tylko dokładnego match'a PodSrube,
        ' tylko cały carrierSession ze strony nośnej.
        ' Lista holes wybiera potem tylko otwory gwintowane.
        ' ------------------------------------------------------------------
        Dim carrierSession As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(carrierSide)
        ' The carrier session is a snapshot of the holes registered for that side, such as those
        ' rebuilt by the session refresh above.
        If carrierSession Is Nothing OrElse carrierSession.Count = 0 Then
            JoinLog("BuildJoinThreadInsertDirectInsertPlans | carrierSession empty | side=" & carrierSide.ToString())
            Return plans
        End If

        ' Holes need both InsertRefEdge and SeatFace because each plan is positioned from them.
        ' Holes whose thread does not match the carrier designation are dropped in this first
        ' pass.
        Dim threadHoles As List(Of SessionHole) = carrierSession.
            Where(Function(sh) sh IsNot Nothing).
            Where(Function(sh) sh.HoleKind = RoboJoinHoleKind.Thread).
            Where(Function(sh) sh.InsertRefEdge IsNot Nothing).
            Where(Function(sh) sh.SeatFace IsNot Nothing).
            Where(Function(sh)
                      Return JoinCarrierHoleMatchesThread(
                          sh,
                          carrierThreadDesignation)
                  End Function).
            ToList()

        If threadHoles.Count = 0 Then
            ' ------------------------------------------------------------------
            ' Dalszy fallback zostaje, ale już nie jest to główna droga:
            ' najpierw próbujemy exact thread match, a dopiero potem
            ' bierzemy wszystkie otwory gwintowane ze strony nośnej.
            ' ------------------------------------------------------------------
            JoinLog("BuildJoinThreadInsertDirectInsertPlans | no exact thread match, fallback to all thread holes | side=" & carrierSide.ToString())

            ' The fallback keeps the edge and face requirements and drops only the thread-match
            ' filter.
            threadHoles = carrierSession.
                Where(Function(sh) sh IsNot Nothing).
                Where(Function(sh) sh.HoleKind = RoboJoinHoleKind.Thread).
                Where(Function(sh) sh.InsertRefEdge IsNot Nothing).
                Where(Function(sh) sh.SeatFace IsNot Nothing).
                ToList()
        End If

        If threadHoles.Count = 0 Then
            JoinLog("BuildJoinThreadInsertDirectInsertPlans | threadHoles empty after fallback | side=" & carrierSide.ToString())
            Return plans
        End If

        ' Each plan copies its reference edge and seat face from its session hole. Diameter,
        ' length, file and iMates are the same for every plan.
        For Each ded In threadHoles

            Dim plan As New RoboJoinInsertPlan()
            plan.SourceSessionHole = ded
            plan.SourceFastenerRequest = Nothing

            plan.FastenerKind = RoboJoinInsertFastenerKind.Dowel
            plan.ConnectionType = RoboJoinInsertConnectionType.Dowel
            plan.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry

            plan.FilePath = If(resolved.PurchasedFilePath, "").Trim()
            ' ThreadDesignation stays empty while the diameter carries the carrier size. For
            ' example, a designation parsed to 8 mm with a row LengthMm of 10 gives DiameterMm 8
            ' and LengthMm 10.
            plan.ThreadDesignation = ""
            plan.DiameterMm = insertDiameterMm
            plan.LengthMm = resolved.CatalogLengthMm
            plan.FitName = ""

            plan.InsertRefEdge = ded.InsertRefEdge
            plan.SeatFace = ded.SeatFace

            plan.PrimaryIMateName = If(resolved.PrimaryIMateName, "").Trim()
            plan.SecondaryIMateName = If(resolved.SecondaryIMateName, "").Trim()

            ' The plan is tied to the carrier side, so execution works against that side's live
            ' geometry.
            plan.LiveLogicalSide = carrierSide
            plan.DebugName = "JOIN_THREADINSERT_DIRECT"

            ' A plan rejected by IsValid is logged and skipped, and the other holes still get
            ' plans.
            If Not plan.IsValid() Then
                JoinLog("BuildJoinThreadInsertDirectInsertPlans | INVALID plan | session=" & ded.DebugName)
                Continue For
            End If

            plans.Add(plan)
        Next

        Return plans
    End Function
    ''' <summary>
    ''' Entry step for placing inserts. It builds the resolved fastener, checks its insert iMate,
    ''' builds plans and executes them. User-facing message boxes report each failure, and True is
    ''' returned without action when thread insert does not apply.
    ''' </summary>
    Private Function ExecuteJoinThreadInsertDirectInsert(ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not ShouldUseJoinThreadInsert(ctx) Then Return True

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        If connectionKind <> RoboJoinConnectionKind.Gwint AndAlso connectionKind <> RoboJoinConnectionKind.PodSrube Then
            Return True
        End If

        Dim resolved As RoboJoinResolvedFastener = BuildJoinThreadInsertSelectedResolvedFastener(ctx)
        If resolved Is Nothing Then
            MsgBox("WKŁADKA GWINTOWANA: nie udało się przygotować konkretnego membera wkładki.",
               vbExclamation,
               "WKŁADKA GWINTOWANA")
            Return False
        End If

        ' Placement depends on the insert iMate name, so a binding without InsertiMateName stops
        ' before any plan is built.
        If String.IsNullOrWhiteSpace(If(resolved.PrimaryIMateName, "").Trim()) Then
            MsgBox("WKŁADKA GWINTOWANA: wybrany binding nie ma ustawionego InsertiMateName.",
               vbExclamation,
               "WKŁADKA GWINTOWANA")
            Return False
        End If

        Dim plans As List(Of RoboJoinInsertPlan) = BuildJoinThreadInsertDirectInsertPlans(ctx, resolved)

        JoinLogSep("THREAD INSERT DIRECT INSERT")
        JoinLog("SelectedRow=" & resolved.CatalogMatch.RowIndex.ToString() &
            " | LengthMm=" & resolved.CatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | File=" & resolved.PurchasedFilePath &
            " | Plans=" & If(plans Is Nothing, 0, plans.Count).ToString())

        ' Diagnostics are shown before the empty check, so an empty plan list is still reported.
        ShowJoinInsertPlanDiagnostics(plans, "THREAD_INSERT_DIRECT_INSERT")

        If plans Is Nothing OrElse plans.Count = 0 Then
            MsgBox("WKŁADKA GWINTOWANA: nie udało się zbudować InsertPlan dla wkładki.",
               vbExclamation,
               "WKŁADKA GWINTOWANA")
            Return False
        End If

        ' The result of the shared plan executor becomes this step's result.
        Return ExecuteJoinInsertPlans(ctx, plans)
    End Function
    ''' <summary>
    ''' Gate used by every entry step: the request flag must be set and the connection kind must be
    ''' Gwint or PodSrube.
    ''' </summary>
    Private Function ShouldUseJoinThreadInsert(ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not ctx.Req.UseThreadInsert Then Return False

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)

        Return connectionKind = RoboJoinConnectionKind.Gwint OrElse
           connectionKind = RoboJoinConnectionKind.PodSrube
    End Function

    ''' <summary>
    ''' Same mapping as the two-argument overload without the pre-resolution step: the
    ''' projection-insert Gwint case goes to SideB, Gwint to SideA, PodSrube to SideB, and anything
    ''' else to Unknown.
    ''' </summary>
    Private Function ResolveJoinThreadInsertCarrierSide(ctx As RoboHoleExecutionContext) As RoboJoinLogicalSide

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)

        ' ------------------------------------------------------------------
        ' Jeżeli kliknięto dokładnie otwór wciskany (Pod śrubę) dla Insert z
        ' "Generuj otwory pod złączki", to z definicji chwytamy za gwint 
        ' na mocowanej części wciskanej (SideB)
        ' ------------------------------------------------------------------
        If IsProjectionInsertGwintThreadInsert(ctx) Then Return RoboJoinLogicalSide.SideB

        Select Case connectionKind
            Case RoboJoinConnectionKind.Gwint
                ' Gwint bezpośrednio wycina nam Master (SideA)
                Return RoboJoinLogicalSide.SideA
            Case RoboJoinConnectionKind.PodSrube
                ' Pod śrubę wycina nam Dziecko (SideB)
                Return RoboJoinLogicalSide.SideB
        End Select

        Return RoboJoinLogicalSide.Unknown
    End Function
End Class
