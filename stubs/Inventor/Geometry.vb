' Stand-in for Autodesk Inventor's API: transient geometry (points, vectors, unit vectors, matrices and
' boxes, 2D and 3D) with plain arithmetic, written from the add-in's calls. No CAD kernel.
Namespace Inventor

    Friend Module GeometryMath
        ' X, Y (and Z) of any point or vector the callers hand over.
        Friend Function Xyz(o As Object) As Double()
            If TypeOf o Is Point Then Dim p = DirectCast(o, Point) : Return {p.X, p.Y, p.Z}
            If TypeOf o Is Vector Then Dim v = DirectCast(o, Vector) : Return {v.X, v.Y, v.Z}
            If TypeOf o Is UnitVector Then Dim u = DirectCast(o, UnitVector) : Return {u.X, u.Y, u.Z}
            If TypeOf o Is Point2d Then Dim p2 = DirectCast(o, Point2d) : Return {p2.X, p2.Y, 0}
            If TypeOf o Is Vector2d Then Dim v2 = DirectCast(o, Vector2d) : Return {v2.X, v2.Y, 0}
            If TypeOf o Is UnitVector2d Then Dim u2 = DirectCast(o, UnitVector2d) : Return {u2.X, u2.Y, 0}
            Return {CDbl(o.X), CDbl(o.Y), CDbl(o.Z)}
        End Function

        Friend Function Dot(a As Double(), b As Double()) As Double
            Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
        End Function

        Friend Function Cross(a As Double(), b As Double()) As Double()
            Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
        End Function

        Friend Function Norm(a As Double()) As Double
            Return Math.Sqrt(Dot(a, a))
        End Function

        Friend Function Angle(a As Double(), b As Double()) As Double
            Dim n = Norm(a) * Norm(b)
            If n = 0 Then Return 0
            Return Math.Acos(Math.Max(-1.0, Math.Min(1.0, Dot(a, b) / n)))
        End Function

        Friend Function IsParallel(a As Double(), b As Double(), tol As Object) As Boolean
            Dim t = If(tol Is Nothing, 0.000001, CDbl(tol))
            Dim ang = Angle(a, b)
            Return ang <= t OrElse Math.PI - ang <= t
        End Function

        Friend Function IsPerpendicular(a As Double(), b As Double(), tol As Object) As Boolean
            Dim t = If(tol Is Nothing, 0.000001, CDbl(tol))
            Return Math.Abs(Math.PI / 2 - Angle(a, b)) <= t
        End Function
    End Module

    Partial Public Class Point
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Friend Sub New()
        End Sub

        Friend Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function Copy() As Point
            Return New Point(X, Y, Z)
        End Function

        Public Function DistanceTo(other As Object) As Double
            Dim o = Xyz(other)
            Return Norm({o(0) - X, o(1) - Y, o(2) - Z})
        End Function

        Public Function VectorTo(other As Object) As Vector
            Dim o = Xyz(other)
            Return New Vector(o(0) - X, o(1) - Y, o(2) - Z)
        End Function

        Public Sub TranslateBy(v As Object)
            Dim d = Xyz(v)
            X += d(0) : Y += d(1) : Z += d(2)
        End Sub

        Public Sub TransformBy(m As Matrix)
            Dim r = m.Apply(X, Y, Z, 1)
            X = r(0) : Y = r(1) : Z = r(2)
        End Sub

        Public Function IsEqualTo(other As Object, Optional tolerance As Double = 0.000001) As Boolean
            Return DistanceTo(other) <= tolerance
        End Function
    End Class

    Partial Public Class Point2d
        Public Property X As Double
        Public Property Y As Double

        Friend Sub New()
        End Sub

        Friend Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub

        Public Function Copy() As Point2d
            Return New Point2d(X, Y)
        End Function

        Public Function DistanceTo(other As Object) As Double
            Dim o = Xyz(other)
            Return Math.Sqrt((o(0) - X) ^ 2 + (o(1) - Y) ^ 2)
        End Function

        Public Function VectorTo(other As Object) As Vector2d
            Dim o = Xyz(other)
            Return New Vector2d(o(0) - X, o(1) - Y)
        End Function

        Public Sub TranslateBy(v As Object)
            Dim d = Xyz(v)
            X += d(0) : Y += d(1)
        End Sub

        Public Sub TransformBy(m As Matrix2d)
            Dim r = m.Apply(X, Y, 1)
            X = r(0) : Y = r(1)
        End Sub

        Public Function IsEqualTo(other As Object, Optional tolerance As Double = 0.000001) As Boolean
            Return DistanceTo(other) <= tolerance
        End Function
    End Class

    Partial Public Class Vector
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Friend Sub New()
        End Sub

        Friend Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Norm({X, Y, Z})
            End Get
        End Property

        Public Function Copy() As Vector
            Return New Vector(X, Y, Z)
        End Function

        Public Function DotProduct(other As Object) As Double
            Return Dot({X, Y, Z}, Xyz(other))
        End Function

        Public Function CrossProduct(other As Object) As Vector
            Dim c = Cross({X, Y, Z}, Xyz(other))
            Return New Vector(c(0), c(1), c(2))
        End Function

        Public Function AngleTo(other As Object) As Double
            Return Angle({X, Y, Z}, Xyz(other))
        End Function

        Public Function IsParallelTo(other As Object, Optional tolerance As Object = Nothing) As Boolean
            Return IsParallel({X, Y, Z}, Xyz(other), tolerance)
        End Function

        Public Function IsPerpendicularTo(other As Object, Optional tolerance As Object = Nothing) As Boolean
            Return IsPerpendicular({X, Y, Z}, Xyz(other), tolerance)
        End Function

        Public Function AsUnitVector() As UnitVector
            Return New UnitVector(X, Y, Z)
        End Function

        Public Sub Normalize()
            Dim n = Length
            If n = 0 Then Return
            X /= n : Y /= n : Z /= n
        End Sub

        Public Sub ScaleBy(factor As Double)
            X *= factor : Y *= factor : Z *= factor
        End Sub

        Public Sub AddVector(other As Object)
            Dim o = Xyz(other)
            X += o(0) : Y += o(1) : Z += o(2)
        End Sub

        Public Sub SubtractVector(other As Object)
            Dim o = Xyz(other)
            X -= o(0) : Y -= o(1) : Z -= o(2)
        End Sub

        Public Sub TransformBy(m As Matrix)
            Dim r = m.Apply(X, Y, Z, 0)
            X = r(0) : Y = r(1) : Z = r(2)
        End Sub
    End Class

    Partial Public Class UnitVector
        Private _x As Double, _y As Double, _z As Double = 1

        Friend Sub New()
        End Sub

        ' The direction is kept at length one, whatever length it is given with.
        Friend Sub New(x As Double, y As Double, z As Double)
            PutUnitVector(x, y, z)
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Sub PutUnitVector(x As Double, y As Double, z As Double)
            Dim n = Norm({x, y, z})
            If n = 0 Then Throw New ArgumentException("A unit vector cannot have zero length.")
            _x = x / n : _y = y / n : _z = z / n
        End Sub

        Public Function AsVector() As Vector
            Return New Vector(_x, _y, _z)
        End Function

        Public Function Copy() As UnitVector
            Return New UnitVector(_x, _y, _z)
        End Function

        Public Function DotProduct(other As Object) As Double
            Return Dot({_x, _y, _z}, Xyz(other))
        End Function

        Public Function CrossProduct(other As Object) As UnitVector
            Dim c = Cross({_x, _y, _z}, Xyz(other))
            Return New UnitVector(c(0), c(1), c(2))
        End Function

        Public Function AngleTo(other As Object) As Double
            Return Angle({_x, _y, _z}, Xyz(other))
        End Function

        Public Function IsParallelTo(other As Object, Optional tolerance As Object = Nothing) As Boolean
            Return IsParallel({_x, _y, _z}, Xyz(other), tolerance)
        End Function

        Public Function IsPerpendicularTo(other As Object, Optional tolerance As Object = Nothing) As Boolean
            Return IsPerpendicular({_x, _y, _z}, Xyz(other), tolerance)
        End Function

        Public Sub TransformBy(m As Matrix)
            Dim r = m.Apply(_x, _y, _z, 0)
            PutUnitVector(r(0), r(1), r(2))
        End Sub
    End Class

    Partial Public Class Vector2d
        Public Property X As Double
        Public Property Y As Double

        Friend Sub New()
        End Sub

        Friend Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property

        Public Function Copy() As Vector2d
            Return New Vector2d(X, Y)
        End Function

        Public Function DotProduct(other As Object) As Double
            Dim o = Xyz(other)
            Return X * o(0) + Y * o(1)
        End Function

        Public Function AngleTo(other As Object) As Double
            Return Angle({X, Y, 0}, Xyz(other))
        End Function

        Public Function AsUnitVector() As UnitVector2d
            Return New UnitVector2d(X, Y)
        End Function

        Public Sub Normalize()
            Dim n = Length
            If n = 0 Then Return
            X /= n : Y /= n
        End Sub

        Public Sub ScaleBy(factor As Double)
            X *= factor : Y *= factor
        End Sub

        Public Sub AddVector(other As Object)
            Dim o = Xyz(other)
            X += o(0) : Y += o(1)
        End Sub

        Public Sub SubtractVector(other As Object)
            Dim o = Xyz(other)
            X -= o(0) : Y -= o(1)
        End Sub

        Public Sub TransformBy(m As Matrix2d)
            Dim r = m.Apply(X, Y, 0)
            X = r(0) : Y = r(1)
        End Sub
    End Class

    Public Class UnitVector2d
        Inherits StubObject
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Friend Sub New(x As Double, y As Double)
            Dim n = Math.Sqrt(x * x + y * y)
            If n = 0 Then Throw New ArgumentException("A unit vector cannot have zero length.")
            _X = x / n : _Y = y / n
        End Sub

        Public Function AsVector() As Vector2d
            Return New Vector2d(X, Y)
        End Function

        Public Function DotProduct(other As Object) As Double
            Dim o = Xyz(other)
            Return X * o(0) + Y * o(1)
        End Function
    End Class

    ' A 4x4 matrix acting on column vectors: a point p becomes M·[x y z 1], so the translation sits in
    ' the fourth column. Cell is 1-based.
    Partial Public Class Matrix
        Private ReadOnly _m(3, 3) As Double

        Friend Sub New()
            SetToIdentity()
        End Sub

        Public Property Cell(row As Integer, column As Integer) As Double
            Get
                Return _m(row - 1, column - 1)
            End Get
            Set(value As Double)
                _m(row - 1, column - 1) = value
            End Set
        End Property

        Public Sub SetToIdentity()
            For r = 0 To 3
                For c = 0 To 3
                    _m(r, c) = If(r = c, 1.0, 0.0)
                Next
            Next
        End Sub

        Public Function Copy() As Matrix
            Dim m As New Matrix()
            Array.Copy(_m, m._m, 16)
            Return m
        End Function

        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Double()
            Dim r(2) As Double
            For i = 0 To 2
                r(i) = _m(i, 0) * x + _m(i, 1) * y + _m(i, 2) * z + _m(i, 3) * w
            Next
            Return r
        End Function

        ' Row by row, 16 values.
        Public Sub GetMatrixData(ByRef data As Double())
            If data Is Nothing OrElse data.Length < 16 Then ReDim data(15)
            For i = 0 To 15
                data(i) = _m(i \ 4, i Mod 4)
            Next
        End Sub

        Public Sub PutMatrixData(data As Double())
            For i = 0 To 15
                _m(i \ 4, i Mod 4) = data(i)
            Next
        End Sub

        Public Sub SetCoordinateSystem(origin As Object, xAxis As Object, yAxis As Object, zAxis As Object)
            Dim cols = {Xyz(xAxis), Xyz(yAxis), Xyz(zAxis), Xyz(origin)}
            SetToIdentity()
            For c = 0 To 3
                For r = 0 To 2
                    _m(r, c) = cols(c)(r)
                Next
            Next
        End Sub

        Public Sub GetCoordinateSystem(ByRef origin As Point, ByRef xAxis As Vector, ByRef yAxis As Vector, ByRef zAxis As Vector)
            origin = New Point(_m(0, 3), _m(1, 3), _m(2, 3))
            xAxis = New Vector(_m(0, 0), _m(1, 0), _m(2, 0))
            yAxis = New Vector(_m(0, 1), _m(1, 1), _m(2, 1))
            zAxis = New Vector(_m(0, 2), _m(1, 2), _m(2, 2))
        End Sub

        Public ReadOnly Property Translation As Vector
            Get
                Return New Vector(_m(0, 3), _m(1, 3), _m(2, 3))
            End Get
        End Property

        Public Sub SetTranslation(v As Object)
            Dim t = Xyz(v)
            _m(0, 3) = t(0) : _m(1, 3) = t(1) : _m(2, 3) = t(2)
        End Sub

        ' Afterwards this matrix first does what it did, then what other does: this = other · this.
        Public Sub TransformBy(other As Matrix)
            Dim r(3, 3) As Double
            For i = 0 To 3
                For j = 0 To 3
                    For k = 0 To 3
                        r(i, j) += other._m(i, k) * _m(k, j)
                    Next
                Next
            Next
            Array.Copy(r, _m, 16)
        End Sub

        ' Gauss-Jordan elimination with partial pivoting.
        Public Sub Invert()
            Dim a(3, 7) As Double
            For i = 0 To 3
                For j = 0 To 3
                    a(i, j) = _m(i, j)
                Next
                a(i, 4 + i) = 1
            Next
            For c = 0 To 3
                Dim p = c
                For r = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(p, c)) Then p = r
                Next
                If Math.Abs(a(p, c)) < 0.000000000001 Then Throw New InvalidOperationException("The matrix cannot be inverted.")
                For j = 0 To 7
                    Dim t = a(c, j) : a(c, j) = a(p, j) : a(p, j) = t
                Next
                Dim d = a(c, c)
                For j = 0 To 7
                    a(c, j) /= d
                Next
                For r = 0 To 3
                    If r <> c AndAlso a(r, c) <> 0 Then
                        Dim f = a(r, c)
                        For j = 0 To 7
                            a(r, j) -= f * a(c, j)
                        Next
                    End If
                Next
            Next
            For i = 0 To 3
                For j = 0 To 3
                    _m(i, j) = a(i, 4 + j)
                Next
            Next
        End Sub
    End Class

    ' A 3x3 matrix for sheet space: a point p becomes M·[x y 1]; Cell(1,3) and Cell(2,3) translate.
    Partial Public Class Matrix2d
        Private ReadOnly _m(2, 2) As Double

        Friend Sub New()
            SetToIdentity()
        End Sub

        Public Property Cell(row As Integer, column As Integer) As Double
            Get
                Return _m(row - 1, column - 1)
            End Get
            Set(value As Double)
                _m(row - 1, column - 1) = value
            End Set
        End Property

        Public Sub SetToIdentity()
            For r = 0 To 2
                For c = 0 To 2
                    _m(r, c) = If(r = c, 1.0, 0.0)
                Next
            Next
        End Sub

        Friend Function Apply(x As Double, y As Double, w As Double) As Double()
            Return {_m(0, 0) * x + _m(0, 1) * y + _m(0, 2) * w, _m(1, 0) * x + _m(1, 1) * y + _m(1, 2) * w}
        End Function

        Public Sub SetTranslation(v As Object)
            Dim t = Xyz(v)
            _m(0, 2) = t(0) : _m(1, 2) = t(1)
        End Sub

        Public Sub TransformBy(other As Matrix2d)
            Dim r(2, 2) As Double
            For i = 0 To 2
                For j = 0 To 2
                    For k = 0 To 2
                        r(i, j) += other._m(i, k) * _m(k, j)
                    Next
                Next
            Next
            Array.Copy(r, _m, 9)
        End Sub

        Public Sub Invert()
            Dim a = _m(0, 0), b = _m(0, 1), c = _m(0, 2), d = _m(1, 0), e = _m(1, 1), f = _m(1, 2)
            Dim det = a * e - b * d
            If Math.Abs(det) < 0.000000000001 Then Throw New InvalidOperationException("The matrix cannot be inverted.")
            _m(0, 0) = e / det : _m(0, 1) = -b / det : _m(1, 0) = -d / det : _m(1, 1) = a / det
            _m(0, 2) = -(_m(0, 0) * c + _m(0, 1) * f)
            _m(1, 2) = -(_m(1, 0) * c + _m(1, 1) * f)
            _m(2, 0) = 0 : _m(2, 1) = 0 : _m(2, 2) = 1
        End Sub
    End Class

    ' A box made by CreateBox is empty until the first Extend; its corners can also be set directly.
    Partial Public Class Box
        Private _min As New Point(), _max As New Point()
        Friend IsEmpty As Boolean

        Public Property MinPoint As Point
            Get
                Return _min
            End Get
            Set(value As Point)
                _min = value : IsEmpty = False
            End Set
        End Property
        Public Property MaxPoint As Point
            Get
                Return _max
            End Get
            Set(value As Point)
                _max = value : IsEmpty = False
            End Set
        End Property

        Public Function Copy() As Box
            Return New Box() With {.MinPoint = _min.Copy(), .MaxPoint = _max.Copy(), .IsEmpty = IsEmpty}
        End Function

        Public Sub Extend(p As Object)
            Dim q = Xyz(p)
            If IsEmpty Then
                _min = New Point(q(0), q(1), q(2)) : _max = New Point(q(0), q(1), q(2)) : IsEmpty = False
                Return
            End If
            _min = New Point(Math.Min(_min.X, q(0)), Math.Min(_min.Y, q(1)), Math.Min(_min.Z, q(2)))
            _max = New Point(Math.Max(_max.X, q(0)), Math.Max(_max.Y, q(1)), Math.Max(_max.Z, q(2)))
        End Sub

        Public Function Contains(p As Object) As Boolean
            Dim q = Xyz(p)
            Return q(0) >= _min.X AndAlso q(0) <= _max.X AndAlso q(1) >= _min.Y AndAlso q(1) <= _max.Y AndAlso q(2) >= _min.Z AndAlso q(2) <= _max.Z
        End Function
    End Class

    Partial Public Class Box2d
        Private _min As New Point2d(), _max As New Point2d()
        Friend IsEmpty As Boolean

        Public Property MinPoint As Point2d
            Get
                Return _min
            End Get
            Set(value As Point2d)
                _min = value : IsEmpty = False
            End Set
        End Property
        Public Property MaxPoint As Point2d
            Get
                Return _max
            End Get
            Set(value As Point2d)
                _max = value : IsEmpty = False
            End Set
        End Property

        Public Function Copy() As Box2d
            Return New Box2d() With {.MinPoint = _min.Copy(), .MaxPoint = _max.Copy(), .IsEmpty = IsEmpty}
        End Function

        Public Sub Extend(p As Object)
            Dim q = Xyz(p)
            If IsEmpty Then
                _min = New Point2d(q(0), q(1)) : _max = New Point2d(q(0), q(1)) : IsEmpty = False
                Return
            End If
            _min = New Point2d(Math.Min(_min.X, q(0)), Math.Min(_min.Y, q(1)))
            _max = New Point2d(Math.Max(_max.X, q(0)), Math.Max(_max.Y, q(1)))
        End Sub

        Public Function Contains(p As Object) As Boolean
            Dim q = Xyz(p)
            Return q(0) >= _min.X AndAlso q(0) <= _max.X AndAlso q(1) >= _min.Y AndAlso q(1) <= _max.Y
        End Function
    End Class

    Partial Public Class LineSegment2d
        Public Property StartPoint As Point2d
        Public Property EndPoint As Point2d

        Public ReadOnly Property MidPoint As Point2d
            Get
                Return New Point2d((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2)
            End Get
        End Property

        ' Where the segment meets another segment: that point, or Nothing when they are parallel or miss each other.
        Public Function IntersectWithCurve(curve As Object, Optional tolerance As Object = Nothing) As ObjectsEnumerator
            ' This stub only handles another LineSegment2d, and any other curve fails this cast
            ' with an InvalidCastException, whereas Inventor's LineSegment2d.IntersectWithCurve
            ' also accepts other 2D transient curves such as arcs and circles.
            Dim other = DirectCast(curve, LineSegment2d)
            Dim d = Sub3(Xyz(EndPoint), Xyz(StartPoint)), e = Sub3(Xyz(other.EndPoint), Xyz(other.StartPoint)), w = Sub3(Xyz(other.StartPoint), Xyz(StartPoint))
            Dim den = d(0) * e(1) - d(1) * e(0)
            If Math.Abs(den) < 0.000000000001 Then Return Nothing
            ' The tolerance argument is ignored here, and the fixed 0.000001 always bounds the
            ' segment parameters instead, whereas Inventor uses a Tolerance that is passed in for
            ' the intersection calculation.
            Dim t = (w(0) * e(1) - w(1) * e(0)) / den, u = (w(0) * d(1) - w(1) * d(0)) / den, tol = 0.000001
            If t < -tol OrElse t > 1 + tol OrElse u < -tol OrElse u > 1 + tol Then Return Nothing
            Return New ObjectsEnumerator({New Point2d(StartPoint.X + t * d(0), StartPoint.Y + t * d(1))})
        End Function
    End Class

    Partial Public Class TransientGeometry
        Public Function CreatePoint(Optional x As Double = 0, Optional y As Double = 0, Optional z As Double = 0) As Point
            Return New Point(x, y, z)
        End Function

        Public Function CreatePoint2d(Optional x As Double = 0, Optional y As Double = 0) As Point2d
            Return New Point2d(x, y)
        End Function

        Public Function CreateVector(Optional x As Double = 0, Optional y As Double = 0, Optional z As Double = 0) As Vector
            Return New Vector(x, y, z)
        End Function

        Public Function CreateVector2d(Optional x As Double = 0, Optional y As Double = 0) As Vector2d
            Return New Vector2d(x, y)
        End Function

        Public Function CreateUnitVector(Optional x As Double = 1, Optional y As Double = 0, Optional z As Double = 0) As UnitVector
            Return New UnitVector(x, y, z)
        End Function

        Public Function CreateUnitVector2d(Optional x As Double = 1, Optional y As Double = 0) As UnitVector2d
            Return New UnitVector2d(x, y)
        End Function

        Public Function CreateMatrix() As Matrix
            Return New Matrix()
        End Function

        Public Function CreateMatrix2d() As Matrix2d
            Return New Matrix2d()
        End Function

        Public Function CreateBox() As Box
            Return New Box() With {.IsEmpty = True}
        End Function

        Public Function CreateBox2d() As Box2d
            Return New Box2d() With {.IsEmpty = True}
        End Function

        Public Function CreateCircle(center As Object, normal As Object, radius As Double) As Circle
            Dim c As New Circle()
            c.Center = center : c.Normal = normal : c.Radius = radius
            Return c
        End Function

        Public Function CreateLineSegment2d(startPoint As Point2d, endPoint As Point2d) As LineSegment2d
            Return New LineSegment2d() With {.StartPoint = startPoint.Copy(), .EndPoint = endPoint.Copy()}
        End Function
    End Class
End Namespace
