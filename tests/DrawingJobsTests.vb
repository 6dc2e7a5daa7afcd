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

    ' A part saved as <ws>\<name>.ipt and its drawing <ws>\<DrawingsName>\<name>.idw with one view of it.
    Private Function PartWithDrawing(name As String, ParamArray viewNames As String()) As DrawingDocument
        Dim part = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = name
        part.SaveAs(Path.Combine(_ws, name & ".ipt"), False)
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        For Each viewName In If(viewNames.Length = 0, {"WIDOK1"}, viewNames)
            drawing.ActiveSheet.DrawingViews.AddBaseView(part, New Point2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                         DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle).Name = viewName
        Next
        Directory.CreateDirectory(Path.Combine(_ws, RoboFolders.DrawingsName))
        drawing.SaveAs(Path.Combine(_ws, RoboFolders.DrawingsName, name & ".idw"), False)
        Return drawing
    End Function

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

    ' PDF/DXF, STEP and ROBO END: ExportHelper writes the PDF, the DXF (ini from the add-in, "(TELDENEX)"
    ' stripped) and the STEP (without its FILE_NAME entry) into the workspace folders RoboFolders names.
    <Fact>
    Public Sub ExportHelperWritesPdfDxfAndStepIntoTheFoldersOfRoboFolders()
        Dim drawing = PartWithDrawing("P100")
        drawing.SetValue("Layers", New List(Of String) From {"Krawędzie widoczne (TELDENEX)", "Kabacki"})
        Dim helper As New ExportHelper(_app)
        Dim pdfDir = Path.Combine(_ws, RoboFolders.PdfName), dxfDir = Path.Combine(_ws, RoboFolders.DxfName), stpDir = Path.Combine(_ws, RoboFolders.StpName)
        Directory.CreateDirectory(pdfDir) : Directory.CreateDirectory(dxfDir)

        helper.ExportPDF(drawing, pdfDir)
        helper.ExportDXF_WithIni(drawing, dxfDir, "P100")
        helper.ExportSTP(helper.PobierzModelZArkusza(drawing.Sheets(1)), stpDir, "P100")

        Assert.True(System.IO.File.Exists(Path.Combine(pdfDir, "P100.pdf")))
        Dim dxf = System.IO.File.ReadAllLines(Path.Combine(dxfDir, "P100.dxf"), System.Text.Encoding.Default)
        Assert.Contains("Krawędzie widoczne", dxf)
        Assert.DoesNotContain(dxf, Function(l) l.Contains("TELDENEX") OrElse l.Contains("abacki"))
        Assert.Contains("", dxf)
        Assert.Throws(Of FileNotFoundException)(Sub() helper.ExportDXF_WithIni(drawing, dxfDir, "P100", "BRAK.ini"))
        Dim stp = System.IO.File.ReadAllLines(Path.Combine(stpDir, "P100.stp"))
        Assert.Contains(stp, Function(l) l.Contains("PRODUCT('P100'"))
        Assert.DoesNotContain(stp, Function(l) l.Contains("FILE_NAME("))
    End Sub

    ' LASER DXF: without the ROBOEXTRAS_DRAW licence the laser export is refused before anything is written,
    ' by either entry (the laser export, or the DXF export asked for the laser ini).
    <Fact>
    Public Sub LaserDxfIsRefusedWithoutItsLicence()
        Dim drawing = PartWithDrawing("P200")
        Dim helper As New ExportHelper(_app)
        Dim dxfDir = Path.Combine(_ws, RoboFolders.DxfName, "LASER")
        Directory.CreateDirectory(dxfDir)

        Assert.False(RoboLaserAccess.CanExport())
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() helper.ExportDXF_Laser(drawing, dxfDir, "P200_L"))
        Assert.Contains("ROBO EXTRAS DRAW", ex.Message)
        Assert.Throws(Of InvalidOperationException)(Sub() helper.ExportDXF_WithIni(drawing, dxfDir, "P200_L", "TELDENEX_L.ini"))
        Assert.Empty(Directory.GetFiles(dxfDir))
        Assert.False(drawing.ActiveSheet.DrawingViews(1).Suppressed)
    End Sub

    ' LASER DXF's part-drawing rule: only a drawing whose every view shows a part qualifies.
    <Fact>
    Public Sub LaserDxfCountsOnlyDrawingsOfPartsAlone()
        Dim drawing = PartWithDrawing("P210")
        Assert.True(RoboLaserAccess.IsPartDrawing(drawing))
        Dim asm = _app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        drawing.ActiveSheet.DrawingViews.AddBaseView(asm, New Point2d(30, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                     DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        Assert.False(RoboLaserAccess.IsPartDrawing(drawing))
        Assert.False(RoboLaserAccess.IsPartDrawing(CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)))
    End Sub

    ' CENTERLINE: the document's automated-centreline settings get the fixed rule set (holes, cylinders,
    ' revolutions, circular patterns, both axis projections; no fillets, bends, sketches) and every view
    ' on every sheet receives them; a view that refuses them does not stop the others; the drawing is saved.
    <Fact>
    Public Sub CenterlineAppliesTheFixedRulesToEveryView()
        Dim drawing = PartWithDrawing("P300", "WIDOK1", "WIDOK LEWY", "WIDOK ISO")
        Dim settings = drawing.DrawingSettings.AutomatedCenterlineSettings
        Dim applied As New List(Of String)
        For Each v As DrawingView In drawing.ActiveSheet.DrawingViews
            Dim view = v
            view.SetValue("SetAutomatedCenterlineSettings", New Func(Of Object(), Object)(
                Function(a)
                    If view.Name = "WIDOK LEWY" Then Throw New InvalidOperationException("widok zablokowany")
                    Assert.Same(settings, a(0))
                    applied.Add(view.Name)
                    Return Nothing
                End Function))
        Next
        _app.SilentOperation = False
        drawing.Dirty = True

        Call New ThisRule_ROBOCENTERLINE(_app).Start()

        Assert.Equal({"WIDOK1", "WIDOK ISO"}, applied)
        Assert.True(CBool(settings.ApplyToHoles))
        Assert.True(CBool(settings.ApplyToCylinders))
        Assert.True(CBool(settings.ApplyToRevolutions))
        Assert.True(CBool(settings.ApplyToCircularPatterns))
        Assert.False(CBool(settings.ApplyToFillets))
        Assert.False(CBool(settings.ApplyToBends))
        Assert.False(CBool(settings.ApplyToSketches))
        Assert.True(CBool(settings.ProjectionNormalAxis))
        Assert.False(_app.SilentOperation)
        Assert.False(drawing.Dirty)
    End Sub

    ' PLANE ON/OFF: on a part, showing turns the work planes on while axes, points and sketches are only
    ' ever hidden; hiding turns the planes off again. Reached from an assembly, a part's work surfaces are
    ' hidden even when showing.
    <Fact>
    Public Sub PlaneOnOffShowsPlanesButOnlyHidesAxesAndSketches()
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim def = part.ComponentDefinition
        def.WorkAxes(1).Visible = True
        Dim sketch As New WorkPlane With {.Name = "Szkic1", .Visible = True}
        def.SetValue("Sketches", New List(Of Object) From {sketch})
        Dim surface As New WorkPlane With {.Name = "Powierzchnia1", .Visible = True}
        def.SetValue("WorkSurfaces", New List(Of Object) From {surface})
        For Each n In {"UserCoordinateSystems", "Sketches3D"}
            def.SetValue(n, New List(Of Object))
        Next

        Call New ThisRule_PLANE_ON_OFF(_app, True, True).StartForDocument(part)

        Assert.All(def.WorkPlanes.Cast(Of WorkPlane)(), Sub(p) Assert.True(p.Visible))
        Assert.False(CBool(def.WorkAxes(1).Visible))
        Assert.False(sketch.Visible)

        Call New ThisRule_PLANE_ON_OFF(_app, False, True).StartForDocument(part)

        Assert.All(def.WorkPlanes.Cast(Of WorkPlane)(), Sub(p) Assert.False(p.Visible))
        Assert.False(surface.Visible)

        surface.Visible = True
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        asm.ComponentDefinition.Occurrences.AddByComponentDefinition(def, New Matrix())
        For Each n In {"Sketches", "UserCoordinateSystems"}
            asm.ComponentDefinition.SetValue(n, New List(Of Object))
        Next

        Call New ThisRule_PLANE_ON_OFF(_app, True, True).StartForDocument(asm, includeReferences:=True)

        Assert.All(def.WorkPlanes.Cast(Of WorkPlane)(), Sub(p) Assert.True(p.Visible))
        Assert.False(surface.Visible)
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

    ' SAVE COPY WITH DRAWING's rules: a purchased component is only copied and swapped (its numbers and
    ' drawing stay as they are), and a copy takes the first free number.
    <Fact>
    Public Sub SaveCopyOfAPurchasedComponentKeepsItsNumbersAndDrawing()
        Dim drawing = PartWithDrawing("P410")
        drawing.Close(True)
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        Dim occ = asm.ComponentDefinition.Occurrences.Add(Path.Combine(_ws, "P410.ipt"), New Matrix())
        occ.BOMStructure = BOMStructureEnum.kPurchasedBOMStructure

        Dim copyPath = New ThisRule_SaveCopyWithDrawing(_app).Start_Automatic(occ, "Zakup")

        Assert.Equal(Path.Combine(_ws, "P410_Zakup1.ipt"), copyPath)
        Assert.Equal(copyPath, occ.ReferencedDocumentDescriptor.FullDocumentName)
        Assert.Equal("P410", _app.Documents.Open(copyPath, False).PropertySets("Design Tracking Properties")("Part Number").Value)
        Assert.False(System.IO.File.Exists(Path.Combine(_ws, RoboFolders.DrawingsName, "P410_Zakup1.idw")))
        Dim second = asm.ComponentDefinition.Occurrences.Add(Path.Combine(_ws, "P410.ipt"), New Matrix())
        Assert.Equal(Path.Combine(_ws, "P410_Zakup2.ipt"), New ThisRule_SaveCopyWithDrawing(_app).Start_Automatic(second, "Zakup"))
    End Sub

    ' IMAGE: the active view is pictured in the "Prezentacja" scheme on a one-colour background without
    ' the 3D indicator, saved under the asked name; the user's scheme and indicator come back afterwards.
    <Fact>
    Public Sub ImageSavesTheViewInThePresentationSchemeAndRestoresTheUsers()
        Dim own As New ColorScheme With {.Name = "Moje"}
        _app.ColorSchemes.AddItem(own)
        _app.ColorSchemes.AddItem(New ColorScheme With {.Name = "Prezentacja"})
        own.Activate()
        _app.DisplayOptions = New DisplayOptions With {.Show3DIndicator = True}
        Dim atPicture As String = Nothing
        Dim camera As New Camera()
        camera.SetValue("Fit", New Func(Of Object(), Object)(Function(a)
                                                                  atPicture = $"{_app.ActiveColorScheme.Name} {_app.ColorSchemes.BackgroundType} {_app.DisplayOptions.Show3DIndicator}"
                                                                  Return Nothing
                                                              End Function))
        Dim view As New View()
        view.SetValue("Camera", camera)
        _app.ActiveView = view
        Dim folder = Path.Combine(_ws, "JPG")

        Call New ThisRule_IMAGE(_app).SaveImage(folder, "P500_VIEW.png")

        Assert.True(System.IO.File.Exists(Path.Combine(folder, "P500_VIEW.png")))
        Assert.Equal($"Prezentacja {BackgroundTypeEnum.kOneColorBackgroundType} False", atPicture)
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

    ' TITLE BLOCK FIX: a drawing whose title block and PD symbol are the ones the active material library's
    ' settings name is only cleaned (unused title blocks and symbols purged) and saved through ROBO SAVE.
    <Fact>
    Public Sub TitleBlockFixPurgesUnusedDefinitionsAndSavesAMatchingDrawing()
        Dim saved = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "STAL;TB1;Szablon.idw;PD_P|PD_A|PD_S;;;;LIB"
            _app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name = "STAL"
            Dim drawing = AssemblyDrawing("Z200")
            Dim tb = (New TitleBlockDefinition With {.Name = "TB1"}).CopyTo(drawing)
            Call (New TitleBlockDefinition With {.Name = "STARA"}).CopyTo(drawing)
            drawing.ActiveSheet.AddTitleBlock(tb)
            Dim pd = drawing.SketchedSymbolDefinitions.AddFromLibrary(Nothing, "PD_A")
            drawing.SketchedSymbolDefinitions.AddFromLibrary(Nothing, "NIEUZYWANY")
            drawing.ActiveSheet.SketchedSymbols.Add(pd, New Point2d(40, 1))

            Call New ThisRule_ROBOTITLEBLOCK(_app).Start()

            Assert.Equal({"TB1"}, drawing.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().Select(Function(d) d.Name))
            Assert.Equal({"PD_A"}, drawing.SketchedSymbolDefinitions.Cast(Of SketchedSymbolDefinition)().Select(Function(d) d.Name))
            Assert.True(System.IO.File.Exists(Path.Combine(_ws, RoboFolders.DrawingsName, "Z200.idw")))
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
            MySettings.Default.TemplateBindingList = "STAL;TB1;Szablon.idw;PD_P|PD_A|PD_S;;;;LIB"
            _app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name = "STAL"
            Dim drawing = AssemblyDrawing("Z210")
            Call (New TitleBlockDefinition With {.Name = "TB1"}).CopyTo(drawing)
            drawing.ActiveSheet.AddTitleBlock((New TitleBlockDefinition With {.Name = "TABELKA"}).CopyTo(drawing))
            drawing.ActiveSheet.SketchedSymbols.Add(drawing.SketchedSymbolDefinitions.AddFromLibrary(Nothing, "PD_A"), New Point2d(40, 1))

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

    ' A drawing of a part on a sheet of the given size, its view WIDOK1 at (25, 20); material library STAL.
    Private Function PartDrawingOnSheet(size As DrawingSheetSizeEnum) As DrawingDocument
        _app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name = "STAL"
        MySettings.Default.TemplateBindingList = "STAL;;Standard.idw;;;;;LIB"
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

    ' DIM EDIT: a template made in the "new template" dialog is kept in DimFullTextList with its
    ' text and tolerance, and read back for the manager's list; a ';' in the text survives.
    <Fact>
    Public Sub DimEditTemplatesKeepTextAndToleranceInSettings()
        Dim saved = MySettings.Default.DimFullTextList
        Try
            DimTemplate.ZapiszDoUstawien(New List(Of DimTemplate) From {
                New DimTemplate With {.Formatted = "2x <DimensionValue/> +0,100/-0,050", .ToleranceType = "Odchyłki", .TolUpper = "0.1", .TolLower = "-0.05"},
                New DimTemplate With {.Formatted = "A;B <DimensionValue/> H7", .ToleranceType = "Pasowanie", .TolUpper = "H7", .TolLower = ""}})

            Dim lista = DimTemplate.WczytajZUstawien()

            Assert.Equal(2, lista.Count)
            Assert.Equal("2x <DimensionValue/> +0,100/-0,050", lista(0).Formatted)
            Assert.Equal("Odchyłki", lista(0).ToleranceType)
            Assert.Equal("0.1", lista(0).TolUpper)
            Assert.Equal("-0.05", lista(0).TolLower)
            Assert.Equal("A;B <DimensionValue/> H7", lista(1).Formatted)
            Assert.Equal("H7", lista(1).TolUpper)
            Assert.Equal("", lista(1).TolLower)
            Assert.Equal("A;B 25.00 H7", lista(1).ToString())
        Finally
            MySettings.Default.DimFullTextList = saved
        End Try
    End Sub

End Class
