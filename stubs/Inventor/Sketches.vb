' Stand-in for Autodesk Inventor's API: planar sketches of a part (points, lines, circles, arcs,
' constraints, dimensions, profiles) and any sketch's text, written from the add-in's calls. No
' solver: what is drawn stays where it was put; a constraint or dimension is kept with what it binds,
' a dimension's parameter is kept as set. Sketch space is the plane's origin and two axes, in cm.
Namespace Inventor

    Public Class PlanarSketches
        Inherits StubCollection
        Private ReadOnly _def As ComponentDefinition

        Friend Sub New(def As ComponentDefinition)
            _def = def
        End Sub

        ' On a planar face (or its proxy) or a work plane.
        Public Function Add(planarEntity As Object, Optional useFaceEdges As Boolean = False) As PlanarSketch
            Dim sk As New PlanarSketch(Me, planarEntity) With {.Name = "Sketch" & (Count + 1).ToString()}
            Items.Add(sk)
            PartFeatures.Changed(_def)
            Return sk
        End Function

        Friend Sub Remove(sk As PlanarSketch)
            Items.Remove(sk)
        End Sub
    End Class

    Partial Public Class PlanarSketch
        Private ReadOnly _owner As PlanarSketches
        ' Origin, X axis, Y axis and normal in model space.
        Friend ReadOnly Frame As Double()()

        Public Sub New()
            Me.New(Nothing, Nothing)
        End Sub

        Friend Sub New(owner As PlanarSketches, planarEntity As Object)
            _owner = owner
            Me.PlanarEntity = planarEntity
            Frame = FrameOf(planarEntity)
            PlanarEntityGeometry = NewPlane(Frame(0), Frame(3))
            Visible = True
            HealthStatus = HealthStatusEnum.kHealthy
            SketchPoints = New SketchPoints(Me)
            SketchLines = New SketchLines(Me)
            SketchArcs = New SketchArcs(Me)
            SetValue("SketchCircles", New SketchCircles(Me))
            GeometricConstraints = New GeometricConstraints()
            DimensionConstraints = New DimensionConstraints()
            Profiles = New Profiles(Me)
            SetValue("Solve", New Func(Of Object(), Object)(Function(a) Nothing))
            SetValue("ModelToSketchSpace", New Func(Of Object(), Object)(Function(a) ToSketch(a(0))))
            SetValue("SketchToModelSpace", New Func(Of Object(), Object)(Function(a) ToModel(a(0))))
            SetValue("AddByProjectingEntity", New Func(Of Object(), Object)(Function(a) Project(a(0))))
        End Sub

        ' A work plane's own axes; a face's plane with X along its first straight edge, else any.
        Private Shared Function FrameOf(entity As Object) As Double()()
            Dim wp = TryCast(entity, WorkPlane)
            If wp IsNot Nothing AndAlso wp.Frame IsNot Nothing Then Return wp.Frame
            Dim pl = TryCast(If(TryCast(entity, Face)?.Geometry, TryCast(entity, WorkPlane)?.GetValue("Plane")), Plane)
            If pl Is Nothing Then Return {New Double() {0, 0, 0}, New Double() {1, 0, 0}, New Double() {0, 1, 0}, New Double() {0, 0, 1}}
            Dim n = Unit(Xyz(pl.Normal))
            Dim x = Perpendicular(n)
            Dim face = TryCast(entity, Face)
            Dim edges = TryCast(face?.GetValue("Edges"), IEnumerable)
            If edges IsNot Nothing Then
                For Each e As Edge In edges
                    Dim line = TryCast(e.Geometry, LineSegment)
                    If line IsNot Nothing Then x = Unit(Xyz(line.Direction)) : Exit For
                Next
            End If
            Return {Xyz(pl.RootPoint), x, Cross(n, x), n}
        End Function

        Friend Function ToSketch(p As Object) As Point2d
            Dim d = Sub3(Xyz(p), Frame(0))
            Return New Point2d(Dot(d, Frame(1)), Dot(d, Frame(2)))
        End Function

        Friend Function ToModel(p As Object) As Point
            Dim q = Xyz(p)
            Return ToPoint(Add3(Frame(0), Add3(Scale(Frame(1), q(0)), Scale(Frame(2), q(1)))))
        End Function

        ' A point or vertex becomes a sketch point, a straight edge a line, a circular edge a circle, an arc an arc.
        Private Function Project(entity As Object) As Object
            Dim native = If(TryCast(entity, EdgeProxy)?.NativeObject, entity)
            Dim geometry = If(TypeOf native Is Edge, DirectCast(native, Edge).Geometry, native)
            If TypeOf geometry Is LineSegment Then
                Dim l = DirectCast(geometry, LineSegment)
                Return SketchLines.AddByTwoPoints(ToSketch(l.StartPoint), ToSketch(l.EndPoint))
            End If
            If TypeOf geometry Is Circle Then
                Dim c = DirectCast(geometry, Circle)
                Return GetValue("SketchCircles").AddByCenterRadius(ToSketch(c.Center), CDbl(c.Radius))
            End If
            If TypeOf geometry Is Arc3d Then
                Dim a = DirectCast(geometry, Arc3d)
                Return SketchArcs.AddByCenterStartEndPoint(ToSketch(a.Center), ToSketch(a.StartPoint), ToSketch(a.EndPoint))
            End If
            If TypeOf geometry Is Point Then Return SketchPoints.Add(ToSketch(geometry), False)
            Dim point = TryCast(CallByName(native, "Point", CallType.Get), Point)
            Return SketchPoints.Add(ToSketch(point), False)
        End Function

        ''' <summary>
        ''' Edit does nothing here, while in Inventor it puts the sketch into edit mode in the user
        ''' interface.
        ''' </summary>
        Public Sub Edit()
        End Sub

        ''' <summary>
        ''' ExitEdit does nothing here, while in Inventor it leaves the sketch's edit mode.
        ''' </summary>
        Public Sub ExitEdit()
        End Sub

        Public Sub Delete()
            _owner?.Remove(Me)
        End Sub
    End Class

    ' A point given as a sketch point is used as it is; a Point2d gets a new sketch point.
    Public Class SketchPoints
        Inherits StubCollection
        Private ReadOnly _sketch As Sketch

        Friend Sub New(sketch As Sketch)
            _sketch = sketch
        End Sub

        Public Function Add(point As Object, Optional fixed As Boolean = False) As SketchPoint
            Dim sp As New SketchPoint()
            sp.Geometry = New Point2d(Xyz(point)(0), Xyz(point)(1))
            sp.Parent = _sketch
            sp.SetValue("Delete", New Func(Of Object(), Object)(Function(a) RemoveAndNothing(sp)))
            Items.Add(sp)
            Return sp
        End Function

        Friend Function PointOf(p As Object) As SketchPoint
            If TypeOf p Is SketchPoint Then Return DirectCast(p, SketchPoint)
            Return Add(p)
        End Function

        Private Function RemoveAndNothing(sp As SketchPoint) As Object
            Items.Remove(sp)
            Return Nothing
        End Function
    End Class

    Public Class SketchLines
        Inherits StubCollection
        Private ReadOnly _sketch As Object

        Friend Sub New(sketch As Sketch)
            _sketch = sketch
        End Sub

        Public Function AddByTwoPoints(startPoint As Object, endPoint As Object) As SketchLine
            Dim points = DirectCast(_sketch.SketchPoints, SketchPoints)
            Dim l As New SketchLine()
            l.StartSketchPoint = points.PointOf(startPoint)
            l.EndSketchPoint = points.PointOf(endPoint)
            l.Parent = _sketch
            l.Construction = False
            Dim a = DirectCast(l.StartSketchPoint.Geometry, Point2d), b = DirectCast(l.EndSketchPoint.Geometry, Point2d)
            l.Geometry = New LineSegment2d() With {.StartPoint = a.Copy(), .EndPoint = b.Copy()}
            l.Length = a.DistanceTo(b)
            l.SetValue("Delete", New Func(Of Object(), Object)(Function(x) RemoveAndNothing(l)))
            Items.Add(l)
            Return l
        End Function

        ' Four lines, corner to corner.
        Public Function AddAsTwoPointRectangle(pointOne As Object, pointTwo As Object) As SketchEntitiesEnumerator
            Dim a = Xyz(If(TryCast(pointOne, SketchPoint)?.Geometry, pointOne)), c = Xyz(If(TryCast(pointTwo, SketchPoint)?.Geometry, pointTwo))
            Dim corners = {New Point2d(a(0), a(1)), New Point2d(c(0), a(1)), New Point2d(c(0), c(1)), New Point2d(a(0), c(1))}
            Dim points = corners.Select(Function(p) DirectCast(_sketch.SketchPoints, SketchPoints).Add(p)).ToList()
            Return New SketchEntitiesEnumerator(Enumerable.Range(0, 4).Select(Function(i) AddByTwoPoints(points(i), points((i + 1) Mod 4))).ToList())
        End Function

        Private Function RemoveAndNothing(l As SketchLine) As Object
            Items.Remove(l)
            Return Nothing
        End Function
    End Class

    Public Class SketchEntitiesEnumerator
        Inherits StubCollection
        Public Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub
    End Class

    Public Class SketchCircles
        Inherits StubCollection
        Private ReadOnly _sketch As Object

        Friend Sub New(sketch As Sketch)
            _sketch = sketch
        End Sub

        Public Function AddByCenterRadius(centerPoint As Object, radius As Double) As SketchCircle
            Dim c As New SketchCircle()
            Dim center = DirectCast(_sketch.SketchPoints, SketchPoints).PointOf(centerPoint)
            c.SetValue("CenterSketchPoint", center)
            c.SetValue("Radius", radius)
            c.SetValue("Parent", _sketch)
            ' The circle's Geometry here is a new Circle2d that is given neither the centre nor
            ' the radius. In Inventor, Geometry reports the circle as drawn, so code that runs
            ' against this stub should read CenterSketchPoint and Radius instead.
            c.SetValue("Geometry", New Circle2d())
            c.Construction = False
            Items.Add(c)
            Return c
        End Function
    End Class

    Public Class SketchArcs
        Inherits StubCollection
        Private ReadOnly _sketch As PlanarSketch

        Friend Sub New(sketch As PlanarSketch)
            _sketch = sketch
        End Sub

        ''' <summary>
        ''' counterClockwise is ignored here, and the arc keeps the given start and end points as
        ''' they are. In Inventor the flag decides which way the arc runs from its start to its end.
        ''' </summary>
        Public Function AddByCenterStartEndPoint(centerPoint As Object, startPoint As Object, endPoint As Object, Optional counterClockwise As Boolean = True) As SketchArc
            Dim points = DirectCast(_sketch.SketchPoints, SketchPoints)
            Dim a As New SketchArc()
            a.CenterSketchPoint = points.PointOf(centerPoint)
            a.StartSketchPoint = points.PointOf(startPoint)
            a.EndSketchPoint = points.PointOf(endPoint)
            a.Radius = DirectCast(a.CenterSketchPoint.Geometry, Point2d).DistanceTo(a.StartSketchPoint.Geometry)
            Dim g As New Arc2d() With {.StartPoint = a.StartSketchPoint.Geometry.Copy(), .EndPoint = a.EndSketchPoint.Geometry.Copy()}
            g.SetValue("Center", a.CenterSketchPoint.Geometry.Copy()) : g.SetValue("Radius", a.Radius)
            a.Geometry = g
            a.Construction = False
            Items.Add(a)
            Return a
        End Function
    End Class

    ' Each constraint is kept with its kind and the entities it binds.
    Public Class GeometricConstraints
        Inherits StubCollection

        Private Function Keep(kind As String, ParamArray entities As Object()) As Object
            Dim c As New StubObject()
            c.SetValue("Type", kind)
            c.SetValue("Entities", entities)
            Items.Add(c)
            Return c
        End Function

        Public Function AddGround(entity As Object) As Object
            Return Keep("Ground", entity)
        End Function
        Public Function AddCoincident(entityOne As Object, entityTwo As Object) As Object
            Return Keep("Coincident", entityOne, entityTwo)
        End Function
        Public Function AddMidpoint(point As Object, line As Object) As Object
            Return Keep("Midpoint", point, line)
        End Function
        Public Function AddParallel(lineOne As Object, lineTwo As Object, Optional proximityOne As Boolean = False, Optional proximityTwo As Boolean = False) As Object
            Return Keep("Parallel", lineOne, lineTwo)
        End Function
        Public Function AddHorizontal(line As Object, Optional proximity As Boolean = False) As Object
            Return Keep("Horizontal", line)
        End Function
        Public Function AddVertical(line As Object, Optional proximity As Boolean = False) As Object
            Return Keep("Vertical", line)
        End Function
    End Class

    ' Each dimension has its parameter, set to what it measures as drawn.
    Public Class DimensionConstraints
        Inherits StubCollection

        ''' <summary>
        ''' Units are fixed here as mm, or deg for an angle, whatever the document's units are,
        ''' while Inventor gives a new parameter the document's default units. A length's Value is
        ''' the distance in sketch units, which are cm.
        ''' </summary>
        Private Function Keep(Of T As {StubObject, New})(value As Double, units As String, ParamArray entities As Object()) As T
            Dim d As New T()
            d.SetValue("Parameter", New Parameter() With {.Units = units, .Value = value})
            d.SetValue("Entities", entities)
            Items.Add(d)
            Return d
        End Function

        Private Shared Function At(entity As Object) As Double()
            If TypeOf entity Is SketchPoint Then Return Xyz(DirectCast(entity, SketchPoint).Geometry)
            Return Xyz(entity)
        End Function

        ''' <summary>
        ''' driven and textPoint are ignored by every Add method here. In Inventor, driven makes a
        ''' reference dimension whose value follows the geometry instead of driving it.
        ''' </summary>
        Public Function AddTwoPointDistance(pointOne As Object, pointTwo As Object, orientation As Object, textPoint As Object, Optional driven As Boolean = False) As TwoPointDistanceDimConstraint
            Return Keep(Of TwoPointDistanceDimConstraint)(Norm(Sub3(At(pointOne), At(pointTwo))), "mm", pointOne, pointTwo)
        End Function

        Public Function AddOffset(line As Object, entity As Object, textPoint As Object, Optional driven As Boolean = False, Optional tangentOnly As Boolean = False) As OffsetDimConstraint
            Dim l = DirectCast(line, SketchLine)
            Dim a = At(l.StartSketchPoint), b = At(l.EndSketchPoint)
            Dim other = If(TypeOf entity Is SketchLine, At(DirectCast(entity, SketchLine).StartSketchPoint), At(entity))
            Dim dir = Unit(Sub3(b, a))
            Dim dist = Math.Abs(Cross(dir, Sub3(other, a))(2))
            Return Keep(Of OffsetDimConstraint)(dist, "mm", line, entity)
        End Function

        Public Function AddRadius(entity As Object, textPoint As Object, Optional driven As Boolean = False) As RadiusDimConstraint
            Dim radius = If(TypeOf entity Is StubObject, DirectCast(entity, StubObject).GetValue("Radius"), CallByName(entity, "Radius", CallType.Get))
            Return Keep(Of RadiusDimConstraint)(CDbl(radius), "mm", entity)
        End Function

        Public Function AddThreePointAngle(pointOne As Object, pointTwo As Object, pointThree As Object, textPoint As Object, Optional driven As Boolean = False) As ThreePointAngleDimConstraint
            Dim a = Sub3(At(pointOne), At(pointTwo)), b = Sub3(At(pointThree), At(pointTwo))
            Return Keep(Of ThreePointAngleDimConstraint)(Angle(a, b), "deg", pointOne, pointTwo, pointThree)
        End Function
    End Class

    Public Class ThreePointAngleDimConstraint
        Inherits StubObject
        Public ReadOnly Property Parameter As Parameter
            Get
                Return DirectCast(GetValue("Parameter"), Parameter)
            End Get
        End Property
    End Class

    ' A solid profile: the curves given, else the sketch's lines, arcs and circles that are not construction; a path for
    ' each closed loop of them (joined end to end, a circle on its own).
    Public Class Profiles
        Inherits StubCollection
        Private ReadOnly _sketch As PlanarSketch

        Friend Sub New(sketch As PlanarSketch)
            _sketch = sketch
        End Sub

        Public Function AddForSolid(Optional combine As Boolean = True, Optional entities As Object = Nothing, Optional reserved As Object = Nothing) As Profile
            Dim curves As New List(Of StubObject)
            Dim groups = If(TypeOf entities Is IEnumerable, {DirectCast(entities, IEnumerable)},
                            {DirectCast(_sketch.SketchLines, IEnumerable), DirectCast(_sketch.SketchArcs, IEnumerable), DirectCast(_sketch.GetValue("SketchCircles"), IEnumerable)})
            For Each group In groups
                For Each e As SketchEntity In group
                    If Not CBool(If(e.Construction, False)) Then curves.Add(e)
                Next
            Next
            If curves.Count = 0 Then Throw New InvalidOperationException("The sketch has no closed profile.")
            Dim profile As New Profile() With {.Parent = _sketch}
            For Each region In ExtrudeFeatures.Loops(curves)
                Dim path As New ProfilePath() With {.Closed = True}
                For Each e In region
                    path.AddItem(New ProfileEntity() With {.SketchEntity = e})
                Next
                profile.AddItem(path)
            Next
            Items.Add(profile)
            Return profile
        End Function
    End Class

    Partial Public Class Profile
        Public Property Parent As PlanarSketch
    End Class

    Partial Public Class Sketch
        Private _textBoxes As TextBoxes
        Public ReadOnly Property TextBoxes As TextBoxes
            Get
                If _textBoxes Is Nothing Then _textBoxes = New TextBoxes(Me)
                Return _textBoxes
            End Get
        End Property
    End Class

    ' A sketch's text, each box fitted to its text: the position is its upper left corner, the text as high as
    ' the style's font (a drawing's 0.35 cm when none is given) and each character as wide as it is high.
    Public Class TextBoxes
        Inherits StubCollection
        Private ReadOnly _sketch As Sketch

        Friend Sub New(sketch As Sketch)
            _sketch = sketch
        End Sub

        Public Function AddFitted(position As Point2d, formattedText As String, Optional textStyle As Object = Nothing) As TextBox
            Dim h = CDbl(If(TryCast(textStyle, TextStyle)?.FontSize, 0.35)), w = h * Shown(formattedText).Length
            Dim t As New TextBox() With {.Origin = position.Copy(), .FormattedText = formattedText, .FittedTextWidth = w, .FittedTextHeight = h,
                .RangeBox = New Box2d() With {.MinPoint = New Point2d(position.X, position.Y - h), .MaxPoint = New Point2d(position.X + w, position.Y)}}
            t.SetValue("Parent", _sketch)
            Return DirectCast(AddItem(t), TextBox)
        End Function

        ' The text shown: the formatted text without its tags.
        Friend Shared Function Shown(formattedText As Object) As String
            Return Text.RegularExpressions.Regex.Replace(If(CStr(formattedText), ""), "<[^>]*>", "")
        End Function
    End Class

End Namespace
