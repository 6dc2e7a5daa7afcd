Imports EVTAVO
Imports Inventor

' ROBO END's map beneath its window (the window cannot load under Mono): GenerateMap, with drawings in the
' drawings folder, takes each one's picture through ROBOENDMapa.ZapiszMapeRysunku.
Public Class RoboEndTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("RoboEndTests_")
    End Sub

    ' P1.idw is open with a change the user has not saved, P2.idw is not open: both get <name>_MAPA.png;
    ' P1 stays open with its change, P2 is closed again.
    <Fact>
    Public Sub MapPicturesEachDrawingAndClosesOnlyTheOnesItOpened()
        Dim userDrawing = PartWithDrawing("P1")
        PartWithDrawing("P2").Close(True)
        userDrawing.PropertySets("Design Tracking Properties")("Description").Value = "zmiana użytkownika"
        Dim mapFolder = Path.Combine(_ws, RoboFolders.MapName)
        Directory.CreateDirectory(mapFolder)

        For Each idw In New DirectoryInfo(Path.Combine(_ws, RoboFolders.DrawingsName)).GetFiles("*.idw")
            ROBOENDMapa.ZapiszMapeRysunku(_app, idw, mapFolder)
        Next

        Assert.True(System.IO.File.Exists(Path.Combine(mapFolder, "P1_MAPA.png")))
        Assert.True(System.IO.File.Exists(Path.Combine(mapFolder, "P2_MAPA.png")))
        Assert.Equal({"P1.idw"}, _app.Documents.Cast(Of Document)().Where(Function(d) d.DocumentType = DocumentTypeEnum.kDrawingDocumentObject).Select(Function(d) Path.GetFileName(d.FullFileName)))
        Dim p1 = _app.Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "P1.idw"))
        Assert.Equal("zmiana użytkownika", p1.PropertySets("Design Tracking Properties")("Description").Value)
    End Sub
End Class
