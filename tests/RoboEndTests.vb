Imports EVTAVO
Imports Inventor

' ROBO END's map beneath its window (the window cannot load under Mono): GenerateMap, with drawings in the
' drawings folder, takes each one's picture through ROBOENDMapa.ZapiszMapeRysunku.
Public Class RoboEndTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("RoboEndTests_")
    End Sub

    ' The run's state when the map step comes: P1.idw was open with a change the user has not saved when START
    ' was pressed (so it is in the set START takes and hands down), P2 and P3 were not; the PDF and DXF steps opened every
    ' drawing and left it open. Each gets <name>_MAPA.png; P1 stays open with its change, P2 and P3 are closed.
    <Fact>
    Public Sub MapPicturesEachDrawingAndClosesAllButTheUsersOpenOnes()
        Dim userDrawing = PartWithDrawing("P1")
        PartWithDrawing("P2").Close(True)
        PartWithDrawing("P3").Close(True)
        userDrawing.PropertySets("Design Tracking Properties")("Description").Value = "zmiana użytkownika"
        Dim otwarteUzytkownika = ROBOENDMapa.OtwarteDokumenty(_app)
        Dim idws = New DirectoryInfo(Path.Combine(_ws, RoboFolders.DrawingsName)).GetFiles("*.idw")
        For Each idw In idws
            _app.Documents.Open(idw.FullName)
        Next
        Dim mapFolder = Path.Combine(_ws, RoboFolders.MapName)
        Directory.CreateDirectory(mapFolder)

        For Each idw In idws
            ROBOENDMapa.ZapiszMapeRysunku(_app, idw, mapFolder, otwarteUzytkownika)
        Next

        Assert.Equal({"P1_MAPA.png", "P2_MAPA.png", "P3_MAPA.png"}, Directory.GetFiles(mapFolder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal({"P1.idw"}, _app.Documents.Cast(Of Document)().Where(Function(d) d.DocumentType = DocumentTypeEnum.kDrawingDocumentObject).Select(Function(d) Path.GetFileName(d.FullFileName)))
        Dim p1 = _app.Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P1.idw"))
        Assert.Equal("zmiana użytkownika", p1.PropertySets("Design Tracking Properties")("Description").Value)
    End Sub
End Class
