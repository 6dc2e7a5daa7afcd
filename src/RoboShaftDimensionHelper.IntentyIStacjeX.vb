' Finds X stations and geometry intents for ordinate dimensions along a shaft drawing view.
' Vertical lines are taken from the view. Each step in diameter between neighbouring segments
' becomes an X station tied to the vertical found in the gap between them. Intents are then placed
' on verticals, or interpolated on slanted lines when no vertical matches. Section view "C" has
' its own search that only accepts geometry above the centre line. All logging is gated by
' RoboLog.ENABLE_ROBOSHAFT_DIM_LOG and passed to Log, with numbers formatted by F.
Imports Inventor

Partial Module RoboShaftDimensionHelper

    ''' <summary>
    ''' Picks the intent with the greatest sheet X when the origin is on the right, or the smallest
    ''' X otherwise. Returns Nothing for missing inputs, no usable points, or any exception, so
    ''' callers must handle a missing intent.
    ''' </summary>
    Private Function ZnajdzSkrajnyIntentXJakGabaryt(
        ByVal sheet As Sheet,
        ByVal view As DrawingView,
        ByVal originPoPrawej As Boolean,
        ByVal enableLog As Boolean) As GeometryIntent

        If sheet Is Nothing OrElse view Is Nothing Then
            Return Nothing
        End If

        Try
            Dim intents As New List(Of GeometryIntent)()
            GeometriaHelper.CreateIntentList(sheet, view, intents, Nothing)

            ' Intents without a sheet point are dropped because the ordering and the log both read
            ' PointOnSheet.X and Y.
            Dim allPoints As List(Of GeometryIntent) = intents _
                .Where(Function(i) i IsNot Nothing AndAlso i.PointOnSheet IsNot Nothing) _
                .ToList()

            If allPoints.Count = 0 Then Return Nothing

            Dim result As GeometryIntent
            If originPoPrawej Then
                ' OrderBy and OrderByDescending are stable, so when several intents share the
                ' extreme X, the earliest one in the helper's list wins.
                result = allPoints.OrderByDescending(Function(i) i.PointOnSheet.X).First()
            Else
                result = allPoints.OrderBy(Function(i) i.PointOnSheet.X).First()
            End If

            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "ORD X ORIGIN USE | gabaryt intent | side=" &
                    If(originPoPrawej, "RIGHT", "LEFT") &
                    " | x=" & F(result.PointOnSheet.X) &
                    " | y=" & F(result.PointOnSheet.Y))
            End If

            Return result

        Catch ex As Exception
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "ORD X ORIGIN GABARYT INTENT FAIL | " & ex.Message)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks neighbouring segment pairs from left to right. Each real diameter step becomes one
    ''' station on the vertical line that best matches that step. The stations are returned ordered
    ''' from the origin side.
    ''' </summary>
    Private Function PobierzStacjeXNaPionowychGranicach(
    ByVal segments As List(Of ShaftSegment),
    ByVal verticals As List(Of ShaftLine),
    ByVal originPoPrawej As Boolean,
    ByVal minX As Double,
    ByVal maxX As Double,
    ByVal tol As Double,
    ByVal enableLog As Boolean) As List(Of OrdinateXStation)

        Dim sourceGranice As List(Of OrdinateXStation) = New List(Of OrdinateXStation)()

        ' With fewer than two segments there is no pair to compare, so the empty list is returned.
        If segments Is Nothing OrElse segments.Count < 2 Then Return sourceGranice
        If verticals Is Nothing OrElse verticals.Count = 0 Then Return sourceGranice

        Dim widthX As Double = Math.Abs(maxX - minX)
        ' Distance from either end of the X range inside which boundaries are treated as chamfer
        ' artifacts. Example: tol 0.01 and width 10 give Max(0.2, 0.3) = 0.3.
        Dim edgeGuard As Double = Math.Max(tol * 20.0, widthX * 0.03)

        Dim segmentyPoX As List(Of ShaftSegment) =
            segments.OrderBy(Function(s) s.X1).ToList()

        For i As Integer = 0 To segmentyPoX.Count - 2
            Dim segL As ShaftSegment = segmentyPoX(i)
            Dim segR As ShaftSegment = segmentyPoX(i + 1)

            If segL Is Nothing OrElse segR Is Nothing Then Continue For

            ' Diameters within this tolerance count as the same step. Example: tol 0.01 with
            ' diameters 4 and 4.01 gives Max(0.03, 0.02) = 0.03. The difference of 0.01 is below
            ' that, so the pair is skipped.
            Dim diaTol As Double = Math.Max(tol * 3.0,
                                            Math.Max(segL.DiameterOnSheet, segR.DiameterOnSheet) * 0.005)

            If Math.Abs(segL.DiameterOnSheet - segR.DiameterOnSheet) <= diaTol Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X BOUNDARY SKIP | same dia | x=" & F(segL.X2) & "/" & F(segR.X1))
                End If
                Continue For
            End If

            ' Min and Max keep the gap valid even when the left segment ends past the start of the
            ' right one.
            Dim gapXMin As Double = Math.Min(segL.X2, segR.X1)
            Dim gapXMax As Double = Math.Max(segL.X2, segR.X1)
            Dim xDlaSkoku As Double = (gapXMin + gapXMax) / 2.0
            Dim preferredXForSmallestSegment As Double

            ' The preferred X is the end of the thinner segment at the step. Verticals nearest it
            ' are ranked first below.
            If segL.DiameterOnSheet < segR.DiameterOnSheet Then
                preferredXForSmallestSegment = segL.X2
            Else
                preferredXForSmallestSegment = segR.X1
            End If

            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog,
                "ORD X BOUNDARY PREFER SMALLER SEGMENT | gap=" & F(gapXMin) & ".." & F(gapXMax) &
                " | gapMid=" & F(xDlaSkoku) &
                " | preferredX=" & F(preferredXForSmallestSegment) &
                " | leftDia=" & F(segL.DiameterOnSheet) &
                " | rightDia=" & F(segR.DiameterOnSheet))
            End If

            ' The first edge test uses the gap midpoint. A second test below checks the chosen
            ' vertical itself.
            If Math.Abs(xDlaSkoku - minX) <= edgeGuard OrElse
           Math.Abs(xDlaSkoku - maxX) <= edgeGuard Then

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X BOUNDARY SKIP | edge chamfer artifact | x=" & F(xDlaSkoku))
                End If
                Continue For
            End If

            ' The Y band runs from the lowest bottom to the highest top of the two segments, so it
            ' covers the whole step face.
            Dim gapYBottom As Double = Math.Min(segL.YBottom, segR.YBottom)
            Dim gapYTop As Double = Math.Max(segL.YTop, segR.YTop)

            ' Candidates may lie up to 5*tol outside the gap in X and must overlap the Y band.
            ' They are ranked by distance to the preferred X, with longer lines first on ties.
            Dim pionoweWGapie As List(Of ShaftLine) =
            verticals.Where(Function(v) v.MidX >= gapXMin - tol * 5.0 AndAlso
                                        v.MidX <= gapXMax + tol * 5.0 AndAlso
                                        v.OverlapsRangeY(gapYBottom,
                                                         gapYTop,
                                                         tol * 5.0)).
            OrderBy(Function(v) Math.Abs(v.MidX - preferredXForSmallestSegment)).
            ThenByDescending(Function(v) v.Length).
            ToList()

            If pionoweWGapie.Count = 0 Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X BOUNDARY SKIP | no vertical in gap | gap=" & F(gapXMin) &
                    ".." & F(gapXMax))
                End If
                Continue For
            End If

            Dim vertical As ShaftLine = pionoweWGapie(0)

            ' The chosen vertical can sit up to 5*tol outside the gap, so it is checked against
            ' the ends again.
            If Math.Abs(vertical.MidX - minX) <= edgeGuard OrElse
           Math.Abs(vertical.MidX - maxX) <= edgeGuard Then

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X BOUNDARY SKIP | vertical near edge artifact | x=" & F(vertical.MidX))
                End If
                Continue For
            End If

            ' Two boundaries can select the same vertical. The first station kept, in
            ' left-to-right order, wins, and later ones within 5*tol are dropped.
            If sourceGranice.Any(Function(s) Math.Abs(s.X - vertical.MidX) <= tol * 5.0) Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X BOUNDARY SKIP | duplicate vertical | x=" & F(vertical.MidX))
                End If
                Continue For
            End If

            Dim stacja As New OrdinateXStation()
            stacja.X = vertical.MidX
            stacja.VerticalLine = vertical
            sourceGranice.Add(stacja)

            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog,
                "ORD X BOUNDARY USE | x=" & F(vertical.MidX) &
                " | gap=" & F(gapXMin) & ".." & F(gapXMax) &
                " | verticalY=" & F(vertical.MinY) & ".." & F(vertical.MaxY))
            End If
        Next

        ' With the origin on the right, stations come out in descending X, so the first one is
        ' nearest the origin.
        If originPoPrawej Then
            Return sourceGranice.OrderByDescending(Function(s) s.X).ToList()
        Else
            Return sourceGranice.OrderBy(Function(s) s.X).ToList()
        End If
    End Function

    ''' <summary>
    ''' True only when the shared length of the two ranges is strictly greater than 5*tol. Example:
    ''' 0..2 and 1.5..3 with tol 0.01 share 0.5, which is above 0.05, so the result is True.
    ''' Touching ranges share 0 and give False.
    ''' </summary>
    Private Function ZakresyNachodza(ByVal aMin As Double,
    ByVal aMax As Double,
    ByVal bMin As Double,
    ByVal bMax As Double,
    ByVal tol As Double) As Boolean

        Return Math.Min(aMax, bMax) - Math.Max(aMin, bMin) > tol * 5.0
    End Function

    ''' <summary>
    ''' Keeps lines whose two X ends differ by at most tol and that are not thread lines. The result
    ''' is sorted by MidX and each kept line is logged.
    ''' </summary>
    Private Function PobierzPionoweLinieZWidoku(ByVal view As DrawingView,
    ByVal tol As Double,
    ByVal enableLog As Boolean) As List(Of ShaftLine)

        Dim wszystkieLinie As List(Of ShaftLine) = PobierzLinie(view, tol)

        Dim pionowe As List(Of ShaftLine) =
            wszystkieLinie.
            Where(Function(l) l IsNot Nothing AndAlso
                  Math.Abs(l.X2 - l.X1) <= tol AndAlso
                  Not l.IsThreadLine).
            OrderBy(Function(l) l.MidX).
            ToList()

        For Each line As ShaftLine In pionowe
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog,
                "V RAW | x=" & F(line.MidX) &
                " | y=" & F(line.MinY) & ".." & F(line.MaxY) &
                " | len=" & F(line.Length))
            End If
        Next

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog,
            "V RAW COUNT | " & pionowe.Count.ToString())
        End If

        Return pionowe
    End Function

    ''' <summary>
    ''' Prefers the longest vertical within tol of originX. Only when none matches does it
    ''' interpolate on the slanted lines at originX. It returns Nothing when both searches fail.
    ''' </summary>
    Private Function ZnajdzIntentNaKrajnymX(
    ByVal sheet As Sheet,
    ByVal tg As TransientGeometry,
    ByVal verticals As List(Of ShaftLine),
    ByVal slants As List(Of ShaftLine),
    ByVal originX As Double,
    ByVal tol As Double) As GeometryIntent

        Dim krawedzieAll As IEnumerable(Of ShaftLine) =
        verticals.Where(Function(v)
                            Return v IsNot Nothing AndAlso
                               Not v.IsThreadLine AndAlso
                               Math.Abs(v.MidX - originX) <= tol
                        End Function)

        Dim krawedz As ShaftLine =
        krawedzieAll.OrderByDescending(Function(v) v.Length).
        FirstOrDefault()

        If krawedz IsNot Nothing Then
            Return UtworzIntentNaPionowej(sheet, tg, krawedz)
        End If

        If slants IsNot Nothing Then
            Dim fromSlant As GeometryIntent = ZnajdzIntentPunktuX(sheet, tg, slants, originX, tol)
            If fromSlant IsNot Nothing Then
                Return fromSlant
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Anchors the intent at the midpoint of the vertical's curve. Any failure from Inventor yields
    ''' Nothing.
    ''' </summary>
    Private Function UtworzIntentNaPionowej(ByVal sheet As Sheet,
                                            ByVal tg As TransientGeometry,
                                            ByVal vertical As ShaftLine) As GeometryIntent
        If sheet Is Nothing OrElse tg Is Nothing OrElse vertical Is Nothing Then
            Return Nothing
        End If

        Try
            Dim pt As Inventor.Point2d = tg.CreatePoint2d(vertical.MidX, vertical.MidY)
            Return sheet.CreateGeometryIntent(vertical.Curve, pt)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only for a section view whose name equals "C", ignoring case.
    ''' </summary>
    Private Function CzyOrdinateNaPolwidokuC(ByVal view As DrawingView) As Boolean
        If view Is Nothing Then Return False
        Return String.Equals(view.Name, "C", StringComparison.OrdinalIgnoreCase) AndAlso
           view.ViewType = DrawingViewTypeEnum.kSectionDrawingViewType
    End Function

    ''' <summary>
    ''' Looks for an intent at targetX that lies above centerY + tol. It first tries a line with an
    ''' end at targetX, placing the point on its upper part. If that fails, it uses the highest line
    ''' endpoint at targetX. Nothing means neither worked.
    ''' </summary>
    Private Function ZnajdzIntentOrdinateXNaPolwidokuC(ByVal sheet As Sheet,
    ByVal tg As TransientGeometry,
    ByVal wszystkieLinie As List(Of ShaftLine),
    ByVal targetX As Double,
    ByVal centerY As Double,
    ByVal tol As Double,
    ByVal enableLog As Boolean) As GeometryIntent

        If sheet Is Nothing OrElse tg Is Nothing OrElse wszystkieLinie Is Nothing Then
            Return Nothing
        End If

        ' The snap tolerance is tol/4 clamped to 0.001..0.01. Example: tol 0.02 gives 0.005, and
        ' tol 0.1 gives 0.01.
        Dim xSnapTol As Double = Math.Max(0.001, Math.Min(0.01, tol * 0.25))

        ' A line qualifies if either end is within the snap tolerance of targetX and its top is
        ' above the centre band. Ranking is by nearest MidX, then highest top, then the longest
        ' part above the centre.
        Dim pionowaGoraWPobliżuX As ShaftLine =
        wszystkieLinie.
        Where(Function(l) l IsNot Nothing AndAlso
                          (Math.Abs(l.X1 - targetX) <= xSnapTol OrElse
                           Math.Abs(l.X2 - targetX) <= xSnapTol) AndAlso
                          Math.Max(l.Y1, l.Y2) > centerY + tol).
        OrderBy(Function(l) Math.Abs(l.MidX - targetX)).
        ThenByDescending(Function(l) l.MaxY).
        ThenByDescending(Function(l) l.MaxY - Math.Max(l.MinY, centerY + tol)).
        FirstOrDefault()

        If pionowaGoraWPobliżuX IsNot Nothing Then
            Try
                ' The point goes halfway along the part above the centre. Example: MinY 0, MaxY 4,
                ' centerY 1, tol 0.01 gives upperY 1.01 and targetY 2.505.
                Dim upperY As Double = Math.Max(pionowaGoraWPobliżuX.MinY, centerY + tol)
                Dim targetY As Double = (upperY + pionowaGoraWPobliżuX.MaxY) / 2.0
                Dim pt As Inventor.Point2d = tg.CreatePoint2d(pionowaGoraWPobliżuX.MidX, targetY)
                Dim intent As GeometryIntent = sheet.CreateGeometryIntent(pionowaGoraWPobliżuX.Curve, pt)

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X HALFVIEW INTENT | type=vertical | " &
                    "targetX=" & F(targetX) &
                    " | intentX=" & F(pionowaGoraWPobliżuX.MidX) &
                    " | intentY=" & F(targetY))
                End If

                Return intent
            Catch ex As Exception
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X HALFVIEW VERTICAL FAIL | " &
                    "x=" & F(targetX) &
                    " | err=" & ex.Message)
                End If
            End Try
        End If

        Dim endpointLine As ShaftLine = Nothing
        Dim endpointPoint As Inventor.Point2d = Nothing
        ' Starting at negative infinity lets the first qualifying endpoint win. Each later
        ' endpoint must be strictly higher to replace it.
        Dim bestEndpointY As Double = Double.NegativeInfinity

        For Each candidate As ShaftLine In wszystkieLinie
            If candidate Is Nothing OrElse candidate.Curve Is Nothing Then Continue For
            If candidate.IsThreadLine Then Continue For
            ' Both ends of each line are tested separately. The X2 test compares against the value
            ' the X1 test may have just updated, so the higher end is kept.
            If Math.Abs(candidate.X1 - targetX) <= xSnapTol AndAlso
               candidate.Y1 > centerY + tol AndAlso candidate.Y1 > bestEndpointY Then
                endpointLine = candidate
                endpointPoint = tg.CreatePoint2d(candidate.X1, candidate.Y1)
                bestEndpointY = candidate.Y1
            End If

            If Math.Abs(candidate.X2 - targetX) <= xSnapTol AndAlso
               candidate.Y2 > centerY + tol AndAlso candidate.Y2 > bestEndpointY Then
                endpointLine = candidate
                endpointPoint = tg.CreatePoint2d(candidate.X2, candidate.Y2)
                bestEndpointY = candidate.Y2
            End If
        Next

        If endpointLine IsNot Nothing AndAlso endpointPoint IsNot Nothing Then
            Try
                Dim intent As GeometryIntent = sheet.CreateGeometryIntent(endpointLine.Curve, endpointPoint)

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X HALFVIEW INTENT | type=endpoint | " &
                    "targetX=" & F(targetX) &
                    " | intentX=" & F(endpointPoint.X) &
                    " | intentY=" & F(endpointPoint.Y))
                End If

                Return intent
            Catch ex As Exception
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                    "ORD X HALFVIEW ENDPOINT FAIL | " &
                    "x=" & F(targetX) &
                    " | err=" & ex.Message)
                End If
            End Try
        End If

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog,
            "ORD X HALFVIEW FALLBACK | reason=no upper geometry | x=" & F(targetX))
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Uppercases the name and matches the substring "PRAWY", so any name containing it counts. A
    ''' missing or blank name gives False.
    ''' </summary>
    Private Function CzyWidokPrawyWalka(ByVal view As DrawingView) As Boolean
        If view Is Nothing OrElse String.IsNullOrWhiteSpace(view.Name) Then Return False
        Dim viewNameUpper As String = view.Name.ToUpperInvariant()
        Return viewNameUpper.Contains("WIDOK PRAWY") OrElse viewNameUpper.Contains("PRAWY")
    End Function

    Private Function ZnajdzIntentPunktuX(
    ByVal sheet As Sheet,
    ByVal tg As TransientGeometry,
    ByVal candidateLines As List(Of ShaftLine),
    ByVal x As Double,
    ByVal tol As Double) As GeometryIntent

        If sheet Is Nothing OrElse tg Is Nothing Then Return Nothing
        If candidateLines Is Nothing OrElse candidateLines.Count = 0 Then Return Nothing

        ' Keeps lines whose X1..X2 span, widened by tol, contains x. They are ordered by nearest
        ' MidX, then longer first.
        Dim sortedLines As List(Of ShaftLine) = candidateLines _
        .Where(Function(l) x >= l.X1 - tol AndAlso x <= l.X2 + tol) _
        .OrderBy(Function(l) Math.Abs(x - l.MidX)) _
        .ThenByDescending(Function(l) l.Length) _
        .ToList()

        ' Each candidate is tried in order. An exception moves on to the next line, and the first
        ' intent created is returned.
        For Each line In sortedLines
            Try
                Dim pt As Inventor.Point2d = PunktNaLiniiDlaX(tg, line, x, tol)
                Return sheet.CreateGeometryIntent(line.Curve, pt)
            Catch
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Linearly interpolates the point at x on the line. Example: (0,1) to (4,3) at x=1 gives t
    ''' 0.25 and the point (1, 1.5).
    ''' </summary>
    Private Function PunktNaLiniiDlaX(ByVal tg As TransientGeometry,
    ByVal line As ShaftLine,
    ByVal x As Double,
    ByVal tol As Double) As Inventor.Point2d

        Dim dx As Double = line.X2 - line.X1
        ' For a near-vertical line t would be unstable, so its midpoint is used instead.
        If Math.Abs(dx) <= tol Then
            Return tg.CreatePoint2d(line.MidX, line.MidY)
        End If

        Dim t As Double = (x - line.X1) / dx
        ' Clamping keeps the point on the segment. Example: x=6 on the line above gives t 1.5,
        ' clamped to 1, which yields (4,3).
        t = Math.Max(0.0, Math.Min(1.0, t))

        Dim px As Double = line.X1 + t * dx
        Dim py As Double = line.Y1 + t * (line.Y2 - line.Y1)

        Return tg.CreatePoint2d(px, py)
    End Function

    Private Sub Log(ByVal enabled As Boolean, ByVal text As String)
        RoboLog.LogLineToFileIf(enabled, LogFileName, text, LogSubFolder)
    End Sub

    ''' <summary>
    ''' Formats with at most three decimals and a dot separator whatever the locale. Example:
    ''' 1.23456 gives "1.235" and 2.0 gives "2".
    ''' </summary>
    Private Function F(ByVal value As Double) As String
        Return value.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
