Imports System.Reflection
Imports Inventor

' ROBO HOLE, OTWORY RZUTY (issue 20): a target face picked on one plate, the holes of the plate lying on
' it as sources, run through the operation dispatcher's steps as RunExecuteOperationForFace joins them
' (request from the toolbar, associative setting, context, projection). The source picks are given as
' CollectSourceInputs leaves them: the stand-in's faces have no EdgeLoops for the pick's checks. The
' projection inserts (GWINT, POD ŚRUBĘ) stop here at the catalogue: the stand-in has no Content Center.
Public Class HoleProjectionTests
    Inherits StandInWorkspace

    Private ReadOnly _rule As ThisRule_ROBOHOLE
    Private ReadOnly _target As PartDocument
    Private _source As PartDocument
    Private ReadOnly _asm As AssemblyDocument

    Public Sub New()
        MyBase.New("evtavo-projection-")
        _target = Plate("B.ipt", 0, 2)
        _asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        _asm.SaveAs(IO.Path.Combine(_ws, "TOP.iam"), False)
        _rule = New ThisRule_ROBOHOLE(_app, Nothing)
    End Sub

    ' A plate 100 x 60 mm from z0 to z1 (cm), imported as a base body, with through holes of the radius at x = 3 and 7 cm.
    Private Function Plate(name As String, z0 As Double, z1 As Double, Optional holeRadius As Double = 0) As PartDocument
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim brep = _app.TransientBRep
        Dim box = _app.TransientGeometry.CreateBox()
        box.Extend(New Point(0, 0, z0))
        box.Extend(New Point(10, 6, z1))
        Dim body = brep.CreateSolidBlock(box)
        If holeRadius > 0 Then
            For Each x In {3.0, 7.0}
                brep.DoBoolean(body, brep.CreateSolidCylinderCone(New Point(x, 3, z0), New Point(x, 3, z1), holeRadius, holeRadius, holeRadius), BooleanTypeEnum.kBooleanTypeDifference)
            Next
        End If
        Dim features = part.ComponentDefinition.Features.NonParametricBaseFeatures
        Dim definition = features.CreateDefinition()
        definition.BRepEntities = _app.TransientObjects.CreateObjectCollection({body})
        features.AddByDefinition(definition)
        part.SaveAs(IO.Path.Combine(_ws, name), False)
        Return part
    End Function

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

    ' The source plate (holes of the radius) on the target's top face, and the context of the operation on that face with
    ' the source hole walls picked: the dispatcher's steps up to the mode's execution.
    Private Function PickedOperation(holeRadius As Double) As Object
        _source = Plate("A.ipt", 2, 3, holeRadius)
        Dim occs = _asm.ComponentDefinition.Occurrences
        Dim src = occs.Add(_source.FullFileName, Nothing)
        Dim tgt = occs.Add(_target.FullFileName, Nothing)
        _app.ActiveDocument = _asm
        Dim proxy = Function(occ As ComponentOccurrence, f As Face) As FaceProxy
                        Dim p As Object = Nothing
                        occ.CreateGeometryProxy(f, p)
                        Return CType(p, FaceProxy)
                    End Function
        Dim top = proxy(tgt, HoleRuleTests.TopOf(_target))
        Dim walls = CType(_source.ComponentDefinition.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().
            Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface).Select(Function(f) proxy(src, f)).ToList()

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

End Class
