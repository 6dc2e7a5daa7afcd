Imports System.Globalization
Imports System.Reflection
Imports Inventor

' ROBO HOLE, OTWORY NOWE (part "hole"): the methods as RunExecuteOperationForFace runs them once the
' picks are made (CreateExecutionContext, then ExecutePatternMode), on the top face (z = 20 mm) of a
' stand-in plate 100 x 60 x 20 mm placed in an assembly.
Public Class HolePatternTests

    Private ReadOnly _app As New Inventor.Application()
    Private ReadOnly _top As Face
    Private ReadOnly _part As PartDocument
    Private ReadOnly _occ As ComponentOccurrence

    Public Sub New()
        _part = HoleRuleTests.ImportedPlate(_app, _top)
        _occ = New AssemblyDocument().ComponentDefinition.Occurrences.AddByComponentDefinition(_part.ComponentDefinition, Nothing)
    End Sub

    Private Function Proxy(entity As Object) As Object
        Dim p As Object = Nothing
        _occ.CreateGeometryProxy(entity, p)
        Return p
    End Function

    ' The top face's edge along x at y (mm), or along y at x.
    Private Function EdgeAt(Optional y As Double = -1, Optional x As Double = -1) As EdgeProxy
        Return Proxy(DirectCast(_top.Edges, IEnumerable).Cast(Of Edge)().First(
            Function(e) Math.Abs(If(y >= 0, e.Geometry.StartPoint.Y * 10 - y, e.Geometry.StartPoint.X * 10 - x)) < 0.001 AndAlso
                        Math.Abs(If(y >= 0, e.Geometry.EndPoint.Y * 10 - y, e.Geometry.EndPoint.X * 10 - x)) < 0.001))
    End Function

    Private Function Request(pattern As RoboHolePattern, prm As RoboHolePatternParams) As ThisRule_ROBOHOLE.RoboHoleOperationRequest
        Return New ThisRule_ROBOHOLE.RoboHoleOperationRequest() With {
            .TargetFace = Proxy(_top), .TargetOccurrence = _occ, .TargetDefinition = _part.ComponentDefinition, .SelectedPattern = pattern,
            .Wz = New WzSettings() With {.FastenerFamily = "GWINT", .ScrewSize = "M8", .DowelSize = "Ø8 H7", .DowelFit = "H7", .Through = True}, .Prm = prm}
    End Function

    ' Each hole's wall in the plate: thread or diameter (mm) at x, y (mm).
    Private Function Run(req As ThisRule_ROBOHOLE.RoboHoleOperationRequest) As List(Of String)
        Dim rule As New ThisRule_ROBOHOLE(_app, Nothing)
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim ctx = GetType(ThisRule_ROBOHOLE).GetMethod("CreateExecutionContext", flags).Invoke(rule, {req})
        Assert.True(CBool(GetType(ThisRule_ROBOHOLE).GetMethod("ExecutePatternMode", flags).Invoke(rule, {ctx})))
        Dim walls As New List(Of String)
        For Each h As HoleFeature In DirectCast(_part.ComponentDefinition.Features.HoleFeatures, IEnumerable)
            For Each f As Face In DirectCast(h.Faces, IEnumerable)
                walls.Add(String.Format(CultureInfo.InvariantCulture, "{0} {1:0.#},{2:0.#}",
                    If(CBool(h.Tapped), h.TapInfo.ThreadDesignation, "Ø" & (CDbl(h.HoleDiameter.Value) * 10).ToString(CultureInfo.InvariantCulture)),
                    f.Geometry.BasePoint.X * 10, f.Geometry.BasePoint.Y * 10))
            Next
        Next
        walls.Sort()
        Return walls
    End Function

    ' METODA OFFSETU: screws at the corners 10 mm in, dowels midway along the long sides.
    <Fact>
    Public Sub OffsetMethod_PutsScrewsAtTheOffsetCornersAndDowelsOnTheLongSides()
        Dim req = Request(RoboHolePattern.Wzor1, New RoboHolePatternParams() With {.OffsetExpr = "10 mm", .UseDowels = True})
        req.WzorEdge1 = EdgeAt(y:=0) : req.WzorEdge2 = EdgeAt(x:=100) : req.WzorEdge3 = EdgeAt(y:=60) : req.WzorEdge4 = EdgeAt(x:=0)

        Assert.Equal({"M8x1.25 10,10", "M8x1.25 10,50", "M8x1.25 90,10", "M8x1.25 90,50", "Ø8 50,10", "Ø8 50,50"}, Run(req))
    End Sub

    ' METODA CENTERLINE: the row on the face's long centre line (y = 30), PITCH k across the k-th
    ' pair from the middle (x = 50).
    <Fact>
    Public Sub CenterLineMethod_PutsThePitchedPairsOnTheLongCentreLine()
        Dim req = Request(RoboHolePattern.Wzor2, New RoboHolePatternParams() With {.HoleCount = 4, .Pitch1Expr = "30 mm", .Pitch2Expr = "70 mm", .UseDowels = False})

        Assert.Equal({"M8x1.25 15,30", "M8x1.25 35,30", "M8x1.25 65,30", "M8x1.25 85,30"}, Run(req))
    End Sub

    ' METODA LINI, AUTO ROZSTAW: 5 holes on the line midway between the long sides. Equal gaps of
    ' (100 - 2 x 2 mm margin - Ø8) / 4 = 22 mm, down to the 2.5 mm grid: 20 mm; the outer pair are
    ' the dowels.
    <Fact>
    Public Sub LineMethod_AutoPitch_SpreadsTheRowOnTheStepGridWithDowelsOutside()
        Dim req = Request(RoboHolePattern.Wzor3, New RoboHolePatternParams() With {.HoleCount = 5, .UseDowels = True})
        req.PatternAutoPitch = True
        req.WzorEdge1 = EdgeAt(y:=0) : req.WzorEdge2 = EdgeAt(y:=60) : req.WzorEdge3 = EdgeAt(y:=0)

        Assert.Equal({"M8x1.25 30,30", "M8x1.25 50,30", "M8x1.25 70,30", "Ø8 10,30", "Ø8 90,30"}, Run(req))
    End Sub

End Class
