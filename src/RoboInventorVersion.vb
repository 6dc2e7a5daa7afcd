''' <summary>
''' Rok wersji działającego Inventora: początkowe cyfry DisplayVersion ("2024.2" → 2024), inaczej
''' z numeru Major (R25 = 2021, czyli Major + 1996); nieznana wersja liczy się jak najnowsza (9999).
''' </summary>
Public NotInheritable Class RoboInventorVersion
    Private Sub New()
    End Sub

    Private Shared Function GetInventorYear(app As Inventor.Application) As Integer
        Try
            Dim s As String = app.SoftwareVersion.DisplayVersion
            Dim year As Integer
            If Integer.TryParse(New String(s.TakeWhile(AddressOf Char.IsDigit).ToArray()), year) AndAlso year > 1999 Then Return year
        Catch
        End Try
        Try
            Return CInt(app.SoftwareVersion.Major) + 1996
        Catch
        End Try
        Return 9999
    End Function

    Public Shared Function IsOlderThan(app As Inventor.Application, year As Integer) As Boolean
        Return GetInventorYear(app) < year
    End Function

    Public Shared Function Is2021OrNewer(app As Inventor.Application) As Boolean
        Return Not IsOlderThan(app, 2021)
    End Function

    ''' <summary>
    ''' Nazwa folderu dla wersji, np. "Inventor 2024".
    ''' </summary>
    Public Shared Function GetInventorYearFolderName(app As Inventor.Application) As String
        Return "Inventor " & GetInventorYear(app).ToString()
    End Function
End Class
