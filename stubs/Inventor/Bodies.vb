' Stand-in for Autodesk Inventor's API: solid bodies, their faces and edges, written from the add-in's
' calls. No CAD kernel: a body is the blocks and cylinders (a countersink's cone) it was made of, each added or taken away;
' its faces are planes, cylinders and cones, its edges lines and circles, found by plain geometry.
Namespace Inventor

    ' One block (Min..Max) or cylinder (Base, Axis, Radius, Height) a body is made of; a cone (a countersink) when
    ' its radius at the far end, EndRadius, is given.
    Friend Class BodyPiece
        Public IsBlock As Boolean
        Public Subtract As Boolean
        Public Min, Max, Base As Double()
        Public Axis As Double()
        Public Radius, Height, EndRadius As Double
        Public ReadOnly Faces As New List(Of Face)
        Public ReadOnly Edges As New List(Of Edge)
        ' A block's six sides in AddBlock's order; a side taken away with nothing behind it is Nothing.
        Public Sides As List(Of Face)

        Public Function Copy() As BodyPiece
            Return New BodyPiece() With {.IsBlock = IsBlock, .Subtract = Subtract, .Min = Min, .Max = Max, .Base = Base, .Axis = Axis, .Radius = Radius, .Height = Height, .EndRadius = EndRadius}
        End Function

        ' The radius at t along the axis: a cylinder's, or a cone's between its two ends.
        Public Function RadiusAt(t As Double) As Double
            If EndRadius <= 0 Then Return Radius
            Return Radius + (EndRadius - Radius) * Math.Max(0, Math.Min(Height, t)) / Height
        End Function

        ' 1 inside, 0 on the boundary, -1 outside.
        Public Function Where(p As Double(), tol As Double) As Integer
            If IsBlock Then
                Dim r = 1
                For i = 0 To 2
                    If p(i) < Min(i) - tol OrElse p(i) > Max(i) + tol Then Return -1
                    If p(i) < Min(i) + tol OrElse p(i) > Max(i) - tol Then r = 0
                Next
                Return r
            End If
            Dim d = Sub3(p, Base), t = Dot(d, Axis)
            Dim radial = Norm(Sub3(d, Scale(Axis, t)))
            If t < -tol OrElse t > Height + tol OrElse radial > RadiusAt(t) + tol Then Return -1
            If t < tol OrElse t > Height - tol OrElse radial > RadiusAt(t) - tol Then Return 0
            Return 1
        End Function

        ' Its box meets the box lo..hi (its own box taken once it is in a body).
        Private _lo, _hi As Double()
        Public Function Reaches(lo As Double(), hi As Double()) As Boolean
            Bounds()
            For i = 0 To 2
                If _lo(i) > hi(i) + 0.000001 OrElse _hi(i) < lo(i) - 0.000001 Then Return False
            Next
            Return True
        End Function

        ' Its box's corners, lowest and highest.
        Public Function Bounds() As Double()()
            If _lo Is Nothing Then
                _lo = If(IsBlock, Min, Enumerable.Range(0, 3).Select(Function(i) Math.Min(Base(i), Base(i) + Axis(i) * Height) - Math.Max(Radius, EndRadius)).ToArray())
                _hi = If(IsBlock, Max, Enumerable.Range(0, 3).Select(Function(i) Math.Max(Base(i), Base(i) + Axis(i) * Height) + Math.Max(Radius, EndRadius)).ToArray())
            End If
            Return {_lo, _hi}
        End Function

        ' All it is, to the bit (a trim's key; taken once it is in a body, as its box).
        Private _key As String
        Public Function Key() As String
            If _key Is Nothing Then
                Dim none As Double() = {}
                _key = IsBlock & "," & Subtract & ";" & Exact({If(Min, none), If(Max, none), If(Base, none), If(Axis, none), New Double() {Radius, Height, EndRadius}}.SelectMany(Function(x) x))
            End If
            Return _key
        End Function

        ' Within the cylinder's cross-section along its length: a hole's mouth, not the face it opens in.
        Public Function Covers(p As Double(), tol As Double) As Boolean
            If IsBlock Then Return False
            Dim d = Sub3(p, Base), t = Dot(d, Axis)
            Return t >= -tol AndAlso t <= Height + tol AndAlso Norm(Sub3(d, Scale(Axis, t))) < RadiusAt(t) - tol
        End Function

        Public ReadOnly Property Volume As Double
            Get
                If IsBlock Then Return (Max(0) - Min(0)) * (Max(1) - Min(1)) * (Max(2) - Min(2))
                If EndRadius > 0 Then Return Math.PI * Height * (Radius * Radius + Radius * EndRadius + EndRadius * EndRadius) / 3
                Return Math.PI * Radius * Radius * Height
            End Get
        End Property
    End Class

    Friend Module BodyMath
        ' Numbers to the bit, in a row.
        Friend Function Exact(xs As IEnumerable(Of Double)) As String
            Return String.Join(",", xs.Select(Function(x) BitConverter.DoubleToInt64Bits(x)))
        End Function

        Friend Function Sub3(a As Double(), b As Double()) As Double()
            Return {a(0) - b(0), a(1) - b(1), a(2) - b(2)}
        End Function
        Friend Function Add3(a As Double(), b As Double()) As Double()
            Return {a(0) + b(0), a(1) + b(1), a(2) + b(2)}
        End Function
        Friend Function Scale(a As Double(), f As Double) As Double()
            Return {a(0) * f, a(1) * f, a(2) * f}
        End Function
        Friend Function Unit(a As Double()) As Double()
            Return Scale(a, 1 / Norm(a))
        End Function
        Friend Function ToPoint(a As Double()) As Point
            Return New Point(a(0), a(1), a(2))
        End Function
        ' The last point still inside between tIn (inside) and tOut (outside), found by halving n times.
        Friend Function LastInside(inside As Func(Of Double, Boolean), tIn As Double, tOut As Double, n As Integer) As Double
            For k = 1 To n
                Dim m = (tIn + tOut) / 2
                If inside(m) Then tIn = m Else tOut = m
            Next
            Return tIn
        End Function
        ' How far a circle of radius r square to the unit axis reaches along x, y and z from its centre.
        Friend Function CircleReach(axis As Double(), r As Double) As Double()
            Return axis.Select(Function(a) r * Math.Sqrt(Math.Max(0, 1 - a * a))).ToArray()
        End Function
        ' Any unit vector square to n.
        Friend Function Perpendicular(n As Double()) As Double()
            Return Unit(Cross(n, If(Math.Abs(n(0)) < 0.9, New Double() {1, 0, 0}, New Double() {0, 1, 0})))
        End Function

        Private _key As Integer
        Friend Function NewFace(body As SurfaceBody, geometry As Object, type As SurfaceTypeEnum, pointOnFace As Double()) As Face
            _key += 1
            Dim f As New Face()
            f.SetValue("SurfaceType", type)
            f.Geometry = geometry
            f.SurfaceBody = body
            f.Parent = body
            f.PointOnFace = ToPoint(pointOnFace)
            f.TransientKey = _key
            f.InternalName = "F" & _key.ToString()
            f.SetValue("Edges", New Edges())
            f.Evaluator = New SurfaceEvaluator(f)
            Return f
        End Function

        Friend Function NewPlane(root As Double(), normal As Double()) As Plane
            Dim pl As New Plane()
            pl.RootPoint = ToPoint(root)
            pl.Normal = New UnitVector(normal(0), normal(1), normal(2))
            Return pl
        End Function

        Friend Function NewCylinder(base As Double(), axis As Double(), radius As Double) As Cylinder
            Return New Cylinder() With {.BasePoint = ToPoint(base), .AxisVector = New UnitVector(axis(0), axis(1), axis(2)), .Radius = radius}
        End Function

        ' A cone piece's surface: its radius at the base point, widening or narrowing along the axis.
        Friend Function NewCone(piece As BodyPiece) As Cone
            Return New Cone() With {.BasePoint = ToPoint(piece.Base), .AxisVector = New UnitVector(piece.Axis(0), piece.Axis(1), piece.Axis(2)), .Radius = piece.Radius,
                                    .HalfAngle = Math.Atan(Math.Abs(piece.EndRadius - piece.Radius) / piece.Height), .IsExpanding = piece.EndRadius > piece.Radius}
        End Function

        ' An edge between the given faces: its geometry a LineSegment or a Circle.
        Friend Function NewEdge(geometry As Object, type As CurveTypeEnum, ParamArray faces As Face()) As Edge
            _key += 1
            Dim e As New Edge()
            e.Geometry = geometry
            e.SetValue("GeometryType", type)
            e.TransientKey = _key
            e.SetValue("Faces", New Faces(faces))
            ' A line's vertices are its ends; a circle has one, where it starts and stops.
            Dim body = DirectCast(faces(0).SurfaceBody, SurfaceBody)
            Dim line = TryCast(geometry, LineSegment), circle = TryCast(geometry, Circle)
            If line IsNot Nothing Then
                e.StartVertex = body.VertexAt(Xyz(line.StartPoint)) : e.StopVertex = body.VertexAt(Xyz(line.EndPoint))
            ElseIf circle IsNot Nothing Then
                e.StartVertex = body.VertexAt(Add3(Xyz(circle.Center), Scale(Perpendicular(Xyz(circle.Normal)), CDbl(circle.Radius))))
                e.StopVertex = e.StartVertex
            ElseIf TypeOf geometry Is Arc3d Then
                e.StartVertex = body.VertexAt(Xyz(geometry.StartPoint)) : e.StopVertex = body.VertexAt(Xyz(geometry.EndPoint))
            End If
            For Each f In faces
                DirectCast(f.GetValue("Edges"), Edges).AddItem(e)
            Next
            Return e
        End Function

        ' The vertices of the edges given, each once.
        Friend Function VerticesOf(edges As IEnumerable) As StubCollection
            Dim found As New List(Of Object)
            For Each e As Edge In If(edges, New Edge() {})
                For Each v In {e.StartVertex, e.StopVertex}
                    If v IsNot Nothing AndAlso Not found.Contains(v) Then found.Add(v)
                Next
            Next
            Return New StubCollection(found)
        End Function

        Friend Function NewLine(a As Double(), b As Double()) As LineSegment
            Dim l As New LineSegment()
            l.StartPoint = ToPoint(a)
            l.EndPoint = ToPoint(b)
            Dim d = Unit(Sub3(b, a))
            l.Direction = New UnitVector(d(0), d(1), d(2))
            Return l
        End Function

        Friend Function NewCircle(center As Double(), normal As Double(), radius As Double) As Circle
            Dim c As New Circle()
            c.Center = ToPoint(center)
            c.Normal = New UnitVector(normal(0), normal(1), normal(2))
            c.Radius = radius
            Return c
        End Function
    End Module

    Partial Public Class SurfaceBody
        Friend ReadOnly Pieces As New List(Of BodyPiece)

        ' Faces, edges, containment and volume are the pieces' until a caller sets its own; a surface body (no solid) has no volume.
        Public Sub New()
            IsSolid = True
            Visible = True
            Name = ""
            SetValue("Faces", New Faces())
            SetValue("Edges", New Edges())
            SetValue("IsPointInside", New Func(Of Object(), Object)(Function(a) Containment(a(0))))
            SetValue("Volume", New Func(Of Object(), Object)(Function(a) If(CBool(IsSolid), Pieces.Sum(Function(x) If(x.Subtract, -CutVolume(x), x.Volume)), 0.0)))
        End Sub

        ' What a piece taken away takes: all its volume when it lies in a block of material and meets no
        ' piece taken away before it; else its volume by the share of 24 x 24 x 24 points across its box,
        ' of those in it, that lie in material and in no piece taken away before it (cuts overlap).
        Private Function CutVolume(piece As BodyPiece) As Double
            Dim box = piece.Bounds(), around = Near(box(0), box(1))
            Dim added = around.Where(Function(x) Not x.Subtract).ToList(), before = around.Where(Function(x) x.Subtract AndAlso Pieces.IndexOf(x) < Pieces.IndexOf(piece)).ToList()
            If before.Count = 0 AndAlso added.Any(Function(x) x.IsBlock AndAlso x.Where(box(0), 0.000001) >= 0 AndAlso x.Where(box(1), 0.000001) >= 0) Then Return piece.Volume
            Const n = 24
            Dim inside = 0, taken = 0
            For i = 0 To n - 1
                For j = 0 To n - 1
                    For k = 0 To n - 1
                        Dim p = {box(0)(0) + (box(1)(0) - box(0)(0)) * (i + 0.5) / n, box(0)(1) + (box(1)(1) - box(0)(1)) * (j + 0.5) / n, box(0)(2) + (box(1)(2) - box(0)(2)) * (k + 0.5) / n}
                        If piece.Where(p, 0) < 0 Then Continue For
                        inside += 1
                        If added.Any(Function(x) x.Where(p, 0) = 1) AndAlso Not before.Any(Function(x) x.Where(p, 0) >= 0) Then taken += 1
                    Next
                Next
            Next
            Return If(inside = 0, 0, piece.Volume * taken / inside)
        End Function

        Friend ReadOnly Property FaceList As StubCollection
            Get
                Return DirectCast(GetValue("Faces"), StubCollection)
            End Get
        End Property

        ' Edges that meet at a point (to 5 decimals) share its vertex.
        Private ReadOnly _vertices As New Dictionary(Of String, Vertex)
        Friend Function VertexAt(p As Double()) As Vertex
            Dim key = String.Join(";", p.Select(Function(c) (Math.Round(c, 5) + 0.0).ToString("0.00000", Globalization.CultureInfo.InvariantCulture)))
            Dim v As Vertex = Nothing
            If Not _vertices.TryGetValue(key, v) Then v = New Vertex() With {.Point = ToPoint(p)} : _vertices.Add(key, v)
            Return v
        End Function

        Friend ReadOnly Property EdgeList As StubCollection
            Get
                Return DirectCast(GetValue("Edges"), StubCollection)
            End Get
        End Property

        ' A block's six faces and twelve edges.
        Friend Shared Function Block(min As Double(), max As Double()) As SurfaceBody
            Dim b As New SurfaceBody()
            b.AddBlock(New BodyPiece() With {.IsBlock = True, .Min = min, .Max = max})
            Return b
        End Function

        ' A block taken away faces into its gap; its side with no material behind it is no face, and its
        ' edges are made once the other pieces' faces are there (BlockEdges).
        Friend Sub AddBlock(piece As BodyPiece)
            If Not Pieces.Contains(piece) Then Pieces.Add(piece)
            Dim lo = piece.Min, hi = piece.Max
            Dim sides As New List(Of Face)
            For axis = 0 To 2
                For Each top In {False, True}
                    Dim n = {0.0, 0.0, 0.0}
                    n(axis) = If(top Xor piece.Subtract, 1.0, -1.0)
                    Dim root = If(top, hi, lo)
                    Dim centre = Scale(Add3(lo, hi), 0.5)
                    centre(axis) = root(axis)
                    If piece.Subtract AndAlso Not Behind(lo, hi, axis, root(axis), n) Then sides.Add(Nothing) : Continue For
                    Dim f = NewFace(Me, NewPlane(root, n), SurfaceTypeEnum.kPlaneSurface, centre)
                    sides.Add(f)
                Next
            Next
            piece.Faces.AddRange(sides.Where(Function(f) f IsNot Nothing))
            piece.Sides = sides
            If piece.Subtract Then Collect(piece) : Return
            BlockEdges(piece)
            Collect(piece)
        End Sub

        ' A block taken away from the body as made: its sides and edges against the pieces there, the
        ' edges it cuts trimmed.
        Friend Sub CutBlock(piece As BodyPiece)
            AddBlock(piece)
            BlockEdges(piece)
            TrimEdges()
        End Sub

        ' The pieces whose boxes meet the box lo..hi.
        Private Function Near(lo As Double(), hi As Double()) As List(Of BodyPiece)
            Return Pieces.Where(Function(x) x.Reaches(lo, hi)).ToList()
        End Function

        ' Material just behind the block's side at any of 5 x 5 points across it.
        Private Function Behind(lo As Double(), hi As Double(), axis As Integer, at As Double, n As Double()) As Boolean
            Dim a1 = (axis + 1) Mod 3, a2 = (axis + 2) Mod 3
            Dim flo = CType(lo.Clone(), Double()), fhi = CType(hi.Clone(), Double())
            flo(axis) = at - 0.00001 : fhi(axis) = at + 0.00001
            Dim around = Near(flo, fhi)
            For i = 0 To 4
                For j = 0 To 4
                    Dim p = {0.0, 0.0, 0.0}
                    p(axis) = at : p(a1) = lo(a1) + (hi(a1) - lo(a1)) * (i + 0.5) / 5 : p(a2) = lo(a2) + (hi(a2) - lo(a2)) * (j + 0.5) / 5
                    If Where(Sub3(p, Scale(n, 0.000001)), 0.000000001, around) >= 0 Then Return True
                Next
            Next
            Return False
        End Function

        ' Each edge runs along one axis, between the two sides it borders; where a side was taken
        ' away, between the other and the body's face through the edge, if there is one.
        Private Sub BlockEdges(piece As BodyPiece)
            Dim lo = piece.Min, hi = piece.Max, sides = piece.Sides
            For axis = 0 To 2
                Dim a1 = (axis + 1) Mod 3, a2 = (axis + 2) Mod 3
                For Each s1 In {False, True}
                    For Each s2 In {False, True}
                        Dim start = {0.0, 0.0, 0.0}
                        start(axis) = lo(axis) : start(a1) = If(s1, hi(a1), lo(a1)) : start(a2) = If(s2, hi(a2), lo(a2))
                        Dim finish = CType(start.Clone(), Double())
                        finish(axis) = hi(axis)
                        Dim mid = Scale(Add3(start, finish), 0.5)
                        Dim faces = {sides(a1 * 2 + If(s1, 1, 0)), sides(a2 * 2 + If(s2, 1, 0))}.Select(Function(f) If(f, FaceThrough(mid, piece))).Where(Function(f) f IsNot Nothing).Distinct().ToArray()
                        If faces.Length < 2 Then Continue For
                        Dim e = NewEdge(NewLine(start, finish), CurveTypeEnum.kLineSegmentCurve, faces)
                        piece.Edges.Add(e)
                        If piece.Subtract Then EdgeList.AddItem(e)
                    Next
                Next
            Next
        End Sub

        ' A face of another piece whose surface holds the point, within that piece.
        Private Function FaceThrough(p As Double(), piece As BodyPiece) As Face
            For Each other In Near(p, p).Where(Function(x) x IsNot piece)
                For Each f In other.Faces
                    Dim pl = TryCast(f.Geometry, Plane)
                    Dim onSurface = If(pl IsNot Nothing, Math.Abs(Dot(Sub3(p, Xyz(pl.RootPoint)), Xyz(pl.Normal))) < 0.000001,
                                       Not other.IsBlock AndAlso Math.Abs(Norm(Sub3(Sub3(p, other.Base), Scale(other.Axis, Dot(Sub3(p, other.Base), other.Axis)))) - other.Radius) < 0.000001)
                    If onSurface AndAlso other.Where(p, 0.000001) = 0 Then Return f
                Next
            Next
            Return Nothing
        End Function

        ' The stretches a joined edge kept (or Nothing: all of it), by the edge, its faces and the pieces about it:
        ' a union made again (each piece added is a Rebuild) re-trims only the edges its new pieces reach.
        Private ReadOnly _trims As New Dictionary(Of String, List(Of Double()))

        ' A line's, circle's, plane's or cylinder's numbers, written out in full; Nothing for another shape.
        Private Shared Function Shape(g As Object) As String
            Dim xs As IEnumerable(Of Double) = Nothing, c = TryCast(g, Circle), l = TryCast(g, LineSegment), pl = TryCast(g, Plane), w = TryCast(g, Cylinder)
            If c IsNot Nothing Then xs = Xyz(c.Center).Concat(Xyz(c.Normal)).Concat({CDbl(c.Radius)})
            If l IsNot Nothing Then xs = Xyz(l.StartPoint).Concat(Xyz(l.EndPoint))
            If pl IsNot Nothing Then xs = Xyz(pl.RootPoint).Concat(Xyz(pl.Normal))
            If w IsNot Nothing Then xs = Xyz(w.BasePoint).Concat(Xyz(w.AxisVector)).Concat({CDbl(w.Radius)})
            Return If(xs Is Nothing, Nothing, g.GetType().Name & ":" & Exact(xs))
        End Function

        ' Each line and circle keeps the stretches with the body's material just behind it (against
        ' its plane faces' normals) and, at a cylinder's end, its wall next to it in no other piece taken
        ' away: cut by another piece, it leaves the lines and arcs between the cuts. An added piece's edge
        ' beside another added piece keeps only the stretches where each of its faces is the body's face
        ' just beside it (a block's end inside a round joined onto it goes, the round's rim over the block
        ' goes); a face left with no edge there is no face. A stretch under 0.1 mm is where a hole only touches
        ' a face (the nudge off the face reaches into it), no edge.
        Private Sub TrimEdges()
            Dim bare As New HashSet(Of Face)
            Dim owners As New Dictionary(Of Edge, BodyPiece)
            For Each x In Pieces
                For Each e In x.Edges
                    owners(e) = x
                Next
            Next
            For Each e In EdgeList.Cast(Of Edge)().ToList()
                Dim owner As BodyPiece = Nothing
                owners.TryGetValue(e, owner)
                Dim circle = TryCast(e.Geometry, Circle), line = TryCast(e.Geometry, LineSegment)
                If circle Is Nothing AndAlso line Is Nothing Then Continue For
                ' Only the pieces about the edge can cut it.
                Dim ends = If(circle Is Nothing, {Xyz(line.StartPoint), Xyz(line.EndPoint)},
                              {Sub3(Xyz(circle.Center), {circle.Radius, circle.Radius, circle.Radius}), Add3(Xyz(circle.Center), {circle.Radius, circle.Radius, circle.Radius})})
                Dim around = Near(Enumerable.Range(0, 3).Select(Function(i) Math.Min(ends(0)(i), ends(1)(i))).ToArray(),
                                  Enumerable.Range(0, 3).Select(Function(i) Math.Max(ends(0)(i), ends(1)(i))).ToArray())
                Dim joined = owner IsNot Nothing AndAlso Not owner.Subtract AndAlso around.Any(Function(x) x IsNot owner AndAlso Not x.Subtract)
                If Not joined AndAlso (owner Is Nothing OrElse Not owner.Subtract) AndAlso Not around.Any(Function(x) x.Subtract) Then Continue For
                Dim faces = e.Faces.Cast(Of Face)().ToArray()
                Dim span = If(circle Is Nothing, 1.0, 2 * Math.PI)
                Dim c, n, u, v, a, d As Double()
                If circle IsNot Nothing Then
                    c = Xyz(circle.Center) : n = Unit(Xyz(circle.Normal)) : u = Perpendicular(n) : v = Cross(n, u)
                Else
                    a = Xyz(line.StartPoint) : d = Sub3(Xyz(line.EndPoint), a)
                End If
                Dim at = Function(t As Double) If(circle Is Nothing, Add3(a, Scale(d, t)),
                                                  Add3(c, Add3(Scale(u, CDbl(circle.Radius) * Math.Cos(t)), Scale(v, CDbl(circle.Radius) * Math.Sin(t)))))
                Dim normal = Function(f As Face, p As Double()) As Double()
                                 Dim nf As Double() = Nothing
                                 DirectCast(f.Evaluator, SurfaceEvaluator).GetNormalAtPoint(p, nf)
                                 Return nf
                             End Function
                ' The face's surface at the point with material behind it and none before it.
                Dim bounds = Function(f As Face, p As Double()) Where(Sub3(p, Scale(normal(f, p), 0.000001)), 0.000000001, around) = 1 AndAlso
                                                              Where(Add3(p, Scale(normal(f, p), 0.000001)), 0.000000001, around) = -1
                ' Each face bounds the body on one side of the edge or the other, just off it across the edge.
                Dim faced = Function(p As Double()) As Boolean
                                Dim tangent = If(circle Is Nothing, Unit(d), Unit(Cross(n, Sub3(p, c))))
                                Return faces.All(Function(f)
                                                     Dim s = Unit(Cross(tangent, normal(f, p)))
                                                     Return bounds(f, Add3(p, Scale(s, 0.00001))) OrElse bounds(f, Sub3(p, Scale(s, 0.00001)))
                                                 End Function)
                            End Function
                ' A sample on an edge is tested with a tolerance far under the nudge but over the rounding of
                ' coordinates some metres from 0 (1e-14 cut a hole's rim at x = 240 cm into four arcs).
                Dim kept = Function(t As Double) As Boolean
                               Dim p = at(t), q = p
                               If joined AndAlso Not faced(p) Then Return False
                               For Each f In faces.Where(Function(x) TypeOf x.Geometry Is Plane)
                                   Dim nf As Double() = Nothing
                                   DirectCast(f.Evaluator, SurfaceEvaluator).GetNormalAtPoint(p, nf)
                                   q = Sub3(q, Scale(nf, 0.000000001))
                               Next
                               If Where(q, 0.0000000001, around) < 0 Then Return False
                               If circle Is Nothing OrElse owner Is Nothing OrElse owner.IsBlock Then Return True
                               Dim inward = If(Dot(Sub3(p, owner.Base), owner.Axis) < owner.Height / 2, owner.Axis, Scale(owner.Axis, -1))
                               Dim wall = Add3(p, Scale(inward, 0.000001))
                               Return Not around.Any(Function(x) x IsNot owner AndAlso x.Subtract AndAlso x.Where(wall, 0.00000000000001) = 1)
                           End Function
                Dim shapes = If(joined, {e.Geometry}.Concat(faces.Select(Function(f) f.Geometry)).Select(AddressOf Shape).ToList(), Nothing)
                Dim key = If(joined AndAlso Not shapes.Contains(Nothing), String.Join("|", shapes.Concat(faces.Select(Function(f) DirectCast(f.Evaluator, SurfaceEvaluator).Inward.ToString())).
                                                                              Concat(around.Select(Function(x) If(x Is owner, "owner ", "") & x.Key())).Concat({owner.Key()})), Nothing)
                Dim runs As List(Of Double()) = Nothing
                If key IsNot Nothing AndAlso _trims.TryGetValue(key, runs) Then
                    If runs Is Nothing Then Continue For
                    runs = runs.Select(Function(r) CType(r.Clone(), Double())).ToList()
                Else
                    Const steps = 72
                    Dim ts = Enumerable.Range(0, steps + 1).Select(Function(i) span * i / steps).ToList()
                    Dim ok = ts.Select(kept).ToList()
                    If ok.All(Function(k) k) Then
                        If key IsNot Nothing Then _trims(key) = Nothing
                        Continue For
                    End If
                    ' Where a kept sample is next to one cut away, the end of the stretch, by halving.
                    Dim edgeOf = Function(tIn As Double, tOut As Double) LastInside(kept, tIn, tOut, 50)
                    ' Stretches as (start, end) parameters; on a circle one may run on past 2 pi.
                    runs = New List(Of Double())
                    Dim first = If(circle Is Nothing, 0, ok.IndexOf(False))
                    Dim i0 = -1
                    For k = 0 To steps
                        Dim i = If(circle Is Nothing, k, (first + k) Mod steps)
                        Dim t = span * (first + k) / steps
                        If ok(i) AndAlso i0 < 0 Then i0 = k : runs.Add({If(k = 0, t, edgeOf(t, t - span / steps)), t})
                        If ok(i) Then runs.Last()(1) = t
                        If Not ok(i) AndAlso i0 >= 0 Then runs.Last()(1) = edgeOf(runs.Last()(1), t) : i0 = -1
                    Next
                    If key IsNot Nothing Then _trims(key) = runs.Select(Function(r) CType(r.Clone(), Double())).ToList()
                End If
                ' Where a round touches a joined block's face the stretch ends on the vertex there (halving
                ' stops short of a touching point).
                If joined AndAlso circle IsNot Nothing AndAlso runs.Count > 0 Then
                    ' The vertices on the circle (looked at first within its box).
                    Dim reach = CDbl(circle.Radius) + 0.00001
                    Dim rim = _vertices.Values.Select(Function(x) DirectCast(x.Point, Point)).Where(Function(w) Math.Abs(w.X - c(0)) < reach AndAlso Math.Abs(w.Y - c(1)) < reach AndAlso Math.Abs(w.Z - c(2)) < reach).
                        Select(Function(w) Xyz(w)).Where(Function(w) Math.Abs(Norm(Sub3(w, c)) - CDbl(circle.Radius)) < 0.000001 AndAlso Math.Abs(Dot(Sub3(w, c), n)) < 0.000001).ToList()
                    For Each r In runs
                        For k = 0 To 1
                            Dim p = at(r(k))
                            Dim q = rim.Where(Function(w) Norm(Sub3(w, p)) < 0.01 * CDbl(circle.Radius)).OrderBy(Function(w) Norm(Sub3(w, p))).FirstOrDefault()
                            If q Is Nothing Then Continue For
                            Dim tq = Math.Atan2(Dot(Sub3(q, c), v), Dot(Sub3(q, c), u))
                            r(k) = tq + 2 * Math.PI * Math.Round((r(k) - tq) / (2 * Math.PI))
                        Next
                    Next
                End If
                EdgeList.RemoveItem(e)
                owner?.Edges.Remove(e)
                For Each f In faces
                    DirectCast(f.GetValue("Edges"), Edges).RemoveItem(e)
                    If joined Then bare.Add(f)
                Next
                For Each r In runs.Where(Function(x) (x(1) - x(0)) * If(circle Is Nothing, Norm(d), CDbl(circle.Radius)) > 0.01)
                    Dim cut As Edge
                    If circle Is Nothing Then
                        cut = NewEdge(NewLine(at(r(0)), at(r(1))), CurveTypeEnum.kLineSegmentCurve, faces)
                    Else
                        Dim arc As New Arc3d() With {.Center = ToPoint(c), .Radius = circle.Radius, .StartPoint = ToPoint(at(r(0))), .EndPoint = ToPoint(at(r(1)))}
                        arc.Normal = New UnitVector(n(0), n(1), n(2))
                        cut = NewEdge(arc, CurveTypeEnum.kCircularArcCurve, faces)
                    End If
                    owner?.Edges.Add(cut)
                    EdgeList.AddItem(cut)
                Next
            Next
            For Each f In bare.Where(Function(x) DirectCast(x.GetValue("Edges"), Edges).Count = 0)
                FaceList.RemoveItem(f)
                For Each x In Pieces
                    x.Faces.Remove(f)
                Next
            Next
        End Sub

        ' A cylinder's wall (facing its axis when taken away), with a circle edge at each end; an added one's
        ' end not on a plane face there is a flat face of its own (EndFace). A cone's wall likewise, its narrow
        ' end taken away on the wall of the hole it widens (a countersink) meeting that wall.
        Friend Sub AddCylinder(piece As BodyPiece)
            If Not Pieces.Contains(piece) Then Pieces.Add(piece)
            Dim across = Perpendicular(piece.Axis)
            Dim mid = Add3(Add3(piece.Base, Scale(across, piece.RadiusAt(piece.Height / 2))), Scale(piece.Axis, piece.Height / 2))
            Dim wall = If(piece.EndRadius > 0, NewFace(Me, NewCone(piece), SurfaceTypeEnum.kConeSurface, mid),
                          NewFace(Me, NewCylinder(piece.Base, piece.Axis, piece.Radius), SurfaceTypeEnum.kCylinderSurface, mid))
            DirectCast(wall.Evaluator, SurfaceEvaluator).Inward = piece.Subtract
            piece.Faces.Add(wall)
            Dim around = Near({0, 1, 2}.Select(Function(i) Math.Min(piece.Base(i), piece.Base(i) + piece.Axis(i) * piece.Height) - piece.Radius).ToArray(),
                              {0, 1, 2}.Select(Function(i) Math.Max(piece.Base(i), piece.Base(i) + piece.Axis(i) * piece.Height) + piece.Radius).ToArray())
            ' The near pieces' faces and those their edges border (a round joined onto a block ends on the block's faces).
            Dim nearFaces As New HashSet(Of Face)(around.SelectMany(Function(x) x.Faces.Concat(x.Edges.SelectMany(Function(e) e.Faces.Cast(Of Face)()))))
            Dim cap As Face = Nothing
            For Each t In {0.0, piece.Height}
                Dim center = Add3(piece.Base, Scale(piece.Axis, t))
                Dim onPlane = FaceList.Cast(Of Face)().FirstOrDefault(Function(f) nearFaces.Contains(f) AndAlso f.SurfaceType = SurfaceTypeEnum.kPlaneSurface AndAlso ContainsOnPlane(f, center, piece.Axis))
                Dim rim = Add3(center, Scale(across, piece.RadiusAt(t)))
                If onPlane Is Nothing AndAlso piece.EndRadius > 0 AndAlso piece.Subtract Then
                    onPlane = around.Where(Function(x) x IsNot piece AndAlso x.Subtract AndAlso Not x.IsBlock AndAlso x.EndRadius <= 0 AndAlso Norm(Cross(x.Axis, piece.Axis)) < 0.00001 AndAlso
                                                       Math.Abs(x.Radius - piece.RadiusAt(t)) < 0.00001 AndAlso x.Where(rim, 0.00001) = 0).
                                     SelectMany(Function(x) x.Faces).FirstOrDefault(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface)
                End If
                If onPlane Is Nothing AndAlso piece.Subtract AndAlso t > 0 Then
                    ' A blind hole's flat bottom.
                    onPlane = NewFace(Me, NewPlane(center, Scale(piece.Axis, -1)), SurfaceTypeEnum.kPlaneSurface, center)
                    piece.Faces.Add(onPlane)
                    cap = onPlane
                    TakeInRims(onPlane, center, piece.Axis, piece.Radius)
                    ' A narrower hole on the axis, cut before, that goes on through the bottom meets it in a circle.
                    For Each x In around.Where(Function(y) y IsNot piece AndAlso y.Subtract AndAlso Not y.IsBlock AndAlso y.EndRadius <= 0 AndAlso y.Radius < piece.Radius - 0.00001 AndAlso
                                                           Norm(Cross(y.Axis, piece.Axis)) < 0.00001 AndAlso y.Where(center, 0.00001) = 1)
                        piece.Edges.Add(NewEdge(NewCircle(center, piece.Axis, x.Radius), CurveTypeEnum.kCircleCurve, x.Faces.First(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface), onPlane))
                    Next
                ElseIf onPlane Is Nothing AndAlso Not piece.Subtract Then
                    onPlane = EndFace(piece, center, If(t > 0, piece.Axis, Scale(piece.Axis, -1)))
                End If
                Dim ends = If(onPlane Is Nothing, {wall}, {wall, onPlane})
                piece.Edges.Add(NewEdge(NewCircle(center, piece.Axis, piece.RadiusAt(t)), CurveTypeEnum.kCircleCurve, ends))
            Next
            ' A plane face along the axis that crosses the wall meets it in two lines (a notch's sides), and a
            ' blind end's bottom in the line across between their ends; an added block's face that touches an
            ' added wall meets it in one line. A face another added piece lies against (a block's end under a round
            ' joined onto it) is inside the body: no line.
            For Each other In around.Where(Function(x) x.IsBlock AndAlso piece.EndRadius <= 0)
                For Each f In other.Faces
                    Dim n = Xyz(DirectCast(f.Geometry, Plane).Normal)
                    Dim d = Dot(Sub3(Xyz(DirectCast(f.Geometry, Plane).RootPoint), piece.Base), n)
                    Dim touches = Not piece.Subtract AndAlso Not other.Subtract AndAlso Math.Abs(Math.Abs(d) - piece.Radius) < 0.000001
                    If Math.Abs(Dot(n, piece.Axis)) > 0.000001 OrElse (Math.Abs(d) >= piece.Radius - 0.000001 AndAlso Not touches) Then Continue For
                    Dim along = Cross(n, piece.Axis), h = If(touches, 0, Math.Sqrt(piece.Radius ^ 2 - d * d))
                    Dim ends As New List(Of Double())
                    For Each sgn In If(touches, {1}, {-1, 1})
                        Dim a = Add3(Add3(piece.Base, Scale(n, d)), Scale(along, sgn * h)), b = Add3(a, Scale(piece.Axis, piece.Height))
                        Dim halfway = Scale(Add3(a, b), 0.5), before = Add3(halfway, Scale(n, 0.000001))
                        If other.Where(halfway, 0.000001) = 0 AndAlso Not Near(before, before).Any(Function(x) x IsNot other AndAlso x IsNot piece AndAlso Not x.Subtract AndAlso x.Where(before, 0) = 1) Then piece.Edges.Add(NewEdge(NewLine(a, b), CurveTypeEnum.kLineSegmentCurve, wall, f)) : ends.Add(b)
                    Next
                    If cap IsNot Nothing AndAlso ends.Count = 2 AndAlso other.Where(Scale(Add3(ends(0), ends(1)), 0.5), 0.000001) = 0 Then
                        piece.Edges.Add(NewEdge(NewLine(ends(0), ends(1)), CurveTypeEnum.kLineSegmentCurve, cap, f))
                    End If
                Next
            Next
            Collect(piece)
        End Sub

        ' An added cylinder's flat end facing out, where it is not all against another added piece's
        ' material: a disc, or a ring round a piece's end met there (whose circle edge, left with its wall
        ' alone, it takes in as its hole). Nothing when all of it is covered.
        Private Function EndFace(piece As BodyPiece, center As Double(), out As Double()) As Face
            Dim u = Perpendicular(out), v = Cross(out, u), free As Double() = Nothing
            For Each r In {0.95, 0.75, 0.5, 0.25, 0.0}
                For k = 0 To 7
                    Dim p = Add3(center, Add3(Scale(u, r * piece.Radius * Math.Cos(k * Math.PI / 4)), Scale(v, r * piece.Radius * Math.Sin(k * Math.PI / 4))))
                    If Not Pieces.Any(Function(x) x IsNot piece AndAlso Not x.Subtract AndAlso x.Where(Add3(p, Scale(out, 0.00001)), 0) = 1) Then free = p : Exit For
                Next
                If free IsNot Nothing Then Exit For
            Next
            If free Is Nothing Then Return Nothing
            Dim f = NewFace(Me, NewPlane(center, out), SurfaceTypeEnum.kPlaneSurface, free)
            piece.Faces.Add(f)
            TakeInRims(f, center, out, piece.Radius)
            Return f
        End Function

        ' A flat end (a ring round a piece's end met there, or a counterbore's floor over a bore cut before it)
        ' takes in each circle edge on it, within its radius, that is left with its wall alone.
        Private Sub TakeInRims(f As Face, center As Double(), out As Double(), radius As Double)
            For Each e In EdgeList.Cast(Of Edge)().Where(Function(x) x.Faces.Count = 1 AndAlso TypeOf x.Geometry Is Circle).ToList()
                Dim c = DirectCast(e.Geometry, Circle)
                If Math.Abs(Dot(Sub3(Xyz(c.Center), center), out)) > 0.00001 OrElse Math.Abs(Dot(Xyz(c.Normal), out)) < 0.999 OrElse
                   Norm(Sub3(Xyz(c.Center), center)) + CDbl(c.Radius) > radius + 0.00001 Then Continue For
                DirectCast(e.Faces, Faces).AddItem(f)
                DirectCast(f.GetValue("Edges"), Edges).AddItem(e)
            Next
        End Sub

        ' A plane square to the axis through the point.
        Private Function ContainsOnPlane(f As Face, p As Double(), axis As Double()) As Boolean
            Dim pl = DirectCast(f.Geometry, Plane)
            If Math.Abs(Dot(Sub3(p, Xyz(pl.RootPoint)), Xyz(pl.Normal))) > 0.00001 OrElse Math.Abs(Dot(Xyz(pl.Normal), axis)) < 0.999 Then Return False
            ' A blind hole's bottom is only as wide as its hole.
            Dim hole = Pieces.FirstOrDefault(Function(x) Not x.IsBlock AndAlso x.Subtract AndAlso x.Faces.Contains(f))
            If hole IsNot Nothing AndAlso hole.Where(p, 0.00001) < 0 Then Return False
            Return Where(p) >= 0
        End Function

        Private Sub Collect(piece As BodyPiece)
            For Each f In piece.Faces
                FaceList.AddItem(f)
            Next
            For Each e In piece.Edges
                EdgeList.AddItem(e)
            Next
        End Sub

        ' The hole's wall (and a blind hole's bottom) from a point along an axis: a depth, or through
        ' the body (depth < 0). Nothing when the body is not there.
        Friend Function Cut(at As Point, axis As Double(), radius As Double, depth As Double, Optional endRadius As Double = 0) As List(Of Face)
            Dim base = Xyz(at)
            If depth < 0 Then
                Dim box = PiecesBox
                depth = 0
                For Each x In {box.MinPoint.X, box.MaxPoint.X}
                    For Each y In {box.MinPoint.Y, box.MaxPoint.Y}
                        For Each z In {box.MinPoint.Z, box.MaxPoint.Z}
                            depth = Math.Max(depth, Dot(Sub3({x, y, z}, base), axis))
                        Next
                    Next
                Next
            End If
            If depth <= 0 Then Return Nothing
            Dim piece As New BodyPiece() With {.Subtract = True, .Base = base, .Axis = Unit(axis), .Radius = radius, .Height = depth, .EndRadius = endRadius}
            AddCylinder(piece)
            TrimEdges()
            Return piece.Faces
        End Function

        ' The same pieces, made again: new faces and edges of the same geometry.
        Friend Function CopyBody() As SurfaceBody
            Dim copy As New SurfaceBody() With {.Name = Name}
            copy.Rebuild(Pieces.Select(Function(x) x.Copy()).ToList())
            Return copy
        End Function

        ' A boolean on the pieces. A union fills the holes the tool's pieces fill (see Outside) and adds
        ' its other pieces; a difference takes the tool's pieces away (from the same block, what is left
        ' is the blank's material in the tool's gaps); an intersection keeps the tool's pieces where the
        ' blank has material: in its blocks, out of its holes.
        Friend Sub Combine(tool As SurfaceBody, kind As BooleanTypeEnum)
            Dim mine = Pieces.ToList()
            Dim added = mine.Where(Function(x) Not x.Subtract).ToList(), taken = mine.Where(Function(x) x.Subtract).ToList()
            Dim toolAdded = tool.Pieces.Where(Function(x) Not x.Subtract).ToList(), toolTaken = tool.Pieces.Where(Function(x) x.Subtract).ToList()
            Dim result As New List(Of BodyPiece), partly As New List(Of BodyPiece)
            Select Case kind
                Case BooleanTypeEnum.kBooleanTypeUnion
                    For Each x In mine
                        result.AddRange(If(x.Subtract, Outside(x, toolAdded), New List(Of BodyPiece) From {x.Copy()}))
                    Next
                    For Each t In toolAdded
                        Dim filled = result.FirstOrDefault(Function(x) x.Subtract AndAlso SamePiece(x, t))
                        If filled IsNot Nothing Then
                            result.Remove(filled)
                        ElseIf Not taken.Any(Function(x) Outside(x, {t}.ToList()).Sum(Function(p) p.Height) < x.Height - 0.000001) AndAlso
                               Not result.Any(Function(x) Not x.Subtract AndAlso SamePiece(x, t)) Then
                            result.Add(t.Copy())
                        End If
                    Next
                Case BooleanTypeEnum.kBooleanTypeDifference
                    If toolAdded.Count > 0 AndAlso toolAdded.All(Function(t) added.Any(Function(x) SamePiece(x, t))) Then
                        For Each x In added.Where(Function(a) Not toolAdded.Any(Function(t) SamePiece(a, t)))
                            result.Add(x.Copy())
                        Next
                        For Each t In toolTaken
                            Dim c = t.Copy() : c.Subtract = False : result.AddRange(Outside(c, taken, partly))
                        Next
                    Else
                        result.AddRange(mine.Select(Function(x) x.Copy()))
                        For Each t In toolAdded
                            Dim same = result.FirstOrDefault(Function(x) Not x.Subtract AndAlso SamePiece(x, t))
                            If same IsNot Nothing Then result.Remove(same) : Continue For
                            Dim c = Clip(t.Copy(), added) : c.Subtract = True
                            If c.Height > 0 OrElse (c.IsBlock AndAlso Enumerable.Range(0, 3).All(Function(i) c.Max(i) > c.Min(i))) Then result.Add(c)
                        Next
                    End If
                Case Else
                    For Each t In toolAdded
                        Dim c = Clip(t.Copy(), added)
                        If c.Height > 0 Then result.AddRange(Outside(c, taken, partly))
                    Next
            End Select
            ' The blank's holes that reach a piece kept only in part are taken away from it.
            result.AddRange(partly.Distinct().Where(Function(x) result.Any(Function(p) Not p.Subtract AndAlso x.Reaches(p.Bounds()(0), p.Bounds()(1)))).Select(Function(x) x.Copy()))
            Rebuild(result)
        End Sub

        ' A cylinder (a cone) less the spans of its axis that pieces on its axis, as wide as it there,
        ' take whole (a cone, a countersink, only where it is that wide): a counterbore's bore and its
        ' counterbore together take a bore cylinder from the mouth. The pieces that take it only in
        ' part, or not on its axis, go to others.
        Private Shared Function Outside(c As BodyPiece, by As List(Of BodyPiece), Optional others As List(Of BodyPiece) = Nothing) As List(Of BodyPiece)
            If c.IsBlock Then Return New List(Of BodyPiece) From {c.Copy()}
            Dim spans As New List(Of Double()) From {New Double() {0, c.Height}}, rc = Math.Max(c.Radius, c.EndRadius), tol = 0.000001
            For Each x In by
                If x.IsBlock Then others?.Add(x) : Continue For
                Dim d = Sub3(x.Base, c.Base), s0 = Dot(d, c.Axis), s1 = s0 + Dot(x.Axis, c.Axis) * x.Height
                Dim r0 = x.Radius, r1 = If(x.EndRadius > 0, x.EndRadius, x.Radius)
                If Math.Abs(Dot(x.Axis, c.Axis)) < 1 - tol OrElse Norm(Sub3(d, Scale(c.Axis, s0))) > tol OrElse Math.Max(r0, r1) < rc - tol Then
                    others?.Add(x) : Continue For
                End If
                If Math.Min(r0, r1) < rc - tol Then others?.Add(x)
                Dim u = If(Math.Min(r0, r1) >= rc - tol, 0, (rc - r0) / (r1 - r0))
                Dim a = If(r0 >= rc - tol, s0, s0 + (s1 - s0) * u), b = If(r1 >= rc - tol, s1, s0 + (s1 - s0) * u)
                Dim lo = Math.Min(a, b), hi = Math.Max(a, b)
                spans = spans.SelectMany(Function(p) {New Double() {p(0), Math.Min(p(1), lo)}, New Double() {Math.Max(p(0), hi), p(1)}}).Where(Function(p) p(1) - p(0) > tol).ToList()
            Next
            If spans.Count = 1 AndAlso spans(0)(0) = 0 AndAlso spans(0)(1) = c.Height Then Return New List(Of BodyPiece) From {c.Copy()}
            Return spans.Select(Function(p)
                                    Dim piece = c.Copy()
                                    piece.Base = Add3(c.Base, Scale(c.Axis, p(0))) : piece.Height = p(1) - p(0)
                                    piece.Radius = c.RadiusAt(p(0)) : piece.EndRadius = If(c.EndRadius > 0, c.RadiusAt(p(1)), 0)
                                    Return piece
                                End Function).ToList()
        End Function

        ' The same block, or a cylinder of the same radius between the same end centres.
        Private Shared Function SamePiece(a As BodyPiece, b As BodyPiece, Optional tol As Double = 0.0001) As Boolean
            If a.IsBlock <> b.IsBlock Then Return False
            If a.IsBlock Then Return Norm(Sub3(a.Min, b.Min)) <= tol AndAlso Norm(Sub3(a.Max, b.Max)) <= tol
            If Math.Abs(a.Radius - b.Radius) > tol Then Return False
            Dim a1 = a.Base, a2 = Add3(a.Base, Scale(a.Axis, a.Height)), b1 = b.Base, b2 = Add3(b.Base, Scale(b.Axis, b.Height))
            Return (Norm(Sub3(a1, b1)) <= tol AndAlso Norm(Sub3(a2, b2)) <= tol) OrElse (Norm(Sub3(a1, b2)) <= tol AndAlso Norm(Sub3(a2, b1)) <= tol)
        End Function

        ' A cylinder cut to the span of its axis inside the pieces given, blocks and rounds (left whole when none is a
        ' block), a block to the blocks' box.
        Private Shared Function Clip(c As BodyPiece, blocks As List(Of BodyPiece)) As BodyPiece
            If Not blocks.Any(Function(b) b.IsBlock) Then Return c
            If c.IsBlock Then
                Dim bs = blocks.Where(Function(x) x.IsBlock).ToList()
                c.Min = Enumerable.Range(0, 3).Select(Function(i) Math.Max(c.Min(i), bs.Min(Function(b) b.Min(i)))).ToArray()
                c.Max = Enumerable.Range(0, 3).Select(Function(i) Math.Min(c.Max(i), bs.Max(Function(b) b.Max(i)))).ToArray()
                Return c
            End If
            Dim lo = Double.MaxValue, hi = Double.MinValue
            For Each b In blocks
                Dim t0 = 0.0, t1 = c.Height
                If Not b.IsBlock Then
                    ' In a round where the axis is within its ends (0 <= s0 + k t <= its height) and its radius (|p + q t| <= r).
                    Dim w = Sub3(c.Base, b.Base), k = Dot(c.Axis, b.Axis), s0 = Dot(w, b.Axis)
                    Dim p = Sub3(w, Scale(b.Axis, s0)), q = Sub3(c.Axis, Scale(b.Axis, k)), r = Math.Max(b.Radius, b.EndRadius)
                    Dim qq = Dot(q, q), pq = Dot(p, q), disc = pq * pq - qq * (Dot(p, p) - r * r)
                    If Math.Abs(k) > 0.000000001 Then t0 = Math.Max(t0, Math.Min(-s0 / k, (b.Height - s0) / k)) : t1 = Math.Min(t1, Math.Max(-s0 / k, (b.Height - s0) / k))
                    If (Math.Abs(k) <= 0.000000001 AndAlso (s0 < 0 OrElse s0 > b.Height)) OrElse disc < 0 OrElse (qq < 0.000000000001 AndAlso Dot(p, p) > r * r) Then t1 = -1
                    If qq >= 0.000000000001 AndAlso disc >= 0 Then t0 = Math.Max(t0, (-pq - Math.Sqrt(disc)) / qq) : t1 = Math.Min(t1, (-pq + Math.Sqrt(disc)) / qq)
                End If
                For i = 0 To If(b.IsBlock, 2, -1)
                    If Math.Abs(c.Axis(i)) < 0.000000001 Then
                        If c.Base(i) < b.Min(i) OrElse c.Base(i) > b.Max(i) Then t1 = -1
                    Else
                        Dim ta = (b.Min(i) - c.Base(i)) / c.Axis(i), tb = (b.Max(i) - c.Base(i)) / c.Axis(i)
                        t0 = Math.Max(t0, Math.Min(ta, tb)) : t1 = Math.Min(t1, Math.Max(ta, tb))
                    End If
                Next
                If t1 > t0 Then lo = Math.Min(lo, t0) : hi = Math.Max(hi, t1)
            Next
            If hi <= lo Then c.Height = 0 : Return c
            c.Base = Add3(c.Base, Scale(c.Axis, lo))
            c.Height = hi - lo
            Return c
        End Function

        ' Every piece moved by the matrix (a block stays square to the axes: it becomes the box of
        ' its moved corners); the faces are made again.
        Friend Sub MoveBy(m As Matrix)
            Dim moved = Pieces.Select(Function(x) x.Copy()).ToList()
            For Each piece In moved
                If piece.IsBlock Then
                    Dim box As New Box() With {.IsEmpty = True}
                    For Each x In {piece.Min(0), piece.Max(0)}
                        For Each y In {piece.Min(1), piece.Max(1)}
                            For Each z In {piece.Min(2), piece.Max(2)}
                                Dim c As New Point(x, y, z)
                                c.TransformBy(m)
                                box.Extend(c)
                            Next
                        Next
                    Next
                    piece.Min = Xyz(box.MinPoint) : piece.Max = Xyz(box.MaxPoint)
                Else
                    Dim b = ToPoint(piece.Base) : b.TransformBy(m)
                    Dim a As New UnitVector(piece.Axis(0), piece.Axis(1), piece.Axis(2)) : a.TransformBy(m)
                    piece.Base = Xyz(b) : piece.Axis = Xyz(a)
                End If
            Next
            Rebuild(moved)
        End Sub

        ' How many of the pieces (the first) the last Rebuild made together; each after it was added on its own.
        Friend Rebuilt As Integer

        ' The pieces made again as they were made: the first ones together, each after added or cut on its own
        ' (a cylinder taken away trims the edges it cuts, as Cut does); so the same faces and edges in the same order.
        Friend Sub Remake(made As List(Of BodyPiece), together As Integer)
            Rebuild(made.Take(together).ToList())
            For Each piece In made.Skip(together)
                If piece.IsBlock AndAlso piece.Subtract Then
                    CutBlock(piece)
                ElseIf piece.IsBlock Then
                    AddBlock(piece)
                Else
                    AddCylinder(piece)
                    If piece.Subtract Then TrimEdges()
                End If
            Next
        End Sub

        Friend Sub Rebuild(result As List(Of BodyPiece))
            Rebuilt = result.Count
            Pieces.Clear()
            _vertices.Clear()
            DirectCast(FaceList, Faces).Clear() : DirectCast(EdgeList, Edges).Clear()
            Pieces.AddRange(result)
            For Each piece In result.Where(Function(x) x.IsBlock)
                AddBlock(piece)
            Next
            For Each piece In result.Where(Function(x) Not x.IsBlock)
                AddCylinder(piece)
            Next
            For Each piece In result.Where(Function(x) x.IsBlock AndAlso x.Subtract)
                BlockEdges(piece)
            Next
            TrimEdges()
        End Sub

        ' Takes away what the piece of this face made.
        Friend Sub Uncut(face As Face)
            Dim piece = Pieces.FirstOrDefault(Function(x) x.Faces.Contains(face))
            If piece Is Nothing Then Return
            If Pieces.IndexOf(piece) < Rebuilt Then Rebuilt -= 1
            Pieces.Remove(piece)
            For Each f In piece.Faces
                FaceList.RemoveItem(f)
            Next
            For Each e In piece.Edges
                EdgeList.RemoveItem(e)
                For Each f As Face In e.Faces
                    DirectCast(f.GetValue("Edges"), Edges).RemoveItem(e)
                Next
            Next
        End Sub

        ' In the body: in an added piece and in no piece taken away.
        Friend Function Where(p As Double(), Optional tol As Double = 0.00001, Optional among As List(Of BodyPiece) = Nothing) As Integer
            Dim best = -1
            For Each piece In If(among, Pieces).Where(Function(x) Not x.Subtract)
                best = Math.Max(best, piece.Where(p, tol))
            Next
            For Each piece In If(among, Pieces).Where(Function(x) x.Subtract)
                Dim w = piece.Where(p, tol)
                If w = 1 Then Return -1
                If w = 0 AndAlso best = 1 Then best = 0
            Next
            Return best
        End Function

        Private Function Containment(point As Object) As ContainmentEnum
            Select Case Where(Xyz(point))
                Case 1 : Return ContainmentEnum.kInsideContainment
                Case 0 : Return ContainmentEnum.kOnContainment
                Case Else : Return ContainmentEnum.kOutsideContainment
            End Select
        End Function

        Friend ReadOnly Property PiecesBox As Box
            Get
                Dim box As New Box() With {.IsEmpty = True}
                For Each piece In Pieces.Where(Function(x) Not x.Subtract)
                    If piece.IsBlock Then
                        box.Extend(ToPoint(piece.Min)) : box.Extend(ToPoint(piece.Max))
                    Else
                        For Each t In {0.0, piece.Height}
                            Dim c = Add3(piece.Base, Scale(piece.Axis, t))
                            box.Extend(ToPoint(Sub3(c, CircleReach(piece.Axis, piece.Radius))))
                            box.Extend(ToPoint(Add3(c, CircleReach(piece.Axis, piece.Radius))))
                        Next
                    End If
                Next
                Return box
            End Get
        End Property

        ' The smallest box round the added pieces among boxes square to the axes or to a cylinder's axis (the
        ' stand-in's blocks are square to the axes): its corner and its three edges, their lengths its sides.
        Public ReadOnly Property OrientedMinimumRangeBox As OrientedBox
            Get
                Dim added = Pieces.Where(Function(x) Not x.Subtract).ToList()
                Dim frames As New List(Of Double()()) From {New Double()() {New Double() {1, 0, 0}, New Double() {0, 1, 0}, New Double() {0, 0, 1}}}
                For Each c In added.Where(Function(x) Not x.IsBlock)
                    Dim p = Perpendicular(c.Axis)
                    frames.Add({c.Axis, p, Cross(c.Axis, p)})
                Next
                Dim best As Double()() = Nothing, bestLo As Double() = Nothing, bestSize As Double() = Nothing
                For Each f In frames
                    Dim lo = {Double.MaxValue, Double.MaxValue, Double.MaxValue}, hi = {Double.MinValue, Double.MinValue, Double.MinValue}
                    For k = 0 To 2
                        For Each piece In added
                            Dim span = Extent(piece, f(k))
                            lo(k) = Math.Min(lo(k), span(0)) : hi(k) = Math.Max(hi(k), span(1))
                        Next
                    Next
                    Dim size = {hi(0) - lo(0), hi(1) - lo(1), hi(2) - lo(2)}
                    If best Is Nothing OrElse size(0) * size(1) * size(2) < bestSize(0) * bestSize(1) * bestSize(2) - 0.000000001 Then best = f : bestLo = lo : bestSize = size
                Next
                If added.Count = 0 Then bestLo = {0.0, 0, 0} : bestSize = {0.0, 0, 0}
                Dim edge = Function(k As Integer) New Vector(best(k)(0) * bestSize(k), best(k)(1) * bestSize(k), best(k)(2) * bestSize(k))
                Return New OrientedBox() With {.CornerPoint = ToPoint(Add3(Add3(Scale(best(0), bestLo(0)), Scale(best(1), bestLo(1))), Scale(best(2), bestLo(2)))),
                                               .DirectionOne = edge(0), .DirectionTwo = edge(1), .DirectionThree = edge(2)}
            End Get
        End Property

        ' How far the piece reaches along the unit direction u: its lowest and highest value of p · u.
        Private Shared Function Extent(piece As BodyPiece, u As Double()) As Double()
            If piece.IsBlock Then
                Dim lo = 0.0, hi = 0.0
                For i = 0 To 2
                    lo += Math.Min(piece.Min(i) * u(i), piece.Max(i) * u(i)) : hi += Math.Max(piece.Min(i) * u(i), piece.Max(i) * u(i))
                Next
                Return {lo, hi}
            End If
            Dim s = Math.Sqrt(Math.Max(0, 1 - Dot(piece.Axis, u) ^ 2)), a = Dot(piece.Base, u), b = a + piece.Height * Dot(piece.Axis, u)
            Dim r0 = piece.RadiusAt(0) * s, r1 = piece.RadiusAt(piece.Height) * s
            Return {Math.Min(a - r0, b - r1), Math.Max(a + r0, b + r1)}
        End Function

        ' The faces a ray from start along direction meets, nearest first, with the points met.
        Public Sub FindUsingRay(startPoint As Point, direction As UnitVector, radius As Double, ByRef locatedEntities As ObjectsEnumerator,
                                ByRef locationPoints As ObjectsEnumerator, Optional findFirstOnly As Boolean = False)
            Dim hits = RayHits(Xyz(startPoint), Xyz(direction), Math.Max(radius, 0.00001))
            If findFirstOnly AndAlso hits.Count > 1 Then hits.RemoveRange(1, hits.Count - 1)
            locatedEntities = New ObjectsEnumerator(hits.Select(Function(h) h.Item2))
            locationPoints = New ObjectsEnumerator(hits.Select(Function(h) ToPoint(h.Item3)))
        End Sub

        Friend Function RayHits(o As Double(), d As Double(), tol As Double) As List(Of Tuple(Of Double, Face, Double()))
            Dim hits As New List(Of Tuple(Of Double, Face, Double()))
            For Each f As Face In FaceList
                For Each t In RayMeets(f, o, d)
                    If t < -tol Then Continue For
                    Dim p = Add3(o, Scale(d, t))
                    If OnFace(f, p, tol) Then hits.Add(Tuple.Create(t, f, p))
                Next
            Next
            Return hits.OrderBy(Function(h) h.Item1).ToList()
        End Function

        ' Where the ray meets the face's surface (plane or cylinder), as distances along it.
        Private Shared Function RayMeets(f As Face, o As Double(), d As Double()) As List(Of Double)
            Dim found As New List(Of Double)
            If TypeOf f.Geometry Is Plane Then
                Dim pl = DirectCast(f.Geometry, Plane)
                Dim n = Xyz(pl.Normal), dn = Dot(d, n)
                If Math.Abs(dn) > 0.000000001 Then found.Add(Dot(Sub3(Xyz(pl.RootPoint), o), n) / dn)
            ElseIf TypeOf f.Geometry Is Cylinder Then
                Dim c = DirectCast(f.Geometry, Cylinder)
                Dim a = Xyz(c.AxisVector), w = Sub3(o, Xyz(c.BasePoint))
                Dim dp = Sub3(d, Scale(a, Dot(d, a))), wp = Sub3(w, Scale(a, Dot(w, a)))
                Dim qa = Dot(dp, dp), qb = 2 * Dot(dp, wp), qc = Dot(wp, wp) - c.Radius * c.Radius
                Dim disc = qb * qb - 4 * qa * qc
                If qa > 0.000000001 AndAlso disc >= 0 Then
                    found.Add((-qb - Math.Sqrt(disc)) / (2 * qa))
                    found.Add((-qb + Math.Sqrt(disc)) / (2 * qa))
                End If
            End If
            Return found
        End Function

        ' A point of the face's surface on the body's boundary, within the piece that made it.
        Friend Function OnFace(f As Face, p As Double(), tol As Double) As Boolean
            Dim piece = Pieces.FirstOrDefault(Function(x) x.Faces.Contains(f))
            If piece IsNot Nothing AndAlso Not piece.IsBlock Then
                Dim t = Dot(Sub3(p, piece.Base), piece.Axis)
                If t < -tol OrElse t > piece.Height + tol Then Return False
            End If
            If Pieces.Any(Function(x) x.Subtract AndAlso x IsNot piece AndAlso x.Covers(p, tol)) Then Return False
            ' An added cylinder's end against another added piece (a shaft's shoulder within the smaller step) is no face there.
            If piece IsNot Nothing AndAlso Not piece.IsBlock AndAlso Not piece.Subtract AndAlso TypeOf f.Geometry Is Plane Then
                Dim q = Add3(p, Scale(Xyz(DirectCast(f.Geometry, Plane).Normal), 10 * tol))
                If Pieces.Any(Function(x) x IsNot piece AndAlso Not x.Subtract AndAlso x.Where(q, 0) = 1) Then Return False
            End If
            Return Where(p, tol) = 0
        End Function
    End Class

    ' An assembly's parts seen through their occurrences: rays meet their bodies' faces, range
    ' boxes that overlap interfere.
    Partial Public Class AssemblyComponentDefinition
        ' Each part body the ray meets, in the occurrence's place: the faces as proxies and the
        ' points met, nearest first.
        Public Sub FindUsingRay(startPoint As Point, direction As UnitVector, radius As Double, ByRef locatedEntities As ObjectsEnumerator,
                                ByRef locationPoints As ObjectsEnumerator, Optional findFirstOnly As Boolean = False)
            Dim hits As New List(Of Tuple(Of Double, Object, Point))
            For Each occ In PlacedBodies()
                Dim back = occ.Item1.Transformation.Copy()
                back.Invert()
                Dim o = startPoint.Copy() : o.TransformBy(back)
                Dim d = direction.Copy() : d.TransformBy(back)
                For Each h In occ.Item2.RayHits(Xyz(o), Xyz(d), Math.Max(radius, 0.00001))
                    Dim proxy As Object = Nothing
                    occ.Item1.CreateGeometryProxy(h.Item2, proxy)
                    Dim at = ToPoint(h.Item3) : at.TransformBy(occ.Item1.Transformation)
                    hits.Add(Tuple.Create(h.Item1, proxy, at))
                Next
            Next
            hits = hits.OrderBy(Function(h) h.Item1).Take(If(findFirstOnly, 1, Integer.MaxValue)).ToList()
            locatedEntities = New ObjectsEnumerator(hits.Select(Function(h) h.Item2))
            locationPoints = New ObjectsEnumerator(hits.Select(Function(h) h.Item3))
        End Sub

        ' Pairs of the given occurrences (within one set, or one from each) whose bodies' range
        ' boxes overlap; the overlap is the interference body. A subassembly's occurrence stands
        ' for its parts, seen through it. An answer set by a caller is kept.
        Public Function AnalyzeInterference(setOne As ObjectCollection, Optional setTwo As ObjectCollection = Nothing) As InterferenceResults
            Dim results As New InterferenceResults()
            Dim parts = Function(occs As ObjectCollection) occs.Cast(Of ComponentOccurrence)().SelectMany(
                Function(o) If(TypeOf o.ReferencedDocument Is AssemblyDocument,
                               DirectCast(o.ReferencedDocument, AssemblyDocument).ComponentDefinition.Occurrences.Leaves(o).Cast(Of ComponentOccurrence)(),
                               {o})).ToList()
            Dim firsts = parts(setOne)
            Dim seconds = If(setTwo Is Nothing, firsts, parts(setTwo))
            For i = 0 To firsts.Count - 1
                For j = If(setTwo Is Nothing, i + 1, 0) To seconds.Count - 1
                    Dim a = PlacedBox(firsts(i)), b = PlacedBox(seconds(j))
                    If a Is Nothing OrElse b Is Nothing OrElse firsts(i) Is seconds(j) Then Continue For
                    Dim lo = {Math.Max(a.MinPoint.X, b.MinPoint.X), Math.Max(a.MinPoint.Y, b.MinPoint.Y), Math.Max(a.MinPoint.Z, b.MinPoint.Z)}
                    Dim hi = {Math.Min(a.MaxPoint.X, b.MaxPoint.X), Math.Min(a.MaxPoint.Y, b.MaxPoint.Y), Math.Min(a.MaxPoint.Z, b.MaxPoint.Z)}
                    If Enumerable.Range(0, 3).Any(Function(k) hi(k) - lo(k) <= 0.000001) Then Continue For
                    Dim r As New InterferenceResult()
                    r.OccurrenceOne = firsts(i)
                    r.OccurrenceTwo = seconds(j)
                    r.InterferenceBody = SurfaceBody.Block(lo, hi)
                    r.Volume = (hi(0) - lo(0)) * (hi(1) - lo(1)) * (hi(2) - lo(2))
                    results.AddItem(r)
                Next
            Next
            Return results
        End Function

        ' The part bodies of every leaf occurrence that is not suppressed.
        Private Function PlacedBodies() As List(Of Tuple(Of ComponentOccurrence, SurfaceBody))
            Dim found As New List(Of Tuple(Of ComponentOccurrence, SurfaceBody))
            For Each occ As ComponentOccurrence In Occurrences.AllLeafOccurrences
                If occ.Suppressed Then Continue For
                For Each b In BodiesOf(occ)
                    found.Add(Tuple.Create(occ, b))
                Next
            Next
            Return found
        End Function

        Private Shared Function BodiesOf(occ As ComponentOccurrence) As List(Of SurfaceBody)
            Dim def = TryCast(occ.Definition, PartComponentDefinition)
            If def Is Nothing Then Return New List(Of SurfaceBody)
            Return DirectCast(def.SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().ToList()
        End Function

        ' The occurrence's bodies' range box, in the assembly.
        Private Shared Function PlacedBox(occ As ComponentOccurrence) As Box
            Dim box As New Box() With {.IsEmpty = True}
            For Each b In BodiesOf(occ)
                Dim r = DirectCast(b.RangeBox, Box)
                If r.IsEmpty Then Continue For
                For Each x In {r.MinPoint.X, r.MaxPoint.X}
                    For Each y In {r.MinPoint.Y, r.MaxPoint.Y}
                        For Each z In {r.MinPoint.Z, r.MaxPoint.Z}
                            Dim c As New Point(x, y, z)
                            c.TransformBy(occ.Transformation)
                            box.Extend(c)
                        Next
                    Next
                Next
            Next
            Return If(box.IsEmpty, Nothing, box)
        End Function
    End Class

    ' Transient bodies: a block, a cylinder, a copy, and booleans that add or take away the
    ' tool's pieces (an intersection keeps only what lies in both).
    Partial Public Class TransientBRep
        Public Function CreateSolidBlock(box As Box) As SurfaceBody
            Return SurfaceBody.Block(Xyz(box.MinPoint), Xyz(box.MaxPoint))
        End Function

        ' A cylinder (the radii equal) from the bottom centre to the top centre.
        Public Function CreateSolidCylinderCone(bottomCenter As Point, topCenter As Point, majorRadius As Double, minorRadius As Double,
                                                topMajorRadius As Double, Optional majorAxisDirection As Object = Nothing) As SurfaceBody
            Dim a = Xyz(bottomCenter), b = Xyz(topCenter)
            Dim body As New SurfaceBody()
            body.AddCylinder(New BodyPiece() With {.Base = a, .Axis = Unit(Sub3(b, a)), .Radius = majorRadius, .Height = Norm(Sub3(b, a))})
            Return body
        End Function

        Public Function Copy(body As SurfaceBody) As SurfaceBody
            Return body.CopyBody()
        End Function

        Public Sub DoBoolean(blank As SurfaceBody, tool As SurfaceBody, booleanType As BooleanTypeEnum)
            blank.Combine(tool, booleanType)
        End Sub

        Public Sub Transform(body As SurfaceBody, transformation As Matrix)
            body.MoveBy(transformation)
        End Sub
    End Class

    ' A face's normals (out of the material) and its range box.
    Partial Public Class SurfaceEvaluator
        Private ReadOnly _face As Face
        Friend Inward As Boolean

        Public Sub New()
        End Sub

        Friend Sub New(face As Face)
            _face = face
        End Sub

        ' Points and normals are given as x, y, z in a row.
        Public Sub GetNormalAtPoint(points As Double(), ByRef normals As Double())
            ReDim normals(points.Length - 1)
            For i = 0 To points.Length - 1 Step 3
                Dim n As Double()
                If TypeOf _face.Geometry Is Cylinder Then
                    Dim c = DirectCast(_face.Geometry, Cylinder)
                    Dim a = Xyz(c.AxisVector), d = Sub3({points(i), points(i + 1), points(i + 2)}, Xyz(c.BasePoint))
                    n = Unit(Sub3(d, Scale(a, Dot(d, a))))
                    If Inward Then n = Scale(n, -1)
                Else
                    n = Xyz(DirectCast(_face.Geometry, Plane).Normal)
                End If
                normals(i) = n(0) : normals(i + 1) = n(1) : normals(i + 2) = n(2)
            Next
        End Sub

        ' The box of the face's edges' end points and circles.
        Public ReadOnly Property RangeBox As Box
            Get
                Dim box As New Box() With {.IsEmpty = True}
                For Each e As Edge In DirectCast(_face.GetValue("Edges"), IEnumerable)
                    If TypeOf e.Geometry Is LineSegment Then
                        box.Extend(DirectCast(e.Geometry, LineSegment).StartPoint) : box.Extend(DirectCast(e.Geometry, LineSegment).EndPoint)
                    ElseIf TypeOf e.Geometry Is Circle Then
                        Dim c = DirectCast(e.Geometry, Circle)
                        Dim reach = CircleReach(Unit(Xyz(c.Normal)), CDbl(c.Radius)), o = Xyz(c.Center)
                        box.Extend(ToPoint(Sub3(o, reach))) : box.Extend(ToPoint(Add3(o, reach)))
                    End If
                Next
                Return box
            End Get
        End Property

        ' Its parameters u, v: on a plane the distances from its root point along two directions in it,
        ' on a cylinder the angle about its axis and the distance along it from its base point. The
        ' frame: that point, the plane's normal or the axis, and two unit vectors square to it.
        Private Function Frame() As Double()()
            Dim c = TryCast(_face.Geometry, Cylinder), pl = TryCast(_face.Geometry, Plane)
            Dim o = If(c Is Nothing, Xyz(pl.RootPoint), Xyz(c.BasePoint)), n = If(c Is Nothing, Xyz(pl.Normal), Xyz(c.AxisVector)), u = Perpendicular(n)
            Return {o, n, u, Cross(n, u)}
        End Function

        Private Function PointAt(u As Double, v As Double) As Double()
            Dim f = Frame(), c = TryCast(_face.Geometry, Cylinder)
            If c Is Nothing Then Return Add3(f(0), Add3(Scale(f(2), u), Scale(f(3), v)))
            Return Add3(Add3(f(0), Scale(f(1), v)), Add3(Scale(f(2), c.Radius * Math.Cos(u)), Scale(f(3), c.Radius * Math.Sin(u))))
        End Function

        Private Function PointsAt(params As Double()) As Double()
            Return Enumerable.Range(0, params.Length \ 2).SelectMany(Function(i) PointAt(params(2 * i), params(2 * i + 1))).ToArray()
        End Function

        ' The point of those parameters is where the body has this face.
        Private Function ParamOnFace(params As Double()) As Boolean
            Return DirectCast(_face.SurfaceBody, SurfaceBody).OnFace(_face, PointAt(params(0), params(1)), 0.00001)
        End Function

        ' The face's span in its parameters: its range box's along the plane's directions or the axis;
        ' about the axis, the angles (at 5° steps, halfway along) where the wall is face, but for the
        ' widest gap between them.
        Private Function ParamRange() As Box2d
            Dim f = Frame(), box = RangeBox
            Dim corners = {box.MinPoint.X, box.MaxPoint.X}.SelectMany(Function(x) {box.MinPoint.Y, box.MaxPoint.Y}.SelectMany(
                              Function(y) {box.MinPoint.Z, box.MaxPoint.Z}.Select(Function(z) Sub3({x, y, z}, f(0))))).ToList()
            Dim along = Function(d As Double()) corners.Select(Function(p) Dot(p, d)).ToList()
            If TypeOf _face.Geometry Is Plane Then
                Return New Box2d() With {.MinPoint = New Point2d(along(f(2)).Min(), along(f(3)).Min()), .MaxPoint = New Point2d(along(f(2)).Max(), along(f(3)).Max())}
            End If
            Dim v0 = along(f(1)).Min(), v1 = along(f(1)).Max()
            Const n = 72
            Dim seen = Enumerable.Range(0, n).Where(Function(k) ParamOnFace({2 * Math.PI * k / n, (v0 + v1) / 2})).ToList()
            Dim u0 = 0.0, u1 = 2 * Math.PI
            If seen.Count > 0 AndAlso seen.Count < n Then
                Dim gap = Function(i As Integer) (seen((i + 1) Mod seen.Count) - seen(i) + n - 1) Mod n + 1
                Dim widest = Enumerable.Range(0, seen.Count).OrderByDescending(gap).First()
                Dim first = seen((widest + 1) Mod seen.Count), last = seen(widest)
                u0 = 2 * Math.PI * first / n : u1 = 2 * Math.PI * (If(last < first, last + n, last)) / n
            End If
            Return New Box2d() With {.MinPoint = New Point2d(u0, v0), .MaxPoint = New Point2d(u1, v1)}
        End Function
    End Class

    ' An edge's curve: a line from 0 to its length, a circle from 0 to 2 pi, an arc from 0 to its sweep
    ' (about its normal); points as x, y, z in a row.
    Partial Public Class CurveEvaluator
        Public Sub New()
        End Sub

        Friend Sub New(edge As Edge)
            SetValue("GetParamExtents", New Func(Of Object(), Object)(
                Function(a) New Double() {0, If(TypeOf edge.Geometry Is Circle, 2 * Math.PI, If(TypeOf edge.Geometry Is Arc3d, Sweep(edge.Geometry), Length(edge.Geometry)))}))
            SetValue("GetPointAtParam", New Func(Of Object(), Object)(
                Function(a) DirectCast(a(0), Double()).SelectMany(Function(t) PointAt(edge.Geometry, t)).ToArray()))
        End Sub

        Private Shared Function Length(g As Object) As Double
            Dim l = DirectCast(g, LineSegment)
            Return Norm(Sub3(Xyz(l.EndPoint), Xyz(l.StartPoint)))
        End Function

        ' An arc's frame: its centre, the unit vectors to its start and a quarter turn on, its radius.
        Private Shared Function ArcFrame(g As Arc3d) As Double()()
            Dim c = Xyz(g.Center), u = Unit(Sub3(Xyz(g.StartPoint), c))
            Return {c, u, Cross(Unit(Xyz(g.Normal)), u)}
        End Function

        Private Shared Function Sweep(g As Arc3d) As Double
            Dim f = ArcFrame(g), e = Sub3(Xyz(g.EndPoint), f(0))
            Dim s = Math.Atan2(Dot(e, f(2)), Dot(e, f(1)))
            Return If(s <= 0, s + 2 * Math.PI, s)
        End Function

        Private Shared Function PointAt(g As Object, t As Double) As Double()
            If TypeOf g Is Arc3d Then
                Dim f = ArcFrame(g)
                Return Add3(f(0), Add3(Scale(f(1), g.Radius * Math.Cos(t)), Scale(f(2), g.Radius * Math.Sin(t))))
            End If
            Dim c = TryCast(g, Circle)
            If c Is Nothing Then
                Dim l = DirectCast(g, LineSegment)
                Return Add3(Xyz(l.StartPoint), Scale(Unit(Sub3(Xyz(l.EndPoint), Xyz(l.StartPoint))), t))
            End If
            Dim n = Xyz(c.Normal), u = Perpendicular(n), r = CDbl(c.Radius)
            Return Add3(Xyz(c.Center), Add3(Scale(u, r * Math.Cos(t)), Scale(Cross(n, u), r * Math.Sin(t))))
        End Function
    End Class

    Partial Public Class Edges
        Inherits StubCollection

        Public Sub New()
        End Sub

        Friend Sub Clear()
            Items.Clear()
        End Sub

        Public Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub
    End Class

    ' A face says what it is (a drawing curve of a cylinder's outline has it as its model geometry).
    Partial Public Class Face
        Public ReadOnly Property Type As ObjectTypeEnum = ObjectTypeEnum.kFaceObject
    End Class

    Partial Public Class Faces
        Public Sub New()
        End Sub

        Public Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub
    End Class

    Partial Public Class ObjectsEnumerator
        Public Sub New()
        End Sub

        Public Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub
    End Class

    Partial Public Class LineSegment
        Public Property EndPoint As Object
            Get
                Return GetValue("EndPoint")
            End Get
            Set(value As Object)
                SetValue("EndPoint", value)
            End Set
        End Property

        ' DistanceTo(point): the shortest distance from the segment (between its ends) to the point.
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "DistanceTo" OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim a = Xyz(StartPoint), ab = Sub3(Xyz(EndPoint), a), ap = Sub3(Xyz(args(0)), a)
            Dim t = If(Dot(ab, ab) = 0, 0, Math.Max(0, Math.Min(1, Dot(ap, ab) / Dot(ab, ab))))
            Return Norm(Sub3(ap, Scale(ab, t)))
        End Function
    End Class

End Namespace
