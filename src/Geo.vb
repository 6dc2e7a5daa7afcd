''' <summary>
''' Funkcje geometryczne osi otworów (czysta matematyka).
''' Bez zależności od Inventor.
''' </summary>
Public NotInheritable Class Geo

    Private Sub New()
    End Sub

    ' Sinus kąta między dwoma wektorami (0 = równoległe, 1 = prostopadłe).
    Public Shared Function SinAngle(d1 As Vector3, d2 As Vector3) As Double
        ' Direction sense is ignored, so opposite axes give 0; 90 degrees gives 1.
        Dim c = d1.Normalized().Cross(d2.Normalized())
        Return c.Length
    End Function

    ' Odległość punktu p od prostej wyznaczonej przez linePoint i lineDir.
    Public Shared Function DistancePointToLine(p As Vector3, linePoint As Vector3, lineDir As Vector3) As Double
        Dim dNorm = lineDir.Normalized()
        Dim w = p - linePoint
        ' Removes the part along the axis, e.g. w (3,0,4) and axis Z leave (3,0,0), distance
        ' 3.
        Dim perp = w - (dNorm * w.Dot(dNorm))
        Return perp.Length
    End Function

    ' Poprzeczny offset: maks. z dwóch odległości (każdy middle od prostej drugiej osi).
    Public Shared Function LateralOffsetMm(a As HoleInfo, b As HoleInfo) As Double
        Dim d1 = DistancePointToLine(b.MidPoint, a.AxisPoint, a.AxisDir)
        Dim d2 = DistancePointToLine(a.MidPoint, b.AxisPoint, b.AxisDir)
        ' The larger value also catches a tilt seen from only one axis.
        Return System.Math.Max(d1, d2)
    End Function

    ' Szczelina osiowa między odcinkami otworów (0 gdy zachodzą na sobie).
    Public Shared Function AxialGapMm(a As HoleInfo, b As HoleInfo) As Double
        Dim aNorm = a.AxisDir.Normalized()
        Dim tBStart = (b.StartPoint - a.AxisPoint).Dot(aNorm)
        Dim tBEnd = (b.EndPoint - a.AxisPoint).Dot(aNorm)
        ' Sorted because b may point the other way.
        Dim tBMin = System.Math.Min(tBStart, tBEnd)
        Dim tBMax = System.Math.Max(tBStart, tBEnd)
        Dim ovMin = System.Math.Max(a.AxisMinMm, tBMin)
        Dim ovMax = System.Math.Min(a.AxisMaxMm, tBMax)
        ' Example: a spans 0..10 and b projects to 15..20, giving 5.
        Return System.Math.Max(0.0, ovMin - ovMax)
    End Function

End Class
