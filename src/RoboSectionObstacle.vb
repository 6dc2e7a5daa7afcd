' Describes one obstacle as a kind, a label and a box, with a segment counted only when both
' endpoints are set.
Imports Inventor

Public Class RoboSectionObstacle

    Public Property Kind As RoboSectionObstacleKind
    Public Property Label As String

    Public Property Box As Box2d

    Public Property A As Point2d
    Public Property B As Point2d

    Public ReadOnly Property HasSegment As Boolean
        Get
            Return Me.A IsNot Nothing AndAlso Me.B IsNot Nothing
        End Get
    End Property

End Class
