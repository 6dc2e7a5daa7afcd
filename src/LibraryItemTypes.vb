''' <summary>
''' Values for LibraryItem.Type. IsUrl and IsGenerator compare them ignoring case.
''' </summary>
Public NotInheritable Class LibraryItemTypes
    Public Const Part As String = "ipt"
    Public Const Assembly As String = "iam"
    Public Const Drawing As String = "idw"
    Public Const Presentation As String = "ipn"

    ' NEW: wpis „bookmark/link” – nie otwieramy w Inventorze
    Public Const Url As String = "url"

    ' Wpis-generator (Dev)
    Public Const Generator As String = "generator"

    Private Sub New()
    End Sub
End Class
