' Records a sheet-metal conversion outcome: candidacy, thickness, reason text, and which steps
' ran.
Option Strict On
Option Explicit On

Public Class RoboNativeSheetMetalResult
    Public Property IsCandidate As Boolean
    Public Property ConvertedToSheetMetal As Boolean
    Public Property FlatPatternCreated As Boolean
    Public Property ThicknessMm As Double
    Public Property Reason As String = ""

    Public ReadOnly Property Changed As Boolean
        Get
            ' Candidacy alone never counts as a change; either step succeeding does.
            Return ConvertedToSheetMetal OrElse FlatPatternCreated
        End Get
    End Property
End Class
