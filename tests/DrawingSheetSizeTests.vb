Imports System.IO
Imports EVTAVO
Imports Inventor

' ROBO DRAW's sheet-size choice: Main's part steps as MASS DRAW runs them, up to CzescDopasujArkusz,
' on plates w x w/2 cm drilled with two holes, whose hole table, reserved at the left of the frame,
' narrows the working area. The sheet comes from the user's template Standard.idw; MenadzerRozmiaruArkusza
' steps it up one A size at a time until the grid reaches 1:1 (1:2 from the third sheet on). A sheet kept
' at 1:1, and the climb from A3 to 1:1 on A1, are DrawingRunTests'.
Public Class DrawingSheetSizeTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-sheetsize-")
        _app.FileOptions.TemplatesPath = _ws & Path.DirectorySeparatorChar
    End Sub

    ' ROBO DRAW of the plate <name> on the template's sheet of the given size.
    Private Function Fit(size As DrawingSheetSizeEnum, name As String, w As Double) As Dictionary(Of String, Object)
        Dim template = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        template.ActiveSheet.Size = size
        template.SaveAs(Path.Combine(_ws, "Standard.idw"), False)
        template.Close(True)
        Return RoboDrawPart(_app, DrilledPlates.Plate(_app, _ws, name, w, w / 2, 0.3, 10, 10, 20, 10), "CzescDopasujArkusz", True)
    End Function

    ' From A4 a 60 x 30 cm plate climbs two sizes: the third sheet (A2) accepts 1:2 and the climb stops
    ' there, though A1 would give 1:1; the sheet is renamed and its FORMAT written, and the trial
    ' drawings of larger formats are closed again. From A1 a 300 x 150 cm plate reaches A0, where there
    ' is nothing larger: A0 stays at the scale it gives.
    <Fact>
    Public Sub SheetClimbAcceptsHalfScaleFromTheThirdSheetAndStopsAtA0()
        Dim fromA4 = Fit(DrawingSheetSizeEnum.kA4DrawingSheetSize, "S1", 60)
        Dim sheet = CType(fromA4("oSheet"), Sheet), fitted = CType(fromA4("menadzerRozmiaru"), MenadzerRozmiaruArkusza)
        Assert.Equal(DrawingSheetSizeEnum.kA2DrawingSheetSize, sheet.Size)
        Assert.Equal("1:2", fitted.Skala)
        Assert.Equal("A2 POZIOMO", sheet.Name)
        Assert.Equal("A2 POZIOMO", CType(fromA4("oDrawingDoc"), DrawingDocument).PropertySets("Inventor User Defined Properties")("FORMAT").Value)
        Dim table = CType(fromA4("analizatorTabel"), AnalizaTabeliIRzutow).SzerokoscTabeli
        Assert.True(table > 0)
        Assert.Equal(59.4 - 2 - table, fitted.Parametry.SzerokoscPolaRoboczego, 6)
        Assert.Equal(2, _app.Documents.Count)

        Dim fromA1 = Fit(DrawingSheetSizeEnum.kA1DrawingSheetSize, "S2", 300)
        Assert.Equal(DrawingSheetSizeEnum.kA0DrawingSheetSize, CType(fromA1("oSheet"), Sheet).Size)
        Assert.Equal("A0 POZIOMO", CType(fromA1("oSheet"), Sheet).Name)
        Assert.Equal("1:5", CType(fromA1("menadzerRozmiaru"), MenadzerRozmiaruArkusza).Skala)
    End Sub
End Class
