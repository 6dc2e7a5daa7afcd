' Holds the inputs for dimensioning one hole on a drawing view, and the outcome sent back, which
' ToLogText turns into a single pipe-separated log line.
Imports Inventor

Public Class SectionHoleDimensionRequest
    Public Property Sheet As Sheet
    Public Property View As DrawingView
    Public Property Hole As HoleFeature

    Public Property AllCurves As IEnumerable(Of DrawingCurve)
    Public Property CurveGroup As HashSet(Of DrawingCurve)
    Public Property CurveToHoleMap As Dictionary(Of DrawingCurve, HoleFeature)
    Public Property CurveToPatternMap As Dictionary(Of DrawingCurve, HoleFeature)

    Public Property IsHorizontalSection As Boolean
    Public Property Scale As Double
    Public Property GroupKeyText As String
End Class

Public Class SectionHoleDimensionResult
    Public Property OwnedByEngine As Boolean
    Public Property Success As Boolean
    Public Property AddedCount As Integer
    Public Property HoleTypeText As String = ""
    Public Property Message As String = ""

    Public Function ToLogText() As String
        ' Fields always appear in this fixed order as key=value pairs joined by " | ", so a fresh
        ' result logs as "ENGINE RESULT | owned=False | success=False | added=0 | holeType= |
        ' msg=".
        Return "ENGINE RESULT | owned=" & OwnedByEngine.ToString() &
               " | success=" & Success.ToString() &
               " | added=" & AddedCount.ToString() &
               " | holeType=" & HoleTypeText &
               " | msg=" & Message
    End Function
End Class
