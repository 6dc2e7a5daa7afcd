Imports System.IO
Imports System.Reflection
Imports EVTAVO
Imports EVTAVO.My
Imports Inventor

' ROBO DRAW of a sheet-metal plate (issue 28): ThisRule_Draw.Main's steps for the active part in auto mode
' (Main passes WPF colours to its spinner), on a template and BOM.xls in the workspace. The BOM check opens
' BOM.xls through CreateObject, so this runs with DrawingRunTests (see RunsLast).
<Collection(RunsLast.BeforeLast)>
Public Class SheetMetalDrawTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-sheetdraw-")
    End Sub

    ' A 100 x 60 x 2 mm sheet-metal plate with two holes has no bends, so Main draws it as a part: its views,
    ' a hole table, the sheet and scale that fit (A3, 1:1), saved as Drawings\B1.idw.
    <Fact>
    Public Sub RoboDrawDrawsASheetMetalPlate()
        Dim loaded = GetType(ThisRule_Draw).TypeHandle
        Dim saved = MySettings.Default.TemplateBindingList
        MySettings.Default.TemplateBindingList = "STAL;TB1;Standard.idw;PD;LD x40x20;LG x40x10;PG;LIB"
        _app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary = New AssetLibrary With {.Name = "STAL"}
        _app.FileOptions.TemplatesPath = _ws & Path.DirectorySeparatorChar
        Dim template = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim tb As New TitleBlockDefinition With {.Name = "TB1"}
        tb.Sketch.SketchLines().AddAsTwoPointRectangle(New Point2d(0, 0), New Point2d(18, 5.5))
        template.ActiveSheet.AddTitleBlock(tb.CopyTo(template))
        template.SaveAs(Path.Combine(_ws, "Standard.idw"), False)
        template.Close(True)
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        part.SubType = "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}"
        Dim def = part.ComponentDefinition, box = _app.TransientGeometry.CreateBox()
        box.Extend(New Point(0, 0, 0)) : box.Extend(New Point(10, 6, 0.2))
        Import(part, _app.TransientBRep.CreateSolidBlock(box))
        Dim top = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(top)
        Dim pts As New ObjectCollection()
        For Each x In {2.0, 8.0}
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(New Point(x, 3, 0.2))))
        Next
        def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, 0.68, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = "B1"
        part.SaveAs(Path.Combine(_ws, "B1.ipt"), False)
        System.IO.File.WriteAllText(Path.Combine(_ws, "BOM.xls"), "Pozycja" & vbTab & "Numer części" & vbTab & "ILOŚĆ" & vbLf & "1" & vbTab & "B1" & vbTab & "1" & vbLf)
        Try
            Dim rule As New ThisRule_Draw(_app, Nothing, True), tg = _app.TransientGeometry
            Dim drawing As DrawingDocument = Nothing, model As Document = Nothing
            Dim args = {drawing, model}
            GetType(ThisRule_Draw).GetMethod("PobierzIPodmienModelZRysunku", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(rule, args)
            Assert.Same(part, args(1))
            Assert.False(RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(part))
            Dim symbols = SymbolSettings.PobierzUstawieniaSymboli("STAL")
            Dim bomCheck = RoboSaveProxy.CheckBomOnly(_app, _ws, RoboFolders.DrawingsName, "", "")
            Assert.False(bomCheck.BrakBom Or bomCheck.BrakWBom)
            Dim cutouts = CType(GetType(ThisRule_Draw).GetMethod("WykryjCutoutyRaz", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(rule, {part, Nothing, True}), List(Of RoboCutoutDetector.RoboCutoutFeature3D))
            Dim wynik = New KonturProcessor(part, _app, True).PrzetworzKontury()
            drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject, _app.FileOptions.TemplatesPath & symbols.Szablon, True), DrawingDocument)
            drawing.Activate()
            Dim sheet = drawing.Sheets(1)
            Dim widoki As New UtworzWidoki(_app, sheet, part) With {.DetectedCutouts = cutouts}
            widoki.TworzWidoki(True)
            Dim analiza As New AnalizaTabeliIRzutow(_app, widoki, cutouts)
            analiza.WykonajAnalize(sheet, symbols.SymbolInfoLG.Wysokosc, Nothing, Nothing, wynik, True)
            widoki.PrzygotujRzutyPomocniczePrzedKasowaniem(drawing, part, tg, 7.0, 1)
            widoki.AnalizujIKasujWidoki(analiza)
            widoki.PrzydzielKomorkiRzutomPomocniczym()
            Dim menadzer As New MenadzerRozmiaruArkusza(tg, analiza, widoki, symbols, _app, TypSiatki.Siatka4x4, TypSymbolu.part, 0.0)
            menadzer.Dopasuj(sheet, TypSymbolu.part)
            widoki.DodajWidokISO("WIDOK1", tg, menadzer.Parametry.PozycjaWidokuISO, menadzer.Parametry.PozycjaWidokuISO2, "", menadzer.Parametry.TargetWidthISO, menadzer.Parametry.TargetHeightISO, -1.0)
            widoki.WidokGlowny.ScaleString = menadzer.Skala
            widoki.ZastosujSkaleRzutowPomocniczych(menadzer.Skala)
            WymiarowanieWidokow.Inicjalizuj(_app)
            WymiarowanieWidokow.WymiarujZwyklaCzesc(sheet, drawing, menadzer, widoki, tg, True, analiza)
            widoki.PrzesunWidokiNaPozycje("4x4", menadzer.SrodkiKomorek, menadzer.WidokiIstnieniaPubliczne, sheet, widoki.ListaWidokow)
            drawing.Update2(True)
            If analiza.TabelaPotrzebna Then Call New TworzenieTabel(_app, analiza).UtworzTabeleOtworow(sheet, widoki.WidokGlowny, False, Nothing, Nothing, symbols.SymbolInfoLG.Wysokosc, widoki)
            symbols.WstawSymbole(drawing, tg, TypSymbolu.part)
            Assert.False(RoboSaveProxy.ExecuteSave(_app, _ws, RoboFolders.DrawingsName, "", "").BladZapisu)
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try

        Dim result = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "B1.idw")), DrawingDocument).Sheets(1)
        Dim main = result.DrawingViews("WIDOK1")
        Assert.Equal({"1:1", "10", "6"}, {main.ScaleString, (main.Width / main.Scale).ToString(), (main.Height / main.Scale).ToString()})
        Assert.Equal(DrawingSheetSizeEnum.kA3DrawingSheetSize, result.Size)
        Dim rows = result.HoleTables(1).HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)))
        Assert.Equal({"A1 20.00 30.00 Ø6.8 THRU", "A2 80.00 30.00 Ø6.8 THRU"}, rows)
    End Sub
End Class
