Imports EVTAVO
Imports Inventor

''' <summary>
''' The section-view hole dimensioning of ROBO DRAW (WymiarowaniePrzekrojowNowe running
''' RoboSectionHoleDimensionEngine and its layout engine), on a stand-in section view whose hole
''' edges the test draws. Scale 1, sheet cm.
''' A hole seen in a horizontal section: the walls run down the sheet, its rims show as lines
''' across it.
''' </summary>
Public Class SectionDimensionTests

    ''' <summary>Dimensions made by the stand-in sheet; their value is measured on the drawn curves.</summary>
    Public Class FakeDimension
        Inherits DrawingDimension
        Public Property ModelValue As Double
        Public Property Kind As String
        Public Property Deleted As Boolean
        Public Sub New(kind As String, value As Double, origin As Point2d)
            Me.Kind = kind
            ModelValue = value
            Text = New FakeText With {.Origin = origin}
        End Sub
        Public Sub Delete()
            Deleted = True
        End Sub
    End Class

    Public Class FakeText
        Public Property Origin As Point2d
        Public Property FormattedText As String = "<DimensionValue/>"
        Public ReadOnly Property RangeBox As Box2d
            Get
                Return New Box2d With {.MinPoint = New Point2d(Origin.X - 0.5, Origin.Y - 0.2), .MaxPoint = New Point2d(Origin.X + 0.5, Origin.Y + 0.2)}
            End Get
        End Property
    End Class

    Public Class FakeGeneralDimensions
        Public ReadOnly Created As New List(Of FakeDimension)
        ' What Inventor would measure, when a test wants it to differ from the drawing.
        Public MeasureOverride As Double = Double.NaN

        Public Function AddLinear(textOrigin As Point2d, intent1 As Object, Optional intent2 As Object = Nothing, Optional dimType As Object = Nothing) As FakeDimension
            Dim value As Double
            If dimType IsNot Nothing AndAlso CType(dimType, DimensionTypeEnum) = DimensionTypeEnum.kSymmetricDimensionType Then
                ' Wall to axis, shown doubled: the distance of the wall point from the centerline, twice.
                Dim p As Point2d = PointOf(intent1)
                Dim cl As Centerline = CType(intent2.Geometry, Centerline)
                Dim a As Point2d = cl.StartPoint, b As Point2d = cl.EndPoint
                value = 2 * Math.Abs((b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X)) / a.DistanceTo(b)
            ElseIf intent2 Is Nothing Then
                Dim c As DrawingCurve = CType(intent1.Geometry, DrawingCurve)
                value = Measure(CType(c.StartPoint, Point2d), CType(c.EndPoint, Point2d), dimType)
            Else
                value = Measure(PointOf(intent1), PointOf(intent2), dimType)
            End If
            Return Add("linear", value, textOrigin)
        End Function

        Public Function AddDiameter(textOrigin As Point2d, intent As Object) As FakeDimension
            Return Add("diameter", 0, textOrigin)
        End Function

        Public Function AddAngular(textOrigin As Point2d, intent1 As Object, intent2 As Object) As FakeDimension
            Return Add("angular", 0, textOrigin)
        End Function

        Private Function Add(kind As String, value As Double, origin As Point2d) As FakeDimension
            Dim d As New FakeDimension(kind, If(Double.IsNaN(MeasureOverride), value, MeasureOverride), origin)
            Created.Add(d)
            Return d
        End Function

        Private Shared Function PointOf(intent As Object) As Point2d
            If intent.PointOnSheet IsNot Nothing Then Return CType(intent.PointOnSheet, Point2d)
            Return CType(CType(intent.Geometry, DrawingCurve).MidPoint, Point2d)
        End Function

        Private Shared Function Measure(a As Point2d, b As Point2d, dimType As Object) As Double
            If dimType IsNot Nothing AndAlso CType(dimType, DimensionTypeEnum) = DimensionTypeEnum.kHorizontalDimensionType Then Return Math.Abs(a.X - b.X)
            If dimType IsNot Nothing AndAlso CType(dimType, DimensionTypeEnum) = DimensionTypeEnum.kVerticalDimensionType Then Return Math.Abs(a.Y - b.Y)
            Return a.DistanceTo(b)
        End Function
    End Class

    Public Class FakeDrawingDimensions
        Inherits StubCollection
        Public ReadOnly Property GeneralDimensions As New FakeGeneralDimensions()
    End Class

    Public Class FakeExtent
        Public Property Distance As Parameter
    End Class

    ''' <summary>Thread data of a tapped hole; diameters in mm as Inventor gives them.</summary>
    Public Class FakeTapInfo
        Public Property MinorDiameterMin As Double
        Public Property MajorDiameterMax As Double
        Public Property ThreadDepth As Parameter
        Public Property FullThreadDepth As Boolean
        Public Property ThreadDesignation As String = "M10x1.5"
    End Class

    Public Class FakeThreadNotes
        Public ReadOnly Created As New List(Of Object)
        Public Function Add(textOrigin As Point2d, curve As Object, Optional useDefault As Boolean = False) As FakeDimension
            Dim note As New FakeDimension("thread", 0, textOrigin)
            Created.Add(curve)
            Return note
        End Function
    End Class

    Public Class FakeNotes
        Public ReadOnly Property HoleThreadNotes As New FakeThreadNotes()
    End Class

    Private ReadOnly app As New Inventor.Application()
    Private ReadOnly dims As New FakeDrawingDimensions()
    Private ReadOnly sheet As New Sheet()
    Private ReadOnly view As New DrawingView() With {.Name = "A", .Scale = 1.0, .Position = New Point2d(5, 6)}

    Public Sub New()
        sheet.SetValue("DrawingDimensions", dims)
        sheet.SetValue("CreateGeometryIntent", New Func(Of Object(), Object)(
            Function(a) New GeometryIntent() With {.Geometry = a(0), .PointOnSheet = If(a.Length > 1, CType(a(1), Point2d), Nothing)}))
        view.SetValue("DrawingCurves", New DrawingCurvesEnumerator())
    End Sub

    Private Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As DrawingCurve
        Dim c As New DrawingCurve()
        c.SetValue("StartPoint", New Point2d(x1, y1))
        c.SetValue("EndPoint", New Point2d(x2, y2))
        c.SetValue("MidPoint", New Point2d((x1 + x2) / 2, (y1 + y2) / 2))
        c.ProjectedCurveType = DrawingCurveTypeEnum.kLineSegmentCurve
        CType(view.DrawingCurves, DrawingCurvesEnumerator).AddItem(c)
        Return c
    End Function

    Private Shared Function Param(value As Double) As Parameter
        Return New Parameter() With {.Value = value}
    End Function

    ''' <summary>A drilled hole Ø1; blind 2 deep when depth is given, else through all.</summary>
    Private Shared Function DrilledHole(name As String, Optional depth As Double = 0) As HoleFeature
        Dim h As New HoleFeature()
        h.Name = name
        h.HoleType = HoleTypeEnum.kDrilledHole
        h.HoleDiameter = Param(1.0)
        h.Tapped = False
        If depth > 0 Then
            h.ExtentType = PartFeatureExtentEnum.kDistanceExtent
            h.Extent = New FakeExtent With {.Distance = Param(depth)}
        Else
            h.ExtentType = PartFeatureExtentEnum.kThroughAllExtent
        End If
        Return h
    End Function

    ''' <summary>The edges of a Ø1 hole from y=8 down to y=6 on axis x=5: two walls and two rims.</summary>
    Private Function HoleCurves(hole As HoleFeature, map As Dictionary(Of DrawingCurve, HoleFeature)) As HashSet(Of DrawingCurve)
        Dim curves As New HashSet(Of DrawingCurve) From {
            Line(4.5, 8, 5.5, 8), Line(4.5, 8, 4.5, 6), Line(5.5, 8, 5.5, 6), Line(4.5, 6, 5.5, 6)}
        For Each c In curves
            map(c) = hole
        Next
        Return curves
    End Function

    Private Function Run(engine As RoboSectionHoleDimensionEngine, hole As HoleFeature) As List(Of FakeDimension)
        Dim map As New Dictionary(Of DrawingCurve, HoleFeature)
        Dim curves = HoleCurves(hole, map)
        engine.ProcessHoles(curves, sheet, view, True, 1.0, map, Nothing)
        Return dims.GeneralDimensions.Created.Where(Function(d) Not d.Deleted).ToList()
    End Function

    <Fact>
    Public Sub RoboDrawSections_BlindHoleGetsDiameterAcrossAndDepthAlongTheWall()
        view.ViewType = DrawingViewTypeEnum.kSectionDrawingViewType
        sheet.DrawingViews.AddItem(view)
        Dim hole = DrilledHole("Otwór1", 2.0)
        ' The hole's edges lie on faces the hole made; the part's outline does not.
        For Each c In HoleCurves(hole, New Dictionary(Of DrawingCurve, HoleFeature))
            Dim face As New Face()
            face.CreatedByFeature = hole
            Dim faces As New Faces()
            faces.AddItem(face)
            Dim edge As New Edge()
            edge.SetValue("Faces", faces)
            c.ModelGeometry = edge
        Next
        Line(0, 8, 10, 8)

        Call New WymiarowaniePrzekrojowNowe(sheet, app).UruchomWymiarowanie()

        Dim made = dims.GeneralDimensions.Created.Where(Function(d) Not d.Deleted).ToList()
        Assert.Equal(2, made.Count)
        Dim diameter = made.Single(Function(d) CType(d.Text, FakeText).FormattedText.StartsWith("Ø"))
        Assert.Equal(1.0, diameter.ModelValue, 6)
        Dim depth = made.Single(Function(d) Not CType(d.Text, FakeText).FormattedText.StartsWith("Ø"))
        Assert.Equal(2.0, depth.ModelValue, 6)
    End Sub

    <Fact>
    Public Sub ThroughHole_GetsNoDepth_AndEachStepOnlyOncePerHole()
        Dim engine As New RoboSectionHoleDimensionEngine(app)
        Dim made = Run(engine, DrilledHole("Otwór2"))
        Assert.Single(made)
        Assert.Equal(1.0, made(0).ModelValue, 6)

        ' The same hole met again (another bucket or view) gets no second diameter.
        Dim again = Run(engine, DrilledHole("Otwór2"))
        Assert.Single(again)
    End Sub

    <Fact>
    Public Sub HoleWithoutRimLines_TakesItsDiameterFromAWallToTheAxisCenterline()
        Dim axis As New Centerline()
        axis.StartPoint = New Point2d(3, 7) : axis.EndPoint = New Point2d(7, 7) : axis.Visible = True
        sheet.Centerlines.AddItem(axis)
        Dim hole = DrilledHole("Otwór5")
        ' A Ø1 hole lying along its axis centerline: two walls half a diameter either side of it and
        ' its rims seen edge-on, but no line across it that a diameter could take.
        Dim curves As New HashSet(Of DrawingCurve) From {
            Line(4, 7.5, 6, 7.5), Line(4, 6.5, 6, 6.5), Line(4, 6.5, 4, 7.5), Line(6, 6.5, 6, 7.5)}

        Call New RoboSectionHoleDimensionEngine(app).ProcessHoles(curves, sheet, view, True, 1.0, curves.ToDictionary(Function(c) c, Function(c) hole), Nothing)

        Dim made = dims.GeneralDimensions.Created.Where(Function(d) Not d.Deleted).ToList()
        Assert.Single(made)
        Assert.Equal(1.0, made(0).ModelValue, 6)
        Assert.Equal("Ø<DimensionValue/>", CType(made(0).Text, FakeText).FormattedText)
    End Sub

    <Fact>
    Public Sub CounterboreThroughHole_GetsRecessDepthAndBothDiameters_ButNoHoleDepth()
        Dim h As New HoleFeature()
        h.Name = "Pogłębienie1"
        h.HoleType = HoleTypeEnum.kCounterBoreHole
        h.HoleDiameter = Param(1.0)
        h.CBoreDiameter = Param(2.0)
        h.CBoreDepth = Param(1.0)
        h.ExtentType = PartFeatureExtentEnum.kThroughAllExtent
        ' Counterbore Ø2 1 deep from y=8, then the Ø1 hole down to y=5.
        Dim curves As New HashSet(Of DrawingCurve) From {
            Line(4, 8, 6, 8), Line(4, 8, 4, 7), Line(6, 8, 6, 7), Line(4, 7, 6, 7),
            Line(4.5, 7, 5.5, 7), Line(4.5, 7, 4.5, 5), Line(5.5, 7, 5.5, 5), Line(4.5, 5, 5.5, 5)}
        Dim map = curves.ToDictionary(Function(c) c, Function(c) h)

        Call New RoboSectionHoleDimensionEngine(app).ProcessHoles(curves, sheet, view, True, 1.0, map, Nothing)

        Dim made = dims.GeneralDimensions.Created.Where(Function(d) Not d.Deleted).ToList()
        Assert.Equal({1.0, 1.0, 2.0}, made.Select(Function(d) Math.Round(d.ModelValue, 6)).OrderBy(Function(v) v).ToArray())
        Assert.Equal(1.0, made.Single(Function(d) CType(d.Text, FakeText).FormattedText.StartsWith("Ø")).ModelValue, 6)
    End Sub

    <Fact>
    Public Sub TappedBlindHole_GetsThreadNoteAndThreadDepth_BesideDrillDiameterAndDepth()
        Dim notes As New FakeNotes()
        sheet.DrawingNotes = notes
        Dim h = DrilledHole("Gwint1", 2.0)
        h.Tapped = True
        h.TapInfo = New FakeTapInfo With {.MinorDiameterMin = 8.5, .MajorDiameterMax = 10, .ThreadDepth = Param(1.5)}
        ' M10 thread 1.5 deep over a Ø8.5 drilling 2 deep.
        Dim threadLine = Line(4.5, 8, 5.5, 8)
        Dim curves As New HashSet(Of DrawingCurve) From {
            threadLine, Line(4.5, 8, 4.5, 6.5), Line(5.5, 8, 5.5, 6.5), Line(4.5, 6.5, 5.5, 6.5),
            Line(4.575, 8, 4.575, 6), Line(5.425, 8, 5.425, 6), Line(4.575, 6, 5.425, 6)}
        Dim map = curves.ToDictionary(Function(c) c, Function(c) h)

        Call New RoboSectionHoleDimensionEngine(app).ProcessHoles(curves, sheet, view, True, 1.0, map, Nothing)

        Assert.Equal({threadLine}, notes.HoleThreadNotes.Created.ToArray())
        Dim made = dims.GeneralDimensions.Created.Where(Function(d) Not d.Deleted).ToList()
        Assert.Equal({0.85, 1.5, 2.0}, made.Select(Function(d) Math.Round(d.ModelValue, 6)).OrderBy(Function(v) v).ToArray())

        ' A thread through the whole hole gets its note but no thread depth.
        Dim through = DrilledHole("Gwint2", 2.0)
        through.Tapped = True
        through.TapInfo = New FakeTapInfo With {.MinorDiameterMin = 8.5, .MajorDiameterMax = 10, .ThreadDepth = Param(1.5), .FullThreadDepth = True}
        Dim before = made.Count
        Call New RoboSectionHoleDimensionEngine(app).ProcessHoles(curves, sheet, view, True, 1.0, curves.ToDictionary(Function(c) c, Function(c) through), Nothing)
        Dim after = dims.GeneralDimensions.Created.Where(Function(d) Not d.Deleted).Skip(before).Select(Function(d) Math.Round(d.ModelValue, 6)).OrderBy(Function(v) v).ToArray()
        Assert.Equal({0.85, 2.0}, after)
        Assert.Equal(2, notes.HoleThreadNotes.Created.Count)
    End Sub

    <Fact>
    Public Sub DimensionHole_LeavesMissingOrUnknownHolesUnowned()
        Dim engine As New RoboSectionHoleDimensionEngine(app)
        Dim none = engine.DimensionHole(New SectionHoleDimensionRequest())
        Assert.False(none.OwnedByEngine)

        Dim odd = DrilledHole("Otwór3")
        odd.HoleType = CType(99, HoleTypeEnum)
        Dim map As New Dictionary(Of DrawingCurve, HoleFeature)
        Dim r = engine.DimensionHole(New SectionHoleDimensionRequest With {
            .Sheet = sheet, .View = view, .Hole = odd, .CurveGroup = HoleCurves(odd, map), .IsHorizontalSection = True, .Scale = 1.0})
        Assert.False(r.OwnedByEngine)
        Assert.Equal("unsupported hole type", r.Message)
        Assert.Empty(dims.GeneralDimensions.Created)
    End Sub

    <Fact>
    Public Sub HoleWithOnlyACrossingCenterline_IsSkipped_UnlessItsOwnAxisIsThere()
        Dim cross As New Centerline()
        cross.StartPoint = New Point2d(5, 9) : cross.EndPoint = New Point2d(5, 5) : cross.Visible = True
        sheet.Centerlines.AddItem(cross)

        Dim engine As New RoboSectionHoleDimensionEngine(app)
        Dim hole = DrilledHole("Otwór4", 2.0)
        Dim map As New Dictionary(Of DrawingCurve, HoleFeature)
        Dim req As New SectionHoleDimensionRequest With {
            .Sheet = sheet, .View = view, .Hole = hole, .CurveGroup = HoleCurves(hole, map), .IsHorizontalSection = True, .Scale = 1.0, .GroupKeyText = "k"}

        Dim skipped = engine.DimensionHole(req)
        Assert.True(skipped.OwnedByEngine)
        Assert.False(skipped.Success)
        Assert.Equal("skipped hole parallel to section/view", skipped.Message)
        Assert.Empty(dims.GeneralDimensions.Created)

        Dim own As New Centerline()
        own.StartPoint = New Point2d(3, 7) : own.EndPoint = New Point2d(7, 7) : own.Visible = True
        sheet.Centerlines.AddItem(own)
        Assert.True(engine.DimensionHole(req).Success)
    End Sub

    <Fact>
    Public Sub Layout_DeletesADimensionWhoseMeasuredValueDiffers()
        Dim layout As New RoboSectionDimensionLayoutEngine(app, Nothing)
        Dim wall = Line(4.5, 8, 4.5, 6)
        Dim request = Function(mode As SectionDimensionCreateMode) New SectionDimensionPlacementRequest With {
            .Sheet = sheet, .View = view, .CreateMode = mode, .Curve = wall, .AnchorPoint = New Point2d(4.5, 7),
            .ExpectedValue = 2.0, .MaxDepthFrom3D = 2.0}

        dims.GeneralDimensions.MeasureOverride = 2.5
        Assert.Null(layout.TryPlace(request(SectionDimensionCreateMode.LinearSingleCurve)).CreatedDimension)
        ' The minimum mode takes any value up to the 3D depth, not above it.
        Assert.Null(layout.TryPlace(request(SectionDimensionCreateMode.MinimumLinearSingleCurveRealValue)).CreatedDimension)
        dims.GeneralDimensions.MeasureOverride = 1.5
        Assert.NotNull(layout.TryPlace(request(SectionDimensionCreateMode.MinimumLinearSingleCurveRealValue)).CreatedDimension)

        Assert.Equal({True, True, False}, dims.GeneralDimensions.Created.Select(Function(d) d.Deleted).ToArray())
        Assert.Null(layout.TryPlace(New SectionDimensionPlacementRequest With {.Sheet = sheet, .CreateMode = SectionDimensionCreateMode.LinearSingleCurve}).CreatedDimension)
    End Sub

    <Fact>
    Public Sub Layout_MovesTextToAFreeSpot_OnlyOnItsOwnSideWhenTheSideIsHard()
        ' Model edges fill everything left of the wall; right of it is free.
        For Each x In {4.0, 3.3, 2.6, 1.9}
            Line(x, 3, x, 11)
        Next
        Dim wall = Line(4.5, 8, 4.5, 6)

        Dim place = Function(tag As String)
                        Dim layout As New RoboSectionDimensionLayoutEngine(app, Nothing)
                        layout.BeginSectionViewPlacement(sheet, view)
                        Dim made = layout.TryPlace(New SectionDimensionPlacementRequest With {
                            .Sheet = sheet, .View = view, .CreateMode = SectionDimensionCreateMode.LinearSingleCurve, .Curve = wall,
                            .AnchorPoint = New Point2d(4.5, 7), .ShiftAmount = 0, .OffsetNear = 0.5, .ExpectedValue = 2.0,
                            .PreferredSide = SectionPlacementSide.Left, .PlacementPolicyTag = tag}).CreatedDimension
                        layout.EndSectionViewPlacement()
                        Return CType(CType(made, FakeDimension).Text, FakeText).Origin
                    End Function

        ' Hard side: no probe crosses to the right, so the text stays at its first place.
        Dim hard = place("HARD_SIDE")
        Assert.Equal(4.0, hard.X, 6)
        Assert.Equal(7.0, hard.Y, 6)

        ' Soft side: the text goes to the nearest clean spot, right of the wall.
        Dim soft = place("SOFT_SIDE_THROUGH_NON_COUNTERED")
        Assert.True(soft.X - 0.5 > 4.5, "text box must clear the wall, at x=" & soft.X.ToString())
    End Sub

End Class
