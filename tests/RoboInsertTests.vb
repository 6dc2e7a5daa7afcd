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

    Public Sub New()
        Directory.CreateDirectory(_ws)
        ' The plate: 100 x 60 x 10 mm with three through holes of 8.4 mm; the screw: a cylinder of 8 x 20 mm.
        Dim plate = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        Dim brep = _app.TransientBRep, box = _app.TransientGeometry.CreateBox()
        box.Extend(New Point(0, 0, 0)) : box.Extend(New Point(10, 6, 1))
        Dim body = brep.CreateSolidBlock(box)
        For Each x In {2.0, 5.0, 8.0}
            brep.DoBoolean(body, brep.CreateSolidCylinderCone(New Point(x, 3, 0), New Point(x, 3, 1), 0.42, 0.42, 0.42), BooleanTypeEnum.kBooleanTypeDifference)
        Next
        Import(plate, body)
        plate.SaveAs(Path.Combine(_ws, "PLYTA.ipt"), False)
        Dim screw = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        Import(screw, brep.CreateSolidCylinderCone(New Point(0, 0, 0), New Point(0, 0, 2), 0.4, 0.4, 0.4))
        screw.SaveAs(Path.Combine(_ws, "SRUBA M8.ipt"), False)
        _asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        _asm.Activate()
        Dim occs = _asm.ComponentDefinition.Occurrences
        _plate = occs.Add(plate.FullFileName, Nothing)
        Dim at As Matrix = _app.TransientGeometry.CreateMatrix()
        at.SetTranslation(_app.TransientGeometry.CreateVector(3, 4, 5))
        _screw = occs.Add(screw.FullFileName, at)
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

    ' A circle of the occurrence's hole or shaft at x, picked in the assembly.
    Private Shared Function CircleAt(occ As ComponentOccurrence, x As Double) As EdgeProxy
        Dim body = CType(CType(occ.Definition, PartComponentDefinition).SurfaceBodies(1), SurfaceBody)
        Dim edge = CType(body.Edges, IEnumerable).Cast(Of Edge)().Last(Function(e) TypeOf e.Geometry Is Circle AndAlso Math.Abs(CType(e.Geometry, Circle).Center.X - x) < 0.000001)
        Dim proxy As Object = Nothing
        occ.CreateGeometryProxy(edge, proxy)
        Return CType(proxy, EdgeProxy)
    End Function

    Private Function Folders(asm As AssemblyDocument) As IEnumerable(Of BrowserFolder)
        Return CType(asm.BrowserPanes, BrowserPanes).ActivePane.TopNode.BrowserFolders.Cast(Of BrowserFolder)()
    End Function

    ' Three holes picked (one twice, ESC ends), then the screw's edge as pattern: Start's steps put the pattern
    ' into the first hole, zoom onto it, and put (WstawKopie) a copy of the screw, placed where the pattern
    ' stands, into each further hole, all with the window's axes and offset, and every fastener into the
    ' model pane's NORMALIA folder, which the saved assembly keeps.
    <Fact>
    Public Sub InsertFillsEveryPickedHole()
        Dim def = _asm.ComponentDefinition
        Dim holes = {CircleAt(_plate, 2), CircleAt(_plate, 5), CircleAt(_plate, 8)}
        For Each answer In {holes(0), holes(1), holes(0), holes(2), Nothing, CircleAt(_screw, 0)}
            _app.CommandManager.PickAnswers.Enqueue(answer)
        Next
        Dim pane = CType(Run("GetModelBrowserPane", _asm), BrowserPane)
        Dim folder = CType(Run("GetOrCreateFolder", pane, "NORMALIA"), BrowserFolder)
        Dim picked = CType(Run("PickCircularEdgesMulti", _asm), List(Of EdgeProxy))
        Dim pattern = CType(Run("PickCircularEdgeSingle", "wzorzec"), EdgeProxy)
        Dim patternOcc As ComponentOccurrence = pattern.ContainingOccurrence
        Dim nativeEdge As Edge = pattern.NativeObject
        Run("AddInsert", def, picked(0), Run("CreateEdgeProxyForOccurrence", patternOcc, nativeEdge), True, 0.0)
        Run("AddOccurrenceToFolder", pane, folder, patternOcc)
        Run("ZoomToOccurrence", patternOcc, 2.5)
        ' The window answers: axes aligned, 4 mm.
        Dim offCm = CDbl(Run("MmToInternalLength", _asm, 4.0))
        def.Constraints(1).Delete()
        Run("AddInsert", def, picked(0), Run("CreateEdgeProxyForOccurrence", patternOcc, nativeEdge), False, offCm)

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
            Assert.Same(nativeEdge, other.NativeObject)
            Assert.False(CBool(inserts(j).GetValue("AxesOpposed")))
            Assert.Equal(0.4, CDbl(inserts(j).GetValue("Distance")), 9)
            Assert.Equal(5.0, fasteners(j).Transformation.Cell(3, 4), 9)
        Next
        Dim cam = _app.ActiveView.Camera
        Assert.Equal({3.0, 4.0, 6.0}, {cam.Target.X, cam.Target.Y, cam.Target.Z})
        _asm.SaveAs(Path.Combine(_ws, "ZESPOL.iam"), False)
        Dim reopened = CType(New Inventor.Application().Documents.Open(_asm.FullFileName), AssemblyDocument)
        Dim kept = Folders(reopened).Single()
        Assert.Equal("NORMALIA", kept.Name)
        Assert.Equal(fasteners.Select(Function(o) o.Name), kept.BrowserNodes.Cast(Of BrowserNode)().Select(Function(n) CType(n.NativeObject, ComponentOccurrence).Name))
    End Sub

    ' A folder the user made is found whatever its case and not made twice.
    <Fact>
    Public Sub ExistingFolderIsFoundNotMadeAgain()
        Dim pane = CType(_asm.BrowserPanes, BrowserPanes).ActivePane
        Dim existing = pane.AddBrowserFolder("Normalia")

        Assert.Same(pane, Run("GetModelBrowserPane", _asm))
        Assert.Same(existing, Run("GetOrCreateFolder", pane, "NORMALIA"))
        Assert.Single(Folders(_asm))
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

    ' The view is centred on the occurrence's box with its direction and distance kept, and sized to the margin
    ' times the box's largest side, widened by the view's aspect (an occurrence without bodies gets a 1-unit view).
    <Fact>
    Public Sub ZoomCentresOnThePatternAndSizesByItsLargestSide()
        Dim cam = _app.ActiveView.Camera
        cam.Eye = New Point(0, 0, 10)
        Dim aspect = CDbl(_app.ActiveView.Width) / CDbl(_app.ActiveView.Height)
        Dim w, h As Double

        Run("ZoomToOccurrence", _screw, 2.5)

        Assert.Equal({3.0, 4.0, 6.0}, {cam.Target.X, cam.Target.Y, cam.Target.Z})
        Assert.Equal({3.0, 4.0, 16.0}, {cam.Eye.X, cam.Eye.Y, cam.Eye.Z})
        Dim box = _screw.RangeBox
        Dim side = Math.Max(box.MaxPoint.X - box.MinPoint.X, Math.Max(box.MaxPoint.Y - box.MinPoint.Y, box.MaxPoint.Z - box.MinPoint.Z))
        cam.GetExtents(w, h)
        Assert.Equal({2.5 * side * aspect, 2.5 * side}, {w, h})

        Dim empty = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        empty.SaveAs(Path.Combine(_ws, "PUSTA.ipt"), False)
        _asm.Activate()
        Run("ZoomToOccurrence", _asm.ComponentDefinition.Occurrences.Add(empty.FullFileName, Nothing), 2.5)
        cam.GetExtents(w, h)
        Assert.Equal({2.5 * aspect, 2.5}, {w, h})
    End Sub
End Class
