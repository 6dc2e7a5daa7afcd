Imports Inventor

' ROBO HOLE, OTWORY RZUTY with WSTAW NORMALIA (part "hole"), from the entry: a source plate A (z 20..30 mm) lying on
' the target plate B (z 0..20 mm); the target face is picked on B, then the walls of A's holes, Esc ending the source
' picks. The screws come from a family of the stand-in's Content Center, bound as the fastener binding editor's OK
' saves the rows its grid makes.
Public Class HoleProjectionTests
    Inherits RoboHoleSession

    Private ReadOnly _target As PartDocument

    Public Sub New()
        MyBase.New("evtavo-projection-")
        _target = Plate("B.ipt", 0, 2)
    End Sub

    ' OTWORY RZUTY with the settings' associative projection: the source body comes into the target as an associative
    ' copy, following its source, and the target gets the M8 threads of A's Ø9 holes.
    <Fact>
    Public Sub AssociativeSettingReachesTheProjection()
        Dim settings = Global.EVTAVO.My.MySettings.Default
        Dim was = settings.RoboHole_AssociativeProjection
        settings.RoboHole_AssociativeProjection = True
        Try
            Dim source = Plate("A.ipt", 2, 3, 0.45)
            Dim occs = Assembly(source, _target)
            Dim cylinders = Walls(source, occs(0))

            RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=False"}, {Proxy(occs(1), FaceZ(_target, 1))}.Concat(cylinders).Concat({Nothing}).ToArray())

            Dim target = Reopened(_target)
            Dim copies = DirectCast(target.ComponentDefinition.Features.NonParametricBaseFeatures, IEnumerable).Cast(Of NonParametricBaseFeature)()
            Assert.Equal({False, True}, copies.Select(Function(c) CBool(c.IsAssociative)))
            Assert.Equal({"M8x1.25 30,30", "M8x1.25 70,30"}, HoleWalls(target))
            ' The source's copy stays hidden, and the anchor sketch and the work sketch, with the projected holes' circles, are kept hidden.
            Assert.Equal({True, False}, CType(target.ComponentDefinition.SurfaceBodies, IEnumerable).Cast(Of SurfaceBody)().Select(Function(b) CBool(b.Visible)))
            Dim sketches = CType(target.ComponentDefinition.Sketches, IEnumerable).Cast(Of PlanarSketch)().ToList()
            Assert.Equal({"Sketch1", "Sketch2"}, sketches.Select(Function(k) CStr(k.Name)))
            Assert.Equal({0, 4}, sketches.Select(Function(k) CType(k.SketchCircles, IEnumerable).Cast(Of Object)().Count()))
            Assert.All(sketches, Sub(k) Assert.False(CBool(k.Visible)))
        Finally
            settings.RoboHole_AssociativeProjection = was
        End Try
    End Sub

    ' GWINT: the target's top face and A's Ø9 holes picked; the target gets the M8 threads, and each clearance hole of
    ' the source the socket screw of the catalogue row long enough for the source plate and the thread, its head on A.
    <Fact>
    Public Sub GwintProjectionInsertsItsScrews()
        SocketScrews()
        Dim source = Plate("A.ipt", 2, 3, 0.45)
        Dim occs = Assembly(source, _target)
        Dim cylinders = Walls(source, occs(0))

        RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", "RH_WzGwint"}, {Proxy(occs(1), FaceZ(_target, 1))}.Concat(cylinders).Concat({Nothing}).ToArray())

        Assert.Equal("M8x1.25", CStr(Holes(Reopened(_target)).Single().TapInfo.ThreadDesignation))
        Assert.Equal({"ISO 4762 M8x1.25 30.ipt @ A:1", "ISO 4762 M8x1.25 30.ipt @ A:1"}, Screws())
    End Sub

    ' The source's existing POD ŚRUBĘ FIT holes: blind M6 threads 8 mm deep under Ø8 x 3 mm counterbores at x = 3 and
    ' 7 cm, drilled from its face on the target.
    Private Sub FittedSeats(part As PartDocument)
        Dim holes = part.ComponentDefinition.Features.HoleFeatures
        holes.AddCBoreByDistanceExtent(HoleCentres(part, -1, 2, 3, 7), holes.CreateTapInfo(True, "ISO Metric profile", "M6x1", "6H", True), 0.8,
                                       PartFeatureExtentDirectionEnum.kPositiveExtentDirection, 0.8, 0.3)
        part.Save()
    End Sub

    ' POD ŚRUBĘ FIT: a shoulder screw family (ISO 7379, Ø8 fitted 10..40 mm, M6 thread 11 mm long) bound and saved by
    ' the binding editor's OK (its table captured); a source plate 30 mm thick with the blind seats; the target's far
    ' face and the seats' counterbores picked, CBORE MIN 4 mm: each takes the shoulder screw of the saved table's
    ' shortest row spanning the target and the 4 mm counterbore (24 mm: 25), from the target, and the seats stay blind
    ' as the join makes a blind one: the counterbore the row less the target (5 mm), the thread 11 mm beyond it (16 mm
    ' from the face), drilled 3 mm further.
    <Fact>
    Public Sub PodSrubeFitProjectionInsertTakesTheSavedFamilyTable()
        BoundFamily("", "ISO 7379", "ISO7379", {"D1", "L1", "THREADDESC", "GEL"}, {10, 12, 16, 20, 25, 30, 40}.Select(Function(length) New Object() {8, length, "M6", 11}),
                    "ŚRUBA PASOWANA ISO 7379", "D1", "L1", "Shoulder")
        Dim source = Plate("A.ipt", 2, 5)
        FittedSeats(source)
        Dim occs = Assembly(source, _target)
        Dim seats = Faces(source).Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface AndAlso f.Geometry.Radius > 0.35).Select(Function(f) Proxy(occs(0), f))

        RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", "RH_WzPodSrubeFit", "RH_JoinMinCbore=4 mm"},
                    {Proxy(occs(1), FaceZ(_target, -1))}.Concat(seats).Concat({Nothing}).ToArray())

        Dim seat = Holes(Reopened(source)).Single()
        Assert.False(CBool(seat.TapInfo.FullThreadDepth))
        Assert.Equal({0.5, 1.6, 1.9}, {seat.CBoreDepth.Value, seat.TapInfo.ThreadDepth.Value, CType(seat.Extent, DistanceExtent).Distance.Value}.Select(Function(v) Math.Round(CDbl(v), 6)))
        Assert.Equal({"ISO 7379 8 25 M6 11.ipt @ B:1", "ISO 7379 8 25 M6 11.ipt @ B:1"}, Screws())
    End Sub

    ' FASOLKI RZUTY with fasteners: the target's far face, A's M8 threads (Ø6.8) and an edge along x picked: each thread
    ' gives B a slot along the edge, its end holes Ø9 10 mm apart and its straight part cut through between them, its
    ' walls 9 mm apart, and takes the socket screw long enough for B and the thread, put in from B's far face.
    <Fact>
    Public Sub SlotProjectionCutsTheSlotsAndInsertsTheirScrews()
        SocketScrews()
        Dim source = Plate("A.ipt", 2, 3, 0.34)
        Dim occs = Assembly(source, _target)
        Dim cylinders = Walls(source, occs(0))
        Dim alongX = CType(FaceZ(source, 1).Edges, IEnumerable).Cast(Of Edge)().First(Function(e) Math.Abs(e.Geometry.StartPoint.Y - e.Geometry.EndPoint.Y) < 0.0001)

        RunRoboHole({"RH_Fasolka", "RH_FasolkaInsertFasteners=True"},
                    {Proxy(occs(1), FaceZ(_target, -1))}.Concat(cylinders).Concat({Nothing, Proxy(occs(0), alongX)}).ToArray())

        Dim target = Reopened(_target)
        Assert.Equal({"Ø9 25,30", "Ø9 35,30", "Ø9 65,30", "Ø9 75,30"}, HoleWalls(target))
        Dim cut = DirectCast(target.ComponentDefinition.Features.ExtrudeFeatures, IEnumerable).Cast(Of ExtrudeFeature)().Single()
        Assert.Equal({"30,25.5 0..20", "30,34.5 0..20", "70,25.5 0..20", "70,34.5 0..20"},
                     cut.Faces.Cast(Of Face)().Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kPlaneSurface AndAlso Math.Abs(f.Geometry.Normal.Y) > 0.5).
                         Select(Function(f) String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.#},{1:0.#} {2:0.#}..{3:0.#}", f.PointOnFace.X * 10, f.PointOnFace.Y * 10,
                                                          f.Evaluator.RangeBox.MinPoint.Z * 10, f.Evaluator.RangeBox.MaxPoint.Z * 10)).OrderBy(Function(x) x))
        Assert.Equal({"ISO 4762 M8x1.25 30.ipt @ A:1", "ISO 4762 M8x1.25 30.ipt @ A:1"}, Screws())
    End Sub

    ' OTWORY RZUTY from a face whose only openings are slots: plate A with two slots (r 4.5 mm, centres 20 mm apart at
    ' x 20..40 and 60..80 mm, y 30 mm) cut through by an extrusion of their sketch on its top face; B's top face, then
    ' A's top face picked: the slots are taken as Ø9 openings and B gets the M8 threads at their middles.
    <Fact>
    Public Sub SlotsOnlySourceFaceIsProjected()
        Dim source = Plate("A.ipt", 2, 3)
        Dim sketch As PlanarSketch = source.ComponentDefinition.Sketches.Add(FaceZ(source, 1))
        Dim at = Function(x As Double, y As Double) sketch.SketchPoints.Add(sketch.ModelToSketchSpace(_app.TransientGeometry.CreatePoint(x, y, 3)))
        For Each x In {2.0, 6.0}
            Dim a = at(x, 2.55), b = at(x + 2, 2.55), c = at(x + 2, 3.45), d = at(x, 3.45)
            sketch.SketchLines.AddByTwoPoints(a, b) : sketch.SketchLines.AddByTwoPoints(c, d)
            sketch.SketchArcs.AddByCenterStartEndPoint(at(x + 2, 3), b, c) : sketch.SketchArcs.AddByCenterStartEndPoint(at(x, 3), d, a)
        Next
        source.ComponentDefinition.Features.ExtrudeFeatures.AddByThroughAllExtent(sketch.Profiles.AddForSolid(), PartFeatureExtentDirectionEnum.kNegativeExtentDirection, PartFeatureOperationEnum.kCutOperation)
        source.Save()
        Dim occs = Assembly(source, _target)

        RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=False"}, Proxy(occs(1), FaceZ(_target, 1)), Proxy(occs(0), FaceZ(source, 1)), Nothing)

        Assert.Equal({"M8x1.25 30,30", "M8x1.25 70,30"}, HoleWalls(Reopened(_target)))
    End Sub

End Class
