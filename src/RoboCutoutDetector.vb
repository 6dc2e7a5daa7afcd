Imports Inventor
Imports System.Globalization

''' <summary>
''' Rozpoznaje wycięcia na największym korpusie części: fasolki, dziurki od klucza, fasolki z
''' pogłębieniem, wycięcia od krawędzi i pozostałe wycięcia (na wylot, ślepe, z pogłębieniem,
''' zamknięte). Pętla krawędzi na płaskiej ścianie jest otworem wycięcia; ściany boczne za nią
''' mówią, czy wycięcie idzie na wylot (kończy się na ścianie przeciwnej) czy ma dno. Pojedyncze
''' okręgi to zwykłe otwory i zostają dla tabeli otworów. Wymiary są w cm, jak w API Inventora.
''' </summary>
Public Class RoboCutoutDetector

    ''' <summary>
    ''' Slot has two equal end arcs and Keyhole two different ones. The two counterbore kinds come
    ''' only from merging a blind cutout with a through cutout in its floor.
    ''' </summary>
    Public Enum RoboCutoutKind
        Slot
        Keyhole
        CounterboreSlot
        OpenEdgeCutout
        TrueShapeCutout
        EncapsulatedCutout
        BlindCutout
        CounterBoreCutout
    End Enum

    Public Enum RoboCutoutAnalyzeMode
        Auto
    End Enum

    ''' <summary>
    ''' Blind is the starting state; a cutout becomes Through only when a parallel face is reached
    ''' through one of its inner loops.
    ''' </summary>
    Public Enum RoboCutoutThroughState
        Through
        Blind
    End Enum

    ''' <summary>
    ''' One detected cutout. Lengths are in cm on the opening face; Depth is the distance between
    ''' the opening plane and the bottom or opposite plane.
    ''' </summary>
    Public Class RoboCutoutFeature3D
        Public Property Kind As RoboCutoutKind
        Public Property ThroughState As RoboCutoutThroughState
        Public Property StableKey As String
        Public Property OpeningFace As Face
        Public Property OpeningNormal As UnitVector
        Public Property SourceEdges As New List(Of Edge)
        ''' <summary>Łuki wycięcia; ich środki i średnice opisują fasolkę lub klucz.</summary>
        Public Property RadiusEdges As New List(Of Edge)
        ''' <summary>Środki łuków (fasolka, klucz) albo środek łuku wycięcia od krawędzi.</summary>
        Public Property CharacteristicPoints As New List(Of Point)
        ''' <summary>
        ''' For slot and keyhole this is the smaller arc diameter; for other inner-loop cutouts it
        ''' is the smallest loop extent in the face plane.
        ''' </summary>
        Public Property Width As Double
        Public Property Depth As Double
        ''' <summary>
        ''' Centre distance plus both radii, e.g. centres 2 apart with radii 0.5 and 0.5 give 3.
        ''' </summary>
        Public Property OverallLength As Double
        ''' <summary>
        ''' For slot and keyhole, Radius1 holds the larger arc and Radius2 the smaller.
        ''' </summary>
        Public Property Radius1 As Double
        Public Property Radius2 As Double
        Public Property Diameter1 As Double
        Public Property Diameter2 As Double
        ''' <summary>
        ''' Filled only on merged counterbore features, from the blind cutout's width, overall
        ''' length and depth.
        ''' </summary>
        Public Property CounterboreWidth As Double
        Public Property CounterboreLength As Double
        Public Property CounterboreDepth As Double
        ''' <summary>Przy pogłębieniu: wycięcie na wylot w dnie pogłębienia.</summary>
        Public Property BaseFeature As RoboCutoutFeature3D
        ''' <summary>Przy pogłębieniu: samo pogłębienie (ślepe).</summary>
        Public Property CounterboreFeature As RoboCutoutFeature3D
        ''' <summary>To samo wycięcie widziane z innej ściany (np. z drugiej strony blachy).</summary>
        Public Property AlternativeFeatures As New List(Of RoboCutoutFeature3D)

        ''' <summary>
        ''' TransientKey of the flat bottom face of a blind cutout, or -1 when there is none;
        ''' PolaczPoglebienia matches it against the opening face of a through cutout.
        ''' </summary>
        Friend BottomFaceKey As Long = -1
    End Class

    ''' <summary>
    ''' Length tolerance in cm, i.e. 5 µm.
    ''' </summary>
    Private Const TOL As Double = 0.0005
    ''' <summary>
    ''' Normals count as parallel when the absolute value of their cosine reaches 0.999, about 2.6°;
    ''' opposite normals also pass.
    ''' </summary>
    Private Const PARALLEL_COS As Double = 0.999
    Private Const LOG_FILE As String = "ROBO_CUTOUT_DETECTOR_log.txt"

    ''' <summary>
    ''' Zwraca wykryte wycięcia (nigdy Nothing). highlightInModel zaznacza ściany otwarcia w modelu,
    ''' onlyThrough pomija wycięcia ślepe. Ściany grawerów z detektora są pomijane.
    ''' </summary>
    Public Shared Function AnalyzePart(app As Inventor.Application, partDoc As PartDocument, clearLog As Boolean, highlightInModel As Boolean,
                                       mode As RoboCutoutAnalyzeMode, onlyThrough As Boolean, Optional grawerDetector As GrawerDetector = Nothing) As List(Of RoboCutoutFeature3D)
        Dim result As New List(Of RoboCutoutFeature3D)
        If clearLog Then RoboLog.ClearLogFile(LOG_FILE, "ROBODRAW", RoboLog.ENABLE_CUTOUT_DETECTOR_LOG)
        If partDoc Is Nothing Then Return result

        ' Only the largest solid body is examined, so cutouts in other bodies are not reported.
        Dim body As SurfaceBody = RoboBodyHelper.GetLargestSolidBody(CType(partDoc.ComponentDefinition, ComponentDefinition))
        If body Is Nothing Then Return result
        Log("ANALYZE START | doc=" & OneLine(partDoc.DisplayName) & " | mode=" & mode.ToString() & " | faces=" & body.Faces.Count)

        Dim found As New List(Of RoboCutoutFeature3D)
        ' Every planar face is visited, so a through cutout can be found from each side of the
        ' plate; the StableKey pass below folds these together.
        For Each oFace As Face In body.Faces
            If oFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For
            If grawerDetector IsNot Nothing AndAlso grawerDetector.IsAnyTextFace(oFace) Then Continue For

            For Each oLoop As EdgeLoop In oFace.EdgeLoops
                ' A failure inside one loop is logged, and only that loop's cutouts are lost.
                Try
                    If oLoop.IsOuterEdgeLoop Then
                        found.AddRange(AnalizujPetleZewnetrzna(oFace, oLoop, grawerDetector))
                    Else
                        Dim f = AnalizujPetleWewnetrzna(oFace, oLoop, grawerDetector)
                        If f IsNot Nothing Then found.Add(f)
                    End If
                Catch ex As Exception
                    Log("LOOP FAIL | err=" & OneLine(ex.Message))
                End Try
            Next
        Next

        ' Merging runs before grouping, so the merged feature, carrying the through part's key,
        ' can absorb a twin with the same key as an alternative.
        PolaczPoglebienia(found)

        For Each f In found
            ' Filtering before grouping keeps blind cutouts out of the alternatives of through
            ' ones.
            If onlyThrough AndAlso f.ThroughState <> RoboCutoutThroughState.Through Then Continue For
            ' The first feature with a key goes into the result; later ones with the same key are
            ' attached to it as AlternativeFeatures.
            Dim same = result.FirstOrDefault(Function(r) r.StableKey = f.StableKey)
            If same IsNot Nothing Then
                same.AlternativeFeatures.Add(f)
            Else
                result.Add(f)
            End If
        Next

        If highlightInModel Then
            For Each f In result
                ' Selection failures are ignored, and highlighting does not change the returned
                ' list.
                Try : partDoc.SelectSet.Select(f.OpeningFace) : Catch : End Try
            Next
        End If

        For Each f In result
            Log("CUTOUT | kind=" & f.Kind.ToString() & " | through=" & f.ThroughState.ToString() & " | key=" & f.StableKey & " | width=" & Num(f.Width) & " | depth=" & Num(f.Depth) & " | alternatives=" & f.AlternativeFeatures.Count)
        Next
        Log("ANALYZE END | count=" & result.Count)
        Return result
    End Function

    ''' <summary>Łączy wiersze tekstu (np. komunikatu wyjątku) w jeden wiersz logu.</summary>
    Public Shared Function OneLine(text As String) As String
        If text Is Nothing Then Return ""
        Return String.Join(" ", text.Split({vbCr, vbLf, vbTab}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim())).Trim()
    End Function

    Private Shared Function AnalizujPetleWewnetrzna(oFace As Face, oLoop As EdgeLoop, grawer As GrawerDetector) As RoboCutoutFeature3D
        Dim edges = Krawedzie(oLoop)
        If edges.Count = 0 Then Return Nothing
        ' Pojedynczy okrąg (albo dwa łuki jednego okręgu) to zwykły otwór.
        If edges.Count = 1 AndAlso edges(0).GeometryType = CurveTypeEnum.kCircleCurve Then Return Nothing

        Dim arcs = edges.Where(Function(e) e.GeometryType = CurveTypeEnum.kCircularArcCurve).ToList()
        Dim lines = edges.Where(Function(e) e.GeometryType = CurveTypeEnum.kLineSegmentCurve).ToList()
        If arcs.Count = edges.Count AndAlso arcs.Count = 2 AndAlso WspolnySrodek(arcs(0), arcs(1)) Then Return Nothing

        Dim sides = ScianyBoczne(oFace, edges)
        ' A cutout bordered by any engraving face is dropped entirely.
        If grawer IsNot Nothing AndAlso sides.Any(Function(s) grawer.IsAnyTextFace(s)) Then Return Nothing

        Dim f As New RoboCutoutFeature3D With {.OpeningFace = oFace, .OpeningNormal = NormalnaSciany(oFace)}
        f.SourceEdges.AddRange(edges)
        ' Depth is set before classification because the kind of a non-slot loop depends on
        ' ThroughState and BottomFaceKey.
        UstawGlebokosc(f, oFace, sides)

        ' Exactly two arcs and two lines make a slot or keyhole; any other mix falls to the
        ' generic branch.
        If arcs.Count = 2 AndAlso lines.Count = 2 AndAlso edges.Count = 4 Then
            Dim r1 As Double = CDbl(arcs(0).Geometry.Radius)
            Dim r2 As Double = CDbl(arcs(1).Geometry.Radius)
            ' The whole line is the If body. When the second arc is larger, both the list and the
            ' radii are swapped, so index 0 and r1 hold the larger arc: radii 0.3 and 0.5 end as
            ' r1 = 0.5, r2 = 0.3.
            If r2 > r1 Then arcs.Reverse() : Dim t = r1 : r1 = r2 : r2 = t
            f.RadiusEdges.AddRange(arcs)
            f.CharacteristicPoints.Add(arcs(0).Geometry.Center)
            f.CharacteristicPoints.Add(arcs(1).Geometry.Center)
            f.Radius1 = r1 : f.Radius2 = r2
            f.Diameter1 = 2 * r1 : f.Diameter2 = 2 * r2
            f.OverallLength = Odleglosc(Wsp(f.CharacteristicPoints(0)), Wsp(f.CharacteristicPoints(1))) + r1 + r2
            ' Radii equal within TOL give a slot of width 2·r1. Otherwise the result is a keyhole
            ' whose width is the smaller diameter, 0.6 for the example above.
            If Math.Abs(r1 - r2) <= TOL Then
                f.Kind = RoboCutoutKind.Slot
                f.Width = 2 * r1
            Else
                f.Kind = RoboCutoutKind.Keyhole
                f.Width = 2 * r2
            End If
        Else
            ' Through gives TrueShapeCutout, blind with a flat bottom gives BlindCutout, and blind
            ' without one gives EncapsulatedCutout.
            f.Kind = If(f.ThroughState = RoboCutoutThroughState.Through, RoboCutoutKind.TrueShapeCutout,
                        If(f.BottomFaceKey >= 0, RoboCutoutKind.BlindCutout, RoboCutoutKind.EncapsulatedCutout))
            f.Width = SzerokoscPetli(edges, f.OpeningNormal)
        End If

        f.StableKey = Klucz(f, edges)
        Return f
    End Function

    ''' <summary>
    ''' Wycięcie od krawędzi: łuk pętli zewnętrznej o kącie ~180°, wchodzący w materiał: jego środek
    ''' leży poza obrysem ściany, o promień od niej. Zaokrąglony koniec wystaje na zewnątrz: środek ma
    ''' w obrysie (w materiale albo w otworze ucha), bliżej ściany niż łuk. Wklęsły narożnik ma kąt 90°.
    ''' </summary>
    Private Shared Function AnalizujPetleZewnetrzna(oFace As Face, oLoop As EdgeLoop, grawer As GrawerDetector) As List(Of RoboCutoutFeature3D)
        ' Each half-round arc of the outer loop is tested on its own, so one face can yield
        ' several open-edge cutouts.
        Dim result As New List(Of RoboCutoutFeature3D)
        Dim edges = Krawedzie(oLoop)

        For i As Integer = 0 To edges.Count - 1
            Dim e = edges(i)
            If e.GeometryType <> CurveTypeEnum.kCircularArcCurve Then Continue For
            Dim arc = e.Geometry
            Dim r As Double = CDbl(arc.Radius)
            If r <= TOL Then Continue For
            ' Half-circle test: the chord between the arc ends must equal the diameter within 1%
            ' of r plus TOL. For r = 0.5 the chord must lie within 0.0055 of 1.0.
            If Math.Abs(Odleglosc(Wsp(arc.StartPoint), Wsp(arc.EndPoint)) - 2 * r) > 0.01 * r + TOL Then Continue For

            Dim c = Wsp(arc.Center)
            Dim naScianie = Wsp(oFace.GetClosestPointTo(arc.Center))
            ' When the centre lies on the face, the closest point is the centre itself, giving
            ' distance 0 and a skip. A recess into the material puts the centre off the face, at
            ' least about r away.
            If Odleglosc(c, naScianie) < r - TOL Then Continue For

            ' The group is the arc plus its loop neighbours, wrapping around: for i = 0 in a
            ' five-edge loop the previous edge is index 4. With two edges only the previous one is
            ' added, since the next would be the same edge.
            Dim group As New List(Of Edge) From {e}
            If edges.Count > 1 Then
                group.Insert(0, edges((i - 1 + edges.Count) Mod edges.Count))
                If edges.Count > 2 Then group.Add(edges((i + 1) Mod edges.Count))
            End If

            Dim sides = ScianyBoczne(oFace, group)
            If grawer IsNot Nothing AndAlso sides.Any(Function(s) grawer.IsAnyTextFace(s)) Then Continue For

            Dim f As New RoboCutoutFeature3D With {
                .Kind = RoboCutoutKind.OpenEdgeCutout, .OpeningFace = oFace, .OpeningNormal = NormalnaSciany(oFace),
                .Width = 2 * r, .Radius1 = r, .Diameter1 = 2 * r}
            f.SourceEdges.AddRange(group)
            f.RadiusEdges.Add(e)
            f.CharacteristicPoints.Add(arc.Center)
            ' Depth and ThroughState come from the faces behind the arc and its two neighbours.
            UstawGlebokosc(f, oFace, sides)
            f.StableKey = Klucz(f, group)
            result.Add(f)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Ślepe wycięcie, w którego dnie jest wycięcie na wylot, staje się pogłębieniem: fasolka z
    ''' fasolką → CounterboreSlot, inne → CounterBoreCutout. Wycięcie z dna nie jest już osobne.
    ''' </summary>
    Private Shared Sub PolaczPoglebienia(found As List(Of RoboCutoutFeature3D))
        ' Iterates a copy because entries are replaced and removed in place. Through cutouts
        ' removed here may still come up in the copy, but the Blind check skips them.
        For Each cbore In found.ToList()
            If cbore.BottomFaceKey < 0 OrElse cbore.ThroughState <> RoboCutoutThroughState.Blind Then Continue For
            ' The partner must be a through cutout whose opening face is this blind cutout's
            ' bottom face; the first such match is used.
            Dim inner = found.FirstOrDefault(Function(x) x IsNot cbore AndAlso x.Kind <> RoboCutoutKind.OpenEdgeCutout AndAlso
                                                 x.ThroughState = RoboCutoutThroughState.Through AndAlso
                                                 CLng(x.OpeningFace.TransientKey) = cbore.BottomFaceKey)
            If inner Is Nothing Then Continue For

            ' Width, radii and length come from the through part and the counterbore values from
            ' the blind part. Depth adds both, e.g. 0.3 + 0.7 = 1.0, and the StableKey is the
            ' through part's.
            Dim f As New RoboCutoutFeature3D With {
                .Kind = If(cbore.Kind = RoboCutoutKind.Slot AndAlso inner.Kind = RoboCutoutKind.Slot, RoboCutoutKind.CounterboreSlot, RoboCutoutKind.CounterBoreCutout),
                .ThroughState = RoboCutoutThroughState.Through, .OpeningFace = cbore.OpeningFace, .OpeningNormal = cbore.OpeningNormal,
                .Width = inner.Width, .Depth = cbore.Depth + inner.Depth, .OverallLength = inner.OverallLength,
                .Radius1 = inner.Radius1, .Radius2 = inner.Radius2, .Diameter1 = inner.Diameter1, .Diameter2 = inner.Diameter2,
                .CounterboreWidth = cbore.Width, .CounterboreLength = cbore.OverallLength, .CounterboreDepth = cbore.Depth,
                .BaseFeature = inner, .CounterboreFeature = cbore, .StableKey = inner.StableKey}
            f.SourceEdges.AddRange(cbore.SourceEdges)
            f.RadiusEdges.AddRange(cbore.RadiusEdges)
            f.RadiusEdges.AddRange(inner.RadiusEdges)
            f.CharacteristicPoints.AddRange(inner.CharacteristicPoints)
            ' The merged feature takes the blind cutout's place, and the through cutout leaves the
            ' list.
            found(found.IndexOf(cbore)) = f
            found.Remove(inner)
        Next
    End Sub

    ''' <summary>
    ''' Dno: płaska, równoległa ściana za ścianami bocznymi, do której prowadzi jej pętla zewnętrzna
    ''' (ślepe, głębokość = odległość płaszczyzn). Pętla wewnętrzna ściany równoległej oznacza
    ''' ścianę przeciwną (na wylot). Brak obu: zamknięte wycięcie bez płaskiego dna.
    ''' </summary>
    Private Shared Sub UstawGlebokosc(f As RoboCutoutFeature3D, oFace As Face, sides As List(Of Face))
        ' p0 is a point on the opening plane; distances to candidate planes are measured along its
        ' unit normal.
        Dim n = WspWektora(f.OpeningNormal)
        Dim p0 = Wsp(oFace.Geometry.RootPoint)
        ' Opening and side faces are excluded, so only faces lying beyond the sides are
        ' candidates.
        Dim known As New HashSet(Of Long)(sides.Select(Function(s) CLng(s.TransientKey)))
        known.Add(CLng(oFace.TransientKey))
        ' Blind is the default; if no parallel face is found, BottomFaceKey stays -1 and Depth
        ' stays 0.
        f.ThroughState = RoboCutoutThroughState.Blind

        For Each side In sides
            For Each e As Edge In side.Edges
                For Each g As Face In e.Faces
                    If known.Contains(CLng(g.TransientKey)) OrElse g.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For
                    Dim ng = WspWektora(NormalnaSciany(g))
                    If Math.Abs(Iloczyn(n, ng)) < PARALLEL_COS Then Continue For

                    Dim pg = Wsp(g.Geometry.RootPoint)
                    Dim d As Double = Math.Abs(Iloczyn(n, {pg(0) - p0(0), pg(1) - p0(1), pg(2) - p0(2)}))
                    ' If the face is reached through its outer loop, it is a floor; the search
                    ' continues, and a later floor overwrites BottomFaceKey and Depth. If it is
                    ' reached through an inner loop, the cutout pierces that face: it becomes
                    ' Through, the floor is cleared and the search stops (for a 1 cm plate, Depth
                    ' 1).
                    If CzyKrawedzWPetliZewnetrznej(g, e) Then
                        f.BottomFaceKey = CLng(g.TransientKey)
                        f.Depth = d
                    Else
                        f.ThroughState = RoboCutoutThroughState.Through
                        f.BottomFaceKey = -1
                        f.Depth = d
                        Exit Sub
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Finds the face loop that holds the edge by TransientKey and reports whether that loop is the
    ''' outer one; an edge found in no loop gives False.
    ''' </summary>
    Private Shared Function CzyKrawedzWPetliZewnetrznej(face As Face, edge As Edge) As Boolean
        Dim key As Long = CLng(edge.TransientKey)
        For Each oLoop As EdgeLoop In face.EdgeLoops
            If Krawedzie(oLoop).Any(Function(x) CLng(x.TransientKey) = key) Then Return CBool(oLoop.IsOuterEdgeLoop)
        Next
        Return False
    End Function

    Private Shared Function Krawedzie(oLoop As EdgeLoop) As List(Of Edge)
        Dim result As New List(Of Edge)
        For Each e As Edge In oLoop.Edges
            result.Add(e)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Side faces are all faces on the given edges except the opening face, each added once by
    ''' TransientKey.
    ''' </summary>
    Private Shared Function ScianyBoczne(oFace As Face, edges As IEnumerable(Of Edge)) As List(Of Face)
        Dim result As New List(Of Face)
        Dim own As Long = CLng(oFace.TransientKey)
        For Each e In edges
            For Each s As Face In e.Faces
                If CLng(s.TransientKey) = own OrElse result.Any(Function(x) CLng(x.TransientKey) = CLng(s.TransientKey)) Then Continue For
                result.Add(s)
            Next
        Next
        Return result
    End Function

    Private Shared Function NormalnaSciany(face As Face) As UnitVector
        Return face.Geometry.Normal
    End Function

    ''' <summary>Szerokość: najmniejszy wymiar pętli w płaszczyźnie ściany (po wierzchołkach).</summary>
    Private Shared Function SzerokoscPetli(edges As List(Of Edge), normal As UnitVector) As Double
        Dim pts = PunktyPetli(edges)
        If pts.Count < 2 Then Return 0
        Dim n = WspWektora(normal)
        ' Builds two unit axes in the face plane. The X axis is crossed with the normal unless the
        ' normal lies nearly along X, where that product would be near zero; then Y is used
        ' instead.
        Dim u = If(Math.Abs(n(0)) < 0.9, Iloczyn3({1, 0, 0}, n), Iloczyn3({0, 1, 0}, n))
        Dim v = Iloczyn3(n, u)
        Dim su = pts.Select(Function(p) Iloczyn(p, u)).ToList()
        Dim sv = pts.Select(Function(p) Iloczyn(p, v)).ToList()
        ' Extents are measured along u and v at the vertices only. For example, a 4 × 1 rectangle
        ' whose sides follow u and v gives 1.
        Return Math.Min(su.Max() - su.Min(), sv.Max() - sv.Min())
    End Function

    Private Shared Function PunktyPetli(edges As IEnumerable(Of Edge)) As List(Of Double())
        Dim pts As New List(Of Double())
        For Each e In edges
            Try
                ' Edges without vertices add no points, and an edge that throws is skipped.
                If e.StartVertex IsNot Nothing Then pts.Add(Wsp(e.StartVertex.Point))
                If e.StopVertex IsNot Nothing Then pts.Add(Wsp(e.StopVertex.Point))
            Catch
            End Try
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Klucz nie zależy od strony, z której widać wycięcie: punkty są rzutowane na płaszczyznę
    ''' prostopadłą do normalnej, więc obie strony blachy dają ten sam klucz.
    ''' </summary>
    Private Shared Function Klucz(f As RoboCutoutFeature3D, edges As IEnumerable(Of Edge)) As String
        Dim n = WspWektora(f.OpeningNormal)
        Dim pts = If(f.CharacteristicPoints.Count > 0, f.CharacteristicPoints.Select(Function(p) Wsp(p)).ToList(), PunktyPetli(edges))
        If pts.Count = 0 Then Return ""
        ' Average of the characteristic points (arc centres) or, when there are none, of the loop
        ' vertices.
        Dim c = {pts.Average(Function(p) p(0)), pts.Average(Function(p) p(1)), pts.Average(Function(p) p(2))}
        Dim along = Iloczyn(c, n)
        ' All through cutouts get the THRU label, so a through key does not record whether the
        ' cutout is a slot, keyhole or other shape.
        Dim k As String = If(f.Kind = RoboCutoutKind.OpenEdgeCutout, "OPEN", If(f.ThroughState = RoboCutoutThroughState.Through, "THRU", f.Kind.ToString().ToUpperInvariant()))
        ' Subtracting (c·n)n projects the centre onto the plane through the origin perpendicular
        ' to n. Flipping n gives the same point, so both sides of a plate agree. Example: c = (1,
        ' 2, 0.5), n = (0, 0, 1), through, width 0.6 gives "THRU|1;2;0|W0.6".
        Return k & "|" & Num(c(0) - along * n(0)) & ";" & Num(c(1) - along * n(1)) & ";" & Num(c(2) - along * n(2)) & "|W" & Num(f.Width)
    End Function

    Private Shared Function WspolnySrodek(a As Edge, b As Edge) As Boolean
        Return Odleglosc(Wsp(a.Geometry.Center), Wsp(b.Geometry.Center)) <= TOL AndAlso Math.Abs(CDbl(a.Geometry.Radius) - CDbl(b.Geometry.Radius)) <= TOL
    End Function

    ''' <summary>
    ''' Late-bound read of X, Y and Z, so it accepts Inventor points and vectors alike.
    ''' </summary>
    Private Shared Function Wsp(p As Object) As Double()
        Return {CDbl(p.X), CDbl(p.Y), CDbl(p.Z)}
    End Function

    Private Shared Function WspWektora(v As Object) As Double()
        ' Normalised to unit length; a zero vector comes back unchanged.
        Dim a = {CDbl(v.X), CDbl(v.Y), CDbl(v.Z)}
        Dim len = Math.Sqrt(Iloczyn(a, a))
        If len <= 0 Then Return a
        Return {a(0) / len, a(1) / len, a(2) / len}
    End Function

    Private Shared Function Iloczyn(a As Double(), b As Double()) As Double
        Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
    End Function

    Private Shared Function Iloczyn3(a As Double(), b As Double()) As Double()
        ' Cross product scaled to unit length.
        Dim r = {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
        Dim len = Math.Sqrt(Iloczyn(r, r))
        Return {r(0) / len, r(1) / len, r(2) / len}
    End Function

    Private Shared Function Odleglosc(a As Double(), b As Double()) As Double
        Return Math.Sqrt((a(0) - b(0)) ^ 2 + (a(1) - b(1)) ^ 2 + (a(2) - b(2)) ^ 2)
    End Function

    Private Shared Function Num(v As Double) As String
        ' Rounded to 3 decimals in the invariant culture, so keys and log lines use a dot and drop
        ' trailing zeros.
        Return Math.Round(v, 3).ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub Log(text As String)
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DETECTOR_LOG, LOG_FILE, text, "ROBODRAW")
    End Sub

End Class
