' Implements the PRZELOT and PRZELOT FIT branches of projection-insert fastening. It collects
' inputs (source cylinders, an optional cylinder-first pick, and optional extra through elements),
' records existing cylinders as SideB session holes and creates matching SideA holes from the
' projected sketch groups. When the head must sit on the source side, it swaps the two sides and
' then stages the result for the join executors. Every step works on the shared join session hole
' store, filled through ClearJoinSessionHoles and AddSessionHole and read back with
' BuildExecutableJoinSessionSnapshotForSide, and publishes snapshots into ctx.JoinSession and
' ctx.Req.JoinSession. In FIT mode the order is fixed: capture SideB, create SideA, optionally
' swap, project onto extra through elements, pre-resolve, then insert.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Turns the existing-cylinder side into the head side: every SideB hole is cloned as SideA and
    ''' every SideA hole as SideB, with suffixes appended to CaptureSource and DebugName so the swap
    ''' shows in logs. The store is rebuilt, and only the new SideA snapshot is published as the
    ''' active source session.
    ''' </summary>
    Private Function SwapProjectionInsertPrzelotSidesForSourceHead(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        ' Both snapshots must be taken before ClearJoinSessionHoles further down, because after it
        ' the store no longer holds the original sides.
        Dim sideA = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA)
        Dim sideB = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB)

        If sideA Is Nothing OrElse sideA.Count = 0 Then
            MsgBox("PROJ-INSERT PRZELOT: brak SideA do zamiany stron.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        If sideB Is Nothing OrElse sideB.Count = 0 Then
            MsgBox("PROJ-INSERT PRZELOT: brak SideB do zamiany stron.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        Dim swappedSideA As New List(Of SessionHole)
        Dim swappedSideB As New List(Of SessionHole)

        For Each sh As SessionHole In sideB
            Dim cloned = CloneJoinSessionHole(sh)
            ' A hole that fails to clone is skipped; if a whole side fails, the emptiness check
            ' after both loops catches it.
            If cloned Is Nothing Then Continue For

            cloned.LogicalSide = RoboJoinLogicalSide.SideA
            cloned.CaptureSource = cloned.CaptureSource & "_SWAPPED_TO_HEAD_SIDE"
            cloned.DebugName = cloned.DebugName & "_HEAD_SIDE"
            swappedSideA.Add(cloned)
        Next

        For Each sh As SessionHole In sideA
            Dim cloned = CloneJoinSessionHole(sh)
            If cloned Is Nothing Then Continue For

            cloned.LogicalSide = RoboJoinLogicalSide.SideB
            cloned.CaptureSource = cloned.CaptureSource & "_SWAPPED_TO_NUT_SIDE"
            cloned.DebugName = cloned.DebugName & "_NUT_SIDE"
            swappedSideB.Add(cloned)
        Next

        ' Checked before clearing the store, so a failed swap leaves the original SideA and SideB
        ' in place.
        If swappedSideA.Count = 0 OrElse swappedSideB.Count = 0 Then
            MsgBox("PROJ-INSERT PRZELOT: zamiana stron dała pustą sesję.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        ' The store is refilled with SideA first and then SideB; the new SideB holes stay in the
        ' store but are not copied into ctx here.
        ClearJoinSessionHoles()

        For Each sh As SessionHole In swappedSideA
            AddSessionHole(sh)
        Next

        For Each sh As SessionHole In swappedSideB
            AddSessionHole(sh)
        Next

        Dim executableSideA = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideA, True)
        If executableSideA Is Nothing OrElse executableSideA.Count = 0 Then
            MsgBox("PROJ-INSERT PRZELOT: po zamianie stron SideA / strona łba jest pusta.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        ' The same SideA snapshot goes to ActiveJoinSourceSession, JoinSession and
        ' Req.JoinSession, each through its own CloneJoinSessionList call.
        ctx.ActiveJoinSourceSide = RoboJoinLogicalSide.SideA
        ctx.ActiveJoinSourceSession = CloneJoinSessionList(executableSideA)
        ctx.JoinSession = CloneJoinSessionList(executableSideA)
        ctx.Req.JoinSession = CloneJoinSessionList(executableSideA)

        JoinLog("PROJ-INSERT PRZELOT | cylinder-first => existing cylinders swapped to SideA / head side")
        LogJoinBothSessions("PROJ_INSERT_PRZELOT_AFTER_SOURCE_HEAD_SWAP")

        Return True
    End Function

    ''' <summary>
    ''' Captures the already existing cylinders in sourceFaceList as SideB holes. A single face that
    ''' cannot be captured, or a hole that is neither Clearance (POD ŚRUBĘ: Thread) nor Dowel, makes
    ''' the whole capture return False.
    ''' </summary>
    Private Function CaptureExistingProjectionSideB_Przelot(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        ' Without the diameter mapping no existing hole can be classified, so a load failure ends
        ' the capture with a critical message.
        Dim resolver = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv", 0.001)
        If resolver Is Nothing Then
            MsgBox("PROJ-INSERT PRZELOT: nie udało się załadować hole_diameter_mapping.csv.", vbCritical, "ROBOHOLE")
            Return False
        End If

        Dim executableSideBHoles As New List(Of SessionHole)
        ' The accepted screw-hole kind depends on the connection: POD ŚRUBĘ expects Thread and
        ' every other kind expects Clearance. For PRZELOT, for example, a captured Thread hole
        ' reaches the Else branch and aborts.
        Dim screwHoleKind As RoboJoinHoleKind = If(ctx.Req.ConnectionKind = RoboJoinConnectionKind.PodSrube, RoboJoinHoleKind.Thread, RoboJoinHoleKind.Clearance)

        ' Any holes already in the store are discarded. The SideB execution context opened here is
        ' closed in the Finally block even when a face aborts the loop.
        ClearJoinSessionHoles()
        BeginJoinExecutionContext(ctx.Req, RoboJoinLogicalSide.SideB)

        Try
            For Each face In sourceFaceList
                If face Is Nothing Then Continue For

                Dim capturedHole As SessionHole = Nothing
                ' One failed face aborts the whole capture. Holes captured earlier in this loop
                ' never reach the store, because they are added only after the loop.
                If Not TryBuildExistingProjectionGwintSessionHole(ctx, face, resolver, capturedHole) Then
                    Return False
                End If
                If capturedHole Is Nothing Then Return False

                If capturedHole.HoleKind = screwHoleKind Then
                    capturedHole.DebugName = "PROJ_EXISTING_SIDEB_PRZELOT_CLEARANCE"
                    capturedHole.CaptureSource = "PROJ_INSERT_PRZELOT_SIDEB"
                ElseIf capturedHole.HoleKind = RoboJoinHoleKind.Dowel Then
                    capturedHole.DebugName = "PROJ_EXISTING_SIDEB_PRZELOT_DOWEL"
                    capturedHole.CaptureSource = "PROJ_INSERT_PRZELOT_SIDEB"
                Else
                    MsgBox("PROJ-INSERT " & RoboJoinConnectionMeta.Caption(ctx.Req.ConnectionKind) & ": source musi być " &
                           If(screwHoleKind = RoboJoinHoleKind.Thread, "GWINTEM", "THROUGH") & " albo KOŁEK.", vbExclamation, "ROBOHOLE")
                    Return False
                End If
                ' POD ŚRUBĘ's screw and dowel enter B's thread and dowel hole from the target: each seated on its face toward
                ' the target, the grip ends there and B's depth is counted once (PRZELOT keeps its far-face nut seat).
                Dim entryEdge As EdgeProxy = Nothing, entrySeat As FaceProxy = Nothing, entryCenter As Point = Nothing
                If screwHoleKind = RoboJoinHoleKind.Thread AndAlso
                   TryResolveProjectionInsertEntryMountRefsClosestToTargetFace(face, ctx.TargetFace, entryEdge, entrySeat, entryCenter) Then
                    ' The added depth is the entry centre's distance to the seat plane times 10,
                    ' converting Inventor's centimetres into millimetres. For example, 0.15 cm
                    ' adds 1.5 mm to AvailableHoleDepthMm.
                    capturedHole.SeatFace = entrySeat
                    ' Under an entry chamfer or countersink the seat is its rim's face: a depth measured on the wall counts from
                    ' there too (a tapped feature's ThreadDepth already does).
                    If TypeOf entrySeat.Geometry Is Plane AndAlso capturedHole.CaptureStage <> "EXISTING_TAP_THREAD_DEPTH" Then capturedHole.AvailableHoleDepthMm += MeasureProjectionPointDistanceToPlane(entryCenter, entrySeat.Geometry) * 10.0
                End If

                executableSideBHoles.Add(capturedHole)
            Next
        Finally
            EndJoinExecutionContext()
        End Try

        ' Reached when sourceFaceList is empty or holds only Nothing entries.
        If executableSideBHoles.Count = 0 Then Return False

        For Each sh As SessionHole In executableSideBHoles
            ' The store receives clones, while the local list is still used below for the
            ' screw-size lookup.
            AddSessionHole(CloneJoinSessionHole(sh))
        Next

        ' The first screw-kind hole with a thread designation sets Wz.ScrewSize after trimming and
        ' upper-casing, e.g. " m8 " becomes "M8". If no hole qualifies, ScrewSize is left
        ' unchanged.
        Dim sideBClearance As SessionHole = executableSideBHoles.FirstOrDefault(
        Function(x)
            Return x IsNot Nothing AndAlso
               x.HoleKind = screwHoleKind AndAlso
               Not String.IsNullOrWhiteSpace(x.ThreadDesignation)
        End Function)

        If sideBClearance IsNot Nothing AndAlso ctx.Req.Wz IsNot Nothing Then
            ctx.Req.Wz.ScrewSize = sideBClearance.ThreadDesignation.Trim().ToUpperInvariant()
        End If

        ' The session is published to ctx and the request only after it builds and validates.
        ' ActiveJoinSourceSession is not set here.
        Dim executableSideB = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideB, True)
        If executableSideB Is Nothing OrElse executableSideB.Count = 0 Then Return False
        If Not ValidateJoinSessionForExecution(executableSideB, True) Then Return False

        ctx.JoinSession = CloneJoinSessionList(executableSideB)
        ctx.Req.JoinSession = CloneJoinSessionList(executableSideB)
        LogJoinBothSessions("PROJ_INSERT_PRZELOT_AFTER_EXISTING_SIDEB")

        Return True
    End Function

    ''' <summary>
    ''' For each diameter group of projected points in GroupedHole, it resolves the hole mapping and
    ''' creates one SideA feature on all points of that group in ctx.TargetDefinition. Success
    ''' requires at least one created group, counted in sketch points rather than features.
    ''' </summary>
    Private Function CreateProjectionInsertPrzelotSideAHolesFromGroupedSketch(ctx As RoboHoleExecutionContext,
                                                                             resolver As HoleMapResolver) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If resolver Is Nothing Then Return False
        If GroupedHole Is Nothing OrElse GroupedHole.Count = 0 Then
            MsgBox("PROJ-INSERT PRZELOT: GroupedHole jest puste po projekcji.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        Dim createdCount As Integer = 0

        For Each kvp In GroupedHole
            Dim diameter As Double = kvp.Key
            Dim oc As ObjectCollection = kvp.Value
            If oc Is Nothing OrElse oc.Count = 0 Then Continue For

            ' The plain lookup is tried first. Only when it is missing or inexact is the through
            ' lookup tried, and that result replaces it only if its type is THROUGH and its spec
            ' is not blank; otherwise the inexact first result is kept.
            Dim res = resolver.Resolve(diameter, False)
            If res Is Nothing OrElse Not res.IsExact Then
                Dim resThrough = resolver.Resolve(diameter, True)
                If resThrough IsNot Nothing AndAlso
               String.Equals(If(resThrough.HoleType, ""), "THROUGH", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.IsNullOrWhiteSpace(If(resThrough.Spec, "")) Then
                    res = resThrough
                End If
            End If

            ' Groups with no resolution at all are skipped silently. So are groups whose type is
            ' neither through, threaded nor dowel, since no branch below handles them and they add
            ' nothing to createdCount.
            If res Is Nothing Then Continue For

            Dim nType As String = NormalizeProjectionInsertHoleType(If(res.HoleType, ""))
            Dim nSpec As String = NormalizeProjectionInsertSpec(If(res.Spec, ""))

            ' A THROUGH result with a blank spec aborts the whole method rather than skipping the
            ' group.
            ' A threaded source (POD ŚRUBĘ) takes the clearance hole of its screw, as a through one.
            If nType = "THROUGH" OrElse nType = "THREADED" Then
                If String.IsNullOrWhiteSpace(nSpec) Then Return False

                Dim headType As String = NormalizeProjectionInsertHeadType(ctx.Req.TypOtworu)

                ' Jeżeli łeb / podsynienie ma wejść po przeciwnej stronie,
                ' SideA musi być otworem przelotowym pod łeb.
                If ctx.Req.ProjectionInsertHeadOnSourceSide Then
                    headType = "BRAK"
                End If

                ' A Nothing result aborts the method. Features created for earlier groups are not
                ' removed here.
                Dim createdHole = ExecuteClearanceHole(
        ctx.TargetDefinition,
        oc,
        nSpec,
        headType)

                If createdHole Is Nothing Then
                    MsgBox("PROJ-INSERT PRZELOT: nie udało się utworzyć clearance SideA.",
               vbExclamation, "ROBOHOLE")
                    Return False
                End If

                createdCount += oc.Count

            ElseIf IsProjectionInsertDowelHoleType(nType) Then
                ' Dowel groups use the mapping's KeyDiameter as the hole size and the spec as the
                ' fit.
                Dim createdHole = ExecutePlainThroughHoleWithFit(
                ctx.TargetDefinition,
                oc,
                res.KeyDiameter,
                nSpec)

                If createdHole Is Nothing Then
                    MsgBox("PROJ-INSERT PRZELOT: nie udało się utworzyć kołka SideA.", vbExclamation, "ROBOHOLE")

                    Return False
                End If

                createdCount += oc.Count
            End If
        Next

        ' Zero means every group was skipped, for example when every diameter resolved to an
        ' unhandled type.
        If createdCount <= 0 Then
            MsgBox("PROJ-INSERT PRZELOT: nie utworzono żadnych otworów SideA.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' True only in Otwor mode with projection-insert fasteners enabled and a Przelot or PrzelotFit
    ''' connection.
    ''' </summary>
    Private Function IsProjectionInsertPrzelotLikeRequest(req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing Then Return False
        If req.ActiveMode <> RoboHoleMode.Otwor Then Return False
        If Not req.UseProjectionInsertFasteners Then Return False

        Return req.ConnectionKind = RoboJoinConnectionKind.Przelot OrElse
               req.ConnectionKind = RoboJoinConnectionKind.PrzelotFit
    End Function

    ''' <summary>
    ''' A non-empty pending list means the user picked hole cylinders first, and the next pick is
    ''' the target plane.
    ''' </summary>
    Private Function HasProjectionInsertCylinderFirstPending() As Boolean
        Return _projectionInsertCylinderFirstPending IsNot Nothing AndAlso
               _projectionInsertCylinderFirstPending.Count > 0
    End Function

    ''' <summary>
    ''' Checks the pending cylinders against the target plane and moves them into req.SourceFaces.
    ''' Every exit after the null check clears the first-pick runtime, so a failed check forces the
    ''' user to pick the cylinders again.
    ''' </summary>
    Private Function ApplyProjectionInsertCylinderFirstPendingToRequest(req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing OrElse req.TargetFace Is Nothing Then Return False

        If req.TargetFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then
            MsgBox("PRZELOT/FIT: drugi wybór po cylindrach musi być płaszczyzną.", vbExclamation)
            ClearProjectionInsertPrzelotFirstPickRuntime(True)
            Return False
        End If

        ' SourceFaces is replaced, not appended to, so faces from an earlier collection are
        ' dropped.
        req.SourceFaces = New List(Of FaceProxy)()

        For Each cylFace In _projectionInsertCylinderFirstPending
            If cylFace Is Nothing Then Continue For

            If cylFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then
                MsgBox("PRZELOT/FIT: pierwszy wybór może zawierać tylko cylindry otworów.", vbExclamation)
                ClearProjectionInsertPrzelotFirstPickRuntime(True)
                Return False
            End If

            ' Definitions are compared, not occurrences, so cylinders from another instance of the
            ' same part are also rejected.
            If cylFace.ContainingOccurrence.Definition Is req.TargetOccurrence.Definition Then
                MsgBox("PRZELOT/FIT: cylindry źródłowe muszą być z innego elementu niż wskazana płaszczyzna.", vbExclamation)
                ClearProjectionInsertPrzelotFirstPickRuntime(True)
                Return False
            End If

            If Not IsCylinderAxisParallelToTargetNormal(cylFace, req.TargetFace, 0.5) Then
                MsgBox("PRZELOT/FIT: oś jednego z cylindrów nie jest zgodna z normalną wskazanej płaszczyzny.", vbExclamation)
                ClearProjectionInsertPrzelotFirstPickRuntime(True)
                Return False
            End If

            ' AddFaceProxyUnique is used so a cylinder picked twice is kept only once.
            AddFaceProxyUnique(req.SourceFaces, cylFace)
        Next

        ' Reached when the pending list held only Nothing entries.
        If req.SourceFaces.Count = 0 Then
            ClearProjectionInsertPrzelotFirstPickRuntime(True)
            Return False
        End If

        ' Setting ProjectionInsertHeadOnSourceSide later forces a BRAK head type on SideA and
        ' triggers the side swap in FIT mode.
        req.SimplifiedSourceFeatures = Nothing
        req.ProjectionInsertHeadOnSourceSide = True
        ClearProjectionInsertPrzelotFirstPickRuntime(True)

        Return True
    End Function

    ''' <summary>
    ''' Any exception while reading the request counts as "do not collect" instead of failing input
    ''' collection.
    ''' </summary>
    Private Function ShouldCollectProjectionInsertPrzelotExtraThroughInputs(req As RoboHoleOperationRequest) As Boolean
        Try
            If req Is Nothing Then Return False
            If req.ActiveMode <> RoboHoleMode.Otwor Then Return False
            If Not req.UseProjectionInsertFasteners Then Return False
            If Not IsPrzelotConnectionKind(req.ConnectionKind) Then Return False
            Return req.JoinAllowMultiThrough
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' JoinExtraThroughFaces is reset before the applicability check, so faces from a previous run
    ''' never carry over. When the check fails, the method returns True with an empty list.
    ''' </summary>
    Private Function CollectProjectionInsertPrzelotExtraThroughInputs(req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing Then Return False

        If req.JoinExtraThroughFaces Is Nothing Then
            req.JoinExtraThroughFaces = New List(Of RoboJoinThroughFaceInput)()
        Else
            req.JoinExtraThroughFaces.Clear()
        End If

        If Not ShouldCollectProjectionInsertPrzelotExtraThroughInputs(req) Then Return True

        Dim hiddenStackOccurrences As New List(Of RoboJoinHiddenOccurrenceSnapshot)()
        ' The join-source fields are pointed at the target only for the duration of picking. The
        ' Finally block restores them and unhides every hidden occurrence on every exit path.
        Dim oldJoinSourceFace As FaceProxy = req.JoinSourceFace
        Dim oldJoinSourceOccurrence As ComponentOccurrence = req.JoinSourceOccurrence
        Dim oldJoinSourceDefinition As PartComponentDefinition = req.JoinSourceDefinition

        Try
            ' The target and all source occurrences are hidden so the next picks reach the
            ' elements lying between or behind them. Each hidden occurrence is recorded in
            ' hiddenStackOccurrences for restoring.
            HideJoinOccurrenceForStackPicking(
            req.TargetOccurrence,
            hiddenStackOccurrences,
            "PROJ-INSERT PRZELOT | płaszczyzna skrajna")

            If req.SourceFaces IsNot Nothing Then
                For Each sourceFace In req.SourceFaces
                    If sourceFace Is Nothing Then Continue For

                    Dim sourceOccurrence As ComponentOccurrence = Nothing
                    ' If the occurrence cannot be read, Nothing is passed on to the hide call.
                    Try
                        sourceOccurrence = sourceFace.ContainingOccurrence
                    Catch
                        sourceOccurrence = Nothing
                    End Try

                    HideJoinOccurrenceForStackPicking(
                    sourceOccurrence,
                    hiddenStackOccurrences,
                    "PROJ-INSERT PRZELOT | strona istniejących cylindrów")
                Next
            End If

            req.JoinSourceFace = req.TargetFace
            req.JoinSourceOccurrence = req.TargetOccurrence
            req.JoinSourceDefinition = req.TargetDefinition

            ' Extra picks start at index 3, so the first prompt asks for linked element 1.
            If Not CollectProjectionInsertPrzelotOptionalExtraThroughFaces(req, 3, hiddenStackOccurrences) Then Return False

            JoinLog("PROJ-INSERT PRZELOT | extra through faces collected | count=" & If(req.JoinExtraThroughFaces Is Nothing, 0, req.JoinExtraThroughFaces.Count).ToString())
            Return True
        Finally
            req.JoinSourceFace = oldJoinSourceFace
            req.JoinSourceOccurrence = oldJoinSourceOccurrence
            req.JoinSourceDefinition = oldJoinSourceDefinition

            RestoreJoinOccurrencesHiddenForStackPicking(
            hiddenStackOccurrences,
            "CollectProjectionInsertPrzelotExtraThroughInputs finished")
        End Try
    End Function

    ''' <summary>
    ''' Repeats picks until ESC, appending one through-face input per picked element. Each accepted
    ''' element is hidden so the next pick reaches the one behind it.
    ''' </summary>
    Private Function CollectProjectionInsertPrzelotOptionalExtraThroughFaces(req As RoboHoleOperationRequest,
                                                                         firstPickIndex As Integer,
                                                                         Optional hiddenStackOccurrences As List(Of RoboJoinHiddenOccurrenceSnapshot) = Nothing) As Boolean
        If req Is Nothing Then Return False
        If req.TargetFace Is Nothing Then Return False

        If req.JoinExtraThroughFaces Is Nothing Then
            req.JoinExtraThroughFaces = New List(Of RoboJoinThroughFaceInput)()
        End If

        Dim nextPickIndex As Integer = firstPickIndex

        Do While True
            ' The element number shown to the user is the pick index minus 2, e.g. pick index 3
            ' gives element 1 and pick index 4 gives element 2.
            Dim linkedElementIndex As Integer = nextPickIndex - 2

            Dim picked = PickJoinProjectionFace(
            req.TargetFace,
            False,
            "OTWÓR PRZELOT: wskaż płaszczyznę elementu łączonego nr " & linkedElementIndex.ToString() & " albo ESC, aby zakończyć.",
            "OTWÓR PRZELOT: wskaż płaszczyznę elementu łączonego nr " & linkedElementIndex.ToString() & ". ESC = koniec")

            ' ESC ends the loop with True, even when no extra face was picked.
            If picked Is Nothing Then
                JoinLog("PROJ-INSERT PRZELOT | extra through pick loop finished | nextPickIndex=" & nextPickIndex.ToString())
                Exit Do
            End If

            Dim inputItem = BuildJoinThroughFaceInput(
            picked,
            nextPickIndex,
            "PROJ_INSERT_EXTRA_THROUGH")

            ' A pick whose element cannot be resolved aborts with False. Faces accepted before it
            ' stay in JoinExtraThroughFaces.
            If inputItem Is Nothing OrElse inputItem.Definition Is Nothing Then
                MsgBox("OTWÓR PRZELOT: nie udało się ustalić elementu dla dodatkowej płaszczyzny.", vbExclamation)
                Return False
            End If

            req.JoinExtraThroughFaces.Add(inputItem)

            JoinLog("PROJ-INSERT PRZELOT | extra through face accepted | pickIndex=" & inputItem.PickIndex.ToString() &
                " | linkedElementIndex=" & linkedElementIndex.ToString() &
                " | occ=" & JoinOccurrenceDebugName(inputItem.Occurrence))

            HideJoinOccurrenceForStackPicking(
            inputItem.Occurrence,
            hiddenStackOccurrences,
            "PROJ-INSERT PRZELOT extra through pickIndex=" & inputItem.PickIndex.ToString())

            ' The index advances only after an accepted pick, so PickIndex values stay
            ' consecutive.
            nextPickIndex += 1
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Returns True whenever extra through projection does not apply, so only a real failure stops
    ''' the caller.
    ''' </summary>
    Private Function ExecuteProjectionInsertPrzelotExtraThroughTargets(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return True
        If ctx.Req.ActiveMode <> RoboHoleMode.Otwor Then Return True
        If Not ctx.Req.UseProjectionInsertFasteners Then Return True
        If Not IsPrzelotConnectionKind(ctx.Req.ConnectionKind) Then Return True
        If Not ctx.Req.JoinAllowMultiThrough Then Return True
        If ctx.Req.JoinExtraThroughFaces Is Nothing OrElse ctx.Req.JoinExtraThroughFaces.Count = 0 Then Return True

        ' ctx.JoinSession is swapped for the staged snapshot only while the extra through targets
        ' run, and the Finally block restores it whatever the result.
        Dim savedJoinSession = ctx.JoinSession

        Try
            ' SideA is preferred and SideB is used only when SideA is empty. After a head-side
            ' swap this stages the swapped SideA.
            Dim stagedSession = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideA, False)
            If stagedSession Is Nothing OrElse stagedSession.Count = 0 Then
                stagedSession = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideB, False)
            End If

            If stagedSession Is Nothing OrElse stagedSession.Count = 0 Then
                MsgBox("OTWÓR PRZELOT: brak sesji do rzutowania na elementy pośrednie.", vbExclamation)
                Return False
            End If

            ctx.JoinSession = stagedSession
            JoinLogSep("PROJ-INSERT PRZELOT EXTRA THROUGH TARGETS START")
            Return ExecuteJoinModePrzelotExtraThroughTargets(ctx)
        Finally
            ctx.JoinSession = savedJoinSession
        End Try
    End Function

    ''' <summary>
    ''' Fork state is cleared first. Fork mode then returns through its own collector without extra
    ''' through faces, while the cylinder-first and regular paths both go on to collect extra
    ''' through inputs.
    ''' </summary>
    Private Function CollectProjectionInsertPrzelotLikeInputs(req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing Then Return False

        ClearProjectionInsertForkResolvedState(req)

        If req.ProjectionInsertForkModeRequested Then
            Return CollectProjectionInsertPrzelotFitForkInputs(req)
        End If

        If HasProjectionInsertCylinderFirstPending() Then
            If Not ApplyProjectionInsertCylinderFirstPendingToRequest(req) Then Return False
        Else
            ' Reset here so a True left from an earlier cylinder-first run cannot affect a regular
            ' pick.
            req.ProjectionInsertHeadOnSourceSide = False
            If Not CollectSourceInputs(req) Then Return False
        End If

        If Not CollectProjectionInsertPrzelotExtraThroughInputs(req) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Infers one head type from the SideB clearance holes. Each hole counts as STOŻEK when it has
    ''' a countersink, otherwise IMBUS when it has a counterbore, otherwise BRAK, and mixing kinds
    ''' is refused.
    ''' </summary>
    Private Function DetectProjectionInsertPrzelotCylinderFirstHeadType(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        Dim sideBHoles = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideB, False)

        Dim hasBrak As Boolean = False
        Dim hasImbus As Boolean = False
        Dim hasStozek As Boolean = False

        ' With no SideB holes, or no clearance holes among them, every flag stays False and the
        ' result is BRAK.
        If sideBHoles IsNot Nothing Then
            For Each sh As SessionHole In sideBHoles
                If sh Is Nothing Then Continue For

                ' W tym trybie zaznaczone istniejące cylindry to SideB / strona nakrętki.
                ' Z tego wnioskujemy o typie pogłębienia po drugiej stronie.
                If sh.HoleKind <> RoboJoinHoleKind.Clearance Then
                    Continue For
                End If

                If HasSessionHoleCountersink(sh) Then
                    hasStozek = True
                ElseIf HasSessionHoleCounterbore(sh) Then
                    hasImbus = True
                Else
                    hasBrak = True
                End If
            Next
        End If

        Dim typesCount As Integer = 0
        If hasBrak Then typesCount += 1
        If hasImbus Then typesCount += 1
        If hasStozek Then typesCount += 1

        ' For example, one countersunk hole plus one plain hole sets two flags, so the operation
        ' is refused.
        If typesCount > 1 Then
            MsgBox("PROJ-INSERT PRZELOT: wskazane cylindry mają różne typy pogłębień." & vbCrLf &
               "W jednej operacji wybierz tylko otwory BRAK albo tylko IMBUS albo tylko STOŻEK.",
               vbExclamation, "ROBOHOLE")
            Return False
        End If

        ' At most one flag is set when this point is reached, so the If order only maps that flag
        ' to its enum value.
        If hasStozek Then
            ctx.Req.ProjectionInsertPrzelotDetectedHeadType = RoboHoleHeadType.STOZEK
        ElseIf hasImbus Then
            ctx.Req.ProjectionInsertPrzelotDetectedHeadType = RoboHoleHeadType.IMBUS
        Else
            ctx.Req.ProjectionInsertPrzelotDetectedHeadType = RoboHoleHeadType.BRAK
        End If

        JoinLog("PROJ-INSERT PRZELOT | cylinder-first detected head type = " &
            ctx.Req.ProjectionInsertPrzelotDetectedHeadType.ToString())

        Return True
    End Function

    ''' <summary>
    ''' Exceptions while reading either property are treated as "no countersink" rather than failing
    ''' the detection.
    ''' </summary>
    Private Function HasSessionHoleCountersink(sh As SessionHole) As Boolean
        If sh Is Nothing Then Return False

        Try
            If sh.Countersink IsNot Nothing AndAlso sh.Countersink.HasCountersink Then
                Return True
            End If
        Catch
        End Try

        ' A cone seat face (an existing countersink's) is also treated as a countersink.
        Try
            ' This second check also counts a hole whose recorded countersink data is missing or
            ' negative but whose seat is conical.
            If sh.SeatFace IsNot Nothing AndAlso
           sh.SeatFace.SurfaceType = SurfaceTypeEnum.kConeSurface Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Only the explicit counterbore data is consulted, and any exception counts as no counterbore.
    ''' </summary>
    Private Function HasSessionHoleCounterbore(sh As SessionHole) As Boolean
        If sh Is Nothing Then Return False

        Try
            If sh.Counterbore IsNot Nothing AndAlso sh.Counterbore.HasCounterbore Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    Private Function ExecuteProjectionInsertPrzelotFitMode(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        ' The runtime resolution state is cleared before the kind check, so it is reset even when
        ' the request is not PrzelotFit.
        ClearJoinPrzelotFitRuntimeResolutionState()
        If ctx.Req.ConnectionKind <> RoboJoinConnectionKind.PrzelotFit Then Return False
        If sourceFaceList Is Nothing OrElse sourceFaceList.Count = 0 Then
            MsgBox("PROJ-INSERT PRZELOT FIT: brak wskazanych cylindrów.", vbExclamation, "ROBOHOLE")
            Return False
        End If

        JoinLogSep("PROJ-INSERT PRZELOT FIT START")
        ' Wz.Through is forced on before any side is built.
        If ctx.Req.Wz IsNot Nothing Then ctx.Req.Wz.Through = True

        ' PRZELOT FIT:
        ' 1. istniejące cylindry używamy jako SideB,
        ' 2. jedną SideA tworzymy tak, jak w trybie proj-insert przelot.
        If Not CaptureExistingProjectionSideB_PrzelotFit(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT FIT | CaptureExistingProjectionSideB_PrzelotFit FAILED")
            Return False
        End If

        ' SideA is created by the POD ŚRUBĘ SideA creator, reusing the SideB captured just above.
        If Not ExecuteProjectionInsertPodSrube_CreateSideA(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT FIT | SideA creation FAILED")
            Return False
        End If

        ' The swap runs only after both sides exist, since it fails when either side is empty.
        If ctx.Req.ProjectionInsertHeadOnSourceSide Then
            If Not SwapProjectionInsertPrzelotSidesForSourceHead(ctx) Then
                JoinLog("PROJ-INSERT PRZELOT FIT | SwapProjectionInsertPrzelotSidesForSourceHead FAILED")
                Return False
            End If
        End If

        LogJoinBothSessions("PROJ_INSERT_PRZELOTFIT_AFTER_SIDEA_SIDEB")

        ' The extra through step runs after the swap, so its staged SideA snapshot reflects the
        ' head-side layout.
        If Not ExecuteProjectionInsertPrzelotExtraThroughTargets(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT FIT | extra through targets FAILED")
            Return False
        End If

        ' Pre-resolution must succeed before the direct insert is attempted. A failure at any
        ' stage stops the chain and returns False.
        If Not ExecuteJoinPrzelotFitPreResolution(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT FIT | ExecuteJoinPrzelotFitPreResolution FAILED")
            Return False
        End If

        If Not ExecuteJoinPrzelotFitDirectInsert(ctx) Then
            JoinLog("PROJ-INSERT PRZELOT FIT | ExecuteJoinPrzelotFitDirectInsert FAILED")
            Return False
        End If

        JoinLog("PROJ-INSERT PRZELOT FIT | OK")
        Return True
    End Function

End Class
