Imports Inventor

' ROBO HOLE, POŁĄCZENIE (JOIN) from its entry, METODA CENTERLINE: plate A (z 20..30 mm, or 20..40 for the FIT kinds)
' on plate B (z 0..20 mm), A's top face picked, then B's top under it (for PRZELOT B's bottom, the end face on the
' nut's side its prompt asks for; for GWINT FIT B's bottom, where its heads stand); four holes on the long centre
' line (PITCH 30 / 70 mm), through, M8 (Ø8 for the fitted screw), each connection kind chosen on the toolbar. The
' bound families are files of the project's library: socket screws ISO 4762, shoulder screws ISO 7379 (Ø8, thread
' M6x1) and nuts ISO 4032, bound as the binding editor saves them.
Public Class HoleJoinTests
    Inherits RoboHoleSession

    Public Sub New()
        MyBase.New("evtavo-holejoin-")
    End Sub

    ' JOIN of the kind (its toolbar button) from A's top onto B; the holes of A and of B, and the fasteners placed, counted.
    ' A FIT kind is the one ROBO HOLE was closed on before, so its toolbar opens on it, and H8 is chosen in PASOWANIE.
    Private Function Join(kind As String, aTop As Double) As String()
        FastenerBindingHelpers.SaveBindingList(_app, {
            FamilyRow("Łączniki", "ISO 4762", "ISO4762", {"THREAD", "LENGTH"}, {16, 20, 25, 30, 40, 50}.Select(Function(l) New Object() {"M8x1.25", l}), "ŚRUBA ISO 4762", "THREAD", "LENGTH", "SocketHead"),
            FamilyRow("Łączniki", "ISO 7379", "ISO7379", {"SD", "SLG", "SIZE_SEL", "GEL", "KOD", "KOH"}, {16, 20, 25, 30, 40, 50}.Select(Function(l) New Object() {8, l, "M6x1", 11, 13, 5.5}),
                  "ŚRUBA ISO 7379", "SD", "SLG", "Shoulder"),
            FamilyRow("Łączniki", "ISO 4032", "ISO4032", {"THREAD", "KOH"}, {New Object() {"M6x1", 5.2}, New Object() {"M8x1.25", 6.8}}, "NAKRĘTKA ISO 4032", "THREAD", "", "", "Nut")})
        Dim a = Plate("A.ipt", 2, aTop)
        Dim b = Plate("B.ipt", 0, 2)
        Dim occs = Assembly(a, b)
        Dim fit = kind.EndsWith("Fit")
        If fit Then
            Dim before As New ThisRule_ROBOHOLE(_app, Nothing)
            SetToolbar(before, "RH_JoinMode", kind)
            Toolbar(before).CloseToolbar()
        End If
        RunRoboHole({"RH_JoinMode", "RH_Wzor2"}.Concat(If(fit, {"RH_WzPrimaryFit:H8"}, {kind, "RH_WzDowels=False"})).Concat({
                     "RH_WzThrough=True", "RH_WzScrewSize:M8", "RH_WzFitScrewSize:Ø8", "RH_WzGniazdo:BRAK",
                     "RH_WzHoleCount:4", "RH_WzAutoPitch=False", "RH_WzPitch1=30 mm", "RH_WzPitch2=70 mm"}).ToArray(),
                    Proxy(occs(0), FaceZ(a, 1)), Proxy(occs(1), FaceZ(b, If(kind.StartsWith("RH_WzPodSrube"), 1, -1))))
        Dim counted = Function(items As IEnumerable(Of String)) String.Join(", ", items.GroupBy(Function(x) x).OrderBy(Function(g) g.Key).Select(Function(g) g.Count() & " x " & g.Key))
        Return {counted(Walls(Reopened(a))), counted(Walls(Reopened(b))), counted(Screws())}
    End Function

    ' Each hole's walls in the part: its thread, if tapped, the wall's diameter and how high it reaches (z, mm).
    Private Shared Function Walls(part As PartDocument) As IEnumerable(Of String)
        Return Holes(part).SelectMany(Function(h) DirectCast(h.Faces, IEnumerable).Cast(Of Face)().Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kCylinderSurface).Select(
            Function(f) String.Format(Globalization.CultureInfo.InvariantCulture, "{0}Ø{1:0.#} {2:0.#}..{3:0.#}", If(CBool(h.Tapped), h.TapInfo.ThreadDesignation & " ", ""),
                                      f.Geometry.Radius * 20, f.Evaluator.RangeBox.MinPoint.Z * 10, f.Evaluator.RangeBox.MaxPoint.Z * 10)))
    End Function

    ' POD ŚRUBĘ: Ø9 clearance holes in A, M8 threads in B, the socket screws put in from A; PRZELOT: Ø9 in both, the
    ' screws put in from A, their nuts on B. The screws' and nuts' rows are M8x1.25, the toolbar's size M8.
    <Theory>
    <InlineData("RH_WzPodSrube", "4 x Ø9 20..30", "4 x M8x1.25 Ø6.8 0..20", "4 x ISO 4762 M8x1.25 30.ipt @ A:1")>
    <InlineData("RH_WzPrzelot", "4 x Ø9 20..30", "4 x Ø9 0..20", "4 x ISO 4032 M8x1.25 6.8.ipt @ B:1, 4 x ISO 4762 M8x1.25 40.ipt @ A:1")>
    Public Sub JoinsThroughAClearanceHoleInsertTheScrews(kind As String, holesA As String, holesB As String, fasteners As String)
        Assert.Equal({holesA, holesB, fasteners}, Join(kind, 3))
    End Sub

    ' The FIT kinds, Ø8, the toolbar opening on the kind ROBO HOLE was closed on, H8 chosen in its PASOWANIE: GWINT FIT
    ' a thread under a fitted counterbore in A (the counterbore on A's face toward B), B's fitted hole (H8), the
    ' shoulder screw put in from B, its head on B's bottom (z 0), the face picked; POD ŚRUBĘ FIT A's fitted clearance
    ' hole (H8), the thread under the counterbore in B, the screw put in from A, its head on A's top (z 40). The
    ' threaded holes have the shape the selected row (shoulder 30 mm over the other plate's 20 mm) gave them after they
    ' were made: the counterbore 10 mm deep at the face toward the other plate, the row's M6x1 thread on its Ø5 drill
    ' beyond it. PRZELOT FIT: HoleJoinFitTests.
    <Theory>
    <InlineData("RH_WzGwintFit", "4 x M6x1 Ø5 30..40, 4 x M6x1 Ø8 20..30", "4 x Ø8 0..20", "4 x ISO 7379 8 30 M6x1 11 13 5.5.ipt @ B:1", 0)>
    <InlineData("RH_WzPodSrubeFit", "4 x Ø8 20..40", "4 x M6x1 Ø5 0..10, 4 x M6x1 Ø8 10..20", "4 x ISO 7379 8 30 M6x1 11 13 5.5.ipt @ A:1", 40)>
    Public Sub FittedJoinsDrillBothPartsAndInsertTheShoulderScrews(kind As String, holesA As String, holesB As String, fasteners As String, headsZ As Double)
        Assert.Equal({holesA, holesB, fasteners}, Join(kind, 4))
        Assert.Equal({"H8"}, {"A.ipt", "B.ipt"}.SelectMany(Function(n) Holes(CType(New Inventor.Application().Documents.Open(IO.Path.Combine(_ws, n), False), PartDocument))).
                                Where(Function(h) h.HoleType = HoleTypeEnum.kDrilledHole).Select(Function(h) CStr(h.HoleDiameter.Tolerance.HoleTolerance)))
        Assert.Equal(Enumerable.Repeat(headsZ, 4), DirectCast(_asm.ComponentDefinition.Constraints, IEnumerable).Cast(Of InsertConstraint)().
                                                       Select(Function(c) Math.Round(CDbl(c.EntityOne.Geometry.Center.Z) * 10, 3)))
    End Sub

    ' PRZELOT FIT's spacer material chosen on the toolbar (C45 of the project's material library), ROBO HOLE closed
    ' (its Cancel closes the toolbar through CloseToolbar, beside MyButton's WPF, which Mono cannot load): the toolbar
    ' of ROBO HOLE started again has it chosen.
    <Fact>
    Public Sub SpacerMaterialComesBackInTheNextSession()
        Dim first As New ThisRule_ROBOHOLE(_app, Nothing)
        SetToolbar(first, "RH_JoinMode", "RH_WzPrzelotFit", "RH_JoinSpacerMaterial:C45")
        Toolbar(first).CloseToolbar()

        Dim again As New ThisRule_ROBOHOLE(_app, Nothing)
        Dim combo = Toolbar(again)._toolBar.Controls.Cast(Of MiniToolbarControl)().OfType(Of MiniToolbarComboBox)().First(Function(c) c.InternalName = "RH_JoinSpacerMaterial")
        Assert.Equal("C45", combo.SelectedItem.Text)
        Toolbar(again).CloseToolbar()
    End Sub
End Class
