Imports System.IO
Imports System.Reflection
Imports EVTAVO
Imports Inventor

' ROBO HOLE / ROBO NATIVE / ROBO INSPECTOR (part "hole"): the logic beneath the toolbar, spinner and
' windows, on documents made here through the stand-in's API.
Public Class HoleTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-hole-")
    End Sub

    ' ---- an imported part: a 10 mm plate (-5..5, -3..3, z = 0..1 cm) made by the stand-in's
    ' transient bodies, holes cut (and shafts added) as cylinders given by from, to and radius,
    ' imported as a base feature ----

    Private Shared Function ImportedPlate(app As Inventor.Application, cuts As Object(), Optional added As Object() = Nothing) As PartDocument
        Dim brep = app.TransientBRep
        Dim box = app.TransientGeometry.CreateBox()
        box.Extend(app.TransientGeometry.CreatePoint(-5, -3, 0))
        box.Extend(app.TransientGeometry.CreatePoint(5, 3, 1))
        Dim plate = brep.CreateSolidBlock(box)
        For Each kind In {BooleanTypeEnum.kBooleanTypeDifference, BooleanTypeEnum.kBooleanTypeUnion}
            Dim c = If(kind = BooleanTypeEnum.kBooleanTypeUnion, If(added, {}), cuts)
            For i = 0 To c.Length - 1 Step 3
                brep.DoBoolean(plate, brep.CreateSolidCylinderCone(c(i), c(i + 1), c(i + 2), c(i + 2), c(i + 2)), kind)
            Next
        Next
        Dim part = CType(app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Import(part, plate)
        Return part
    End Function

    ' The part's cylindrical faces of the given radius.
    Private Shared Function Walls(part As PartDocument, radius As Double) As List(Of Face)
        Dim faces As IEnumerable = part.ComponentDefinition.SurfaceBodies(1).Faces
        Return faces.Cast(Of Face)().Where(Function(f) TypeOf f.Geometry Is Cylinder AndAlso Math.Abs(f.Geometry.Radius - radius) < 0.000001).ToList()
    End Function

    ' The options ROBO NATIVE's button gives (fits on, as the settings window turns them on).
    Private Shared Function ButtonOptions() As RoboNativeOptions
        Return New RoboNativeOptions() With {.RecognizeThreads = True, .ApplyFitTolerances = True, .MatchToleranceMm = 0.01,
            .GeometryToleranceMm = 0.001, .DiameterReductionMm = 1.0, .MaxThreadDiameterChangeMm = 0.02, .MaxShapeErrorMm3 = 0.01}
    End Function

    ' An engine past its run's first step on the part, as the button's run leaves it.
    Private Shared Function PreparedEngine(app As Inventor.Application, part As PartDocument) As RoboNativeEngine
        Dim engine As New RoboNativeEngine(app)
        Method("Prepare").Invoke(engine, {part, ButtonOptions(), False})
        Return engine
    End Function

    Private Shared Function ReadHole(engine As RoboNativeEngine, face As Face, ByRef reason As String) As Object
        Dim args As Object() = {face, ""}
        Dim hole = GetType(RoboNativeEngine).GetMethod("ReadHole", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(engine, args)
        reason = CStr(args(1))
        Return hole
    End Function

    Private Shared Function Field(o As Object, name As String) As Object
        Return o.GetType().GetField(name).GetValue(o)
    End Function

    ' ROBO NATIVE as its button runs it, through the engine's steps beside the spinner (threads
    ' recognised, fits on as the settings window turns them on): the imported plate's M8 tap drill,
    ' Ø9 clearance, blind Ø5.5 and Ø8 dowel holes become threaded, plain, blind and H7 hole
    ' features, its shaft is no hole; the part is marked, so the next click leaves it alone.
    <Fact>
    Public Sub RoboNativeTurnsTheImportedHolesIntoHoleFeatures()
        Dim app As New Inventor.Application()
        Dim tg = app.TransientGeometry
        ImportedPlate(app, {tg.CreatePoint(-3.5, 0, 1), tg.CreatePoint(-3.5, 0, 0), 0.34, tg.CreatePoint(-1.5, 0, 1), tg.CreatePoint(-1.5, 0, 0), 0.45,
                            tg.CreatePoint(1, 0, 1), tg.CreatePoint(1, 0, 0.5), 0.275, tg.CreatePoint(3.5, 0, 1), tg.CreatePoint(3.5, 0, 0), 0.4},
                      {tg.CreatePoint(-3, 2, 1), tg.CreatePoint(-3, 2, 2), 0.25})
        Dim part = TryCast(app.ActiveDocument, PartDocument)
        Dim engine = PreparedEngine(app, part)
        Dim result As New RoboNativeResult()
        Method("Convert").Invoke(engine, {part, result, False, False})

        Assert.True(result.Status = "SUCCESS", result.Summary() & " " & String.Join(" | ", result.Errors))
        Assert.Equal({4, 4, 4, 0}, {result.Detected, result.Groups, result.Converted, result.SkippedFaces})
        Dim made = DirectCast(part.ComponentDefinition.Features.HoleFeatures, IEnumerable).Cast(Of HoleFeature)().
            OrderBy(Function(h) CDbl(h.HoleDiameter.Value)).ToList()
        Assert.Equal({0.55, 0.68, 0.8, 0.9}, made.Select(Function(h) Math.Round(CDbl(h.HoleDiameter.Value), 6)))
        Assert.Equal({False, True, False, False}, made.Select(Function(h) CBool(h.Tapped)))
        Assert.Equal("M8x1.25", made(1).TapInfo.ThreadDesignation)
        Assert.Equal(PartFeatureExtentEnum.kDistanceExtent, made(0).ExtentType)
        Assert.Equal(0.5, CDbl(made(0).Extent.Distance.Value), 6)
        Assert.Equal("H7", made(2).HoleDiameter.Tolerance.HoleTolerance)
        Assert.Null(made(3).HoleDiameter.Tolerance.HoleTolerance)
        Assert.Equal("NO_CHANGE", New RoboNativeRunner(app) With {.SkipPreviouslyConverted = True}.RunActive(ButtonOptions()).Status)
    End Sub

    ' ROBO NATIVE reading a counterbore: the bore's reading enters at the counterbore's mouth and
    ' carries its diameter and depth; the counterbore's own wall is no hole of its own. The run
    ' then makes it, and a Ø4 hole whose Ø8 x 3 counterbore was cut after its bore, counterbored
    ' hole features (its void check, healing and shape check leave out what lies in the part's
    ' holes), and the saved part keeps them, with no wall of the imported holes left.
    <Fact>
    Public Sub NativeEngineReadsCounterboreAndSkipsItsWall()
        Dim app As New Inventor.Application()
        Dim reason As String = Nothing
        Dim tg = app.TransientGeometry
        Dim part = ImportedPlate(app, {tg.CreatePoint(0, 0, 1), tg.CreatePoint(0, 0, 0.6), 0.5, tg.CreatePoint(0, 0, 0.6), tg.CreatePoint(0, 0, 0), 0.25,
                                       tg.CreatePoint(3, 0, 1), tg.CreatePoint(3, 0, 0), 0.2, tg.CreatePoint(3, 0, 1), tg.CreatePoint(3, 0, 0.7), 0.4})
        Dim engine = PreparedEngine(app, part)
        Dim hole = ReadHole(engine, Walls(part, 0.25).Single(), reason)
        Assert.True(hole IsNot Nothing, reason)
        Assert.Equal("Counterbore", Field(hole, "Kind").ToString())
        Assert.Equal(1.0, CDbl(Field(hole, "RecessDiameter")), 6)
        Assert.Equal(0.4, CDbl(Field(hole, "RecessDepth")), 6)
        Assert.Equal(1.0, DirectCast(Field(hole, "A"), Point).Z, 6)
        Assert.Equal(1.0, CDbl(Field(hole, "Length")), 6)
        Assert.Equal(3, DirectCast(Field(hole, "ProfileFaces"), IList).Count)

        Assert.Null(ReadHole(engine, Walls(part, 0.5).Single(), reason))
        Assert.Equal("RECESS_WALL", reason)

        Dim result As New RoboNativeResult()
        Method("Convert").Invoke(engine, {part, result, False, False})
        Assert.True(result.Status = "SUCCESS", result.Summary() & " " & String.Join(" | ", result.Errors))
        part.SaveAs(Path.Combine(_ws, "CB.ipt"), False)
        Dim saved = CType(New Inventor.Application().Documents.Open(part.FullFileName, False), PartDocument)
        Dim made = DirectCast(saved.ComponentDefinition.Features.HoleFeatures, IEnumerable).Cast(Of HoleFeature)().OrderByDescending(Function(h) CDbl(h.HoleDiameter.Value)).ToList()
        Assert.All(made, Sub(h) Assert.Equal({HoleTypeEnum.kCounterBoreHole, PartFeatureExtentEnum.kThroughAllExtent}, {h.HoleType, h.ExtentType}))
        Assert.Equal({0.5, 1.0, 0.4, 0.4, 0.8, 0.3}, made.SelectMany(Function(h) {CDbl(h.HoleDiameter.Value), CDbl(h.CBoreDiameter.Value), Math.Round(CDbl(h.CBoreDepth.Value), 6)}))
        Assert.All({0.2, 0.25, 0.4, 0.5}, Sub(r) Assert.IsAssignableFrom(Of HoleFeature)(Walls(saved, r).Single().CreatedByFeature))
    End Sub

    Private Shared Function Method(name As String) As MethodInfo
        Return GetType(RoboNativeEngine).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic)
    End Function

    ' A 10 x 6 x 1 cm plate saved as <name>.ipt: an imported block with a hole feature drilled through
    ' from its top at each (x, y), given its diameter (cm) or its thread ("M6x1").
    Private Function DrilledPlate(name As String, ParamArray holes As Object()) As PartDocument
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim def = part.ComponentDefinition
        Dim box = _app.TransientGeometry.CreateBox()
        box.Extend(_app.TransientGeometry.CreatePoint(-5, -3, 0)) : box.Extend(_app.TransientGeometry.CreatePoint(5, 3, 1))
        Import(part, _app.TransientBRep.CreateSolidBlock(box))
        Dim faces As IEnumerable = def.SurfaceBodies(1).Faces
        Dim top = faces.Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Z > 0.5)
        For i = 0 To holes.Length - 1 Step 3
            Dim sketch As PlanarSketch = def.Sketches.Add(top)
            Dim pts = _app.TransientObjects.CreateObjectCollection()
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_app.TransientGeometry.CreatePoint(CDbl(holes(i)), CDbl(holes(i + 1)), 1))))
            Dim size = If(TypeOf holes(i + 2) Is String, def.Features.HoleFeatures.CreateTapInfo(True, "ISO Metric profile", CStr(holes(i + 2)), "6H", True), holes(i + 2))
            def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, size, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Next
        part.SaveAs(Path.Combine(_ws, name & ".ipt"), False)
        Return part
    End Function

    ' An assembly of the plates, the second one laid on the first.
    Private Function Stacked(first As PartDocument, second As PartDocument) As AssemblyDocument
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        Dim onTop = _app.TransientGeometry.CreateMatrix()
        onTop.SetTranslation(_app.TransientGeometry.CreateVector(0, 0, 1))
        asm.ComponentDefinition.Occurrences.Add(first.FullFileName, _app.TransientGeometry.CreateMatrix())
        asm.ComponentDefinition.Occurrences.Add(second.FullFileName, onTop)
        asm.SaveAs(Path.Combine(_ws, "Z.iam"), False)
        Return asm
    End Function

    ' ROBO INSPECTOR's hole check as its window runs it (the window itself is WPF) on its first scope,
    ' the top assembly.
    Private Function Inspect(asm As AssemblyDocument) As IList(Of ValidationIssue)
        Dim holes = New AssemblyTraverser(_app).Collect(asm)
        Dim thresholds As New MatcherThresholds()
        Dim coverage As New HoleCoverageChecker(_app, asm, thresholds.CoverDistanceMm)
        Return New HoleMatcher(thresholds, AddressOf coverage.Check) With {.TopLevelOnly = True}.Match(holes)
    End Function

    ' ROBO INSPECTOR: the lonely Ø9 hole of plate A is covered by plate B lying on it, so it is
    ' reported as a possibly forgotten fastener, B named as the cover.
    <Fact>
    Public Sub InspectorFindsTheHoleCoveredByAnotherPart()
        Dim issue = Assert.Single(Inspect(Stacked(DrilledPlate("A", 2, 0, 0.9), DrilledPlate("B"))))
        Assert.Equal(IssueType.Orphan, issue.Type)
        Assert.Contains("zasłania 'B:1'", issue.Message)
    End Sub

    ' ROBO INSPECTOR: plate 1's M6 thread and plate 2's Ø6.6 clearance hole on it, 0.05 mm off its
    ' axis, make one threaded joint with a misalignment warning.
    <Fact>
    Public Sub InspectorPairsTheThreadWithTheClearanceHoleAboveIt()
        Dim issue = Assert.Single(Inspect(Stacked(DrilledPlate("P1", 0, 0, "M6x1"), DrilledPlate("P2", 0.005, 0, 0.66))))
        Assert.Equal(IssueType.Misalignment, issue.Type)
        Assert.Equal(IssueSeverity.Warning, issue.Severity)
        Assert.Equal(0.05, issue.DeviationMm.Value, 6)
        Assert.Equal(2, issue.Holes.Count)
    End Sub

    ' Hole map (ROBO NATIVE threads and fits, ROBO HOLE): hole_diameter_mapping.csv from the
    ' add-in's resources, in cm: an exact tap drill gives its thread, a size between clearance
    ' holes falls in the range of the smaller screw, and without ranges an unknown size gets its own key.
    <Fact>
    Public Sub HoleMapResolverReadsDiameterMapping()
        Dim map = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv", 0.001)

        Dim tap = map.Resolve(0.68, False)
        Assert.True(tap.IsExact)
        Assert.Equal("THREADED", tap.HoleType)
        Assert.Equal("M8x1.25", tap.Spec)
        Assert.Equal(0.68, tap.TargetDiameter, 6)

        Dim between = map.Resolve(0.7)
        Assert.False(between.IsExact)
        Assert.Equal("THROUGH", between.HoleType)
        Assert.Equal("M6", between.Spec)
        Assert.Equal(0.66, between.TargetDiameter, 6)

        Dim unknown = map.Resolve(0.71, False)
        Assert.Equal("UNKNOWN", unknown.HoleType)
        Assert.Equal(0.71, unknown.KeyDiameter, 6)
        Assert.Equal(0.71, unknown.TargetDiameter, 6)
    End Sub

    ' ROBO HOLE toolbar: in POŁĄCZENIE with GWINT FIT the pattern settings the rule reads come from
    ' the toolbar's controls: the fitted screw Ø10 as M10, its fit and an H7 counterbore fit. The spacer
    ' material is chosen among the materials of the active project's library.
    <Fact>
    Public Sub ToolbarGivesPatternSettingsOfTheChosenJoin()
        Dim app As New Inventor.Application()
        Dim toolbar As New Toolbar_ROBOHOLE(app)
        Dim changes = 0
        AddHandler toolbar.ToolbarChanged, Sub(sender, e) changes += 1
        Dim controls = toolbar._toolBar.Controls.Cast(Of MiniToolbarControl)().ToList()
        Dim named = Function(name As String) controls.First(Function(c) c.InternalName = name)

        DirectCast(named("RH_MainMode"), MiniToolbarDropdown).SelectItem(1)
        DirectCast(named("RH_JoinType"), MiniToolbarDropdown).SelectItem(5)
        Dim fitSize = DirectCast(named("RH_WzFitScrewSize"), MiniToolbarComboBox)
        fitSize.SelectItem(3)

        Assert.Equal(RoboHoleMode.JoinMode, toolbar.ActiveMode)
        Assert.Equal(RoboJoinConnectionKind.GwintFit, toolbar.SelectedConnectionKind)
        Assert.True(changes >= 3)
        Dim wz = WzSettingsHelper.GetWzSettingsFromToolbar(toolbar)
        Assert.Equal("M10", wz.ScrewSize)
        Assert.Equal("GWINT", wz.FastenerFamily)
        Assert.Equal("H7", wz.CounterboreFitName)
        Dim spacer = DirectCast(named("RH_JoinSpacerMaterial"), MiniToolbarComboBox)
        Dim library = CType(app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.MaterialAssets, IEnumerable).Cast(Of MaterialAsset)()
        Assert.Equal(library.Select(Function(m) CStr(m.DisplayName)).OrderBy(Function(n) n), Enumerable.Range(1, spacer.Count).Select(Function(i) spacer.Item(i).Text).OrderBy(Function(n) n))
    End Sub

    ' ROBO HOLE toolbar settings: closing the toolbar stores its choices in the RH_* settings and
    ' the next toolbar starts with them; the closed toolbar has no MiniToolbar left.
    <Fact>
    Public Sub ToolbarKeepsItsChoicesForTheNextSession()
        Dim settings = Global.EVTAVO.My.MySettings.Default
        Dim saved = GetType(Global.EVTAVO.My.MySettings).GetProperties().Where(Function(p) p.Name.StartsWith("RH_") AndAlso p.CanWrite).
            ToDictionary(Function(p) p, Function(p) p.GetValue(settings))
        Try
            Dim first As New Toolbar_ROBOHOLE(New Inventor.Application())
            Dim named = Function(tb As Toolbar_ROBOHOLE, name As String) tb._toolBar.Controls.Cast(Of MiniToolbarControl)().First(Function(c) c.InternalName = name)
            DirectCast(named(first, "RH_MainMode"), MiniToolbarDropdown).SelectItem(3)
            DirectCast(named(first, "RH_WzPodSrube"), MiniToolbarButton).Click()
            DirectCast(named(first, "RH_WzDowels"), MiniToolbarCheckBox).Click()
            Dim dowelsOn = first.WzUseDowels
            first.CloseToolbar()
            Assert.Null(first._toolBar)

            Dim second As New Toolbar_ROBOHOLE(New Inventor.Application())
            Assert.Equal(RoboHoleMode.Wzorce, second.ActiveMode)
            Assert.Equal(RoboHoleFastenerFamily.PodSrube, second.WzFastenerFamily)
            Assert.Equal(dowelsOn, second.WzUseDowels)
        Finally
            For Each kv In saved
                kv.Key.SetValue(settings, kv.Value)
            Next
            settings.Save()
        End Try
    End Sub

End Class
