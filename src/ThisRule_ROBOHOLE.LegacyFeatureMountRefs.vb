' Finds mounting references for holes: an insert edge and a seat face, for countersink,
' counterbore and plain or tapped holes. It does this by scanning circular edges whose centres lie
' on the hole axis, and by rebuilding planar faces from stored geometric seeds. Each TryApply
' wrapper calls its resolver and logs OK or MISS. It writes its ByRef outputs only on success, so
' a miss leaves the caller's current references in place. Planar seeds store a face's unit normal,
' a point, the plane offset and internal names, so a matching live face can be found later in the
' occurrence's part definition. The readability helpers read proxy properties inside Try blocks,
' so a proxy that cannot be read is reported as False instead of raising an exception. Lengths are
' in centimetres, and counterbore diameters arrive in millimetres.
Imports Inventor
Imports System.Globalization


Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Walks the cone faces for circular edges whose centre is within axisTolCm of the axis. Edges
    ''' lying on targetFace are skipped. An edge scores 2 when it also borders a cylinder face other
    ''' than the cone, and 1 otherwise. Ties on score go to the smaller radius, then to the smaller
    ''' axis distance. Returns True, with both outputs set, only when some edge qualified.
    ''' </summary>
    Private Function TryResolveCountersinkRefsFromFeatureConesLegacy(
    featureFaces As List(Of Inventor.FaceProxy),
    axis As RoboJoinAxisLine,
    targetFace As Inventor.FaceProxy,
    ByRef resolvedSeatFace As Inventor.FaceProxy,
    ByRef resolvedInsertEdge As Inventor.EdgeProxy,
    Optional axisTolCm As Double = 0.02) As Boolean

        ' The outputs are cleared first, so every False return leaves both as Nothing.
        resolvedSeatFace = Nothing
        resolvedInsertEdge = Nothing

        If featureFaces Is Nothing OrElse featureFaces.Count = 0 Then Return False
        If axis Is Nothing OrElse Not axis.IsValid() Then Return False

        Dim bestSeatFace As Inventor.FaceProxy = Nothing
        Dim bestInsertEdge As Inventor.EdgeProxy = Nothing
        Dim bestScore As Integer = -1
        Dim bestRadiusCm As Double = Double.MaxValue
        Dim bestAxisDistCm As Double = Double.MaxValue

        For Each fp1 As Inventor.FaceProxy In featureFaces

            If Not IsConeFaceProxySafe(fp1) Then Continue For

            ' The containing occurrence is needed to turn the face's edges into edge proxies in
            ' assembly space, so faces without one are skipped.
            Dim occ1 As Inventor.ComponentOccurrence = Nothing
            Try
                occ1 = fp1.ContainingOccurrence
            Catch
                occ1 = Nothing
            End Try
            If occ1 Is Nothing Then Continue For

            ' One Try wraps the whole edge loop: an exception drops the remaining edges of this
            ' face but keeps the best candidate found so far.
            Try
                For Each ed As Inventor.Edge In fp1.Edges
                    If ed Is Nothing Then GoTo ContinueEdge
                    If Not IsRoundCurveType(ed.GeometryType) Then GoTo ContinueEdge

                    Dim edp As Inventor.EdgeProxy = ToEdgeProxySafe(ed, occ1)
                    If edp Is Nothing Then GoTo ContinueEdge

                    Dim c1 As Inventor.Point = Nothing
                    Dim r1 As Double = 0.0
                    If Not TryGetCircularEdgeCenterAndRadius(edp, c1, r1) Then GoTo ContinueEdge
                    If c1 Is Nothing OrElse r1 <= 0.0 Then GoTo ContinueEdge

                    Dim axisDistCm As Double = DistancePointToAxisCm(c1, axis)
                    ' The default tolerance of 0.02 cm (0.2 mm) allows for small numeric drift
                    ' between the edge centre and the axis line.
                    If axisDistCm > axisTolCm Then GoTo ContinueEdge

                    ' Membership in the target face is computed here but acted on only after the
                    ' adjacency scan.
                    Dim sameTargetFace As Boolean = False
                    Try
                        sameTargetFace = (targetFace IsNot Nothing AndAlso EdgeBelongsToFace(edp, targetFace))
                    Catch
                        sameTargetFace = False
                    End Try

                    Dim isDeepConeGeometry As Boolean = False
                    Dim adjFaces As List(Of Inventor.FaceProxy) = GetFaceProxiesFromEdge(edp)
                    If adjFaces IsNot Nothing Then
                        For Each fp2 As Inventor.FaceProxy In adjFaces
                            If fp2 Is Nothing Then Continue For
                            ' Both faces meeting at the edge come back, so the cone itself is
                            ' excluded to leave only its neighbour.
                            If AreSameNativeFaceSafe(fp2, fp1) Then Continue For
                            Try
                                If fp2.SurfaceType = Inventor.SurfaceTypeEnum.kCylinderSurface Then
                                    isDeepConeGeometry = True
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next
                    End If

                    If sameTargetFace Then GoTo ContinueEdge

                    ' Example: edge A with radius 0.4 cm borders a cylinder, so it scores 2. Edge
                    ' B with radius 0.3 cm does not, so it scores 1. A wins despite its larger
                    ' radius, because score is compared before radius.
                    Dim score As Integer = If(isDeepConeGeometry, 2, 1)
                    Dim better As Boolean = False

                    If score > bestScore Then
                        better = True
                    ElseIf score = bestScore Then
                        ' Radii within 1e-7 cm count as equal. With best 0.35 cm, a candidate of
                        ' 0.30 cm wins outright, while a candidate of 0.35 cm wins only if its
                        ' centre is nearer the axis.
                        If r1 < bestRadiusCm - 0.0000001 Then
                            better = True
                        ElseIf Math.Abs(r1 - bestRadiusCm) <= 0.0000001 AndAlso axisDistCm < bestAxisDistCm Then
                            better = True
                        End If
                    End If

                    If better Then
                        bestScore = score
                        bestRadiusCm = r1
                        bestAxisDistCm = axisDistCm
                        bestSeatFace = fp1
                        bestInsertEdge = edp
                    End If

' Every GoTo ContinueEdge lands here, skipping the remaining checks for the current edge.
ContinueEdge:
                Next
            Catch
            End Try
        Next

        If bestSeatFace Is Nothing OrElse bestInsertEdge Is Nothing Then Return False

        resolvedSeatFace = bestSeatFace
        resolvedInsertEdge = bestInsertEdge
        Return True
    End Function


    ''' <summary>
    ''' Countersink refs count as ready only when both proxies can be read and the seat is still a
    ''' cone surface.
    ''' </summary>
    Private Function IsCountersinkMountRefsReady(insertRefEdge As EdgeProxy, seatFace As FaceProxy) As Boolean
        If Not IsEdgeProxyReadableBasic(insertRefEdge) Then Return False
        If Not IsFaceProxyReadableBasic(seatFace) Then Return False
        If Not IsConeFaceProxySafe(seatFace) Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Used before a refresh: every hole needs a readable edge and face, and a countersink hole
    ''' additionally needs a cone seat.
    ''' </summary>
    Private Function IsSessionHoleMountRefsReadableForRefresh(sh As SessionHole) As Boolean
        If sh Is Nothing Then Return False
        If Not IsEdgeProxyReadableBasic(sh.InsertRefEdge) Then Return False
        If Not IsFaceProxyReadableBasic(sh.SeatFace) Then Return False

        If sh.Countersink IsNot Nothing AndAlso sh.Countersink.HasCountersink Then
            Return IsConeFaceProxySafe(sh.SeatFace)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reading GeometryType and Geometry is the probe: a proxy that cannot be read throws and
    ''' yields False. Only a non-null Geometry makes it readable.
    ''' </summary>
    Private Function IsEdgeProxyReadableBasic(ep As Inventor.EdgeProxy) As Boolean
        If ep Is Nothing Then Return False

        Try
            Dim dummyType = ep.GeometryType
            Dim dummyGeom = ep.Geometry
            Return (dummyGeom IsNot Nothing)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any exception while reading the surface type is treated as not a cone.
    ''' </summary>
    Private Function IsConeFaceProxySafe(fp As Inventor.FaceProxy) As Boolean
        If fp Is Nothing Then Return False

        Try
            Return (fp.SurfaceType = Inventor.SurfaceTypeEnum.kConeSurface)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' sessionHole must not be Nothing, because its Axis is read before any check. On a miss,
    ''' insertRefEdge and seatFace keep the values the caller passed in.
    ''' </summary>
    Private Function TryApplyCountersinkLegacyMountRefs(
    featureFaces As List(Of Inventor.FaceProxy),
    sessionHole As SessionHole,
    hostTargetFace As Inventor.FaceProxy,
    ByRef insertRefEdge As Inventor.EdgeProxy,
    ByRef seatFace As Inventor.FaceProxy) As Boolean

        Dim legacySeatFace As Inventor.FaceProxy = Nothing
        Dim legacyInsertEdge As Inventor.EdgeProxy = Nothing

        If TryResolveCountersinkRefsFromFeatureConesLegacy(
        featureFaces,
        sessionHole.Axis,
        hostTargetFace,
        legacySeatFace,
        legacyInsertEdge,
        0.02) Then

            seatFace = legacySeatFace
            insertRefEdge = legacyInsertEdge

            JoinLog("[JOIN2020] COUNTERSINK legacy OK | insert=" & JoinEdgeText(insertRefEdge) & " | seat=" & JoinFaceText(seatFace))
            Return True
        End If

        JoinLog("[JOIN2020] COUNTERSINK legacy MISS")
        Return False
    End Function

    Private Function TryApplyCounterboreLegacyMountRefs(
    featureFaces As List(Of Inventor.FaceProxy),
    sessionHole As SessionHole,
    hostTargetFace As Inventor.FaceProxy,
    ByRef insertRefEdge As Inventor.EdgeProxy,
    ByRef seatFace As Inventor.FaceProxy) As Boolean

        Dim legacySeatFace As Inventor.FaceProxy = Nothing
        Dim legacyInsertEdge As Inventor.EdgeProxy = Nothing

        ' The whole session hole is passed, because the counterbore resolver also needs the
        ' nominal counterbore diameter.
        If TryResolveCounterboreRefsFromFeatureCylindersLegacy(
        featureFaces,
        sessionHole,
        hostTargetFace,
        legacySeatFace,
        legacyInsertEdge,
        0.02) Then

            seatFace = legacySeatFace
            insertRefEdge = legacyInsertEdge

            JoinLog("[JOIN2020] COUNTERBORE legacy OK | insert=" & JoinEdgeText(insertRefEdge) & " | seat=" & JoinFaceText(seatFace))
            Return True
        End If

        JoinLog("[JOIN2020] COUNTERBORE legacy MISS")
        Return False
    End Function


    Private Function TryApplyPlainTappedLegacyMountRefs(
    featureFaces As List(Of Inventor.FaceProxy),
    sessionHole As SessionHole,
    hostTargetFace As Inventor.FaceProxy,
    ByRef insertRefEdge As Inventor.EdgeProxy,
    ByRef seatFace As Inventor.FaceProxy) As Boolean

        Dim legacySeatFace As Inventor.FaceProxy = Nothing
        Dim legacyInsertEdge As Inventor.EdgeProxy = Nothing
        ' This flag is True only for side-B through holes; the plain or tapped resolver receives
        ' it as its preference flag.
        Dim strongPreferTargetEnd As Boolean = (sessionHole.LogicalSide = RoboJoinLogicalSide.SideB AndAlso sessionHole.IsThrough)

        If TryResolvePlainTappedEdgeFromFeatureCylindersLegacy(
        featureFaces,
        sessionHole.Axis,
        strongPreferTargetEnd,
        legacySeatFace,
        legacyInsertEdge,
        0.02) Then

            insertRefEdge = legacyInsertEdge

            ' The resolver may give no seat. In that case any seat the caller already holds is
            ' kept, and only an empty one falls back to the host target face.
            If legacySeatFace IsNot Nothing Then
                seatFace = legacySeatFace
            ElseIf seatFace Is Nothing Then
                seatFace = hostTargetFace
            End If

            JoinLog("[JOIN2020] PLAIN/TAPPED legacy OK | preferTargetEnd=" & strongPreferTargetEnd.ToString() _
            & " | insert=" & JoinEdgeText(insertRefEdge) & " | seat=" & JoinFaceText(seatFace))
            Return True
        End If

        JoinLog("[JOIN2020] PLAIN/TAPPED legacy MISS")
        Return False
    End Function


    ''' <summary>
    ''' Walks the cylinder faces for circular edges centred on the axis. The planar face meeting the
    ''' cylinder at that edge becomes the seat candidate, unless it is the target face. Candidates
    ''' are ranked by how close the edge radius is to the nominal counterbore radius, then by axis
    ''' distance.
    ''' </summary>
    Private Function TryResolveCounterboreRefsFromFeatureCylindersLegacy(
    featureFaces As List(Of Inventor.FaceProxy),
    sessionHole As SessionHole,
    targetFace As Inventor.FaceProxy,
    ByRef resolvedSeatFace As Inventor.FaceProxy,
    ByRef resolvedInsertEdge As Inventor.EdgeProxy,
    Optional axisTolCm As Double = 0.02) As Boolean

        resolvedSeatFace = Nothing
        resolvedInsertEdge = Nothing

        If featureFaces Is Nothing OrElse featureFaces.Count = 0 Then Return False
        If sessionHole Is Nothing OrElse sessionHole.Axis Is Nothing OrElse Not sessionHole.Axis.IsValid() Then Return False

        ' The diameter in mm divided by 20 gives the radius in cm: 11 mm becomes 0.55 cm. When no
        ' diameter is known, this stays 0.
        Dim expectedCounterboreRadiusCm As Double = 0.0
        Try
            If sessionHole.Counterbore IsNot Nothing AndAlso sessionHole.Counterbore.HasCounterbore AndAlso sessionHole.Counterbore.CounterboreDiameterMm > 0.0 Then
                expectedCounterboreRadiusCm = sessionHole.Counterbore.CounterboreDiameterMm / 20.0
            End If
        Catch
            expectedCounterboreRadiusCm = 0.0
        End Try

        Dim bestSeatFace As Inventor.FaceProxy = Nothing
        Dim bestInsertEdge As Inventor.EdgeProxy = Nothing
        Dim bestRadiusDeltaCm As Double = Double.MaxValue
        Dim bestAxisDistCm As Double = Double.MaxValue

        For Each fp1 As Inventor.FaceProxy In featureFaces
            If fp1 Is Nothing Then Continue For

            Try
                If fp1.SurfaceType <> Inventor.SurfaceTypeEnum.kCylinderSurface Then Continue For
            Catch
                Continue For
            End Try

            Dim occ1 As Inventor.ComponentOccurrence = Nothing
            Try
                occ1 = fp1.ContainingOccurrence
            Catch
                occ1 = Nothing
            End Try
            If occ1 Is Nothing Then Continue For

            Try
                For Each ed As Inventor.Edge In fp1.Edges
                    If ed Is Nothing Then GoTo ContinueEdge
                    If Not IsRoundCurveType(ed.GeometryType) Then GoTo ContinueEdge

                    Dim edp As Inventor.EdgeProxy = ToEdgeProxySafe(ed, occ1)
                    If edp Is Nothing Then GoTo ContinueEdge

                    Dim c1 As Inventor.Point = Nothing
                    Dim r1 As Double = 0.0
                    If Not TryGetCircularEdgeCenterAndRadius(edp, c1, r1) Then GoTo ContinueEdge
                    If c1 Is Nothing OrElse r1 <= 0.0 Then GoTo ContinueEdge

                    Dim axisDistCm As Double = DistancePointToAxisCm(c1, sessionHole.Axis)
                    If axisDistCm > axisTolCm Then GoTo ContinueEdge

                    Dim adjPlane As Inventor.FaceProxy = GetAdjacentPlanarFaceFromEdgeExcludingFace(edp, fp1)
                    If adjPlane Is Nothing Then GoTo ContinueEdge
                    ' Edges whose adjacent plane is the target face are rejected, so that face is
                    ' never chosen as the seat.
                    If targetFace IsNot Nothing AndAlso AreSameNativeFaceSafe(adjPlane, targetFace) Then GoTo ContinueEdge

                    Dim radiusDeltaCm As Double = 0.0
                    ' Without a nominal radius every delta is 0. Selection then depends only on
                    ' axis distance, and on exact ties the first edge found wins.
                    If expectedCounterboreRadiusCm > 0.0 Then
                        radiusDeltaCm = Math.Abs(r1 - expectedCounterboreRadiusCm)
                    Else
                        radiusDeltaCm = 0.0
                    End If

                    Dim better As Boolean = False
                    ' Example: nominal 0.55 cm, with edges of radius 0.55 and 0.30 cm. The deltas
                    ' are 0 and 0.25, so the 0.55 edge is taken.
                    If radiusDeltaCm < bestRadiusDeltaCm - 0.0000001 Then
                        better = True
                    ElseIf Math.Abs(radiusDeltaCm - bestRadiusDeltaCm) <= 0.0000001 AndAlso axisDistCm < bestAxisDistCm Then
                        better = True
                    End If

                    If better Then
                        bestRadiusDeltaCm = radiusDeltaCm
                        bestAxisDistCm = axisDistCm
                        bestSeatFace = adjPlane
                        bestInsertEdge = edp
                    End If

ContinueEdge:
                Next
            Catch
            End Try
        Next

        If bestSeatFace Is Nothing OrElse bestInsertEdge Is Nothing Then Return False

        resolvedSeatFace = bestSeatFace
        resolvedInsertEdge = bestInsertEdge
        Return True
    End Function

    ' ============================================================
    ' STABLE PLANAR SEED HELPERS
    ' ============================================================

    Private Function CreateStablePlanarFaceSeed(fp As FaceProxy, occ As ComponentOccurrence) As RoboStablePlanarFaceSeed
        ' Returns Nothing unless the face is planar with a readable normal and root point; both
        ' arguments must be non-null.
        If fp Is Nothing Then Return Nothing
        If occ Is Nothing Then Return Nothing

        Try
            If fp.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return Nothing

            Dim pl As Plane = TryCast(fp.Geometry, Plane)
            If pl Is Nothing Then Return Nothing
            If pl.Normal Is Nothing Then Return Nothing
            If pl.RootPoint Is Nothing Then Return Nothing

            Dim nx As Double = pl.Normal.X
            Dim ny As Double = pl.Normal.Y
            Dim nz As Double = pl.Normal.Z

            ' The normal is normalised so that PlaneD is the plane's offset along a unit normal.
            ' Example: normal (0,0,2) with root (1,1,3) gives unit (0,0,1) and PlaneD 3.
            Dim nlen As Double = Math.Sqrt(nx * nx + ny * ny + nz * nz)
            If nlen <= 0.0000001 Then Return Nothing

            nx /= nlen
            ny /= nlen
            nz /= nlen

            Dim px As Double = pl.RootPoint.X
            Dim py As Double = pl.RootPoint.Y
            Dim pz As Double = pl.RootPoint.Z

            Dim seed As New RoboStablePlanarFaceSeed() With {
            .OccurrencePath = RoboLog.OccFullPath(occ),
            .NormalX = nx,
            .NormalY = ny,
            .NormalZ = nz,
            .PointX = px,
            .PointY = py,
            .PointZ = pz,
            .PlaneD = nx * px + ny * py + nz * pz
        }

            ' Internal names are captured on a best-effort basis. If they cannot be read they stay
            ' unset, but the geometric seed is still returned.
            Try
                Dim nativeFace As Face = fp.NativeObject
                If nativeFace IsNot Nothing Then
                    Try
                        seed.NativeFaceInternalName = nativeFace.InternalName
                    Catch
                    End Try
                    Try
                        If nativeFace.SurfaceBody IsNot Nothing Then
                            ' SurfaceBody's InternalName is reached through a late-bound call on
                            ' CObj.
                            seed.BodyInternalName = CStr(CObj(nativeFace.SurfaceBody).InternalName)
                        End If
                    Catch
                    End Try
                End If
            Catch
            End Try

            Return seed

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns fallbackFace when the seed is invalid, no occurrence is given, or the fallback
    ''' already matches. Otherwise it scans every planar face of every body in the occurrence's part
    ''' definition and keeps those that match the seed. A face-name match adds 100 and a body-name
    ''' match adds 10; ties go to the smaller plane distance. The seed's OccurrencePath is not
    ''' compared here.
    ''' </summary>
    Private Function ResolveStablePlanarFaceSeedToLiveFace(seed As RoboStablePlanarFaceSeed,
                                                           targetOcc As ComponentOccurrence,
                                                           fallbackFace As FaceProxy) As FaceProxy
        If seed Is Nothing OrElse Not seed.IsValid() Then Return fallbackFace
        If targetOcc Is Nothing Then Return fallbackFace

        Dim fallbackDist As Double = Double.MaxValue
        ' Fast path: when the current face still fits the seed geometrically, no scan is done.
        If DoesFaceMatchStablePlanarSeed(fallbackFace, seed, fallbackDist) Then
            Return fallbackFace
        End If

        Dim partDef As PartComponentDefinition = Nothing
        Try
            partDef = TryCast(targetOcc.Definition, PartComponentDefinition)
        Catch
            partDef = Nothing
        End Try

        ' Only part occurrences can be scanned; any other definition returns the fallback.
        If partDef Is Nothing Then Return fallbackFace

        Dim bestFace As FaceProxy = Nothing
        Dim bestDist As Double = Double.MaxValue
        Dim bestScore As Integer = -1

        ' The outer Try ends the scan on an exception but keeps the best face collected so far.
        Try
            For Each sb As SurfaceBody In partDef.SurfaceBodies

                If sb Is Nothing Then Continue For

                Dim bodyInternalName As String = ""
                Try
                    bodyInternalName = CStr(CObj(sb).InternalName)
                Catch
                    bodyInternalName = ""
                End Try

                For Each f As Face In sb.Faces

                    If f Is Nothing Then Continue For
                    If f.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For

                    Dim nativeFaceInternalName As String = ""
                    Try
                        nativeFaceInternalName = f.InternalName
                    Catch
                        nativeFaceInternalName = ""
                    End Try

                    Dim fp As FaceProxy = Nothing
                    Try
                        ' Each native face is wrapped in a proxy in the target occurrence, so the
                        ' geometry test runs in assembly space like the seed.
                        targetOcc.CreateGeometryProxy(f, fp)
                    Catch
                        fp = Nothing
                    End Try

                    If fp Is Nothing Then Continue For

                    Dim d As Double = Double.MaxValue
                    If Not DoesFaceMatchStablePlanarSeed(fp, seed, d) Then Continue For

                    Dim score As Integer = 0
                    If Not String.IsNullOrWhiteSpace(seed.BodyInternalName) AndAlso
                   String.Equals(bodyInternalName, seed.BodyInternalName, StringComparison.OrdinalIgnoreCase) Then
                        score += 10
                    End If

                    If Not String.IsNullOrWhiteSpace(seed.NativeFaceInternalName) AndAlso
                   String.Equals(nativeFaceInternalName, seed.NativeFaceInternalName, StringComparison.OrdinalIgnoreCase) Then
                        score += 100
                    End If

                    ' Example: face A scores 10 at 0.0005 cm, face B scores 0 at 0 cm, so A wins.
                    ' With equal score and equal distance, the first face found stays.
                    If score > bestScore OrElse (score = bestScore AndAlso d < bestDist) Then
                        bestScore = score
                        bestDist = d
                        bestFace = fp
                    End If

                Next
            Next
        Catch
        End Try

        If bestFace IsNot Nothing Then
            JoinLog("[JOIN2020] stable planar face resolved | distCm=" & bestDist.ToString("0.######", CultureInfo.InvariantCulture) _
        & " | score=" & bestScore.ToString())
            Return bestFace
        End If

        JoinLog("[JOIN2020] stable planar face resolve MISS -> fallback")
        Return fallbackFace
    End Function

    ''' <summary>
    ''' A face matches when its unit normal is parallel or antiparallel to the seed's within |dot| ≥
    ''' 0.99985 (about one degree), and its plane offset differs by at most planeTolCm (0.001 cm by
    ''' default).
    ''' </summary>
    Private Function DoesFaceMatchStablePlanarSeed(fp As FaceProxy,
                                              seed As RoboStablePlanarFaceSeed,
                                              ByRef planeDistCm As Double,
                                              Optional planeTolCm As Double = 0.001,
                                              Optional angleDotTol As Double = 0.99985) As Boolean
        ' planeDistCm stays MaxValue on every early False, so callers comparing distances never
        ' prefer such a face.
        planeDistCm = Double.MaxValue

        If fp Is Nothing Then Return False
        If seed Is Nothing OrElse Not seed.IsValid() Then Return False

        Try
            If fp.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return False

            Dim pl As Plane = TryCast(fp.Geometry, Plane)
            If pl Is Nothing Then Return False
            If pl.Normal Is Nothing Then Return False
            If pl.RootPoint Is Nothing Then Return False

            Dim nx As Double = pl.Normal.X
            Dim ny As Double = pl.Normal.Y
            Dim nz As Double = pl.Normal.Z

            Dim nlen As Double = Math.Sqrt(nx * nx + ny * ny + nz * nz)
            If nlen <= 0.0000001 Then Return False

            nx /= nlen
            ny /= nlen
            nz /= nlen

            Dim dot As Double = (seed.NormalX * nx) + (seed.NormalY * ny) + (seed.NormalZ * nz)
            If Math.Abs(dot) < angleDotTol Then Return False

            Dim faceD As Double = (nx * pl.RootPoint.X) + (ny * pl.RootPoint.Y) + (nz * pl.RootPoint.Z)
            ' For an antiparallel normal the offset is negated. Example: the seed has normal
            ' (0,0,1) with D 3, and the face has normal (0,0,-1) at z 3. faceD is -3, becomes 3,
            ' and the distance is 0.
            If dot < 0.0 Then faceD = -faceD

            planeDistCm = Math.Abs(faceD - seed.PlaneD)
            Return (planeDistCm <= planeTolCm)

        Catch
            Return False
        End Try
    End Function




    ''' <summary>
    ''' Returns True when there is nothing to check: no hole, no counterbore, or no diameter.
    ''' Returns False when the edge is missing or not circular, or when its radius is off the
    ''' nominal by more than radiusTolCm (0.01 cm, which is 0.1 mm).
    ''' </summary>
    Private Function IsCounterboreInsertEdgeNominal(sessionHole As SessionHole,
                                                    insertRefEdge As EdgeProxy,
                                                    Optional radiusTolCm As Double = 0.01) As Boolean
        If sessionHole Is Nothing Then Return True
        If insertRefEdge Is Nothing Then Return False
        If sessionHole.Counterbore Is Nothing Then Return True
        If Not sessionHole.Counterbore.HasCounterbore Then Return True
        If sessionHole.Counterbore.CounterboreDiameterMm <= 0.0 Then Return True

        Dim expectedRadiusCm As Double = sessionHole.Counterbore.CounterboreDiameterMm / 20.0
        Dim c As Point = Nothing
        Dim r As Double = 0.0

        If Not TryGetCircularEdgeCenterAndRadius(insertRefEdge, c, r) Then Return False

        ' Example: 11 mm nominal gives 0.55 cm, and an edge of r 0.6 gives d 0.05, which is over
        ' 0.01. It logs expectedRmm 5.5, actualRmm 6, diffMm 0.5, using ×10 for mm.
        Dim d As Double = Math.Abs(r - expectedRadiusCm)
        If d > radiusTolCm Then
            JoinLog("[JOIN2020] COUNTERBORE insert radius mismatch | expectedRmm=" & (expectedRadiusCm * 10.0).ToString("0.###", CultureInfo.InvariantCulture) _
            & " | actualRmm=" & (r * 10.0).ToString("0.###", CultureInfo.InvariantCulture) _
            & " | diffMm=" & (d * 10.0).ToString("0.###", CultureInfo.InvariantCulture))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reading SurfaceType alone is the readability probe; any exception means the proxy cannot be
    ''' read.
    ''' </summary>
    Private Function IsFaceProxyReadableBasic(fp As FaceProxy) As Boolean
        If fp Is Nothing Then Return False

        Try
            Dim dummyType = fp.SurfaceType
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Looks at every edge of each captured cylinder face and takes the planar faces meeting the
    ''' cylinder there. It returns the one whose infinite plane is nearest to axisOrigin. Returns
    ''' Nothing, and logs, when no such plane is found.
    ''' </summary>
    Private Function ResolveLiveJoinTargetFaceFromCreatedFeatureLegacy(captureSeed As RoboJoinFeatureCaptureSeed,
                                              axisOrigin As Point) As FaceProxy
        If captureSeed Is Nothing Then Return Nothing
        If axisOrigin Is Nothing Then Return Nothing
        If captureSeed.Cylinders Is Nothing OrElse captureSeed.Cylinders.Count = 0 Then Return Nothing

        Dim bestFace As FaceProxy = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each cyl As RoboJoinCapturedCylinder In captureSeed.Cylinders
            If cyl Is Nothing OrElse cyl.Face Is Nothing Then Continue For

            Dim occ As ComponentOccurrence = Nothing
            Try
                occ = cyl.Face.ContainingOccurrence
            Catch
                occ = Nothing
            End Try

            If occ Is Nothing Then Continue For

            Try
                For Each ed As Edge In cyl.Face.Edges
                    If ed Is Nothing Then Continue For

                    ' The cylinder face's containing occurrence turns each edge into a proxy, so
                    ' adjacency and distance are evaluated in assembly space.
                    Dim edgeProxy As EdgeProxy = ToEdgeProxySafe(ed, occ)
                    If edgeProxy Is Nothing Then Continue For

                    Dim adjFace As FaceProxy = GetAdjacentPlanarFaceFromEdgeExcludingFace(edgeProxy, cyl.Face)
                    If adjFace Is Nothing Then Continue For
                    If Not IsFaceProxyReadableBasic(adjFace) Then Continue For
                    If adjFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For

                    ' This is the perpendicular distance to the face's infinite plane, not to the
                    ' face boundary, so a distant face lying in the same plane scores equally.
                    Dim dist As Double = DistancePointToFacePlaneCm(adjFace, axisOrigin)
                    If dist < bestDist Then
                        bestDist = dist
                        bestFace = adjFace
                    End If
                Next
            Catch
            End Try
        Next

        If bestFace Is Nothing Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] ResolveLiveFromCreatedFeatureLegacy FAILED")
        End If

        Return bestFace
    End Function


    ''' <summary>
    ''' Computes |n·v|/|n|, which is valid even when the plane normal is not a unit vector. Every
    ''' failure returns MaxValue, so minimum searches naturally ignore it.
    ''' </summary>
    Private Function DistancePointToFacePlaneCm(faceProxy As FaceProxy, p As Point) As Double
        If faceProxy Is Nothing Then Return Double.MaxValue
        If p Is Nothing Then Return Double.MaxValue

        Try
            If faceProxy.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return Double.MaxValue

            Dim pl As Plane = TryCast(faceProxy.Geometry, Plane)
            If pl Is Nothing Then Return Double.MaxValue
            If pl.Normal Is Nothing Then Return Double.MaxValue
            If pl.RootPoint Is Nothing Then Return Double.MaxValue

            Dim tg As TransientGeometry = ThisApplication.TransientGeometry
            Dim n As Vector = tg.CreateVector(pl.Normal.X, pl.Normal.Y, pl.Normal.Z)
            Dim v As Vector = pl.RootPoint.VectorTo(p)

            If n Is Nothing OrElse v Is Nothing Then Return Double.MaxValue
            If n.Length <= 1.0E-07 Then Return Double.MaxValue

            Return Math.Abs(n.DotProduct(v)) / n.Length

        Catch
            Return Double.MaxValue
        End Try
    End Function


End Class
