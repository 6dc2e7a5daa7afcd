Imports System.IO
Imports EVTAVO
Imports EVTAVO.My
Imports Inventor

' Pieces many jobs share (part "common"): folder names, ROBO SAVE, template bindings, the assembly tree.
<Collection(RunsLast.Name)>
Public Class CommonTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-common-")
    End Sub

    ''' <summary>
    ''' The part number is set to the file name without its extension ("P-200.ipt" gives "P-200"),
    ''' so the BOM rows and the saved drawing's name both follow the name given here; the BOM
    ''' structure is set before the save so the saved file carries it.
    ''' </summary>
    Private Function SavedDocument(type As DocumentTypeEnum, name As String, Optional bom As BOMStructureEnum = BOMStructureEnum.kNormalBOMStructure) As Document
        Dim doc = _app.Documents.Add(type)
        doc.PropertySets("Design Tracking Properties")("Part Number").Value = Path.GetFileNameWithoutExtension(name)
        CType(doc.ComponentDefinition, ComponentDefinition).BOMStructure = bom
        doc.SaveAs(Path.Combine(_ws, name), False)
        Return doc
    End Function

    ''' <summary>
    ''' The base view at (15, 15) and scale 1 ties the drawing to the model; activating it makes it
    ''' the active document that RoboSave works on, so a test's last DrawingOf call picks the
    ''' drawing that gets saved.
    ''' </summary>
    Private Function DrawingOf(model As Document) As DrawingDocument
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        drawing.ActiveSheet.DrawingViews.AddBaseView(model, _app.TransientGeometry.CreatePoint2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                     DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        drawing.Activate()
        Return drawing
    End Function

    ' ROBO SAVE as the button runs it (MyButton.TryUruchomRoboSave, less its spinner, which needs WPF): the
    ' workspace, the drawings folder, the settings' material map and suffixes with commas turned into ";".
    Friend Shared Function RoboSave(app As Inventor.Application) As RoboSaver.WynikAktualizacji
        ' The pattern matches each comma and each semicolon, so "a,b;c" becomes "a;b;c" and either
        ' separator reaches ExecuteSave as ";".
        Return RoboSaveProxy.ExecuteSave(app, app.DesignProjectManager.ActiveDesignProject.WorkspacePath, RoboFolders.DrawingsName,
                                         Text.RegularExpressions.Regex.Replace(MySettings.Default.MaterialPropertiesList, "[;,]", ";"),
                                         Text.RegularExpressions.Regex.Replace(MySettings.Default.AdditionalDrawingSuffixes, "[;,]", ";"))
    End Function

    ' A part drawing gets its name, its material and that material's machining and hardness from the settings'
    ' material map, but without BOM.xls the BOM check fails and the drawing is not saved.
    <Fact>
    Public Sub PartDrawingIsNotSavedWithoutBomFile()
        Dim part = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "P-200.ipt")
        CType(part, PartDocument).ActiveMaterial = _app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.MaterialAssets("C45")
        Dim drawing = DrawingOf(part)
        Dim map = MySettings.Default.MaterialPropertiesList
        ' MySettings.Default is shared by every test, so the map is put back in Finally even when
        ' the assertion fails.
        Try
            ' Each line is material, machining, hardness; the C45 line is the one the drawing's
            ' properties are expected to take below.
            MySettings.Default.MaterialPropertiesList = "S235,ulepszanie,30 - 35" & vbCrLf & "C45,hartowanie,50 - 55"
            ' Only part and drawing exist in the workspace, no BOM.xls, so the result reports the
            ' missing BOM.
            Assert.True(RoboSave(_app).BrakBom)
        Finally
            MySettings.Default.MaterialPropertiesList = map
        End Try

        Dim userProps = drawing.PropertySets("Inventor User Defined Properties")
        ' The properties are checked on the open drawing in memory, since it was never written.
        Assert.Equal({"P-200", "C45", "hartowanie", "50 - 55"}, {"NAZWA", "MATERIAL", "OBROBKA", "TWARDOSC"}.Select(Function(n) userProps(n).Value))
        Assert.False(File.Exists(Path.Combine(_ws, RoboFolders.DrawingsName, "P-200.idw")))
    End Sub

    ' With the BOM.xls ROBO BOM made of its assembly, a part drawing takes its SZTUKI from the row of its part
    ' number (and the derived counts), passes the BOM check and is saved under its part number.
    <Fact>
    Public Sub PartDrawingTakesSztukiFromBomFileAndIsSaved()
        Dim part = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "P-300.ipt")
        Dim other = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "P-299.ipt")
        ' Z-300 holds P-299 once and P-300 three times, which is where the expected SZTUKI of 3
        ' comes from.
        Dim asm = CType(SavedDocument(DocumentTypeEnum.kAssemblyDocumentObject, "Z-300.iam"), AssemblyDocument)
        For Each d In {other, part, part, part}
            asm.ComponentDefinition.Occurrences.Add(d.FullFileName, _app.TransientGeometry.CreateMatrix())
        Next
        asm.Save()
        ' RoboBom casts the active document to an assembly, so the assembly must be active before
        ' it runs.
        asm.Activate()
        Assert.True(BomTests.RoboBom(_app).Item1)
        ' The drawing is opened after the BOM run and becomes active, so RoboSave handles this
        ' drawing and not the assembly.
        DrawingOf(part)

        Dim result = RoboSave(_app)

        Assert.True(result.IsValid)
        Assert.False(result.BrakBom Or result.BrakWBom Or result.BladZapisu)
        ' The saved file is opened from the drawings folder under the part number, through an
        ' Application of its own.
        Dim saved As Document = New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P-300.idw"))
        Dim userProps = saved.PropertySets("Inventor User Defined Properties")
        Assert.Equal({"3", "6", "27"}, {"SZTUKI", "SZTUKI_PC", "SZTUKI_PG"}.Select(Function(n) CStr(userProps(n).Value)))
    End Sub

    ' A save already running (or a blocked guard) refuses another one, which then writes nothing.
    <Fact>
    Public Sub SaveGuardRefusesReEntry()
        Dim part = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "P-300.ipt")
        DrawingOf(part)
        ' The test holds the guard itself, so the second TryEnter and the save both see a save
        ' already running.
        Assert.True(RoboSaveGuard.TryEnter())
        Try
            Assert.False(RoboSaveGuard.TryEnter())
            Assert.False(RoboSave(_app).IsValid)
        Finally
            ' Released in Finally so a failed assertion does not leave every later save refused.
            RoboSaveGuard.ExitGuard()
        End Try
        ' Blocked refuses entry even while the guard is free; it is reset in Finally for the same
        ' reason.
        RoboSaveGuard.Blocked = True
        Try
            Assert.False(RoboSaveGuard.TryEnter())
        Finally
            RoboSaveGuard.Blocked = False
        End Try
        ' No refused attempt got as far as creating the drawings folder.
        Assert.False(Directory.Exists(Path.Combine(_ws, RoboFolders.DrawingsName)))
        ' After ExitGuard and the Blocked reset the guard can be taken again; it is released at
        ' once so later tests find it free.
        Assert.True(RoboSaveGuard.TryEnter())
        RoboSaveGuard.ExitGuard()
    End Sub

    <Fact>
    Public Sub FolderNamesComeFromRoboFolderNamesList()
        Dim settings = MySettings.Default
        ' Three settings are changed below, and all three are restored together.
        Dim saved = (settings.RoboFolderNamesList, settings.Language, settings.DrawingFolderName)
        Try
            ' Each line is a key and a name separated by ";" or ","; "Purchased;" has an empty
            ' name and DXF has no line, and both are expected to get a fixed name (PURCHASED, DXF
            ' under "en").
            settings.RoboFolderNamesList = "Drawings;Rysunki 2D" & vbCrLf & "PDF,Wydruki" & vbCrLf & "Purchased;"
            settings.Language = "en"
            Assert.Equal("Rysunki 2D", RoboFolders.DrawingsName)
            Assert.Equal("Wydruki", RoboFolders.PdfName)
            Assert.Equal("PURCHASED", RoboFolders.PurchasedName)
            Assert.Equal("DXF", RoboFolders.DxfName)
            ' With the list empty, the drawings folder is expected to follow DrawingFolderName and
            ' the purchased folder the "pl" name KUPNE.
            settings.RoboFolderNamesList = ""
            settings.Language = "pl"
            settings.DrawingFolderName = "Rys"
            Assert.Equal("Rys", RoboFolders.DrawingsName)
            Assert.Equal("KUPNE", RoboFolders.PurchasedName)
        Finally
            settings.RoboFolderNamesList = saved.Item1
            settings.Language = saved.Item2
            settings.DrawingFolderName = saved.Item3
        End Try
    End Sub

    <Fact>
    Public Sub TemplateBindingIsTheRowOfTheActiveMaterialLibrary()
        Dim settings = MySettings.Default
        Dim saved = settings.TemplateBindingList
        Try
            ' Fields are split by ";": the first is a material library path or "_", Col3 the
            ' template, Col8 the eighth field, and the fourteenth and fifteenth give the sort flag
            ' ("False") and the laser DXF layers ("0|2"). The "_" row answers for a library no row
            ' names, as "Inny" shows.
            settings.TemplateBindingList = "_;;Standard.idw;;;;;TELDENEX_LIBRARY" & vbCrLf &
                                           "C:\Mat\InventorMaterialLibrary.adsklib;TB;Stal.idw;;;;;STAL_LIB;;;;;POZ;False;0|2"
            Dim row = TemplateBindingResolver.ResolveForInventor(_app)
            Assert.Equal("Stal.idw", row.Col3)
            Assert.Equal("STAL_LIB", row.Col8)
            Assert.False(row.PartsListSortAscending)
            Assert.Equal("0|2", row.LaserDxfLayers)
            Assert.Equal("Standard.idw", TemplateBindingResolver.ResolveByMaterialLibrary("Inny").Col3)
            ' Without a "_" row, a library that no row names gets Nothing.
            settings.TemplateBindingList = "Stal;;Stal.idw"
            Assert.Null(TemplateBindingResolver.ResolveByMaterialLibrary("Inny"))
        Finally
            settings.TemplateBindingList = saved
        End Try
    End Sub

    ' A saved part whose body is a 1 cm cube.
    Private Function Cube(name As String) As Document
        Dim part = CType(SavedDocument(DocumentTypeEnum.kPartDocumentObject, name), PartDocument)
        ' The box runs from (0,0,0) to (1,1,1); Inventor's lengths are in centimetres, so this is
        ' 1 cm along each side.
        Dim box = _app.TransientGeometry.CreateBox()
        box.Extend(_app.TransientGeometry.CreatePoint(0, 0, 0))
        box.Extend(_app.TransientGeometry.CreatePoint(1, 1, 1))
        Import(part, _app.TransientBRep.CreateSolidBlock(box))
        Return part
    End Function

    ' Places the document in the assembly, moved x cm along X.
    Private Sub Place(asm As AssemblyDocument, doc As Document, x As Double)
        Dim at = _app.TransientGeometry.CreateMatrix()
        ' The translation is in centimetres, so x = 0.998 shifts the part 9.98 mm.
        at.SetTranslation(_app.TransientGeometry.CreateVector(x, 0, 0))
        asm.ComponentDefinition.Occurrences.Add(doc.FullFileName, at)
    End Sub

    ' ROBO INSPECTOR collisions: the top assembly's components (fasteners left out) go to Inventor's
    ' interference analysis; each clash becomes an error issue with its volume in mm³. Under TOP ASSEMBLY a
    ' clash inside one subassembly is skipped and counted, under SUBASSEMBLY (AllParts) it is reported.
    <Fact>
    Public Sub CollisionReportListsClashesAndLeavesOutFasteners()
        ' The screw is the one component expected to be left out, as IgnoredCount 1 shows.
        Dim plate = Cube("Plyta.ipt"), bracket = Cube("Wspornik.ipt"), screw = Cube("Śruba M8.ipt")
        Dim sub1 = CType(SavedDocument(DocumentTypeEnum.kAssemblyDocumentObject, "SUB.iam"), AssemblyDocument)
        ' In SUB the bracket overlaps the plate by 0.001 cm along X, so the overlap is 0.001 × 1 ×
        ' 1 cm³ = 1 mm³.
        Place(sub1, plate, 0) : Place(sub1, bracket, 0.999)
        sub1.Save()
        Dim top = CType(SavedDocument(DocumentTypeEnum.kAssemblyDocumentObject, "TOP.iam"), AssemblyDocument)
        ' In TOP the overlap is 0.002 cm, which gives the 2 mm³ asserted below; SUB sits 5 cm
        ' along X, clear of the plate and the bracket.
        Place(top, plate, 0) : Place(top, bracket, 0.998) : Place(top, screw, 0.5) : Place(top, sub1, 5)

        Dim analyzer As New CollisionAnalyzer(_app)
        Dim issues = analyzer.Analyze(top, New CollisionSettings(), AnalysisScope.TopAssembly)

        Assert.Equal(1, analyzer.IgnoredCount)
        ' SUB's own 1 mm³ clash lies inside one subassembly, so TOP ASSEMBLY counts it as skipped.
        Assert.Equal(1, analyzer.InternalSkippedCount)
        Dim issue = Assert.Single(issues)
        Assert.Equal(IssueType.Collision, issue.Type)
        Assert.Equal(IssueSeverity.Error, issue.Severity)
        Assert.Contains("Plyta:1", issue.Message)
        Assert.Contains("Wspornik:1", issue.Message)
        Assert.Contains("2 mm³", issue.Message)

        ' AllParts reports both clashes, TOP's and SUB's.
        Assert.Equal(2, analyzer.Analyze(top, New CollisionSettings(), AnalysisScope.AllParts).Count)
        Assert.Equal(0, analyzer.InternalSkippedCount)
    End Sub

    ' The tree sorts parts into normal, purchased (their insides skipped) and reference ones, with the
    ' drawings found for them; a drawing outside the drawings folder is reported.
    <Fact>
    Public Sub AssemblyTreeSortsPartsAndFindsTheirDrawings()
        Dim normal = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "N1.ipt")
        Dim bought = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "K1.ipt", BOMStructureEnum.kPurchasedBOMStructure)
        Dim reference = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "R1.ipt", BOMStructureEnum.kReferenceBOMStructure)
        Dim inner = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "N2.ipt")
        Dim sub1 = CType(SavedDocument(DocumentTypeEnum.kAssemblyDocumentObject, "SUB.iam"), AssemblyDocument)
        sub1.ComponentDefinition.Occurrences.Add(inner.FullFileName, Nothing)
        sub1.Save()
        Dim boughtInside = SavedDocument(DocumentTypeEnum.kPartDocumentObject, "KW.ipt")
        Dim boughtAsm = CType(SavedDocument(DocumentTypeEnum.kAssemblyDocumentObject, "KZ.iam", BOMStructureEnum.kPurchasedBOMStructure), AssemblyDocument)
        boughtAsm.ComponentDefinition.Occurrences.Add(boughtInside.FullFileName, Nothing)
        boughtAsm.Save()
        Dim top = CType(SavedDocument(DocumentTypeEnum.kAssemblyDocumentObject, "TOP.iam"), AssemblyDocument)
        ' N1 is placed twice but appears once in the document lists, while the tree keeps both
        ' placements.
        For Each d In New Document() {normal, normal, bought, reference, sub1, boughtAsm}
            top.ComponentDefinition.Occurrences.Add(d.FullFileName, Nothing)
        Next
        top.Save()
        Dim drawings = Path.Combine(_ws, RoboFolders.DrawingsName)
        Directory.CreateDirectory(drawings)
        Directory.CreateDirectory(Path.Combine(_ws, "stare"))
        ' N2's drawing goes to "stare", outside the drawings folder, so it is expected among the
        ' drawings reported as outside.
        For Each drawn In {(normal, drawings), (inner, Path.Combine(_ws, "stare")), (reference, drawings)}
            DrawingOf(drawn.Item1).SaveAs(Path.Combine(drawn.Item2, Path.GetFileNameWithoutExtension(drawn.Item1.FullFileName) & ".idw"), False)
        Next

        Dim analyzer As New BudowanieDrzewaIJegoAnaliza(top, _app)
        Dim outside As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        analyzer.Build(Nothing, True, outside, 0, 100, Nothing)

        Dim names = Function(paths As IEnumerable(Of String)) paths.Select(AddressOf Path.GetFileName).OrderBy(Function(n) n).ToArray()
        ' The subassembly and the top assembly count as normal documents as well as the parts.
        Assert.Equal({"N1.ipt", "N2.ipt", "SUB.iam", "TOP.iam"}, names(analyzer.NormalPartsDocuments))
        Assert.Equal({"K1.ipt", "KZ.iam"}, names(analyzer.PurchasedPartsDocuments))
        ' KW is inside the purchased KZ, so it is listed as skipped instead of being sorted.
        Assert.Equal({"KW.ipt"}, names(analyzer.SkippedPurchasedSubcomponents))
        Assert.Equal({"R1.ipt"}, names(analyzer.ReferenceOnlyDocuments))
        Assert.Equal({"N1.idw", "N2.idw", "R1.idw"}, names(analyzer.DrawingDocuments))
        ' DrawingCache is keyed by the model's name without its extension.
        Assert.Equal(Path.Combine(drawings, "N1.idw"), analyzer.DrawingCache("N1"))
        Assert.Equal({"N2.idw"}, names(outside))

        Dim root = analyzer.TreeRoot
        Assert.Equal(6, root.Children.Count)
        ' The root's children follow the placement order: N1 twice, K1, R1, SUB and KZ.
        Assert.Equal({"N", "N", "P", "R", "N", "P"}, root.Children.Select(Function(n) n.BOMType).ToArray())
        Assert.True(root.Children(0).HasDrawing)
        ' The purchased assembly's node is left without children.
        Assert.Empty(root.Children(5).Children)
        ' The key joins occurrence names with "/" from the root down; N2 sits two levels under
        ' TOP.
        Assert.Equal("TOP/SUB:1/N2:1", root.Children(4).Children(0).LocalPathKey)
        Assert.Equal(2, root.Children(4).Children(0).Level)
    End Sub
End Class
