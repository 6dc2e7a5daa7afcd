Imports Inventor

' ROBO HOLE's hole executor (part "hole"): ThisRule_ROBOHOLE as the IRoboHoleExecutor the pattern
' classes call, on a stand-in part whose hole features record what is made.
Public Class HoleRuleTests

    ' The part's Features.HoleFeatures as the executor reaches them (late bound).
    Public Class RecordingHoleFeatures
        Public ReadOnly Made As New List(Of Object())

        Private Function Record(kind As String, ParamArray args As Object()) As HoleFeature
            Dim row As New List(Of Object) From {kind}
            row.AddRange(args)
            Made.Add(row.ToArray())
            Return New HoleFeature()
        End Function

        Public Function AddDrilledByThroughAllExtent(pts As Object, diameterOrTap As Object, direction As Object) As HoleFeature
            Return Record("THROUGH", pts, diameterOrTap, direction)
        End Function

        Public Function AddDrilledByDistanceExtent(pts As Object, diameterOrTap As Object, depth As Object, direction As Object) As HoleFeature
            Return Record("DISTANCE", pts, diameterOrTap, depth, direction)
        End Function

        Public Function CreateTapInfo(rightHanded As Boolean, threadType As String, designation As String, threadClass As String,
                                      fullDepth As Boolean, Optional threadDepth As Object = Nothing) As HoleTapInfo
            Dim tap As New HoleTapInfo()
            tap.SetValue("ThreadDesignation", designation)
            tap.SetValue("FullThreadDepth", fullDepth)
            tap.SetValue("ThreadDepth", threadDepth)
            Return tap
        End Function
    End Class

    Public Class PartFeaturesStandIn
        Public Property HoleFeatures As New RecordingHoleFeatures()
    End Class

    Private Shared Function NewPart(holes As RecordingHoleFeatures) As PartComponentDefinition
        Dim def As New PartComponentDefinition()
        def.SetValue("Features", New PartFeaturesStandIn() With {.HoleFeatures = holes})
        Return def
    End Function

    Private Shared Function TwoPoints() As ObjectCollection
        Dim pts As New ObjectCollection()
        pts.AddItem(New SketchPoint())
        pts.AddItem(New SketchPoint())
        Return pts
    End Function

    ' The rule of a ROBO HOLE session, as MyButton starts it, seen as the pattern classes see it.
    Private Shared Function Executor() As IRoboHoleExecutor
        Return New ThisRule_ROBOHOLE(New Inventor.Application(), Nothing)
    End Function

    <Fact>
    Public Sub ThroughHole_IsDrilledThroughAllWithTheGivenDiameter()
        Dim holes As New RecordingHoleFeatures()
        Dim pts = TwoPoints()

        Executor().WykonajOtwZwyklyPrzechodni(NewPart(holes), pts, 0.9)

        Assert.Single(holes.Made)
        Assert.Equal("THROUGH", holes.Made(0)(0))
        Assert.Same(pts, holes.Made(0)(1))
        Assert.Equal(0.9, CDbl(holes.Made(0)(2)), 6)
    End Sub

    <Fact>
    Public Sub ThreadedBlindHole_TapsTheThreadDepthAndDrillsPastIt()
        Dim holes As New RecordingHoleFeatures()

        Executor().WykonajOtwGwintowanyNieprzechodni(NewPart(holes), TwoPoints(), "M8", 12.0)

        Assert.Single(holes.Made)
        Assert.Equal("DISTANCE", holes.Made(0)(0))
        Dim tap = DirectCast(holes.Made(0)(2), HoleTapInfo)
        Assert.Equal("M8x1.25", CStr(tap.GetValue("ThreadDesignation")))
        Assert.False(CBool(tap.GetValue("FullThreadDepth")))
        Assert.Equal("12 mm", CStr(tap.GetValue("ThreadDepth")))
        ' 12 mm of thread, drilled 3 mm further: 1.5 cm.
        Assert.Equal(1.5, CDbl(holes.Made(0)(3)), 6)
    End Sub

    <Fact>
    Public Sub BlindHole_WithoutDepth_MakesNoHole()
        Dim holes As New RecordingHoleFeatures()

        Executor().WykonajOtwZwyklyNieprzechodni(NewPart(holes), TwoPoints(), 0.8, 0.0)

        Assert.Empty(holes.Made)
    End Sub

    ' OTWORY NOWE, METODA SZKICU: the pattern class ExecutePatternMode starts, on this rule.
    <Fact>
    Public Sub SketchPattern_TapsTheScrewPointsAndDrillsFittedDowelHoles()
        Dim holes As New RecordingHoleFeatures()
        Dim part As New PartDocument()
        part.ComponentDefinition.SetValue("Features", New PartFeaturesStandIn() With {.HoleFeatures = holes})
        Dim app As New Inventor.Application()
        Dim rule As New ThisRule_ROBOHOLE(app, Nothing)
        Dim wz As New WzSettings() With {.FastenerFamily = "GWINT", .ScrewSize = "M8", .DowelSize = "Ø6 H7", .Through = False}
        Dim prm As New RoboHolePatternParams() With {.TapDepthExpr = "12 mm", .DowelDepthExpr = "15 mm", .UseDowels = True}

        Dim made = New RoboHolePattern_FromSketch(app, rule).Execute(part.ComponentDefinition, New FaceProxy(), wz, prm,
            New List(Of SketchPoint) From {New SketchPoint(), New SketchPoint()}, New List(Of SketchPoint) From {New SketchPoint()})

        Assert.True(made)
        Assert.Equal(2, holes.Made.Count)
        Dim tap = DirectCast(holes.Made(0)(2), HoleTapInfo)
        Assert.Equal("M8x1.25", CStr(tap.GetValue("ThreadDesignation")))
        Assert.Equal(2, DirectCast(holes.Made(0)(1), ObjectCollection).Count)
        ' The dowel hole: Ø6 (0.6 cm), 15 mm deep.
        Assert.Equal("DISTANCE", holes.Made(1)(0))
        Assert.Equal(0.6, CDbl(holes.Made(1)(2)), 6)
        Assert.Equal(1.5, CDbl(holes.Made(1)(3)), 6)
    End Sub

End Class
