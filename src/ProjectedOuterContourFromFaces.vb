Imports Inventor

''' <summary>
''' Obrys wybranych ścian rzutowany na płaszczyznę największej płaskiej z nich. Ściana widziana
''' krawędzią (rzut bez pola) niczego nie ogranicza. Krawędź należąca do dwóch pozostałych ścian
''' leży wewnątrz obrysu; krawędzie należące do jednej ściany składają się w pętle, a krawędzie
''' o tym samym rzucie (góra i dół płyty) liczą się raz. Największa pętla to obrys zewnętrzny.
''' Po odfiltrowaniu punktów zbyt bliskich i współliniowych (tolerancja jako część przekątnej
''' obrysu) obrys jest porównywany z najmniejszym prostokątem, który go obejmuje.
''' </summary>
Public Class ProjectedOuterContourFromFaces

    ''' <summary>
    ''' Extract fills this. Each loop is a list of 3D model points, and OuterLoop is the loop with
    ''' the largest absolute projected area. When the rectangle step exits early, the rectangle
    ''' fields keep their defaults of False and 0.
    ''' </summary>
    Public Class ContourLoopsResult
        ''' <summary>Odfiltrowane punkty obrysu zewnętrznego (3D, na krawędziach modelu).</summary>
        Public Property OuterLoop As List(Of Point)
        ''' <summary>Wszystkie pętle przed filtrowaniem, zewnętrzna pierwsza.</summary>
        Public Property AllLoops As New List(Of List(Of Point))
        ''' <summary>Odfiltrowane punkty wszystkich pętli.</summary>
        Public Property FilteredPoints As New List(Of Point)
        ''' <summary>
        ''' True when any edge chained into the outer loop is not a line segment.
        ''' </summary>
        Public Property HasCurvedOuterLoop As Boolean
        ''' <summary>
        ''' Set only when AnalizujProstokat finds a bounding rectangle with positive area. Without
        ''' it, fill ratio, support count and IsRectangleLikeOuterLoop stay at their defaults.
        ''' </summary>
        Public Property RectangleAnalysisValid As Boolean
        Public Property IsRectangleLikeOuterLoop As Boolean
        ''' <summary>Pole obrysu przez pole najmniejszego obejmującego prostokąta.</summary>
        Public Property RectangleFillRatio As Double
        ''' <summary>Liczba punktów obrysu leżących na bokach tego prostokąta.</summary>
        Public Property RectangleSupportCount As Integer
    End Class

    ''' <summary>Obrys wypełniający co najmniej tyle prostokąta jest "prawie prostokątem".</summary>
    Private Const RECTANGLE_FILL_MIN As Double = 0.95
    ''' <summary>
    ''' A curved edge is sampled at CURVE_SAMPLES + 1 points (indices 0 to 16), evenly spaced in
    ''' curve parameter, so its midpoint sample is index 8.
    ''' </summary>
    Private Const CURVE_SAMPLES As Integer = 16
    ''' <summary>
    ''' The name is assigned inside its own Try. If assignment fails, the sketch keeps the name
    ''' Inventor gave it.
    ''' </summary>
    Private Const SKETCH_NAME As String = "ROBO_KONTUR_OBRYS"

    ''' <summary>
    ''' Points and Uv are parallel: Uv(k) is the (u, v) projection of Points(k). A line edge has 2
    ''' entries and a curved edge has 17.
    ''' </summary>
    Private Class EdgeTrace
        Public Points As New List(Of Point)
        Public Uv As New List(Of Double())
        Public IsCurved As Boolean
    End Class

    Private ReadOnly _app As Inventor.Application
    Private ReadOnly _tol2DofDiag As Double
    Private ReadOnly _deleteSketch As Boolean

    ''' <summary>
    ''' tol2DofDiag: tolerancja jako część przekątnej obrysu. Bez deleteSketch obrys zostaje w
    ''' modelu jako szkic ROBO_KONTUR_OBRYS na ścianie bazowej (do podglądu).
    ''' </summary>
    Public Sub New(app As Inventor.Application, tol2DofDiag As Double, deleteSketch As Boolean)
        _app = app
        ' A negative ratio becomes 0. Extract then still floors the absolute tolerance at 1e-6.
        _tol2DofDiag = Math.Max(0.0, tol2DofDiag)
        _deleteSketch = deleteSketch
    End Sub

    ''' <summary>
    ''' Returns Nothing when there are no faces, no planar face, no projectable edge, no edge owned
    ''' by exactly one counted face, or no closed loop.
    ''' </summary>
    Public Function Extract(faces As ObjectCollection, compDef As ComponentDefinition, isSheet As Boolean) As ContourLoopsResult
        If faces Is Nothing OrElse faces.Count = 0 Then Return Nothing

        Dim unique As New List(Of Face)
        For Each o As Object In faces
            Dim f As Face = TryCast(o, Face)
            ' Duplicates are dropped by reference or by equal TransientKey, so a face passed twice
            ' counts once.
            If f IsNot Nothing AndAlso Not unique.Any(Function(x) x Is f OrElse CLng(x.TransientKey) = CLng(f.TransientKey)) Then unique.Add(f)
        Next

        ' The base plane is the planar face with the largest area. PoleSciany returns 0 on
        ' failure, so such a face sorts last.
        Dim baseFace As Face = unique.Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kPlaneSurface).
            OrderByDescending(Function(f) PoleSciany(f)).FirstOrDefault()
        If baseFace Is Nothing Then Return Nothing

        Dim plane As Plane = baseFace.Geometry
        Dim n = Norm(New Double() {plane.Normal.X, plane.Normal.Y, plane.Normal.Z})
        Dim o0 As Double() = {plane.RootPoint.X, plane.RootPoint.Y, plane.RootPoint.Z}
        ' The helper axis is X unless the normal is within about 26 degrees of X, where the cross
        ' product would be small. Example: n = (0,0,1) gives u = (0,-1,0) and v = (1,0,0). This
        ' makes a right-handed orthonormal frame on the plane.
        Dim u = Norm(Cross(If(Math.Abs(n(0)) < 0.9, New Double() {1, 0, 0}, New Double() {0, 1, 0}), n))
        Dim v = Cross(n, u)

        ' Each edge projected once; the tolerance from all of them.
        Dim traced As New Dictionary(Of Long, EdgeTrace)
        ' faceKeys has the same order as unique. Each entry lists that face's distinct edge keys,
        ' including edges whose trace is Nothing.
        Dim faceKeys As New List(Of List(Of Long))
        For Each f In unique
            Dim keys As New List(Of Long)
            For Each oLoop As EdgeLoop In f.EdgeLoops
                For Each e As Edge In oLoop.Edges
                    Dim key As Long = CLng(e.TransientKey)
                    If Not keys.Contains(key) Then keys.Add(key)
                    If Not traced.ContainsKey(key) Then traced(key) = SledzKrawedz(e, o0, u, v)
                Next
            Next
            faceKeys.Add(keys)
        Next
        Dim all = traced.Values.Where(Function(t) t IsNot Nothing).SelectMany(Function(t) t.Uv).ToList()
        If all.Count = 0 Then Return Nothing
        ' diag is the diagonal of the (u, v) bounding box of every projected sample. Example: a
        ' 300 by 400 extent gives diag 500, and a ratio of 0.001 gives tol 0.5.
        Dim diag As Double = Math.Sqrt((all.Max(Function(p) p(0)) - all.Min(Function(p) p(0))) ^ 2 + (all.Max(Function(p) p(1)) - all.Min(Function(p) p(1))) ^ 2)
        Dim tol As Double = Math.Max(0.000001, _tol2DofDiag * diag)

        ' A face seen edge-on projects to a line and bounds nothing. Of the others, an edge of two
        ' chosen faces lies inside the outline; only edges of one face bound it.
        Dim counts As New Dictionary(Of Long, Integer)
        For Each keys In faceKeys
            Dim own = keys.Select(Function(k) traced(k)).Where(Function(t) t IsNot Nothing).ToList()
            ' A face counts only if its own edges close into a loop with absolute area above tol
            ' times diag. With tol 0.5 and diag 500 that area must exceed 250. Edges of skipped
            ' faces get no count at all.
            If Not ZlozPetle(own, tol).Any(Function(l) Math.Abs(Pole(l.Item2)) > tol * diag) Then Continue For
            For Each key In keys
                counts(key) = If(counts.ContainsKey(key), counts(key), 0) + 1
            Next
        Next

        ' Edges of different faces projected onto one curve (the top's and the bottom's) are one.
        Dim traces As New List(Of EdgeTrace)
        For Each kv In counts
            Dim t = traced(kv.Key)
            ' A count of 2 means two counted faces share the edge. Of several edges with the same
            ' projection, only the first in dictionary order is kept.
            If kv.Value <> 1 OrElse t Is Nothing OrElse traces.Any(Function(x) TenSamRzut(x, t, tol)) Then Continue For
            traces.Add(t)
        Next
        If traces.Count = 0 Then Return Nothing

        Dim loops = ZlozPetle(traces, tol)
        If loops.Count = 0 Then Return Nothing
        ' Sorted by absolute area because loop orientation depends on chaining order, which makes
        ' the signed area positive or negative.
        loops = loops.OrderByDescending(Function(l) Math.Abs(Pole(l.Item2))).ToList()

        Dim result As New ContourLoopsResult()
        For Each l In loops
            result.AllLoops.Add(l.Item1)
        Next

        ' Filtering works on copies, so AllLoops keeps the unfiltered points. Only the outer
        ' loop's filtered (u, v) feeds the rectangle analysis.
        For i As Integer = 0 To loops.Count - 1
            Dim pts = New List(Of Point)(loops(i).Item1)
            Dim uv = New List(Of Double())(loops(i).Item2)
            Filtruj(pts, uv, tol)
            result.FilteredPoints.AddRange(pts)
            If i = 0 Then
                result.OuterLoop = pts
                result.HasCurvedOuterLoop = loops(0).Item3
                AnalizujProstokat(result, uv, tol)
            End If
        Next

        If Not _deleteSketch Then ZostawSzkic(compDef, baseFace, result.OuterLoop)

        RoboLog.LogLineToFileIf(RoboLog.ENABLE_KONTUR_PROCESSOR_LOG, "ROBO_KONTUR_log.txt",
            "OUTER CONTOUR | isSheet=" & isSheet.ToString() & " | faces=" & unique.Count & " | loops=" & loops.Count & " | outer=" & result.OuterLoop.Count &
            " | curved=" & result.HasCurvedOuterLoop.ToString() & " | fill=" & result.RectangleFillRatio.ToString("0.####", Globalization.CultureInfo.InvariantCulture) &
            " | supports=" & result.RectangleSupportCount & " | rectangleLike=" & result.IsRectangleLikeOuterLoop.ToString(), "ROBODRAW")
        Return result
    End Function

    ''' <summary>
    ''' Line edges use their two vertex points. Curved edges are sampled through the evaluator.
    ''' Nothing is returned for a zero parameter range or for a line whose projection is a point.
    ''' </summary>
    Private Function SledzKrawedz(e As Edge, o0 As Double(), u As Double(), v As Double()) As EdgeTrace
        Dim t As New EdgeTrace With {.IsCurved = e.GeometryType <> CurveTypeEnum.kLineSegmentCurve}
        If Not t.IsCurved Then
            t.Points.Add(e.StartVertex.Point)
            t.Points.Add(e.StopVertex.Point)
        Else
            Dim ev As CurveEvaluator = e.Evaluator
            Dim p0 As Double = 0.0, p1 As Double = 0.0
            ev.GetParamExtents(p0, p1)
            If Math.Abs(p1 - p0) <= 0.0000001 Then Return Nothing
            For i As Integer = 0 To CURVE_SAMPLES
                Dim param() As Double = {p0 + (p1 - p0) * i / CURVE_SAMPLES}
                Dim xyz(2) As Double
                ev.GetPointAtParam(param, xyz)
                t.Points.Add(_app.TransientGeometry.CreatePoint(xyz(0), xyz(1), xyz(2)))
            Next
        End If

        For Each p In t.Points
            ' Projection is the offset from the plane's root point, dotted with u and with v.
            Dim d = {p.X - o0(0), p.Y - o0(1), p.Z - o0(2)}
            t.Uv.Add({Dot(d, u), Dot(d, v)})
        Next
        ' An edge along the projection direction projects to a point and bounds nothing.
        If Dist(t.Uv.First(), t.Uv.Last()) <= 0.0000001 AndAlso Not t.IsCurved Then Return Nothing
        Return t
    End Function

    ''' <summary>Ten sam rzut: końce (w dowolnej kolejności) i środek w tolerancji.</summary>
    Private Shared Function TenSamRzut(a As EdgeTrace, b As EdgeTrace, tol As Double) As Boolean
        ' Sample counts must match, so a line never matches a curve.
        If a.Uv.Count <> b.Uv.Count Then Return False
        Dim same = (Dist(a.Uv.First(), b.Uv.First()) <= tol AndAlso Dist(a.Uv.Last(), b.Uv.Last()) <= tol) OrElse
                   (Dist(a.Uv.First(), b.Uv.Last()) <= tol AndAlso Dist(a.Uv.Last(), b.Uv.First()) <= tol)
        ' Count \ 2 is index 1 (the end point) for a line and index 8 for a curve, so lines are
        ' compared by their ends only.
        Return same AndAlso Dist(a.Uv(a.Uv.Count \ 2), b.Uv(b.Uv.Count \ 2)) <= tol
    End Function

    ''' <summary>Łączy odcinki koniec do początku (odwracając w razie potrzeby) w zamknięte pętle.</summary>
    Private Shared Function ZlozPetle(traces As List(Of EdgeTrace), tol As Double) As List(Of Tuple(Of List(Of Point), List(Of Double()), Boolean))
        ' Greedy chaining: each pass takes the first unused trace and appends any unused trace
        ' touching the open end within tol. Traces used in a chain that never closes are discarded
        ' with it.
        Dim result As New List(Of Tuple(Of List(Of Point), List(Of Double()), Boolean))
        Dim unused As New List(Of EdgeTrace)(traces)

        While unused.Count > 0
            Dim first = unused(0)
            unused.RemoveAt(0)
            Dim pts As New List(Of Point)(first.Points)
            Dim uv As New List(Of Double())(first.Uv)
            Dim curved As Boolean = first.IsCurved

            Do While Dist(uv.First(), uv.Last()) > tol
                Dim endUv = uv.Last()
                Dim nextTrace = unused.FirstOrDefault(Function(t) Dist(t.Uv.First(), endUv) <= tol OrElse Dist(t.Uv.Last(), endUv) <= tol)
                If nextTrace Is Nothing Then Exit Do
                unused.Remove(nextTrace)
                Dim np As New List(Of Point)(nextTrace.Points)
                Dim nuv As New List(Of Double())(nextTrace.Uv)
                ' When the candidate touches by its last point, both lists are reversed so it
                ' continues from the chain's end.
                If Dist(nuv.First(), endUv) > tol Then np.Reverse() : nuv.Reverse()
                ' Skip(1) drops the joint point already present as the chain's end.
                pts.AddRange(np.Skip(1))
                uv.AddRange(nuv.Skip(1))
                curved = curved OrElse nextTrace.IsCurved
            Loop

            If Dist(uv.First(), uv.Last()) > tol Then Continue While
            ' The closing point duplicates the first one. Example: a full circle edge closes at
            ' once, and its 17 samples become 16.
            pts.RemoveAt(pts.Count - 1)
            uv.RemoveAt(uv.Count - 1)
            If uv.Count >= 3 Then result.Add(Tuple.Create(pts, uv, curved))
        End While

        Return result
    End Function

    ''' <summary>Usuwa punkty bliższe niż tol od poprzedniego i leżące na prostej sąsiadów.</summary>
    Private Shared Sub Filtruj(pts As List(Of Point), uv As List(Of Double()), tol As Double)
        ' Passes repeat until one removes nothing. The loop never shrinks below 3 points. Walking
        ' indices backwards keeps earlier indices valid after RemoveAt.
        Dim changed As Boolean = True
        While changed AndAlso uv.Count > 3
            changed = False
            For i As Integer = uv.Count - 1 To 0 Step -1
                If uv.Count <= 3 Then Exit For
                Dim a = uv((i - 1 + uv.Count) Mod uv.Count), b = uv(i), c = uv((i + 1) Mod uv.Count)
                Dim ac As Double = Dist(a, c)
                ' off is b's perpendicular distance from line a–c (cross product over |ac|).
                ' Example: a = (0,0), c = (10,0), b = (5,0.2) gives 2/10 = 0.2, so b is removed
                ' when tol is 0.5. When a and c coincide, the distance to a is used instead.
                Dim off As Double = If(ac <= tol, Dist(a, b), Math.Abs((c(0) - a(0)) * (b(1) - a(1)) - (c(1) - a(1)) * (b(0) - a(0))) / ac)
                If Dist(a, b) <= tol OrElse off <= tol Then
                    pts.RemoveAt(i)
                    uv.RemoveAt(i)
                    changed = True
                End If
            Next
        End While
    End Sub

    ''' <summary>Najmniejszy prostokąt obejmujący (kierunki boków obrysu) i wypełnienie go obrysem.</summary>
    Private Shared Sub AnalizujProstokat(result As ContourLoopsResult, uv As List(Of Double()), tol As Double)
        ' Each loop edge longer than tol is tried as a rectangle side direction. The direction
        ' with the smallest product of extents wins. Example: an axis-aligned 10 by 5 outline
        ' gives area 50, fill 1.0, so it is rectangle-like.
        If uv.Count < 3 Then Exit Sub
        Dim bestArea As Double = Double.MaxValue
        Dim bestD As Double() = Nothing

        For i As Integer = 0 To uv.Count - 1
            Dim a = uv(i), b = uv((i + 1) Mod uv.Count)
            Dim len As Double = Dist(a, b)
            If len <= tol Then Continue For
            Dim d = {(b(0) - a(0)) / len, (b(1) - a(1)) / len}
            Dim area As Double = Zakres(uv, d) * Zakres(uv, {-d(1), d(0)})
            If area < bestArea Then bestArea = area : bestD = d
        Next
        ' Exits when every edge is at most tol long, or when the best rectangle has zero area, as
        ' for a collinear outline.
        If bestD Is Nothing OrElse bestArea <= 0.0 Then Exit Sub

        result.RectangleAnalysisValid = True
        result.RectangleFillRatio = Math.Abs(Pole(uv)) / bestArea
        result.IsRectangleLikeOuterLoop = result.RectangleFillRatio >= RECTANGLE_FILL_MIN

        Dim e = {-bestD(1), bestD(0)}
        ' su and sv are the point coordinates in the winning rectangle's frame. A corner point
        ' counts once even though it touches two sides.
        Dim su = uv.Select(Function(p) p(0) * bestD(0) + p(1) * bestD(1)).ToList()
        Dim sv = uv.Select(Function(p) p(0) * e(0) + p(1) * e(1)).ToList()
        Dim supportTol As Double = Math.Max(tol, 0.000001)
        For i As Integer = 0 To uv.Count - 1
            If Math.Abs(su(i) - su.Min()) <= supportTol OrElse Math.Abs(su(i) - su.Max()) <= supportTol OrElse
               Math.Abs(sv(i) - sv.Min()) <= supportTol OrElse Math.Abs(sv(i) - sv.Max()) <= supportTol Then
                result.RectangleSupportCount += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' The sketch is placed on baseFace, and each filtered 3D point is projected into it.
    ''' Consecutive points are joined, with the last wrapping to the first. Any failure is only
    ''' logged.
    ''' </summary>
    Private Sub ZostawSzkic(compDef As ComponentDefinition, baseFace As Face, pts As List(Of Point))
        If compDef Is Nothing OrElse pts Is Nothing OrElse pts.Count < 2 Then Exit Sub
        Try
            Dim sketch As PlanarSketch = compDef.Sketches.Add(baseFace)
            Try : sketch.Name = SKETCH_NAME : Catch : End Try
            For i As Integer = 0 To pts.Count - 1
                sketch.SketchLines.AddByTwoPoints(sketch.ModelToSketchSpace(pts(i)), sketch.ModelToSketchSpace(pts((i + 1) Mod pts.Count)))
            Next
        Catch ex As Exception
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_KONTUR_PROCESSOR_LOG, "ROBO_KONTUR_log.txt", "OUTER CONTOUR SKETCH FAIL | " & ex.Message, "ROBODRAW")
        End Try
    End Sub

    ''' <summary>
    ''' An area the evaluator cannot give becomes 0.
    ''' </summary>
    Private Shared Function PoleSciany(f As Face) As Double
        Try
            Return CDbl(f.Evaluator.Area)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Width of the point set along d, with d expected to be a unit vector.
    ''' </summary>
    Private Shared Function Zakres(uv As List(Of Double()), d As Double()) As Double
        Dim s = uv.Select(Function(p) p(0) * d(0) + p(1) * d(1)).ToList()
        Return s.Max() - s.Min()
    End Function

    ''' <summary>
    ''' Shoelace formula, signed: positive for counter-clockwise order in (u, v). Example: the unit
    ''' square (0,0), (1,0), (1,1), (0,1) gives 2/2 = 1.
    ''' </summary>
    Private Shared Function Pole(uv As List(Of Double())) As Double
        Dim a As Double = 0.0
        For i As Integer = 0 To uv.Count - 1
            Dim p = uv(i), q = uv((i + 1) Mod uv.Count)
            a += p(0) * q(1) - q(0) * p(1)
        Next
        Return a / 2.0
    End Function

    ''' <summary>
    ''' Uses only the first two components, so it measures in the (u, v) plane.
    ''' </summary>
    Private Shared Function Dist(a As Double(), b As Double()) As Double
        Return Math.Sqrt((a(0) - b(0)) ^ 2 + (a(1) - b(1)) ^ 2)
    End Function

    Private Shared Function Dot(a As Double(), b As Double()) As Double
        Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
    End Function

    Private Shared Function Cross(a As Double(), b As Double()) As Double()
        Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
    End Function

    Private Shared Function Norm(a As Double()) As Double()
        Dim l As Double = Math.Sqrt(Dot(a, a))
        Return {a(0) / l, a(1) / l, a(2) / l}
    End Function

End Class
