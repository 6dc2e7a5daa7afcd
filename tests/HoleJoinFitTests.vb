Imports System.Globalization
Imports System.IO
Imports Inventor

' ROBO HOLE JOIN, PRZELOT FIT, from Main: plate B (z 20..30 mm) on plate A (z 0..20 mm), B's top face and its four
' edges picked, then A's bottom face; fastener families as files in the project's Content Center library, bound as
' the binding editor's OK saves the rows of its grid.
Public Class HoleJoinFitTests
    Inherits RoboHoleSession

    Public Sub New()
        MyBase.New("evtavo-joinfit-")
    End Sub

    ' The family as a file of the library folder and its row of the binding editor's grid, the row's kind chosen.
    Private Function Bound(kind As String, bindingName As String, family As String, primaryColumn As String, lengthColumn As String, profile As String,
                           columns As String(), rows As IEnumerable(Of Object())) As FastenerBindingRow
        Return FamilyRow("Łączniki", family, family.Replace(" ", ""), columns, rows, bindingName, primaryColumn, lengthColumn, profile, kind)
    End Function

    ' What is placed besides the parts, read from the saved assembly: each occurrence's file, the part whose hole edge its
    ' one insert constraint puts it on, that edge's height (z, mm) and the constraint's offset in mm (the stand-in's file
    ' keeps only the constraints' names), counted.
    Private Function Placed() As String
        Dim asm = CType(New Inventor.Application().Documents.Open(_asm.FullFileName, False), AssemblyDocument)
        Dim constraints = DirectCast(_asm.ComponentDefinition.Constraints, IEnumerable).Cast(Of InsertConstraint)().ToList()
        Return String.Join(", ", DirectCast(asm.ComponentDefinition.Occurrences, IEnumerable).Cast(Of ComponentOccurrence)().Skip(2).Select(
            Function(o)
                Dim c = constraints.Single(Function(x) CStr(x.EntityTwo.ContainingOccurrence.Name) = CStr(o.Name))
                Return Path.GetFileName(CStr(o.Definition.Document.FullFileName)) & " @ " & CStr(c.EntityOne.ContainingOccurrence.Name) & " z" &
                       (CDbl(c.EntityOne.Geometry.Center.Z) * 10).ToString("0.###", CultureInfo.InvariantCulture) & " +" &
                       (CDbl(c.Distance.Value) * 10).ToString("0.###", CultureInfo.InvariantCulture)
            End Function).GroupBy(Function(x) x).OrderBy(Function(g) g.Key).Select(Function(g) g.Count() & " x " & g.Key))
    End Function

    ' PRZELOT FIT, a floating pin (MOCOWANIE off), Ø8 H7, OFFSET 15 mm, through, C45 chosen for the spacer: B and A get
    ' the fitted Ø8 holes; the shoulder screw (ISO 7379 Ø8, M6) is the shortest whose shoulder spans the 30 mm, the
    ' head washer round it (ISO 7089 8, 1.6 mm) and a 3 mm spacer on each side (37.6 mm: 40, not 37); the shoulder
    ' left over (8.4 mm) makes one ROBOSPACER on each side, 4.2 mm thick, Ø8.5 inside (the shoulder and the 0.5 mm
    ' clearance limit), the row's head Ø13 outside, in C45; on B the spacer, the head washer past it (4.2 mm) and the
    ' screw past both (5.8 mm) on B's top, on A the same with the nut's washer (ISO 7089 6, the nut M6) and nut on A's
    ' bottom, the end face picked. With PODKŁ. ŁBA BRAK chosen no head washer is placed and stays out: the screw is 37
    ' (36 mm), the spacers take the whole 7 mm left over (3.5 mm each). With MOCOWANIE (clamp) the screw is 35 (41.2 mm
    ' in all: 30 + 11 is short) and one spacer on B leaves the clamp window's smallest gap (0.2 mm): 3.6 mm, the head washer
    ' past it and the screw past both (5.2 mm), so the shoulder ends at z 0.2, inside A; the nut's washer and nut on A.
    ' The clamp window counts the head washer: Ø12 (ISO 7379 12, M10) through B 12 mm thick, ISO 7089 12 (2.5 mm) under
    ' the head, no nut washer: 32 + 2.5 - 3 .. 32 + 2.5 - 0.2 mm, the 35 row (30 leaves the shoulder 4.5 mm short of A's
    ' bottom) and a 0.7 mm spacer, so the shoulder ends at z 0.2 again.
    <Theory>
    <InlineData("PODKŁADKA ISO 7089", False, "4 x ISO 4032 M6x1 5.ipt @ A:1 z0 +5.8, 4 x ISO 7089 6 1.6.ipt @ A:1 z0 +4.2, 4 x ISO 7089 8 1.6.ipt @ B:1 z30 +4.2, " &
                                      "4 x ISO 7379 8 40 M6 11 13 5.ipt @ B:1 z30 +5.8", "4.2")>
    <InlineData("BRAK", False, "4 x ISO 4032 M6x1 5.ipt @ A:1 z0 +5.1, 4 x ISO 7089 6 1.6.ipt @ A:1 z0 +3.5, 4 x ISO 7379 8 37 M6 11 13 5.ipt @ B:1 z30 +3.5", "3.5")>
    <InlineData("PODKŁADKA ISO 7089", True, "4 x ISO 4032 M6x1 5.ipt @ A:1 z0 +1.6, 4 x ISO 7089 6 1.6.ipt @ A:1 z0 +0, 4 x ISO 7089 8 1.6.ipt @ B:1 z30 +3.6, " &
                                      "4 x ISO 7379 8 35 M6 11 13 5.ipt @ B:1 z30 +5.2", "3.6")>
    <InlineData("PODKŁADKA ISO 7089", True, "4 x ISO 4032 M10x1.5 8.4.ipt @ A:1 z0 +0, 4 x ISO 7089 12 2.5.ipt @ B:1 z32 +0.7, " &
                                      "4 x ISO 7379 12 35 M10 16 18 8.ipt @ B:1 z32 +3.2", "0.7", 12, "BRAK", 32)>
    Public Sub PrzelotFitInsertsTheSpacersWithItsScrewNutAndWashers(headWasher As String, mounting As Boolean, fasteners As String, spacerMm As String,
                                                                   Optional size As Integer = 8, Optional nutWasher As String = "PODKŁADKA ISO 7089", Optional bTopMm As Integer = 30)
        FastenerBindingHelpers.SaveBindingList(_app, {
            Bound("Screw", "ŚRUBA PASOWANA ISO 7379", "ISO 7379", "D1", "L1", "Shoulder", {"D1", "L1", "THREADDESC", "GEL", "KOD", "KOH"},
                  {30, 35, 37, 40, 50}.Select(Function(l) New Object() {8, l, "M6", 11, 13, 5}).Concat({30, 35}.Select(Function(l) New Object() {12, l, "M10", 16, 18, 8}))),
            Bound("Nut", "NAKRĘTKA ISO 4032", "ISO 4032", "THREAD", "", "", {"THREAD", "KOH"}, {New Object() {"M6x1", 5}, New Object() {"M8x1.25", 6.5}, New Object() {"M10x1.5", 8.4}}),
            Bound("Washer", "PODKŁADKA ISO 7089", "ISO 7089", "ND", "", "", {"ND", "SD"}, {New Object() {6, 1.6}, New Object() {8, 1.6}, New Object() {12, 2.5}})})
        Dim a = Plate("A.ipt", 0, 2)
        Dim b = Plate("B.ipt", 2, bTopMm / 10)
        Dim occs = Assembly(a, b)
        Dim top = FaceZ(b, 1)
        Dim edge = Function(y As Double, x As Double) EdgeAlong(occs(1), top, y, x)

        RunRoboHole({"RH_JoinMode", "RH_Wzor1", "RH_WzPrzelotFit", "RH_WzThrough=True", "RH_WzFitScrewSize:Ø" & size,
                     "RH_WzFitMounting=" & mounting, "RH_WzOffset=15 mm", "RH_JoinScrewBinding:ŚRUBA PASOWANA ISO 7379", "RH_JoinNutBinding:NAKRĘTKA ISO 4032",
                     "RH_JoinHeadWasherBinding:" & headWasher, "RH_JoinNutWasherBinding:" & nutWasher, "RH_JoinSpacerMaterial:C45"},
                    Proxy(occs(1), top), edge(0, -1), edge(-1, 10), edge(6, -1), edge(-1, 0), Proxy(occs(0), FaceZ(a, -1)))

        Dim walls = {"15,15", "15,45", "85,15", "85,45"}.Select(Function(xy) "Ø" & size & " " & xy)
        Assert.Equal(walls, HoleWalls(Reopened(a)))
        Assert.Equal(walls, HoleWalls(Reopened(b)))
        Dim od = If(size = 8, 13, 18)
        Dim spacer = "ROBOSPACER_ID" & size & "p5_OD" & od & "_SD" & spacerMm.Replace(".", "p") & "_MATC45.ipt"
        Assert.Equal(fasteners & If(mounting, "", ", 4 x " & spacer & " @ A:1 z0 +0") & ", 4 x " & spacer & " @ B:1 z" & bTopMm & " +0", Placed())
        Dim saved = CType(New Inventor.Application().Documents.Open(Path.Combine(_ws, spacer), False), PartDocument)
        Assert.Equal({"ID " & size & ".5 mm", "OD " & od & " mm", "SD " & spacerMm & " mm", "MATERIAL ""C45"""},
                     DirectCast(saved.ComponentDefinition.Parameters.UserParameters, IEnumerable).Cast(Of Parameter)().Select(Function(p) p.Name & " " & p.Expression))
        Assert.Equal("C45", CStr(saved.ActiveMaterial.Name))
    End Sub

End Class
