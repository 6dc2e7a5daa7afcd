Imports Inventor

''' <summary>
''' Where the current hole lies in the section view: the sheet box of its profile and the sheet
''' coordinate of its axis (NaN when unknown). The layout engine keeps texts out of this box.
''' </summary>
Public Class SectionDimensionLayoutInfo
    Public Property HoleKey As String = ""
    Public Property ProfileBox As Box2d
    Public Property AxisCoord As Double = Double.NaN
End Class
