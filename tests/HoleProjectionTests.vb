Imports System.Reflection
Imports Inventor

' ROBO HOLE, OTWORY RZUTY (issue 20): a target face picked on one plate, the holes of the plate lying on
' it as sources, run through the operation dispatcher's steps as RunExecuteOperationForFace joins them
' (request from the toolbar, associative setting, context, projection). The source picks are given as
' CollectSourceInputs leaves them: the stand-in's faces have no EdgeLoops for the pick's checks. The
' projection inserts (GWINT, POD ŚRUBĘ) take their screws from a family the test puts in the stand-in's
' Content Center, bound in the settings as the settings window writes it.
Public Class HoleProjectionTests
    Inherits RoboHoleSession

    Private ReadOnly _rule As ThisRule_ROBOHOLE
    Private ReadOnly _target As PartDocument
    Private _source As PartDocument

    Public Sub New()
        MyBase.New("evtavo-projection-")
        _target = Plate("B.ipt", 0, 2)
        _asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        _asm.SaveAs(IO.Path.Combine(_ws, "TOP.iam"), False)
        _rule = New ThisRule_ROBOHOLE(_app, Nothing)
    End Sub

    Private Function Run(name As String, ParamArray args As Object()) As Object
        Return GetType(ThisRule_ROBOHOLE).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(_rule, args)
    End Function

    Private Sub SetField(name As String, value As Object)
        GetType(ThisRule_ROBOHOLE).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(_rule, value)
    End Sub

    ' The toolbar of the rule's session: its named buttons and check boxes clicked, as the user does.
    Private Sub Click(ParamArray names As String())
        Dim tb = CType(GetType(ThisRule_ROBOHOLE).GetField("miniToolBar", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(_rule), Toolbar_ROBOHOLE)
        For Each name In names
            Dim c = tb._toolBar.Controls.Cast(Of StubObject)().First(Function(x) CStr(x.GetValue("InternalName")) = name)
            CallByName(c, "Click", CallType.Method)
        Next
    End Sub

    ' The source plate (holes of the radius) on the target's top face, and the context of the operation on that face (or
    ' on the target's far face) with the source hole walls picked: the dispatcher's steps up to the mode's execution.
    Private Function PickedOperation(holeRadius As Double, Optional farFace As Boolean = False, Optional counterbores As Boolean = False) As Object
        _source = Plate("A.ipt", 2, 3, holeRadius)
        If counterbores Then FittedSeats(_source)
        Dim occs = _asm.ComponentDefinition.Occurrences
        Dim src = occs.Add(_source.FullFileName, Nothing)
        Dim tgt = occs.Add(_target.FullFileName, Nothing)
        _app.ActiveDocument = _asm
        Dim proxy = Function(occ As ComponentOccurrence, f As Face) As FaceProxy
                        Dim p As Object = Nothing
                        occ.CreateGeometryProxy(f, p)
                        Return CType(p, FaceProxy)
                    End Function
        Dim faces = CType(_target.ComponentDefinition.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)()
        Dim top = proxy(tgt, If(farFace, faces.First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z < -0.5), FaceZ(_target, 1)))
        Dim walls = CType(_source.ComponentDefinition.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().
            Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface AndAlso (Not counterbores OrElse f.Geometry.Radius > 0.35)).Select(Function(f) proxy(src, f)).ToList()

        SetField("continueLoop", True)
        Dim req = Run("BuildOperationRequestFromToolbar", top)
        Assert.True(CBool(Run("ResolveRequestAssociativeProjection", req)))
        req.SourceFaces = walls
        SetField("sourceFaceList", walls)
        Return Run("CreateExecutionContext", req)
    End Function

    Private Function Holes(part As PartDocument) As List(Of HoleFeature)
        Return DirectCast(part.ComponentDefinition.Features.HoleFeatures, IEnumerable).Cast(Of HoleFeature)().ToList()
    End Function

    ' Item 3 and issue 24: OTWORY RZUTY with the settings' associative projection: the request takes the setting through the
    ' target's adaptive diagnostics, the source body comes in as an associative copy and the target gets the holes.
    <Fact>
    Public Sub AssociativeSettingReachesTheProjection()
        Dim settings = Global.EVTAVO.My.MySettings.Default
        Dim was = settings.RoboHole_AssociativeProjection
        settings.RoboHole_AssociativeProjection = True
        Try
            Click("RH_Otwor")
            Dim ctx = PickedOperation(0.45)
            Assert.True(ctx.UseAssociative)

            Assert.True(CBool(Run("ExecuteProjectionMode", ctx)))

            ' The target's own body, then the source's copy, following its source.
            Dim copies = DirectCast(_target.ComponentDefinition.Features.NonParametricBaseFeatures, IEnumerable).Cast(Of NonParametricBaseFeature)().ToList()
            Assert.Equal({False, True}, copies.Select(Function(c) CBool(c.IsAssociative)))
            Dim hole = Holes(_target).Single()
            Dim pts = DirectCast(hole.GetValue("PlacementDefinition"), IEnumerable).Cast(Of Object)().ToList()
            Assert.Equal(2, pts.Count)
            Assert.Equal("M8x1.25", CStr(hole.TapInfo.ThreadDesignation))
        Finally
            settings.RoboHole_AssociativeProjection = was
        End Try
    End Sub

    ' A family's template part: a shank Ø8 x 20 mm.
    Private Function Shank() As PartDocument
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject, "", False), PartDocument)
        Import(part, _app.TransientBRep.CreateSolidCylinderCone(New Point(0, 0, 0), New Point(0, 0, 2), 0.4, 0.4, 0.4))
        Return part
    End Function

    ' A socket screw family in the stand-in's Content Center (its template the shank), found as the
    ' settings' binding names it (category path and internal name) and chosen on the toolbar as the screw.
    Private Sub ScrewFamily()
        Dim fam As New ContentFamily("ISO 4762", "ISO4762", "", Shank(), "THREAD", "LENGTH")
        For Each length In {10, 16, 20, 25, 30, 40, 50}
            fam.AddRow("M8x1.25", length)
        Next
        Dim node As New ContentTreeViewNode("Łączniki")
        _app.ContentCenter.TreeViewTopNode.ChildNodes.AddItem(node)
        node.Families.AddItem(fam)
        Global.EVTAVO.My.MySettings.Default.FastenerBindingList = FastenerBindingHelpers.FormatBindingList({New FastenerBindingRow() With {
            .Kind = "Screw", .DisplayName = "ŚRUBA ISO 4762", .FamilyDisplayName = "ISO 4762", .FamilyFullPath = "Łączniki\ISO 4762",
            .FamilyInternalName = "ISO4762", .PrimaryColumnName = "THREAD", .LengthColumnName = "LENGTH", .InsertiMateName = "iInsert", .ScrewProfile = "SocketHead"}})
    End Sub

    ' OTWORY RZUTY with WSTAW NORMALIA and the connection's button, the source plate's holes of the radius picked: the
    ' projection insert as the dispatcher runs it, any message box it shows closed (the run then fails).
    Private Function InsertRun(connection As String, holeRadius As Double, Optional farFace As Boolean = False) As Boolean
        Dim settings = Global.EVTAVO.My.MySettings.Default
        Dim was = settings.FastenerBindingList
        Try
            ScrewFamily()
            Click("RH_Otwor", "RH_OtwInsertFasteners", connection)
            Dim ctx = PickedOperation(holeRadius, farFace)
            Dim ok = False
            JobTests.ClosingMessageBoxes(Sub() ok = CBool(Run("ExecuteProjectionInsertMode", ctx)))
            Return ok
        Finally
            settings.FastenerBindingList = was
        End Try
    End Function

    ' The screws placed: the catalogue row's member file of each, and the part whose hole edge each is inserted on.
    Private Function Screws() As List(Of String)
        Dim occs = DirectCast(_asm.ComponentDefinition.Occurrences, IEnumerable).Cast(Of ComponentOccurrence)()
        Dim members = occs.Where(Function(o) CBool(CType(o.Definition, PartComponentDefinition).IsContentMember)).ToList()
        Dim constraints = DirectCast(_asm.ComponentDefinition.Constraints, IEnumerable).Cast(Of InsertConstraint)().ToList()
        Assert.Equal(members.Count, constraints.Count)
        Return members.Select(Function(o, i) IO.Path.GetFileName(CStr(o.Definition.Document.FullFileName)) & " @ " &
                                             CStr(constraints(i).GetValue("EntityOne").ContainingOccurrence.Name)).ToList()
    End Function

    ' Item 1: OTWORY RZUTY, GWINT: the target gets the threads, and each clearance hole of the source the screw of the
    ' catalogue row long enough for the source plate and the thread, its head on the source.
    <Fact>
    Public Sub GwintProjectionInsertsItsScrews()
        Assert.True(InsertRun("RH_WzGwint", 0.45))
        Assert.Equal("M8x1.25", CStr(Holes(_target).Single().TapInfo.ThreadDesignation))
        Assert.Equal({"ISO 4762 M8x1.25 30.ipt @ A:1", "ISO 4762 M8x1.25 30.ipt @ A:1"}, Screws())
    End Sub

    ' Item 2: OTWORY RZUTY, POD ŚRUBĘ, on a source plate with M8 tap drills, picked on the target's far face (the heads'
    ' side): the target gets the M8 clearance holes, counterbored there, and each takes its screw into the source's thread.
    <Fact>
    Public Sub PodSrubeProjectionInsertMakesClearanceHolesAndScrews()
        Assert.True(InsertRun("RH_WzPodSrube", 0.34, True))
        Dim hole = Holes(_target).Single()
        Assert.Equal(HoleTypeEnum.kCounterBoreHole, hole.HoleType)
        Assert.Equal(0.9, CDbl(hole.HoleDiameter.Value), 6)
        Dim placed = Screws()
        Assert.Equal(2, placed.Count)
        Assert.All(placed, Sub(p) Assert.Matches("^ISO 4762 M8x1\.25 \d+\.ipt @ B:1$", p))
    End Sub

    ' The source's existing POD ŚRUBĘ FIT holes: M6 threads under Ø8 x 3 mm counterbores at x = 3 and 7 cm, drilled from
    ' its face on the target.
    Private Sub FittedSeats(part As PartDocument)
        Dim def = part.ComponentDefinition
        Dim bottom = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z < -0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(bottom)
        Dim pts = _app.TransientObjects.CreateObjectCollection()
        For Each x In {3.0, 7.0}
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(New Point(x, 3, 2))))
        Next
        Dim holes = def.Features.HoleFeatures
        holes.AddCBoreByDistanceExtent(pts, holes.CreateTapInfo(True, "ISO Metric profile", "M6x1", "6H", True), 0.8,
                                       PartFeatureExtentDirectionEnum.kPositiveExtentDirection, 0.8, 0.3)
    End Sub

    ' Issue 20 item 2 and the snapshot: a shoulder screw family (ISO 7379, Ø8 fitted 10..40 mm, M6) bound and saved as the
    ' fastener binding editor's OK saves it (the family's table captured); OTWORY RZUTY, POD ŚRUBĘ FIT, the source's fitted
    ' counterbores picked on the target's far face: the counterbores go to CBORE MIN (10 mm) and each takes the shoulder screw
    ' of the saved table's row spanning the target and them (30 mm), from the target.
    <Fact>
    Public Sub PodSrubeFitProjectionInsertTakesTheSavedFamilyTable()
        Dim settings = Global.EVTAVO.My.MySettings.Default
        Dim was = {settings.FastenerBindingList, settings.FastenerFamilySnapshotsJson}
        Try
            Dim fam As New ContentFamily("ISO 7379", "ISO7379", "", Shank(), "D1", "L1", "THREADDESC", "SLG")
            For Each length In {10, 12, 16, 20, 25, 30, 40}
                fam.AddRow(8, length, "M6", 10)
            Next
            _app.ContentCenter.TreeViewTopNode.Families.AddItem(fam)
            Dim rows = {New FastenerBindingRow() With {.Kind = "Screw", .DisplayName = "ŚRUBA PASOWANA ISO 7379", .FamilyDisplayName = "ISO 7379",
                .FamilyFullPath = "ISO 7379", .FamilyInternalName = "ISO7379", .PrimaryColumnName = "D1", .LengthColumnName = "L1",
                .InsertiMateName = "iInsert", .ScrewProfile = "Shoulder"}}
            settings.FastenerBindingList = FastenerBindingHelpers.FormatBindingList(rows)
            FastenerBindingHelpers.CaptureFamilySnapshots(_app, rows)

            Click("RH_Otwor", "RH_OtwInsertFasteners", "RH_WzPodSrubeFit")
            Dim ctx = PickedOperation(0, True, True)
            Dim ok = False
            JobTests.ClosingMessageBoxes(Sub() ok = CBool(Run("ExecuteProjectionInsertMode", ctx)))
            Assert.True(ok)
            Assert.Equal(1.0, CDbl(Holes(_source).Single().CBoreDepth.Value), 6)
            Assert.Equal({"ISO 7379 8 30 M6 10.ipt @ B:1", "ISO 7379 8 30 M6 10.ipt @ B:1"}, Screws())
        Finally
            settings.FastenerBindingList = was(0)
            settings.FastenerFamilySnapshotsJson = was(1)
        End Try
    End Sub

End Class
