Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Inventor
Imports Newtonsoft.Json.Linq

' ROBO HOLE from its entry (part "hole"): the rule as its button starts it (ThisRule_ROBOHOLE.Main in the active
' assembly), the mode chosen on its mini toolbar, the user's picks given as CommandManager.PickAnswers, taken by the
' running pick sessions from the host's message loop (UserInterfaceManager.DoEvents), which the test pumps after Main
' returns; the assembly is saved and its parts read back from disk.
Public MustInherit Class RoboHoleSession
    Inherits StandInWorkspace

    Protected _asm As AssemblyDocument
    Protected ReadOnly _library As String

    ' The user's project ROBOHOLE.ipj in the workspace, naming its Content Center library folder, added and activated.
    Protected Sub New(folderPrefix As String)
        MyBase.New(folderPrefix)
        _library = Path.Combine(_ws, "Biblioteka CC")
        Dim ipj = Path.Combine(_ws, "ROBOHOLE.ipj")
        File.WriteAllText(ipj, "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<InventorProject><Workspace><Path>.\</Path></Workspace>" &
                               "<ContentCenterLibraryPath>.\Biblioteka CC</ContentCenterLibraryPath></InventorProject>" & vbLf)
        _app.DesignProjectManager.DesignProjects.AddExisting(ipj).Activate()
    End Sub

    ' A plate 100 x 60 mm from z0 to z1 (cm), imported as a base body and saved as <ws>\<name>, with through holes of
    ' the radius at x = 3 and 7 cm, y = 3 cm.
    Protected Function Plate(name As String, z0 As Double, z1 As Double, Optional holeRadius As Double = 0) As PartDocument
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim brep = _app.TransientBRep, tg = _app.TransientGeometry
        Dim box = tg.CreateBox()
        box.Extend(tg.CreatePoint(0, 0, z0))
        box.Extend(tg.CreatePoint(10, 6, z1))
        Dim body = brep.CreateSolidBlock(box)
        If holeRadius > 0 Then
            For Each x In {3.0, 7.0}
                brep.DoBoolean(body, brep.CreateSolidCylinderCone(tg.CreatePoint(x, 3, z0), tg.CreatePoint(x, 3, z1), holeRadius, holeRadius, holeRadius), BooleanTypeEnum.kBooleanTypeDifference)
            Next
        End If
        Import(part, body)
        part.SaveAs(Path.Combine(_ws, name), False)
        Return part
    End Function

    ' The assembly TOP.iam of the parts, each placed once where it was modelled, saved and active.
    Protected Function Assembly(ParamArray parts As PartDocument()) As ComponentOccurrence()
        _asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        Dim occs = parts.Select(Function(p) _asm.ComponentDefinition.Occurrences.Add(p.FullFileName, _app.TransientGeometry.CreateMatrix())).ToArray()
        _asm.SaveAs(Path.Combine(_ws, "TOP.iam"), False)
        _asm.Activate()
        Return occs
    End Function

    ' What the user picks on an occurrence: the proxy of the part's face or edge.
    Protected Shared Function Proxy(occ As ComponentOccurrence, entity As Object) As Object
        Dim p As Object = Nothing
        occ.CreateGeometryProxy(entity, p)
        Return p
    End Function

    Protected Shared Function Faces(part As PartDocument) As IEnumerable(Of Face)
        Return CType(part.ComponentDefinition.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)()
    End Function

    ' The plane face of the part whose normal is n (+1 / -1 along z).
    Protected Shared Function FaceZ(part As PartDocument, n As Integer) As Face
        Return Faces(part).First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z * n > 0.5)
    End Function

    ' Sketch points on the part's face, its top (1) or bottom (-1) at height z (cm), at y 3 cm and each x (cm): a hole
    ' feature's centres.
    Protected Function HoleCentres(part As PartDocument, side As Integer, z As Double, ParamArray xs As Double()) As ObjectCollection
        Dim sketch As PlanarSketch = part.ComponentDefinition.Sketches.Add(FaceZ(part, side))
        Dim pts = _app.TransientObjects.CreateObjectCollection()
        For Each x In xs
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_app.TransientGeometry.CreatePoint(x, 3, z))))
        Next
        Return pts
    End Function

    ' The walls of the part's holes, as picked on its occurrence.
    Protected Shared Function Walls(part As PartDocument, occ As ComponentOccurrence) As Object()
        Return Faces(part).Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface).Select(Function(f) Proxy(occ, f)).ToArray()
    End Function

    ' The face's edge along y (y >= 0), or else along x, as picked on the occurrence.
    Protected Shared Function EdgeAlong(occ As ComponentOccurrence, face As Face, y As Double, x As Double) As Object
        Return Proxy(occ, CType(face.Edges, IEnumerable).Cast(Of Edge)().First(
            Function(e) If(y >= 0, Math.Abs(e.Geometry.StartPoint.Y - y) + Math.Abs(e.Geometry.EndPoint.Y - y),
                                   Math.Abs(e.Geometry.StartPoint.X - x) + Math.Abs(e.Geometry.EndPoint.X - x)) < 0.0001))
    End Function

    ' The compact toolbar's dropdown item for each mode, method and POŁĄCZENIE kind button it hides.
    Private Shared ReadOnly CompactItems As New Dictionary(Of String, String) From {
        {"RH_JoinMode", "RH_MainMode:1"}, {"RH_Insert", "RH_MainMode:2"}, {"RH_Wzorce", "RH_MainMode:3"}, {"RH_Otwor", "RH_MainMode:4"}, {"RH_Fasolka", "RH_MainMode:5"},
        {"RH_Wzor1", "RH_Method:1"}, {"RH_Wzor2", "RH_Method:2"}, {"RH_Wzor3", "RH_Method:3"}, {"RH_WzorSketch", "RH_Method:4"},
        {"RH_WzGwint", "RH_JoinType:1"}, {"RH_WzPodSrube", "RH_JoinType:2"}, {"RH_WzPrzelot", "RH_JoinType:3"}, {"RH_WzWkret", "RH_JoinType:4"},
        {"RH_WzGwintFit", "RH_JoinType:5"}, {"RH_WzPodSrubeFit", "RH_JoinType:6"}, {"RH_WzPrzelotFit", "RH_JoinType:7"}}

    ' The toolbar ROBO HOLE shows.
    Protected Shared Function Toolbar(rule As ThisRule_ROBOHOLE) As Toolbar_ROBOHOLE
        Return CType(GetType(ThisRule_ROBOHOLE).GetField("miniToolBar", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(rule), Toolbar_ROBOHOLE)
    End Function

    ' The toolbar's controls set as the user sets them: "name" clicks a button (in the compact toolbar, where the mode,
    ' method and POŁĄCZENIE's kind buttons are hidden, picks its item in the dropdown shown instead), "name=True/False"
    ' ticks a check box, "name:text" picks the combo box's item ("name:n" the dropdown's n-th), "name=expr" types into a
    ' value editor; a control changed is one the mode shows at the time (a hidden one keeps what another mode left in it).
    Protected Shared Sub SetToolbar(rule As ThisRule_ROBOHOLE, ParamArray settings As String())
        Dim tb = Toolbar(rule)
        Dim named = Function(n As String) tb._toolBar.Controls.Cast(Of MiniToolbarControl)().First(Function(x) x.InternalName = n)
        For Each given In settings
            Dim setting = If(CompactItems.ContainsKey(given) AndAlso Not CBool(named(given).Visible), CompactItems(given), given)
            Dim name = setting.Split("="c, ":"c)(0)
            Dim value = setting.Substring(name.Length)
            Dim c = named(name)
            Dim shown = Sub() Assert.True(CBool(c.Visible), name & " is not shown")
            If TypeOf c Is MiniToolbarButton Then
                shown()
                CType(c, MiniToolbarButton).Click()
            ElseIf TypeOf c Is MiniToolbarCheckBox Then
                If CBool(CType(c, MiniToolbarCheckBox).Checked) <> CBool(value.Substring(1)) Then shown() : CType(c, MiniToolbarCheckBox).Click()
            ElseIf TypeOf c Is MiniToolbarDropdown Then
                shown()
                CType(c, MiniToolbarDropdown).SelectItem(CInt(value.Substring(1)))
            ElseIf TypeOf c Is MiniToolbarComboBox Then
                Dim combo = CType(c, MiniToolbarComboBox)
                Dim index = Enumerable.Range(1, combo.Count).First(Function(i) combo.Item(i).Text = value.Substring(1))
                If combo.SelectedIndex <> index Then shown()
                combo.SelectItem(index)
            Else
                shown()
                CType(c, MiniToolbarValueEditor).Change(value.Substring(1))
            End If
        Next
    End Sub

    ' ROBO HOLE started in the active assembly with the toolbar set, the picks answered in order (Nothing = Esc), then
    ' Esc on the target pick it starts again; the message loop is pumped until every answer is taken (a user asked for
    ' more than the picks given presses Esc; answers no pick takes are left after a minute), message boxes closed; then
    ' the assembly is saved.
    Protected Sub RunRoboHole(settings As String(), ParamArray picks As Object())
        Dim answers = _app.CommandManager.PickAnswers
        For Each p In picks
            answers.Enqueue(p)
        Next
        answers.Enqueue(Nothing)
        Dim rule As New ThisRule_ROBOHOLE(_app, Nothing)
        SetToolbar(rule, settings)
        Dim waiting As New System.Windows.Forms.Timer() With {.Interval = 20000}
        AddHandler waiting.Tick, Sub() answers.Enqueue(Nothing)
        JobTests.ClosingMessageBoxes(
            Sub()
                rule.Main()
                waiting.Start()
                Dim giveUp = Date.Now.AddSeconds(60)
                While answers.Count > 0 AndAlso Date.Now < giveUp
                    _app.UserInterfaceManager.DoEvents()
                    Threading.Thread.Sleep(5)
                End While
                waiting.Stop()
            End Sub)
        _asm.Save()
    End Sub

    ' The part as saved: opened from its file by a new session.
    Protected Shared Function Reopened(part As PartDocument) As PartDocument
        Return CType(New Inventor.Application().Documents.Open(part.FullFileName, False), PartDocument)
    End Function

    ' A family's template part: a shank Ø8 x 20 mm.
    Protected Function Shank() As PartDocument
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject, "", False), PartDocument)
        Import(part, _app.TransientBRep.CreateSolidCylinderCone(_app.TransientGeometry.CreatePoint(0, 0, 0), _app.TransientGeometry.CreatePoint(0, 0, 2), 0.4, 0.4, 0.4))
        Return part
    End Function

    ' The family as a file of the project's Content Center library (under the category, if one is given; its template
    ' the shank saved beside it), and its binding as a row of the binding editor's grid (a new row is a screw; the grid
    ' has no family internal name), saved by the editor's OK.
    Protected Sub BoundFamily(category As String, family As String, internalName As String, columns As String(), rows As IEnumerable(Of Object()),
                              bindingName As String, primaryColumn As String, lengthColumn As String, profile As String)
        FastenerBindingHelpers.SaveBindingList(_app, {FamilyRow(category, family, internalName, columns, rows, bindingName, primaryColumn, lengthColumn, profile)})
    End Sub

    ' The family's file in the library and its binding row as the editor's grid holds it (a screw unless the kind is given).
    Protected Function FamilyRow(category As String, family As String, internalName As String, columns As String(), rows As IEnumerable(Of Object()),
                                 bindingName As String, primaryColumn As String, lengthColumn As String, profile As String,
                                 Optional kind As String = "Screw") As FastenerBindingRow
        Directory.CreateDirectory(_library)
        Dim template = Shank()
        template.SaveAs(Path.Combine(_library, family & ".ipt"), False)
        template.Close()
        File.WriteAllText(Path.Combine(_library, family & ".json"), New JObject From {
            {"Category", category}, {"DisplayName", family}, {"InternalName", internalName}, {"Template", family & ".ipt"},
            {"Columns", New JArray(columns)}, {"Rows", New JArray(rows.Select(Function(r) New JArray(r)))}}.ToString())
        Dim row As New FastenerBindingRow With {.Kind = kind}
        row.DisplayName = bindingName
        row.FamilyDisplayName = family
        row.FamilyFullPath = If(category = "", "", category & "\") & family
        row.PrimaryColumnName = primaryColumn
        row.LengthColumnName = lengthColumn
        row.InsertiMateName = "iInsert"
        row.ScrewProfile = profile
        Return row
    End Function

    ' The screws placed: the catalogue row's member file of each, read from the saved assembly, and the part whose hole
    ' edge each is inserted on by its one constraint (the stand-in's file keeps only the constraints' names).
    Protected Function Screws() As List(Of String)
        Dim asm = CType(New Inventor.Application().Documents.Open(_asm.FullFileName, False), AssemblyDocument)
        Dim occs = DirectCast(asm.ComponentDefinition.Occurrences, IEnumerable).Cast(Of ComponentOccurrence)()
        Dim members = occs.Where(Function(o) CStr(o.Definition.Document.FullFileName).Contains("Content Center Files")).ToList()
        Dim constraints = DirectCast(_asm.ComponentDefinition.Constraints, IEnumerable).Cast(Of InsertConstraint)().ToList()
        Return members.Select(Function(o) Path.GetFileName(CStr(o.Definition.Document.FullFileName)) & " @ " & CStr(constraints.Single(
                                  Function(c) CStr(c.EntityTwo.ContainingOccurrence.Name) = CStr(o.Name)).EntityOne.ContainingOccurrence.Name)).ToList()
    End Function

    ' The circular edge of the part's hole at x (cm) lying at height z (cm), as picked on the occurrence.
    Protected Shared Function HoleEdge(occ As ComponentOccurrence, part As PartDocument, x As Double, z As Double) As Object
        Return Proxy(occ, Faces(part).SelectMany(Function(f) CType(f.Edges, IEnumerable).Cast(Of Edge)()).First(
            Function(e) TypeOf e.Geometry Is Circle AndAlso Math.Abs(e.Geometry.Center.X - x) < 0.0001 AndAlso Math.Abs(e.Geometry.Center.Z - z) < 0.0001))
    End Function

    Protected Shared Function Holes(part As PartDocument) As List(Of HoleFeature)
        Return DirectCast(part.ComponentDefinition.Features.HoleFeatures, IEnumerable).Cast(Of HoleFeature)().ToList()
    End Function

    ' ISO 4762 socket screws M8 x 10..50 mm in the category Łączniki, bound as the screw.
    Protected Sub SocketScrews()
        BoundFamily("Łączniki", "ISO 4762", "ISO4762", {"THREAD", "LENGTH"}, {10, 16, 20, 25, 30, 40, 50}.Select(Function(length) New Object() {"M8x1.25", length}),
                    "ŚRUBA ISO 4762", "THREAD", "LENGTH", "SocketHead")
    End Sub

    ' Each hole's walls in the part: thread or diameter (mm), and the wall's axis at x, y (mm).
    Protected Shared Function HoleWalls(part As PartDocument) As List(Of String)
        Dim walls As New List(Of String)
        For Each h As HoleFeature In DirectCast(part.ComponentDefinition.Features.HoleFeatures, IEnumerable)
            For Each f As Face In DirectCast(h.Faces, IEnumerable).Cast(Of Face)().Where(Function(x) x.SurfaceType = SurfaceTypeEnum.kCylinderSurface)
                walls.Add(String.Format(CultureInfo.InvariantCulture, "{0} {1:0.#},{2:0.#}",
                    If(CBool(h.Tapped), h.TapInfo.ThreadDesignation, "Ø" & (CDbl(h.HoleDiameter.Value) * 10).ToString(CultureInfo.InvariantCulture)),
                    f.Geometry.BasePoint.X * 10, f.Geometry.BasePoint.Y * 10))
            Next
        Next
        walls.Sort()
        Return walls
    End Function
End Class

Public Class HoleRuleTests
    Inherits RoboHoleSession

    Public Sub New()
        MyBase.New("evtavo-robohole-")
    End Sub

    ' OTWORY NOWE, METODA OFFSETU on the top face of a plate 100 x 60 x 20 mm, its four edges picked: M8 through the
    ' corners 10 mm in, Ø8 H7 dowel holes midway along the long sides.
    <Fact>
    Public Sub OffsetPatternFromTheToolbar()
        Dim part = Plate("P.ipt", 0, 2)
        OffsetPattern(part, "RH_WzThrough=True", "RH_WzScrewSize:M8", "RH_WzDowels=True", "RH_WzDowelSize:Ø8 H7", "RH_WzOffset=10 mm")

        Assert.Equal({"M8x1.25 10,10", "M8x1.25 10,50", "M8x1.25 90,10", "M8x1.25 90,50", "Ø8 50,10", "Ø8 50,50"}, HoleWalls(Reopened(part)))
    End Sub

    ' The same with PRZEJŚCIOWY off on a plate 50 mm thick, the limits window's "Dodatkowe wiercenie pod gwintownik"
    ' set to 5 mm and saved by its OK: choosing M10 fills ↓GWINT from the limits (AutoTapDepthFactor 3 x D = 30 mm, not
    ' the 28 mm it showed): the four blind M10 threads 15 mm in from the edges are that deep, drilled 5 mm further.
    <Fact>
    Public Sub BlindThreadTakesTheLimitsDepth()
        Dim limits = RoboHoleLimitPolicy.GetCurrentValues()
        limits("ThreadBlindExtraDrillMm") = 5.0
        RoboHoleLimitPolicy.SaveValues(limits)
        RoboHoleLimitPolicy.Reload()
        Try
            Dim part = Plate("P.ipt", 0, 5)
            OffsetPattern(part, "RH_WzThrough=False", "RH_WzScrewSize:M10", "RH_WzDowels=False", "RH_WzOffset=15 mm")

            Assert.Equal({"M10x1.5 15,15", "M10x1.5 15,45", "M10x1.5 85,15", "M10x1.5 85,45"}, HoleWalls(Reopened(part)))
            Dim tap = Holes(Reopened(part)).Single()
            Assert.False(CBool(tap.TapInfo.FullThreadDepth))
            Assert.Equal(3.0, CDbl(tap.TapInfo.ThreadDepth.Value), 6)
            Assert.Equal(3.5, CDbl(tap.Extent.Distance.Value), 6)
        Finally
            RoboHoleLimitPolicy.ResetToDefaults()
        End Try
    End Sub

    ' OTWORY NOWE, METODA OFFSETU, GWINT with the settings given, on the part's top face, its four edges picked.
    Private Sub OffsetPattern(part As PartDocument, ParamArray settings As String())
        Dim occ = Assembly(part).Single()
        Dim top = FaceZ(part, 1)
        Dim edge = Function(y As Double, x As Double) EdgeAlong(occ, top, y, x)
        RunRoboHole({"RH_Wzorce", "RH_Wzor1", "RH_WzGwint"}.Concat(settings).ToArray(), Proxy(occ, top), edge(0, -1), edge(-1, 10), edge(6, -1), edge(-1, 0))
    End Sub

    ' POŁĄCZENIE, GWINT with the socket IMBUS, METODA CENTERLINE: plate A (z 20..30 mm) on plate B (z 0..20 mm), A's
    ' top face picked, then B's far face, where the screws go in: four holes on the long centre line (PITCH 30 / 70 mm),
    ' M8 threads through A (the first pick), Ø9 clearance holes through B, counterbored Ø15 x 8.5 from its far side, and
    ' in each the socket screw of the catalogue row the join's length window takes (30 mm), its head in B's counterbore.
    <Fact>
    Public Sub JoinDrillsThroughBothPartsAndInsertsTheScrews()
        SocketScrews()
        Dim a = Plate("A.ipt", 2, 3)
        Dim b = Plate("B.ipt", 0, 2)
        Dim occs = Assembly(a, b)

        RunRoboHole({"RH_JoinMode", "RH_Wzor2", "RH_WzGwint", "RH_WzGniazdo:IMBUS", "RH_WzThrough=True", "RH_WzScrewSize:M8", "RH_WzDowels=False",
                     "RH_WzHoleCount:4", "RH_WzAutoPitch=False", "RH_WzPitch1=30 mm", "RH_WzPitch2=70 mm"},
                    Proxy(occs(0), FaceZ(a, 1)), Proxy(occs(1), FaceZ(b, -1)))

        Assert.Equal({"M8x1.25 15,30", "M8x1.25 35,30", "M8x1.25 65,30", "M8x1.25 85,30"}, HoleWalls(Reopened(a)))
        Assert.Equal({"Ø9 15,30", "Ø9 15,30", "Ø9 35,30", "Ø9 35,30", "Ø9 65,30", "Ø9 65,30", "Ø9 85,30", "Ø9 85,30"}, HoleWalls(Reopened(b)))
        Assert.Equal({8.5, 8.5, 8.5, 8.5}, Faces(Reopened(b)).Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface AndAlso f.Geometry.Radius > 0.7).
                                            Select(Function(f) Math.Round(f.Evaluator.RangeBox.MaxPoint.Z * 10, 6)))
        Assert.Equal(Enumerable.Repeat("ISO 4762 M8x1.25 30.ipt @ B:1", 4), Screws())
    End Sub

End Class
