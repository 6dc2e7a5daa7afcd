''' <summary>
''' Holds a count, a bounding box as minimum and maximum X and Y, and one item's width and height.
''' </summary>
Public Class BalloonLayoutBounds
    Public Property Count As Integer
    Public Property MinX As Double
    Public Property MinY As Double
    Public Property MaxX As Double
    Public Property MaxY As Double
    Public Property ItemWidth As Double
    Public Property ItemHeight As Double
End Class
