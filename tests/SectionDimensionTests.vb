Imports EVTAVO
Imports Inventor

''' <summary>
''' The section-view hole dimensioning of ROBO DRAW (WymiarowaniePrzekrojowNowe running
''' RoboSectionHoleDimensionEngine and its layout engine), on a plate made as a user makes it (an
''' imported block with hole features drilled into it), drawn with a top base view and section A
''' cut along the holes, placed under it and reversed as ROBO DRAW makes it; the dimensions are read
''' back from the sheet. Scale 1, sheet cm.
''' </summary>
Public Class SectionDimensionTests

    Private ReadOnly app As New Inventor.Application()

    ''' <summary>A plate 10 x 6 x 3 cm (x, y, z from 0); holes are drilled at (x, 3) from its top.</summary>
    Private Function Plate() As PartComponentDefinition
        Dim part = CType(app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim box = app.TransientGeometry.CreateBox()
        box.Extend(app.TransientGeometry.CreatePoint(0, 0, 0)) : box.Extend(app.TransientGeometry.CreatePoint(10, 6, 3))
        StandInParts.Import(part, app.TransientBRep.CreateSolidBlock(box))
        Return part.ComponentDefinition
    End Function

    Private Function At(def As PartComponentDefinition, ParamArray xs As Double()) As ObjectCollection
        Dim top = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(top)
        Dim pts = app.TransientObjects.CreateObjectCollection()
        For Each x In xs
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(app.TransientGeometry.CreatePoint(x, 3, 3))))
        Next
        Return pts
    End Function

    ''' <summary>
    ''' The part's drawing: the top view WIDOK1 and section A along y = 3, and when asked section B along
    ''' x = bx, each from a sketch line across the base view, as ROBO DRAW adds them; then the section
    ''' dimensioning as ROBO DRAW runs it. The sheet's dimensions come back.
    ''' </summary>
    Private Function Draw(def As PartComponentDefinition, Optional bx As Double = -1) As Sheet
        Dim drawing = CType(app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim sheet = drawing.ActiveSheet
        Dim base = sheet.DrawingViews.AddBaseView(def.Document, app.TransientGeometry.CreatePoint2d(20, 20), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                  DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
        base.Name = "WIDOK1"
        Dim section = Function(name As String, a As Point2d, b As Point2d, position As Point2d)
                          Dim sketch As DrawingSketch = base.Sketches.Add()
                          sketch.Edit()
                          sketch.SketchLines.AddByTwoPoints(sketch.SheetToSketchSpace(a), sketch.SheetToSketchSpace(b))
                          sketch.ExitEdit()
                          Dim v = sheet.DrawingViews.AddSectionView(base, sketch, position, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle, base.ScaleString, True, , True, True)
                          v.ReverseDirection()
                          v.Name = name
                          Return v
                      End Function
        ' The base view shows the plate's x, y from 15, 17: y = 3 is the sheet's 20.
        Dim tg = app.TransientGeometry
        section("A", tg.CreatePoint2d(14, 20), tg.CreatePoint2d(26, 20), tg.CreatePoint2d(20, 9))
        If bx >= 0 Then section("B", tg.CreatePoint2d(15 + bx, 16), tg.CreatePoint2d(15 + bx, 24), tg.CreatePoint2d(8, 20))

        Call New WymiarowaniePrzekrojowNowe(sheet, app).UruchomWymiarowanie()
        Return sheet
    End Function

    ''' <summary>The user's centerline through the two curves given: their middles, or points lifted from them.</summary>
    Private Sub CenterlineThrough(sheet As Sheet, a As DrawingCurve, b As DrawingCurve, Optional lift As Double = 0)
        Dim points = app.TransientObjects.CreateObjectCollection()
        For Each c In {a, b}
            points.Add(sheet.CreateGeometryIntent(c, app.TransientGeometry.CreatePoint2d(c.MidPoint.X, c.MidPoint.Y + lift)))
        Next
        sheet.Centerlines.Add(points)
    End Sub

    Private Shared Function Dims(sheet As Sheet) As List(Of DrawingDimension)
        Return CType(sheet.DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().ToList()
    End Function

    ''' <summary>
    ''' The dimensions' texts on section A stand clear of its lines and of each other: no line passes
    ''' through a text's box, no two boxes overlap.
    ''' </summary>
    Private Shared Sub AssertTextsClear(sheet As Sheet)
        Dim lines = CType(sheet.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "A").DrawingCurves, IEnumerable).Cast(Of DrawingCurve)().ToList()
        Dim boxes = Dims(sheet).Concat(CType(sheet.DrawingNotes, DrawingNotes).HoleThreadNotes.Cast(Of DrawingDimension)()).Select(Function(d) CType(d.Text.RangeBox, Box2d)).ToList()
        For Each b In boxes
            For Each c In lines
                ' The part of the line within the box's x and y spans (Liang-Barsky).
                Dim t0 = 0.0, t1 = 1.0, a = c.StartPoint, dx = c.EndPoint.X - a.X, dy = c.EndPoint.Y - a.Y
                For Each edge In {({-dx, a.X - b.MinPoint.X}), ({dx, b.MaxPoint.X - a.X}), ({-dy, a.Y - b.MinPoint.Y}), ({dy, b.MaxPoint.Y - a.Y})}
                    If edge(0) = 0 Then
                        If edge(1) < 0 Then t0 = 2
                    ElseIf edge(0) < 0 Then
                        t0 = Math.Max(t0, edge(1) / edge(0))
                    Else
                        t1 = Math.Min(t1, edge(1) / edge(0))
                    End If
                Next
                Assert.True(t0 > t1, $"a line crosses the text at {b.MinPoint.X}, {b.MinPoint.Y}")
            Next
            Assert.Single(boxes.Where(Function(o) o.MinPoint.X < b.MaxPoint.X AndAlso b.MinPoint.X < o.MaxPoint.X AndAlso o.MinPoint.Y < b.MaxPoint.Y AndAlso b.MinPoint.Y < o.MaxPoint.Y))
        Next
    End Sub

    Private Shared Function Value(d As DrawingDimension) As Double
        Return Math.Round(d.ModelValue, 6)
    End Function

    Private Shared Function CurveOf(d As DrawingDimension) As DrawingCurve
        Return CType(CType(d.IntentOne, GeometryIntent).Geometry, DrawingCurve)
    End Function

    ''' <summary>The hole whose face the dimensioned curve's edge bounds.</summary>
    Private Shared Function HoleOf(d As DrawingDimension) As String
        Return HoleOf(CurveOf(d))
    End Function

    Private Shared Function HoleOf(c As DrawingCurve) As String
        Dim e = CType(c.ModelGeometry, Edge)
        Return CType(e.Faces, IEnumerable).Cast(Of Face)().Select(Function(f) TryCast(f.CreatedByFeature, HoleFeature)).First(Function(h) h IsNot Nothing).Name
    End Function

    Private Shared Function Across(d As DrawingDimension) As Boolean
        Dim c = CurveOf(d)
        Return Math.Abs(c.StartPoint.Y - c.EndPoint.Y) < 0.000001
    End Function

    ''' <summary>
    ''' A blind Ø10 hole 20 deep gets its diameter across its rim (Ø) and its depth along its wall; a
    ''' through hole beside it its diameter only. Section B through the through hole again adds nothing:
    ''' each step is made once per hole.
    ''' </summary>
    <Fact>
    Public Sub RoboDrawSections_BlindHoleGetsDiameterAndDepth_ThroughHoleItsDiameterOnce()
        Dim def = Plate()
        def.Features.HoleFeatures.AddDrilledByDistanceExtent(At(def, 3), 1.0, 2.0, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        def.Features.HoleFeatures.AddDrilledByThroughAllExtent(At(def, 7), 1.0, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)

        Dim sheet = Draw(def, 7)
        Dim made = Dims(sheet)

        Dim sectionA = made.Select(Function(d) CType(CurveOf(d).Parent, DrawingView).Name).Distinct()
        Assert.Equal({"A"}, sectionA)
        Assert.Equal({"Hole1 1 across Ø<DimensionValue/>", "Hole1 2 along ", "Hole2 1 across Ø<DimensionValue/>"},
                     made.Select(Function(d) $"{HoleOf(d)} {Value(d)} {If(Across(d), "across", "along")} {CStr(d.Text.FormattedText)}").OrderBy(Function(t) t).ToArray())
        AssertTextsClear(sheet)
    End Sub

    ''' <summary>
    ''' A blind Ø10 hole drilled 20 deep into the plate's side along the cut lies in section A with its
    ''' walls along the section and its rims across it, so no line across it gives its diameter: with
    ''' only a centerline crossing it (through its walls' middles) it gets nothing; with one drawn along
    ''' it 0.08 mm off its axis nothing either (the dimension measures Ø9.84, not the hole's Ø10). Once
    ''' the user draws its axis (through its rims' middles) it gets its diameter from a wall to that axis,
    ''' doubled, shown with Ø, the other centerlines notwithstanding.
    ''' </summary>
    <Fact>
    Public Sub SideHole_TakesItsDiameterFromAWallToItsAxisCenterline_NotFromACrossingOne()
        Dim def = Plate()
        Dim side = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.X < -0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(side)
        Dim pts = app.TransientObjects.CreateObjectCollection()
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(app.TransientGeometry.CreatePoint(0, 3, 1.5))))
        def.Features.HoleFeatures.AddDrilledByDistanceExtent(pts, 1.0, 2.0, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Dim sheet = Draw(def)
        Dim curves = CType(sheet.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "A").DrawingCurves, IEnumerable).Cast(Of DrawingCurve)().ToList()
        Dim ofHole = Function(round As Boolean) curves.Where(Function(c) TypeOf CType(c.ModelGeometry, Edge).Geometry Is Circle = round AndAlso
                                                                CType(c.ModelGeometry, Edge).Faces(1).SurfaceType = SurfaceTypeEnum.kCylinderSurface).ToList()
        Dim rims = ofHole(True), walls = ofHole(False)
        Assert.Equal(2, rims.Count)
        Assert.Equal(2, walls.Count)

        CenterlineThrough(sheet, walls(0), walls(1))
        Call New WymiarowaniePrzekrojowNowe(sheet, app).UruchomWymiarowanie()
        Assert.Empty(Dims(sheet))
        CenterlineThrough(sheet, rims(0), rims(1), 0.008)
        Call New WymiarowaniePrzekrojowNowe(sheet, app).UruchomWymiarowanie()
        Assert.Empty(Dims(sheet))

        CenterlineThrough(sheet, rims(0), rims(1))
        Call New WymiarowaniePrzekrojowNowe(sheet, app).UruchomWymiarowanie()
        Dim made = Dims(sheet).Single()
        Assert.Equal(1.0, Value(made))
        Assert.Equal("Ø<DimensionValue/>", CStr(made.Text.FormattedText))
        Assert.Contains(CurveOf(made), walls)
        Assert.IsType(Of Centerline)(CType(made.IntentTwo, GeometryIntent).Geometry)
    End Sub

    ''' <summary>
    ''' A counterbore Ø20 10 deep over a Ø10 hole through the plate: the recess depth on its wall, the
    ''' hole's diameter (Ø) and the recess's across their rims, no hole depth.
    ''' </summary>
    <Fact>
    Public Sub CounterboreThroughHole_GetsRecessDepthAndBothDiameters_ButNoHoleDepth()
        Dim def = Plate()
        def.Features.HoleFeatures.AddCBoreByThroughAllExtent(At(def, 5), 1.0, PartFeatureExtentDirectionEnum.kPositiveExtentDirection, 2.0, 1.0)

        Dim made = Dims(Draw(def))

        Assert.Equal({"1 across Ø<DimensionValue/>", "1 along ", "2 across "},
                     made.Select(Function(d) $"{Value(d)} {If(Across(d), "across", "along")} {CStr(d.Text.FormattedText)}").OrderBy(Function(t) t).ToArray())
    End Sub

    ''' <summary>
    ''' An M10 thread 15 deep in a blind tap drilling (Ø8.5, 20 deep) gets its thread note on the thread's
    ''' major-diameter line, its thread depth, the drill's diameter and depth; an M10 thread through the
    ''' whole drilling beside it gets its note but no thread depth, its text moved off the first note's.
    ''' Saved and reopened, the drawing has each text where the layout left it, on the section's curve it stood on.
    ''' </summary>
    <Fact>
    Public Sub TappedBlindHole_GetsThreadNoteAndThreadDepth_BesideDrillDiameterAndDepth()
        Dim def = Plate()
        Dim holes = def.Features.HoleFeatures
        Dim tap = holes.CreateTapInfo(True, "ISO Metric profile", "M10x1.5", "6H", False, 1.5)
        holes.AddDrilledByDistanceExtent(At(def, 3), tap, 2.0, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Dim full = holes.CreateTapInfo(True, "ISO Metric profile", "M10x1.5", "6H", True)
        holes.AddDrilledByDistanceExtent(At(def, 4.5), full, 2.0, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)

        Dim sheet = Draw(def)

        Assert.Equal({"Hole1 0.85", "Hole1 1.5", "Hole1 2", "Hole2 0.85", "Hole2 2"},
                     Dims(sheet).Select(Function(d) $"{HoleOf(d)} {Value(d)}").OrderBy(Function(t) t).ToArray())
        AssertTextsClear(sheet)
        Dim notes = CType(sheet.DrawingNotes, DrawingNotes).HoleThreadNotes.Cast(Of HoleThreadNote)().ToList()
        Assert.Equal({"M10x1.5", "M10x1.5"}, notes.Select(Function(n) CStr(n.Text.Text)))
        ' The partial thread's note stands on its major diameter, where the thread ends.
        Dim curveOf = Function(n As HoleThreadNote) CType(CType(n.Intent, GeometryIntent).Geometry, DrawingCurve)
        Dim curve = curveOf(notes.First(Function(n) HoleOf(curveOf(n)) = "Hole1"))
        Assert.Equal(1.0, curve.StartPoint.DistanceTo(curve.EndPoint), 6)
        Dim spot = Function(p As Point2d) If(p Is Nothing, "-", $"{Math.Round(p.X, 6)} {Math.Round(p.Y, 6)}")
        Dim texts = Function(s As Sheet) Dims(s).Concat(CType(s.DrawingNotes, DrawingNotes).HoleThreadNotes.Cast(Of DrawingDimension)()).
            Select(Function(d) $"{d.Text.Text} {spot(d.Text.Origin)} on {spot(TryCast(CType(If(d.IntentOne, d.Intent), GeometryIntent).Geometry, DrawingCurve)?.StartPoint)} {spot(TryCast(CType(If(d.IntentOne, d.Intent), GeometryIntent).Geometry, DrawingCurve)?.EndPoint)}").ToArray()
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "evtavo-section-" & Guid.NewGuid().ToString("N"))).FullName
        def.Document.SaveAs(IO.Path.Combine(folder, "P.ipt"), False) : CType(sheet.Parent, DrawingDocument).SaveAs(IO.Path.Combine(folder, "P.idw"), False)
        Assert.Equal(texts(sheet), texts(CType(New Inventor.Application().Documents.Open(IO.Path.Combine(folder, "P.idw")), DrawingDocument).Sheets(1)))
        IO.Directory.Delete(folder, True)
    End Sub

End Class
