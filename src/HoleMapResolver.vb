' Maps a measured hole diameter to a hole-table entry that gives a key diameter, a hole type and a
' spec. The table comes from an embedded CSV or from a caller-supplied list, and the constructor
' sorts it and builds consecutive THROUGH ranges from it once. Resolve tries three steps in order:
' the nearest entry within tolerance, then the first THROUGH range that contains the value, then
' an UNKNOWN key rounded from the measurement.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports System.Globalization

Public Class HoleMapEntry
    Public Property Diameter As Double
    Public Property HoleType As String
    Public Property Spec As String
End Class

Public Class HoleResolveResult
    Public Property KeyDiameter As Double     ' Ø bazowe (np. 4.0)
    Public Property HoleType As String        ' THROUGH / TAPPED / REAMER / F7 / IMBUS90 ...
    Public Property Spec As String            ' M4 / ...
    Public Property IsExact As Boolean        ' czy trafiliśmy wpis z tabeli
    Public Property TargetDiameter As Double  ' Ø do grupowania, w jednostkach pomiaru
End Class


Public Class HoleMapResolver
    ''' <summary>
    ''' _tol is an absolute allowance, in Diameter units, used both for the exact-match test and to
    ''' widen every THROUGH range on both sides.
    ''' </summary>
    Private ReadOnly _tol As Double
    Private ReadOnly _all As List(Of HoleMapEntry)
    Private ReadOnly _throughRanges As List(Of ThroughRange)

    Public Sub New(entries As List(Of HoleMapEntry), Optional tolerance As Double = 0.001)
        _tol = tolerance
        ' A null list becomes empty. Sorting ascending makes the nearest-entry scan in Resolve
        ' keep the smaller diameter when two entries are equally close.
        _all = (If(entries, New List(Of HoleMapEntry)())).OrderBy(Function(e) e.Diameter).ToList()
        _throughRanges = BuildThroughRanges(_all)
    End Sub

    ''' <summary>
    ''' Takes the first manifest resource whose name ends with the suffix, ignoring case. With no
    ''' match the table is empty, so every Resolve call ends in the UNKNOWN result.
    ''' </summary>
    Public Shared Function LoadFromEmbeddedCsv(resourceEndsWith As String, Optional tolerance As Double = 0.001) As HoleMapResolver
        Dim asm = Assembly.GetExecutingAssembly()
        Dim name = asm.GetManifestResourceNames().
                   FirstOrDefault(Function(n) n.EndsWith(resourceEndsWith, StringComparison.OrdinalIgnoreCase))

        If String.IsNullOrWhiteSpace(name) Then
            Return New HoleMapResolver(New List(Of HoleMapEntry)(), tolerance)

        End If

        Dim list As New List(Of HoleMapEntry)()

        Using st = asm.GetManifestResourceStream(name)
            Using sr As New StreamReader(st)
                ' pomin header
                sr.ReadLine()
                While Not sr.EndOfStream
                    Dim line = sr.ReadLine()
                    If String.IsNullOrWhiteSpace(line) Then Continue While
                    ' Rows are split on every comma with no quoting. Rows with fewer than three
                    ' fields are skipped, and fields past the third are ignored.
                    Dim parts = line.Split(","c)
                    If parts.Length < 3 Then Continue While
                    Dim rawDiameter As Double = Double.Parse(parts(0).Trim(), CultureInfo.InvariantCulture)
                    ' Table diameters are stored scaled by ten, so a stored 42 becomes 4.2. A
                    ' non-numeric first field makes Double.Parse throw out of the loader.
                    Dim diameterMm As Double = rawDiameter / 10
                    Dim typ As String = parts(1).Trim()
                    Dim spec As String = parts(2).Trim()
                    list.Add(New HoleMapEntry() With {.Diameter = diameterMm, .HoleType = typ, .Spec = spec})
                End While
            End Using
        End Using

        Return New HoleMapResolver(list, tolerance)
    End Function

    Public Function Resolve(measuredDiameter As Double, Optional useRanges As Boolean = True) As HoleResolveResult

        ' 1) Najpierw szukamy trafienia wzorcowego (np. Ø4.0 → klucz dokładny)
        Dim best As HoleMapEntry = Nothing
        Dim bestDelta As Double = Double.MaxValue

        ' The strict less-than keeps the first, smaller diameter on ties. Example with tolerance
        ' 0.001: for entries 4.0 and 4.2, a measured 4.0005 is 0.0005 from 4.0, which is an exact
        ' hit.
        For Each e In _all
            Dim d = Math.Abs(e.Diameter - measuredDiameter)
            If d < bestDelta Then
                bestDelta = d
                best = e
            End If
        Next

        If best IsNot Nothing AndAlso bestDelta <= _tol Then
            ' idealne Ø: mapujemy 1–1 na wpis
            Return New HoleResolveResult() With {
            .KeyDiameter = best.Diameter,
            .HoleType = best.HoleType,
            .Spec = best.Spec,
            .IsExact = True,
            .TargetDiameter = best.Diameter
        }
        End If

        ' 2) Jeżeli nie ma idealnego trafienia, spróbujmy zakresy THROUGH (np. 4.2–4.49 → key 4.2)
        If useRanges Then
            For Each rg In _throughRanges
                ' Each range is [Low, High) widened by _tol, and the first match in ascending
                ' order wins. Example: for nominals 4.3 and 4.5, a measured 4.4995 gives 4.4985 <
                ' 4.5 and resolves to the 4.3 entry.
                If measuredDiameter + _tol >= rg.Low AndAlso measuredDiameter - _tol < rg.High Then
                    ' The key is the entry's table Diameter, not the range's nominal Low.
                    Return New HoleResolveResult() With {
                    .KeyDiameter = rg.Entry.Diameter,
                    .HoleType = rg.Entry.HoleType,
                    .Spec = rg.Entry.Spec,
                    .IsExact = False,
                    .TargetDiameter = rg.Entry.Diameter
                }
                End If
            Next
        End If

        ' 3) fallback: jeśli brak wpisu – tworzymy nowy klucz

        Dim d0 As Double = measuredDiameter * 10    ' <- poprawka, nie 1000
        ' Scaling by ten and rounding to two places rounds the measurement to three decimals:
        ' 4.56789 becomes 45.6789, then 45.68, then 4.568, with midpoints rounding away from zero.
        d0 = Math.Round(d0, 2, MidpointRounding.AwayFromZero)

        Dim d1 As Double = d0 / 10    ' <- poprawka, nie 1000

        Return New HoleResolveResult() With {
    .KeyDiameter = d1,
    .HoleType = "UNKNOWN",
    .Spec = "",
    .IsExact = False,
    .TargetDiameter = d1
}

    End Function

    Private Class ThroughRange
        Public Low As Double
        Public High As Double
        Public Entry As HoleMapEntry
    End Class

    ''' <summary>
    ''' THROUGH entries whose spec yields no nominal are dropped through Nothing tuples. The
    ''' remaining ranges are ordered by nominal rather than by table diameter and laid end to end,
    ''' with the last one open upward.
    ''' </summary>
    Private Function BuildThroughRanges(allEntries As List(Of HoleMapEntry)) As List(Of ThroughRange)
        ' Działamy TYLKO na wpisach THROUGH (przechodnie)
        Dim throughEntries =
            allEntries.
            Where(Function(e) e.HoleType.Equals("THROUGH", StringComparison.OrdinalIgnoreCase)).
            Select(Function(e)
                       Dim nominal As Double = 0
                       If Not TryParseNominal(e.Spec, nominal) Then
                           Return Nothing
                       End If

                       ' ! Skalujemy nominał z bazy do tego samego systemu co e.Diameter
                       ' np. 43 -> 4.3
                       Dim nominalScaled As Double = nominal / 10

                       Return Tuple.Create(nominalScaled, e)
                   End Function).
            Where(Function(t) t IsNot Nothing).
            OrderBy(Function(t) t.Item1).
            ToList()

        Dim res As New List(Of ThroughRange)()
        If throughEntries.Count = 0 Then Return res

        For i = 0 To throughEntries.Count - 1
            Dim low = throughEntries(i).Item1
            Dim up As Double = Double.PositiveInfinity

            If i < throughEntries.Count - 1 Then
                up = throughEntries(i + 1).Item1
            End If

            res.Add(New ThroughRange() With {
            .Low = low,
            .High = up,
            .Entry = throughEntries(i).Item2
        })
        Next

        Return res
    End Function

    ''' <summary>
    ''' Keeps only the text between a leading M and the first X, then parses it with invariant
    ''' culture; for example "m5 x0.8" gives nominal 5. On failure it returns False and leaves
    ''' nominal at 0.
    ''' </summary>
    Private Function TryParseNominal(spec As String, ByRef nominal As Double) As Boolean
        nominal = 0

        If String.IsNullOrWhiteSpace(spec) Then Return False

        Dim s As String = spec.Trim().ToUpperInvariant()

        ' dopuszczamy formaty: "M5", "M5X0,8", "M5 X0,8", "M5X1" itp.
        If Not s.StartsWith("M") Then Return False

        s = s.Substring(1)   ' ścinamy "M"

        Dim idx As Integer = s.IndexOf("X"c)
        If idx >= 0 Then s = s.Substring(0, idx)   ' bierzemy tylko część przed "X"

        s = s.Trim()

        Dim nm As Double
        If Double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, nm) Then
            nominal = nm
            Return True
        End If

        Return False
    End Function
End Class
