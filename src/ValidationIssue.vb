' Describes one validation finding: its type, severity, message, an optional deviation in
' millimetres, the holes and occurrences involved, and an optional interference body. TypeLabel
' gives the Polish display text for each IssueType.
Imports Inventor

Public NotInheritable Class ValidationIssue
    Public Property Type As IssueType
    Public Property Severity As IssueSeverity
    Public Property Message As String
    Public Property DeviationMm As Double?
    ''' <summary>
    ''' The list references cannot be replaced, so holes and occurrences are recorded by adding to
    ''' the existing lists.
    ''' </summary>
    Public ReadOnly Property Holes As New List(Of HoleInfo)
    Public ReadOnly Property Occurrences As New List(Of ComponentOccurrence)
    Public Property InterferenceBody As SurfaceBody

    Public Shared Function TypeLabel(t As IssueType) As String
        Select Case t
            Case IssueType.MissingThread : Return "Brak gwintu"
            Case IssueType.Misalignment : Return "Nieosiowość"
            Case IssueType.Orphan : Return "Otwór bez pary"
            Case IssueType.Unrecognized : Return "Nierozpoznana para"
            Case IssueType.Collision : Return "Kolizja"
            Case IssueType.Ok : Return "OK"
            ' Values without a dedicated label fall back to the enum member name.
            Case Else : Return t.ToString()
        End Select
    End Function

End Class
