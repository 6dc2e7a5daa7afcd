' After a hole feature is created while joins are being captured, this code registers the hole and
' works out its mount references. The mount references are a circular insert reference edge and a
' seat face, stored on the SessionHole and copied onto its counterbore or countersink record.
' TryResolveJoinMountRefs picks them by hole kind: countersinks use cone faces, counterbores use a
' cylindrical wall and then a planar seat, and everything else uses the parallel planar face
' nearest the axis origin. Each path falls back to the host target face.
' RefreshJoinMountRefsForSessionHoles redoes this for a list of holes, first finding a live target
' face and then opening a join execution context around each resolve, because the resolver returns
' False without one. On runtimes older than 2024, legacy repair helpers run when the standard
' choice looks incomplete.
Imports System
Imports Inventor
Imports System.IO

Imports System.Windows.Forms
Imports System.Linq
Imports System.Runtime.InteropServices.Marshal
Imports System.Collections.Generic


Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Does nothing unless capture mode and an execution context are both active. It then registers
    ''' the created feature as a clearance session hole, passing zeros and True for the numeric and
    ''' flag arguments, the fallback thread designation, the current join target face and a debug
    ''' name built from the hole type.
    ''' </summary>
    Private Sub RegisterJoinClearanceHolesFromObjectCollection(
    createdHoleFeature As HoleFeature,
    oCol As ObjectCollection,
    holeType As String,
    fallbackThreadDesignation As String)

        If Not IsJoinCaptureModeActive() Then Exit Sub
        If Not HasJoinExecutionContext() Then Exit Sub
        If createdHoleFeature Is Nothing Then Exit Sub

        Dim joinDebugName As String = BuildJoinClearanceDebugName(holeType)

        RegisterJoinSessionHolesFromCapturedFeature(
        createdHoleFeature,
        RoboJoinHoleKind.Clearance,
        0,
        0,
        0,
        True,
        fallbackThreadDesignation,
        "",
        JoinCurrentTargetFace,
        joinDebugName,
        RoboJoinHoleGeometryFlavor.DefaultGeometry
    )
    End Sub

    ''' <summary>
    ''' The hole type is trimmed and upper-cased invariantly, and Nothing is treated as empty. For
    ''' example, " imbus " becomes "IMBUS" and maps to the CBORE name, while "stożek" becomes
    ''' "STOŻEK" and maps to CSINK. The unaccented "STOZEK" spelling is also accepted, and any other
    ''' value, including empty, yields the PLAIN name.
    ''' </summary>
    Private Function BuildJoinClearanceDebugName(holeType As String) As String
        Dim ht As String = If(holeType, "").Trim().ToUpperInvariant()

        If ht = "IMBUS" Then
            Return "JOIN_CLEARANCE_CBORE"
        ElseIf ht = "STOŻEK" OrElse ht = "STOZEK" Then
            Return "JOIN_CLEARANCE_CSINK"
        Else
            Return "JOIN_CLEARANCE_PLAIN"
        End If
    End Function

    ''' <summary>
    ''' Returns a planar face of the host part that is parallel to fallbackFace, has a circular edge
    ''' near the axis origin, and lies closest to that origin. It returns fallbackFace unchanged
    ''' when an input is Nothing, when the host is not a part, when fallbackFace already qualifies,
    ''' or when no face qualifies.
    ''' </summary>
    Private Function ResolveLiveJoinTargetFaceNearAxis(
    hostOccurrence As ComponentOccurrence,
    fallbackFace As FaceProxy,
    axisOrigin As Inventor.Point
) As FaceProxy

        If hostOccurrence Is Nothing Then Return fallbackFace
        If fallbackFace Is Nothing Then Return fallbackFace
        If axisOrigin Is Nothing Then Return fallbackFace

        ' A planar fallback face with a circular edge within the same 0.02 tolerance near the axis
        ' is accepted immediately. Any exception from this check is ignored, and the full scan
        ' below runs instead.
        Try
            If fallbackFace.SurfaceType = SurfaceTypeEnum.kPlaneSurface AndAlso
           FindLargestCircularEdgeOnFaceNearAxis(fallbackFace, axisOrigin, 0.02) IsNot Nothing Then
                Return fallbackFace
            End If
        Catch
        End Try

        Dim partDef As Inventor.PartComponentDefinition =
        TryCast(hostOccurrence.Definition, Inventor.PartComponentDefinition)

        If partDef Is Nothing Then Return fallbackFace

        Dim bestFace As FaceProxy = Nothing
        Dim bestDist As Double = [Double].MaxValue

        ' Every planar face of every body is examined, not just faces of the hole feature, so the
        ' chosen face may come from elsewhere in the part.
        For Each sb As SurfaceBody In partDef.SurfaceBodies
            If sb Is Nothing Then Continue For

            For Each f As Face In sb.Faces
                If f Is Nothing Then Continue For
                If f.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For

                Dim fp As FaceProxy = Nothing
                Try
                    ' The definition-space face is mapped into this occurrence so that it can be
                    ' compared with the FaceProxy fallbackFace. A failed mapping just skips the
                    ' face.
                    hostOccurrence.CreateGeometryProxy(f, fp)
                Catch
                    fp = Nothing
                End Try

                If fp Is Nothing Then Continue For
                If Not AreFacesParallelWithMsg(fp, fallbackFace, 0.5, False) Then Continue For

                Dim joinEdge As EdgeProxy = FindLargestCircularEdgeOnFaceNearAxis(fp, axisOrigin, 0.02)
                If joinEdge Is Nothing Then Continue For

                Dim plane As Inventor.Plane = Nothing
                Try
                    plane = TryCast(fp.Geometry, Inventor.Plane)
                Catch
                    plane = Nothing
                End Try

                If plane Is Nothing Then Continue For

                Dim tg As Inventor.TransientGeometry = ThisApplication.TransientGeometry
                ' Plane.Normal is a UnitVector, so it is copied into a Vector so that DotProduct
                ' can be taken against the Vector from the plane's root point to the axis origin.
                Dim planeNormal As Inventor.Vector = tg.CreateVector(plane.Normal.X, plane.Normal.Y, plane.Normal.Z)
                Dim planeToAxis As Inventor.Vector = plane.RootPoint.VectorTo(axisOrigin)

                If planeNormal Is Nothing OrElse planeToAxis Is Nothing Then Continue For

                ' Because the normal has unit length, the absolute dot product is the
                ' perpendicular distance from the plane to the axis origin. For example, with root
                ' (0,0,1), normal (0,0,1) and origin (2,3,1.5), the distance is 0.5.
                Dim dist As Double = Math.Abs(planeNormal.DotProduct(planeToAxis))
                ' The comparison is strict, so among faces at equal distance the first one
                ' enumerated is kept.
                If dist < bestDist Then
                    bestDist = dist
                    bestFace = fp
                End If
            Next
        Next

        If bestFace IsNot Nothing Then Return bestFace
        Return fallbackFace
    End Function

    ''' <summary>
    ''' Resolves using the occurrence and target face already stored on the session hole. If either
    ''' of them is missing, the hole is left untouched.
    ''' </summary>
    Private Sub ApplyResolvedMountRefsToSessionHoleFromStoredContext(
    sessionHole As SessionHole,
    createdHoleFeature As HoleFeature,
    axisOrigin As Inventor.Point
)
        If sessionHole Is Nothing Then Exit Sub
        If createdHoleFeature Is Nothing Then Exit Sub
        If axisOrigin Is Nothing Then Exit Sub
        If sessionHole.SourceOccurrence Is Nothing Then Exit Sub
        If sessionHole.SourceTargetFace Is Nothing Then Exit Sub

        ApplyResolvedMountRefsToSessionHoleCore(
        sessionHole,
        createdHoleFeature,
        axisOrigin,
        sessionHole.SourceOccurrence,
        sessionHole.SourceTargetFace)
    End Sub

    ''' <summary>
    ''' Runs TryResolveJoinMountRefs and writes the results onto the session hole. When resolution
    ''' returns False, the hole keeps whatever references it already had.
    ''' </summary>
    Private Sub ApplyResolvedMountRefsToSessionHoleCore(
    sessionHole As SessionHole,
    createdHoleFeature As HoleFeature,
    axisOrigin As Inventor.Point,
    hostOccurrence As ComponentOccurrence,
    hostTargetFace As FaceProxy
)
        If sessionHole Is Nothing Then Exit Sub
        If createdHoleFeature Is Nothing Then Exit Sub
        If axisOrigin Is Nothing Then Exit Sub
        If hostOccurrence Is Nothing Then Exit Sub
        If hostTargetFace Is Nothing Then Exit Sub

        Dim insertRefEdge As EdgeProxy = Nothing
        Dim seatFace As FaceProxy = Nothing

        If Not TryResolveJoinMountRefs(
        sessionHole,
        createdHoleFeature,
        axisOrigin,
        hostOccurrence,
        hostTargetFace,
        insertRefEdge,
        seatFace) Then
            Exit Sub
        End If

        ' On success the insert edge is always overwritten. The seat fields below change only when
        ' a seat face came back.
        sessionHole.InsertRefEdge = insertRefEdge

        ' The same seat face is pushed onto the counterbore and countersink records so that they
        ' never disagree with the hole's own SeatFace.
        If seatFace IsNot Nothing Then
            sessionHole.SeatFace = seatFace

            If sessionHole.Counterbore IsNot Nothing Then
                sessionHole.Counterbore.SeatFace = seatFace
            End If

            If sessionHole.Countersink IsNot Nothing Then
                sessionHole.Countersink.SeatFace = seatFace
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-resolves mount references for each hole in the list. It skips entries that have no
    ''' created feature, no valid axis or no source occurrence. Each hole runs inside its own Try,
    ''' so a failure is logged and the loop moves on to the next hole.
    ''' </summary>
    Private Sub RefreshJoinMountRefsForSessionHoles(sessionHoles As List(Of SessionHole))
        If sessionHoles Is Nothing Then Exit Sub

        ' The runtime version check is done once per call and reused for every hole.
        Dim isPre2024Runtime As Boolean = RoboInventorVersion.IsOlderThan(ThisApplication, 2024)

        For Each sessionHole As SessionHole In sessionHoles
            If sessionHole Is Nothing Then Continue For
            If sessionHole.CreatedHoleFeature Is Nothing Then Continue For
            If sessionHole.Axis Is Nothing OrElse Not sessionHole.Axis.IsValid() Then Continue For
            If sessionHole.SourceOccurrence Is Nothing Then Continue For

            Try
                ' On pre-2024 runtimes, a hole whose existing references still pass the
                ' readability check is not re-resolved at all.
                If isPre2024Runtime AndAlso
                   IsSessionHoleMountRefsReadableForRefresh(sessionHole) Then

                    Continue For
                End If

                Dim liveTargetFace As FaceProxy = Nothing
                ' This flag decides whether the stored target face may be used, both as a hint for
                ' the seed lookup and as the final fallback.
                Dim canReadSourceTargetFace As Boolean = IsFaceProxyReadableBasic(sessionHole.SourceTargetFace)

                ' The stable-seed lookup runs only on pre-2024 runtimes that have a seed. The
                ' stored face is passed as a hint only when it is readable, and a failure is
                ' logged before falling through.
                If isPre2024Runtime AndAlso sessionHole.SourceTargetFaceSeed IsNot Nothing Then
                    Dim seedTarget As FaceProxy = Nothing

                    If canReadSourceTargetFace Then
                        seedTarget = sessionHole.SourceTargetFace
                    End If

                    Try
                        liveTargetFace = ResolveStablePlanarFaceSeedToLiveFace(
                          sessionHole.SourceTargetFaceSeed,
                          sessionHole.SourceOccurrence,
                          seedTarget
                        )
                    Catch ex As Exception
                        liveTargetFace = Nothing
                        JoinLog("[JOIN2020] Refresh stable target face failed | " & sessionHole.DebugName & " | " & ex.Message)
                    End Try
                End If

                ' The next attempt is a geometric search near the axis. On 2024 and newer runtimes
                ' a failure is rethrown to the outer Catch, which logs it and skips this hole. On
                ' older runtimes the failure is logged and the code continues to the stored-face
                ' fallback.
                If liveTargetFace Is Nothing AndAlso canReadSourceTargetFace Then
                    Try
                        liveTargetFace = ResolveLiveJoinTargetFaceNearAxis(
                        hostOccurrence:=sessionHole.SourceOccurrence,
                        fallbackFace:=sessionHole.SourceTargetFace,
                        axisOrigin:=sessionHole.Axis.Origin)
                    Catch ex As Exception
                        liveTargetFace = Nothing
                        If isPre2024Runtime Then
                            JoinLog("[JOIN2020] Refresh ResolveLiveJoinTargetFaceNearAxis failed | " & sessionHole.DebugName & " | " & ex.Message)
                        Else
                            Throw
                        End If
                    End Try
                End If

                ' If nothing else resolved and the stored face is readable, the stored face itself
                ' is used as the last resort.
                If liveTargetFace Is Nothing AndAlso canReadSourceTargetFace Then
                    liveTargetFace = sessionHole.SourceTargetFace
                End If

                If liveTargetFace Is Nothing Then
                    JoinLog("[JOIN2020] RefreshJoinMountRefsForSessionHoles SKIP: liveTargetFace unresolved | " & sessionHole.DebugName)
                    Continue For
                End If

                ' The stored face is replaced only when it was unreadable. Later calls that read
                ' SourceTargetFace, such as ApplyResolvedMountRefsToSessionHoleFromStoredContext,
                ' then get the live face. A readable stored face is kept even when a different
                ' live face was found.
                If Not canReadSourceTargetFace Then
                    sessionHole.SourceTargetFace = liveTargetFace
                End If

                ' TryResolveJoinMountRefs returns False without an execution context, and its
                ' legacy branches read the current connection kind and logical side. A temporary
                ' request is therefore built per hole, and the context is opened with this hole's
                ' logical side.
                Dim tempReq As RoboHoleOperationRequest =
                BuildTempJoinExecutionRequestForSessionHole(sessionHole)

                If tempReq Is Nothing Then
                    JoinLog("RefreshJoinMountRefsForSessionHoles | tempReq = Nothing | " & sessionHole.DebugName)
                    Continue For
                End If

                BeginJoinExecutionContext(tempReq, sessionHole.LogicalSide)
                Try
                    ApplyResolvedMountRefsToSessionHoleCore(
                    sessionHole,
                    sessionHole.CreatedHoleFeature,
                    sessionHole.Axis.Origin,
                    sessionHole.SourceOccurrence,
                    liveTargetFace)
                Finally
                    ' Ending the context in Finally means an exception in the core call cannot
                    ' leave a context open for the next hole.
                    EndJoinExecutionContext()
                End Try

            Catch ex As Exception
                JoinLog("RefreshJoinMountRefsForSessionHoles ERROR [" & sessionHole.DebugName & "]: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Fills insertRefEdge and seatFace for the hole kind and returns whether the result is usable.
    ''' The outputs are cleared first, so every early False return leaves both as Nothing. A later
    ''' False can still carry a partial result, such as a seat face without an edge.
    ''' </summary>
    Private Function TryResolveJoinMountRefs(
    sessionHole As SessionHole,
    createdHoleFeature As HoleFeature,
    axisOrigin As Inventor.Point,
    hostOccurrence As ComponentOccurrence,
    hostTargetFace As FaceProxy,
    ByRef insertRefEdge As EdgeProxy,
    ByRef seatFace As FaceProxy
) As Boolean
        insertRefEdge = Nothing
        seatFace = Nothing
        JoinLogSep("TryResolveJoinMountRefs START")
        ' The null-conditional is used because this logging runs before the null check on
        ' sessionHole.
        JoinLog("DebugName=" & sessionHole?.DebugName)
        JoinLog("AxisOrigin=" & JoinPoint3dText(axisOrigin))
        JoinLog("HostTargetFace=" & JoinFaceText(hostTargetFace))

        If sessionHole Is Nothing Then
            JoinLog("RETURN FALSE: sessionHole Is Nothing")
            Return False
        End If

        If createdHoleFeature Is Nothing Then
            JoinLog("RETURN FALSE: createdHoleFeature Is Nothing")
            Return False
        End If

        If axisOrigin Is Nothing Then
            JoinLog("RETURN FALSE: axisOrigin Is Nothing")
            Return False
        End If

        If hostOccurrence Is Nothing Then
            JoinLog("RETURN FALSE: hostOccurrence Is Nothing")
            Return False
        End If

        If hostTargetFace Is Nothing Then
            JoinLog("RETURN FALSE: hostTargetFace Is Nothing")
            Return False
        End If
        If Not HasJoinExecutionContext() Then
            JoinLog("RETURN FALSE: no join execution context")
            Return False
        End If

        Dim isPre2024Runtime As Boolean = RoboInventorVersion.IsOlderThan(ThisApplication, 2024)

        ' The feature's faces are proxied into the host occurrence so that they share the target
        ' face's context. The list is empty when the feature or occurrence gives none.
        Dim faces As List(Of FaceProxy) = GetHoleFeatureFaceProxies(createdHoleFeature, hostOccurrence)
        JoinLog("FeatureFaces.Count=" & If(faces Is Nothing, -1, faces.Count).ToString())

        ' The countersink branch is tested first, so a hole that flags both a countersink and a
        ' counterbore is treated as a countersink.
        Dim hasCountersink As Boolean = (sessionHole.Countersink IsNot Nothing AndAlso sessionHole.Countersink.HasCountersink)
        Dim hasCounterbore As Boolean = (sessionHole.Counterbore IsNot Nothing AndAlso sessionHole.Counterbore.HasCounterbore)
        JoinLog("HasCountersink=" & hasCountersink.ToString())
        JoinLog("HasCounterbore=" & hasCounterbore.ToString())
        ' The seat is the cone face with the largest near-axis circle, or the target face if there
        ' is none. The insert edge is tried from the preferred cone edge, then the largest round
        ' edge of the seat that is not on the target face, and then the largest near-axis circle
        ' on the target face.
        If hasCountersink Then
            seatFace = FindBestCountersinkSeatFace(faces, axisOrigin)
            If seatFace Is Nothing Then
                seatFace = hostTargetFace
            End If

            insertRefEdge = FindPreferredCountersinkInsertEdgeFromCone(seatFace, hostTargetFace)
            If insertRefEdge Is Nothing Then
                insertRefEdge = FindCircularEdgeOnFaceNotBelongingToTargetFace(seatFace, hostTargetFace)
            End If

            If insertRefEdge Is Nothing Then
                insertRefEdge = FindLargestCircularEdgeOnFaceNearAxis(hostTargetFace, axisOrigin, 0.02)
            End If

            ' The legacy countersink repair runs only on pre-2024 runtimes, and only when the
            ' readiness check rejects the current pair.
            If isPre2024Runtime AndAlso Not IsCountersinkMountRefsReady(insertRefEdge, seatFace) Then
                TryApplyCountersinkLegacyMountRefs(
                faces,
                sessionHole,
                hostTargetFace,
                insertRefEdge,
                seatFace)
            End If

            JoinLog("COUNTERSINK result | insert=" & If(insertRefEdge Is Nothing, "Nothing", JoinEdgeText(insertRefEdge)) &
                " | seat=" & JoinFaceText(seatFace))

            ' The success test differs by runtime. Older runtimes use the readiness check, while
            ' newer ones only require both references to exist.
            If isPre2024Runtime Then
                Return IsCountersinkMountRefsReady(insertRefEdge, seatFace)
            Else
                Return insertRefEdge IsNot Nothing AndAlso seatFace IsNot Nothing
            End If

        ElseIf hasCounterbore Then
            ' The insert edge is the largest round edge of the chosen cylindrical wall that does
            ' not lie on the target face. The seat is the planar face found from that edge.
            Dim wallFace As FaceProxy = FindBestCounterboreWallFace(faces, hostTargetFace, sessionHole, axisOrigin)

            If wallFace IsNot Nothing Then
                insertRefEdge = FindCircularEdgeOnFaceNotBelongingToTargetFace(wallFace, hostTargetFace)
                If insertRefEdge IsNot Nothing Then
                    seatFace = FindPlanarSeatFaceFromInsertEdge(insertRefEdge, hostTargetFace)
                End If
            End If

            ' The fallbacks run in order: the best annular counterbore seat, then the target face,
            ' then near-axis circles on the seat, and finally on the target face.
            If seatFace Is Nothing Then
                seatFace = FindBestCounterboreSeatFace(faces, hostTargetFace, axisOrigin)
            End If

            If seatFace Is Nothing Then
                seatFace = hostTargetFace
            End If

            If insertRefEdge Is Nothing Then
                insertRefEdge = FindLargestCircularEdgeOnFaceNearAxis(seatFace, axisOrigin, 0.02)
            End If

            If insertRefEdge Is Nothing Then
                insertRefEdge = FindLargestCircularEdgeOnFaceNearAxis(hostTargetFace, axisOrigin, 0.02)
            End If

            ' On pre-2024 runtimes, legacy repair is triggered by a missing reference, by a seat
            ' that fell back to the target face itself, or by an insert edge whose radius is not
            ' nominal within 0.01.
            If isPre2024Runtime AndAlso
                   (insertRefEdge Is Nothing OrElse seatFace Is Nothing OrElse
                    AreSameNativeFaceSafe(seatFace, hostTargetFace) OrElse
                    Not IsCounterboreInsertEdgeNominal(sessionHole, insertRefEdge, 0.01)) Then
                TryApplyCounterboreLegacyMountRefs(
                    faces,
                    sessionHole,
                    hostTargetFace,
                    insertRefEdge,
                    seatFace)
            End If

            JoinLog("COUNTERBORE result | insert=" & If(insertRefEdge Is Nothing, "Nothing", JoinEdgeText(insertRefEdge)) &
                " | seat=" & JoinFaceText(seatFace))

            Return insertRefEdge IsNot Nothing AndAlso seatFace IsNot Nothing

        Else
            ' Plain-hole legacy case for the PrzelotFit connection kind on SideA, on pre-2024
            ' runtimes only.
            If isPre2024Runtime AndAlso
               JoinCurrentConnectionKind = RoboJoinConnectionKind.PrzelotFit AndAlso
               JoinCurrentLogicalSide = RoboJoinLogicalSide.SideA AndAlso
               Not hasCountersink AndAlso
               Not hasCounterbore Then

                Dim refPoint As Inventor.Point = GetProjectionPrzelotSideBReferencePointLegacy()
                If refPoint IsNot Nothing Then
                    Dim pickedEdge As EdgeProxy = Nothing
                    Dim pickedFace As FaceProxy = Nothing
                    Dim pickedCenter As Inventor.Point = Nothing

                    ' The created-hole edge farthest from the reference point becomes the insert
                    ' edge. Its face is used as the seat, or the target face when there is no such
                    ' face.
                    If TryFindCreatedHoleEdgeFarthestFromReferenceLegacy(
                        sessionHole,
                        hostOccurrence,
                        refPoint,
                        pickedEdge,
                        pickedFace,
                        pickedCenter) Then

                        insertRefEdge = pickedEdge
                        seatFace = If(pickedFace IsNot Nothing, pickedFace, hostTargetFace)

                        ' When a center was found, the hole's axis is rebuilt through that center
                        ' with the same direction. It is assigned only if valid, so later users of
                        ' sessionHole.Axis see the moved origin.
                        If pickedCenter IsNot Nothing AndAlso
                               sessionHole.Axis IsNot Nothing AndAlso
                               sessionHole.Axis.Direction IsNot Nothing Then

                            Dim repairedAxis As RoboJoinAxisLine =
                                CreateJoinAxisLine(pickedCenter, sessionHole.Axis.Direction)

                            If repairedAxis IsNot Nothing AndAlso repairedAxis.IsValid() Then
                                sessionHole.Axis = repairedAxis
                            End If
                        End If

                        JoinLog("[JOIN2020] PRZELOTFIT plain mount refs selected from opposite side | " &
                                "ref=" & JoinPoint3dText(refPoint) &
                                " | insert=" & JoinEdgeText(insertRefEdge) &
                                " | seat=" & JoinFaceText(seatFace) &
                                " | center=" & If(pickedCenter Is Nothing, "<none>", JoinPoint3dText(pickedCenter)))

                        Return insertRefEdge IsNot Nothing AndAlso seatFace IsNot Nothing
                    End If
                End If

                ' Reached when there is no reference point or the search fails. Execution falls
                ' through to the standard plain selection below.
                JoinLog("[JOIN2020] PRZELOTFIT plain opposite-side selection MISS -> standard plain path")
            End If

            ' Plain-hole legacy case for the PodSrube connection kind on SideA on pre-2024
            ' runtimes. It uses the created-hole edge lying on the target plane.
            If isPre2024Runtime AndAlso
                    JoinCurrentConnectionKind = RoboJoinConnectionKind.PodSrube AndAlso
                    JoinCurrentLogicalSide = RoboJoinLogicalSide.SideA AndAlso
                    Not hasCountersink AndAlso
                    Not hasCounterbore Then

                Dim repairedInsertEdge As EdgeProxy = Nothing
                Dim repairedSeatFace As FaceProxy = Nothing
                Dim repairedCenter As Inventor.Point = Nothing

                If TryFindCreatedHoleEdgeOnTargetPlaneLegacy(
                        sessionHole,
                        hostOccurrence,
                        hostTargetFace,
                        repairedInsertEdge,
                        repairedSeatFace,
                        repairedCenter) Then

                    insertRefEdge = repairedInsertEdge
                    seatFace = If(repairedSeatFace IsNot Nothing,
                              repairedSeatFace,
                              hostTargetFace)

                    JoinLog("[JOIN2020] PODSRUBE/BRAK plain mount refs repaired to selected target face | " &
                        "insert=" & JoinEdgeText(insertRefEdge) &
                        " | seat=" & JoinFaceText(seatFace) &
                        " | center=" & If(repairedCenter Is Nothing,
                                          "<none>",
                                          JoinPoint3dText(repairedCenter)))

                    Return insertRefEdge IsNot Nothing AndAlso seatFace IsNot Nothing
                End If

                JoinLog("[JOIN2020] PODSRUBE/BRAK plain repair MISS -> standard plain path")
            End If

            ' Standard plain path. The seat is the parallel planar feature face with a near-axis
            ' circle that lies closest to the axis origin, or the target face if none qualifies.
            ' The insert edge is the largest near-axis circle on the seat, then on the target
            ' face.
            seatFace = FindBestPlainSeatFace(faces, hostTargetFace, axisOrigin)

            If seatFace Is Nothing Then
                seatFace = hostTargetFace
            End If

            insertRefEdge = FindLargestCircularEdgeOnFaceNearAxis(seatFace, axisOrigin, 0.02)

            If insertRefEdge Is Nothing AndAlso seatFace IsNot Nothing AndAlso hostTargetFace IsNot Nothing Then
                insertRefEdge = FindLargestCircularEdgeOnFaceNearAxis(hostTargetFace, axisOrigin, 0.02)
            End If

            ' The legacy plain/tapped repair runs on pre-2024 runtimes only when no insert edge
            ' was found.
            If isPre2024Runtime AndAlso insertRefEdge Is Nothing Then
                TryApplyPlainTappedLegacyMountRefs(
                    faces,
                    sessionHole,
                    hostTargetFace,
                    insertRefEdge,
                    seatFace)
            End If

            JoinLog("PLAIN/TAPPED result | insert=" & If(insertRefEdge Is Nothing, "Nothing", JoinEdgeText(insertRefEdge)) &
                    " | seat=" & JoinFaceText(seatFace))

            Return insertRefEdge IsNot Nothing AndAlso seatFace IsNot Nothing
        End If
    End Function

    ''' <summary>
    ''' Both full circles and circular arcs count as round, so a circle split into arcs still
    ''' qualifies.
    ''' </summary>
    Private Function IsRoundCurveType(curveType As Inventor.CurveTypeEnum) As Boolean
        Return curveType = Inventor.CurveTypeEnum.kCircleCurve OrElse
               curveType = Inventor.CurveTypeEnum.kCircularArcCurve
    End Function

    ''' <summary>
    ''' Builds the list of the feature's faces as proxies in the given occurrence, deduplicated by
    ''' AddFaceProxyUnique. A face that fails to proxy is skipped. An exception while enumerating
    ''' stops the loop, but the faces gathered so far are still returned.
    ''' </summary>
    Private Function GetHoleFeatureFaceProxies(
        holeFeature As Inventor.HoleFeature,
        occ As Inventor.ComponentOccurrence
    ) As List(Of Inventor.FaceProxy)

        Dim result As New List(Of Inventor.FaceProxy)

        If holeFeature Is Nothing Then Return result
        If occ Is Nothing Then Return result

        Try
            For Each f As Inventor.Face In holeFeature.Faces
                If f Is Nothing Then Continue For

                Dim fp As Inventor.FaceProxy = Nothing
                Try
                    occ.CreateGeometryProxy(f, fp)
                Catch
                    fp = Nothing
                End Try

                If fp IsNot Nothing Then
                    AddFaceProxyUnique(result, fp)
                End If
            Next
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only cone faces are considered. Each is scored by the radius of its largest circular edge
    ''' near the axis, and the highest score wins. For example, cones with edge radii 0.45 and 0.3
    ''' yield the 0.45 face. Because the score starts at -1, a face whose radius reads as 0 can
    ''' still be chosen.
    ''' </summary>
    Private Function FindBestCountersinkSeatFace(
        faces As List(Of Inventor.FaceProxy),
        axisOrigin As Inventor.Point
    ) As Inventor.FaceProxy

        If faces Is Nothing OrElse faces.Count = 0 Then Return Nothing
        If axisOrigin Is Nothing Then Return Nothing

        Dim bestFace As Inventor.FaceProxy = Nothing
        Dim bestRadius As Double = -1

        For Each fp As Inventor.FaceProxy In faces
            If fp Is Nothing Then Continue For
            If fp.SurfaceType <> Inventor.SurfaceTypeEnum.kConeSurface Then Continue For

            Dim coneEdge As Inventor.EdgeProxy = FindLargestCircularEdgeOnFaceNearAxis(fp, axisOrigin, 0.02)
            If coneEdge Is Nothing Then Continue For

            Dim r As Double = GetCircularEdgeRadiusSafe(coneEdge)
            If r > bestRadius Then
                bestRadius = r
                bestFace = fp
            End If
        Next

        Return bestFace
    End Function

    ''' <summary>
    ''' The candidates are planar faces other than the target itself that are parallel to it and
    ''' have at least two near-axis circular edges, as an annular face has. The face whose outer
    ''' circle is largest is returned.
    ''' </summary>
    Private Function FindBestCounterboreSeatFace(
        faces As List(Of Inventor.FaceProxy),
        targetFace As Inventor.FaceProxy,
        axisOrigin As Inventor.Point
    ) As Inventor.FaceProxy

        If faces Is Nothing OrElse faces.Count = 0 Then Return Nothing
        If targetFace Is Nothing Then Return Nothing
        If axisOrigin Is Nothing Then Return Nothing

        Dim bestFace As Inventor.FaceProxy = Nothing
        Dim bestRadius As Double = -1

        For Each fp As Inventor.FaceProxy In faces
            If fp Is Nothing Then Continue For
            If fp.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Continue For
            If AreSameNativeFace(fp, targetFace) Then Continue For
            If Not AreFacesParallelWithMsg(fp, targetFace, 0.5, False) Then Continue For

            Dim circles As List(Of Inventor.EdgeProxy) =
            GetCircularEdgesOnFaceNearAxis(fp, axisOrigin, 0.02)
            If circles Is Nothing OrElse circles.Count < 2 Then Continue For

            Dim outer As Inventor.EdgeProxy = FindLargestCircularEdgeFromList(circles)
            If outer Is Nothing Then Continue For

            Dim r As Double = GetCircularEdgeRadiusSafe(outer)
            If r > bestRadius Then
                bestRadius = r
                bestFace = fp
            End If
        Next

        Return bestFace
    End Function

    ''' <summary>
    ''' Unlike the counterbore seat, the target face itself may be chosen here. A single near-axis
    ''' circle is enough, and ties on distance keep the first face found.
    ''' </summary>
    Private Function FindBestPlainSeatFace(
        faces As List(Of Inventor.FaceProxy),
        targetFace As Inventor.FaceProxy,
        axisOrigin As Inventor.Point
    ) As Inventor.FaceProxy

        If faces Is Nothing OrElse faces.Count = 0 Then Return Nothing
        If targetFace Is Nothing Then Return Nothing
        If axisOrigin Is Nothing Then Return Nothing

        Dim bestFace As Inventor.FaceProxy = Nothing
        Dim bestDist As Double = [Double].MaxValue

        For Each fp As Inventor.FaceProxy In faces
            If fp Is Nothing Then Continue For
            If fp.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Continue For
            If Not AreFacesParallelWithMsg(fp, targetFace, 0.5, False) Then Continue For

            Dim circles As List(Of Inventor.EdgeProxy) =
            GetCircularEdgesOnFaceNearAxis(fp, axisOrigin, 0.02)
            If circles Is Nothing OrElse circles.Count = 0 Then Continue For

            Dim plane As Inventor.Plane = Nothing
            Try
                plane = TryCast(fp.Geometry, Inventor.Plane)
            Catch
                plane = Nothing
            End Try
            If plane Is Nothing Then Continue For

            Dim tg As Inventor.TransientGeometry = ThisApplication.TransientGeometry
            Dim planeNormal As Inventor.Vector = tg.CreateVector(plane.Normal.X, plane.Normal.Y, plane.Normal.Z)
            Dim planeToAxis As Inventor.Vector = plane.RootPoint.VectorTo(axisOrigin)
            If planeNormal Is Nothing OrElse planeToAxis Is Nothing Then Continue For

            Dim dist As Double = Math.Abs(planeNormal.DotProduct(planeToAxis))
            If dist < bestDist Then
                bestDist = dist
                bestFace = fp
            End If
        Next

        Return bestFace
    End Function

    ''' <summary>
    ''' Looks only at cylindrical faces. Each is scored by the distance from the axis origin point
    ''' to the center of its largest round edge off the target face; this is a point-to-point
    ''' distance, not a distance to the axis line. Distances within 1e-6 of each other are tied, and
    ''' ties are broken by how far the edge radius is from the counterbore radius.
    ''' </summary>
    Private Function FindBestCounterboreWallFace(
        faces As List(Of Inventor.FaceProxy),
        targetFace As Inventor.FaceProxy,
        sessionHole As SessionHole,
        axisOrigin As Inventor.Point
    ) As Inventor.FaceProxy

        If faces Is Nothing OrElse faces.Count = 0 Then Return Nothing
        If targetFace Is Nothing Then Return Nothing
        If axisOrigin Is Nothing Then Return Nothing

        Dim cbRadiusHintMm As Double = 0
        Try
            If sessionHole IsNot Nothing AndAlso
               sessionHole.Counterbore IsNot Nothing AndAlso
               sessionHole.Counterbore.HasCounterbore AndAlso
               sessionHole.Counterbore.CounterboreDiameterMm > 0 Then
                ' The diameter in millimetres is halved and divided by 10, giving a radius in the
                ' centimetre units the Inventor API uses. For example, 11 mm becomes 0.55.
                cbRadiusHintMm = sessionHole.Counterbore.CounterboreDiameterMm / 2.0 / 10.0
            End If
        Catch
            cbRadiusHintMm = 0
        End Try

        Dim bestFace As Inventor.FaceProxy = Nothing
        Dim bestDistToAxis As Double = [Double].MaxValue
        Dim bestDiameterMismatch As Double = [Double].MaxValue

        For Each fp As Inventor.FaceProxy In faces
            If fp Is Nothing Then Continue For
            If fp.SurfaceType <> Inventor.SurfaceTypeEnum.kCylinderSurface Then Continue For

            Dim circleEdge As Inventor.EdgeProxy = FindCircularEdgeOnFaceNotBelongingToTargetFace(fp, targetFace)
            If circleEdge Is Nothing Then Continue For

            Dim center As Inventor.Point = Nothing
            Dim radius As Double = 0
            If Not TryGetCircularEdgeCenterAndRadius(circleEdge, center, radius) Then Continue For
            If center Is Nothing Then Continue For

            Dim v As Inventor.Vector = axisOrigin.VectorTo(center)
            If v Is Nothing Then Continue For

            Dim distToAxis As Double = v.Length

            Dim diameterMismatch As Double = 0
            ' Without a usable counterbore diameter the mismatch stays 0 for every face. Ties then
            ' keep the first face found.
            If cbRadiusHintMm > 0 Then
                diameterMismatch = Math.Abs(radius - cbRadiusHintMm)
            End If

            Dim isBetter As Boolean = False

            ' For example, two walls at equal distance with radii 0.55 and 0.3 against a 0.55 hint
            ' have mismatches of 0 and 0.25, so the first wall wins.
            If distToAxis < bestDistToAxis - 0.000001 Then
                isBetter = True
            ElseIf Math.Abs(distToAxis - bestDistToAxis) <= 0.000001 Then
                If diameterMismatch < bestDiameterMismatch Then
                    isBetter = True
                End If
            End If

            If isBetter Then
                bestDistToAxis = distToAxis
                bestDiameterMismatch = diameterMismatch
                bestFace = fp
            End If
        Next

        Return bestFace
    End Function

    ''' <summary>
    ''' Returns the largest-radius round edge of faceProxy that is not on targetFace. When
    ''' targetFace is Nothing, no edge is excluded. It returns Nothing when the face has no
    ''' containing occurrence or no qualifying edge.
    ''' </summary>
    Private Function FindCircularEdgeOnFaceNotBelongingToTargetFace(
    faceProxy As Inventor.FaceProxy,
    targetFace As Inventor.FaceProxy
) As Inventor.EdgeProxy

        If faceProxy Is Nothing Then Return Nothing

        Dim occ As Inventor.ComponentOccurrence = Nothing
        Try
            occ = faceProxy.ContainingOccurrence
        Catch
            occ = Nothing
        End Try
        If occ Is Nothing Then Return Nothing

        Dim bestEdge As Inventor.EdgeProxy = Nothing
        Dim bestRadius As Double = -1

        For Each edge As Inventor.Edge In faceProxy.Edges

            If edge Is Nothing Then Continue For
            If Not IsRoundCurveType(edge.GeometryType) Then Continue For

            ' Each edge is converted with the face's own occurrence, so the membership test
            ' against targetFace and the radius reading both work on proxies from that occurrence.
            Dim ep As Inventor.EdgeProxy = ToEdgeProxySafe(edge, occ)
            If ep Is Nothing Then Continue For

            If targetFace IsNot Nothing AndAlso EdgeBelongsToFace(ep, targetFace) Then Continue For

            Dim r As Double = GetCircularEdgeRadiusSafe(ep)
            If r > bestRadius Then
                bestRadius = r
                bestEdge = ep
            End If
        Next

        Return bestEdge
    End Function

End Class
