Imports System.Reflection
Imports Inventor

' ROBO INSERT (job 14): ThisRule_ROBOINSERT.Start puts a picked fastener into each picked hole of an
' assembly. Start passes WPF colours to the spinner and opens ROBO_INSERT_OKNO, so the tests run the steps
' Start runs between its spinner calls, in its order, with the window's answer (axes, offset) given as the
' arguments Start passes on.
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
        Dim brep = _app.TransientBRep, tg = _app.TransientGeometry, box = tg.CreateBox()
        box.Extend(tg.CreatePoint(0, 0, 0)) : box.Extend(tg.CreatePoint(10, 6, 1))
        Dim body = brep.CreateSolidBlock(box)
        For Each x In {2.0, 5.0, 8.0}
            brep.DoBoolean(body, brep.CreateSolidCylinderCone(tg.CreatePoint(x, 3, 0), tg.CreatePoint(x, 3, 1), 0.42, 0.42, 0.42), BooleanTypeEnum.kBooleanTypeDifference)
        Next
        Import(plate, body)
        plate.SaveAs(Path.Combine(_ws, "PLYTA.ipt"), False)
        Dim screw = _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
        Import(screw, brep.CreateSolidCylinderCone(tg.CreatePoint(0, 0, 0), tg.CreatePoint(0, 0, 2), 0.4, 0.4, 0.4))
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

    ' Start's steps up to its window: the NORMALIA folder, the holes, the pattern and its insert into the first.
    Private Function UpToTheWindow(answers As IEnumerable(Of Object)) As Object()
        For Each answer In answers
            _app.CommandManager.PickAnswers.Enqueue(answer)
        Next
        Dim folder As Object() = {_asm, Nothing, Nothing}
        Run("PrzygotujFolder", folder)
        Dim picked = Run("PickCircularEdgesMulti", _asm)
        Dim pattern = CType(Run("WybierzWzorzec"), EdgeProxy)
        If pattern Is Nothing Then Return {picked, Nothing}
        Dim steps As Object() = {_asm, _asm.ComponentDefinition, picked, pattern.ContainingOccurrence, pattern.NativeObject, True, folder(1), folder(2), Nothing, Nothing, Nothing}
        Run("WstawWzorzec", steps)
        Return steps
    End Function

    Private Function Folders(asm As AssemblyDocument) As IEnumerable(Of BrowserFolder)
        Return CType(asm.BrowserPanes, BrowserPanes).ActivePane.TopNode.BrowserFolders.Cast(Of BrowserFolder)()
    End Function

    ' Three holes picked (one twice, ESC ends), then the screw's edge as pattern: Start's steps put the pattern
    ' into the first hole, zoom onto it, and after the window (axes aligned, 4 mm) put a copy of the screw
    ' into each further hole: an insert constraint of the hole's edge and the copy's edge, with the window's
    ' axes and offset, every fastener in the model pane's NORMALIA folder, which the saved assembly keeps with
    ' the three screws and their constraints; the transaction ends. (Where a screw stands is the constraint
    ' solver's, which the stand-in has not.)
    <Fact>
    Public Sub InsertFillsEveryPickedHole()
        Dim holes = {CircleAt(_plate, 2), CircleAt(_plate, 5), CircleAt(_plate, 8)}
        Dim s = UpToTheWindow({holes(0), holes(1), holes(0), holes(2), Nothing, CircleAt(_screw, 0)})
        Dim cam = _app.ActiveView.Camera
        Dim w, h As Double
        cam.GetExtents(w, h)
        Assert.Equal({3.0, 4.0, 6.0, 3.0, 4.0, 7.0}, {cam.Target.X, cam.Target.Y, cam.Target.Z, cam.Eye.X, cam.Eye.Y, cam.Eye.Z})
        ' The view is the margin (2.5) times the pattern's largest side high, and widened by the view's aspect.
        Dim box = _screw.RangeBox
        Dim side = Math.Max(box.MaxPoint.X - box.MinPoint.X, Math.Max(box.MaxPoint.Y - box.MinPoint.Y, box.MaxPoint.Z - box.MinPoint.Z))
        Assert.Equal({2.5 * side * CDbl(_app.ActiveView.Width) / CDbl(_app.ActiveView.Height), 2.5 * side}, {w, h})

        Run("WstawReszte", s(0), s(1), s(2), s(3), s(4), s(9), s(10), False, 4.0, s(6), s(7), s(8))

        Dim def = _asm.ComponentDefinition
        Assert.Equal(holes, CType(s(2), List(Of EdgeProxy)).ToArray())
        Assert.Same(_screw, s(3))
        Dim fasteners = def.Occurrences.Cast(Of ComponentOccurrence)().Where(Function(o) o IsNot _plate).ToList()
        Dim inserts = def.Constraints.Cast(Of InsertConstraint)().ToList()
        Assert.Equal(3, inserts.Count)
        For j = 0 To 2
            Dim other = CType(inserts(j).EntityTwo, EdgeProxy)
            Assert.Same(holes(j), inserts(j).EntityOne)
            Assert.Same(fasteners(j), other.ContainingOccurrence)
            Assert.Same(s(4), other.NativeObject)
            Assert.False(inserts(j).AxesOpposed)
            Assert.Equal(0.4, CDbl(inserts(j).Distance.Value), 9)
        Next
        Assert.Equal(TransactionStateEnum.kDoneState, CType(s(8), Transaction).State)
        _asm.SaveAs(Path.Combine(_ws, "ZESPOL.iam"), False)
        Dim reopened = CType(New Inventor.Application().Documents.Open(_asm.FullFileName), AssemblyDocument)
        Dim occs = reopened.ComponentDefinition.Occurrences.Cast(Of ComponentOccurrence)().Skip(1).ToList()
        Assert.Equal(3, reopened.ComponentDefinition.Constraints.Count)
        Assert.Equal(Enumerable.Repeat("SRUBA M8.ipt", 3), occs.Select(Function(o) IO.Path.GetFileName(CStr(o.Definition.Document.FullFileName))))
        Dim kept = Folders(reopened).Single()
        Assert.Equal("NORMALIA", kept.Name)
        Assert.Equal(fasteners.Select(Function(o) o.Name), kept.BrowserNodes.Cast(Of BrowserNode)().Select(Function(n) CType(n.NativeObject, ComponentOccurrence).Name))
    End Sub

    ' A folder the user made is found whatever its case, and the pattern goes into it; no other is made.
    <Fact>
    Public Sub ExistingFolderIsFoundNotMadeAgain()
        Dim existing = CType(_asm.BrowserPanes, BrowserPanes).ActivePane.AddBrowserFolder("Normalia")

        Dim s = UpToTheWindow({CircleAt(_plate, 2), Nothing, CircleAt(_screw, 0)})

        Assert.Same(existing, s(7))
        Assert.Same(_screw, Folders(_asm).Single().BrowserNodes.Cast(Of BrowserNode)().Single().NativeObject)
    End Sub

    ' A pick that is no edge proxy is passed over among the holes and refused as the pattern, so Start stops
    ' before its transaction.
    <Fact>
    Public Sub PicksThatAreNoEdgesAreRefused()
        Dim hole = CircleAt(_plate, 2)

        Dim s = UpToTheWindow({hole, _plate, Nothing, _plate})

        Assert.Equal({hole}, CType(s(0), List(Of EdgeProxy)).ToArray())
        Assert.Null(s(1))
    End Sub
End Class
