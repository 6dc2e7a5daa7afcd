' Places balloons for the rows of the sheet's first parts list around the main drawing view, all
' inside one Inventor transaction. Each run resets the diagnostic log and the last bounds. It
' builds one placement per unballooned visible row, creates the balloons and measures their
' captions. It then arranges them against a convex hull of the view geometry: Left and Right
' first, then Top and Bottom, which must clear balloons already placed on other sides. A swap pass
' cuts leader crossings before the positions are written back. The final directional envelope is
' stored in LastLayoutBounds, which callers can shift or discard together with the created
' balloons.
Imports Inventor

''' <summary>
''' Keeps state between calls. The layout fields, log buffer and counters are reset or rebuilt per
''' run, but the list of created balloons grows across runs until UsunOstatnioUtworzoneBalony clears
''' it.
''' </summary>
Public Class MenadzerBalonow

    ' =========================
    ' Pola środowiskowe
    ' =========================
    Private ReadOnly _inv As Inventor.Application
    ''' <summary>
    ''' Factory for every Point2d and LineSegment2d this class creates; it is taken from the
    ''' application once, in the constructor.
    ''' </summary>
    Private ReadOnly _tg As TransientGeometry
    ''' <summary>
    ''' Each balloon created in the CREATE stage is appended here. The list is not cleared at the
    ''' start of a run, so it can hold balloons from several runs.
    ''' </summary>
    Private ReadOnly _utworzoneBalony As New List(Of Balloon)
    Private _lastLayoutBounds As BalloonLayoutBounds

    ' Zakres ostatnio rozmieszczonych balonów.
    Public Property LastLayoutBounds As BalloonLayoutBounds
        Get
            Return _lastLayoutBounds
        End Get
        Private Set(value As BalloonLayoutBounds)
            _lastLayoutBounds = value
        End Set
    End Property

    ' =========================
    ' Diagnostyka lokalnego layoutu balonow
    ' =========================
    Private _balLogEnabled As Boolean
    Private _balLogBuffer As System.Text.StringBuilder
    Private _balLogClock As Stopwatch
    Private _balProbe As String = ""
    ''' <summary>
    ''' Set to SEGMENT_HULL just before the hull is built. OutlineViewRectangle overwrites it with
    ''' VIEW_RECTANGLE whenever the rectangle fallback is used.
    ''' </summary>
    Private _balHullMode As String = ""
    ''' <summary>
    ''' Counts parts list rows visited in the current run, 1-based, so log lines can name the row.
    ''' BalLogStart resets it, and TryBuildBalloonPlacement reads it for its error message.
    ''' </summary>
    Private _balRowIndex As Integer

    ''' <summary>
    ''' Resets every diagnostic field at the start of each run. The buffer and clock are created
    ''' only when the flag is on, so with logging off BalLog returns at its first check and costs
    ''' nothing.
    ''' </summary>
    Private Sub BalLogStart()
        _balLogEnabled = RoboLog.ENABLE_BALLOON_LAYOUT_LOG
        _balLogBuffer = Nothing
        _balLogClock = Nothing
        _balProbe = ""
        _balHullMode = ""
        _balRowIndex = 0
        If Not _balLogEnabled Then Exit Sub

        _balLogBuffer = New System.Text.StringBuilder()
        _balLogClock = Stopwatch.StartNew()
        ' The "N" format gives 32 hex digits with no hyphens, giving each run a distinct id in the
        ' log file.
        If _balLogEnabled Then BalLog("RUN_BEGIN id=" & Guid.NewGuid().ToString("N") & " version=balloon-diagnostic-1 units=mm")
    End Sub

    ''' <summary>
    ''' Appends one entry prefixed with milliseconds since BalLogStart, written with one decimal in
    ''' invariant culture. Any failure while appending is swallowed, so logging never interrupts the
    ''' layout.
    ''' </summary>
    Private Sub BalLog(ByVal message As String)
        If Not _balLogEnabled OrElse _balLogBuffer Is Nothing Then Exit Sub
        Try
            ' CR becomes a space and LF becomes " | ", so multi-line text such as an exception
            ' stack trace stays on one log line.
            Dim text As String = If(message, "").Replace(vbCr, " ").Replace(vbLf, " | ")
            _balLogBuffer.Append(_balLogClock.Elapsed.TotalMilliseconds.ToString("F1", Globalization.CultureInfo.InvariantCulture))
            _balLogBuffer.Append(" ms | ")
            _balLogBuffer.AppendLine(text)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole buffer to the log file in one call. The Finally block then stops the clock
    ''' and clears the state even if the write throws, so later BalLog calls do nothing until the
    ''' next BalLogStart.
    ''' </summary>
    Private Sub BalLogFinish()
        If Not _balLogEnabled Then Exit Sub
        Try
            If _balLogEnabled Then BalLog("RUN_END")
            RoboLog.LogLineToFileIf(True, "MenadzerBalonow_log.txt", _balLogBuffer.ToString(), "ROBODRAW")
        Catch
        Finally
            If _balLogClock IsNot Nothing Then _balLogClock.Stop()
            _balLogBuffer = Nothing
            _balLogClock = Nothing
            _balLogEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs one named step. With logging off it just invokes the action. With logging on it times
    ''' the action and logs ok=False when it throws. The exception is not caught here; it reaches
    ''' the caller after the STAGE line is written.
    ''' </summary>
    Private Sub BalStage(ByVal name As String, ByVal action As Action)
        If Not _balLogEnabled Then
            action.Invoke()
            Exit Sub
        End If

        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim completed As Boolean = False
        Try
            action.Invoke()
            completed = True
        Finally
            watch.Stop()
            If _balLogEnabled Then BalLog("STAGE name=" & name & " ok=" & completed.ToString() & " duration_ms=" & watch.Elapsed.TotalMilliseconds.ToString("F1", Globalization.CultureInfo.InvariantCulture))
        End Try
    End Sub

    ''' <summary>
    ''' Converts sheet units (cm) to a millimetre string with three decimals in invariant culture;
    ''' 1.5 cm gives "15.000".
    ''' </summary>
    Private Function BalMm(ByVal valueCm As Double) As String
        Return (valueCm * 10.0).ToString("F3", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function BalPoint(ByVal point As Point2d) As String
        If point Is Nothing Then Return "<Nothing>"
        Return "(" & BalMm(point.X) & "," & BalMm(point.Y) & ")"
    End Function

    ''' <summary>
    ''' Builds the short id used in logs; for example LogId 3 on the Top side with caption 12 gives
    ''' #3[Top]'12'.
    ''' </summary>
    Private Function BalTag(ByVal placement As BalloonPlacement) As String
        Return "#" & placement.LogId.ToString() & "[" & placement.Side.ToString() & "]'" & placement.LogText & "'"
    End Function

    ''' <summary>
    ''' Logs each placement's anchor, position and straight-line anchor-to-balloon distance. An
    ''' error on one placement is logged and the loop moves on to the next.
    ''' </summary>
    Private Sub BalDump(ByVal stage As String, ByVal placements As List(Of BalloonPlacement))
        If Not _balLogEnabled Then Exit Sub
        BalLog("SNAPSHOT stage=" & stage & " count=" & placements.Count.ToString())
        For Each placement In placements
            Try
                Dim anchor As Point2d = placement.AttachPoint.PointOnSheet
                BalLog("BALLOON stage=" & stage & " id=" & BalTag(placement) & " anchor_mm=" & BalPoint(anchor) & " position_mm=" & BalPoint(placement.Position) & " desiredAlong_mm=" & BalMm(placement.DesiredAlong) & " leaderApprox_mm=" & BalMm(anchor.DistanceTo(placement.Position)))
            Catch ex As Exception
                BalLog("SNAPSHOT_ERROR stage=" & stage & " id=" & placement.LogId.ToString() & " error=" & ex.Message)
            End Try
        Next
    End Sub


    ' =========================
    ' Konstruktor
    ' =========================
    Public Sub New(inv As Inventor.Application)
        ' Keeps the application for transactions and object collections, and caches its
        ' TransientGeometry for point creation.
        _inv = inv
        _tg = inv.TransientGeometry
    End Sub

    ' =========================
    ' Parametry rozmieszczania balonów
    ' =========================

    ' Bok widoku, przy którym stoi balon
    Private Enum BalloonSide
        Top
        Bottom
        Left
        Right
    End Enum

    ''' <summary>
    ''' Value type holding sheet coordinates in cm. Hull lists therefore hold independent copies,
    ''' not references to Point2d objects.
    ''' </summary>
    Private Structure OutlinePoint
        Public X As Double
        Public Y As Double

        Public Sub New(px As Double, py As Double)
            X = px
            Y = py
        End Sub
    End Structure

    ' Klasa reprezentująca pojedynczy balon podczas obliczeń layoutu
    Private Class BalloonPlacement
        ''' <summary>
        ''' Geometry intent on the chosen component curve at its arc-length midpoint. Its
        ''' PointOnSheet is the anchor used for sorting, desired positions and crossing tests.
        ''' </summary>
        Public AttachPoint As GeometryIntent
        ''' <summary>
        ''' Starts as the desired position from TryBuildBalloonPlacement and is replaced or edited
        ''' by the layout passes. It reaches the real balloon only in APPLY_POSITIONS.
        ''' </summary>
        Public Position As Point2d
        Public Side As BalloonSide
        ' Pożądana pozycja wzdłuż boku (X dla Top/Bottom, Y dla Left/Right)
        Public DesiredAlong As Double
        ' Rzeczywista pozycja wzdłuż boku po rozstawieniu
        Public ActualAlong As Double
        ''' <summary>
        ''' Set in the CREATE stage. MeasureBalloonLayoutSize deletes and drops any placement whose
        ''' balloon is Nothing or gives no usable caption.
        ''' </summary>
        Public Balloon As Balloon
        ''' <summary>
        ''' 1-based id in accept order, assigned before the placement is added to the list; it
        ''' appears only in log lines.
        ''' </summary>
        Public LogId As Integer
        Public LogText As String = ""
        ''' <summary>
        ''' Per-balloon size in cm set by MeasureBalloonLayoutSize. A value of zero means not
        ''' measured, and ZapiszZakresOstatniegoLayoutu then falls back to the largest measured
        ''' size.
        ''' </summary>
        Public MeasuredLayoutWidth As Double = 0.0
        Public MeasuredLayoutHeight As Double = 0.0
    End Class

    ' ⬇⬇⬇ PARAMETRY DO ROZMIESZCZANIA ⬇⬇
    Private _margin As Double
    Private _offsetV As Double
    Private _offsetH As Double
    Private _topLine As LineSegment2d
    Private _btmLine As LineSegment2d
    Private _rightLine As LineSegment2d
    Private _leftLine As LineSegment2d
    ' ⬆⬆⬆ PARAMETRY DO ROZMIESZCZANIA ⬆

    Private Const OutlineGapCm As Double = 0.3
    Private Const OutlineMoveStepCm As Double = 0.05
    ''' <summary>
    ''' Extra clearance added to the balloon width and height when ClearHorizontalOtherSides tests a
    ''' balloon against those on other sides.
    ''' </summary>
    Private Const OutlineBalloonGapCm As Double = 0.2

    ''' <summary>
    ''' Gap between a view edge and the initial desired balloon position, used by
    ''' GetDesiredBalloonPosition.
    ''' </summary>
    Private Const DistanceFromView As Double = 1.5      ' odległość balonu od krawędzi widoku [cm]
    ''' <summary>
    ''' Added to the spacing base in ResolveSide, so neighbouring balloons on one side sit at least
    ''' that base plus 0.25 cm apart.
    ''' </summary>
    Private Const BalloonGap As Double = 0.25         ' przerwa pomiędzy sąsiednimi balonami [cm]
    Private Const BalloonRowGap As Double = 0.25
    ''' <summary>
    ''' Pads the balloon size in the hull bands (HullSafeX, HullSafeY) and in the wing spacing of
    ''' ArrangeHorizontalSideAlongHull.
    ''' </summary>
    Private Const HorizontalBalloonGapXCm As Double = 0.3
    Private Const HorizontalBalloonGapYCm As Double = 0.3

    Private HorizontalViewGapCm As Double = 0.35

    ''' <summary>
    ''' Public entry point. Missing inputs (document, manager, main view or parts list) end the run
    ''' quietly with LastLayoutBounds left at Nothing. Errors from the layout are logged and
    ''' rethrown, and the log is always flushed.
    ''' </summary>
    Public Sub DodajBalonyDlaWidokuGlownego(
    ByVal oDrawingDoc As DrawingDocument,
    ByVal menedzerWidokow As UtworzWidoki)

        BalLogStart()
        ' Cleared first so that an early exit or an exception leaves Nothing, not the bounds from
        ' an earlier run.
        LastLayoutBounds = Nothing

        Try
            If oDrawingDoc Is Nothing OrElse menedzerWidokow Is Nothing Then
                If _balLogEnabled Then BalLog("SKIP reason=NULL_DOCUMENT_OR_MANAGER")
                Exit Sub
            End If

            Dim mainView As DrawingView = menedzerWidokow.WidokGlowny
            If mainView Is Nothing Then
                If _balLogEnabled Then BalLog("SKIP reason=NO_MAIN_VIEW")
                Exit Sub
            End If

            ' The view's Parent is its Sheet; the parts list and the new balloons both belong to
            ' this sheet.
            Dim oSheet As Sheet = mainView.Parent
            If _balLogEnabled Then BalLog("CONTEXT document=" & oDrawingDoc.DisplayName & " sheet=" & oSheet.Name & " view=" & mainView.Name & " left_mm=" & BalMm(mainView.Left) & " right_mm=" & BalMm(mainView.Left + mainView.Width) & " bottom_mm=" & BalMm(mainView.Top - mainView.Height) & " top_mm=" & BalMm(mainView.Top))
            If _balLogEnabled Then BalLog("CONFIG DistanceFromView_mm=" & BalMm(DistanceFromView) & " HorizontalViewGap_mm=" & BalMm(HorizontalViewGapCm) & " BalloonGap_mm=" & BalMm(BalloonGap) & " HorizontalGapX_mm=" & BalMm(HorizontalBalloonGapXCm) & " HorizontalGapY_mm=" & BalMm(HorizontalBalloonGapYCm) & " OutlineGap_mm=" & BalMm(OutlineGapCm) & " OutlineStep_mm=" & BalMm(OutlineMoveStepCm) & " OutlineBalloonGap_mm=" & BalMm(OutlineBalloonGapCm))
            ' Only the first parts list on the sheet is used; without one, no balloons are added.
            Dim oPartsList As PartsList = ZnajdzPierwszaPartsListNaArkuszu(oSheet)
            If oPartsList Is Nothing Then
                If _balLogEnabled Then BalLog("SKIP reason=NO_PARTS_LIST")
                Exit Sub
            End If

            ' Builds the view edge segments from the current view rectangle before any layout work
            ' starts.
            InitialiseViewBoundingBox(mainView)

            BalStage("ADD_BALLOONS_TOTAL", Sub() AddBalloonsToView(mainView, oPartsList))

        Catch ex As Exception
            If _balLogEnabled Then BalLog("RUN_ERROR " & ex.ToString())
            ' A bare Throw keeps the original stack trace, and the Finally block still writes the
            ' log.
            Throw
        Finally
            BalLogFinish()
        End Try
    End Sub

    ''' <summary>
    ''' Inventor collections are 1-based, so Item(1) is the first parts list. An empty or missing
    ''' collection returns Nothing.
    ''' </summary>
    Private Function ZnajdzPierwszaPartsListNaArkuszu(ByVal oSheet As Sheet) As PartsList
        If oSheet Is Nothing Then Return Nothing
        If oSheet.PartsLists Is Nothing OrElse oSheet.PartsLists.Count = 0 Then Return Nothing

        Return oSheet.PartsLists.Item(1)
    End Function

    ' =========================
    ' Główna metoda layoutów balonów
    ' =========================
    Private Sub AddBalloonsToView(ByVal view As DrawingView, ByVal oPartsList As PartsList)
        If view Is Nothing OrElse oPartsList Is Nothing Then Exit Sub

        '--- 1. Zbierz dane o balonach do rozmieszczenia ---
        Dim placements As New List(Of BalloonPlacement)
        Dim skippedRows As Integer = 0
        Dim rejectedRows As Integer = 0

        ' The lambda captures the local counters and list, so the counts it updates are visible in
        ' the COLLECT_RESULT line after the stage.
        BalStage("COLLECT", Sub()
                 For Each item As PartsListRow In oPartsList.PartsListRows
                     _balRowIndex += 1
                     If item Is Nothing Then
                         skippedRows += 1
                         If _balLogEnabled Then BalLog("ROW_SKIP row=" & _balRowIndex.ToString() & " reason=NULL")
                         Continue For
                     End If

                     ' Rows that already have a balloon, and hidden rows, are skipped, so a second
                     ' run does not duplicate balloons.
                     If item.Ballooned OrElse Not item.Visible Then
                         skippedRows += 1
                         If _balLogEnabled Then BalLog("ROW_SKIP row=" & _balRowIndex.ToString() & " ballooned=" & item.Ballooned.ToString() & " visible=" & item.Visible.ToString())
                         Continue For
                     End If

                     Dim placement As BalloonPlacement = Nothing
                     If TryBuildBalloonPlacement(item, view, placement) Then
                         placement.LogId = placements.Count + 1
                         placements.Add(placement)
                         If _balLogEnabled Then BalLog("ROW_ACCEPT row=" & _balRowIndex.ToString() & " id=" & placement.LogId.ToString())
                     Else
                         rejectedRows += 1
                         If _balLogEnabled Then BalLog("ROW_REJECT row=" & _balRowIndex.ToString())
                     End If
                 Next
             End Sub)

        If _balLogEnabled Then BalLog("COLLECT_RESULT accepted=" & placements.Count.ToString() & " skipped=" & skippedRows.ToString() & " rejected=" & rejectedRows.ToString())
        ' Returns before any transaction is started when no row produced a placement, so nothing
        ' is created or logged as committed.
        If placements.Count = 0 Then Exit Sub

        '--- 2. Utwórz balony i transakcja ---
        Dim oSheet As Sheet = view.Parent
        Dim oDrawingDoc As DrawingDocument = oSheet.Parent
        ' Every balloon creation, temporary note and position change from here on falls under this
        ' one transaction. The Catch aborts it, which rolls all of them back together.
        Dim balloonTransaction As Transaction = _inv.TransactionManager.StartTransaction(CType(oDrawingDoc, _Document), "ROBODRAW — balony")

        Try
            BalStage("CREATE", Sub()
                     For Each placement In placements
                         ' Leader point list for Balloons.Add: the first entry is the balloon
                         ' location and the last is the geometry intent the leader attaches to.
                         Dim beziehungen As ObjectCollection = _inv.TransientObjects.CreateObjectCollection()
                         beziehungen.Add(placement.Position)
                         beziehungen.Add(placement.AttachPoint)

                         placement.Balloon = oSheet.Balloons.Add(beziehungen)
                         If placement.Balloon IsNot Nothing Then
                             _utworzoneBalony.Add(placement.Balloon)
                         End If
                     Next
                 End Sub)

            '--- 3. Zapamiętaj rzeczywisty rozmiar layoutu balonów ---
            Dim measuredLayoutWidth As Double = 0.0
            Dim measuredLayoutHeight As Double = 0.0
            BalStage("MEASURE", Sub() MeasureBalloonLayoutSize(oSheet, placements, measuredLayoutWidth, measuredLayoutHeight))
            BalDump("CREATED", placements)

            Dim viewOutlineHull As List(Of OutlinePoint) = Nothing

            ' --- Rozmieszczenie balonów wszystkich wierszy PartsList ---

            _balHullMode = "SEGMENT_HULL"
            ' The hull is built from the view's visible geometry, or from the view rectangle if
            ' curves cannot be read. All four side passes share it.
            BalStage("HULL_BUILD", Sub() viewOutlineHull = OutlineBuildHull(view))
            ' Left and Right run first. The Top and Bottom passes then push their balloons clear
            ' of these already-final positions through ClearHorizontalOtherSides.
            BalStage("LAYOUT_LEFT_HULL", Sub() ArrangeVerticalSideAlongHull(placements, viewOutlineHull, BalloonSide.Left, measuredLayoutWidth, measuredLayoutHeight))
            BalStage("LAYOUT_RIGHT_HULL", Sub() ArrangeVerticalSideAlongHull(placements, viewOutlineHull, BalloonSide.Right, measuredLayoutWidth, measuredLayoutHeight))
            BalStage("LAYOUT_TOP_HULL", Sub() ArrangeHorizontalSideAlongHull(placements, viewOutlineHull, BalloonSide.Top, measuredLayoutWidth, measuredLayoutHeight))
            BalStage("LAYOUT_BOTTOM_HULL", Sub() ArrangeHorizontalSideAlongHull(placements, viewOutlineHull, BalloonSide.Bottom, measuredLayoutWidth, measuredLayoutHeight))

            ' --- Skrzyżowania ---
            BalStage("CROSS_LAYOUT", Sub() ReduceHorizontalLeaderCrossings(placements))
            BalDump("FINAL_LAYOUT", placements)

            ' Only here do computed positions reach the document; the earlier stages change only
            ' the placement Position objects.
            BalStage("APPLY_POSITIONS", Sub()
                     For Each placement In placements
                         placement.Balloon.Position = placement.Position
                     Next
                 End Sub)

            ' Jedyny Update dokumentu przed końcem transakcji — zatwierdza layout balonów.
            oSheet.Parent.Update2(True)

            ' Recorded after Update2, so the envelope can read each balloon's position back from
            ' the document.
            ZapiszZakresOstatniegoLayoutu(placements, measuredLayoutWidth, measuredLayoutHeight)
            BalDump("FINAL", placements)
            ' Ending the transaction commits the balloons and their positions; any exception
            ' before this point leads to Abort instead.
            BalStage("TRANSACTION_END", Sub() balloonTransaction.End())
        Catch ex As Exception
            If _balLogEnabled Then BalLog("TRANSACTION_ABORT cause=" & ex.ToString())
            ' Abort undoes everything in the transaction, including balloons already created. The
            ' exception is then rethrown to DodajBalonyDlaWidokuGlownego.
            balloonTransaction.Abort()
            Throw
        End Try

    End Sub


    ' =========================
    ' Rozmieszczanie balonów na jednym poziomym boku: najpierw od lewej krawędzi
    ' otoczki w stronę środka widoku, potem od prawej krawędzi w stronę środka.
    ' Y każdego balonu wyznaczane jest tak:
    ' - bazą Y jest otoczka widoku,
    ' - kolejny balon skrzydła jest odsuwany od poprzedniego o wysokość balonu z przerwą,
    ' - na końcu Y jest odsuwane od już ustawionych balonów z pozostałych boków.
    ' =========================
    Private Sub ArrangeHorizontalSideAlongHull(ByVal placements As List(Of BalloonPlacement), ByVal hull As List(Of OutlinePoint), ByVal side As BalloonSide, ByVal measuredWidth As Double, ByVal measuredHeight As Double)
        ' Only Top or Bottom are valid; this pass computes Y from the hull and spreads X between
        ' wings.
        If side <> BalloonSide.Top AndAlso side <> BalloonSide.Bottom Then Throw New ArgumentException("Nieprawidłowy bok poziomy.")
        Dim sidePlacements As New List(Of BalloonPlacement)
        For Each placement In placements
            If placement.Side = side Then sidePlacements.Add(placement)
        Next
        If sidePlacements.Count = 0 Then Exit Sub

        ' Sorts by anchor X, then Y, so the left wing takes the leftmost anchors and the right
        ' wing takes the rightmost.
        sidePlacements.Sort(Function(a As BalloonPlacement, b As BalloonPlacement) As Integer
                                Dim pointA As Point2d = a.AttachPoint.PointOnSheet
                                Dim pointB As Point2d = b.AttachPoint.PointOnSheet
                                Dim compareX As Integer = pointA.X.CompareTo(pointB.X)
                                If compareX <> 0 Then Return compareX
                                Return pointA.Y.CompareTo(pointB.Y)
                            End Function)

        ' Horizontal extent of the hull; the wings start at these two X values.
        Dim leftEdge As Double = Double.PositiveInfinity
        Dim rightEdge As Double = Double.NegativeInfinity
        For Each point In hull
            leftEdge = Math.Min(leftEdge, point.X)
            rightEdge = Math.Max(rightEdge, point.X)
        Next

        ' Each wing moves toward the centre but stops half the required width short of it. For
        ' example, with edges 0 and 20 and requiredWidth 2.3, the left limit is 8.85 and the right
        ' limit is 11.15.
        Dim centerX As Double = (leftEdge + rightEdge) / 2.0
        Dim requiredWidth As Double = measuredWidth + HorizontalBalloonGapXCm
        Dim requiredHeight As Double = measuredHeight + HorizontalBalloonGapYCm
        ' On an odd count the left wing gets the extra balloon; 5 balloons split as 3 left and 2
        ' right.
        Dim leftCount As Integer = (sidePlacements.Count + 1) \ 2
        Dim rightCount As Integer = sidePlacements.Count - leftCount

        For wing As Integer = 0 To 1
            Dim wingCount As Integer = If(wing = 0, leftCount, rightCount)
            If wingCount = 0 Then Continue For

            Dim startX As Double = If(wing = 0, leftEdge, rightEdge)
            Dim requestedLimitX As Double = centerX + If(wing = 0, -requiredWidth / 2.0, requiredWidth / 2.0)
            ' Infinite start value; level 0 never reads it because stepping starts at level 1.
            Dim previousY As Double = If(side = BalloonSide.Bottom, Double.PositiveInfinity, Double.NegativeInfinity)

            For level As Integer = 0 To wingCount - 1
                Dim fillRate As Double = 0.0
                ' Spreads X evenly from the wing start to its limit. For 3 levels the rates are 0,
                ' 0.5 and 1, giving X = 0, 4.425 and 8.85 in the example above. A single balloon
                ' stays at the edge.
                If wingCount > 1 Then fillRate = CDbl(level) / CDbl(wingCount - 1)
                Dim currentX As Double = startX + fillRate * (requestedLimitX - startX)
                Dim outlineY As Double = HullSafeY(hull, currentX, measuredWidth, measuredHeight, side)
                Dim balloonY As Double = outlineY

                ' Stair-steps each later balloon at least requiredHeight further out than the
                ' previous one in the wing (down for Bottom, up for Top). This keeps neighbours
                ' from overlapping when the hull Y barely changes.
                If level > 0 Then
                    If side = BalloonSide.Bottom Then
                        balloonY = Math.Min(balloonY, previousY - requiredHeight)
                    Else
                        balloonY = Math.Max(balloonY, previousY + requiredHeight)
                    End If
                End If

                ' Final adjustment: if a balloon on another side sits in the collision window, Y
                ' moves further out on this side.
                balloonY = ClearHorizontalOtherSides(placements, side, currentX, balloonY, measuredWidth, measuredHeight)

                ' The right wing fills from the end of the sorted list: level 0 takes the
                ' rightmost anchor and places it at rightEdge.
                Dim placementIndex As Integer = If(wing = 0, level, sidePlacements.Count - 1 - level)
                sidePlacements(placementIndex).Position = _tg.CreatePoint2d(currentX, balloonY)
                sidePlacements(placementIndex).ActualAlong = currentX
                previousY = balloonY
                If _balLogEnabled Then BalLog("HULL_LAYOUT side=" & side.ToString() & " id=" & BalTag(sidePlacements(placementIndex)) & " wing=" & If(wing = 0, "LEFT", "RIGHT") & " level=" & level.ToString() & " x_mm=" & BalMm(currentX) & " outlineY_mm=" & BalMm(outlineY) & " finalY_mm=" & BalMm(balloonY))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Vertical sides run in three steps: X from the hull at the anchor's Y, then ResolveSide
    ''' spreads the Y values, then X is recomputed from the hull at the resolved Y.
    ''' </summary>
    Private Sub ArrangeVerticalSideAlongHull(ByVal placements As List(Of BalloonPlacement), ByVal hull As List(Of OutlinePoint), ByVal side As BalloonSide, ByVal measuredWidth As Double, ByVal measuredHeight As Double)
        If side <> BalloonSide.Left AndAlso side <> BalloonSide.Right Then Throw New ArgumentException("Nieprawidłowy bok pionowy.")
        Dim sidePlacements As New List(Of BalloonPlacement)
        For Each placement In placements
            If placement.Side = side Then sidePlacements.Add(placement)
        Next
        If sidePlacements.Count = 0 Then Exit Sub

        ' Pozycje wstępne: Y z punktu przyłożenia, X z otoczki. Pożądana pozycja
        ' wzdłuż boku to Y punktu przyłożenia.
        For Each placement In sidePlacements
            Dim anchor As Point2d = placement.AttachPoint.PointOnSheet
            ' The initial X comes from the hull at the anchor's Y, and DesiredAlong is reset to
            ' that Y. This replaces the value set in TryBuildBalloonPlacement.
            placement.Position = _tg.CreatePoint2d(HullSafeX(hull, anchor.Y, measuredWidth, measuredHeight, side), anchor.Y)
            placement.DesiredAlong = anchor.Y
        Next

        ' ResolveSide rozsuwa balony wzdłuż boku. X wyznaczamy dopiero na końcu,
        ' po rozwiązaniu Y, z otoczki dla rzeczywistego Y balonu.
        ResolveSide(placements, side, measuredHeight)

        ' ResolveSide was given measuredHeight as its spacing base, so neighbouring centres end up
        ' at least measuredHeight + BalloonGap apart. X is recomputed here because the hull may
        ' reach further out at the new Y.
        For Each placement In sidePlacements
            Dim hullX As Double = HullSafeX(hull, placement.Position.Y, measuredWidth, measuredHeight, side)
            placement.Position = _tg.CreatePoint2d(hullX, placement.Position.Y)
            placement.ActualAlong = placement.Position.Y
            If _balLogEnabled Then BalLog("HULL_LAYOUT side=" & side.ToString() & " id=" & BalTag(placement) & " x_mm=" & BalMm(hullX) & " y_mm=" & BalMm(placement.Position.Y))
        Next
    End Sub

    ' Bezpieczne Y balonu o środku w X dla boku górnego lub dolnego: skrajne Y otoczki
    ' w pasie szerokości balonu, odsunięte o połowę wysokości balonu z przerwą.
    Private Function HullSafeY(ByVal hull As List(Of OutlinePoint), ByVal x As Double, ByVal measuredWidth As Double, ByVal measuredHeight As Double, ByVal side As BalloonSide) As Double
        ' The band the balloon occupies is padded on each side by HorizontalBalloonGapXCm. The
        ' returned Y is padded by half the height plus HorizontalBalloonGapYCm.
        Dim requiredHalfWidth As Double = measuredWidth / 2.0 + HorizontalBalloonGapXCm
        Dim requiredHalfHeight As Double = measuredHeight / 2.0 + HorizontalBalloonGapYCm
        Dim requiredLeft As Double = x - requiredHalfWidth
        Dim requiredRight As Double = x + requiredHalfWidth
        ' Bottom searches for the lowest hull Y in the band and Top for the highest, so infinity
        ' of the opposite sign is the start value.
        Dim boundaryValue As Double = If(side = BalloonSide.Bottom, Double.PositiveInfinity, Double.NegativeInfinity)

        For i As Integer = 0 To hull.Count - 1
            Dim a As OutlinePoint = hull(i)
            ' The index wraps with Mod so the last point joins the first, closing the polygon.
            Dim b As OutlinePoint = hull((i + 1) Mod hull.Count)
            Dim clampedLeft As Double = Math.Max(requiredLeft, Math.Min(a.X, b.X))
            Dim clampedRight As Double = Math.Min(requiredRight, Math.Max(a.X, b.X))
            ' The segment's X range and the band do not overlap, so the segment is skipped.
            If clampedLeft > clampedRight Then Continue For

            ' For a vertical segment, interpolation would divide by almost zero. It counts only if
            ' its X lies inside the band, and then its extreme endpoint Y is used.
            If Math.Abs(b.X - a.X) < 0.000000001 Then
                If a.X < requiredLeft OrElse a.X > requiredRight Then Continue For
                If side = BalloonSide.Bottom Then
                    boundaryValue = Math.Min(boundaryValue, Math.Min(a.Y, b.Y))
                Else
                    boundaryValue = Math.Max(boundaryValue, Math.Max(a.Y, b.Y))
                End If
            Else
                ' Interpolates the segment's Y at both ends of its clipped X range. On a straight
                ' segment the extreme Y inside the band is always at one of these ends.
                Dim yLeft As Double = a.Y + (clampedLeft - a.X) / (b.X - a.X) * (b.Y - a.Y)
                Dim yRight As Double = a.Y + (clampedRight - a.X) / (b.X - a.X) * (b.Y - a.Y)
                If side = BalloonSide.Bottom Then
                    boundaryValue = Math.Min(boundaryValue, Math.Min(yLeft, yRight))
                Else
                    boundaryValue = Math.Max(boundaryValue, Math.Max(yLeft, yRight))
                End If
            End If
        Next

        ' No hull segment overlaps the band. The exception leaves the layout, and
        ' AddBalloonsToView aborts the transaction.
        If Double.IsInfinity(boundaryValue) Then Throw New InvalidOperationException("Nie udało się odczytać pionowej granicy otoczki.")
        ' Example: Top side, highest hull Y in the band 10.0, measuredHeight 0.5, so the half
        ' height is 0.25 + 0.3 = 0.55 and the result is Y = 10.55.
        Return If(side = BalloonSide.Bottom, boundaryValue - requiredHalfHeight, boundaryValue + requiredHalfHeight)
    End Function

    ' Bezpieczne X balonu o środku w Y dla boku lewego lub prawego. Gdy pas balonu
    ' wypada poza otoczkę, Y jest przycinane do zakresu otoczki.
    Private Function HullSafeX(ByVal hull As List(Of OutlinePoint), ByVal y As Double, ByVal measuredWidth As Double, ByVal measuredHeight As Double, ByVal side As BalloonSide) As Double
        Dim requiredHalfWidth As Double = measuredWidth / 2.0 + HorizontalBalloonGapXCm
        Dim requiredHalfHeight As Double = measuredHeight / 2.0 + HorizontalBalloonGapYCm
        Dim requiredBottom As Double = y - requiredHalfHeight
        Dim requiredTop As Double = y + requiredHalfHeight
        ' Left searches for the smallest hull X in the band and Right for the largest.
        Dim boundaryValue As Double = If(side = BalloonSide.Left, Double.PositiveInfinity, Double.NegativeInfinity)

        For i As Integer = 0 To hull.Count - 1
            Dim a As OutlinePoint = hull(i)
            Dim b As OutlinePoint = hull((i + 1) Mod hull.Count)
            Dim clampedBottom As Double = Math.Max(requiredBottom, Math.Min(a.Y, b.Y))
            Dim clampedTop As Double = Math.Min(requiredTop, Math.Max(a.Y, b.Y))
            If clampedBottom > clampedTop Then Continue For

            ' Horizontal segments count only when their Y lies inside the band; this avoids
            ' dividing by an almost-zero Y difference.
            If Math.Abs(b.Y - a.Y) < 0.000000001 Then
                If a.Y < requiredBottom OrElse a.Y > requiredTop Then Continue For
                If side = BalloonSide.Left Then
                    boundaryValue = Math.Min(boundaryValue, Math.Min(a.X, b.X))
                Else
                    boundaryValue = Math.Max(boundaryValue, Math.Max(a.X, b.X))
                End If
            Else
                ' Interpolates X at both ends of the segment's clipped Y range; the extreme X
                ' inside the band lies at one of them.
                Dim xBottom As Double = a.X + (clampedBottom - a.Y) / (b.Y - a.Y) * (b.X - a.X)
                Dim xTop As Double = a.X + (clampedTop - a.Y) / (b.Y - a.Y) * (b.X - a.X)
                If side = BalloonSide.Left Then
                    boundaryValue = Math.Min(boundaryValue, Math.Min(xBottom, xTop))
                Else
                    boundaryValue = Math.Max(boundaryValue, Math.Max(xBottom, xTop))
                End If
            End If
        Next

        ' When the band lies wholly above or below the hull, Y is clamped into the hull's Y range
        ' and the search is retried.
        If Double.IsInfinity(boundaryValue) Then
            Dim minY As Double = Double.PositiveInfinity
            Dim maxY As Double = Double.NegativeInfinity
            For Each point In hull
                minY = Math.Min(minY, point.Y)
                maxY = Math.Max(maxY, point.Y)
            Next
            Dim clampedY As Double = Math.Max(minY, Math.Min(maxY, y))
            If Math.Abs(clampedY - y) > 0.000000001 Then
                If _balLogEnabled Then BalLog("HULL_SAFE_X_FALLBACK side=" & side.ToString() & " requestedY_mm=" & BalMm(y) & " fallbackY_mm=" & BalMm(clampedY))
                ' The recursion goes at most one level. The clamped Y is already inside the range,
                ' so a second failure clamps to itself and reaches the exception.
                Return HullSafeX(hull, clampedY, measuredWidth, measuredHeight, side)
            End If
            Throw New InvalidOperationException("Nie udało się odczytać poziomej granicy otoczki.")
        End If
        ' Example: Right side, largest hull X 20.0, measuredWidth 1.0, so the half width is 0.5 +
        ' 0.3 = 0.8 and the result is X = 20.8.
        Return If(side = BalloonSide.Left, boundaryValue - requiredHalfWidth, boundaryValue + requiredHalfWidth)
    End Function

    ' Jeżeli już ustawiony balon z innego boku leży w oknie kolizji (szerokość/wysokość
    ' balonu + stała przerwa), Y zostaje przesunięte poza nie w kierunku własnego boku.
    ' Sprawdzanie powtarzane jest aż do braku kolizji.
    Private Function ClearHorizontalOtherSides(ByVal placements As List(Of BalloonPlacement), ByVal ownSide As BalloonSide, ByVal x As Double, ByVal initialY As Double, ByVal measuredWidth As Double, ByVal measuredHeight As Double) As Double
        ' Compares against the current Position of every placement on another side, including Top
        ' or Bottom placements not yet arranged, which still hold their initial desired position.
        Dim currentY As Double = initialY
        Dim requiredSpanX As Double = measuredWidth + OutlineBalloonGapCm
        Dim requiredSpanY As Double = measuredHeight + OutlineBalloonGapCm
        Dim moved As Boolean

        ' Repeats because clearing one balloon can land on another. Each move goes strictly
        ' outward (down for Bottom, up for Top), so each balloon blocks at most once and the loop
        ' ends.
        Do
            moved = False
            For Each other In placements
                If other.Side = ownSide Then Continue For
                ' Axis-aligned overlap test with strict less-than. Centres exactly one span apart
                ' do not collide.
                If Math.Abs(x - other.Position.X) < requiredSpanX AndAlso Math.Abs(currentY - other.Position.Y) < requiredSpanY Then
                    ' Puts the centre one span plus 0.0001 cm beyond the blocking balloon. That
                    ' rounding margin makes the strict test fail on the next pass.
                    currentY = If(ownSide = BalloonSide.Bottom,
                      other.Position.Y - requiredSpanY - 0.0001,
                      other.Position.Y + requiredSpanY + 0.0001)
                    moved = True
                End If
            Next
        Loop While moved

        Return currentY
    End Function
    ' =========================

    ' =========================
    ' Otoczka wypukła widoku budowana z końców widocznych odcinków oraz narożników
    ' prostokątów ograniczających pozostałe widoczne krzywe. Gdy krzywych nie da się
    ' odczytać, używany jest prostokąt widoku.
    ' =========================
    Private Function OutlineBuildHull(ByVal view As DrawingView) As List(Of OutlinePoint)
        ' Collects sample points whose convex hull covers all visible geometry of the view.
        Dim driverPoints As New List(Of OutlinePoint)

        Try
            Dim curves As DrawingCurvesEnumerator = view.DrawingCurves()
            If curves Is Nothing Then Return OutlineViewRectangle(view)

            For Each curve As DrawingCurve In curves
                For Each segment As DrawingCurveSegment In curve.Segments
                    ' Hidden segments are skipped, so hidden lines do not widen the outline.
                    If Not segment.Visible Then Continue For

                    Dim geometry As Object = segment.Geometry
                    ' Line segments contribute their exact endpoints. Other curves contribute the
                    ' four corners of their range box, which contains the curve, so the hull
                    ' always covers it.
                    If TypeOf geometry Is LineSegment2d Then
                        Dim linia As LineSegment2d = geometry
                        driverPoints.Add(New OutlinePoint(linia.StartPoint.X, linia.StartPoint.Y))
                        driverPoints.Add(New OutlinePoint(linia.EndPoint.X, linia.EndPoint.Y))
                    Else
                        ' Late-bound access; any curve type exposing an Evaluator works here, and
                        ' a failure drops to the rectangle fallback below.
                        Dim evaluator As Curve2dEvaluator = geometry.Evaluator
                        Dim rangeBox As Box2d = evaluator.RangeBox
                        driverPoints.Add(New OutlinePoint(rangeBox.MinPoint.X, rangeBox.MinPoint.Y))
                        driverPoints.Add(New OutlinePoint(rangeBox.MinPoint.X, rangeBox.MaxPoint.Y))
                        driverPoints.Add(New OutlinePoint(rangeBox.MaxPoint.X, rangeBox.MinPoint.Y))
                        driverPoints.Add(New OutlinePoint(rangeBox.MaxPoint.X, rangeBox.MaxPoint.Y))
                    End If
                Next
            Next
        Catch ex As Exception
            ' Any failure while reading curves gives the view rectangle instead of a partial hull.
            If _balLogEnabled Then BalLog("HULL_ERROR " & ex.ToString())
            Debug.WriteLine("ROBODRAW OUTLINE: użyto prostokąta widoku: " & ex.Message)
            Return OutlineViewRectangle(view)
        End Try

        ' Fewer than three points cannot form an area, so the view rectangle is used.
        If driverPoints.Count < 3 Then Return OutlineViewRectangle(view)

        If _balLogEnabled Then BalLog("HULL_INPUT points=" & driverPoints.Count.ToString())

        ' Otoczka wypukła metodą Andrew (monotone chain).
        driverPoints.Sort(Function(a As OutlinePoint, b As OutlinePoint) As Integer
                        ' The chain scans need the points sorted by X, with Y breaking ties.
                        Dim compareX As Integer = a.X.CompareTo(b.X)
                        If compareX <> 0 Then Return compareX
                        Return a.Y.CompareTo(b.Y)
                    End Function)

        Dim lowerHull As New List(Of OutlinePoint)
        Dim upperHull As New List(Of OutlinePoint)

        For Each point As OutlinePoint In driverPoints
            ' Removes the last chain point unless it makes a strict left turn. Collinear points
            ' are dropped, and only corners that turn counterclockwise stay.
            Do While lowerHull.Count >= 2
                If OutlineTurn(lowerHull(lowerHull.Count - 2), lowerHull(lowerHull.Count - 1), point) > 0.0 Then Exit Do
                lowerHull.RemoveAt(lowerHull.Count - 1)
            Loop
            lowerHull.Add(point)
        Next

        ' Scans from right to left to build the upper chain with the same turn rule.
        For i As Integer = driverPoints.Count - 1 To 0 Step -1
            Dim point As OutlinePoint = driverPoints(i)
            Do While upperHull.Count >= 2
                If OutlineTurn(upperHull(upperHull.Count - 2), upperHull(upperHull.Count - 1), point) > 0.0 Then Exit Do
                upperHull.RemoveAt(upperHull.Count - 1)
            Loop
            upperHull.Add(point)
        Next

        ' The last point of each chain is the first point of the other, so one copy is dropped
        ' from each before joining. The result runs counterclockwise from the lowest-X point.
        lowerHull.RemoveAt(lowerHull.Count - 1)
        upperHull.RemoveAt(upperHull.Count - 1)
        lowerHull.AddRange(upperHull)

        ' Collinear input, such as a view made only of one straight line, leaves fewer than three
        ' vertices; the rectangle is used instead.
        If lowerHull.Count < 3 Then Return OutlineViewRectangle(view)

        Return lowerHull
    End Function

    ''' <summary>
    ''' The view rectangle's corners run counterclockwise from bottom-left; a view's bottom is Top
    ''' minus Height.
    ''' </summary>
    Private Function OutlineViewRectangle(ByVal view As DrawingView) As List(Of OutlinePoint)
        _balHullMode = "VIEW_RECTANGLE"
        If _balLogEnabled Then BalLog("HULL_FALLBACK source=OutlineViewRectangle")
        Return New List(Of OutlinePoint) From {
            New OutlinePoint(view.Left, view.Top - view.Height),
            New OutlinePoint(view.Left + view.Width, view.Top - view.Height),
            New OutlinePoint(view.Left + view.Width, view.Top),
            New OutlinePoint(view.Left, view.Top)
        }
    End Function

    ''' <summary>
    ''' 2D cross product of AB and AC, positive for a left turn. For example, a(0,0), b(1,0), c(1,1)
    ''' gives 1·1 − 0·1 = 1.
    ''' </summary>
    Private Function OutlineTurn(ByVal a As OutlinePoint, ByVal b As OutlinePoint, ByVal c As OutlinePoint) As Double
        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function
    ' =========================

    ' =========================
    ' Ograniczanie skrzyżowań linii odniesienia przez zamianę pozycji
    ' balonów leżących na tym samym boku.
    ' =========================
    Private Sub ReduceHorizontalLeaderCrossings(ByVal placements As List(Of BalloonPlacement))
        ' Runs over all placements, whatever their side; swap candidates are limited to same-side
        ' pairs further down.
        Dim horizontalCount As Integer = placements.Count
        If horizontalCount < 2 Then Exit Sub

        ' Anchors are copied once because attach points do not move, which saves reading
        ' PointOnSheet again on every count.
        Dim anchorPoints(horizontalCount - 1) As Point2d
        For i As Integer = 0 To horizontalCount - 1
            anchorPoints(i) = placements(i).AttachPoint.PointOnSheet.Copy()
        Next

        Dim initialCrossings As Integer = CountLeaderCrossings(placements, anchorPoints)
        Dim currentCrossings As Integer = initialCrossings
        Dim attemptedSwaps As Integer = 0
        Dim acceptedSwaps As Integer = 0

        ' Greedy search: each round takes the first same-side crossing pair whose swap lowers the
        ' total crossings, then rescans from the start. It stops at zero crossings, when no pair
        ' improves, or after 100 rounds.
        For attempt As Integer = 1 To 100
            If currentCrossings = 0 Then Exit For
            Dim swapped As Boolean = False

            For first As Integer = 0 To horizontalCount - 2
                Dim side As BalloonSide = placements(first).Side
                For second As Integer = first + 1 To horizontalCount - 1
                    If placements(second).Side <> side Then Continue For
                    ' A swap is tried only for a pair on the same side whose own leaders cross.
                    If Not LeaderSegmentsCross(anchorPoints(first), placements(first).Position, anchorPoints(second), placements(second).Position) Then Continue For

                    attemptedSwaps += 1
                    Dim firstPosition As Point2d = placements(first).Position
                    Dim secondPosition As Point2d = placements(second).Position

                    ' Próbna zamiana pozycji dwóch balonów z tego samego boku.
                    placements(first).Position = secondPosition
                    placements(second).Position = firstPosition

                    ' Accepts a swap only when the total across all pairs drops. This strict
                    ' decrease alone guarantees the search ends.
                    Dim candidateCrossings As Integer = CountLeaderCrossings(placements, anchorPoints)
                    If candidateCrossings < currentCrossings Then
                        acceptedSwaps += 1
                        If _balLogEnabled Then BalLog("CROSS_SWAP first=" & BalTag(placements(first)) & " second=" & BalTag(placements(second)) & " before=" & currentCrossings.ToString() & " after=" & candidateCrossings.ToString())
                        currentCrossings = candidateCrossings
                        ' ActualAlong follows the swapped position: X for Top and Bottom, Y for
                        ' Left and Right.
                        placements(first).ActualAlong = If(side = BalloonSide.Top OrElse side = BalloonSide.Bottom, placements(first).Position.X, placements(first).Position.Y)
                        placements(second).ActualAlong = If(side = BalloonSide.Top OrElse side = BalloonSide.Bottom, placements(second).Position.X, placements(second).Position.Y)
                        swapped = True
                        Exit For
                    Else
                        ' The trial did not help, so both original Position objects are restored.
                        placements(first).Position = firstPosition
                        placements(second).Position = secondPosition
                    End If
                Next
                If swapped Then Exit For
            Next

            If Not swapped Then Exit For
        Next

        Debug.WriteLine("ROBODRAW BALONY: przecięcia przed=" & initialCrossings.ToString() & ", po=" & currentCrossings.ToString())
        If _balLogEnabled Then BalLog("CROSS_RESULT scope=TOP_BOTTOM before=" & initialCrossings.ToString() & " after=" & currentCrossings.ToString() & " swapTrials=" & attemptedSwaps.ToString() & " acceptedSwaps=" & acceptedSwaps.ToString())
    End Sub

    ''' <summary>
    ''' Counts each unordered pair once; n placements take n(n−1)/2 tests.
    ''' </summary>
    Private Function CountLeaderCrossings(ByVal placements As List(Of BalloonPlacement), ByVal anchors() As Point2d) As Integer
        Dim count As Integer = 0
        For first As Integer = 0 To placements.Count - 2
            For second As Integer = first + 1 To placements.Count - 1
                If LeaderSegmentsCross(anchors(first), placements(first).Position, anchors(second), placements(second).Position) Then count += 1
            Next
        Next
        Return count
    End Function

    ''' <summary>
    ''' True only for a proper crossing: each segment's endpoints lie strictly on opposite sides of
    ''' the other's line. Touching, shared endpoints and collinear overlap within epsilon do not
    ''' count.
    ''' </summary>
    Private Function LeaderSegmentsCross(ByVal a As Point2d, ByVal b As Point2d, ByVal c As Point2d, ByVal d As Point2d) As Boolean
        Const epsilon As Double = 0.00000001
        Dim abC As Double = LeaderCrossProduct(a, b, c)
        Dim abD As Double = LeaderCrossProduct(a, b, d)
        Dim cdA As Double = LeaderCrossProduct(c, d, a)
        Dim cdB As Double = LeaderCrossProduct(c, d, b)
        Dim rightAndLeft As Boolean = (abC > epsilon AndAlso abD < -epsilon) OrElse (abC < -epsilon AndAlso abD > epsilon)
        If Not rightAndLeft Then Return False

        Dim aboveAndBelow As Boolean = (cdA > epsilon AndAlso cdB < -epsilon) OrElse (cdA < -epsilon AndAlso cdB > epsilon)
        Return aboveAndBelow
    End Function

    ''' <summary>
    ''' Same cross product as OutlineTurn, but on Point2d; its sign tells which side of line AB the
    ''' point p lies on.
    ''' </summary>
    Private Function LeaderCrossProduct(ByVal a As Point2d, ByVal b As Point2d, ByVal p As Point2d) As Double
        Return (b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X)
    End Function

    ' Mierzy tekst każdego utworzonego balonu pomocniczą notatką w stylu tekstu balonu
    ' i zwraca rozmiar layoutu dla najszerszego tekstu [cm]. Balony bez poprawnego
    ' tekstu są usuwane z arkusza i z listy.
    Private Sub MeasureBalloonLayoutSize(ByVal oSheet As Sheet,
                                     ByVal placements As List(Of BalloonPlacement),
                                     ByRef layoutWidth As Double,
                                     ByRef layoutHeight As Double)
        Dim maxTextWidth As Double = 0.0
        Dim maxTextHeight As Double = 0.0
        Dim widestText As String = ""
        Dim skippedPlacements As Integer = 0

        ' Walks backwards so that RemoveAt on a failed placement does not shift entries still to
        ' be visited.
        For placementIndex As Integer = placements.Count - 1 To 0 Step -1
            Dim currentPlacement As BalloonPlacement = placements(placementIndex)
            Dim currentBalloon As Balloon = currentPlacement.Balloon
            Dim currentText As String = ""
            Dim measuringNote As GeneralNote = Nothing

            Try
                If currentBalloon Is Nothing Then Throw New InvalidOperationException("Brak obiektu Balloon.")
                ' Exactly one value set is required; any other count deletes the balloon like a
                ' measuring failure.
                If currentBalloon.BalloonValueSets.Count <> 1 Then Throw New InvalidOperationException("Balon ma " & currentBalloon.BalloonValueSets.Count.ToString() & " wartości zamiast jednej.")

                Dim valueSet As BalloonValueSet = currentBalloon.BalloonValueSets.Item(1)
                ' The override text is preferred, and the computed value is used when the override
                ' is empty.
                currentText = valueSet.OverrideValue
                If String.IsNullOrEmpty(currentText) Then currentText = valueSet.Value
                currentPlacement.LogText = currentText
                If String.IsNullOrWhiteSpace(currentText) Then Throw New InvalidOperationException("Balon zwrócił pusty tekst do pomiaru.")

                ' Escape replaces the XML special characters &, <, >, quotes and apostrophe with
                ' entities before the text goes into the note.
                Dim measuredText As String = Security.SecurityElement.Escape(currentText)
                ' A temporary fitted note at the origin, in the balloon style's text style, so its
                ' fitted size matches the caption. It is always deleted in Finally.
                measuringNote = oSheet.DrawingNotes.GeneralNotes.AddFitted(_tg.CreatePoint2d(0.0, 0.0), measuredText, currentBalloon.Style.TextStyle)

                Dim textWidth As Double = measuringNote.FittedTextWidth
                Dim textHeight As Double = measuringNote.FittedTextHeight
                ' Zero, negative, NaN or infinite sizes count as failure, and the balloon is
                ' dropped.
                If textWidth <= 0.0 OrElse textHeight <= 0.0 OrElse
               Double.IsNaN(textWidth) OrElse Double.IsNaN(textHeight) OrElse
               Double.IsInfinity(textWidth) OrElse Double.IsInfinity(textHeight) Then
                    Throw New InvalidOperationException("Nieprawidłowy wynik pomiaru napisu '" & currentText & "'.")
                End If

                If _balLogEnabled Then BalLog("MEASURE id=" & BalTag(currentPlacement) & " textWidth_mm=" & BalMm(textWidth) & " textHeight_mm=" & BalMm(textHeight) & " style=" & currentBalloon.Style.Name & " scaleToText=" & currentBalloon.Style.ScaleToTextHeight.ToString() & " stretch=" & currentBalloon.Style.StretchBalloonToText.ToString() & " diameter_mm=" & BalMm(currentBalloon.Style.BalloonDiameter))
                ' Rozmiar layoutu balonu: szerokość tekstu powiększona o dwie wysokości
                ' tekstu, wysokość równa dwóm wysokościom tekstu.
                currentPlacement.MeasuredLayoutWidth = textWidth + 2.0 * textHeight
                currentPlacement.MeasuredLayoutHeight = 2.0 * textHeight
                If textWidth > maxTextWidth Then
                    maxTextWidth = textWidth
                    widestText = currentText
                End If
                ' The maximum width and maximum height are tracked separately, so the shared
                ' layout size can pair the widest caption's width with another caption's height.
                maxTextHeight = Math.Max(maxTextHeight, textHeight)

            Catch reason As Exception
                If _balLogEnabled Then BalLog("MEASURE_SKIP id=" & BalTag(currentPlacement) & " caption='" & currentText & "' reason=" & reason.Message)

                ' The failed balloon is deleted from the sheet. If deleting fails, that is only
                ' logged, and the placement is removed from the list either way.
                Try
                    If currentBalloon IsNot Nothing Then currentBalloon.Delete()
                Catch cleanupException As Exception
                    If _balLogEnabled Then BalLog("MEASURE_SKIP_DELETE_FAILED id=" & BalTag(currentPlacement) & " reason=" & cleanupException.Message)
                End Try

                skippedPlacements += 1
                placements.RemoveAt(placementIndex)
            Finally
                If measuringNote IsNot Nothing Then
                    Try
                        measuringNote.Delete()
                    Catch
                    End Try
                End If
            End Try
        Next

        ' Throwing here makes AddBalloonsToView abort the whole transaction.
        If placements.Count = 0 Then Throw New InvalidOperationException("Żaden utworzony balon nie zwrócił poprawnego tekstu do pomiaru.")
        ' Shared size used by the hull passes; for example max text 0.8 × 0.3 cm gives 1.4 × 0.6
        ' cm.
        layoutWidth = maxTextWidth + 2.0 * maxTextHeight
        layoutHeight = 2.0 * maxTextHeight
        If _balLogEnabled Then BalLog("MEASURE_MAX widest='" & widestText & "' maxTextWidth_mm=" & BalMm(maxTextWidth) & " maxTextHeight_mm=" & BalMm(maxTextHeight) & " layoutWidth_mm=" & BalMm(layoutWidth) & " layoutHeight_mm=" & BalMm(layoutHeight) & " outlineProtectionWidth_mm=" & BalMm(2.0 * layoutWidth) & " outlineProtectionHeight_mm=" & BalMm(2.0 * layoutHeight) & " skipped=" & skippedPlacements.ToString() & " measured=" & placements.Count.ToString())

        Debug.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture,
        "ROBODRAW BALONY: widest='{0}', text={1:F2} x {2:F2} mm, layout={3:F2} x {4:F2} mm, skipped={5}, measured={6}",
            widestText,
            maxTextWidth * 10.0,
            maxTextHeight * 10.0,
            layoutWidth * 10.0,
            layoutHeight * 10.0,
            skippedPlacements,
            placements.Count))
    End Sub

    ' =========================
    ' Inicjalizacja parametrów rozmieszczania balonów na podstawie bieżącego widoku
    ' =========================
    Private Sub InitialiseViewBoundingBox(ByVal dView As DrawingView)
        ' Corners of the view rectangle on the sheet: Top is the upper Y, and the bottom is Top
        ' minus Height.
        Dim topLeft As Point2d = _tg.CreatePoint2d(dView.Left, dView.Top)
        Dim topRight As Point2d = _tg.CreatePoint2d(dView.Left + dView.Width, dView.Top)
        Dim bottomLeft As Point2d = _tg.CreatePoint2d(dView.Left, dView.Top - dView.Height)
        Dim bottomRight As Point2d = _tg.CreatePoint2d(dView.Left + dView.Width, dView.Top - dView.Height)

        _topLine = _tg.CreateLineSegment2d(topLeft, topRight)
        _btmLine = _tg.CreateLineSegment2d(bottomLeft, bottomRight)
        _leftLine = _tg.CreateLineSegment2d(topLeft, bottomLeft)
        _rightLine = _tg.CreateLineSegment2d(topRight, bottomRight)

        ' ⬇⬇⬇ rozmieszczanie balonów ⬇⬇⬇
        _margin = 3.0  ' minimalny odstęp od krawędzi widoku
        _offsetV = 2.0
        _offsetH = 2.0
        ' ⬆⬆⬆ rozmieszczanie balonów ⬆⬆⬆
    End Sub

    ' =========================
    ' Rozsunięcie balonów jednego boku wzdłuż tego boku tak, aby sąsiednie balony
    ' zachowały odstęp (średnica + przerwa) przy jak najmniejszym przesunięciu
    ' od pozycji pożądanych.
    ' =========================
    Private Sub ResolveSide(
    ByVal allPlacements As List(Of BalloonPlacement),
    ByVal side As BalloonSide,
    ByVal balloonDiameter As Double)

        ' --- 1. Wybierz tylko balony z aktualnie rozstawianej krawędzi ---
        Dim sidePlacements As New List(Of BalloonPlacement)
        For Each placement In allPlacements
            If placement.Side = side Then sidePlacements.Add(placement)
        Next
        If sidePlacements.Count = 0 Then Exit Sub

        ' --- 2. Sortuj rosnąco według żądanej pozycji ---
        sidePlacements.Sort(Function(a As BalloonPlacement, b As BalloonPlacement) As Integer
                      Return a.DesiredAlong.CompareTo(b.DesiredAlong)
                  End Function)

        ' --- 3. Łączenie nachodzących na siebie balonów w bloki ---
        ' Każdy blok ustawiany jest na średniej z pożądanych pozycji jego balonów.
        Dim d As Double = balloonDiameter + BalloonGap
        ' Pool-adjacent-violators step: each balloon's desired value minus i·d gives the start
        ' value it implies. Groups whose average start value falls are merged, giving the smallest
        ' squared shift that keeps neighbours at least d apart.
        Dim placementCount As Integer = sidePlacements.Count

        ' The arrays work as a stack of groups; at most one group per balloon exists, so size n is
        ' enough.
        Dim groupStart(placementCount - 1) As Integer
        Dim groupEnd(placementCount - 1) As Integer
        Dim groupSum(placementCount - 1) As Double
        Dim groupWeight(placementCount - 1) As Integer
        Dim groupCount As Integer = 0

        For i As Integer = 0 To placementCount - 1
            groupStart(groupCount) = i
            groupEnd(groupCount) = i
            groupSum(groupCount) = sidePlacements(i).DesiredAlong - i * d
            groupWeight(groupCount) = 1
            groupCount += 1

            ' Merges while the previous group's average start exceeds the newest one's. Example
            ' with d = 1 and desired 0, 0.5, 3: shifted values 0, −0.5, 1; the first two merge to
            ' −0.25, giving positions −0.25, 0.75 and 3.
            Do While groupCount > 1
                Dim previous As Integer = groupCount - 2
                Dim actual As Integer = groupCount - 1
                Dim previousValue As Double = groupSum(previous) / groupWeight(previous)
                Dim actualValue As Double = groupSum(actual) / groupWeight(actual)
                If previousValue <= actualValue Then Exit Do

                groupEnd(previous) = groupEnd(actual)
                groupSum(previous) += groupSum(actual)
                groupWeight(previous) += groupWeight(actual)
                groupCount -= 1
            Loop
        Next

        Dim horizontalSide As Boolean = (side = BalloonSide.Top OrElse side = BalloonSide.Bottom)
        For i As Integer = 0 To groupCount - 1
            Dim startValue As Double = groupSum(i) / groupWeight(i)
            For index As Integer = groupStart(i) To groupEnd(i)
                ' Each balloon sits at its group's start plus index·d, so balloons inside a group
                ' are exactly d apart and groups never get closer.
                Dim currentValue As Double = startValue + index * d
                sidePlacements(index).ActualAlong = currentValue
                If horizontalSide Then
                    ' Changes the X of the existing Point2d in place, so the object held in
                    ' Position is updated without creating a new point.
                    sidePlacements(index).Position.X = currentValue
                Else
                    sidePlacements(index).Position.Y = currentValue
                End If
            Next
        Next

    End Sub
    ' ⬆⬆⬆ ResolveSide ⬆⬆⬆
    ' =========================
    ' Obliczenie najbliższego boku widoku dla danego punktu
    ' =========================
    Private Function GetClosestSide(point As Point2d, view As DrawingView) As BalloonSide
        ' Ties between the vertical pair and the horizontal pair go to Left or Right, because the
        ' test is strict; Top wins over Bottom and Left over Right on equal distances.
        Dim distTop As Double = Math.Abs(view.Top - point.Y)
        Dim distBottom As Double = Math.Abs((view.Top - view.Height) - point.Y)
        Dim distLeft As Double = Math.Abs(view.Left - point.X)
        Dim distRight As Double = Math.Abs((view.Left + view.Width) - point.X)

        Dim minVert As Double = Math.Min(distTop, distBottom)
        Dim minHorz As Double = Math.Min(distLeft, distRight)

        If minVert < minHorz Then
            Return If(distTop <= distBottom, BalloonSide.Top, BalloonSide.Bottom)
        Else
            Return If(distLeft <= distRight, BalloonSide.Left, BalloonSide.Right)
        End If
    End Function
    ' =========================
    ' Obliczenie punktu umieszczenia balonu na podstawie boku i jego punktu zaczepienia
    ' =========================
    Private Function GetDesiredBalloonPosition(side As BalloonSide, anchor As Point2d, view As DrawingView, balloonDiameter As Double) As Point2d
        ' Example: Top side, anchor X 10, view Top 20, diameter 1 gives (10.5, 20 + 1.5 + 1) =
        ' (10.5, 22.5). The other sides mirror this.
        Select Case side
            Case BalloonSide.Top
                Return _tg.CreatePoint2d(anchor.X + balloonDiameter / 2, view.Top + DistanceFromView + balloonDiameter)
            Case BalloonSide.Bottom
                Return _tg.CreatePoint2d(anchor.X + balloonDiameter / 2, view.Top - view.Height - DistanceFromView - balloonDiameter)
            Case BalloonSide.Left
                Return _tg.CreatePoint2d(view.Left - DistanceFromView - balloonDiameter, anchor.Y + balloonDiameter / 2)
            Case Else ' BalloonSide.Right
                Return _tg.CreatePoint2d(view.Left + view.Width + DistanceFromView + balloonDiameter, anchor.Y + balloonDiameter / 2)
        End Select
    End Function
    ' =========================

    ' =========================
    ' Pojedynczy balon: pobranie krzywych, wybór segmentu najbliższego krawędzi widoku,
    ' obliczenie punktu zaczepienia i docelowej pozycji balonu.
    ' =========================
    Private Function TryBuildBalloonPlacement(
    ByVal item As PartsListRow,
    ByVal view As DrawingView,
    ByRef placement As BalloonPlacement) As Boolean

        ' The out parameter is cleared first, so every False return leaves it as Nothing.
        placement = Nothing

        Try
            ' Only the first referenced file of the row is used to find the component in the view.
            If item.ReferencedFiles Is Nothing OrElse item.ReferencedFiles.Count = 0 Then Return False

            ' --- 1. Znajdź wystąpienia komponentów w widoku ---
            Dim occurrences As ComponentOccurrencesEnumerator =
            view.ReferencedDocumentDescriptor.
        ReferencedDocument.
        ComponentDefinition.
        Occurrences.AllReferencedOccurrences(item.ReferencedFiles(1).DocumentDescriptor)

            ' --- 2. Wybierz segment krzywej najbliższy krawędzi widoku ---
            Dim curves As List(Of DrawingCurve) = GetCurvesFromOcc(occurrences, view)
            ' The segment whose midpoint is closest to any view edge wins; the Double.MaxValue
            ' start means an empty curve list leaves bestSegment Nothing.
            Dim bestSegment As DrawingCurveSegment = Nothing
            Dim bestMidPoint As Point2d = Nothing
            Dim bestDistance As Double = Double.MaxValue

            For Each curve As DrawingCurve In curves
                For Each segment As DrawingCurveSegment In curve.Segments
                    Dim midPoint As Point2d = GetSegmentMidPoint(segment)

                    ' Distances are measured to the lines through each view edge, taken
                    ' separately, not to the rectangle as a closed shape.
                    Dim distTop As Double = Math.Abs(view.Top - midPoint.Y)
                    Dim distBottom As Double = Math.Abs((view.Top - view.Height) - midPoint.Y)
                    Dim distLeft As Double = Math.Abs(view.Left - midPoint.X)
                    Dim distRight As Double = Math.Abs((view.Left + view.Width) - midPoint.X)

                    Dim distance As Double = Math.Min(Math.Min(distTop, distBottom), Math.Min(distLeft, distRight))

                    If distance < bestDistance Then
                        bestDistance = distance
                        bestSegment = segment
                        bestMidPoint = midPoint
                    End If
                Next
            Next

            If bestSegment Is Nothing OrElse bestMidPoint Is Nothing Then Return False

            ' --- 3. Zbuduj punkt zaczepienia i docelową pozycję balonu ---
            Dim oDrawingDoc As DrawingDocument = TryCast(view.Parent.Parent, DrawingDocument)
            ' view.Parent is the Sheet and its Parent is the document; a non-drawing parent
            ' rejects the row.
            If oDrawingDoc Is Nothing Then Return False

            ' The diameter comes from the active standard's default balloon style, not from a
            ' created balloon; it sizes the desired starting position.
            Dim balloonDiameter As Double =
        oDrawingDoc.StylesManager.ActiveStandardStyle.ActiveObjectDefaults.BalloonStyle.BalloonDiameter

            Dim side As BalloonSide = GetClosestSide(bestMidPoint, view)
            Dim desiredPosition As Point2d =
            GetDesiredBalloonPosition(side, bestMidPoint, view, balloonDiameter)

            ' The intent ties the leader to the chosen segment's parent curve at its midpoint, and
            ' DesiredAlong is the coordinate that runs along the chosen side.
            placement =
        New BalloonPlacement() With {
            .AttachPoint = view.Parent.CreateGeometryIntent(bestSegment.Parent, bestMidPoint),
            .Position = desiredPosition,
            .Side = side,
            .DesiredAlong = If(side = BalloonSide.Top OrElse side = BalloonSide.Bottom, desiredPosition.X, desiredPosition.Y)
        }

            Return True

        Catch ex As Exception
            ' Any API failure rejects only this row; the caller counts it as rejected and carries
            ' on with the next row.
            If _balLogEnabled Then BalLog("ATTACH_ERROR row=" & _balRowIndex.ToString() & " " & ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gathers the view curves of every non-suppressed occurrence; entries List.Contains already
    ''' finds are not added again.
    ''' </summary>
    Private Function GetCurvesFromOcc(
    ByVal occurrences As ComponentOccurrencesEnumerator,
    ByVal view As DrawingView) As List(Of DrawingCurve)

        Dim curves As New List(Of DrawingCurve)
        For Each occurrence As ComponentOccurrence In occurrences
            If occurrence.Suppressed Then Continue For

            For Each curve As DrawingCurve In view.DrawingCurves(occurrence)
                If Not curves.Contains(curve) Then curves.Add(curve)
            Next
        Next
        Return curves
    End Function

    ''' <summary>
    ''' Takes the point halfway along the arc length, not the parameter midpoint, so uneven
    ''' parameterisation does not move it.
    ''' </summary>
    Private Function GetSegmentMidPoint(ByVal segment As DrawingCurveSegment) As Point2d
        Dim evaluator As Curve2dEvaluator = segment.Geometry.Evaluator

        Dim startParam As Double
        Dim endParam As Double
        ' The evaluator methods take array arguments: one parameter in, and an X,Y pair out.
        Dim midParam(0) As Double
        Dim point(1) As Double

        evaluator.GetParamExtents(startParam, endParam)
        Dim totalLength As Double
        evaluator.GetLengthAtParam(startParam, endParam, totalLength)
        evaluator.GetParamAtLength(startParam, totalLength / 2, midParam(0))
        evaluator.GetPointAtParam(midParam, point)

        Return _tg.CreatePoint2d(point(0), point(1))
    End Function

    Private Sub ZapiszZakresOstatniegoLayoutu(ByVal placements As List(Of BalloonPlacement),
                                          ByVal fallbackItemWidth As Double,
                                          ByVal fallbackItemHeight As Double)
        ' Stała, niewielka poduszka bezpieczeństwa wokół każdego balonu [cm].
        Dim layoutSafetyMarginCm As Double = 0.1

        ' With no placements, no envelope exists and the property is cleared.
        If placements Is Nothing OrElse placements.Count = 0 Then
            LastLayoutBounds = Nothing
            Exit Sub
        End If

        Dim minX As Double = Double.PositiveInfinity
        Dim minY As Double = Double.PositiveInfinity
        Dim maxX As Double = Double.NegativeInfinity
        Dim maxY As Double = Double.NegativeInfinity
        Dim maxItemWidth As Double = 0.0
        Dim maxItemHeight As Double = 0.0
        Dim count As Integer = 0

        For Each placement In placements
            If placement Is Nothing Then Continue For

            Dim center As Point2d = placement.Position
            Try
                ' Prefers the balloon's position as stored in the document, and falls back to the
                ' computed Position if it cannot be read.
                If placement.Balloon IsNot Nothing AndAlso placement.Balloon.Position IsNot Nothing Then
                    center = placement.Balloon.Position
                End If
            Catch
            End Try
            If center Is Nothing Then Continue For

            Dim itemWidth As Double = placement.MeasuredLayoutWidth
            Dim itemHeight As Double = placement.MeasuredLayoutHeight

            ' An unmeasured placement falls back to the shared layout size; it is skipped only if
            ' both values are unusable.
            If itemWidth <= 0.0 Then itemWidth = fallbackItemWidth
            If itemHeight <= 0.0 Then itemHeight = fallbackItemHeight
            If itemWidth <= 0.0 OrElse itemHeight <= 0.0 Then
                If _balLogEnabled Then BalLog("FINAL_ENVELOPE_SKIP id=" & BalTag(placement) & " reason=INVALID_ITEM_SIZE")
                Continue For
            End If

            Dim halfWidth As Double = itemWidth / 2.0
            Dim halfHeight As Double = itemHeight / 2.0
            ' Symmetric box around the centre, padded by 0.1 cm. boxTop takes the smaller Y and
            ' boxBottom the larger, and they feed MinY and MaxY.
            Dim boxLeft As Double = center.X - halfWidth - layoutSafetyMarginCm
            Dim boxRight As Double = center.X + halfWidth + layoutSafetyMarginCm
            Dim boxTop As Double = center.Y - halfHeight - layoutSafetyMarginCm
            Dim boxBottom As Double = center.Y + halfHeight + layoutSafetyMarginCm

            ' Obrys jest kierunkowy: pełny rozmiar balonu dodawany jest tylko
            ' w kierunku boku, przy którym balon stoi.
            Select Case placement.Side
                ' The box grows by the full item size on the side's own direction. Example: Right
                ' side, centre X 10, width 1: left edge 10 − 0.5 − 0.1 = 9.4, right edge 10 + 1 +
                ' 0.1 = 11.1.
                Case BalloonSide.Right
                    boxRight = center.X + itemWidth + layoutSafetyMarginCm
                Case BalloonSide.Left
                    boxLeft = center.X - itemWidth - layoutSafetyMarginCm
                Case BalloonSide.Top
                    boxBottom = center.Y + itemHeight + layoutSafetyMarginCm
                Case BalloonSide.Bottom
                    boxTop = center.Y - itemHeight - layoutSafetyMarginCm
            End Select

            minX = Math.Min(minX, boxLeft)
            minY = Math.Min(minY, boxTop)
            maxX = Math.Max(maxX, boxRight)
            maxY = Math.Max(maxY, boxBottom)
            maxItemWidth = Math.Max(maxItemWidth, itemWidth)
            maxItemHeight = Math.Max(maxItemHeight, itemHeight)
            count += 1

            If _balLogEnabled Then
                BalLog("FINAL_ITEM_ENVELOPE | id=" & BalTag(placement) &
                       " | side=" & placement.Side.ToString() &
                       " | position_mm=(" & BalMm(center.X) & "," & BalMm(center.Y) & ")" &
                       " | item_mm=" & BalMm(itemWidth) & "x" & BalMm(itemHeight) &
                       " | box_mm=(" & BalMm(boxLeft) & "," & BalMm(boxTop) & ")-(" & BalMm(boxRight) & "," & BalMm(boxBottom) & ")")
            End If
        Next

        ' If every placement was skipped, no finite extent exists and no bounds are stored.
        If (Double.IsInfinity(minX) OrElse Double.IsInfinity(minY)) OrElse count = 0 Then
            LastLayoutBounds = Nothing
            Exit Sub
        End If

        ' The stored item size is the largest per-balloon size among the counted placements, with
        ' each dimension taken separately.
        LastLayoutBounds = New BalloonLayoutBounds() With {
            .Count = count,
            .MinX = minX,
            .MinY = minY,
            .MaxX = maxX,
            .MaxY = maxY,
            .ItemWidth = maxItemWidth,
            .ItemHeight = maxItemHeight
        }
        If _balLogEnabled Then BalLog("FINAL_ENVELOPE | count=" & count.ToString() & " | min_mm=(" & BalMm(minX) & "," & BalMm(minY) & ") | max_mm=(" & BalMm(maxX) & "," & BalMm(maxY) & ") | maxItem_mm=" & BalMm(maxItemWidth) & "x" & BalMm(maxItemHeight) & " | styleSafety_mm=" & (1.0).ToString("0.0") & " | directional=True")
    End Sub

    ''' <summary>
    ''' Shifts the stored envelope in place by dx and dy; with no envelope it does nothing.
    ''' </summary>
    Public Sub PrzesunOstatniZakres(ByVal dx As Double, ByVal dy As Double)
        If LastLayoutBounds Is Nothing Then Exit Sub
        LastLayoutBounds.MinX += dx
        LastLayoutBounds.MaxX += dx
        LastLayoutBounds.MinY += dy
        LastLayoutBounds.MaxY += dy
    End Sub

    ''' <summary>
    ''' Deletes every tracked balloon, newest first, ignoring delete failures. It then clears the
    ''' list and the bounds, so the next run starts empty.
    ''' </summary>
    Public Sub UsunOstatnioUtworzoneBalony()
        For i As Integer = _utworzoneBalony.Count - 1 To 0 Step -1
            Try
                Dim currentBalloon As Balloon = _utworzoneBalony(i)
                If currentBalloon IsNot Nothing Then currentBalloon.Delete()
            Catch
            End Try
        Next
        _utworzoneBalony.Clear()
        LastLayoutBounds = Nothing
    End Sub

End Class
