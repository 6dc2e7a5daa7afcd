Imports EVTAVO
Imports Inventor

' ROBO DRAW of part "drawing-a": the steps beneath its spinner and windows, on stand-in parts
' built face by face (a plate 10 x 6 cm, 1 cm thick, top face at z = 1).
Public Class DrawingTests

    Private _key As Integer
    Private _body As SurfaceBody

    Private Shared Function Col(Of T As {StubCollection, New})(items As IEnumerable) As T
        Dim c As New T()
        For Each i In items
            c.AddItem(i)
        Next
        Return c
    End Function

    Private Function NewFace(surface As SurfaceTypeEnum, Optional normal As UnitVector = Nothing, Optional root As Point = Nothing) As Face
        _key += 1
        Dim f As New Face()
        f.SetValue("SurfaceType", surface)
        f.SetValue("TransientKey", _key)
        If normal IsNot Nothing Then f.SetValue("Geometry", New Plane() With {.Normal = normal, .RootPoint = root})
        f.SetValue("EdgeLoops", New EdgeLoops())
        f.SetValue("Edges", New StubCollection())
        Return f
    End Function

    Private Function NewEdge(type As CurveTypeEnum, geometry As Object, a As Point, b As Point, ParamArray faces As Face()) As Edge
        _key += 1
        Dim e As New Edge()
        e.SetValue("GeometryType", type)
        e.SetValue("Geometry", geometry)
        e.SetValue("TransientKey", _key)
        e.SetValue("StartVertex", New Vertex() With {.Point = a})
        e.SetValue("StopVertex", New Vertex() With {.Point = b})
        e.SetValue("Faces", Col(Of Faces)(faces))
        For Each f In faces
            DirectCast(f.GetValue("Edges"), StubCollection).AddItem(e)
        Next
        Return e
    End Function

    Private Shared Sub AddLoop(face As Face, outer As Boolean, edges As IEnumerable(Of Edge))
        Dim l As New EdgeLoop()
        l.SetValue("IsOuterEdgeLoop", outer)
        l.SetValue("Edges", New StubCollection(edges))
        DirectCast(face.GetValue("EdgeLoops"), StubCollection).AddItem(l)
    End Sub

    ''' <summary>Slot (or keyhole) loop of two half arcs joined by two lines, at height z.</summary>
    Private Function SlotLoop(face As Face, x1 As Double, r1 As Double, x2 As Double, r2 As Double, z As Double, sides As Face()) As List(Of Edge)
        Dim y = 3.0
        Dim arc1 As New Arc3d() With {.Center = New Point(x1, y, z), .Radius = r1, .StartPoint = New Point(x1, y + r1, z), .EndPoint = New Point(x1, y - r1, z)}
        Dim arc2 As New Arc3d() With {.Center = New Point(x2, y, z), .Radius = r2, .StartPoint = New Point(x2, y - r2, z), .EndPoint = New Point(x2, y + r2, z)}
        Return New List(Of Edge) From {
            NewEdge(CurveTypeEnum.kCircularArcCurve, arc1, arc1.StartPoint, arc1.EndPoint, face, sides(0)),
            NewEdge(CurveTypeEnum.kLineSegmentCurve, Nothing, New Point(x1, y - r1, z), New Point(x2, y - r2, z), face, sides(1)),
            NewEdge(CurveTypeEnum.kCircularArcCurve, arc2, arc2.StartPoint, arc2.EndPoint, face, sides(2)),
            NewEdge(CurveTypeEnum.kLineSegmentCurve, Nothing, New Point(x2, y + r2, z), New Point(x1, y + r1, z), face, sides(3))}
    End Function

    Private Function Sides() As Face()
        Return {NewFace(SurfaceTypeEnum.kCylinderSurface), NewFace(SurfaceTypeEnum.kPlaneSurface, New UnitVector(0, 1, 0), New Point(0, 2.5, 0)),
                NewFace(SurfaceTypeEnum.kCylinderSurface), NewFace(SurfaceTypeEnum.kPlaneSurface, New UnitVector(0, -1, 0), New Point(0, 3.5, 0))}
    End Function

    Private Function Plate(ByRef top As Face, ByRef bottom As Face) As PartDocument
        top = NewFace(SurfaceTypeEnum.kPlaneSurface, New UnitVector(0, 0, 1), New Point(0, 0, 1))
        bottom = NewFace(SurfaceTypeEnum.kPlaneSurface, New UnitVector(0, 0, -1), New Point(0, 0, 0))
        Dim body As New SurfaceBody()
        _body = body
        body.SetValue("IsSolid", True)
        body.SetValue("Volume", 60.0)
        body.SetValue("Faces", Col(Of Faces)({top, bottom}))
        Dim part As New PartDocument()
        part.ComponentDefinition.SetValue("SurfaceBodies", Col(Of SurfaceBodies)({body}))
        part.SetValue("DisplayName", "plyta.ipt")
        Return part
    End Function

    Private Sub AddFaces(part As PartDocument, ParamArray faces As Face())
        For Each f In faces
            DirectCast(_body.Faces, StubCollection).AddItem(f)
        Next
    End Sub

    ''' <summary>The plate with a through slot (centres x 3 and 6, r 0.5), a keyhole (r 0.6 at x 8, r 0.25 at
    ''' x 8.8), a square pocket 0.4 deep and a round hole.</summary>
    Private Function SlotPlate(ByRef topOut As Face, ByRef bottomOut As Face) As PartDocument
        Dim top As Face = Nothing, bottom As Face = Nothing
        Dim part = Plate(top, bottom)
        topOut = top : bottomOut = bottom

        Dim s = Sides()
        AddLoop(top, False, SlotLoop(top, 3, 0.5, 6, 0.5, 1, s))
        AddLoop(bottom, False, SlotLoop(bottom, 3, 0.5, 6, 0.5, 0, s))
        AddFaces(part, s)

        Dim k = Sides()
        AddLoop(top, False, SlotLoop(top, 8, 0.6, 8.8, 0.25, 1, k))
        AddLoop(bottom, False, SlotLoop(bottom, 8, 0.6, 8.8, 0.25, 0, k))
        AddFaces(part, k)

        ' A square pocket 1 x 1 cm, 0.4 cm deep: its four walls meet a bottom face by its outer loop.
        Dim floor = NewFace(SurfaceTypeEnum.kPlaneSurface, New UnitVector(0, 0, 1), New Point(0, 0, 0.6))
        Dim walls = Enumerable.Range(0, 4).Select(Function(i) NewFace(SurfaceTypeEnum.kPlaneSurface, New UnitVector(1, 0, 0), New Point(1, 1, 0))).ToArray()
        Dim corners = {New Point(1, 1, 1), New Point(2, 1, 1), New Point(2, 2, 1), New Point(1, 2, 1)}
        Dim topEdges = Enumerable.Range(0, 4).Select(Function(i) NewEdge(CurveTypeEnum.kLineSegmentCurve, Nothing, corners(i), corners((i + 1) Mod 4), top, walls(i))).ToList()
        Dim floorEdges = Enumerable.Range(0, 4).Select(Function(i) NewEdge(CurveTypeEnum.kLineSegmentCurve, Nothing, corners(i), corners((i + 1) Mod 4), floor, walls(i))).ToList()
        AddLoop(top, False, topEdges)
        AddLoop(floor, True, floorEdges)
        AddFaces(part, floor)
        AddFaces(part, walls)

        ' A plain round hole is left for the hole table.
        Dim bore = NewFace(SurfaceTypeEnum.kCylinderSurface)
        AddLoop(top, False, {NewEdge(CurveTypeEnum.kCircleCurve, Nothing, Nothing, Nothing, top, bore)})

        Return part
    End Function

    ' A through slot seen from the top and from the bottom face is one cutout: a Slot with the
    ' other side as its alternative, width 2r, depth the plate thickness and its two arc centres.
    ' A keyhole (two radii) and a flat-bottomed pocket of other shape are told apart the same way.
    <Fact>
    Public Sub CutoutDetectorClassifiesSlotsKeyholesAndPockets()
        Dim top As Face = Nothing, bottom As Face = Nothing
        Dim part = SlotPlate(top, bottom)

        Dim found = RoboCutoutDetector.AnalyzePart(Nothing, part, False, False, RoboCutoutDetector.RoboCutoutAnalyzeMode.Auto, False)

        Assert.Equal(3, found.Count)
        Dim slot = found.Single(Function(f) f.Kind = RoboCutoutDetector.RoboCutoutKind.Slot)
        Assert.Equal(RoboCutoutDetector.RoboCutoutThroughState.Through, slot.ThroughState)
        Assert.Equal(1.0, slot.Width, 6)
        Assert.Equal(1.0, slot.Depth, 6)
        Assert.Equal(4.0, slot.OverallLength, 6)
        Assert.Equal(2, slot.CharacteristicPoints.Count)
        Assert.Single(slot.AlternativeFeatures)
        Assert.Same(bottom, slot.AlternativeFeatures(0).OpeningFace)

        Dim keyhole = found.Single(Function(f) f.Kind = RoboCutoutDetector.RoboCutoutKind.Keyhole)
        Assert.Equal(1.2, keyhole.Diameter1, 6)
        Assert.Equal(0.5, keyhole.Diameter2, 6)

        Dim pocket = found.Single(Function(f) f.Kind = RoboCutoutDetector.RoboCutoutKind.BlindCutout)
        Assert.Equal(RoboCutoutDetector.RoboCutoutThroughState.Blind, pocket.ThroughState)
        Assert.Equal(0.4, pocket.Depth, 6)
        Assert.Equal(1.0, pocket.Width, 6)

        ' onlyThrough keeps the slot and the keyhole.
        Assert.Equal(2, RoboCutoutDetector.AnalyzePart(Nothing, part, False, False, RoboCutoutDetector.RoboCutoutAnalyzeMode.Auto, True).Count)
    End Sub

    ' A slot sunk 0.4 cm into a wider slot is one CounterboreSlot: the through slot is its base,
    ' the wide one its counterbore, and the base seen from the bottom face is the same cutout.
    <Fact>
    Public Sub CutoutDetectorJoinsCounterboreSlot()
        Dim top As Face = Nothing, bottom As Face = Nothing
        Dim part = Plate(top, bottom)
        Dim step1 = NewFace(SurfaceTypeEnum.kPlaneSurface, New UnitVector(0, 0, 1), New Point(0, 0, 0.6))
        Dim cs = Sides()
        AddLoop(top, False, SlotLoop(top, 3, 0.8, 6, 0.8, 1, cs))
        AddLoop(step1, True, SlotLoop(step1, 3, 0.8, 6, 0.8, 0.6, cs))
        Dim s = Sides()
        AddLoop(step1, False, SlotLoop(step1, 3, 0.5, 6, 0.5, 0.6, s))
        AddLoop(bottom, False, SlotLoop(bottom, 3, 0.5, 6, 0.5, 0, s))
        AddFaces(part, step1)
        AddFaces(part, cs)
        AddFaces(part, s)

        Dim found = RoboCutoutDetector.AnalyzePart(Nothing, part, False, False, RoboCutoutDetector.RoboCutoutAnalyzeMode.Auto, False)

        Dim f = Assert.Single(found)
        Assert.Equal(RoboCutoutDetector.RoboCutoutKind.CounterboreSlot, f.Kind)
        Assert.Equal(1.6, f.CounterboreWidth, 6)
        Assert.Equal(0.4, f.CounterboreDepth, 6)
        Assert.Equal(1.0, f.BaseFeature.Width, 6)
        Assert.Same(top, f.CounterboreFeature.OpeningFace)
        Assert.Same(bottom, Assert.Single(f.AlternativeFeatures).OpeningFace)
    End Sub

    ' A U-notch cut from the plate's edge (a half arc whose centre lies off the face) is an
    ' OpenEdgeCutout; a rounded outer corner (centre on the face) is not; engraved faces are skipped.
    <Fact>
    Public Sub CutoutDetectorFindsEdgeNotchesAndSkipsEngravings()
        Dim top As Face = Nothing, bottom As Face = Nothing
        Dim part = Plate(top, bottom)
        Dim notchWall = NewFace(SurfaceTypeEnum.kCylinderSurface)
        Dim cornerWall = NewFace(SurfaceTypeEnum.kCylinderSurface)
        Dim wall = NewFace(SurfaceTypeEnum.kPlaneSurface, New UnitVector(0, -1, 0), New Point(0, 0, 0))
        Dim notch As New Arc3d() With {.Center = New Point(5, 0, 1), .Radius = 0.5, .StartPoint = New Point(4.5, 0, 1), .EndPoint = New Point(5.5, 0, 1)}
        Dim corner As New Arc3d() With {.Center = New Point(9.5, 5.5, 1), .Radius = 0.5, .StartPoint = New Point(10, 5.5, 1), .EndPoint = New Point(9.5, 6, 1)}
        AddLoop(top, True, {
            NewEdge(CurveTypeEnum.kLineSegmentCurve, Nothing, New Point(0, 0, 1), New Point(4.5, 0, 1), top, wall),
            NewEdge(CurveTypeEnum.kCircularArcCurve, notch, notch.StartPoint, notch.EndPoint, top, notchWall),
            NewEdge(CurveTypeEnum.kLineSegmentCurve, Nothing, New Point(5.5, 0, 1), New Point(10, 0, 1), top, wall),
            NewEdge(CurveTypeEnum.kCircularArcCurve, corner, corner.StartPoint, corner.EndPoint, top, cornerWall)})
        ' The face answers its closest point: inside the plate outline a point is its own closest
        ' point, the notch's centre (x 4.5..5.5, y < 0.5) lies in the gap.
        top.SetValue("GetClosestPointTo", New Func(Of Object(), Object)(
            Function(args)
                Dim p = DirectCast(args(0), Point)
                If p.X > 4.5 AndAlso p.X < 5.5 AndAlso p.Y < 0.5 Then Return New Point(p.X, 0.5 + 0.0, 1)
                Return New Point(p.X, p.Y, 1)
            End Function))
        AddFaces(part, wall, notchWall, cornerWall)

        Dim found = RoboCutoutDetector.AnalyzePart(Nothing, part, False, False, RoboCutoutDetector.RoboCutoutAnalyzeMode.Auto, False)
        Dim f = Assert.Single(found)
        Assert.Equal(RoboCutoutDetector.RoboCutoutKind.OpenEdgeCutout, f.Kind)
        Assert.Equal(1.0, f.Width, 6)
        Assert.Equal(3, f.SourceEdges.Count)

        ' The same notch on a face cut by an Emboss feature belongs to the engraving.
        Dim emboss As New PartFeature()
        emboss.SetValue("Type", ObjectTypeEnum.kEmbossFeatureObject)
        notchWall.SetValue("CreatedByFeature", emboss)
        Dim grawer As New GrawerDetector(Nothing)
        grawer.ScanBodyForTextFaces(_body)
        Assert.True(grawer.IsAnyTextFace(notchWall))
        Assert.False(grawer.IsAnyTextFace(top))
        Assert.Same(grawer, GrawerDetector.Current)
        Assert.Empty(RoboCutoutDetector.AnalyzePart(Nothing, part, False, False, RoboCutoutDetector.RoboCutoutAnalyzeMode.Auto, False, grawer))
    End Sub

    ' ROBO DRAW's hole table takes slots and keyholes drawn in true shape on WIDOK1: two rows per
    ' cutout (its arc centres, left to right, in mm from the origin at model size) sharing one
    ' description; the pocket is no table cutout, and nothing is taken from any other view.
    <Fact>
    Public Sub HoleTableTakesTrueShapeSlotsAndKeyholesOfTheMainView()
        Dim top As Face = Nothing, bottom As Face = Nothing
        Dim cutouts = RoboCutoutDetector.AnalyzePart(Nothing, SlotPlate(top, bottom), False, False, RoboCutoutDetector.RoboCutoutAnalyzeMode.Auto, False)

        Dim view As New DrawingView() With {.Name = "WIDOK1", .Scale = 0.5, .Position = New Point2d(12.5, 6.5), .Width = 5, .Height = 3}
        view.SetValue("ModelToSheetSpace", New Func(Of Object(), Object)(
            Function(args) New Point2d(10 + DirectCast(args(0), Point).X * 0.5, 5 + DirectCast(args(0), Point).Y * 0.5)))
        Dim opt As New RoboCutoutHoleTableAdapter.Options() With {.ClearLog = False}

        Dim rows = RoboCutoutHoleTableAdapter.BuildWIDOK1CutoutHolePoints(New Inventor.Application(), New Sheet(), view, cutouts, New Point2d(10, 5), opt)

        Assert.Equal(4, rows.Count)
        Dim slotRows = rows.Where(Function(r) r.FeatureKind = RoboCutoutDetector.RoboCutoutKind.Slot).OrderBy(Function(r) r.PointIndex).ToList()
        Assert.Equal({30.0, 60.0}, slotRows.Select(Function(r) Math.Round(r.Xmm, 3)))
        Assert.All(slotRows, Sub(r) Assert.Equal(30.0, r.Ymm, 6))
        Assert.All(slotRows, Sub(r) Assert.Equal("FASOLKA Ø10x30" & vbCrLf & "PRZELOT", r.Opis))
        Dim keyRow = rows.First(Function(r) r.FeatureKind = RoboCutoutDetector.RoboCutoutKind.Keyhole)
        Assert.Equal("KLUCZ Ø12/Ø5x8" & vbCrLf & "PRZELOT", keyRow.Opis)

        ' A slot seen end-on (its centres drawn at one point) is no true shape.
        view.SetValue("ModelToSheetSpace", New Func(Of Object(), Object)(Function(args) New Point2d(12, 5)))
        Assert.Empty(RoboCutoutHoleTableAdapter.BuildWIDOK1CutoutHolePoints(New Inventor.Application(), New Sheet(), view, cutouts, New Point2d(10, 5), opt))
        view.Name = "WIDOK2"
        Assert.Empty(RoboCutoutHoleTableAdapter.BuildWIDOK1CutoutHolePoints(New Inventor.Application(), New Sheet(), view, cutouts, New Point2d(10, 5), opt))
    End Sub

    ''' <summary>A planar face whose outer loop runs through the given corners (line edges, shared by
    ''' key with any face already holding the same corner pair); area as the contour's evaluator reads it.</summary>
    Private Function PolygonFace(normal As UnitVector, area As Double, known As Dictionary(Of String, Edge), ParamArray corners As Point()) As Face
        Dim f = NewFace(SurfaceTypeEnum.kPlaneSurface, normal, corners(0))
        f.SetValue("Evaluator", New SurfaceEvaluator() With {.Area = area})
        Dim edges As New List(Of Edge)
        For i As Integer = 0 To corners.Length - 1
            Dim a = corners(i), b = corners((i + 1) Mod corners.Length)
            Dim k1 = a.X & "," & a.Y & "," & a.Z & "|" & b.X & "," & b.Y & "," & b.Z
            Dim k2 = b.X & "," & b.Y & "," & b.Z & "|" & a.X & "," & a.Y & "," & a.Z
            Dim e As Edge = Nothing
            If Not known.TryGetValue(k1, e) AndAlso Not known.TryGetValue(k2, e) Then
                e = NewEdge(CurveTypeEnum.kLineSegmentCurve, Nothing, a, b, f)
                known(k1) = e
            End If
            edges.Add(e)
        Next
        AddLoop(f, True, edges)
        Return f
    End Function

    Private Shared Function Pts(ParamArray xy As Double()) As Point()
        Return Enumerable.Range(0, xy.Length \ 2).Select(Function(i) New Point(xy(2 * i), xy(2 * i + 1), 1)).ToArray()
    End Function

    ' The hole table gives up on cutout rows past 130 points; centres within 0.05 mm of one
    ' already counted are one row.
    <Fact>
    Public Sub HoleTablePointLimitCountsDistinctCutoutCentres()
        Dim pts = Enumerable.Range(0, 130).Select(Function(i) New RoboCutoutHoleTableAdapter.RoboCutoutHoleTablePoint With {
            .SheetPoint = New Point2d(i, 0), .Xmm = i * 10.0, .Ymm = 5.0}).ToList()
        pts.Add(New RoboCutoutHoleTableAdapter.RoboCutoutHoleTablePoint With {.SheetPoint = New Point2d(0, 0), .Xmm = 0.03, .Ymm = 5.02})
        Dim counted As Integer = -1

        Assert.False(RoboCutoutHoleTableAdapter.ExceedsCutoutTablePointLimit(Nothing, Nothing, Nothing, Nothing, False, pts, counted))
        Assert.Equal(130, counted)

        pts.Add(New RoboCutoutHoleTableAdapter.RoboCutoutHoleTablePoint With {.SheetPoint = New Point2d(0, 1), .Xmm = 0.0, .Ymm = 15.0})
        Assert.True(RoboCutoutHoleTableAdapter.ExceedsCutoutTablePointLimit(Nothing, Nothing, Nothing, Nothing, False, pts, counted))
        Assert.Equal(131, counted)
    End Sub

    ' ROBO DRAW's contour: the outline of the chosen faces seen along the largest one. A plain
    ' rectangle (its split edge filtered away) is rectangle-like with 4 points, which the automatic
    ' run rejects; an L-shaped plate is not; a chamfer face beside the top face adds to the outline
    ' without its shared edge; an arc in the outline marks it curved.
    <Fact>
    Public Sub ContourOutlineOfFacesIsClassifiedAgainstItsRectangle()
        Dim up As New UnitVector(0, 0, 1)
        Dim extractor As New ProjectedOuterContourFromFaces(New Inventor.Application(), 0.0001, True)

        Dim plain = extractor.Extract(New ObjectCollection({PolygonFace(up, 60, New Dictionary(Of String, Edge), Pts(0, 0, 5, 0, 10, 0, 10, 6, 0, 6))}), Nothing, False)
        Assert.Equal(4, plain.OuterLoop.Count)
        Assert.True(plain.RectangleAnalysisValid)
        Assert.True(plain.IsRectangleLikeOuterLoop)
        Assert.Equal(1.0, plain.RectangleFillRatio, 6)
        Assert.Equal(4, plain.RectangleSupportCount)
        Assert.False(plain.HasCurvedOuterLoop)

        Dim ell = extractor.Extract(New ObjectCollection({PolygonFace(up, 48, New Dictionary(Of String, Edge), Pts(0, 0, 10, 0, 10, 3, 6, 3, 6, 6, 0, 6))}), Nothing, False)
        Assert.Equal(6, ell.OuterLoop.Count)
        Assert.False(ell.IsRectangleLikeOuterLoop)
        Assert.Equal(0.8, ell.RectangleFillRatio, 6)

        Dim known As New Dictionary(Of String, Edge)
        Dim topFace = PolygonFace(up, 48, known, Pts(0, 0, 8, 0, 8, 6, 0, 6))
        Dim chamfer = PolygonFace(New UnitVector(1, 0, 1), 17, known, New Point(8, 0, 1), New Point(10, 0, 0), New Point(10, 6, 0), New Point(8, 6, 1))
        Dim both = extractor.Extract(New ObjectCollection({chamfer, topFace}), Nothing, False)
        Assert.Single(both.AllLoops)
        Assert.Equal({0.0, 0.0, 10.0, 10.0}, both.OuterLoop.Select(Function(p) Math.Round(p.X, 6)).OrderBy(Function(x) x))
        Assert.True(both.IsRectangleLikeOuterLoop)

        ' The rectangle's right side bulges out as a half ellipse (x = 10 + 5 sin t).
        Dim curvedFace = PolygonFace(up, 74, New Dictionary(Of String, Edge), Pts(0, 0, 10, 0, 10, 6, 0, 6))
        Dim arcEdge = DirectCast(DirectCast(curvedFace.EdgeLoops, StubCollection)(1).Edges, StubCollection)(2)
        Dim ev As New CurveEvaluator()
        ev.SetValue("GetParamExtents", New Double() {0, Math.PI})
        ev.SetValue("GetPointAtParam", New Func(Of Object(), Object)(
            Function(args)
                Dim t = DirectCast(args(0), Double())(0)
                Return New Double() {10 + 5 * Math.Sin(t), 3 - 3 * Math.Cos(t), 1}
            End Function))
        arcEdge.SetValue("GeometryType", CurveTypeEnum.kCircularArcCurve)
        arcEdge.SetValue("Evaluator", ev)
        Dim curved = extractor.Extract(New ObjectCollection({curvedFace}), Nothing, False)
        Assert.True(curved.HasCurvedOuterLoop)
        Assert.True(curved.OuterLoop.Count > 8)
        Assert.False(curved.IsRectangleLikeOuterLoop)
    End Sub

    Private Shared Function ViewLooking(name As String, eye As Point) As DrawingView
        Dim v As New DrawingView() With {.Name = name}
        v.SetValue("Camera", New Camera() With {.Eye = eye, .Target = New Point(0, 0, 0)})
        Return v
    End Function

    ''' <summary>A drilled hole's circle as a view shows it: its edge's face was made by a hole feature.</summary>
    Private Shared Function HoleCircle(x As Double, y As Double) As DrawingCurve
        Dim hole As New HoleFeature()
        hole.SetValue("Name", "Otwór1")
        hole.SetValue("Type", ObjectTypeEnum.kHoleFeatureObject)
        Dim face As New Face()
        face.SetValue("CreatedByFeature", hole)
        Dim edge As New Edge()
        edge.SetValue("Type", ObjectTypeEnum.kEdgeObject)
        edge.SetValue("Faces", Col(Of Faces)({face}))
        Dim curve As New DrawingCurve()
        curve.SetValue("Type", ObjectTypeEnum.kDrawingCurveObject)
        curve.SetValue("ProjectedCurveType", Curve2dTypeEnum.kCircleCurve2d)
        curve.SetValue("ModelGeometry", edge)
        curve.CenterPoint = New Point2d(x, y)
        Return curve
    End Function

    ''' <summary>Standard views of a part on a sheet; the named ones show the given curves.</summary>
    Private Shared Function ViewsOnSheet(curves As Dictionary(Of String, DrawingCurve)) As Tuple(Of Sheet, UtworzWidoki)
        Dim drawing As New DrawingDocument()
        Dim sheet = drawing.Sheets.Add()
        sheet.SetValue("CreateGeometryIntent", New Func(Of Object(), Object)(
            Function(args) New GeometryIntent() With {.Geometry = args(0), .PointOnSheet = DirectCast(args(0), DrawingCurve).CenterPoint}))
        Dim part As New PartDocument()
        Dim widoki As New UtworzWidoki(New Inventor.Application(), sheet, part)
        For Each name In {"WIDOK1", "WIDOK PRAWY", "WIDOK LEWY", "WIDOK GÓRA", "WIDOK DÓŁ"}
            Dim v = sheet.DrawingViews.AddBaseView(part, New Point2d(0, 0), 1, ViewOrientationTypeEnum.kCurrentViewOrientation, DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
            v.Name = name
            Dim c As New DrawingCurvesEnumerator()
            If curves.ContainsKey(name) Then c.AddItem(curves(name))
            v.SetValue("DrawingCurves", New Func(Of Object(), Object)(Function(a) c))
            widoki.ListaWidokow.Add(name)
        Next
        Return Tuple.Create(sheet, widoki)
    End Function

    ' ROBO DRAW keeps the projected views that show holes and drops the rest, but always keeps one
    ' side view (the right one when none shows anything) so the part's depth is drawn.
    <Fact>
    Public Sub ViewsWithoutHolesAreDeletedButOneSideViewStays()
        Dim plain = ViewsOnSheet(New Dictionary(Of String, DrawingCurve))
        plain.Item2.AnalizujIKasujWidoki(New AnalizaTabeliIRzutow(Nothing, plain.Item2))
        Assert.Equal({"WIDOK1", "WIDOK PRAWY"}, plain.Item1.DrawingViews.Cast(Of DrawingView)().Select(Function(v) v.Name).ToArray())
        Assert.Equal({"WIDOK1", "WIDOK PRAWY"}, plain.Item2.ListaWidokow)

        Dim drilled = ViewsOnSheet(New Dictionary(Of String, DrawingCurve) From {{"WIDOK LEWY", HoleCircle(3, 2)}, {"WIDOK GÓRA", HoleCircle(5, 1)}})
        drilled.Item2.AnalizujIKasujWidoki(New AnalizaTabeliIRzutow(Nothing, drilled.Item2))
        Assert.Equal({"WIDOK1", "WIDOK LEWY", "WIDOK GÓRA"}, drilled.Item1.DrawingViews.Cast(Of DrawingView)().Select(Function(v) v.Name).ToArray())
    End Sub

    ' ROBO DRAW's auxiliary-view audit: a face with holes that no view looks at square-on needs an
    ' auxiliary view, made from a view that sees the face edge-on; a view about to be deleted that
    ' alone shows a face with holes is kept.
    <Fact>
    Public Sub AuxViewAuditPlansUncoveredHoleFacesAndKeepsTheirOnlyView()
        Dim top As Face = Nothing, bottom As Face = Nothing
        Dim part = Plate(top, bottom)
        For i As Integer = 1 To 2
            AddLoop(top, False, {NewEdge(CurveTypeEnum.kCircleCurve, Nothing, Nothing, Nothing, top, NewFace(SurfaceTypeEnum.kCylinderSurface))})
        Next
        Dim slope = PolygonFace(New UnitVector(0, -1, 1), 20, New Dictionary(Of String, Edge), New Point(0, 0, 1), New Point(10, 0, 1), New Point(10, -1, 0), New Point(0, -1, 0))
        AddLoop(slope, False, {NewEdge(CurveTypeEnum.kCircleCurve, Nothing, Nothing, Nothing, slope, NewFace(SurfaceTypeEnum.kCylinderSurface))})
        AddFaces(part, slope)

        Dim drawing As New DrawingDocument()
        Dim sheet = drawing.Sheets.Add()
        sheet.DrawingViews.AddItem(ViewLooking("WIDOK1", New Point(0, 0, 10)))
        sheet.DrawingViews.AddItem(ViewLooking("WIDOK2", New Point(0, -10, 0)))
        sheet.DrawingViews.AddItem(ViewLooking("WIDOK3", New Point(10, 0, 0)))

        Dim plans = RoboAuxiliaryViewAuditHelper.PobierzPlanRzutowPomocniczych(Nothing, drawing, part, Nothing, "WIDOK1", 7.0, 12.0, 1, True, Nothing)
        Assert.Equal(2, plans.Count)
        Dim plateTop = plans.Single(Function(p) p.SourceFace Is top)
        Assert.True(plateTop.IsAlreadyCovered)
        Assert.Equal({"WIDOK1"}, plateTop.CoveringViewNames)
        Dim slopePlan = plans.Single(Function(p) p.SourceFace Is slope)
        Assert.False(slopePlan.IsAlreadyCovered)
        Assert.Equal("WIDOK3", slopePlan.ParentViewName)
        Assert.True(slopePlan.ParentViewCanCreateAux)
        Assert.Equal(10.0, slopePlan.SourceEdge.StartVertex.Point.DistanceTo(slopePlan.SourceEdge.StopVertex.Point), 6)

        Assert.Equal(1, RoboAuxiliaryViewAuditHelper.LogujBrakujaceRzutyScianZOtworami(Nothing, drawing, part, 7.0, 1, False, Nothing))

        Dim doUsuniecia As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"WIDOK1", "WIDOK3"}
        Assert.Equal(1, RoboAuxiliaryViewAuditHelper.ChronWidokiWymaganePrzezAudyt(Nothing, drawing, part, doUsuniecia, 7.0, 1, "WIDOK1", 12.0, Nothing))
        Assert.Equal({"WIDOK3"}, doUsuniecia)
    End Sub

End Class
