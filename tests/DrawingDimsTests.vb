Imports EVTAVO
Imports Inventor

''' <summary>
''' ROBO DRAW of part "drawing-dims": the dimension helpers WymiarowanieWidokow calls (radii,
''' chamfers, cutout ordinates, auxiliary-view holes), on a stand-in sheet whose view curves the
''' test draws. Sheet cm, scale 1.
''' </summary>
Public Class DrawingDimsTests

    Public Class FakeChamferNotes
        Public ReadOnly Created As New List(Of Tuple(Of Object, Object))
        Public Function Add(position As Point2d, chamferEdge As Object, referenceEdge As Object) As Object
            Created.Add(Tuple.Create(chamferEdge.Geometry, referenceEdge.Geometry))
            Return Nothing
        End Function
    End Class

    Public Class FakeNotes
        Public ReadOnly Property ChamferNotes As New FakeChamferNotes()
    End Class

    Public Class FakeFeatures
        Public Property ChamferFeatures As New List(Of PartFeature)
    End Class

    Private ReadOnly app As New Inventor.Application()
    Private ReadOnly sheet As New Sheet()
    Private dims As New DrawingDimensions()
    Private ReadOnly notes As New FakeNotes()
    Private ReadOnly part As New PartDocument()
    Private ReadOnly features As New FakeFeatures()
    ' Per view: its curves, and the curves each model edge or feature shows as.
    Private ReadOnly curvesOf As New Dictionary(Of DrawingView, List(Of DrawingCurve))
    Private ReadOnly mapped As New Dictionary(Of Object, List(Of DrawingCurve))

    Public Sub New()
        sheet.SetValue("DrawingDimensions", dims)
        sheet.SetValue("DrawingNotes", notes)
        part.ComponentDefinition.SetValue("Features", features)
    End Sub

    ' The curves the radius (and diameter) dimensions on the sheet stand on.
    Private Function Radii() As Object()
        Return dims.GeneralDimensions.Cast(Of DrawingDimension)().Select(Function(d) CType(d.GetValue("Intent"), GeometryIntent).Geometry).ToArray()
    End Function

    ' Each ordinate set's member points and its direction.
    Private Function Ordinates() As List(Of Tuple(Of List(Of Point2d), DimensionTypeEnum))
        Return dims.OrdinateDimensionSets.Cast(Of OrdinateDimensionSet)().Select(Function(o) Tuple.Create(
            CType(o.GetValue("Members"), IEnumerable).Cast(Of GeometryIntent)().Select(Function(i) i.PointOnSheet).ToList(), CType(o.GetValue("DimensionType"), DimensionTypeEnum))).ToList()
    End Function

    Private Sub ClearDims()
        dims = New DrawingDimensions()
        sheet.SetValue("DrawingDimensions", dims)
    End Sub

    Private Function View(name As String, Optional type As DrawingViewTypeEnum = DrawingViewTypeEnum.kProjectedDrawingViewType) As DrawingView
        Dim v = sheet.DrawingViews.AddBaseView(part, New Point2d(5, 5), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        v.Name = name
        v.ViewType = type
        curvesOf(v) = New List(Of DrawingCurve)
        v.SetValue("DrawingCurves", New Func(Of Object(), Object)(
            Function(a)
                Dim shown As New DrawingCurvesEnumerator()
                For Each c In curvesOf(v)
                    If a.Length = 0 OrElse a(0) Is Nothing OrElse (mapped.ContainsKey(a(0)) AndAlso mapped(a(0)).Contains(c)) Then shown.AddItem(c)
                Next
                Return shown
            End Function))
        Return v
    End Function

    Private Function Line(v As DrawingView, x1 As Double, y1 As Double, x2 As Double, y2 As Double, Optional source As Object = Nothing) As DrawingCurve
        Dim c As New DrawingCurve()
        c.SetValue("StartPoint", New Point2d(x1, y1))
        c.SetValue("EndPoint", New Point2d(x2, y2))
        c.SetValue("MidPoint", New Point2d((x1 + x2) / 2, (y1 + y2) / 2))
        c.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d
        Return Add(v, c, source)
    End Function

    ''' <summary>Arc of radius r about (cx, cy) from angle a1 to a2 (degrees, counter-clockwise).</summary>
    Private Function Arc(v As DrawingView, cx As Double, cy As Double, r As Double, a1 As Double, a2 As Double, Optional source As Object = Nothing) As DrawingCurve
        Dim p = Function(deg As Double) New Point2d(cx + r * Math.Cos(deg * Math.PI / 180), cy + r * Math.Sin(deg * Math.PI / 180))
        Dim c As New DrawingCurve()
        c.CenterPoint = New Point2d(cx, cy)
        c.SetValue("StartPoint", p(a1))
        c.SetValue("EndPoint", p(a2))
        c.SetValue("MidPoint", p((a1 + a2) / 2))
        c.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d
        Return Add(v, c, source)
    End Function

    Private Function Add(v As DrawingView, c As DrawingCurve, source As Object) As DrawingCurve
        curvesOf(v).Add(c)
        If source IsNot Nothing Then
            If Not mapped.ContainsKey(source) Then mapped(source) = New List(Of DrawingCurve)
            mapped(source).Add(c)
        End If
        Return c
    End Function

    ' ---------- radii ----------

    <Fact>
    Public Sub ShaftFillets_GetOneRadiusDimensionPerDistinctRadius()
        Dim v = View("WIDOK LEWY")
        Line(v, 0, 1, 4, 1)
        Dim first = Arc(v, 4, 1.5, 0.5, 270, 360)
        Arc(v, 4, -1.5, 0.5, 0, 90)
        Dim big = Arc(v, 8, 2, 1.0, 270, 360)

        RoboRadiusDimensionHelper.WymiarowaniePromieniWalkaNaWidoku(app, sheet, v)

        Assert.Equal({first, big}, Radii())
    End Sub

    <Fact>
    Public Sub ContourRadii_OnlyArcsWhoseEndsAreContourTablePoints_OutlineRadiiOnlyOnTheOuterChain()
        Dim v = View("WIDOK1", DrawingViewTypeEnum.kStandardDrawingViewType)
        ' Plate 0..6 x 0..4 with a rounded corner R1 at the top right, and a round inner window.
        Line(v, 0, 0, 6, 0) : Line(v, 6, 0, 6, 3) : Dim corner = Arc(v, 5, 3, 1, 0, 90) : Line(v, 5, 4, 0, 4) : Line(v, 0, 4, 0, 0)
        Dim window = Arc(v, 3, 2, 0.5, 0, 180)
        Arc(v, 3, 2, 0.5, 180, 360)

        Dim tablePoints = Function(pts As Double()()) pts.Select(Function(p) New Centermark() With {.Position = New Point2d(p(0), p(1))}).ToList()
        RoboRadiusDimensionHelper.WymiarowaniePromieniKonturuNaWidoku(app, sheet, v, tablePoints({New Double() {6, 3}, New Double() {5, 4}, New Double() {0, 0}}), 0.05)
        Assert.Equal({corner}, Radii())

        ' Only one end of the corner arc is a table point: no radius.
        ClearDims()
        RoboRadiusDimensionHelper.WymiarowaniePromieniKonturuNaWidoku(app, sheet, v, tablePoints({New Double() {6, 3}, New Double() {0, 0}, New Double() {6, 0}}), 0.05)
        Assert.Empty(Radii())

        ' Without a table the outer outline's arcs get radii, the window's do not.
        RoboRadiusDimensionHelper.WymiarowaniePromieniZewnetrznegoObrysuBezTabeli(app, sheet, v, 0.03)
        Assert.Equal({corner}, Radii())
        Assert.DoesNotContain(window, Radii())

        ' A corner the fillet step has dimensioned already gets no second radius.
        ClearDims()
        dims.GeneralDimensions.AddRadius(New Point2d(5, 5), New GeometryIntent() With {.Geometry = corner})
        RoboRadiusDimensionHelper.WymiarowaniePromieniZewnetrznegoObrysuBezTabeli(app, sheet, v, 0.03)
        Assert.Single(Radii())
    End Sub

    ' ---------- chamfers ----------

    <Fact>
    Public Sub Chamfer_GetsANoteOnTheShaftView_AndOnlyOncePerViewGroup()
        Dim faza As New PartFeature() With {.Name = "Faza1", .Suppressed = False}
        features.ChamferFeatures.Add(faza)
        ' Shaft silhouette: top line to x=4, a 45° chamfer, the end face.
        Dim views As New List(Of DrawingView)
        Dim chamfers As New List(Of DrawingCurve)
        Dim tops As New List(Of DrawingCurve)
        For Each name In {"WIDOK LEWY", "WIDOK PRAWY", "WIDOK GÓRA"}
            Dim v = View(name)
            tops.Add(Line(v, 0, 1, 4, 1))
            chamfers.Add(Line(v, 4, 1, 4.2, 0.8, faza))
            Line(v, 4.2, 0.8, 4.2, -0.8)
            views.Add(v)
        Next

        RoboChamferDimensionHelper.WymiarowanieFazWalkaNaWidoku(app, sheet, views(0))
        Assert.Single(notes.ChamferNotes.Created)
        Assert.Same(chamfers(0), notes.ChamferNotes.Created(0).Item1)
        Assert.Same(tops(0), notes.ChamferNotes.Created(0).Item2)

        ' Left and right share one key set: the chamfer noted on the left is not noted again on
        ' the right; the top view has a set of its own.
        notes.ChamferNotes.Created.Clear()
        Dim lr As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim gd As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        RoboChamferDimensionHelper.WymiarowanieFazNaWidoku(app, sheet, views(0), "DODAJ FAZY | WIDOK LEWY", lr, "LEWY_PRAWY")
        RoboChamferDimensionHelper.WymiarowanieFazNaWidoku(app, sheet, views(1), "DODAJ FAZY | WIDOK PRAWY", lr, "LEWY_PRAWY")
        RoboChamferDimensionHelper.WymiarowanieFazNaWidoku(app, sheet, views(2), "DODAJ FAZY | WIDOK GÓRA", gd, "GORA_DOL")
        Assert.Equal({chamfers(0), chamfers(2)}, notes.ChamferNotes.Created.Select(Function(t) t.Item1).ToArray())
    End Sub

    ' ---------- cutouts ----------

    ''' <summary>A U-notch from the top edge of the view: two walls and the half circle between them.</summary>
    Private Function Notch(v As DrawingView) As RoboCutoutDetector.RoboCutoutFeature3D
        Dim wall1 As New Edge(), bottom As New Edge(), wall2 As New Edge()
        Line(v, 2, 6, 2, 5, wall1)
        Arc(v, 2.5, 5, 0.5, 180, 360, bottom)
        Line(v, 3, 5, 3, 6, wall2)
        Dim f As New RoboCutoutDetector.RoboCutoutFeature3D With {.Kind = RoboCutoutDetector.RoboCutoutKind.OpenEdgeCutout, .StableKey = "OPEN|1"}
        f.SourceEdges.AddRange({wall1, bottom, wall2})
        f.RadiusEdges.Add(bottom)
        Return f
    End Function

    Private Shared Function Opts(Optional closed As Boolean = False, Optional skipClosedOnMain As Boolean = False) As RoboCutoutDimensionHelper.Options
        Return New RoboCutoutDimensionHelper.Options With {
            .ClearLog = False, .EnableLog = False, .CreateOrdinateSetsWhenMissing = True, .AutoResolveOriginWhenMissing = True,
            .UseRobodrawOriginPolicy = True, .AddRadiusDimensions = True, .DimensionClosedCutouts = closed,
            .SkipClosedCutoutOrdinateOnMainView = skipClosedOnMain, .AddClosedCutoutRadiusDimensions = closed, .MaxClosedCutoutRadiusDimensions = 8}
    End Function

    <Fact>
    Public Sub CutoutOrdinates_JoinTheSideHoleSet_AndAMissingSetIsMadeFromTheViewBase()
        Dim v = View("WIDOK LEWY")
        ' Outline 0..6 x 4..6 with the notch in its top edge.
        Line(v, 0, 4, 6, 4) : Line(v, 6, 4, 6, 6) : Line(v, 0, 6, 0, 4)
        Dim cut = Notch(v)
        Dim added As New List(Of Point2d)
        Dim sideHoleSet As New OrdinateDimensionSet()
        sideHoleSet.SetValue("AddMember", New Func(Of Object(), Object)(
            Function(a)
                added.Add(CType(a(0).PointOnSheet, Point2d))
                Return Nothing
            End Function))

        RoboCutoutDimensionHelper.WymiarujWycieciaNaWidoku(app, sheet, v, New List(Of RoboCutoutDetector.RoboCutoutFeature3D) From {cut}, Opts(), sideHoleSet, Nothing, Nothing, Nothing)

        ' The side-hole set gets each new X once: wall, arc centre, wall.
        Assert.Equal({2.0, 2.5, 3.0}, added.Select(Function(p) p.X).OrderBy(Function(x) x).ToArray())
        ' The vertical set is made from the lowest point of the view, then each new Y.
        Dim made = Ordinates().Single()
        Assert.Equal(DimensionTypeEnum.kVerticalDimensionType, made.Item2)
        Assert.Equal({4.0, 6.0, 5.0}, made.Item1.Select(Function(p) p.Y).ToArray())
        ' The notch's radius.
        Assert.Single(Radii())
    End Sub

    <Fact>
    Public Sub ClosedCutouts_NeedTheirSetting_AndOnTheMainViewGetOnlyRadiiWhenTheContourTableListsThem()
        Dim v = View("WIDOK1", DrawingViewTypeEnum.kStandardDrawingViewType)
        Line(v, 0, 0, 6, 0)
        Dim e1 As New Edge(), e2 As New Edge()
        Arc(v, 2, 2, 0.5, 90, 270, e1)
        Arc(v, 4, 2, 0.5, 270, 450, e2)
        Dim slot As New RoboCutoutDetector.RoboCutoutFeature3D With {.Kind = RoboCutoutDetector.RoboCutoutKind.Slot, .StableKey = "THRU|1"}
        slot.SourceEdges.AddRange({e1, e2})
        Dim list As New List(Of RoboCutoutDetector.RoboCutoutFeature3D) From {slot}

        RoboCutoutDimensionHelper.WymiarujWycieciaNaWidoku(app, sheet, v, list, Opts(closed:=False), Nothing, Nothing, Nothing, Nothing)
        Assert.Empty(Ordinates())
        Assert.Empty(Radii())

        RoboCutoutDimensionHelper.WymiarujWycieciaNaWidoku(app, sheet, v, list, Opts(closed:=True, skipClosedOnMain:=True), Nothing, Nothing, Nothing, Nothing)
        Assert.Empty(Ordinates())
        Assert.Single(Radii())

        RoboCutoutDimensionHelper.WymiarujWycieciaNaWidoku(app, sheet, v, list, Opts(closed:=True), Nothing, Nothing, Nothing, Nothing)
        Assert.Equal(2, Ordinates().Count)
    End Sub

    ' ---------- auxiliary views ----------

    Private Function HoleCircle(v As DrawingView, cx As Double, cy As Double, hole As HoleFeature) As DrawingCurve
        Dim face As New Face()
        face.CreatedByFeature = hole
        Dim faces As New Faces()
        faces.AddItem(face)
        Dim edge As New Edge()
        edge.SetValue("Faces", faces)
        edge.SetValue("Type", ObjectTypeEnum.kEdgeObject)
        Dim c As New DrawingCurve()
        c.CenterPoint = New Point2d(cx, cy)
        c.ModelGeometry = edge
        c.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d
        Return Add(v, c, Nothing)
    End Function

    <Fact>
    Public Sub AuxiliaryView_HolesGetOrdinateSets_OnlyWhenItsOrientingEdgeIsSquareToTheSheet()
        Dim hole As New HoleFeature()
        hole.Name = "Otwór1"
        hole.SetValue("Type", ObjectTypeEnum.kHoleFeatureObject)

        Dim square = View("AUX 1", DrawingViewTypeEnum.kAuxiliaryDrawingViewType)
        Line(square, 0, 0, 8, 0)
        HoleCircle(square, 2, 1, hole)
        HoleCircle(square, 5, 2, hole)
        Dim tilted = View("AUX 2", DrawingViewTypeEnum.kAuxiliaryDrawingViewType)
        Line(tilted, 0, 0, 6, 6)
        HoleCircle(tilted, 2, 3, hole)
        HoleCircle(tilted, 4, 5, hole)
        Dim sets As New Dictionary(Of String, LorbetorSideOrdinateSetPair)

        RoboAuxHoleDimensionHelper.WymiarujIOpiszRzutyPomocnicze(app, sheet, 1.0, app.TransientGeometry, sets)

        Assert.Equal({"AUX 1"}, sets.Keys.ToArray())
        Assert.Equal({DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kVerticalDimensionType}, Ordinates().Select(Function(s) s.Item2).ToArray())
        Assert.Equal({2.0, 5.0}, Ordinates()(0).Item1.Select(Function(p) p.X).ToArray())
    End Sub

End Class

''' <summary>
''' MASS DRAW: its mini toolbar closes when another view is activated.
''' </summary>
Public Class MassDrawChoiceTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-dims-")
    End Sub

    <Fact>
    Public Sub ClosingTheToolbarRaisesOnMiniToolbarClosedOnce()
        Dim asm = _app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        asm.Activate()
        Dim rule As New ThisRule_MassDraw(_app, Nothing)
        Dim closed As Integer = 0
        AddHandler rule.OnMiniToolbarClosed, Sub(s, e) closed += 1
        rule.Main()
        Assert.Equal(0, closed)

        ' The user switches to another document's window: the toolbar closes; switching back finds no toolbar.
        _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject).Activate()
        asm.Activate()
        Assert.Equal(1, closed)
    End Sub
End Class
