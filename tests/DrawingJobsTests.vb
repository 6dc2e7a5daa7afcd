Imports System.IO
Imports EVTAVO
Imports EVTAVO.My
Imports Inventor

' ROBO drawing jobs of part "drawing-b": each job's work beneath its spinner and windows, on stand-in documents.
Public Class DrawingJobsTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-drawb-")
    End Sub

    ' An assembly saved as <ws>\<partNumber>.iam and a new, unsaved drawing with one view of it.
    Private Function AssemblyDrawing(partNumber As String) As DrawingDocument
        Dim asm = _app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        asm.PropertySets("Design Tracking Properties")("Part Number").Value = partNumber
        asm.SaveAs(Path.Combine(_ws, partNumber & ".iam"), False)
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        drawing.ActiveSheet.DrawingViews.AddBaseView(asm, New Point2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                     DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        Return drawing
    End Function

    ' PDF/DXF: ThisRule_PDF_DXF.Start's steps as Start calls them (Start needs WPF): ROBO SAVE moves the drawing
    ' Szkic.idw of A-400 to Drawings\A-400.idw and leaves that open; EksportujPliki names the PDF, DXF and STEP
    ' after it and copies them into MODYFIKACJA_<date>.
    <Fact>
    Public Sub PdfDxfExportsTheDrawingRoboSaveLeftOpen()
        Dim drawing = AssemblyDrawing("A-400")
        drawing.SaveAs(Path.Combine(_ws, "Szkic.idw"), False)
        _app.ActiveDocument = drawing
        Dim o = RoboSaveProxy.ExecuteSave(_app, _ws, RoboFolders.DrawingsName,
                                          Text.RegularExpressions.Regex.Replace(MySettings.Default.MaterialPropertiesList, "[;,]", ";"),
                                          Text.RegularExpressions.Regex.Replace(MySettings.Default.AdditionalDrawingSuffixes, "[;,]", ";"))
        Assert.True(o.IsValid AndAlso Not (o.BrakBom OrElse o.BrakWBom))
        Dim modyfikacja = CStr(Krok(New ThisRule_PDF_DXF(_app), "EksportujPliki", CType(_app.ActiveDocument, DrawingDocument), _ws))
        Assert.Equal({"A-400.dxf", "A-400.pdf", "A-400.stp"}, Directory.GetFiles(modyfikacja).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f).ToArray())
        Assert.Contains("PRODUCT('A-400'", System.IO.File.ReadAllText(Path.Combine(modyfikacja, "A-400.stp")))
    End Sub

    ' LASER DXF: without the ROBOEXTRAS_DRAW licence the laser export is refused before anything is written.
    ' Behind that check, the DXF of a part drawing (a block, its front view dimensioned, an ISO view) keeps
    ' only the template binding's laser layers: the front view's 8 edges (those not seen end-on) stay, its dimension, the ISO view and
    ' the other layers go; the ISO view is shown again afterwards.
    <Fact>
    Public Sub LaserDxfIsRefusedWithoutItsLicenceAndKeepsOnlyTheLaserLayers()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "_;;Standard.idw;;;;;LIB;;;;;;;Krawędzie widoczne (ISO)"
            Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
            Dim box = _app.TransientGeometry.CreateBox()
            box.Extend(New Point(0, 0, 0))
            box.Extend(New Point(4, 2, 1))
            Import(part, _app.TransientBRep.CreateSolidBlock(box))
            part.SaveAs(Path.Combine(_ws, "P200.ipt"), False)
            Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
            Dim sheet = drawing.ActiveSheet
            Dim front = sheet.DrawingViews.AddBaseView(part, New Point2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
            sheet.DrawingViews.AddBaseView(part, New Point2d(30, 15), 1.0, ViewOrientationTypeEnum.kIsoTopRightViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle).Name = "WIDOK ISO"
            Dim edge = front.DrawingCurves().Cast(Of DrawingCurve)().First()
            sheet.DrawingDimensions.GeneralDimensions.AddLinear(New Point2d(15, 20), sheet.CreateGeometryIntent(edge, PointIntentEnum.kStartPointIntent), sheet.CreateGeometryIntent(edge, PointIntentEnum.kEndPointIntent))
            Dim helper As New ExportHelper(_app)
            Dim folder = Path.Combine(_ws, RoboFolders.DxfName, "LASER")
            Directory.CreateDirectory(folder)
            Assert.Contains("ROBO EXTRAS DRAW", Assert.Throws(Of InvalidOperationException)(Sub() helper.ExportDXF_Laser(drawing, folder, "P200_L")).Message)
            Assert.Empty(Directory.GetFiles(folder))

            Krok(helper, "EksportujLaser", drawing, folder, "P200_L")

            Dim lines = System.IO.File.ReadAllLines(Path.Combine(folder, "P200_L.dxf"), System.Text.Encoding.Default)
            Dim entities = Enumerable.Range(0, lines.Length \ 2).Where(Function(i) lines(2 * i) = "0").Select(Function(i) lines(2 * i + 1)).ToList()
            Assert.Equal(8, entities.Where(Function(e) e = "LINE").Count())
            Assert.DoesNotContain("TEXT", entities)
            Assert.Equal(2, entities.Where(Function(e) e = "LAYER").Count())
            Assert.Contains(front.Name, lines)
            Assert.DoesNotContain("WIDOK ISO", lines)
            Assert.DoesNotContain(lines, Function(l) l.Contains("Wymiary") OrElse l.Contains("Osie"))
            Assert.False(sheet.DrawingViews("WIDOK ISO").Suppressed)
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try
    End Sub

    ' CENTERLINE: every view on every sheet gets the fixed rule set (holes, cylinders, revolutions, circular
    ' patterns, both axis projections; no fillets, bends, sketches), and the drawing is saved with them.
    <Fact>
    Public Sub CenterlineAppliesTheFixedRulesToEveryViewAndSavesThem()
        Dim drawing = PartWithDrawing("P300", "WIDOK1", "WIDOK LEWY")
        Dim file = drawing.FullFileName

        Call New ThisRule_ROBOCENTERLINE(_app).Start()

        Assert.False(_app.SilentOperation)
        drawing.Close(True)
        Dim views = CType(_app.Documents.Open(file, False), DrawingDocument).Sheets(1).DrawingViews.Cast(Of DrawingView)().ToList()
        Assert.Equal(2, views.Count)
        For Each v In views
            Dim s = v.GetAutomatedCenterlineSettings()
            Assert.Equal({True, True, True, True, False, False, False, True, True},
                         {s.ApplyToHoles, s.ApplyToCylinders, s.ApplyToRevolutions, s.ApplyToCircularPatterns, s.ApplyToFillets, s.ApplyToBends, s.ApplyToSketches,
                          s.ProjectionNormalAxis, s.ProjectionParallelAxis}.Select(Function(x) CBool(x)).ToArray())
        Next
    End Sub

    ' A private step of a job, called as its entry calls it.
    Private Shared Function Krok(rule As Object, name As String, ParamArray args As Object()) As Object
        Return rule.GetType().GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(rule, args)
    End Function

    ' PLANE ON/OFF: Start's step for the active assembly and the part it holds shows the part's work planes
    ' but only ever hides its axes; hiding turns the planes off again.
    <Fact>
    Public Sub PlaneOnOffShowsPlanesButOnlyHidesAxes()
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        part.SaveAs(Path.Combine(_ws, "P800.ipt"), False)
        Dim def = part.ComponentDefinition
        def.WorkAxes(1).Visible = True
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        asm.ComponentDefinition.Occurrences.Add(part.FullFileName, New Matrix())

        Krok(New ThisRule_PLANE_ON_OFF(_app, True), "ToggleActiveAndReferences", _app.ActiveEditDocument)

        Assert.All(def.WorkPlanes.Cast(Of WorkPlane)(), Sub(p) Assert.True(p.Visible))
        Assert.False(CBool(def.WorkAxes(1).Visible))

        Krok(New ThisRule_PLANE_ON_OFF(_app, False), "ToggleActiveAndReferences", _app.ActiveEditDocument)

        Assert.All(def.WorkPlanes.Cast(Of WorkPlane)(), Sub(p) Assert.False(p.Visible))
    End Sub

    ' OPEN / CLOSE / NEUTRAL: constraints named OTW or ZAM are switched by the mode (Start itself passes
    ' WPF colours to the spinner, so the constraint step beneath it is called directly).
    <Theory>
    <InlineData(ThisRule_OPEN_CLOSE.StateMode.Open, False, True, True)>
    <InlineData(ThisRule_OPEN_CLOSE.StateMode.Close, True, False, True)>
    <InlineData(ThisRule_OPEN_CLOSE.StateMode.Neutral, True, True, True)>
    Public Sub OpenCloseSwitchesTheOtwAndZamConstraints(mode As ThisRule_OPEN_CLOSE.StateMode, otwSuppressed As Boolean, zamSuppressed As Boolean, bothSuppressed As Boolean)
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        Dim otw As New AssemblyConstraint With {.Name = "Wstawienie_otw:1"}
        Dim zam As New AssemblyConstraint With {.Name = "ZAM_Kat"}
        Dim both As New AssemblyConstraint With {.Name = "OTW_ZAM"}
        Dim other As New AssemblyConstraint With {.Name = "Mate:1", .Suppressed = False}
        For Each c In {otw, zam, both, other}
            asm.ComponentDefinition.Constraints.AddItem(c)
        Next
        Dim rule As New ThisRule_OPEN_CLOSE(_app, mode, False)

        GetType(ThisRule_OPEN_CLOSE).GetMethod("UpdateConstraints", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(rule, {asm})

        Assert.Equal(otwSuppressed, otw.Suppressed)
        Assert.Equal(zamSuppressed, zam.Suppressed)
        Assert.Equal(bothSuppressed, both.Suppressed)
        Assert.False(other.Suppressed)
    End Sub

    ' SAVE COPY WITH DRAWING: the component is copied as <name>_Kopia1 (renumbered), swapped into its
    ' assembly, and its drawing is copied into the drawings folder, repointed at the copy and named after it.
    <Fact>
    Public Sub SaveCopyWithDrawingCopiesTheComponentAndRetargetsItsDrawing()
        Dim drawing = PartWithDrawing("P400")
        drawing.Close(True)
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        Dim occ = asm.ComponentDefinition.Occurrences.Add(Path.Combine(_ws, "P400.ipt"), New Matrix())
        asm.SaveAs(Path.Combine(_ws, "ZESPOL.iam"), False)

        Dim copyPath = New ThisRule_SaveCopyWithDrawing(_app).Start_Automatic(occ)

        Assert.Equal(Path.Combine(_ws, "P400_Kopia1.ipt"), copyPath)
        Assert.Equal(copyPath, occ.ReferencedDocumentDescriptor.FullDocumentName)
        Dim copy = _app.Documents.Open(copyPath, False)
        Assert.Equal("P400_Kopia1", copy.PropertySets("Design Tracking Properties")("Part Number").Value)
        Dim copyDrawing = CType(_app.Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P400_Kopia1.idw"), False), DrawingDocument)
        Assert.Equal(copyPath, copyDrawing.Sheets(1).DrawingViews(1).ReferencedDocumentDescriptor.FullDocumentName)
        Assert.Equal("P400_Kopia1", copyDrawing.PropertySets("Inventor User Defined Properties")("NAZWA").Value)
        Assert.True(System.IO.File.Exists(Path.Combine(_ws, RoboFolders.DrawingsName, "P400.idw")))
        Assert.Null(_app.TransactionManager.CurrentTransaction)
    End Sub

    ' IMAGE: Start's steps save the active view as <workspace>\JPG\<name>_VIEW.png, a 1300 x 800 PNG pictured in
    ' the "Prezentacja" scheme without the 3D indicator; the user's scheme and indicator come back afterwards.
    <Fact>
    Public Sub ImageSavesTheViewAsNameViewPngInTheJpgFolder()
        _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject).SaveAs(Path.Combine(_ws, "P500.ipt"), False)
        Dim own = _app.ActiveColorScheme
        Dim rule As New ThisRule_IMAGE(_app)

        Krok(rule, "SaveImageInternal", Krok(rule, "SciezkaObrazu", _app.ActiveEditDocument))

        Dim png = System.IO.File.ReadAllBytes(Path.Combine(_ws, "JPG", "P500_VIEW.png"))
        Dim at = Function(i As Integer) (CInt(png(i)) << 24) Or (CInt(png(i + 1)) << 16) Or (CInt(png(i + 2)) << 8) Or png(i + 3)
        Assert.Equal({"PNG", "IHDR"}, {Text.Encoding.ASCII.GetString(png, 1, 3), Text.Encoding.ASCII.GetString(png, 12, 4)})
        Assert.Equal({1300, 800}, {at(16), at(20)})
        Assert.Same(own, _app.ActiveColorScheme)
        Assert.True(_app.DisplayOptions.Show3DIndicator)
    End Sub

    ' CLOSE MODEL: the drawing goes through ROBO SAVE (saved as <DrawingsName>\<Part Number>.idw), then the
    ' model it shows is closed and the drawing itself is closed.
    <Fact>
    Public Sub CloseModelSavesTheDrawingThenClosesItsModelAndItself()
        Dim drawing = AssemblyDrawing("Z100")

        Call New ThisRule_ROBOCLOSEMODEL(_app).Start()

        Dim saved = Path.Combine(_ws, RoboFolders.DrawingsName, "Z100.idw")
        Assert.True(System.IO.File.Exists(saved))
        Assert.Equal(0, _app.Documents.Count)
        Dim reopened = CType(_app.Documents.Open(saved, False), DrawingDocument)
        Assert.Equal("Z100", reopened.PropertySets("Inventor User Defined Properties")("NAZWA").Value)
    End Sub

    ' TITLE BLOCK FIX: a drawing with the expected title block but no PD symbol gets the assembly's PD symbol
    ' from the symbol library the settings name, with its sketch, at the border's PD corner; unused title
    ' blocks and symbols are purged and the drawing is saved through ROBO SAVE.
    <Fact>
    Public Sub TitleBlockFixTakesThePdSymbolFromTheLibraryAndPurgesUnusedDefinitions()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;TB1;Szablon.idw;PD_P|PD_A|PD_S;;;;LIB"
            SymbolLibrary(_app, _ws, "LIB", "PD_P", "PD_A", "NIEUZYWANY")
            Dim drawing = AssemblyDrawing("Z200")
            Dim tb = (New TitleBlockDefinition With {.Name = "TB1"}).CopyTo(drawing)
            Call (New TitleBlockDefinition With {.Name = "STARA"}).CopyTo(drawing)
            drawing.ActiveSheet.AddTitleBlock(tb)
            drawing.SketchedSymbolDefinitions.AddFromLibrary("LIB", "NIEUZYWANY")

            Call New ThisRule_ROBOTITLEBLOCK(_app).Start()

            Assert.Equal({"TB1"}, drawing.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().Select(Function(d) d.Name))
            Assert.Equal({"PD_A"}, drawing.SketchedSymbolDefinitions.Cast(Of SketchedSymbolDefinition)().Select(Function(d) d.Name))
            Dim reopened = New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "Z200.idw"), False)
            Dim pd = CType(reopened, DrawingDocument).Sheets(1).SketchedSymbols(1)
            Assert.Equal("PD_A", pd.Definition.Name)
            Assert.Equal(4, CType(pd.Definition.Sketch, DrawingSketch).SketchLines.Count)
            Assert.Equal({drawing.ActiveSheet.Width - 1, 1.0}, {pd.Position.X, pd.Position.Y})
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try
    End Sub

    ' A library without the expected PD symbol: the import fails with a warning box, no symbol is placed, and
    ' the drawing is still saved.
    <Fact>
    Public Sub TitleBlockFixWarnsWhenTheLibraryLacksThePdSymbol()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;TB1;Szablon.idw;PD_P|PD_A|PD_S;;;;LIB"
            SymbolLibrary(_app, _ws, "LIB", "PD_P")
            Dim drawing = AssemblyDrawing("Z220")
            drawing.ActiveSheet.AddTitleBlock((New TitleBlockDefinition With {.Name = "TB1"}).CopyTo(drawing))

            JobTests.ClosingMessageBoxes(Sub() Call New ThisRule_ROBOTITLEBLOCK(_app).Start())

            Assert.Equal(0, drawing.ActiveSheet.SketchedSymbols.Count)
            Assert.True(System.IO.File.Exists(Path.Combine(_ws, RoboFolders.DrawingsName, "Z220.idw")))
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try
    End Sub

    ' TITLE BLOCK FIX's repair branch: the template's default title block TABELKA is swapped in place for the
    ' expected one (whose definition the drawing holds) instead of sending the drawing to COPY IDW.
    <Fact>
    Public Sub TitleBlockFixSwapsTheDefaultTabelkaForTheExpectedTitleBlock()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;TB1;Szablon.idw;PD_P|PD_A|PD_S;;;;LIB"
            SymbolLibrary(_app, _ws, "LIB", "PD_A")
            Dim drawing = AssemblyDrawing("Z210")
            Call (New TitleBlockDefinition With {.Name = "TB1"}).CopyTo(drawing)
            drawing.ActiveSheet.AddTitleBlock((New TitleBlockDefinition With {.Name = "TABELKA"}).CopyTo(drawing))
            drawing.ActiveSheet.SketchedSymbols.Add(drawing.SketchedSymbolDefinitions.AddFromLibrary("LIB", "PD_A"), New Point2d(40, 1))

            Call New ThisRule_ROBOTITLEBLOCK(_app).Start()

            Assert.Equal("TB1", drawing.ActiveSheet.TitleBlock.Name)
            Assert.Equal({"TB1"}, drawing.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().Select(Function(d) d.Name))
            Assert.True(System.IO.File.Exists(Path.Combine(_ws, RoboFolders.DrawingsName, "Z210.idw")))
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try
    End Sub

    ' COPY IDW: the source hole table is read through its CSV export (columns put in Tag, X, Y, Description
    ' order first): Polish decimals in mm become sheet cm, "\A<n>;" is dropped from the description, rows
    ' that do not parse are skipped, and the table's own column order comes back afterwards.
    <Fact>
    Public Sub CopyIdwReadsTheHoleTablePointsFromItsCsvExport()
        Dim titles As New Dictionary(Of HolePropertyEnum, String) From {
            {HolePropertyEnum.kDescriptionHoleProperty, "OPIS"}, {HolePropertyEnum.kHoleTagHoleProperty, "OTWÓR"},
            {HolePropertyEnum.kXDimHoleProperty, "X"}, {HolePropertyEnum.kYDimHoleProperty, "Y"}}
        Dim rows = {
            New Dictionary(Of String, String) From {{"OTWÓR", "A1"}, {"X", "25,5"}, {"Y", "10"}, {"OPIS", "\A2;Ø6,6 WSKROŚ"}},
            New Dictionary(Of String, String) From {{"OTWÓR", "A2"}, {"X", "40"}, {"Y", "-12,25"}, {"OPIS", "M8 - 6H"}},
            New Dictionary(Of String, String) From {{"OTWÓR", "A3"}, {"X", "?"}, {"Y", "5"}, {"OPIS", "Ø5"}}}
        Dim order As New List(Of HoleTableColumn)
        For Each kv In titles
            Dim col As New HoleTableColumn()
            col.SetValue("PropertyType", kv.Key)
            col.SetValue("Title", kv.Value)
            col.SetValue("Reposition", New Func(Of Object(), Object)(Function(a)
                                                                         order.Remove(col)
                                                                         order.Insert(CInt(a(0)) - 1, col)
                                                                         Return Nothing
                                                                     End Function))
            order.Add(col)
        Next
        Dim original = order.ToList()
        Dim table As New HoleTable With {.Application = _app}
        table.SetValue("HoleTableColumns", New Func(Of Object(), Object)(Function(a) If(a.Length = 0, New StubCollection(order.ToList()), order(CInt(a(0)) - 1))))
        table.SetValue("Export", New Func(Of Object(), Object)(
            Function(a)
                Dim heads = order.Select(Function(c) CStr(c.GetValue("Title"))).ToList()
                Dim lines As New List(Of String) From {"TABELA OTWORÓW", String.Join(",", heads)}
                lines.AddRange(rows.Select(Function(r) String.Join(",", heads.Select(Function(h) """" & r(h) & """"))))
                System.IO.File.WriteAllLines(CStr(a(0)), lines, System.Text.Encoding.Default)
                Return Nothing
            End Function))

        Dim points = New ThisRule_ROBOCOPYIDW(_app, True).PobierzPunktyZTabeli(table, _app.TransientGeometry)

        Assert.Equal(2, points.Count)
        Assert.Contains(points, Function(p) Math.Abs(p.Key.X - 2.55) < 0.000001 AndAlso Math.Abs(p.Key.Y - 1.0) < 0.000001 AndAlso p.Value = "Ø6,6 WSKROŚ")
        Assert.Contains(points, Function(p) Math.Abs(p.Key.X - 4.0) < 0.000001 AndAlso Math.Abs(p.Key.Y + 1.225) < 0.000001 AndAlso p.Value = "M8 - 6H")
        Assert.Equal(original, order)
    End Sub

    ' A drawing of a part on a sheet of the given size, its view WIDOK1 at (25, 20).
    Private Function PartDrawingOnSheet(size As DrawingSheetSizeEnum) As DrawingDocument
        MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;;Standard.idw;;;;;LIB"
        Dim part = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        drawing.ActiveSheet.Size = size
        drawing.ActiveSheet.DrawingViews.AddBaseView(part, New Point2d(25, 20), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                     DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle).Name = "WIDOK1"
        Return drawing
    End Function

    ' SHEET UP: A3 becomes A2 (name and FORMAT property follow); views keep their place against the frame
    ' centre and hole tables against the frame's top-left corner; at A0 nothing changes.
    <Fact>
    Public Sub SheetUpEnlargesTheSheetAndKeepsTheContentInPlace()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            Dim drawing = PartDrawingOnSheet(DrawingSheetSizeEnum.kA3DrawingSheetSize)
            Dim table As New HoleTable With {.Position = New Point2d(5, 25)}
            drawing.ActiveSheet.HoleTables.AddItem(table)
            Dim rule As New ThisRule_SheetUp(_app, Nothing)

            Assert.True(rule.ZwiekszArkuszAutomatycznie(drawing))

            Dim sheet = drawing.ActiveSheet
            Assert.Equal(DrawingSheetSizeEnum.kA2DrawingSheetSize, sheet.Size)
            Assert.Equal("A2 POZIOMO", sheet.Name)
            Assert.Equal("A2 POZIOMO", drawing.PropertySets("Inventor User Defined Properties")("FORMAT").Value)
            Dim view = sheet.DrawingViews("WIDOK1")
            Assert.Equal(29.7 + 4, view.Position.X, 6)
            Assert.Equal(21 + 5.15, view.Position.Y, 6)
            Assert.Equal(5, CDbl(table.Position.X), 6)
            Assert.Equal(41 - 3.7, CDbl(table.Position.Y), 6)

            sheet.Size = DrawingSheetSizeEnum.kA0DrawingSheetSize
            Assert.False(rule.ZwiekszArkuszAutomatycznie(drawing))
            Assert.Equal(DrawingSheetSizeEnum.kA0DrawingSheetSize, sheet.Size)
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try
    End Sub

    ' SHEET DOWN: A2 becomes A3 and the view keeps its offset from the frame centre.
    <Fact>
    Public Sub SheetDownShrinksTheSheetAndKeepsTheViewsAroundTheCentre()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            Dim drawing = PartDrawingOnSheet(DrawingSheetSizeEnum.kA2DrawingSheetSize)

            Call New ThisRule_SheetDown(_app, Nothing).Main()

            Dim sheet = drawing.ActiveSheet
            Assert.Equal(DrawingSheetSizeEnum.kA3DrawingSheetSize, sheet.Size)
            Assert.Equal("A3 POZIOMO", sheet.Name)
            Dim view = sheet.DrawingViews("WIDOK1")
            Assert.Equal(21 - 4.7, view.Position.X, 6)
            Assert.Equal(14.85 - 1, view.Position.Y, 6)
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try
    End Sub

    ' DIM EDIT: the dimensions picked until ESC get the template chosen from DimFullTextList: its text, and
    ' its deviations turned from mm into cm (read with the users' Polish decimal comma), or a fit's upper value.
    <Fact>
    Public Sub DimEditGivesThePickedDimensionsTheTemplatesTextAndTolerance()
        Dim saved = MySettings.Default.DimFullTextList, culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pl-PL")
            PartWithDrawing("P600")
            Dim dims = {New DrawingDimension(), New DrawingDimension()}
            For Each d In dims
                _app.CommandManager.PickAnswers.Enqueue(d)
            Next
            DimTemplate.ZapiszDoUstawien(New List(Of DimTemplate) From {
                New DimTemplate With {.Formatted = "2x <DimensionValue/>", .ToleranceType = "Odchyłki", .TolUpper = "0.1", .TolLower = "-0.05"},
                New DimTemplate With {.Formatted = "A;B <DimensionValue/>", .ToleranceType = "Pasowanie", .TolUpper = "H7", .TolLower = ""}})
            Dim rule As New ThisRule_ROBODIMEDIT(_app)
            Dim picked = Krok(rule, "SelectDrawingDimensions")

            Krok(rule, "ZastosujSzablon", picked, DimTemplate.WczytajZUstawien()(0))
            Assert.All(dims, Sub(d) Assert.Equal({"2x <DimensionValue/>", "0,01", "-0,005"},
                                                 {CType(d.Text, TextBox).FormattedText, CStr(d.Tolerance.Upper), CStr(d.Tolerance.Lower)}))
            Krok(rule, "ZastosujSzablon", picked, DimTemplate.WczytajZUstawien()(1))

            Assert.All(dims, Sub(d) Assert.Equal({"A;B <DimensionValue/>", "H7"}, {CType(d.Text, TextBox).FormattedText, CStr(d.Tolerance.HoleTolerance)}))
            Assert.All(dims, Sub(d) Assert.Equal(ToleranceTypeEnum.kLimitsFitsStackedTolerance, d.Tolerance.ToleranceType))
        Finally
            MySettings.Default.DimFullTextList = saved
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class

' A symbol library as a user makes one: a drawing holding the symbols (each a 4 x 2 cm frame), saved as
' <folder>\<name>.idw, the folder set as the application's symbol library folder.
Friend Module StandInSymbols
    Friend Sub SymbolLibrary(app As Inventor.Application, folder As String, name As String, ParamArray symbols As String())
        app.FileOptions.SymbolLibraryPath = folder
        Dim library = CType(app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        For Each symbol In symbols
            CType(library.SketchedSymbolDefinitions.Add(symbol).Sketch, DrawingSketch).SketchLines.AddAsTwoPointRectangle(New Point2d(0, 0), New Point2d(4, 2))
        Next
        library.SaveAs(Path.Combine(folder, name & ".idw"), False)
        library.Close(True)
    End Sub
End Module
