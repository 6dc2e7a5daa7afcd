Imports EVTAVO
Imports Inventor

' ROBO DRAW's sheet-size choice (issue 7): after the part's views are laid out and the views without
' holes deleted, MenadzerRozmiaruArkusza.Dopasuj (4x4 grid, as ThisRule_Draw calls it for a part)
' steps the sheet up one A size at a time until the grid reaches 1:1 (1:2 from the third sheet on).
' The part is a 10 cm cube (a solid block), so each view is 10 x 10 cm at 1:1; the hole table,
' reserved at the left of the frame, narrows the working area.
Public Class DrawingSheetSizeTests
    Implements IDisposable

    Private ReadOnly _ws As String = Path.Combine(Path.GetTempPath(), "evtavo-sheetsize-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : Directory.Delete(_ws, True) : Catch : End Try
    End Sub

    ' A plain part drawn as ROBO DRAW does: TworzWidoki, then AnalizujIKasujWidoki keeps WIDOK1 and
    ' WIDOK PRAWY; then the sheet is fitted with a hole table of the given width. The user's template
    ' (a drawing with one sheet) is where the trial of the next larger format is made.
    Private Function FitPlainPart(app As Inventor.Application, size As DrawingSheetSizeEnum, holeTableWidth As Double,
                                  ByRef drawing As DrawingDocument) As MenadzerRozmiaruArkusza
        Directory.CreateDirectory(_ws)
        app.FileOptions.TemplatesPath = _ws & Path.DirectorySeparatorChar
        Dim template = CType(app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        template.ActiveSheet.Size = DrawingSheetSizeEnum.kA3DrawingSheetSize
        template.SaveAs(Path.Combine(_ws, "Standard.idw"), False)
        template.Close(True)

        Dim part = CType(app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim cube = app.TransientGeometry.CreateBox()
        cube.MinPoint = New Point(0, 0, 0) : cube.MaxPoint = New Point(10, 10, 10)
        Dim body = app.TransientBRep.CreateSolidBlock(cube)
        part.ComponentDefinition.SurfaceBodies.AddItem(body)
        drawing = CType(app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim sheet = drawing.ActiveSheet
        sheet.Size = size
        Dim widoki As New UtworzWidoki(app, sheet, part)
        widoki.TworzWidoki()
        widoki.AnalizujIKasujWidoki(New AnalizaTabeliIRzutow(app, widoki))
        Assert.Equal({"WIDOK1", "WIDOK PRAWY"}, widoki.ListaWidokow)

        Dim settings As New SymbolSettings With {.Szablon = "Standard.idw",
            .SymbolInfoLD = New SymbolInfo With {.Szerokosc = 4, .Wysokosc = 2},
            .SymbolInfoLG = New SymbolInfo With {.Szerokosc = 4, .Wysokosc = 1},
            .SymbolInfoPG = New SymbolInfo With {.Szerokosc = 4, .Wysokosc = 1}}
        Dim analiza As New AnalizaTabeliIRzutow(app, widoki) With {.SzerokoscTabeli = holeTableWidth}
        Dim menadzer As New MenadzerRozmiaruArkusza(app.TransientGeometry, analiza, widoki, settings, app, TypSiatki.Siatka4x4, TypSymbolu.part, 0.0)
        menadzer.Dopasuj(sheet, TypSymbolu.part)
        Return menadzer
    End Function

    ' Views that fit the A3 at 1:1 keep the A3 sheet as it is; with a 15 cm hole table they no longer
    ' fit, and the sheet goes up to A2 (renamed, FORMAT written), where they fit at 1:1. The trial
    ' drawing of the larger format is closed again.
    <Fact>
    Public Sub ViewsThatDoNotFitTheA3AtFullScaleMoveTheDrawingToA2()
        Dim app As New Inventor.Application()
        Dim drawing As DrawingDocument = Nothing
        Dim fits = FitPlainPart(app, DrawingSheetSizeEnum.kA3DrawingSheetSize, 0.0, drawing)
        Assert.Equal(DrawingSheetSizeEnum.kA3DrawingSheetSize, drawing.ActiveSheet.Size)
        Assert.Equal("Sheet:1", drawing.ActiveSheet.Name)
        Assert.Equal("1:1", fits.Skala)

        Dim app2 As New Inventor.Application()
        Dim drawing2 As DrawingDocument = Nothing
        Dim grows = FitPlainPart(app2, DrawingSheetSizeEnum.kA3DrawingSheetSize, 15.0, drawing2)
        Dim sheet = drawing2.ActiveSheet
        Assert.Equal(DrawingSheetSizeEnum.kA2DrawingSheetSize, sheet.Size)
        Assert.Equal("A2 POZIOMO", sheet.Name)
        Assert.Equal("A2 POZIOMO", drawing2.PropertySets("Inventor User Defined Properties")("FORMAT").Value)
        Assert.Equal("1:1", grows.Skala)
        Assert.Equal(59.4 - 2 - 15.0, grows.Parametry.SzerokoscPolaRoboczego, 6)
        Assert.Equal(2, app2.Documents.Count)
    End Sub

    ' The edges of the climb: from A4, the third sheet (A2) already accepts 1:2 and the climb stops
    ' there, while from A3 the second sheet (A2) at 1:2 does not and the sheet goes on to A1; at A0
    ' there is nothing larger, so a hole table too wide for any sheet leaves A0 at the scale it gives.
    <Fact>
    Public Sub SheetClimbAcceptsHalfScaleFromTheThirdSheetAndStopsAtA0()
        Dim drawing As DrawingDocument = Nothing
        Dim fromA4 = FitPlainPart(New Inventor.Application(), DrawingSheetSizeEnum.kA4DrawingSheetSize, 30.0, drawing)
        Assert.Equal(DrawingSheetSizeEnum.kA2DrawingSheetSize, drawing.ActiveSheet.Size)
        Assert.Equal("1:2", fromA4.Skala)

        Dim fromA3 = FitPlainPart(New Inventor.Application(), DrawingSheetSizeEnum.kA3DrawingSheetSize, 30.0, drawing)
        Assert.Equal(DrawingSheetSizeEnum.kA1DrawingSheetSize, drawing.ActiveSheet.Size)
        Assert.Equal("2:1", fromA3.Skala)

        Dim atA0 = FitPlainPart(New Inventor.Application(), DrawingSheetSizeEnum.kA1DrawingSheetSize, 100.0, drawing)
        Assert.Equal(DrawingSheetSizeEnum.kA0DrawingSheetSize, drawing.ActiveSheet.Size)
        Assert.Equal("A0 POZIOMO", drawing.ActiveSheet.Name)
        Assert.Equal("1:5", atA0.Skala)
    End Sub
End Class
