Imports System.Reflection
Imports EVTAVO
Imports EVTAVO.My
Imports Inventor

''' <summary>
''' ROBO DRAW of a part: the dimension helpers WymiarowanieWidokow calls, on parts made with the stand-in's
''' features and drawings made through its drawing API.
''' </summary>
Public Class DrawingDimsTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-dims-")
    End Sub

    Private ReadOnly _tg As TransientGeometry = _app.TransientGeometry

    ' WymiarujZwyklaCzesc's auxiliary-view step: a wall 10 x 1 x 6 cm with two holes drilled through its
    ' front; the user adds an auxiliary view below the top view, square to its front edge. The holes are
    ' seen as circles there: a horizontal and a vertical ordinate set from the view's lowest left point
    ' through each hole's centre.
    <Fact>
    Public Sub AuxiliaryView_HolesGetOrdinateSetsFromTheViewsCorner()
        Dim part = Block(10, 1, 6), def = part.ComponentDefinition
        Dim front = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Y < -0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(front)
        Dim pts = _app.TransientObjects.CreateObjectCollection()
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_tg.CreatePoint(2, 0, 2))))
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_tg.CreatePoint(5, 0, 4))))
        def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, 0.66, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim sheet = drawing.Sheets(1)
        Dim top = sheet.DrawingViews.AddBaseView(part, _tg.CreatePoint2d(15, 20), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        Dim edge = top.DrawingCurves().Cast(Of DrawingCurve)().Where(Function(c) c.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d AndAlso c.StartPoint.Y = c.EndPoint.Y).OrderBy(Function(c) c.StartPoint.Y).First()
        sheet.DrawingViews.AddAuxiliaryView(top, edge, _tg.CreatePoint2d(15, 10), DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle, "1:1", True, "AUX 1")

        RoboAuxHoleDimensionHelper.WymiarujIOpiszRzutyPomocnicze(_app, sheet, 1.0, _app.TransientGeometry, Nothing)

        Dim sets = CType(sheet.DrawingDimensions, DrawingDimensions).OrdinateDimensionSets.Cast(Of OrdinateDimensionSet)().ToList()
        Assert.Equal({DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kVerticalDimensionType}, sets.Select(Function(o) o.DimensionType).ToArray())
        Dim points = Function(o As OrdinateDimensionSet) o.Members.Cast(Of OrdinateDimension)().Select(Function(m) CType(CType(m.Intent, GeometryIntent).PointOnSheet, Point2d))
        ' The view's centre (15, 10) is the wall's (5, 3) in x and z.
        Assert.Equal({10.0, 12.0, 15.0}, points(sets(0)).Select(Function(p) Math.Round(p.X, 6)).ToArray())
        Assert.Equal({7.0, 9.0, 11.0}, points(sets(1)).Select(Function(p) Math.Round(p.Y, 6)).ToArray())
    End Sub

    ' A 10 x 8 x 1 cm plate whose top corners are cut round by cylinders (r 1 at the right, r 0.5 at
    ' the left) with a through slot (r 0.3, centres x 4 and 6 at y 4), imported as the part's base feature.
    ' A new part whose body is a block from the origin to (x, y, z), imported.
    Private Function Block(x As Double, y As Double, z As Double) As PartDocument
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument), box = _tg.CreateBox()
        box.Extend(_tg.CreatePoint(0, 0, 0)) : box.Extend(_tg.CreatePoint(x, y, z))
        StandInParts.Import(part, _app.TransientBRep.CreateSolidBlock(box))
        Return part
    End Function

    Private Function RoundedPlate() As PartDocument
        Dim brep = _app.TransientBRep, tg = _app.TransientGeometry
        Dim box = tg.CreateBox()
        box.Extend(_tg.CreatePoint(0, 0, 0)) : box.Extend(_tg.CreatePoint(10, 8, 1))
        Dim plate = brep.CreateSolidBlock(box)
        For Each c In {({10.0, 8, 1}), ({0.0, 8, 0.5}), ({4.0, 4, 0.3}), ({6.0, 4, 0.3})}
            brep.DoBoolean(plate, brep.CreateSolidCylinderCone(_tg.CreatePoint(c(0), c(1), -1), _tg.CreatePoint(c(0), c(1), 2), c(2), c(2), c(2)), BooleanTypeEnum.kBooleanTypeDifference)
        Next
        Dim slot = tg.CreateBox()
        slot.Extend(_tg.CreatePoint(4, 3.7, -1)) : slot.Extend(_tg.CreatePoint(6, 4.3, 2))
        brep.DoBoolean(plate, brep.CreateSolidBlock(slot), BooleanTypeEnum.kBooleanTypeDifference)
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        StandInParts.Import(part, plate)
        Return part
    End Function

    ' ROBO DRAW of the part up to its table analysis, as Main runs it in manual mode: the contour the
    ' user picks (the given faces, then Esc), the cutouts, the drawing, its views and the analysis.
    Private Function Analysed(part As PartDocument, ParamArray picks As Object()) As AnalizaTabeliIRzutow
        Return CType(RoboDrawPart(_app, part, "CzescAnalizujTabele", False, picks)("analizatorTabel"), AnalizaTabeliIRzutow)
    End Function

    ' The arcs the sheet's radius dimensions stand on, as (centre x, y, radius) on the sheet.
    Private Shared Function Radii(sheet As Sheet) As Double()()
        Return CType(sheet.DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().Select(Function(d) DirectCast(DirectCast(d.IntentOne, GeometryIntent).Geometry, DrawingCurve)).
            Where(Function(c) c.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d).Select(Function(c) {Math.Round(c.CenterPoint.X, 6), Math.Round(c.CenterPoint.Y, 6), Math.Round(c.CenterPoint.DistanceTo(c.StartPoint), 6)}).ToArray()
    End Function

    ' WymiarujZwyklaCzesc's radius step on the main view. With no contour table (no contour picked)
    ' the arcs of the outer outline get a radius each (the corners), the slot's arcs inside do not.
    ' With the top face picked as the contour, its table's points are the outline's: an arc whose ends
    ' are both table points gets its radius (the corners), the slot's arcs do not.
    <Fact>
    Public Sub ContourRadii_OnlyArcsWhoseEndsAreContourTablePoints_OutlineRadiiOnlyOnTheOuterChain()
        Dim part = RoundedPlate()
        Dim analiza = Analysed(part)
        Dim main = analiza.MenadzerWidokow.WidokGlowny, sheet = main.Parent
        Assert.False(analiza.TabelaKonturuPotrzebna)
        Dim arcs = CType(main.DrawingCurves(), IEnumerable).Cast(Of DrawingCurve)().Where(Function(c) c.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d)
        Assert.Equal({0.3, 0.5, 1.0}, arcs.Select(Function(c) Math.Round(c.CenterPoint.DistanceTo(c.MidPoint) / main.Scale, 6)).Distinct().OrderBy(Function(r) r))

        RoboRadiusDimensionHelper.WymiarowaniePromieniZewnetrznegoObrysuBezTabeli(_app, sheet, main, 0.03)
        ' The plate's corners on the sheet: its lower left at the view's, 10 x 8 at the view's scale.
        Dim corners = Function(v As DrawingView) {({v.Left + 10 * v.Scale, v.Top - v.Height + 8 * v.Scale, 1 * v.Scale}), ({v.Left, v.Top - v.Height + 8 * v.Scale, 0.5 * v.Scale})}.
            Select(Function(r) r.Select(Function(x) Math.Round(x, 6)).ToArray()).OrderBy(Function(r) r(0)).ToArray()
        Assert.Equal(corners(main), Radii(sheet).OrderBy(Function(r) r(0)).ToArray())

        Dim top = CType(part.ComponentDefinition.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5)
        analiza = Analysed(part, top)
        main = analiza.MenadzerWidokow.WidokGlowny : sheet = main.Parent
        Assert.True(analiza.TabelaKonturuPotrzebna)
        RoboRadiusDimensionHelper.WymiarowaniePromieniKonturuNaWidoku(_app, sheet, main, analiza.CentermarksKonturu, 0.05)
        Assert.Equal(corners(main), Radii(sheet).OrderBy(Function(r) r(0)).ToArray())
    End Sub

    ' Each ordinate set made on the view: its direction and its members' sheet X (horizontal) or Y.
    Private Shared Function Ordinates(view As DrawingView) As Tuple(Of DimensionTypeEnum, Double())()
        Return CType(view.Parent.DrawingDimensions, DrawingDimensions).OrdinateDimensionSets.Cast(Of OrdinateDimensionSet)().Select(Function(o) Tuple.Create(o.DimensionType,
            o.Members.Cast(Of OrdinateDimension)().Select(Function(m) CType(m.Intent, GeometryIntent)).Where(Function(i) DirectCast(i.Geometry, DrawingCurve).Parent Is view).
            Select(Function(i) Math.Round(If(o.DimensionType = DimensionTypeEnum.kHorizontalDimensionType, i.PointOnSheet.X, i.PointOnSheet.Y), 6)).ToArray())).
            Where(Function(t) t.Item2.Length > 0).ToArray()
    End Function

    ' WymiarujZwyklaCzesc's side-hole step, then its cutout step on the side views as it calls them: a
    ' 10 x 8 x 4 cm block with a half-round notch (r 1) run along its top edge (x) at y 4 is seen in
    ' true shape on the left and right views; with no side hole there, each view gets a horizontal set
    ' from its outer edge (the right one on WIDOK PRAWY) and a vertical one from its lowest point, then
    ' each new X and Y of the notch (the arc's centre, the ends of the top edges beside it).
    <Fact>
    Public Sub CutoutOrdinates_AMissingSetIsMadeFromTheViewBase()
        Dim brep = _app.TransientBRep, box = _app.TransientGeometry.CreateBox()
        box.Extend(_tg.CreatePoint(0, 0, 0)) : box.Extend(_tg.CreatePoint(10, 8, 4))
        Dim block = brep.CreateSolidBlock(box)
        brep.DoBoolean(block, brep.CreateSolidCylinderCone(_tg.CreatePoint(-1, 4, 4), _tg.CreatePoint(11, 4, 4), 1, 1, 1), BooleanTypeEnum.kBooleanTypeDifference)
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        StandInParts.Import(part, block)
        Dim analiza = Analysed(part)
        Dim widoki = analiza.MenadzerWidokow, sheet = widoki.WidokGlowny.Parent
        Assert.Equal(RoboCutoutDetector.RoboCutoutKind.OpenEdgeCutout, Assert.Single(widoki.DetectedCutouts).Kind)

        WymiarowanieWidokow.Inicjalizuj(_app)
        Dim sets As New Dictionary(Of String, LorbetorSideOrdinateSetPair)(StringComparer.OrdinalIgnoreCase)
        RoboSideHoleDimensionHelper.WymiarowanieOtwNaRzutachBocznych(_app, sheet, widoki.ListaWidokow, 1.0, False, _app.TransientGeometry, sets)
        Assert.Empty(sets)
        GetType(WymiarowanieWidokow).GetMethod("WymiarujWycieciaNaWidokachBocznych", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {sheet, widoki, sets, analiza, True})

        For Each name In {"WIDOK LEWY", "WIDOK PRAWY"}
            Dim v = CType(sheet, Sheet).DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = name)
            Dim near As Double = If(name = "WIDOK PRAWY", v.Left + v.Width, v.Left), far As Double = If(name = "WIDOK PRAWY", v.Left, v.Left + v.Width), bottom As Double = v.Top - v.Height
            Dim made = Ordinates(v)
            Assert.Equal({DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kVerticalDimensionType}, made.Select(Function(t) t.Item1).ToArray())
            Assert.Equal({near, far}.Select(Function(x) Math.Round(x, 6)).ToArray(), made(0).Item2)
            Assert.Equal({0.0, 3, 4, 5, 8}.Select(Function(y) Math.Round(bottom + y * CDbl(v.Scale), 6)).ToArray(), made(1).Item2.OrderBy(Function(y) y).ToArray())
        Next
        Assert.Empty(Ordinates(widoki.WidokGlowny))
    End Sub

    ' WymiarujZwyklaCzesc's cutout step on the main view (WIDOK1), as it calls it, on a 10 x 8 x 1 cm
    ' plate with a through slot (r 0.5, centres x 3 and 6 at y 3) and (pocket) a 1 x 1 cm pocket 0.4
    ' deep. The slot is a closed cutout: with the internal contour table setting off it gets nothing;
    ' with it on, ordinate sets from the view's lower left corner to its points, and its radius; when
    ' the analysis needs the internal contour table (the pocket is listed there), only its radius.
    <Fact>
    Public Sub ClosedCutouts_NeedTheirSetting_AndOnTheMainViewGetOnlyRadiiWhenTheContourTableListsThem()
        Dim saved = MySettings.Default.RD_EnableInternalContourTable
        Dim run = Function(setting As Boolean, pocket As Boolean) As DrawingView
                      MySettings.Default.RD_EnableInternalContourTable = setting
                      Dim brep = _app.TransientBRep, tg = _app.TransientGeometry
                      Dim block = Function(a As Point, b As Point)
                                      Dim box = tg.CreateBox()
                                      box.Extend(a) : box.Extend(b)
                                      Return brep.CreateSolidBlock(box)
                                  End Function
                      Dim plate = block(_tg.CreatePoint(0, 0, 0), _tg.CreatePoint(10, 8, 1))
                      Dim cut = Sub(a As Point, b As Point) brep.DoBoolean(plate, block(a, b), BooleanTypeEnum.kBooleanTypeDifference)
                      For Each x In {3.0, 6.0}
                          brep.DoBoolean(plate, brep.CreateSolidCylinderCone(_tg.CreatePoint(x, 3, -1), _tg.CreatePoint(x, 3, 2), 0.5, 0.5, 0.5), BooleanTypeEnum.kBooleanTypeDifference)
                      Next
                      cut(_tg.CreatePoint(3, 2.5, -1), _tg.CreatePoint(6, 3.5, 2))
                      If pocket Then cut(_tg.CreatePoint(1, 5, 0.6), _tg.CreatePoint(2, 6, 2))
                      Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
                      StandInParts.Import(part, plate)
                      Dim analiza = Analysed(part)
                      Assert.Equal(setting AndAlso pocket, analiza.TabelaKonturuWewPotrzebna)
                      WymiarowanieWidokow.Inicjalizuj(_app)
                      GetType(WymiarowanieWidokow).GetMethod("WymiarujWycieciaWidokuGlownego", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {analiza.MenadzerWidokow.WidokGlowny.Parent, analiza.MenadzerWidokow, analiza, True})
                      Return analiza.MenadzerWidokow.WidokGlowny
                  End Function
        Try
            Dim main = run(False, False)
            Assert.Empty(Ordinates(main))
            Assert.Empty(Radii(main.Parent))

            main = run(True, False)
            Dim x0 As Double = main.Left, y0 As Double = main.Top - main.Height, s As Double = main.Scale
            Dim made = Ordinates(main)
            Assert.Equal({DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kVerticalDimensionType}, made.Select(Function(t) t.Item1).ToArray())
            Assert.Equal({0.0, 3, 6}.Select(Function(x) Math.Round(x0 + x * s, 6)).ToArray(), made(0).Item2.OrderBy(Function(x) x).ToArray())
            Assert.Equal({0.0, 2.5, 3, 3.5}.Select(Function(y) Math.Round(y0 + y * s, 6)).ToArray(), made(1).Item2.OrderBy(Function(y) y).ToArray())
            Assert.Equal(0.5 * s, Assert.Single(Radii(main.Parent))(2), 6)

            main = run(True, True)
            Assert.Empty(Ordinates(main))
            Assert.Equal(0.5 * main.Scale, Assert.Single(Radii(main.Parent))(2), 6)
        Finally
            MySettings.Default.RD_EnableInternalContourTable = saved
        End Try
    End Sub

    ' ROBO DRAW's dimension step (CzescWymiaruj) on a 10 x 6 x 3 cm block with two M6x1 holes 2 deep tapped
    ' into its right face at (y, z) (2, 1.5) and (4, 1): seen as circles on the side view WIDOK LEWY, they get
    ' a horizontal set from the view's leftmost point and a vertical one from its lowest point through each
    ' hole's centre, and a thread note each (its thread, formatted with its depth, shown so) right of the view.
    <Fact>
    Public Sub SideViewHoles_GetOrdinateSetsAndThreadNotes()
        Dim part = Block(10, 6, 3), def = part.ComponentDefinition
        Dim right = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.X > 0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(right)
        Dim pts = _app.TransientObjects.CreateObjectCollection()
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_tg.CreatePoint(10, 2, 1.5))))
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_tg.CreatePoint(10, 4, 1))))
        Dim holes = def.Features.HoleFeatures
        holes.AddDrilledByDistanceExtent(pts, holes.CreateTapInfo(True, "ISO Metric profile", "M6x1", "6H", True), 2, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Dim state = RoboDrawPart(_app, part, "CzescDopasujArkusz", False)
        Steps(New ThisRule_Draw(_app, Nothing, False), state, "CzescWymiaruj")

        Dim v = CType(state("oSheet"), Sheet).DrawingViews.Cast(Of DrawingView)().First(Function(w) w.Name = "WIDOK LEWY")
        Dim s As Double = v.Scale, bottom As Double = v.Top - v.Height
        Dim made = Ordinates(v)
        Assert.Equal({DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kVerticalDimensionType}, made.Select(Function(t) t.Item1).ToArray())
        Assert.Equal({0.0, 1, 1.5}.Select(Function(z) Math.Round(v.Left + z * s, 6)).ToArray(), made(0).Item2.OrderBy(Function(x) x).ToArray())
        Assert.Equal({0.0, 2, 4}.Select(Function(y) Math.Round(bottom + y * s, 6)).ToArray(), made(1).Item2.OrderBy(Function(y) y).ToArray())
        Dim notes = CType(v.Parent.DrawingNotes, DrawingNotes).HoleThreadNotes.Cast(Of HoleThreadNote)().ToList()
        Assert.Equal({v.Left + 1 * s, bottom + 4 * s, v.Left + 1.5 * s, bottom + 2 * s}.Select(Function(c) Math.Round(c, 6)),
                     notes.Select(Function(n) CType(CType(n.Intent, GeometryIntent).Geometry, DrawingCurve).CenterPoint).OrderBy(Function(c) c.X).SelectMany(Function(c) {Math.Round(c.X, 6), Math.Round(c.Y, 6)}))
        Assert.All(notes, Sub(n)
                              Assert.Equal("M6x1", CStr(n.Text.FormattedText))
                              Assert.Contains("kThreadDepthHoleProperty", CStr(n.FormattedHoleThreadNote))
                              Assert.Equal("M6x1 x 20.00", CStr(n.Text.Text))
                              Assert.True(CType(n.Text.Origin, Point2d).X > v.Left + v.Width)
                          End Sub)
    End Sub

    ' ROBO DRAW's dimension step (CzescWymiaruj) on a 10 x 6 x 3 cm block with a hole drilled 2 deep into its right face
    ' at (y, z) (1.5, 1), a half-round groove (r 1) run along its top at y 4, and a slot through it from the top (r 0.4,
    ' centres x 3 and 6 at y 1.5). WIDOK LEWY shows z across and y up: the groove's points join the sets the side-hole
    ' step made there for the hole (its z 3; its y 3, 4, 5 and the block's 6). The slot's two hole table rows, of one
    ' description, share one tag.
    <Fact>
    Public Sub SideViewCutouts_JoinTheHolesOrdinateSets_AndTableRowsOfOneDescriptionShareATag()
        Dim brep = _app.TransientBRep, box = _tg.CreateBox(), slot = _tg.CreateBox()
        box.Extend(_tg.CreatePoint(0, 0, 0)) : box.Extend(_tg.CreatePoint(10, 6, 3))
        slot.Extend(_tg.CreatePoint(3, 1.1, -1)) : slot.Extend(_tg.CreatePoint(6, 1.9, 4))
        Dim block = brep.CreateSolidBlock(box)
        For Each tool In {brep.CreateSolidCylinderCone(_tg.CreatePoint(-1, 4, 3), _tg.CreatePoint(11, 4, 3), 1, 1, 1), brep.CreateSolidBlock(slot),
                          brep.CreateSolidCylinderCone(_tg.CreatePoint(3, 1.5, -1), _tg.CreatePoint(3, 1.5, 4), 0.4, 0.4, 0.4), brep.CreateSolidCylinderCone(_tg.CreatePoint(6, 1.5, -1), _tg.CreatePoint(6, 1.5, 4), 0.4, 0.4, 0.4)}
            brep.DoBoolean(block, tool, BooleanTypeEnum.kBooleanTypeDifference)
        Next
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        StandInParts.Import(part, block)
        Dim def = part.ComponentDefinition
        Dim sketch As PlanarSketch = def.Sketches.Add(CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.X > 0.5))
        Dim pts = _app.TransientObjects.CreateObjectCollection()
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_tg.CreatePoint(10, 1.5, 1))))
        def.Features.HoleFeatures.AddDrilledByDistanceExtent(pts, 0.4, 2, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Dim state = RoboDrawPart(_app, part, "CzescDopasujArkusz", False)
        Steps(New ThisRule_Draw(_app, Nothing, False), state, "CzescWymiaruj")

        Dim sheet = CType(state("oSheet"), Sheet), v = sheet.DrawingViews.Cast(Of DrawingView)().First(Function(w) w.Name = "WIDOK LEWY")
        Dim s As Double = v.Scale, bottom As Double = v.Top - v.Height
        Dim made = Ordinates(v)
        Assert.Equal({0.0, 1, 3}.Select(Function(z) Math.Round(v.Left + z * s, 6)).ToArray(), made(0).Item2.OrderBy(Function(x) x).ToArray())
        Assert.Equal({0.0, 1.5, 3, 4, 5, 6}.Select(Function(y) Math.Round(bottom + y * s, 6)).ToArray(), made(1).Item2.Distinct().OrderBy(Function(y) y).ToArray())
        Assert.Equal({"A1", "A1"}, sheet.HoleTables(1).HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) CStr(r.HoleTag.Text)))
        ' Its description cells show the slot's description, also in the drawing saved and opened again.
        Dim descriptions = Function(t As HoleTable) t.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) r.Cast(Of HoleTableCell)().Last().Text)
        Dim slotText = "FASOLKA Ø8x30" & vbCrLf & "PRZELOT"
        Assert.Equal({slotText, slotText}, descriptions(sheet.HoleTables(1)))
        part.SaveAs(Path.Combine(_ws, "C1.ipt"), False)
        Dim drawing = CType(state("oDrawingDoc"), DrawingDocument)
        drawing.SaveAs(Path.Combine(_ws, "C1.idw"), False)
        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, "C1.idw")), DrawingDocument)
        Assert.Equal({slotText, slotText}, descriptions(saved.Sheets(1).HoleTables(1)))
    End Sub

    ' ROBO DRAW's dimension step (CzescWymiaruj) on a 10 x 6 x 2 cm block whose last feature is an M12x1.5 hole
    ' tapped through its top: the drawing's notes get the thread sleeve's (UWAGA6).
    <Fact>
    Public Sub LastFeaturesFineThreadGetsTheSleeveNote()
        Dim part = Block(10, 6, 2), def = part.ComponentDefinition
        Dim sketch As PlanarSketch = def.Sketches.Add(CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5))
        Dim pts = _app.TransientObjects.CreateObjectCollection()
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_tg.CreatePoint(5, 3, 2))))
        Dim holes = def.Features.HoleFeatures
        holes.AddDrilledByThroughAllExtent(pts, holes.CreateTapInfo(True, "ISO Metric profile", "M12x1.5", "6H", True), PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Dim state = RoboDrawPart(_app, part, "CzescDopasujArkusz", False)
        Steps(New ThisRule_Draw(_app, Nothing, False), state, "CzescWymiaruj")

        Assert.Equal("6. Pod otwory M12x1,5 wkręcić ""na kleju"" tuleje gwintowane M12x1,5/M8",
                     CType(state("oDrawingDoc"), DrawingDocument).PropertySets("Inventor User Defined Properties")("UWAGA6").Value)
    End Sub

End Class


''' <summary>
''' MASS DRAW: its mini toolbar closes when another view is activated.
''' </summary>
Public Class MassDrawChoiceTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-dims-")
    End Sub

    <Fact>
    Public Sub ClosingTheToolbarRaisesOnMiniToolbarClosedOnce()
        Dim asm = _app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        asm.Activate()
        Dim rule As New ThisRule_MassDraw(_app, Nothing)
        Dim closed As Integer = 0
        AddHandler rule.OnMiniToolbarClosed, Sub(s, e) closed += 1
        rule.Main()
        Assert.Equal(0, closed)

        ' The user switches to another document's window: the toolbar closes; switching back finds no toolbar.
        _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject).Activate()
        asm.Activate()
        Assert.Equal(1, closed)
    End Sub
End Class
