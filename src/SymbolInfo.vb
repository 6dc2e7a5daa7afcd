''' <summary>
''' Holds a string Nazwa and two unvalidated Doubles, Szerokosc and Wysokosc.
''' </summary>
Public Class SymbolInfo
    Public Property Nazwa As String
    Public Property Szerokosc As Double
    Public Property Wysokosc As Double
End Class
