' Adds diameter dimensions, and optionally X ordinate length dimensions, to a side view of a shaft
' on an Inventor drawing sheet. The main routine reads the view's line curves and sorts them into
' horizontal, vertical and near-45-degree lines. It finds shaft segments from the horizontals,
' filters them against the overall X extent, and classifies them using references from an optional
' circular view before placing dimensions. The overall X extent comes from geometry intents on the
' sheet, or else from curve range boxes. Logging needs both the per-call flag and the global
' RoboLog switch, and the log is cleared once per run before any entry is written.
Imports Inventor

Partial Module RoboShaftDimensionHelper

    ''' <summary>
    ''' Passed together with LogSubFolder to RoboLog.ClearLogFile at the start of a run when logging
    ''' is active.
    ''' </summary>
    Private Const LogFileName As String = "RoboShaftDimension_log.txt"
    Private Const LogSubFolder As String = "ROBODRAW"
    Private Const DimensionTypeParallelDiametricValue As Integer = 60171

    ''' <summary>
    ''' Entry point for one side view. skala is passed on to segment finding, reference reading and
    ''' dimension placement. Diameters are added by default and lengths are not. widokKolowyWalka
    ''' may be Nothing, in which case classification is told no circular view exists.
    ''' </summary>
    Public Sub WymiarujProfilWalekBoczny(
        inventorApp As Inventor.Application,
        sheet As Inventor.Sheet,
        view As Inventor.DrawingView,
        skala As Double,
        Optional wymiarujSredniceStopni As Boolean = True,
        Optional wymiarujDlugosciStopni As Boolean = False,
        Optional enableLog As Boolean = True,
        Optional widokKolowyWalka As Inventor.DrawingView = Nothing)

        ' Returns silently when a required object is missing; nothing is logged because the log
        ' has not been prepared yet.
        If inventorApp Is Nothing OrElse sheet Is Nothing OrElse view Is Nothing Then Exit Sub

        ' A caller's True cannot override a disabled global switch, so later Log calls depend on
        ' both conditions.
        enableLog = enableLog AndAlso RoboLog.ENABLE_ROBOSHAFT_DIM_LOG

        ' The log is cleared only when logging is active, so a disabled run leaves the previous
        ' run's log untouched.
        If enableLog Then RoboLog.ClearLogFile(LogFileName, LogSubFolder, True)

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog, "START | view=" & view.Name & " | scale=" & F(skala))
        End If

        Dim tg As Inventor.TransientGeometry = inventorApp.TransientGeometry
        ' Base tolerance in sheet units; the thresholds tol*5, tol*10 and tol*20 used below are
        ' all derived from it.
        Dim tol As Double = 0.02

        Dim lines As List(Of ShaftLine) = PobierzLinie(view, tol)

        If lines.Count = 0 Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "STOP | no line curves")
            End If
            Exit Sub
        End If

        Dim lineMinX As Double = lines.Min(Function(l) l.MinX)
        Dim lineMaxX As Double = lines.Max(Function(l) l.MaxX)

        ' Line extents seed the overall extent; the next call may replace it with intent extremes
        ' or widen it with range boxes.
        Dim overallMinX As Double = lineMinX
        Dim overallMaxX As Double = lineMaxX

        PobierzSkrajneXJakGabaryt(sheet, view, overallMinX, overallMaxX, tol, enableLog)

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog, "OVERALL X | lineMinMax=" & F(lineMinX) & ".." & F(lineMaxX) & " | outerIntentMinMax=" & F(overallMinX) & ".." & F(overallMaxX))
        End If

        Dim minY As Double = lines.Min(Function(l) l.MinY)
        Dim maxY As Double = lines.Max(Function(l) l.MaxY)
        ' Midpoint of the vertical extent, used as the axis height; for example minY 10 and maxY
        ' 14 give centerY 12.
        Dim centerY As Double = (minY + maxY) / 2

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog, "BBOX | minX=" & F(lineMinX) & " maxX=" & F(lineMaxX) & " minY=" & F(minY) & " maxY=" & F(maxY) & " centerY=" & F(centerY))
        End If

        ' Orientation tests are independent, so a line shorter than tol in both directions counts
        ' as both horizontal and vertical.
        Dim horizontals As List(Of ShaftLine) = lines _
            .Where(Function(l) Math.Abs(l.Y2 - l.Y1) <= tol) _
            .ToList()

        Dim verticals As List(Of ShaftLine) = lines _
            .Where(Function(l) Math.Abs(l.X2 - l.X1) <= tol) _
            .ToList()

        ' Accepts lines whose dx and dy are nearly equal. For example, dx 2 and dy 1.92 differ by
        ' 0.08, within max(0.02, 0.1) = 0.1, and are kept; dy 1.85 differs by 0.15 and is
        ' rejected.
        Dim slopes As List(Of ShaftLine) = lines _
            .Where(Function(l)
                       Dim dx As Double = Math.Abs(l.X2 - l.X1)
                       Dim dy As Double = Math.Abs(l.Y2 - l.Y1)
                       Return dx > tol AndAlso dy > tol AndAlso Math.Abs(dx - dy) <= Math.Max(tol, Math.Max(dx, dy) * 0.05)
                   End Function) _
            .ToList()

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog, "LINES | all=" & CStr(lines.Count) & " H=" & CStr(horizontals.Count) & " V=" & CStr(verticals.Count) & " S45~=" & CStr(slopes.Count))
        End If

        ' These three loops only write log entries and have no effect when the global switch is
        ' off.
        For Each h As ShaftLine In horizontals
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "H | x=" & F(h.MinX) & ".." & F(h.MaxX) & " y=" & F(h.MidY) & " len=" & F(h.Length))
            End If
        Next

        For Each v As ShaftLine In verticals
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "V | x=" & F(v.MidX) & " y=" & F(v.MinY) & ".." & F(v.MaxY) & " len=" & F(v.Length))
            End If
        Next

        For Each sl As ShaftLine In slopes
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "S | x=" & F(sl.X1) & "," & F(sl.X2) & " y=" & F(sl.Y1) & "," & F(sl.Y2) & " len=" & F(sl.Length))
            End If
        Next

        ' Diagnostic dump of every curve's model geometry; it does not affect the dimensions
        ' produced.
        LogujModelGeometryKrzywych(view, enableLog)

        ' Thread candidates are used twice: in segment finding and later to drop vertical lines
        ' that lie inside a thread.
        Dim threads As List(Of RoboThreadDimensionHelper.ThreadCurveCandidate) = RoboThreadDimensionHelper.PobierzGwintyZWidoku(sheet, view)

        Dim segments As List(Of ShaftSegment) = ZnajdzSegmentyWalca(horizontals, centerY, tol, enableLog, threads, skala)

        If segments.Count = 0 Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "STOP | no shaft segments")
            End If
            Exit Sub
        End If

        ' From here on, only the filtered diameterSegments drive classification and both kinds of
        ' dimensioning.
        Dim diameterSegments As List(Of ShaftSegment) = PrzygotujSegmentyDoWymiarowaniaSrednic(segments, horizontals, overallMinX, overallMaxX, tol, enableLog)

        If diameterSegments.Count = 0 Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "STOP | no diameter segments after filtering")
            End If
            Exit Sub
        End If

        Dim diameterRefs As List(Of ShaftDiameterReference) = PobierzReferencjeSrednicZWidokuKolowego(sheet, widokKolowyWalka, skala, tol, enableLog)
        Dim chordRefs As List(Of ShaftChordDistanceReference) = PobierzReferencjeRozstawowPlaskichZWidokuKolowego(widokKolowyWalka, skala, tol, enableLog)

        KlasyfikujSegmentyWalka(diameterSegments, diameterRefs, chordRefs, widokKolowyWalka IsNot Nothing, skala, tol, enableLog)

        If wymiarujSredniceStopni Then
            DodajSredniceWszystkichSegmentow(tg, sheet, view, diameterSegments, skala, tol, enableLog)
            ' Called even when widokKolowyWalka is Nothing; the check is left to the callee.
            DodajSredniceDlaChordDistanceNaWidokuKolowym(tg, sheet, widokKolowyWalka, diameterSegments, enableLog)
        End If

        If wymiarujDlugosciStopni Then
            ' Ordinate preparation works on copies, so its edge snapping leaves the X values in
            ' diameterSegments unchanged.
            Dim ordSegments As List(Of ShaftSegment) = PrzygotujSegmentyDoOrdinateX(diameterSegments, overallMinX, overallMaxX, tol, enableLog)
            Dim ordVerticals As List(Of ShaftLine) = PrzygotujPionoweLinieDoOrdinateX(verticals, threads, tol, enableLog)
            DodajOrdinateXStopni(inventorApp, tg, sheet, view, ordSegments, ordVerticals, lines, slopes, overallMinX, overallMaxX, minY, centerY, skala, tol, enableLog)
        End If

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog, "END")
        End If
    End Sub

    ''' <summary>
    ''' Sets minX and maxX to the extreme X of the sheet intents when any exist. The result may be
    ''' narrower than the line extents. Only when there are no intents, or the intent search throws,
    ''' does the range box fallback run, and that fallback can only widen the values.
    ''' </summary>
    Private Sub PobierzSkrajneXJakGabaryt(
        sheet As Inventor.Sheet,
        view As Inventor.DrawingView,
        ByRef minX As Double,
        ByRef maxX As Double,
        tol As Double,
        enableLog As Boolean)

        If sheet Is Nothing OrElse view Is Nothing Then Exit Sub

        Try
            Dim allIntents As New List(Of Inventor.GeometryIntent)()
            Call GeometriaHelper.CreateIntentList(sheet, view, allIntents, Nothing)

            ' Intents without a sheet point cannot be ordered by X and are dropped.
            Dim gabIntents As List(Of Inventor.GeometryIntent) = allIntents _
                .Where(Function(i) i IsNot Nothing AndAlso i.PointOnSheet IsNot Nothing) _
                .ToList()

            If gabIntents.Count > 0 Then
                ' OrderBy is stable, so among equal X values the first intent in list order is
                ' picked.
                Dim iMin = gabIntents.OrderBy(Function(i) i.PointOnSheet.X).First()
                Dim iMax = gabIntents.OrderByDescending(Function(i) i.PointOnSheet.X).First()

                minX = iMin.PointOnSheet.X
                maxX = iMax.PointOnSheet.X

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "OVERALL X USE | gabaryt intents | minX=" & F(minX) & " | maxX=" & F(maxX) & " | intents=" & gabIntents.Count.ToString())
                End If

                ' Returning here skips the range box fallback below.
                Exit Sub
            End If
        Catch ex As Exception
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "OVERALL X GABARYT INTENTS FAIL | " & ex.Message)
            End If
        End Try

        ' Reached on an exception or an empty intent list; widens the line-based values that the
        ' caller passed in.
        PobierzSkrajneXGeometriiWidoku(view, minX, maxX, tol)

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog, "OVERALL X USE | fallback rangebox | minX=" & F(minX) & " | maxX=" & F(maxX))
        End If
    End Sub

    ''' <summary>
    ''' Widens minX and maxX using the range box of each non-thread curve and never narrows them.
    ''' Thread curves are skipped so their geometry cannot push the extent out. A curve that throws
    ''' is ignored, and the remaining curves are still processed.
    ''' </summary>
    Private Sub PobierzSkrajneXGeometriiWidoku(
        view As Inventor.DrawingView,
        ByRef minX As Double,
        ByRef maxX As Double,
        tol As Double)

        If view Is Nothing Then Exit Sub

        For Each dc As Inventor.DrawingCurve In view.DrawingCurves(Type.Missing)
            Try
                If RoboThreadDimensionHelper.CzyKrzywaGwintu(dc) Then Continue For

                Dim rb As Inventor.Box2d = dc.Evaluator2D.RangeBox
                If rb Is Nothing Then Continue For

                If rb.MinPoint.X < minX Then minX = rb.MinPoint.X
                If rb.MaxPoint.X > maxX Then maxX = rb.MaxPoint.X
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Builds the segment list used for X ordinates. It drops very short segments, short segments
    ''' near an end, and near-duplicates. The first and last kept segments are then snapped to the
    ''' overall extent. With tol 0.02 and width 30, edgeArtifactLen is max(0.4, 0.9) = 0.9.
    ''' </summary>
    Private Function PrzygotujSegmentyDoOrdinateX(
        segments As List(Of ShaftSegment),
        minX As Double,
        maxX As Double,
        tol As Double,
        enableLog As Boolean) As List(Of ShaftSegment)

        Dim result As New List(Of ShaftSegment)()
        If segments Is Nothing OrElse segments.Count = 0 Then Return result

        Dim totalWidth As Double = Math.Abs(maxX - minX)
        Dim edgeArtifactLen As Double = Math.Max(tol * 20, totalWidth * 0.03)

        For Each seg In segments.OrderBy(Function(s) s.X1)

            If seg Is Nothing Then Continue For

            ' With tol 0.02, segments of 0.1 or less on the sheet are discarded.
            If seg.LengthOnSheet <= tol * 5 Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X SEG SKIP | too short | x=" & F(seg.X1) & ".." & F(seg.X2))
                End If
                Continue For
            End If

            If CzySegmentPrzyKrawedziJestArtefaktem(seg, minX, maxX, edgeArtifactLen, tol) Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X SEG SKIP | edge artifact | x=" & F(seg.X1) & ".." & F(seg.X2))
                End If
                Continue For
            End If

            ' A segment is a duplicate only if all four coordinates lie within tol*5 of a kept
            ' one. Because input is processed in X1 order, the leftmost occurrence wins.
            If result.Any(Function(s)
                              Return Math.Abs(s.X1 - seg.X1) <= tol * 5 AndAlso
                                     Math.Abs(s.X2 - seg.X2) <= tol * 5 AndAlso
                                     Math.Abs(s.YTop - seg.YTop) <= tol * 5 AndAlso
                                     Math.Abs(s.YBottom - seg.YBottom) <= tol * 5
                          End Function) Then
                Continue For
            End If

            ' The copy shares its line, thread and reference objects with the source, but its X1
            ' and X2 values are separate fields, so the snapping below changes only the copy.
            result.Add(KopiujSegment(seg))
        Next

        result = result.OrderBy(Function(s) s.X1).ToList()

        If result.Count > 0 Then
            Dim firstSeg = result.First()
            Dim lastSeg = result.Last()

            ' For example, with minX 0 and edgeArtifactLen 0.9, a first segment starting at 0.6 is
            ' moved to 0, so ordinates start exactly at the shaft end.
            If Math.Abs(firstSeg.X1 - minX) <= edgeArtifactLen Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X SEG SNAP LEFT | " & F(firstSeg.X1) & " -> " & F(minX))
                End If
                firstSeg.X1 = minX
            End If

            If Math.Abs(lastSeg.X2 - maxX) <= edgeArtifactLen Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X SEG SNAP RIGHT | " & F(lastSeg.X2) & " -> " & F(maxX))
                End If
                lastSeg.X2 = maxX
            End If
        End If

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog, "ORD X SEG COUNT | " & result.Count.ToString())
        End If

        Return result
    End Function

    Private Function KopiujSegment(seg As ShaftSegment) As ShaftSegment
        Return New ShaftSegment() With {
            .TopLine = seg.TopLine,
            .BottomLine = seg.BottomLine,
            .X1 = seg.X1,
            .X2 = seg.X2,
            .YTop = seg.YTop,
            .YBottom = seg.YBottom,
            .ThreadLine = seg.ThreadLine,
            .ThreadCandidate = seg.ThreadCandidate,
            .Kind = seg.Kind,
            .DiameterReference = seg.DiameterReference,
            .ChordDistanceReference = seg.ChordDistanceReference
        }
    End Function

    ''' <summary>
    ''' True only for a segment no longer than maxArtifactLen whose left end is near minX or whose
    ''' right end is near maxX; a long segment touching an edge is kept.
    ''' </summary>
    Private Function CzySegmentPrzyKrawedziJestArtefaktem(
        seg As ShaftSegment,
        minX As Double,
        maxX As Double,
        maxArtifactLen As Double,
        tol As Double) As Boolean

        If seg Is Nothing Then Return False
        If seg.LengthOnSheet > maxArtifactLen Then Return False

        If Math.Abs(seg.X1 - minX) <= maxArtifactLen Then Return True
        If Math.Abs(seg.X2 - maxX) <= maxArtifactLen Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Keeps vertical lines for ordinates, excluding lines flagged as thread lines and lines lying
    ''' inside a thread candidate's X range, and returns them sorted left to right by MidX.
    ''' </summary>
    Private Function PrzygotujPionoweLinieDoOrdinateX(
        verticals As List(Of ShaftLine),
        threadCandidates As List(Of RoboThreadDimensionHelper.ThreadCurveCandidate),
        tol As Double,
        enableLog As Boolean) As List(Of ShaftLine)

        Dim result As New List(Of ShaftLine)()
        If verticals Is Nothing Then Return result

        For Each v As ShaftLine In verticals
            If v Is Nothing Then Continue For

            If v.IsThreadLine Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X V SKIP | thread line | x=" & F(v.MidX))
                End If
                Continue For
            End If

            If CzyPionowaLiniaWewnatrzGwintu(v, threadCandidates, tol) Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X V SKIP | inside thread range | x=" & F(v.MidX))
                End If
                Continue For
            End If

            result.Add(v)
        Next

        Return result.OrderBy(Function(v) v.MidX).ToList()
    End Function

    Private Function CzyPionowaLiniaWewnatrzGwintu(
        line As ShaftLine,
        threadCandidates As List(Of RoboThreadDimensionHelper.ThreadCurveCandidate),
        tol As Double) As Boolean

        If line Is Nothing OrElse threadCandidates Is Nothing Then Return False

        ' With tol 0.02 this margin is 0.2, so verticals within 0.2 of a thread's ends stay in the
        ' list; only lines well inside the thread's X range are rejected.
        Dim innerTol As Double = Math.Max(tol * 10, 0.001)

        For Each thr As RoboThreadDimensionHelper.ThreadCurveCandidate In threadCandidates
            If thr Is Nothing Then Continue For

            ' Both X bounds are strict inequalities, and the Y test uses ZakresyNachodza with tol.
            If line.MidX > thr.MinX + innerTol AndAlso
               line.MidX < thr.MaxX - innerTol AndAlso
               ZakresyNachodza(line.MinY, line.MaxY, thr.MinY, thr.MaxY, tol) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Logs, for each curve with a 1-based index, its projected type, its end points, its model
    ''' geometry type, and the feature of the first edge face that reports one. It returns nothing
    ''' and changes no state.
    ''' </summary>
    Private Sub LogujModelGeometryKrzywych(
        view As Inventor.DrawingView,
        enableLog As Boolean)

        If view Is Nothing Then Exit Sub

        Dim i As Integer = 0

        For Each dc As Inventor.DrawingCurve In view.DrawingCurves(Type.Missing)
            i += 1

            Try
                Dim spInfo As String = ""
                Dim epInfo As String = ""

                ' Each read has its own Try, so a failure on one end point leaves the other fields
                ' loggable.
                Try
                    If dc.StartPoint IsNot Nothing Then
                        spInfo = " start=(" & F(dc.StartPoint.X) & "," & F(dc.StartPoint.Y) & ")"
                    End If
                Catch
                End Try

                Try
                    If dc.EndPoint IsNot Nothing Then
                        epInfo = " end=(" & F(dc.EndPoint.X) & "," & F(dc.EndPoint.Y) & ")"
                    End If
                Catch
                End Try

                Dim modelType As String = "Nothing"
                Dim featureType As String = "Nothing"
                Dim featureName As String = ""

                Try
                    If dc.ModelGeometry IsNot Nothing Then
                        modelType = dc.ModelGeometry.GetType().FullName

                        Dim edge = TryCast(dc.ModelGeometry, Inventor.Edge)
                        If edge IsNot Nothing Then
                            ' Stops at the first face whose CreatedByFeature is set; faces that
                            ' throw are skipped.
                            For Each fc As Inventor.Face In edge.Faces
                                Try
                                    If fc.CreatedByFeature IsNot Nothing Then
                                        featureType = fc.CreatedByFeature.GetType().FullName
                                        featureName = fc.CreatedByFeature.Name
                                        Exit For
                                    End If
                                Catch
                                End Try
                            Next
                        End If
                    End If
                Catch ex As Exception
                    ' The failure text replaces the type name, so the log entry is still written
                    ' for this curve.
                    modelType = "READ FAIL: " & ex.Message
                End Try

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
                        "CURVE MODEL | i=" & i.ToString() &
                        " | projType=" & dc.ProjectedCurveType.ToString() &
                        spInfo &
                        epInfo &
                        " | modelType=" & modelType &
                        " | featureType=" & featureType &
                        " | featureName=" & featureName)
                End If

            Catch ex As Exception
                ' Covers failures outside the inner guards, for example reading
                ' ProjectedCurveType; the loop continues with the next curve.
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "CURVE MODEL FAIL | i=" & i.ToString() & " | " & ex.Message)
                End If
            End Try
        Next
    End Sub

End Module
