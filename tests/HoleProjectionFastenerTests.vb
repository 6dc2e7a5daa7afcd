Imports System.IO
Imports Inventor

' ROBO HOLE's fasteners beyond a plain screw, from the entry (part "hole"): countersunk screws (STOŻEK), the head washer
' of REGULACJA and a fork's screws and nuts (WIDEŁKI). The families are files of the stand-in's Content Center, bound
' as the fastener binding editor's OK saves its grid's rows, each of its kind.
Public Class HoleProjectionFastenerTests
    Inherits RoboHoleSession

    Private ReadOnly _rows As New List(Of FastenerBindingRow)

    Public Sub New()
        MyBase.New("evtavo-projfast-")
    End Sub

    ' The family in the category Łączniki, its row of the kind given saved beside the rows bound before.
    Private Sub Bound(kind As String, family As String, columns As String(), rows As IEnumerable(Of Object()), bindingName As String,
                      primaryColumn As String, lengthColumn As String, Optional profile As String = "")
        _rows.Add(FamilyRow("Łączniki", family, family.Replace(" ", ""), columns, rows, bindingName, primaryColumn, lengthColumn, profile, kind))
        FastenerBindingHelpers.SaveBindingList(_app, _rows)
    End Sub

    ' M8 screws 10..50 mm of the family, bound as the screw of the head profile given.
    Private Sub M8Screws(family As String, bindingName As String, profile As String)
        Bound("Screw", family, {"THREAD", "LENGTH"}, {10, 16, 20, 25, 30, 35, 40, 50}.Select(Function(l) New Object() {"M8x1.25", l}), bindingName, "THREAD", "LENGTH", profile)
    End Sub

    ' Each insert constraint's distance (mm), as placed.
    Private Function Offsets() As List(Of Double)
        Return DirectCast(_asm.ComponentDefinition.Constraints, IEnumerable).Cast(Of InsertConstraint)().Select(Function(c) Math.Round(CDbl(c.Distance.Value) * 10, 3)).ToList()
    End Function

    ' Each countersunk hole of the part: its walls' kinds (cylinder, cone).
    Private Shared Function Countersinks(part As PartDocument) As List(Of String)
        Return Holes(part).Where(Function(h) h.HoleType = HoleTypeEnum.kCounterSinkHole).
            Select(Function(h) String.Join(",", DirectCast(h.Faces, IEnumerable).Cast(Of Face)().Select(Function(f) f.SurfaceType.ToString()).Distinct())).ToList()
    End Function

    ' POD ŚRUBĘ with STOŻEK, in OTWORY RZUTY with WSTAW NORMALIA (B's far face, then A's M8 threads picked) and in
    ' POŁĄCZENIE (A's top face, then B's, two holes on the centre line): the head side's holes are countersunk, each with
    ' its cone, and the countersunk screw chosen in ŚRUBA goes into each: ISO 7046 and ISO 10642 bound, the second chosen
    ' (neither mode shows the countersunk binding's combo, which holds the first), 30 mm: B's 20 and A's 10 mm thread
    ' counted once, in RZUTY from A's face on B. A's existing countersunk holes (Ø9, cone Ø18 x 90° at its top) in RZUTY
    ' GWINT (B's top face, then A's walls) and PRZELOT (A's walls, then B's far face) take the ISO 10642 chosen in the
    ' ŚRUBA STOŻ. these modes show, its head in A's cone, the grip counted from A's top face as for the add-in's own
    ' countersinks (GWINT 30 mm into B's new M8 threads; PRZELOT 50 mm through B's new Ø9 holes, the washer and nut on
    ' B), and no head washer under it though PODKŁ. ŁBA shows ISO 7089. CHAMFER: RZUTY POD ŚRUBĘ as the first row on A's
    ' tapped M8 holes under a Ø9 x 90° chamfer on A's face on B: the thread is seated on that face at the chamfer's rim
    ' and counted from it, the same 30 mm, its end flush with A's top.
    ' blind: RZUTY POD ŚRUBĘ on A's blind M8 threads (A 20 mm, tapped the full depth of a 15 mm drill from its face on
    ' B): the usable thread is the drill less the blind drill allowance (3 mm), so 30 mm: B's 20 and the 12 mm thread
    ' (not 35, to the drill's bottom). short: the tap's thread is 5 mm of that drill, so 25 mm, its end at the thread's.
    ' short CHAMFER: B 10 mm, the tap's thread 6 mm of that drill under the Ø9 x 90° chamfer (1.1 mm deep) counts from
    ' A's face on B, the seat at the chamfer's rim, so 16 mm, its end at the thread's (the chamfer counted twice asks 18,
    ' which the family has not: no screw).
    <Theory>
    <InlineData("RH_WzPodSrube", "ISO 10642 M8x1.25 30.ipt @ B:1")>
    <InlineData("JOIN", "ISO 10642 M8x1.25 30.ipt @ A:1")>
    <InlineData("RH_WzGwint", "ISO 10642 M8x1.25 30.ipt @ A:1")>
    <InlineData("RH_WzPrzelot", "ISO 10642 M8x1.25 50.ipt @ A:1")>
    <InlineData("CHAMFER", "ISO 10642 M8x1.25 30.ipt @ B:1")>
    <InlineData("blind", "ISO 10642 M8x1.25 30.ipt @ B:1")>
    <InlineData("short", "ISO 10642 M8x1.25 25.ipt @ B:1")>
    <InlineData("short CHAMFER", "ISO 10642 M8x1.25 16.ipt @ B:1")>
    Public Sub CountersunkHolesTakeTheCountersunkScrews(kind As String, screw As String)
        M8Screws("ISO 7046", "ŚRUBA ISO 7046", "Countersunk")
        M8Screws("ISO 10642", "ŚRUBA ISO 10642", "Countersunk")
        If kind = "RH_WzPrzelot" Then
            Bound("Nut", "ISO 4032", {"THREAD", "KOH"}, {New Object() {"M8x1.25", 6.8}}, "NAKRĘTKA ISO 4032", "THREAD", "")
            Bound("Washer", "ISO 7089", {"ND", "SD"}, {New Object() {8, 1.6}}, "PODKŁADKA ISO 7089", "ND", "")
        End If
        Dim existing = kind = "RH_WzGwint" OrElse kind = "RH_WzPrzelot"
        Dim a = Plate("A.ipt", 2, If(kind = "blind" OrElse kind.StartsWith("short"), 4, 3), If(kind = "RH_WzPodSrube", 0.34, 0))
        Dim aHoles = a.ComponentDefinition.Features.HoleFeatures
        If kind = "CHAMFER" Then aHoles.AddCSinkByThroughAllExtent(HoleCentres(a, -1, 2, 3, 7), aHoles.CreateTapInfo(True, "ISO Metric profile", "M8x1.25", "6H", True), PartFeatureExtentDirectionEnum.kPositiveExtentDirection, 0.9, Math.PI / 2) : a.Save()
        If kind = "blind" OrElse kind = "short" Then aHoles.AddDrilledByDistanceExtent(HoleCentres(a, -1, 2, 3, 7), aHoles.CreateTapInfo(True, "ISO Metric profile", "M8x1.25", "6H", kind = "blind", "5 mm"), 1.5, PartFeatureExtentDirectionEnum.kPositiveExtentDirection) : a.Save()
        If kind = "short CHAMFER" Then aHoles.AddCSinkByDistanceExtent(HoleCentres(a, -1, 2, 3, 7), aHoles.CreateTapInfo(True, "ISO Metric profile", "M8x1.25", "6H", False, "6 mm"), 1.5, PartFeatureExtentDirectionEnum.kPositiveExtentDirection, 0.9, Math.PI / 2) : a.Save()
        If existing Then
            a.ComponentDefinition.Features.HoleFeatures.AddCSinkByThroughAllExtent(HoleCentres(a, 1, 3, 3, 7), 0.9, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
            a.Save()
        End If
        Dim b = Plate("B.ipt", If(kind = "short CHAMFER", 1, 0), 2)
        Dim occs = Assembly(a, b)

        If kind = "JOIN" Then
            RunRoboHole({"RH_JoinMode", "RH_Wzor2", "RH_WzPodSrube", "RH_WzGniazdo:STOŻEK", "RH_JoinScrewBinding:ŚRUBA ISO 10642", "RH_WzThrough=True",
                         "RH_WzScrewSize:M8", "RH_WzDowels=False", "RH_WzHoleCount:2", "RH_WzAutoPitch=False", "RH_WzPitch1=30 mm"},
                        Proxy(occs(0), FaceZ(a, 1)), Proxy(occs(1), FaceZ(b, 1)))
        ElseIf existing Then
            RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", kind, "RH_JoinCountersunkBinding:ŚRUBA ISO 10642"}.
                        Concat(If(kind = "RH_WzPrzelot", {"RH_JoinHeadWasherBinding:PODKŁADKA ISO 7089"}, {})).ToArray(),
                        If(kind = "RH_WzGwint", {Proxy(occs(1), FaceZ(b, 1))}.Concat(Walls(a, occs(0))).Concat({Nothing}), Walls(a, occs(0)).Concat({Proxy(occs(1), FaceZ(b, -1))})).ToArray())
        Else
            RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", "RH_WzPodSrube", "RH_WzGniazdo:STOŻEK", "RH_JoinScrewBinding:ŚRUBA ISO 10642"},
                        {Proxy(occs(1), FaceZ(b, -1))}.Concat(Walls(a, occs(0))).Concat({Nothing}).ToArray())
        End If

        Assert.Equal({"kCylinderSurface,kConeSurface"}, Countersinks(Reopened(If(existing OrElse kind = "JOIN", a, b))))
        Dim nutSide = If(kind = "RH_WzPrzelot", {"ISO 7089 8 1.6.ipt @ B:1", "ISO 4032 M8x1.25 6.8.ipt @ B:1"}, {})
        Assert.Equal(Enumerable.Repeat(screw, 2).Concat(nutSide.SelectMany(Function(m) Enumerable.Repeat(m, 2))), Screws())
    End Sub

    ' POD ŚRUBĘ with REGULACJA and a head washer binding (ISO 7089, 1.6 mm thick), in OTWORY RZUTY with WSTAW NORMALIA
    ' (B's far face, then A's M8 threads picked) and in POŁĄCZENIE (A's top face, then B's): the washer whose thickness
    ' lengthened each screw goes under its head, and the screw stands on it, raised by 1.6 mm; in both the 30 mm row for B,
    ' A's 10 mm thread (counted once, in RZUTY from A's face on B) and the washer. In RZUTY A's existing Ø8 dowel hole
    ' takes the bound dowel (ISO 8734) from B's far face, 30 mm: B's 20 and A's 10 mm, flush with A's top.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub RegulationPutsTheHeadWasherUnderTheScrew(join As Boolean)
        M8Screws("ISO 4762", "ŚRUBA ISO 4762", "SocketHead")
        Bound("Washer", "ISO 7089", {"ND", "SD"}, {New Object() {8, 1.6}}, "PODKŁADKA ISO 7089", "ND", "")
        Bound("Dowel", "ISO 8734", {"D", "L"}, {20, 30, 40, 50}.Select(Function(l) New Object() {8, l}), "KOŁEK ISO 8734", "D", "L")
        Dim a = Plate("A.ipt", 2, 3, If(join, 0, 0.34))
        If Not join Then a.ComponentDefinition.Features.HoleFeatures.AddDrilledByThroughAllExtent(HoleCentres(a, 1, 3, 5), 0.8, PartFeatureExtentDirectionEnum.kPositiveExtentDirection) : a.Save()
        Dim b = Plate("B.ipt", 0, 2)
        Dim occs = Assembly(a, b)
        Dim regulation = {"RH_WzPodSrube", "RH_WzRegulation=True", "RH_JoinHeadWasherBinding:PODKŁADKA ISO 7089"}

        If join Then
            RunRoboHole({"RH_JoinMode", "RH_Wzor2"}.Concat(regulation).Concat({"RH_WzThrough=True", "RH_WzScrewSize:M8", "RH_WzDowels=False", "RH_WzHoleCount:2",
                         "RH_WzAutoPitch=False", "RH_WzPitch1=30 mm"}).ToArray(),
                        Proxy(occs(0), FaceZ(a, 1)), Proxy(occs(1), FaceZ(b, 1)))
        Else
            RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True"}.Concat(regulation).ToArray(),
                        {Proxy(occs(1), FaceZ(b, -1))}.Concat(Walls(a, occs(0))).Concat({Nothing}).ToArray())
        End If

        Dim head = If(join, " @ A:1", " @ B:1"), screw = "ISO 4762 M8x1.25 30.ipt"
        Dim dowel = If(join, {}, {"ISO 8734 8 30.ipt" & head})
        Assert.Equal(Enumerable.Repeat({"ISO 7089 8 1.6.ipt" & head, screw & head}, 2).SelectMany(Function(x) x).Concat(dowel), Screws())
        Assert.Equal({0, 1.6, 0, 1.6}.Concat(dowel.Select(Function(d) 0.0)), Offsets())
    End Sub

    ' WIDEŁKI with PRZELOT FIT: a fork F (prongs z 0..10 and 30..40 mm, joined at x 80..100 mm) round a plate P (z 10..30
    ' mm). Either each prong is bored Ø8 at x = 30 and 70 mm, and all four bore faces are picked, Esc, then the fork's
    ' bottom face (the nuts' side) and P's bottom face (behind the hidden fork on that side): P gets the Ø8 holes; or P
    ' has the Ø8 holes, and their walls are picked, Esc, then the fork's top face (the heads' side) and its bottom face:
    ' F gets them. A nut washer (ISO 7089) is bound. The screw's shoulder spans the fork from its head's seat to the
    ' nut's face (40 mm) and a 3 mm spacer at each end: the 50 mm row, a 5 mm ROBOSPACER under its head on the fork's
    ' top and one on the fork's bottom, the M6 nut's washer past it and the nut on the washer, on the screw's thread.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ForkTakesOneScrewABoreAndItsNutOnTheForksFace(boredFork As Boolean)
        Bound("Screw", "ISO 7379", {"D1", "L1", "THREADDESC", "GEL", "KOD"}, {10, 16, 20, 25, 30, 40, 50}.Select(Function(length) New Object() {8, length, "M6", 11, 13}),
              "ŚRUBA PASOWANA ISO 7379", "D1", "L1", "Shoulder")
        Bound("Nut", "ISO 4032", {"THREAD", "KOH"}, {New Object() {"M6x1", 5.2}}, "NAKRĘTKA ISO 4032", "THREAD", "")
        Bound("Washer", "ISO 7089", {"ND", "SD"}, {New Object() {6, 1.6}, New Object() {8, 1.6}}, "PODKŁADKA ISO 7089", "ND", "")
        Dim fork = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim brep = _app.TransientBRep, tg = _app.TransientGeometry
        Dim block = Function(x1 As Double, z0 As Double, z1 As Double)
                        Dim box = tg.CreateBox()
                        box.Extend(tg.CreatePoint(0, 0, z0)) : box.Extend(tg.CreatePoint(x1, 6, z1))
                        Return brep.CreateSolidBlock(box)
                    End Function
        Dim body = block(10, 0, 4)
        brep.DoBoolean(body, block(8, 1, 3), BooleanTypeEnum.kBooleanTypeDifference)
        For Each x In If(boredFork, {3.0, 7.0}, New Double() {})
            For Each z In {0.0, 3.0}
                brep.DoBoolean(body, brep.CreateSolidCylinderCone(tg.CreatePoint(x, 3, z), tg.CreatePoint(x, 3, z + 1), 0.4, 0.4, 0.4), BooleanTypeEnum.kBooleanTypeDifference)
            Next
        Next
        Import(fork, body)
        fork.SaveAs(Path.Combine(_ws, "F.ipt"), False)
        Dim inner = Plate("P.ipt", 1, 3, If(boredFork, 0, 0.4))
        Dim occs = Assembly(fork, inner)
        Dim source = If(boredFork, 0, 1)
        Dim cylinders = Walls(If(boredFork, fork, inner), occs(source))

        RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", "RH_WzPrzelotFit", "RH_ProjectionInsertFork=True",
                     "RH_JoinScrewBinding:ŚRUBA PASOWANA ISO 7379", "RH_JoinNutBinding:NAKRĘTKA ISO 4032", "RH_JoinNutWasherBinding:PODKŁADKA ISO 7089"},
                    cylinders.Concat({Nothing}).Concat(If(boredFork, {Proxy(occs(0), FaceZ(fork, -1)), Proxy(occs(1), FaceZ(inner, -1))},
                                                                 {Proxy(occs(0), FaceZ(fork, 1)), Proxy(occs(0), FaceZ(fork, -1))})).ToArray())

        Assert.Equal({"Ø8 30,30", "Ø8 70,30"}, HoleWalls(Reopened(If(boredFork, inner, fork))))
        Assert.Equal(Enumerable.Repeat({"ISO 7379 8 50 M6 11 13.ipt @ F:1", "ISO 7089 6 1.6.ipt @ F:1", "ISO 4032 M6x1 5.2.ipt @ F:1"}, 2).SelectMany(Function(x) x), Screws())
        ' Each insert's hole edge (z, mm) and offset: spacer and screw on the fork's top, spacer, washer and nut on its bottom.
        Assert.Equal(Enumerable.Repeat({40.0, 40, 0, 0, 0}, 2).SelectMany(Function(x) x), DirectCast(_asm.ComponentDefinition.Constraints, IEnumerable).
                         Cast(Of InsertConstraint)().Select(Function(c) Math.Round(CDbl(c.EntityOne.Geometry.Center.Z) * 10, 3)))
        Dim distances = Offsets()
        Assert.Equal(Enumerable.Repeat({0, 5, 0, 5, 6.6}, 2).SelectMany(Function(x) x), distances)
        ' The thread, 11 mm past the 50 mm shoulder from the head's seat (z 40 + 5), holds the whole nut (5.2 mm, past the washer).
        Dim shoulderEnd = 40 + distances(1) - 50
        Assert.InRange(-distances(4), shoulderEnd - 11, shoulderEnd)
        Assert.InRange(-distances(4) - 5.2, shoulderEnd - 11, shoulderEnd)
    End Sub
End Class
