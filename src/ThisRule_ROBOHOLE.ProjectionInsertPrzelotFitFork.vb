' Captures side B session holes and cuts side A through holes for the projection-insert PRZELOT
' FIT join, collects the picks for its fork variant, runs the GWINT thread-insert step and finds a
' created hole's rim edge on a target plane. CollectProjectionInsertPrzelotFitForkInputs checks
' the cylinders buffered in _projectionInsertCylinderFirstPending and moves them into
' req.SourceFaces. It then routes to one of two pick flows, depending on whether the first plane
' sits on the cylinders' occurrence. CaptureExistingProjectionSideB_PrzelotFit builds side B holes
' from sourceFaceList, writes Wz.ScrewSize and publishes the side B snapshot.
' CreateProjectionInsertPrzelotFitSideAHolesFromGroupedSketch reads that screw size to pick
' matching GroupedHole groups. State is shared through the partial class's fields, the join
' session stores and the request object.
Option Strict Off
Imports Inventor
Imports Newtonsoft.Json

Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports stdole

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ' Builds the projection-insert PRZELOT FIT side B session holes from the source faces, instead of relying on JoinSession being filled by the intermediate side A / side B rule paths.
    Private Function CaptureExistingProjectionSideB_PrzelotFit(ctx As RoboHoleExecutionContext) As Boolean
        ' Both guards return False before any session state is touched, so a missing request or Wz
        ' leaves the previous side B session in place; only past them does ClearJoinSessionHoles
        ' run.
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If ctx.Req.Wz Is Nothing Then Return False

        ' Built holes wait in this local list and reach the session only after the screw-size
        ' validation passes, so a failed validation leaves the session empty rather than half
        ' filled.
        Dim sideBSessionHoles As New List(Of SessionHole)
        ' Starts empty and is handed to every builder call; whatever it holds once the loop ends
        ' becomes Wz.ScrewSize and is what the diameter validation checks.
        Dim gwintScrewSize As String = ""

        ' Make sure old side B session data does not leak into
        ' this explicit projection-insert PRZELOT FIT branch.
        ClearJoinSessionHoles()

        ' Begin and End bracket the side B builds; the Finally makes EndJoinExecutionContext run
        ' even on the early Return False inside the loop or on an exception.
        BeginJoinExecutionContext(ctx.Req, RoboJoinLogicalSide.SideB)
        Try
            ' Iterates the class-level sourceFaceList, which must already hold the picked source
            ' faces; one failed or empty build aborts the whole capture instead of skipping that
            ' face.
            For Each planeFace As FaceProxy In sourceFaceList
                If planeFace Is Nothing Then Continue For

                Dim builtHole As SessionHole = Nothing
                If Not TryBuildExistingProjectionSideBSessionHole_GwintFit(ctx, planeFace, gwintScrewSize, builtHole) Then
                    Return False
                End If

                If builtHole Is Nothing Then Return False
                ' Every built hole gets the same clearance tags and an H7 fit here, whatever the
                ' builder set, so later code sees this branch's holes as fitted plain clearance
                ' holes.
                builtHole.DebugName = "PROJ_EXISTING_SIDEB_PRZELOTFIT_CLEARANCE"
                builtHole.CaptureSource = "PROJ_INSERT_SIDEB_PRZELOTFIT"
                builtHole.HoleKind = RoboJoinHoleKind.Clearance
                builtHole.GeometryFlavor = RoboJoinHoleGeometryFlavor.FittedPlainHole
                builtHole.FitName = "H7"
                sideBSessionHoles.Add(builtHole)
            Next
        Finally
            EndJoinExecutionContext()
        End Try

        ' An empty source face list, or one holding only Nothing entries, gives zero holes and
        ' ends here.
        If sideBSessionHoles.Count = 0 Then Return False

        ctx.Req.Wz.ScrewSize = gwintScrewSize

        ' The four defaults fill only blank fit names, so a fit already set on the request or on
        ' Wz is kept.
        If String.IsNullOrWhiteSpace(ctx.Req.PrimaryFitName) Then
            ctx.Req.PrimaryFitName = "H7"
        End If
        If String.IsNullOrWhiteSpace(ctx.Req.CounterboreFitName) Then
            ctx.Req.CounterboreFitName = "H7"
        End If
        If String.IsNullOrWhiteSpace(ctx.Req.Wz.PrimaryFitName) Then
            ctx.Req.Wz.PrimaryFitName = "H7"
        End If
        If String.IsNullOrWhiteSpace(ctx.Req.Wz.CounterboreFitName) Then
            ctx.Req.Wz.CounterboreFitName = "H7"
        End If

        ' Runs after Wz.ScrewSize is written and before anything is added to the session.
        If Not ValidateProjectionInsertGwintFitScrewDiameterCandidate(ctx, gwintScrewSize, "PRZELOT FIT") Then
            Return False
        End If

        ' Only now, with all checks passed, is the side B session filled.
        For Each sh As SessionHole In sideBSessionHoles
            AddSessionHole(CloneJoinSessionHole(sh))
        Next

        ' The snapshot is built from the session store just filled, not from the local list, and
        ' must be non-empty and pass ValidateJoinSessionForExecution before it is published.
        Dim sideBSnapshot As List(Of SessionHole) = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideB, True)
        If sideBSnapshot Is Nothing OrElse sideBSnapshot.Count = 0 Then Return False
        If Not ValidateJoinSessionForExecution(sideBSnapshot, True) Then Return False

        ' ctx and ctx.Req each receive their own CloneJoinSessionList result from the same
        ' snapshot.
        ctx.JoinSession = CloneJoinSessionList(sideBSnapshot)
        ctx.Req.JoinSession = CloneJoinSessionList(sideBSnapshot)

        LogJoinBothSessions("PROJ_INSERT_PRZELOTFIT_AFTER_EXISTING_SIDEB")
        Return True
    End Function
    ''' <summary>
    ''' Wz.ScrewSize, which picks the GroupedHole groups used here, is written by
    ''' CaptureExistingProjectionSideB_PrzelotFit, so running this after that capture uses the screw
    ''' size it found.
    ''' </summary>
    Private Function CreateProjectionInsertPrzelotFitSideAHolesFromGroupedSketch(ctx As RoboHoleExecutionContext) As Boolean
        If Not (ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing) OrElse ctx.Req.Wz Is Nothing Then Return False
        If GroupedHole Is Nothing OrElse GroupedHole.Count = 0 Then Return False

        ' If(..., "") turns a Nothing screw size into an empty string, which the next check
        ' rejects.
        Dim screwSize As String = If(ctx.Req.Wz.ScrewSize, "").Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(screwSize) Then Return False

        Dim screwDiameterMm As Double = 0.0
        If Not TryParseJoinDiameterMm(screwSize, screwDiameterMm) OrElse screwDiameterMm <= 0.0 Then
            Return False
        End If

        ' Fit precedence: the request's PrimaryFitName, then Wz.PrimaryFitName, then H7; the value
        ' is trimmed and upper-cased, and any exception while reading falls back to H7.
        Dim primaryFitName As String = "H7"
        Try
            If Not String.IsNullOrWhiteSpace(ctx.Req.PrimaryFitName) Then
                primaryFitName = ctx.Req.PrimaryFitName.Trim().ToUpperInvariant()
            ElseIf Not String.IsNullOrWhiteSpace(ctx.Req.Wz.PrimaryFitName) Then
                primaryFitName = ctx.Req.Wz.PrimaryFitName.Trim().ToUpperInvariant()
            End If
        Catch
            primaryFitName = "H7"
        End Try

        Dim createdPointCount As Integer = 0
        ' Tolerance in millimetres for matching a group's diameter to the screw diameter.
        Dim tolerancjaMm As Double = 0.08

        For Each pair As KeyValuePair(Of Double, ObjectCollection) In GroupedHole
            ' Keys are scaled by 10 and rounded to three decimals before comparison: a key of 0.8
            ' becomes 8.0 and matches a screw diameter of 8.0 mm, while 0.85 becomes 8.5, is 0.5
            ' off, beyond the 0.08 tolerance, and is skipped.
            Dim centerKey As Double = Math.Round(pair.Key * 10.0, 3, MidpointRounding.AwayFromZero)
            Dim occColl As ObjectCollection = pair.Value
            If occColl Is Nothing OrElse occColl.Count = 0 Then Continue For
            ' Groups of other diameters are skipped silently; if none match, the point count stays
            ' zero and the method returns False.
            If Math.Abs(centerKey - screwDiameterMm) > tolerancjaMm Then Continue For

            Dim createdHole As HoleFeature = Nothing

            ' The previous flag value is saved and restored in Finally, so an exception from hole
            ' creation cannot leave capture suppressed, and a caller that already had it True
            ' keeps it True.
            Dim oldSuppress As Boolean = _suppressJoinCapture
            Try
                _suppressJoinCapture = True
                ' Dividing by 10 turns millimetres back into the centimetres the Inventor API uses
                ' for lengths.
                createdHole = ExecutePlainThroughHoleWithFit(ctx.TargetDefinition, occColl, screwDiameterMm / 10.0, primaryFitName)
            Finally
                _suppressJoinCapture = oldSuppress
            End Try

            ' A failed group stops the loop; holes already created for earlier groups stay in the
            ' part.
            If createdHole Is Nothing Then Return False


            ' With capture suppressed during creation, the hole is registered into the join
            ' session here, with the group's points, the normalized screw size and the chosen fit.
            RegisterJoinFittedClearanceThroughHolesFromObjectCollection(
                createdHole,
                occColl,
                screwSize,
                primaryFitName)

            ' Counts sketch points, not hole features: one feature per matching group can cover
            ' many points.
            createdPointCount += occColl.Count
        Next

        If createdPointCount <= 0 Then Return False

        JoinLog("PROJ-INSERT PRZELOTFIT | SIDEA CREATED | pts=" & createdPointCount.ToString())
        Return True
    End Function
    ' Ensures the projection-insert fork path removes every stale resolved fork field before rewriting them.
    Private Sub ClearProjectionInsertForkResolvedState(req As RoboHoleOperationRequest)
        ' Only these four fork fields are reset; ProjectionInsertHeadOnSourceSide and the target
        ' fields keep their values.
        If req Is Nothing Then Return

        req.JoinIsForkMode = False
        req.JoinForkNutSeatFace = Nothing
        req.JoinForkNutSeatOccurrence = Nothing
        req.JoinForkNutSeatDefinition = Nothing
    End Sub
    ' Implements the PRZELOT FIT projection-insert fork flow in real pick order.
    ' First the user picks the source cylinders.
    ' ESC then finalizes the cylinder stage, after which a plane pick decides whether the rest of the flow stays source-side or switches
    ' to the inner-element flow.
    Private Function CollectProjectionInsertPrzelotFitForkInputs(req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing Then Return False

        ' Extra through faces are cleared first, so faces from an earlier run never survive, even
        ' when a later check returns False.
        If req.JoinExtraThroughFaces Is Nothing Then
            req.JoinExtraThroughFaces = New List(Of RoboJoinThroughFaceInput)
        Else
            req.JoinExtraThroughFaces.Clear()
        End If

        ' Only the PRZELOT FIT connection kind is accepted; this rejection leaves the pending
        ' cylinder buffer untouched.
        If req.ConnectionKind <> RoboJoinConnectionKind.PrzelotFit Then
            MsgBox(
            "WIDEŁKI: ten tryb jest obsługiwany tylko dla OTWÓR + WSTAW NORMALIA + PRZELOT FIT.",
            MsgBoxStyle.Exclamation,
            "ROBOHOLE")
            Return False
        End If

        ' The cylinder stage must have been finished earlier; without pending cylinders the user
        ' is shown the pick order and nothing else changes.
        If Not HasProjectionInsertCylinderFirstPending() Then
            MsgBox(
            "WIDEŁKI: najpierw wskaż cylindry źródłowe, naciśnij ESC, a dopiero potem wskaż płaszczyzny.",
            MsgBoxStyle.Information,
            "ROBOHOLE")
            Return False
        End If

        ' A non-planar first pick clears the pending cylinder buffer, so the cylinders have to be
        ' picked again.
        If req.TargetFace Is Nothing OrElse req.TargetFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then
            MsgBox(
            "WIDEŁKI: pierwsze wskazanie po cylindrach musi być płaszczyzną.",
            MsgBoxStyle.Exclamation,
            "ROBOHOLE")
            ClearProjectionInsertPrzelotFirstPickRuntime(True)
            Return False
        End If

        ' After this succeeds SourceFaces holds at least one face, which is why index 0 below is
        ' read without a count check.
        If Not ApplyProjectionInsertForkPendingCylindersToRequest(req) Then
            Return False
        End If

        Dim sourceOcc As ComponentOccurrence = Nothing
        Try
            ' All source cylinders share one occurrence, enforced while applying them, so the
            ' first face's occurrence stands for all of them.
            sourceOcc = req.SourceFaces(0).ContainingOccurrence
        Catch
            sourceOcc = Nothing
        End Try

        Dim pickedFace As FaceProxy = req.TargetFace
        Dim pickedOcc As ComponentOccurrence = Nothing
        Try
            pickedOcc = pickedFace.ContainingOccurrence
        Catch
            pickedOcc = Nothing
        End Try

        If sourceOcc Is Nothing OrElse pickedOcc Is Nothing Then
            MsgBox(
            "WIDEŁKI: nie udało się rozpoznać occurrence dla cylindrów albo pierwszej płaszczyzny.",
            MsgBoxStyle.Exclamation,
            "ROBOHOLE")
            Return False
        End If

        ' Same occurrence means the plane is the nut seat on the part carrying the cylinders;
        ' otherwise the plane is taken as the head face and the cylinders sit on the inner
        ' element.
        If AreJoinOccurrencesSame(sourceOcc, pickedOcc) Then
            Return CollectProjectionInsertPrzelotFitFork_SourceOnFork(
            req,
            pickedFace)
        End If

        Return CollectProjectionInsertPrzelotFitFork_SourceInside(
        req,
        pickedFace)
    End Function
    ' Materializes the cylinders buffered before the first face pick into req.SourceFaces.
    Private Function ApplyProjectionInsertForkPendingCylindersToRequest(req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing Then Return False

        ' SourceFaces is replaced by a new list, so faces from any earlier request are dropped.
        req.SourceFaces = New List(Of FaceProxy)
        Dim sharedOcc As ComponentOccurrence = Nothing

        ' Every failing check below clears the pending buffer and returns at once, so the loop
        ' never goes on over a buffer it has just cleared.
        For Each cylFace As FaceProxy In _projectionInsertCylinderFirstPending
            If cylFace Is Nothing Then Continue For

            If cylFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then
                MsgBox(
                    "WIDEŁKI: pierwszy wybór może zawierać tylko cylindry otworów.",
                    MsgBoxStyle.Exclamation,
                    "ROBOHOLE")
                ClearProjectionInsertPrzelotFirstPickRuntime(True)
                Return False
            End If

            Dim occ As ComponentOccurrence = Nothing
            Try
                occ = cylFace.ContainingOccurrence
            Catch
                occ = Nothing
            End Try

            If occ Is Nothing Then
                ClearProjectionInsertPrzelotFirstPickRuntime(True)
                Return False
            End If

            ' The first cylinder's occurrence becomes the reference; each later one must match it.
            If sharedOcc Is Nothing Then
                sharedOcc = occ
            Else
                If Not AreJoinOccurrencesSame(sharedOcc, occ) Then
                    MsgBox(
                        "WIDEŁKI: wszystkie cylindry źródłowe muszą pochodzić z jednego elementu.",
                        MsgBoxStyle.Exclamation,
                        "ROBOHOLE")
                    ClearProjectionInsertPrzelotFirstPickRuntime(True)
                    Return False
                End If
            End If

            ' 0.5 is the tolerance handed to the check against the picked plane's normal.
            If Not IsCylinderAxisParallelToTargetNormal(cylFace, req.TargetFace, 0.5) Then
                MsgBox(
                    "WIDEŁKI: oś jednego z cylindrów nie jest zgodna z normalną wskazanej płaszczyzny.",
                    MsgBoxStyle.Exclamation,
                    "ROBOHOLE")
                ClearProjectionInsertPrzelotFirstPickRuntime(True)
                Return False
            End If

            ' A bore through both prongs of a fork is two coaxial faces: one stands for the bore, the one
            ' farther from the plane picked (the nut's side), so the head takes the fork's other face.
            Dim cyl As Cylinder = CType(cylFace.Geometry, Cylinder)
            Dim axis As RoboJoinAxisLine = CreateJoinAxisLine(cyl.BasePoint, cyl.AxisVector)
            Dim nutPlane As Plane = CType(req.TargetFace.Geometry, Plane)
            ' Distance of a face from the picked plane along its normal, measured at one point on
            ' the face; the absolute value makes it independent of which side of the plane the
            ' face lies on.
            Dim fromNutPlane = Function(f As FaceProxy) Math.Abs(nutPlane.RootPoint.VectorTo(f.PointOnFace).DotProduct(nutPlane.Normal.AsVector()))
            ' Two cylinders count as coaxial when the earlier one's base point lies within 0.001
            ' cm of this cylinder's axis; the cast holds because only cylinder faces reach the
            ' list.
            Dim coaxial As FaceProxy = req.SourceFaces.FirstOrDefault(Function(f) DistancePointToAxisCm(CType(f.Geometry, Cylinder).BasePoint, axis) < 0.001)
            If coaxial IsNot Nothing Then
                ' Example: an existing face 0.3 cm from the plane and a new coaxial one at 1.1 cm,
                ' so the new one replaces it; with the new one at 0.3 and the existing one at 1.1,
                ' the new one is skipped; equal distances keep the earlier face.
                If fromNutPlane(cylFace) <= fromNutPlane(coaxial) Then Continue For
                req.SourceFaces.Remove(coaxial)
            End If

            ' AddFaceProxyUnique keeps the same face picked twice from being listed twice.
            AddFaceProxyUnique(req.SourceFaces, cylFace)
        Next

        ' A buffer whose entries were all Nothing ends here with no source faces.
        If req.SourceFaces.Count = 0 Then
            ClearProjectionInsertPrzelotFirstPickRuntime(True)
            Return False
        End If

        ' Simplified source features are dropped because SourceFaces has just been rebuilt; the
        ' pending buffer is cleared on success too, so it is consumed once.
        req.SimplifiedSourceFeatures = Nothing
        ClearProjectionInsertPrzelotFirstPickRuntime(True)
        Return True
    End Function
    ' Handles the projection-insert fork flow when the source cylinders remain on the same occurrence as the picked plane.
    Private Function CollectProjectionInsertPrzelotFitFork_SourceOnFork(
    req As RoboHoleOperationRequest,
    forkNutSeatFace As FaceProxy) As Boolean

        If req Is Nothing OrElse forkNutSeatFace Is Nothing Then Return False

        ' Every occurrence hidden for picking is recorded here, and the Finally restores them on
        ' every exit, early returns included.
        Dim hiddenOccurrences As New List(Of RoboJoinHiddenOccurrenceSnapshot)()

        Try
            ' Fork fields are written before the checks below; if one fails they stay set until
            ' ClearProjectionInsertForkResolvedState resets them.
            req.JoinIsForkMode = True
            req.JoinForkNutSeatFace = forkNutSeatFace

            Try
                req.JoinForkNutSeatOccurrence = forkNutSeatFace.ContainingOccurrence
            Catch
                req.JoinForkNutSeatOccurrence = Nothing
            End Try

            If req.JoinForkNutSeatOccurrence Is Nothing Then Return False

            req.JoinForkNutSeatDefinition =
                TryCast(req.JoinForkNutSeatOccurrence.Definition, PartComponentDefinition)

            If req.JoinForkNutSeatDefinition Is Nothing Then Return False

            ' In this case the picked plane is the nut seat on the source part, so the head side
            ' is marked as the source side.
            req.ProjectionInsertHeadOnSourceSide = True

            ' The fork part is hidden so the next pick can reach the inner element's plane behind
            ' it.
            HideJoinOccurrenceForStackPicking(
            req.JoinForkNutSeatOccurrence,
            hiddenOccurrences,
            "PROJ-INSERT PRZELOT FIT WIDEŁKI | source fork")

            Dim innerPlaneFace As FaceProxy =
            PickJoinProjectionFace(
                forkNutSeatFace,
                False,
                "PRZELOT FIT WIDEŁKI: wskaż płaszczyznę elementu wewnętrznego nr 1.",
                "PRZELOT FIT WIDEŁKI: wskaż płaszczyznę elementu wewnętrznego nr 1")

            If innerPlaneFace Is Nothing Then Return False

            ' Resolves the picked face into face, occurrence and definition; without a definition
            ' the inner element cannot become the target.
            Dim innerTargetInput As RoboJoinThroughFaceInput =
            BuildJoinThroughFaceInput(
                innerPlaneFace,
                3,
                "PROJ_INSERT_FORK_INNER_TARGET")

            If innerTargetInput Is Nothing OrElse innerTargetInput.Definition Is Nothing Then
                MsgBox(
                "PRZELOT FIT WIDEŁKI: nie udało się ustalić elementu wewnętrznego.",
                MsgBoxStyle.Exclamation,
                "ROBOHOLE")
                Return False
            End If

            ' The target moves from the fork plane to the inner element; the fork plane stays
            ' reachable only through JoinForkNutSeatFace.
            req.TargetFace = innerTargetInput.Face
            req.TargetOccurrence = innerTargetInput.Occurrence
            req.TargetDefinition = innerTargetInput.Definition

            ' Further through elements are collected only when multi-through is allowed; the inner
            ' element is hidden first so it does not block the next pick.
            If req.JoinAllowMultiThrough Then
                HideJoinOccurrenceForStackPicking(
                innerTargetInput.Occurrence,
                hiddenOccurrences,
                "PROJ-INSERT PRZELOT FIT WIDEŁKI | element wewnętrzny nr 1")

                If Not CollectProjectionInsertPrzelotOptionalExtraThroughFaces(
                req,
                4,
                hiddenOccurrences) Then
                    Return False
                End If
            End If

            Return True

        Finally
            RestoreJoinOccurrencesHiddenForStackPicking(
            hiddenOccurrences,
            "CollectProjectionInsertPrzelotFitFork_SourceOnFork finished")
        End Try
    End Function
    ' Handles the projection-insert fork flow when the picked plane belongs to the fork and the source cylinders sit on the inner element.
    Private Function CollectProjectionInsertPrzelotFitFork_SourceInside(
    req As RoboHoleOperationRequest,
    forkHeadFace As FaceProxy) As Boolean

        If req Is Nothing OrElse forkHeadFace Is Nothing Then Return False

        Dim hiddenOccurrences As New List(Of RoboJoinHiddenOccurrenceSnapshot)()

        ' The first plane's occurrence is resolved before the Try; without it nothing is picked or
        ' hidden.
        Dim headOcc As ComponentOccurrence = Nothing
        Try
            headOcc = forkHeadFace.ContainingOccurrence
        Catch
            headOcc = Nothing
        End Try

        If headOcc Is Nothing Then Return False

        Try
            ' Here the first plane is the head face on the fork, and req.TargetFace keeps it.
            req.ProjectionInsertHeadOnSourceSide = False

            Dim nutSeatFace As FaceProxy =
            PickJoinProjectionFace(
                forkHeadFace,
                True,
                "PRZELOT FIT WIDEŁKI: wskaż drugą płaszczyznę tej samej widełki.",
                "PRZELOT FIT WIDEŁKI: wskaż drugą płaszczyznę tej samej widełki")

            If nutSeatFace Is Nothing Then Return False

            Dim nutSeatOcc As ComponentOccurrence = Nothing
            Try
                nutSeatOcc = nutSeatFace.ContainingOccurrence
            Catch
                nutSeatOcc = Nothing
            End Try

            ' Both fork planes must belong to one occurrence; otherwise the user is warned and no
            ' fork field is written.
            If Not AreJoinOccurrencesSame(headOcc, nutSeatOcc) Then
                MsgBox(
                "PRZELOT FIT WIDEŁKI: druga płaszczyzna musi należeć do tej samej widełki co pierwsza.",
                MsgBoxStyle.Exclamation,
                "ROBOHOLE")
                Return False
            End If

            ' The second plane becomes the nut seat; fork fields are written only after the
            ' same-occurrence check has passed.
            req.JoinIsForkMode = True
            req.JoinForkNutSeatFace = nutSeatFace
            req.JoinForkNutSeatOccurrence = nutSeatOcc
            req.JoinForkNutSeatDefinition =
                TryCast(nutSeatOcc.Definition, PartComponentDefinition)

            If req.JoinForkNutSeatDefinition Is Nothing Then
                Return False
            End If

            ' For extra through picks, both the fork and the source part are hidden so the picks
            ' can reach elements lying between them.
            If req.JoinAllowMultiThrough Then
                HideJoinOccurrenceForStackPicking(
                headOcc,
                hiddenOccurrences,
                "PROJ-INSERT PRZELOT FIT WIDEŁKI | fork after second fork face")

                If req.SourceFaces IsNot Nothing Then
                    For Each srcFace As FaceProxy In req.SourceFaces
                        If srcFace Is Nothing Then Continue For

                        Dim srcOcc As ComponentOccurrence = Nothing
                        Try
                            srcOcc = srcFace.ContainingOccurrence
                        Catch
                            srcOcc = Nothing
                        End Try

                        HideJoinOccurrenceForStackPicking(
                        srcOcc,
                        hiddenOccurrences,
                        "PROJ-INSERT PRZELOT FIT WIDEŁKI | source inner cylinder occurrence")
                    Next
                End If

                If Not CollectProjectionInsertPrzelotOptionalExtraThroughFaces(
                req,
                4,
                hiddenOccurrences) Then
                    Return False
                End If
            End If

            Return True

        Finally
            RestoreJoinOccurrencesHiddenForStackPicking(
                hiddenOccurrences,
                "CollectProjectionInsertPrzelotFitFork_SourceInside finished")
        End Try
    End Function
    ''' <summary>
    ''' Thread-insert step for projection-insert GWINT; when the request is not that case, or thread
    ''' inserts are not in use, it returns True so the caller carries on as if nothing was needed.
    ''' </summary>
    Private Function ExecuteProjectionInsertGwintThreadInsertBridge(ctx As RoboHoleExecutionContext) As Boolean
        If Not (ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing) Then Return False
        If Not IsProjectionInsertGwintThreadInsert(ctx) Then Return True
        If Not ShouldUseJoinThreadInsert(ctx) Then Return True

        ' One group per thread found on side B; with none there is nothing for an insert to go
        ' into, so the user is warned and False is returned.
        Dim threadInserts As List(Of ProjectionGwintInsertGroup) = BuildProjectionGwintInsertGroups()
        If threadInserts Is Nothing OrElse threadInserts.Count = 0 Then
            MsgBox("PROJ-INSERT GWINT: projekcja nie zrobiła gwintów strony B, w które weszłyby wkładki.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        ' Both thread-insert fields are saved and restored in Finally, because the loop overwrites
        ' them per group and they must not stay set to the last group once the method returns.
        Dim oldRequestedThread As String = _joinThreadInsertRequestedThreadOverride
        Dim oldJoinThreadInsertSideBFeatureNames As List(Of String) = _joinThreadInsertSideBFeatureNames.ToList()
        Try
            For Each insertItem As ProjectionGwintInsertGroup In threadInserts
                _joinThreadInsertRequestedThreadOverride = insertItem.ThreadDesignation
                _joinThreadInsertSideBFeatureNames = insertItem.FeatureNames.ToList()

                ' Per group: set its thread designation and feature names, run pre-resolution,
                ' store the result on the group, then apply the selected row to side B geometry;
                ' any failure ends the loop with False.
                If Not ExecuteJoinThreadInsertPreResolution(ctx) Then Return False
                ' _joinThreadInsertLastPreResolution is read right after the call that fills it,
                ' before the next group overwrites it.
                insertItem.PreResolution = _joinThreadInsertLastPreResolution
                If Not ApplyJoinThreadInsertSelectedRowToSideBGeometry(ctx) Then Return False
            Next

            ' Inserting happens once for all groups, after every group's side B geometry has been
            ' updated.
            Return RefreshAndInsertProjectionGwintThreadInsertGroups(ctx, threadInserts)
        Finally
            _joinThreadInsertRequestedThreadOverride = oldRequestedThread
            _joinThreadInsertSideBFeatureNames = oldJoinThreadInsertSideBFeatureNames
        End Try
    End Function
    ''' <summary>
    ''' Chooses, among the circular edges of a created hole, the one lying on the target plane, with
    ''' its planar seat face and center; when no plane distance is usable it falls back to the edge
    ''' farthest from the side B reference point.
    ''' </summary>
    Private Function TryFindCreatedHoleEdgeOnTargetPlaneLegacy(
                                                              sh As SessionHole,
                                                              hostOcc As ComponentOccurrence,
                                                              targetFace As FaceProxy,
                                                              ByRef fixedEdge As EdgeProxy,
                                                              ByRef fixedSeatFace As FaceProxy,
                                                              ByRef fixedCenter As Point) As Boolean
        ' Outputs are reset first; the three are only ever set together, so a False result leaves
        ' all of them Nothing.
        fixedEdge = Nothing
        fixedSeatFace = Nothing
        fixedCenter = Nothing

        If sh Is Nothing OrElse sh.CreatedHoleFeature Is Nothing Then Return False
        If sh.Axis Is Nothing OrElse Not sh.Axis.IsValid() Then Return False
        If hostOcc Is Nothing Then Return False

        ' Without hole faces mapped into hostOcc there are no edges to choose from.
        Dim holeFacesProxy As List(Of FaceProxy) = GetHoleFeatureFaceProxies(sh.CreatedHoleFeature, hostOcc)
        If holeFacesProxy Is Nothing OrElse holeFacesProxy.Count = 0 Then Return False

        ' Computed once from the side B session store; it may be Nothing, which switches the
        ' fallback ordering below.
        Dim sideBRefPoint As Point = GetProjectionPrzelotSideBReferencePointLegacy()

        Dim bestPlaneDist As Double = Double.MaxValue
        Dim bestSideBDist As Double = -1.0
        Dim bestAxisAbs As Double = -1.0
        Dim bestRadius As Double = -1.0
        Dim bestAxisDist As Double = Double.MaxValue
        Dim foundOnTargetPlane As Boolean = False

        For Each holeFaceProxy As FaceProxy In holeFacesProxy
            If holeFaceProxy Is Nothing Then Continue For

            ' Edges are mapped through the face's own occurrence, falling back to hostOcc when
            ' that cannot be read or is Nothing.
            Dim occForEdges As ComponentOccurrence = Nothing
            Try
                occForEdges = holeFaceProxy.ContainingOccurrence
            Catch
                occForEdges = hostOcc
            End Try
            If occForEdges Is Nothing Then occForEdges = hostOcc

            ' An exception while walking one face's edges ends that face only; candidates already
            ' chosen are kept and the next face is checked.
            Try
                For Each ed As Edge In holeFaceProxy.Edges
                    If ed Is Nothing Then Continue For
                    If Not IsRoundCurveType(ed.GeometryType) Then Continue For

                    Dim edp As EdgeProxy = ToEdgeProxySafe(ed, occForEdges)
                    If edp Is Nothing Then Continue For

                    Dim circleCenter As Point = Nothing
                    Dim circleRadius As Double = 0.0
                    If Not TryGetCircularEdgeCenterAndRadius(edp, circleCenter, circleRadius) Then Continue For
                    If circleCenter Is Nothing Then Continue For

                    Dim axisDistCm As Double = DistancePointToAxisCm(circleCenter, sh.Axis)
                    ' Only circles centred within 0.02 cm of the session hole's axis are
                    ' candidates.
                    If axisDistCm > 0.02 Then Continue For

                    Dim planeDistCm As Double = DistancePointToFacePlaneCm(targetFace, circleCenter)
                    ' The plane distance counts only when it is finite and not the Double.MaxValue
                    ' marker.
                    Dim hasPlaneDist As Boolean = (planeDistCm <> Double.MaxValue AndAlso
                                               Not Double.IsNaN(planeDistCm) AndAlso
                                               Not Double.IsInfinity(planeDistCm))

                    Dim sideBDist As Double = -1.0
                    If sideBRefPoint IsNot Nothing Then
                        sideBDist = DistanceBetweenPointsCmLegacy(circleCenter, sideBRefPoint)
                    End If

                    ' Absolute axis parameter of the center from the axis origin: the larger, the
                    ' farther along the axis, used as a tie-break.
                    Dim axisAbs As Double = Math.Abs(ProjectPointToJoinAxisParamCm(sh.Axis.Origin,
                                                      sh.Axis.Direction,
                                                      circleCenter))

                    ' The seat is the planar face next to the edge other than the hole face
                    ' itself; when none is found the target face is used.
                    Dim seatFace As FaceProxy = GetAdjacentPlanarFaceFromEdgeExcludingFace(edp, holeFaceProxy)
                    If seatFace Is Nothing Then seatFace = targetFace

                    Dim take As Boolean = False

                    ' The first candidate with a usable plane distance is always taken, even over
                    ' a fallback pick; after that a smaller plane distance wins, then a larger
                    ' radius, then a smaller axis offset, ties within 1e-7 cm. Example: rims at 0
                    ' and 1.2 cm from the plane give the one at 0; two at 0 with radii 0.4 and
                    ' 0.65 give the 0.65 one.
                    If hasPlaneDist Then
                        If Not foundOnTargetPlane Then
                            take = True
                        ElseIf planeDistCm < bestPlaneDist - 0.0000001 Then
                            take = True
                        ElseIf Math.Abs(planeDistCm - bestPlaneDist) <= 0.0000001 AndAlso
                           circleRadius > bestRadius + 0.0000001 Then
                            take = True
                        ElseIf Math.Abs(planeDistCm - bestPlaneDist) <= 0.0000001 AndAlso
                           Math.Abs(circleRadius - bestRadius) <= 0.0000001 AndAlso
                           axisDistCm < bestAxisDist Then
                            take = True
                        End If
                    Else
                        ' Fallback applies only while no target-plane candidate exists, so once
                        ' one is found edges without a plane distance are ignored; with a
                        ' reference point the center farthest from it wins, then larger axis
                        ' parameter, then larger radius; without one, axis parameter then radius.
                        If Not foundOnTargetPlane Then
                            If sideBRefPoint IsNot Nothing Then
                                If sideBDist > bestSideBDist + 0.0000001 Then
                                    take = True
                                ElseIf Math.Abs(sideBDist - bestSideBDist) <= 0.0000001 AndAlso
                                    axisAbs > bestAxisAbs + 0.0000001 Then
                                    take = True
                                ElseIf Math.Abs(sideBDist - bestSideBDist) <= 0.0000001 AndAlso
                                    Math.Abs(axisAbs - bestAxisAbs) <= 0.0000001 AndAlso
                                    circleRadius > bestRadius + 0.0000001 Then
                                    take = True
                                End If
                            Else
                                If axisAbs > bestAxisAbs + 0.0000001 Then
                                    take = True
                                ElseIf Math.Abs(axisAbs - bestAxisAbs) <= 0.0000001 AndAlso
                                    circleRadius > bestRadius + 0.0000001 Then
                                    take = True
                                End If
                            End If
                        End If
                    End If

                    If take Then
                        ' bestPlaneDist changes only for target-plane candidates, while the other
                        ' best values change on every take, so tie-breaks always compare against
                        ' the current pick.
                        If hasPlaneDist Then
                            foundOnTargetPlane = True
                            bestPlaneDist = planeDistCm
                        End If

                        bestSideBDist = sideBDist
                        bestAxisAbs = axisAbs
                        bestRadius = circleRadius
                        bestAxisDist = axisDistCm
                        fixedEdge = edp
                        fixedSeatFace = seatFace
                        fixedCenter = circleCenter
                    End If
                Next
            Catch
            End Try
        Next

        If fixedEdge IsNot Nothing Then
            ' The mode field tells which rule chose the edge.
            JoinLog("[JOIN2020] TryFindCreatedHoleEdgeOnTargetPlaneLegacy OK | mode=" & If(foundOnTargetPlane, "targetPlane", "fallbackFarthestFromSideB") & " | center=" & If(fixedCenter Is Nothing, "<center none>", JoinPoint3dText(fixedCenter)) & " | planeDistCm=" & If(foundOnTargetPlane, bestPlaneDist.ToString("0.######", CultureInfo.InvariantCulture), "<unusable>") & " | sideBDistCm=" & bestSideBDist.ToString("0.######", CultureInfo.InvariantCulture) & " | axisAbsCm=" & bestAxisAbs.ToString("0.######", CultureInfo.InvariantCulture) & " | radiusCm=" & bestRadius.ToString("0.######", CultureInfo.InvariantCulture) & " | seat=" & DescribeFaceProxySurface(fixedSeatFace))
        Else
            JoinLog("[JOIN2020] TryFindCreatedHoleEdgeOnTargetPlaneLegacy MISS")
        End If

        Return fixedEdge IsNot Nothing
    End Function


    ''' <summary>
    ''' Returns a side B marker point: for the first side B session hole offering one, the center of
    ''' its circular InsertRefEdge, otherwise that hole's axis origin; Nothing when the store is
    ''' empty or no hole offers either.
    ''' </summary>
    Private Function GetProjectionPrzelotSideBReferencePointLegacy() As Point
        Dim sideBSessionHolesLocal As List(Of SessionHole) = GetJoinSessionStore(RoboJoinLogicalSide.SideB)
        If sideBSessionHolesLocal Is Nothing OrElse sideBSessionHolesLocal.Count = 0 Then Return Nothing

        For Each sh As SessionHole In sideBSessionHolesLocal
            If sh Is Nothing Then Continue For

            Dim refCenter As Point = Nothing
            Dim refRadius As Double = 0.0
            If sh.InsertRefEdge IsNot Nothing AndAlso
           TryGetCircularEdgeCenterAndRadius(sh.InsertRefEdge, refCenter, refRadius) AndAlso
           refCenter IsNot Nothing Then
                Return refCenter
            End If

            ' The axis origin of the same hole is tried before moving on, so a later hole's edge
            ' never wins over an earlier hole's axis.
            If sh.Axis IsNot Nothing AndAlso sh.Axis.IsValid() AndAlso sh.Axis.Origin IsNot Nothing Then
                Return sh.Axis.Origin
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Straight-line distance in the points' own coordinate units; -1 marks a missing point and
    ''' cannot clash with a real distance. Example: (0,0,0) and (3,4,0) give 5.
    ''' </summary>
    Private Function DistanceBetweenPointsCmLegacy(p1 As Point, p2 As Point) As Double
        If p1 Is Nothing OrElse p2 Is Nothing Then Return -1.0
        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y
        Dim dz As Double = p2.Z - p1.Z
        Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
    End Function


End Class
