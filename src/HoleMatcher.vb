' Groups holes from different occurrences into connection clusters and turns each cluster into at
' most one validation issue, or counts it as free or internal. Match resets the two counters, and
' BuildClusters joins every pair that passes TryLink using union-find while recording each pair's
' lateral offset. ClassifyCluster then picks the connection kind for each cluster, passing single
' holes to HandleSingle, which can consult the optional coverage callback. The issues come back
' sorted by severity, then type, and the counters describe only the most recent Match call.
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Łączenie otworów w połączenia i ocena współosiowości (GDD §5.4 Zbiór A).
''' Otwory z różnych wystąpień, leżące blisko siebie i prawie równolegle,
''' łączone są w klastry; każdy klaster daje jeden komunikat: połączenie
''' z oceną osiowości, brak gwintu albo nierozpoznany układ otworów.
''' </summary>
Public NotInheritable Class HoleMatcher
    ''' <summary>
    ''' When the constructor receives Nothing, this falls back to a default MatcherThresholds
    ''' instance, so it is never Nothing.
    ''' </summary>
    Private ReadOnly _t As MatcherThresholds
    ' Opcjonalne sprawdzenie, czy wylot otworu jest zasłonięty.
    Private ReadOnly _coverage As Func(Of HoleInfo, CoverageResult)

    ' Ile otworów policzono jako swobodne (wynik ostatniego Match).
    Public ReadOnly Property FreeHoleCount As Integer
        Get
            Return _freeHoleCount
        End Get
    End Property

    ''' <summary>
    ''' Counts library-part singles and singles whose outlet is Free or PassThrough; none of these
    ''' produce an issue.
    ''' </summary>
    Private _freeHoleCount As Integer

    ''' <summary>
    ''' Read during classification, so it must be set before Match. Both multi-hole clusters and
    ''' covered singles are affected.
    ''' </summary>
    Public Property TopLevelOnly As Boolean

    ' Pominięte jako 'wewnętrzne' - otwory w obrębie jednego elementu
    ' najwyższego poziomu.
    Public ReadOnly Property InternalSkippedCount As Integer
        Get
            Return _internalSkippedCount
        End Get
    End Property

    ''' <summary>
    ''' Counts skipped items, not holes: a whole multi-hole cluster adds one, and so does each
    ''' single hole skipped as internal.
    ''' </summary>
    Private _internalSkippedCount As Integer

    Public Sub New(Optional thresholds As MatcherThresholds = Nothing,
                   Optional coverage As Func(Of HoleInfo, CoverageResult) = Nothing)
        _t = If(thresholds, New MatcherThresholds())
        _coverage = coverage
    End Sub

    ' Klastry transitywnie połączone parami otworów.
    Private NotInheritable Class Cluster
        Public ReadOnly Members As New List(Of HoleInfo)()
        ''' <summary>
        ''' Stays 0 for a single-hole cluster, because offsets are only recorded for linked pairs.
        ''' </summary>
        Public WorstOffsetMm As Double
    End Class

    ''' <summary>
    ''' Dopasowuje otwory i zwraca posortowaną listę problemów.
    ''' </summary>
    Public Function Match(holes As IReadOnlyList(Of HoleInfo)) As IReadOnlyList(Of ValidationIssue)
        ' The reset happens before the empty-input return, so an empty call still clears counts
        ' left by the previous call.
        _freeHoleCount = 0
        _internalSkippedCount = 0
        Dim issues As New List(Of ValidationIssue)()
        If holes Is Nothing OrElse holes.Count = 0 Then Return issues

        Dim clusters = BuildClusters(holes)
        For Each c In clusters
            ClassifyCluster(c, issues)
        Next

        ' The sort uses the numeric values of the enums, so reordering IssueSeverity or IssueType
        ' members changes the output order.
        Return issues.OrderBy(Function(i) CInt(i.Severity)).ThenBy(Function(i) CInt(i.Type)).ToList()
    End Function

    ''' <summary>
    ''' Finds the root of the union-find tree, then walks the path again and points each node
    ''' straight at the root. Example: with parent = {1, 2, 2} and x = 0, the root is 2 and
    ''' parent(0) becomes 2.
    ''' </summary>
    Private Shared Function FindRoot(parent() As Integer, x As Integer) As Integer
        Dim root = x
        While parent(root) <> root
            root = parent(root)
        End While
        While parent(x) <> root
            Dim nxt = parent(x)
            parent(x) = root
            x = nxt
        End While
        Return root
    End Function

    Private Function BuildClusters(holes As IReadOnlyList(Of HoleInfo)) As List(Of Cluster)
        Dim n As Integer = holes.Count
        ' Match has already returned on an empty list, so n is at least 1 and this array has n
        ' slots.
        Dim parent(n - 1) As Integer
        For i = 0 To n - 1
            parent(i) = i
        Next

        ' Turns the angle limit into a sine once, so each pair needs only a comparison. For
        ' example, 5° gives about 0.0872.
        Dim sinLimit As Double = Math.Sin(_t.PairingMaxAngleDeg * Math.PI / 180.0)

        Dim offsets = New List(Of KeyValuePair(Of Integer, Double))()
        For i = 0 To n - 1
            ' Every unordered pair is tested once, so the cost grows with the square of the number
            ' of holes.
            For j = i + 1 To n - 1
                ' Otwory tego samego wystąpienia (podzespołu) nigdy się nie parują.
                If holes(i).OccurrenceKey = holes(j).OccurrenceKey Then Continue For
                Dim off As Double = 0
                If TryLink(holes(i), holes(j), sinLimit, off) Then
                    Dim ra = FindRoot(parent, i)
                    Dim rb = FindRoot(parent, j)
                    ' Holes can also join the same cluster transitively, through holes of other
                    ' occurrences.
                    If ra <> rb Then parent(ra) = rb
                    ' The offset is stored under i only. After the union, i and j share a root, so
                    ' either index leads to the same cluster.
                    offsets.Add(New KeyValuePair(Of Integer, Double)(i, off))
                End If
            Next
        Next

        ' Clusters are keyed by the final root index of their members.
        Dim clusters As New Dictionary(Of Integer, Cluster)()
        For i = 0 To n - 1
            Dim r As Integer = FindRoot(parent, i)
            Dim c As Cluster = Nothing
            If Not clusters.TryGetValue(r, c) Then
                c = New Cluster()
                clusters(r) = c
            End If
            c.Members.Add(holes(i))
        Next
        ' Najgorsze przesunięcie boczne spośród par w klastrze.
        For Each o In offsets
            ' The root is looked up again here, because unions made after this pair was recorded
            ' may have moved it.
            Dim c = clusters(FindRoot(parent, o.Key))
            If o.Value > c.WorstOffsetMm Then c.WorstOffsetMm = o.Value
        Next
        Return clusters.Values.ToList()
    End Function

    Private Function TryLink(a As HoleInfo, b As HoleInfo, sinLimit As Double, ByRef offset As Double) As Boolean
        offset = 0
        ' This is a cheap rejection by midpoint distance before the angle and offset tests.
        ' Example: lengths 10 and 20, gap 1, diameters 6 and 8 give 15 + 1 + 8 = 24 mm, plus the
        ' pairing radius.
        Dim clearance As Double = 0.5 * (a.LengthMm + b.LengthMm) + _t.MaxAxialGapMm +
                                  Math.Max(a.DiameterMm, b.DiameterMm)
        If (a.MidPoint - b.MidPoint).Length > clearance + _t.PairingRadiusMm Then Return False
        If Geo.SinAngle(a.AxisDir, b.AxisDir) > sinLimit Then Return False
        offset = Geo.LateralOffsetMm(a, b)
        ' The allowed offset grows with hole size. Example: a radius of 0.5 with diameters 6 and
        ' 10 gives max(0.5, 3) = 3 mm.
        Dim limit = Math.Max(_t.PairingRadiusMm, 0.5 * Math.Min(a.DiameterMm, b.DiameterMm))
        If offset > limit Then Return False
        Return Geo.AxialGapMm(a, b) <= _t.MaxAxialGapMm
    End Function

    ' --- zasady dopasowania (jeden issue na klaster) ---

    Private Sub ClassifyCluster(c As Cluster, issues As List(Of ValidationIssue))
        Dim members = c.Members
        If members.Count = 1 Then
            HandleSingle(members(0), issues)
            Return
        End If

        ' Tryb tylko-top-level: jeżeli wszystkie otwory klastra należą do tego
        ' samego elementu najwyższego poziomu, klaster to wewnętrzna struktura -
        ' nie daje issue, tylko zwiększa liczbę pominiętych.
        If TopLevelOnly AndAlso
           (From h In members Select If(h.TopLevelKey, String.Empty)).Distinct().Count() < 2 Then
            _internalSkippedCount += 1
            Return
        End If

        ' The three lists split the members with no overlap: tapped, untapped with a head recess,
        ' and untapped without one.
        Dim taps = members.Where(Function(h) h.IsTapped).ToList()
        Dim clearance = members.Where(Function(h) Not h.IsTapped AndAlso h.HasHeadRecess).ToList()
        Dim plain = members.Where(Function(h) Not h.IsTapped AndAlso Not h.HasHeadRecess).ToList()
        Dim off As Double = c.WorstOffsetMm

        If taps.Count > 0 AndAlso (clearance.Count + plain.Count) > 0 Then
            ' Co najmniej jeden otwór gwintowany i co najmniej jeden bez gwintu
            ' to wzorzec połączenia gwintowanego.
            Dim sub_ = If(clearance.Count > 0, "Połączenie gwintowane (z pogłębieniem)", "Połączenie gwintowane")
            EmitAlignment(members, off, sub_, issues)
        ElseIf clearance.Count > 0 AndAlso taps.Count = 0 Then
            ' Otwór z pogłębieniem pod łeb bez żadnego gwintu po drugiej stronie.
            Dim elsewhere = members.Where(Function(h) Not clearance.Contains(h)).ToList()
            Dim desc As String
            If elsewhere.Count = 0 Then
                desc = "tylko otwory z pogłębieniem"
            Else
                desc = String.Join("; ", elsewhere.Select(
                    Function(h) $"{h.DescribeShort()} ({h.OccurrencePath})"))
            End If
            ' The message names only the first clearance hole, while AddCluster still attaches all
            ' members.
            Dim iss1 As New ValidationIssue() With {
                .Type = IssueType.MissingThread,
                .Severity = IssueSeverity.Error,
                .Message = $"Brak gwintu: {clearance(0).DescribeShort()} ({clearance(0).OccurrencePath}) " &
                           $"— po drugiej stronie: {desc}."
            }
            AddCluster(iss1, members)
            issues.Add(iss1)
        ElseIf taps.Count = 0 AndAlso clearance.Count = 0 AndAlso plain.Count = members.Count Then
            ' Same otwory gładkie: zbliżone średnice to kołek, różne - otwory przelotowe.
            Dim diamPlain As Double = plain.Min(Function(h) h.DiameterMm)
            Dim diamMax As Double = plain.Max(Function(h) h.DiameterMm)
            ' A small spread of diameters means a dowel. Example: 8.00 and 8.05 mm with a
            ' tolerance of 0.1 give a dowel joint.
            Dim k As String = If(diamMax - diamPlain <= _t.DowelDiaTolMm,
                "Połączenie kołkowe", "Połączenie skręcane (otwory przelotowe)")
            EmitAlignment(members, off, k, issues)
        Else
            Dim iss2 As New ValidationIssue() With {
                .Type = IssueType.Unrecognized,
                .Severity = IssueSeverity.Warning,
                .Message = $"Nierozpoznana para ({members.Count} otworów): {DescribeMix(taps.Count, clearance.Count, plain.Count)} — do ręcznej weryfikacji."
            }
            AddCluster(iss2, members)
            issues.Add(iss2)
        End If
    End Sub

    Private Sub HandleSingle(h As HoleInfo, issues As List(Of ValidationIssue))
        ' Otwór w części bibliotecznej nie jest błędem.
        If h.IsLibraryPart Then
            _freeHoleCount += 1
            Return
        End If

        ' Sprawdzenie zasłonięcia wylotu; błąd analizy zostawia stan nieznany.
        Dim cov = CoverageResult.Of(CoverageState.Unknown)
        If _coverage IsNot Nothing Then
            Try
                cov = If(_coverage(h), cov)
            Catch
                ' ignorowany blad analizy zasłony
            End Try
        End If

        ' Wylot zasłonięty przez element tego samego elementu najwyższego
        ' poziomu - w trybie tylko-top-level liczony jako wewnętrzny.
        If TopLevelOnly AndAlso cov.State = CoverageState.Covered AndAlso
            String.Equals(If(cov.OtherTopLevelKey, String.Empty), If(h.TopLevelKey, String.Empty),
                          StringComparison.Ordinal) Then
            _internalSkippedCount += 1
            Return
        End If

        Dim message As String
        Select Case cov.State
            Case CoverageState.Covered
                message = $"Otwór bez pary: {h.DescribeShort()}  ({h.OccurrencePath}) " &
                          $"— wylot zasłania '{cov.OtherPart}' " &
                          $"({cov.DistanceMm:0.#} mm), bez współosiowego otworu (lub mocno przesuniętego) — możliwe zapomniane mocowanie."
            ' Neither of these states produces an issue; the hole only raises FreeHoleCount.
            Case CoverageState.Free, CoverageState.PassThrough
                ' Wylot niezasłonięty lub niejednoznaczny - otwór swobodny.
                _freeHoleCount += 1
                Return
            ' Unknown, and any other state, ends up here.
            Case Else
                message = $"Otwór bez pary: {h.DescribeShort()}  ({h.OccurrencePath}) " &
                          "— możliwe zapomniane mocowanie " &
                          "(nie sprawdzono, czy wylot jest zasłonięty)."
        End Select
        Dim iss = New ValidationIssue() With {
            .Type = IssueType.Orphan,
            .Severity = IssueSeverity.Warning,
            .Message = message
        }
        iss.Holes.Add(h)
        ' Only one hole is involved, so no duplicate check is needed, unlike in AddCluster.
        If h.Occurrence IsNot Nothing Then iss.Occurrences.Add(h.Occurrence)
        issues.Add(iss)
    End Sub

    Private Sub EmitAlignment(cluster As List(Of HoleInfo), offsetMm As Double,
                              kindLabel As String, issues As List(Of ValidationIssue))
        Dim iss As ValidationIssue
        ' Example with AlignOkMm 0.01 and AlignErrorMm 0.1: 0.05 mm is a warning, 0.2 mm is an
        ' error, and 0.005 mm is OK. An offset exactly equal to AlignErrorMm is still a warning.
        If offsetMm > _t.AlignErrorMm Then
            iss = New ValidationIssue() With {
                .Type = IssueType.Misalignment, .Severity = IssueSeverity.Error,
                .Message = $"Nieosiowość {offsetMm:0.###} mm ({kindLabel}) — prawdopodobnie niezależny szkic zamiast rzutowania.",
                .DeviationMm = offsetMm
            }
        ElseIf offsetMm >= _t.AlignOkMm Then
            iss = New ValidationIssue() With {
                .Type = IssueType.Misalignment, .Severity = IssueSeverity.Warning,
                .Message = $"Nieosiowość {offsetMm:0.###} mm ({kindLabel}) — możliwy błąd numeryczny rzutowania, do przejrzenia.",
                .DeviationMm = offsetMm
            }
        Else
            iss = New ValidationIssue() With {
                .Type = IssueType.Ok, .Severity = IssueSeverity.Info,
                .Message = $"OK: {kindLabel}, osiowość {offsetMm:0.###} mm.",
                .DeviationMm = offsetMm
            }
        End If
        AddCluster(iss, cluster)
        issues.Add(iss)
    End Sub

    ' Uzupełnienie iss.Holes i iss.Occurrences na podstawie klastra.
    Private Shared Sub AddCluster(iss As ValidationIssue, cluster As List(Of HoleInfo))
        For Each h In cluster
            iss.Holes.Add(h)
            ' Holes of one occurrence can end up in one cluster through other holes, so
            ' occurrences are deduplicated while every hole is still added.
            If h.Occurrence IsNot Nothing AndAlso Not iss.Occurrences.Contains(h.Occurrence) Then
                iss.Occurrences.Add(h.Occurrence)
            End If
        Next
    End Sub

    ''' <summary>
    ''' ClassifyCluster reaches this only for clusters that are all tapped, so only the thread count
    ''' appears in practice.
    ''' </summary>
    Private Shared Function DescribeMix(taps As Integer, clearance As Integer, plain As Integer) As String
        Dim parts As New List(Of String)()
        If taps > 0 Then parts.Add($"{taps}× gwint")
        If clearance > 0 Then parts.Add($"{clearance}× clearance")
        If plain > 0 Then parts.Add($"{plain}× otwór")
        Return String.Join(" + ", parts)
    End Function
End Class
