' Records one candidate text position for a section dimension, with its grid row and column, side
' and distances.
Imports Inventor

Public Class SectionTextProbeCandidate
    Public Property Origin As Point2d
    Public Property Label As String
    Public Property DistanceFromOriginal As Double
    Public Property TargetBox As Inventor.Box2d
    Public Property Side As SectionPlacementSide = SectionPlacementSide.Auto
    Public Property RowIndex As Integer = 0
    Public Property ColumnIndex As Integer = 0
    ''' <summary>
    ''' Starts above any distance a caller can assign.
    ''' </summary>
    Public Property AxisDistance As Double = Double.MaxValue
End Class
