' Stand-in for Autodesk Inventor's API: a drawing's styles, written from the add-in's calls. The
' stand-in's drawing holds no styles of its own until a caller adds them; each style is up to date
' with the style library unless marked otherwise.
Namespace Inventor

    Public Class StylesManager
        Inherits StubObject
        Public ReadOnly Property Styles As New StubCollection()
        Public ReadOnly Property CentermarkStyles As New StubCollection()
        Public ReadOnly Property HoleTableStyles As New StubCollection()
        ' Layer names, as the drawing's template brings them; the DXF export lists them.
        Public ReadOnly Property Layers As New StubCollection()
        Public Property ActiveStandardStyle As New DrawingStandardStyle()
    End Class

    Public Class Style
        Inherits StubObject
        Public Property Name As String = ""
        Public Property UpToDate As Boolean = True

        Public Sub UpdateFromGlobal()
            UpToDate = True
        End Sub
    End Class

    Public Class DrawingStandardStyle
        Inherits Style
        Public Property ActiveObjectDefaults As New ObjectDefaultsStyle()
    End Class

    Public Class ObjectDefaultsStyle
        Inherits Style
        Public Property BalloonStyle As New BalloonStyle()
    End Class

    ' A balloon 10 mm across around its text, 3.5 mm high; the stand-in keeps what is set.
    Public Class BalloonStyle
        Inherits Style
        Public Property BalloonDiameter As Double = 1.0
        Public Property TextStyle As New TextStyle() With {.FontSize = 0.35}
    End Class
End Namespace
