Imports System.Reflection
Imports EVTAVO
Imports Inventor

' ROBO HOLE / ROBO NATIVE (part "hole"): the logic beneath the toolbar, spinner and windows, on
' stand-in documents and geometry made here.
Public Class HoleTests

    ' ---- stand-in geometry: a 10 mm plate (z = 0..1 cm) with a round hole on the Z axis ----

    Private Shared Function Stub(Of T As {StubObject, New})(ParamArray values As Object()) As T
        Dim o As New T()
        For i = 0 To values.Length - 1 Step 2
            o.SetValue(CStr(values(i)), values(i + 1))
        Next
        Return o
    End Function

    Private Shared Sub Link(edge As Edge, ParamArray faces As Face())
        Dim edgeFaces As New Faces()
        For Each f In faces
            edgeFaces.AddItem(f)
        Next
        edge.SetValue("Faces", edgeFaces)
        For Each f In faces
            Dim edges = TryCast(f.GetValue("Edges"), StubCollection)
            If edges Is Nothing Then
                edges = New StubCollection()
                f.SetValue("Edges", edges)
            End If
            edges.AddItem(edge)
        Next
    End Sub

    ' Builds the hole's faces; bottomDisk closes the hole at z = 0 (a blind hole from the top).
    Private Shared Function MakePlateHole(radiusCm As Double, bottomDisk As Boolean, Optional shaft As Boolean = False) As Face
        Dim body As New SurfaceBody()
        Dim axis As New UnitVector(0, 0, 1)
        body.SetValue("IsPointInside", New Func(Of Object(), Object)(
            Function(args)
                Dim p = DirectCast(args(0), Point)
                Dim r = Math.Sqrt(p.X * p.X + p.Y * p.Y)
                Dim inPlate = p.Z > 0 AndAlso p.Z < 1.0 AndAlso (If(shaft, r < radiusCm, r > radiusCm) OrElse (bottomDisk AndAlso p.Z < 0.0001))
                Return If(inPlate, ContainmentEnum.kInsideContainment, ContainmentEnum.kOutsideContainment)
            End Function))
        Dim wall = Stub(Of Face)("TransientKey", 1, "SurfaceType", SurfaceTypeEnum.kCylinderSurface, "SurfaceBody", body,
            "Geometry", Stub(Of Cylinder)("BasePoint", New Point(0, 0, 0), "AxisVector", axis, "Radius", radiusCm),
            "PointOnFace", New Point(radiusCm, 0, 0.5))
        Dim top = Stub(Of Face)("TransientKey", 2, "SurfaceType", SurfaceTypeEnum.kPlaneSurface, "SurfaceBody", body,
            "Geometry", Stub(Of Plane)("RootPoint", New Point(0, 0, 1), "Normal", axis))
        Dim bottom = Stub(Of Face)("TransientKey", 3, "SurfaceType", SurfaceTypeEnum.kPlaneSurface, "SurfaceBody", body,
            "Geometry", Stub(Of Plane)("RootPoint", New Point(0, 0, 0), "Normal", New UnitVector(0, 0, -1)))
        Link(Stub(Of Edge)("TransientKey", 11, "GeometryType", CurveTypeEnum.kCircleCurve,
            "Geometry", Stub(Of Circle)("Center", New Point(0, 0, 1), "Normal", axis, "Radius", radiusCm)), wall, top)
        Link(Stub(Of Edge)("TransientKey", 12, "GeometryType", CurveTypeEnum.kCircleCurve,
            "Geometry", Stub(Of Circle)("Center", New Point(0, 0, 0), "Normal", axis, "Radius", radiusCm)), wall, bottom)
        ' The plates' outer boundaries: a straight edge each, so top and bottom are not disks.
        Link(Stub(Of Edge)("TransientKey", 13, "Geometry", New LineSegment()), top)
        If Not bottomDisk Then Link(Stub(Of Edge)("TransientKey", 14, "Geometry", New LineSegment()), bottom)
        Return wall
    End Function

    ' A counterbored hole: bore Ø5 from z = 0 to 0.6, counterbore Ø10 from 0.6 to the top at 1.
    ' Returns the bore's wall; cbWall is the counterbore's.
    Private Shared Function MakeCounterbore(ByRef cbWall As Face) As Face
        Dim body As New SurfaceBody()
        Dim axis As New UnitVector(0, 0, 1)
        body.SetValue("IsPointInside", New Func(Of Object(), Object)(
            Function(args)
                Dim p = DirectCast(args(0), Point)
                Dim r = Math.Sqrt(p.X * p.X + p.Y * p.Y)
                Dim inPlate = p.Z > 0 AndAlso p.Z < 1.0 AndAlso r > 0.25 AndAlso Not (r < 0.5 AndAlso p.Z > 0.6)
                Return If(inPlate, ContainmentEnum.kInsideContainment, ContainmentEnum.kOutsideContainment)
            End Function))
        Dim bore = Stub(Of Face)("TransientKey", 1, "SurfaceType", SurfaceTypeEnum.kCylinderSurface, "SurfaceBody", body,
            "Geometry", Stub(Of Cylinder)("BasePoint", New Point(0, 0, 0), "AxisVector", axis, "Radius", 0.25),
            "PointOnFace", New Point(0.25, 0, 0.3))
        cbWall = Stub(Of Face)("TransientKey", 5, "SurfaceType", SurfaceTypeEnum.kCylinderSurface, "SurfaceBody", body,
            "Geometry", Stub(Of Cylinder)("BasePoint", New Point(0, 0, 0), "AxisVector", axis, "Radius", 0.5),
            "PointOnFace", New Point(0.5, 0, 0.8))
        Dim top = Stub(Of Face)("TransientKey", 2, "SurfaceType", SurfaceTypeEnum.kPlaneSurface, "SurfaceBody", body,
            "Geometry", Stub(Of Plane)("RootPoint", New Point(0, 0, 1), "Normal", axis))
        Dim bottom = Stub(Of Face)("TransientKey", 3, "SurfaceType", SurfaceTypeEnum.kPlaneSurface, "SurfaceBody", body,
            "Geometry", Stub(Of Plane)("RootPoint", New Point(0, 0, 0), "Normal", New UnitVector(0, 0, -1)))
        Dim floor = Stub(Of Face)("TransientKey", 4, "SurfaceType", SurfaceTypeEnum.kPlaneSurface, "SurfaceBody", body,
            "Geometry", Stub(Of Plane)("RootPoint", New Point(0, 0, 0.6), "Normal", axis))
        Dim ring = Function(key As Integer, z As Double, r As Double) Stub(Of Edge)("TransientKey", key, "GeometryType", CurveTypeEnum.kCircleCurve,
            "Geometry", Stub(Of Circle)("Center", New Point(0, 0, z), "Normal", axis, "Radius", r))
        Link(ring(11, 0, 0.25), bore, bottom)
        Link(ring(12, 0.6, 0.25), bore, floor)
        Link(ring(13, 0.6, 0.5), floor, cbWall)
        Link(ring(14, 1.0, 0.5), cbWall, top)
        Link(Stub(Of Edge)("TransientKey", 15, "Geometry", New LineSegment()), top)
        Link(Stub(Of Edge)("TransientKey", 16, "Geometry", New LineSegment()), bottom)
        Return bore
    End Function

    Private Shared Function NewEngine() As RoboNativeEngine
        Dim engine As New RoboNativeEngine(New Inventor.Application())
        Dim t = GetType(RoboNativeEngine)
        t.GetField("_opt", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(engine, New RoboNativeOptions())
        t.GetField("_tol", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(engine, 0.0001)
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

    ' ROBO NATIVE: a cylindrical hole through the plate is recognised with its diameter, length and
    ' entry on the top face; a face made by a hole feature counts as already converted, and the
    ' runner leaves a part whose last run converted everything.
    <Fact>
    Public Sub NativeEngineRecognisesCylindricalHoleAndSkipsConverted()
        Dim engine = NewEngine()
        Dim reason As String = Nothing
        Dim wall = MakePlateHole(0.3, False)
        Dim hole = ReadHole(engine, wall, reason)

        Assert.True(hole IsNot Nothing, reason)
        Assert.Equal(0.6, CDbl(Field(hole, "Diameter")), 6)
        Assert.Equal(1.0, CDbl(Field(hole, "Length")), 6)
        Assert.False(CBool(Field(hole, "IsBlind")))
        Assert.Equal("Drilled", Field(hole, "Kind").ToString())
        Assert.Equal(1.0, DirectCast(Field(hole, "A"), Point).Z, 6)

        Dim hasNativeHole = GetType(RoboNativeEngine).GetMethod("HasNativeHole", BindingFlags.Instance Or BindingFlags.NonPublic)
        Assert.False(CBool(hasNativeHole.Invoke(engine, {wall})))
        wall.SetValue("CreatedByFeature", New HoleFeature())
        Assert.True(CBool(hasNativeHole.Invoke(engine, {wall})))

        Dim app As New Inventor.Application()
        Dim part As New PartDocument()
        part.AttributeSets.Add("TELDENEX_ROBONATIVE").Add("Status", ValueTypeEnum.kStringType, "SUCCESS")
        app.ActiveDocument = part
        Dim result = New RoboNativeRunner(app) With {.SkipPreviouslyConverted = True}.RunActive(New RoboNativeOptions())
        Assert.Equal("NO_CHANGE", result.Status)
        Assert.Equal(0, result.Converted)
    End Sub

    ' ROBO NATIVE reading rules: a hole closed by a flat bottom is blind and runs from the open
    ' top into the part; a cylinder with material inside it (a shaft) is no hole.
    <Fact>
    Public Sub NativeEngineReadsBlindHoleAndRejectsShaft()
        Dim engine = NewEngine()
        Dim reason As String = Nothing
        Dim blind = ReadHole(engine, MakePlateHole(0.25, True), reason)
        Assert.True(blind IsNot Nothing, reason)
        Assert.True(CBool(Field(blind, "IsBlind")))
        Assert.Equal(1.0, DirectCast(Field(blind, "A"), Point).Z, 6)
        Assert.Equal(0.0, DirectCast(Field(blind, "B"), Point).Z, 6)
        Assert.Equal(-1.0, DirectCast(Field(blind, "Direction"), UnitVector).Z, 6)

        Assert.Null(ReadHole(engine, MakePlateHole(0.25, False, shaft:=True), reason))
        Assert.Equal("EXTERNAL_CYLINDER", reason)
    End Sub

    ' ROBO NATIVE reading a counterbore: the bore's reading enters at the counterbore's mouth and
    ' carries its diameter and depth; the counterbore's own wall is no hole of its own.
    <Fact>
    Public Sub NativeEngineReadsCounterboreAndSkipsItsWall()
        Dim engine = NewEngine()
        Dim reason As String = Nothing
        Dim cbWall As Face = Nothing
        Dim hole = ReadHole(engine, MakeCounterbore(cbWall), reason)
        Assert.True(hole IsNot Nothing, reason)
        Assert.Equal("Counterbore", Field(hole, "Kind").ToString())
        Assert.Equal(1.0, CDbl(Field(hole, "RecessDiameter")), 6)
        Assert.Equal(0.4, CDbl(Field(hole, "RecessDepth")), 6)
        Assert.Equal(1.0, DirectCast(Field(hole, "A"), Point).Z, 6)
        Assert.Equal(1.0, CDbl(Field(hole, "Length")), 6)
        Assert.Equal(3, DirectCast(Field(hole, "ProfileFaces"), IList).Count)

        Assert.Null(ReadHole(engine, cbWall, reason))
        Assert.Equal("RECESS_WALL", reason)
    End Sub

    Private Shared Function NewHoleInfo(part As String, name As String, x As Double, z As Double, diameterMm As Double, tapped As Boolean) As HoleInfo
        Return New HoleInfo() With {
            .OccurrenceKey = part, .OccurrencePath = part, .FeatureName = name,
            .AxisPoint = New Vector3(x, 0, z), .AxisDir = New Vector3(0, 0, 1), .AxisMinMm = 0, .AxisMaxMm = 10,
            .DiameterMm = diameterMm, .IsTapped = tapped, .ThreadDesignation = If(tapped, "M6", Nothing),
            .GeometryType = HoleGeometryType.Drilled}
    End Function

    ' Hole pairing (ROBO HOLE / inspector): a tapped hole and a clearance hole of two parts on one
    ' axis make one threaded joint, here 0.05 mm off axis, which is a warning; holes of one part
    ' never pair, and single holes whose exit is free or passed through count as free holes.
    <Fact>
    Public Sub HoleMatcherPairsHolesAcrossParts()
        Dim matcher As New HoleMatcher()
        Dim issues = matcher.Match(New List(Of HoleInfo) From {
            NewHoleInfo("plate1", "Gwint", 0, 0, 5.0, True), NewHoleInfo("plate2", "Przelot", 0.05, 10, 6.6, False)})
        Assert.Single(issues)
        Assert.Equal(IssueType.Misalignment, issues(0).Type)
        Assert.Equal(IssueSeverity.Warning, issues(0).Severity)
        Assert.Equal(0.05, issues(0).DeviationMm.Value, 6)
        Assert.Equal(2, issues(0).Holes.Count)

        Dim singles As New HoleMatcher(Nothing, Function(h) CoverageResult.Of(If(h.FeatureName = "A", CoverageState.Free, CoverageState.PassThrough)))
        Dim samePart = singles.Match(New List(Of HoleInfo) From {
            NewHoleInfo("plate1", "A", 0, 0, 5.0, True), NewHoleInfo("plate1", "B", 0, 10, 6.6, False)})
        Assert.Empty(samePart)
        Assert.Equal(2, singles.FreeHoleCount)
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
        Assert.Equal(7.1, unknown.KeyDiameter, 6)
        Assert.Equal(0.71, unknown.TargetDiameter, 6)
    End Sub

    ' ROBO HOLE toolbar: in POŁĄCZENIE with GWINT FIT the pattern settings the rule reads come from
    ' the toolbar's controls: the fitted screw Ø10 as M10, its fit and an H7 counterbore fit.
    <Fact>
    Public Sub ToolbarGivesPatternSettingsOfTheChosenJoin()
        Dim toolbar As New Toolbar_ROBOHOLE(New Inventor.Application())
        Dim changes = 0
        AddHandler toolbar.ToolbarChanged, Sub(sender, e) changes += 1
        Dim controls = toolbar._toolBar.Controls.Cast(Of Object)().ToList()
        Dim named = Function(name As String) controls.First(Function(c) CStr(DirectCast(c, StubObject).GetValue("InternalName")) = name)

        DirectCast(named("RH_JoinMode"), MiniToolbarButton).Click()
        DirectCast(named("RH_WzGwintFit"), MiniToolbarButton).Click()
        Dim fitSize = DirectCast(named("RH_WzFitScrewSize"), MiniToolbarComboBox)
        fitSize.SelectItem(3)

        Assert.Equal(RoboHoleMode.JoinMode, toolbar.ActiveMode)
        Assert.Equal(RoboJoinConnectionKind.GwintFit, toolbar.SelectedConnectionKind)
        Assert.True(changes >= 3)
        Dim wz = WzSettingsHelper.GetWzSettingsFromToolbar(toolbar)
        Assert.Equal("M10", wz.ScrewSize)
        Assert.Equal("GWINT", wz.FastenerFamily)
        Assert.Equal("H7", wz.CounterboreFitName)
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
            Dim named = Function(tb As Toolbar_ROBOHOLE, name As String) tb._toolBar.Controls.Cast(Of StubObject)().First(Function(c) CStr(c.GetValue("InternalName")) = name)
            DirectCast(named(first, "RH_Wzorce"), MiniToolbarButton).Click()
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
