' Decides whether section view A, which starts in grid cell C4, should be recorded as moving to a
' better cell, and builds sheet-point polylines for section cuts along X or Y. For placement,
' PrzydzielPrzekrojADoLepszejKomorki merges the base occupied cells with the auxiliary plan and
' prices each layout with PoliczKosztRozkladuDlaPrzeniesieniaA plus a per-cell preference. It
' tries candidate cells in a fixed order, rejects those that would widen their column too much,
' and stores the winner in _komorkiPrzeniesionychPrzekrojow. For cuts, BuildSectionPolylinePoints
' either hands off to the short-window builders or collects protected points per intent, sorts
' them, runs them through GeometriaHelper and finishes with EnsureOrthogonalSectionPolyline. Most
' failures are caught and, when RoboLog.ENABLE_VIEW_DELETE_LOG is set, logged rather than
' rethrown.
Imports System.Globalization
Imports System.Windows.Forms
Imports Inventor

Partial Public Class UtworzWidoki

    ''' <summary>
    ''' Only records a target cell for A in _komorkiPrzeniesionychPrzekrojow; the drawing view
    ''' itself is not moved here. occupiedBase holds the cells of the regular views; auxPlan maps
    ''' auxiliary view names to their cells.
    ''' </summary>
    Private Sub PrzydzielPrzekrojADoLepszejKomorki(auxPlan As Dictionary(Of String, String),
                                                   occupiedBase As HashSet(Of String))
        Try
            If occupiedBase Is Nothing Then Exit Sub
            If Not ListaWidokow.Contains("A") Then Exit Sub
            ' A move is considered only when A currently sits in C4 of the base layout; any other
            ' position is left as it is.
            If Not occupiedBase.Contains("C4") Then Exit Sub

            Dim viewA As Inventor.DrawingView = ZnajdzWidokPoNazwie(_oSheet, "A")
            If viewA Is Nothing Then Exit Sub

            ' Komorki z planu pomocniczego tez licza sie jako zajete.
            Dim effectiveOccupiedForA As New HashSet(Of String)(occupiedBase, StringComparer.OrdinalIgnoreCase)

            If auxPlan IsNot Nothing Then
                For Each auxCell As String In auxPlan.Values
                    If Not String.IsNullOrWhiteSpace(auxCell) Then
                        effectiveOccupiedForA.Add(auxCell)
                    End If
                Next
            End If

            ' Gdy kolumna C ma tylko C2 i C4, przekroj A zostaje w C4.
            If CzyKolumnaCMaTylkoWidokGlownyIPrzekrojA(effectiveOccupiedForA) Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("SECTION CELL KEEP | view=A | cell=C4 | kolumna C ma tylko C2 i C4")
                End If
                Exit Sub
            End If

            ' These three metrics describe the layout as it stands, with A still in C4, and are
            ' the baseline every candidate must improve on.
            Dim usedColumnsC4 As HashSet(Of Integer) = PobierzUzyteKolumny(effectiveOccupiedForA)
            Dim usedRowsC4 As HashSet(Of Integer) = PobierzUzyteWiersze(effectiveOccupiedForA)
            Dim rowSpanC4 As Integer = PoliczRowSpan(effectiveOccupiedForA)

            ' Baza bez przekroju A w C4.
            Dim baseWithoutC4 As New HashSet(Of String)(effectiveOccupiedForA, StringComparer.OrdinalIgnoreCase)
            ' Each candidate layout is built as this set plus one candidate cell. The set still
            ' contains the auxiliary cells, so those count both as occupied and as anchors for
            ' columns and rows.
            baseWithoutC4.Remove("C4")

            Dim usedColumnsBase As HashSet(Of Integer) = PobierzUzyteKolumny(baseWithoutC4)
            Dim usedRowsBase As HashSet(Of Integer) = PobierzUzyteWiersze(baseWithoutC4)

            Dim oldScore As Double = PoliczKosztRozkladuDlaPrzeniesieniaA(effectiveOccupiedForA)

            Dim bestCell As String = ""
            ' Starting from the current cost means a candidate must be strictly cheaper than
            ' leaving A in C4. Because the comparison below is strict, the earliest candidate in
            ' KolejnoscKomorekDlaPrzeniesieniaA wins any tie.
            Dim bestScore As Double = oldScore

            For Each candidateCell As String In KolejnoscKomorekDlaPrzeniesieniaA()
                ' Skips cells that already hold another view. C4 is not in the candidate list, so
                ' it never competes with itself.
                If baseWithoutC4.Contains(candidateCell) Then Continue For

                Dim candidateCol As Integer = IndeksKolumnyAux(candidateCell)
                Dim candidateRow As Integer = NumerWierszaAux(candidateCell)
                ' Cell keys that IndeksKolumnyAux or NumerWierszaAux cannot turn into positive
                ' indices are ignored instead of being priced.
                If candidateCol <= 0 OrElse candidateRow <= 0 Then Continue For

                ' Przekroj A moze trafic tylko do kolumny juz zajetej przez inne widoki.
                If Not usedColumnsBase.Contains(candidateCol) Then Continue For

                Dim candidateRejectReason As String = ""
                ' A limit of 3.0 rejects a cell when A's unscaled width exceeds three times the
                ' widest width already expected in that column. The reason string is used only for
                ' the log.
                If CzyPrzekrojAZaMocnoPoszerzyKolumne(viewA, candidateCell, auxPlan, candidateRejectReason, 3.0) Then
                    If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("SECTION CELL SKIP | view=A | cell=" & candidateCell & " | powod=za_szeroki_do_kolumny | " & candidateRejectReason)
                    End If
                    Continue For
                End If

                Dim candidateSet As New HashSet(Of String)(baseWithoutC4, StringComparer.OrdinalIgnoreCase)
                candidateSet.Add(candidateCell)

                Dim usedRowsCandidate As HashSet(Of Integer) = PobierzUzyteWiersze(candidateSet)
                Dim rowSpanCandidate As Integer = PoliczRowSpan(candidateSet)

                Dim reducesRows As Boolean = usedRowsCandidate.Count < usedRowsC4.Count
                Dim reducesRowSpan As Boolean = rowSpanCandidate < rowSpanC4
                ' A move must earn its place. It has to cut the number of used rows, shrink the
                ' row span, or land in a row that a regular or auxiliary view already uses. A cell
                ' that satisfies none of these is skipped before it is scored.
                Dim alignsRegularRow As Boolean = usedRowsBase.Contains(candidateRow)

                If Not reducesRows AndAlso
               Not reducesRowSpan AndAlso
               Not alignsRegularRow Then
                    Continue For
                End If

                ' The small preference term separates layouts of equal structural cost. Example
                ' with cells at (column,row) (3,2), (3,4), (2,2): span 3 gives 3,000,000, two rows
                ' 500,000, lowest column-3 row 4 gives 480,000, two column-3 cells 40,000, column
                ' span 2 gives 60,000 and two columns 10,000, for 4,090,000. Moving (3,4) to (2,3)
                ' gives 2,000,000 + 500,000 + 240,000 + 20,000 + 60,000 + 10,000 + 100 =
                ' 2,830,100, so the move is taken.
                Dim newScore As Double =
                PoliczKosztRozkladuDlaPrzeniesieniaA(candidateSet) +
                PreferencjaKomorkiDlaPrzekrojuA(candidateCell)

                If newScore < bestScore Then
                    bestScore = newScore
                    bestCell = candidateCell
                End If
            Next

            ' An empty bestCell means no candidate beat the current cost, so A stays in C4 and the
            ' dictionary is left untouched.
            If String.IsNullOrWhiteSpace(bestCell) Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("SECTION CELL KEEP | view=A | cell=C4 | brak lepszej komorki")
                End If
                Exit Sub
            End If

            ' Overwrites any earlier entry for "A", so only the latest plan counts.
            _komorkiPrzeniesionychPrzekrojow("A") = bestCell

            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete(
                "SECTION CELL MOVED | view=A | from=C4 | to=" & bestCell &
                " | scoreOld=" & Math.Round(oldScore, 1).ToString(Globalization.CultureInfo.InvariantCulture) &
                " | scoreNew=" & Math.Round(bestScore, 1).ToString(Globalization.CultureInfo.InvariantCulture)
            )
            End If

        Catch ex As Exception
            ' Any exception leaves A in C4 unless the dictionary entry was already written, which
            ' happens only as the final step before logging.
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("SECTION CELL MOVE PLAN FAIL | " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Compares A's unscaled width with the column's natural width. That width is the main-view
    ''' width for column index 3 and the main-view depth for indices 1, 2 and 4, raised to the
    ''' widest auxiliary view planned for the same column. Example: section 30 against a column of 8
    ''' gives a ratio of 3.75 &gt; 3, so the cell is rejected. If an auxiliary view 12 wide sits in
    ''' that column, the ratio is 2.5 and the cell is accepted. Errors and unknown widths return
    ''' False, so they never block a candidate.
    ''' </summary>
    Private Function CzyPrzekrojAZaMocnoPoszerzyKolumne(viewA As Inventor.DrawingView,
                                                    candidateCell As String,
                                                    auxPlan As Dictionary(Of String, String),
                                                    ByRef reason As String,
                                                    Optional maxRatio As Double = 3.0) As Boolean
        reason = ""

        Try
            If viewA Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(candidateCell) Then Return False

            Dim candidateCol As Integer = IndeksKolumnyAux(candidateCell)
            If candidateCol <= 0 Then Return False

            Dim sectionW As Double = PobierzSzerokoscWidokuBezSkali(viewA)
            ' When A's own width cannot be read, the main view width stands in, so the check still
            ' has a positive value to divide.
            If sectionW <= 0 Then sectionW = _szerokoscWidokuGlownego
            If sectionW <= 0 Then Return False

            Dim columnNaturalW As Double = PobierzNaturalnaSzerokoscKolumny(candidateCol)

            If auxPlan IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In auxPlan
                    ' Each auxiliary entry has its own try so one bad view name cannot abort the
                    ' scan. A view that is not found yields width 0, which never widens the
                    ' column.
                    Try
                        If IndeksKolumnyAux(kvp.Value) <> candidateCol Then Continue For

                        Dim viewAux As Inventor.DrawingView = ZnajdzWidokPoNazwie(_oSheet, kvp.Key)
                        Dim auxW As Double = PobierzSzerokoscWidokuBezSkali(viewAux)

                        If auxW > columnNaturalW Then
                            columnNaturalW = auxW
                        End If
                    Catch
                    End Try
                Next
            End If

            ' Column indices outside 1 to 4 have no natural width. With no auxiliary view to raise
            ' it, this returns "not too wide" instead of dividing by zero.
            If columnNaturalW <= 0 Then
                Return False
            End If

            ' Both widths are scale-free, so views drawn at different scales compare fairly.
            Dim ratio As Double = sectionW / columnNaturalW

            reason =
            "sectionW=" & Math.Round(sectionW, 2).ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " | columnW=" & Math.Round(columnNaturalW, 2).ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " | ratio=" & Math.Round(ratio, 2).ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " | limit=" & Math.Round(maxRatio, 2).ToString(System.Globalization.CultureInfo.InvariantCulture)

            Return ratio > maxRatio

        Catch ex As Exception
            reason = "err=" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps a column index to the main-view dimension that column would normally hold. Index 3
    ''' takes the width; indices 1, 2 and 4 take the depth.
    ''' </summary>
    Private Function PobierzNaturalnaSzerokoscKolumny(colIndex As Integer) As Double
        Select Case colIndex
            Case 3
                Return _szerokoscWidokuGlownego

            Case 1, 2, 4
                Return _glebokoscWidokuGlownego

            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Dividing by the view scale turns sheet width into model width. A view 10 wide at scale 0.5
    ''' gives 20. A missing, unreadable or non-positive scale falls back to 1, and any other failure
    ''' returns 0.
    ''' </summary>
    Private Function PobierzSzerokoscWidokuBezSkali(view As Inventor.DrawingView) As Double
        Try
            If view Is Nothing Then Return 0

            Dim scaleValue As Double = 1.0
            Try
                scaleValue = view.Scale
            Catch
                scaleValue = 1.0
            End Try

            If scaleValue <= 0 Then scaleValue = 1.0

            Return view.Width / scaleValue
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Collects the distinct positive column indices of the cells. Unparseable keys are dropped
    ''' silently.
    ''' </summary>
    Private Function PobierzUzyteKolumny(cells As HashSet(Of String)) As HashSet(Of Integer)
        Dim result As New HashSet(Of Integer)

        If cells Is Nothing Then Return result

        For Each cellKey As String In cells
            Dim colIndex As Integer = IndeksKolumnyAux(cellKey)
            If colIndex > 0 Then result.Add(colIndex)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Collects the distinct positive row numbers, the same way PobierzUzyteKolumny collects
    ''' columns.
    ''' </summary>
    Private Function PobierzUzyteWiersze(cells As HashSet(Of String)) As HashSet(Of Integer)
        Dim result As New HashSet(Of Integer)

        If cells Is Nothing Then Return result

        For Each cellKey As String In cells
            Dim rowIndex As Integer = NumerWierszaAux(cellKey)
            If rowIndex > 0 Then result.Add(rowIndex)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the inclusive span between the lowest and highest valid row. Rows 1 and 4 give 4,
    ''' even if rows 2 and 3 are empty. An empty set or one with no valid rows gives 0.
    ''' </summary>
    Private Function PoliczRowSpan(cells As HashSet(Of String)) As Integer
        If cells Is Nothing OrElse cells.Count = 0 Then Return 0

        Dim minRow As Integer = Integer.MaxValue
        Dim maxRow As Integer = Integer.MinValue

        For Each cellKey As String In cells
            Dim rowIndex As Integer = NumerWierszaAux(cellKey)
            If rowIndex <= 0 Then Continue For

            If rowIndex < minRow Then minRow = rowIndex
            If rowIndex > maxRow Then maxRow = rowIndex
        Next

        If minRow = Integer.MaxValue Then Return 0

        Return maxRow - minRow + 1
    End Function

    ''' <summary>
    ''' Candidate order matters because ties keep the first cell found. It tries the B cells first,
    ''' then A, then D, and within each letter rows 2, 3, 1, 4. Column C is never offered, so A
    ''' never moves within its own column.
    ''' </summary>
    Private Function KolejnoscKomorekDlaPrzeniesieniaA() As List(Of String)
        Return New List(Of String) From {
        "B2", "B3", "B1", "B4",
        "A2", "A3", "A1", "A4",
        "D2", "D3", "D1", "D4"
    }
    End Function

    ''' <summary>
    ''' Builds a weighted cost where lower is better. Row span weighs most, then row count, then how
    ''' low and how crowded column index 3 is, then column span and column count. An empty set or
    ''' one with no valid cell returns Double.MaxValue, so any real layout beats it.
    ''' </summary>
    Private Function PoliczKosztRozkladuDlaPrzeniesieniaA(cells As HashSet(Of String)) As Double
        If cells Is Nothing OrElse cells.Count = 0 Then Return Double.MaxValue

        Dim minCol As Integer = Integer.MaxValue
        Dim maxCol As Integer = Integer.MinValue
        Dim minRow As Integer = Integer.MaxValue
        Dim maxRow As Integer = Integer.MinValue

        Dim usedColumns As New HashSet(Of Integer)
        Dim usedRows As New HashSet(Of Integer)

        ' maxRowColC stays 0 when no cell has column index 3, so that penalty disappears entirely.
        Dim maxRowColC As Integer = 0
        Dim colCCount As Integer = 0

        For Each cellKey As String In cells
            Dim colIndex As Integer = IndeksKolumnyAux(cellKey)
            Dim rowIndex As Integer = NumerWierszaAux(cellKey)

            If colIndex <= 0 OrElse rowIndex <= 0 Then Continue For

            If colIndex < minCol Then minCol = colIndex
            If colIndex > maxCol Then maxCol = colIndex
            If rowIndex < minRow Then minRow = rowIndex
            If rowIndex > maxRow Then maxRow = rowIndex

            usedColumns.Add(colIndex)
            usedRows.Add(rowIndex)

            If colIndex = 3 Then
                colCCount += 1
                If rowIndex > maxRowColC Then maxRowColC = rowIndex
            End If
        Next

        If minCol = Integer.MaxValue Then Return Double.MaxValue

        ' Both spans are inclusive: rows 2 to 4 give 3, and the same holds for columns.
        Dim rowSpan As Integer = maxRow - minRow + 1
        Dim usedColumnsSpan As Integer = maxCol - minCol + 1

        Dim cost As Double = 0

        ' Najpierw maksymalnie oszczedzaj wiersze.
        cost += rowSpan * 1000000.0

        ' Potem liczba zajetych wierszy.
        cost += usedRows.Count * 250000.0

        ' Kara za najnizszy zajety wiersz w kolumnie C.
        cost += maxRowColC * 120000.0

        ' Kara za liczbe komorek w kolumnie C.
        cost += colCCount * 20000.0

        ' Dopiero tie-breakery.
        cost += usedColumnsSpan * 30000.0
        cost += usedColumns.Count * 5000.0

        Return cost
    End Function

    ''' <summary>
    ''' Small bias between cells whose layout costs are close. Column index 2 is preferred, then 1,
    ''' then 4, and any other column pays 100,000. Rows are ranked 2, 3, 1, 4, and any other row
    ''' pays 5,000. For example, column 1 and row 4 give 1,000 + 800 = 1,800.
    ''' </summary>
    Private Function PreferencjaKomorkiDlaPrzekrojuA(cellKey As String) As Double
        Dim colIndex As Integer = IndeksKolumnyAux(cellKey)
        Dim rowIndex As Integer = NumerWierszaAux(cellKey)

        Dim result As Double = 0

        Select Case colIndex
            Case 2
                result += 0
            Case 1
                result += 1000
            Case 4
                result += 3000
            Case Else
                result += 100000
        End Select

        Select Case rowIndex
            Case 2
                result += 0
            Case 3
                result += 100
            Case 1
                result += 300
            Case 4
                result += 800
            Case Else
                result += 5000
        End Select

        Return result
    End Function

    ''' <summary>
    ''' True only when the cells starting with "C" are exactly C2 and C4, compared
    ''' case-insensitively. Any other C cell, including a malformed one like "C", sets hasOtherC and
    ''' makes the result False.
    ''' </summary>
    Private Function CzyKolumnaCMaTylkoWidokGlownyIPrzekrojA(cells As HashSet(Of String)) As Boolean
        If cells Is Nothing Then Return False

        Dim hasC2 As Boolean = False
        Dim hasC4 As Boolean = False
        Dim hasOtherC As Boolean = False

        For Each cellKey As String In cells
            If String.IsNullOrWhiteSpace(cellKey) Then Continue For
            If Not cellKey.StartsWith("C", StringComparison.OrdinalIgnoreCase) Then Continue For

            If String.Equals(cellKey, "C2", StringComparison.OrdinalIgnoreCase) Then
                hasC2 = True
            ElseIf String.Equals(cellKey, "C4", StringComparison.OrdinalIgnoreCase) Then
                hasC4 = True
            Else
                hasOtherC = True
            End If
        Next

        Return hasC2 AndAlso hasC4 AndAlso Not hasOtherC
    End Function

    ''' <summary>
    ''' Builds a text key from the intent's sheet point with up to six decimals in invariant
    ''' culture, so equal points give equal keys on any locale. For example, (1.5, 2) gives "1.5|2".
    ''' It returns an empty string when there is no intent or point.
    ''' </summary>
    Public Shared Function BuildSectionIntentKey(intent As Inventor.GeometryIntent) As String
        If intent Is Nothing OrElse intent.PointOnSheet Is Nothing Then Return ""

        Dim p As Inventor.Point2d = intent.PointOnSheet
        Return p.X.ToString("0.######", Globalization.CultureInfo.InvariantCulture) & "|" &
           p.Y.ToString("0.######", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Makes every segment horizontal or vertical. When a step changes both X and Y by more than
    ''' the tolerance, a corner is inserted. For axis X the corner keeps the previous Y, so the line
    ''' runs along X first; for Y it keeps the previous X. From (0,0) to (5,2) the corner is (5,0)
    ''' for X and (0,2) for Y.
    ''' </summary>
    Private Function EnsureOrthogonalSectionPolyline(axis As SectionBuildAxis,
                                                 sourcePoints As List(Of Inventor.Point2d),
                                                 tg As Inventor.TransientGeometry,
                                                 tolerance As Double) As List(Of Inventor.Point2d)
        Dim result As New List(Of Inventor.Point2d)

        If sourcePoints Is Nothing OrElse sourcePoints.Count = 0 OrElse tg Is Nothing Then Return result

        ' Every point is recreated through tg, so the returned list never shares Point2d objects
        ' with sourcePoints.
        result.Add(tg.CreatePoint2d(sourcePoints(0).X, sourcePoints(0).Y))

        For i As Integer = 1 To sourcePoints.Count - 1
            ' The comparison uses the last point already emitted, which is the previous source
            ' point, because any corner is added before the current point.
            Dim prevP As Inventor.Point2d = result(result.Count - 1)
            Dim currP As Inventor.Point2d = sourcePoints(i)

            Dim needHookDX As Boolean = Math.Abs(currP.X - prevP.X) > tolerance
            Dim needHookDY As Boolean = Math.Abs(currP.Y - prevP.Y) > tolerance

            If needHookDX AndAlso needHookDY Then
                Dim hookCorner As Inventor.Point2d
                If axis = SectionBuildAxis.X Then
                    hookCorner = tg.CreatePoint2d(currP.X, prevP.Y)
                Else
                    hookCorner = tg.CreatePoint2d(prevP.X, currP.Y)
                End If
                result.Add(hookCorner)
            End If

            result.Add(tg.CreatePoint2d(currP.X, currP.Y))
        Next

        ' Clears near-coincident points, such as a corner that falls within tolerance of the next
        ' point.
        GeometriaHelper.RemoveDuplicatesFromPointsList(result, tolerance)
        Return result
    End Function

    ''' <summary>
    ''' Short-window intents take their own builder and return early. If the axis matches neither
    ''' case there, the method falls through to the regular path. Otherwise points are sorted along
    ''' the cut axis, passed to GeometriaHelper to insert points, remove duplicates and add margin
    ''' points around baseView, and then made orthogonal. Any other axis value gives an empty list.
    ''' </summary>
    Private Function BuildSectionPolylinePoints(axis As SectionBuildAxis,
                                            sourceIntents As List(Of Inventor.GeometryIntent),
                                            baseView As Inventor.DrawingView,
                                            tg As Inventor.TransientGeometry,
                                            tolerance As Double,
                                            marginSectionLine As Double) As List(Of Inventor.Point2d)
        If HasShortWindowIntent(sourceIntents) Then
            Select Case axis
                Case SectionBuildAxis.X
                    Return BuildShortWindowSectionPolylineX(sourceIntents, baseView, tg, tolerance, marginSectionLine)
                Case SectionBuildAxis.Y
                    Return BuildShortWindowSectionPolylineY(sourceIntents, baseView, tg, tolerance, marginSectionLine)
            End Select
        End If

        Dim pts As List(Of Inventor.Point2d)

        Select Case axis
            Case SectionBuildAxis.X
                pts = BuildProtectedSectionPointsX(sourceIntents, baseView, tg)

                ' Sorting by X, then by Y, gives the GeometriaHelper calls an ordered run along
                ' the cut. Points with equal X keep a stable order by Y.
                pts = pts.OrderBy(Function(point) point.X).
                    ThenBy(Function(point) point.Y).
                    ToList()

                GeometriaHelper.InsertPointsX(pts, tg)
                GeometriaHelper.RemoveDuplicatesFromPointsList(pts, tolerance)
                GeometriaHelper.AddAndSortPointsX(pts, baseView, tg, marginSectionLine)
                Return EnsureOrthogonalSectionPolyline(SectionBuildAxis.X, pts, tg, tolerance)

            Case SectionBuildAxis.Y
                pts = BuildProtectedSectionPointsY(sourceIntents, baseView, tg)

                pts = pts.OrderBy(Function(point) point.Y).
                    ThenBy(Function(point) point.X).
                    ToList()

                GeometriaHelper.InsertPointsY(pts, tg)
                GeometriaHelper.RemoveDuplicatesFromPointsList(pts, tolerance)
                GeometriaHelper.AddAndSortPointsY(pts, baseView, tg, marginSectionLine)
                Return EnsureOrthogonalSectionPolyline(SectionBuildAxis.Y, pts, tg, tolerance)
        End Select

        Return New List(Of Inventor.Point2d)
    End Function

    ''' <summary>
    ''' Produces one or two sheet points per intent that keep the cut line clear of, or straight
    ''' through, the feature. The centre comes from PointOnSheet unless the cutout metadata
    ''' overrides it. baseView's scale, defaulting to 1, is passed to the radius helpers.
    ''' </summary>
    Private Function BuildProtectedSectionPointsX(sourceIntents As List(Of Inventor.GeometryIntent),
                                              baseView As Inventor.DrawingView,
                                              tg As Inventor.TransientGeometry) As List(Of Inventor.Point2d)
        Dim points As New List(Of Inventor.Point2d)
        If sourceIntents Is Nothing OrElse tg Is Nothing Then Return points

        Dim intentScale As Double = 1.0
        Try
            If baseView IsNot Nothing Then intentScale = baseView.Scale
        Catch
            intentScale = 1.0
        End Try

        For Each intent As Inventor.GeometryIntent In sourceIntents
            If intent Is Nothing OrElse intent.PointOnSheet Is Nothing Then Continue For

            Dim p As Inventor.Point2d = intent.PointOnSheet
            Dim cutoutMeta As SectionCutoutMeta = GetSectionCutoutMeta(intent)
            Dim px As Double = p.X
            Dim py As Double = p.Y

            If cutoutMeta IsNot Nothing AndAlso cutoutMeta.HasOverridePointOnSheet Then
                px = cutoutMeta.OverridePointOnSheetX
                py = cutoutMeta.OverridePointOnSheetY
            End If

            ' A short window adds two points at ±rw along X around the centre and skips the
            ' protection logic below.
            If IsShortWindowMeta(cutoutMeta) Then
                Dim rw As Double = GetShortWindowRadiusOnSheet(cutoutMeta, intentScale)

                points.Add(tg.CreatePoint2d(px - rw, py))
                points.Add(tg.CreatePoint2d(px + rw, py))

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete(
                    "SECTION SHORT WINDOW X" &
                    " | key=" & BuildSectionIntentKey(intent) &
                    " | center=(" & F4(px) & "," & F4(py) & ")" &
                    " | radius=" & F4(rw) &
                    " | lengthModel=" & F4(cutoutMeta.ShortWindowLengthModel)
                )
                End If

                Continue For
            End If

            Dim intentRange As Double = GetIntentRangeRadiusX(intent)
            Dim rFeature As Double = GetProtectedRadiusFromFeatureDiameter(intent, intentScale)
            Dim rCutout As Double = GetProtectedRadiusFromCutoutMeta(cutoutMeta, intentScale)
            ' The protection radius is the largest of three estimates. Any of them that returns 0
            ' simply drops out of the maximum.
            Dim bestProtectR As Double = Math.Max(intentRange, Math.Max(rFeature, rCutout))
            Dim sectionGuard As Double = 0.1

            ' Example with px = 10 and a radius of 1.5 plus the 0.1 guard: a full-diameter pass
            ' adds points at X 8.4 and 11.6. Otherwise only 11.6 is added, shifting the line to
            ' the positive-X side of the feature.
            If RequiresFullDiameterPass(cutoutMeta) Then
                Dim x1 As Double = px - bestProtectR - sectionGuard
                Dim x2 As Double = px + bestProtectR + sectionGuard

                points.Add(tg.CreatePoint2d(x1, py))
                points.Add(tg.CreatePoint2d(x2, py))

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete(
                    "SECTION FULL DIAMETER X" &
                    " | key=" & BuildSectionIntentKey(intent) &
                    " | center=(" & F4(px) & "," & F4(py) & ")" &
                    " | radius=" & F4(bestProtectR) &
                    " | guard=" & F4(sectionGuard) &
                    " | startX=" & F4(x1) &
                    " | endX=" & F4(x2) &
                    " | diameterSheet=" & F4(2.0 * (bestProtectR + sectionGuard))
                )
                End If
            Else
                Dim newX_final As Double = px + bestProtectR + sectionGuard
                points.Add(tg.CreatePoint2d(newX_final, py))

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete(
                    "SECTION PROTECT X" &
                    " | key=" & BuildSectionIntentKey(intent) &
                    " | center=(" & F4(px) & "," & F4(py) & ")" &
                    " | rangeRadius=" & F4(intentRange) &
                    " | protectedRadius=" & F4(rFeature) &
                    " | cutoutRadius=" & F4(rCutout) &
                    " | finalRadius=" & F4(bestProtectR) &
                    " | policy=" & If(cutoutMeta Is Nothing, "-", cutoutMeta.LinePolicy) &
                    " | newX=" & F4(newX_final)
                )
                End If
            End If
        Next

        Return points
    End Function

    ''' <summary>
    ''' Mirrors BuildProtectedSectionPointsX with the axes swapped. Offsets apply to Y and X stays
    ''' at the centre, and a single protection point lies on the positive-Y side.
    ''' </summary>
    Private Function BuildProtectedSectionPointsY(sourceIntents As List(Of Inventor.GeometryIntent),
                                            baseView As Inventor.DrawingView,
                                            tg As Inventor.TransientGeometry) As List(Of Inventor.Point2d)
        Dim points As New List(Of Inventor.Point2d)
        If sourceIntents Is Nothing OrElse tg Is Nothing Then Return points

        Dim intentScale As Double = 1.0
        Try
            If baseView IsNot Nothing Then intentScale = baseView.Scale
        Catch
            intentScale = 1.0
        End Try

        For Each intent As Inventor.GeometryIntent In sourceIntents
            If intent Is Nothing OrElse intent.PointOnSheet Is Nothing Then Continue For

            Dim p As Inventor.Point2d = intent.PointOnSheet
            Dim cutoutMeta As SectionCutoutMeta = GetSectionCutoutMeta(intent)
            Dim px As Double = p.X
            Dim py As Double = p.Y

            If cutoutMeta IsNot Nothing AndAlso cutoutMeta.HasOverridePointOnSheet Then
                px = cutoutMeta.OverridePointOnSheetX
                py = cutoutMeta.OverridePointOnSheetY
            End If

            If IsShortWindowMeta(cutoutMeta) Then
                Dim rw As Double = GetShortWindowRadiusOnSheet(cutoutMeta, intentScale)

                points.Add(tg.CreatePoint2d(px, py - rw))
                points.Add(tg.CreatePoint2d(px, py + rw))

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete(
                    "SECTION SHORT WINDOW Y" &
                    " | key=" & BuildSectionIntentKey(intent) &
                    " | center=(" & F4(px) & "," & F4(py) & ")" &
                    " | radius=" & F4(rw) &
                    " | lengthModel=" & F4(cutoutMeta.ShortWindowLengthModel)
                )
                End If

                Continue For
            End If

            Dim intentRange As Double = GetIntentRangeRadiusY(intent)
            Dim rFeature As Double = GetProtectedRadiusFromFeatureDiameter(intent, intentScale)
            Dim rCutout As Double = GetProtectedRadiusFromCutoutMeta(cutoutMeta, intentScale)
            Dim bestProtectR As Double = Math.Max(intentRange, Math.Max(rFeature, rCutout))
            Dim sectionGuard As Double = 0.1

            ' With py = 4 and a radius of 0.9, the full pass spans Y from 3.0 to 5.0, and the
            ' one-sided case adds only 5.0.
            If RequiresFullDiameterPass(cutoutMeta) Then
                Dim y1 As Double = py - bestProtectR - sectionGuard
                Dim y2 As Double = py + bestProtectR + sectionGuard

                points.Add(tg.CreatePoint2d(px, y1))
                points.Add(tg.CreatePoint2d(px, y2))

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete(
                    "SECTION FULL DIAMETER Y" &
                    " | key=" & BuildSectionIntentKey(intent) &
                    " | center=(" & F4(px) & "," & F4(py) & ")" &
                    " | radius=" & F4(bestProtectR) &
                    " | guard=" & F4(sectionGuard) &
                    " | startY=" & F4(y1) &
                    " | endY=" & F4(y2) &
                    " | diameterSheet=" & F4(2.0 * (bestProtectR + sectionGuard))
                )
                End If
            Else
                Dim newY_final As Double = py + bestProtectR + sectionGuard
                points.Add(tg.CreatePoint2d(px, newY_final))

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete(
                    "SECTION PROTECT Y" &
                    " | key=" & BuildSectionIntentKey(intent) &
                    " | center=(" & F4(px) & "," & F4(py) & ")" &
                    " | rangeRadius=" & F4(intentRange) &
                    " | protectedRadius=" & F4(rFeature) &
                    " | cutoutRadius=" & F4(rCutout) &
                    " | finalRadius=" & F4(bestProtectR) &
                    " | policy=" & If(cutoutMeta Is Nothing, "-", cutoutMeta.LinePolicy) &
                    " | newY=" & F4(newY_final)
                )
                End If
            End If
        Next

        Return points
    End Function

    ''' <summary>
    ''' Half the X extent of the intent geometry's 2D range box, so a box from X 2 to 5 gives 1.5.
    ''' It returns 0 when there is no geometry or the evaluator fails.
    ''' </summary>
    Private Function GetIntentRangeRadiusX(intent As Inventor.GeometryIntent) As Double
        If intent Is Nothing OrElse intent.Geometry Is Nothing Then Return 0.0

        Try
            Dim rangeBox = intent.Geometry.Evaluator2D.RangeBox
            Return Math.Abs(rangeBox.MaxPoint.X - rangeBox.MinPoint.X) / 2.0
        Catch
            Return 0.0
        End Try
    End Function

End Class
