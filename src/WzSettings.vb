''' <summary>
''' Ustawienia wzorca otworów (Wz) odczytane z Toolbar_ROBOHOLE przez GetWzSettingsFromToolbar.
''' </summary>
Public Class WzSettings
    Public Property FastenerFamily As String
    Public Property ScrewSize As String
    Public Property DowelSize As String
    Public Property DowelFit As String
    Public Property PrimaryFitName As String
    Public Property CounterboreFitName As String
    Public Property Through As Boolean
    Public Property Gniazdo As String
End Class
