' Stand-in for Autodesk Inventor's API: a drawing's styles, written from the add-in's calls. A new
' drawing has the standard's styles and layers (a template's, when made from one), kept in its file;
' the view curves lie on the visible-edge layer and dimensions on the dimension layer that the
' object defaults name. Each style is up to date with the style library unless marked otherwise.
Namespace Inventor

    Public Class StylesManager
        Inherits StubObject
        ' Every style of the drawing; the centre mark and hole table styles and the layers are also in their own lists.
        Public ReadOnly Property Styles As New StubCollection()
        Public ReadOnly Property CentermarkStyles As New StubCollection()
        Public ReadOnly Property HoleTableStyles As New StubCollection()
        Public ReadOnly Property Layers As New StubCollection()
        Public Property ActiveStandardStyle As DrawingStandardStyle

        ' The standard (ISO) a drawing made without a template has.
        Public Sub New()
            Me.New(True)
        End Sub

        ' Without the standard, the styles come from a file.
        Friend Sub New(standard As Boolean)
            If Not standard Then Return
            For Each n In {"Krawędzie widoczne (ISO)", "Krawędzie ukryte (ISO)", "Osie (ISO)", "Wymiary (ISO)", "Obramowanie (ISO)"}
                Add(New Layer() With {.Name = n})
            Next
            Add(New CentermarkStyle() With {.Name = "Znacznik środka (ISO)"})
            Add(New HoleTableStyle() With {.Name = "Tabela otworów (ISO)"})
            Dim defaults As New ObjectDefaultsStyle() With {.Name = "Domyślne obiekty (ISO)", .VisibleEdgeLayer = Layers(1), .DimensionLayer = Layers(4)}
            defaults.BalloonStyle.Name = "Pozycja (ISO)"
            Add(defaults.BalloonStyle)
            Add(defaults)
            Add(New DrawingStandardStyle() With {.Name = "Norma domyślna (ISO)", .ActiveObjectDefaults = defaults})
        End Sub

        ' A style into Styles and its own list; the first standard is the active one.
        Friend Sub Add(style As Style)
            Styles.AddItem(style)
            If TypeOf style Is Layer Then Layers.AddItem(style)
            If TypeOf style Is CentermarkStyle Then CentermarkStyles.AddItem(style)
            If TypeOf style Is HoleTableStyle Then HoleTableStyles.AddItem(style)
            If TypeOf style Is DrawingStandardStyle AndAlso ActiveStandardStyle Is Nothing Then ActiveStandardStyle = DirectCast(style, DrawingStandardStyle)
        End Sub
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
        Public Property VisibleEdgeLayer As Layer
        Public Property DimensionLayer As Layer
    End Class

    Public Class Layer
        Inherits Style
    End Class

    Public Class CentermarkStyle
        Inherits Style
    End Class

    Public Class HoleTableStyle
        Inherits Style
    End Class

    ' A text style as the standard (ISO) gives it: its note text's Tahoma, 3.5 mm high, width as drawn;
    ' the stand-in keeps what is set.
    Partial Public Class TextStyle
        Public Sub New()
            Font = "Tahoma" : FontSize = 0.35 : WidthScale = 1.0
        End Sub
    End Class

    ' A balloon 10 mm across around its text, 3.5 mm high; the stand-in keeps what is set.
    Public Class BalloonStyle
        Inherits Style
        Public Property BalloonDiameter As Double = 1.0
        Public Property TextStyle As New TextStyle()
    End Class
End Namespace
