Imports Inventor

' ROBO HOLE, OTWORY RZUTY with WSTAW NORMALIA (and POŁĄCZENIE where said), from the entry: plate A
' (z 20..30 mm) lying on plate B (z 0..20 mm), the options the toolbar shows for the mode; holes and fasteners read
' from the saved files.
Public Class HoleProjectionInsertTests
    Inherits RoboHoleSession

    Public Sub New()
        MyBase.New("evtavo-projinsert-")
    End Sub

    ' The socket and PRZEJŚCIOWY / ↓GWINT read are the RH_WzGniazdo / RH_WzThrough the mode shows. POD ŚRUBĘ with BRAK:
    ' B's far face and A's M8 threads (Ø6.8) picked: B gets plain Ø9 holes, no counterbore, and the socket screws go in
    ' from B. GWINT with PRZEJŚCIOWY off and ↓GWINT 14 mm: B's top face and A's Ø9 holes picked: B's M8 thread is 14 mm
    ' deep and each screw spans A and that thread (20 mm). POŁĄCZENIE GWINT with STOŻEK, the countersunk screws ISO 10642
    ' bound (E's top face, then F's far face): F's clearance hole is countersunk and the screw goes in from F.
    <Fact>
    Public Sub ShownSocketAndThroughAreRead()
        SocketScrews()
        Dim a = Plate("A.ipt", 2, 3, 0.34)
        Dim b = Plate("B.ipt", 0, 2)
        Dim occs = Assembly(a, b)
        RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", "RH_WzPodSrube", "RH_WzGniazdo:BRAK"},
                    {Proxy(occs(1), FaceZ(b, -1))}.Concat(Walls(a, occs(0))).Concat({Nothing}).ToArray())
        Dim hole = Holes(Reopened(b)).Single()
        Assert.Equal(HoleTypeEnum.kDrilledHole, hole.HoleType)
        Assert.Equal({"Ø9 30,30", "Ø9 70,30"}, HoleWalls(Reopened(b)))
        Assert.Equal(2, Screws().Where(Function(s) s.StartsWith("ISO 4762 M8x1.25 ") AndAlso s.EndsWith(" @ B:1")).Count())

        Dim c = Plate("C.ipt", 2, 3, 0.45)
        Dim d = Plate("D.ipt", 0, 2)
        occs = Assembly(c, d)
        RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", "RH_WzGwint", "RH_WzThrough=False", "RH_WzTapDepth=14 mm"},
                    {Proxy(occs(1), FaceZ(d, 1))}.Concat(Walls(c, occs(0))).Concat({Nothing}).ToArray())
        Dim tap = Holes(Reopened(d)).Single()
        Assert.False(CBool(tap.TapInfo.FullThreadDepth))
        Assert.Equal(1.4, CDbl(tap.TapInfo.ThreadDepth.Value), 6)
        Assert.Equal({"ISO 4762 M8x1.25 20.ipt @ C:1", "ISO 4762 M8x1.25 20.ipt @ C:1"}, Screws())

        BoundFamily("Łączniki", "ISO 10642", "ISO10642", {"THREAD", "LENGTH"}, {20, 25, 30, 40}.Select(Function(length) New Object() {"M8x1.25", length}),
                    "ŚRUBA ISO 10642", "THREAD", "LENGTH", "Countersunk")
        Dim e = Plate("E.ipt", 2, 3)
        Dim f = Plate("F.ipt", 0, 2)
        occs = Assembly(e, f)
        RunRoboHole({"RH_JoinMode", "RH_Wzor2", "RH_WzGwint", "RH_WzGniazdo:STOŻEK", "RH_WzThrough=True", "RH_WzScrewSize:M8",
                     "RH_WzDowels=False", "RH_WzHoleCount:3"}, Proxy(occs(0), FaceZ(e, 1)), Proxy(occs(1), FaceZ(f, -1)))
        Assert.Equal(HoleTypeEnum.kCounterSinkHole, Holes(Reopened(f)).Single().HoleType)
        Assert.Equal(Enumerable.Repeat("ISO 10642 M8x1.25 40.ipt @ F:1", 3), Screws())
    End Sub

    ' The socket screws M10 x 30..60 mm, the nut M10 (ISO 4032) and the dowels Ø8 x 20..50 mm (ISO 8734) as families of
    ' the library, the binding editor's grid holding the rows (the nut's and the dowel's kinds chosen in their rows),
    ' saved by its OK.
    Private Sub M10ScrewsAndNuts()
        FastenerBindingHelpers.SaveBindingList(_app, {
            FamilyRow("Łączniki", "ISO 4762", "ISO4762", {"THREAD", "LENGTH"}, {30, 40, 45, 50, 60}.Select(Function(length) New Object() {"M10x1.5", length}),
                      "ŚRUBA ISO 4762", "THREAD", "LENGTH", "SocketHead"),
            FamilyRow("Łączniki", "ISO 4032", "ISO4032", {"THREAD", "KOH"}, {New Object() {"M10x1.5", 8.4}}, "NAKRĘTKA ISO 4032", "THREAD", "", "", "Nut"),
            FamilyRow("Łączniki", "ISO 8734", "ISO8734", {"D", "L"}, {20, 30, 40, 50}.Select(Function(length) New Object() {8, length}), "KOŁEK ISO 8734", "D", "L", "", "Dowel")})
    End Sub

    ' PRZELOT takes the screw size from the picked holes, not from the hidden screw combo (M8): B's far face, then A's
    ' Ø11 holes and its Ø8 dowel hole (x 50 mm) picked, KOŁKI off: B gets Ø11 through holes and the Ø8 one, each Ø11
    ' hole the M10 socket screw long enough for B, A, the nut and 3 mm beyond (45 mm), its head on B, and the M10 nut
    ' on A; no dowel. With the cylinders picked first (A's holes, then B's far face) the picked cylinders reach the run
    ' alike, the heads on A (the cylinders' side) and the nuts on B. WSTAW NORMALIA AUTO ŚRUBY, which has no KOŁKI, on
    ' the dowel hole (A's top edge, then B's bottom edge as the limit): the dowel (30 mm) goes in on A.
    <Theory>
    <InlineData(False, "B:1", "A:1")>
    <InlineData(True, "A:1", "B:1")>
    Public Sub PrzelotTakesTheScrewOfThePickedHoles(cylindersFirst As Boolean, head As String, nut As String)
        M10ScrewsAndNuts()
        Dim a = Plate("A.ipt", 2, 3, 0.55)
        a.ComponentDefinition.Features.HoleFeatures.AddDrilledByThroughAllExtent(HoleCentres(a, 1, 3, 5), 0.8, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        a.Save()
        Dim b = Plate("B.ipt", 0, 2)
        Dim occs = Assembly(a, b)
        Dim far = {Proxy(occs(1), FaceZ(b, -1))}
        RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", "RH_WzPrzelot", "RH_WzDowels=False", "RH_JoinNutBinding:NAKRĘTKA ISO 4032"},
                    If(cylindersFirst, Walls(a, occs(0)).Concat(far), far.Concat(Walls(a, occs(0))).Concat({Nothing})).ToArray())
        Assert.Equal({"Ø11 30,30", "Ø11 70,30", "Ø8 50,30"}, HoleWalls(Reopened(b)))
        Dim fasteners = {"ISO 4762 M10x1.5 45.ipt @ " & head, "ISO 4762 M10x1.5 45.ipt @ " & head, "ISO 4032 M10x1.5 8.4.ipt @ " & nut, "ISO 4032 M10x1.5 8.4.ipt @ " & nut}
        Assert.Equal(fasteners, Screws())

        RunRoboHole({"RH_Insert", "RH_ManualInsertMode:1"}, HoleEdge(occs(0), a, 5, 3), HoleEdge(occs(1), b, 5, 0), Nothing)
        Assert.Equal(fasteners.Concat({"ISO 8734 8 30.ipt @ A:1"}), Screws())
    End Sub

    ' WIELE PRZELOTÓW, plates C (z 0..20 mm), A (z 20..30 mm) and B (z 30..40 mm, Ø11 holes) stacked: C's far face,
    ' B's holes, Esc, then A's top face as the first part joined, Esc: C and A get the Ø11 through holes, and one M10
    ' screw long enough for all three and the nut (60 mm) goes through each, its head on C, the nut on B. Same in
    ' POŁĄCZENIE (PRZELOT M10, four holes on the centre line) on plates E, F, G stacked alike: G's top face, E's far
    ' face, then F's top face: the three get the Ø11 holes, the screws (head on G) and the nuts (on E).
    <Fact>
    Public Sub MultiThroughJoinsThreePlates()
        M10ScrewsAndNuts()
        Dim c = Plate("C.ipt", 0, 2)
        Dim a = Plate("A.ipt", 2, 3)
        Dim b = Plate("B.ipt", 3, 4, 0.55)
        Dim occs = Assembly(c, a, b)
        RunRoboHole({"RH_Otwor", "RH_OtwInsertFasteners=True", "RH_WzPrzelot", "RH_JoinMultiThrough=True", "RH_JoinNutBinding:NAKRĘTKA ISO 4032"},
                    {Proxy(occs(0), FaceZ(c, -1))}.Concat(Walls(b, occs(2))).Concat({Nothing, Proxy(occs(1), FaceZ(a, 1))}).ToArray())
        Assert.Equal({"Ø11 30,30", "Ø11 70,30"}, HoleWalls(Reopened(c)))
        Assert.Equal({"Ø11 30,30", "Ø11 70,30"}, HoleWalls(Reopened(a)))
        Assert.Equal({"ISO 4762 M10x1.5 60.ipt @ C:1", "ISO 4762 M10x1.5 60.ipt @ C:1", "ISO 4032 M10x1.5 8.4.ipt @ B:1", "ISO 4032 M10x1.5 8.4.ipt @ B:1"}, Screws())

        Dim e = Plate("E.ipt", 0, 2)
        Dim f = Plate("F.ipt", 2, 3)
        Dim g = Plate("G.ipt", 3, 4)
        occs = Assembly(e, f, g)
        RunRoboHole({"RH_JoinMode", "RH_Wzor2", "RH_WzPrzelot", "RH_WzScrewSize:M10", "RH_WzDowels=False", "RH_WzHoleCount:4", "RH_WzAutoPitch=False",
                     "RH_WzPitch1=30 mm", "RH_WzPitch2=70 mm", "RH_JoinMultiThrough=True", "RH_JoinNutBinding:NAKRĘTKA ISO 4032"},
                    Proxy(occs(2), FaceZ(g, 1)), Proxy(occs(0), FaceZ(e, -1)), Proxy(occs(1), FaceZ(f, 1)))
        For Each p In {e, f, g}
            Assert.Equal({"Ø11 15,30", "Ø11 35,30", "Ø11 65,30", "Ø11 85,30"}, HoleWalls(Reopened(p)))
        Next
        Assert.Equal(Enumerable.Repeat("ISO 4762 M10x1.5 60.ipt @ G:1", 4).Concat(Enumerable.Repeat("ISO 4032 M10x1.5 8.4.ipt @ E:1", 4)), Screws())
    End Sub

End Class
