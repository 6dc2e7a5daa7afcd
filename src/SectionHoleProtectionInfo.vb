''' <summary>
''' The hole a section candidate protects: its largest model diameter, name and hole type text.
''' </summary>
Public Class SectionHoleProtectionInfo
    Public Property MaxDiameterModel As Double
    Public Property HoleName As String = ""
    Public Property HoleType As String = ""
End Class
