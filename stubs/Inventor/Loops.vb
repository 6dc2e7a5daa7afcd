' Stand-in for Autodesk Inventor's API: a face's edge loops, found from its edges where no caller set
' them. Edges that meet end to end make one loop, in the order they follow one another; a closed edge
' (a circle) is a loop alone. On a plane the widest loop is the outer one and the others are its holes;
' a loop outside the widest one's box (a face cut in two) is outer too; on any other surface every loop
' is outer. A plane face's closest point to a point.
Namespace Inventor
    Partial Public Class EdgeLoops
        ' The loops last found for a face, by its edges' keys (they change when its edges do).
        Private Shared ReadOnly _found As New Runtime.CompilerServices.ConditionalWeakTable(Of Face, Tuple(Of String, EdgeLoops))

        Friend Shared Function OfFace(face As Face) As EdgeLoops
            Dim keys = String.Join(",", If(TryCast(face.GetValue("Edges"), IEnumerable), New Edge() {}).Cast(Of Edge)().Select(Function(e) e.TransientKey))
            Dim last As Tuple(Of String, EdgeLoops) = Nothing
            If _found.TryGetValue(face, last) AndAlso last.Item1 = keys Then Return last.Item2
            _found.Remove(face)
            Dim loops = Found(face)
            _found.Add(face, Tuple.Create(keys, loops))
            Return loops
        End Function

        Private Shared Function Found(face As Face) As EdgeLoops
            Dim groups As New List(Of List(Of Edge))
            For Each e As Edge In If(TryCast(face.GetValue("Edges"), IEnumerable), New Edge() {})
                Dim joined = groups.Where(Function(g) g.Any(Function(x) Meet(x, e))).ToList()
                Dim merged As New List(Of Edge) From {e}
                For Each g In joined
                    merged.AddRange(g)
                    groups.Remove(g)
                Next
                groups.Add(merged)
            Next
            Dim widths = groups.Select(AddressOf Width).ToList()
            Dim outer = If(TypeOf face.GetValue("Geometry") Is Plane AndAlso groups.Count > 0, widths.IndexOf(widths.Max()), -1)
            Dim loops As New EdgeLoops()
            For i = 0 To groups.Count - 1
                Dim l As New EdgeLoop()
                l.SetValue("Edges", New Edges(Chain(groups(i))))
                l.IsOuterEdgeLoop = outer < 0 OrElse i = outer OrElse Not Inside(groups(i), groups(outer))
                loops.AddItem(l)
            Next
            Return loops
        End Function

        ' A plane face's area: its outer loops' less its holes', each loop taken as the polygon of its
        ' edges' points (a curve at 32 points) in order; 0 on any other surface.
        Friend Shared Function AreaOf(face As Face) As Double
            Dim pl = TryCast(face.Geometry, Plane)
            If pl Is Nothing Then Return 0
            Dim n = Unit(Xyz(pl.Normal)), u = Perpendicular(n), v = Cross(n, u), total = 0.0
            For Each l As EdgeLoop In face.EdgeLoops
                Dim pts As New List(Of Double()), count = 0
                For Each e As Edge In DirectCast(l.GetValue("Edges"), IEnumerable)
                    Dim ev = DirectCast(e.Evaluator, CurveEvaluator), t0, t1 As Double
                    ev.GetParamExtents(t0, t1)
                    Dim steps = If(e.GeometryType = CurveTypeEnum.kLineSegmentCurve, 1, 32)
                    Dim run = Enumerable.Range(0, steps + 1).Select(Function(k)
                                                                        Dim q As Double() = Nothing
                                                                        ev.GetPointAtParam({t0 + (t1 - t0) * k / steps}, q)
                                                                        Return q
                                                                    End Function).ToList()
                    Dim gap = Function(p As Double()) Math.Min(Norm(Sub3(run.First(), p)), Norm(Sub3(run.Last(), p)))
                    ' The first edge turned to meet the second; each next one turned to go on from the last.
                    If pts.Count > 0 AndAlso pts.Count = count AndAlso gap(pts.First()) < gap(pts.Last()) Then pts.Reverse()
                    If pts.Count > 0 AndAlso Norm(Sub3(run.Last(), pts.Last())) < Norm(Sub3(run.First(), pts.Last())) Then run.Reverse()
                    If pts.Count = 0 Then count = run.Count
                    pts.AddRange(run)
                Next
                Dim a = 0.0
                For i = 0 To pts.Count - 1
                    Dim p = pts(i), q = pts((i + 1) Mod pts.Count)
                    a += Dot(p, u) * Dot(q, v) - Dot(q, u) * Dot(p, v)
                Next
                total += If(CBool(l.IsOuterEdgeLoop), 1, -1) * Math.Abs(a) / 2
            Next
            Return total
        End Function

        ' The end points of the one loop within the other's box.
        Private Shared Function Inside(inner As List(Of Edge), outer As List(Of Edge)) As Boolean
            Dim o = outer.SelectMany(AddressOf Ends).ToList()
            If o.Count = 0 Then Return True
            Return inner.SelectMany(AddressOf Ends).All(Function(p) p.X >= o.Min(Function(q) q.X) - 0.000001 AndAlso p.X <= o.Max(Function(q) q.X) + 0.000001 AndAlso
                                                            p.Y >= o.Min(Function(q) q.Y) - 0.000001 AndAlso p.Y <= o.Max(Function(q) q.Y) + 0.000001 AndAlso
                                                            p.Z >= o.Min(Function(q) q.Z) - 0.000001 AndAlso p.Z <= o.Max(Function(q) q.Z) + 0.000001)
        End Function

        Private Shared Function Chain(group As List(Of Edge)) As List(Of Edge)
            Dim path As New List(Of Edge) From {group(0)}, rest = group.Skip(1).ToList()
            While rest.Count > 0
                Dim nxt = If(rest.FirstOrDefault(Function(x) Meet(path.Last(), x)), rest(0))
                path.Add(nxt) : rest.Remove(nxt)
            End While
            Return path
        End Function

        Private Shared Function Ends(e As Edge) As List(Of Point)
            Dim g = TryCast(e.Geometry, StubObject)
            If g Is Nothing Then Return New List(Of Point)
            Return {g.GetValue("StartPoint"), g.GetValue("EndPoint")}.OfType(Of Point)().ToList()
        End Function

        Private Shared Function Meet(a As Edge, b As Edge) As Boolean
            Return Ends(a).Any(Function(p) Ends(b).Any(Function(q) Math.Abs(p.X - q.X) + Math.Abs(p.Y - q.Y) + Math.Abs(p.Z - q.Z) < 0.000001))
        End Function

        ' The span of a loop's end points, or its circle's diameter.
        Private Shared Function Width(loopEdges As List(Of Edge)) As Double
            Dim pts = loopEdges.SelectMany(AddressOf Ends).ToList()
            Dim span = If(pts.Count = 0, 0.0, Math.Sqrt((pts.Max(Function(p) p.X) - pts.Min(Function(p) p.X)) ^ 2 +
                                                         (pts.Max(Function(p) p.Y) - pts.Min(Function(p) p.Y)) ^ 2 +
                                                         (pts.Max(Function(p) p.Z) - pts.Min(Function(p) p.Z)) ^ 2))
            Dim circles = loopEdges.Select(Function(e) TryCast(e.Geometry, Circle)).Where(Function(c) c IsNot Nothing)
            Return Math.Max(span, If(circles.Any(), circles.Max(Function(c) 2 * CDbl(c.Radius)), 0.0))
        End Function
    End Class

    Partial Public Class Face
        ' A ThreadInfo for each thread on the face: a tapped hole's tap info on its cylinder of the hole's diameter.
        Public ReadOnly Property ThreadInfos As ObjectCollection
            Get
                Dim hole = TryCast(CreatedByFeature, HoleFeature), cyl = TryCast(Geometry, Cylinder)
                Dim threaded = hole IsNot Nothing AndAlso hole.Tapped AndAlso hole.TapInfo IsNot Nothing AndAlso cyl IsNot Nothing AndAlso
                               Math.Abs(2 * cyl.Radius - CDbl(hole.HoleDiameter.Value)) < 0.000001
                Return New ObjectCollection(If(threaded, {hole.TapInfo}, {}))
            End Get
        End Property

        ' On a body's plane or cylinder face: the point seen square onto its surface where the face is there,
        ' else the nearest point of its edges (each taken at 64 points along it).
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            Dim pl = TryCast(Geometry, Plane), cyl = TryCast(Geometry, Cylinder), body = TryCast(SurfaceBody, SurfaceBody)
            If name <> "GetClosestPointTo" OrElse HasValue(name) OrElse (pl Is Nothing AndAlso cyl Is Nothing) OrElse body Is Nothing Then Return MyBase.Invoke(name, args)
            Dim p = Xyz(args(0)), onSurface As Double()
            If pl IsNot Nothing Then
                Dim n = Xyz(pl.Normal)
                onSurface = Sub3(p, Scale(n, Dot(Sub3(p, Xyz(pl.RootPoint)), n)))
            Else
                Dim a = Xyz(cyl.AxisVector), d = Sub3(p, Xyz(cyl.BasePoint)), radial = Sub3(d, Scale(a, Dot(d, a)))
                If Norm(radial) < 0.000000001 Then radial = Perpendicular(a)
                onSurface = Add3(Add3(Xyz(cyl.BasePoint), Scale(a, Dot(d, a))), Scale(Unit(radial), cyl.Radius))
            End If
            If body.OnFace(Me, onSurface, 0.000001) Then Return ToPoint(onSurface)
            Dim best As Double() = Nothing
            For Each e As Edge In DirectCast(GetValue("Edges"), IEnumerable)
                Dim ev = DirectCast(e.Evaluator, CurveEvaluator), t0, t1 As Double
                ev.GetParamExtents(t0, t1)
                For k = 0 To 64
                    Dim q As Double() = Nothing
                    ev.GetPointAtParam({t0 + (t1 - t0) * k / 64}, q)
                    If best Is Nothing OrElse Norm(Sub3(q, p)) < Norm(Sub3(best, p)) Then best = q
                Next
            Next
            Return If(best Is Nothing, Nothing, ToPoint(best))
        End Function
    End Class
End Namespace
