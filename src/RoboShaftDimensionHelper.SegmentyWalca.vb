' Extracts straight line pieces from the curves of an Inventor drawing view and pairs lines above
' and below the shaft axis into cylinder segments. Each segment also gets a matching thread
' candidate and thread line, then is filtered and deduplicated so that only usable segments remain
' for diameter dimensioning. Data flows from PobierzLinie into ShaftLine records, then through
' ZnajdzSegmentyWalca, which needs a list of horizontal lines from the caller, into ShaftSegment
' records. Those end in PrzygotujSegmentyDoWymiarowaniaSrednic, which returns them ordered by X1.
' No state is shared between calls; segments only hold references to the ShaftLine objects they
' were built from.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Runtime.InteropServices
Imports Inventor

Partial Module RoboShaftDimensionHelper
#Region "========== AKTUALNE SEGMENTY WALCA =========="

    ''' <summary>
    ''' For each curve in the view, its segments are used when it has any, otherwise the whole
    ''' curve's start and end points. A failure on one curve or segment is swallowed, so one
    ''' unreadable curve never aborts the scan. A null view gives an empty list.
    ''' </summary>
    Private Function PobierzLinie(view As DrawingView, tol As Double) As List(Of ShaftLine)
        Dim result As New List(Of ShaftLine)()
        If view Is Nothing Then Return result

        For Each dc As DrawingCurve In view.DrawingCurves()
            Try
                If dc.Segments IsNot Nothing AndAlso dc.Segments.Count > 0 Then
                    For Each seg As DrawingCurveSegment In dc.Segments
                        Try
                            ' The inner Try drops only the failing segment, not the rest of this
                            ' curve's segments.
                            DodajLinieZSegmentu(result, dc, seg, tol)
                        Catch
                        End Try
                    Next
                Else
                    ' Nothing is passed as the segment, so lines built from a whole curve have a
                    ' null Segment.
                    DodajLinieZPunktow(result, dc, Nothing, dc.StartPoint, dc.EndPoint, tol)
                End If
            Catch
            End Try
        Next

        Return result
    End Function

    ''' <summary>
    ''' When StartPoint and EndPoint can be read, the segment is added as the straight chord between
    ''' them whatever its geometry. Only when they fail is Geometry tried, and then only a
    ''' LineSegment2d adds anything.
    ''' </summary>
    Private Sub DodajLinieZSegmentu(result As List(Of ShaftLine), dc As DrawingCurve, seg As DrawingCurveSegment, tol As Double)
        If result Is Nothing OrElse dc Is Nothing OrElse seg Is Nothing Then Exit Sub

        Dim p1 As Point2d = Nothing
        Dim p2 As Point2d = Nothing

        Try
            p1 = seg.StartPoint
            p2 = seg.EndPoint
        Catch
        End Try

        ' Exit Sub stops the same segment from being added a second time through the geometry
        ' fallback.
        If p1 IsNot Nothing AndAlso p2 IsNot Nothing Then
            DodajLinieZPunktow(result, dc, seg, p1, p2, tol)
            Exit Sub
        End If

        Try
            Dim ls As LineSegment2d = TryCast(seg.Geometry, LineSegment2d)
            If ls IsNot Nothing Then
                DodajLinieZPunktow(result, dc, seg, ls.StartPoint, ls.EndPoint, tol)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Zero-length and tiny pieces are dropped: with tol 0.01, endpoints (0,0) and (0.006,0.008)
    ''' give len 0.01 &lt;= tol, so nothing is added.
    ''' </summary>
    Private Sub DodajLinieZPunktow(
                                  result As List(Of ShaftLine),
                                  dc As DrawingCurve,
                                  seg As DrawingCurveSegment,
                                  p1 As Point2d,
                                  p2 As Point2d,
                                  tol As Double)

        If result Is Nothing OrElse dc Is Nothing OrElse p1 Is Nothing OrElse p2 Is Nothing Then Exit Sub

        Dim x1 As Double = p1.X
        Dim y1 As Double = p1.Y
        Dim x2 As Double = p2.X
        Dim y2 As Double = p2.Y

        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim len As Double = Math.Sqrt(dx * dx + dy * dy)

        If len <= tol Then Exit Sub

        ' The bounding box is stored once so later overlap tests can read MinX/MaxX directly.
        ' IsThreadLine is decided per curve, so every piece of one curve shares the same flag.
        result.Add(New ShaftLine() With {
        .Curve = dc,
        .Segment = seg,
        .X1 = x1,
        .Y1 = y1,
        .X2 = x2,
        .Y2 = y2,
        .MinX = Math.Min(x1, x2),
        .MaxX = Math.Max(x1, x2),
        .MinY = Math.Min(y1, y2),
        .MaxY = Math.Max(y1, y2),
        .Length = len,
        .IsThreadLine = RoboThreadDimensionHelper.CzyKrzywaGwintu(dc)
    })
    End Sub


    ''' <summary>
    ''' Every line clearly above the axis is paired with every line clearly below it, so one line
    ''' can end up in many segments; duplicates are removed later in
    ''' PrzygotujSegmentyDoWymiarowaniaSrednic. With centerY 5 and tol 0.1, upper lines need MidY
    ''' &gt; 5.25 and lower lines MidY &lt; 4.75, so lines inside that band, such as the axis
    ''' itself, are never paired.
    ''' </summary>
    Private Function ZnajdzSegmentyWalca(
                                        horizontals As List(Of ShaftLine),
                                        centerY As Double,
                                        tol As Double,
                                        enableLog As Boolean,
                                        threadCandidates As List(Of RoboThreadDimensionHelper.ThreadCurveCandidate),
                                        skala As Double) As List(Of ShaftSegment)

        Dim result As New List(Of ShaftSegment)()
        If horizontals Is Nothing Then Return result
        Dim centerY2 = centerY
        Dim tol2 = tol

        ' Wszystkie lewe i prawe kandydaty: linie nad osią i pod nią.
        Dim allLeft As List(Of ShaftLine) =
                    (From l In horizontals
                     Where l.MidY > centerY2 + tol2 * 2.5
                     Order By l.Length Descending).ToList()

        Dim allRight As List(Of ShaftLine) =
                    (From l In horizontals
                     Where l.MidY < centerY2 - tol2 * 2.5
                     Order By l.Length Descending).ToList()


        For Each l1 In allLeft
            For Each l2 In allRight

                ' The segment spans only the common X range. For example, lines at X 0..10 and
                ' 2..12 overlap on 2..10, length 8, which must exceed 5*tol.
                Dim overlapX1 As Double = Math.Max(l1.MinX, l2.MinX)
                Dim overlapX2 As Double = Math.Min(l1.MaxX, l2.MaxX)
                Dim overlapLen As Double = overlapX2 - overlapX1

                If overlapLen <= tol2 * 5.0 Then
                    Continue For
                End If

                Dim midYPair As Double = (l1.MidY + l2.MidY) / 2.0

                ' końce linii nie muszą leżeć idealnie na osi.
                ' Ważne, żeby para leżała po obu stronach / wokół centerY.
                Dim centerDist As Double = Math.Abs(midYPair - centerY2)

                ' The pair's midpoint must be close to the axis, within 4*tol or 15% of the pair's
                ' height, whichever is larger. With tol 0.1 and centerY 5: top 7 and bottom 3.2
                ' give a distance of 0.1 against an allowance of 0.57, so the pair is kept; top 7
                ' and bottom 4 give 0.5 against 0.45, so it is rejected.
                If centerDist > Math.Max(tol2 * 4.0, Math.Abs(l1.MidY - l2.MidY) * 0.15) Then
                    Continue For
                End If

                Dim seg As New ShaftSegment() With {
                    .TopLine = l1,
                    .BottomLine = l2,
                    .X1 = overlapX1,
                    .X2 = overlapX2,
                    .YTop = l1.MidY,
                    .YBottom = l2.MidY
                }

                ' Thread data is matched by diameter and thread lines by height near YTop, so both
                ' depend on X1/X2/YTop/YBottom being set first.
                seg.ThreadCandidate = ZnajdzGwintDlaSegmentu(seg, threadCandidates, tol2, skala)

                seg.ThreadLine = ZnajdzLinieGwintuDlaSegmentu(seg, horizontals, tol2)

                result.Add(seg)

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
        "SEG | x=" & F(seg.X1) & ".." & F(seg.X2) &
        " y=" & F(seg.YBottom) & ".." & F(seg.YTop) &
        " diaSheet=" & F(seg.DiameterOnSheet) &
        " lenSheet=" & F(seg.LengthOnSheet))
                End If

            Next
        Next

        ' The final order is longest on sheet first; the length ordering of the two input lists
        ' does not carry over.
        Return result _
    .OrderByDescending(Function(s) s.LengthOnSheet) _
    .ToList()
    End Function
    ''' <summary>
    ''' A thread candidate qualifies when its minor or major diameter is within 12*tol of the
    ''' segment's on-sheet diameter. The smallest diameter error wins, then the larger X overlap.
    ''' Overlap is clamped to 0, so a candidate with no X overlap can still win on diameter. For
    ''' example, with tol 0.1 and a diameter of 2.0, minor 1.7 and major 2.05 give DiaError 0.05.
    ''' </summary>
    Private Function ZnajdzGwintDlaSegmentu(
                                           seg As ShaftSegment,
                                           threadCandidates As List(Of RoboThreadDimensionHelper.ThreadCurveCandidate),
                                           tol As Double,
                                           skala As Double) As RoboThreadDimensionHelper.ThreadCurveCandidate

        If seg Is Nothing OrElse threadCandidates Is Nothing Then Return Nothing
        Dim seg2 = seg
        Dim tol2 = tol

        Dim sc As Double = If(skala > 0.0, skala, 1.0)

        Dim diaSheetMm As Double = seg.DiameterOnSheet / sc * 10.0

        Dim best = (
        From th In threadCandidates
        Where Math.Abs(th.MinorDiameter - seg2.DiameterOnSheet) <= tol2 * 12.0 OrElse
              Math.Abs(th.MajorDiameter - seg2.DiameterOnSheet) <= tol2 * 12.0
        Select Thread = th,
               DiaError =
                 If(
                     Math.Abs(th.MinorDiameter - seg2.DiameterOnSheet) <=
                     Math.Abs(th.MajorDiameter - seg2.DiameterOnSheet),
                     Math.Abs(th.MinorDiameter - seg2.DiameterOnSheet),
                     Math.Abs(th.MajorDiameter - seg2.DiameterOnSheet)),
               Overlap = Math.Max(0.0, Math.Min(th.MaxX, seg2.X2) - Math.Max(th.MinX, seg2.X1))
        Where DiaError <= tol2 * 12.0
        Order By DiaError, Overlap Descending
        ).ToList()

        If best.Count = 0 Then Return Nothing
        Return best.First().Thread
    End Function
    ''' <summary>
    ''' Thread lines within 8*tol of YTop qualify. The &gt;= test accepts lines that only touch the
    ''' segment's X range, with zero overlap. The result is Nothing when none match.
    ''' </summary>
    Private Function ZnajdzLinieGwintuDlaSegmentu(
                                                 seg As ShaftSegment,
                                                 horizontals As List(Of ShaftLine),
                                                 tol As Double) As ShaftLine

        If seg Is Nothing OrElse horizontals Is Nothing Then Return Nothing
        Dim seg2 = seg
        Dim tol2 = tol
        ' Only thread lines count, so a plain top outline of the segment never wins. Among candidates,
        ' the most X overlap wins, then the longest line.
        Dim best = (
        From l In horizontals
        Where l.IsThreadLine AndAlso Math.Abs(l.MidY - seg2.YTop) <= tol2 * 8.0 AndAlso
              Math.Min(l.MaxX, seg2.X2) >= Math.Max(l.MinX, seg2.X1)
        Order By
             Math.Min(l.MaxX, seg2.X2) - Math.Max(l.MinX, seg2.X1) Descending,
             l.Length Descending
    ).ToList()

        Return best.FirstOrDefault()
    End Function


    ''' <summary>
    ''' Segments are visited left to right and dropped when they are too short, edge artifacts, or
    ''' not the local outline. Surviving segments that duplicate one already kept compete through
    ''' CzySegmentLepszyDoSrednicy. With tol 0.1 and a width of 50, edgeArtifactTol = max(2, 1.5) =
    ''' 2.
    ''' </summary>
    Private Function PrzygotujSegmentyDoWymiarowaniaSrednic(
                                                           segments As List(Of ShaftSegment),
                                                           horizontals As List(Of ShaftLine),
                                                           minX As Double,
                                                           maxX As Double,
                                                           tol As Double,
                                                           enableLog As Boolean) As List(Of ShaftSegment)

        Dim result As New List(Of ShaftSegment)()

        If segments Is Nothing OrElse segments.Count = 0 Then
            Return result
        End If

        Dim totalWidth As Double = Math.Abs(maxX - minX)

        ' Artefakt przy krawędzi powoduje
        ' znalezienie małego górnego+dolnego obrysu,
        ' przez co segment dostaje fałszywy DiameterOnSheet.
        Dim edgeArtifactTol As Double = Math.Max(tol * 20.0, totalWidth * 0.03)

        ' The visit order decides which segment claims a step first: at equal X1, the larger
        ' diameter and then the longer segment come first.
        For Each s In segments.OrderBy(Function(q) q.X1).ThenByDescending(Function(q) q.DiameterOnSheet).ThenByDescending(Function(q) q.LengthOnSheet)

            If s Is Nothing Then Continue For

            If s.LengthOnSheet <= tol * 5.0 Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "SEG SKIP | too short | x=" & F(s.X1) & ".." & F(s.X2))
                End If
                Continue For
            End If

            ' To jest najważniejszy filtr.
            ' Artefakt przy końcu wału nie nadaje się do wymiaru średnicy.
            If CzySegmentPrzyKrawedziJestArtefaktem(s, minX, maxX, edgeArtifactTol, tol) Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "SEG SKIP | edge artifact for diameter | x=" & F(s.X1) & ".." & F(s.X2) &
                    " diaSheet=" & F(s.DiameterOnSheet))
                End If
                Continue For
            End If

            ' Pozostaw tylko segmenty będące rzeczywistym,
            ' lokalnym obrysem wału.
            If Not CzySegmentJestLokalnymObrysem(s, horizontals, tol) Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "SEG SKIP | not local outer | x=" & F(s.X1) & ".." & F(s.X2) &
                    " diaSheet=" & F(s.DiameterOnSheet))
                End If
                Continue For
            End If

            ' Only the first kept segment that duplicates s is compared; s is never checked
            ' against any further duplicates in result.
            Dim existing = result.FirstOrDefault(Function(r) CzySegmentyDublujaTenSamStopien(r, s, tol))

            If existing IsNot Nothing Then
                If CzySegmentLepszyDoSrednicy(s, existing, tol) Then
                    ' Remove followed by Add moves the winner to the end of the list; the final
                    ' sort by X1 restores left-to-right order.
                    result.Remove(existing)
                    result.Add(s)

                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog,
                        "SEG REPLACE | overlapping duplicate | old=" & F(existing.X1) & ".." & F(existing.X2) &
                        " new=" & F(s.X1) & ".." & F(s.X2) &
                        " diaSheet=" & F(s.DiameterOnSheet))
                    End If
                Else
                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog,
                        "SEG SKIP | overlapping duplicate | x=" & F(s.X1) & ".." & F(s.X2) &
                        " diaSheet=" & F(s.DiameterOnSheet))
                    End If
                End If

                Continue For
            End If

            result.Add(s)

            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog,
                "SEG USE | x=" & F(s.X1) & ".." & F(s.X2) &
                " diaSheet=" & F(s.DiameterOnSheet) &
                If(s.HasThread, " | thread=" & s.ThreadCandidate.Text, ""))
            End If

        Next

        Return result _
    .OrderBy(Function(s) s.X1) _
    .ToList()
    End Function

    ''' <summary>
    ''' Two segments count as the same step when their diameters differ by at most max(3*tol, 0.5%
    ''' of the larger) and they either overlap by at least 60% of the shorter length or sit within
    ''' max(10*tol, 15% of it) of each other. For example, with tol 0.1, X 0..10 at diameter 4 and X
    ''' 10.5..20 at diameter 4.01 give diaTol 0.3, minLen 9.5, and gap 0.5 &lt;= 1.425, so they are
    ''' duplicates.
    ''' </summary>
    Private Function CzySegmentyDublujaTenSamStopien(
                                                    a As ShaftSegment,
                                                    b As ShaftSegment,
                                                    tol As Double) As Boolean

        If a Is Nothing OrElse b Is Nothing Then Return False

        Dim diaTol As Double = Math.Max(tol * 3.0, Math.Max(a.DiameterOnSheet, b.DiameterOnSheet) * 0.005)

        If Math.Abs(a.DiameterOnSheet - b.DiameterOnSheet) > diaTol Then Return False

        Dim overlap As Double =
        Math.Min(a.X2, b.X2) - Math.Max(a.X1, b.X1)

        Dim minLen As Double =
        Math.Min(a.LengthOnSheet, b.LengthOnSheet)

        ' A segment whose shorter length is at most 5*tol is never treated as a duplicate.
        If minLen <= tol * 5.0 Then Return False
        If overlap >= minLen * 0.6 Then Return True

        Dim gap As Double = Math.Max(a.X1, b.X1) - Math.Min(a.X2, b.X2)
        If gap < 0.0 Then gap = 0.0

        Return gap <= Math.Max(tol * 10.0, minLen * 0.15)
    End Function

    ''' <summary>
    ''' The rules are applied in order: having a thread beats having none, then greater length wins
    ''' when the lengths differ by more than 5*tol, then the smaller X1 wins.
    ''' </summary>
    Private Function CzySegmentLepszyDoSrednicy(
                                               candidate As ShaftSegment,
                                               current As ShaftSegment,
                                               tol As Double) As Boolean

        If candidate Is Nothing Then Return False
        If current Is Nothing Then Return True

        ' Segment z gwintem jest bardziej wartościowy,
        ' bo najczęściej leży na rzeczywistym przejściu stopnia.
        If candidate.HasThread <> current.HasThread Then
            Return candidate.HasThread
        End If

        If Math.Abs(candidate.LengthOnSheet - current.LengthOnSheet) > tol * 5.0 Then
            Return candidate.LengthOnSheet > current.LengthOnSheet
        End If

        ' Jeżeli długości są podobne, preferuj segment bardziej po lewej.
        Return candidate.X1 < current.X1

    End Function

    ''' <summary>
    ''' This takes every horizontal line whose X range, widened by tol, contains the segment's
    ''' center X. The segment must match both the highest and the lowest of those lines within
    ''' 3*tol. Fewer than two such lines means False. Callers must pass a non-null seg and
    ''' horizontals.
    ''' </summary>
    Private Function CzySegmentJestLokalnymObrysem(
                                                  seg As ShaftSegment,
                                                  horizontals As List(Of ShaftLine),
                                                  tol As Double) As Boolean

        Dim localTol As Double = tol

        Dim cx As Double = SegmentCenterX(seg)

        ' Szukamy linii poziomych przechodzących przez środek X segmentu.
        Dim sameX As List(Of ShaftLine) = horizontals.Where(
        Function(l) cx >= l.MinX - localTol AndAlso
                        cx <= l.MaxX + localTol
    ).ToList()

        If sameX.Count < 2 Then Return False

        Dim topY As Double = sameX.Max(Function(l) l.MidY)
        Dim bottomY As Double = sameX.Min(Function(l) l.MidY)

        Return Math.Abs(seg.YTop - topY) <= localTol * 3.0 AndAlso Math.Abs(seg.YBottom - bottomY) <= localTol * 3.0
    End Function
#End Region
    ''' <summary>
    ''' Two segments are nearly the same when both X ends and the on-sheet diameter each differ by
    ''' at most 2*tol; neither argument may be null.
    ''' </summary>
    Private Function CzySegmentyPrawieTeSame(a As ShaftSegment, b As ShaftSegment, tol As Double) As Boolean
        Return Math.Abs(a.X1 - b.X1) <= tol * 2.0 AndAlso Math.Abs(a.X2 - b.X2) <= tol * 2.0 AndAlso Math.Abs(a.DiameterOnSheet - b.DiameterOnSheet) <= tol * 2.0
    End Function

End Module
