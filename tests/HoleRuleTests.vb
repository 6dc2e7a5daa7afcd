Imports Inventor

' ROBO HOLE's hole executor (part "hole"): ThisRule_ROBOHOLE as the IRoboHoleExecutor the pattern
' classes call, on a stand-in plate 100 x 60 x 20 mm imported as a base body.
Public Class HoleRuleTests

    Private ReadOnly _app As New Inventor.Application()

    ' The plate's part; top is its face at z = 2 cm.
    Friend Shared Function ImportedPlate(app As Inventor.Application, ByRef top As Face) As PartDocument
        Dim part As New PartDocument()
        Dim box = app.TransientGeometry.CreateBox()
        box.Extend(New Point(0, 0, 0))
        box.Extend(New Point(10, 6, 2))
        Import(part, app.TransientBRep.CreateSolidBlock(box))
        top = TopOf(part)
        Return part
    End Function

    Friend Shared Function TopOf(part As PartDocument) As Face
        Dim faces As IEnumerable = part.ComponentDefinition.SurfaceBodies(1).Faces
        Return faces.Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5 AndAlso f.Geometry.RootPoint.Z > 1.9)
    End Function

    Private Function PointsOnTop(part As PartDocument, ParamArray xy As Double()) As ObjectCollection
        Dim top = TopOf(part)
        Dim sketch As PlanarSketch = part.ComponentDefinition.Sketches.Add(top)
        Dim pts As New ObjectCollection()
        For i = 0 To xy.Length - 1 Step 2
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(New Point(xy(i), xy(i + 1), 2))))
        Next
        Return pts
    End Function

    ' The rule of a ROBO HOLE session, as MyButton starts it, seen as the pattern classes see it.
    Private Function Executor() As IRoboHoleExecutor
        Return New ThisRule_ROBOHOLE(_app, Nothing)
    End Function

    Private Shared Function Holes(part As PartDocument) As List(Of HoleFeature)
        Return DirectCast(part.ComponentDefinition.Features.HoleFeatures, IEnumerable).Cast(Of HoleFeature)().ToList()
    End Function

    <Fact>
    Public Sub ThroughHole_IsDrilledThroughAllWithTheGivenDiameter()
        Dim top As Face = Nothing
        Dim part = ImportedPlate(_app, top)

        Executor().WykonajOtwZwyklyPrzechodni(part.ComponentDefinition, PointsOnTop(part, 2, 3), 0.9)

        Dim hole = Holes(part).Single()
        Assert.Equal(PartFeatureExtentEnum.kThroughAllExtent, hole.ExtentType)
        Assert.Equal(0.9, CDbl(hole.HoleDiameter.Value), 6)
        ' The hole's wall is in the plate: Ø9 on the point's axis, through the 20 mm.
        Dim wall = DirectCast(hole.Faces, IEnumerable).Cast(Of Face)().Single()
        Assert.Same(part.ComponentDefinition.SurfaceBodies(1), wall.SurfaceBody)
        Assert.Equal(0.45, wall.Geometry.Radius, 6)
        Assert.Equal(2.0, wall.Geometry.BasePoint.X, 6)
        Assert.Equal(ContainmentEnum.kOutsideContainment, wall.SurfaceBody.IsPointInside(New Point(2, 3, 0.5)))
    End Sub

    <Fact>
    Public Sub ThreadedBlindHole_TapsTheThreadDepthAndDrillsPastIt()
        Dim top As Face = Nothing
        Dim part = ImportedPlate(_app, top)

        Executor().WykonajOtwGwintowanyNieprzechodni(part.ComponentDefinition, PointsOnTop(part, 5, 3), "M8", 12.0)

        Dim hole = Holes(part).Single()
        Assert.True(CBool(hole.Tapped))
        Assert.Equal("M8x1.25", CStr(hole.TapInfo.ThreadDesignation))
        Assert.False(CBool(hole.TapInfo.FullThreadDepth))
        Assert.Equal(1.2, CDbl(hole.TapInfo.ThreadDepth.Value), 6)
        ' 12 mm of thread, drilled 3 mm further: 1.5 cm, so the plate is whole 5 mm under it.
        Assert.Equal(1.5, CDbl(hole.Extent.Distance.Value), 6)
        Dim body = part.ComponentDefinition.SurfaceBodies(1)
        Assert.Equal(ContainmentEnum.kOutsideContainment, body.IsPointInside(New Point(5, 3, 1.0)))
        Assert.Equal(ContainmentEnum.kInsideContainment, body.IsPointInside(New Point(5, 3, 0.2)))
    End Sub

    <Fact>
    Public Sub BlindHole_WithoutDepth_MakesNoHole()
        Dim top As Face = Nothing
        Dim part = ImportedPlate(_app, top)

        Executor().WykonajOtwZwyklyNieprzechodni(part.ComponentDefinition, PointsOnTop(part, 2, 3), 0.8, 0.0)

        Assert.Empty(Holes(part))
    End Sub

    ' OTWORY NOWE, METODA SZKICU: the pattern class ExecutePatternMode starts, on this rule.
    <Fact>
    Public Sub SketchPattern_TapsTheScrewPointsAndDrillsFittedDowelHoles()
        Dim top As Face = Nothing
        Dim part = ImportedPlate(_app, top)
        Dim rule As New ThisRule_ROBOHOLE(_app, Nothing)
        Dim wz As New WzSettings() With {.FastenerFamily = "GWINT", .ScrewSize = "M8", .DowelSize = "Ø6 H7", .Through = False}
        Dim prm As New RoboHolePatternParams() With {.TapDepthExpr = "12 mm", .DowelDepthExpr = "15 mm", .UseDowels = True}
        Dim screws = PointsOnTop(part, 2, 2, 8, 2).Cast(Of SketchPoint)().ToList()
        Dim dowels = PointsOnTop(part, 5, 4).Cast(Of SketchPoint)().ToList()

        Dim made = New RoboHolePattern_FromSketch(_app, rule).Execute(part.ComponentDefinition, New FaceProxy() With {.NativeObject = top}, wz, prm, screws, dowels)

        Assert.True(made)
        Dim holes = HoleRuleTests.Holes(part)
        Assert.Equal(2, holes.Count)
        Assert.Equal("M8x1.25", CStr(holes(0).TapInfo.ThreadDesignation))
        Assert.Equal(2, DirectCast(holes(0).Faces, IEnumerable).Cast(Of Face)().Count(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface))
        ' The dowel hole: Ø6 (0.6 cm), 15 mm deep.
        Assert.Equal(0.6, CDbl(holes(1).HoleDiameter.Value), 6)
        Assert.Equal(1.5, CDbl(holes(1).Extent.Distance.Value), 6)
    End Sub

End Class
