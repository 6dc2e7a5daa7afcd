''' <summary>
''' Pairs a list of Inventor points with a list of work points, keeping both references exactly as
''' the constructor receives them.
''' </summary>
Public Class KonturResult
    Public Property PointsList As List(Of Inventor.Point)
    Public Property WorkPointsList As List(Of Inventor.WorkPoint)

    Public Sub New(points As List(Of Inventor.Point), workPoints As List(Of Inventor.WorkPoint))
        Me.PointsList = points
        Me.WorkPointsList = workPoints
    End Sub
End Class
