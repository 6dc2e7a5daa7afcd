' Extends the nested curve bucket with a priority, a group key and a sort center, and declares a
' four-way curve classification.
Imports Inventor

Partial Public Class RoboSectionHoleDimensionEngine

    Partial Private Class SectionHoleCurveBucket
        Public Property HolePriority As Integer
        Public Property GroupKeyText As String
        Public Property SortCenterX As Double
        Public Property SortCenterY As Double
    End Class

    Private Enum CurveKind As Integer
        Horizontal = 0
        Vertical = 1
        Sloped = 2
        Other = 3
    End Enum

End Class
