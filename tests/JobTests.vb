Imports System.IO
Imports System.Reflection
Imports EVTAVO
Imports EVTAVO.My
Imports Inventor

' One test a job no other test reaches: its entry where it loads under Mono, else the steps it runs.
' ROBO QUANTITY reaches Excel's CreateObject, so the class runs last.
<Collection(RunsLast.Name)>
Public Class JobTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-jobs-")
    End Sub

    ' A private step of a job, called as its entry calls it.
    Private Shared Function Krok(rule As Object, name As String, ParamArray args As Object()) As Object
        Return rule.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(rule, args)
    End Function

    Private Shared Function Xdo(args As String) As String
        Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit(5000)
            Return output
        End Using
    End Function

    ' Runs a job that ends in message boxes, pressing Return on each box it shows (Xvfb, xdotool).
    Friend Shared Sub ClosingMessageBoxes(job As Action)
        Dim done = False
        Dim closer = Threading.Tasks.Task.Run(
            Sub()
                While Not done
                    For Each w In Xdo("search --onlyvisible --name .*").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        Xdo("windowfocus --sync " & w) : Xdo("key Return")
                    Next
                    Threading.Thread.Sleep(200)
                End While
            End Sub)
        Try
            job()
        Finally
            done = True
            closer.Wait()
        End Try
    End Sub

    Private Shared Function Saved(file As String, prop As String) As Object
        Return New Inventor.Application().Documents.Open(file, False).PropertySets("Inventor User Defined Properties")(prop).Value
    End Function

    ' KEEP ORIGIN: each press toggles the drawing's ROBO_KEEP_ORIGIN property and says so in a message box.
    <Fact>
    Public Sub KeepOriginTogglesItsProperty()
        Dim props = PartWithDrawing("P720").PropertySets("Inventor User Defined Properties")

        ClosingMessageBoxes(Sub() Call New ThisRule_ROBOKEEPORIGIN(_app).Start())
        Assert.Equal("True", props("ROBO_KEEP_ORIGIN").Value)

        ClosingMessageBoxes(Sub() Call New ThisRule_ROBOKEEPORIGIN(_app).Start())
        Assert.Equal("False", props("ROBO_KEEP_ORIGIN").Value)
    End Sub

    ' CHANGE REFERENCE: the picked view of A100's drawing is repointed at B200, chosen in the file dialog, and
    ' the drawing is saved through ROBO SAVE under B200's part number (the closing question answered OK),
    ' showing B200: its view's size, the width dimension and a hole table row per B200 hole.
    <Fact>
    Public Sub ChangeReferenceRepointsThePickedViewAndSavesUnderTheNewModel()
        Dim a100 = DrilledPlates.Plate(_app, _ws, "A100", 10, 6, 0.34, 2, 3)
        Dim b200 = DrilledPlates.Plate(_app, _ws, "B200", 20, 8, 0.5, 5, 4, 15, 4)
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        For Each p In {a100, b200}
            asm.ComponentDefinition.Occurrences.Add(p.FullFileName, _app.TransientGeometry.CreateMatrix())
        Next
        asm.SaveAs(Path.Combine(_ws, "Z100.iam"), False)
        Assert.True(New ThisRule_BOM(_app, Nothing).CreateBOM(asm, _ws, "BOM.xls", False))
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim sheet = drawing.ActiveSheet
        Dim view = sheet.DrawingViews.AddBaseView(a100, _app.TransientGeometry.CreatePoint2d(20, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
        Dim bottom = CType(view.DrawingCurves, IEnumerable).Cast(Of DrawingCurve)().First(Function(c) Math.Abs(c.StartPoint.Y - view.Top + view.Height) < 0.000001 AndAlso Math.Abs(c.EndPoint.Y - c.StartPoint.Y) < 0.000001)
        sheet.DrawingDimensions.GeneralDimensions.AddLinear(_app.TransientGeometry.CreatePoint2d(20, 10), sheet.CreateGeometryIntent(bottom), , DimensionTypeEnum.kHorizontalDimensionType)
        sheet.HoleTables.Add(view, _app.TransientGeometry.CreatePoint2d(2, 28))
        Directory.CreateDirectory(Path.Combine(_ws, RoboFolders.DrawingsName))
        drawing.SaveAs(Path.Combine(_ws, RoboFolders.DrawingsName, "A100.idw"), False)
        drawing.Activate()
        _app.CommandManager.PickAnswers.Enqueue(view)
        _app.FileDialogAnswers.Enqueue(b200.FullFileName)

        ClosingMessageBoxes(Sub() Call New ThisRule_ROBOCHANGEREFERENCE(_app).Main())

        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "B200.idw"), False), DrawingDocument)
        Dim shown = saved.Sheets(1).DrawingViews(1)
        Assert.Equal(b200.FullFileName, shown.ReferencedDocumentDescriptor.FullDocumentName)
        Assert.Equal("B200", saved.PropertySets("Inventor User Defined Properties")("NAZWA").Value)
        Assert.Equal({20.0, 8.0}, {shown.Width, shown.Height})
        Assert.Equal({20.0}, CType(saved.Sheets(1).DrawingDimensions, DrawingDimensions).GeneralDimensions.Cast(Of DrawingDimension)().Select(Function(d) d.ModelValue))
        Dim rows = saved.Sheets(1).HoleTables(1).HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) String.Join(" ", r.Cast(Of HoleTableCell)().Select(Function(c) c.Text)))
        Assert.Equal({"A1 50.00 40.00 Ø10 THRU", "A2 150.00 40.00 Ø10 THRU"}, rows)
        Assert.False(_app.SilentOperation)
    End Sub

    ' ROBO FORM: with notes 6 and 7 left empty the window's note 8 moves up to UWAGA6 as "6.<note>", the corner
    ' goes into UWAGA_ROG, the corner's symbol for a part drawing (from the material library's settings) is
    ' placed on the sheet, and the drawing is saved.
    <Fact>
    Public Sub FormWritesTheNotesAndPlacesTheCornerSymbol()
        Dim bindings = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;TB1;Szablon.idw;PD_P|PD_A|PD_S;LD_P|LD_A|LD_S;;;LIB"
            SymbolLibrary(_app, _ws, "LIB", "LD_P")
            Dim drawing = PartWithDrawing("P740")

            Krok(New ThisRule_ROBOFORM(_app), "ZastosujFormularz", drawing, SymbolSettings.PobierzUstawieniaSymboli("InventorMaterialLibrary"), _app.TransientGeometry, " ", " ", "Stępić krawędzie", "LD")

            Assert.Equal({"6.Stępić krawędzie", " ", " ", "LD"}, {"UWAGA6", "UWAGA7", "UWAGA8", "UWAGA_ROG"}.Select(Function(p) Saved(drawing.FullFileName, p)))
            Assert.Contains(drawing.ActiveSheet.SketchedSymbols.Cast(Of SketchedSymbol)(), Function(s) s.Name = "LD_P")
        Finally
            MySettings.Default.TemplateBindingList = bindings
        End Try
    End Sub

    ' ROBO QUANTITY, Start's steps (its spinner and questions need WPF), on assembly Z750 with two of plate P750,
    ' whose drawing ROBO DRAW made (as MASS DRAW runs it) on the template the bindings name: after the rebuild
    ' the BOM is written, the parts and their drawings found (the assembly's own is missing; the user goes on
    ' without it), and the drawing gets its part's quantity from BOM.xls through TITLE BLOCK FIX's save. The
    ' drawing of plate P751, left half-copied in the drawings folder, cannot be opened: it is named as failed.
    <Fact>
    Public Sub QuantityWritesEachPartsCountIntoItsDrawing()
        Dim bindings = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;TB1;Szablon.idw;PD_P|PD_A|PD_S;;;;LIB"
            SymbolLibrary(_app, _ws, "LIB", "PD_P")
            _app.FileOptions.TemplatesPath = _ws & Path.DirectorySeparatorChar
            Dim template = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
            template.ActiveSheet.AddTitleBlock(TitleBlock(template, "TB1"))
            template.SaveAs(Path.Combine(_ws, "Szablon.idw"), False)
            template.Close(True)
            Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
            Dim box = _app.TransientGeometry.CreateBox()
            box.Extend(_app.TransientGeometry.CreatePoint(0, 0, 0))
            box.Extend(_app.TransientGeometry.CreatePoint(4, 2, 0.5))
            Import(part, _app.TransientBRep.CreateSolidBlock(box))
            part.PropertySets("Design Tracking Properties")("Part Number").Value = "P750"
            part.SaveAs(Path.Combine(_ws, "P750.ipt"), False)
            Dim plate = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
            plate.SaveAs(Path.Combine(_ws, "P751.ipt"), False)
            Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
            For i = 1 To 2
                asm.ComponentDefinition.Occurrences.Add(part.FullFileName, _app.TransientGeometry.CreateMatrix())
            Next
            asm.ComponentDefinition.Occurrences.Add(plate.FullFileName, _app.TransientGeometry.CreateMatrix())
            asm.SaveAs(Path.Combine(_ws, "Z750.iam"), False)
            Assert.True(BomTests.RoboBom(_app).Item1)
            part.Activate()
            Assert.Empty(New ThisRule_Draw(_app, Nothing, True).Main())
            CType(_app.ActiveDocument, Document).Close(True)
            Dim drawing = File.ReadAllBytes(Path.Combine(_ws, RoboFolders.DrawingsName, "P750.idw"))
            File.WriteAllBytes(Path.Combine(_ws, RoboFolders.DrawingsName, "P751.idw"), drawing.Take(drawing.Length \ 2).ToArray())
            asm.Activate()
            Dim rule As New ThisRule_ROBOQUANTITY(_app)
            Dim statuses As New List(Of String)

            Assert.True(Krok(rule, "RebuildAssemblyBeforeBom", asm).Item1)
            Assert.True(CBool(Krok(rule, "GenerujBom", asm)))
            Dim analyzer = Krok(rule, "AnalizujZlozenie", asm)
            Assert.Equal({"Z750.idw"}, Krok(rule, "BrakujaceRysunki", analyzer))
            Dim failed As List(Of String) = Nothing
            ClosingMessageBoxes(Sub() failed = Krok(rule, "AktualizujRysunki", analyzer, New Action(Of String)(AddressOf statuses.Add)))

            Assert.StartsWith("P751.idw: ", Assert.Single(failed))
            Assert.Equal({"Aktualizuję rysunek: P750.idw…"}, statuses)
            Assert.Equal(2.0, CDbl(Saved(Path.Combine(_ws, RoboFolders.DrawingsName, "P750.idw"), "SZTUKI")))
        Finally
            MySettings.Default.TemplateBindingList = bindings
        End Try
    End Sub

    ' ROBO STEP: the active model is exported as <ws>\<StpName>\<name>.stp, and the header's FILE_NAME entry
    ' (the file's path and time, both lines of it) is taken out; the rest of the header stays.
    <Fact>
    Public Sub StepExportsTheModelIntoTheStpFolderWithoutItsFileName()
        Dim part = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = "P700"
        part.SaveAs(Path.Combine(_ws, "P700.ipt"), False)

        Krok(New ThisRule_STP(_app), "EksportujStep", _app.ActiveDocument)

        Dim lines = System.IO.File.ReadAllLines(Path.Combine(_ws, RoboFolders.StpName, "P700.stp"))
        Assert.DoesNotContain(lines, Function(l) l.Contains("FILE_NAME("))
        Assert.StartsWith("FILE_SCHEMA(", lines(Array.FindIndex(lines, Function(l) l.StartsWith("FILE_DESCRIPTION(")) + 1))
    End Sub

    ' HEAT MANUAL: the window's machining and hardness go into OBROBKA/TWARDOSC and their *_Z_REKI
    ' copies, and the drawing is saved.
    <Fact>
    Public Sub HeatManualWritesMachiningAndHardnessAndSaves()
        Dim drawing = PartWithDrawing("P710")

        Krok(New ThisRule_ROBOHEATMANUAL(_app), "ZapiszObrobke", drawing, drawing.PropertySets("Inventor User Defined Properties"), "hartowanie", "58-62")

        For Each p In {"OBROBKA", "OBROBKA_Z_REKI"}
            Assert.Equal("hartowanie", Saved(drawing.FullFileName, p))
        Next
        For Each p In {"TWARDOSC", "TWARDOSC_Z_REKI"}
            Assert.Equal("58-62", Saved(drawing.FullFileName, p))
        Next
    End Sub
End Class
