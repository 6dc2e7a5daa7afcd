' Captures one host seed per cylindrical source face for slot-insert fasteners, then uses those
' seeds to move resolved screw and dowel insert plans by a measured distance.
' CaptureSlotInsertHostSeeds must run first and stores its seeds in ctx.SlotInsertHostSeeds. Each
' seed records the circular entry edge nearest the target plane, the hole diameter and the
' edge-to-plane distance, reduced by a catalog counterbore depth for an IMBUS head.
' ExecuteSlotInsertResolutionPreview then resolves catalog fasteners, builds insert plans and adds
' each plan's seed distance. It finds a plan's seed by locating the plan's session id in
' ctx.SlotInsertSyntheticSourceSession and taking the seed at the same index. Both entry points
' act only in Fasolka mode, and both return True without doing anything when
' UseSlotInsertFasteners is off.
Imports Inventor
Imports System.IO
Imports System.IO.Compression
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports stdole
Imports System.Text.RegularExpressions

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Returns False for a missing context or request, a non-Fasolka mode, or any empty
    ''' intermediate result. Returns True with no work when slot inserts are disabled, so callers
    ''' can treat a disabled feature as success. On success it leaves two lists on the context: the
    ''' resolved fasteners in ctx.SlotInsertResolvedFasteners and the offset insert plans in
    ''' ctx.SlotInsertPreviewInsertPlans.
    ''' </summary>
    Private Function ExecuteSlotInsertResolutionPreview(ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing Then Return False
        If ctx.Req Is Nothing Then Return False
        If ctx.ActiveMode <> RoboHoleMode.Fasolka Then Return False
        ' The disabled check comes after the mode check, so a disabled feature in another mode
        ' still reports False.
        If Not ctx.Req.UseSlotInsertFasteners Then Return True

        If ctx.SlotInsertPlannedFastenerRequests Is Nothing OrElse ctx.SlotInsertPlannedFastenerRequests.Count = 0 Then
            JoinLog("SLOT INSERT RESOLUTION PREVIEW | fastener requests empty")
            Return False
        End If

        Dim resolvedFasteners As List(Of RoboJoinResolvedFastener) = Nothing
        Dim insertPlans As List(Of RoboJoinInsertPlan) = Nothing

        JoinLogSep("SLOT INSERT RESOLUTION PREVIEW START")

        ' The resolver fills resolvedFasteners through its ByRef argument. Its Boolean result and
        ' the list it fills are checked separately, because a True result can still come with an
        ' empty list.
        If Not ExecuteJoinModeCatalogResolution(ctx, ctx.SlotInsertPlannedFastenerRequests, resolvedFasteners) Then
            JoinLog("SLOT INSERT RESOLUTION PREVIEW | ExecuteJoinModeCatalogResolution FAILED")
            Return False
        End If

        If resolvedFasteners Is Nothing OrElse resolvedFasteners.Count = 0 Then
            JoinLog("SLOT INSERT RESOLUTION PREVIEW | resolvedFasteners empty")
            Return False
        End If

        ' The resolved fasteners are stored before plans are built, so if plan building then
        ' fails, the context keeps the new fasteners but its previous preview plans.
        ctx.SlotInsertResolvedFasteners = resolvedFasteners

        insertPlans = BuildJoinInsertPlansFromResolvedFasteners(ctx, resolvedFasteners)
        If insertPlans Is Nothing OrElse insertPlans.Count = 0 Then
            JoinLog("SLOT INSERT RESOLUTION PREVIEW | insertPlans empty")
            Return False
        End If

        ' Offsets change the plan objects in place and must be applied before the list is stored
        ' and logged, so the stored plans and the summary both show the final distances.
        ApplySlotInsertAdditionalOffsets(ctx, insertPlans)
        ctx.SlotInsertPreviewInsertPlans = insertPlans

        JoinLog(BuildSlotInsertResolvedFastenerSummary(resolvedFasteners))
        JoinLog(BuildSlotInsertInsertPlanSummary(insertPlans))
        ShowJoinInsertPlanDiagnostics(insertPlans, "SLOT_INSERT_AFTER_BUILD_INSERT_PLANS")

        JoinLog("SLOT INSERT RESOLUTION PREVIEW READY | resolved=" & resolvedFasteners.Count.ToString() &
                " | plans=" & insertPlans.Count.ToString())

        Return True

    End Function
    ''' <summary>
    ''' Adds each host seed's suggested distance to the AdditionalInsertDistanceMm of Screw and
    ''' Dowel plans only. Other kinds, plans without a source session hole and plans without a
    ''' matching seed are left unchanged. The addition accumulates, so a second call on the same
    ''' list would add the seed distance again.
    ''' </summary>
    Private Sub ApplySlotInsertAdditionalOffsets(ctx As RoboHoleExecutionContext,
                                             insertPlans As List(Of RoboJoinInsertPlan))

        If ctx Is Nothing Then Exit Sub
        If insertPlans Is Nothing OrElse insertPlans.Count = 0 Then Exit Sub

        For Each ip In insertPlans
            If ip Is Nothing Then
                Continue For
            End If

            If ip.SourceSessionHole Is Nothing Then
                Continue For
            End If

            If ip.FastenerKind <> RoboJoinInsertFastenerKind.Screw AndAlso
           ip.FastenerKind <> RoboJoinInsertFastenerKind.Dowel Then
                Continue For
            End If

            ' The seed is found by session id through the parallel session/seed lists, not by
            ' geometry, so those two lists must stay index-aligned.
            Dim seed As RoboSlotInsertHostSeed = ResolveSlotInsertHostSeedForSessionHole(ctx, ip.SourceSessionHole)

            If seed Is Nothing Then
                JoinLog("ApplySlotInsertAdditionalOffsets | seed NOT FOUND | plan=" & ip.DebugName)
                Continue For
            End If

            ' Negative suggestions are clamped to zero, and zero means no change. This includes an
            ' IMBUS seed whose counterbore is at least as deep as the target distance.
            Dim slotOffsetMm As Double = Math.Max(0.0, seed.SuggestedAdditionalInsertDistanceMm)

            If slotOffsetMm <= 0.0 Then
                Continue For
            End If

            ' A negative existing distance is also clamped before adding. For example, prev 2 plus
            ' slot 12.5 gives 14.5, and prev -1 plus slot 12.5 gives 12.5, not 11.5.
            Dim prevLocalMm As Double = Math.Max(0.0, ip.AdditionalInsertDistanceMm)
            ip.AdditionalInsertDistanceMm = prevLocalMm + slotOffsetMm

            JoinLog("[SLOT-INSERT] ADDITIONAL INSERT OFFSET" &
                " | plan=" & ip.DebugName &
                " | kind=" & ip.FastenerKind.ToString() &
                " | sessionId=" & ip.SourceSessionHole.SessionId &
                " | prevMm=" & prevLocalMm.ToString("0.###", CultureInfo.InvariantCulture) &
                " | slotMm=" & slotOffsetMm.ToString("0.###", CultureInfo.InvariantCulture) &
                " | finalMm=" & ip.AdditionalInsertDistanceMm.ToString("0.###", CultureInfo.InvariantCulture))
        Next

    End Sub
    ''' <summary>
    ''' Treats SlotInsertSyntheticSourceSession and SlotInsertHostSeeds as parallel lists where
    ''' entry i of one belongs to entry i of the other. Only the first Min(count) pairs are
    ''' searched, so extra entries in the longer list are never matched. Ids are trimmed and
    ''' compared case-insensitively, and the first match wins. For example, a wanted id " a1 "
    ''' matches a stored "A1". A blank wanted id returns Nothing before the scan.
    ''' </summary>
    Private Function ResolveSlotInsertHostSeedForSessionHole(ctx As RoboHoleExecutionContext,
                                                         sh As SessionHole) As RoboSlotInsertHostSeed

        If ctx Is Nothing Then Return Nothing
        If sh Is Nothing Then Return Nothing
        If ctx.SlotInsertSyntheticSourceSession Is Nothing OrElse ctx.SlotInsertHostSeeds Is Nothing Then Return Nothing

        Dim wantedSessionId As String = If(sh.SessionId, "").Trim
        If String.IsNullOrWhiteSpace(wantedSessionId) Then Return Nothing

        Dim cnt As Integer = Math.Min(ctx.SlotInsertSyntheticSourceSession.Count, ctx.SlotInsertHostSeeds.Count)

        For i As Integer = 0 To cnt - 1
            Dim cur As SessionHole = ctx.SlotInsertSyntheticSourceSession(i)
            If cur Is Nothing Then
                Continue For
            End If

            Dim curId As String = If(cur.SessionId, "").Trim
            If String.Equals(curId, wantedSessionId, StringComparison.OrdinalIgnoreCase) Then
                ' The returned seed can itself be Nothing if the seed list holds a null at that
                ' index. The caller logs that case as not found.
                Return ctx.SlotInsertHostSeeds(i)
            End If
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Builds one log line listing each resolved fastener's catalog data, with entries separated by
    ''' " || ". A null list reports count=0. The count includes null entries even though their
    ''' details are skipped.
    ''' </summary>
    Private Function BuildSlotInsertResolvedFastenerSummary(items As List(Of RoboJoinResolvedFastener)) As String

        Dim sb As New Text.StringBuilder
        sb.Append("[SLOT-INSERT] RESOLVED FASTENERS")

        If items Is Nothing Then
            sb.Append(" | count=0")
            Return sb.ToString()
        End If

        sb.Append(" | count=").Append(items.Count.ToString())

        For Each f In items
            If f Is Nothing Then
                Continue For
            End If

            sb.Append(" || ")
            sb.Append(If(f.DebugName, ""))
            sb.Append(" | conn=").Append(f.ConnectionType.ToString())
            sb.Append(" | lenMm=").Append(f.CatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | file=").Append(If(f.PurchasedFilePath, ""))
            sb.Append(" | iMate1=").Append(If(f.PrimaryIMateName, ""))
            sb.Append(" | iMate2=").Append(If(f.SecondaryIMateName, ""))
        Next

        Return sb.ToString()

    End Function
    ''' <summary>
    ''' Same format as the fastener summary, but per insert plan. It includes the additional insert
    ''' distance, so it shows the result after slot offsets when called after
    ''' ApplySlotInsertAdditionalOffsets.
    ''' </summary>
    Private Function BuildSlotInsertInsertPlanSummary(plans As List(Of RoboJoinInsertPlan)) As String

        Dim sb As New Text.StringBuilder
        sb.Append("[SLOT-INSERT] INSERT PLAN PREVIEW")

        If plans Is Nothing Then
            sb.Append(" | count=0")
            Return sb.ToString()
        End If

        sb.Append(" | count=").Append(plans.Count.ToString())

        For Each p In plans
            If p Is Nothing Then
                Continue For
            End If

            sb.Append(" || ")
            sb.Append(If(p.DebugName, ""))
            sb.Append(" | kind=").Append(p.FastenerKind.ToString())
            sb.Append(" | conn=").Append(p.ConnectionType.ToString())
            sb.Append(" | lenMm=").Append(p.LengthMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | diaMm=").Append(p.DiameterMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | addMm=").Append(p.AdditionalInsertDistanceMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | file=").Append(If(p.FilePath, ""))

            sb.Append(" | side=").Append(p.LiveLogicalSide.ToString())
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Builds one host seed per non-null source face and stores the list in ctx.SlotInsertHostSeeds
    ''' only if every face succeeds. A single failing or invalid face aborts the whole capture and
    ''' leaves the previous context value untouched. Seeds are added in source-list order, which
    ''' matters because lookups later pair seeds with session holes by index. Like the preview, it
    ''' returns True without work when slot inserts are disabled.
    ''' </summary>
    Private Function CaptureSlotInsertHostSeeds(ctx As RoboHoleExecutionContext,
                                            resolver As HoleMapResolver) As Boolean

        If ctx Is Nothing Then Return False
        If ctx.Req Is Nothing Then Return False
        If ctx.ActiveMode <> RoboHoleMode.Fasolka Then Return False
        If Not ctx.Req.UseSlotInsertFasteners Then Return True
        If ctx.TargetFace Is Nothing Then Return False
        If ctx.TargetDefinition Is Nothing Then Return False
        If ctx.TargetOccurrence Is Nothing Then Return False

        Dim result As New List(Of RoboSlotInsertHostSeed)

        ' ============================================================
        ' 1) SOURCE LIST: nie przebudowujemy uktadu zostawiamy do Rule
        ' ============================================================
        Dim srcList As List(Of FaceProxy) = Nothing
        ' The class-level sourceFaceList takes priority over ctx.EffectiveSourceFaces whenever it
        ' has any entries. Any exception while reading either list is treated as no source list.
        Try
            If sourceFaceList IsNot Nothing AndAlso sourceFaceList.Count > 0 Then
                srcList = sourceFaceList
            ElseIf ctx.EffectiveSourceFaces IsNot Nothing AndAlso ctx.EffectiveSourceFaces.Count > 0 Then
                srcList = ctx.EffectiveSourceFaces
            End If
        Catch
            srcList = Nothing
        End Try

        If srcList Is Nothing OrElse srcList.Count = 0 Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          "[SLOT-INSERT] CAPTURE | source list empty")
            Return False
        End If

        RoboLog.LogSepIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                     "[SLOT-INSERT] HOST SEED CAPTURE START")

        For Each sourceFace In srcList
            ' Null faces are skipped and add no seed, so the seed list can be shorter than the
            ' source list.
            If sourceFace Is Nothing Then Continue For

            Dim seed As RoboSlotInsertHostSeed = Nothing
            If Not TryBuildSlotInsertHostSeed(ctx, sourceFace, resolver, seed) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                              "[SLOT-INSERT] CAPTURE FAILED | source=" &
                              DescribeFaceProxySurface(sourceFace))
                Return False
            End If

            If seed Is Nothing OrElse Not seed.IsValid() Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                              "[SLOT-INSERT] CAPTURE INVALID | source=" &
                              DescribeFaceProxySurface(sourceFace))
                Return False
            End If

            result.Add(seed)

            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          BuildSlotInsertHostSeedDebugDump(seed))
        Next

        ' This is reached when every entry in a non-empty source list was Nothing.
        If result.Count = 0 Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          "[SLOT-INSERT] CAPTURE | result.Count=0")
            Return False
        End If

        ctx.SlotInsertHostSeeds = result

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                      "[SLOT-INSERT] HOST SEED CAPTURE READY | count=" & result.Count.ToString())

        Return True

    End Function


    ''' <summary>
    ''' Requires a cylindrical face inside an occurrence, a valid captured cylinder and axis, and
    ''' resolvable entry references. Every measurement must also succeed, otherwise it returns False
    ''' with seed left Nothing. The suggested insert distance is set to the effective carrier
    ''' thickness. The source carrier thickness must be positive for the seed to be built, but it is
    ''' only recorded and does not affect that distance.
    ''' </summary>
    Private Function TryBuildSlotInsertHostSeed(ctx As RoboHoleExecutionContext,
                                            sourceFace As FaceProxy,
                                            resolver As HoleMapResolver,
                                            ByRef seed As RoboSlotInsertHostSeed) As Boolean

        seed = Nothing

        If ctx Is Nothing Then Return False
        If ctx.Req Is Nothing Then Return False
        If sourceFace Is Nothing Then Return False
        If sourceFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Return False

        Dim sourceOcc As ComponentOccurrence = Nothing
        Try
            sourceOcc = sourceFace.ContainingOccurrence
        Catch
            sourceOcc = Nothing
        End Try
        If sourceOcc Is Nothing Then Return False

        Dim capturedCylinder As RoboJoinCapturedCylinder = Nothing
        If Not TryBuildJoinCapturedCylinder(sourceFace, capturedCylinder) Then Return False
        If capturedCylinder Is Nothing OrElse Not capturedCylinder.IsValid() Then Return False

        Dim sourceAxisLine As RoboJoinAxisLine = CreateJoinAxisLine(capturedCylinder.AxisOrigin, capturedCylinder.AxisDirection)
        If sourceAxisLine Is Nothing OrElse Not sourceAxisLine.IsValid() Then Return False

        Dim insertRefEdge As EdgeProxy = Nothing
        Dim seatFace As FaceProxy = Nothing
        Dim entryCenter As Point = Nothing
        If Not TryResolveSlotInsertHostMountRefs(sourceFace, sourceOcc, ctx.TargetFace, insertRefEdge, seatFace, entryCenter) Then
            Return False
        End If

        ' The cylinder radius is in centimetres, so radius times 20 gives the diameter in
        ' millimetres. For example, 0.25 cm gives 5 mm, rounded to three decimals.
        Dim sourceDiameterMm As Double =
        Math.Round(Math.Max(0.0, capturedCylinder.RadiusCm * 20.0), 3, MidpointRounding.AwayFromZero)
        If sourceDiameterMm <= 0.0 Then Return False

        Dim sourceCarrierThicknessMm As Double = 0.0
        If Not TryMeasureSlotInsertSourceCarrierThicknessMm(sourceFace,
                                                        sourceOcc,
                                                        capturedCylinder,
                                                        sourceAxisLine.Direction,
                                                        entryCenter,
                                                        sourceCarrierThicknessMm) Then
            Return False
        End If

        Dim targetCarrierThicknessMm As Double = 0.0
        ' The entry references are resolved again inside this measurement, independently of the
        ' ones captured above.
        If Not TryMeasureSlotInsertTargetCarrierThicknessMm(ctx,
                                                        sourceFace,
                                                        sourceOcc,
                                                        targetCarrierThicknessMm) Then
            Return False
        End If

        ' The head profile is derived from the request alone, so every seed in one capture run
        ' gets the same profile.
        Dim slotHeadProfile As String = ResolveSlotInsertHeadProfileText(ctx.Req)

        Dim slotCounterboreDepthMm As Double =
        ResolveSlotInsertCounterboreDepthMm(ctx, resolver, sourceDiameterMm)

        Dim effectiveCarrierThicknessMm As Double =
        ResolveSlotInsertEffectiveCarrierThicknessMm(slotHeadProfile,
                                                     targetCarrierThicknessMm,
                                                     slotCounterboreDepthMm)

        seed = New RoboSlotInsertHostSeed With {
        .SourceFace = sourceFace,
        .SourceOccurrence = sourceOcc,
        .CapturedCylinder = capturedCylinder,
        .Axis = sourceAxisLine,
        .InsertRefEdge = insertRefEdge,
        .SeatFace = seatFace,
        .EntryCenter = entryCenter,
        .SourceDiameterMm = sourceDiameterMm,
        .SlotHeadProfile = slotHeadProfile,
        .SlotCounterboreDepthMm = slotCounterboreDepthMm,
        .SourceCarrierThicknessMm = sourceCarrierThicknessMm,
        .TargetCarrierThicknessMm = targetCarrierThicknessMm,
        .EffectiveCarrierThicknessMm = effectiveCarrierThicknessMm,
        .SuggestedAdditionalInsertDistanceMm = effectiveCarrierThicknessMm,
        .DebugName = BuildSlotInsertSeedDebugName(sourceOcc, sourceDiameterMm, slotHeadProfile)
    }

        Return True

    End Function
    ''' <summary>
    ''' Finds the entry edge, seat face and edge centre on the source cylinder nearest the target
    ''' face. The projection helper that resolves all three together is tried first. The fallback
    ''' picks the circular edge closest to the target plane and then looks up a seat face for it.
    ''' The fallback succeeds only if all three outputs end up non-null.
    ''' </summary>
    Private Function TryResolveSlotInsertHostMountRefs(sourceFace As FaceProxy,
                                                   sourceOcc As ComponentOccurrence,
                                                   targetFace As FaceProxy,
                                                   ByRef entryEdge As EdgeProxy,
                                                   ByRef entrySeatFace As FaceProxy,
                                                   ByRef entryCenter As Point) As Boolean

        entryEdge = Nothing
        entrySeatFace = Nothing
        entryCenter = Nothing

        If sourceFace Is Nothing Then Return False
        If sourceOcc Is Nothing Then Return False
        If targetFace Is Nothing Then Return False

        ' Host mount start = Raw/Base -> zawsze najbliższa kpa kongo do target face

        If TryResolveProjectionInsertEntryMountRefsClosestToTargetFace(
        sourceFace,
        targetFace,
        entryEdge,
        entrySeatFace,
        entryCenter) Then
            Return True
        End If

        If TryResolveProjectionInsertClosestCircularEdgeFromTargetFace(sourceFace, targetFace, entryEdge, entryCenter) Then

            If TryResolveProjectionInsertBestSeatFaceForSourceScrewEdge(entryEdge, sourceOcc, targetFace, entrySeatFace) Then
                Return (entryEdge IsNot Nothing AndAlso entrySeatFace IsNot Nothing AndAlso entryCenter IsNot Nothing)
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Scans every edge of the cylinder face and keeps the one whose centre lies closest to the
    ''' target face's plane. Non-planar target faces return False. Edges that are not proxies are
    ''' wrapped through the face's occurrence, and edges that cannot be wrapped or have no centre
    ''' are skipped. The strict less-than keeps the first edge on ties. An exception mid-scan stops
    ''' the loop but keeps the best edge found so far.
    ''' </summary>
    Private Function TryResolveProjectionInsertClosestCircularEdgeFromTargetFace(cylinderFace As FaceProxy,
                                                                             targetFace As FaceProxy,
                                                                             ByRef nearEdge As EdgeProxy,
                                                                             ByRef nearCenter As Point) As Boolean
        nearEdge = Nothing
        nearCenter = Nothing

        If cylinderFace Is Nothing Then Return False
        If targetFace Is Nothing Then Return False

        Dim targetPlane As Plane = Nothing
        Try
            If targetFace.SurfaceType = SurfaceTypeEnum.kPlaneSurface Then
                targetPlane = TryCast(targetFace.Geometry, Plane)
            End If
        Catch
            targetPlane = Nothing
        End Try
        If targetPlane Is Nothing Then Return False

        Dim occ As ComponentOccurrence = Nothing
        Try
            occ = cylinderFace.ContainingOccurrence
        Catch
            occ = Nothing
        End Try

        Dim bestDist As Double = Double.MaxValue

        Try
            For Each lp As EdgeLoop In cylinderFace.EdgeLoops
                If lp Is Nothing Then Continue For
                For Each e As Edge In lp.Edges
                    If e Is Nothing Then Continue For

                    Dim ep As EdgeProxy = TryCast(e, EdgeProxy)
                    If ep Is Nothing AndAlso occ IsNot Nothing Then
                        Try
                            occ.CreateGeometryProxy(e, ep)
                        Catch
                            ep = Nothing
                        End Try
                    End If
                    If ep Is Nothing Then Continue For

                    Dim c As Point = GetCircularEdgeCenterSafe(ep)
                    If c Is Nothing Then Continue For

                    Dim d As Double = MeasureProjectionPointDistanceToPlane(c, targetPlane)
                    If d < bestDist Then
                        bestDist = d
                        nearEdge = ep
                        nearCenter = c
                    End If
                Next
            Next
        Catch
        End Try

        Return (nearEdge IsNot Nothing AndAlso nearCenter IsNot Nothing)

    End Function

    ''' <summary>
    ''' Wraps the source face and its cylinder in a feature capture seed and measures depth from the
    ''' entry centre along the cylinder axis. The helper's result is used as millimetres with no
    ''' unit conversion. Zero or negative depths fail. The final check also catches a tiny depth
    ''' that rounds to zero, such as 0.0004.
    ''' </summary>
    Private Function TryMeasureSlotInsertSourceCarrierThicknessMm(sourceFace As FaceProxy,
                                                              sourceOcc As ComponentOccurrence,
                                                              capturedCylinder As RoboJoinCapturedCylinder,
                                                              axisDirection As UnitVector,
                                                              entryCenter As Point,
                                                              ByRef thicknessMm As Double) As Boolean

        thicknessMm = 0.0

        If sourceFace Is Nothing Then Return False
        If sourceOcc Is Nothing Then Return False
        If capturedCylinder Is Nothing OrElse Not capturedCylinder.IsValid() Then Return False
        If axisDirection Is Nothing Then Return False
        If entryCenter Is Nothing Then Return False

        Dim seed As New RoboJoinFeatureCaptureSeed
        seed.HostOccurrence = sourceOcc
        seed.HostTargetFace = sourceFace
        seed.FeatureFaces.Add(sourceFace)
        seed.Cylinders.Add(capturedCylinder)

        Dim depthMm As Double =
        MeasureJoinThroughThreadDepthMmFromCylinderAdjacentPlanarFaces(entryCenter,
                                                                       axisDirection,
                                                                       seed)

        If depthMm <= 0.0 Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          "[SLOT-INSERT] SOURCE THICKNESS FAILED | source=" &
                          DescribeFaceProxySurface(sourceFace))
            Return False
        End If

        thicknessMm = Math.Round(Math.Max(0.0, depthMm),
                             3,
                             MidpointRounding.AwayFromZero)

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                      "[SLOT-INSERT] SOURCE THICKNESS OK | mm=" &
                      thicknessMm.ToString("0.###", CultureInfo.InvariantCulture))

        Return (thicknessMm > 0.0)

    End Function
    ''' <summary>
    ''' Measures the distance from the entry edge centre to the planar target face. The distance
    ''' comes back in centimetres and is converted to millimetres: 1.8 cm becomes 18 mm. A centre
    ''' lying on the plane gives zero and fails, as does a non-planar target or a non-cylindrical
    ''' source.
    ''' </summary>
    Private Function TryMeasureSlotInsertTargetCarrierThicknessMm(ctx As RoboHoleExecutionContext,
                                                              sourceFace As FaceProxy,
                                                              sourceOcc As ComponentOccurrence,
                                                              ByRef thicknessMm As Double) As Boolean

        thicknessMm = 0.0

        If ctx Is Nothing Then Return False
        If ctx.TargetFace Is Nothing Then Return False
        If sourceFace Is Nothing Then Return False
        If sourceOcc Is Nothing Then Return False
        If ctx.TargetFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return False
        If sourceFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Return False

        Dim tgtPl As Plane = Nothing
        Try
            tgtPl = TryCast(ctx.TargetFace.Geometry, Plane)
        Catch
            tgtPl = Nothing
        End Try
        If tgtPl Is Nothing Then Return False

        Dim nearEdge As EdgeProxy = Nothing
        Dim nearSeatFace As FaceProxy = Nothing
        Dim nearCenter As Point = Nothing

        If Not TryResolveSlotInsertHostMountRefs(
        sourceFace,
        sourceOcc,
        ctx.TargetFace,
        nearEdge,
        nearSeatFace,
        nearCenter) Then

            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          "[SLOT-INSERT] THICKNESS FAILED | nearest circular edge to target face not found" &
                          " | source=" & DescribeFaceProxySurface(sourceFace))
            Return False
        End If

        If nearCenter Is Nothing Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          "[SLOT-INSERT] THICKNESS FAILED | nearCenter = Nothing" &
                          " | source=" & DescribeFaceProxySurface(sourceFace))
            Return False
        End If

        Dim rawCm As Double =
        MeasureProjectionPointDistanceToPlane(nearCenter, tgtPl)

        ' Only a strictly positive distance is accepted, so an entry edge lying in the target
        ' plane gives no seed.
        If rawCm <= 0.0 Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          "[SLOT-INSERT] THICKNESS FAILED | rawCm <= 0" &
                          " | source=" & DescribeFaceProxySurface(sourceFace))
            Return False
        End If

        thicknessMm = Math.Round(rawCm * 10.0,
                             3,
                             MidpointRounding.AwayFromZero)

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                      "[SLOT-INSERT] THICKNESS OK | raw=" & rawCm.ToString("0.###", CultureInfo.InvariantCulture) &
                      " | mm=" & thicknessMm.ToString("0.###", CultureInfo.InvariantCulture) &
                      " | mode=ClosestCircularEdgeToTargetFace")

        Return (thicknessMm > 0.0)

    End Function
    ''' <summary>
    ''' Returns the counterbore depth in millimetres, or 0 whenever any step does not apply. That
    ''' covers a BRAK or KLUCZ head, no resolver, a non-positive diameter, a hole resolution that is
    ''' not exact or not THREADED, a catalog miss, or any exception.
    ''' </summary>
    Private Function ResolveSlotInsertCounterboreDepthMm(ctx As RoboHoleExecutionContext,
                                                     resolver As HoleMapResolver,
                                                     sourceDiameterMm As Double) As Double

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return 0.0
        If sourceDiameterMm <= 0.0 Then Return 0.0

        ' The head profile is recomputed from the request, giving the same value the caller passes
        ' as slotHeadProfile. In practice only IMBUS continues past the next two checks.
        Dim headProfile As String = ResolveSlotInsertHeadProfileText(ctx.Req)
        If String.Equals(headProfile, "BRAK", StringComparison.OrdinalIgnoreCase) Then Return 0.0
        If String.Equals(headProfile, "KLUCZ", StringComparison.OrdinalIgnoreCase) Then Return 0.0
        If resolver Is Nothing Then Return 0.0

        Try
            ' The resolver is given the diameter in centimetres, so a 5 mm hole is looked up as
            ' 0.5.
            Dim hitDiaCm As Double = sourceDiameterMm / 10.0

            Dim resolved As HoleResolveResult = resolver.Resolve(hitDiaCm, False)
            Dim okHole As Boolean =
            resolved IsNot Nothing AndAlso
            resolved.IsExact AndAlso
            Not String.IsNullOrWhiteSpace(resolved.Spec) AndAlso
            String.Equals(resolved.HoleType, "THREADED", StringComparison.OrdinalIgnoreCase)

            If Not okHole Then Return 0.0

            Dim thrDiaCm As Double = 0.0
            Dim cSpcCm As Double = 0.0
            Dim cSnkCm As Double = 0.0

            ' The catalog is always queried with the IMBUS key. The third dimension returned, in
            ' centimetres, is converted to millimetres as the counterbore depth.
            If TryGetFasolkaDimensionsFromCatalog(resolved.Spec, "IMBUS", thrDiaCm, cSpcCm, cSnkCm) Then
                Return Math.Round(Math.Max(0.0, cSnkCm * 10.0), 3, MidpointRounding.AwayFromZero)
            End If

        Catch
        End Try

        Return 0.0

    End Function
    ''' <summary>
    ''' For IMBUS, subtracts the counterbore depth from the target distance and clamps the result at
    ''' zero. For example, target 18 mm with a 5.5 mm counterbore gives 12.5 mm, and a 20 mm
    ''' counterbore gives 0. Every other profile returns the target distance unchanged. Negative
    ''' inputs are clamped to zero first.
    ''' </summary>
    Private Function ResolveSlotInsertEffectiveCarrierThicknessMm(slotHeadProfile As String,
                                                              targetCarrierThicknessMm As Double,
                                                              slotCounterboreDepthMm As Double) As Double

        Dim targetMm As Double = Math.Max(0.0, targetCarrierThicknessMm)
        Dim cboreMm As Double = Math.Max(0.0, slotCounterboreDepthMm)

        Select Case NormalizeSlotInsertHeadProfile(slotHeadProfile)
            Case "IMBUS"
                Return Math.Round(Math.Max(0.0, targetMm - cboreMm), 3, MidpointRounding.AwayFromZero)
            Case "BRAK"
                Return Math.Round(targetMm, 3, MidpointRounding.AwayFromZero)
            Case "KLUCZ"
                Return Math.Round(targetMm, 3, MidpointRounding.AwayFromZero)
            Case Else
                Return Math.Round(targetMm, 3, MidpointRounding.AwayFromZero)
        End Select

    End Function

    ''' <summary>
    ''' Returns only one of three values: KLUCZ, IMBUS or BRAK. BuildKey takes priority over
    ''' TypFasolka. Any TypFasolka that does not normalize to IMBUS, including STOZEK and empty,
    ''' becomes BRAK, and so does a null request.
    ''' </summary>
    Private Function ResolveSlotInsertHeadProfileText(req As RoboHoleOperationRequest) As String

        If req Is Nothing Then Return "BRAK"
        If req.BuildKey Then Return "KLUCZ"

        Dim raw As String = If(req.TypFasolka, "").Trim()
        Select Case NormalizeSlotInsertHeadProfile(raw)
            Case "IMBUS"
                Return "IMBUS"
            Case Else
                Return "BRAK"
        End Select

    End Function

    ''' <summary>
    ''' Trims and upper-cases with the invariant culture, then folds both spellings of STOZEK to the
    ''' unaccented form. Every other value is returned as upper-cased text.
    ''' </summary>
    Private Function NormalizeSlotInsertHeadProfile(raw As String) As String
        Dim s As String = If(raw, "").Trim.ToUpperInvariant
        If s = "STOZEK" OrElse s = "STOŻEK" Then Return "STOZEK"
        Return s
    End Function

    ''' <summary>
    ''' Produces a name like SLOT_INSERT_HOST|Part:1|D=5|HEAD=IMBUS. The occurrence name becomes
    ''' empty if reading it throws.
    ''' </summary>
    Private Function BuildSlotInsertSeedDebugName(sourceOcc As ComponentOccurrence,
                                              diameterMm As Double,
                                              slotHeadProfile As String) As String
        Dim occName As String = ""
        Try
            occName = If(sourceOcc Is Nothing, "", sourceOcc.Name)
        Catch
            occName = ""
        End Try

        Return "SLOT_INSERT_HOST|" & occName &
           "|D=" & diameterMm.ToString("0.###", CultureInfo.InvariantCulture) &
           "|HEAD=" & slotHeadProfile

    End Function

    ''' <summary>
    ''' Formats every measured value of a seed on one log line for the capture log. The axis part is
    ''' inside its own Try, so a failure reading the axis still returns the rest of the line.
    ''' </summary>
    Private Function BuildSlotInsertHostSeedDebugDump(seed As RoboSlotInsertHostSeed) As String

        If seed Is Nothing Then
            Return "[SLOT-INSERT] seed=None"
        End If

        Dim sb As New Text.StringBuilder
        sb.Append("[SLOT-INSERT] HOST SEED")
        sb.Append(" | debug=").Append(If(seed.DebugName, ""))
        sb.Append(" | source=").Append(DescribeFaceProxySurface(seed.SourceFace))
        sb.Append(" | seat=").Append(DescribeFaceProxySurface(seed.SeatFace))
        sb.Append(" | edgeCenter=").Append(FormatSlotInsertPoint(seed.EntryCenter))
        sb.Append(" | diaMm=").Append(seed.SourceDiameterMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.Append(" | head=").Append(If(seed.SlotHeadProfile, ""))
        sb.Append(" | cboreDepthMm=").Append(seed.SlotCounterboreDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.Append(" | sourceCarrierMm=").Append(seed.SourceCarrierThicknessMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.Append(" | targetCarrierMm=").Append(seed.TargetCarrierThicknessMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.Append(" | effectiveCarrierMm=").Append(seed.EffectiveCarrierThicknessMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.Append(" | addInsertMm=").Append(seed.SuggestedAdditionalInsertDistanceMm.ToString("0.###", CultureInfo.InvariantCulture))

        Try
            If seed.Axis IsNot Nothing AndAlso seed.Axis.IsValid() Then
                sb.Append(" | axisOrigin=").Append(FormatSlotInsertPoint(seed.Axis.Origin))
                sb.Append(" | axisDir=").Append(FormatSlotInsertVector(seed.Axis.Direction))
            End If
        Catch
        End Try

        Return sb.ToString()

    End Function

End Class
