' Decides whether an Inventor face or edge can be seen from a camera by casting rays from the
' camera eye into the owning body and checking what the ray meets first. IsFaceVisible first runs
' an orientation test, then tries the face's own point, a 2x2 parameter grid and the corners of
' its range box, stopping at the first sample whose ray reaches the face first. IsEdgeVisible
' samples 16 points along an edge and accepts one whose first ray hit lands within 0.002 of it.
' Diagnostics go to the KONTUR processor log only when RoboLog.ENABLE_KONTUR_PROCESSOR_LOG is set.
Imports Inventor

Public Class FaceVisibilityChecker
    Private Const KONTUR_LOG_FILE As String = "KONTUR_PROCESSOR_log.txt"
    Private Const KONTUR_LOG_FOLDER As String = "ROBODRAW"

    Private ReadOnly _app As Inventor.Application
    ''' <summary>
    ''' Radius handed to every FindUsingRay call in this class; it is set once in the constructor
    ''' and never changes.
    ''' </summary>
    Private ReadOnly _rayRadius As Double


    ''' <summary>
    ''' Prefixes each message with [FACE_VISIBILITY] and swallows any logging exception, so a
    ''' logging problem can never change a visibility result; callers check the enable flag first so
    ''' the message strings are not even built when logging is off.
    ''' </summary>
    Private Sub LogVis(ByVal text As String)
        Try
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_KONTUR_PROCESSOR_LOG, KONTUR_LOG_FILE, "[FACE_VISIBILITY] " & text, KONTUR_LOG_FOLDER)
        Catch
        End Try
    End Sub

    Public Sub New(app As Inventor.Application)
        _app = app
        ' A radius of 0.000001 makes the rays practically thin, so a neighbouring face only counts
        ' as a hit if the ray really meets it.
        _rayRadius = 0.000001
    End Sub
    '''<summary> Проверяет, видна ли грань face </summary>
    Public Function IsFaceVisible(face As Inventor.Face, cam As Inventor.Camera) As Boolean

        ' The tests run from cheapest to most expensive, and the first one that sees the face
        ' decides; all of them share the same eye point.
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis($"START | surface={face.SurfaceType.ToString()}")

        ' A False from the orientation test ends the check with no ray cast at all.
        If Not BackFaceCull(face, cam) Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("RESULT=False | reason=BackFaceCull")
            Return False
        End If

        Dim eye As Inventor.Point = cam.Eye

        ' A single ray toward the face's own reference point; it is enough for most unobstructed
        ' faces.
        If TestPointVisibility(face.PointOnFace, face, eye) Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("RESULT=True | reason=PointOnFace")
            Return True
        End If

        ' УЗКОЕ ЛИЦО: Trim Round, Swivel, Tiny Face, PointOnFace не попал в него
        ' PointOnFace в Inventor может быть где угодно на поверхности, а не в центре видимой части.
        ' PointOnFace здесь могло не попасть в лицо, если:
        ' он попал на скошенную область
        ' он попал на ребро или округление
        ' он попал в узкую продольную полосу
        ' Проверяет четыре точки сетки по параметрам грани

        If TestFaceWithUVSampling(face, eye) Then
            ' Reached only when one of the four grid samples got a clear first hit on this face.
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("RESULT=True | reason=UVSampling")
            Return True
        End If

        ' Проверяет углы габаритного бокса грани
        If TestFaceWithScreenSpace(face, cam, eye) Then
            ' Last chance: nearest face points to the range-box corners, tried only for corners in
            ' front of the eye.
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("RESULT=True | reason=ScreenSpace")
            Return True
        End If

        ' At most 1 + 4 + 8 = 13 rays are cast before the face is declared hidden.
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("RESULT=False | reason=all visibility tests failed")
        Return False
    End Function

    'Проверяет не смотрит ли нормаль к точке на грань от нас
    Private Function BackFaceCull(face As Inventor.Face, cam As Inventor.Camera, Optional tol As Double = 0.001) As Boolean
        Dim tg As Inventor.TransientGeometry = _app.TransientGeometry
        Dim camToFigureVect As Inventor.Vector

        Dim camPt As Inventor.Point = cam.Eye
        ' The view direction runs from eye to target; viewDir is the same vector object as
        ' camToFigureVect, not a copy.
        camToFigureVect = camPt.VectorTo(cam.Target)
        camToFigureVect.Normalize()
        Dim viewDir As Inventor.Vector = camToFigureVect
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis($"BACKFACE_START | surface={face.SurfaceType.ToString()} | tol={tol.ToString("0.########")} | eye=({camPt.X.ToString("0.########")}, {camPt.Y.ToString("0.########")}, {camPt.Z.ToString("0.########")}) | target=({cam.Target.X.ToString("0.########")}, {cam.Target.Y.ToString("0.########")}, {cam.Target.Z.ToString("0.########")}) | viewDir=({viewDir.X.ToString("0.########")}, {viewDir.Y.ToString("0.########")}, {viewDir.Z.ToString("0.########")})")

        ' Only planes and cylinders get an orientation test; every other surface type passes
        ' straight on to ray casting.
        Select Case face.SurfaceType
            Case Inventor.SurfaceTypeEnum.kPlaneSurface

                Dim plane = DirectCast(face.Geometry, Inventor.Plane)
                Dim nUnit As Inventor.UnitVector = plane.Normal
                Dim n As Inventor.Vector = _app.TransientGeometry.CreateVector(nUnit.X, nUnit.Y, nUnit.Z)
                ' The dot product is only written to the log; the decision uses IsPerpendicularTo
                ' with the given tolerance, and its sign is not used.
                Dim dot As Double = n.X * camToFigureVect.X + n.Y * camToFigureVect.Y + n.Z * camToFigureVect.Z
                Dim isPerp As Boolean = n.IsPerpendicularTo(viewDir, tol)

                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis($"BACKFACE_PLANE | normal=({n.X.ToString("0.########")}, {n.Y.ToString("0.########")}, {n.Z.ToString("0.########")}) | dotNormalView={dot.ToString("0.########")} | absDotNormalView={Math.Abs(dot).ToString("0.########")} | isPerpendicular={isPerp.ToString()}")

                ' A plane is rejected only when seen edge-on: normal (0,0,1) with viewDir (1,0,0)
                ' is perpendicular and returns False, while a plane whose normal points away from
                ' the eye still passes.
                If isPerp Then
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("BACKFACE_RESULT=False | reason=plane normal perpendicular to viewDir")
                    Return False
                End If

                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("BACKFACE_RESULT=True | reason=plane passed")
                Return True

            Case Inventor.SurfaceTypeEnum.kCylinderSurface
                Dim cyl = DirectCast(face.Geometry, Inventor.Cylinder)
                Dim a As Inventor.UnitVector = cyl.AxisVector
                Dim dot As Double = a.X * camToFigureVect.X + a.Y * camToFigureVect.Y + a.Z * camToFigureVect.Z
                ' A cylinder is rejected when the view runs along its axis: eye (0,0,-10), target
                ' at the origin gives viewDir (0,0,1), parallel to axis (0,0,1), so the side wall
                ' is seen edge-on and the result is False.
                Dim isPar As Boolean = a.IsParallelTo(camToFigureVect.AsUnitVector(), tol)

                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis($"BACKFACE_CYLINDER | axis=({a.X.ToString("0.########")}, {a.Y.ToString("0.########")}, {a.Z.ToString("0.########")}) | dotAxisView={dot.ToString("0.########")} | absDotAxisView={Math.Abs(dot).ToString("0.########")} | isParallel={isPar.ToString()}")

                If isPar Then
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("BACKFACE_RESULT=False | reason=cylinder axis parallel to viewDir")
                    Return False
                End If

                ' No Return here; the cylinder case leaves the Select and reaches the final Return
                ' True.
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("BACKFACE_CYLINDER_PASS | reason=axis not parallel to viewDir")


            Case Else
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis($"BACKFACE_RESULT=True | reason=surface delegated to ray-casting | surface={face.SurfaceType.ToString()}")
                Return True

        End Select



        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis("BACKFACE_RESULT=True | reason=fall-through after cylinder pass")
        Return True
    End Function

    'Проверяет видимость точки: пуляем луч на грань
    Private Function TestPointVisibility(ByVal pt As Inventor.Point, ByVal face As Inventor.Face, ByVal eye As Inventor.Point) As Boolean
        ' The ray runs from the eye through the sample point, so a clear view means this face is
        ' the first thing it meets.
        Dim dirToPoint As Inventor.UnitVector = eye.VectorTo(pt).AsUnitVector()

        Dim hitEntities As Inventor.ObjectsEnumerator = Nothing
        Dim hitPoints As Inventor.ObjectsEnumerator = Nothing

        ' The search covers the whole body that owns the face, so other faces of the same body can
        ' block the ray; the trailing True asks for only the first hit.
        face.Parent.FindUsingRay(eye, dirToPoint, _rayRadius, hitEntities, hitPoints, True)

        'Первая найденная лучом грань должна быть нашей
        If hitEntities IsNot Nothing AndAlso hitEntities.Count > 0 AndAlso hitEntities(1) Is face Then
            Return True
        End If
        Return False
    End Function

    'Проверяет сетку точек по грани
    Private Function TestFaceWithUVSampling(ByVal face As Inventor.Face, ByVal eye As Inventor.Point) As Boolean
        'Сетка 2x2 по параметрам.
        Dim surfEval As Inventor.SurfaceEvaluator = face.Evaluator
        Dim tg As Inventor.TransientGeometry = _app.TransientGeometry

        Dim rangeRect As Inventor.Box2d = surfEval.ParamRangeRect

        Dim minU As Double = rangeRect.MinPoint.X
        Dim maxU As Double = rangeRect.MaxPoint.X
        Dim minV As Double = rangeRect.MinPoint.Y
        Dim maxV As Double = rangeRect.MaxPoint.Y
        ' Samples sit at the quarter and three-quarter points of each parameter range; for u from
        ' 0 to 4 that gives u = 1 and u = 3, so with v the grid has 4 points, none on the range
        ' border.
        Dim uVals As Double() = {minU + (maxU - minU) * 0.25, minU + (maxU - minU) * 0.75}
        Dim vVals As Double() = {minV + (maxV - minV) * 0.25, minV + (maxV - minV) * 0.75}

        For Each u As Double In uVals
            For Each v As Double In vVals
                Dim uv(1) As Double
                uv(0) = u
                uv(1) = v

                Dim p_e As Double() = New Double(2) {}
                Dim p As Inventor.Point
                ' Evaluates the underlying surface, which can extend past the face's trimmed
                ' boundary.
                surfEval.GetPointAtParam(uv, p_e)
                p = tg.CreatePoint(p_e(0), p_e(1), p_e(2))

                Dim pointOnFace As Inventor.Point

                ' A parameter inside the range rectangle may still fall in a trimmed-away area, so
                ' that point is first pulled back to the nearest point on the face.
                If surfEval.IsParamOnFace(uv) Then
                    pointOnFace = p
                Else
                    pointOnFace = face.GetClosestPointTo(p)
                End If

                If TestPointVisibility(pointOnFace, face, eye) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    'Проверяет углы габаритного бокса грани
    Private Function TestFaceWithScreenSpace(face As Inventor.Face, cam As Inventor.Camera, eye As Inventor.Point) As Boolean
        Dim tg = _app.TransientGeometry

        ' 1) Восстанавливаем ориентацию камеры в Inventor 
        Dim viewDir As Inventor.UnitVector = eye.VectorTo(cam.Target).AsUnitVector()
        Dim up As Inventor.UnitVector = cam.UpVector
        Dim right As Inventor.UnitVector = viewDir.CrossProduct(up)
        ' The range box is axis-aligned, so its corners usually lie off the face and only guide
        ' where to look.
        Dim rangeBox As Inventor.Box = face.Evaluator.RangeBox

        ' Проверяем 8 углов рэндж бокса   
        Dim pts() As Inventor.Point = {
             tg.CreatePoint(rangeBox.MinPoint.X, rangeBox.MinPoint.Y, rangeBox.MinPoint.Z),
             tg.CreatePoint(rangeBox.MinPoint.X, rangeBox.MinPoint.Y, rangeBox.MaxPoint.Z),
             tg.CreatePoint(rangeBox.MinPoint.X, rangeBox.MaxPoint.Y, rangeBox.MinPoint.Z),
             tg.CreatePoint(rangeBox.MinPoint.X, rangeBox.MaxPoint.Y, rangeBox.MaxPoint.Z),
             tg.CreatePoint(rangeBox.MaxPoint.X, rangeBox.MinPoint.Y, rangeBox.MinPoint.Z),
             tg.CreatePoint(rangeBox.MaxPoint.X, rangeBox.MinPoint.Y, rangeBox.MaxPoint.Z),
             tg.CreatePoint(rangeBox.MaxPoint.X, rangeBox.MaxPoint.Y, rangeBox.MinPoint.Z),
             tg.CreatePoint(rangeBox.MaxPoint.X, rangeBox.MaxPoint.Y, rangeBox.MaxPoint.Z)
           }

        For Each pt As Inventor.Point In pts
            Dim dirToPt As Inventor.UnitVector = eye.VectorTo(pt).AsUnitVector()
            Dim dotToView As Double = dirToPt.DotProduct(viewDir)

            ' A positive dot product keeps corners in the half-space in front of the eye; dirToPt
            ' (0,0,1) against viewDir (0,0,-1) gives -1 and is skipped.
            If dotToView > 0.0 Then ' точка перед камерой
                ' Projecting the corner onto the face gives a real face point to aim the ray at.
                Dim pointOnFace As Inventor.Point = face.GetClosestPointTo(pt)

                If TestPointVisibility(pointOnFace, face, eye) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ' Проверка видимости ребра
    Public Function IsEdgeVisible(edge As Inventor.Edge, cam As Inventor.Camera) As Boolean
        ' Missing input counts as not visible instead of raising an error.
        If edge Is Nothing OrElse cam Is Nothing Then Return False

        Try
            ' Получаем родительское тело
            Dim body As Inventor.SurfaceBody = edge.Parent

            ' Если Parent не Body (например, у рейла), ищем через грани
            If body Is Nothing Then
                ' Falls back to the body of the first adjacent face that has one.
                For Each face As Inventor.Face In edge.Faces
                    body = face.Parent
                    If body IsNot Nothing Then Exit For
                Next
            End If

            ' Если не нашли тело — skip
            If body Is Nothing Then Return False

            ' Evaluator ребра
            Dim edgeEvaluator As Inventor.CurveEvaluator = edge.Evaluator
            If edgeEvaluator Is Nothing Then Return False

            ' Берём параметры ребра
            Dim p0 As Double = 0.0
            Dim p1 As Double = 0.0
            ' GetParamExtents fills p0 and p1 through its ByRef arguments.
            edgeEvaluator.GetParamExtents(p0, p1)

            ' A zero-length parameter range would put every sample on the same point, so such an
            ' edge is treated as not visible.
            If Math.Abs(p1 - p0) <= 0.0000001 Then Return False

            ' Берём точки для рейкаста
            Dim numSamples As Integer = 16
            For i As Integer = 0 To numSamples - 1
                ' Takes the midpoints of 16 equal slices; for p0 = 0 and p1 = 1 the parameters are
                ' 0.03125, 0.09375, up to 0.96875, so the edge's end vertices are never sampled.
                Dim t As Double = (i + 0.5) / numSamples
                Dim param As Double = p0 + (p1 - p0) * t
                Dim pt(0) As Double
                Dim point(0 To 2) As Double
                pt(0) = param
                ' The evaluator takes one parameter and returns x, y, z in point.
                edgeEvaluator.GetPointAtParam(pt, point)
                Dim samplePoint As Inventor.Point = _app.TransientGeometry.CreatePoint(point(0), point(1), point(2))

                ' Первый луч
                If IsPointFirstRayHit(samplePoint, body, cam.Eye) Then
                    Return True
                End If
            Next

        Catch ex As Exception
            ' Any exception during sampling is logged and leads to the False below.
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogVis($"EDGE_VISIBILITY_FAIL | err={ex.GetType().Name}: {ex.Message}")
        End Try

        Return False
    End Function

    Private Function IsPointFirstRayHit(samplePoint As Inventor.Point, body As Inventor.SurfaceBody,
                                eye As Inventor.Point) As Boolean
        ' Missing input counts as not hit.
        If samplePoint Is Nothing OrElse body Is Nothing OrElse eye Is Nothing Then Return False

        Try
            Dim dir As Inventor.Vector = eye.VectorTo(samplePoint)
            ' A sample at the eye itself has no ray direction, so it counts as not hit.
            If dir.Length <= 0.0000001 Then Return False
            dir.Normalize()

            Dim hitEntities As Inventor.ObjectsEnumerator = Nothing
            Dim hitPoints As Inventor.ObjectsEnumerator = Nothing

            ' Поиск по рэйкасту
            body.FindUsingRay(eye, dir.AsUnitVector(), _rayRadius, hitEntities, hitPoints, True)

            ' Unlike the face test, this compares hit positions, not entities, because an edge
            ' lies on two faces and either one may be reported as the first hit.
            If hitPoints Is Nothing OrElse hitPoints.Count = 0 Then
                Return False
            End If

            ' hitPoints is 1-based; item 1 is the hit nearest to the eye.
            Dim firstHitPoint As Inventor.Point = TryCast(hitPoints(1), Inventor.Point)
            If firstHitPoint Is Nothing Then
                Return False
            End If

            ' Сравниваем только ТОЧКУ
            Return firstHitPoint.DistanceTo(samplePoint) <= 0.002

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any edge of any loop of the face passes IsEdgeVisible; an exception
    ''' while walking the loops yields False.
    ''' </summary>
    Private Function TestFaceEdgesVisibility(face As Inventor.Face, cam As Inventor.Camera) As Boolean
        If face Is Nothing OrElse cam Is Nothing Then Return False

        Try
            For Each edgeLoop As Inventor.EdgeLoop In face.EdgeLoops
                For Each edge As Inventor.Edge In edgeLoop.Edges
                    ' Each edge shared with a neighbouring face is tested again for every face
                    ' that owns it.
                    If IsEdgeVisible(edge, cam) = True Then
                        Return True
                    End If
                Next
            Next
        Catch
        End Try

        Return False
    End Function

End Class
