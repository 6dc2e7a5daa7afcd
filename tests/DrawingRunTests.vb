Imports System.IO
Imports System.Reflection
Imports EVTAVO
Imports EVTAVO.My
Imports Inventor

' ROBO DRAW, MASS DRAW and COPY IDW from model to saved drawing: the entries' steps, as they
' call them, on plates made with the stand-in's features, a template and BOM.xls made by ROBO BOM. The BOM
' check opens BOM.xls through CreateObject, so these run last.
<Collection(RunsLast.BeforeLast)>
Public Class DrawingRunTests
    Inherits StandInWorkspace
    Implements IDisposable

    Private _saved As String

    Public Sub New()
        MyBase.New("evtavo-drawrun-")
        ' The jobs hold MyButton: load them before the first CreateObject can no longer (see RunsLast).
        Dim loaded = {GetType(ThisRule_Draw).TypeHandle, GetType(ThisRule_MassDraw).TypeHandle, GetType(ThisRule_BOM).TypeHandle, GetType(ThisRule_SheetUp).TypeHandle}
        _saved = MySettings.Default.TemplateBindingList
        MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;TB1;Standard.idw;PD;LD x40x20;LG x40x10;PG;LIB"
        _app.FileOptions.TemplatesPath = _ws & Path.DirectorySeparatorChar
        SymbolLibrary(_app, _ws, "LIB", "PD", "LD", "LG", "PG")
        Dim template = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        template.ActiveSheet.AddTitleBlock(TitleBlock(template, "TB1"))
        template.SaveAs(Path.Combine(_ws, "Standard.idw"), False)
        template.Close(True)
    End Sub

    Private Sub Restore() Implements IDisposable.Dispose
        MySettings.Default.TemplateBindingList = _saved
        Dispose()
    End Sub

    ' A plate w x d x t cm (x, y, z from 0), an imported block with through holes of radius r drilled
    ' from its top at the given (x, y), saved as <ws>\<name>.ipt with that part number.
    Private Function Plate(name As String, w As Double, d As Double, t As Double, r As Double, ParamArray holes As Double()) As PartDocument
        Return Plate(CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument), name, w, d, t, r, holes)
    End Function

    Private Function Plate(part As PartDocument, name As String, w As Double, d As Double, t As Double, r As Double, holes As Double(), Optional sink As Double = 0) As PartDocument
        Dim def = part.ComponentDefinition
        Dim box = _app.TransientGeometry.CreateBox()
        box.Extend(_app.TransientGeometry.CreatePoint(0, 0, 0)) : box.Extend(_app.TransientGeometry.CreatePoint(w, d, t))
        Dim base = def.Features.NonParametricBaseFeatures.CreateDefinition()
        base.BRepEntities = _app.TransientObjects.CreateObjectCollection({_app.TransientBRep.CreateSolidBlock(box)})
        def.Features.NonParametricBaseFeatures.AddByDefinition(base)
        Dim top = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(top)
        Dim pts = _app.TransientObjects.CreateObjectCollection()
        For i = 0 To holes.Length - 1 Step 2
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_app.TransientGeometry.CreatePoint(holes(i), holes(i + 1), t))))
        Next
        If sink > 0 Then
            def.Features.HoleFeatures.AddCSinkByThroughAllExtent(pts, 2 * r, PartFeatureExtentDirectionEnum.kPositiveExtentDirection, sink, Math.PI / 2)
        Else
            def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, 2 * r, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        End If
        part.ActiveMaterial = _app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.MaterialAssets("S235")
        part.PropertySets("Design Tracking Properties")("Part Number").Value = name
        part.SaveAs(Path.Combine(_ws, name & ".ipt"), False)
        Return part
    End Function

    ' The assembly <ws>\<name>.iam of the parts, side by side, and its BOM.xls made by ROBO BOM.
    Private Function Assembly(name As String, ParamArray parts As Document()) As AssemblyDocument
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        For i = 0 To parts.Length - 1
            Dim at = _app.TransientGeometry.CreateMatrix()
            at.SetTranslation(_app.TransientGeometry.CreateVector(10 * i, 0, 0))
            asm.ComponentDefinition.Occurrences.Add(parts(i).FullFileName, at)
        Next
        asm.PropertySets("Design Tracking Properties")("Part Number").Value = name
        asm.SaveAs(Path.Combine(_ws, name & ".iam"), False)
        asm.Activate()
        Assert.True(BomTests.RoboBom(_app).Item1)
        Return asm
    End Function

    Private Shared Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

    ' MASS DRAW on the active assembly as its button starts it, its toolbar's automatic mode ticked, through
    ' ExecuteOperation's steps up to the list of parts to draw; returns the assembly rebuild's result.
    Private Function MassDrawUpToItsList(ByRef mass As ThisRule_MassDraw, ByRef state As Dictionary(Of String, Object)) As ValueTuple(Of Boolean, String)
        mass = New ThisRule_MassDraw(_app, Nothing)
        mass.Main()
        Dim toolbar = DirectCast(GetType(ThisRule_MassDraw).GetField("miniToolBar", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mass), MiniToolbarWrapper)
        toolbar._toolBar.Controls.Cast(Of MiniToolbarControl)().OfType(Of MiniToolbarCheckBox)().Single(Function(c) c.InternalName = "TrybAutomatyczny").Click()
        state = New Dictionary(Of String, Object)
        Steps(mass, state, "MassPoczatek")
        Dim rebuilt = CType(Run(mass, "RebuildAssemblyBeforeBom", state("asmDoc")), ValueTuple(Of Boolean, String))
        Steps(mass, state, "MassUtworzBom", "MassPoBom", "MassFolderRysunkow", "MassAnaliza", "MassPodzielRysunki", "MassListaDoRysowania")
        Return rebuilt
    End Function

    ' ROBO DRAW of the part as its button starts it (manual mode), Main's steps between its spinner calls: the
    ' user picks the plate's top face as its contour and ends with Esc; the drawing is saved as Drawings\<name>.idw.
    Private Function RoboDrawPickingTheTop(part As PartDocument) As Dictionary(Of String, Object)
        Dim faces As IEnumerable = part.ComponentDefinition.SurfaceBodies(1).Faces
        Return RoboDraw(part, faces.Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5))
    End Function

    ' The same, the user picking the face given (Nothing: Esc at once).
    Private Function RoboDraw(part As PartDocument, pick As Face) As Dictionary(Of String, Object)
        part.Activate()
        _app.CommandManager.PickAnswers.Enqueue(pick)
        Dim state = DrawState(_app, TypSymbolu.part)
        Steps(New ThisRule_Draw(_app, Nothing), state, "PobierzIPodmienModelZRysunku", "CzescSprawdzBom", "CzescBrylaNaArkusz", "CzescWykryjWalki", "CzescWykryjGrawery",
              "CzescPrzygotujKontur", "CzescWybierzKontur", "CzescWykryjCutoutyPoKonturze", "CzescOtworzRysunek", "CzescTworzWidoki",
              "CzescAnalizujTabele", "CzescKasujWidoki", "CzescDopasujArkusz", "CzescWymiaruj", "CzescRozmiescWidoki", "CzescAktualizujRysunek",
              "CzescTabele", "CzescSymboleIZapis")
        Return state
    End Function

    ' ROBO DRAW of a part (manual mode), the user picking the 100 x 60 x 10 mm plate's top face as its contour:
    ' the drawing gets its views, sized by the model, dimensions, a hole table with a row per hole, a contour
    ' table with a row per corner of the face, the sheet and scale that fit them, and is saved as Drawings\P1.idw.
    <Fact>
    Public Sub RoboDrawDrawsAPartFromThePickedContourAndSavesIt()
        Dim part = Plate("P1", 10, 6, 1, 0.34, 2, 3, 8, 3)
        Assembly("Z0", part)
        Dim state = RoboDrawPickingTheTop(part)

        Assert.False(CType(state("CzescSprawdzBom"), RoboSaver.WynikAktualizacji).BrakBom)
        Assert.Empty(_app.CommandManager.PickAnswers)
        Assert.NotNull(state("wynik"))
        Assert.False(CType(state("wynikZapisu"), RoboSaver.WynikAktualizacji).BladZapisu)
        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P1.idw")), DrawingDocument)
        Assert.Equal(DrawingSheetSizeEnum.kA3DrawingSheetSize, saved.Sheets(1).Size)
        ' Section A through the holes shows the plate's whole thickness: no side view is kept for it.
        Dim main = saved.Sheets(1).DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1"), section = saved.Sheets(1).DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "A")
        Assert.Equal("1:1", main.ScaleString)
        Assert.Equal({10.0, 6.0, 1.0}, {main.Width, main.Height, section.Height})
        Dim dims = CType(saved.Sheets(1).DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)()
        ' The overall sizes, and in section A the holes' diameter.
        Assert.Equal({10.0, 6.0, 0.68}, dims.Select(Function(d) Math.Round(d.ModelValue, 6)))
        Assert.All(dims, Sub(d) Assert.Equal(ToleranceTypeEnum.kDefaultTolerance, d.Tolerance.ToleranceType))
        ' Their text moved with the views onto the sheet: within 3 cm of the view they stand on.
        For Each d In dims
            Dim v = DirectCast(DirectCast(DirectCast(d.IntentOne, GeometryIntent).Geometry, DrawingCurve).Parent, DrawingView), p = DirectCast(d.Text.Origin, Point2d)
            Assert.True(Math.Abs(p.X - v.Position.X) < v.Width / 2 + 3 AndAlso Math.Abs(p.Y - v.Position.Y) < v.Height / 2 + 3, $"{p.X} {p.Y} {v.Name}")
        Next
        Dim tables = saved.Sheets(1).HoleTables.Cast(Of HoleTable)().ToList()
        Dim rows = Function(t As HoleTable) t.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)).Trim())
        Assert.Equal({"A1 20.00 30.00 Ø6.8 THRU", "A2 80.00 30.00 Ø6.8 THRU"}, rows(tables(0)))
        ' The contour table: a centre mark on each corner of the picked face, in the main view and still on its
        ' corners after the view moved; the table belongs to that view and measures from it as the hole table does.
        Dim live = CType(state("oSheet"), Sheet), liveMain = live.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1")
        Dim x0 As Double = liveMain.Left, y0 As Double = liveMain.Top - liveMain.Height
        Dim marks = CType(live.Centermarks, IEnumerable).Cast(Of Centermark)().Select(Function(m) CType(m.Position, Point2d))
        Assert.Equal({x0 + 10, y0, x0 + 10, y0 + 6, x0, y0 + 6, x0, y0}.Select(Function(v) Math.Round(v, 6)), marks.SelectMany(Function(p) {Math.Round(p.X, 6), Math.Round(p.Y, 6)}))
        Assert.Equal({"A1 100.00 0.00", "A2 100.00 60.00", "A3 0.00 60.00", "A4 0.00 0.00"}, rows(tables(1)))
        Assert.All(tables, Sub(t) Assert.Same(main, t.ParentView))
        ' Reopened, the contour table's rows still refer to their centre marks, on the part's contour points (ROBO_KONTUR
        ' work points) kept in P1.ipt where they were made; each tag stands beside its hole or mark, as the tag layout left it.
        Dim points = tables(1).HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) CType(CType(r.ReferencedHole, Centermark).AttachedEntity, WorkPoint))
        Assert.Equal({10.0, 0, 1, 10, 6, 1, 0, 6, 1, 0, 0, 1}, points.Where(Function(w) w.AttributeSets.NameIsUsed("ROBO_KONTUR")).SelectMany(Function(w) {w.Point.X, w.Point.Y, w.Point.Z}))
        For Each r In tables.SelectMany(Function(t) t.HoleTableRows.Cast(Of HoleTableRow)())
            Dim centre = If(TypeOf r.ReferencedHole Is Centermark, CType(CType(r.ReferencedHole, Centermark).Position, Point2d), CType(r.ReferencedHole, DrawingCurve).CenterPoint)
            Assert.InRange(CType(r.HoleTag.Position, Point2d).DistanceTo(centre), 0.1, 1.0)
        Next
    End Sub

    ' ROBO DRAW of a 3 x 1.5 m plate, drawn at 1:5: the overall width's dimension line runs 0.22 cm above the main
    ' view, where the contour tag of the top left corner first stands; the tag layout moves every contour tag off it.
    <Fact>
    Public Sub RoboDrawMovesTheContourTagsOffTheOverallDimensionLine()
        Dim part = Plate("P5", 300, 150, 1, 0.34, 60, 75, 240, 75)
        Assembly("Z5", part)
        Dim sheet = CType(RoboDrawPickingTheTop(part)("oSheet"), Sheet)

        Dim main = sheet.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1")
        Assert.Equal("1:5", main.ScaleString)
        Dim width = CType(sheet.DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().Single(Function(d) Math.Round(d.ModelValue, 6) = 300)
        Dim y = CType(width.Text.Origin, Point2d).Y
        ' The sheet's tags: the hole table's two holes and the contour's four corners, no other table.
        Assert.Equal({2, 4}, sheet.HoleTables.Cast(Of HoleTable)().Select(Function(t) t.HoleTableRows.Count))
        Dim rows = sheet.HoleTables.Cast(Of HoleTable)().Single(Function(t) CStr(t.Title) = "KONTUR").HoleTableRows.Cast(Of HoleTableRow)().ToList()
        ' Each beside its corner's centre mark, off the line.
        Assert.All(rows, Sub(r) Assert.InRange(CType(r.HoleTag.Position, Point2d).DistanceTo(CType(CType(r.ReferencedHole, Centermark).Position, Point2d)), 0.05, 1.0))
        Dim tags = rows.Select(Function(r) CType(r.HoleTag.RangeBox, Box2d))
        Assert.All(tags, Sub(b) Assert.False(b.MinPoint.Y <= y AndAlso y <= b.MaxPoint.Y AndAlso b.MaxPoint.X > main.Left AndAlso b.MinPoint.X < main.Left + main.Width, $"{b.MinPoint.X} {b.MinPoint.Y} {b.MaxPoint.X} {b.MaxPoint.Y} at {y}"))
    End Sub

    ' ROBO DRAW of the active assembly as its button starts it (manual mode), Main's assembly steps between its spinner calls.
    Private Function RoboDrawAssembly() As Dictionary(Of String, Object)
        Dim state As New Dictionary(Of String, Object) From {{"tg", _app.TransientGeometry}, {"rodzajSymbolu", TypSymbolu.Assy}, {"screenFrozen", False},
            {"ustawieniaSymboli", SymbolSettings.PobierzUstawieniaSymboli(_app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name)}}
        Steps(New ThisRule_Draw(_app, Nothing), state, "PobierzIPodmienModelZRysunku", "ZespolOtworzRysunek", "ZespolTworzWidok", "ZespolAnalizujListe",
              "ZespolDopasujArkusz", "ZespolRozmiescWidoki", "ZespolListaCzesci", "ZespolAktualizujRysunek", "ZespolBalonyISymbole", "ZespolZapisz")
        Return state
    End Function

    ' ROBO DRAW of an assembly as its button starts it (manual mode), Main's assembly steps between its
    ' spinner calls: two plates side by side make a base view of 20 x 6 cm at its scale, the analysis finds
    ' the parts list it needs, balloons and symbols are placed, and the drawing is saved as Drawings\Z2.idw.
    <Fact>
    Public Sub RoboDrawDrawsAnAssemblyAndSavesIt()
        Assembly("Z2", Plate("P6", 10, 6, 1, 0.34, 2, 3), Plate("P7", 10, 6, 1, 0.34, 2, 3))
        Dim state = RoboDrawAssembly()

        Assert.False(CType(state("ZespolZapisz"), RoboSaver.WynikAktualizacji).BladZapisu)
        Assert.True(CType(state("analizatorTabel"), AnalizaTabeliIRzutow).TabelaPotrzebna)
        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "Z2.idw")), DrawingDocument).Sheets(1)
        Dim main = saved.DrawingViews(1)
        Assert.Equal({20.0, 6.0}, {main.Width / main.Scale, main.Height / main.Scale})
        Dim rows = CType(saved.PartsLists(1).PartsListRows, IEnumerable).Cast(Of PartsListRow)()
        Assert.Equal({"P6", "P7"}, rows.Select(Function(r) r(1).Value))
        ' A balloon per part beside the view, showing its item, its row ballooned.
        Dim balloons = CType(saved.Balloons, IEnumerable).Cast(Of Balloon)().ToList()
        Assert.Equal({"1", "2"}, balloons.Select(Function(b) CStr(CType(b.BalloonValueSets, IEnumerable).Cast(Of BalloonValueSet)().Single().Value)).OrderBy(Function(v) v))
        Assert.All(balloons, Sub(b) Assert.False(main.Left < b.Position.X AndAlso b.Position.X < main.Left + main.Width AndAlso main.Top - main.Height < b.Position.Y AndAlso b.Position.Y < main.Top))
        Assert.All(rows, Sub(r) Assert.True(r.Ballooned))
        ' SHEET UP then moves the view with the frame's centre; saved and read back, each balloon stands where it stood against the view.
        Dim against = Function(s As Sheet) CType(s.Balloons, IEnumerable).Cast(Of Balloon)().SelectMany(Function(b) {Math.Round(b.Position.X - s.DrawingViews(1).Position.X, 6), Math.Round(b.Position.Y - s.DrawingViews(1).Position.Y, 6)}).ToList()
        Call New ThisRule_SheetUp(_app, Nothing).Main()
        CType(state("oDrawingDoc"), DrawingDocument).Save()
        Dim up = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "Z2.idw")), DrawingDocument).Sheets(1)
        Assert.NotEqual(main.Position.X, up.DrawingViews(1).Position.X)
        Assert.Equal(against(saved), against(up))
    End Sub

    ' MASS DRAW as its toolbar runs it in automatic mode, ExecuteOperation's steps between its spinner
    ' calls: P4 already has its drawing, made by ROBO DRAW after ROBO BOM, and the assembly its own; BOM.xls is made again, P3 and P5
    ' are drawn (ROBO DRAW's Main in automatic mode, each part turned to its view first), each on the
    ' sheet and scale its own size asks for (the 800 x 400 mm P5 at 1:2, its section A with it), and saved;
    ' P4's drawing is left as it was; the summary box is closed, the assembly saved. P3's two holes are countersunk (Ø9, Ø18 x 90°): its section A holds the angle.
    <Fact>
    Public Sub MassDrawDrawsTheAssemblysPartsThatHaveNoDrawing()
        Dim p3 = Plate(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), "P3", 10, 6, 1, 0.45, {2.5, 3, 7.5, 3}, 1.8)
        Dim asm = Assembly("Z1", p3, Plate("P4", 10, 6, 1, 0.34, 2, 3), Plate("P5", 80, 40, 2, 0.9, 10, 10))
        _app.Documents.Open(Path.Combine(_ws, "P4.ipt"), True).Activate()
        Assert.Empty(New ThisRule_Draw(_app, Nothing, True).Main())
        Dim drawings = Path.Combine(_ws, RoboFolders.DrawingsName), p4 = System.IO.File.ReadAllBytes(Path.Combine(drawings, "P4.idw"))
        ' The assembly's own drawing, made by hand.
        Dim z1 = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        z1.ActiveSheet.DrawingViews.AddBaseView(asm, _app.TransientGeometry.CreatePoint2d(20, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        z1.SaveAs(Path.Combine(drawings, "Z1.idw"), False)
        z1.Close(True)
        asm.Activate()
        Dim mass As ThisRule_MassDraw = Nothing, state As Dictionary(Of String, Object) = Nothing
        Dim rebuilt = MassDrawUpToItsList(mass, state)
        For Each partPath In CType(state("normalDocsToGenerate"), List(Of String))
            state("normalDocPath") = partPath
            Steps(mass, state, "MassDokumentStart", "MassRysujDokument")
        Next
        Steps(mass, state, "MassKoniecPetli")
        ' The error list is empty, so the summary is a message box (the list would stand in a window of its own).
        Assert.Empty(CType(GetType(ThisRule_MassDraw).GetField("errorList", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mass), List(Of String)))
        JobTests.ClosingMessageBoxes(Sub() Steps(mass, state, "MassZakoncz"))

        Assert.True(CBool(state("trybAutomatyczny")))
        Assert.True(rebuilt.Item1, rebuilt.Item2)
        Assert.True(CBool(state("MassUtworzBom")))
        Assert.Equal({"P3.idw", "P5.idw"}, CType(state("missingIdw"), List(Of String)))
        Assert.Equal(p4, System.IO.File.ReadAllBytes(Path.Combine(drawings, "P4.idw")))
        Dim xl As New Microsoft.Office.Interop.Excel.Application()
        Dim wb = xl.Workbooks.Open(Path.Combine(_ws, "BOM.xls"))
        Dim bom = CType(CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).UsedRange.Value2, Object(,))
        wb.Close(False)
        Dim numbers = Enumerable.Range(2, bom.GetLength(0) - 1).Select(Function(r) CStr(bom(r, 2))).ToList()
        Assert.Equal({"P3", "P4", "P5"}, numbers.OrderBy(Function(n) n))
        Dim small = CType(New Inventor.Application().Documents.Open(Path.Combine(drawings, "P3.idw")), DrawingDocument).Sheets(1)
        Dim large = CType(New Inventor.Application().Documents.Open(Path.Combine(drawings, "P5.idw")), DrawingDocument).Sheets(1)
        Dim smallMain = small.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1"), largeMain = large.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1")
        Dim largeSection = large.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "A")
        Assert.Equal({"1:1", "1:2", "1:2"}, {smallMain.ScaleString, largeMain.ScaleString, largeSection.ScaleString})
        Assert.Equal({40.0, 20.0, 40.0}, {largeMain.Width, largeMain.Height, largeSection.Width})
        Assert.Equal({DrawingSheetSizeEnum.kA3DrawingSheetSize, DrawingSheetSizeEnum.kA2DrawingSheetSize}, {small.Size, large.Size})
        Assert.Equal({"A 1.570796 90°"}, CType(small.DrawingDimensions, DrawingDimensions).GeneralDimensions.OfType(Of AngularGeneralDimension)().Select(
            Function(d) $"{CType(CType(d.IntentOne, GeometryIntent).Geometry, DrawingCurve).Parent.Name} {Math.Round(d.ModelValue, 6)} {d.Text.Text}"))
        Assert.Equal({asm.FullFileName}, _app.Documents.VisibleDocuments.Cast(Of Document)().Select(Function(d) d.FullFileName))
        ' P5's drawing, saved at 1:2 with its origin on P5's corner, opened again and CHANGE REF to P3: P3's holes from P3's corner.
        Dim drawing = CType(_app.Documents.Open(Path.Combine(drawings, "P5.idw")), DrawingDocument)
        _app.CommandManager.PickAnswers.Enqueue(drawing.Sheets(1).DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1"))
        _app.FileDialogAnswers.Enqueue(p3.FullFileName)
        JobTests.ClosingMessageBoxes(Sub() Call New ThisRule_ROBOCHANGEREFERENCE(_app).Main())
        Dim changed = CType(New Inventor.Application().Documents.Open(Path.Combine(drawings, "P3.idw")), DrawingDocument).Sheets(1).HoleTables(1)
        Assert.Equal({"A1 25.00 30.00", "A2 75.00 30.00"}, changed.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Take(3).Select(Function(c) c.Text))))
    End Sub

    ' COPY IDW, ThisRule_ROBOCOPYIDW.Start's copy (KopiujRysunek; Start passes WPF colours to its spinner) of
    ' an A2 part drawing with a hole table on an old title block: the views are copied onto a new drawing
    ' from the current template (title block TB1), on a sheet of the same size, one hole table is made
    ' again on the copied view with the source's holes, and the copy is saved over Drawings\P2.idw.
    <Fact>
    Public Sub CopyIdwRebuildsTheDrawingOnTheCurrentTemplate()
        Dim part = Plate("P2", 10, 6, 1, 0.34, 2, 3, 8, 3)
        Assembly("Z0", part)
        Dim source = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim oSheet = source.ActiveSheet
        oSheet.Size = DrawingSheetSizeEnum.kA2DrawingSheetSize
        oSheet.AddTitleBlock(TitleBlock(source, "STARA"))
        Dim main = oSheet.DrawingViews.AddBaseView(part, _app.TransientGeometry.CreatePoint2d(20, 25), 2.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
        main.Name = "WIDOK1"
        oSheet.DrawingViews.AddProjectedView(main, _app.TransientGeometry.CreatePoint2d(35, 25)).Name = "WIDOK PRAWY"
        oSheet.HoleTables.Add(main, _app.TransientGeometry.CreatePoint2d(3, 40))
        Directory.CreateDirectory(Path.Combine(_ws, RoboFolders.DrawingsName))
        source.SaveAs(Path.Combine(_ws, RoboFolders.DrawingsName, "P2.idw"), False)
        source.Activate()

        Run(New ThisRule_ROBOCOPYIDW(_app), "KopiujRysunek", source, source.ActiveSheet, _app.TransientGeometry,
            SymbolSettings.PobierzUstawieniaSymboli(_app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name), Nothing)

        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P2.idw")), DrawingDocument).Sheets(1)
        Assert.Equal("A2 POZIOMO", saved.Name)
        Assert.Equal("TB1", saved.TitleBlock.Name)
        Assert.Equal({"WIDOK1", "WIDOK PRAWY"}, saved.DrawingViews.Cast(Of DrawingView)().Select(Function(v) v.Name))
        Assert.Equal({20.0, 2.0}, saved.DrawingViews.Cast(Of DrawingView)().Select(Function(v) v.Width))
        Dim table = Assert.Single(saved.HoleTables.Cast(Of HoleTable)())
        Dim rows = table.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)))
        Assert.Equal({"A1 20.00 30.00 Ø6.8 THRU", "A2 80.00 30.00 Ø6.8 THRU"}, rows)
    End Sub

    ' COPY IDW (KopiujRysunek, as above) of a part drawing dimensioned by ROBO DRAW's steps (two M6x1 holes tapped
    ' into the plate's side give its side view ordinate sets and thread notes), a tolerance then set on one
    ' dimension and a centre mark put on a hole: the copy, saved over Drawings\P8.idw and reopened, carries them
    ' all on the copied views, with the source's values, text, tolerance and places beside their views.
    <Fact>
    Public Sub CopyIdwKeepsWhatStandsOnTheCopiedViews()
        Dim part = Plate("P8", 10, 6, 3, 0.34, 2, 3, 8, 3), def = part.ComponentDefinition
        Dim sketch As PlanarSketch = def.Sketches.Add(CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.X > 0.5))
        Dim pts = _app.TransientObjects.CreateObjectCollection({sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_app.TransientGeometry.CreatePoint(10, 2, 1.5))),
                                                                sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_app.TransientGeometry.CreatePoint(10, 4, 1)))})
        def.Features.HoleFeatures.AddDrilledByDistanceExtent(pts, def.Features.HoleFeatures.CreateTapInfo(True, "ISO Metric profile", "M6x1", "6H", True), 2, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        part.Save()
        Assembly("Z0", part)
        Dim state = RoboDrawPart(_app, part, "CzescDopasujArkusz", False)
        Steps(New ThisRule_Draw(_app, Nothing, False), state, "CzescWymiaruj")
        Dim oSheet = CType(state("oSheet"), Sheet), source = CType(oSheet.Parent, DrawingDocument)
        CType(oSheet.DrawingDimensions, DrawingDimensions).GeneralDimensions(1).Tolerance.SetToSymmetric(0.01)
        Dim hole = CType(oSheet.DrawingViews(1).DrawingCurves, IEnumerable).Cast(Of DrawingCurve)().First(Function(c) c.CurveType = CurveTypeEnum.kCircleCurve)
        oSheet.Centermarks.Add(oSheet.CreateGeometryIntent(hole, PointIntentEnum.kCenterPointIntent))
        Directory.CreateDirectory(Path.Combine(_ws, RoboFolders.DrawingsName))
        source.SaveAs(Path.Combine(_ws, RoboFolders.DrawingsName, "P8.idw"), False)
        Dim before = OnTheViews(oSheet)

        Run(New ThisRule_ROBOCOPYIDW(_app), "KopiujRysunek", source, oSheet, _app.TransientGeometry,
            SymbolSettings.PobierzUstawieniaSymboli(_app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name), Nothing)

        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P8.idw")), DrawingDocument).Sheets(1)
        ' Four dimensions (one in section A), two ordinate sets, the mark and two thread notes.
        Assert.Equal(9, before.Count)
        Assert.Equal(before, OnTheViews(saved))
    End Sub

    ' What stands on a sheet's views, each as its view's name, what it is and shows, and where it stands from its view's centre.
    Private Shared Function OnTheViews(s As Sheet) As List(Of String)
        Dim viewOf = Function(i As Object) CType(CType(CType(i, GeometryIntent).Geometry, DrawingCurve).Parent, DrawingView)
        Dim at = Function(p As Object, v As DrawingView) $"{Math.Round(CType(p, Point2d).X - v.Position.X, 6)} {Math.Round(CType(p, Point2d).Y - v.Position.Y, 6)}"
        Dim dims = CType(s.DrawingDimensions, DrawingDimensions)
        Return dims.GeneralDimensions.Cast(Of DrawingDimension)().Select(Function(d) $"{viewOf(d.IntentOne).Name} {d.GetType().Name} {Math.Round(d.ModelValue, 6)} {d.Text.FormattedText} {d.Tolerance.ToleranceType} {d.Tolerance.Upper} {d.Tolerance.Lower} {at(d.Text.Origin, viewOf(d.IntentOne))}").
            Concat(CType(dims.OrdinateDimensionSets, IEnumerable).Cast(Of OrdinateDimensionSet)().Select(Function(o) $"{viewOf(o.Members.Cast(Of OrdinateDimension)().First().Intent).Name} {o.DimensionType} " &
                String.Join(" ", o.Members.Cast(Of OrdinateDimension)().Select(Function(m) at(CType(m.Intent, GeometryIntent).PointOnSheet, viewOf(m.Intent)))))).
            Concat(CType(s.Centermarks, IEnumerable).Cast(Of Centermark)().Select(Function(m) $"{viewOf(m.AttachedEntity).Name} mark {at(m.Position, viewOf(m.AttachedEntity))}")).
            Concat(CType(s.DrawingNotes, DrawingNotes).HoleThreadNotes.Cast(Of HoleThreadNote)().Select(Function(n) $"{viewOf(n.Intent).Name} {n.Text.Text} {at(n.Text.Origin, viewOf(n.Intent))}")).ToList()
    End Function

    ' ROBO DRAW twice on one part (manual mode, its top face picked each time), then COPY IDW's copy (as in
    ' CopyIdwRebuildsTheDrawingOnTheCurrentTemplate) of the drawing: the second run removed the first run's
    ' contour points, so the part saved holds a ROBO_KONTUR work point per corner; the copy keeps the hole table's
    ' rows and, told from it by its title KONTUR, the contour table, made again from those points on the centre
    ' marks the copied view brought: one mark a corner.
    <Fact>
    Public Sub CopyIdwOfAPartDrawnTwiceKeepsItsHoleTableAndItsContourTable()
        Dim part = Plate("P8", 10, 6, 1, 0.34, 2, 3, 8, 3)
        Assembly("Z0", part)
        RoboDrawPickingTheTop(part)
        Dim drawing = CType(RoboDrawPickingTheTop(part)("oDrawingDoc"), DrawingDocument)
        Dim saved = CType(New Inventor.Application().Documents.Open(part.FullFileName), PartDocument)
        Dim corners = saved.ComponentDefinition.WorkPoints.Cast(Of WorkPoint)().Where(Function(w) w.AttributeSets.NameIsUsed("ROBO_KONTUR"))
        Assert.Equal({10.0, 0, 1, 10, 6, 1, 0, 6, 1, 0, 0, 1}, corners.SelectMany(Function(w) {w.Point.X, w.Point.Y, w.Point.Z}))
        drawing.Activate()

        Run(New ThisRule_ROBOCOPYIDW(_app), "KopiujRysunek", drawing, drawing.ActiveSheet, _app.TransientGeometry,
            SymbolSettings.PobierzUstawieniaSymboli(_app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name), Nothing)

        Dim copy = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P8.idw")), DrawingDocument).Sheets(1)
        Dim tables = copy.HoleTables.Cast(Of HoleTable)().ToList()
        Dim rows = Function(t As HoleTable) t.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)).Trim())
        Assert.Equal({False, True}, tables.Select(Function(t) CStr(t.Title) = "KONTUR"))
        Assert.Equal({"A1 20.00 30.00 Ø6.8 THRU", "A2 80.00 30.00 Ø6.8 THRU"}, rows(tables(0)))
        Assert.Equal({"A1 100.00 0.00", "A2 100.00 60.00", "A3 0.00 60.00", "A4 0.00 0.00"}, rows(tables(1)))
        Assert.Equal(4, CType(copy.Centermarks, IEnumerable).Cast(Of Centermark)().Count())
    End Sub

    ' COPY IDW's copy (as above) of a bent plate's drawing made by ROBO DRAW as RoboDrawDrawsASheetMetalPlate runs it,
    ' closed and opened again: the contour points stand on the part's flat pattern, where the contour table is made
    ' again from them, one row a corner of the 130 x 60 mm flat plate, on the marks the copied view brought.
    <Fact>
    Public Sub CopyIdwOfABentPlatesDrawingKeepsItsContourTable()
        RoboDrawDrawsASheetMetalPlate()
        _app.Documents.CloseAll()
        Dim drawing = CType(_app.Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "B1.idw")), DrawingDocument)

        Run(New ThisRule_ROBOCOPYIDW(_app), "KopiujRysunek", drawing, drawing.ActiveSheet, _app.TransientGeometry,
            SymbolSettings.PobierzUstawieniaSymboli(_app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name), Nothing)

        Dim copy = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "B1.idw")), DrawingDocument).Sheets(1)
        Dim tables = copy.HoleTables.Cast(Of HoleTable)().ToList()
        Assert.Equal({False, True}, tables.Select(Function(t) CStr(t.Title) = "KONTUR"))
        Assert.Equal({"A1 130.00 0.00", "A2 130.00 60.00", "A3 0.00 60.00", "A4 0.00 0.00"}, tables(1).HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)).Trim()))
        Assert.Equal(4, CType(copy.Centermarks, IEnumerable).Cast(Of Centermark)().Count())
    End Sub

    ' ROBO DRAW of a bent sheet-metal plate as its button starts it (manual mode), Main's flat-pattern steps
    ' between its spinner calls: a 100 x 60 x 2 mm plate with two holes and a 30 mm flange on its right edge is
    ' unfolded and shown; the user picks the flat pattern's top face as its contour and ends with Esc. The
    ' drawing, saved as Drawings\B1.idw, shows the flat pattern 130 x 60 mm at 1:1 with the bend line up,
    ' dimensioned from the sheet's edge and noted, the bent plate's views and the hole table.
    <Fact>
    Public Sub RoboDrawDrawsASheetMetalPlate()
        Dim part = BentPlate("B1")
        Dim def = CType(part.ComponentDefinition, SheetMetalComponentDefinition)
        Assembly("Z0", part)
        part.Activate()
        Dim rule As New ThisRule_Draw(_app, Nothing)
        Dim state = DrawState(_app, TypSymbolu.Sheet)

        Assert.True(RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(part))
        Steps(rule, state, "PobierzIPodmienModelZRysunku", "BlachaRozwiniecie")
        _app.CommandManager.PickAnswers.Enqueue(def.FlatPattern.TopFace)
        Steps(rule, state, "BlachaWybierzKontur", "CzescSprawdzBom", "BlachaZapamietajKamere", "BlachaOtworzRysunek", "BlachaWidokRozwiniety",
              "BlachaAnalizujTabele", "BlachaDopasujArkusz", "BlachaWymiarujRozwiniecie", "BlachaWidokiZagiete", "BlachaDopasujZagieta",
              "ZespolAktualizujRysunek", "BlachaWymiarujZagieta", "BlachaTabele", "BlachaSymbole", "BlachaZapisz")

        Assert.Empty(_app.CommandManager.PickAnswers)
        Assert.NotNull(state("wynik"))
        Assert.False(CType(state("wynikZapisu"), RoboSaver.WynikAktualizacji).BladZapisu)
        Dim result = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "B1.idw")), DrawingDocument).Sheets(1)
        Assert.Equal(DrawingSheetSizeEnum.kA2DrawingSheetSize, result.Size)
        Dim flat = result.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1"), bent = result.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "BLACHA PO GIECIU")
        Assert.Equal({"1:1", "13", "6"}, {flat.ScaleString, (flat.Width / flat.Scale).ToString(), (flat.Height / flat.Scale).ToString()})
        Assert.Equal("<Br/>ROZWINIĘCIE BLACHY (<DrawingViewScale/>)", CType(flat.Label, DrawingViewLabel).FormattedText)
        Assert.Equal({10.2, 6.0}, {Math.Round(bent.Width / bent.Scale, 6), Math.Round(bent.Height / bent.Scale, 6)})
        ' The bend: a line up across the sheet 100 mm from its left edge, its ordinate set from that edge, its note.
        Dim bend = CType(flat.DrawingCurves(), IEnumerable).Cast(Of DrawingCurve)().Single(Function(c) c.EdgeType IsNot Nothing)
        Assert.Equal(DrawingEdgeTypeEnum.kBendUpEdge, CType(bend.EdgeType, DrawingEdgeTypeEnum))
        Assert.Equal({10.0, 6.0}, {Math.Round((bend.StartPoint.X - flat.Left) / flat.Scale, 6), Math.Round(Math.Abs(bend.EndPoint.Y - bend.StartPoint.Y) / flat.Scale, 6)})
        Dim ordinates = CType(CType(result.DrawingDimensions, DrawingDimensions).OrdinateDimensionSets, IEnumerable).Cast(Of OrdinateDimensionSet)().Single()
        Dim xs = ordinates.Members.Cast(Of OrdinateDimension)().Select(Function(m) Math.Round((CType(m.Intent, GeometryIntent).PointOnSheet.X - flat.Left) / flat.Scale, 6))
        Assert.Equal({0.0, 10.0}, xs.OrderBy(Function(x) x))
        Assert.Equal(1, CType(CType(result.DrawingNotes, DrawingNotes).BendNotes(), BendNotes).Count)
        Dim rows = result.HoleTables(1).HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)))
        Assert.Equal({"A1 20.00 30.00 Ø6.8 THRU", "A2 80.00 30.00 Ø6.8 THRU"}, rows)
    End Sub

    ' A plate w x d cm (10 x 6 unless given) x 2 mm with holes at (2, 3) and (8, 3) cm, turned into sheet metal (its SubType)
    ' as Convert to Sheet Metal does, and bent by a 30 mm flange on its top face's right edge; saved as <ws>\<name>.ipt.
    Private Function BentPlate(name As String, Optional w As Double = 10, Optional d As Double = 6) As PartDocument
        Dim sheetMetal = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        sheetMetal.SubType = "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}"
        Dim part = Plate(sheetMetal, name, w, d, 0.2, 0.34, {2, 3, 8, 3})
        Dim def = CType(part.ComponentDefinition, SheetMetalComponentDefinition)
        Dim edge = CType(def.SurfaceBodies(1).Edges, IEnumerable).Cast(Of Edge)().First(Function(e) {e.StartVertex.Point, e.StopVertex.Point}.All(Function(p) p.X > w - 0.001 AndAlso p.Z > 0.199))
        Dim flanges = def.Features.FlangeFeatures
        flanges.Add(flanges.CreateFlangeDefinition(_app.TransientObjects.CreateEdgeCollection({edge}), "90 deg", "30 mm"))
        part.Save()
        Return part
    End Function

    ' MASS DRAW in automatic mode, ExecuteOperation's steps between its spinner calls, on an assembly of a bent
    ' plate: the plate is turned to its flat pattern (SetViewForSheetMetal) and drawn by ROBO DRAW's Main in
    ' automatic mode through its flat-pattern branch: the flat pattern 630 x 300 mm at 1:2 with its bend line up, the
    ' thickness view below it at its scale, the holes in the table; saved as Drawings\B2.idw.
    <Fact>
    Public Sub MassDrawDrawsABentPlateFromItsFlatPattern()
        Assembly("Z3", BentPlate("B2", 60, 30))
        Dim mass As ThisRule_MassDraw = Nothing, state As Dictionary(Of String, Object) = Nothing
        MassDrawUpToItsList(mass, state)
        state("normalDocPath") = CType(state("normalDocsToGenerate"), List(Of String)).Single(Function(f) f.EndsWith("B2.ipt"))
        Steps(mass, state, "MassDokumentStart", "MassRysujDokument")

        Assert.Empty(CType(GetType(ThisRule_MassDraw).GetField("errorList", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mass), List(Of String)))
        Dim result = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "B2.idw")), DrawingDocument).Sheets(1)
        Dim flat = result.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1")
        Assert.Equal({63.0, 30.0}, {flat.Width / flat.Scale, flat.Height / flat.Scale})
        Dim thickness = result.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK BLACHA GRUBOSC")
        Assert.Equal({"1:2", "1:2"}, {flat.ScaleString, thickness.ScaleString})
        Assert.Equal(31.5, thickness.Width)
        Dim bend = CType(flat.DrawingCurves(), IEnumerable).Cast(Of DrawingCurve)().Single(Function(c) c.EdgeType IsNot Nothing)
        Assert.Equal({CObj(DrawingEdgeTypeEnum.kBendUpEdge), 60.0}, {CType(bend.EdgeType, DrawingEdgeTypeEnum), Math.Round((bend.StartPoint.X - flat.Left) / flat.Scale, 6)})
        Dim rows = result.HoleTables(1).HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)))
        Assert.Equal({"A1 20.00 30.00 Ø6.8 THRU", "A2 80.00 30.00 Ø6.8 THRU"}, rows)
    End Sub

    ' MASS DRAW in automatic mode, ExecuteOperation's steps between its spinner calls, on an assembly of a drilled
    ' 10 x 6 x 1 cm plate, the same plate with its corner 4 x 3 cm cut away (a rectangle sketched on its top, extruded),
    ' a 10 x 6 x 3 cm block whose right end is rounded (a round of r 3 about x 10, y 3 along z, joined onto it, a hole
    ' of r 1 through it about x 10.5 across the block's end, the round's centre within it) with a groove (r 1)
    ' cut 8 deep into its left face along its top at y 4, and the 10 x 6 x 1
    ' plate with a slot through it (r 0.4, centres x 2 and 4 at y 1.5; booleans before the import). The job chooses each
    ' part's contour faces (a pick left queued is not asked for); the contour is their outline seen along the view. The
    ' drilled plate's is its rectangle, 4 points, which the automatic run declines (KonturProcessor: a rectangle-like
    ' outline needs 9): no ROBO_KONTUR point, no KONTUR table. The L keeps its six corners; the block, seen from below
    ' (its bottom face is the larger, the groove takes from the top), its outline with the round's arc. The block's side
    ' view WIDOK LEWY (z across, y up) keeps, reopened, the groove's ordinates from its corner: y 3 to 6, its only
    ' ordinate set (the round about the hole is no edge cutout to dimension); its main view measures the block over its
    ' round, 130 mm. The slot opens on both faces of its plate, so the plate is drawn from above, as one without it.
    ' ROBO DRAW of the assembly after it balloons every part's row.
    <Fact>
    Public Sub MassDrawKeepsTheContourOfAnLAndARoundedEndNotOfADrilledRectangleAndDimensionsASideGroove()
        Dim tg = _app.TransientGeometry, brep = _app.TransientBRep, box = tg.CreateBox()
        Dim ell = Plate("L1", 10, 6, 1, 0.34, 2, 3), ellDef = ell.ComponentDefinition
        Dim sketch As PlanarSketch = ellDef.Sketches.Add(CType(ellDef.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5))
        sketch.SketchLines.AddAsTwoPointRectangle(sketch.ModelToSketchSpace(tg.CreatePoint(6, 3, 1)), sketch.ModelToSketchSpace(tg.CreatePoint(10, 6, 1)))
        ellDef.Features.ExtrudeFeatures.AddByThroughAllExtent(sketch.Profiles.AddForSolid(), PartFeatureExtentDirectionEnum.kNegativeExtentDirection, PartFeatureOperationEnum.kCutOperation)
        ell.Save()
        Dim slotted = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument), slot = tg.CreateBox()
        box.Extend(tg.CreatePoint(0, 0, 0)) : box.Extend(tg.CreatePoint(10, 6, 1)) : slot.Extend(tg.CreatePoint(2, 1.1, -1)) : slot.Extend(tg.CreatePoint(4, 1.9, 2))
        Dim slab = brep.CreateSolidBlock(box)
        For Each tool In {brep.CreateSolidBlock(slot), brep.CreateSolidCylinderCone(tg.CreatePoint(2, 1.5, -1), tg.CreatePoint(2, 1.5, 2), 0.4, 0.4, 0.4), brep.CreateSolidCylinderCone(tg.CreatePoint(4, 1.5, -1), tg.CreatePoint(4, 1.5, 2), 0.4, 0.4, 0.4)}
            brep.DoBoolean(slab, tool, BooleanTypeEnum.kBooleanTypeDifference)
        Next
        Import(slotted, slab)
        slotted.PropertySets("Design Tracking Properties")("Part Number").Value = "S1"
        slotted.SaveAs(Path.Combine(_ws, "S1.ipt"), False)
        box.Extend(tg.CreatePoint(10, 6, 3))
        Dim block = brep.CreateSolidBlock(box)
        brep.DoBoolean(block, brep.CreateSolidCylinderCone(tg.CreatePoint(10, 3, 0), tg.CreatePoint(10, 3, 3), 3, 3, 3), BooleanTypeEnum.kBooleanTypeUnion)
        brep.DoBoolean(block, brep.CreateSolidCylinderCone(tg.CreatePoint(10.5, 3, -1), tg.CreatePoint(10.5, 3, 4), 1, 1, 1), BooleanTypeEnum.kBooleanTypeDifference)
        Dim part = Grooved("R1", block)
        Dim asm = Assembly("Z4", Plate("P1", 10, 6, 1, 0.34, 2, 3, 8, 3), ell, part, slotted)
        Dim mass As ThisRule_MassDraw = Nothing, state As Dictionary(Of String, Object) = Nothing
        MassDrawUpToItsList(mass, state)
        _app.CommandManager.PickAnswers.Enqueue(part.ComponentDefinition.SurfaceBodies(1).Faces(1))
        For Each partPath In CType(state("normalDocsToGenerate"), List(Of String))
            state("normalDocPath") = partPath
            Steps(mass, state, "MassDokumentStart", "MassRysujDokument")
        Next

        Assert.Single(_app.CommandManager.PickAnswers)
        Assert.Empty(CType(GetType(ThisRule_MassDraw).GetField("errorList", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mass), List(Of String)))
        Dim sheet = Function(name As String) CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, name & ".idw")), DrawingDocument).Sheets(1)
        Dim contour = Function(name As String) sheet(name).HoleTables.Cast(Of HoleTable)().Where(Function(t) CStr(t.Title) = "KONTUR").SelectMany(
            Function(t) t.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)).Trim())).ToList()
        Dim points = Function(name As String) CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, name & ".ipt")), PartDocument).ComponentDefinition.WorkPoints.Cast(Of WorkPoint)().Count(
            Function(w) w.AttributeSets IsNot Nothing AndAlso w.AttributeSets.NameIsUsed("ROBO_KONTUR"))
        Assert.Equal({0, 6, 19}, {points("P1"), points("L1"), points("R1")})
        Assert.Empty(contour("P1"))
        Assert.Equal({"A1 100.00 0.00", "A2 100.00 30.00", "A3 60.00 30.00", "A4 60.00 60.00", "A5 0.00 60.00", "A6 0.00 0.00"}, contour("L1"))
        ' The round's arc, 17 points from (30, 0) to (30, 60) through (0, 30), and the block's two far corners.
        Dim rounded = contour("R1")
        Assert.Equal({"A1 30.00 0.00", "A9 0.00 30.00", "A17 30.00 60.00", "A18 130.00 60.00", "A19 130.00 0.00"}, {0, 8, 16, 17, 18}.Select(Function(k) rounded(k)))
        Dim saved = sheet("R1")
        Dim v = saved.DrawingViews.Cast(Of DrawingView)().Single(Function(w) w.Name = "WIDOK LEWY")
        Dim sets = CType(saved.DrawingDimensions, DrawingDimensions).OrdinateDimensionSets.Cast(Of OrdinateDimensionSet)().Select(
            Function(o) o.Members.Cast(Of OrdinateDimension)().Select(Function(m) CType(CType(m.Intent, GeometryIntent).PointOnSheet, Point2d)).ToList()).ToList()
        Assert.Equal({"0 3 4 5 6"}, sets.Select(Function(o) String.Join(" ", o.Select(Function(p) Math.Round((p.Y - v.Top + v.Height) / v.Scale, 6)))))
        ' The round's bulge counts: the block's overall length reads 130 (its height 60, the round's R 30); the hole shows its rims.
        Assert.Equal({"WIDOK1 130", "WIDOK1 60", "WIDOK LEWY 30", "WIDOK1 R 30"}, CType(saved.DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().Select(
            Function(d) $"{CType(CType(d.IntentOne, GeometryIntent).Geometry, DrawingCurve).Parent.Name} {If(TypeOf d Is LinearGeneralDimension, "", "R ")}{Math.Round(d.ModelValue * 10, 6)}"))
        Assert.Equal(2, CType(saved.DrawingViews.Cast(Of DrawingView)().Single(Function(w) w.Name = "WIDOK1").DrawingCurves(), IEnumerable).Cast(Of DrawingCurve)().Count(Function(c) CType(c.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d))
        ' The slotted plate from above: the slot's centres 20 and 40 mm from its left edge, as modelled.
        Assert.Equal({"A1 20.00 15.00", "A1 40.00 15.00"}, sheet("S1").HoleTables.Cast(Of HoleTable)().SelectMany(Function(t) t.HoleTableRows.Cast(Of HoleTableRow)().Select(
            Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Take(3).Select(Function(c) c.Text)))))
        ' ROBO DRAW of the assembly then balloons each part's row, the block's on its round.
        asm.Activate()
        RoboDrawAssembly()
        Dim rows = CType(sheet("Z4").PartsLists(1).PartsListRows, IEnumerable).Cast(Of PartsListRow)()
        Assert.Equal({"L1", "P1", "R1", "S1"}, rows.Where(Function(r) r.Ballooned).Select(Function(r) CStr(r(1).Value)).OrderBy(Function(n) n))
    End Sub

    ' A part of the body given, imported, with a half-round groove (r 1) cut 8 deep into its left face along its
    ' top at y 4 (a circle sketched on that face), saved as <number>.ipt with that part number.
    Private Function Grooved(number As String, body As Object) As PartDocument
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument), def = part.ComponentDefinition
        Import(part, body)
        Dim left As PlanarSketch = def.Sketches.Add(CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.X < -0.5))
        left.SketchCircles.AddByCenterRadius(left.ModelToSketchSpace(_app.TransientGeometry.CreatePoint(0, 4, 3)), 1)
        def.Features.ExtrudeFeatures.AddByDistanceExtent(left.Profiles.AddForSolid(), 8, PartFeatureExtentDirectionEnum.kNegativeExtentDirection, PartFeatureOperationEnum.kCutOperation)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = number
        part.SaveAs(Path.Combine(_ws, number & ".ipt"), False)
        Return part
    End Function

    ' ROBO DRAW (manual, the top face picked) of a 10 x 6 x 3 cm block with a slot through it from the top (r 0.4,
    ' centres x 3 and 6 at y 1.5; taken away by booleans before the import) and a half-round groove (r 1) cut 8 deep
    ' into its left face along its top at y 4. The contour table lists the top face's outline with the groove's notch
    ' (its end closes the face's loop); Drawings\T1.idw reopens with its dimensions and table rows on the same curves
    ' as made (the reopened part's edges are the same, in the same order).
    <Fact>
    Public Sub RoboDrawOfASlottedGroovedPartReopensOnItsCurves()
        Dim tg = _app.TransientGeometry, brep = _app.TransientBRep, box = tg.CreateBox(), slot = tg.CreateBox()
        box.Extend(tg.CreatePoint(0, 0, 0)) : box.Extend(tg.CreatePoint(10, 6, 3))
        slot.Extend(tg.CreatePoint(3, 1.1, -1)) : slot.Extend(tg.CreatePoint(6, 1.9, 4))
        Dim block = brep.CreateSolidBlock(box)
        For Each tool In {brep.CreateSolidBlock(slot), brep.CreateSolidCylinderCone(tg.CreatePoint(3, 1.5, -1), tg.CreatePoint(3, 1.5, 4), 0.4, 0.4, 0.4),
                          brep.CreateSolidCylinderCone(tg.CreatePoint(6, 1.5, -1), tg.CreatePoint(6, 1.5, 4), 0.4, 0.4, 0.4)}
            brep.DoBoolean(block, tool, BooleanTypeEnum.kBooleanTypeDifference)
        Next
        Dim part = Grooved("T1", block), def = part.ComponentDefinition
        Assembly("Z0", part)
        Dim state = RoboDrawPickingTheTop(part)

        Dim rows = Function(t As HoleTable) t.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)).Trim()).ToArray()
        Dim curves = Function(s As Sheet) CType(s.DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().SelectMany(
            Function(d) {d.IntentOne, d.IntentTwo}.OfType(Of GeometryIntent)().Select(Function(i) DirectCast(i.Geometry, DrawingCurve)).Select(
            Function(c) String.Join(" ", {c.StartPoint, c.EndPoint, c.CenterPoint}.OfType(Of Point2d)().Select(Function(p) $"{Math.Round(p.X, 6)},{Math.Round(p.Y, 6)}")))).ToArray()
        Dim live = CType(state("oSheet"), Sheet)
        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "T1.idw")), DrawingDocument).Sheets(1)
        Assert.Equal({"A1 0.00 50.00", "A2 0.00 60.00", "A3 100.00 60.00", "A4 100.00 0.00", "A5 0.00 0.00", "A6 0.00 30.00", "A7 80.00 30.00", "A8 80.00 50.00"}, rows(live.HoleTables(2)))
        Assert.Equal(6, curves(live).Length)
        Assert.Equal(curves(live), curves(saved))
        Assert.Equal(live.HoleTables.Cast(Of HoleTable)().Select(rows), saved.HoleTables.Cast(Of HoleTable)().Select(rows))
    End Sub

    ' ROBO FORM, its window's step (the window is WPF), on the bent plate's drawing Drawings\B3.idw made by ROBO
    ' DRAW's flat-pattern steps and opened again: with note 8 only, the drawing's model has bends, so the lower
    ' left corner gets the sheet-metal symbol (UWAGA: 1, a part gets LD), its text (2.8 x 0.35 cm) scaled to
    ' fill its 4 x 2 cm area (4 / 2.8), raised 1 cm times that scale above the border's corner for its one
    ' note line, and the drawing is saved.
    <Fact>
    Public Sub FormPlacesTheSheetMetalNoteOnABentPlatesDrawing()
        MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;TB1;Standard.idw;PD;LD x40x20||UWAGA: 1 x40x20;LG x40x10;PG;LIB"
        SymbolLibrary(_app, _ws, "LIB", "PD", "LD", "LG", "PG", "UWAGA: 1")
        Dim part = BentPlate("B3")
        Assembly("Z0", part)
        part.Activate()
        Dim state = DrawState(_app, TypSymbolu.Sheet)
        Steps(New ThisRule_Draw(_app, Nothing), state, "PobierzIPodmienModelZRysunku", "BlachaRozwiniecie")
        _app.CommandManager.PickAnswers.Enqueue(CType(part.ComponentDefinition, SheetMetalComponentDefinition).FlatPattern.TopFace)
        Steps(New ThisRule_Draw(_app, Nothing), state, "BlachaWybierzKontur", "CzescSprawdzBom", "BlachaZapamietajKamere", "BlachaOtworzRysunek", "BlachaWidokRozwiniety",
              "BlachaAnalizujTabele", "BlachaDopasujArkusz", "BlachaWymiarujRozwiniecie", "BlachaWidokiZagiete", "BlachaDopasujZagieta",
              "ZespolAktualizujRysunek", "BlachaWymiarujZagieta", "BlachaTabele", "BlachaSymbole", "BlachaZapisz")
        Dim file = Path.Combine(_ws, RoboFolders.DrawingsName, "B3.idw")
        _app.Documents.CloseAll()
        Dim drawing = CType(_app.Documents.Open(file), DrawingDocument)

        Run(New ThisRule_ROBOFORM(_app), "ZastosujFormularz", drawing, state("ustawieniaSymboli"), _app.TransientGeometry, " ", " ", "Stępić krawędzie", "LD")

        Dim saved = CType(New Inventor.Application().Documents.Open(file), DrawingDocument)
        Dim corner = saved.Sheets(1).Border.RangeBox.MinPoint
        Dim symbols = saved.Sheets(1).SketchedSymbols.Cast(Of SketchedSymbol)().Select(Function(s) $"{s.Name} {Math.Round(s.Position.X - corner.X, 6)} {Math.Round(s.Position.Y - corner.Y, 6)} {Math.Round(s.Scale, 6)}")
        Assert.Equal({"UWAGA: 1 0 1.428571 1.428571"}, symbols)
        Assert.Equal("6.Stępić krawędzie", saved.PropertySets("Inventor User Defined Properties")("UWAGA6").Value)
    End Sub

    ' A new part of a stepped shaft imported as one solid from o (the origin if none) along (x, y, z): Ø40 x 60 mm, then Ø30 x 40 mm.
    Private Function SteppedShaft(x As Double, z As Double, Optional y As Double = 0, Optional o As Double() = Nothing) As PartDocument
        o = If(o, {0.0, 0, 0})
        Dim tg = _app.TransientGeometry, brep = _app.TransientBRep, at = Function(l As Double) tg.CreatePoint(o(0) + l * x, o(1) + l * y, o(2) + l * z)
        Dim shaft = brep.CreateSolidCylinderCone(at(0), at(6), 2, 2, 2)
        brep.DoBoolean(shaft, brep.CreateSolidCylinderCone(at(6), at(10), 1.5, 1.5, 1.5), BooleanTypeEnum.kBooleanTypeUnion)
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Import(part, shaft)
        Return part
    End Function

    ' ROBO DRAW (manual; the user picks the left end face as the contour) of a stepped shaft imported as one solid,
    ' Ø40 x 60 and Ø30 x 40 mm along x: the job takes it for a shaft. Saved as Drawings\W1.idw: the round view
    ' WIDOK PRAWY has the Ø40, the side view WIDOK1 the Ø30 step, the overall length and the ordinates of the left
    ' end and the shoulder (0, 60).
    <Fact>
    Public Sub RoboDrawDimensionsASteppedShaft()
        Dim part = SteppedShaft(1, 0)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = "W1"
        part.SaveAs(Path.Combine(_ws, "W1.ipt"), False)
        Assembly("Z9", part)
        RoboDraw(part, CType(part.ComponentDefinition.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.X < -0.5))

        Dim sheet = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "W1.idw")), DrawingDocument).Sheets(1)
        Dim dims = CType(sheet.DrawingDimensions, DrawingDimensions)
        Assert.Equal({"DiameterGeneralDimension WIDOK PRAWY 4", "LinearGeneralDimension WIDOK1 10", "LinearGeneralDimension WIDOK1 3"}, dims.GeneralDimensions.Cast(Of DrawingDimension)().Select(
                     Function(d) TypeName(d) & " " & CType(CType(d.IntentOne, GeometryIntent).Geometry, DrawingCurve).Parent.Name & " " & Math.Round(d.ModelValue, 6)))
        Dim side = sheet.DrawingViews.Cast(Of DrawingView)().Single(Function(v) v.Name = "WIDOK1")
        Dim ordinates = dims.OrdinateDimensionSets.Cast(Of OrdinateDimensionSet)().Single().Members.Cast(Of OrdinateDimension)()
        Assert.Equal({0.0, 6}, ordinates.Select(Function(m) Math.Round((CType(CType(m.Intent, GeometryIntent).PointOnSheet, Point2d).X - side.Left) / side.Scale, 6)))
    End Sub

    ' The same shaft along z with a Ø8.5 x 20 mm hole drilled on its axis from the big end: the hole puts half
    ' section C in place of the left view, its upper half cut and its lower half seen whole. Saved as Drawings\W2.idw:
    ' C has the overall length, the Ø30 step (between its cut wall and the outline below), the hole's Ø8.5 and
    ' depth, and the ordinates of the end and the shoulder (0, 60); the round view WIDOK1 has the Ø40.
    <Fact>
    Public Sub RoboDrawDimensionsAShaftsStepsOnItsHalfSection()
        Dim tg = _app.TransientGeometry, part = SteppedShaft(0, 1)
        Dim def = part.ComponentDefinition, bigEnd = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z < -0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(bigEnd)
        Dim pts = _app.TransientObjects.CreateObjectCollection({sketch.SketchPoints.Add(sketch.ModelToSketchSpace(tg.CreatePoint(0, 0, 0)))})
        def.Features.HoleFeatures.AddDrilledByDistanceExtent(pts, 0.85, 2, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = "W2"
        part.SaveAs(Path.Combine(_ws, "W2.ipt"), False)
        Assembly("Z8", part)
        RoboDraw(part, bigEnd)

        Dim sheet = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "W2.idw")), DrawingDocument).Sheets(1)
        Dim dims = CType(sheet.DrawingDimensions, DrawingDimensions)
        Assert.Equal({"WIDOK1 4", "C 10", "C 3", "C 0.85", "C 2"}, dims.GeneralDimensions.Cast(Of DrawingDimension)().Select(
                     Function(d) CType(CType(d.IntentOne, GeometryIntent).Geometry, DrawingCurve).Parent.Name & " " & Math.Round(d.ModelValue, 6)))
        Dim c = sheet.DrawingViews.Cast(Of DrawingView)().Single(Function(v) v.Name = "C")
        Dim ordinates = dims.OrdinateDimensionSets.Cast(Of OrdinateDimensionSet)().Single().Members.Cast(Of OrdinateDimension)()
        Assert.Equal({"C 0", "C 6"}, ordinates.Select(Function(m) CType(CType(m.Intent, GeometryIntent).Geometry, DrawingCurve).Parent.Name & " " & Math.Round((CType(CType(m.Intent, GeometryIntent).PointOnSheet, Point2d).X - c.Left) / c.Scale, 6)))

        ' W3, the same with a Ø5 x 10 mm hole beside the axial one (at x 9, y 9 mm): C does not cross it, so section A shows it.
        Dim w3 = SteppedShaft(0, 1), d3 = w3.ComponentDefinition, end3 = CType(d3.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z < -0.5)
        Dim s3 As PlanarSketch = d3.Sketches.Add(end3)
        d3.Features.HoleFeatures.AddDrilledByDistanceExtent(_app.TransientObjects.CreateObjectCollection({s3.SketchPoints.Add(s3.ModelToSketchSpace(tg.CreatePoint(0, 0, 0)))}), 0.85, 2, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        d3.Features.HoleFeatures.AddDrilledByDistanceExtent(_app.TransientObjects.CreateObjectCollection({s3.SketchPoints.Add(s3.ModelToSketchSpace(tg.CreatePoint(0.9, 0.9, 0)))}), 0.5, 1, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        w3.PropertySets("Design Tracking Properties")("Part Number").Value = "W3"
        w3.SaveAs(Path.Combine(_ws, "W3.ipt"), False)
        Assembly("Z10", w3)
        RoboDraw(w3, end3)
        Dim names = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "W3.idw")), DrawingDocument).Sheets(1).DrawingViews.Cast(Of DrawingView)().Select(Function(v) v.Name).ToList()
        Assert.Equal({"WIDOK1", "WIDOK PRAWY", "C", "A"}, names.Where(Function(n) Not n.StartsWith("WIDOK ISO")))
    End Sub

    ' MASS DRAW in automatic mode, ExecuteOperation's steps between its spinner calls, on an assembly of four stepped
    ' shafts (Ø40 x 60, Ø30 x 40 mm, TransientBRep cylinders imported): along y, along x, along z, and along x off the
    ' part's origin. Each is turned to a side of its GABARYT box (the drawing's main view as the model's camera shows
    ' it) and drawn as ROBO DRAW draws a shaft: the round view has the Ø40, the side view the length and the Ø30 step,
    ' the ordinates the end and the shoulder 60 mm apart; the box is gone from each part saved. ROBO DRAW of the
    ' assembly after it balloons every shaft's row: the one along x, side-on mid-view, on its wall's outline.
    <Fact>
    Public Sub MassDrawDrawsEachTurnedShaftAndLeavesNoGabaryt()
        Dim shafts = {SteppedShaft(0, 0, 1), SteppedShaft(1, 0), SteppedShaft(0, 1), SteppedShaft(1, 0, 0, {0, 5, 3})}
        For i = 0 To 3
            shafts(i).PropertySets("Design Tracking Properties")("Part Number").Value = "S" & i
            shafts(i).SaveAs(Path.Combine(_ws, "S" & i & ".ipt"), False)
        Next
        Dim asm = Assembly("Z5", shafts)
        Dim mass As ThisRule_MassDraw = Nothing, state As Dictionary(Of String, Object) = Nothing
        MassDrawUpToItsList(mass, state)
        For Each partPath In CType(state("normalDocsToGenerate"), List(Of String))
            state("normalDocPath") = partPath
            Steps(mass, state, "MassDokumentStart", "MassRysujDokument")
        Next
        asm.Activate()
        RoboDrawAssembly()

        Assert.Empty(CType(GetType(ThisRule_MassDraw).GetField("errorList", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mass), List(Of String)))
        Dim rows = CType(CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "Z5.idw")), DrawingDocument).Sheets(1).PartsLists(1).PartsListRows, IEnumerable).Cast(Of PartsListRow)()
        Assert.Equal({"S0", "S1", "S2", "S3"}, rows.Where(Function(r) r.Ballooned).Select(Function(r) CStr(r(1).Value)).OrderBy(Function(n) n))
        For i = 0 To 3
            Dim sheet = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "S" & i & ".idw")), DrawingDocument).Sheets(1)
            Dim dims = CType(sheet.DrawingDimensions, DrawingDimensions), viewOf = Function(g As Object) CType(CType(CType(g, GeometryIntent).Geometry, DrawingCurve).Parent, DrawingView)
            Dim Size = Function(v As DrawingView) $"{Math.Round(v.Width / v.Scale, 6)}x{Math.Round(v.Height / v.Scale, 6)}"
            Assert.Equal({"DiameterGeneralDimension 4x4 4", "LinearGeneralDimension 10x4 10", "LinearGeneralDimension 10x4 3"}, dims.GeneralDimensions.Cast(Of DrawingDimension)().Select(
                         Function(d) $"{TypeName(d)} {Size(viewOf(If(d.IntentOne, d.Intent)))} {Math.Round(d.ModelValue, 6)}").OrderBy(Function(t) t))
            Dim ordinates = dims.OrdinateDimensionSets.Cast(Of OrdinateDimensionSet)().Single().Members.Cast(Of OrdinateDimension)().Select(Function(m) CType(CType(m.Intent, GeometryIntent).PointOnSheet, Point2d).X / viewOf(m.Intent).Scale).ToList()
            Assert.Equal(6.0, Math.Round(ordinates.Max() - ordinates.Min(), 6))
            Dim part = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, "S" & i & ".ipt")), PartDocument).ComponentDefinition
            Assert.Equal({"Base1"}, CType(part.Features.NonParametricBaseFeatures, IEnumerable).Cast(Of NonParametricBaseFeature)().Select(Function(f) f.Name))
            Assert.Equal(1, part.SurfaceBodies.Count)
        Next
    End Sub

End Class
