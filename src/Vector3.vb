''' <summary>
''' Wektor 3D w podwójnej precyzji (mm), do geometrii osi otworów.
''' </summary>
Public Structure Vector3
    ''' <summary>
    ''' Vector3 is a structure, so assigning it or passing it ByVal copies all three components;
    ''' changing a copy's public fields leaves the original unchanged.
    ''' </summary>
    Public X As Double
    Public Y As Double
    Public Z As Double

    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    Public ReadOnly Property Length As Double
        Get
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Get
    End Property

    Public Function Dot(o As Vector3) As Double
        Return X * o.X + Y * o.Y + Z * o.Z
    End Function

    Public Function Cross(o As Vector3) As Vector3
        ' Right-handed cross product: the X axis (1,0,0) crossed with the Y axis (0,1,0) gives
        ' (0,0,1), and swapping the operands flips the sign.
        Return New Vector3(Y * o.Z - Z * o.Y, Z * o.X - X * o.Z, X * o.Y - Y * o.X)
    End Function

    ''' <summary>
    ''' Wektor jednostkowy; wektor zerowy zostaje zerowy.
    ''' </summary>
    Public Function Normalized() As Vector3
        Dim len = Length
        ' The test is exact, so a tiny nonzero vector is still divided and comes out with length
        ' 1.
        If len = 0 Then Return Me
        Return New Vector3(X / len, Y / len, Z / len)
    End Function

    Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
        Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Operator

    Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
        Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
    End Operator

    ''' <summary>
    ''' Only vector times scalar is defined, so a scalar written on the left, as in s * v, does not
    ''' compile.
    ''' </summary>
    Public Shared Operator *(a As Vector3, s As Double) As Vector3
        Return New Vector3(a.X * s, a.Y * s, a.Z * s)
    End Operator
End Structure
