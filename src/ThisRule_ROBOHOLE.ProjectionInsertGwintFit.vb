' Builds a projection-insert join between existing through-hole cylinders chosen on a source part
' and a target part, in two modes chosen by the request's connection kind. In GwintFit mode the
' source cylinders are measured and stored as SideB clearance session holes that share one thread
' designation. SideA holes are then created, and a tail runs pre-resolution, applies the selected
' row, patches the SideA session, selects the active session and inserts directly. The Przelot
' mode follows a similar chain, with optional head detection and a side swap. The steps
' communicate through class-level state (sourceFaceList, GroupedHole, the join session store and
' _joinGwintFitLastPreResolution), so their order matters, and any failed step aborts the whole
' mode.
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Restores the target occurrence's visibility at most once per request: to the captured
    ''' original value when one was recorded, otherwise to visible. SettleAfterInteractiveTransition
    ''' runs only when a restore was actually attempted.
    ''' </summary>
    Private Sub RestoreDeferredTargetVisibilityIfNeeded(req As RoboHoleOperationRequest,
                                                        Optional settleTag As String = "")
        If req Is Nothing Then Exit Sub
        If Not req.TargetHiddenDeferredRestore Then Exit Sub
        If req.TargetOccurrence Is Nothing Then Exit Sub

        Try
            If req.TargetVisibilityCaptured Then
                req.TargetOccurrence.Visible = req.TargetOriginalVisible
            Else
                req.TargetOccurrence.Visible = True
            End If
        Catch
        End Try

        ' The flag is cleared even when setting Visible threw, so a later call becomes a no-op
        ' instead of retrying.
        req.TargetHiddenDeferredRestore = False

        SettleAfterInteractiveTransition()
    End Sub

    ''' <summary>
    ''' The sketch is placed on the proxy's native face because it is added to the part definition's
    ''' own Sketches collection, where the assembly-context proxy does not belong. The anchor sketch
    ''' is hidden right after creation.
    ''' </summary>
    Private Function CreateAnchorSketch(targetDef As PartComponentDefinition,
                                        faceProxy As FaceProxy) As PlanarSketch
        If targetDef Is Nothing Then Throw New ArgumentNullException(NameOf(targetDef))
        If faceProxy Is Nothing Then Throw New ArgumentNullException(NameOf(faceProxy))

        Dim nativeFace As Face = faceProxy.NativeObject
        If nativeFace Is Nothing Then Throw New Exception("faceProxy.NativeObject nie jest Face.")

        Dim anchor As PlanarSketch = targetDef.Sketches.Add(nativeFace, False)
        Try : anchor.Visible = False : Catch : End Try
        Return anchor
    End Function

    ''' <summary>
    ''' The work sketch reuses the anchor's PlanarEntity, so both sketches lie on the same plane.
    ''' Unlike the anchor, the work sketch is made visible.
    ''' </summary>
    Private Function CreateWorkSketchFromAnchor(targetDef As PartComponentDefinition,
                                                anchor As PlanarSketch) As PlanarSketch
        If targetDef Is Nothing Then Throw New ArgumentNullException(NameOf(targetDef))
        If anchor Is Nothing Then Throw New ArgumentNullException(NameOf(anchor))

        Dim anchorEntity = anchor.PlanarEntity
        Dim sk As PlanarSketch = targetDef.Sketches.Add(anchorEntity, False)
        Try : sk.Visible = True : Catch : End Try
        Return sk
    End Function

    ''' <summary>
    ''' Walks from the given occurrence up through ParentOccurrence to the top level and switches
    ''' off Adaptive on each level. An error on one level is swallowed so the walk continues, and
    ''' the loop ends when ParentOccurrence is Nothing.
    ''' </summary>
    Private Sub DisableAdaptiveForOccurrenceChain(occ As ComponentOccurrence)
        Dim o As ComponentOccurrence = occ
        While Not o Is Nothing
            Try
                If o.Adaptive Then o.Adaptive = False
            Catch
            End Try
            o = o.ParentOccurrence
        End While
    End Sub

    Private Function ExecuteProjectionInsertGwintFitMode(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        ' Runtime resolution state is cleared before the connection kind is checked, so even a
        ' rejected non-GwintFit request leaves it cleared.
        ClearJoinGwintFitRuntimeResolutionState()

        If ctx.Req.ConnectionKind <> RoboJoinConnectionKind.GwintFit Then Return False

        If sourceFaceList Is Nothing OrElse sourceFaceList.Count = 0 Then
            MsgBox("PROJ-INSERT GWINT FIT: brak wskazanych cylindrów otworów przelotowych.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        JoinLogSep("PROJ-INSERT GWINT FIT START")

        ' SideB capture must come first because it writes Wz.ScrewSize and the default fit names
        ' and stores the executable SideB session in ctx, and the later SideA and tail steps run
        ' after it.
        If Not CaptureExistingProjectionSideB_GwintFit(ctx) Then
            JoinLog("PROJ-INSERT GWINTFIT | SIDEB CAPTURE FAILED")
            Return False
        End If

        If Not ExecuteProjectionInsertPodSrube_CreateSideA(ctx) Then
            JoinLog("PROJ-INSERT GWINTFIT | SIDEA CREATION FAILED")
            Return False
        End If

        If Not ExecuteProjectionInsertGwintFit_Tail(ctx) Then
            JoinLog("PROJ-INSERT GWINTFIT | TAIL FAILED")
            Return False
        End If

        JoinLog("PROJ-INSERT GWINTFIT | OK")
        Return True
    End Function

    Private Function CaptureExistingProjectionSideB_GwintFit(ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If ctx.Req.Wz Is Nothing Then Return False

        Dim list As New List(Of SessionHole)
        Dim resolvedThreadDesignation As String = ""

        ' Holes are first collected into a local list and reach the session store only after every
        ' face has succeeded and the diameter check has passed. A failure partway through
        ' therefore leaves the store empty.
        ClearJoinSessionHoles()
        ' The join execution context is ended in Finally, so an early Return from inside the loop
        ' still closes it.
        BeginJoinExecutionContext(ctx.Req, RoboJoinLogicalSide.SideB)
        Try
            For Each sourceFace As FaceProxy In sourceFaceList
                If sourceFace Is Nothing Then Continue For

                Dim sh As SessionHole = Nothing
                ' resolvedThreadDesignation is passed ByRef through every iteration: the first
                ' face fixes it, and each later face must produce the same designation or the
                ' capture aborts.
                If Not TryBuildExistingProjectionSideBSessionHole_GwintFit(ctx, sourceFace, resolvedThreadDesignation, sh) Then
                    Return False
                End If
                If sh Is Nothing Then Return False

                list.Add(sh)
            Next
        Finally
            EndJoinExecutionContext()
        End Try

        If list.Count = 0 Then
            MsgBox("PROJ-INSERT GWINT FIT: capture SideB nie zwrócił żadnego otworu.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        ' At this point the list is non-empty, so the first face has already set
        ' resolvedThreadDesignation, and it becomes the screw size for the rest of the operation.
        ctx.Req.Wz.ScrewSize = resolvedThreadDesignation

        'wymuś wartości tylko jeżeli puste
        If String.IsNullOrWhiteSpace(ctx.Req.PrimaryFitName) Then ctx.Req.PrimaryFitName = "H7"
        If String.IsNullOrWhiteSpace(ctx.Req.CounterboreFitName) Then ctx.Req.CounterboreFitName = "H7"
        If String.IsNullOrWhiteSpace(ctx.Req.Wz.PrimaryFitName) Then ctx.Req.Wz.PrimaryFitName = "H7"
        If String.IsNullOrWhiteSpace(ctx.Req.Wz.CounterboreFitName) Then ctx.Req.Wz.CounterboreFitName = "H7"

        ' The designation is checked against the selected binding's catalog before anything is
        ' written to the session, so an unsupported diameter leaves the store untouched.
        If Not ValidateProjectionInsertGwintFitScrewDiameterCandidate(ctx, resolvedThreadDesignation, "GWINT FIT") Then
            Return False
        End If

        For Each sh In list
            AddSessionHole(CloneJoinSessionHole(sh))
        Next

        Dim execList = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideB, True)
        If execList Is Nothing OrElse execList.Count = 0 Then
            Return False
        End If

        If Not ValidateJoinSessionForExecution(execList, True) Then
            Return False
        End If

        ' ctx and Req each receive their own CloneJoinSessionList result of the validated
        ' snapshot.
        ctx.JoinSession = CloneJoinSessionList(execList)
        ctx.Req.JoinSession = CloneJoinSessionList(execList)

        LogJoinBothSessions("PROJ_INSERT_GWINTFIT_AFTER_EXISTING_SIDEB")
        Return True
    End Function

    Private Function TryBuildExistingProjectionSideBSessionHole_GwintFit(ctx As RoboHoleExecutionContext,
                                                                        sourceFace As FaceProxy,
                                                                        ByRef resolvedThreadDesignation As String,
                                                                        ByRef sessionHole As SessionHole) As Boolean
        ' sessionHole is reset first, so every False return leaves the caller with Nothing.
        sessionHole = Nothing

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If ctx.TargetFace Is Nothing Then Return False
        If sourceFace Is Nothing Then Return False

        If sourceFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then
            MsgBox("PROJ-INSERT GWINT FIT: wskazane source muszą być cylindrami otworów przelotowych.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        Dim occ As ComponentOccurrence = Nothing
        Try : occ = sourceFace.ContainingOccurrence : Catch : occ = Nothing : End Try
        If occ Is Nothing Then Return False

        Dim cylinder As RoboJoinCapturedCylinder = Nothing
        If Not TryBuildJoinCapturedCylinder(sourceFace, cylinder) Then Return False
        If cylinder Is Nothing OrElse Not cylinder.IsValid() Then Return False

        ' The cylinder radius is in centimetres, so multiplying by 20 gives the diameter in
        ' millimetres (×10 for the unit, ×2 for radius to diameter). For example, a radius of 0.4
        ' cm gives 8.000 mm after rounding to 3 decimals.
        Dim cylinderDiameterMm As Double = Math.Round(cylinder.RadiusCm * 20.0, 3, MidpointRounding.AwayFromZero)
        Dim currentThreadDesignation As String = BuildProjectionFitThreadDesignationFromMeasuredDiameterMm(cylinderDiameterMm)
        If String.IsNullOrWhiteSpace(currentThreadDesignation) Then
            MsgBox("PROJ-INSERT GWINT FIT: nie rozpoznano średnicy śruby pasowanej z cylindra " & cylinderDiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " mm.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        ' For the first face the designation is simply adopted. For a later face, a designation
        ' that differs (ignoring case) from the first one stops the whole capture with a message.
        If String.IsNullOrWhiteSpace(resolvedThreadDesignation) Then
            resolvedThreadDesignation = currentThreadDesignation
        ElseIf Not String.Equals(resolvedThreadDesignation, currentThreadDesignation, StringComparison.OrdinalIgnoreCase) Then
            MsgBox("PROJ-INSERT GWINT FIT: wskazane cylindry mają różne średnice. W jednej operacji obsługujemy jedną średnicę śruby.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        Dim throughDiameterMm As Double = 0.0
        ' The clearance diameter is parsed back from the designation, not taken from the measured
        ' cylinder, so it is a nominal value.
        If Not TryParseJoinDiameterMm(currentThreadDesignation, throughDiameterMm) Then Return False

        Dim insertRefEdge As EdgeProxy = Nothing
        Dim targetSeatFace As FaceProxy = Nothing
        Dim bestAnchorPoint As Inventor.Point = Nothing

        ' The circular edge of the source cylinder farthest from the target face becomes the
        ' insert reference edge, and its point becomes the anchor used for depth measurement and
        ' for the hole position.
        If Not TryResolveProjectionInsertFarthestCircularEdgeFromTargetFace(sourceFace,
                                                                             ctx.TargetFace,
                                                                             insertRefEdge,
                                                                             bestAnchorPoint) Then
            MsgBox("PROJ-INSERT GWINT FIT: nie udało się wyznaczyć krawędzi montażowej istniejącego otworu przelotowego.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        If Not TryResolveProjectionInsertBestSeatFaceForSourceScrewEdge(insertRefEdge,
                                                                         occ,
                                                                         ctx.TargetFace,
                                                                         targetSeatFace) Then
            MsgBox("PROJ-INSERT GWINT FIT: nie udało się wyznaczyć SeatFace istniejącego otworu przelotowego.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        ' The seed carries exactly one face and one cylinder, which limits the depth measurement
        ' to the planar faces next to this cylinder.
        Dim seed As New RoboJoinFeatureCaptureSeed()
        seed.HostOccurrence = occ
        seed.HostTargetFace = sourceFace
        seed.FeatureFaces.Add(sourceFace)
        seed.Cylinders.Add(cylinder)

        ' The hole length is measured along the cylinder axis starting at the anchor point.
        Dim lengthMm As Double = MeasureJoinThroughThreadDepthMmFromCylinderAdjacentPlanarFaces(
            bestAnchorPoint,
            cylinder.AxisDirection,
            seed)

        ' A zero or negative length means the measurement failed, so the hole is rejected.
        If lengthMm <= 0.0 Then
            MsgBox("PROJ-INSERT GWINT FIT: nie udało się zmierzyć długości istniejącego otworu przelotowego.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        ' Falls back to the source face when no seat face was found. The hole is recorded as a
        ' Clearance with the FittedPlainHole flavor, a hard-coded "H7" fit, head on StartSide and
        ' no counterbore or countersink values.
        sessionHole = BuildSessionHoleFromKnownData(
            occ,
            If(Not targetSeatFace Is Nothing, targetSeatFace, sourceFace),
            Nothing,
            bestAnchorPoint,
            cylinder.AxisDirection,
            RoboJoinHoleKind.Clearance,
            throughDiameterMm,
            True,
            currentThreadDesignation,
            "H7",
            0.0,
            0.0,
            0.0,
            lengthMm,
            RoboJoinHeadSide.StartSide,
            targetSeatFace,
            False,
            0.0,
            0.0,
            False,
            0.0,
            0.0,
            "PROJ_EXISTING_SIDEB_GWINTFIT_CLEARANCE",
            "EXISTING_SOURCE",
            "PROJ_INSERT_SIDEB_GWINTFIT",
            RoboJoinHoleGeometryFlavor.FittedPlainHole)

        If sessionHole Is Nothing Then
            Return False
        End If

        ' The insert edge and seat face are written directly onto the built hole after
        ' construction.
        sessionHole.InsertRefEdge = insertRefEdge
        sessionHole.SeatFace = targetSeatFace

        Return True
    End Function

    Private Function ValidateProjectionInsertGwintFitScrewDiameterCandidate(ctx As RoboHoleExecutionContext,
                                                                             threadDesignation As String,
                                                                             Optional modeCaption As String = "GWINT FIT") As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        Dim selectedBinding As FastenerBindingRow = ResolveJoinGwintFitSelectedBinding(ctx)
        If selectedBinding Is Nothing Then Return False

        Dim snap = FindJoinFamilySnapshotForBinding(selectedBinding)
        If Not IsJoinFamilySnapshotUsable(snap) Then Return False

        Dim throughDiameterMm As Double = 0.0
        If Not TryParseJoinDiameterMm(threadDesignation, throughDiameterMm) Then Return False

        ' The target key is the diameter rounded to 3 decimals in invariant format, for example
        ' 8.0 gives "8" and 8.5 gives "8.5". A match therefore requires
        ' candidate.PrimaryNormalized to use the same format.
        Dim targetNormalized As String = Math.Round(throughDiameterMm, 3).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim diameterExists As Boolean = False

        For Each snapRow In snap.Rows
            If snapRow Is Nothing Then Continue For

            Dim candidate = BuildJoinCatalogMatchFromSnapshotRowForBinding(snapRow, selectedBinding)
            If candidate Is Nothing Then Continue For

            ' The search stops at the first snapshot row whose primary diameter matches, since a
            ' single hit is enough to confirm the diameter exists.
            If String.Equals(If(candidate.PrimaryNormalized, ""), targetNormalized, StringComparison.OrdinalIgnoreCase) Then
                diameterExists = True
                Exit For
            End If
        Next

        If Not diameterExists Then
            MsgBox(modeCaption & ": wybrany binding śruby pasowanej nie ma średnicy " & threadDesignation & " / " & throughDiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " mm.", vbExclamation + vbOKOnly, modeCaption)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Creates tapped holes with fitted counterbores on the target for every GroupedHole group
    ''' whose diameter matches the screw size. GroupedHole keys are diameters in centimetres and its
    ''' values are the sketch points for that diameter.
    ''' </summary>
    Private Function CreateProjectionInsertGwintFitSideAHolesFromGroupedSketch(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing OrElse ctx.Req.Wz Is Nothing Then Return False

        If GroupedHole Is Nothing OrElse GroupedHole.Count = 0 Then
            MsgBox("PROJ-INSERT GWINT FIT: GroupedHole jest puste.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        ' The screw size comes from Wz.ScrewSize, which SideB capture set earlier, trimmed and
        ' upper-cased.
        Dim screwSize As String = If(ctx.Req.Wz.ScrewSize, "").Trim.ToUpperInvariant()
        If String.IsNullOrWhiteSpace(screwSize) Then
            MsgBox("PROJ-INSERT GWINT FIT: pusty ScrewSize.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        Dim nominalMm As Double = 0.0
        If Not TryParseJoinDiameterMm(screwSize, nominalMm) OrElse nominalMm <= 0.0 Then
            MsgBox("PROJ-INSERT GWINT FIT: nie udało się odczytać średnicy z " & screwSize, vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        ' The counterbore fit is taken first from Req, then from Wz, and defaults to H7 when both
        ' are blank or reading them throws.
        Dim cbFit As String = "H7"
        Try
            If Not String.IsNullOrWhiteSpace(ctx.Req.CounterboreFitName) Then
                cbFit = ctx.Req.CounterboreFitName.Trim.ToUpperInvariant
            ElseIf Not ctx.Req.Wz Is Nothing AndAlso Not String.IsNullOrWhiteSpace(ctx.Req.Wz.CounterboreFitName) Then
                cbFit = ctx.Req.Wz.CounterboreFitName.Trim.ToUpperInvariant
            End If
        Catch
            cbFit = "H7"
        End Try

        ' The initial counterbore depth defaults to the nominal diameter and is replaced by
        ' JoinMinimumCounterboreDepthMm when that value is positive, then floored at 1 mm. For
        ' example, nominal 8 with a minimum of 0 gives 8, while a minimum of 0.5 gives 1.
        Dim initialCboreDepthMm As Double = nominalMm
        Try
            If ctx.Req.JoinMinimumCounterboreDepthMm > 0.0 Then initialCboreDepthMm = ctx.Req.JoinMinimumCounterboreDepthMm
        Catch
            initialCboreDepthMm = nominalMm
        End Try
        initialCboreDepthMm = Math.Round(Math.Max(1.0, initialCboreDepthMm), 3, MidpointRounding.AwayFromZero)

        ' The tap length defaults to 10 mm unless TapDepthMm is positive, and is floored at 1 mm.
        ' It is only used for blind holes.
        Dim tapLenMm As Double = 10.0
        Try
            If ctx.Req.TapDepthMm > 0.0 Then tapLenMm = ctx.Req.TapDepthMm
        Catch
            tapLenMm = 10.0
        End Try
        tapLenMm = Math.Round(Math.Max(1.0, tapLenMm), 3, MidpointRounding.AwayFromZero)

        Dim isThrough As Boolean = False
        Try
            isThrough = ctx.Req.Wz.Through
        Catch
            isThrough = False
        End Try

        Dim createdHolePoints As Integer = 0

        ' Tolerance in millimetres between a group's projected diameter and the nominal screw
        ' diameter.
        Dim diameterTolerance As Double = 0.08

        For Each kvp As KeyValuePair(Of Double, ObjectCollection) In GroupedHole
            Dim targetDiaCm As Double = kvp.Key
            Dim pts As ObjectCollection = kvp.Value
            If pts Is Nothing OrElse pts.Count = 0 Then Continue For

            ' The key is converted from cm to mm. For example, a key of 0.8 gives 8.0, which
            ' matches nominal 8, while 0.85 gives 8.5 and is skipped because the difference of 0.5
            ' exceeds 0.08.
            Dim projectedDiaMm As Double = Math.Round(targetDiaCm * 10.0, 3, MidpointRounding.AwayFromZero)

            If Math.Abs(projectedDiaMm - nominalMm) > diameterTolerance Then
                JoinLog("PROJ-INSERT GWINTFIT | skip projected group | diaMm=" & projectedDiaMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " | nominalMm=" & nominalMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
                Continue For
            End If

            Dim tappedHoleFeature As HoleFeature = Nothing
            ' Through holes ignore tapLenMm, and blind holes pass it as the tap length.
            If isThrough Then
                tappedHoleFeature = ExecuteTappedThroughHoleWithFittedCounterbore(ctx.TargetDefinition, pts, screwSize, nominalMm, initialCboreDepthMm, cbFit)
            Else
                tappedHoleFeature = ExecuteTappedBlindHoleWithFittedCounterbore(ctx.TargetDefinition, pts, screwSize, tapLenMm, nominalMm, initialCboreDepthMm, cbFit)
            End If

            ' One failed group aborts the method even if earlier groups already produced features.
            If tappedHoleFeature Is Nothing Then
                MsgBox("PROJ-INSERT GWINT FIT: utworzenie otworu GWINT FIT zwróciło Nothing.", vbExclamation + vbOKOnly, "ROBOHOLE")
                Return False
            End If

            createdHolePoints += pts.Count
        Next

        ' Fails when every group was skipped by the diameter filter or had no points.
        If createdHolePoints <= 0 Then
            MsgBox("PROJ-INSERT GWINT FIT: nie utworzono żadnych otworów SideA.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        JoinLog("PROJ-INSERT GWINTFIT | SIDEA CREATED | pts=" & createdHolePoints.ToString(Globalization.CultureInfo.InvariantCulture) & " | screwSize=" & screwSize & " | through=" & isThrough.ToString() & " | initialCbore=" & initialCboreDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))

        Return True
    End Function

    ''' <summary>
    ''' Runs the post-creation steps in a fixed order, where each one depends on the state left by
    ''' the one before. Pre-resolution fills _joinGwintFitLastPreResolution, which the SideA patch
    ''' then reads.
    ''' </summary>
    Private Function ExecuteProjectionInsertGwintFit_Tail(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        If Not ExecuteJoinGwintFitPreResolution(ctx) Then
            JoinLog("PROJ-INSERT GWINTFIT | PRE-RESOLUTION FAILED")
            Return False
        End If

        If Not ApplyJoinGwintFitSelectedRowToSideAGeometry(ctx) Then
            JoinLog("PROJ-INSERT GWINTFIT | APPLY SELECTED ROW TO SIDEA FAILED")
            Return False
        End If

        ' The session patch must follow the geometry apply so that the session holes carry the
        ' same resolved thread and counterbore values as the geometry.
        If Not PatchProjectionInsertGwintFitSideASessionAfterApply(ctx) Then
            JoinLog("PROJ-INSERT GWINTFIT | SIDEA SESSION PATCH FAILED")
            Return False
        End If

        Dim activeList As List(Of SessionHole) = Nothing
        If Not ExecuteJoinModeSelectActiveSession(ctx, activeList) Then
            JoinLog("PROJ-INSERT GWINTFIT | SESSION SELECTION FAILED")
            Return False
        End If

        If Not ExecuteJoinGwintFitDirectInsert(ctx) Then
            JoinLog("PROJ-INSERT GWINTFIT | DIRECT INSERT FAILED")
            Return False
        End If

        Return True
    End Function

    Private Function PatchProjectionInsertGwintFitSideASessionAfterApply(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        ' Outside Otwor mode with projection-insert fasteners, or for any connection kind other
        ' than GwintFit, the patch is skipped and reported as success.
        If Not (ctx.Req.ActiveMode = RoboHoleMode.Otwor AndAlso ctx.Req.UseProjectionInsertFasteners) Then Return True
        If ctx.Req.ConnectionKind <> RoboJoinConnectionKind.GwintFit Then Return True

        Dim pre As RoboJoinFittedPreResolutionResult = _joinGwintFitLastPreResolution
        If pre Is Nothing OrElse pre.SelectedMatch Is Nothing Then Return False

        ' The designation resolved by pre-resolution takes precedence, and Wz.ScrewSize is used
        ' only when it is blank.
        Dim effectiveThreadDesignation As String = (If(pre.ResolvedThreadDesignation, "")).Trim()
        If String.IsNullOrWhiteSpace(effectiveThreadDesignation) Then
            effectiveThreadDesignation = If(ctx.Req.Wz?.ScrewSize, "").Trim()
        End If
        If String.IsNullOrWhiteSpace(effectiveThreadDesignation) Then
            JoinLog("PROJ-INSERT GWINTFIT | patch session | effectiveThreadDesignation empty")
            Return False
        End If

        Dim resolvedCounterboreDepthMm As Double = ResolveJoinSelectedCounterboreDepthMm(pre)
        Dim mountingBonusMm As Double = ResolveJoinFitMountingCounterboreBonusMm(ctx)
        ' The final counterbore depth is the selected depth plus the mounting bonus, rounded to 3
        ' decimals. For example, 6 + 2 gives 8.
        Dim finalCounterboreDepthMm As Double = Math.Round(resolvedCounterboreDepthMm + mountingBonusMm, 3, MidpointRounding.AwayFromZero)
        If finalCounterboreDepthMm <= 0.0 Then
            JoinLog("PROJ-INSERT GWINTFIT | patch session | finalCboreDepthMm <= 0")
            Return False
        End If

        Dim resolvedThreadDepthMm As Double = 0.0
        Try
            If pre.ResolvedThreadLengthMm > 0.0 Then
                ' The resolved thread length is rounded up to a whole millimetre, for example 11.2
                ' becomes 12. Zero means no thread depth override.
                resolvedThreadDepthMm = Math.Max(0.0, Math.Ceiling(pre.ResolvedThreadLengthMm))
            End If
        Catch
            resolvedThreadDepthMm = 0.0
        End Try

        Dim sideAList As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA)
        If sideAList Is Nothing OrElse sideAList.Count = 0 Then
            JoinLog("PROJ-INSERT GWINTFIT | patch session | SideA session empty")
            Return False
        End If

        Dim patchedCount As Integer = 0

        For Each sh As SessionHole In sideAList
            If sh Is Nothing Then Continue For
            ' Only thread holes with the ThreadWithFittedCounterbore flavor are patched, and all
            ' other SideA holes are left as they are.
            If sh.HoleKind <> RoboJoinHoleKind.Thread Then Continue For
            If sh.GeometryFlavor <> RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore Then Continue For

            sh.ThreadDesignation = effectiveThreadDesignation
            ' The fit comes only from Req.CounterboreFitName, without the Wz fallback used at hole
            ' creation, and defaults to H7.
            sh.FitName = If(ctx.Req.CounterboreFitName, "").Trim.ToUpperInvariant()
            If String.IsNullOrWhiteSpace(sh.FitName) Then sh.FitName = "H7"

            If sh.Counterbore Is Nothing Then sh.Counterbore = New RoboJoinCounterboreData()
            sh.Counterbore.HasCounterbore = True
            ' The counterbore diameter is the requested primary diameter from pre-resolution,
            ' clamped so it is never negative.
            sh.Counterbore.CounterboreDiameterMm = Math.Max(0.0, pre.RequestedPrimaryMm)
            sh.Counterbore.CounterboreDepthMm = finalCounterboreDepthMm

            ' The thread depth is overridden only on blind holes, since through holes carry no
            ' depth.
            If Not sh.IsThrough AndAlso resolvedThreadDepthMm > 0.0 Then
                sh.ThreadDepthMm = resolvedThreadDepthMm
            End If

            patchedCount += 1
        Next

        JoinLog("PROJ-INSERT GWINTFIT | SideA session patched after apply | count=" & patchedCount.ToString(Globalization.CultureInfo.InvariantCulture) & " | thread=" & effectiveThreadDesignation & " | cboreDepth=" & finalCounterboreDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " | mountingBonus=" & mountingBonusMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))

        ' Reports failure when no SideA hole qualified for patching.
        Return patchedCount > 0
    End Function

    Private Function ExecuteProjectionInsertPrzelotMode(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        ' As in GwintFit mode, the state is cleared before the connection kind check.
        ClearJoinPrzelotRuntimeResolutionState()

        If ctx.Req.ConnectionKind <> RoboJoinConnectionKind.Przelot Then Return False

        If sourceFaceList Is Nothing OrElse sourceFaceList.Count = 0 Then
            MsgBox("PROJ-INSERT PRZELOT: brak wskazanych cylindrów.", vbExclamation + vbOKOnly, "ROBOHOLE")
            Return False
        End If

        JoinLogSep("PROJ-INSERT PRZELOT START")

        ' Przelot mode always forces a through hole on Wz before capture and SideA creation read
        ' it.
        If ctx.Req.Wz IsNot Nothing Then ctx.Req.Wz.Through = True

        If Not CaptureExistingProjectionSideB_Przelot(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT | CaptureExistingProjectionSideB_Przelot FAILED")
            Return False
        End If

        ' The head type is detected from the cylinders only when the head sits on the source side.
        ' Otherwise the detected head type is set to BRAK.
        If ctx.Req.ProjectionInsertHeadOnSourceSide Then
            If Not DetectProjectionInsertPrzelotCylinderFirstHeadType(ctx) Then Return False
        Else
            ctx.Req.ProjectionInsertPrzelotDetectedHeadType = RoboHoleHeadType.BRAK
        End If

        If Not ExecuteProjectionInsertPodSrube_CreateSideA(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT | SideA creation FAILED")
            Return False
        End If

        ' The sides are swapped only after SideA exists, because the swap works on both sessions
        ' at once.
        If ctx.Req.ProjectionInsertHeadOnSourceSide Then
            If Not SwapProjectionInsertPrzelotSidesForSourceHead(ctx) Then
                JoinLog("PROJ-INSERT PRZELOT | SwapProjectionInsertPrzelotSidesForSourceHead FAILED")
                Return False
            End If
        End If

        LogJoinBothSessions("PROJ_INSERT_PRZELOT_AFTER_SIDEA_SIDEB")

        ' Extra through targets are handled before pre-resolution so that pre-resolution and the
        ' direct insert run on the full set of holes.
        If Not ExecuteProjectionInsertPrzelotExtraThroughTargets(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT | extra through targets FAILED")
            Return False
        End If

        If Not ExecuteJoinPrzelotPreResolution(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT | ExecuteJoinPrzelotPreResolution FAILED")
            Return False
        End If

        If Not ExecuteJoinPrzelotDirectInsert(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT | ExecuteJoinPrzelotDirectInsert FAILED")
            Return False
        End If

        JoinLog("PROJ-INSERT PRZELOT | OK")
        Return True
    End Function

End Class
