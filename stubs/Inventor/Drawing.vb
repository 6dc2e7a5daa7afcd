' Stand-in for Autodesk Inventor's API: sheets and drawing views of a drawing document, written from
' the add-in's calls. A view shows a model document at a position and scale; its size is the model's
' extent on the sheet (Projection.vb: the model's range seen along the view, times the scale; 10 x 10 cm
' for a model with no edges). Title blocks and symbols hold what is set.
Namespace Inventor

    Public Class Sheets
        Inherits StubCollection
        Private ReadOnly _owner As DrawingDocument

        Friend Sub New(owner As DrawingDocument)
            _owner = owner
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As Sheet
            Get
                Return DirectCast(MyBase.Item(index), Sheet)
            End Get
        End Property

        Public Function Add(Optional sheetSize As DrawingSheetSizeEnum = DrawingSheetSizeEnum.kA3DrawingSheetSize,
                            Optional orientation As PageOrientationTypeEnum = PageOrientationTypeEnum.kLandscapePageOrientation,
                            Optional sheetName As String = "", Optional width As Double = 0, Optional height As Double = 0) As Sheet
            Dim s As New Sheet(_owner)
            s.Name = If(String.IsNullOrEmpty(sheetName), "Sheet", sheetName) & ":" & (Count + 1)
            s.Orientation = orientation
            s.Size = sheetSize
            If width > 0 AndAlso height > 0 Then s.Width = width : s.Height = height
            Items.Add(s)
            _owner.Dirty = True
            Return s
        End Function
    End Class

    ' A sheet's centre marks: one on an intent stands at its point (which follows its curve's view), one
    ' on a work feature belongs to its view and stands where the view shows its point, wherever the view goes.
    Public Class Centermarks
        Inherits StubCollection

        Public Function Add(intent As GeometryIntent, Optional extensionLines As Object = Nothing, Optional centerlineStyle As Object = Nothing) As Centermark
            Return DirectCast(AddItem(New IntentCentermark() With {.AttachedEntity = intent, .Visible = True}), Centermark)
        End Function

        Public Function AddByWorkFeature(workFeature As Object, view As DrawingView) As Centermark
            Return DirectCast(AddItem(New WorkFeatureCentermark() With {.AttachedEntity = workFeature, .View = view, .Visible = True}), Centermark)
        End Function
    End Class

    Friend Class WorkFeatureCentermark
        Inherits Centermark
        Friend View As DrawingView

        Public Overrides Property Position As Object
            Get
                Return View.ModelToSheetSpace(AttachedEntity.Point)
            End Get
            Set(value As Object)
                Throw New InvalidOperationException("A centre mark on a work feature stands at the feature's point.")
            End Set
        End Property
    End Class

    Friend Class IntentCentermark
        Inherits Centermark

        Public Overrides Property Position As Object
            Get
                Return DirectCast(AttachedEntity, GeometryIntent).PointOnSheet
            End Get
            Set(value As Object)
                Throw New InvalidOperationException("A centre mark on an intent stands at the intent's point.")
            End Set
        End Property
    End Class

    ' Width and Height in cm follow the size and orientation (ISO A sizes) unless set.
    Partial Public Class Sheet
        Friend ReadOnly Owner As DrawingDocument

        Public Sub New()
            DrawingViews = New DrawingViews(Me)
            SketchedSymbols = New SketchedSymbols(Me)
            ' Collections without behaviour of their own start empty; a test fills them.
            SetValue("Centerlines", New Centerlines())
            SetValue("Centermarks", New Centermarks())
            SetValue("Sketches", New DrawingSketches())
            SetValue("Balloons", New Balloons() With {.Sheet = Me})
            SetValue("DrawingNotes", New DrawingNotes())
            SetValue("DrawingDimensions", New DrawingDimensions() With {.Sheet = Me})
            SetValue("HoleTables", New HoleTables() With {.Sheet = Me})
            SetValue("PartsLists", New PartsLists())
        End Sub

        Friend Sub New(owner As DrawingDocument)
            Me.New()
            Me.Owner = owner
        End Sub

        Public Property Name As String = ""
        Public ReadOnly Property DrawingViews As DrawingViews
        Public ReadOnly Property SketchedSymbols As SketchedSymbols
        Public Property TitleBlock As TitleBlock

        Public Function AddTitleBlock(titleBlockDefinition As TitleBlockDefinition, Optional titleBlockLocation As Object = Nothing,
                                      Optional promptStrings As Object = Nothing) As TitleBlock
            ' titleBlockLocation and promptStrings are not kept here; in Inventor they set which
            ' sheet corner the block sits in and fill its prompted entries.
            TitleBlock = New TitleBlock() With {.Definition = titleBlockDefinition, .Sheet = Me}
            If Owner IsNot Nothing Then Owner.Dirty = True
            Return TitleBlock
        End Function
        Public ReadOnly Property Parent As Object
            Get
                Return Owner
            End Get
        End Property

        Public Property Orientation As PageOrientationTypeEnum
            Get
                Return _orientation
            End Get
            Set(value As PageOrientationTypeEnum)
                If value <> _orientation Then
                    Dim w = _width : _width = _height : _height = w
                End If
                _orientation = value
            End Set
        End Property
        Private _orientation As PageOrientationTypeEnum = PageOrientationTypeEnum.kLandscapePageOrientation

        Public Property Size As DrawingSheetSizeEnum
            Get
                Return _size
            End Get
            Set(value As DrawingSheetSizeEnum)
                _size = value
                Dim longSide, shortSide As Double
                ' Any size other than A0, A1, A2 and A4 gets A3's 42 x 29.7 cm here, including
                ' ANSI and custom sizes, whereas Inventor gives each standard sheet size its own
                ' dimensions.
                Select Case value
                    Case DrawingSheetSizeEnum.kA0DrawingSheetSize : longSide = 118.9 : shortSide = 84.1
                    Case DrawingSheetSizeEnum.kA1DrawingSheetSize : longSide = 84.1 : shortSide = 59.4
                    Case DrawingSheetSizeEnum.kA2DrawingSheetSize : longSide = 59.4 : shortSide = 42.0
                    Case DrawingSheetSizeEnum.kA4DrawingSheetSize : longSide = 29.7 : shortSide = 21.0
                    Case Else : longSide = 42.0 : shortSide = 29.7
                End Select
                If _orientation = PageOrientationTypeEnum.kPortraitPageOrientation Then
                    _width = shortSide : _height = longSide
                Else
                    _width = longSide : _height = shortSide
                End If
            End Set
        End Property
        Private _size As DrawingSheetSizeEnum = DrawingSheetSizeEnum.kA3DrawingSheetSize
        Private _width As Double = 42.0, _height As Double = 29.7

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                _width = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                _height = value
            End Set
        End Property

        Public Sub Activate()
            If Owner IsNot Nothing Then Owner._activeSheet = Me
        End Sub

        Public Sub Delete()
            If Owner Is Nothing Then Return
            Owner.Sheets.RemoveItem(Me)
            Owner.Dirty = True
        End Sub
    End Class

    Partial Public Class DrawingViews
        Private ReadOnly _sheet As Sheet

        Public Sub New()
        End Sub

        Friend Sub New(sheet As Sheet)
            _sheet = sheet
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As DrawingView
            Get
                Return DirectCast(MyBase.Item(index), DrawingView)
            End Get
        End Property

        Friend Function Place(v As DrawingView) As DrawingView
            v.Sheet = _sheet
            If String.IsNullOrEmpty(v.Name) Then v.Name = "VIEW" & (Count + 1)
            Items.Add(v)
            If _sheet?.Owner IsNot Nothing Then _sheet.Owner.Dirty = True
            Return v
        End Function

        Public Function AddBaseView(model As Object, position As Point2d, scale As Double, viewOrientation As ViewOrientationTypeEnum,
                                    viewStyle As DrawingViewStyleEnum, Optional modelViewName As String = "", Optional arbitraryCamera As Object = Nothing,
                                    Optional additionalOptions As Object = Nothing) As DrawingView
            Dim doc = TryCast(model, Document)
            If doc Is Nothing Then Throw New ArgumentException("A base view needs a model document.")
            ' With SheetMetalFoldedModel False a sheet metal part's flat pattern, seen from its top face.
            Dim folded = TryCast(additionalOptions, NameValueMap)?.Value("SheetMetalFoldedModel")
            ' viewStyle is not kept by this stub, so the view carries no display style, while
            ' Inventor draws a base view in the style given (hidden lines, shaded and so on).
            Dim v = New DrawingView() With {.ReferencedDocument = doc, .Position = position.Copy(), .Scale = scale,
                                            .ViewType = DrawingViewTypeEnum.kStandardDrawingViewType, .Flat = folded IsNot Nothing AndAlso Not CBool(folded)}
            If v.Flat Then v.LookAtFlat() Else v.LookAs(viewOrientation)
            Return Place(v)
        End Function

        ' Shows the parent's model at the parent's scale, or at the one given.
        Public Function AddProjectedView(parentView As DrawingView, position As Point2d, Optional viewStyle As DrawingViewStyleEnum = DrawingViewStyleEnum.kFromBaseDrawingViewStyle,
                                         Optional scale As Object = Nothing) As DrawingView
            Dim v = New DrawingView() With {.ReferencedDocument = parentView.ReferencedDocument, .ParentView = parentView, .Position = position.Copy(),
                                            .Scale = If(scale Is Nothing, parentView.Scale, DrawingView.ScaleOf(scale)), .ViewType = DrawingViewTypeEnum.kProjectedDrawingViewType,
                                            .ScaleFromBase = DrawingView.AtParentScale(scale, parentView), .Flat = parentView.Flat}
            v.LookFrom(parentView)
            Return Place(v)
        End Function

        Public Function AddAuxiliaryView(parentView As DrawingView, lineOrEdge As Object, position As Point2d, Optional viewStyle As DrawingViewStyleEnum = DrawingViewStyleEnum.kFromBaseDrawingViewStyle,
                                         Optional scale As Object = Nothing, Optional showLabel As Object = Nothing, Optional label As Object = Nothing,
                                         Optional additionalOptions As Object = Nothing) As DrawingView
            Dim v = New DrawingView() With {.Name = CStr(If(label, "")), .ReferencedDocument = parentView.ReferencedDocument, .ParentView = parentView, .Position = position.Copy(),
                                            .Scale = If(scale Is Nothing, parentView.Scale, DrawingView.ScaleOf(scale)), .ViewType = DrawingViewTypeEnum.kAuxiliaryDrawingViewType}
            If TypeOf lineOrEdge Is DrawingCurve Then v.LookSquareAt(parentView, DirectCast(lineOrEdge, DrawingCurve)) Else v.LookFrom(parentView)
            Return Place(v)
        End Function

        Public Function AddSectionView(parentView As DrawingView, sketch As Object, position As Point2d, Optional viewStyle As DrawingViewStyleEnum = DrawingViewStyleEnum.kFromBaseDrawingViewStyle,
                                       Optional scale As Object = Nothing, Optional showLabel As Object = Nothing, Optional label As Object = Nothing,
                                       Optional sliceOnly As Object = Nothing, Optional additionalOptions As Object = Nothing) As DrawingView
            ' label is ignored here, so a section view gets the next VIEWn name from Place, unlike
            ' AddAuxiliaryView above; in Inventor a given label names the section view.
            Dim v = New SectionDrawingView() With {.ReferencedDocument = parentView.ReferencedDocument, .ParentView = parentView, .Position = position.Copy(),
                                                   .Scale = If(scale Is Nothing, parentView.Scale, DrawingView.ScaleOf(scale)), .ViewType = DrawingViewTypeEnum.kSectionDrawingViewType,
                                                   .ScaleFromBase = DrawingView.AtParentScale(scale, parentView), .SectionLines = DrawingView.SectionLinesOf(sketch, parentView)}
            v.LookFrom(parentView)
            Return Place(v)
        End Function
    End Class

    Partial Public Class DrawingView
        ' A view has its label, hidden until shown.
        Public Sub New()
            SetValue("Label", New DrawingViewLabel() With {.View = Me})
        End Sub

        Friend Sheet As Sheet
        Friend ReferencedDocument As Document
        Friend ModelWidth As Double = 10.0
        Friend ModelHeight As Double = 10.0

        Public Property Name As String = ""
        ' Moving a view on its sheet moves what stands on its curves with it (Follow).
        Public Property Position As Point2d
            Get
                Return _position
            End Get
            Set(value As Point2d)
                Dim was = _position : _position = value
                If Sheet IsNot Nothing AndAlso was IsNot Nothing AndAlso value IsNot Nothing Then Follow(value.X - was.X, value.Y - was.Y)
            End Set
        End Property
        Private _position As New Point2d()
        ' A view projected from another keeps its parent's scale until it is given its own.
        Public Property Scale As Double
            Get
                Return If(ScaleFromBase AndAlso ParentView IsNot Nothing, ParentView.Scale, _scale)
            End Get
            Set(value As Double)
                Dim rows = If(value = Scale, New List(Of HoleTableRow), TagRows()), was = rows.Select(Function(r) HoleCentre(r)).ToList(), k = value / Scale
                _scale = value : ScaleFromBase = False
                ' The intents on its curves and on those of the views scaled with it go where their curves went, about each view's centre.
                For Each dv In If(Sheet Is Nothing OrElse k = 1, New List(Of DrawingView), Sheet.DrawingViews.Cast(Of DrawingView)().Where(AddressOf ScaledBy).ToList())
                    dv.Carry(Function(p) If(TypeOf p Is Point2d, New Point2d(dv.Position.X + (DirectCast(p, Point2d).X - dv.Position.X) * k, dv.Position.Y + (DirectCast(p, Point2d).Y - dv.Position.Y) * k), p))
                Next
                ' Its hole tables' tags, and those of the views scaled with it, go where their holes went.
                For i = 0 To rows.Count - 1
                    Dim now = HoleCentre(rows(i)), p = TryCast(rows(i).HoleTag.Position, Point2d)
                    If now IsNot Nothing AndAlso was(i) IsNot Nothing AndAlso p IsNot Nothing Then rows(i).HoleTag.Position = New Point2d(p.X + now.X - was(i).X, p.Y + now.Y - was(i).Y)
                Next
            End Set
        End Property
        Private _scale As Double = 1.0
        Friend ScaleFromBase As Boolean

        ' The rows that have a tag of the hole tables on this view and on the views that take their scale from it.
        Private Function TagRows() As List(Of HoleTableRow)
            If Sheet Is Nothing Then Return New List(Of HoleTableRow)
            Return Sheet.HoleTables.Cast(Of HoleTable)().Where(Function(t) ScaledBy(TryCast(t.ParentView, DrawingView))).SelectMany(Function(t) t.HoleTableRows.Cast(Of HoleTableRow)()).Where(Function(r) r.HoleTag IsNot Nothing).ToList()
        End Function

        Private Function ScaledBy(v As DrawingView) As Boolean
            Return v IsNot Nothing AndAlso (v Is Me OrElse (v.ScaleFromBase AndAlso ScaledBy(v.ParentView)))
        End Function

        ' Where a row's hole (a curve of its view, projected again alone, or a centre mark) stands on the sheet now.
        Private Function HoleCentre(r As HoleTableRow) As Point2d
            Dim c = TryCast(r.ReferencedHole, DrawingCurve)
            If c IsNot Nothing Then Call If(TryCast(c.Parent, DrawingView), Me).Curves(c.ModelGeometry) : Return c.CenterPoint?.Copy()
            Return TryCast(TryCast(r.ReferencedHole, Centermark)?.Position, Point2d)?.Copy()
        End Function

        ' A view made with no scale or with its parent's own (as its ScaleString writes it) keeps scale from base: it follows the
        ' parent's later scale. One given another scale keeps its own.
        Friend Shared Function AtParentScale(scale As Object, parentView As DrawingView) As Boolean
            Return scale Is Nothing OrElse Math.Abs(ScaleOf(scale) / parentView.Scale - 1) < 0.001
        End Function

        ' A scale given as a number or as the sheet writes it ("2:1", "1:5").
        Friend Shared Function ScaleOf(scale As Object) As Double
            Dim text = TryCast(scale, String)
            If text Is Nothing OrElse Not text.Contains(":") Then Return CDbl(scale)
            Dim parts = text.Split(":"c)
            Return Double.Parse(parts(0), Globalization.CultureInfo.InvariantCulture) / Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
        End Function

        ' The scale as the sheet writes it ("2:1", "1:5"); setting it sets the scale.
        Public Property ScaleString As String
            Get
                Return If(Scale >= 1, Scale.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & ":1",
                          "1:" & (1 / Scale).ToString("0.###", Globalization.CultureInfo.InvariantCulture))
            End Get
            Set(value As String)
                Scale = ScaleOf(value)
            End Set
        End Property
        Public Property ParentView As DrawingView
        Public Property ViewType As DrawingViewTypeEnum
        Public Property Suppressed As Boolean

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property ReferencedDocumentDescriptor As DocumentDescriptor
            Get
                Return New DocumentDescriptor(If(ReferencedDocument?.FullFileName, ""), ReferencedDocument, Sheet?.Owner)
            End Get
        End Property

        Public Property Width As Double
            Get
                Return ModelWidth * Scale
            End Get
            Set(value As Double)
                ModelWidth = value / Scale
            End Set
        End Property

        Public Property Height As Double
            Get
                Return ModelHeight * Scale
            End Get
            Set(value As Double)
                ModelHeight = value / Scale
            End Set
        End Property

        ' Left edge and top edge on the sheet, from the centre.
        Public Property Left As Double
            Get
                Return Position.X - Width / 2
            End Get
            Set(value As Double)
                Position = New Point2d(value + Width / 2, Position.Y)
            End Set
        End Property

        Public Property Top As Double
            Get
                Return Position.Y + Height / 2
            End Get
            Set(value As Double)
                Position = New Point2d(Position.X, value - Height / 2)
            End Set
        End Property

        Public Property Center As Point2d
            Get
                Return Position.Copy()
            End Get
            Set(value As Point2d)
                Position = value.Copy()
            End Set
        End Property

        Public Sub Delete()
            If Sheet Is Nothing Then Return
            Sheet.DrawingViews.RemoveItem(Me)
            If Sheet.Owner IsNot Nothing Then Sheet.Owner.Dirty = True
        End Sub
    End Class
    ' A view's label: its text (the view's name and scale at first), where it stands (centred under its view
    ' until placed; it goes where its view goes) and how it is aligned. Its box is the text it shows, a line
    ' per <Br/>, as high as the drawing's text (0.35 cm) a line and a character as wide as that, centred on
    ' its position across, hanging from it when aligned to its upper edge.
    Partial Public Class DrawingViewLabel
        Friend View As DrawingView
        Private _offset As Point2d
        Public Property FormattedText As String = "<DrawingViewName/> (<DrawingViewScale/>)"
        Public Property HorizontalJustification As HorizontalTextAlignmentEnum
        Public Property VerticalJustification As VerticalTextAlignmentEnum

        Public Property Position As Point2d
            Get
                If View Is Nothing Then Return _offset
                Dim at = View.Position
                If _offset Is Nothing Then Return New Point2d(at.X, at.Y - View.Height / 2 - 0.35)
                Return New Point2d(at.X + _offset.X, at.Y + _offset.Y)
            End Get
            Set(value As Point2d)
                _offset = If(value Is Nothing OrElse View Is Nothing, value, New Point2d(value.X - View.Position.X, value.Y - View.Position.Y))
            End Set
        End Property

        Public ReadOnly Property RangeBox As Box2d
            Get
                If View Is Nothing Then Return Nothing
                Dim shown = If(FormattedText, "").Replace("<DrawingViewName/>", View.Name).Replace("<DrawingViewScale/>", View.ScaleString)
                Dim lines = Text.RegularExpressions.Regex.Split(shown, "<Br\s*/>", Text.RegularExpressions.RegexOptions.IgnoreCase).Select(Function(l) TextBoxes.Shown(l)).ToList()
                ' Width here comes from the longest line's character count, each character 0.35 cm
                ' wide, whereas Inventor measures the text as drawn in its font.
                Dim p = Position, w = 0.35 * lines.Max(Function(l) l.Length), h = 0.35 * lines.Count
                Dim top = If(VerticalJustification = VerticalTextAlignmentEnum.kAlignTextUpper, p.Y, p.Y + h / 2)
                Return New Box2d() With {.MinPoint = New Point2d(p.X - w / 2, top - h), .MaxPoint = New Point2d(p.X + w / 2, top)}
            End Get
        End Property
    End Class

    ' Title block and sketched symbol definitions of a drawing, by name.
    Public Class TitleBlockDefinitions
        Inherits StubCollection
        Friend Owner As DrawingDocument

        Default Public Shadows ReadOnly Property Item(index As Object) As TitleBlockDefinition
            Get
                Return DirectCast(MyBase.Item(index), TitleBlockDefinition)
            End Get
        End Property

        ' A new definition of that name with an empty sketch, drawn in afterwards.
        Public Function Add(name As String) As TitleBlockDefinition
            Dim d As New TitleBlockDefinition() With {.Name = name, .Owner = Owner}
            AddItem(d)
            If Owner IsNot Nothing Then Owner.Dirty = True
            Return d
        End Function
    End Class

    Partial Public Class TitleBlockDefinition
        Friend Owner As DrawingDocument
        Public Property Name As String = ""

        ' The same definition in another drawing, replacing one of that name.
        Public Function CopyTo(targetDocument As DrawingDocument, Optional replaceExisting As Boolean = False) As TitleBlockDefinition
            Dim existing = targetDocument.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().FirstOrDefault(Function(d) d.Name = Name)
            If existing IsNot Nothing Then
                If Not replaceExisting Then Return existing
                targetDocument.TitleBlockDefinitions.RemoveItem(existing)
            End If
            ' The copy shares the source definition's Sketch object, so editing one also changes
            ' the other here; in Inventor the copy in the target drawing is a definition of its
            ' own.
            Dim copy As New TitleBlockDefinition() With {.Name = Name, .Owner = targetDocument, .Sketch = Sketch}
            targetDocument.TitleBlockDefinitions.AddItem(copy)
            targetDocument.Dirty = True
            Return copy
        End Function

        Public Sub Delete()
            If Owner Is Nothing Then Return
            Owner.TitleBlockDefinitions.RemoveItem(Me)
            Owner.Dirty = True
        End Sub
    End Class

    Public Class SketchedSymbolDefinitions
        Inherits StubCollection
        Friend Owner As DrawingDocument

        Default Public Shadows ReadOnly Property Item(index As Object) As SketchedSymbolDefinition
            Get
                Return DirectCast(MyBase.Item(index), SketchedSymbolDefinition)
            End Get
        End Property

        ' A new symbol of that name with an empty sketch, as a symbol library drawing is made.
        Public Function Add(name As String) As SketchedSymbolDefinition
            Dim d As New SketchedSymbolDefinition() With {.Name = name, .Owner = Owner, .Sketch = New DrawingSketch()}
            AddItem(d)
            If Owner IsNot Nothing Then Owner.Dirty = True
            Return d
        End Function

        ' The symbol of that name taken, with its sketch, from a symbol library drawing (the file given, or
        ' <library>.idw in the symbol library folder); a library or symbol that is not there fails.
        Public Function AddFromLibrary(library As Object, symbolName As String, Optional replaceExisting As Boolean = False) As SketchedSymbolDefinition
            Dim existing = Me.Cast(Of SketchedSymbolDefinition)().FirstOrDefault(Function(x) x.Name = symbolName)
            If existing IsNot Nothing AndAlso Not replaceExisting Then Return existing
            Dim name = If(CStr(library), "")
            Dim file = If(IO.File.Exists(name), name, IO.Path.Combine(If(Owner?.App?.FileOptions.SymbolLibraryPath, ""), name & ".idw"))
            If Not IO.File.Exists(file) Then Throw New ArgumentException("No symbol library " & name & ".")
            Dim source = DirectCast(Document.Create(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
            DocumentStore.Load(source, file)
            Dim found = source.SketchedSymbolDefinitions.Cast(Of SketchedSymbolDefinition)().FirstOrDefault(Function(x) x.Name = symbolName)
            If found Is Nothing Then Throw New ArgumentException("The symbol library " & name & " has no symbol " & symbolName & ".")
            If existing IsNot Nothing Then RemoveItem(existing)
            Dim d As New SketchedSymbolDefinition() With {.Name = symbolName, .Owner = Owner, .Sketch = found.Sketch}
            AddItem(d)
            If Owner IsNot Nothing Then Owner.Dirty = True
            Return d
        End Function
    End Class

    Partial Public Class SketchedSymbolDefinition
        Friend Owner As DrawingDocument
        Public Property Name As String = ""

        ' The symbol's sketch: its lines.
        Public Property Sketch As Object
            Get
                Return GetValue("Sketch")
            End Get
            Set(value As Object)
                SetValue("Sketch", value)
            End Set
        End Property

        Public Sub Delete()
            If Owner Is Nothing Then Return
            Owner.SketchedSymbolDefinitions.RemoveItem(Me)
            Owner.Dirty = True
        End Sub
    End Class

    Partial Public Class TitleBlock
        Friend Sheet As Sheet
        Public Property Definition As TitleBlockDefinition

        Public ReadOnly Property Name As String
            Get
                Return If(Definition?.Name, "")
            End Get
        End Property

        Public Sub Delete()
            If Sheet Is Nothing Then Return
            Sheet.TitleBlock = Nothing
            If Sheet.Owner IsNot Nothing Then Sheet.Owner.Dirty = True
        End Sub
    End Class

    Public Class SketchedSymbols
        Inherits StubCollection
        Private ReadOnly _sheet As Sheet

        Friend Sub New(sheet As Sheet)
            _sheet = sheet
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As SketchedSymbol
            Get
                Return DirectCast(MyBase.Item(index), SketchedSymbol)
            End Get
        End Property

        Public Function Add(definition As SketchedSymbolDefinition, position As Point2d, Optional rotation As Double = 0, Optional scale As Double = 1,
                            Optional promptStrings As Object = Nothing) As SketchedSymbol
            ' promptStrings is not kept here, so a symbol's prompted text stays unfilled, while
            ' Inventor fills the symbol's prompted entries from those strings.
            Dim s As New SketchedSymbol() With {.Definition = definition, .Position = position.Copy(), .Rotation = rotation, .Scale = scale, .Sheet = _sheet}
            AddItem(s)
            If _sheet?.Owner IsNot Nothing Then _sheet.Owner.Dirty = True
            Return s
        End Function
    End Class

    Partial Public Class SketchedSymbol
        Friend Sheet As Sheet
        Public Property Definition As SketchedSymbolDefinition

        Public Sub Delete()
            If Sheet Is Nothing Then Return
            Sheet.SketchedSymbols.RemoveItem(Me)
            If Sheet.Owner IsNot Nothing Then Sheet.Owner.Dirty = True
        End Sub
    End Class
End Namespace
