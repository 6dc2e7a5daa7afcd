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
        drawing.ActiveSheet.DrawingViews.AddBaseView(asm, _app.TransientGeometry.CreatePoint2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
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
        drawing.Activate()
        Dim o = CommonTests.RoboSave(_app)
        Assert.True(o.IsValid AndAlso Not (o.BrakBom OrElse o.BrakWBom))
        Dim modyfikacja = CStr(Krok(New ThisRule_PDF_DXF(_app), "EksportujPliki", CType(_app.ActiveDocument, DrawingDocument), _ws))
        Assert.Equal({"A-400.dxf", "A-400.pdf", "A-400.stp"}, Directory.GetFiles(modyfikacja).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f).ToArray())
        Assert.Contains("PRODUCT('A-400'", System.IO.File.ReadAllText(Path.Combine(modyfikacja, "A-400.stp")))
    End Sub

    ' LASER DXF: without the ROBOEXTRAS_DRAW licence the laser export is refused before anything is written.
    ' Behind that check, the DXF of a part drawing (a 100 x 60 x 10 mm plate with its right end rounded, R30 about
    ' (100, 30); an ISO view at 1:10 placed first, then its front view at 1:2, dimensioned) keeps only the template binding's laser
    ' layers: the front view's edges stay, on the laser layer only, its outline 130 x 60 mm (model size, as TELDENEX_L.ini's
    ' SCALING=1:1 asks, at the front view's scale, the hidden ISO view's not counted) with the round's arc; its dimension, the
    ' ISO view and the other layers go; the ISO view is shown again afterwards.
    <Fact>
    Public Sub LaserDxfIsRefusedWithoutItsLicenceAndKeepsOnlyTheLaserLayers()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "_;;Standard.idw;;;;;LIB;;;;;;;Krawędzie widoczne (ISO)"
            Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
            Dim tg = _app.TransientGeometry
            Dim box = tg.CreateBox()
            box.Extend(tg.CreatePoint(0, 0, 0))
            box.Extend(tg.CreatePoint(10, 6, 1))
            Dim plate = _app.TransientBRep.CreateSolidBlock(box)
            _app.TransientBRep.DoBoolean(plate, _app.TransientBRep.CreateSolidCylinderCone(tg.CreatePoint(10, 3, 0), tg.CreatePoint(10, 3, 1), 3, 3, 3), BooleanTypeEnum.kBooleanTypeUnion)
            Import(part, plate)
            part.SaveAs(Path.Combine(_ws, "P200.ipt"), False)
            Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
            Dim sheet = drawing.ActiveSheet
            sheet.DrawingViews.AddBaseView(part, tg.CreatePoint2d(30, 15), 0.1, ViewOrientationTypeEnum.kIsoTopRightViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle).Name = "WIDOK ISO"
            Dim front = sheet.DrawingViews.AddBaseView(part, tg.CreatePoint2d(15, 15), 0.5, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
            Dim edge = front.DrawingCurves().Cast(Of DrawingCurve)().First()
            sheet.DrawingDimensions.GeneralDimensions.AddLinear(tg.CreatePoint2d(15, 20), sheet.CreateGeometryIntent(edge, PointIntentEnum.kStartPointIntent), sheet.CreateGeometryIntent(edge, PointIntentEnum.kEndPointIntent))
            Dim helper As New ExportHelper(_app)
            Dim folder = Path.Combine(_ws, RoboFolders.DxfName, "LASER")
            Directory.CreateDirectory(folder)
            Assert.Contains("ROBO EXTRAS DRAW", Assert.Throws(Of InvalidOperationException)(Sub() helper.ExportDXF_Laser(drawing, folder, "P200_L")).Message)
            Assert.Empty(Directory.GetFiles(folder))

            Krok(helper, "EksportujLaser", drawing, folder, "P200_L")

            Dim lines = System.IO.File.ReadAllLines(Path.Combine(folder, "P200_L.dxf"), System.Text.Encoding.Default)
            Dim values = Function(code As String) Enumerable.Range(0, lines.Length \ 2).Where(Function(i) lines(2 * i) = code).Select(Function(i) lines(2 * i + 1)).ToList()
            Dim entities = values("0")
            Assert.Equal({"Krawędzie widoczne (ISO)"}, values("8").Distinct())
            Assert.DoesNotContain("TEXT", entities)
            Assert.Equal(2, entities.Where(Function(e) e = "LAYER").Count())
            Assert.Contains(front.Name, lines)
            ' The outline's extent (model mm): each line's ends, each arc's every half degree from its start angle to its end.
            Dim shapes As New List(Of Dictionary(Of String, Double))
            For i = 0 To lines.Length - 2 Step 2
                If lines(i) = "0" Then shapes.Add(New Dictionary(Of String, Double) From {{lines(i + 1), 0}}) Else If shapes.Count > 0 AndAlso Double.TryParse(lines(i + 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing) Then shapes.Last()(lines(i)) = Double.Parse(lines(i + 1), Globalization.CultureInfo.InvariantCulture)
            Next
            Dim ends = shapes.Where(Function(d) d.ContainsKey("LINE")).SelectMany(Function(d) {New Double() {d("10"), d("20")}, New Double() {d("11"), d("21")}})
            Dim arcs = shapes.Where(Function(d) d.ContainsKey("ARC")).SelectMany(Function(d) Enumerable.Range(0, 721).Select(
                Function(k) (d("50") + k * (((d("51") - d("50")) Mod 360 + 360) Mod 360) / 720) * Math.PI / 180).Select(Function(a) {d("10") + d("40") * Math.Cos(a), d("20") + d("40") * Math.Sin(a)}))
            Dim outline = ends.Concat(arcs).ToList()
            Assert.Equal({130.0, 60.0}, {0, 1}.Select(Function(k) Math.Round(outline.Max(Function(p) p(k)) - outline.Min(Function(p) p(k)), 3)))
            Assert.DoesNotContain("WIDOK ISO", lines)
            Assert.DoesNotContain(lines, Function(l) l.Contains("Wymiary") OrElse l.Contains("Osie"))
            Assert.False(sheet.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK ISO").Suppressed)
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
            Dim s As AutomatedCenterlineSettings = Nothing
            v.GetAutomatedCenterlineSettings(s)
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
        asm.ComponentDefinition.Occurrences.Add(part.FullFileName, _app.TransientGeometry.CreateMatrix())

        Krok(New ThisRule_PLANE_ON_OFF(_app, True), "ToggleActiveAndReferences", _app.ActiveEditDocument)

        Assert.All(def.WorkPlanes.Cast(Of WorkPlane)(), Sub(p) Assert.True(p.Visible))
        Assert.False(CBool(def.WorkAxes(1).Visible))

        Krok(New ThisRule_PLANE_ON_OFF(_app, False), "ToggleActiveAndReferences", _app.ActiveEditDocument)

        Assert.All(def.WorkPlanes.Cast(Of WorkPlane)(), Sub(p) Assert.False(p.Visible))
    End Sub

    ' A pin of 1 cm diameter saved as <ws>\<name>.ipt with the given BOM structure and text parameter OTWARCIE.
    Private Function SavedPin(name As String, bom As BOMStructureEnum) As PartDocument
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Import(part, _app.TransientBRep.CreateSolidCylinderCone(_app.TransientGeometry.CreatePoint(0, 0, 0), _app.TransientGeometry.CreatePoint(0, 0, 2), 0.5, 0.5, 0.5))
        part.ComponentDefinition.BOMStructure = bom
        part.ComponentDefinition.Parameters.UserParameters.AddByValue("OTWARCIE", "", "Text")
        part.SaveAs(Path.Combine(_ws, name & ".ipt"), False)
        Return part
    End Function

    ' An insert constraint between the first circular edges of two placed parts, named as the user renamed it.
    Private Function Insert(def As AssemblyComponentDefinition, one As ComponentOccurrence, two As ComponentOccurrence, name As String) As AssemblyConstraint
        Dim edges = {one, two}.Select(Function(o)
                                          Dim proxy As Object = Nothing
                                          o.CreateGeometryProxy(CType(o.Definition, PartComponentDefinition).SurfaceBodies(1).Edges(1), proxy)
                                          Return proxy
                                      End Function).ToArray()
        Dim c = def.Constraints.AddInsertConstraint(edges(0), edges(1), True, 0)
        c.Name = name
        Return c
    End Function

    ' OPEN / CLOSE / NEUTRAL pressed in turn on ZESPOL (Start's step beneath its spinner): constraints named
    ' OTW or ZAM, in the assembly and in its subassembly, are switched by the mode (both names: suppressed in
    ' each); the purchased hinge's OTWARCIE gets the mode's text and its TEST is turned off, while the made
    ' pin's OTWARCIE stays.
    <Fact>
    Public Sub OpenCloseSwitchesConstraintsAndThePurchasedPartsOpening()
        Dim hinge = SavedPin("ZAWIAS", BOMStructureEnum.kPurchasedBOMStructure), pin = SavedPin("SWORZEN", BOMStructureEnum.kNormalBOMStructure)
        hinge.ComponentDefinition.Parameters.UserParameters.AddByValue("TEST", True, "Boolean")
        hinge.Save()
        Dim place = Function(d As AssemblyComponentDefinition, doc As Document) d.Occurrences.Add(doc.FullFileName, _app.TransientGeometry.CreateMatrix())
        Dim subAsm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        Dim otw = Insert(subAsm.ComponentDefinition, place(subAsm.ComponentDefinition, hinge), place(subAsm.ComponentDefinition, pin), "Wstawienie_otw:1")
        subAsm.SaveAs(Path.Combine(_ws, "PODZESPOL.iam"), False)
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        Dim def = asm.ComponentDefinition
        place(def, subAsm)
        Dim h = place(def, hinge), p = place(def, pin)
        Dim zam = Insert(def, h, p, "ZAM_Kat"), both = Insert(def, h, p, "OTW_ZAM"), other = Insert(def, h, p, "Wstawienie:4")
        asm.SaveAs(Path.Combine(_ws, "ZESPOL.iam"), False)
        Dim opening = Function() {hinge, pin}.Select(Function(d) CStr(d.ComponentDefinition.Parameters.UserParameters("OTWARCIE").Value)).ToArray()

        For Each press In {(ThisRule_OPEN_CLOSE.StateMode.Open, "Otwarty", False, True),
                          (ThisRule_OPEN_CLOSE.StateMode.Close, "Zamknięty", True, False),
                          (ThisRule_OPEN_CLOSE.StateMode.Neutral, "", True, True)}
            Krok(New ThisRule_OPEN_CLOSE(_app, press.Item1, False), "UstawTryb", asm)

            Assert.Equal({press.Item2, ""}, opening())
            Assert.Equal({press.Item3, press.Item4, True, False}, {otw, zam, both, other}.Select(Function(c) c.Suppressed))
        Next
        Assert.False(CBool(hinge.ComponentDefinition.Parameters.UserParameters("TEST").Value))
        Assert.False(_app.SilentOperation)
    End Sub

    ' SAVE COPY WITH DRAWING: the component (an adaptive part) is copied as <name>_Kopia1 (renumbered), not adaptive,
    ' swapped into its assembly, and its drawing is copied into the drawings folder, repointed at the copy and named after it.
    ' The user's width on section A's cut beside the hole (45.5 mm) stands on the copy's cut, measured on it.
    <Fact>
    Public Sub SaveCopyWithDrawingCopiesTheComponentAndRetargetsItsDrawing()
        Dim part = DrilledPlates.Plate(_app, _ws, "P400", 10, 6, 0.45, 5, 3)
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim sheet = drawing.ActiveSheet, tg = _app.TransientGeometry
        Dim view = sheet.DrawingViews.AddBaseView(part, tg.CreatePoint2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
        Dim sketch As DrawingSketch = view.Sketches.Add()
        sketch.SketchLines.AddByTwoPoints(tg.CreatePoint2d(9, 15), tg.CreatePoint2d(21, 15))
        Dim section = sheet.DrawingViews.AddSectionView(view, sketch, tg.CreatePoint2d(15, 8), DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle, view.ScaleString)
        section.Name = "A"
        Dim cut = CType(section.DrawingCurves, IEnumerable).Cast(Of DrawingCurve)().First(Function(c) c.StartPoint.DistanceTo(c.EndPoint) > 4)
        sheet.DrawingDimensions.GeneralDimensions.AddLinear(tg.CreatePoint2d(cut.MidPoint.X, 10), sheet.CreateGeometryIntent(cut), , DimensionTypeEnum.kHorizontalDimensionType)
        Directory.CreateDirectory(Path.Combine(_ws, RoboFolders.DrawingsName))
        drawing.SaveAs(Path.Combine(_ws, RoboFolders.DrawingsName, "P400.idw"), False)
        drawing.Close(True)
        part.ModelingSettings.AdaptivelyUsedInAssembly = True
        part.Save()
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        Dim occ = asm.ComponentDefinition.Occurrences.Add(Path.Combine(_ws, "P400.ipt"), _app.TransientGeometry.CreateMatrix())
        asm.SaveAs(Path.Combine(_ws, "ZESPOL.iam"), False)

        Dim copyPath = New ThisRule_SaveCopyWithDrawing(_app).Start_Automatic(occ)

        Assert.Equal(Path.Combine(_ws, "P400_Kopia1.ipt"), copyPath)
        Assert.Equal(copyPath, occ.ReferencedDocumentDescriptor.FullDocumentName)
        Dim copy = _app.Documents.Open(copyPath, False)
        Assert.Equal("P400_Kopia1", copy.PropertySets("Design Tracking Properties")("Part Number").Value)
        Assert.False(CType(copy, PartDocument).ModelingSettings.AdaptivelyUsedInAssembly)
        Dim copyDrawing = CType(_app.Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P400_Kopia1.idw"), False), DrawingDocument)
        Assert.Equal(copyPath, copyDrawing.Sheets(1).DrawingViews(1).ReferencedDocumentDescriptor.FullDocumentName)
        Assert.Equal("P400_Kopia1", copyDrawing.PropertySets("Inventor User Defined Properties")("NAZWA").Value)
        Dim width = CType(copyDrawing.Sheets(1).DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().Single()
        Assert.Equal("A", CType(CType(width.IntentOne, GeometryIntent).Geometry, DrawingCurve).Parent.Name)
        Assert.Equal(4.55, width.ModelValue, 6)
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
    ' model it shows is closed and the drawing itself is closed; a drawing the save refuses stays open.
    <Fact>
    Public Sub CloseModelSavesTheDrawingThenClosesItsModelAndItself()
        Dim drawing = AssemblyDrawing("Z100")

        Call New ThisRule_ROBOCLOSEMODEL(_app).Start()

        Dim saved = Path.Combine(_ws, RoboFolders.DrawingsName, "Z100.idw")
        Assert.True(System.IO.File.Exists(saved))
        Assert.Equal(0, _app.Documents.Count)
        Dim reopened = CType(_app.Documents.Open(saved, False), DrawingDocument)
        Assert.Equal("Z100", reopened.PropertySets("Inventor User Defined Properties")("NAZWA").Value)
        Assert.Equal("Z100", reopened.PropertySets("Design Tracking Properties")("Part Number").Value)
        ' A part drawing ROBO SAVE does not save (no BOM.xls here) is not closed, nor is its model.
        Dim partDrawing = PartWithDrawing("P110")
        Call New ThisRule_ROBOCLOSEMODEL(_app).Start()
        Assert.True(partDrawing.Open AndAlso CType(partDrawing.ActiveSheet.DrawingViews(1).ReferencedDocumentDescriptor.ReferencedDocument, Document).Open)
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
            Dim tb = TitleBlock(drawing, "TB1")
            TitleBlock(drawing, "STARA")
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
            drawing.ActiveSheet.AddTitleBlock(TitleBlock(drawing, "TB1"))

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
            TitleBlock(drawing, "TB1")
            drawing.ActiveSheet.AddTitleBlock(TitleBlock(drawing, "TABELKA"))
            drawing.ActiveSheet.SketchedSymbols.Add(drawing.SketchedSymbolDefinitions.AddFromLibrary("LIB", "PD_A"), _app.TransientGeometry.CreatePoint2d(40, 1))

            Call New ThisRule_ROBOTITLEBLOCK(_app).Start()

            Assert.Equal("TB1", drawing.ActiveSheet.TitleBlock.Name)
            Assert.Equal({"TB1"}, drawing.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().Select(Function(d) d.Name))
            Assert.True(System.IO.File.Exists(Path.Combine(_ws, RoboFolders.DrawingsName, "Z210.idw")))
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try
    End Sub

    ' COPY IDW: the source hole table is read through its CSV export (columns put in Tag, X, Y, Description
    ' order first): the export's Polish decimals in mm become sheet cm from the view's lower-left corner, and
    ' the order the user gave the table's columns comes back afterwards.
    <Fact>
    Public Sub CopyIdwReadsTheHoleTablePointsFromItsCsvExport()
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim view = drawing.ActiveSheet.DrawingViews.AddBaseView(DrilledPlates.Plate(_app, _ws, "P210", 10, 6, 0.34, 2, 3, 7.5, 4.25), _app.TransientGeometry.CreatePoint2d(20, 15), 1.0,
                                                                ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
        Dim table = drawing.ActiveSheet.HoleTables.Add(view, _app.TransientGeometry.CreatePoint2d(2, 28))
        ' The user moved the description to the front.
        table.HoleTableColumns(4).Reposition(1, True)
        Dim titles = Function() String.Join(" ", CType(table.HoleTableColumns, IEnumerable).Cast(Of HoleTableColumn)().Select(Function(c) c.Title))
        Dim before = titles()

        Dim points = New ThisRule_ROBOCOPYIDW(_app).PobierzPunktyZTabeli(table, _app.TransientGeometry)

        Assert.Equal({"2 3 Ø6.8 THRU", "7.5 4.25 Ø6.8 THRU"}, points.Select(Function(p) $"{p.Key.X:0.###} {p.Key.Y:0.###} {p.Value}"))
        Assert.Equal("DESCRIPTION HOLE XDIM YDIM", before)
        Assert.Equal(before, titles())
    End Sub

    ' A drawing of a part on a sheet of the given size, its view WIDOK1 at (25, 20).
    Private Function PartDrawingOnSheet(size As DrawingSheetSizeEnum) As DrawingDocument
        MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;;Standard.idw;;;;;LIB"
        Dim part = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        drawing.ActiveSheet.Size = size
        drawing.ActiveSheet.DrawingViews.AddBaseView(part, _app.TransientGeometry.CreatePoint2d(25, 20), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                     DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle).Name = "WIDOK1"
        Return drawing
    End Function

    ' SHEET UP: A3 becomes A2 (name and FORMAT property follow); views keep their place against the frame
    ' centre and hole tables against the frame's top-left corner; at A0 nothing changes and a box says so.
    <Fact>
    Public Sub SheetUpEnlargesTheSheetAndKeepsTheContentInPlace()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            Dim drawing = PartDrawingOnSheet(DrawingSheetSizeEnum.kA3DrawingSheetSize)
            Dim table = drawing.ActiveSheet.HoleTables.Add(drawing.ActiveSheet.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1"), _app.TransientGeometry.CreatePoint2d(5, 25))

            Call New ThisRule_SheetUp(_app, Nothing).Main()

            Dim sheet = drawing.ActiveSheet
            Assert.Equal(DrawingSheetSizeEnum.kA2DrawingSheetSize, sheet.Size)
            Assert.Equal("A2 POZIOMO", sheet.Name)
            Assert.Equal("A2 POZIOMO", drawing.PropertySets("Inventor User Defined Properties")("FORMAT").Value)
            Dim view = sheet.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1")
            Assert.Equal(29.7 + 4, view.Position.X, 6)
            Assert.Equal(21 + 5.15, view.Position.Y, 6)
            Assert.Equal(5, CDbl(table.Position.X), 6)
            Assert.Equal(41 - 3.7, CDbl(table.Position.Y), 6)

            sheet.Size = DrawingSheetSizeEnum.kA0DrawingSheetSize
            JobTests.ClosingMessageBoxes(Sub() Call New ThisRule_SheetUp(_app, Nothing).Main())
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
            Dim view = sheet.DrawingViews.Cast(Of DrawingView)().Single(Function(dv) dv.Name = "WIDOK1")
            Assert.Equal(21 - 4.7, view.Position.X, 6)
            Assert.Equal(14.85 - 1, view.Position.Y, 6)
        Finally
            MySettings.Default.TemplateBindingList = saved
        End Try
    End Sub

    ' DIM EDIT: the dimensions picked until ESC get the template chosen from DimFullTextList: its text, and
    ' its deviations turned from mm into cm (read alike under a decimal comma or dot), or a fit's upper value.
    <Fact>
    Public Sub DimEditGivesThePickedDimensionsTheTemplatesTextAndTolerance()
        Dim saved = MySettings.Default.DimFullTextList, culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pl-PL")
            ' A 4 x 2 x 1 cm plate, its drawing's view dimensioned along two of its edges; those two are picked, ESC ends.
            Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument), tg = _app.TransientGeometry
            Dim box = tg.CreateBox()
            box.Extend(tg.CreatePoint(0, 0, 0))
            box.Extend(tg.CreatePoint(4, 2, 1))
            Import(part, _app.TransientBRep.CreateSolidBlock(box))
            part.SaveAs(Path.Combine(_ws, "P600.ipt"), False)
            Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument), sheet = drawing.ActiveSheet
            Dim view = sheet.DrawingViews.AddBaseView(part, tg.CreatePoint2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                      DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
            Dim dims = view.DrawingCurves.Cast(Of DrawingCurve)().Take(2).Select(
                Function(c) CType(sheet.DrawingDimensions.GeneralDimensions.AddLinear(tg.CreatePoint2d(15, 20), sheet.CreateGeometryIntent(c)), DrawingDimension)).ToArray()
            drawing.SaveAs(Path.Combine(_ws, "P600.idw"), False)
            For Each d In {dims(0), dims(1), Nothing}
                _app.CommandManager.PickAnswers.Enqueue(d)
            Next
            DimTemplate.ZapiszDoUstawien(New List(Of DimTemplate) From {
                New DimTemplate With {.Formatted = "2x <DimensionValue/>", .ToleranceType = "Odchyłki", .TolUpper = "0.1", .TolLower = "-0.05"},
                New DimTemplate With {.Formatted = "A;B <DimensionValue/>", .ToleranceType = "Pasowanie", .TolUpper = "H7", .TolLower = ""}})
            Dim rule As New ThisRule_ROBODIMEDIT(_app)
            Dim picked = Krok(rule, "SelectDrawingDimensions")

            Krok(rule, "ZastosujSzablon", picked, DimTemplate.WczytajZUstawien()(0))
            Assert.All(dims, Sub(d) Assert.Equal({"2x <DimensionValue/>", "0,01", "-0,005"},
                                                 {CStr(d.Text.FormattedText), CStr(d.Tolerance.Upper), CStr(d.Tolerance.Lower)}))
            ' The same deviations on a system whose decimal separator is a dot.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Krok(rule, "ZastosujSzablon", picked, DimTemplate.WczytajZUstawien()(0))
            Assert.All(dims, Sub(d) Assert.Equal({0.01, -0.005}, {Math.Round(CDbl(d.Tolerance.Upper), 6), Math.Round(CDbl(d.Tolerance.Lower), 6)}))
            Krok(rule, "ZastosujSzablon", picked, DimTemplate.WczytajZUstawien()(1))

            Assert.All(dims, Sub(d) Assert.Equal({"A;B <DimensionValue/>", "H7"}, {CStr(d.Text.FormattedText), CStr(d.Tolerance.HoleTolerance)}))
            Assert.All(dims, Sub(d) Assert.Equal(ToleranceTypeEnum.kLimitsFitsStackedTolerance, d.Tolerance.ToleranceType))
            ' Closed as a changed drawing is (saved first) and opened again: both dimensions keep the text and the fit.
            drawing.Close()
            Dim reopened = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, "P600.idw")), DrawingDocument)
            Dim kept = CType(reopened.Sheets(1).DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().ToList()
            Assert.Equal(2, kept.Count)
            Assert.All(kept, Sub(d) Assert.Equal({"A;B <DimensionValue/>", "H7"}, {CStr(d.Text.FormattedText), CStr(d.Tolerance.HoleTolerance)}))
            Assert.All(kept, Sub(d) Assert.Equal(ToleranceTypeEnum.kLimitsFitsStackedTolerance, d.Tolerance.ToleranceType))
        Finally
            MySettings.Default.DimFullTextList = saved
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class

' Test parts with holes: a plate w x d x 1 cm (x, y, z from 0), an imported block drilled through from its
' top with holes of radius r at the given (x, y), saved as <ws>\<name>.ipt with that part number.
Friend Module DrilledPlates
    Friend Function Plate(app As Inventor.Application, ws As String, name As String, w As Double, d As Double, r As Double, ParamArray holes As Double()) As PartDocument
        Dim part = CType(app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim def = part.ComponentDefinition
        Dim box = app.TransientGeometry.CreateBox()
        box.Extend(app.TransientGeometry.CreatePoint(0, 0, 0)) : box.Extend(app.TransientGeometry.CreatePoint(w, d, 1))
        StandInParts.Import(part, app.TransientBRep.CreateSolidBlock(box))
        Dim top = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(top)
        Dim pts = app.TransientObjects.CreateObjectCollection()
        For i = 0 To holes.Length - 1 Step 2
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(app.TransientGeometry.CreatePoint(holes(i), holes(i + 1), 1))))
        Next
        def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, 2 * r, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = name
        part.SaveAs(Path.Combine(ws, name & ".ipt"), False)
        Return part
    End Function
End Module

' A symbol library as a user makes one: a drawing holding the symbols (each a 4 x 2 cm frame), saved as
' <folder>\<name>.idw, the folder set as the application's symbol library folder.
Friend Module StandInSymbols
    ' A title block as a user draws one in a drawing: its definition and the 18 x 5.5 cm frame of its sketch.
    Friend Function TitleBlock(drawing As DrawingDocument, name As String) As TitleBlockDefinition
        Dim tb = drawing.TitleBlockDefinitions.Add(name)
        Dim tg = drawing.Parent.TransientGeometry
        tb.Sketch.SketchLines().AddAsTwoPointRectangle(tg.CreatePoint2d(0, 0), tg.CreatePoint2d(18, 5.5))
        Return tb
    End Function

    ' A symbol library <folder>\<name>.idw: each symbol a 4 x 2 cm rectangle with its name written inside.
    Friend Sub SymbolLibrary(app As Inventor.Application, folder As String, name As String, ParamArray symbols As String())
        app.FileOptions.SymbolLibraryPath = folder
        Dim library = CType(app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim tg = app.TransientGeometry
        For Each symbol In symbols
            Dim sketch = CType(library.SketchedSymbolDefinitions.Add(symbol).Sketch, DrawingSketch)
            sketch.SketchLines.AddAsTwoPointRectangle(tg.CreatePoint2d(0, 0), tg.CreatePoint2d(4, 2))
            sketch.TextBoxes.AddFitted(tg.CreatePoint2d(0.2, 1.2), symbol)
        Next
        library.SaveAs(Path.Combine(folder, name & ".idw"), False)
        library.Close(True)
    End Sub
End Module
