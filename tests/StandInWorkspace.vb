Imports System.IO
Imports EVTAVO
Imports Inventor

' A test class's own workspace folder, made for each test with its project file, which is added and
' activated in the stand-in Inventor as a user's project is; deleted afterwards.
Public MustInherit Class StandInWorkspace
    Implements IDisposable

    Protected ReadOnly _ws As String
    Protected ReadOnly _app As New Inventor.Application()

    Protected Sub New(folderPrefix As String)
        _ws = Path.Combine(Path.GetTempPath(), folderPrefix & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(_ws)
        ActivateProject(_app, _ws)
    End Sub

    ' The project <folder>\<folder name>.ipj, its workspace the folder itself (".\"), as ROBO START's
    ' template and the cleaner's copy leave it, added to Inventor's projects and activated.
    Friend Shared Sub ActivateProject(app As Inventor.Application, folder As String)
        Dim ipj = Path.Combine(folder, Path.GetFileName(folder) & ".ipj")
        System.IO.File.WriteAllText(ipj, "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
                                    "<InventorProject><Workspace><Path>.\</Path></Workspace></InventorProject>" & vbLf)
        app.DesignProjectManager.DesignProjects.AddExisting(ipj).Activate()
    End Sub

    ' A part saved as <ws>\<name>.ipt and its drawing <ws>\<DrawingsName>\<name>.idw with one view of it.
    Protected Function PartWithDrawing(name As String, ParamArray viewNames As String()) As DrawingDocument
        Dim part = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        part.PropertySets("Design Tracking Properties")("Part Number").Value = name
        part.SaveAs(Path.Combine(_ws, name & ".ipt"), False)
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        For Each viewName In If(viewNames.Length = 0, {"WIDOK1"}, viewNames)
            drawing.ActiveSheet.DrawingViews.AddBaseView(part, _app.TransientGeometry.CreatePoint2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                         DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle).Name = viewName
        Next
        Directory.CreateDirectory(Path.Combine(_ws, RoboFolders.DrawingsName))
        drawing.SaveAs(Path.Combine(_ws, RoboFolders.DrawingsName, name & ".idw"), False)
        Return drawing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : Directory.Delete(_ws, True) : Catch : End Try
    End Sub
End Class

' Test parts' solids: the bodies become the part's imported base feature, as a STEP import leaves them.
Friend Module StandInParts
    Friend Sub Import(part As Inventor.PartDocument, ParamArray bodies As Object())
        Dim features = part.ComponentDefinition.Features.NonParametricBaseFeatures
        Dim definition = features.CreateDefinition()
        definition.BRepEntities = part.Parent.TransientObjects.CreateObjectCollection(bodies)
        features.AddByDefinition(definition)
    End Sub
End Module

' A job's private steps run in its entry's order: each takes the state's values by its parameters' names
' and leaves there what it sets (ByRef) and what it returns (under its own name).
Friend Module JobSteps
    Friend Sub Steps(target As Object, state As Dictionary(Of String, Object), ParamArray names As String())
        For Each name In names
            Dim m = target.GetType().GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim ps = m.GetParameters()
            Dim args = ps.Select(Function(p) If(state.ContainsKey(p.Name), state(p.Name), Nothing)).ToArray()
            state(name) = m.Invoke(target, args)
            For i = 0 To ps.Length - 1
                If ps(i).ParameterType.IsByRef Then state(ps(i).Name) = args(i)
            Next
        Next
    End Sub

    ' ROBO DRAW's part steps in Main's order; its BOM check, which only lets the run go on, is left out
    ' (it reaches CreateObject, see RunsLast; DrawingRunTests runs it). The second list Main runs in
    ' manual mode only.
    Private ReadOnly DrawPartSteps As String() = {"PobierzIPodmienModelZRysunku", "CzescBrylaNaArkusz", "CzescWykryjWalki", "CzescWykryjGrawery",
        "CzescPrzygotujKontur", "CzescWybierzKontur", "CzescWykryjCutoutyPoKonturze", "CzescOtworzRysunek", "CzescTworzWidoki",
        "CzescAnalizujTabele", "CzescKasujWidoki", "CzescDopasujArkusz"}
    Private ReadOnly ManualOnly As String() = {"CzescBrylaNaArkusz", "CzescWykryjWalki", "CzescWykryjGrawery", "CzescWykryjCutoutyPoKonturze"}

    ' What ROBO DRAW's Main holds before its steps: the symbol kind, the symbol settings of the active
    ' project's material library, no cutouts found yet, the screen not frozen.
    Friend Function DrawState(app As Inventor.Application, kind As TypSymbolu) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"tg", app.TransientGeometry}, {"rodzajSymbolu", kind}, {"screenFrozen", False},
            {"cutoutFeatures", New List(Of RoboCutoutDetector.RoboCutoutFeature3D)}, {"cutoutsDetected", False},
            {"ustawieniaSymboli", SymbolSettings.PobierzUstawieniaSymboli(app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name)}}
    End Function

    ' ROBO DRAW pressed on the part: Main's part steps up to and including upTo, in manual mode (the
    ' user picks the given faces as the contour, then Esc) or as MASS DRAW runs it (auto). The state
    ' holds what the steps left: analizatorTabel, widoki, oSheet, menadzerRozmiaru, ...
    Friend Function RoboDrawPart(app As Inventor.Application, part As PartDocument, upTo As String, auto As Boolean, ParamArray picks As Object()) As Dictionary(Of String, Object)
        part.Activate()
        For Each p In picks
            app.CommandManager.PickAnswers.Enqueue(p)
        Next
        Dim state = DrawState(app, TypSymbolu.part)
        Dim names = DrawPartSteps.Take(Array.IndexOf(DrawPartSteps, upTo) + 1).Where(Function(n) Not (auto AndAlso ManualOnly.Contains(n)))
        Steps(New ThisRule_Draw(app, Nothing, auto), state, names.ToArray())
        Return state
    End Function
End Module
