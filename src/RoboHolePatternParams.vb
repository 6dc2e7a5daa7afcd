' Holds settable defaults for a hole pattern; lengths are kept as unit-bearing text such as "60
' mm", and nothing here parses or checks any value.
Imports System

Public Class RoboHolePatternParams
    Public Property HoleCount As Integer = 6
    Public Property Pitch1Expr As String = "60 mm"
    Public Property Pitch2Expr As String = "120 mm"
    Public Property Pitch3Expr As String = "180 mm"
    Public Property OffsetExpr As String = "10 mm"
    Public Property TapDepthExpr As String = "28 mm"
    Public Property DowelDepthExpr As String = "20 mm"
    ''' <summary>
    ''' DowelMode is stored separately from this flag, so it keeps its value when UseDowels is
    ''' False.
    ''' </summary>
    Public Property UseDowels As Boolean = True
    Public Property DowelMode As RoboHoleDowelMode = RoboHoleDowelMode.LongSides
End Class
