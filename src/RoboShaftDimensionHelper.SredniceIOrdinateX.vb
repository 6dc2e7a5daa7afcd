' Adds diameter dimensions and one horizontal ordinate dimension set for shaft step positions to a
' drawing sheet. DodajSredniceWszystkichSegmentow filters and orders the segments, picks one
' shared text height, and passes each segment to DodajSredniceSegmentu. That method creates a
' linear dimension between the segment's top and bottom lines, adds a tolerance or thread text
' when it applies, and moves the text to the shared height. DodajOrdinateXStopni picks the origin
' side from the view and collects stations on vertical boundaries; it takes an origin intent from
' a chain of fallbacks, one of which is ZnajdzIntentBazyOrdinateX. Most failures are caught and
' only logged, and logging runs only when both the RoboLog flag and enableLog are set.
Imports Inventor

Partial Module RoboShaftDimensionHelper


    ''' <summary>
    ''' Dimensions every segment except those that CzyTylkoCalkowiteGabaryty rejects, judged against
    ''' the largest sheet diameter and a minimum jump. All kept segments share one text Y taken from
    ''' the largest kept segment.
    ''' </summary>
    Private Sub DodajSredniceWszystkichSegmentow(
    tg As TransientGeometry,
    sheet As Sheet,
    view As DrawingView,
    segments As List(Of ShaftSegment),
    skala As Double,
    tol As Double,
    enableLog As Boolean)

        If segments Is Nothing OrElse segments.Count = 0 Then Return

        ' The maximum is taken over every input segment, so it is the overall diameter even if
        ' that segment is later filtered out.
        Dim maxDiaSheet As Double = segments.Max(Function(s) s.DiameterOnSheet)
        ' The minimum jump is a quarter of tol with a floor of 0.001: tol 0.002 gives 0.0005,
        ' which is raised to 0.001, while tol 0.04 gives 0.01.
        Dim minJumpSheet As Double = Math.Max(tol * 0.25, 0.001)

        ' Sorting by X1 makes the dimensions get created from left to right along the shaft.
        Dim realSegmentsForDiameter =
        segments.Where(Function(s) Not CzyTylkoCalkowiteGabaryty(s, maxDiaSheet, minJumpSheet)).
        OrderBy(Function(s) s.X1).
        ToList()

        ' When every segment counts only as the overall diameter, no diameter dimension is added
        ' at all.
        If realSegmentsForDiameter.Count = 0 Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "DIM DIA SKIP | only overall diameter found | maxDiaSheet=" & F(maxDiaSheet))
            End If
            Return
        End If

        ' The base is the largest remaining diameter, and among equal diameters the longer segment
        ' wins.
        Dim baseSeg =
        realSegmentsForDiameter.
        OrderByDescending(Function(s) s.DiameterOnSheet).
        ThenByDescending(Function(s) s.LengthOnSheet).
        FirstOrDefault()

        If baseSeg Is Nothing Then Return

        ' Placing all texts 0.65 sheet units above the base segment's top puts them in one row
        ' above the tallest kept step; for example, YTop 12.3 gives a text Y of 12.95.
        Dim commonTextY As Double = baseSeg.YTop + 0.65

        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog,
            "DIM DIA COMMON Y | baseDiaSheet=" & F(baseSeg.DiameterOnSheet) &
            " | textY=" & F(commonTextY) &
            " | skippedOverallDiaSheet=" & F(maxDiaSheet))
        End If

        For Each seg In realSegmentsForDiameter
            DodajSredniceSegmentu(tg, sheet, view, seg, commonTextY, enableLog)
        Next
    End Sub

    ''' <summary>
    ''' Unreliable segments are skipped. Flat and ChordDistance segments go to
    ''' DodajWymiarPlaskiSegmentu with the same shared Y. Every other kind gets a dimension measured
    ''' between TopLine and BottomLine at the segment's middle X.
    ''' </summary>
    Private Sub DodajSredniceSegmentu(
    tg As TransientGeometry,
    sheet As Sheet,
    view As DrawingView,
    seg As ShaftSegment,
    wspolneYTekstu As Double,
    enableLog As Boolean)

        If tg Is Nothing OrElse sheet Is Nothing OrElse seg Is Nothing Then Return

        If seg.Kind = ShaftSegmentDimensionKind.Unreliable Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog,
                "DIM DIA SKIP | unreliable | x=" & F(seg.X1) & ".." & F(seg.X2))
            End If
            Return
        End If

        If seg.Kind = ShaftSegmentDimensionKind.Flat OrElse
       seg.Kind = ShaftSegmentDimensionKind.ChordDistance Then

            DodajWymiarPlaskiSegmentu(tg, sheet, seg, wspolneYTekstu, enableLog)
            Return
        End If

        Try
            ' Both intents sit at the same X on the top and bottom lines, so the dimension
            ' measures straight across the step; X1=2 and X2=6 give x=4.
            Dim xCL As Double = SegmentCenterX(seg)

            Dim pTopSheet As Point2d = tg.CreatePoint2d(xCL, seg.YTop)
            Dim pBotSheet As Point2d = tg.CreatePoint2d(xCL, seg.YBottom)

            Dim gTop As GeometryIntent = sheet.CreateGeometryIntent(seg.TopLine.Curve, pTopSheet)
            Dim gBot As GeometryIntent = sheet.CreateGeometryIntent(seg.BottomLine.Curve, pBotSheet)

            ' The text starts midway between the two lines and is moved to the shared Y further
            ' down.
            Dim textPtSheet As Point2d = tg.CreatePoint2d(xCL, (seg.YTop + seg.YBottom) / 2)

            Dim dimObj As LinearGeneralDimension = Nothing

            ' The first attempt uses the parallel diametric type cast from the numeric constant.
            ' If AddLinear throws, the catch builds a plain vertical dimension between the same
            ' two intents instead.
            Try
                ' UWAGA:
                ' 60171 to numeryczny kParallelDiametricDimensionType.
                ' Nie uzywamy DimensionTypeEnum.kParallelDiametricDimensionType,
                ' bo ta nazwa nie istnieje w enumie interopa.
                Dim dimType As DimensionTypeEnum = CType(
                DimensionTypeParallelDiametricValue,
                DimensionTypeEnum
            )

                dimObj = sheet.DrawingDimensions.GeneralDimensions.AddLinear(
                textPtSheet,
                gBot,
                gTop,
                dimType,
                True
            )

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "DIM DIA CREATE OK | kParallelDiametricDimensionType numeric 60171")
                End If

            Catch exPar As Exception
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "DIM DIA CREATE FAIL | kParallelDiametricDimensionType numeric 60171 | " & exPar.Message)
                End If

                ' Fallback awaryjny: zwykly pionowy wymiar, a symbol Ø dopisujemy recznie.
                dimObj = sheet.DrawingDimensions.GeneralDimensions.AddLinear(
                textPtSheet,
                gBot,
                gTop,
                DimensionTypeEnum.kVerticalDimensionType,
                True
            )

                ' A vertical dimension does not draw a diameter sign, so the sign is put in front
                ' of the measured-value tag in the formatted text.
                dimObj.Text.FormattedText = "Ø<DimensionValue/>"

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "DIM DIA CREATE OK | fallback kVerticalDimensionType + manual fi")
                End If
            End Try

            ' This is reached only if AddLinear returns Nothing without throwing. An exception in
            ' the fallback call falls through to the outer catch.
            If dimObj Is Nothing Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "DIM DIA FAIL | dimObj Nothing")
                End If
                Return
            End If

            ' Tolerances apply only to plain Diameter segments without a thread. The lookup needs
            ' the model diameter in cm: a 25 mm reference gives 2.5, or a sheet diameter of 1.25
            ' at view scale 0.5 also gives 2.5. If neither source exists, 0 is passed on.
            If Not seg.HasThread AndAlso seg.Kind = ShaftSegmentDimensionKind.Diameter Then
                Dim diaCmForTolerance As Double = 0

                If seg.DiameterReference IsNot Nothing AndAlso seg.DiameterReference.DiameterMm > 0 Then
                    diaCmForTolerance = seg.DiameterReference.DiameterMm / 10.0
                Else
                    Try
                        ' Reading the view scale sits inside its own Try, so a failure there
                        ' leaves the diameter at 0 rather than aborting the dimension.
                        If view IsNot Nothing AndAlso view.Scale > 0 Then
                            diaCmForTolerance = seg.DiameterOnSheet / view.Scale
                        End If
                    Catch
                    End Try
                End If

                ' There are four outcomes: Nothing is logged as NONE, a conflict is skipped
                ' without touching the dimension, and otherwise the result of ApplyTolerance
                ' decides between APPLIED and FAIL.
                Dim resolution = RoboShaftDiameterToleranceHelper.ResolveFromDrawingCurves(
                seg.TopLine.Curve,
                seg.BottomLine.Curve,
                diaCmForTolerance
            )

                If resolution IsNot Nothing Then
                    If resolution.IsConflict Then
                        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                            Log(enableLog,
                    "DIM DIA TOLERANCE SKIP | reason=conflict | " &
                    "x=" & F(seg.X1) & ".." & F(seg.X2) &
                    " | diaCm=" & F(diaCmForTolerance) &
                    " | source=" & resolution.Source)
                        End If
                    ElseIf RoboShaftDiameterToleranceHelper.ApplyTolerance(dimObj, resolution) Then
                        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                            Log(enableLog,
                    "DIM DIA TOLERANCE APPLIED | " &
                    "x=" & F(seg.X1) & ".." & F(seg.X2) &
                    " | diaCm=" & F(diaCmForTolerance) &
                    " | source=" & resolution.Source)
                        End If
                    Else
                        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                            Log(enableLog,
                    "DIM DIA TOLERANCE FAIL | " &
                    "x=" & F(seg.X1) & ".." & F(seg.X2) &
                    " | diaCm=" & F(diaCmForTolerance) &
                    " | source=" & resolution.Source)
                        End If
                    End If
                Else
                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog,
                "DIM DIA TOLERANCE NONE | " &
                "x=" & F(seg.X1) & ".." & F(seg.X2) &
                " | diaCm=" & F(diaCmForTolerance))
                    End If
                End If
            End If

            ' On threaded segments the measured value is hidden and the thread text replaces the
            ' formatted text. That text is passed through EscapeXml because FormattedText is
            ' parsed as markup, and it overwrites any diameter-sign text set by the fallback. Each
            ' step has its own Try so the text move below still runs.
            If seg.HasThread Then
                Try
                    dimObj.HideValue = True
                Catch
                End Try

                Try
                    dimObj.Text.FormattedText =
                    LorbetorHoleTableHelper.EscapeXml(seg.ThreadCandidate.Text)

                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog,
                        "DIM THREAD TEXT ON OUTER DIA OK | text=" & seg.ThreadCandidate.Text)
                    End If
                Catch exThreadText As Exception
                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog,
                        "DIM THREAD TEXT ON OUTER DIA FAIL | " & exThreadText.Message)
                    End If
                End Try
            End If

            Try
                ' Moving the text to the shared Y at the intent X lines up all diameter values in
                ' one row. If the move fails, the dimension is kept and the failure is only
                ' logged.
                dimObj.Text.Origin = tg.CreatePoint2d(xCL, wspolneYTekstu)
            Catch exText As Exception
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "DIM DIA TEXT MOVE FAIL | " & exText.Message)
                End If
            End Try

            ' The Y is read back from the dimension so the log shows where the text actually
            ' landed next to the requested Y.
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog,
                "DIM DIA OK | common top" &
                " | x=" & F(xCL) &
                " | requestedTextY=" & F(wspolneYTekstu) &
                " | actualTextY=" & F(dimObj.Text.Origin.Y) &
                " | diaSheet=" & F(seg.DiameterOnSheet) &
                If(seg.HasThread, " | thread=" & seg.ThreadCandidate.Text, ""))
            End If

        Catch ex As Exception
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "DIM DIA FAIL | " & ex.Message)
            End If
        End Try
    End Sub



    ''' <summary>
    ''' This is the midpoint of X1 and X2. It is used for both intent points and for the text X of a
    ''' diameter dimension.
    ''' </summary>
    Private Function SegmentCenterX(seg As ShaftSegment) As Double
        Return (seg.X1 + seg.X2) / 2.0
    End Function


    ''' <summary>
    ''' Needs at least two segments. When verticals is empty, vertical lines are read from the view.
    ''' The origin sits at maxX when CzyWidokPrawyWalka reports a right view, and at minX otherwise.
    ''' </summary>
    Private Sub DodajOrdinateXStopni(
    inventorApp As Inventor.Application,
    tg As TransientGeometry,
    sheet As Sheet,
    view As DrawingView,
    segments As List(Of ShaftSegment),
    verticals As List(Of ShaftLine),
    ByVal wszystkieLinie As List(Of ShaftLine),
    slants As List(Of ShaftLine),
    minX As Double,
    maxX As Double,
    minY As Double,
    centerY As Double,
    skala As Double,
    tol As Double,
    enableLog As Boolean)

        Try
            If inventorApp Is Nothing OrElse sheet Is Nothing OrElse view Is Nothing Then Return
            If segments Is Nothing OrElse segments.Count < 2 Then Return
            ' A missing slant list is replaced by an empty one before it reaches
            ' ZnajdzIntentNaKrajnymX.
            If slants Is Nothing Then slants = New List(Of ShaftLine)()

            Dim pionoweDoIntentow As List(Of ShaftLine) = verticals

            If pionoweDoIntentow Is Nothing OrElse pionoweDoIntentow.Count = 0 Then
                pionoweDoIntentow = PobierzPionoweLinieZWidoku(view, tol, enableLog)
            End If

            If pionoweDoIntentow Is Nothing OrElse pionoweDoIntentow.Count = 0 Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X FAIL | no vertical drawing lines")
                End If
                Return
            End If

            Dim originPoPrawej As Boolean = CzyWidokPrawyWalka(view)

            Dim originX As Double = If(originPoPrawej, maxX, minX)
            Dim koniecX As Double = If(originPoPrawej, minX, maxX)

            ' Stations are the segment boundaries that fall on vertical lines. With none found
            ' there is nothing to measure, so the method stops before any intent is created.
            Dim stacje = PobierzStacjeXNaPionowychGranicach(
            segments,
            pionoweDoIntentow,
            originPoPrawej,
            minX,
            maxX,
            tol,
            enableLog
        )

            If stacje.Count = 0 Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X SKIP | no vertical boundary stations")
                End If
                Return
            End If

            ' The origin intent is added to the collection before any station, so it is the first
            ' member of the set.
            Dim membersSheet As ObjectCollection = inventorApp.TransientObjects.CreateObjectCollection()

            ' Baza punktow ordinate zawsze na tej samej pionowej linii geometrycznej.
            ' Vertex bywa bledny, dlatego detekcja w Sheet ma priorytet na polwidoku +C.
            Dim intentOrigin As GeometryIntent = Nothing

            ' On a +C half-view, the half-view search at originX is tried first. After that come
            ' ZnajdzIntentBazyOrdinateX and ZnajdzIntentNaKrajnymX in turn, and the first
            ' non-Nothing result is used.
            If CzyOrdinateNaPolwidokuC(view) Then
                intentOrigin = ZnajdzIntentOrdinateXNaPolwidokuC(sheet, tg, wszystkieLinie, originX, centerY, tol, enableLog)
            End If

            If intentOrigin Is Nothing Then
                intentOrigin = ZnajdzIntentBazyOrdinateX(sheet, tg, view, wszystkieLinie, originX, originPoPrawej, tol, enableLog)
            End If

            ' Ostatnia rezerwa tylko awaryjna.
            If intentOrigin Is Nothing Then
                intentOrigin = ZnajdzIntentNaKrajnymX(sheet, tg, pionoweDoIntentow, slants, originX, tol)
            End If

            If intentOrigin Is Nothing Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X FAIL | origin intent not found | originX=" & F(originX))
                End If
                Return
            End If

            membersSheet.Add(intentOrigin)

            ' Each station follows the same order: the half-view search at the station X, then an
            ' intent on the station's own vertical line. A station that yields no intent is
            ' skipped instead of cancelling the set.
            For Each st In stacje
                Dim intentStacji As GeometryIntent = Nothing

                If CzyOrdinateNaPolwidokuC(view) Then
                    intentStacji = ZnajdzIntentOrdinateXNaPolwidokuC(sheet, tg, wszystkieLinie, st.X, centerY, tol, enableLog)
                End If

                If intentStacji Is Nothing Then
                    intentStacji = UtworzIntentNaPionowej(sheet, tg, st.VerticalLine)
                End If

                If intentStacji Is Nothing Then
                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog, "ORD X SKIP | vertical station intent fail | x=" & F(st.X))
                    End If
                    Continue For
                End If

                membersSheet.Add(intentStacji)

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog,
        "ORD X ADD VERTICAL | x=" & F(st.X) &
        " | valueFromOriginSheet=" & F(Math.Abs(st.X - originX)))
                End If
            Next

            ' The set needs the origin plus at least one station.
            If membersSheet.Count < 2 Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X SKIP | not enough intents")
                End If
                Return
            End If

            ' The scale is clamped to the range 0.2 to 1 before it sets the gap below the shaft.
            ' Skala 2 gives a gap of 1.2, skala 0.5 gives 0.6, and skala 0.1 is raised to 0.2,
            ' giving 0.24.
            Dim skalaArk As Double = If(skala > 1.0, 1.0, Math.Max(skala, 0.2))
            Dim odstepPoziomy As Double = 1.2 * skalaArk
            Dim pointOnSheet As Point2d = tg.CreatePoint2d(originX, minY - odstepPoziomy)

            Dim osetObj As OrdinateDimensionSet = sheet.DrawingDimensions.OrdinateDimensionSets.Add(
            membersSheet,
            pointOnSheet,
            DimensionTypeEnum.kHorizontalDimensionType
        )

            ' Each property is set in its own Try, so if one is rejected the others are still
            ' applied. DirectionReversed follows the origin side so that values count from the
            ' right-hand origin when there is one.
            Try
                osetObj.DirectionReversed = originPoPrawej
            Catch
            End Try

            Try
                osetObj.PositiveBothDirections = True
            Catch
            End Try

            Try
                osetObj.AlignMembers = True
            Catch
            End Try

            Try
                osetObj.ShowDirection = False
            Catch
            End Try

            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog,
        "ORD X OK | originSide=" & If(originPoPrawej, "RIGHT", "LEFT") &
        " | originX=" & F(originX) &
        " | members=" & membersSheet.Count.ToString())
            End If

        Catch ex As Exception
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "ORD X FAIL | " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Tries four ways in turn and returns the first intent that can be created: the outer extent
    ''' from ZnajdzSkrajnyIntentXJakGabaryt, a vertical line at originX, a line endpoint at originX,
    ''' and finally a view curve whose range box edge lies at originX. Returns Nothing if all four
    ''' fail.
    ''' </summary>
    Private Function ZnajdzIntentBazyOrdinateX(
    sheet As Sheet,
    tg As TransientGeometry,
    view As DrawingView,
    ByVal wszystkieLinie As List(Of ShaftLine),
    originX As Double,
    originPoPrawej As Boolean,
    tol As Double,
    enableLog As Boolean) As GeometryIntent

        If sheet Is Nothing OrElse tg Is Nothing Then Return Nothing

        ' Local tolerance is a quarter of tol, clamped to 0.0005..0.01. Tol 0.01 gives 0.0025, tol
        ' 0.001 is raised to 0.0005, and tol 1 is capped at 0.01.
        Dim locTol As Double = Math.Max(0.0005, Math.Min(0.01, tol * 0.25))

        ' 1. Najlepiej: pionowa skrajna geometria zewnetrznego gabarytu.
        Dim giZGabarytu As GeometryIntent =
        ZnajdzSkrajnyIntentXJakGabaryt(sheet, view, originPoPrawej, enableLog)

        If giZGabarytu IsNot Nothing Then
            Return giZGabarytu
        End If

        ' 2. Druga opcja: najdluzsza pionowa linia rysunku na tej samej pozycji X.
        '    To jest bardzo wazne na kolku +C, bo DrawingCurves bywa zbiciem.
        If wszystkieLinie IsNot Nothing Then
            Dim bestVertical As ShaftLine = Nothing
            Dim bestDist As Double = Double.MaxValue
            Dim bestLen As Double = Double.NegativeInfinity

            ' Only lines whose two X values differ by at most locTol count as vertical here. Their
            ' mid X must also lie within locTol of originX.
            For Each ln In wszystkieLinie
                If ln Is Nothing OrElse ln.Curve Is Nothing Then Continue For

                ' pionowa, gdy Abs(x1 - x2) <= locTol
                If Math.Abs(ln.X1 - ln.X2) > locTol Then Continue For

                ' wykorzystanie mid x z linii rysunku,
                ' zeby wymiarowanie bazowego x wchodzilo w srodek
                Dim dX As Double = Math.Abs(ln.MidX - originX)

                If dX > locTol Then Continue For

                ' The 1000 penalty only matters in the tie-break, where it puts thread lines below
                ' non-thread lines. A thread line that is clearly closer still wins.
                Dim lenScore As Double = ln.Length
                If ln.IsThreadLine Then lenScore -= 1000.0

                ' A candidate replaces the best one when it is closer by more than locTol/10.
                ' Within that band, the higher length score wins; with locTol 0.0025 the band is
                ' 0.00025.
                If dX < bestDist - locTol / 10.0 OrElse
                (Math.Abs(dX - bestDist) <= locTol / 10.0 AndAlso lenScore > bestLen) Then

                    bestDist = dX
                    bestLen = lenScore
                    bestVertical = ln
                End If
            Next

            If bestVertical IsNot Nothing Then
                Try
                    ' The intent is attached at the midpoint of the chosen vertical line.
                    Dim pSheetVertical As Point2d =
                    tg.CreatePoint2d(bestVertical.MidX, bestVertical.MidY)

                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog,
                        "ORD X ORIGIN USE | exact vertical" &
                        " | originX=" & F(originX) &
                        " | intentX=" & F(bestVertical.MidX) &
                        " | dx=" & F(bestDist))
                    End If

                    Return sheet.CreateGeometryIntent(bestVertical.Curve, pSheetVertical)
                Catch exVertical As Exception
                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog, "ORD X ORIGIN EXACT VERTICAL FAIL | " & exVertical.Message)
                    End If
                End Try
            End If
        End If

        ' 3. Alternatywa: endpoint dokladnie na X bazy.
        ' To nie zmienia bazy, tylko uzywa dokladnego punktu bazowego dla tej samej linii.
        If wszystkieLinie IsNot Nothing Then
            Dim bestVertex As ShaftLine = Nothing
            Dim bestVertexPt As Point2d = Nothing
            Dim bestDist As Double = Double.MaxValue
            Dim bestLen As Double = Double.NegativeInfinity

            For Each ln In wszystkieLinie
                If ln Is Nothing OrElse ln.Curve Is Nothing Then Continue For

                ' Both ends of every line are checked, and the line does not have to be vertical.
                ' Non-thread lines get a 10 bonus for the tie-break, and the exact endpoint found
                ' becomes the intent point.
                Dim dX1 As Double = Math.Abs(ln.X1 - originX)
                If dX1 <= locTol Then
                    Dim len1 As Double = ln.Length
                    If Not ln.IsThreadLine Then len1 += 10.0

                    If dX1 < bestDist - locTol / 10.0 OrElse
                   (Math.Abs(dX1 - bestDist) <= locTol / 10.0 AndAlso len1 > bestLen) Then
                        bestDist = dX1
                        bestLen = len1
                        bestVertex = ln
                        bestVertexPt = tg.CreatePoint2d(ln.X1, ln.Y1)
                    End If
                End If

                Dim dX2 As Double = Math.Abs(ln.X2 - originX)
                If dX2 <= locTol Then
                    Dim len2 As Double = ln.Length
                    If Not ln.IsThreadLine Then len2 += 10.0

                    If dX2 < bestDist - locTol / 10.0 OrElse
                   (Math.Abs(dX2 - bestDist) <= locTol / 10.0 AndAlso len2 > bestLen) Then
                        bestDist = dX2
                        bestLen = len2
                        bestVertex = ln
                        bestVertexPt = tg.CreatePoint2d(ln.X2, ln.Y2)
                    End If
                End If
            Next

            If bestVertex IsNot Nothing AndAlso bestVertexPt IsNot Nothing Then
                Try
                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog,
                        "ORD X ORIGIN USE | exact endpoint" &
                        " | originX=" & F(originX) &
                        " | intentX=" & F(bestVertexPt.X) &
                        " | dx=" & F(bestDist))
                    End If

                    Return sheet.CreateGeometryIntent(bestVertex.Curve, bestVertexPt)
                Catch exVertex As Exception
                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog, "ORD X ORIGIN EXACT ENDPOINT FAIL | " & exVertex.Message)
                    End If
                End Try
            End If
        End If

        ' 4. Awaryjnie: skrajna krawedz rangebox krzywych calego widoku.
        If view IsNot Nothing Then
            Try
                Dim bestCurve As DrawingCurve = Nothing
                Dim bestPoint As Point2d = Nothing
                Dim bestDist As Double = Double.MaxValue
                Dim bestHeight As Double = Double.NegativeInfinity

                ' Thread curves are skipped, but if the thread check throws the curve is kept.
                ' Curves whose range box cannot be read are skipped as well.
                For Each c As DrawingCurve In view.DrawingCurves()
                    If c Is Nothing Then Continue For

                    Try
                        If RoboThreadDimensionHelper.CzyKrzywaGwintu(c) Then Continue For
                    Catch
                    End Try

                    Dim rb As Box2d = Nothing
                    Try
                        rb = c.Evaluator2D.RangeBox
                    Catch
                        Continue For
                    End Try

                    If rb Is Nothing Then Continue For

                    ' The box edge checked is MaxPoint.X for a right-hand origin and MinPoint.X
                    ' otherwise. The candidate point sits at the box's mid height on that edge.
                    Dim edgeX As Double = If(originPoPrawej, rb.MaxPoint.X, rb.MinPoint.X)
                    Dim dX As Double = Math.Abs(edgeX - originX)

                    If dX > locTol Then Continue For

                    Dim y As Double = (rb.MinPoint.Y + rb.MaxPoint.Y) / 2.0
                    Dim cand As Point2d = tg.CreatePoint2d(edgeX, y)
                    Dim height As Double = Math.Abs(rb.MaxPoint.Y - rb.MinPoint.Y)

                    ' Among distances within locTol/10 of each other, the taller range box wins,
                    ' so the full end face is preferred over short pieces.
                    If dX < bestDist - locTol / 10.0 OrElse
                   (Math.Abs(dX - bestDist) <= locTol / 10.0 AndAlso height > bestHeight) Then
                        bestDist = dX
                        bestHeight = height
                        bestCurve = c
                        bestPoint = cand
                    End If
                Next

                If bestCurve IsNot Nothing AndAlso bestPoint IsNot Nothing Then
                    Try
                        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                            Log(enableLog,
                            "ORD X ORIGIN USE | rangebox extreme" &
                            " | originX=" & F(originX) &
                            " | intentX=" & F(bestPoint.X) &
                            " | y=" & F(bestPoint.Y))
                        End If

                        Return sheet.CreateGeometryIntent(bestCurve, bestPoint)
                    Catch exRange As Exception
                        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                            Log(enableLog, "ORD X ORIGIN RANGEBOX EXTREME FAIL | " & exRange.Message)
                        End If
                    End Try
                End If
            Catch exScan As Exception
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "ORD X ORIGIN RANGEBOX SCAN FAIL | " & exScan.Message)
                End If
            End Try
        End If

        ' Reached when no strategy found a candidate, or when creating the intent threw for every
        ' candidate that was found.
        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
            Log(enableLog,
            "ORD X ORIGIN FAIL | no exact origin geometry | x=" & F(originX))
        End If

        Return Nothing
    End Function


End Module
