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

    ' CHANGE REFERENCE: the picked view is repointed at the model chosen in the file dialog, and the drawing is
    ' saved through ROBO SAVE under that model's part number (the closing question answered OK).
    <Fact>
    Public Sub ChangeReferenceRepointsThePickedViewAndSavesUnderTheNewModel()
        Dim drawing = PartWithDrawing("P730")
        Dim asm = _app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        asm.PropertySets("Design Tracking Properties")("Part Number").Value = "Z730"
        asm.SaveAs(Path.Combine(_ws, "Z730.iam"), False)
        _app.ActiveDocument = drawing
        _app.CommandManager.PickAnswers.Enqueue(drawing.ActiveSheet.DrawingViews(1))
        _app.SetValue("FileDialog", New FileDialog With {.FileName = asm.FullFileName})

        ClosingMessageBoxes(Sub() Call New ThisRule_ROBOCHANGEREFERENCE(_app).Main())

        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "Z730.idw"), False), DrawingDocument)
        Assert.Equal(asm.FullFileName, saved.Sheets(1).DrawingViews(1).ReferencedDocumentDescriptor.FullDocumentName)
        Assert.Equal("Z730", saved.PropertySets("Inventor User Defined Properties")("NAZWA").Value)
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

    ' ROBO QUANTITY: after the rebuild the BOM is written, the assembly's parts and their drawings found, and
    ' each drawing gets its part's quantity from BOM.xls through TITLE BLOCK FIX's save.
    <Fact>
    Public Sub QuantityWritesEachPartsCountIntoItsDrawing()
        Dim bindings = MySettings.Default.TemplateBindingList
        Try
            MySettings.Default.TemplateBindingList = "InventorMaterialLibrary;TB1;Szablon.idw;PD_P|PD_A|PD_S;;;;LIB"
            SymbolLibrary(_app, _ws, "LIB", "PD_P")
            Dim drawing = PartWithDrawing("P750")
            drawing.ActiveSheet.AddTitleBlock((New TitleBlockDefinition With {.Name = "TB1"}).CopyTo(drawing))
            drawing.ActiveSheet.SketchedSymbols.Add(drawing.SketchedSymbolDefinitions.AddFromLibrary("LIB", "PD_P"), New Point2d(40, 1))
            drawing.Close(True)
            Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
            For i = 1 To 2
                asm.ComponentDefinition.Occurrences.Add(Path.Combine(_ws, "P750.ipt"), New Matrix())
            Next
            asm.SaveAs(Path.Combine(_ws, "Z750.iam"), False)
            Dim rule As New ThisRule_ROBOQUANTITY(_app)
            Dim statuses As New List(Of String)

            Assert.True(Krok(rule, "RebuildAssemblyBeforeBom", asm).Item1)
            Assert.True(New ThisRule_BOM(_app, Nothing).CreateBOM(asm, _ws, "BOM.xls", False))
            Dim analyzer As New BudowanieDrzewaIJegoAnaliza(asm, _app)
            analyzer.Build(Nothing, True, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), 0, 100, Nothing)
            ClosingMessageBoxes(Sub() Krok(rule, "AktualizujRysunki", analyzer, New Action(Of String)(AddressOf statuses.Add)))

            Assert.Equal({"Aktualizuję rysunek: P750.idw…"}, statuses)
            Assert.Equal(2.0, CDbl(Saved(Path.Combine(_ws, RoboFolders.DrawingsName, "P750.idw"), "SZTUKI")))
        Finally
            MySettings.Default.TemplateBindingList = bindings
        End Try
    End Sub

    ' ROBO STEP: the active model is exported as <ws>\<StpName>\<name>.stp.
    <Fact>
    Public Sub StepExportsTheModelIntoTheStpFolder()
        Dim part = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = "P700"
        part.SaveAs(Path.Combine(_ws, "P700.ipt"), False)

        Krok(New ThisRule_STP(_app), "EksportujStep", _app.ActiveDocument)

        Assert.Contains(System.IO.File.ReadAllLines(Path.Combine(_ws, RoboFolders.StpName, "P700.stp")), Function(l) l.Contains("PRODUCT('P700'"))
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
