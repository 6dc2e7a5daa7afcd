' Stand-in for Autodesk Inventor's API: what is made on a sheet's curves, plainly: geometry intents
' (the curve's own points), dimensions that measure between them in model units, ordinate sets, hole
' tables (a row per hole the view shows, exported as CSV), parts lists (a row per BOM item) and balloons
' (a part's item) placed where asked, and fitted notes. Each is kept by its sheet until deleted.
Namespace Inventor

    Partial Public Class Sheet
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name = "CreateGeometryIntent" AndAlso Not HasValue(name) Then Return Intent(args(0), If(args.Length > 1, args(1), Nothing))
            Return MyBase.Invoke(name, args)
        End Function

        ' An intent on a drawing curve: the point the intent names, or the point given.
        Private Shared Function Intent(geometry As Object, where As Object) As GeometryIntent
            Dim c = TryCast(geometry, DrawingCurve)
            Dim p As Point2d = Nothing
            If TypeOf where Is Point2d Then
                p = DirectCast(where, Point2d).Copy()
            ElseIf TypeOf geometry Is SketchCircle AndAlso where IsNot Nothing AndAlso CType(where, PointIntentEnum) = PointIntentEnum.kCenterPointIntent Then
                ' A drawing sketch's circle (sheet cm): its centre.
                p = DirectCast(DirectCast(DirectCast(geometry, SketchCircle).CenterSketchPoint(), SketchPoint).Geometry, Point2d).Copy()
            ElseIf c IsNot Nothing AndAlso where IsNot Nothing AndAlso TypeOf where IsNot GeometryIntent Then
                Dim r = CDbl(If(c.GetValue("Radius"), 0.0)), ctr = c.CenterPoint
                Dim round = c.ProjectedCurveType IsNot Nothing AndAlso CType(c.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d
                Dim arc = c.ProjectedCurveType IsNot Nothing AndAlso CType(c.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircularArcCurve2d
                Select Case CType(where, PointIntentEnum)
                    Case PointIntentEnum.kStartPointIntent : p = c.StartPoint
                    Case PointIntentEnum.kEndPointIntent : p = c.EndPoint
                    Case PointIntentEnum.kMidPointIntent : p = c.MidPoint
                    Case PointIntentEnum.kCenterPointIntent : p = ctr
                    Case Else
                        ' A circle has its four points at 0, 90, 180 and 270 degrees; an arc those that lie on it.
                        If Not round AndAlso Not arc Then Throw New ArgumentException("The curve has no such point.")
                        Select Case CType(where, PointIntentEnum)
                            Case PointIntentEnum.kCircularLeftPointIntent : p = New Point2d(ctr.X - r, ctr.Y)
                            Case PointIntentEnum.kCircularRightPointIntent : p = New Point2d(ctr.X + r, ctr.Y)
                            Case PointIntentEnum.kCircularTopPointIntent : p = New Point2d(ctr.X, ctr.Y + r)
                            Case Else : p = New Point2d(ctr.X, ctr.Y - r)
                        End Select
                        If arc AndAlso Not c.OnArc(Math.Atan2(p.Y - ctr.Y, p.X - ctr.X)) Then p = Nothing
                End Select
                If p Is Nothing Then Throw New ArgumentException("The curve has no such point.")
            End If
            If c IsNot Nothing AndAlso c.Evaluator2D Is Nothing Then c.Evaluator2D = New Curve2dEvaluator() With {.Curve = c}
            Return New GeometryIntent() With {.Geometry = geometry, .Intent = where, .PointOnSheet = p}
        End Function
    End Class

    ' A centerline through the points of the intents given (a collection), from the first to the last.
    Partial Public Class Centerlines
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "Add" OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim pts = DirectCast(args(0), IEnumerable).Cast(Of Object)().Select(Function(i) DirectCast(If(TryCast(i, GeometryIntent)?.PointOnSheet, i), Point2d)).ToList()
            If pts.Count < 2 OrElse pts.Any(Function(p) p Is Nothing) Then Throw New ArgumentException("A centerline needs two points.")
            Return AddItem(New Centerline() With {.StartPoint = pts.First().Copy(), .EndPoint = pts.Last().Copy(), .Visible = True})
        End Function
    End Class

    ' A drawing curve's range on the sheet: its circle's square, or its two ends and, for an arc, the points
    ' of its circle (at 0, 90, 180 and 270 degrees) that lie on it.
    Partial Public Class DrawingCurve
        Friend Function Extent() As Box2d
            If CType(ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d Then
                Dim r = CDbl(GetValue("Radius"))
                Return New Box2d() With {.MinPoint = New Point2d(CenterPoint.X - r, CenterPoint.Y - r), .MaxPoint = New Point2d(CenterPoint.X + r, CenterPoint.Y + r)}
            End If
            Dim pts As New List(Of Point2d) From {StartPoint, EndPoint}
            If CType(ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircularArcCurve2d Then
                Dim r = CDbl(GetValue("Radius"))
                For k = 0 To 3
                    If OnArc(k * Math.PI / 2) Then pts.Add(New Point2d(CenterPoint.X + r * Math.Cos(k * Math.PI / 2), CenterPoint.Y + r * Math.Sin(k * Math.PI / 2)))
                Next
            End If
            Return New Box2d() With {.MinPoint = New Point2d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y)), .MaxPoint = New Point2d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y))}
        End Function

        ' An arc's start angle about its centre, and how far it runs from its start counter-clockwise to its end.
        Friend Function ArcStart() As Double
            Return Math.Atan2(StartPoint.Y - CenterPoint.Y, StartPoint.X - CenterPoint.X)
        End Function

        Friend Function ArcSweep() As Double
            Dim a = Math.Atan2(EndPoint.Y - CenterPoint.Y, EndPoint.X - CenterPoint.X) - ArcStart()
            Return If(a <= 0, a + 2 * Math.PI, a)
        End Function

        ' How far an angle about the centre lies on from the arc's start, counter-clockwise (0 to 2 pi).
        Friend Function FromArcStart(angle As Double) As Double
            Return ((angle - ArcStart()) Mod (2 * Math.PI) + 2 * Math.PI) Mod (2 * Math.PI)
        End Function

        ' Whether the arc's circle at that angle (about its centre) lies on the arc.
        Friend Function OnArc(angle As Double) As Boolean
            Dim d = FromArcStart(angle)
            Return d <= ArcSweep() + 0.000000001 OrElse d >= 2 * Math.PI - 0.000000001
        End Function
    End Class

    ' A parameter on a drawing curve exists only for a point on it.
    Partial Public Class Curve2dEvaluator
        Friend Curve As DrawingCurve

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If Curve Is Nothing OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim round = CType(Curve.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d
            Dim arc = CType(Curve.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircularArcCurve2d
            Select Case name
                Case "GetEndPoints"
                    Dim s = DirectCast(args(0), Double()), e = DirectCast(args(1), Double())
                    s(0) = Curve.StartPoint.X : s(1) = Curve.StartPoint.Y : e(0) = Curve.EndPoint.X : e(1) = Curve.EndPoint.Y
                    Return Nothing
                Case "GetParamExtents" : Return If(arc, New Double() {Curve.ArcStart(), Curve.ArcStart() + Curve.ArcSweep()}, New Double() {0, If(round, 2 * Math.PI, 1.0)})
                Case "GetLengthAtParam" : Return (CDbl(args(1)) - CDbl(args(0))) * Whole()
                Case "GetParamAtLength" : Return CDbl(args(0)) + CDbl(args(1)) / Whole()
                Case "GetPointAtParam"
                    ' A line from 0 (start) to 1 (end); a circle or an arc by its angle about its centre.
                    Dim t = DirectCast(args(0), Double()), xy = DirectCast(args(1), Double())
                    For k = 0 To t.Length - 1
                        Dim q = If(round OrElse arc, New Point2d(Curve.CenterPoint.X + CDbl(Curve.GetValue("Radius")) * Math.Cos(t(k)), Curve.CenterPoint.Y + CDbl(Curve.GetValue("Radius")) * Math.Sin(t(k))),
                                   New Point2d(Curve.StartPoint.X + t(k) * (Curve.EndPoint.X - Curve.StartPoint.X), Curve.StartPoint.Y + t(k) * (Curve.EndPoint.Y - Curve.StartPoint.Y)))
                        xy(2 * k) = q.X : xy(2 * k + 1) = q.Y
                    Next
                    Return xy
            End Select
            Return MyBase.Invoke(name, args)
        End Function

        ' The curve's parameter at each point (as GetPointAtParam counts it) and how far the point lies
        ' from the curve; a point off the curve is refused.
        Public Sub GetParamAtPoint(points As Double(), ByRef guessParams As Double(), ByRef deviations As Double(), ByRef params As Double(),
                                   ByRef solutionNatures As SolutionNatureEnum())
            Dim n = points.Length \ 2
            ReDim deviations(n - 1) : ReDim params(n - 1) : ReDim solutionNatures(n - 1)
            For k = 0 To n - 1
                Dim p As New Point2d(points(2 * k), points(2 * k + 1)), a = Curve.StartPoint, b = Curve.EndPoint, off, t As Double
                If CType(Curve.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d Then
                    off = Math.Abs(p.DistanceTo(Curve.CenterPoint) - CDbl(Curve.GetValue("Radius")))
                    t = Math.Atan2(p.Y - Curve.CenterPoint.Y, p.X - Curve.CenterPoint.X)
                ElseIf CType(Curve.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircularArcCurve2d Then
                    ' An arc from its start angle on; past its end, the nearer end's.
                    t = Curve.FromArcStart(Math.Atan2(p.Y - Curve.CenterPoint.Y, p.X - Curve.CenterPoint.X))
                    off = Math.Abs(p.DistanceTo(Curve.CenterPoint) - CDbl(Curve.GetValue("Radius")))
                    If t > Curve.ArcSweep() Then off = Math.Min(p.DistanceTo(a), p.DistanceTo(b)) : t = If(p.DistanceTo(a) <= p.DistanceTo(b), 0, Curve.ArcSweep())
                    t += Curve.ArcStart()
                Else
                    Dim dx = b.X - a.X, dy = b.Y - a.Y
                    t = Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy)))
                    off = p.DistanceTo(New Point2d(a.X + t * dx, a.Y + t * dy))
                End If
                If off > 0.000001 Then Throw New ArgumentException("The point is not on the curve.")
                deviations(k) = off : params(k) = t ' solutionNatures(k) stays 0: on the curve
            Next
        End Sub

        ' Length per unit of parameter: a line's length, a circle's or an arc's radius.
        Private Function Whole() As Double
            If CType(Curve.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d OrElse CType(Curve.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircularArcCurve2d Then Return CDbl(Curve.GetValue("Radius"))
            Return Curve.StartPoint.DistanceTo(Curve.EndPoint)
        End Function
    End Class

    ' A drawing curve segment's geometry: its line, arc or circle, with the curve's evaluator.
    Partial Public Class LineSegment2d
        Public Property Evaluator As Curve2dEvaluator
    End Class

    Partial Public Class Arc2d
        Public Property Evaluator As Curve2dEvaluator
    End Class

    Partial Public Class Circle2d
        Public Property Evaluator As Curve2dEvaluator
    End Class

    ' Balloons of a sheet: each stands at the first point given, its leader attached at the last (an
    ' intent on a view's curve); it shows the item number of the part under that curve in the view's
    ' structured BOM, in the drawing's default balloon style, and the parts lists' rows of that part
    ' are ballooned while it stands.
    Public Class Balloons
        Inherits StubCollection
        Friend Sheet As Sheet

        Public Function Add(leaderPoints As Object, Optional vertexNode As Object = Nothing, Optional balloonStyle As Object = Nothing, Optional layer As Object = Nothing) As Balloon
            Dim points = DirectCast(leaderPoints, IEnumerable).Cast(Of Object)().ToList()
            Dim attach = TryCast(points.Last(), GeometryIntent), curve = TryCast(attach?.Geometry, DrawingCurve), view = TryCast(curve?.Parent, DrawingView)
            If view Is Nothing OrElse TypeOf points(0) IsNot Point2d Then Throw New ArgumentException("A balloon needs its position and a view's curve.")
            Dim part = DrawingView.PartOf(view.ReferencedDocument, curve.ModelGeometry)
            Dim def = TryCast(TryCast(view.ReferencedDocument, AssemblyDocument)?.ComponentDefinition, ComponentDefinition)
            Dim item = If(def Is Nothing OrElse part Is Nothing, Nothing, New BOMView(def, BOMViewTypeEnum.kStructuredBOMViewType).BOMRows.Cast(Of BOMRow)().
                FirstOrDefault(Function(r) DirectCast(r.ComponentDefinitions(1), ComponentDefinition).Document Is part))
            Dim rows = Sheet.PartsLists.Cast(Of PartsList)().SelectMany(Function(l) DirectCast(l.PartsListRows(), StubCollection).Cast(Of PartsListRow)()).
                Where(Function(r) part IsNot Nothing AndAlso TryCast(r.ReferencedFiles(), IEnumerable).OfType(Of FileDescriptor)().Any(Function(f) String.Equals(f.FullFileName, part.FullFileName, StringComparison.OrdinalIgnoreCase))).ToList()
            rows.ForEach(Sub(r) r.Ballooned = True)
            Dim b = Keep(DirectCast(points(0), Point2d), attach, If(item?.ItemNumber, ""))
            b.SetValue("Rows", rows)
            If Sheet.Owner IsNot Nothing Then Sheet.Owner.Dirty = True
            Return b
        End Function

        Friend Function Keep(position As Point2d, attach As Object, value As String) As Balloon
            Dim b As New Balloon() With {.Position = position.Copy(), .Style = Sheet.Owner?.StylesManager.ActiveStandardStyle.ActiveObjectDefaults.BalloonStyle,
                                         .BalloonValueSets = New StubCollection({New BalloonValueSet() With {.Value = value}})}
            b.SetValue("Attach", attach) : b.SetValue("Owner", Me)
            AddItem(b)
            Return b
        End Function
    End Class

    Partial Public Class Balloon
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "Delete" OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            TryCast(GetValue("Owner"), StubCollection)?.RemoveItem(Me)
            For Each r As PartsListRow In If(TryCast(GetValue("Rows"), IEnumerable), New Object() {})
                r.Ballooned = False
            Next
            Return Nothing
        End Function
    End Class

    ' A sheet's notes. A fitted note's text is as high as its style's font and as wide as its
    ' characters, each as wide as the text is high.
    Partial Public Class DrawingNotes
        Public Sub New()
            SetValue("GeneralNotes", New GeneralNotes())
            SetValue("ChamferNotes", New ChamferNotes())
            SetValue("BendNotes", New BendNotes())
            SetValue("LeaderNotes", New LeaderNotes())
        End Sub

        Public ReadOnly Property HoleThreadNotes As New HoleThreadNotes()
    End Class

    ' Bend notes, each on its bend line's curve.
    Partial Public Class BendNotes
        Implements IEnumerable
        Private ReadOnly _notes As New List(Of BendNote)

        Public Sub New()
            SetValue("Add", New Func(Of Object(), Object)(Function(a)
                                                               Dim n As New BendNote()
                                                               n.SetValue("Curve", a(0))
                                                               _notes.Add(n)
                                                               Return n
                                                           End Function))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _notes.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _notes.ToList().GetEnumerator()
        End Function
    End Class

    ' Thread notes, each on a hole's curve (or an intent on it), its text where asked, showing the hole's thread.
    ' A new note changes the drawing.
    Public Class HoleThreadNotes
        Inherits StubCollection

        Public Function Add(position As Point2d, curve As Object, Optional useDefault As Object = Nothing, Optional other As Object = Nothing) As HoleThreadNote
            Dim c = TryCast(If(TryCast(curve, GeometryIntent)?.Geometry, curve), DrawingCurve)
            Dim n As New ThreadNote()
            n.SetValue("Curve", c) : n.SetValue("Intent", If(TryCast(curve, GeometryIntent), New GeometryIntent() With {.Geometry = c}))
            n.SetValue("Text", New DimensionText() With {.Dimension = n, .Origin = position.Copy(), .FormattedText = If(HoleTable.HoleOf(c)?.TapInfo?.ThreadDesignation, "")})
            n.SetValue("Delete", New Func(Of Object(), Object)(Function(a)
                                                                  RemoveItem(n)
                                                                  Return Nothing
                                                              End Function))
            AddItem(n) : n.Changed()
            Return n
        End Function
    End Class

    ' A thread note: a new format (or the default one chosen again) changes the drawing.
    Friend Class ThreadNote
        Inherits HoleThreadNote

        Public Overrides Property FormattedHoleThreadNote As Object
            Get
                Return MyBase.FormattedHoleThreadNote
            End Get
            Set(value As Object)
                MyBase.FormattedHoleThreadNote = value : Changed()
            End Set
        End Property

        Public Overrides Property UseDefaultFormat As Object
            Get
                Return MyBase.UseDefaultFormat
            End Get
            Set(value As Object)
                MyBase.UseDefaultFormat = value : Changed()
            End Set
        End Property

        ' Its own format, unless the default is used, with its hole's thread designation and thread depth
        ' (mm, to the precision asked) in their fields; Nothing when it has none.
        Friend Function Shown() As String
            Dim format = CStr(FormattedHoleThreadNote), hole = HoleTable.HoleOf(TryCast(GetValue("Curve"), DrawingCurve))
            If String.IsNullOrEmpty(format) OrElse CBool(If(UseDefaultFormat, False)) Then Return Nothing
            Return System.Text.RegularExpressions.Regex.Replace(format, "<HoleProperty HolePropertyID='(\w+)'(?: Precision='(\d+)')?[^>]*>\s*</HoleProperty>",
                Function(m)
                    Dim tap = TryCast(hole?.TapInfo, HoleTapInfo)
                    Select Case m.Groups(1).Value
                        Case "kThreadDesignationHoleProperty" : Return If(tap?.ThreadDesignation, "")
                        Case "kThreadDepthHoleProperty"
                            Dim depth = If(tap Is Nothing, Nothing, If(tap.FullThreadDepth, TryCast(hole.Extent, DistanceExtent)?.Distance, TryCast(tap.ThreadDepth, Parameter)))
                            If depth Is Nothing Then Return ""
                            Return (CDbl(depth.Value) * 10).ToString("0." & New String("0"c, CInt(If(m.Groups(2).Success, m.Groups(2).Value, "0"))), Globalization.CultureInfo.InvariantCulture)
                        Case Else : Return ""
                    End Select
                End Function)
        End Function
    End Class

    ' A chamfer note at its position, on the chamfer's curve, measured against the neighbouring curve.
    Public Class ChamferNotes
        Inherits StubCollection

        Public Function Add(position As Point2d, chamferEdge As Object, referenceEdge As Object, Optional dimensionStyle As Object = Nothing) As ChamferNote
            Dim n As New ChamferNote()
            n.SetValue("Position", position.Copy()) : n.SetValue("ChamferEdge", chamferEdge) : n.SetValue("ReferenceEdge", referenceEdge)
            Return DirectCast(AddItem(n), ChamferNote)
        End Function
    End Class

    ' Leader notes: none until added.
    Public Class LeaderNotes
        Inherits StubCollection
    End Class

    Public Class GeneralNotes
        Inherits StubCollection

        Public Function AddFitted(position As Point2d, formattedText As String, Optional textStyle As Object = Nothing) As GeneralNote
            Dim size = CDbl(If(TryCast(textStyle, TextStyle)?.FontSize, 0.35))
            Dim n As New GeneralNote() With {.FittedTextHeight = size, .FittedTextWidth = size * If(formattedText, "").Length}
            n.SetValue("Position", position.Copy()) : n.SetValue("Text", formattedText) : n.SetValue("Owner", Me)
            AddItem(n)
            Return n
        End Function
    End Class

    Partial Public Class GeneralNote
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name = "Delete" AndAlso Not HasValue(name) Then TryCast(GetValue("Owner"), StubCollection)?.RemoveItem(Me) : Return Nothing
            Return MyBase.Invoke(name, args)
        End Function
    End Class

    ' All dimensions of a sheet; the general ones are also in GeneralDimensions.
    Public Class DrawingDimensions
        Inherits StubCollection
        Friend Sheet As Sheet
        Public ReadOnly Property GeneralDimensions As New GeneralDimensions(Me)
        Public ReadOnly Property OrdinateDimensionSets As New OrdinateDimensionSets(Me)

        ' Where an item's text stands: a dimension's text origin, an ordinate set's placement point.
        Friend Shared Property TextAt(d As StubObject) As Object
            Get
                Return If(TypeOf d Is DrawingDimension, DirectCast(d, DrawingDimension).Text.Origin, d.GetValue("Position"))
            End Get
            Set(value As Object)
                If TypeOf d Is DrawingDimension Then DirectCast(d, DrawingDimension).Text.Origin = value Else d.SetValue("Position", value)
            End Set
        End Property
    End Class

    Public Class GeneralDimensions
        Inherits StubCollection
        Friend ReadOnly Owner As DrawingDimensions

        Friend Sub New(owner As DrawingDimensions)
            Me.Owner = owner
        End Sub

        Friend Function Keep(d As DrawingDimension, textOrigin As Point2d, intentOne As Object, intentTwo As Object, type As Object) As DrawingDimension
            If d.GetValue("Text") Is Nothing Then d.SetValue("Text", New DimensionText() With {.Dimension = d, .Origin = textOrigin?.Copy()})
            If d.GetValue("Tolerance") Is Nothing Then d.SetValue("Tolerance", New DimensionTolerance() With {.Dimension = d})
            d.SetValue("IntentOne", intentOne) : d.SetValue("IntentTwo", intentTwo)
            If TypeOf d IsNot LinearGeneralDimension AndAlso TypeOf d IsNot AngularGeneralDimension Then d.SetValue("Intent", intentOne)
            d.SetValue("DimensionType", type)
            d.SetValue("ModelValue", If(TypeOf d Is DiameterGeneralDimension, Diameter(intentOne), If(TypeOf d Is AngularGeneralDimension, Angle(intentOne, intentTwo, textOrigin), Measure(intentOne, intentTwo, type))))
            d.Owners = {Me, Owner}
            AddItem(d) : Owner.AddItem(d)
            Return d
        End Function

        ' The distance the dimension shows, in model cm: between the two intents' points (along x or y
        ' for a horizontal or vertical one), twice a point's from a centerline, or the length of the one curve.
        Private Shared Function Measure(one As Object, two As Object, type As Object) As Double
            Dim c = TryCast(TryCast(one, GeometryIntent)?.Geometry, DrawingCurve)
            Dim scale = If(TryCast(c?.Parent, DrawingView)?.Scale, 1.0)
            Dim pts = Ends(one, two)
            If pts Is Nothing Then Return 0
            Dim a = pts(0), b = pts(1)
            If type IsNot Nothing Then
                Select Case CType(type, DimensionTypeEnum)
                    Case DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kHorizontalDim : Return Math.Abs(b.X - a.X) / scale
                    Case DimensionTypeEnum.kVerticalDimensionType, DimensionTypeEnum.kVerticalDim : Return Math.Abs(b.Y - a.Y) / scale
                End Select
            End If
            Return a.DistanceTo(b) / scale
        End Function

        ' The angle between two lines (curves or centerlines), in radians: of the four about their crossing, the one
        ' the text stands in; 0 for lines that never cross.
        Private Shared Function Angle(one As Object, two As Object, textOrigin As Point2d) As Double
            Dim ends = Function(i As Object) As Point2d()
                           Dim g = TryCast(i, GeometryIntent)?.Geometry
                           If TypeOf g Is DrawingCurve Then Return {DirectCast(g, DrawingCurve).StartPoint, DirectCast(g, DrawingCurve).EndPoint}
                           If TypeOf g Is Centerline Then Return {DirectCast(g, Centerline).StartPoint, DirectCast(g, Centerline).EndPoint}
                           Return Nothing
                       End Function
            Dim l1 = ends(one), l2 = ends(two)
            If l1 Is Nothing OrElse l2 Is Nothing OrElse textOrigin Is Nothing Then Return 0
            Dim ax = l1(1).X - l1(0).X, ay = l1(1).Y - l1(0).Y, bx = l2(1).X - l2(0).X, by = l2(1).Y - l2(0).Y, cross = ax * by - ay * bx
            If Math.Abs(cross) < 0.000000001 * Math.Sqrt((ax * ax + ay * ay) * (bx * bx + by * by)) Then Return 0
            ' The crossing, and the text's place from it as s along the first line plus t along the second.
            Dim k = ((l2(0).X - l1(0).X) * by - (l2(0).Y - l1(0).Y) * bx) / cross
            Dim px = textOrigin.X - (l1(0).X + k * ax), py = textOrigin.Y - (l1(0).Y + k * ay)
            Dim s = (px * by - py * bx) / cross, t = (ax * py - ay * px) / cross
            Dim cos = (ax * bx + ay * by) / Math.Sqrt((ax * ax + ay * ay) * (bx * bx + by * by))
            Return Math.Acos(Math.Max(-1, Math.Min(1, If(s < 0 Xor t < 0, -cos, cos))))
        End Function

        ' The two points a linear dimension measures between on the sheet: its intents' points; a point and its
        ' mirror image across a centerline (symmetric); or the ends of its one curve. Nothing without them.
        Friend Shared Function Ends(one As Object, two As Object) As Point2d()
            Dim i1 = TryCast(one, GeometryIntent), i2 = TryCast(two, GeometryIntent)
            Dim c = TryCast(i1?.Geometry, DrawingCurve), axis = TryCast(i2?.Geometry, Centerline)
            If axis IsNot Nothing AndAlso i1.PointOnSheet IsNot Nothing Then
                Dim s = axis.StartPoint, e = axis.EndPoint, p = i1.PointOnSheet
                Dim ux = (e.X - s.X) / s.DistanceTo(e), uy = (e.Y - s.Y) / s.DistanceTo(e), along = (p.X - s.X) * ux + (p.Y - s.Y) * uy
                Return {p, New Point2d(2 * (s.X + along * ux) - p.X, 2 * (s.Y + along * uy) - p.Y)}
            End If
            If i2 IsNot Nothing AndAlso i1.PointOnSheet IsNot Nothing AndAlso i2.PointOnSheet IsNot Nothing Then Return {i1.PointOnSheet, i2.PointOnSheet}
            If c IsNot Nothing Then Return {c.StartPoint, c.EndPoint}
            Return Nothing
        End Function

        ' A diameter's circle across, in model cm: its model edge's circle or arc (the curve's size on the sheet
        ' may be of a scale the view had before).
        Private Shared Function Diameter(intent As Object) As Double
            Dim c = TryCast(TryCast(intent, GeometryIntent)?.Geometry, DrawingCurve)
            If c Is Nothing Then Return 0
            Dim g = TryCast(c.ModelGeometry, Edge)?.Geometry
            If TypeOf g Is Circle OrElse TypeOf g Is Arc3d Then Return 2 * CDbl(g.Radius)
            Return 2 * CDbl(If(c.GetValue("Radius"), 0.0)) / If(TryCast(c.Parent, DrawingView)?.Scale, 1.0)
        End Function

        Public Function AddLinear(textOrigin As Point2d, intentOne As Object, Optional intentTwo As Object = Nothing, Optional dimensionType As Object = Nothing,
                                  Optional arrowheadsInside As Object = Nothing, Optional dimensionStyle As Object = Nothing, Optional layer As Object = Nothing) As LinearGeneralDimension
            Return DirectCast(Keep(New LinearGeneralDimension(), textOrigin, intentOne, intentTwo, dimensionType), LinearGeneralDimension)
        End Function

        Public Function AddDiameter(textOrigin As Point2d, intent As Object, Optional arrowheadsInside As Object = Nothing, Optional singleDimensionLine As Object = Nothing,
                                    Optional dimensionStyle As Object = Nothing, Optional layer As Object = Nothing) As DiameterGeneralDimension
            Return DirectCast(Keep(New DiameterGeneralDimension(), textOrigin, intent, Nothing, Nothing), DiameterGeneralDimension)
        End Function

        Public Function AddRadius(textOrigin As Point2d, intent As Object, Optional arrowheadsInside As Object = Nothing, Optional dimensionStyle As Object = Nothing,
                                  Optional layer As Object = Nothing) As DrawingDimension
            ' Its value is the arc's radius.
            Dim d = Keep(New DrawingDimension(), textOrigin, intent, Nothing, Nothing)
            d.SetValue("ModelValue", Diameter(intent) / 2)
            Return d
        End Function

        Public Function AddAngular(textOrigin As Point2d, lineOrPointOne As Object, Optional lineOrPointTwo As Object = Nothing, Optional lineOrPointThree As Object = Nothing,
                                   Optional dimensionStyle As Object = Nothing, Optional layer As Object = Nothing) As AngularGeneralDimension
            Return DirectCast(Keep(New AngularGeneralDimension(), textOrigin, lineOrPointOne, lineOrPointTwo, Nothing), AngularGeneralDimension)
        End Function
    End Class

    Public Class OrdinateDimensionSets
        Inherits StubCollection
        Friend ReadOnly Owner As DrawingDimensions

        Friend Sub New(owner As DrawingDimensions)
            Me.Owner = owner
        End Sub

        Public Function Add(intentCollection As Object, placementPoint As Point2d, type As DimensionTypeEnum, Optional dimensionStyle As Object = Nothing,
                            Optional layer As Object = Nothing) As OrdinateDimensionSet
            Dim s As New OrdinateDimensionSet()
            s.SetValue("Members", intentCollection) : s.SetValue("Position", placementPoint?.Copy()) : s.SetValue("DimensionType", type)
            AddItem(s) : Owner.AddItem(s)
            Return s
        End Function
    End Class

    ' A member added to an ordinate set stands on its intent, as the set's other members do.
    Partial Public Class OrdinateDimensionSet
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "AddMember" OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim members = DirectCast(GetValue("Members"), IEnumerable).Cast(Of Object)().ToList()
            members.Add(args(0))
            SetValue("Members", New ObjectCollection(members))
            Return New OrdinateDimension(args(0))
        End Function
    End Class

    ' A dimension's (or thread note's) text: it shows its formatted text (a thread note its own format, when set),
    ' the value in mm for <DimensionValue/> (an angle's in degrees), formatting removed; its box is centred on its origin, as high as the drawing's text (0.35 cm) and as wide
    ' as what it shows, a character as wide as the text is high. A new formatted text changes the drawing.
    Friend Class DimensionText
        Inherits TextBox
        Friend Dimension As DrawingDimension

        Public Overrides Property FormattedText As Object
            Get
                Return MyBase.FormattedText
            End Get
            Set(value As Object)
                MyBase.FormattedText = value
                Dimension.Changed()
            End Set
        End Property

        Public Overrides Property RangeBox As Object
            Get
                Dim o = TryCast(Origin, Point2d)
                If HasValue("RangeBox") OrElse o Is Nothing Then Return MyBase.RangeBox
                Dim w = 0.35 * Text.Length / 2, h = 0.35 / 2
                Return New Box2d() With {.MinPoint = New Point2d(o.X - w, o.Y - h), .MaxPoint = New Point2d(o.X + w, o.Y + h)}
            End Get
            Set(value As Object)
                MyBase.RangeBox = value
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                Dim shown = If(TryCast(Dimension, ThreadNote)?.Shown(), If(CStr(FormattedText), "<DimensionValue/>")).Replace("<DimensionValue/>",
                    DrawingDimension.Shown(Dimension).ToString("0.##", Globalization.CultureInfo.InvariantCulture) & If(TypeOf Dimension Is AngularGeneralDimension, "°", ""))
                Return TextBoxes.Shown(shown)
            End Get
        End Property
    End Class

    Partial Public Class DrawingDimension
        Friend Owners As StubCollection() = {}

        ' The value it measured when made, in model units.
        Public ReadOnly Property ModelValue As Double
            Get
                Return CDbl(If(GetValue("ModelValue"), 0.0))
            End Get
        End Property

        ' A dimension's (or an ordinate set's) value as its text and a DXF show it: in mm, an angle's in degrees.
        Friend Shared Function Shown(d As StubObject) As Double
            Dim value = CDbl(If(d.GetValue("ModelValue"), 0.0))
            Return If(TypeOf d Is AngularGeneralDimension, value * 180 / Math.PI, value * 10)
        End Function

        ' What a radius or diameter stands on: its one intent (a linear or angular dimension has IntentOne and IntentTwo).
        Public ReadOnly Property Intent As Object
            Get
                Return GetValue("Intent")
            End Get
        End Property
        Public ReadOnly Property IntentOne As Object
            Get
                Return GetValue("IntentOne")
            End Get
        End Property
        Public ReadOnly Property IntentTwo As Object
            Get
                Return GetValue("IntentTwo")
            End Get
        End Property

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name = "Delete" AndAlso Not HasValue(name) Then
                For Each o In Owners
                    o.RemoveItem(Me)
                Next
                Return Nothing
            End If
            Return MyBase.Invoke(name, args)
        End Function

        ' Its dimension line on the sheet, where its intents and text now stand: a linear one's between the points
        ' it measures, through its text (horizontal or vertical as its type says, else parallel to them); a
        ' diameter's across its circle through the centre toward its text, a radius' from the centre to the circle
        ' toward it. An angular one's (an arc) is not drawn.
        Public ReadOnly Property DimensionLine As Object
            Get
                Dim t = TryCast(Text.Origin, Point2d)
                If t Is Nothing OrElse TypeOf Me Is AngularGeneralDimension Then Return Nothing
                If TypeOf Me Is LinearGeneralDimension Then
                    Dim pts = GeneralDimensions.Ends(IntentOne, IntentTwo)
                    If pts Is Nothing Then Return Nothing
                    Dim a = pts(0), b = pts(1), type = If(GetValue("DimensionType"), 0)
                    Select Case CType(type, DimensionTypeEnum)
                        Case DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kHorizontalDim : Return New LineSegment2d() With {.StartPoint = New Point2d(a.X, t.Y), .EndPoint = New Point2d(b.X, t.Y)}
                        Case DimensionTypeEnum.kVerticalDimensionType, DimensionTypeEnum.kVerticalDim : Return New LineSegment2d() With {.StartPoint = New Point2d(t.X, a.Y), .EndPoint = New Point2d(t.X, b.Y)}
                    End Select
                    Dim l = a.DistanceTo(b)
                    If l < 0.000001 Then Return Nothing
                    Dim nx = -(b.Y - a.Y) / l, ny = (b.X - a.X) / l, off = (t.X - a.X) * nx + (t.Y - a.Y) * ny
                    Return New LineSegment2d() With {.StartPoint = New Point2d(a.X + off * nx, a.Y + off * ny), .EndPoint = New Point2d(b.X + off * nx, b.Y + off * ny)}
                End If
                Dim c = TryCast(TryCast(Intent, GeometryIntent)?.Geometry, DrawingCurve)
                If c?.CenterPoint Is Nothing Then Return Nothing
                Dim ctr = c.CenterPoint, r = CDbl(If(c.GetValue("Radius"), 0.0)), d = ctr.DistanceTo(t)
                Dim ux = If(d < 0.000001, 1.0, (t.X - ctr.X) / d), uy = If(d < 0.000001, 0.0, (t.Y - ctr.Y) / d)
                Dim back = If(TypeOf Me Is DiameterGeneralDimension, r, 0.0)
                Return New LineSegment2d() With {.StartPoint = New Point2d(ctr.X - back * ux, ctr.Y - back * uy), .EndPoint = New Point2d(ctr.X + r * ux, ctr.Y + r * uy)}
            End Get
        End Property

        ' A change of its text or tolerance is a change of its drawing (a thread note's: its curve's view's).
        Friend Sub Changed()
            Dim drawing = If(Owners.OfType(Of DrawingDimensions)().FirstOrDefault()?.Sheet, TryCast(TryCast(GetValue("Curve"), DrawingCurve)?.Parent, DrawingView)?.Sheet)?.Owner
            If drawing IsNot Nothing Then drawing.Dirty = True
        End Sub
    End Class

    ' A tolerance (a parameter's, a dimension's) is the default one until set anew.
    Partial Public Class Tolerance
        Public Sub New()
            SetValue("ToleranceType", ToleranceTypeEnum.kDefaultTolerance)
        End Sub
    End Class

    ' A dimension's tolerance: set anew, it changes the drawing.
    Friend Class DimensionTolerance
        Inherits Tolerance
        Friend Dimension As DrawingDimension

        Public Overrides Function SetToDefault(ParamArray args As Object()) As Object
            MyBase.SetToDefault(args) : Dimension.Changed()
            Return Nothing
        End Function
        Public Overrides Function SetToDeviation(ParamArray args As Object()) As Object
            MyBase.SetToDeviation(args) : Dimension.Changed()
            Return Nothing
        End Function
        Public Overrides Function SetToFits(ParamArray args As Object()) As Object
            MyBase.SetToFits(args) : Dimension.Changed()
            Return Nothing
        End Function
        Public Overrides Function SetToSymmetric(ParamArray args As Object()) As Object
            MyBase.SetToSymmetric(args) : Dimension.Changed()
            Return Nothing
        End Function
    End Class

    ' Hole tables of a sheet, placed where asked (their top-left corner), each on its view: a row per
    ' hole the view shows (a circle of a hole feature's edge, seen end-on), or per selected hole curve or
    ' centermark.
    Public Class HoleTables
        Inherits StubCollection
        Friend Sheet As Sheet

        Default Public Shadows ReadOnly Property Item(index As Object) As HoleTable
            Get
                Return DirectCast(MyBase.Item(index), HoleTable)
            End Get
        End Property

        Friend Function Make(parentView As Object, placementPoint As Point2d, holeTableStyle As Object, layer As Object) As HoleTable
            Dim t As New HoleTable()
            t.ParentView = parentView : t.Position = placementPoint.Copy() : t.SetValue("Style", holeTableStyle) : t.Layer = layer
            t.SetValue("Owner", Me) : t.Application = Sheet?.Owner?.App
            t.HoleTableRows = New HoleTableRows() With {.Table = t}
            Dim columns As New StubCollection()
            For Each c In {Tuple.Create(HolePropertyEnum.kHoleTagHoleProperty, "HOLE"), Tuple.Create(HolePropertyEnum.kXDimHoleProperty, "XDIM"),
                           Tuple.Create(HolePropertyEnum.kYDimHoleProperty, "YDIM"), Tuple.Create(HolePropertyEnum.kDescriptionHoleProperty, "DESCRIPTION")}
                Dim col As New HoleTableColumn() With {.Table = t, .Title = c.Item2}
                col.SetValue("PropertyType", c.Item1)
                columns.AddItem(col)
            Next
            t.SetValue("HoleTableColumns", columns)
            AddItem(t)
            Return t
        End Function

        Public Function Add(parentView As Object, placementPoint As Point2d, Optional holeTableStyle As Object = Nothing, Optional layer As Object = Nothing) As HoleTable
            Dim t = Make(parentView, placementPoint, holeTableStyle, layer)
            Dim view = TryCast(parentView, DrawingView)
            If view IsNot Nothing Then ListHoles(t, view)
            Return t
        End Function

        Friend Shared Sub ListHoles(t As HoleTable, view As DrawingView)
            Dim seen As New List(Of Point2d)
            For Each c As DrawingCurve In view.Curves()
                If CType(c.ProjectedCurveType, Curve2dTypeEnum) <> Curve2dTypeEnum.kCircleCurve2d OrElse HoleTable.HoleOf(c) Is Nothing Then Continue For
                ' A hole's two rims are one circle in the view: listed once.
                If seen.Any(Function(p) p.DistanceTo(c.CenterPoint) < 0.000001) Then Continue For
                seen.Add(c.CenterPoint)
                t.HoleTableRows.Add(c)
            Next
        End Sub

        Public Function AddSelected(selection As Object, placementPoint As Point2d, Optional holeTableStyle As Object = Nothing, Optional layer As Object = Nothing) As HoleTable
            Dim view As Object = Nothing, holes As New List(Of Object)
            For Each s In DirectCast(selection, IEnumerable)
                Dim c = TryCast(If(TryCast(s, GeometryIntent)?.Geometry, s), DrawingCurve)
                If c IsNot Nothing Then
                    If view Is Nothing Then view = c.Parent
                    holes.Add(c)
                ElseIf TypeOf s Is Centermark Then
                    ' A centre mark's view: the one it was put in on a work feature, or its intent's curve's.
                    If view Is Nothing Then view = If(TryCast(s, WorkFeatureCentermark)?.View, TryCast(TryCast(TryCast(s.AttachedEntity, GeometryIntent)?.Geometry, DrawingCurve)?.Parent, DrawingView))
                    holes.Add(s)
                End If
            Next
            Dim t = Make(view, placementPoint, holeTableStyle, layer)
            t.SetValue("Selection", selection)
            For Each h In holes
                t.HoleTableRows.Add(h)
            Next
            Return t
        End Function
    End Class

    ' A row per hole: its tag (a letter per description, numbered), X and Y from the view's origin
    ' indicator in mm (or from the view's lower-left corner), and the hole's description.
    Partial Public Class HoleTableRows
        Friend Table As HoleTable

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "Add" OrElse Table Is Nothing OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim hole = args(0)
            Dim curve = TryCast(hole, DrawingCurve)
            Dim view = If(TryCast(curve?.Parent, DrawingView), TryCast(Table.ParentView, DrawingView))
            Dim centre As Point2d = If(curve IsNot Nothing, curve.CenterPoint, TryCast(TryCast(hole, Centermark)?.Position, Point2d))
            If centre Is Nothing Then Throw New ArgumentException("Not a hole.")
            Dim scale = If(view?.Scale, 1.0), zero = Origin(view)
            ' A centre mark is no hole: it has no description.
            Dim desc = If(curve Is Nothing, "", Description(HoleTable.HoleOf(curve), CDbl(If(curve.GetValue("Radius"), 0.0)) * 2 / scale))
            Dim descOf = Function(r As HoleTableRow) Table.Cell(r, HolePropertyEnum.kDescriptionHoleProperty)
            Dim same = Items.Cast(Of HoleTableRow)().FirstOrDefault(Function(r) descOf(r) = desc)
            Dim letter = If(same Is Nothing, ChrW(AscW("A"c) + Items.Cast(Of HoleTableRow)().Select(descOf).Distinct().Count()).ToString(), CStr(same.HoleTag.Text).Substring(0, 1))
            ' The tag stands beside its hole, up-right of it: its hole's radius and 0.1 cm off the centre.
            Dim off = (If(curve Is Nothing, 0.0, CDbl(If(curve.GetValue("Radius"), 0.0))) + 0.1) / Math.Sqrt(2)
            Dim tag As New SheetHoleTag() With {.Text = letter & (Items.Cast(Of HoleTableRow)().Count(Function(r) descOf(r) = desc) + 1), .Position = New Point2d(centre.X + off, centre.Y + off), .ShowLeader = False}
            Dim row As New HoleTableRow() With {.Parent = Table, .ReferencedHole = hole, .HoleTag = tag, .Height = 0.5}
            Dim mm = Function(v As Double) (v * 10).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            Dim cells As New Dictionary(Of HolePropertyEnum, String) From {{HolePropertyEnum.kHoleTagHoleProperty, CStr(tag.Text)},
                {HolePropertyEnum.kXDimHoleProperty, mm((centre.X - zero.X) / scale)}, {HolePropertyEnum.kYDimHoleProperty, mm((centre.Y - zero.Y) / scale)},
                {HolePropertyEnum.kDescriptionHoleProperty, desc}}
            ' A cell per column, in the columns' order.
            For Each col As HoleTableColumn In Table.Columns()
                row.AddItem(New HoleTableCell() With {.Text = cells(CType(col.PropertyType, HolePropertyEnum))})
            Next
            AddItem(row)
            Return row
        End Function

        ' The model's 0,0 on the sheet: the origin indicator's point moved by its offset.
        Private Shared Function Origin(view As DrawingView) As Point2d
            If view Is Nothing Then Return New Point2d()
            If Not view.HasOriginIndicator Then Return New Point2d(view.Left, view.Top - view.Height)
            Dim o = view.OriginIndicator, p = DirectCast(DirectCast(o.Intent, GeometryIntent).PointOnSheet, Point2d)
            Return New Point2d(p.X + o.RelativeX * view.Scale, p.Y + o.RelativeY * view.Scale)
        End Function

        Private Shared Function Description(hole As HoleFeature, diameter As Double) As String
            Dim inv = Globalization.CultureInfo.InvariantCulture
            If hole IsNot Nothing Then diameter = CDbl(hole.HoleDiameter.Value)
            Dim text = "Ø" & (diameter * 10).ToString("0.##", inv)
            If hole Is Nothing Then Return text
            If hole.ExtentType = PartFeatureExtentEnum.kThroughAllExtent Then Return text & " THRU"
            Return text & " x " & (CDbl(DirectCast(hole.Extent, DistanceExtent).Distance.Value) * 10).ToString("0.##", inv)
        End Function
    End Class

    ' A hole's tag: its text's box stands up-right of its position (a character as wide as the text is
    ' high, 0.35 cm) and goes where the tag goes.
    Friend Class SheetHoleTag
        Inherits HoleTag

        Public Overrides Property RangeBox As Object
            Get
                Dim p = DirectCast(Position, Point2d)
                Return New Box2d() With {.MinPoint = New Point2d(p.X, p.Y), .MaxPoint = New Point2d(p.X + 0.35 * CStr(Text).Length, p.Y + 0.35)}
            End Get
            Set(value As Object)
                Throw New InvalidOperationException("A hole tag's box is where its text stands.")
            End Set
        End Property
    End Class

    ' A cell shows its formatted text; its Text reads that without the formatting (a line break
    ' <Br/> as a new line, entities as their characters), and a new Text is kept as formatted text.
    Partial Public Class HoleTableCell
        Public Property Text As String
            Get
                Dim shown = System.Text.RegularExpressions.Regex.Replace(If(CStr(FormattedText), ""), "<Br\s*/>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Return Net.WebUtility.HtmlDecode(TextBoxes.Shown(shown))
            End Get
            Set(value As String)
                FormattedText = If(value, "").Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(vbCrLf, "<Br/>").Replace(vbLf, "<Br/>")
            End Set
        End Property
    End Class

    ' A column: what it shows, under its title; Reposition moves it (and its cells) before or after
    ' the column at the index given.
    Partial Public Class HoleTableColumn
        Friend Table As HoleTable
        Public Property Title As String = ""

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "Reposition" OrElse Table Is Nothing OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim was = Table.Columns(), order = was.ToList(), anchor = was(CInt(args(0)) - 1)
            order.Remove(Me)
            order.Insert(If(anchor Is Me, was.IndexOf(Me), order.IndexOf(anchor) + If(args.Length < 2 OrElse CBool(args(1)), 0, 1)), Me)
            Table.SetValue("HoleTableColumns", New StubCollection(order))
            For Each r As HoleTableRow In Table.HoleTableRows
                r.Arrange(order.Select(Function(c) was.IndexOf(c)).ToList())
            Next
            Return Nothing
        End Function
    End Class

    Partial Public Class HoleTableRow
        ' The cells taken again in the order of their old places given.
        Friend Sub Arrange(places As List(Of Integer))
            Dim cells = Items.ToList()
            Items.Clear()
            Items.AddRange(places.Select(Function(i) cells(i)))
        End Sub
    End Class

    Partial Public Class HoleTable
        ' The hole feature behind a drawing curve, through its edge's faces.
        Friend Shared Function HoleOf(curve As DrawingCurve) As HoleFeature
            Dim e = TryCast(curve?.ModelGeometry, Edge)
            If e Is Nothing Then Return Nothing
            For Each f As Face In e.Faces
                If TypeOf f.CreatedByFeature Is HoleFeature Then Return DirectCast(f.CreatedByFeature, HoleFeature)
            Next
            Return Nothing
        End Function

        Friend Function Columns() As List(Of HoleTableColumn)
            Return DirectCast(HoleTableColumns(), StubCollection).Cast(Of HoleTableColumn)().ToList()
        End Function

        ' A row's text in the column showing that property.
        Friend Function Cell(row As HoleTableRow, prop As HolePropertyEnum) As String
            Dim i = Columns().FindIndex(Function(c) CType(c.PropertyType, HolePropertyEnum) = prop)
            Return If(i < 0 OrElse i >= row.Count, "", CStr(row(i + 1).Text))
        End Function

        ' From the top-left corner: a title row and a header row, then a row per hole; 2.5 cm per column.
        Friend Function Extent() As Box2d
            Dim p = DirectCast(Position, Point2d), rows = HoleTableRows.Cast(Of HoleTableRow)().Sum(Function(r) CDbl(r.Height))
            Dim columns = DirectCast(HoleTableColumns(), StubCollection).Count
            Return New Box2d() With {.MinPoint = New Point2d(p.X, p.Y - 1.0 - rows), .MaxPoint = New Point2d(p.X + 2.5 * columns, p.Y)}
        End Function

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name = "Delete" AndAlso Not HasValue(name) Then TryCast(GetValue("Owner"), StubCollection)?.RemoveItem(Me) : Return Nothing
            If name = "Export" AndAlso Not HasValue(name) Then Export(CStr(args(0)), If(args.Length > 2, TryCast(args(2), NameValueMap), Nothing)) : Return Nothing
            If name = "MatchCustomHoles" AndAlso Not HasValue(name) Then MatchCustomHoles(DirectCast(args(0), IEnumerable)) : Return Nothing
            Return MyBase.Invoke(name, args)
        End Function

        ' Custom holes (centre marks) made the same: each tag given takes the first one's text, in its
        ' row's tag cell too. A tag of a row that is no centre mark's is refused.
        Private Sub MatchCustomHoles(holeTags As IEnumerable)
            Dim tags = holeTags.Cast(Of HoleTag)().ToList()
            Dim rows = tags.Select(Function(t) HoleTableRows.Cast(Of HoleTableRow)().FirstOrDefault(Function(r) r.HoleTag Is t)).ToList()
            If rows.Any(Function(r) Not TypeOf r?.ReferencedHole Is Centermark) Then Throw New ArgumentException("A hole tag given is no centre mark's.")
            Dim i = Columns().FindIndex(Function(c) CType(c.PropertyType, HolePropertyEnum) = HolePropertyEnum.kHoleTagHoleProperty)
            For Each r In rows
                r.HoleTag.Text = tags(0).Text
                If i >= 0 AndAlso i < r.Count Then DirectCast(r(i + 1), HoleTableCell).Text = CStr(tags(0).Text)
            Next
        End Sub

        ' A CSV file: the title (when IncludeTitle is on), the columns' titles, then a row per hole in
        ' the columns' order, each field quoted; X and Y with the decimal comma of the users' Polish export.
        Private Sub Export(fileName As String, options As NameValueMap)
            Dim columns = Me.Columns(), lines As New List(Of String)
            Dim quote = Function(t As String) """" & If(t, "").Replace("""", """""") & """"
            If options IsNot Nothing AndAlso CBool(If(options.Value("IncludeTitle"), False)) Then lines.Add(quote(CStr(Title)))
            lines.Add(String.Join(",", columns.Select(Function(c) quote(c.Title))))
            For Each r As HoleTableRow In HoleTableRows
                lines.Add(String.Join(",", columns.Select(Function(c, i)
                                                              Dim text = CStr(r(i + 1).Text), p = CType(c.PropertyType, HolePropertyEnum)
                                                              Return quote(If(p = HolePropertyEnum.kXDimHoleProperty OrElse p = HolePropertyEnum.kYDimHoleProperty, text.Replace(".", ","), text))
                                                          End Function)))
            Next
            IO.File.WriteAllLines(fileName, lines, Text.Encoding.Default)
        End Sub
    End Class

    ' A parts list's height grows with its visible rows (0.5 cm each, under a title and a header row),
    ' its width is its columns'; it hangs from its position, the top-right corner.
    Partial Public Class PartsList
        Friend Function Extent() As Box2d
            Dim p = DirectCast(Position, Point2d)
            Dim rows = DirectCast(PartsListRows(), StubCollection).Cast(Of PartsListRow)().Count(Function(r) CBool(r.Visible))
            Dim width = DirectCast(PartsListColumns(), StubCollection).Cast(Of PartsListColumn)().Sum(Function(c) CDbl(c.Width))
            Return New Box2d() With {.MinPoint = New Point2d(p.X - width, p.Y - 1.0 - 0.5 * rows), .MaxPoint = New Point2d(p.X, p.Y)}
        End Function

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If HasValue(name) Then Return MyBase.Invoke(name, args)
            Select Case name
                Case "Delete" : TryCast(GetValue("Owner"), StubCollection)?.RemoveItem(Me) : Return Nothing
                Case "Sort"
                    ' By the column of that title, ascending or not (the second argument).
                    Dim columns = DirectCast(GetValue("PartsListColumns"), StubCollection).Cast(Of PartsListColumn)().ToList()
                    Dim i = columns.FindIndex(Function(c) c.Title = CStr(args(0))) + 1
                    If i = 0 Then Throw New ArgumentException("No column " & CStr(args(0)))
                    Dim rows = DirectCast(GetValue("PartsListRows"), StubCollection).Cast(Of PartsListRow)().OrderBy(Function(r) CStr(r(i).Value), StringComparer.CurrentCulture).ToList()
                    If args.Length > 1 AndAlso args(1) IsNot Nothing AndAlso Not CBool(args(1)) Then rows.Reverse()
                    SetValue("PartsListRows", New StubCollection(rows))
                    Return Nothing
            End Select
            Return MyBase.Invoke(name, args)
        End Function
    End Class

    ' A column: its title and what it shows (an iProperty by its set's id and its own id, or a quantity).
    Partial Public Class PartsListColumn
        Public Property Title As String = ""
        Friend FormatId As String = ""
        Friend PropertyId As Long

        Public Sub GetFilePropertyId(ByRef formatId As String, ByRef propertyId As Long)
            formatId = Me.FormatId : propertyId = Me.PropertyId
        End Sub
    End Class

    Public Class PartsListCell
        Inherits StubObject
        Public Property Value As String = ""
    End Class

    ' A parts list placed where asked, of the view's assembly (or the model given): a row per item of
    ' its structured BOM (parts only for another level), with part number, quantity and material.
    Partial Public Class PartsLists
        Default Public Shadows ReadOnly Property Item(index As Object) As PartsList
            Get
                Return DirectCast(MyBase.Item(index), PartsList)
            End Get
        End Property

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "Add" OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim l As New PartsList()
            Dim p = DirectCast(args(1), Point2d).Copy()
            l.SetValue("ParentView", args(0)) : l.Position = p : l.SetValue("Owner", Me) : l.SetValue("Level", args(2))
            l.DataTextStyle = New TextStyle()
            Dim columns As New StubCollection()
            For Each c In {Tuple.Create("Part Number", PropertyTypeEnum.kFileProperty), Tuple.Create("QTY", PropertyTypeEnum.kItemQuantityPartsListProperty),
                           Tuple.Create("Material", PropertyTypeEnum.kMaterialPartsListProperty)}
                Dim col As New PartsListColumn() With {.Title = c.Item1, .PropertyType = c.Item2, .Width = 2.5}
                If c.Item2 = PropertyTypeEnum.kFileProperty Then col.FormatId = "{32853F0F-3444-11d1-9E93-0060B03C1CA6}" : col.PropertyId = 5
                columns.AddItem(col)
            Next
            l.SetValue("PartsListColumns", columns)
            Dim doc = If(TryCast(args(0), DrawingView)?.ReferencedDocument, TryCast(args(0), Document))
            Dim def = TryCast(TryCast(doc, AssemblyDocument)?.ComponentDefinition, ComponentDefinition)
            Dim rows As New StubCollection()
            If def IsNot Nothing Then
                Dim level = If(args.Length > 2 AndAlso args(2) IsNot Nothing, CType(args(2), PartsListLevelEnum), PartsListLevelEnum.kStructured)
                Dim bom As New BOMView(def, If(level = PartsListLevelEnum.kStructured, BOMViewTypeEnum.kStructuredBOMViewType, BOMViewTypeEnum.kPartsOnlyBOMViewType))
                For Each b As BOMRow In bom.BOMRows
                    Dim d = DirectCast(b.ComponentDefinitions(1), ComponentDefinition).Document
                    Dim row As New PartsListRow() With {.Visible = True, .Ballooned = False}
                    row.SetValue("ReferencedRows", New StubCollection({New DrawingBOMRow() With {.BOMRow = b}}))
                    row.SetValue("ReferencedFiles", New FileDescriptorsEnumerator({New FileDescriptor(doc, d.FullFileName)}))
                    For Each c In {"Part Number", "Item QTY", "Material"}
                        row.AddItem(New PartsListCell() With {.Value = If(c = "Item QTY", CStr(b.ItemQuantity), BOMView.CellText(b, d, c))})
                    Next
                    rows.AddItem(row)
                Next
            End If
            l.SetValue("PartsListRows", rows)
            AddItem(l)
            Return l
        End Function
    End Class
End Namespace
