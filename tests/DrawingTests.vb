Imports EVTAVO
Imports Inventor

' ROBO DRAW of part "drawing-a": the steps beneath its spinner and windows, on parts made as a user
' makes them (an imported solid cut by blocks and cylinders, hole features) and drawings of them.
Public Class DrawingTests

    Private ReadOnly _app As New Inventor.Application()
    Private ReadOnly _tg As TransientGeometry = _app.TransientGeometry

    ' A 10 x 8 x 1 cm plate (or w x d; x, y, z from 0) cut by the given cylinders (bottom centre, top
    ' centre, radius) and blocks (min, max corners) one by one, or (joined) all at once as one tool,
    ' imported as the part's base feature.
    Private Function CutPlate(blocks As Point()(), cylinders As Object(), Optional w As Double = 10, Optional d As Double = 8, Optional joined As Boolean = False) As PartDocument
        Dim brep = _app.TransientBRep
        Dim box = _app.TransientGeometry.CreateBox()
        box.Extend(_tg.CreatePoint(0, 0, 0)) : box.Extend(_tg.CreatePoint(w, d, 1))
        Dim plate = brep.CreateSolidBlock(box)
        Dim tools As New List(Of SurfaceBody)
        For i = 0 To cylinders.Length - 1 Step 3
            tools.Add(brep.CreateSolidCylinderCone(cylinders(i), cylinders(i + 1), cylinders(i + 2), cylinders(i + 2), cylinders(i + 2)))
        Next
        For Each corners In blocks
            Dim b = _app.TransientGeometry.CreateBox()
            b.Extend(corners(0)) : b.Extend(corners(1))
            tools.Add(brep.CreateSolidBlock(b))
        Next
        If joined AndAlso tools.Count > 0 Then
            For Each t In tools.Skip(1)
                brep.DoBoolean(tools(0), t, BooleanTypeEnum.kBooleanTypeUnion)
            Next
            tools.RemoveRange(1, tools.Count - 1)
        End If
        For Each t In tools
            brep.DoBoolean(plate, t, BooleanTypeEnum.kBooleanTypeDifference)
        Next
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Import(part, plate)
        Return part
    End Function

    Private Shared Function Faces(part As PartDocument) As IEnumerable(Of Face)
        Return DirectCast(part.ComponentDefinition.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)()
    End Function

    ' The plane face whose normal's z is nz, at height z.
    Private Shared Function PlaneAt(part As PartDocument, nz As Double, z As Double) As Face
        Return Faces(part).First(Function(f) TypeOf f.Geometry Is Plane AndAlso Math.Abs(f.Geometry.Normal.Z - nz) < 0.000001 AndAlso Math.Abs(f.Geometry.RootPoint.Z - z) < 0.000001)
    End Function

    ' Through holes of radius r drilled into the face at the given points.
    Private Sub Drill(part As PartDocument, face As Face, r As Double, ParamArray at As Point())
        Dim def = part.ComponentDefinition
        Dim sketch As PlanarSketch = def.Sketches.Add(face)
        Dim pts = _app.TransientObjects.CreateObjectCollection()
        For Each p In at
            pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(p)))
        Next
        def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, 2 * r, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
    End Sub

    ' A slot (or keyhole) cut through z0..z1 along y = yc: cylinders of radius r1 at x1 and r2 at x2,
    ' the block between them as wide as the smaller.
    Private Sub CutSlot(blocks As List(Of Point()), cylinders As List(Of Object), x1 As Double, r1 As Double, x2 As Double, r2 As Double, yc As Double, z0 As Double, z1 As Double)
        cylinders.AddRange({_tg.CreatePoint(x1, yc, z0), _tg.CreatePoint(x1, yc, z1), r1, _tg.CreatePoint(x2, yc, z0), _tg.CreatePoint(x2, yc, z1), r2})
        Dim w = Math.Min(r1, r2)
        blocks.Add({_tg.CreatePoint(x1, yc - w, z0), _tg.CreatePoint(x2, yc + w, z1)})
    End Sub

    ' ROBO DRAW's cutouts, as Main finds them in manual mode after the contour (none picked).
    Private Function Cutouts(part As PartDocument) As List(Of RoboCutoutDetector.RoboCutoutFeature3D)
        Dim state = RoboDrawPart(_app, part, "CzescWykryjCutoutyPoKonturze", False)
        Assert.True(CBool(state("cutoutsDetected")))
        Return DirectCast(state("cutoutFeatures"), List(Of RoboCutoutDetector.RoboCutoutFeature3D))
    End Function

    ' The plate with a through slot (centres x 3 and 6 at y 3, r 0.5), a keyhole (r 0.6 at x 8, r 0.25
    ' at x 8.8), a 1 x 1 cm pocket 0.4 deep and (drilled) a hole.
    Private Function SlotPlate(drilled As Boolean) As PartDocument
        Dim blocks As New List(Of Point()), cylinders As New List(Of Object)
        CutSlot(blocks, cylinders, 3, 0.5, 6, 0.5, 3, -1, 2)
        CutSlot(blocks, cylinders, 8, 0.6, 8.8, 0.25, 3, -1, 2)
        blocks.Add({_tg.CreatePoint(1, 1, 0.6), _tg.CreatePoint(2, 2, 2)})
        Dim part = CutPlate(blocks.ToArray(), cylinders.ToArray())
        If drilled Then Drill(part, PlaneAt(part, 1, 1), 0.3, _tg.CreatePoint(1.5, 4, 1))
        Return part
    End Function

    ' ROBO DRAW's cutouts: a through slot seen from the top and from the bottom face is one Slot (width
    ' 2r, depth the plate, its two arc centres) with the other side as its alternative; two radii make a
    ' Keyhole; a square pocket is a BlindCutout; a drilled hole is left for the hole table. A slot under a
    ' wider one 0.5 deep (sunk from the bottom face) is one CounterboreSlot; a half circle cut from the
    ' plate's edge is an OpenEdgeCutout.
    <Fact>
    Public Sub CutoutStepClassifiesSlotsKeyholesPocketsCounterboresAndNotches()
        Dim part = SlotPlate(True)
        Dim found = Cutouts(part)

        Assert.Equal({"BlindCutout", "Keyhole", "Slot"}, found.Select(Function(f) f.Kind.ToString()).OrderBy(Function(k) k))
        Dim slot = found.Single(Function(f) f.Kind = RoboCutoutDetector.RoboCutoutKind.Slot)
        Assert.Equal(RoboCutoutDetector.RoboCutoutThroughState.Through, slot.ThroughState)
        Assert.Equal({1.0, 1.0, 4.0}, {slot.Width, slot.Depth, slot.OverallLength}.Select(Function(v) Math.Round(v, 6)))
        Assert.Equal({3.0, 6.0}, slot.CharacteristicPoints.Select(Function(p) Math.Round(p.X, 6)).OrderBy(Function(x) x))
        Dim other = Assert.Single(slot.AlternativeFeatures).OpeningFace
        Assert.Equal({slot.OpeningFace, other}.OrderBy(Function(f) f.Geometry.Normal.Z), {PlaneAt(part, -1, 0), PlaneAt(part, 1, 1)})
        Dim keyhole = found.Single(Function(f) f.Kind = RoboCutoutDetector.RoboCutoutKind.Keyhole)
        Assert.Equal({1.2, 0.5}, {keyhole.Diameter1, keyhole.Diameter2}.Select(Function(v) Math.Round(v, 6)))
        Dim pocket = found.Single(Function(f) f.Kind = RoboCutoutDetector.RoboCutoutKind.BlindCutout)
        Assert.Equal(RoboCutoutDetector.RoboCutoutThroughState.Blind, pocket.ThroughState)
        Assert.Equal({0.4, 1.0}, {pocket.Depth, pocket.Width}.Select(Function(v) Math.Round(v, 6)))

        Dim blocks As New List(Of Point()), cylinders As New List(Of Object)
        CutSlot(blocks, cylinders, 3, 0.8, 6, 0.8, 3, -1, 0.5)
        CutSlot(blocks, cylinders, 3, 0.5, 6, 0.5, 3, 0.5, 2)
        part = CutPlate(blocks.ToArray(), cylinders.ToArray())
        Dim cbore = Cutouts(part).Single(Function(f) f.Kind = RoboCutoutDetector.RoboCutoutKind.CounterboreSlot)
        Assert.Equal({1.6, 0.5, 1.0, 1.0}, {cbore.CounterboreWidth, cbore.CounterboreDepth, cbore.BaseFeature.Width, cbore.Depth}.Select(Function(v) Math.Round(v, 6)))
        Assert.Same(PlaneAt(part, -1, 0), cbore.CounterboreFeature.OpeningFace)
        Assert.Same(PlaneAt(part, 1, 1), Assert.Single(cbore.AlternativeFeatures).OpeningFace)

        Dim notch = Assert.Single(Cutouts(CutPlate({}, {_tg.CreatePoint(5, 0, -1), _tg.CreatePoint(5, 0, 2), 0.5})))
        Assert.Equal(RoboCutoutDetector.RoboCutoutKind.OpenEdgeCutout, notch.Kind)
        Assert.Equal(1.0, notch.Width, 6)
        Assert.Equal(3, notch.SourceEdges.Count)
        Assert.Equal({5.0, 0.0}, {notch.CharacteristicPoints(0).X, notch.CharacteristicPoints(0).Y})
    End Sub

    ' ROBO DRAW of the part as Main runs it in manual mode (no contour picked), up to the given step.
    Private Function Analysed(part As PartDocument, Optional upTo As String = "CzescAnalizujTabele") As AnalizaTabeliIRzutow
        Return CType(RoboDrawPart(_app, part, upTo, False)("analizatorTabel"), AnalizaTabeliIRzutow)
    End Function

    ' ROBO DRAW's table analysis takes the slot and the keyhole drawn in true shape on WIDOK1 for the
    ' hole table: two rows per cutout (its arc centres, in mm from the plate's lower left corner)
    ' sharing one description; the pocket is no table cutout. The drilled hole stands in the table's point
    ' count beside them (its XDIM/YDIM cells read).
    <Fact>
    Public Sub HoleTableTakesTrueShapeSlotsAndKeyholesOfTheMainView()
        Dim part = SlotPlate(True)
        Dim analizator = Analysed(part)

        Dim rows = analizator.CutoutHoleTablePoints
        Assert.Equal(4, rows.Count)
        Dim slotRows = rows.Where(Function(r) r.FeatureKind = RoboCutoutDetector.RoboCutoutKind.Slot).OrderBy(Function(r) r.PointIndex).ToList()
        Assert.Equal({30.0, 60.0}, slotRows.Select(Function(r) Math.Round(r.Xmm, 3)).OrderBy(Function(x) x))
        Assert.All(slotRows, Sub(r) Assert.Equal(30.0, r.Ymm, 6))
        Assert.All(slotRows, Sub(r) Assert.Equal("FASOLKA Ø10x30" & vbCrLf & "PRZELOT", r.Opis))
        Dim keyRows = rows.Where(Function(r) r.FeatureKind = RoboCutoutDetector.RoboCutoutKind.Keyhole).ToList()
        Assert.Equal({80.0, 88.0}, keyRows.Select(Function(r) Math.Round(r.Xmm, 3)).OrderBy(Function(x) x))
        Assert.All(keyRows, Sub(r) Assert.Equal("KLUCZ Ø12/Ø5x8" & vbCrLf & "PRZELOT", r.Opis))
    End Sub

    ' ROBO DRAW's view deletion, as Main runs it after the table analysis: the projected views that
    ' show no hole go, but one side view always stays (the right one when none shows anything) so the
    ' part's thickness is drawn; of two opposite views that show the same holes (a hole drilled through
    ' from the left face, one from the back) one stays.
    <Fact>
    Public Sub ViewsWithoutHolesAreDeletedButOneSideViewStays()
        Assert.Equal({"WIDOK1", "WIDOK PRAWY"}, ViewsKept(CutPlate({}, {})))

        Dim part = CutPlate({}, {})
        Drill(part, Faces(part).First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.X < -0.5), 0.2, _tg.CreatePoint(0, 4, 0.5))
        Drill(part, Faces(part).First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Y > 0.5), 0.2, _tg.CreatePoint(5, 8, 0.5))
        Assert.Equal({"WIDOK1", "WIDOK LEWY", "WIDOK GÓRA"}, ViewsKept(part))
    End Sub

    ' ROBO DRAW's view deletion on a plate drilled through from its top: section A through the holes shows
    ' the plate's whole thickness, so the side views that show no hole all go. Thinned to 5 mm at y < 3 and
    ' drilled there, section A (keeping y < 1.5) shows 5 mm of its 10: one side view stays for the thickness.
    <Fact>
    Public Sub OneSideViewStaysOnlyWhenSectionAMissesPartOfTheThickness()
        Dim part = CutPlate({}, {})
        Drill(part, PlaneAt(part, 1, 1), 0.3, _tg.CreatePoint(3, 4, 1), _tg.CreatePoint(7, 4, 1))
        Assert.Equal({"WIDOK1", "A"}, ViewsKept(part))

        part = CutPlate({({_tg.CreatePoint(-1, -1, 0.5), _tg.CreatePoint(11, 3, 2)})}, {})
        Drill(part, PlaneAt(part, 1, 0.5), 0.3, _tg.CreatePoint(3, 1.5, 0.5), _tg.CreatePoint(7, 1.5, 0.5))
        Assert.Equal({"WIDOK1", "WIDOK PRAWY", "A"}, ViewsKept(part))
    End Sub

    Private Function ViewsKept(part As PartDocument) As String()
        Dim widoki = Analysed(part, "CzescKasujWidoki").MenadzerWidokow
        Dim names = DirectCast(widoki.WidokGlowny.Parent.DrawingViews, IEnumerable).Cast(Of DrawingView)().Select(Function(v) v.Name).ToArray()
        Assert.Equal(names, widoki.ListaWidokow)
        Return names
    End Function

    ' ROBO DRAW's auxiliary-view audit on a drawing of a plate drilled through from its top (two holes)
    ' and its right face (one hole): a face with holes that no view looks at square-on needs an
    ' auxiliary view, made from a view that sees the face edge-on (the main view first); a view about
    ' to be deleted that alone shows a face with holes is kept.
    <Fact>
    Public Sub AuxViewAuditPlansUncoveredHoleFacesAndKeepsTheirOnlyView()
        Dim part = CutPlate({}, {})
        Drill(part, PlaneAt(part, 1, 1), 0.2, _tg.CreatePoint(2, 2, 1), _tg.CreatePoint(2, 6, 1))
        Drill(part, Faces(part).First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.X > 0.5), 0.2, _tg.CreatePoint(10, 4, 0.5))
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim views = drawing.Sheets(1).DrawingViews
        Dim main = views.AddBaseView(part, _tg.CreatePoint2d(15, 15), 1, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        main.Name = "WIDOK1"
        views.AddProjectedView(main, _tg.CreatePoint2d(15, 5)).Name = "WIDOK2"

        Dim plans = RoboAuxiliaryViewAuditHelper.PobierzPlanRzutowPomocniczych(_app, drawing, part, Nothing, "WIDOK1", 7.0, 12.0, 1, True, Nothing)
        Assert.Equal(2, plans.Count)
        Dim plateTop = plans.Single(Function(p) Math.Abs(p.RequiredNormal.Z) > 0.5)
        Assert.True(plateTop.IsAlreadyCovered)
        Assert.Equal({"WIDOK1"}, plateTop.CoveringViewNames)
        Dim side = plans.Single(Function(p) Math.Abs(p.RequiredNormal.X) > 0.5)
        Assert.False(side.IsAlreadyCovered)
        Assert.Equal("WIDOK1", side.ParentViewName)
        Assert.True(side.ParentViewCanCreateAux)
        Assert.Equal(8.0, side.SourceEdge.StartVertex.Point.DistanceTo(side.SourceEdge.StopVertex.Point), 6)
        Assert.Equal(1, RoboAuxiliaryViewAuditHelper.LogujBrakujaceRzutyScianZOtworami(_app, drawing, part, 7.0, 1, False, Nothing))

        views.AddProjectedView(main, _tg.CreatePoint2d(30, 15)).Name = "WIDOK3"
        Dim doUsuniecia As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"WIDOK2", "WIDOK3"}
        Assert.Equal(1, RoboAuxiliaryViewAuditHelper.ChronWidokiWymaganePrzezAudyt(_app, drawing, part, doUsuniecia, 7.0, 1, "WIDOK1", 12.0, Nothing))
        Assert.Equal({"WIDOK2"}, doUsuniecia)
    End Sub

    ' ROBO DRAW's contour (KonturProcessor's extractor, as it runs on the chosen faces): the outline of
    ' the faces seen along the largest one. The plate's top is a rectangle with 4 points (which the
    ' automatic run rejects); with its corner cut away it is an L, not rectangle-like; its front face
    ' chosen beside the top adds nothing and leaves out the edge they share; a wide notch's arc (r 3
    ' from the front edge's middle) in the outline marks it curved and not rectangle-like.
    <Fact>
    Public Sub ContourOutlineOfFacesIsClassifiedAgainstItsRectangle()
        Dim extractor As New ProjectedOuterContourFromFaces(_app, 0.0001, True)
        Dim outline = Function(doc As PartDocument, faces As Face()) extractor.Extract(_app.TransientObjects.CreateObjectCollection(faces), doc.ComponentDefinition, False)

        Dim part = CutPlate({}, {})
        Dim plain = outline(part, {PlaneAt(part, 1, 1)})
        Assert.Equal(4, plain.OuterLoop.Count)
        Assert.True(plain.RectangleAnalysisValid)
        Assert.True(plain.IsRectangleLikeOuterLoop)
        Assert.Equal(1.0, plain.RectangleFillRatio, 6)
        Assert.Equal(4, plain.RectangleSupportCount)
        Assert.False(plain.HasCurvedOuterLoop)

        Dim front = Faces(part).First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Y < -0.5)
        Dim both = outline(part, {front, PlaneAt(part, 1, 1)})
        Assert.Single(both.AllLoops)
        Assert.Equal({0.0, 0.0, 10.0, 10.0}, both.OuterLoop.Select(Function(p) Math.Round(p.X, 6)).OrderBy(Function(x) x))
        Assert.True(both.IsRectangleLikeOuterLoop)

        part = CutPlate({({_tg.CreatePoint(6, 4, -1), _tg.CreatePoint(11, 9, 2)})}, {})
        Dim ell = outline(part, {PlaneAt(part, 1, 1)})
        Assert.Equal(6, ell.OuterLoop.Count)
        Assert.False(ell.IsRectangleLikeOuterLoop)
        Assert.Equal(0.8, ell.RectangleFillRatio, 6)

        part = CutPlate({}, {_tg.CreatePoint(5, 0, -1), _tg.CreatePoint(5, 0, 2), 3.0})
        Dim curved = outline(part, {PlaneAt(part, 1, 1)})
        Assert.True(curved.HasCurvedOuterLoop)
        Assert.True(curved.OuterLoop.Count > 8)
        Assert.False(curved.IsRectangleLikeOuterLoop)
    End Sub

    ' ROBO DRAW's table analysis gives up the hole table when its cutout centres pass 130 points: 66
    ' slots (132 centres, cut at once by one tool) on a plate with no drilled hole leave no table
    ' and no cutout rows.
    <Fact>
    Public Sub HoleTableIsGivenUpPastItsCutoutPointLimit()
        Dim blocks As New List(Of Point()), cylinders As New List(Of Object)
        For i = 0 To 65
            CutSlot(blocks, cylinders, 1 + 2.5 * (i Mod 11), 0.2, 1.6 + 2.5 * (i Mod 11), 0.2, 1.5 + 3 * (i \ 11), -1, 2)
        Next
        Dim part = CutPlate(blocks.ToArray(), cylinders.ToArray(), 28, 18, True)
        Dim analizator = Analysed(part)
        Assert.True(analizator.TabelaOtworowPominietaPrzezLimit)
        Assert.Empty(analizator.CutoutHoleTablePoints)
    End Sub

    ' ROBO DRAW's engraving rule: a 3 x 1 cm pocket 0.1 deep cut by an extrusion of a sketch on the plate's
    ' top face is a BlindCutout, but with text written in that sketch it is an engraving and no cutout.
    <Fact>
    Public Sub EngravingCutFromASketchWithTextIsNoCutout()
        Dim engraved = Function(text As String)
                           Dim part = CutPlate({}, {})
                           Dim sketch As PlanarSketch = part.ComponentDefinition.Sketches.Add(PlaneAt(part, 1, 1))
                           sketch.SketchLines.AddAsTwoPointRectangle(sketch.ModelToSketchSpace(_tg.CreatePoint(2, 2, 1)), sketch.ModelToSketchSpace(_tg.CreatePoint(5, 3, 1)))
                           If text IsNot Nothing Then sketch.TextBoxes.AddFitted(sketch.ModelToSketchSpace(_tg.CreatePoint(2.2, 2.8, 1)), text)
                           part.ComponentDefinition.Features.ExtrudeFeatures.AddByDistanceExtent(sketch.Profiles.AddForSolid(), 0.1, PartFeatureExtentDirectionEnum.kNegativeExtentDirection, PartFeatureOperationEnum.kCutOperation)
                           Return Cutouts(part).Select(Function(f) f.Kind.ToString())
                       End Function
        Assert.Equal({"BlindCutout"}, engraved(Nothing))
        Assert.Empty(engraved("EVTAVO"))
    End Sub

End Class
