Imports System.Reflection
Imports Inventor

' ROBO INSERT (job 14): ThisRule_ROBOINSERT.Start puts a picked fastener into each picked hole of an
' assembly. Start passes WPF colours to the spinner and opens ROBO_INSERT_OKNO, so the tests run the steps
' beneath it, with the window's answer (axes, offset) given directly.
Public Class RoboInsertTests
    Implements IDisposable

    Private ReadOnly _ws As String = Path.Combine(Path.GetTempPath(), "evtavo-insert-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _app As New Inventor.Application()
    Private ReadOnly _asm As AssemblyDocument
    Private ReadOnly _plate As ComponentOccurrence
    Private ReadOnly _screw As ComponentOccurrence
    Private ReadOnly _rule As ThisRule_ROBOINSERT
    Private ReadOnly _folders As New StubCollection()
    Private ReadOnly _pane As New BrowserPane()

    Public Sub New()
        Directory.CreateDirectory(_ws)
        Dim plate = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        plate.SaveAs(Path.Combine(_ws, "PLYTA.ipt"), False)
        Dim screw = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        screw.SaveAs(Path.Combine(_ws, "SRUBA M8.ipt"), False)
        _asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        _app.ActiveDocument = _asm
        Dim occs = _asm.ComponentDefinition.Occurrences
        _plate = occs.Add(plate.FullFileName, Nothing)
        Dim at As Matrix = _app.TransientGeometry.CreateMatrix()
        at.SetTranslation(_app.TransientGeometry.CreateVector(3, 4, 5))
        _screw = occs.Add(screw.FullFileName, at)

        ' The model pane: its top node's folders, a new folder added there, each occurrence's own node.
        Dim top As New BrowserNode()
        top.SetValue("BrowserFolders", _folders)
        _pane.TopNode = top
        _pane.SetValue("AddBrowserFolder", New Func(Of Object(), Object)(
            Function(a) _folders.AddItem(New BrowserFolder() With {.Name = a(0), .BrowserNodes = New StubCollection()})))
        Dim nodes As New Dictionary(Of Object, BrowserNode)
        _pane.SetValue("GetBrowserNodeFromObject", New Func(Of Object(), Object)(
            Function(a)
                If Not nodes.ContainsKey(a(0)) Then nodes(a(0)) = New BrowserNode()
                Return nodes(a(0))
            End Function))
        _asm.BrowserPanes = New BrowserPanes() With {.ActivePane = _pane}

        _rule = New ThisRule_ROBOINSERT(_app)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : Directory.Delete(_ws, True) : Catch : End Try
    End Sub

    Private Function Run(name As String, ParamArray args As Object()) As Object
        Dim m = GetType(ThisRule_ROBOINSERT).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic)
        Try
            Return m.Invoke(_rule, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Private Function HoleEdge() As EdgeProxy
        Return New EdgeProxy() With {.ContainingOccurrence = _plate, .NativeObject = New Edge()}
    End Function

    ' A folder's nodes get what Add puts in them.
    Private Shared Function Holding(folder As BrowserFolder) As List(Of Object)
        Dim held As New List(Of Object)
        folder.SetValue("Add", New Func(Of Object(), Object)(Function(a)
                                                                  held.Add(a(0))
                                                                  Return Nothing
                                                              End Function))
        Return held
    End Function

    ' Three holes picked (one twice, ESC ends), then the screw's edge as pattern: Start's steps put the pattern
    ' into the first hole and (WstawKopie) a copy of the screw, placed where the pattern stands, into each
    ' further hole, all with the window's axes and offset, and every fastener into the NORMALIA folder.
    <Fact>
    Public Sub InsertFillsEveryPickedHole()
        Dim def = _asm.ComponentDefinition
        Dim holes = {HoleEdge(), HoleEdge(), HoleEdge()}
        Dim screwEdge As New Edge()
        Dim patternPick As Object = Nothing
        _screw.CreateGeometryProxy(screwEdge, patternPick)
        For Each answer In {holes(0), holes(1), holes(0), holes(2), Nothing, patternPick}
            _app.CommandManager.PickAnswers.Enqueue(answer)
        Next
        Dim pane = CType(Run("GetModelBrowserPane", _asm), BrowserPane)
        Dim folder = CType(Run("GetOrCreateFolder", pane, "NORMALIA"), BrowserFolder)
        Dim held = Holding(folder)
        Dim picked = CType(Run("PickCircularEdgesMulti", _asm), List(Of EdgeProxy))
        Dim pattern = CType(Run("PickCircularEdgeSingle", "wzorzec"), EdgeProxy)
        Dim patternOcc As ComponentOccurrence = pattern.ContainingOccurrence
        Dim nativeEdge As Edge = pattern.NativeObject
        ' The window answers: axes aligned, 4 mm.
        Dim offCm = CDbl(Run("MmToInternalLength", _asm, 4.0))
        Run("AddInsert", def, picked(0), Run("CreateEdgeProxyForOccurrence", patternOcc, nativeEdge), False, offCm)
        Run("AddOccurrenceToFolder", pane, folder, patternOcc)

        Run("WstawKopie", def, picked, patternOcc, nativeEdge, False, offCm, pane, folder)

        Assert.Equal(holes, picked.ToArray())
        Assert.Same(_screw, patternOcc)
        Assert.Equal(4, def.Occurrences.Count)
        Dim fasteners = def.Occurrences.Cast(Of ComponentOccurrence)().Where(Function(o) o IsNot _plate).ToList()
        Dim inserts = def.Constraints.Cast(Of InsertConstraint)().ToList()
        Assert.Equal(3, inserts.Count)
        For j = 0 To 2
            Dim other = CType(inserts(j).GetValue("EntityTwo"), EdgeProxy)
            Assert.Same(holes(j), inserts(j).GetValue("EntityOne"))
            Assert.Same(fasteners(j), other.ContainingOccurrence)
            Assert.Same(screwEdge, other.NativeObject)
            Assert.False(CBool(inserts(j).GetValue("AxesOpposed")))
            Assert.Equal(0.4, CDbl(inserts(j).GetValue("Distance")), 9)
            Assert.Equal(5.0, fasteners(j).Transformation.Cell(3, 4), 9)
        Next
        Assert.Equal({"NORMALIA"}, _folders.Cast(Of BrowserFolder)().Select(Function(f) CStr(f.Name)))
        Assert.Equal(3, held.Distinct().Count())
    End Sub

    ' Without an active pane the model pane is the first with a top node that takes a probe folder (deleted
    ' at once); NORMALIA is found whatever its case and not made twice, and a pane without a top node gives
    ' no folder, so the fasteners are inserted ungrouped.
    <Fact>
    Public Sub ModelPaneAndFolderAreFoundBeforeAnyIsMade()
        Dim bare As New BrowserPane()
        Dim probeDeleted = False
        _pane.SetValue("AddBrowserFolder", New Func(Of Object(), Object)(
            Function(a)
                Dim f As New BrowserFolder() With {.Name = a(0)}
                f.SetValue("Delete", New Func(Of Object(), Object)(Function(d)
                                                                        probeDeleted = True
                                                                        Return Nothing
                                                                    End Function))
                Return f
            End Function))
        Dim panes As New BrowserPanes()
        panes.AddItem(bare)
        panes.AddItem(_pane)
        _asm.BrowserPanes = panes

        Assert.Same(_pane, Run("GetModelBrowserPane", _asm))
        Assert.True(probeDeleted)

        Dim existing = CType(_folders.AddItem(New BrowserFolder() With {.Name = "Normalia"}), BrowserFolder)
        Assert.Same(existing, Run("GetOrCreateFolder", _pane, "NORMALIA"))
        Assert.Equal(1, _folders.Count)
        Assert.Null(Run("GetOrCreateFolder", bare, "NORMALIA"))
    End Sub

    ' A pattern pick that is no edge proxy counts as none; an edge that cannot be proxied into an occurrence
    ' throws, so Start aborts its transaction; lengths fall back to centimetres when the units cannot answer.
    <Fact>
    Public Sub RefusedPatternAndUnitFallback()
        _app.CommandManager.PickAnswers.Enqueue(_plate)
        Assert.Null(Run("PickCircularEdgeSingle", "wzorzec"))

        Assert.Throws(Of Exception)(Sub() Run("CreateEdgeProxyForOccurrence", _screw, Nothing))

        Assert.Equal(1.0, CDbl(Run("MmToInternalLength", Nothing, 10.0)), 9)
        Assert.Equal(0.25, CDbl(Run("MmToInternalLength", _asm, 2.5)), 9)
    End Sub
    ' The view is centred on the pattern with its direction and distance kept, and sized to the margin times
    ' the box's largest side, widened by the view's aspect (a flat box still gets a 1-unit view).
    <Fact>
    Public Sub ZoomCentresOnThePatternAndSizesByItsLargestSide()
        Dim tg = _app.TransientGeometry
        Dim cam As New Camera() With {.Target = tg.CreatePoint(0, 0, 0), .Eye = tg.CreatePoint(0, 0, 10)}
        Dim extents As New List(Of Double())
        cam.SetValue("SetExtents", New Func(Of Object(), Object)(Function(a)
                                                                     extents.Add({CDbl(a(0)), CDbl(a(1))})
                                                                     Return Nothing
                                                                 End Function))
        Dim view As New View() With {.Width = 300, .Height = 200}
        view.SetValue("Camera", cam)
        _app.ActiveView = view
        Dim box = tg.CreateBox()
        box.MinPoint = tg.CreatePoint(0, 0, 0)
        box.MaxPoint = tg.CreatePoint(2, 4, 6)
        _screw.RangeBox = box

        Run("ZoomToOccurrence", _screw, 2.5)

        Assert.Equal({1.0, 2.0, 3.0}, {cam.Target.X, cam.Target.Y, cam.Target.Z})
        Assert.Equal({1.0, 2.0, 13.0}, {cam.Eye.X, cam.Eye.Y, cam.Eye.Z})
        Assert.Equal({22.5, 15.0}, extents(0))

        box.MaxPoint = tg.CreatePoint(0, 0, 0)
        Run("ZoomToOccurrence", _screw, 2.5)
        Assert.Equal({3.75, 2.5}, extents(1))
    End Sub
End Class
