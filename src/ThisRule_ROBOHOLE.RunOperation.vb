Imports Inventor
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE

#Region "RUN_OPERATION"

    ''' <summary>
    ''' One operation on a picked target face, by the toolbar's mode: OTWORY / FASOLKI RZUTY project
    ''' the picked source holes (or, with fasteners, run the projection insert of the chosen
    ''' connection), OTWORY NOWE runs the pattern, POŁĄCZENIE the join pipeline, WSTAW NORMALIA the
    ''' manual insert. Picking of the next target face starts again afterwards.
    ''' </summary>
    Private Sub RunExecuteOperationForFace(face As FaceProxy)
        If face Is Nothing OrElse Not continueLoop Then Exit Sub

        If miniToolBar.ActiveMode = RoboHoleMode.Insert Then
            miniToolBar.IsInputLocked = False
            BeginManualInsertPlacementPick(True)
            Exit Sub
        End If

        _isRunningOperation = True
        Try
            StopPickTargetFace()
            Dim req As RoboHoleOperationRequest = BuildOperationRequestFromToolbar(face)
            If req Is Nothing Then
                MsgBox("Wskazana płaszczyzna nie należy do części (IPT).", MsgBoxStyle.Exclamation, "ROBO HOLE")
                Exit Try
            End If

            Select Case req.ActiveMode
                Case RoboHoleMode.Otwor, RoboHoleMode.Fasolka
                    If Not ResolveRequestAssociativeProjection(req) Then Exit Try
                    If IsProjectionInsertPrzelotLikeRequest(req) Then
                        If Not CollectProjectionInsertPrzelotLikeInputs(req) Then Exit Try
                    ElseIf Not CollectSourceInputs(req) Then
                        Exit Try
                    End If
                    Dim ctx As RoboHoleExecutionContext = CreateExecutionContext(req)
                    If ctx Is Nothing Then Exit Try
                    If req.UseProjectionInsertFasteners AndAlso req.ActiveMode = RoboHoleMode.Otwor Then
                        ExecuteProjectionInsertMode(ctx)
                    Else
                        ExecuteProjectionMode(ctx)
                    End If

                Case RoboHoleMode.Wzorce
                    If Not CollectPatternSelectionInputs(req) Then Exit Try
                    Dim ctx As RoboHoleExecutionContext = CreateExecutionContext(req)
                    If ctx IsNot Nothing Then ExecutePatternMode(ctx)

                Case RoboHoleMode.JoinMode
                    If Not ResolveRequestAssociativeProjection(req) OrElse Not CollectJoinModeInputs(req) Then Exit Try
                    Dim ctx As RoboHoleExecutionContext = CreateExecutionContext(req)
                    If ctx IsNot Nothing Then ExecuteJoinModeOrchestrator(ctx)
            End Select
        Catch ex As Exception
            MsgBox("ROBO HOLE – błąd operacji: " & ex.Message, MsgBoxStyle.Critical, "ROBO HOLE")
        Finally
            _isRunningOperation = False
            Try : ClearJoinModeTransientRuntimeState(False) : Catch : End Try
            If continueLoop AndAlso miniToolBar IsNot Nothing Then
                miniToolBar.IsInputLocked = False
                BeginPickTargetFace()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The request of one operation: the picked face, its part, and every setting of the toolbar
    ''' (wizard settings, pattern parameters, join bindings). Nothing when the face is not on a part.
    ''' </summary>
    Private Function BuildOperationRequestFromToolbar(face As FaceProxy) As RoboHoleOperationRequest
        Dim occ As ComponentOccurrence = face.ContainingOccurrence
        Dim def As PartComponentDefinition = If(occ IsNot Nothing, TryCast(occ.Definition, PartComponentDefinition), Nothing)
        If def Is Nothing Then Return Nothing

        Dim tb As Toolbar_ROBOHOLE = miniToolBar
        Dim wz As WzSettings = GetWzSettingsFromToolbar(tb)
        Dim prm As RoboHolePatternParams = GetPatternParamsFromToolbar(tb)
        Dim uom As UnitsOfMeasure = CType(def.Document, PartDocument).UnitsOfMeasure
        Dim dowel = ParseDowelSpec(wz.DowelSize)

        Dim req As New RoboHoleOperationRequest() With {
            .TargetFace = face,
            .TargetOccurrence = occ,
            .TargetDefinition = def,
            .TargetFaceSeed = Nothing,
            .ActiveMode = tb.ActiveMode,
            .UseAssociative = My.Settings.RoboHole_AssociativeProjection,
            .ThroughHoles = tb.ThroughHoles,
            .TypOtworu = tb.SelectedGniazdo,
            .TypFasolka = tb.SelectedFasolkaText,
            .SlotHeight = tb.SlotWidthMm / 10.0,
            .BuildKey = tb.SelectedFasolkaKlucz,
            .Wz = wz,
            .Prm = prm,
            .ConnectionKind = tb.SelectedConnectionKind,
            .UseProjectionInsertFasteners = tb.UseProjectionInsertFasteners,
            .UseSlotInsertFasteners = tb.UseSlotInsertFasteners,
            .ProjectionInsertForkModeRequested = tb.ProjectionInsertForkModeRequested,
            .JoinAllowMultiThrough = tb.JoinAllowMultiThrough,
            .DowelMm = dowel.Item1,
            .DowelFit = wz.DowelFit,
            .PrimaryFitName = wz.PrimaryFitName,
            .CounterboreFitName = wz.CounterboreFitName,
            .TapDepthMm = ParseDepthExprToMm(prm.TapDepthExpr, uom, "TapDepth"),
            .DowelDepthMm = ParseDepthExprToMm(prm.DowelDepthExpr, uom, "DowelDepth"),
            .SelectedPattern = tb.SelectedPattern,
            .PatternAutoPitch = tb.WzAutoPitch,
            .FitMounting = tb.WzFitMounting,
            .JoinMinimumCounterboreDepthMm = tb.JoinMinimumCounterboreDepthMm,
            .JoinSelectedScrewBindingDisplayName = tb.SelectedJoinScrewBindingDisplayName,
            .JoinSelectedCountersunkScrewBindingDisplayName = tb.SelectedJoinCountersunkScrewBindingDisplayName,
            .JoinSelectedDowelBindingDisplayName = tb.SelectedJoinDowelBindingDisplayName,
            .JoinSelectedNutBindingDisplayName = tb.SelectedJoinNutBindingDisplayName,
            .JoinSelectedHeadWasherBindingDisplayName = tb.SelectedJoinHeadWasherBindingDisplayName,
            .JoinSelectedNutWasherBindingDisplayName = tb.SelectedJoinNutWasherBindingDisplayName,
            .JoinSelectedInsertBindingDisplayName = tb.SelectedJoinInsertBindingDisplayName,
            .JoinSelectedSpacerMaterialName = tb.SelectedJoinSpacerMaterialName,
            .UseThreadInsert = tb.UseJoinThreadInsert,
            .UseRegulation = tb.UseJoinRegulation,
            .ManualInsertMode = tb.SelectedManualInsertMode}
        Return req
    End Function

    ''' <summary>
    ''' The associative-projection setting of the request stands only where the target's adaptive
    ''' diagnostics allow it (ResolveAssociativeProjectionByAdaptiveDiagnostics); False when the
    ''' operation is aborted.
    ''' </summary>
    Private Function ResolveRequestAssociativeProjection(req As RoboHoleOperationRequest) As Boolean
        If Not req.UseAssociative Then Return True
        BuildTopAssemblyTreeSnapshotForDiagnostics()
        Dim verdict = New RoboHoleAdaptiveDiagnostics(_lastAsmTreeAnalysis).DebugVerifyTargetAndPathAdaptive(req.TargetOccurrence, False)
        Return ResolveAssociativeProjectionByAdaptiveDiagnostics(req.UseAssociative, verdict)
    End Function

    ''' <summary>
    ''' OTWORY / FASOLKI RZUTY: the source bodies are copied into the target, their holes (slots)
    ''' projected onto a sketch on the target face, grouped by the hole map and cut.
    ''' </summary>
    Private Function ExecuteProjectionMode(ctx As RoboHoleExecutionContext) As Boolean
        Dim req As RoboHoleOperationRequest = ctx.Req
        Try
            Dim resolver As HoleMapResolver = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv", 0.001)
            If resolver Is Nothing Then
                MsgBox("Nie udało się załadować hole_diameter_mapping.csv.", MsgBoxStyle.Critical, "ROBO HOLE")
                Return False
            End If
            If Not ProjectSourceHolesOntoWorkSketch(ctx) Then Return False

            GrupujSzkice(ctx.WorkSketch, ctx.ActiveMode, resolver, miniToolBar.MakeThreadFromRanges)
            UtworzSlotyLubFasolki(ctx.TargetDefinition, ctx.WorkSketch, req.TypOtworu, req.TypFasolka, resolver, req.ThroughHoles,
                                  ctx.ActiveMode, req.DirectionEdgeData, req.SlotHeight, req.TapDepthMm, req.DowelDepthMm,
                                  req.BuildKey, req.KeyDirectionSign)

            If ctx.ActiveMode = RoboHoleMode.Fasolka AndAlso req.UseSlotInsertFasteners Then
                If Not CaptureSlotInsertHostSeeds(ctx, resolver) Then Return False
                If Not ExecuteSlotInsertPlanningPreview(ctx, resolver) Then Return False
                If Not ExecuteSlotInsertResolutionPreview(ctx) Then Return False
                If Not ExecuteSlotInsertExecution(ctx) Then Return False
            End If
            Return True
        Finally
            CleanupAfterSourceDrivenMode(ctx)
        End Try
    End Function

    ''' <summary>
    ''' Copies the source bodies into the target and projects their holes onto the context's work
    ''' sketch (anchor sketch first, as the join's side B does).
    ''' </summary>
    Private Function ProjectSourceHolesOntoWorkSketch(ctx As RoboHoleExecutionContext) As Boolean
        ApplyAssociativeGroundingIfNeeded(ctx)
        If Not CreateExecutionAnchorSketch(ctx) Then Return False
        ctx.JoinCopiedSurfaceBodies = CopySurfaceBodiesForExecution(ctx)
        If ctx.JoinCopiedSurfaceBodies Is Nothing OrElse ctx.JoinCopiedSurfaceBodies.Count = 0 Then
            MsgBox("Kopiowanie geometrii źródłowej nie zwróciło żadnej bryły.", MsgBoxStyle.Exclamation, "ROBO HOLE")
            Return False
        End If
        UpdateDocumentsAfterCopy(ctx.TargetDefinition)
        If Not CreateExecutionWorkSketch(ctx) Then Return False
        RzutujNaSzkicOK2(ctx.JoinCopiedSurfaceBodies, ctx.TargetOccurrence, ctx.WorkSketch, ctx.ActiveMode, ctx.SimplifiedFeatures)
        Return True
    End Function

    ''' <summary>
    ''' OTWORY RZUTY with fasteners: the existing holes become side B and the new side A gets the
    ''' holes and fasteners of the chosen connection (GWINT: the projected threads are side B).
    ''' </summary>
    Private Function ExecuteProjectionInsertMode(ctx As RoboHoleExecutionContext) As Boolean
        ' The holes made by the run are captured into the join session like a join's.
        _projectionInsertJoinCaptureActive = True
        Try
            Select Case ctx.Req.ConnectionKind
                Case RoboJoinConnectionKind.Gwint
                    Return ExecuteProjectionInsertGwintMode(ctx)
                Case RoboJoinConnectionKind.GwintFit
                    Return ExecuteProjectionInsertGwintFitMode(ctx)
                Case RoboJoinConnectionKind.Przelot
                    Return ExecuteProjectionInsertPrzelotMode(ctx)
                Case RoboJoinConnectionKind.PrzelotFit
                    Return ExecuteProjectionInsertPrzelotFitMode(ctx)
                Case RoboJoinConnectionKind.PodSrube
                    Return ExecuteProjectionInsertPodSrubeMode(ctx)
                Case RoboJoinConnectionKind.PodSrubeFit
                    Return ExecuteProjectionInsertPodSrubeFitMode(ctx)
                Case Else
                    MsgBox("OTWORY RZUTY z normaliami: połączenie " & RoboJoinConnectionMeta.Caption(ctx.Req.ConnectionKind) &
                           " nie jest obsługiwane w tym trybie.", MsgBoxStyle.Information, "ROBO HOLE")
                    Return False
            End Select
        Finally
            _projectionInsertJoinCaptureActive = False
            CleanupAfterSourceDrivenMode(ctx)
        End Try
    End Function

    ''' <summary>
    ''' GWINT: the existing holes are captured (side B, the screw heads' side), the projection cuts
    ''' their threads into the target and the thread inserts (when ticked) go into them through the
    ''' bridge; then each existing hole takes its screw into its thread.
    ''' </summary>
    Private Function ExecuteProjectionInsertGwintMode(ctx As RoboHoleExecutionContext) As Boolean
        If Not HasProjectionInsertSourceCylinders(ctx) Then Return False
        Dim resolver As HoleMapResolver = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv", 0.001)
        If resolver Is Nothing Then Return False

        Dim existingHoles As New List(Of SessionHole)()
        BeginJoinExecutionContext(ctx.Req, RoboJoinLogicalSide.SideB)
        Try
            For Each sourceFace As FaceProxy In sourceFaceList
                Dim sh As SessionHole = Nothing
                If Not TryBuildExistingProjectionGwintSessionHole(ctx, sourceFace, resolver, sh) Then Return False
                sh.AnchorEntryFace = ctx.TargetFace
                existingHoles.Add(sh)
            Next
            If Not ExecuteProjectionMode(ctx) Then Return False
        Finally
            EndJoinExecutionContext()
        End Try

        If Not ExecuteProjectionInsertGwintThreadInsertBridge(ctx) Then Return False
        Return ExecuteProjectionInsertFastenerPipeline(ctx, RoboJoinLogicalSide.SideB, existingHoles,
                                                       GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB))
    End Function

    ''' <summary>
    ''' POD ŚRUBĘ: the existing threads (and dowel holes) are side B, the target gets the clearance
    ''' holes (side A, the screw heads' side), and each screw goes from the target into its thread.
    ''' </summary>
    Private Function ExecuteProjectionInsertPodSrubeMode(ctx As RoboHoleExecutionContext) As Boolean
        If Not HasProjectionInsertSourceCylinders(ctx) Then Return False
        JoinLogSep("PROJ-INSERT POD SRUBE START")
        If Not CaptureExistingProjectionSideB_Przelot(ctx) Then Return False
        If Not ExecuteProjectionInsertPodSrube_CreateSideA(ctx) Then Return False
        Return ExecuteProjectionInsertFastenerPipeline(ctx, RoboJoinLogicalSide.SideA,
                                                       BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideA, True),
                                                       GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB))
    End Function

    ''' <summary>
    ''' POD ŚRUBĘ FIT: the existing holes (thread under a fitted counterbore, picked by the
    ''' counterbore's cylinder) fix the fitted screw and are side B, recaptured from their features;
    ''' the target gets the fitted through holes (side A). The join's POD ŚRUBĘ FIT stages then
    ''' choose the screw, bring the counterbores to it and insert it.
    ''' </summary>
    Private Function ExecuteProjectionInsertPodSrubeFitMode(ctx As RoboHoleExecutionContext) As Boolean
        ClearJoinPodSrubeFitRuntimeResolutionState()
        If Not HasProjectionInsertSourceCylinders(ctx) Then Return False
        JoinLogSep("PROJ-INSERT POD SRUBE FIT START")
        If Not CaptureExistingProjectionSideB_PrzelotFit(ctx) Then Return False
        If Not RememberProjectionInsertPodSrubeFitSideBFeatures(ctx) Then Return False
        If Not RefreshJoinPodSrubeFitSideBSessionAfterApply(ctx) Then Return False
        If Not ExecuteProjectionInsertPodSrube_CreateSideA(ctx) Then Return False
        If Not ExecuteJoinPodSrubeFitPreResolution(ctx) Then Return False
        If Not ApplyJoinPodSrubeFitSelectedRowToSideBGeometry(ctx) Then Return False
        If Not RefreshJoinPodSrubeFitSideBSessionAfterApply(ctx) Then Return False
        Dim activeList As List(Of SessionHole) = Nothing
        If Not ExecuteJoinModeSelectActiveSession(ctx, activeList) Then Return False
        Return ExecuteJoinPodSrubeFitDirectInsert(ctx)
    End Function

    Private Function HasProjectionInsertSourceCylinders(ctx As RoboHoleExecutionContext) As Boolean
        If sourceFaceList IsNot Nothing AndAlso sourceFaceList.Count > 0 Then Return True
        MsgBox("PROJ-INSERT " & RoboJoinConnectionMeta.Caption(ctx.Req.ConnectionKind) & ": brak wskazanych cylindrów otworów.", vbExclamation, "ROBOHOLE")
        Return False
    End Function

    ''' <summary>
    ''' The hole features of the picked existing holes stand as the POD ŚRUBĘ FIT side B, remembered
    ''' as the join remembers the side B holes it makes: in their own part, entered from the face
    ''' nearest the target. Through or blind is their own extent (the mode shows no PRZEJŚCIOWY):
    ''' blind when one of them is.
    ''' </summary>
    Private Function RememberProjectionInsertPodSrubeFitSideBFeatures(ctx As RoboHoleExecutionContext) As Boolean
        If ctx.Req.Wz IsNot Nothing Then ctx.Req.Wz.Through = True
        For Each sourceFace As FaceProxy In sourceFaceList
            Dim hole As HoleFeature = TryCast(sourceFace.CreatedByFeature, HoleFeature)
            Dim entryEdge As EdgeProxy = Nothing
            Dim entryCenter As Point = Nothing
            Dim entryFace As FaceProxy = Nothing
            If hole IsNot Nothing AndAlso TryResolveProjectionInsertClosestCircularEdgeFromTargetFace(sourceFace, ctx.TargetFace, entryEdge, entryCenter) Then
                entryFace = GetAdjacentPlanarFaceFromEdgeExcludingFace(entryEdge, sourceFace)
            End If
            If entryFace Is Nothing Then
                MsgBox("PROJ-INSERT POD ŚRUBĘ FIT: wskazany cylinder nie należy do otworu wierconego od strony części docelowej.", vbExclamation, "ROBOHOLE")
                Return False
            End If
            BeginJoinExecutionContext(New RoboHoleOperationRequest() With {
                .TargetOccurrence = sourceFace.ContainingOccurrence,
                .TargetFace = entryFace,
                .ConnectionKind = ctx.Req.ConnectionKind,
                .PrimaryFitName = ctx.Req.PrimaryFitName,
                .CounterboreFitName = ctx.Req.CounterboreFitName}, RoboJoinLogicalSide.SideB)
            Try
                RememberJoinPodSrubeFitSideBCreatedFeature(hole)
            Finally
                EndJoinExecutionContext()
            End Try
            If ctx.Req.Wz IsNot Nothing AndAlso hole.ExtentType <> PartFeatureExtentEnum.kThroughAllExtent Then ctx.Req.Wz.Through = False
        Next
        Return _joinPodSrubeFitSideBFeatureNames IsNot Nothing AndAlso _joinPodSrubeFitSideBFeatureNames.Count > 0
    End Function

    ''' <summary>
    ''' A projection insert's screws and dowels, placed as the join places them: planned from the
    ''' heads' side, resolved in the catalogue and inserted.
    ''' </summary>
    Private Function ExecuteProjectionInsertFastenerPipeline(ctx As RoboHoleExecutionContext, headSide As RoboJoinLogicalSide,
                                                             headHoles As List(Of SessionHole), oppositeHoles As List(Of SessionHole)) As Boolean
        Dim targetRequests As List(Of RoboJoinTargetHoleRequest) = BuildProjectionInsertTargetRequests(ctx, headHoles, oppositeHoles)
        If targetRequests.Count = 0 Then
            MsgBox("PROJ-INSERT: żaden otwór nie ma pary na tej samej osi po drugiej stronie.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        ctx.ActiveJoinSourceSide = headSide
        ctx.ActiveJoinSourceSession = headHoles
        Dim fastenerRequests As List(Of RoboJoinFastenerRequest) = Nothing
        Dim resolvedFasteners As List(Of RoboJoinResolvedFastener) = Nothing
        If Not ExecuteJoinModeFastenerPlanning(ctx, targetRequests, fastenerRequests) Then Return False
        If Not ExecuteJoinModeCatalogResolution(ctx, fastenerRequests, resolvedFasteners) Then Return False
        Return ExecuteJoinModeInsertExecutionFromCatalogResolution(ctx, resolvedFasteners)
    End Function

    ''' <summary>
    ''' The target requests of a projection insert: each hole of the heads' side paired with the hole
    ''' on its axis on the other side (its opposite seed), which gives the thread or dowel depth.
    ''' </summary>
    Private Function BuildProjectionInsertTargetRequests(ctx As RoboHoleExecutionContext, headHoles As List(Of SessionHole),
                                                         oppositeHoles As List(Of SessionHole)) As List(Of RoboJoinTargetHoleRequest)
        Dim targetRequests As New List(Of RoboJoinTargetHoleRequest)()
        For Each head As SessionHole In If(headHoles, New List(Of SessionHole)())
            Dim opposite As SessionHole = ResolveFastenerSourceSessionHole(New RoboJoinTargetHoleRequest() With {.SourceSessionHole = head}, oppositeHoles)
            If opposite Is Nothing Then Continue For
            Dim tr As New RoboJoinTargetHoleRequest() With {
                .SourceSessionHole = head,
                .OppositeSeedSessionHole = opposite,
                .Intent = ResolveJoinTargetHoleIntent(ctx, head),
                .GeometryFlavor = head.GeometryFlavor,
                .DiameterMm = head.DiameterMm,
                .ThreadDesignation = If(String.IsNullOrWhiteSpace(head.ThreadDesignation), If(opposite.ThreadDesignation, ""), head.ThreadDesignation),
                .IsThrough = opposite.IsThrough,
                .ThreadDepthMm = opposite.ThreadDepthMm,
                .EngagementMm = opposite.EngagementMm,
                .DowelEmbedmentMm = opposite.DowelEmbedmentMm,
                .TargetDiameterMm = If(head.HoleKind = RoboJoinHoleKind.Dowel, head.DiameterMm, 0.0),
                .TargetFitName = If(head.FitName, ""),
                .DebugName = "PROJ_INSERT_TARGETREQ_" & head.HoleKind.ToString().ToUpperInvariant()}
            If tr.IsValid() Then targetRequests.Add(tr)
        Next
        Return targetRequests
    End Function

    ''' <summary>
    ''' Projection insert: side A holes in the target, made from the picked cylinders projected
    ''' onto the target face, in the form of the connection (thread under a fitted counterbore,
    ''' through clearance, fitted through).
    ''' </summary>
    Private Function ExecuteProjectionInsertPodSrube_CreateSideA(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        Dim resolver As HoleMapResolver = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv", 0.001)
        If resolver Is Nothing Then Return False
        If ctx.EffectiveSourceFaces Is Nothing OrElse ctx.EffectiveSourceFaces.Count = 0 Then ctx.EffectiveSourceFaces = sourceFaceList

        BeginJoinExecutionContext(ctx.Req, RoboJoinLogicalSide.SideA)
        Try
            If Not ProjectSourceHolesOntoWorkSketch(ctx) Then
                JoinLog("ExecuteProjectionInsertPodSrube_CreateSideA | projection FAILED")
                Return False
            End If
            GrupujSzkice(ctx.WorkSketch, RoboHoleMode.Otwor, resolver, False)
            Select Case ctx.Req.ConnectionKind
                Case RoboJoinConnectionKind.GwintFit
                    Return CreateProjectionInsertGwintFitSideAHolesFromGroupedSketch(ctx)
                Case RoboJoinConnectionKind.PrzelotFit, RoboJoinConnectionKind.PodSrubeFit
                    Return CreateProjectionInsertPrzelotFitSideAHolesFromGroupedSketch(ctx)
                Case Else
                    Return CreateProjectionInsertPrzelotSideAHolesFromGroupedSketch(ctx, resolver)
            End Select
        Finally
            EndJoinExecutionContext()
        End Try
    End Function

    ''' <summary>
    ''' An existing hole of the projection's side B, from its cylinder: a dowel hole when the hole
    ''' map says reamer/fit, a thread when it says threaded, otherwise a clearance hole of the mapped
    ''' screw; mounted on its edge farthest from the target face.
    ''' </summary>
    Private Function TryBuildExistingProjectionGwintSessionHole(ctx As RoboHoleExecutionContext, sourceFace As FaceProxy,
                                                                resolver As HoleMapResolver, ByRef sessionHole As SessionHole) As Boolean
        sessionHole = Nothing
        If ctx Is Nothing OrElse ctx.TargetFace Is Nothing OrElse sourceFace Is Nothing OrElse resolver Is Nothing Then Return False
        If sourceFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then
            MsgBox("PROJ-INSERT: wskazane source muszą być cylindrami otworów.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If
        Dim occ As ComponentOccurrence = sourceFace.ContainingOccurrence
        If occ Is Nothing Then Return False

        Dim cylinder As RoboJoinCapturedCylinder = Nothing
        If Not TryBuildJoinCapturedCylinder(sourceFace, cylinder) OrElse cylinder Is Nothing OrElse Not cylinder.IsValid() Then Return False
        Dim diameterMm As Double = Math.Round(cylinder.RadiusCm * 20.0, 3, MidpointRounding.AwayFromZero)

        Dim hit As HoleResolveResult = resolver.Resolve(diameterMm / 10.0, True)
        If hit Is Nothing OrElse String.IsNullOrWhiteSpace(hit.Spec) Then
            MsgBox("PROJ-INSERT: nie rozpoznano otworu Ø" & diameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm w mapie otworów.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If
        Dim isDowel As Boolean = IsProjectionInsertDowelHoleType(hit.HoleType)

        Dim insertRefEdge As EdgeProxy = Nothing
        Dim anchor As Point = Nothing
        If Not TryResolveProjectionInsertFarthestCircularEdgeFromTargetFace(sourceFace, ctx.TargetFace, insertRefEdge, anchor) Then Return False
        Dim seatFace As FaceProxy = Nothing
        TryResolveProjectionInsertBestSeatFaceForSourceScrewEdge(insertRefEdge, occ, ctx.TargetFace, seatFace)
        ' An existing countersink is mounted as the add-in's own: on the cone's rim on the face, seated on that face.
        Dim countersink As Cone = If(seatFace IsNot Nothing, TryCast(seatFace.Geometry, Cone), Nothing)
        If countersink IsNot Nothing AndAlso TryResolveProjectionInsertFarthestCircularEdgeFromTargetFace(seatFace, ctx.TargetFace, insertRefEdge, Nothing) Then
            TryResolveProjectionInsertBestSeatFaceForSourceScrewEdge(insertRefEdge, occ, ctx.TargetFace, seatFace)
        End If

        Dim seed As New RoboJoinFeatureCaptureSeed()
        seed.HostOccurrence = occ
        seed.HostTargetFace = sourceFace
        seed.FeatureFaces.Add(sourceFace)
        seed.Cylinders.Add(cylinder)
        Dim lengthMm As Double = MeasureJoinThroughThreadDepthMmFromCylinderAdjacentPlanarFaces(anchor, cylinder.AxisDirection, seed)
        If lengthMm <= 0.0 Then Return False

        Dim kind As RoboJoinHoleKind = If(isDowel, RoboJoinHoleKind.Dowel, RoboJoinHoleKind.Clearance)
        If NormalizeProjectionInsertHoleType(hit.HoleType) = "THREADED" Then kind = RoboJoinHoleKind.Thread
        ' A thread whose wall ends on a face bounded by its rim alone (a blind hole's bottom) is blind: its drill allowance is no thread.
        Dim isThrough As Boolean = kind <> RoboJoinHoleKind.Thread OrElse Not insertRefEdge.Faces.Cast(Of Face)().Any(Function(f) f.Edges.Count = 1)
        ' A tapped hole feature whose thread stops short of its drill holds the screw along its ThreadDepth alone: a blind
        ' thread of that depth, drilled the allowance past it.
        Dim tapped As HoleFeature = Nothing
        Dim fullThread As Boolean = False
        Dim tappedThreadMm As Double = 0.0
        If kind = RoboJoinHoleKind.Thread AndAlso TryResolveManualHoleFeatureFromFace(sourceFace, occ, tapped) AndAlso CBool(tapped.Tapped) AndAlso
           Not (TryReadManualBooleanNoReflection(tapped.TapInfo, "FullThreadDepth", fullThread) AndAlso fullThread) Then
            tappedThreadMm = ReadManualLengthMmNoReflection(tapped.TapInfo, "ThreadDepth")
        End If
        If tappedThreadMm > 0.001 Then
            lengthMm = tappedThreadMm + RoboHoleLimitPolicy.ThreadBlindExtraDrillMm
            isThrough = False
        End If
        sessionHole = BuildSessionHoleFromKnownData(occ, If(seatFace, sourceFace), Nothing, anchor, cylinder.AxisDirection, kind,
                                                    diameterMm, isThrough, NormalizeProjectionInsertSpec(hit.Spec), If(isDowel, "H7", ""),
                                                    If(kind = RoboJoinHoleKind.Thread, lengthMm, 0.0), If(isDowel, lengthMm, 0.0), 0.0, lengthMm, RoboJoinHeadSide.StartSide, seatFace,
                                                    False, 0.0, 0.0, countersink IsNot Nothing, GetCircularEdgeRadiusSafe(insertRefEdge) * 20.0,
                                                    If(countersink IsNot Nothing, countersink.HalfAngle * 360.0 / Math.PI, 0.0),
                                                    If(isDowel, "PROJ_EXISTING_SIDEB_DOWEL", "PROJ_EXISTING_SIDEB_CLEARANCE"),
                                                    If(tappedThreadMm > 0.001, "EXISTING_TAP_THREAD_DEPTH", "EXISTING_SOURCE"), "PROJ_INSERT_SIDEB",
                                                    If(isDowel, RoboJoinHoleGeometryFlavor.FittedPlainHole, RoboJoinHoleGeometryFlavor.DefaultGeometry))
        If sessionHole Is Nothing Then Return False
        sessionHole.InsertRefEdge = insertRefEdge
        sessionHole.SeatFace = seatFace
        Return True
    End Function

    ''' <summary>
    ''' The circular edge of the source hole nearest the target face, its seat and centre: where a
    ''' fastener entering from the target side is mounted (under an entry cone, on the face at its rim).
    ''' </summary>
    Private Function TryResolveProjectionInsertEntryMountRefsClosestToTargetFace(sourceFace As FaceProxy, targetFace As FaceProxy,
                                                                                 ByRef entryEdge As EdgeProxy, ByRef entrySeatFace As FaceProxy,
                                                                                 ByRef entryCenter As Point) As Boolean
        entryEdge = Nothing : entrySeatFace = Nothing : entryCenter = Nothing
        If sourceFace Is Nothing OrElse targetFace Is Nothing Then Return False
        If Not TryResolveProjectionInsertClosestCircularEdgeFromTargetFace(sourceFace, targetFace, entryEdge, entryCenter) Then Return False
        If Not TryResolveProjectionInsertBestSeatFaceForSourceScrewEdge(entryEdge, sourceFace.ContainingOccurrence, targetFace, entrySeatFace) Then Return False
        ' An entry chamfer or countersink: the seat is the planar face at the cone's rim toward the target.
        Dim rim As EdgeProxy = Nothing
        If TypeOf entrySeatFace.Geometry Is Cone AndAlso TryResolveProjectionInsertClosestCircularEdgeFromTargetFace(entrySeatFace, targetFace, rim, Nothing) Then
            entrySeatFace = rim.Faces.OfType(Of FaceProxy)().FirstOrDefault(Function(f) f.SurfaceType = SurfaceTypeEnum.kPlaneSurface)
        End If
        Return entryEdge IsNot Nothing AndAlso entrySeatFace IsNot Nothing AndAlso entryCenter IsNot Nothing
    End Function

    ''' <summary>
    ''' The face bordering the screw edge that a head or nut sits on: of the edge's planar faces and
    ''' an existing countersink's cone (in the occurrence), the one farthest from the target face;
    ''' faces lying in the target plane are not seats.
    ''' </summary>
    Private Function TryResolveProjectionInsertBestSeatFaceForSourceScrewEdge(edge As EdgeProxy, occ As ComponentOccurrence,
                                                                              targetFace As FaceProxy, ByRef seatFace As FaceProxy) As Boolean
        seatFace = Nothing
        If edge Is Nothing Then Return False
        Dim best As FaceProxy = Nothing
        Dim bestDistance As Double = -1.0
        For Each f As Face In edge.Faces
            Dim fp As FaceProxy = TryCast(f, FaceProxy)
            If fp Is Nothing AndAlso occ IsNot Nothing Then
                Dim o As Object = Nothing
                occ.CreateGeometryProxy(f, o)
                fp = TryCast(o, FaceProxy)
            End If
            If fp Is Nothing OrElse fp.SurfaceType <> SurfaceTypeEnum.kPlaneSurface AndAlso fp.SurfaceType <> SurfaceTypeEnum.kConeSurface Then Continue For
            Dim d As Double = 0.0
            Dim targetPlane As Plane = If(targetFace IsNot Nothing, TryCast(targetFace.Geometry, Plane), Nothing)
            If targetPlane IsNot Nothing Then
                d = MeasureProjectionPointDistanceToPlane(fp.PointOnFace, targetPlane)
                If d < 0.0001 Then Continue For
            End If
            If d > bestDistance Then
                bestDistance = d
                best = fp
            End If
        Next
        seatFace = best
        Return seatFace IsNot Nothing
    End Function

#End Region

#Region "PATTERN_MODE"

    ''' <summary>
    ''' OTWORY NOWE: the pattern input the chosen method needs. METODA OFFSETU takes four edges of
    ''' the face (a circular first edge selects the circle variant); METODA CENTERLINE nothing more;
    ''' METODA LINI two parallel edges and the edge its line runs along; METODA SZKICU takes the hole
    ''' points, then the dowel points, from a sketch on the target face.
    ''' </summary>
    Private Function CollectPatternSelectionInputs(req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing OrElse req.TargetFace Is Nothing Then Return False
        Select Case req.SelectedPattern
            Case RoboHolePattern.Wzor1
                Dim e1 = PickEdgeProxy(SelectionFilterEnum.kAllEntitiesFilter, "WZÓR 1: wskaż krawędź 1 (okrągła = wzór po okręgu)")
                If e1 Is Nothing Then Return False
                req.WzorEdge1 = e1
                req.PatternCircleMode = (e1.GeometryType = CurveTypeEnum.kCircleCurve)
                If req.PatternCircleMode Then Return True
                req.WzorEdge2 = PickEdgeProxy(SelectionFilterEnum.kPartEdgeLinearFilter, "WZÓR 1: wskaż krawędź 2")
                If req.WzorEdge2 Is Nothing Then Return False
                req.WzorEdge3 = PickEdgeProxy(SelectionFilterEnum.kPartEdgeLinearFilter, "WZÓR 1: wskaż krawędź 3")
                If req.WzorEdge3 Is Nothing Then Return False
                req.WzorEdge4 = PickEdgeProxy(SelectionFilterEnum.kPartEdgeLinearFilter, "WZÓR 1: wskaż krawędź 4")
                Return req.WzorEdge4 IsNot Nothing
            Case RoboHolePattern.Wzor2
                ' The face's centre lines come from its own edges: nothing more to pick.
                Return True
            Case RoboHolePattern.Wzor3
                ' Each pick runs only when the one before it was made (ESC ends them all).
                req.WzorEdge1 = PickEdgeProxy(SelectionFilterEnum.kPartEdgeLinearFilter, "WZÓR 3: wskaż krawędź 1")
                req.WzorEdge2 = If(req.WzorEdge1 Is Nothing, Nothing, PickEdgeProxy(SelectionFilterEnum.kPartEdgeLinearFilter, "WZÓR 3: wskaż krawędź 2 (równoległą do 1)"))
                req.WzorEdge3 = If(req.WzorEdge2 Is Nothing, Nothing, PickEdgeProxy(SelectionFilterEnum.kPartEdgeLinearFilter, "WZÓR 3: wskaż krawędź 3 (kierunek i długość linii)"))
                Return req.WzorEdge3 IsNot Nothing
            Case RoboHolePattern.FromSketch
                Dim holes = PickSketchPointBatch(req.TargetFace, Nothing, "SZKIC: punkty otworów", SketchPointBatchHighlightKind.Screws)
                If holes Is Nothing OrElse holes.Count = 0 Then Return False
                req.FromSketchSourceSketch = _sketchPointBatchResolvedOwnerSketch
                req.FromSketchHolePoints = holes.OfType(Of SketchPoint)().ToList()
                req.FromSketchDowelPoints = New List(Of SketchPoint)()
                If req.Prm IsNot Nothing AndAlso req.Prm.UseDowels Then
                    Dim dowels = PickSketchPointBatch(req.TargetFace, req.FromSketchSourceSketch, "SZKIC: punkty kołków", SketchPointBatchHighlightKind.Dowels)
                    If dowels IsNot Nothing Then req.FromSketchDowelPoints = dowels.OfType(Of SketchPoint)().ToList()
                End If
                Return req.FromSketchHolePoints.Count > 0
            Case Else
                MsgBox(RoboHolePatternMeta.Caption(req.SelectedPattern) & " nie jest dostępna w tej wersji.", MsgBoxStyle.Information, "OTWORY NOWE")
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Picks sketch points until ESC (all from one sketch on the target face); Nothing when the
    ''' session ends.
    ''' </summary>
    Private Function PickSketchPointBatch(targetFace As FaceProxy, ownerSeed As PlanarSketch, label As String,
                                          highlight As SketchPointBatchHighlightKind) As List(Of Object)
        _sketchPointBatchResults = New List(Of Object)()
        _sketchPointBatchFinished = False
        _sketchPointBatchEndedByEsc = False
        _sketchPointBatchTargetFace = targetFace
        _sketchPointBatchOwnerSketchSeed = ownerSeed
        _sketchPointBatchResolvedOwnerSketch = ownerSeed
        _sketchPointBatchPhaseLabel = label
        _sketchPointBatchHighlightKind = highlight
        Try
            _picker.BeginPickSketchPointsBatch(label & " (ESC aby zakończyć)")
            While continueLoop AndAlso Not _sketchPointBatchFinished
                If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then Exit While
                Try : ThisApplication.UserInterfaceManager.DoEvents() : Catch : End Try
                System.Threading.Thread.Sleep(15)
            End While
        Finally
            Try
                If _picker IsNot Nothing AndAlso _picker.IsActive Then _picker.StopCurrentPick()
            Catch
            End Try
        End Try
        If Not continueLoop Then Return Nothing
        Return _sketchPointBatchResults
    End Function

    ''' <summary>
    ''' OTWORY NOWE (and side A of a join): the chosen pattern class makes the holes through this
    ''' rule as its IRoboHoleExecutor.
    ''' </summary>
    Private Function ExecutePatternMode(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing OrElse ctx.TargetDefinition Is Nothing OrElse ctx.TargetFace Is Nothing Then Return False
        Dim req As RoboHoleOperationRequest = ctx.Req
        Select Case req.SelectedPattern
            Case RoboHolePattern.Wzor1
                Dim wz1 As New RoboHolePattern_Wzor1_OffsetCornersAndDowels(ThisApplication, Me)
                If req.PatternCircleMode Then
                    wz1.ExecuteCircle(ctx.TargetDefinition, ctx.TargetFace, req.Wz, req.Prm, req.WzorEdge1)
                Else
                    wz1.ExecuteLinear(ctx.TargetDefinition, ctx.TargetFace, req.Wz, req.Prm, req.WzorEdge1, req.WzorEdge2, req.WzorEdge3, req.WzorEdge4)
                End If
                Return True
            Case RoboHolePattern.Wzor2
                Return New RoboHolePattern_Wzor2_CenterLines(ThisApplication, Me).Execute(ctx.TargetDefinition, ctx.TargetFace, req.Wz, req.Prm,
                                                                                          req.PatternAutoPitch)
            Case RoboHolePattern.Wzor3
                Return New RoboHolePattern_Wzor3_LineBetweenEdges(ThisApplication, Me).Execute(ctx.TargetDefinition, ctx.TargetFace, req.Wz, req.Prm,
                                                                                               req.PatternAutoPitch, req.WzorEdge1, req.WzorEdge2, req.WzorEdge3)
            Case RoboHolePattern.FromSketch
                Return New RoboHolePattern_FromSketch(ThisApplication, Me).Execute(ctx.TargetDefinition, ctx.TargetFace, req.Wz, req.Prm,
                                                                                     req.FromSketchHolePoints, req.FromSketchDowelPoints)
            Case Else
                JoinLog("ExecutePatternMode | pattern not available | " & req.SelectedPattern.ToString())
                Return False
        End Select
    End Function

#End Region

#Region "MANUAL_INSERT"

    ''' <summary>
    ''' WSTAW NORMALIA, end of a pick session: every collected mount is resolved by the session's
    ''' mode and its normalia inserted; the user gets the collected messages.
    ''' </summary>
    Private Sub ExecuteManualInsertFromPickedSession()
        Dim session As RoboManualInsertSession = _manualInsertSession
        If session Is Nothing OrElse session.Mounts Is Nothing OrElse session.Mounts.Count = 0 Then
            ClearManualInsertRuntimeState()
            Exit Sub
        End If

        _isRunningOperation = True
        _manualInsertUserMessages.Clear()
        Try
            ' The bindings as the toolbar shows them (in ŚRUBY PASOWANE its screw combo holds the fitted screws).
            Dim tb As Toolbar_ROBOHOLE = miniToolBar
            Dim req As New RoboHoleOperationRequest() With {
                .ActiveMode = RoboHoleMode.Insert,
                .ManualInsertMode = session.Mode,
                .ManualInsertScrewBindingDisplayName = tb.SelectedJoinScrewBindingDisplayName,
                .ManualInsertCountersunkScrewBindingDisplayName = tb.SelectedJoinCountersunkScrewBindingDisplayName,
                .ManualInsertDowelBindingDisplayName = tb.SelectedJoinDowelBindingDisplayName,
                .ManualInsertPrimaryValueText = tb.SelectedManualInsertPrimaryValueText,
                .ManualInsertLengthValueText = tb.SelectedManualInsertLengthValueText}
            Select Case session.Mode
                Case RoboManualInsertMode.Washers : req.ManualInsertBindingDisplayName = tb.SelectedJoinHeadWasherBindingDisplayName
                Case RoboManualInsertMode.Nuts : req.ManualInsertBindingDisplayName = tb.SelectedJoinNutBindingDisplayName
                Case RoboManualInsertMode.ThreadInserts : req.ManualInsertBindingDisplayName = tb.SelectedJoinInsertBindingDisplayName
                Case RoboManualInsertMode.FittedScrews : req.ManualInsertBindingDisplayName = tb.SelectedJoinScrewBindingDisplayName
                Case RoboManualInsertMode.Manual : req.ManualInsertBindingDisplayName = tb.SelectedManualInsertBindingDisplayName
            End Select
            Dim ctx As New RoboHoleExecutionContext() With {.Req = req, .ActiveMode = RoboHoleMode.Insert}

            Select Case session.Mode
                Case RoboManualInsertMode.AutoScrews, RoboManualInsertMode.FittedScrews
                    Dim resolver As HoleMapResolver = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv", 0.001)
                    Dim items As New List(Of RoboManualResolvedMount)()
                    For Each m In session.Mounts
                        items.Add(If(session.Mode = RoboManualInsertMode.FittedScrews, ResolveManualFittedScrewMount(ctx, m), ResolveManualAutoScrewMount(ctx, m, resolver)))
                    Next
                    ExecuteManualAutoInsertPlans(ctx, items)
                Case Else
                    Dim resolver As HoleMapResolver = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv", 0.001)
                    ' MANUAL: the chosen binding's kind gives the role; its screws and dowels go the AUTO way.
                    Dim manualBinding As FastenerBindingRow = If(session.Mode = RoboManualInsertMode.Manual, ResolveJoinBindingByDisplayName(If(req.ManualInsertBindingDisplayName, "").Trim()), Nothing)
                    Dim screwItems As New List(Of RoboManualResolvedMount)()
                    Dim idx As Integer = 0
                    For Each m In session.Mounts
                        idx += 1
                        ' The picked edge is that of the hole or of the fastener already there; its
                        ' diameter gives the thread the washer, nut or insert is chosen for (MANUAL:
                        ' the size set on the toolbar, where one is).
                        Dim spec As String = "", nominalMm As Double = 0.0, holeType As String = "", fromRange As Boolean = False
                        If manualBinding IsNot Nothing AndAlso TryParseManualDiameterMm(req.ManualInsertPrimaryValueText, nominalMm) Then
                            spec = NormalizeManualSpec(req.ManualInsertPrimaryValueText)
                        ElseIf Not TryResolveManualNominalFromHardwareEdge(m.DiameterMm, resolver, spec, nominalMm, holeType, fromRange) Then
                            AddManualInsertUserMessage("[" & idx.ToString() & "] Nie rozpoznano rozmiaru dla krawędzi Ø" & m.DiameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm.")
                            Continue For
                        End If
                        Dim role As RoboManualFastenerRole = RoboManualFastenerRole.Unknown
                        Select Case session.Mode
                            Case RoboManualInsertMode.Washers : role = RoboManualFastenerRole.Washer
                            Case RoboManualInsertMode.Nuts : role = RoboManualFastenerRole.Nut
                            Case RoboManualInsertMode.ThreadInserts : role = RoboManualFastenerRole.ThreadInsert
                            Case RoboManualInsertMode.Manual
                                Select Case FastenerBindingHelpers.NormalizeKindCode(If(manualBinding?.Kind, ""))
                                    Case "Washer" : role = RoboManualFastenerRole.Washer
                                    Case "Nut" : role = RoboManualFastenerRole.Nut
                                    Case "Insert" : role = RoboManualFastenerRole.ThreadInsert
                                    Case "Screw" : role = RoboManualFastenerRole.StandardScrew
                                    Case "Dowel" : role = RoboManualFastenerRole.Dowel
                                End Select
                        End Select
                        Dim item As New RoboManualResolvedMount() With {.Mount = m, .EdgeDiameterMm = m.DiameterMm, .Role = role,
                                                                        .SpecText = spec, .NominalDiameterMm = nominalMm, .HoleType = holeType,
                                                                        .ResolvedFromRange = fromRange, .BindingDisplayName = req.ManualInsertBindingDisplayName,
                                                                        .RequiredLengthMm = GetManualMountRequiredLengthMm(m)}
                        If role = RoboManualFastenerRole.StandardScrew OrElse role = RoboManualFastenerRole.Dowel Then
                            ' A screw or dowel is as long as the length chosen in DŁUGOŚĆ (MANUAL asks no limit).
                            Dim chosenMm As Double = 0.0
                            If TryParseJoinLengthMm(req.ManualInsertLengthValueText, chosenMm) Then item.RequiredLengthMm = chosenMm
                            If item.RequiredLengthMm <= 0.0 Then item.ErrorText = "nie wybrano długości (DŁUGOŚĆ: AUTO)"
                            screwItems.Add(item)
                            Continue For
                        End If
                        Dim plan As RoboJoinInsertPlan = BuildManualDirectInsertPlan(ctx, item, idx)
                        If plan Is Nothing Then
                            AddManualInsertUserMessage("[" & idx.ToString() & "] Nie udało się przygotować planu wstawienia.")
                        ElseIf Not ExecuteSingleJoinInsertPlan(ctx, plan) Then
                            AddManualInsertUserMessage("[" & idx.ToString() & "] Nie udało się osadzić normalium w modelu.")
                        End If
                    Next
                    If screwItems.Count > 0 Then ExecuteManualAutoInsertPlans(ctx, screwItems)
            End Select

            If _manualInsertUserMessages.Count > 0 Then
                MsgBox(String.Join(vbCrLf, _manualInsertUserMessages), MsgBoxStyle.Information, "WSTAW NORMALIA")
            End If
        Catch ex As Exception
            MsgBox("WSTAW NORMALIA – błąd: " & ex.Message, MsgBoxStyle.Critical, "WSTAW NORMALIA")
        Finally
            _isRunningOperation = False
            ClearManualInsertRuntimeState()
            If continueLoop AndAlso IsManualInsertToolbarModeActive() Then BeginManualInsertPlacementPick(True)
        End Try
    End Sub

    ''' <summary>
    ''' A picked circular (or arc) edge as a mount: its diameter, centre and axis, and the planar or
    ''' cone face the fastener seats on. Nothing for any other edge.
    ''' </summary>
    Private Function AnalyzeManualCircularEdgeMountPoint(edgeProxy As EdgeProxy) As RoboManualMountPoint
        If edgeProxy Is Nothing Then Return Nothing
        Dim center As Point = Nothing
        Dim radiusCm As Double = 0.0
        If Not TryGetManualCircularEdgeCenterAndRadius(edgeProxy, center, radiusCm) OrElse radiusCm <= 0.0 Then Return Nothing

        Dim axis As Vector = Nothing
        TryResolveManualEdgeAxisVector(edgeProxy, axis)
        Dim planarSeat As FaceProxy = Nothing
        Dim coneSeat As FaceProxy = Nothing
        TryFindManualSeatFacesForCircularEdge(edgeProxy, planarSeat, coneSeat)

        Dim diameterMm As Double = Math.Round(radiusCm * 20.0, 3, MidpointRounding.AwayFromZero)
        Return New RoboManualMountPoint() With {
            .InsertRefEdge = edgeProxy,
            .DiameterMm = diameterMm,
            .CenterPoint = center,
            .AxisVector = axis,
            .PlanarSeatFace = planarSeat,
            .ConeSeatFace = coneSeat,
            .HasConeSeat = coneSeat IsNot Nothing,
            .DebugText = "Ø" & diameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " | cone=" & (coneSeat IsNot Nothing).ToString()}
    End Function

#End Region

#Region "SIMPLIFIED_SOURCE_AND_SLOTS"

    ''' <summary>
    ''' A cylinder picked on an imported (featureless) body, read as the hole it belongs to: the
    ''' coaxial cylinders of the same radius and the planar walls between them. A closed cylinder
    ''' is a round hole; split cylinders with walls are a slot (two arcs) or a key (one arc).
    ''' Nothing for faces that are not cylinders or not square to the target.
    ''' </summary>
    Private Function ResolveSimplifiedSourceFeature(sourceFace As FaceProxy, targetFace As FaceProxy) As RoboSimplifiedSourceFeature
        If sourceFace Is Nothing OrElse sourceFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Return Nothing
        If targetFace IsNot Nothing AndAlso Not IsCylinderAxisParallelToTargetNormal(sourceFace, targetFace, 1.0) Then Return Nothing

        Dim seedCylinder As Cylinder = TryCast(sourceFace.Geometry, Cylinder)
        If seedCylinder Is Nothing Then Return Nothing
        Dim feature As New RoboSimplifiedSourceFeature() With {.SeedFace = sourceFace, .DebugLabel = "SIMPLIFIED_" & GetOccurrencePathKey(sourceFace)}
        feature.AddFace(sourceFace)

        Dim fullCircleEdges As Integer = 0
        For Each e As Edge In sourceFace.Edges
            If e.GeometryType = CurveTypeEnum.kCircleCurve Then fullCircleEdges += 1
            For Each f As Face In e.Faces
                Dim fp As FaceProxy = TryCast(f, FaceProxy)
                If fp Is Nothing OrElse AreSameNativeFaceSafe(fp, sourceFace) Then Continue For
                If fp.SurfaceType = SurfaceTypeEnum.kCylinderSurface Then
                    Dim c As Cylinder = TryCast(fp.Geometry, Cylinder)
                    If c IsNot Nothing AndAlso Math.Abs(c.Radius - seedCylinder.Radius) < 0.0001 AndAlso
                       IsCylinderAxisParallelToTargetNormal(fp, If(targetFace, fp), 1.0) Then feature.AddFace(fp)
                ElseIf fp.SurfaceType = SurfaceTypeEnum.kPlaneSurface AndAlso e.GeometryType = CurveTypeEnum.kLineSegmentCurve Then
                    ' A wall joins the cylinder along a straight edge, parallel to its axis.
                    feature.AddFace(fp)
                End If
            Next
        Next

        feature.IsFullCylinder = (fullCircleEdges >= 2 AndAlso feature.PlanarFaces.Count = 0)
        If feature.IsFullCylinder OrElse feature.PlanarFaces.Count = 0 Then
            feature.Kind = RoboSimplifiedSourceKind.RoundHoleCylinder
        ElseIf feature.CylindricalFaces.Count >= 2 Then
            feature.Kind = RoboSimplifiedSourceKind.SlotLikeCylinderSeed
        Else
            feature.Kind = RoboSimplifiedSourceKind.KeyLikeCylinderSeed
        End If
        feature.IsResolved = True
        Return feature
    End Function

    ''' <summary>
    ''' Projects the copies of a simplified feature's faces (found in the copied body, or in the
    ''' legacy copied feature) onto the sketch: arc and circle edges of its cylinders as
    ''' construction geometry, the outline of a slot or key as real geometry.
    ''' </summary>
    Private Sub ProjectSimplifiedFeatureToSketch(feature As RoboSimplifiedSourceFeature, foundBody As SurfaceBody, targetOcc As ComponentOccurrence,
                                                 sketch As PlanarSketch, legacyCopiedFeature As NonParametricBaseFeature)
        If feature Is Nothing OrElse sketch Is Nothing Then Exit Sub
        Dim outline As Boolean = feature.Kind = RoboSimplifiedSourceKind.SlotLikeCylinderSeed OrElse feature.Kind = RoboSimplifiedSourceKind.KeyLikeCylinderSeed
        Dim projected As New List(Of Edge)()
        For Each fp In feature.CylindricalFaces
            Dim copies As List(Of Face) = Nothing
            If foundBody IsNot Nothing Then copies = FindMatchingFacesInCopiedBody(foundBody, fp, targetOcc)
            If (copies Is Nothing OrElse copies.Count = 0) AndAlso legacyCopiedFeature IsNot Nothing Then copies = FindMatchingFacesInCopiedFeature(legacyCopiedFeature, fp, targetOcc)
            If copies Is Nothing Then Continue For
            For Each copy In copies
                For Each e As Edge In copy.Edges
                    If projected.Contains(e) Then Continue For
                    If e.GeometryType <> CurveTypeEnum.kCircleCurve AndAlso e.GeometryType <> CurveTypeEnum.kCircularArcCurve AndAlso Not outline Then Continue For
                    Dim entity As SketchEntity = TryCast(sketch.AddByProjectingEntity(e), SketchEntity)
                    If entity IsNot Nothing Then entity.Construction = Not outline
                    projected.Add(e)
                Next
            Next
        Next
    End Sub

    ' DIN 974-1 (row 1, ISO 4762) counterbores and ISO 273 medium clearance, mm:
    ' thread → clearance Ø, counterbore Ø, counterbore depth (head height + 0.5).
    Private Shared ReadOnly FasolkaImbusCatalog As New Dictionary(Of String, Double())(StringComparer.OrdinalIgnoreCase) From {
        {"M3", {3.4, 6.5, 3.5}}, {"M4", {4.5, 8.0, 4.5}}, {"M5", {5.5, 10.0, 5.5}}, {"M6", {6.6, 11.0, 6.5}},
        {"M8", {9.0, 15.0, 8.5}}, {"M10", {11.0, 18.0, 10.5}}, {"M12", {13.5, 20.0, 12.5}}, {"M14", {15.5, 24.0, 14.5}},
        {"M16", {17.5, 26.0, 16.5}}, {"M20", {22.0, 33.0, 20.5}}, {"M24", {26.0, 40.0, 24.5}}}

    ''' <summary>
    ''' Slot sizes of a screw from the catalogue above, in cm: the clearance diameter, and for IMBUS
    ''' the counterbore width and depth (BRAK: no counterbore). False for an unknown size or head.
    ''' </summary>
    Private Function TryGetFasolkaDimensionsFromCatalog(spec As String, slotKeyMode As String, ByRef holeDiameterCm As Double,
                                                        ByRef counterboreWidthCm As Double, ByRef counterboreDepthCm As Double) As Boolean
        Dim key As String = NormalizeMetricThreadDesignationForInventor(If(spec, "")).Split({"x"c, "X"c, " "c})(0).Trim()
        Dim row As Double() = Nothing
        If Not FasolkaImbusCatalog.TryGetValue(key, row) Then Return False
        Select Case If(slotKeyMode, "").Trim().ToUpperInvariant()
            Case "IMBUS"
                holeDiameterCm = row(0) / 10.0
                counterboreWidthCm = row(1) / 10.0
                counterboreDepthCm = row(2) / 10.0
            Case "BRAK", ""
                holeDiameterCm = row(0) / 10.0
                counterboreWidthCm = 0.0
                counterboreDepthCm = 0.0
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Slot sizes read from Inventor's clearance hole of the screw: a trial hole (counterbored for
    ''' IMBUS) at the first slot point gives the hole Ø, counterbore Ø and depth (cm); the trial
    ''' hole is deleted again.
    ''' </summary>
    Private Function GetSlotDimensionsFromClearanceInfo(clearance As HoleClearanceInfo, slotKeyMode As String, targetDef As PartComponentDefinition,
                                                        sketch As PlanarSketch, points As ObjectCollection) As Tuple(Of Double, Double, Double)
        If clearance Is Nothing OrElse targetDef Is Nothing OrElse points Is Nothing OrElse points.Count = 0 Then Return Nothing
        Dim trial As HoleFeature = Nothing
        Try
            Dim pts As ObjectCollection = ThisApplication.TransientObjects.CreateObjectCollection()
            pts.Add(points.Item(1))
            Dim imbus As Boolean = String.Equals(If(slotKeyMode, "").Trim(), "IMBUS", StringComparison.OrdinalIgnoreCase)
            If imbus Then
                trial = targetDef.Features.HoleFeatures.AddCBoreByThroughAllExtent(pts, clearance, HOLE_DIRECTION)
                Return Tuple.Create(CDbl(trial.HoleDiameter.Value), CDbl(trial.CBoreDiameter.Value), CDbl(trial.CBoreDepth.Value))
            End If
            trial = targetDef.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, clearance, HOLE_DIRECTION)
            Return Tuple.Create(CDbl(trial.HoleDiameter.Value), 0.0, 0.0)
        Catch ex As Exception
            JoinLog("GetSlotDimensionsFromClearanceInfo | " & ex.Message)
            Return Nothing
        Finally
            If trial IsNot Nothing Then
                Try : trial.Delete() : Catch : End Try
            End If
        End Try
    End Function

#End Region

End Class
