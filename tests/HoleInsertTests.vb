Imports Inventor

' ROBO HOLE WSTAW NORMALIA from its entry: each of the six insert modes chosen on the toolbar, its binding combos left
' as the toolbar fills them from the binding editor's list, the picked hole edges given as CommandManager.PickAnswers,
' Esc; the normalia placed read from the saved assembly with the parts their insert constraints hold them on.
Public Class HoleInsertTests
    Inherits RoboHoleSession

    Public Sub New()
        MyBase.New("evtavo-roboinsert-")
    End Sub

    ' The families of the project's library, bound in the binding editor and saved by one OK in this order: washers
    ' ISO 7089 by hole size, nuts ISO 4032 by thread, thread inserts M5 / M6 for M8 / M10 tapped holes, socket screws
    ' ISO 4762 M8, shoulder (fitted) screws ISO 7379 Ø8, countersunk screws ISO 10642 M8 and dowels ISO 2338 Ø6, each
    ' 20..40 mm.
    Private Sub Families()
        Dim lengths = {20, 25, 30, 40}
        FastenerBindingHelpers.SaveBindingList(_app, {
            FamilyRow("Łączniki", "ISO 7089", "ISO7089", {"SIZE"}, {5, 6, 8, 10}.Select(Function(d) New Object() {d}),
                      "PODKŁADKA ISO 7089", "SIZE", "", "", "Washer"),
            FamilyRow("Łączniki", "ISO 4032", "ISO4032", {"THREAD"}, {"M5x0.8", "M6x1", "M8x1.25"}.Select(Function(t) New Object() {t}),
                      "NAKRĘTKA ISO 4032", "THREAD", "", "", "Nut"),
            FamilyRow("Łączniki", "WKŁADKA", "WKLADKA", {"THREAD", "GWINT_ZEW", "LENGTH"}, {New Object() {"M5x0.8", "M8x1.25", 10}, New Object() {"M6x1", "M10x1.5", 12}},
                      "WKŁADKA GWINTOWANA", "THREAD", "LENGTH", "", "Insert"),
            FamilyRow("Łączniki", "ISO 4762", "ISO4762", {"THREAD", "LENGTH"}, lengths.Select(Function(l) New Object() {"M8x1.25", l}),
                      "ŚRUBA ISO 4762", "THREAD", "LENGTH", "SocketHead"),
            FamilyRow("Łączniki", "ISO 7379", "ISO7379", {"DIAMETER", "LENGTH"}, lengths.Select(Function(l) New Object() {8, l}),
                      "ŚRUBA PASOWANA ISO 7379", "DIAMETER", "LENGTH", "Shoulder"),
            FamilyRow("Łączniki", "ISO 10642", "ISO10642", {"THREAD", "LENGTH"}, lengths.Select(Function(l) New Object() {"M8x1.25", l}),
                      "ŚRUBA ISO 10642", "THREAD", "LENGTH", "Countersunk"),
            FamilyRow("Łączniki", "ISO 2338", "ISO2338", {"DIAMETER", "LENGTH"}, lengths.Select(Function(l) New Object() {6, l}),
                      "KOŁEK ISO 2338", "DIAMETER", "LENGTH", "", "Dowel")})
    End Sub

    ' AUTO ŚRUBY (1) on Ø9 holes, ŚRUBY PASOWANE (2) on Ø8 holes, in plate A (z 20..30 mm) on plate B (z 0..20 mm):
    ' each hole's edge on A's top picked, then B's hole edge at its bottom as that screw's length limit (30 mm): the
    ' screw of the binding the toolbar shows for the mode, 30 mm, on A. AUTO also on a countersunk M8 hole drilled into
    ' A's top at x 50 mm (Ø9, its cone Ø18 x 90°): its Ø9 rim under the cone picked, then B's edge: the countersunk screw.
    ' thread: B's holes are M8 taps from its top instead, that thread (mm) in a 15 mm drill, and the limit edge the
    ' drill's bottom rim (25 mm): the tap's unthreaded bottom is taken off, so 20 for a 10 mm thread, its tip at the
    ' thread's end.
    <Theory>
    <InlineData(1, 0.45, "ISO 4762 M8x1.25 30.ipt @ A:1", "ISO 10642 M8x1.25 30.ipt @ A:1")>
    <InlineData(2, 0.4, "ISO 7379 8 30.ipt @ A:1", "")>
    <InlineData(1, 0.45, "ISO 4762 M8x1.25 20.ipt @ A:1", "", 10)>
    Public Sub ScrewModesPutTheShownBindingsScrewIntoEachPickedHole(mode As Integer, holeRadius As Double, screw As String, countersunk As String, Optional thread As Integer = 0)
        Families()
        Dim a = Plate("A.ipt", 2, 3, holeRadius)
        Dim b = Plate("B.ipt", 0, 2, If(thread > 0, 0, 0.34))
        Dim bHoles = b.ComponentDefinition.Features.HoleFeatures
        If thread > 0 Then bHoles.AddDrilledByDistanceExtent(HoleCentres(b, 1, 2, 3, 7), bHoles.CreateTapInfo(True, "ISO Metric profile", "M8x1.25", "6H", False, thread & " mm"), 1.5, PartFeatureExtentDirectionEnum.kPositiveExtentDirection) : b.Save()
        Dim limit = If(thread > 0, 0.5, 0)
        If countersunk <> "" Then
            a.ComponentDefinition.Features.HoleFeatures.AddCSinkByThroughAllExtent(HoleCentres(a, 1, 3, 5), 0.9, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
            a.Save()
        End If
        Dim occs = Assembly(a, b)

        Dim picks = {HoleEdge(occs(0), a, 3, 3), HoleEdge(occs(1), b, 3, limit), HoleEdge(occs(0), a, 7, 3), HoleEdge(occs(1), b, 7, limit)}.ToList()
        If countersunk <> "" Then picks.AddRange({HoleEdge(occs(0), a, 5, 2.55), HoleEdge(occs(1), b, 3, 0)})
        picks.Add(Nothing)
        RunRoboHole({"RH_Insert", "RH_ManualInsertMode:" & mode}, picks.ToArray())

        Assert.Equal(If(countersunk = "", {screw, screw}, {screw, screw, countersunk}), Screws())
    End Sub

    ' PODKŁADKI (3) and NAKRĘTKI (4) on the Ø9 (M8 clearance) holes of a plate, WKŁADKI (5) on its Ø6.8 (M8 tap
    ' drill) holes; both holes' top edges picked: the washer for size 8, the M8 nut, the insert whose outer thread is
    ' the tapped M8x1.25, each of the binding the toolbar shows, on the plate. The same washers and nuts after BRAK was
    ' chosen in JOIN (PRZELOT FIT's PODKŁ. ŁBA, its NAKRĘTKA): that BRAK is JOIN's, not the insert mode's.
    <Theory>
    <InlineData(3, 0.45, "ISO 7089 8.ipt @ A:1")>
    <InlineData(4, 0.45, "ISO 4032 M8x1.25.ipt @ A:1")>
    <InlineData(5, 0.34, "WKŁADKA M5x0.8 M8x1.25 10.ipt @ A:1")>
    <InlineData(3, 0.45, "ISO 7089 8.ipt @ A:1", "RH_JoinMode", "RH_WzPrzelotFit", "RH_JoinHeadWasherBinding:BRAK")>
    <InlineData(4, 0.45, "ISO 4032 M8x1.25.ipt @ A:1", "RH_JoinMode", "RH_WzPrzelotFit", "RH_JoinNutBinding:BRAK")>
    Public Sub HardwareModesPutTheShownBindingsPartOnEachPickedEdge(mode As Integer, holeRadius As Double, part As String, ParamArray join As String())
        Families()
        Dim a = Plate("A.ipt", 0, 1, holeRadius)
        Dim occ = Assembly(a).Single()

        RunRoboHole(join.Concat({"RH_Insert", "RH_ManualInsertMode:" & mode}).ToArray(), HoleEdge(occ, a, 3, 1), HoleEdge(occ, a, 7, 1), Nothing)

        Assert.Equal({part, part}, Screws())
    End Sub

    ' MANUAL (6) on the Ø9 holes of a plate: the user chooses the binding, then the size (ROZMIAR, which lists the bound
    ' family's sizes) and, for a screw or a dowel, one of the lengths DŁUGOŚĆ then lists from the bound family's rows.
    ' The washer binding puts the washer for size 10 on each picked edge (not the 8 the holes give), the socket screw
    ' binding M8 x 25, the fitted screw binding Ø8 x 20, the dowel binding Ø6 x 20.
    <Theory>
    <InlineData("PODKŁADKA ISO 7089", "10", "AUTO", "ISO 7089 10.ipt @ A:1")>
    <InlineData("ŚRUBA ISO 4762", "M8x1.25", "25", "ISO 4762 M8x1.25 25.ipt @ A:1")>
    <InlineData("ŚRUBA PASOWANA ISO 7379", "8", "20", "ISO 7379 8 20.ipt @ A:1")>
    <InlineData("KOŁEK ISO 2338", "6", "20", "ISO 2338 6 20.ipt @ A:1")>
    Public Sub ManualPutsTheChosenBindingsPartOfTheShownSize(binding As String, size As String, length As String, part As String)
        Families()
        Dim a = Plate("A.ipt", 0, 1, 0.45)
        Dim occ = Assembly(a).Single()

        RunRoboHole({"RH_Insert", "RH_ManualInsertMode:6", "RH_ManualInsertBinding:" & binding, "RH_ManualInsertPrimary:" & size, "RH_ManualInsertLength:" & length},
                    HoleEdge(occ, a, 3, 1), HoleEdge(occ, a, 7, 1), Nothing)

        Assert.Equal({part, part}, Screws())
    End Sub

End Class
