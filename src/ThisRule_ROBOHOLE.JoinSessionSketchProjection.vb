' Places the join operation's session holes on a work sketch in the target part and turns the
' placed points into target hole requests. ProjectSingleJoinSessionHoleToSketch finds the copied
' surface body that holds a hole's source face, then the matching face in that body. It projects
' that face's largest circular edge centred on the hole axis into the sketch and uses the circle's
' center point. If that fails, it intersects the axis with the face plane and adds a grounded
' point at the hit. On the older-version branch it first tries lookups through
' _joinLegacyCopiedFeaturesByBodyName. ResolveJoinTargetHoleIntent maps connection kind and hole
' kind to the hole the target needs, and BuildJoinTargetHoleRequests collects the valid requests.
Option Strict Off

Imports System.Runtime.InteropServices

Imports Inventor
Imports System.Reflection
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Scans copiedFace for circular edges whose center lies within centerTolCm of the hole axis,
    ''' measured across the axis, and keeps the one with the largest radius. It projects that edge
    ''' into workSketch and returns the projected circle's center point. Any missing input, no
    ''' qualifying edge or a projection failure gives Nothing. The axis is given in assembly space,
    ''' so the edges are measured through proxies in targetOcc.
    ''' </summary>
    Private Function TryProjectJoinPointFromCopiedFaceCircle(
    ByVal copiedFace As Inventor.Face,
    ByVal targetOcc As Inventor.ComponentOccurrence,
    ByVal workSketch As Inventor.PlanarSketch,
    ByVal axisOriginAsm As Inventor.Point,
    ByVal axisDirectionAsm As Inventor.UnitVector,
    Optional ByVal centerTolCm As Double = 0.02) As Inventor.SketchPoint

        JoinLogSep("TryProjectJoinPointFromCopiedFaceCircle START")
        JoinLog("axisOriginAsm=" & JoinPoint3dText(axisOriginAsm))
        JoinLog("centerTolCm=" & centerTolCm.ToString(Globalization.CultureInfo.InvariantCulture))

        If copiedFace Is Nothing Then
            JoinLog("RETURN NOTHING: copiedFace Is Nothing")
            Return Nothing
        End If

        If targetOcc Is Nothing Then
            JoinLog("RETURN NOTHING: targetOcc Is Nothing")
            Return Nothing
        End If

        If workSketch Is Nothing Then
            JoinLog("RETURN NOTHING: workSketch Is Nothing")
            Return Nothing
        End If

        If axisOriginAsm Is Nothing Then
            JoinLog("RETURN NOTHING: axisOriginAsm Is Nothing")
            Return Nothing
        End If

        ' bestRadiusCm starts at -1, so the first edge that passes the tolerance wins even with a
        ' zero radius, and later edges must be strictly larger to replace it.
        Dim bestNativeEdge As Inventor.Edge = Nothing
        Dim bestRadiusCm As Double = -1.0

        Dim dbgEdgeIdx As Integer = 0
        ' An exception anywhere in the loop ends the scan but keeps the best edge found so far,
        ' which is still projected below.
        Try
            For Each nativeEdge As Inventor.Edge In copiedFace.Edges

                dbgEdgeIdx += 1

                If nativeEdge Is Nothing Then
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " = Nothing")
                    Continue For
                End If

                JoinLog("EDGE #" & dbgEdgeIdx.ToString & " native GeometryType=" & nativeEdge.GeometryType.ToString)

                If nativeEdge.GeometryType <> Inventor.CurveTypeEnum.kCircleCurve Then
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " skipped: not kCircleCurve")
                    Continue For
                End If

                ' The face's edges come from the part definition; the proxy puts the edge in the
                ' occurrence's assembly context so its center can be compared with axisOriginAsm.
                Dim edgeOnTarget As Inventor.EdgeProxy = Nothing
                Try
                    targetOcc.CreateGeometryProxy(nativeEdge, edgeOnTarget)
                Catch
                    edgeOnTarget = Nothing
                End Try

                If edgeOnTarget Is Nothing Then
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> proxy = Nothing")
                    Continue For
                End If

                Dim centerAsm As Inventor.Point = Nothing
                Dim radiusCm As Double = 0.0

                If Not TryGetCircularEdgeCenterAndRadius(edgeOnTarget, centerAsm, radiusCm) Then
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> no center/radius")
                    Continue For
                End If

                JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> center=" & JoinPoint3dText(centerAsm) &
                    " | radiusMm=" & (radiusCm * 10.0).ToString("0.000000", Globalization.CultureInfo.InvariantCulture))

                If centerAsm Is Nothing Then
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> center = Nothing")
                    Continue For
                End If

                ' v runs from the axis origin to the circle center; its part across the axis is
                ' how far the circle misses the hole axis.
                Dim v As Inventor.Vector = axisOriginAsm.VectorTo(centerAsm)
                If v Is Nothing Then
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> vector = Nothing")
                    Continue For
                End If

                Dim tg As Inventor.TransientGeometry = ThisApplication.TransientGeometry
                Dim axisVecAsm As Inventor.Vector = tg.CreateVector(
                axisDirectionAsm.X,
                axisDirectionAsm.Y,
                axisDirectionAsm.Z)

                If axisVecAsm Is Nothing OrElse axisVecAsm.Length <= 0.000001 Then
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> axisVec invalid")
                    Continue For
                End If

                Dim radialDistCm As Double = 0.0
                Dim axialOffsetCm As Double = 0.0

                Try
                    ' |v × a| / |a| is the perpendicular distance of the center from the axis
                    ' line, and |v · a| / |a| is its distance along the axis. Example: axis
                    ' (0,0,1) through the origin, center (0.01,0,3) gives radial 0.01 cm, within
                    ' the default 0.02, and axial 3 cm.
                    radialDistCm = v.CrossProduct(axisVecAsm).Length / axisVecAsm.Length
                    axialOffsetCm = Math.Abs(v.DotProduct(axisVecAsm) / axisVecAsm.Length)
                Catch ex As Exception
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> axis distance calc ERROR: " & ex.Message)
                    Continue For
                End Try

                JoinLog("EDGE #" & dbgEdgeIdx.ToString &
                    " -> radialDistCm=" & radialDistCm.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) &
                    " | axialOffsetCm=" & axialOffsetCm.ToString("0.000000", Globalization.CultureInfo.InvariantCulture))

                ' Only the radial distance filters edges; axialOffsetCm is logged but not checked,
                ' so a coaxial circle anywhere along the axis qualifies.
                If radialDistCm > centerTolCm Then
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " skipped: outside radial tol")
                    Continue For
                End If

                If radiusCm > bestRadiusCm Then
                    bestRadiusCm = radiusCm
                    bestNativeEdge = nativeEdge
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> NEW BEST")
                End If
                If radiusCm > bestRadiusCm Then
                    bestRadiusCm = radiusCm
                    bestNativeEdge = nativeEdge
                    JoinLog("EDGE #" & dbgEdgeIdx.ToString & " -> NEW BEST")
                End If
            Next
        Catch ex As Exception
            JoinLog("ERROR in edge loop: " & ex.Message)
        End Try

        If bestNativeEdge Is Nothing Then
            JoinLog("bestNativeEdge = Nothing")
            Return Nothing
        End If

        JoinLog("bestNativeEdge selected")

        Try
            ' The native edge, not its proxy, is projected. The result may come back as a loosely
            ' typed object, so it is cast to SketchCircle directly and then again through
            ' SketchEntity.
            Dim projected = workSketch.AddByProjectingEntity(bestNativeEdge)
            JoinLog("Projected entity type=" & If(projected Is Nothing, "<null>", projected.GetType().FullName))

            Dim projectedCircle As Inventor.SketchCircle = TryCast(projected, Inventor.SketchCircle)
            If projectedCircle Is Nothing Then
                Dim projectedEntity As Inventor.SketchEntity = TryCast(projected, Inventor.SketchEntity)
                projectedCircle = TryCast(projectedEntity, Inventor.SketchCircle)
            End If

            If projectedCircle Is Nothing Then
                JoinLog("Projected SketchCircle = Nothing")
                Return Nothing
            End If

            Try
                ' A failure to make the circle construction geometry is ignored; the center point
                ' is returned either way.
                projectedCircle.Construction = True
            Catch
            End Try

            Try
                JoinLog("RETURN centerSketchPoint = " & JoinPoint2dText(projectedCircle.CenterSketchPoint.Geometry))
            Catch ex As Exception
                JoinLog("RETURN centerSketchPoint inspect ERROR = " & ex.Message)
            End Try

            ' The result is the projected circle's own center point rather than a new point, so it
            ' stays tied to the projected copied edge.
            Return projectedCircle.CenterSketchPoint

        Catch ex As Exception
            JoinLog("Projection ERROR: " & ex.Message)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Tries several ways in turn to get a sketch point for one session hole. First it checks
    ''' inputs and finds which copied body owns the hole's source face. Next it gets that body, or
    ''' falls back to copied feature faces on the older-version branch. It then matches the source
    ''' face in the body and projects a coaxial circle from the first matched face. Last, it
    ''' intersects the axis with that face's plane. The result pairs the hole with the chosen
    ''' SketchPoint, or is Nothing when every route fails.
    ''' </summary>
    Private Function ProjectSingleJoinSessionHoleToSketch(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal sh As SessionHole) As RoboJoinProjectedPoint

        JoinLogSep("ProjectSingleJoinSessionHoleToSketch START")
        ' The hole details are logged before the input checks, so this block guards against a
        ' Nothing sh on its own.
        If sh IsNot Nothing Then
            JoinLog("DebugName=" & sh.DebugName)
            JoinLog("HoleKind=" & sh.HoleKind.ToString)
            JoinLog("AxisOrigin=" & If(sh.Axis Is Nothing, "<null axis>", JoinPoint3dText(sh.Axis.Origin)))
            JoinLog("SourceTargetFace=" & JoinFaceText(sh.SourceTargetFace))
            JoinLog("InsertRefEdge=" & If(sh.InsertRefEdge Is Nothing, "Nothing", JoinEdgeText(sh.InsertRefEdge)))
        End If

        If ctx Is Nothing Then
            JoinLog("RETURN NOTHING: ctx Is Nothing")
            Return Nothing
        End If

        If sh Is Nothing Then
            JoinLog("RETURN NOTHING: sh Is Nothing")
            Return Nothing
        End If

        If ctx.JoinCopiedSurfaceBodies Is Nothing Then
            JoinLog("RETURN NOTHING: ctx.JoinCopiedSurfaceBodies Is Nothing")
            Return Nothing
        End If

        If ctx.TargetOccurrence Is Nothing Then
            JoinLog("RETURN NOTHING: ctx.TargetOccurrence Is Nothing")
            Return Nothing
        End If

        If ctx.WorkSketch Is Nothing Then
            JoinLog("RETURN NOTHING: ctx.WorkSketch Is Nothing")
            Return Nothing
        End If

        If sh.SourceTargetFace Is Nothing Then
            JoinLog("RETURN NOTHING: sh.SourceTargetFace Is Nothing")
            Return Nothing
        End If

        If sh.Axis Is Nothing OrElse Not sh.Axis.IsValid Then
            JoinLog("RETURN NOTHING: sh.Axis invalid")
            Return Nothing
        End If

        ' The body name comes from the per-body face lists in ctx.JoinCopiedSurfaceBodies; a blank
        ' result means no copied body records this source face, and nothing can be projected.
        Dim matchingBodyName As String =
        FindJoinCopiedBodyNameForSourceFace(ctx.JoinCopiedSurfaceBodies, sh.SourceTargetFace)

        JoinLog("matchingBodyName=" & If(matchingBodyName, "<empty>"))

        If String.IsNullOrWhiteSpace(matchingBodyName) Then
            JoinLog("RETURN NOTHING: matchingBodyName empty")
            Return Nothing
        End If

        Dim targetDef As Inventor.PartComponentDefinition = ctx.TargetDefinition
        If targetDef Is Nothing Then
            JoinLog("RETURN NOTHING: targetDef Is Nothing")
            Return Nothing
        End If

        Dim copiedBody As Inventor.SurfaceBody = Nothing

        ' The copied body is fetched through the legacy helper on the older-version branch, and by
        ' name from the target definition otherwise.
        If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) Then
            copiedBody = GetCopiedSurfaceBodyForJoinLegacy(ctx, matchingBodyName)
        Else
            copiedBody = FindSurfaceBodyByName(targetDef, matchingBodyName)
        End If

        If copiedBody Is Nothing Then
            JoinLog("copiedBody Is Nothing -> trying JOIN2020 feature-faces fallback")

            ' Without a copied body, the only remaining route is the legacy copied-feature
            ' registry, and only when it holds an entry under this body name.
            If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) AndAlso
           Not _joinLegacyCopiedFeaturesByBodyName Is Nothing AndAlso
           _joinLegacyCopiedFeaturesByBodyName.ContainsKey(matchingBodyName) Then

                Dim assocPointFeature As Inventor.SketchPoint =
                TryProjectJoinPointFromCopiedFeatureFacesLegacy(
                    _joinLegacyCopiedFeaturesByBodyName(matchingBodyName),
                    ctx.TargetOccurrence,
                    ctx.WorkSketch,
                    sh.Axis.Origin,
                    sh.Axis.Direction)

                If Not assocPointFeature Is Nothing Then
                    JoinLog("[JOIN2020] RETURN SUCCESS via copied feature faces")
                    Return New RoboJoinProjectedPoint() With {
                    .SessionHole = sh,
                    .SketchPoint = assocPointFeature
                }
                End If

                JoinLog("[JOIN2020] copied feature exists, but feature-faces fallback failed")
            Else
                JoinLog("[JOIN2020] copied feature registry missing for body=" & matchingBodyName)
            End If

            JoinLog("RETURN NOTHING: copiedBody Is Nothing")
            Return Nothing
        End If

        ' The body's faces are matched against the hole's source face, seen through the target
        ' occurrence; only the first match is used further down.
        Dim matchedFaces As List(Of Inventor.Face) =
        FindMatchingFacesInCopiedBody(copiedBody, sh.SourceTargetFace, ctx.TargetOccurrence)

        JoinLog("matchedFaces.Count=" & If(matchedFaces Is Nothing, -1, matchedFaces.Count))

        If matchedFaces Is Nothing OrElse matchedFaces.Count = 0 Then
            JoinLog("matchedFaces empty")

            'fallback na [JOIN2020]
            If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) AndAlso
           Not _joinLegacyCopiedFeaturesByBodyName Is Nothing AndAlso
           _joinLegacyCopiedFeaturesByBodyName.ContainsKey(matchingBodyName) Then

                Dim featureOnlyFaces As List(Of Inventor.Face) =
                FindMatchingFacesInCopiedFeature(
                    _joinLegacyCopiedFeaturesByBodyName(matchingBodyName),
                    sh.SourceTargetFace,
                    ctx.TargetOccurrence)

                JoinLog("[JOIN2020] featureMatchedFaces.Count=" & If(featureOnlyFaces Is Nothing, -1, featureOnlyFaces.Count).ToString)

                If Not featureOnlyFaces Is Nothing AndAlso featureOnlyFaces.Count > 0 Then
                    Dim featureFace As Inventor.Face = featureOnlyFaces(0)

                    Dim assocPointFaceFeature As Inventor.SketchPoint =
                    TryProjectJoinPointFromCopiedFaceCircle(
                        copiedFace:=featureFace,
                        targetOcc:=ctx.TargetOccurrence,
                        workSketch:=ctx.WorkSketch,
                        axisOriginAsm:=sh.Axis.Origin,
                        axisDirectionAsm:=sh.Axis.Direction,
                        centerTolCm:=0.02)

                    If Not assocPointFaceFeature Is Nothing Then
                        JoinLog("[JOIN2020] RETURN SUCCESS via feature matched face")
                        Return New RoboJoinProjectedPoint() With {
                        .SessionHole = sh,
                        .SketchPoint = assocPointFaceFeature
                    }
                    End If
                End If
            End If

            ' Last route when no face matched: the legacy helper scans the whole copied body for a
            ' circle on the hole axis.
            If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) Then
                Dim assocPointLegacy As Inventor.SketchPoint =
                TryProjectJoinPointFromCopiedBodyCircleLegacy(
                    copiedBody,
                    ctx.TargetOccurrence,
                    ctx.WorkSketch,
                    sh.Axis.Origin,
                    sh.Axis.Direction)

                If Not assocPointLegacy Is Nothing Then
                    JoinLog("RETURN ASSOC SUCCESS via legacy body-axis scan")
                    Return New RoboJoinProjectedPoint() With {
                .SessionHole = sh,
                .SketchPoint = assocPointLegacy
            }
                End If
            End If

            JoinLog("RETURN NOTHING: matchedFaces empty")
            Return Nothing
        End If

        ' When several faces match, the rest are ignored.
        Dim copiedFace As Inventor.Face = matchedFaces(0)

        If copiedFace Is Nothing Then
            JoinLog("RETURN NOTHING: copiedFace Is Nothing")
            Return Nothing
        End If

        Dim assocPoint As Inventor.SketchPoint =
    TryProjectJoinPointFromCopiedFaceCircle(
        copiedFace:=copiedFace,
        targetOcc:=ctx.TargetOccurrence,
        workSketch:=ctx.WorkSketch,
        axisOriginAsm:=sh.Axis.Origin,
        axisDirectionAsm:=sh.Axis.Direction,
        centerTolCm:=0.02)

        If assocPoint Is Nothing Then
            JoinLog("assocPoint = Nothing")
        Else
            Try
                JoinLog("assocPoint.Geometry = " & JoinPoint2dText(assocPoint.Geometry))
            Catch ex As Exception
                JoinLog("assocPoint inspect ERROR = " & ex.Message)
            End Try
        End If

        If Not assocPoint Is Nothing Then
            JoinLog("RETURN ASSOC SUCCESS")
            Return New RoboJoinProjectedPoint() With {
        .SessionHole = sh,
        .SketchPoint = assocPoint
    }
        End If

        ' From here the point is placed by computation, not taken from projected geometry, so it
        ' does not follow later changes to the copied face.
        JoinLog("ASSOC FAILED -> entering fallback")

        Dim copiedFaceProxy As Inventor.FaceProxy = Nothing
        Try
            ctx.TargetOccurrence.CreateGeometryProxy(copiedFace, copiedFaceProxy)
        Catch
            copiedFaceProxy = Nothing
        End Try

        If copiedFaceProxy Is Nothing Then
            JoinLog("RETURN NOTHING: copiedFaceProxy Is Nothing")
            Return Nothing
        End If

        ' The fallback needs a plane to intersect, so a cylindrical or other curved matched face
        ' ends with Nothing.
        If copiedFaceProxy.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then
            JoinLog("RETURN NOTHING: copiedFaceProxy not planar")
            Return Nothing
        End If

        Dim plane As Inventor.Plane = TryCast(copiedFaceProxy.Geometry, Inventor.Plane)
        If plane Is Nothing Then
            JoinLog("RETURN NOTHING: plane Is Nothing")
            Return Nothing
        End If

        ' The axis and the proxy's plane are both in assembly space, so the hit point is too.
        Dim hitPoint As Inventor.Point = IntersectJoinAxisWithPlaneSafe(sh.Axis, plane)
        If hitPoint Is Nothing Then
            JoinLog("RETURN NOTHING: hitPoint Is Nothing")
            Return Nothing
        End If

        JoinLog("fallback hitPoint = " & JoinPoint3dText(hitPoint))

        ' ModelToSketchSpace works in the space of the sketch's part, so the assembly point is
        ' first moved into the target part's coordinates.
        Dim hitPointLocal As Inventor.Point = ConvertAssemblyPointToTargetPartPointSafe(hitPoint, ctx.TargetOccurrence)
        If hitPointLocal Is Nothing Then
            JoinLog("RETURN NOTHING: hitPointLocal Is Nothing")
            Return Nothing
        End If

        JoinLog("fallback hitPointLocal = " & JoinPoint3dText(hitPointLocal))

        Dim p2d As Inventor.Point2d = Nothing
        Try
            p2d = ctx.WorkSketch.ModelToSketchSpace(hitPointLocal)
        Catch
            p2d = Nothing
        End Try

        If p2d Is Nothing Then
                JoinLog("RETURN NOTHING: fallback p2d Is Nothing")
                Return Nothing
            End If

            Dim fallbackPoint As Inventor.SketchPoint = Nothing
            Try
                ' False adds a plain point rather than a hole center. Grounding fixes it where the
                ' axis meets the face, so solving the sketch cannot move it. If either call
                ' throws, the fallback reports failure.
                fallbackPoint = ctx.WorkSketch.SketchPoints.Add(p2d, False)
                ctx.WorkSketch.GeometricConstraints.AddGround(CType(fallbackPoint, Inventor.SketchEntity))
            Catch
                fallbackPoint = Nothing
            End Try

            If fallbackPoint Is Nothing Then
                JoinLog("RETURN NOTHING: fallback SketchPoint add failed")
                Return Nothing
            End If

            JoinLog("FALLBACK point = " & JoinPoint2dText(p2d))
            JoinLog("RETURN FALLBACK SUCCESS")
            Return New RoboJoinProjectedPoint() With {
            .SessionHole = sh,
            .SketchPoint = fallbackPoint
        }

    End Function
    ''' <summary>
    ''' Returns the key of the first copied body whose face list contains a face AreSameNativeFace
    ''' matches with sourceFace. Dictionary enumeration order decides when several bodies qualify.
    ''' Blank keys and Nothing lists or faces are skipped, and "" means no match or a Nothing input.
    ''' </summary>
    Private Function FindJoinCopiedBodyNameForSourceFace(
    ByVal copiedSurfaceBodyDict As Dictionary(Of String, List(Of Inventor.FaceProxy)),
    ByVal sourceFace As Inventor.FaceProxy) As String

        If copiedSurfaceBodyDict Is Nothing OrElse sourceFace Is Nothing Then
            Return ""
        End If

        For Each kv As KeyValuePair(Of String, List(Of Inventor.FaceProxy)) In copiedSurfaceBodyDict
            If String.IsNullOrWhiteSpace(kv.Key) Then
                Continue For
            End If

            If kv.Value Is Nothing Then
                Continue For
            End If

            For Each f As Inventor.FaceProxy In kv.Value
                If f Is Nothing Then
                    Continue For
                End If

                If AreSameNativeFace(f, sourceFace) Then
                    Return kv.Key
                End If
            Next
        Next

        Return ""
    End Function
    ''' <summary>
    ''' Intersects the axis line P = O + t·d with the plane n·(P − R) = 0, giving t = n·(R − O) /
    ''' (n·d). Example: O = (0,0,0), d = (0,0,1), R = (5,5,2), n = (0,0,1) gives den 1, t 2 and the
    ''' point (0,0,2). A den below 1e-7 means the axis is parallel to the plane and gives Nothing,
    ''' as does any exception.
    ''' </summary>
    Private Function IntersectJoinAxisWithPlaneSafe(
    ByVal axis As RoboJoinAxisLine,
    ByVal plane As Inventor.Plane) As Inventor.Point

        If axis Is Nothing OrElse Not axis.IsValid() Then
            Return Nothing
        End If

        If plane Is Nothing Then
            Return Nothing
        End If

        If axis.Origin Is Nothing OrElse axis.Direction Is Nothing Then
            Return Nothing
        End If

        If plane.RootPoint Is Nothing OrElse plane.Normal Is Nothing Then
            Return Nothing
        End If

        Try
            Dim tg As Inventor.TransientGeometry = ThisApplication.TransientGeometry

            Dim dirAsm As Inventor.Vector = tg.CreateVector(
            axis.Direction.X,
            axis.Direction.Y,
            axis.Direction.Z)

            Dim planeNormal As Inventor.Vector = tg.CreateVector(
            plane.Normal.X,
            plane.Normal.Y,
            plane.Normal.Z)

            Dim den As Double = planeNormal.DotProduct(dirAsm)
            If Math.Abs(den) < 0.0000001 Then
                Return Nothing
            End If

            Dim originToPlane As Inventor.Vector = axis.Origin.VectorTo(plane.RootPoint)
            Dim t As Double = planeNormal.DotProduct(originToPlane) / den

            Return tg.CreatePoint(
            axis.Origin.X + dirAsm.X * t,
            axis.Origin.Y + dirAsm.Y * t,
            axis.Origin.Z + dirAsm.Z * t)

        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps an assembly-space point into the target part's space by applying the inverse of the
    ''' occurrence transformation. Example: an occurrence moved by (10,0,0) maps assembly (12,1,0)
    ''' to part (2,1,0). With no transformation the point comes back unchanged, and any exception
    ''' gives Nothing.
    ''' </summary>
    Private Function ConvertAssemblyPointToTargetPartPointSafe(
    ByVal asmPoint As Inventor.Point,
    ByVal targetOcc As Inventor.ComponentOccurrence) As Inventor.Point

        If asmPoint Is Nothing Then
            Return Nothing
        End If

        If targetOcc Is Nothing Then
            Return Nothing
        End If

        Try
            Dim tg As Inventor.TransientGeometry = ThisApplication.TransientGeometry
            Dim localPoint As Inventor.Point = tg.CreatePoint(
            asmPoint.X,
            asmPoint.Y,
            asmPoint.Z)

            Dim occMatrix As Inventor.Matrix = targetOcc.Transformation
            If occMatrix Is Nothing Then
                Return localPoint
            End If

            ' Sixteen elements hold the 4×4 matrix; the data goes into a new matrix so the
            ' inversion works on that new matrix.
            Dim matrixData(15) As Double
            occMatrix.GetMatrixData(matrixData)

            Dim invMatrix As Inventor.Matrix = tg.CreateMatrix()
            invMatrix.PutMatrixData(matrixData)
            invMatrix.Invert()

            localPoint.TransformBy(invMatrix)
            Return localPoint

        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Decides which hole the target part gets for a session hole, checked in order. Przelot maps
    ''' Clearance and Thread to ClearanceOnTarget and Dowel to DowelOnTarget. PrzelotFit gives
    ''' FitOnTarget for a FittedPlainHole flavor or for Clearance and Thread, and Unknown for Dowel.
    ''' Every other kind sends Dowel to DowelOnTarget before its own rules. A Nothing sessionHole
    ''' gives Unknown.
    ''' </summary>
    Private Function ResolveJoinTargetHoleIntent(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal sessionHole As SessionHole) As RoboJoinTargetHoleIntent

        If sessionHole Is Nothing Then
            Return RoboJoinTargetHoleIntent.Unknown
        End If

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)

        If connectionKind = RoboJoinConnectionKind.Przelot Then
            Select Case sessionHole.HoleKind
                Case RoboJoinHoleKind.Clearance,
                 RoboJoinHoleKind.Thread
                    Return RoboJoinTargetHoleIntent.ClearanceOnTarget

                Case RoboJoinHoleKind.Dowel
                    Return RoboJoinTargetHoleIntent.DowelOnTarget

                Case Else
                    Return RoboJoinTargetHoleIntent.Unknown
            End Select
        End If

        If connectionKind = RoboJoinConnectionKind.PrzelotFit Then

            If sessionHole.GeometryFlavor = RoboJoinHoleGeometryFlavor.FittedPlainHole Then
                Return RoboJoinTargetHoleIntent.FitOnTarget
            End If

            Select Case sessionHole.HoleKind
                Case RoboJoinHoleKind.Clearance,
                 RoboJoinHoleKind.Thread
                    Return RoboJoinTargetHoleIntent.FitOnTarget

                Case RoboJoinHoleKind.Dowel
                    Return RoboJoinTargetHoleIntent.Unknown

                Case Else
                    Return RoboJoinTargetHoleIntent.Unknown
            End Select
        End If


        ' This check comes before the kind-specific rules, so under GwintFit, PodSrube,
        ' PodSrubeFit and every unlisted kind a dowel always gets DowelOnTarget.
        If sessionHole.HoleKind = RoboJoinHoleKind.Dowel Then
            Return RoboJoinTargetHoleIntent.DowelOnTarget
        End If

        ' GwintFit and PodSrube differ only for Thread: GwintFit + Thread gives FitOnTarget, while
        ' PodSrube + Thread gives ClearanceOnTarget. Both map Clearance to ThreadOnTarget.
        Select Case connectionKind
            Case RoboJoinConnectionKind.GwintFit
                Select Case sessionHole.HoleKind
                    Case RoboJoinHoleKind.Thread
                        Return RoboJoinTargetHoleIntent.FitOnTarget

                    Case RoboJoinHoleKind.Clearance
                        Return RoboJoinTargetHoleIntent.ThreadOnTarget

                    Case Else
                        Return RoboJoinTargetHoleIntent.Unknown
                End Select

            Case RoboJoinConnectionKind.PodSrube,
             RoboJoinConnectionKind.PodSrubeFit
                Select Case sessionHole.HoleKind
                    Case RoboJoinHoleKind.Clearance
                        Return RoboJoinTargetHoleIntent.ThreadOnTarget

                    Case RoboJoinHoleKind.Thread
                        Return RoboJoinTargetHoleIntent.ClearanceOnTarget

                    Case Else
                        Return RoboJoinTargetHoleIntent.Unknown
                End Select
        End Select

        ' Reached only for connection kinds not handled above, since every GwintFit and PodSrube
        ' case returns. Thread and Clearance swap on the target here.
        Select Case sessionHole.HoleKind
            Case RoboJoinHoleKind.Thread
                Return RoboJoinTargetHoleIntent.ClearanceOnTarget

            Case RoboJoinHoleKind.Clearance
                Return RoboJoinTargetHoleIntent.ThreadOnTarget

            Case Else
                Return RoboJoinTargetHoleIntent.Unknown
        End Select
    End Function
    ''' <summary>
    ''' Builds one request per projected point in input order, dropping those for which
    ''' BuildSingleJoinTargetHoleRequest gives Nothing or an invalid request. The returned list is
    ''' never Nothing: Nothing or an empty input gives an empty list.
    ''' </summary>
    Private Function BuildJoinTargetHoleRequests(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal projectedPoints As List(Of RoboJoinProjectedPoint)) As List(Of RoboJoinTargetHoleRequest)

        Dim result As New List(Of RoboJoinTargetHoleRequest)

        If projectedPoints Is Nothing OrElse projectedPoints.Count = 0 Then
            Return result
        End If

        For Each pp As RoboJoinProjectedPoint In projectedPoints
            Dim req As RoboJoinTargetHoleRequest = BuildSingleJoinTargetHoleRequest(ctx, pp)

            If req Is Nothing Then
                Continue For
            End If

            If Not req.IsValid() Then
                Continue For
            End If

            result.Add(req)
        Next

        Return result
    End Function
End Class
