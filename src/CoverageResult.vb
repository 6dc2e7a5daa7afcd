''' <summary>
''' Wynik sprawdzenia pokrycia dopasowanego otworu.
''' </summary>
Public NotInheritable Class CoverageResult
    Public Property State As CoverageState
    Public Property OtherPart As String
    Public Property DistanceMm As Double
    Public Property OtherTopLevelKey As String

    ''' <summary>
    ''' Builds a result carrying only the given state; OtherPart, DistanceMm and OtherTopLevelKey
    ''' keep their defaults.
    ''' </summary>
    Public Shared Function [Of](s As CoverageState) As CoverageResult
        Return New CoverageResult() With {.State = s}
    End Function
End Class
