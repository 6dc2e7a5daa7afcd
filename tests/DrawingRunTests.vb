Imports System.IO
Imports System.Reflection
Imports EVTAVO
Imports EVTAVO.My
Imports Inventor

' ROBO DRAW, MASS DRAW and COPY IDW from model to saved drawing (issue 17): the entries' steps, as they
' call them, on stand-in parts made face by face, a template and BOM.xls in the workspace. The BOM
' check opens BOM.xls through CreateObject, so these run last.
<Collection(RunsLast.BeforeLast)>
Public Class DrawingRunTests
    Inherits StandInWorkspace

    Private _saved As String

    Public Sub New()
        MyBase.New("evtavo-drawrun-")
        _saved = MySettings.Default.TemplateBindingList
        MySettings.Default.TemplateBindingList = "STAL;TB1;Standard.idw;PD;LD x40x20;LG x40x10;PG;LIB"
        _app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary = New AssetLibrary With {.Name = "STAL"}
        _app.FileOptions.TemplatesPath = _ws & Path.DirectorySeparatorChar
        Dim template = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        template.ActiveSheet.AddTitleBlock((New TitleBlockDefinition With {.Name = "TB1"}).CopyTo(template))
        template.SaveAs(Path.Combine(_ws, "Standard.idw"), False)
        template.Close(True)
    End Sub

    Protected Overrides Sub Finalize()
        MySettings.Default.TemplateBindingList = _saved
    End Sub

    Private Shared Function Col(Of T As {StubCollection, New})(items As IEnumerable) As T
        Dim c As New T()
        For Each i In items
            c.AddItem(i)
        Next
        Return c
    End Function

    ' A plate w x d x t cm (x, y, z from 0) with through holes of radius r at the given (x, y), saved
    ' as <ws>\<name>.ipt with that part number, and listed in BOM.xls.
    Private Function Plate(name As String, w As Double, d As Double, t As Double, r As Double, ParamArray holes As Double()) As PartDocument
        Dim faces As New List(Of Face), edges As New List(Of Edge)
        Dim newFace = Function(type As SurfaceTypeEnum, nx As Double, ny As Double, nz As Double, root As Point) As Face
                          Dim f As New Face()
                          f.SetValue("SurfaceType", type)
                          f.SetValue("TransientKey", faces.Count + 1)
                          If type = SurfaceTypeEnum.kPlaneSurface Then f.SetValue("Geometry", New Plane() With {.Normal = New UnitVector(nx, ny, nz), .RootPoint = root})
                          f.SetValue("EdgeLoops", New EdgeLoops())
                          f.SetValue("Edges", New Edges())
                          faces.Add(f)
                          Return f
                      End Function
        Dim newEdge = Function(geometry As Object, a As Point, b As Point, f1 As Face, f2 As Face) As Edge
                          Dim e As New Edge()
                          e.SetValue("GeometryType", If(TypeOf geometry Is Circle, CurveTypeEnum.kCircleCurve, CurveTypeEnum.kLineSegmentCurve))
                          e.SetValue("Geometry", geometry)
                          e.SetValue("TransientKey", 100 + edges.Count)
                          e.SetValue("StartVertex", New Vertex() With {.Point = a})
                          e.SetValue("StopVertex", New Vertex() With {.Point = b})
                          e.SetValue("Faces", Col(Of Faces)({f1, f2}))
                          DirectCast(f1.GetValue("Edges"), StubCollection).AddItem(e)
                          DirectCast(f2.GetValue("Edges"), StubCollection).AddItem(e)
                          edges.Add(e)
                          Return e
                      End Function
        Dim top = newFace(SurfaceTypeEnum.kPlaneSurface, 0, 0, 1, New Point(0, 0, t))
        Dim bottom = newFace(SurfaceTypeEnum.kPlaneSurface, 0, 0, -1, New Point(0, 0, 0))
        Dim corners = {New Point(0, 0, 0), New Point(w, 0, 0), New Point(w, d, 0), New Point(0, d, 0)}
        Dim sides = {newFace(SurfaceTypeEnum.kPlaneSurface, 0, -1, 0, corners(0)), newFace(SurfaceTypeEnum.kPlaneSurface, 1, 0, 0, corners(1)),
                     newFace(SurfaceTypeEnum.kPlaneSurface, 0, 1, 0, corners(2)), newFace(SurfaceTypeEnum.kPlaneSurface, -1, 0, 0, corners(3))}
        Dim up = Function(p As Point) New Point(p.X, p.Y, t)
        Dim topLoop As New List(Of Edge), bottomLoop As New List(Of Edge)
        For i = 0 To 3
            Dim a = corners(i), b = corners((i + 1) Mod 4)
            bottomLoop.Add(newEdge(New LineSegment(), a, b, bottom, sides(i)))
            topLoop.Add(newEdge(New LineSegment(), up(a), up(b), top, sides(i)))
            Dim side = newEdge(New LineSegment(), a, up(a), sides(i), sides((i + 3) Mod 4))
            sides(i).EdgeLoops.AddItem(New EdgeLoop With {.IsOuterEdgeLoop = True})
        Next
        top.EdgeLoops.AddItem(NewLoop(True, topLoop))
        bottom.EdgeLoops.AddItem(NewLoop(True, bottomLoop))
        For i = 0 To holes.Length - 2 Step 2
            Dim bore = newFace(SurfaceTypeEnum.kCylinderSurface, 0, 0, 0, Nothing)
            bore.SetValue("Geometry", New Cylinder() With {.BasePoint = New Point(holes(i), holes(i + 1), 0), .AxisVector = New UnitVector(0, 0, 1), .Radius = r})
            For Each z In {0.0, t}
                Dim c As New Point(holes(i), holes(i + 1), z), rim As New Point(holes(i) + r, holes(i + 1), z)
                Dim face = If(z = 0, bottom, top)
                face.EdgeLoops.AddItem(NewLoop(False, {newEdge(New Circle() With {.Center = c, .Normal = New UnitVector(0, 0, 1), .Radius = r}, rim, rim, face, bore)}))
            Next
        Next
        Dim body As New SurfaceBody()
        body.SetValue("IsSolid", True)
        body.SetValue("Volume", w * d * t)
        body.SetValue("Faces", Col(Of Faces)(faces))
        body.SetValue("Edges", Col(Of Edges)(edges))
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        part.ComponentDefinition.SetValue("SurfaceBodies", Col(Of SurfaceBodies)({body}))
        part.ComponentDefinition.Material = New MaterialAsset() With {.Name = "S235"}
        part.PropertySets("Design Tracking Properties")("Part Number").Value = name
        part.SaveAs(Path.Combine(_ws, name & ".ipt"), False)
        Dim bom = Path.Combine(_ws, "BOM.xls")
        If Not System.IO.File.Exists(bom) Then System.IO.File.WriteAllText(bom, "Pozycja" & vbTab & "Numer części" & vbTab & "ILOŚĆ" & vbLf)
        System.IO.File.AppendAllText(bom, "1" & vbTab & name & vbTab & "1" & vbLf)
        Return part
    End Function

    Private Shared Function NewLoop(outer As Boolean, edges As IEnumerable(Of Edge)) As EdgeLoop
        Dim l As New EdgeLoop With {.IsOuterEdgeLoop = outer}
        l.SetValue("Edges", New Edges(edges))
        Return l
    End Function

    Private Shared Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

    ' ROBO DRAW of a part, ThisRule_Draw.Main's steps for a part in auto mode (Main itself passes WPF
    ' colours to its spinner): the 100 x 60 x 10 mm plate with two holes gets its views, sized by the
    ' model, the sheet and scale that fit them, dimensions, and is saved as Drawings\P1.idw.
    <Fact>
    Public Sub RoboDrawDrawsAPartFromItsModelAndSavesIt()
        Dim part = Plate("P1", 10, 6, 1, 0.34, 2, 3, 8, 3)
        _app.ActiveDocument = part
        Dim rule As New ThisRule_Draw(_app, Nothing, True)
        Dim drawing As DrawingDocument = Nothing, model As Document = Nothing
        Run(rule, "PobierzIPodmienModelZRysunku", drawing, model)
        model = part
        Dim symbols = SymbolSettings.PobierzUstawieniaSymboli(_app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name)
        Dim bomCheck = RoboSaveProxy.CheckBomOnly(_app, _ws, RoboFolders.DrawingsName, "", "")
        Assert.False(bomCheck.BrakBom Or bomCheck.BrakWBom)
        Dim cutouts = CType(Run(rule, "WykryjCutoutyRaz", part, Nothing, True), List(Of RoboCutoutDetector.RoboCutoutFeature3D))
        Dim wynik = New KonturProcessor(part, _app, True).PrzetworzKontury()
        drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject, _app.FileOptions.TemplatesPath & symbols.Szablon, True), DrawingDocument)
        drawing.Activate()
        Dim sheet = drawing.Sheets(1), tg = _app.TransientGeometry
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
        widoki.AktualizujWymiaryLiniiPrzekrojowAB(0.9)
        widoki.AktualizujWymiaryLiniiPolprzekrojuC(0.9)
        WymiarowanieWidokow.Inicjalizuj(_app)
        widoki.SynchronizujEtykietyPrzekrojow(1.7)
        WymiarowanieWidokow.WymiarujZwyklaCzesc(sheet, drawing, menadzer, widoki, tg, True, analiza)
        widoki.PrzesunWidokiNaPozycje("4x4", menadzer.SrodkiKomorek, menadzer.WidokiIstnieniaPubliczne, sheet, widoki.ListaWidokow)
        drawing.Update2(True)
        Dim tabele As New TworzenieTabel(_app, analiza)
        If analiza.TabelaPotrzebna Then tabele.UtworzTabeleOtworow(sheet, widoki.WidokGlowny, False, Nothing, Nothing, symbols.SymbolInfoLG.Wysokosc, widoki)
        symbols.WstawSymbole(drawing, tg, TypSymbolu.part)
        Dim zapis = RoboSaveProxy.ExecuteSave(_app, _ws, RoboFolders.DrawingsName, "", "")

        Assert.False(zapis.BladZapisu)
        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P1.idw")), DrawingDocument)
        Assert.Equal(DrawingSheetSizeEnum.kA3DrawingSheetSize, saved.Sheets(1).Size)
        Dim main = saved.Sheets(1).DrawingViews("WIDOK1"), side = saved.Sheets(1).DrawingViews("WIDOK PRAWY")
        Assert.Equal("2:1", main.ScaleString)
        Assert.Equal({20.0, 12.0, 2.0}, {main.Width, main.Height, side.Width})
        Dim measured = CType(sheet.DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().Select(Function(d) CDbl(d.GetValue("ModelValue")))
        Assert.Equal({10.0, 6.0, 1.0}, measured)
    End Sub

    ' COPY IDW, ThisRule_ROBOCOPYIDW.Start's steps for a part drawing without tables (Start itself passes
    ' WPF colours to its spinner): the views of an A2 drawing on an old title block are copied onto a
    ' new drawing from the current template (title block TB1), on a sheet of the same size, and saved
    ' over Drawings\P2.idw.
    <Fact>
    Public Sub CopyIdwRebuildsTheDrawingOnTheCurrentTemplate()
        Dim part = Plate("P2", 10, 6, 1, 0.34, 2, 3)
        Dim source = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim oSheet = source.ActiveSheet
        oSheet.Size = DrawingSheetSizeEnum.kA2DrawingSheetSize
        oSheet.AddTitleBlock((New TitleBlockDefinition With {.Name = "STARA"}).CopyTo(source))
        Dim main = oSheet.DrawingViews.AddBaseView(part, New Point2d(20, 25), 2.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
        main.Name = "WIDOK1"
        oSheet.DrawingViews.AddProjectedView(main, New Point2d(35, 25)).Name = "WIDOK PRAWY"
        Directory.CreateDirectory(Path.Combine(_ws, RoboFolders.DrawingsName))
        source.SaveAs(Path.Combine(_ws, RoboFolders.DrawingsName, "P2.idw"), False)
        source.Activate()
        Dim rule As New ThisRule_ROBOCOPYIDW(_app, True), tg = _app.TransientGeometry

        Dim symbols = SymbolSettings.PobierzUstawieniaSymboli(_app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name)
        Run(rule, "ZnajdzTabeleOtworowIKonturu", oSheet)
        Dim target = CType(Run(rule, "OtworzNowySzablonZeSciezkiZUstawien", symbols), DrawingDocument)
        Dim sheet = target.Sheets(1), size = oSheet.Size, orientation = oSheet.Orientation
        Dim turn = CBool(Run(rule, "KorektaOrientacji", size, orientation))
        Run(rule, "UstawArkusz", sheet, size, orientation)
        source.Activate()
        Dim names = Run(rule, "ZaznaczWszystkieWidoki", source)
        _app.CommandManager.ControlDefinitions("AppCopyCmd").Execute()
        source.SelectSet.Clear()
        target.Activate()
        Run(rule, "NazwijArkuszPoRozmiarze", sheet)
        _app.CommandManager.ControlDefinitions("AppPasteCmd").Execute()
        Run(rule, "OdczytIZapisUwag", source, target)
        source.Close(True)
        Dim typ = CType(Run(rule, "OkreslTypModelu", target), TypSymbolu)
        Dim widoki As New UtworzWidoki(_app, sheet, rule.PobierzModelZArkusza(sheet))
        Dim analiza As New AnalizaTabeliIRzutow(_app, widoki, Nothing)
        analiza.WykonajAnalize(sheet, symbols.SymbolInfoLG_ASSY.Wysokosc, Run(rule, "ZnajdzWidokBazowy", sheet), names, Nothing, False)
        Dim parametry As New ParametryArkusza(sheet, tg, symbols, typ, analiza.SzerokoscTabeli, analiza.SzerokoscTabeliKonturu, analiza.SzerokoscTabeliKonturu, 0, 0)
        Run(rule, "AktualizujOriginIndicatorNaWidokach", sheet, analiza)
        symbols.WstawSymbole(target, tg, typ)
        Run(rule, "AktualizujDaneModelu")
        UaktualnijStyleRysunkow.Wykonaj(_app, target)
        RoboSaveProxy.ExecuteSave(_app, _ws, RoboFolders.DrawingsName, "", "")

        Assert.False(turn)
        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P2.idw")), DrawingDocument)
        Assert.Equal("A2 POZIOMO", saved.Sheets(1).Name)
        Assert.Equal("TB1", saved.Sheets(1).TitleBlock.Name)
        Assert.Equal({"WIDOK1", "WIDOK PRAWY"}, saved.Sheets(1).DrawingViews.Cast(Of DrawingView)().Select(Function(v) v.Name))
        Assert.Equal({20.0, 2.0}, saved.Sheets(1).DrawingViews.Cast(Of DrawingView)().Select(Function(v) v.Width))
    End Sub
End Class
