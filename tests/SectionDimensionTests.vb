Imports EVTAVO
Imports Inventor

''' <summary>
''' The section-view hole dimensioning of ROBO DRAW (RoboSectionHoleDimensionEngine with its layout
''' engine), on a stand-in section view whose hole edges the test draws. Scale 1, sheet cm.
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
            If intent2 Is Nothing Then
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
    Public Sub BlindHole_GetsDiameterAcrossAndDepthAlongTheWall()
        Dim made = Run(New RoboSectionHoleDimensionEngine(app), DrilledHole("Otwór1", 2.0))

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
    Public Sub Layout_MovesTextOffModelEdges_KeepingAHardSide()
        ' A model edge runs right through where the text would go (0.5 left of the anchor).
        Line(4.0, 9, 4.0, 5)
        Dim wall = Line(4.5, 8, 4.5, 6)
        Dim layout As New RoboSectionDimensionLayoutEngine(app, Nothing)
        layout.BeginSectionViewPlacement(sheet, view)

        Dim made = layout.TryPlace(New SectionDimensionPlacementRequest With {
            .Sheet = sheet, .View = view, .CreateMode = SectionDimensionCreateMode.LinearSingleCurve, .Curve = wall,
            .AnchorPoint = New Point2d(4.5, 7), .ShiftAmount = 0, .OffsetNear = 0.5, .ExpectedValue = 2.0,
            .PreferredSide = SectionPlacementSide.Left, .PlacementPolicyTag = "HARD_SIDE"}).CreatedDimension

        Dim origin = CType(CType(made, FakeDimension).Text, FakeText).Origin
        Assert.True(origin.X + 0.5 < 4.0 OrElse origin.X - 0.5 > 4.0 OrElse origin.Y - 0.2 > 9 OrElse origin.Y + 0.2 < 5)
        Assert.True(origin.X <= 4.0 + 0.000001)
        layout.EndSectionViewPlacement()
    End Sub

End Class
