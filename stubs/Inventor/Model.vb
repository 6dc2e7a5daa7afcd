' Stand-in for Autodesk Inventor's API: component definitions of parts and assemblies (parameters,
' occurrences, constraints, work features, the BOM), written from the add-in's calls. No CAD kernel:
' features, sketches and bodies (Features.vb, Sketches.vb, Bodies.vb) do plain geometry only.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace Inventor

    Partial Public Class ComponentDefinition
        Public Sub New()
            Me.New(Nothing)
        End Sub

        Friend Sub New(owner As Document)
            Document = owner
            Parameters = New Parameters(owner)
            BOM = New BOM(Me)
            WorkPlanes = New WorkPlanes() With {.Owner = Me}
            WorkAxes = New WorkAxes()
            WorkPoints = New WorkPoints() With {.Owner = Me}
            Dim o = {0.0, 0.0, 0.0}, x = {1.0, 0.0, 0.0}, y = {0.0, 1.0, 0.0}, z = {0.0, 0.0, 1.0}
            WorkPlanes.AddItem(New WorkPlane({o, y, z, x}) With {.Name = "YZ Plane", .Visible = False})
            WorkPlanes.AddItem(New WorkPlane({o, z, x, y}) With {.Name = "XZ Plane", .Visible = False})
            WorkPlanes.AddItem(New WorkPlane({o, x, y, z}) With {.Name = "XY Plane", .Visible = False})
            For Each n In {"X Axis", "Y Axis", "Z Axis"}
                WorkAxes.AddItem(New WorkAxis() With {.Name = n, .Visible = False})
            Next
            WorkPoints.AddItem(New WorkPoint() With {.Name = "Center Point", .Visible = False, .AttributeSets = New AttributeSets()})
            ' Collections without behaviour of their own start empty; a test fills them.
            SetValue("Sketches", New PlanarSketches(Me))
            SetValue("UserCoordinateSystems", New StubCollection())
            SetValue("SurfaceBodies", New SurfaceBodies())
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property Parameters As Parameters
        Public ReadOnly Property BOM As BOM
        Public ReadOnly Property WorkPlanes As WorkPlanes
        Public ReadOnly Property WorkAxes As WorkAxes
        Public ReadOnly Property WorkPoints As WorkPoints

        Public Property BOMStructure As BOMStructureEnum
            Get
                Return _bomStructure
            End Get
            Set(value As BOMStructureEnum)
                _bomStructure = value
                If Document IsNot Nothing Then Document.Dirty = True
            End Set
        End Property
        Friend _bomStructure As BOMStructureEnum = BOMStructureEnum.kNormalBOMStructure
    End Class

    Partial Public Class PartComponentDefinition
        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Friend Sub New(owner As Document)
            MyBase.New(owner)
            SetValue("Features", New PartFeatures(Me))
            SetValue("WorkSurfaces", New StubCollection())
            SetValue("Sketches3D", New StubCollection())
            SetValue("ReferenceComponents", New ReferenceComponents())
        End Sub

        ' The part's iMate definitions: none, the stand-in makes no iMates.
        Public ReadOnly Property iMateDefinitions As New StubCollection()

        ' End of Part stands below the part's last feature (the stand-in has no way to move it): After is that feature
        ' (Nothing in a part with none), Before Nothing.
        Public Overridable Sub GetEndOfPartPosition(ByRef After As Object, ByRef Before As Object)
            After = DirectCast(GetValue("Features"), PartFeatures).Cast(Of Object)().LastOrDefault()
            Before = Nothing
        End Sub
    End Class

    ' The components a part is derived from: none, the stand-in makes no derived parts.
    Public Class ReferenceComponents
        Inherits StubObject
        Public ReadOnly Property DerivedPartComponents As New StubCollection()
    End Class

    ' A sheet metal part is bent by its flanges (Features.FlangeFeatures), a bend each. Its flat pattern
    ' (made by Unfold, kept in the file) is the part's body with each flange laid flat beside its edge.
    Partial Public Class SheetMetalComponentDefinition
        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Friend Sub New(owner As Document)
            MyBase.New(owner)
            SetValue("Features", New SheetMetalFeatures(Me))
        End Sub

        Friend ReadOnly Property Flanges As List(Of FlangeFeature)
            Get
                Return DirectCast(GetValue("Features"), SheetMetalFeatures).FlangeFeatures.Cast(Of FlangeFeature)().ToList()
            End Get
        End Property

        Public ReadOnly Property Bends As StubCollection
            Get
                Return New StubCollection(Flanges.Select(Function(f) f.MadeBend))
            End Get
        End Property

        Public ReadOnly Property FlatPattern As FlatPattern
            Get
                Return _flatPattern
            End Get
        End Property
        Friend _flatPattern As FlatPattern

        Public ReadOnly Property HasFlatPattern As Boolean
            Get
                Return _flatPattern IsNot Nothing
            End Get
        End Property

        ' Makes the flat pattern when there is none, and edits it.
        Public Sub Unfold()
            If _flatPattern Is Nothing Then
                _flatPattern = New FlatPattern(Me)
                Document.Dirty = True
            End If
            _flatPattern.Edit()
        End Sub
    End Class

    ' A bend line of the flat pattern: the way its flange rises from the sheet.
    Friend Class BendLine
        Inherits Edge
        Friend Rises As Double()
    End Class

    Public Class FlatPattern
        Inherits ComponentDefinition
        Private ReadOnly _part As SheetMetalComponentDefinition
        ' The side the top face looks to: at first that of the largest flat face.
        Friend Up As Double()
        Private _bodies As SurfaceBodies, _madeFrom As String, _bendLines As List(Of BendLine)

        Friend Sub New(part As SheetMetalComponentDefinition)
            MyBase.New(part.Document)
            _part = part
        End Sub

        Public Overrides Function SurfaceBodies(ParamArray args As Object()) As Object
            LayOut()
            If args IsNot Nothing AndAlso args.Length = 1 Then Return _bodies(args(0))
            Return _bodies
        End Function

        ' A bend is up when its flange rises towards the top face's side, else down.
        Friend Function KindOf(line As BendLine) As DrawingEdgeTypeEnum
            If Up Is Nothing AndAlso TopFace Is Nothing Then Return DrawingEdgeTypeEnum.kBendUpEdge
            Return If(Dot(line.Rises, Up) > 0, DrawingEdgeTypeEnum.kBendUpEdge, DrawingEdgeTypeEnum.kBendDownEdge)
        End Function

        Friend ReadOnly Property BendLines As List(Of BendLine)
            Get
                LayOut()
                Return _bendLines
            End Get
        End Property

        ' The part's bodies laid out, made again when a body or a flange has changed. Each flange's pieces
        ' are turned flat about its edge; its block becomes one block with its sheet's where they make one.
        ' A face keeps the feature that made it.
        Private Sub LayOut()
            Dim bodies = DirectCast(_part.SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().ToList(), flanges = _part.Flanges
            Dim key = String.Join(";", bodies.Select(Function(b) String.Join(",", b.Pieces.Select(Function(x) Runtime.CompilerServices.RuntimeHelpers.GetHashCode(x))))) & "|" & flanges.Count
            If _bodies IsNot Nothing AndAlso key = _madeFrom Then Return
            _bodies = New SurfaceBodies() : _bendLines = New List(Of BendLine) : _madeFrom = key
            For Each b In bodies
                Dim copyOf = b.Pieces.ToDictionary(Function(x) x, Function(x) x.Copy())
                Dim owners = b.Pieces.ToDictionary(Function(x) x, Function(x) x.Faces.Select(Function(f) f.CreatedByFeature).ToList())
                For Each fl In flanges.Where(Function(f) b.Pieces.Contains(f.Lay.Block))
                    Dim lay = fl.Lay
                    For Each x In b.Pieces.Where(AddressOf lay.Holds)
                        copyOf(x) = lay.LaidFlat(x)
                    Next
                    Dim flat = copyOf(lay.Block), sheet = copyOf(lay.Sheet)
                    Dim others = Enumerable.Range(0, 3).Where(Function(i) i <> lay.S)
                    If others.All(Function(i) Math.Abs(flat.Min(i) - sheet.Min(i)) < 0.000001 AndAlso Math.Abs(flat.Max(i) - sheet.Max(i)) < 0.000001) Then
                        sheet.Min = Enumerable.Range(0, 3).Select(Function(i) Math.Min(flat.Min(i), sheet.Min(i))).ToArray()
                        sheet.Max = Enumerable.Range(0, 3).Select(Function(i) Math.Max(flat.Max(i), sheet.Max(i))).ToArray()
                        copyOf.Remove(lay.Block)
                    End If
                    Dim ends = lay.BendLine()
                    Dim line As New BendLine() With {.Geometry = NewLine(ends(0), ends(1)), .Rises = {0.0, 0.0, 0.0}}
                    line.Rises(lay.F) = lay.SF
                    line.SetValue("GeometryType", CurveTypeEnum.kLineSegmentCurve) : line.SetValue("Faces", New Faces())
                    line.StartVertex = New Vertex() With {.Point = ToPoint(ends(0))} : line.StopVertex = New Vertex() With {.Point = ToPoint(ends(1))}
                    _bendLines.Add(line)
                Next
                Dim laid As New SurfaceBody() With {.Name = b.Name}
                laid.Rebuild(copyOf.Values.ToList())
                For Each kv In copyOf
                    For j = 0 To Math.Min(kv.Value.Faces.Count, owners(kv.Key).Count) - 1
                        kv.Value.Faces(j).CreatedByFeature = owners(kv.Key)(j)
                    Next
                Next
                _bodies.AddItem(laid)
            Next
        End Sub

        ' The laid-out sheet's range.
        Public Overrides Property RangeBox As Object
            Get
                Dim box As New Box() With {.IsEmpty = True}
                For Each b As SurfaceBody In DirectCast(SurfaceBodies(), IEnumerable)
                    Dim r = b.RangeBox
                    If Not r.IsEmpty Then box.Extend(r.MinPoint) : box.Extend(r.MaxPoint)
                Next
                Return box
            End Get
            Set(value As Object)
                Throw New InvalidOperationException("A flat pattern's range is read-only.")
            End Set
        End Property

        ' The largest flat face on the up side.
        Public ReadOnly Property TopFace As Face
            Get
                Dim body = DirectCast(SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().FirstOrDefault()
                If body Is Nothing Then Return Nothing
                Dim flat = DirectCast(body.Faces, IEnumerable).OfType(Of Face)().Where(Function(f) TypeOf f.Geometry Is Plane).OrderByDescending(AddressOf Spread).ToList()
                If flat.Count = 0 Then Return Nothing
                If Up Is Nothing Then Up = Xyz(DirectCast(flat(0).Geometry, Plane).Normal)
                Return flat.FirstOrDefault(Function(f) Dot(Xyz(DirectCast(f.Geometry, Plane).Normal), Up) > 0.999)
            End Get
        End Property

        ' A face's size: the product of its range box's two largest sides.
        Private Shared Function Spread(f As Face) As Double
            Dim r = DirectCast(f.Evaluator, SurfaceEvaluator).RangeBox
            Dim sides = {r.MaxPoint.X - r.MinPoint.X, r.MaxPoint.Y - r.MinPoint.Y, r.MaxPoint.Z - r.MinPoint.Z}.OrderByDescending(Function(d) d).ToArray()
            Return sides(0) * sides(1)
        End Function

        ' The other side's face becomes the top.
        Public Sub FlipBaseFace()
            If TopFace Is Nothing Then Return
            Up = {-Up(0), -Up(1), -Up(2)}
            Document.Dirty = True
        End Sub

        Public Sub Edit()
            If Document.App IsNot Nothing Then Document.App.ActiveEditObject = Me
        End Sub

        Public Sub ExitEdit()
            If Document.App IsNot Nothing Then Document.App.ActiveEditObject = Document
        End Sub
    End Class

    Partial Public Class AssemblyComponentDefinition
        Public Sub New()
            Me.New(Nothing)
        End Sub

        Friend Sub New(owner As Document)
            MyBase.New(owner)
            Occurrences = New ComponentOccurrences(Me)
            Constraints = New AssemblyConstraints()
        End Sub

        Public ReadOnly Property Occurrences As ComponentOccurrences
        Public ReadOnly Property Constraints As AssemblyConstraints
    End Class

    Public Class AssemblyConstraints
        Inherits StubCollection
        Friend Sub Add(c As AssemblyConstraint)
            Items.Add(c)
        End Sub

        ''' <summary>
        ''' The constraint is only recorded in this stub: no occurrence is moved to satisfy it,
        ''' unlike Inventor, which repositions the components. The bias points are ignored.
        ''' </summary>
        Public Function AddInsertConstraint(entityOne As Object, entityTwo As Object, axesOpposed As Boolean, distance As Object,
                                            Optional biasPointOne As Object = Nothing, Optional biasPointTwo As Object = Nothing) As InsertConstraint
            Dim c As New InsertConstraint() With {.Name = "Insert:" & (Count + 1).ToString()}
            c.SetValue("EntityOne", entityOne)
            c.SetValue("EntityTwo", entityTwo)
            c.SetValue("AxesOpposed", axesOpposed)
            c.SetValue("Distance", HoleFeatures.LengthParameter(distance))
            c.SetValue("Delete", New Func(Of Object(), Object)(Function(a) RemoveConstraint(c)))
            Items.Add(c)
            Return c
        End Function

        Private Function RemoveConstraint(c As AssemblyConstraint) As Object
            Items.Remove(c)
            Return Nothing
        End Function
    End Class

    Partial Public Class AssemblyConstraint
        Public Property Name As String = ""
        Public Property Suppressed As Boolean
    End Class

    Public Class WorkPlanes
        Inherits StubCollection
        Friend Owner As ComponentDefinition

        Public Function AddFixed(origin As Object, xAxis As Object, yAxis As Object, Optional construction As Boolean = False) As WorkPlane
            Dim x = Unit(Xyz(xAxis)), y = Unit(Xyz(yAxis))
            PartFeatures.Changed(Owner)
            Return DirectCast(AddItem(New WorkPlane({Xyz(origin), x, y, Unit(Cross(x, y))}) With {.Name = "Work Plane" & (Count + 1).ToString()}), WorkPlane)
        End Function
    End Class

    Public Class WorkAxes
        Inherits StubCollection
    End Class

    ' A work plane: its origin, X and Y axes and normal in model space; up to date once made.
    Partial Public Class WorkPlane
        Friend ReadOnly Frame As Double()()

        Public Sub New()
            Me.New({New Double() {0, 0, 0}, New Double() {1, 0, 0}, New Double() {0, 1, 0}, New Double() {0, 0, 1}})
        End Sub

        Friend Sub New(frame As Double()())
            Me.Frame = frame
            HealthStatus = HealthStatusEnum.kHealthy
            SetValue("Plane", NewPlane(frame(0), frame(3)))
        End Sub

        Public Property Name As String = ""
        Public Property Visible As Boolean = True
    End Class

    Public Class WorkAxis
        Inherits StubObject
        Public Property Name As String = ""
        Public Property Visible As Boolean = True
    End Class

    Partial Public Class WorkPoint
        Public Property Name As String = ""
        Public Property Visible As Boolean = True
        Public Property Point As Point
        Friend Points As WorkPoints

        ' Gone from its part's work points (and so from the saved part); it changes its part.
        Public Sub Delete(Optional retainDependents As Boolean = False)
            If Points Is Nothing Then Return
            Points.RemoveItem(Me)
            PartFeatures.Changed(Points.Owner)
            Points = Nothing
        End Sub
    End Class

    Partial Public Class WorkPoints
        Friend Owner As ComponentDefinition

        ' A work point fixed at the point given, with no attribute sets yet, named by the first number
        ' no point of the part has; it changes its part.
        Public Function AddFixed(point As Object, Optional construction As Boolean = False) As WorkPoint
            Dim p = DirectCast(point, Point), n = Count + 1
            While Items.OfType(Of WorkPoint)().Any(Function(w) w.Name = "Work Point" & n.ToString())
                n += 1
            End While
            PartFeatures.Changed(Owner)
            Return DirectCast(AddItem(New WorkPoint() With {.Name = "Work Point" & n.ToString(), .Point = New Point(p.X, p.Y, p.Z), .AttributeSets = New AttributeSets()}), WorkPoint)
        End Function

        Public Overrides Function AddItem(value As Object) As Object
            Dim w = TryCast(value, WorkPoint)
            If w IsNot Nothing Then w.Points = Me
            Return MyBase.AddItem(value)
        End Function
    End Class

    ' Every parameter of a part or assembly, by name; user parameters are also in UserParameters.
    Public Class Parameters
        Inherits StubCollection
        Private ReadOnly _owner As Document

        Friend Sub New(owner As Document)
            _owner = owner
            UserParameters = New UserParameters(Me)
        End Sub

        Public ReadOnly Property UserParameters As UserParameters

        Default Public Shadows ReadOnly Property Item(index As Object) As Parameter
            Get
                Return DirectCast(MyBase.Item(index), Parameter)
            End Get
        End Property

        Friend Function AddParameter(name As String, units As String, isUser As Boolean) As Parameter
            If Items.Cast(Of Parameter)().Any(Function(x) x.Name = name) Then Throw New ArgumentException("The parameter " & name & " exists already.")
            Dim p As New Parameter(_owner) With {.Name = name, .Units = units, .IsUserParameter = isUser}
            Items.Add(p)
            If isUser Then UserParameters.AddItem(p)
            If _owner IsNot Nothing Then _owner.Dirty = True
            Return p
        End Function

        Friend Sub RemoveParameter(p As Parameter)
            Items.Remove(p)
            UserParameters.RemoveItem(p)
        End Sub
    End Class

    Partial Public Class UserParameters
        Private ReadOnly _all As Parameters

        Friend Sub New(all As Parameters)
            _all = all
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As Parameter
            Get
                Return DirectCast(MyBase.Item(index), Parameter)
            End Get
        End Property

        Public Function AddByExpression(name As String, expression As String, units As Object) As Parameter
            Dim p = _all.AddParameter(name, CStr(units), True)
            p.Expression = expression
            Return p
        End Function

        ' A number is in the database units: centimetres for lengths, radians for angles.
        Public Function AddByValue(name As String, value As Object, units As Object) As Parameter
            Dim p = _all.AddParameter(name, CStr(units), True)
            p.Value = value
            Return p
        End Function
    End Class

    ' Value is in database units (cm, rad); Expression is what a user reads, in the parameter's units.
    ' A quoted expression is text, True/False a yes/no, a number with a unit is converted; any other
    ' expression is kept and leaves the value as it was.
    Partial Public Class Parameter
        Private ReadOnly _owner As Document
        Private _value As Object = 0.0
        Private _expression As String = "0"

        Public Sub New()
        End Sub

        Friend Sub New(owner As Document)
            _owner = owner
        End Sub

        Public Property Name As String = ""
        Public Property Units As String = ""
        Public Property IsUserParameter As Boolean

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(v As Object)
                _value = v
                _expression = ExpressionOf(v)
                If _owner IsNot Nothing Then _owner.Dirty = True
            End Set
        End Property

        Public ReadOnly Property ModelValue As Object
            Get
                Return _value
            End Get
        End Property

        Public Property Expression As String
            Get
                Return _expression
            End Get
            Set(v As String)
                _expression = v
                Dim parsed As Object = Nothing
                If TryParse(v, parsed) Then _value = parsed
                If _owner IsNot Nothing Then _owner.Dirty = True
            End Set
        End Property

        Friend Sub Restore(value As Object, expression As String)
            _value = value : _expression = expression
        End Sub

        Public Sub Delete()
            If _owner Is Nothing Then Return
            Dim def = TryCast(CallByName(_owner, "ComponentDefinition", CallType.Get), ComponentDefinition)
            If def IsNot Nothing Then def.Parameters.RemoveParameter(Me)
            _owner.Dirty = True
        End Sub

        Private Shared ReadOnly UnitFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
            {"mm", 0.1}, {"cm", 1.0}, {"m", 100.0}, {"in", 2.54}, {"ft", 30.48},
            {"deg", Math.PI / 180.0}, {"rad", 1.0}, {"ul", 1.0}, {"", 1.0}}

        Private Function UnitFactor(unit As String) As Double
            Dim f As Double
            If UnitFactors.TryGetValue(If(unit, ""), f) Then Return f
            Return 1.0
        End Function

        ''' <summary>
        ''' Only a quoted text, True/False, or a single number with at most one known unit is read
        ''' in this stub, while Inventor also evaluates arithmetic and the names of other parameters
        ''' in an expression.
        ''' </summary>
        Private Function TryParse(expr As String, ByRef result As Object) As Boolean
            Dim t = If(expr, "").Trim()
            If t.Length >= 2 AndAlso t.StartsWith("""") AndAlso t.EndsWith("""") Then
                result = t.Substring(1, t.Length - 2).Replace("""""", """")
                Return True
            End If
            Dim b As Boolean
            If Boolean.TryParse(t, b) Then result = b : Return True
            Dim parts = t.Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            Dim n As Double
            If parts.Length = 0 OrElse Not Double.TryParse(parts(0).Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, n) Then Return False
            Dim unit = If(parts.Length > 1, parts(1).Trim(), Units)
            If Not UnitFactors.ContainsKey(unit) Then Return False
            result = n * UnitFactor(unit)
            Return True
        End Function

        Private Function ExpressionOf(v As Object) As String
            If TypeOf v Is String Then Return """" & CStr(v).Replace("""", """""") & """"
            If TypeOf v Is Boolean Then Return If(CBool(v), "True", "False")
            If v Is Nothing Then Return ""
            Dim shown = CDbl(v) / UnitFactor(Units)
            Return (shown.ToString("0.######", CultureInfo.InvariantCulture) & " " & Units).Trim()
        End Function
    End Class

    ' The components placed in an assembly. Each refers to a document by its file.
    Partial Public Class ComponentOccurrences
        Private ReadOnly _owner As AssemblyComponentDefinition

        Friend ReadOnly Property Owner As AssemblyComponentDefinition
            Get
                Return _owner
            End Get
        End Property

        ' The assembly's definition.
        Public ReadOnly Property Parent As Object
            Get
                Return _owner
            End Get
        End Property

        Friend Sub New(owner As AssemblyComponentDefinition)
            _owner = owner
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As ComponentOccurrence
            Get
                Return DirectCast(MyBase.Item(index), ComponentOccurrence)
            End Get
        End Property

        Public Function ItemByName(name As String) As ComponentOccurrence
            Dim o = Items.Cast(Of ComponentOccurrence)().FirstOrDefault(Function(c) c.Name = name)
            If o Is Nothing Then Throw New ArgumentException("No occurrence " & name)
            Return o
        End Function

        ' Places the file (opened invisibly if it is not open) with the given transformation.
        Public Function Add(fullDocumentName As String, position As Matrix) As ComponentOccurrence
            Dim app = _owner.Document.App
            Dim doc = If(app IsNot Nothing, app.Documents.Reference(fullDocumentName), Nothing)
            If doc Is Nothing Then Throw New FileNotFoundException("File not found: " & fullDocumentName, fullDocumentName)
            Return Place(doc, fullDocumentName, position)
        End Function

        Public Function AddByComponentDefinition(definition As ComponentDefinition, position As Matrix) As ComponentOccurrence
            Return Place(definition.Document, definition.Document.FullFileName, position)
        End Function

        Friend Function Place(doc As Document, fileName As String, position As Matrix) As ComponentOccurrence
            Dim stem = Path.GetFileNameWithoutExtension(If(String.IsNullOrEmpty(fileName), doc.DisplayName, fileName))
            Dim n = 1
            While Items.Cast(Of ComponentOccurrence)().Any(Function(c) c.Name = stem & ":" & n)
                n += 1
            End While
            Dim occ As New ComponentOccurrence(Me) With {.Name = stem & ":" & n, .FileName = fileName, .ReferencedDocument = doc,
                .Transformation = If(position, New Matrix())}
            Items.Add(occ)
            _owner.Document.Dirty = True
            Return occ
        End Function

        Friend Sub Remove(occ As ComponentOccurrence)
            Items.Remove(occ)
            _owner.Document.Dirty = True
        End Sub

        ' Part occurrences at every depth, through subassemblies. One inside a subassembly is seen
        ' from this assembly: a copy placed by both transformations, its ParentOccurrence the
        ' subassembly's occurrence.
        Public ReadOnly Property AllLeafOccurrences As ComponentOccurrencesEnumerator
            Get
                Return New ComponentOccurrencesEnumerator(Leaves(Nothing))
            End Get
        End Property

        ' The part occurrences at every depth, seen through the given occurrence of this assembly
        ' in another one (Nothing: seen from this assembly).
        Friend Function Leaves(from As ComponentOccurrence) As List(Of Object)
            Dim found As New List(Of Object)
            Dim walk As Action(Of ComponentOccurrences, ComponentOccurrence) = Nothing
            walk = Sub(occs, parent)
                       For Each o As ComponentOccurrence In occs
                           Dim seen = If(parent Is Nothing, o, o.SeenFrom(parent))
                           Dim asm = TryCast(o.ReferencedDocument, AssemblyDocument)
                           If asm Is Nothing Then found.Add(seen) Else walk(asm.ComponentDefinition.Occurrences, seen)
                       Next
                   End Sub
            walk(Me, from)
            Return found
        End Function

        ' Occurrences at every depth whose document is the given definition's (or the given file's).
        Public ReadOnly Property AllReferencedOccurrences(target As Object) As ComponentOccurrencesEnumerator
            Get
                Dim file = If(TypeOf target Is ComponentDefinition, DirectCast(target, ComponentDefinition).Document.FullFileName,
                              CStr(CallByName(target, If(TypeOf target Is DocumentDescriptor, "FullDocumentName", "FullFileName"), CallType.Get)))
                Dim found As New List(Of Object)
                Dim walk As Action(Of ComponentOccurrences) = Nothing
                walk = Sub(occs)
                           For Each o As ComponentOccurrence In occs
                               If o.ReferencedDocument IsNot Nothing AndAlso String.Equals(o.ReferencedDocument.FullFileName, file, StringComparison.OrdinalIgnoreCase) Then found.Add(o)
                               Dim asm = TryCast(o.ReferencedDocument, AssemblyDocument)
                               If asm IsNot Nothing Then walk(asm.ComponentDefinition.Occurrences)
                           Next
                       End Sub
                walk(Me)
                Return New ComponentOccurrencesEnumerator(found)
            End Get
        End Property
    End Class

    Partial Public Class ComponentOccurrencesEnumerator
        Public Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As ComponentOccurrence
            Get
                Return DirectCast(MyBase.Item(index), ComponentOccurrence)
            End Get
        End Property
    End Class

    Partial Public Class ComponentOccurrence
        Private ReadOnly _parent As ComponentOccurrences

        Public Sub New()
        End Sub

        Friend Sub New(parent As ComponentOccurrences)
            _parent = parent
        End Sub

        Public Property Name As String = ""
        Public Property Suppressed As Boolean
        Public Property Visible As Boolean = True
        Public Property Grounded As Boolean

        ' The occurrences this one is among.
        Public ReadOnly Property Parent As Object
            Get
                Return _parent
            End Get
        End Property

        ' The occurrences from the top assembly's down to this one, through its ParentOccurrence.
        Public ReadOnly Property OccurrencePath As ComponentOccurrencesEnumerator
            Get
                Dim path As New List(Of Object)
                Dim o = Me
                While o IsNot Nothing
                    path.Insert(0, o)
                    o = TryCast(o.ParentOccurrence, ComponentOccurrence)
                End While
                Return New ComponentOccurrencesEnumerator(path)
            End Get
        End Property

        Public Property Transformation As Matrix = New Matrix()
        Friend FileName As String = ""
        Friend ReferencedDocument As Document

        Public ReadOnly Property Definition As Object
            Get
                If ReferencedDocument Is Nothing Then Return Nothing
                Return CallByName(ReferencedDocument, "ComponentDefinition", CallType.Get)
            End Get
        End Property

        Public ReadOnly Property ReferencedDocumentDescriptor As DocumentDescriptor
            Get
                Return New DocumentDescriptor(If(ReferencedDocument?.FullFileName, FileName), ReferencedDocument, _parent?.Owner.Document)
            End Get
        End Property

        ' The BOM structure of the component's document.
        Public Property BOMStructure As BOMStructureEnum
            Get
                Dim def = TryCast(Definition, ComponentDefinition)
                Return If(def Is Nothing, BOMStructureEnum.kNormalBOMStructure, def.BOMStructure)
            End Get
            Set(value As BOMStructureEnum)
                Dim def = TryCast(Definition, ComponentDefinition)
                If def IsNot Nothing Then def.BOMStructure = value
            End Set
        End Property

        ' Another file in this place; True replaces every occurrence of the same file.
        Public Sub Replace(fileName As String, replaceAll As Boolean)
            Dim app = ReferencedDocument?.App
            Dim doc = If(app IsNot Nothing, app.Documents.Reference(fileName), Nothing)
            If doc Is Nothing Then Throw New FileNotFoundException("File not found: " & fileName, fileName)
            Dim targets = If(replaceAll AndAlso _parent IsNot Nothing,
                             _parent.Cast(Of ComponentOccurrence)().Where(Function(o) o.ReferencedDocument Is ReferencedDocument).ToList(),
                             New List(Of ComponentOccurrence) From {Me})
            For Each o In targets
                o.ReferencedDocument = doc
                o.FileName = doc.FullFileName
            Next
        End Sub

        Public Sub Delete()
            If _parent IsNot Nothing Then _parent.Remove(Me)
        End Sub

        ' Editing in place: the component's document is the application's edit document until
        ' ExitEdit gives it back to the assembly the occurrence is in.
        Public Sub Edit()
            If ReferencedDocument?.App IsNot Nothing Then ReferencedDocument.App.ActiveEditDocument = ReferencedDocument
        End Sub

        ''' <summary>
        ''' The exitTo argument is ignored in this stub: editing always goes back to the assembly
        ''' holding the occurrence, while in Inventor kExitToTop goes back to the top assembly.
        ''' </summary>
        Public Sub ExitEdit(Optional exitTo As ExitTypeEnum = ExitTypeEnum.kExitToParent)
            If ReferencedDocument?.App IsNot Nothing Then ReferencedDocument.App.ActiveEditDocument = _parent?.Owner.Document
        End Sub

        ' The range of its bodies (a subassembly's: of its occurrences), placed by its transformation.
        Public ReadOnly Property RangeBox As Box
            Get
                Dim box As New Box() With {.IsEmpty = True}
                Dim asm = TryCast(ReferencedDocument, AssemblyDocument), part = TryCast(Definition, PartComponentDefinition)
                Dim ranges = If(asm IsNot Nothing, asm.ComponentDefinition.Occurrences.Cast(Of ComponentOccurrence)().Select(Function(o) o.RangeBox),
                                If(part Is Nothing, Enumerable.Empty(Of Box)(), DirectCast(part.SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().Select(Function(b) DirectCast(b.RangeBox, Box))))
                For Each r In ranges.Where(Function(x) Not x.IsEmpty)
                    For Each x In {r.MinPoint.X, r.MaxPoint.X}
                        For Each y In {r.MinPoint.Y, r.MaxPoint.Y}
                            For Each z In {r.MinPoint.Z, r.MaxPoint.Z}
                                Dim c As New Point(x, y, z)
                                c.TransformBy(Transformation)
                                box.Extend(c)
                            Next
                        Next
                    Next
                Next
                Return box
            End Get
        End Property

        Friend Function SeenFrom(parentOccurrence As ComponentOccurrence) As ComponentOccurrence
            Dim m = Transformation.Copy()
            m.TransformBy(parentOccurrence.Transformation)
            Dim proxy As New ComponentOccurrence(_parent) With {.Name = Name, .FileName = FileName, .ReferencedDocument = ReferencedDocument,
                .Transformation = m, .Suppressed = Suppressed, .Visible = Visible, .Grounded = Grounded}
            proxy.SetValue("ParentOccurrence", parentOccurrence)
            Return proxy
        End Function
    End Class

    Partial Public Class DocumentDescriptor
        Public Sub New()
        End Sub

        Friend Sub New(fullDocumentName As String, doc As Document, owner As Document)
            Me.FullDocumentName = fullDocumentName
            ReferencedDocument = doc
            _owner = owner
        End Sub
        Private ReadOnly _owner As Document

        ' The file as the referring document holds it.
        Public ReadOnly Property ReferencedFileDescriptor As FileDescriptor
            Get
                Return New FileDescriptor(_owner, FullDocumentName)
            End Get
        End Property

        Public Property FullDocumentName As String = ""
        Public Property ReferencedDocument As Object

        Public ReadOnly Property DisplayName As String
            Get
                Return Path.GetFileName(FullDocumentName)
            End Get
        End Property
        Public ReadOnly Property ReferenceMissing As Boolean
            Get
                Return ReferencedDocument Is Nothing
            End Get
        End Property
    End Class

    ' Rows are worked out from the occurrences each time they are read. Reference components are
    ' left out; a phantom's components count in its place. The columns an export writes come from
    ' the customization file (<BOMCustomization><Columns><Column Index Property>Header</Column>).
    Partial Public Class BOM
        Private ReadOnly _def As ComponentDefinition
        Friend Columns As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("Item", "Item"), New KeyValuePair(Of String, String)("Part Number", "Part Number"),
            New KeyValuePair(Of String, String)("Description", "Description"), New KeyValuePair(Of String, String)("QTY", "QTY")}

        Friend Sub New(def As ComponentDefinition)
            _def = def
        End Sub

        Public Property StructuredViewEnabled As Boolean
        Public Property PartsOnlyViewEnabled As Boolean

        ' The views switched on; the model data view is always there.
        Public ReadOnly Property BOMViews As StubCollection
            Get
                Dim views As New List(Of Object) From {New BOMView(_def, BOMViewTypeEnum.kModelDataBOMViewType)}
                If StructuredViewEnabled Then views.Add(New BOMView(_def, BOMViewTypeEnum.kStructuredBOMViewType))
                If PartsOnlyViewEnabled Then views.Add(New BOMView(_def, BOMViewTypeEnum.kPartsOnlyBOMViewType))
                Return New StubCollection(views)
            End Get
        End Property

        Public Sub ExportBOMCustomization(fileName As String)
            Dim elements = Columns.Select(Function(c, i) New XElement("Column", New XAttribute("Index", i + 1), New XAttribute("Property", c.Key), c.Value))
            Call New XDocument(New XElement("BOMCustomization", New XElement("Columns", elements))).Save(fileName)
        End Sub

        Public Sub ImportBOMCustomization(fileName As String)
            Dim read = XDocument.Load(fileName).Descendants("Column").OrderBy(Function(c) CInt(c.Attribute("Index"))) _
                .Select(Function(c) New KeyValuePair(Of String, String)(CStr(c.Attribute("Property")), c.Value)).ToList()
            If read.Count > 0 Then Columns = read
        End Sub
    End Class

    Partial Public Class BOMView
        Private ReadOnly _def As ComponentDefinition

        Public Sub New()
        End Sub

        Friend Sub New(def As ComponentDefinition, type As BOMViewTypeEnum)
            _def = def
            ViewType = type
        End Sub

        Public Property ViewType As BOMViewTypeEnum

        Public ReadOnly Property BOMRows As StubCollection
            Get
                Dim rows As New List(Of BOMRow)
                Dim asm = TryCast(_def, AssemblyComponentDefinition)
                If asm IsNot Nothing Then Collect(asm.Occurrences, 1, rows)
                For i = 0 To rows.Count - 1
                    rows(i).ItemNumber = CStr(i + 1)
                Next
                Return New StubCollection(rows)
            End Get
        End Property

        Private Sub Collect(occs As ComponentOccurrences, multiplier As Integer, rows As List(Of BOMRow))
            For Each o As ComponentOccurrence In occs
                Dim def = TryCast(o.Definition, ComponentDefinition)
                If def Is Nothing OrElse o.Suppressed Then Continue For
                Dim s = def.BOMStructure
                If s = BOMStructureEnum.kReferenceBOMStructure Then Continue For
                Dim subAsm = TryCast(def, AssemblyComponentDefinition)
                If subAsm IsNot Nothing AndAlso (s = BOMStructureEnum.kPhantomBOMStructure OrElse ViewType = BOMViewTypeEnum.kPartsOnlyBOMViewType) Then
                    Collect(subAsm.Occurrences, multiplier, rows)
                    Continue For
                End If
                Dim row = rows.FirstOrDefault(Function(r) r.ComponentDefinitions(1) Is def)
                If row Is Nothing Then
                    row = New BOMRow(def)
                    rows.Add(row)
                End If
                row.ItemQuantity += 1
                row.TotalQuantity += multiplier
            Next
        End Sub

        ' A tab-separated text: the column headers, then a line per row. Item and QTY (the total) come
        ' from the row; any other column is the iProperty of that name, "Unit QTY" being "szt" when
        ' the document has none.
        Public Sub Export(fileName As String, format As Object, Optional options As Object = Nothing)
            ' The format and options arguments are ignored in this stub, which always writes
            ' tab-separated text, while Inventor writes the file type that the format names.
            Dim bom = _def.BOM
            Dim lines As New List(Of String) From {String.Join(vbTab, bom.Columns.Select(Function(c) c.Value))}
            For Each r As BOMRow In BOMRows
                Dim d = DirectCast(r.ComponentDefinitions(1), ComponentDefinition).Document
                lines.Add(String.Join(vbTab, bom.Columns.Select(Function(c) CellText(r, d, c.Key))))
            Next
            File.WriteAllLines(fileName, lines)
        End Sub

        Friend Shared Function CellText(r As BOMRow, d As Document, propertyName As String) As String
            Select Case propertyName
                Case "Item" : Return r.ItemNumber
                Case "QTY" : Return CStr(r.TotalQuantity)
            End Select
            For Each ps As PropertySet In d.PropertySets
                For Each p As [Property] In ps
                    If String.Equals(p.Name, propertyName, StringComparison.OrdinalIgnoreCase) Then Return If(p.Value Is Nothing, "", CStr(p.Value))
                Next
            Next
            Return If(propertyName = "Unit QTY", "szt", "")
        End Function
    End Class

    Partial Public Class BOMRow
        Public Sub New()
        End Sub

        Friend Sub New(def As ComponentDefinition)
            ComponentDefinitions = New StubCollection(New Object() {def})
        End Sub

        Public Property ItemNumber As String = ""
        Public Property ItemQuantity As Integer
        Public Property TotalQuantity As Integer
        Public ReadOnly Property ComponentDefinitions As StubCollection = New StubCollection()

        Public Property BOMStructure As BOMStructureEnum
            Get
                Return DirectCast(ComponentDefinitions(1), ComponentDefinition).BOMStructure
            End Get
            Set(value As BOMStructureEnum)
                DirectCast(ComponentDefinitions(1), ComponentDefinition).BOMStructure = value
            End Set
        End Property
    End Class
    ' Lengths are kept in centimetres (database units); the document shows millimetres.
    Partial Public Class UnitsOfMeasure
        Private Shared Function CmPer(units As UnitsTypeEnum) As Double
            Select Case units
                ' Default display lengths are millimetres in this stub whatever the document's
                ' settings, while in Inventor they follow the document's length unit setting.
                Case UnitsTypeEnum.kMillimeterLengthUnits, UnitsTypeEnum.kDefaultDisplayLengthUnits : Return 0.1
                Case Else : Return 1.0
            End Select
        End Function

        Public Function ConvertUnits(value As Double, fromUnits As UnitsTypeEnum, toUnits As UnitsTypeEnum) As Double
            Return value * CmPer(fromUnits) / CmPer(toUnits)
        End Function

        ' A number, with or without its unit (mm, cm, m, in), in the given units' scale afterwards
        ' converted to database units.
        Public Function GetValueFromExpression(expression As String, unitsSpecifier As UnitsTypeEnum) As Double
            ' Only a lone number with one optional unit at its end is read in this stub; anything
            ' else fails in Double.Parse. Inventor also evaluates arithmetic and parameter names
            ' in the expression.
            Dim t = If(expression, "").Trim().Replace(","c, "."c)
            Dim factor = CmPer(unitsSpecifier)
            For Each u In {Tuple.Create("mm", 0.1), Tuple.Create("cm", 1.0), Tuple.Create("in", 2.54), Tuple.Create("m", 100.0)}
                If t.EndsWith(u.Item1, StringComparison.OrdinalIgnoreCase) Then
                    t = t.Substring(0, t.Length - u.Item1.Length).Trim()
                    factor = u.Item2
                    Exit For
                End If
            Next
            Return Double.Parse(t, NumberStyles.Float, CultureInfo.InvariantCulture) * factor
        End Function

        Public Function GetStringFromValue(value As Double, unitsSpecifier As UnitsTypeEnum) As String
            If unitsSpecifier = UnitsTypeEnum.kDatabaseLengthUnits Then Return value.ToString("0.###", CultureInfo.InvariantCulture) & " cm"
            Return (value / CmPer(unitsSpecifier)).ToString("0.###", CultureInfo.InvariantCulture) & " mm"
        End Function
    End Class

    ' An assembly's browser: the model pane (the active one), its top node with the folders made
    ' under it, and a node per occurrence; a node is in one folder at most. The folders and the
    ' occurrences in them are kept in the assembly's file (see DocumentStore).
    Partial Public Class AssemblyDocument
        Public Overrides Property BrowserPanes As Object
            Get
                If Not HasValue("BrowserPanes") Then
                    Dim panes As New BrowserPanes()
                    panes.ActivePane = DirectCast(panes.AddItem(New BrowserPane() With {.Assembly = Me}), BrowserPane)
                    SetValue("BrowserPanes", panes)
                End If
                Return GetValue("BrowserPanes")
            End Get
            Set(value As Object)
                SetValue("BrowserPanes", value)
            End Set
        End Property
    End Class

    Partial Public Class BrowserPane
        Friend Assembly As AssemblyDocument
        Private ReadOnly _nodes As New Dictionary(Of ComponentOccurrence, BrowserNode)

        Public Property Name As String = "Model"
        Public ReadOnly Property TopNode As New BrowserNode()

        ' A new folder under the top node with the given nodes in it.
        Public Function AddBrowserFolder(name As String, Optional nodes As Object = Nothing) As BrowserFolder
            Dim folder = DirectCast(TopNode.BrowserFolders.AddItem(New BrowserFolder() With {.Name = name, .Pane = Me}), BrowserFolder)
            For Each n In If(TryCast(nodes, IEnumerable), New Object() {})
                folder.Add(n)
            Next
            Assembly.Dirty = True
            Return folder
        End Function

        ' An occurrence's node; anything else has none here.
        Public Function GetBrowserNodeFromObject(obj As Object) As BrowserNode
            Dim occ = TryCast(obj, ComponentOccurrence)
            If occ Is Nothing OrElse Not Assembly.ComponentDefinition.Occurrences.Cast(Of Object)().Contains(occ) Then Throw New ArgumentException("No browser node for this object")
            If Not _nodes.ContainsKey(occ) Then _nodes(occ) = New BrowserNode() With {.NativeObject = occ}
            Return _nodes(occ)
        End Function
    End Class

    Partial Public Class BrowserNode
        Public Property NativeObject As Object
        Public ReadOnly Property BrowserFolders As New StubCollection()

        Public Sub MoveToFolder(folder As BrowserFolder)
            folder.Add(Me)
        End Sub
    End Class

    Partial Public Class BrowserFolder
        Friend Pane As BrowserPane
        Public Property Name As String = ""
        Public ReadOnly Property BrowserNodes As New StubCollection()

        ' The node leaves the folder it was in.
        Public Sub Add(node As BrowserNode, Optional targetNode As Object = Nothing, Optional before As Boolean = True)
            For Each f As BrowserFolder In Pane.TopNode.BrowserFolders
                f.BrowserNodes.RemoveItem(node)
            Next
            BrowserNodes.AddItem(node)
            Pane.Assembly.Dirty = True
        End Sub

        Public Sub AddBrowserNode(node As BrowserNode)
            Add(node)
        End Sub

        ' The folder goes, and with deleteContents the occurrences in it; otherwise they stay under the top node.
        Public Sub Delete(Optional deleteContents As Boolean = False)
            If deleteContents Then
                For Each n As BrowserNode In BrowserNodes
                    DirectCast(n.NativeObject, ComponentOccurrence).Delete()
                Next
            End If
            Pane.TopNode.BrowserFolders.RemoveItem(Me)
            Pane.Assembly.Dirty = True
        End Sub
    End Class

End Namespace
