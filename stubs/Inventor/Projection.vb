' Stand-in for Autodesk Inventor's API: what a drawing view shows of its model, by plain orthographic
' projection (no hidden-line removal, no kernel): each model edge seen along the view's direction,
' times the view's scale, placed at the view's position, as a drawing curve that keeps its edge; an added
' cylinder's wall seen side-on shows its two outline lines, curves of the face.
' A section view shows the part where the plane of its sketch's line cuts it; beyond a cutting line's end that a
' jog of the sketch meets (a half section) it shows the part uncut, as a plain view does. The view's size is the
' model's range seen the same way (a section's: of what lies behind its cut). Geometry intents and the
' sheet's annotations (dimensions, hole tables, parts lists, origin indicators) are made on those curves.
Namespace Inventor

    Partial Public Class DrawingView
        ' The model's axes on the sheet: U to the right, V up, W towards the viewer.
        Friend U As Double() = {1, 0, 0}, V As Double() = {0, 1, 0}, W As Double() = {0, 0, 1}
        Friend _cu, _cv As Double
        Private ReadOnly _curves As New Dictionary(Of Object, DrawingCurve)

        ' The stand-in computes a view when it is made: it is always up to date.
        Public ReadOnly Property IsUpdateComplete As Boolean = True

        Private Shared Function Dot(a As Double(), b As Double()) As Double
            Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
        End Function

        Private Shared Function Cross(a As Double(), b As Double()) As Double()
            Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
        End Function

        Private Shared Function Neg(a As Double()) As Double()
            Return {-a(0), -a(1), -a(2)}
        End Function

        ' Looks at the model with u to the right and v up (its camera's eye towards the viewer); the
        ' view's size becomes the model's range so seen.
        Friend Sub LookAlong(uAxis As Double(), vAxis As Double())
            U = uAxis : V = vAxis : W = Cross(uAxis, vAxis)
            Camera = New Camera() With {.Eye = New Point(W(0), W(1), W(2)), .Target = New Point(0, 0, 0), .UpVector = New UnitVector(V(0), V(1), V(2))}
            Dim box = Range()
            If box Is Nothing Then Return
            ModelWidth = box(1) - box(0) : ModelHeight = box(3) - box(2)
            _cu = (box(0) + box(1)) / 2 : _cv = (box(2) + box(3)) / 2
        End Sub

        Friend Sub LookAs(orientation As ViewOrientationTypeEnum)
            If orientation = ViewOrientationTypeEnum.kIsoTopRightViewOrientation Then
                Dim s2 = Math.Sqrt(2), s6 = Math.Sqrt(6)
                LookAlong({1 / s2, 0, -1 / s2}, {-1 / s6, 2 / s6, -1 / s6})
            ElseIf orientation = ViewOrientationTypeEnum.kCurrentViewOrientation AndAlso ReferencedDocument?.Window IsNot Nothing Then
                ' As the model's window shows it: from its camera's eye towards its target, its up vector up.
                Dim cam = CType(ReferencedDocument.Window.GetValue("Camera"), Camera)
                Dim e As Point = cam.Eye, t As Point = cam.Target, u As UnitVector = cam.UpVector
                Dim w = Unit({e.X - t.X, e.Y - t.Y, e.Z - t.Z})
                Dim up = {u.X, u.Y, u.Z}, d = Dot(up, w)
                Dim v = Unit({up(0) - d * w(0), up(1) - d * w(1), up(2) - d * w(2)})
                LookAlong(Cross(v, w), v)
            Else
                LookAlong({1, 0, 0}, {0, 1, 0})
            End If
        End Sub

        ' A view projected from its parent towards the side it is placed on (third angle).
        Friend Sub LookFrom(parent As DrawingView)
            Dim dx = Position.X - parent.Position.X, dy = Position.Y - parent.Position.Y
            If Math.Abs(dx) < 0.000001 AndAlso Math.Abs(dy) < 0.000001 Then
                LookAlong(parent.U, parent.V)
            ElseIf Math.Min(Math.Abs(dx), Math.Abs(dy)) > 0.5 * Math.Max(Math.Abs(dx), Math.Abs(dy)) Then
                ' Placed diagonally: an isometric view, the eye moved towards that corner.
                Dim sx = Math.Sign(dx), sy = Math.Sign(dy)
                Dim e = {parent.W(0) + sx * parent.U(0) + sy * parent.V(0), parent.W(1) + sx * parent.U(1) + sy * parent.V(1), parent.W(2) + sx * parent.U(2) + sy * parent.V(2)}
                Dim k = Dot(parent.V, e) / Dot(e, e)
                Dim up = {parent.V(0) - k * e(0), parent.V(1) - k * e(1), parent.V(2) - k * e(2)}
                Dim lu = Math.Sqrt(Dot(up, up)), le = Math.Sqrt(Dot(e, e))
                up = {up(0) / lu, up(1) / lu, up(2) / lu} : e = {e(0) / le, e(1) / le, e(2) / le}
                LookAlong(Cross(up, e), up)
            ElseIf Math.Abs(dx) >= Math.Abs(dy) Then
                LookAlong(If(dx > 0, Neg(parent.W), parent.W), parent.V)
            Else
                LookAlong(parent.U, If(dy > 0, Neg(parent.W), parent.W))
            End If
        End Sub

        ' An auxiliary view: looks square at the parent's curve from the side it is placed on. The curve
        ' keeps its direction on the sheet; the parent's line of sight points back towards the curve.
        Friend Sub LookSquareAt(parent As DrawingView, curve As DrawingCurve)
            Dim ex = curve.EndPoint.X - curve.StartPoint.X, ey = curve.EndPoint.Y - curve.StartPoint.Y, l = Math.Sqrt(ex * ex + ey * ey)
            ex /= l : ey /= l
            Dim nx = -ey, ny = ex
            If (Position.X - curve.MidPoint.X) * nx + (Position.Y - curve.MidPoint.Y) * ny < 0 Then nx = -nx : ny = -ny
            Dim e = {ex * parent.U(0) + ey * parent.V(0), ex * parent.U(1) + ey * parent.V(1), ex * parent.U(2) + ey * parent.V(2)}
            LookAlong({ex * e(0) - nx * parent.W(0), ex * e(1) - nx * parent.W(1), ex * e(2) - nx * parent.W(2)},
                      {ey * e(0) - ny * parent.W(0), ey * e(1) - ny * parent.W(1), ey * e(2) - ny * parent.W(2)})
        End Sub

        ' A view of a sheet metal part's flat pattern (made with SheetMetalFoldedModel False, and the views
        ' projected from it) shows the laid-out sheet and its bend lines.
        Friend Flat As Boolean

        Private ReadOnly Property FlatPattern As FlatPattern
            Get
                Dim fp = TryCast(TryCast(ReferencedDocument, PartDocument)?.ComponentDefinition, SheetMetalComponentDefinition)?.FlatPattern
                If fp Is Nothing Then Throw New InvalidOperationException("The model has no flat pattern.")
                Return fp
            End Get
        End Property

        ' Looks at the flat pattern's top face, the sheet's Y (or Z) axis up.
        Friend Sub LookAtFlat()
            Dim fp = FlatPattern
            If fp.TopFace Is Nothing Then Throw New InvalidOperationException("The flat pattern has no top face.")
            Dim up As Double() = If(Math.Abs(fp.Up(1)) > 0.9, {0.0, 0.0, 1.0}, {0.0, 1.0, 0.0})
            LookAlong(Cross(up, fp.Up), up)
        End Sub

        ' The model's edges, each with the transformation of the occurrence that holds it.
        Friend Function ModelEdges() As List(Of KeyValuePair(Of Edge, Matrix))
            Dim found As New List(Of KeyValuePair(Of Edge, Matrix))
            If Flat Then
                For Each b As SurfaceBody In DirectCast(FlatPattern.SurfaceBodies(), IEnumerable)
                    found.AddRange(DirectCast(b.Edges, IEnumerable).Cast(Of Edge)().Select(Function(e) New KeyValuePair(Of Edge, Matrix)(e, Nothing)))
                Next
                found.AddRange(FlatPattern.BendLines.Select(Function(e) New KeyValuePair(Of Edge, Matrix)(e, Nothing)))
                Return found
            End If
            CollectEdges(ReferencedDocument, Nothing, found)
            Return found
        End Function

        Private Shared Sub CollectEdges(doc As Object, m As Matrix, found As List(Of KeyValuePair(Of Edge, Matrix)))
            Dim part = TryCast(doc, PartDocument)
            If part IsNot Nothing Then
                Dim bodies = TryCast(part.ComponentDefinition.GetValue("SurfaceBodies"), IEnumerable)
                If bodies Is Nothing Then Return
                For Each b As SurfaceBody In bodies
                    For Each e As Edge In b.Edges
                        found.Add(New KeyValuePair(Of Edge, Matrix)(e, m))
                    Next
                Next
                Return
            End If
            Dim asm = TryCast(doc, AssemblyDocument)
            If asm Is Nothing Then Return
            For Each o As ComponentOccurrence In asm.ComponentDefinition.Occurrences
                If o.Suppressed Then Continue For
                Dim t = o.Transformation
                If m IsNot Nothing AndAlso t IsNot Nothing Then t = t.Copy() : t.TransformBy(m)
                CollectEdges(o.ReferencedDocument, t, found)
            Next
        End Sub

        Private Shared Function At(p As Object, m As Matrix) As Double()
            Dim q = DirectCast(p, Point)
            If m IsNot Nothing Then q = q.Copy() : q.TransformBy(m)
            Return {q.X, q.Y, q.Z}
        End Function

        ' An arc (about its normal from its start to its end) with its occurrence's transformation: its centre, the
        ' unit vectors to its start and a quarter turn on, and its sweep (up to a full turn).
        Private Shared Function ArcFrame(arc As Arc3d, m As Matrix) As (C As Double(), U As Double(), V As Double(), Sweep As Double)
            Dim c = At(arc.Center, m), u = Unit(Sub3(At(arc.StartPoint, m), c)), v = Cross(Unit(Along(arc.Normal, m)), u), f = Sub3(At(arc.EndPoint, m), c)
            Dim sweep = Math.Atan2(Dot(f, v), Dot(f, u))
            Return (c, u, v, If(sweep <= 0, sweep + 2 * Math.PI, sweep))
        End Function

        Private Shared Function Along(vec As Object, m As Matrix) As Double()
            Dim n = DirectCast(vec, UnitVector)
            Dim d = {n.X, n.Y, n.Z}
            If m Is Nothing Then Return d
            Dim o = At(New Point(0, 0, 0), m), e = At(New Point(d(0), d(1), d(2)), m)
            Return {e(0) - o(0), e(1) - o(1), e(2) - o(2)}
        End Function

        ' minU, maxU, minV, maxV of the model seen in this view (model cm), or Nothing for no edges.
        Private Function Range() As Double()
            Dim box As Double() = Nothing
            Dim grow = Sub(u As Double, v As Double)
                           If box Is Nothing Then box = {u, u, v, v} : Return
                           box(0) = Math.Min(box(0), u) : box(1) = Math.Max(box(1), u)
                           box(2) = Math.Min(box(2), v) : box(3) = Math.Max(box(3), v)
                       End Sub
            For Each kv In ModelEdges()
                Dim e = kv.Key
                Dim circle = TryCast(e.Geometry, Circle)
                If SectionLines IsNot Nothing AndAlso SectionLines.Count > 0 Then
                    ' A section shows what lies behind its cut: each edge's points there, and where it crosses the cut.
                    Dim pts = Samples(e, kv.Value)
                    For i = 0 To pts.Count - 1
                        Dim p = pts(i), fp = InFront(p)
                        If fp <= 0.000001 Then grow(Dot(p, U), Dot(p, V))
                        If i = 0 Then Continue For
                        Dim q = pts(i - 1), fq = InFront(q)
                        If (fp > 0.000001) = (fq > 0.000001) Then Continue For
                        Dim x = Add3(q, BodyMath.Scale(Sub3(p, q), fq / (fq - fp)))
                        grow(Dot(x, U), Dot(x, V))
                    Next
                    Continue For
                End If
                If circle IsNot Nothing Then
                    Dim c = At(circle.Center, kv.Value), n = Along(circle.Normal, kv.Value), r = CDbl(circle.Radius)
                    Dim ru = r * Math.Sqrt(Math.Max(0, 1 - Dot(n, U) ^ 2)), rv = r * Math.Sqrt(Math.Max(0, 1 - Dot(n, V) ^ 2))
                    grow(Dot(c, U) - ru, Dot(c, V) - rv) : grow(Dot(c, U) + ru, Dot(c, V) + rv)
                    Continue For
                End If
                For Each q In Ends(e)
                    Dim p = At(q, kv.Value)
                    grow(Dot(p, U), Dot(p, V))
                Next
                Dim arc = TryCast(e.Geometry, Arc3d)
                If arc Is Nothing Then Continue For
                ' An arc (about its normal from its start to its end) also reaches the points of its circle
                ' farthest along U, V and back that lie on it.
                Dim fr = ArcFrame(arc, kv.Value), radius = CDbl(arc.Radius)
                For Each d In {U, V, BodyMath.Scale(U, -1), BodyMath.Scale(V, -1)}
                    Dim a = Math.Atan2(Dot(d, fr.V), Dot(d, fr.U))
                    If a < 0 Then a += 2 * Math.PI
                    If a > fr.Sweep Then Continue For
                    Dim p = Add3(fr.C, Add3(BodyMath.Scale(fr.U, radius * Math.Cos(a)), BodyMath.Scale(fr.V, radius * Math.Sin(a))))
                    grow(Dot(p, U), Dot(p, V))
                Next
            Next
            Return box
        End Function

        ' Points along an edge (a circle's every degree, an arc's from its start to its end about its normal), with
        ' its occurrence's transformation.
        Private Shared Function Samples(e As Edge, m As Matrix) As List(Of Double())
            Dim pts As New List(Of Double()), circle = TryCast(e.Geometry, Circle), arc = TryCast(e.Geometry, Arc3d)
            If circle IsNot Nothing OrElse arc IsNot Nothing Then
                Dim g = If(CObj(circle), arc), c = At(g.Center, m), n = Unit(Along(g.Normal, m)), r = CDbl(g.Radius), sweep = 2 * Math.PI
                Dim e1 = Unit(Cross(n, If(Math.Abs(n(0)) < 0.9, New Double() {1, 0, 0}, New Double() {0, 1, 0}))), e2 = Cross(n, e1)
                If arc IsNot Nothing Then
                    Dim fr = ArcFrame(arc, m)
                    e1 = fr.U : e2 = fr.V : sweep = fr.Sweep
                End If
                For i = 0 To 360
                    pts.Add(Add3(c, Add3(BodyMath.Scale(e1, r * Math.Cos(i * sweep / 360)), BodyMath.Scale(e2, r * Math.Sin(i * sweep / 360)))))
                Next
            Else
                Dim ab = Ends(e).Select(Function(q) At(q, m)).ToList()
                If ab.Count = 2 Then pts.AddRange(Enumerable.Range(0, 65).Select(Function(i) Add3(ab(0), BodyMath.Scale(Sub3(ab(1), ab(0)), i / 64))))
            End If
            Return pts
        End Function

        ' The section sketch's cutting lines: its first line and those parallel to it (the others are jogs across).
        Private Function CuttingLines() As List(Of Double()())
            If SectionLines.Count = 0 Then Return SectionLines
            Dim d = Unit(Sub3(SectionLines(0)(1), SectionLines(0)(0)))
            Return SectionLines.Where(Function(l) Norm(Cross(Unit(Sub3(l(1), l(0))), d)) < 0.000001).ToList()
        End Function

        ' How far along the cutting lines a model point lies outside the line's stretch.
        Private Function Off(l As Double()(), p As Double()) As Double
            Dim d = Unit(Sub3(SectionLines(0)(1), SectionLines(0)(0)))
            Return Math.Max(0, Math.Max(Math.Min(Dot(l(0), d), Dot(l(1), d)) - Dot(p, d), Dot(p, d) - Math.Max(Dot(l(0), d), Dot(l(1), d))))
        End Function

        ' A model point the section does not cut: beyond the end of the cutting line it stands along that a jog
        ' of the sketch meets (a half section's other half, shown as a plain view shows it).
        Private Function Uncut(p As Double()) As Boolean
            Dim near = CuttingLines().OrderBy(Function(l) Off(l, p)).FirstOrDefault()
            If near Is Nothing OrElse Off(near, p) <= 0.000001 Then Return False
            Dim d = Unit(Sub3(near(1), near(0))), tip = If(Math.Abs(Dot(Sub3(p, near(0)), d)) < Math.Abs(Dot(Sub3(p, near(1)), d)), near(0), near(1))
            Return SectionLines.Except(CuttingLines()).Any(Function(j) Norm(Sub3(j(0), tip)) < 0.000001 OrElse Norm(Sub3(j(1), tip)) < 0.000001)
        End Function

        ' How far a model point lies in front of the section's cutting plane it stands along (the first or last
        ' line's beyond their ends, unless a jog ends it there): what lies behind it (0 or less) the section shows.
        Private Function InFront(p As Double()) As Double
            If Uncut(p) Then Return -1
            Return Dot(Sub3(p, CuttingLines().OrderBy(Function(l) Off(l, p)).First()(0)), W)
        End Function

        ' A straight edge's end points: its vertices, or its line segment's.
        Friend Shared Function Ends(e As Edge) As Object()
            If e.StartVertex IsNot Nothing AndAlso e.StopVertex IsNot Nothing Then Return {e.StartVertex.Point, e.StopVertex.Point}
            Dim l = TryCast(e.Geometry, LineSegment)
            If l IsNot Nothing AndAlso l.StartPoint IsNot Nothing Then Return {l.StartPoint, l.EndPoint}
            Return {}
        End Function

        ' A model point (cm) on the sheet.
        Friend Function ToSheet(p As Double()) As Point2d
            Return New Point2d(Position.X + (Dot(p, U) - _cu) * Scale, Position.Y + (Dot(p, V) - _cv) * Scale)
        End Function

        ' The part document among the model's whose bodies hold the edge or the face (a wall's outline shows its face).
        Friend Shared Function PartOf(doc As Object, e As Object) As Document
            Dim part = TryCast(doc, PartDocument)
            If part IsNot Nothing Then
                Dim found As New List(Of KeyValuePair(Of Edge, Matrix))
                CollectEdges(part, Nothing, found)
                Return If(found.Any(Function(kv) kv.Key Is e OrElse If(TryCast(kv.Key.GetValue("Faces"), IEnumerable), New Object() {}).Cast(Of Object)().Contains(e)), part, Nothing)
            End If
            Dim asm = TryCast(doc, AssemblyDocument)
            If asm Is Nothing Then Return Nothing
            For Each o As ComponentOccurrence In asm.ComponentDefinition.Occurrences
                Dim p = If(o.Suppressed, Nothing, PartOf(o.ReferencedDocument, e))
                If p IsNot Nothing Then Return p
            Next
            Return Nothing
        End Function

        ' The curves of the model's edges (or of the one edge, or the one occurrence's edges, asked
        ' for) as the view shows them now.
        Friend Function Curves(Optional only As Object = Nothing) As DrawingCurvesEnumerator
            Dim shown As New DrawingCurvesEnumerator()
            Dim occurrence = TryCast(only, ComponentOccurrence), its As New List(Of KeyValuePair(Of Edge, Matrix))
            If occurrence IsNot Nothing Then CollectEdges(occurrence.ReferencedDocument, Nothing, its)
            ' A section: its cut, and what it leaves uncut as a plain view shows it.
            If SectionLines IsNot Nothing Then shown = SectionCurves(only)
            For Each kv In ModelEdges()
                Dim e = kv.Key
                If SectionLines IsNot Nothing AndAlso Not Samples(e, kv.Value).All(AddressOf Uncut) Then Continue For
                If occurrence IsNot Nothing Then
                    If Not its.Any(Function(x) x.Key Is e) Then Continue For
                ElseIf only IsNot Nothing AndAlso only IsNot e AndAlso Not Object.Equals(TryCast(only, EdgeProxy)?.NativeObject, e) Then
                    Continue For
                End If
                Dim c = CurveOf(e)
                If Project(c, e, kv.Value) AndAlso Not shown.Cast(Of Object)().Contains(c) Then shown.AddItem(c)
            Next
            For Each kv In SilhouetteFaces()
                If only IsNot Nothing AndAlso only IsNot kv.Key AndAlso Not (occurrence IsNot Nothing AndAlso its.Any(Function(x) x.Key.Faces.Cast(Of Face)().Contains(kv.Key))) Then Continue For
                For Each side In {-1, 1}
                    Dim c = Silhouette(kv.Key, kv.Value, side)
                    If c IsNot Nothing Then shown.AddItem(c)
                Next
            Next
            Return shown
        End Function

        ' The walls of added cylinders (a hole's is left out) among the faces of the model's edges, each once,
        ' with its occurrence's transformation.
        Friend Function SilhouetteFaces() As List(Of KeyValuePair(Of Face, Matrix))
            Dim found As New List(Of KeyValuePair(Of Face, Matrix))
            If Flat Then Return found
            For Each kv In ModelEdges()
                For Each f As Face In If(TryCast(kv.Key.GetValue("Faces"), IEnumerable), New Face() {})
                    If TypeOf f.Geometry Is Cylinder AndAlso Not If(TryCast(f.Evaluator, SurfaceEvaluator)?.Inward, True) AndAlso Not found.Any(Function(x) x.Key Is f) Then found.Add(New KeyValuePair(Of Face, Matrix)(f, kv.Value))
                Next
            Next
            Return found
        End Function

        ' A cylinder's wall seen side-on shows its outline on each side (-1, 1): a line along its axis, over
        ' the span of its edges, a drawing curve of the face; Nothing where the wall is not seen so or is not there.
        Private Function Silhouette(f As Face, m As Matrix, side As Integer) As DrawingCurve
            Dim cyl = DirectCast(f.Geometry, Cylinder), o = At(cyl.BasePoint, m), a = Unit(Along(cyl.AxisVector, m))
            If Math.Abs(Dot(a, W)) > 0.000001 Then Return Nothing
            Dim ts As New List(Of Double)
            For Each e As Edge In DirectCast(f.GetValue("Edges"), IEnumerable)
                Dim pts = If(TypeOf e.Geometry Is Circle OrElse TypeOf e.Geometry Is Arc3d, {e.Geometry.Center}, Ends(e))
                ts.AddRange(pts.Select(Function(q) Dot(Sub3(At(q, m), o), a)))
            Next
            If ts.Count = 0 OrElse ts.Max() - ts.Min() < 0.000001 Then Return Nothing
            Dim off = BodyMath.Scale(Unit(Cross(a, W)), side * CDbl(cyl.Radius))
            Dim p1 = Add3(Add3(o, BodyMath.Scale(a, ts.Min())), off), p2 = Add3(Add3(o, BodyMath.Scale(a, ts.Max())), off)
            If SectionLines IsNot Nothing AndAlso Not (Uncut(p1) AndAlso Uncut(p2)) Then Return Nothing
            ' On the face: its midpoint where the body has the wall (in the part, before the occurrence's move).
            Dim body = TryCast(f.SurfaceBody, SurfaceBody), back = If(m Is Nothing, Nothing, m.Copy())
            back?.Invert()
            If body IsNot Nothing AndAlso Not body.OnFace(f, At(ToPoint(BodyMath.Scale(Add3(p1, p2), 0.5)), back), 0.00001) Then Return Nothing
            Dim key = Tuple.Create(f, side), c As DrawingCurve = Nothing
            If Not _curves.TryGetValue(key, c) Then
                c = New DrawingCurve() : c.Parent = Me : c.ModelGeometry = f : _curves(key) = c
                c.SetValue("Type", ObjectTypeEnum.kDrawingCurveObject)
                c.Evaluator2D = New Curve2dEvaluator() With {.Curve = c}
            End If
            Dim sa = ToSheet(p1), sb = ToSheet(p2)
            c.SetValue("CurveType", CurveTypeEnum.kLineSegmentCurve)
            c.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d
            c.MidPoint = New Point2d((sa.X + sb.X) / 2, (sa.Y + sb.Y) / 2)
            Finish(c, sa, sb)
            Return c
        End Function

        Private Function CurveOf(e As Edge) As DrawingCurve
            Dim c As DrawingCurve = Nothing
            If Not _curves.TryGetValue(e, c) Then
                c = New DrawingCurve() : c.Parent = Me : c.ModelGeometry = e : _curves(e) = c
                c.SetValue("Type", ObjectTypeEnum.kDrawingCurveObject)
                c.Evaluator2D = New Curve2dEvaluator() With {.Curve = c}
                If TypeOf e Is BendLine Then c.EdgeType = FlatPattern.KindOf(DirectCast(e, BendLine))
            End If
            Return c
        End Function

        ' A section view's sketch lines (model points, each pair a line of its sketch: cutting lines and jogs);
        ' Nothing for any other view.
        Friend SectionLines As List(Of Double()())
        Private _cut As List(Of Edge)

        ' A section's cut edges in the order its curves are made from them; Nothing for any other view.
        Friend Function Cut() As List(Of Edge)
            If SectionLines IsNot Nothing AndAlso _cut Is Nothing Then _cut = CutEdges()
            Return _cut
        End Function

        ' A sheet point of this view in the model (on the plane through the model's origin facing the viewer).
        Friend Function ModelAt(p As Point2d) As Double()
            Dim x = (p.X - Position.X) / Scale + _cu, y = (p.Y - Position.Y) / Scale + _cv
            Return {U(0) * x + V(0) * y, U(1) * x + V(1) * y, U(2) * x + V(2) * y}
        End Function

        ' The lines of a section's sketch drawn on its parent view (a polyline: cutting lines and jogs).
        Friend Shared Function SectionLinesOf(sketch As Object, parent As DrawingView) As List(Of Double()())
            Dim found As New List(Of Double()())
            For Each l In If(TryCast(TryCast(sketch, StubObject)?.GetValue("SketchLines"), IEnumerable), New Object() {})
                Dim a = parent.ModelAt(DirectCast(l.StartSketchPoint.Geometry, Point2d)), b = parent.ModelAt(DirectCast(l.EndSketchPoint.Geometry, Point2d))
                If Norm(Sub3(b, a)) < 0.000001 Then Continue For
                found.Add({a, b})
            Next
            Return found
        End Function

        ' A section shows the part cut by the plane of each cutting line (square to the view, along the line's
        ' stretch): where the plane meets the part's faces (its outline in the cut, a hole's walls and a blind
        ' hole's bottom, as lines), the circle edges it passes through seen edge-on (a hole's rims: the half
        ' behind the plane) and a tapped hole's thread (its major diameter over the thread depth, closed by a
        ' line across where a blind thread ends). Each line cut from a face is an edge of that face.
        Private Function SectionCurves(only As Object) As DrawingCurvesEnumerator
            Dim shown As New DrawingCurvesEnumerator(), rims As New List(Of Point2d())
            For Each kv In ModelEdges()
                Dim circle = TryCast(kv.Key.Geometry, Circle)
                If circle Is Nothing OrElse kv.Value IsNot Nothing OrElse (only IsNot Nothing AndAlso only IsNot kv.Key) Then Continue For
                Dim ctr = Xyz(circle.Center), n = Xyz(circle.Normal), r = CDbl(circle.Radius)
                If Math.Abs(Dot(n, W)) > 0.000001 Then Continue For
                ' A rim inside a wider hole of the same axis (a counterbore's) bounds nothing.
                Dim body = TryCast(kv.Key.Faces(1).SurfaceBody, SurfaceBody), rimPoint = Add3(ctr, BodyMath.Scale(Unit(Cross(n, W)), r))
                If body IsNot Nothing AndAlso body.Pieces.Any(Function(x) x.Subtract AndAlso Not x.Edges.Contains(kv.Key) AndAlso x.Covers(rimPoint, 0.00001)) Then Continue For
                For Each s In CuttingLines()
                    Dim dd = Dot(Sub3(ctr, s(0)), W), along = Dot(Sub3(ctr, s(0)), Unit(Sub3(s(1), s(0))))
                    If Math.Abs(dd) >= r OrElse along < 0 OrElse along > Norm(Sub3(s(1), s(0))) Then Continue For
                    Dim half = If(dd <= 0, r, Math.Sqrt(r * r - dd * dd)), e = Unit(Cross(n, W))
                    Dim c = CurveOf(kv.Key)
                    c.CenterPoint = ToSheet(ctr)
                    ShowLine(c, ToSheet(Add3(ctr, BodyMath.Scale(e, -half))), ToSheet(Add3(ctr, BodyMath.Scale(e, half))))
                    rims.Add({c.StartPoint, c.EndPoint})
                    shown.AddItem(c)
                    Exit For
                Next
            Next
            For Each e In Cut()
                If only IsNot Nothing AndAlso only IsNot e Then Continue For
                Dim c = CurveOf(e), l = DirectCast(e.Geometry, LineSegment)
                ShowLine(c, ToSheet(Xyz(l.StartPoint)), ToSheet(Xyz(l.EndPoint)))
                If rims.Any(Function(x) (x(0).DistanceTo(c.StartPoint) < 0.000001 AndAlso x(1).DistanceTo(c.EndPoint) < 0.000001) OrElse
                                        (x(0).DistanceTo(c.EndPoint) < 0.000001 AndAlso x(1).DistanceTo(c.StartPoint) < 0.000001)) Then Continue For
                shown.AddItem(c)
            Next
            Return shown
        End Function

        Private Shared Sub ShowLine(c As DrawingCurve, a As Point2d, b As Point2d)
            c.SetValue("CurveType", CurveTypeEnum.kLineSegmentCurve)
            c.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d
            c.MidPoint = New Point2d((a.X + b.X) / 2, (a.Y + b.Y) / 2)
            Finish(c, a, b)
        End Sub

        ' The lines the cutting planes make on the part's plane faces, on the walls of cylinders lying along
        ' the plane and on cones cut through their axis (a countersink's flanks), where the face bounds the
        ' part; with a tapped hole's thread lines.
        Private Function CutEdges() As List(Of Edge)
            Dim found As New List(Of Edge)
            Dim bodies = TryCast(TryCast(ReferencedDocument, PartDocument)?.ComponentDefinition.GetValue("SurfaceBodies"), IEnumerable)
            If bodies Is Nothing Then Return found
            For Each s In CuttingLines()
                Dim p0 = s(0), d = Unit(Sub3(s(1), s(0))), stretch = Norm(Sub3(s(1), s(0)))
                Dim inStretch = Function(x As Double()) Dot(Sub3(x, p0), d) >= -0.000001 AndAlso Dot(Sub3(x, p0), d) <= stretch + 0.000001
                For Each b As SurfaceBody In bodies
                    Dim box = b.PiecesBox, mid = BodyMath.Scale(Add3(Xyz(box.MinPoint), Xyz(box.MaxPoint)), 0.5), reach = Norm(Sub3(Xyz(box.MaxPoint), Xyz(box.MinPoint)))
                    For Each f As Face In b.FaceList
                        Dim piece = b.Pieces.FirstOrDefault(Function(x) x.Faces.Contains(f))
                        If piece Is Nothing Then Continue For
                        Dim lines As New List(Of Double()())
                        Dim pl = TryCast(f.Geometry, Plane), cyl = TryCast(f.Geometry, Cylinder), cone = TryCast(f.Geometry, Cone)
                        If pl IsNot Nothing Then
                            Dim n = Xyz(pl.Normal)
                            If Math.Abs(Dot(n, W)) > 0.999999 Then Continue For
                            Dim m = Sub3(n, BodyMath.Scale(W, Dot(n, W)))
                            lines.Add({Add3(p0, BodyMath.Scale(m, Dot(Sub3(Xyz(pl.RootPoint), p0), n) / Dot(m, n))), Unit(Cross(n, W))})
                        ElseIf cyl IsNot Nothing AndAlso Not piece.IsBlock AndAlso Math.Abs(Dot(piece.Axis, W)) < 0.000001 Then
                            Dim dd = Dot(Sub3(piece.Base, p0), W)
                            If Math.Abs(dd) >= piece.Radius Then Continue For
                            Dim e = Unit(Cross(piece.Axis, W)), foot = Sub3(piece.Base, BodyMath.Scale(W, dd)), half = Math.Sqrt(piece.Radius ^ 2 - dd * dd)
                            lines.Add({Add3(foot, BodyMath.Scale(e, half)), piece.Axis}) : lines.Add({Add3(foot, BodyMath.Scale(e, -half)), piece.Axis})
                            Dim hole = TryCast(f.CreatedByFeature, HoleFeature)
                            If hole IsNot Nothing AndAlso hole.Tapped AndAlso hole.TapInfo IsNot Nothing AndAlso Math.Abs(2 * piece.Radius - CDbl(hole.HoleDiameter.Value)) < 0.000001 Then
                                Dim major = CDbl(hole.TapInfo.MajorDiameterMax) / 20, depth = piece.Height
                                If Not CBool(hole.TapInfo.FullThreadDepth) AndAlso hole.TapInfo.ThreadDepth IsNot Nothing Then depth = Math.Min(depth, CDbl(hole.TapInfo.ThreadDepth.Value))
                                If Math.Abs(dd) < major AndAlso inStretch(foot) Then
                                    Dim t = Math.Sqrt(major * major - dd * dd), ends = Add3(foot, BodyMath.Scale(piece.Axis, depth))
                                    For Each k In {t, -t}
                                        found.Add(CutEdge(f, Add3(foot, BodyMath.Scale(e, k)), Add3(ends, BodyMath.Scale(e, k))))
                                    Next
                                    If depth < piece.Height - 0.000001 Then found.Add(CutEdge(f, Add3(ends, BodyMath.Scale(e, -t)), Add3(ends, BodyMath.Scale(e, t))))
                                End If
                            End If
                        ElseIf cone IsNot Nothing AndAlso Not piece.IsBlock AndAlso Math.Abs(Dot(piece.Axis, W)) < 0.000001 Then
                            ' A plane through a cone's axis meets it in its two flanks (off the axis, in curves not drawn).
                            Dim dd = Dot(Sub3(piece.Base, p0), W)
                            If Math.Abs(dd) > 0.00001 Then Continue For
                            Dim e = Unit(Cross(piece.Axis, W)), foot = Sub3(piece.Base, BodyMath.Scale(W, dd)), far = Add3(foot, BodyMath.Scale(piece.Axis, piece.Height))
                            For Each k In {1.0, -1.0}
                                Dim a = Add3(foot, BodyMath.Scale(e, k * piece.Radius))
                                lines.Add({a, Unit(Sub3(Add3(far, BodyMath.Scale(e, k * piece.EndRadius)), a))})
                            Next
                        End If
                        ' Where along each line the face bounds the part: sampled, each run's ends found by halving.
                        For Each ln In lines
                            Dim o = ln(0), dir = ln(1), t0 = Dot(Sub3(mid, o), dir) - reach, steps = 600, dt = 2 * reach / steps
                            Dim at = Function(t As Double) Add3(o, BodyMath.Scale(dir, t))
                            Dim inside = Function(t As Double) inStretch(at(t)) AndAlso OnFaceOf(b, piece, f, at(t))
                            Dim edge = Function(outT As Double, inT As Double) BodyMath.LastInside(inside, inT, outT, 40)
                            Dim start = Double.NaN
                            For i = 0 To steps
                                Dim t = t0 + i * dt, isIn = inside(t)
                                If isIn AndAlso Double.IsNaN(start) Then start = If(i = 0, t, edge(t - dt, t))
                                If (Not isIn OrElse i = steps) AndAlso Not Double.IsNaN(start) Then
                                    Dim finish = If(isIn, t, edge(t, t - dt))
                                    ' Less the tolerance a point is taken on a face with.
                                    If finish - start > 0.00003 Then found.Add(CutEdge(f, at(start + 0.00001), at(finish - 0.00001)))
                                    start = Double.NaN
                                End If
                            Next
                        Next
                    Next
                Next
            Next
            Return found
        End Function

        ' A point of the face's surface where it bounds the body, within the piece that made it (or on the end of an
        ' added cylinder that joined the face: a rounded end's).
        Private Shared Function OnFaceOf(b As SurfaceBody, piece As BodyPiece, f As Face, p As Double()) As Boolean
            If Not piece.IsBlock Then
                Dim t = Dot(Sub3(p, piece.Base), piece.Axis)
                If t < -0.00001 OrElse t > piece.Height + 0.00001 Then Return False
            ElseIf piece.Where(p, 0.00001) <> 0 AndAlso Not b.Pieces.Any(Function(x) Not x.IsBlock AndAlso Not x.Subtract AndAlso x.Where(p, 0.00001) = 0 AndAlso x.Edges.Any(Function(e) e.Faces.Cast(Of Face)().Contains(f))) Then
                Return False
            End If
            If b.Pieces.Any(Function(x) x.Subtract AndAlso x IsNot piece AndAlso x.Covers(p, 0.00001)) Then Return False
            Return b.Where(p) = 0
        End Function

        Private Shared Function CutEdge(f As Face, a As Double(), b As Double()) As Edge
            Dim e As New Edge() With {.Geometry = NewLine(a, b)}
            e.SetValue("GeometryType", CurveTypeEnum.kLineSegmentCurve)
            e.SetValue("Faces", New Faces({f}))
            Return e
        End Function

        ' Sets the curve's sheet geometry from its edge; False when the edge is seen end-on (a point).
        Private Function Project(c As DrawingCurve, e As Edge, m As Matrix) As Boolean
            Dim circle = TryCast(e.Geometry, Circle)
            Dim a, b As Point2d
            If circle IsNot Nothing Then
                Dim ctr = At(circle.Center, m), n = Along(circle.Normal, m), r = CDbl(circle.Radius)
                Dim c2 = ToSheet(ctr)
                c.CenterPoint = c2
                If Math.Abs(Dot(n, W)) > 0.999999 Then
                    c.SetValue("CurveType", CurveTypeEnum.kCircleCurve)
                    c.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d
                    c.SetValue("Radius", r * Scale)
                    a = New Point2d(c2.X + r * Scale, c2.Y) : b = a
                    c.MidPoint = New Point2d(c2.X - r * Scale, c2.Y)
                    Return Finish(c, a, b)
                End If
                ' Seen edge-on (or obliquely, taken as its widest chord): a line across the rim.
                Dim nu = Dot(n, U), nv = Dot(n, V), l = Math.Sqrt(nu * nu + nv * nv)
                Dim du = -nv / l * r * Scale, dv = nu / l * r * Scale
                a = New Point2d(c2.X - du, c2.Y - dv) : b = New Point2d(c2.X + du, c2.Y + dv)
            ElseIf TypeOf e.Geometry Is Arc3d Then
                ' An arc (about its normal from its start to its end) seen square-on is an arc from its
                ' start to its end counter-clockwise on the sheet; seen edge-on, the line across it.
                Dim arc = DirectCast(e.Geometry, Arc3d), fr = ArcFrame(arc, m), n = Along(arc.Normal, m), r = CDbl(arc.Radius)
                Dim s = At(arc.StartPoint, m), f = At(arc.EndPoint, m)
                Dim mid = ToSheet(Add3(fr.C, Add3(BodyMath.Scale(fr.U, r * Math.Cos(fr.Sweep / 2)), BodyMath.Scale(fr.V, r * Math.Sin(fr.Sweep / 2)))))
                a = ToSheet(s) : b = ToSheet(f)
                If Math.Abs(Dot(n, W)) > 0.999999 Then
                    If Dot(n, W) < 0 Then Dim t = a : a = b : b = t
                    c.CenterPoint = ToSheet(fr.C)
                    c.SetValue("CurveType", CurveTypeEnum.kCircularArcCurve)
                    c.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d
                    c.SetValue("Radius", r * Scale)
                    c.MidPoint = mid
                    Return Finish(c, a, b)
                End If
                Dim pts = {a, mid, b}.OrderBy(Function(p) p.X * (b.X - a.X) + p.Y * (b.Y - a.Y)).ToArray()
                a = pts(0) : b = pts(2)
                If a.DistanceTo(b) < 0.0000001 Then Return False
            Else
                Dim tips = Ends(e)
                If tips.Length < 2 Then Return False
                a = ToSheet(At(tips(0), m)) : b = ToSheet(At(tips(1), m))
                If a.DistanceTo(b) < 0.0000001 Then Return False
            End If
            c.SetValue("CurveType", CurveTypeEnum.kLineSegmentCurve)
            c.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d
            c.MidPoint = New Point2d((a.X + b.X) / 2, (a.Y + b.Y) / 2)
            Return Finish(c, a, b)
        End Function

        Private Shared Function Finish(c As DrawingCurve, a As Point2d, b As Point2d) As Boolean
            c.StartPoint = a : c.EndPoint = b
            Dim ev = DirectCast(c.Evaluator2D, Curve2dEvaluator)
            ev.RangeBox = c.Extent()
            Dim s As New DrawingCurveSegment() With {.Parent = c, .StartPoint = a, .EndPoint = b, .Visible = True,
                .Geometry = If(CType(c.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d, CObj(New Circle2d() With {.Evaluator = ev}),
                               If(CType(c.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircularArcCurve2d, CObj(New Arc2d() With {.StartPoint = a, .EndPoint = b, .Evaluator = ev}),
                               New LineSegment2d() With {.StartPoint = a, .EndPoint = b, .Evaluator = ev}))}
            c.Segments = New DrawingCurveSegments() : c.Segments.AddItem(s)
            Return True
        End Function

        ' After a move by dx, dy: the curves, the intents and balloons on them (Carry), the text of the dimensions,
        ' ordinate sets and thread notes standing on them and the tags of the view's hole tables.
        Private Sub Follow(dx As Double, dy As Double)
            If dx = 0 AndAlso dy = 0 Then Return
            Dim shift = Function(p As Object) If(TypeOf p Is Point2d, New Point2d(DirectCast(p, Point2d).X + dx, DirectCast(p, Point2d).Y + dy), p)
            For Each d As StubObject In DirectCast(Sheet.DrawingDimensions(), DrawingDimensions)
                If IntentsOf(d).Any(AddressOf Mine) Then DrawingDimensions.TextAt(d) = shift(DrawingDimensions.TextAt(d))
            Next
            For Each n As HoleThreadNote In DirectCast(Sheet.DrawingNotes, DrawingNotes).HoleThreadNotes
                If mine(n.Intent) Then n.Text.Origin = shift(n.Text.Origin)
            Next
            Carry(shift)
            For Each t As HoleTable In Sheet.HoleTables
                If t.ParentView IsNot Me Then Continue For
                For Each r As HoleTableRow In t.HoleTableRows
                    r.HoleTag.Position = shift(r.HoleTag.Position)
                Next
            Next
            Curves()
        End Sub

        ' The intents on this view's curves that dimensions, ordinate sets, thread notes, the origin indicator, centre
        ' marks and balloons stand on, each once: their sheet point (and the one an intent names) mapped as the view's
        ' curves were, and a balloon's position with its own.
        Friend Sub Carry(map As Func(Of Object, Object))
            Dim moved As New HashSet(Of Object)
            Dim take = Sub(i As Object)
                           Dim gi = TryCast(i, GeometryIntent)
                           If Mine(gi) AndAlso moved.Add(gi) Then gi.PointOnSheet = map(gi.PointOnSheet) : gi.Intent = map(gi.Intent)
                       End Sub
            For Each d As StubObject In DirectCast(Sheet.DrawingDimensions(), DrawingDimensions)
                IntentsOf(d).ToList().ForEach(take)
            Next
            For Each n As HoleThreadNote In DirectCast(Sheet.DrawingNotes, DrawingNotes).HoleThreadNotes
                take(n.Intent)
            Next
            If HasOriginIndicator Then take(OriginIndicator.Intent)
            For Each m As Centermark In DirectCast(Sheet.Centermarks, IEnumerable)
                take(m.AttachedEntity)
            Next
            For Each b As Balloon In DirectCast(Sheet.Balloons, Balloons)
                If Mine(b.GetValue("Attach")) Then b.Position = map(b.Position) : take(b.GetValue("Attach"))
            Next
        End Sub

        ' An intent on one of this view's curves.
        Private Function Mine(i As Object) As Boolean
            Return TryCast(TryCast(i, GeometryIntent)?.Geometry, DrawingCurve)?.Parent Is Me
        End Function

        ' What a dimension stands on: an ordinate set's members, else its two intents.
        Private Shared Function IntentsOf(d As StubObject) As IEnumerable(Of Object)
            Return If(TryCast(d.GetValue("Members"), IEnumerable)?.Cast(Of Object)(), {d.GetValue("IntentOne"), d.GetValue("IntentTwo")})
        End Function

        ' After its model is replaced: the new model seen the same way and sized by it (a section cut again). What
        ' stood on an edge of the old model (dimensions, ordinate sets, the origin indicator, hole rows picked) stands
        ' on the new model's edge of the same place in its list (on a section's cut: the new cut's), or is deleted
        ' with it; a table of all the view's holes lists the new model's.
        Friend Sub Reproject(was As List(Of KeyValuePair(Of Edge, Matrix)))
            Dim wasCut = _cut
            _cut = Nothing
            LookAlong(U, V)
            Dim now = ModelEdges()
            Dim moved = Function(c As DrawingCurve) As DrawingCurve
                            Dim k = If(wasCut?.IndexOf(TryCast(c.ModelGeometry, Edge)), -1)
                            If k >= 0 Then Return If(k >= Cut().Count, Nothing, Curves(Cut()(k)).Cast(Of DrawingCurve)().FirstOrDefault())
                            Dim i = was.FindIndex(Function(kv) kv.Key Is c.ModelGeometry)
                            Return If(i < 0 OrElse i >= now.Count, Nothing, Curves(now(i).Key).Cast(Of DrawingCurve)().FirstOrDefault())
                        End Function
            Dim again = Function(i As Object) As Object
                            Dim gi = TryCast(i, GeometryIntent), c = TryCast(gi?.Geometry, DrawingCurve)
                            If c Is Nothing OrElse c.Parent IsNot Me Then Return i
                            Dim n = moved(c)
                            Try
                                Return If(n Is Nothing, Nothing, Sheet.CreateGeometryIntent(n, gi.Intent))
                            Catch ex As ArgumentException
                                Return Nothing
                            End Try
                        End Function
            If Sheet Is Nothing Then Return
            Dim dims = DirectCast(Sheet.DrawingDimensions(), DrawingDimensions)
            For Each d As StubObject In dims.Cast(Of StubObject)().ToList()
                Dim members = TryCast(d.GetValue("Members"), IEnumerable)?.Cast(Of Object)().ToList()
                If members IsNot Nothing Then
                    Dim m = members.Select(again).ToList()
                    If m.Contains(Nothing) Then dims.OrdinateDimensionSets.RemoveItem(d) : dims.RemoveItem(d) Else d.SetValue("Members", New ObjectCollection(m))
                    Continue For
                End If
                Dim one = d.GetValue("IntentOne"), two = d.GetValue("IntentTwo"), a = again(one), b = again(two)
                If a Is one AndAlso b Is two Then Continue For
                Dim g = DirectCast(d, DrawingDimension)
                For Each o In g.Owners
                    o.RemoveItem(g)
                Next
                If a IsNot Nothing AndAlso (two Is Nothing OrElse b IsNot Nothing) Then dims.GeneralDimensions.Keep(g, TryCast(g.Text.Origin, Point2d), a, b, g.GetValue("DimensionType"))
            Next
            If HasOriginIndicator Then OriginIndicator.Intent = If(again(OriginIndicator.Intent), OriginIndicator.Intent)
            For Each t As HoleTable In Sheet.HoleTables
                If t.ParentView IsNot Me Then Continue For
                Dim rows = t.HoleTableRows.Cast(Of HoleTableRow)().ToList()
                For Each r In rows
                    t.HoleTableRows.RemoveItem(r)
                Next
                If Not t.HasValue("Selection") Then HoleTables.ListHoles(t, Me) : Continue For
                For Each r In rows
                    Dim h = If(TypeOf r.ReferencedHole Is DrawingCurve, moved(DirectCast(r.ReferencedHole, DrawingCurve)), r.ReferencedHole)
                    If h IsNot Nothing Then t.HoleTableRows.Add(h)
                Next
            Next
        End Sub

        ' The same view of the same model on another sheet, at the scale it shows (before it is joined to its parent's
        ' copy), with its label and what stands on its curves (Annotate).
        Friend Function CopyTo(target As Sheet) As DrawingView
            Dim c = If(TypeOf Me Is SectionDrawingView, New SectionDrawingView(), New DrawingView())
            c.Name = Name : c.ReferencedDocument = ReferencedDocument : c.Position = Position.Copy() : c._scale = Scale : c.ScaleFromBase = ScaleFromBase
            c.ViewType = ViewType : c.Suppressed = Suppressed : c.ModelWidth = ModelWidth : c.ModelHeight = ModelHeight : c.Flat = Flat
            c.U = U : c.V = V : c.W = W : c._cu = _cu : c._cv = _cv : c.SectionLines = SectionLines
            Dim label = DirectCast(Me.Label, DrawingViewLabel), copied = DirectCast(c.Label, DrawingViewLabel)
            copied.FormattedText = label.FormattedText : copied.Position = label.Position?.Copy() : c.ShowLabel = ShowLabel
            copied.HorizontalJustification = label.HorizontalJustification : copied.VerticalJustification = label.VerticalJustification
            target.DrawingViews.Place(c)
            If Sheet IsNot Nothing Then Annotate(c)
            Return c
        End Function

        ' The copy's curve of the same model edge (a section's: of the same cut edge), as the store finds it.
        Private Function Matching(curve As DrawingCurve, copy As DrawingView) As DrawingCurve
            Dim i = If(Cut()?.IndexOf(TryCast(curve.ModelGeometry, Edge)), -1)
            If TypeOf curve.ModelGeometry Is Face Then Return copy.Curves(curve.ModelGeometry).Cast(Of DrawingCurve)().ElementAtOrDefault(Curves(curve.ModelGeometry).Cast(Of DrawingCurve)().ToList().IndexOf(curve))
            Return copy.Curves(If(i >= 0, copy.Cut()(i), curve.ModelGeometry)).Cast(Of DrawingCurve)().FirstOrDefault()
        End Function

        ' What stands on this view's curves made again on the copy's curves of the same edges, on the copy's sheet,
        ' the way they are made and loaded: dimensions with their text and tolerance, ordinate sets, centre marks
        ' (and those on work features the view shows), thread notes with their text and format, bend notes and
        ' balloons, each where it stood. What stands on a curve the copy does not show is left out.
        Private Sub Annotate(copy As DrawingView)
            Dim target = copy.Sheet
            Dim again = Function(i As Object) As Object
                            Dim gi = TryCast(i, GeometryIntent)
                            If gi Is Nothing Then Return Nothing
                            If Not mine(gi) Then Return New GeometryIntent() With {.Intent = gi.Intent, .PointOnSheet = TryCast(gi.PointOnSheet, Point2d)?.Copy()}
                            Dim m = Matching(DirectCast(gi.Geometry, DrawingCurve), copy)
                            Return If(m Is Nothing, Nothing, target.CreateGeometryIntent(m, gi.Intent))
                        End Function
            Dim into = DirectCast(target.DrawingDimensions(), DrawingDimensions)
            For Each d As StubObject In DirectCast(Sheet.DrawingDimensions(), DrawingDimensions).Cast(Of StubObject)().ToList()
                Dim members = TryCast(d.GetValue("Members"), IEnumerable)?.Cast(Of Object)().ToList()
                If members IsNot Nothing Then
                    Dim m = members.Select(again).ToList()
                    If members.Any(AddressOf Mine) AndAlso Not m.Contains(Nothing) Then into.OrdinateDimensionSets.Add(New ObjectCollection(m), TryCast(d.GetValue("Position"), Point2d)?.Copy(), CType(d.GetValue("DimensionType"), DimensionTypeEnum))
                    Continue For
                End If
                Dim g = DirectCast(d, DrawingDimension), one = again(g.IntentOne), two = again(g.IntentTwo)
                If Not (mine(g.IntentOne) OrElse mine(g.IntentTwo)) OrElse one Is Nothing OrElse (g.IntentTwo IsNot Nothing AndAlso two Is Nothing) Then Continue For
                Dim n = DirectCast(Activator.CreateInstance(g.GetType()), DrawingDimension)
                into.GeneralDimensions.Keep(n, TryCast(g.Text.Origin, Point2d), one, two, g.GetValue("DimensionType")).SetValue("ModelValue", g.ModelValue)
                n.Text.FormattedText = g.Text.FormattedText
                For Each k In DocumentStore.ToleranceNames
                    n.Tolerance.SetValue(k, g.Tolerance.GetValue(k))
                Next
            Next
            Dim marks = DirectCast(target.Centermarks(), Centermarks)
            For Each m As Centermark In DirectCast(Sheet.Centermarks(), IEnumerable).Cast(Of Centermark)().ToList()
                If TryCast(m, WorkFeatureCentermark)?.View Is Me Then marks.AddByWorkFeature(m.AttachedEntity, copy).Visible = m.Visible : Continue For
                Dim i = If(mine(m.AttachedEntity), again(m.AttachedEntity), Nothing)
                If i IsNot Nothing Then marks.Add(DirectCast(i, GeometryIntent)).Visible = m.Visible
            Next
            Dim notes = DirectCast(target.DrawingNotes, DrawingNotes)
            For Each n As HoleThreadNote In DirectCast(Sheet.DrawingNotes, DrawingNotes).HoleThreadNotes.Cast(Of HoleThreadNote)().ToList()
                Dim i = If(mine(n.Intent), again(n.Intent), Nothing)
                If i Is Nothing Then Continue For
                Dim k = notes.HoleThreadNotes.Add(DirectCast(n.Text.Origin, Point2d), i)
                k.Text.FormattedText = n.Text.FormattedText
                For Each f In DocumentStore.ThreadNoteNames
                    k.SetValue(f, n.GetValue(f))
                Next
            Next
            For Each b As BendNote In DirectCast(DirectCast(Sheet.DrawingNotes, DrawingNotes).BendNotes(), BendNotes)
                Dim c = TryCast(b.GetValue("Curve"), DrawingCurve), m = If(c?.Parent Is Me, Matching(c, copy), Nothing)
                If m IsNot Nothing Then notes.BendNotes().Add(m)
            Next
            For Each b As Balloon In DirectCast(Sheet.Balloons, Balloons).Cast(Of Balloon)().ToList()
                Dim i = If(mine(b.GetValue("Attach")), again(b.GetValue("Attach")), Nothing)
                If i IsNot Nothing Then DirectCast(target.Balloons, Balloons).Keep(DirectCast(b.Position, Point2d), i, CStr(DirectCast(b.BalloonValueSets, StubCollection).Cast(Of BalloonValueSet)().First().Value))
            Next
        End Sub

        ' The centreline settings last set on the view, given back in the argument.
        Public Sub GetAutomatedCenterlineSettings(ByRef settings As AutomatedCenterlineSettings)
            settings = DirectCast(GetValue("AutomatedCenterlineSettings"), AutomatedCenterlineSettings)
        End Sub

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If HasValue(name) Then Return MyBase.Invoke(name, args)
            Select Case name
                Case "DrawingCurves" : Return Curves(If(args IsNot Nothing AndAlso args.Length > 0 AndAlso Not TypeOf args(0) Is Reflection.Missing, args(0), Nothing))
                Case "ModelToSheetSpace" : Return ToSheet(Xyz(args(0)))
                Case "Sketches"
                    If Not HasValue("Sketches") Then SetValue("Sketches", New DrawingSketches() With {.View = Me})
                    Return GetValue("Sketches")
                Case "SetAutomatedCenterlineSettings"
                    ' The view keeps the settings' values as they are now.
                    If args.Length > 0 Then SetValue("AutomatedCenterlineSettings", DirectCast(args(0), AutomatedCenterlineSettings).Copy())
                    Return Nothing
                Case "ReverseDirection"
                    ' The section seen from its other side, still lined up with its parent: the axis it shares with it stays.
                    If SectionLines IsNot Nothing Then
                        If Math.Abs(Dot(V, ParentView.V)) > 0.999 Then LookAlong(Neg(U), V) Else LookAlong(U, Neg(V))
                        _cut = Nothing
                    End If
                    Return Nothing
                Case "CreateOriginIndicator"
                    OriginIndicator = New OriginIndicator() With {.Intent = args(0)} : HasOriginIndicator = True : Return Nothing
            End Select
            Return MyBase.Invoke(name, args)
        End Function
    End Class

    Partial Public Class AutomatedCenterlineSettings
        Friend Shared ReadOnly Names As String() = {"ApplyToBends", "ApplyToCircularPatterns", "ApplyToCylinders", "ApplyToFillets", "ApplyToHoles", "ApplyToPunches",
            "ApplyToRectangularPatterns", "ApplyToRevolutions", "ApplyToSketches", "ApplyToWorkFeatures", "ProjectionNormalAxis", "ProjectionParallelAxis"}

        Friend Function Copy() As AutomatedCenterlineSettings
            Dim c As New AutomatedCenterlineSettings()
            For Each n In Names
                c.SetValue(n, GetValue(n))
            Next
            Return c
        End Function
    End Class

    ' A view's origin: the intent it sits on and its offset from it (model cm).
    Public Class OriginIndicator
        Inherits StubObject
        Public Property Intent As Object
        Public Property RelativeX As Double
        Public Property RelativeY As Double
    End Class

    ' A model edge says what it is.
    ' An edge's uses are one per face it bounds, on a loop of that face: the outer loop, except a
    ' circle on a plane that other edges of the plane lie outside of (a hole's rim).
    Partial Public Class Edge
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If HasValue(name) Then Return MyBase.Invoke(name, args)
            If name = "Type" Then Return ObjectTypeEnum.kEdgeObject
            If name = "EdgeUses" Then
                Dim uses As New StubCollection()
                For Each f As Face In Faces
                    Dim u As New EdgeUse()
                    u.SetValue("Face", f) : u.SetValue("Edge", Me)
                    u.EdgeLoop = New EdgeLoop() With {.IsOuterEdgeLoop = IsOuterOn(f)}
                    uses.AddItem(u)
                Next
                Return uses
            End If
            Return MyBase.Invoke(name, args)
        End Function

        Private Function IsOuterOn(f As Face) As Boolean
            Dim c = TryCast(Geometry, Circle), others = TryCast(f.GetValue("Edges"), IEnumerable)
            If c Is Nothing OrElse f.SurfaceType <> SurfaceTypeEnum.kPlaneSurface OrElse others Is Nothing Then Return True
            Dim ctr = DirectCast(c.Center, Point)
            For Each e As Edge In others
                If e Is Me Then Continue For
                For Each p In DrawingView.Ends(e)
                    If DirectCast(p, Point).DistanceTo(ctr) > CDbl(c.Radius) + 0.000001 Then Return False
                Next
            Next
            Return True
        End Function
    End Class

    Public Class EdgeLoops
        Inherits StubCollection
    End Class

    ' A title block's range is its definition's sketch (its lines' end points), set in the frame's
    ' bottom-right corner; a sketch with no lines takes no room.
    Partial Public Class TitleBlock
        Friend Shared Function SketchRange(sketch As DrawingSketch, sheet As Sheet) As Box2d
            Dim frame As Box2d = If(sheet IsNot Nothing, DirectCast(sheet.Border, Border).RangeBox, New Box2d())
            Dim minX = 0.0, minY = 0.0, maxX = 0.0, maxY = 0.0, first = True
            Dim lines = TryCast(sketch?.SketchLines(), IEnumerable)
            If lines IsNot Nothing Then
                For Each l In lines
                    For Each p As Point2d In {l.StartSketchPoint.Geometry, l.EndSketchPoint.Geometry}
                        If first Then minX = p.X : maxX = p.X : minY = p.Y : maxY = p.Y : first = False
                        minX = Math.Min(minX, p.X) : maxX = Math.Max(maxX, p.X) : minY = Math.Min(minY, p.Y) : maxY = Math.Max(maxY, p.Y)
                    Next
                Next
            End If
            Dim x1 = frame.MaxPoint.X, y0 = frame.MinPoint.Y
            Return New Box2d() With {.MinPoint = New Point2d(x1 - (maxX - minX), y0), .MaxPoint = New Point2d(x1, y0 + maxY - minY)}
        End Function
    End Class

    Partial Public Class TitleBlockDefinition
        Public Property Sketch As New DrawingSketch()
    End Class

    ' A view's sketches, named in the order they are made.
    Public Class DrawingSketches
        Inherits StubCollection
        Friend View As DrawingView

        Public Function Add() As DrawingSketch
            Return DirectCast(AddItem(New DrawingSketch() With {.Parent = View, .Name = "Sketch" & (Count + 1)}), DrawingSketch)
        End Function
    End Class

    ' A drawing sketch (a view's, a title block's or a symbol's): points and lines in sheet cm, its
    ' constraints kept as given, no solver. Shown until hidden, as Inventor makes it.
    Partial Public Class DrawingSketch
        Public Sub New()
            Visible = True
            SetValue("SketchPoints", New SketchPoints(Me))
            SetValue("SketchLines", New SketchLines(Me))
            SetValue("SketchCircles", New SketchCircles(Me))
            GeometricConstraints = New GeometricConstraints()
            DimensionConstraints = New DimensionConstraints()
            SetValue("SketchEntities", New Func(Of Object(), Object)(Function(a) New StubCollection(DirectCast(GetValue("SketchPoints"), IEnumerable).Cast(Of Object)().Concat(DirectCast(GetValue("SketchLines"), IEnumerable).Cast(Of Object)()))))
            For Each n In {"SheetToSketchSpace", "SketchToSheetSpace"}
                SetValue(n, New Func(Of Object(), Object)(Function(a) DirectCast(a(0), Point2d).Copy()))
            Next
        End Sub

        ' Gone from its view's sketches.
        Public Sub Delete()
            TryCast(TryCast(Parent, DrawingView)?.GetValue("Sketches"), DrawingSketches)?.RemoveItem(Me)
        End Sub
    End Class
End Namespace
