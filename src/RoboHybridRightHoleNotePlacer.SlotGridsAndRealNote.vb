' Builds candidate note windows ("virtual slots") around a drawing view for one hole, checks
' whether a window is free, and then places a real hole thread note there. The slot builders lay
' out rows and outward tries: beside, above or below the view, or along an auxiliary view's U/V
' axes. Each slot carries a TargetBox, the hole centre as Anchor and sometimes a precomputed
' AddPoint. IsVirtualSlotFree filters slots using the view side, sheet obstacles and the boxes and
' leaders already placed in the view. TryCreateAndFitRealNote creates the note, moves its text
' onto the slot's box and deletes it if RealNoteRejectReason objects. Both checks raise counters
' on the shared HoleStats, and all spacing comes from _opt.
Imports Inventor
Imports System.Reflection

Partial Friend Class RoboHybridRightHoleNotePlacer

#Region "VIRTUAL SLOTS (siatki i punkt wstawienia)"

    ''' <summary>
    ''' Punkt wstawienia opisu dla okna slotu: tuż za bliższą krawędzią tekstu od strony otworu,
    ''' na wysokości środka tekstu (jak BuildLeaderPointFromTextBox). Slot z gotowym AddPoint
    ''' (rzuty pomocnicze) zachowuje go.
    ''' </summary>
    Private Function BuildAddPointForSlot(slot As VirtualSlot, groupInfo As NoteGroupInfo) As Point2d
        ' A missing slot gives no point; TryCreateAndFitRealNote already rules this out, but
        ' IsVirtualSlotFree calls this before checking the slot's contents.
        If slot Is Nothing Then Return Nothing
        ' A precomputed AddPoint wins, so groupInfo is ignored for such slots, including the
        ' Nothing passed by IsVirtualSlotFree.
        If slot.AddPoint IsNot Nothing Then Return slot.AddPoint
        Return BuildLeaderPointFromTextBox(slot.Anchor, slot.TargetBox, groupInfo)
    End Function

    Private Function BuildAuxAddPointForTargetBox(ctx As ViewContext, anchor As Point2d, box As Box2d, groupInfo As NoteGroupInfo) As Point2d
        ' ctx is only a guard; the point itself depends on the anchor, box and group info alone.
        If ctx Is Nothing Then Return Nothing
        Return BuildLeaderPointFromTextBox(anchor, box, groupInfo)
    End Function

    ''' <summary>
    ''' Kolejność wierszy przy widokach bocznych: najpierw wiersz bazowy, potem naprzemiennie w górę
    ''' i w dół. Example: 2 gives [0, 1, -1, 2, -2].
    ''' </summary>
    Private Function BuildSideRowOrder(rowsEachDirection As Integer) As List(Of Integer)
        ' Row 0 always comes first, so the list holds 2n+1 entries; a zero or negative count
        ' yields just [0].
        Dim result As New List(Of Integer) From {0}
        For i As Integer = 1 To Math.Max(0, rowsEachDirection)
            result.Add(i)
            result.Add(-i)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Odsunięcia kolumn od widoku (zawsze na zewnątrz, od 0), nie więcej niż SideMaxColumns.
    ''' Krok to część szerokości tekstu, nie mniej niż SideColumnStepMinCm. Example: textW 1.2, factor
    ''' 0.5, min 0.75, 3 attempts give 0, 0.75, 1.5.
    ''' </summary>
    Private Function BuildSideHorizontalOutwardOffsets(textW As Double) As List(Of Double)
        Dim result As New List(Of Double)
        ' At least 1 attempt, and no more than either SideHorizontalAttemptsPerRow or
        ' SideMaxColumns, each floored at 1. Example: 5 attempts with 3 max columns gives 3.
        Dim attempts As Integer = Math.Max(1, Math.Min(_opt.SideHorizontalAttemptsPerRow, Math.Max(1, _opt.SideMaxColumns)))
        ' Both the factor and the minimum are floored at 0.001, so the step is always positive. In
        ' the summary's example, 1.2 × 0.5 = 0.6 is below 0.75, so the step is 0.75.
        Dim [step] As Double = Math.Max(Math.Max(0.001, _opt.SideColumnStepMinCm), textW * Math.Max(0.001, _opt.SideHorizontalStepFactor))
        For i As Integer = 0 To attempts - 1
            result.Add([step] * i)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Widok z góry/z dołu: wiersze nad górną krawędzią widoku (dodatnie) i pod dolną (ujemne), w
    ''' kolejności BuildTopBottomRowOrder; w wierszu tekst zaczyna się za punktem otworu i próbuje
    ''' przesunięć z BuildTopBottomHorizontalOffsets.
    ''' </summary>
    Private Function BuildTopBottomViewVirtualSlots(ctx As ViewContext, hole As HoleItem, textW As Double, textH As Double, groupInfo As NoteGroupInfo) As List(Of VirtualSlot)
        Dim result As New List(Of VirtualSlot)
        ' Returns an empty list rather than Nothing, so callers can loop without a null check.
        If ctx Is Nothing OrElse hole Is Nothing OrElse hole.Center Is Nothing Then Return result

        ' A text size that was not measured, or is non-positive, falls back to the configured
        ' defaults so the boxes keep a real size.
        If textW <= 0.0R Then textW = _opt.DefaultTextWidthCm
        If textH <= 0.0R Then textH = _opt.DefaultTextHeightCm

        ' The gap between the add point and the text's near edge is zero without group info, and a
        ' negative value is clamped to zero.
        Dim gapX As Double = If(groupInfo Is Nothing, 0.0R, Math.Max(0.0R, groupInfo.AddPointToTextNearEdgeGapX))
        ' Row pitch is the text height times the factor plus the gap, but never below
        ' TopBottomMinRowStepCm. Example: textH 0.4, factor 1.2, gap 0.1 gives 0.58, which rises
        ' to a minimum of 0.6.
        Dim yStep As Double = Math.Max(_opt.TopBottomMinRowStepCm, textH * Math.Max(0.001, _opt.TopBottomRowStepFactor) + Math.Max(0.0R, _opt.TopBottomRowGapCm))
        Dim offsets As List(Of Double) = BuildTopBottomHorizontalOffsets(textW)

        ' The sign of the row index picks the side: positive rows stand above TopY, negative rows
        ' below BottomY.
        For Each rowIndex As Integer In BuildTopBottomRowOrder(hole.PreferredVerticalSide, hole.TopBottomHasVerticalStack)
            Dim centerY As Double
            If rowIndex > 0 Then
                ' Row 1's centre sits above TopY by clearance, offset and half the text height.
                ' Example: TopY 10, clearance 0.5, offset 0.3 and textH 0.4 give 11.0; row 2 adds
                ' one yStep.
                centerY = ctx.TopY + _opt.ViewClearanceCm + _opt.TopBottomOffsetCm + textH / 2.0R + yStep * (rowIndex - 1)
            Else
                ' This mirrors the row above: row -1 is nearest to BottomY, and each further
                ' negative row drops by one yStep.
                centerY = ctx.BottomY - _opt.ViewClearanceCm - _opt.TopBottomOffsetCm - textH / 2.0R - yStep * (-rowIndex - 1)
            End If

            For tryIndex As Integer = 0 To offsets.Count - 1
                ' The box starts to the right of the hole centre by the try offset, the gap and
                ' AddPointOffsetFromTargetMaxX, and extends right by textW.
                Dim minX As Double = hole.Center.X + offsets(tryIndex) + gapX + _opt.AddPointOffsetFromTargetMaxX
                Dim box As Box2d = CreateBox(minX, centerY - textH / 2.0R, minX + textW, centerY + textH / 2.0R)

                result.Add(New VirtualSlot With {
                    .Label = If(rowIndex > 0, "TOP_", "BOTTOM_") & "row" & rowIndex.ToString() & "_xTry" & tryIndex.ToString() & "_dx" & F(offsets(tryIndex)),
                    .Kind = ctx.Kind,
                    .TargetBox = box,
                    .Anchor = hole.Center,
                    .ColumnIndex = tryIndex,
                    .RowIndex = rowIndex
                })
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Rzut pomocniczy. Z polityką arkusza okna stoją nad/pod albo obok treści widoku (otwory w
    ''' jednym stosie wzdłuż U rozdziela ApplyAuxTopBottomPreferredPlacement na obie strony). Bez
    ''' polityki siatka idzie w osiach widoku: wiersze wzdłuż U, próby na zewnątrz wzdłuż V.
    ''' </summary>
    Private Function BuildAuxViewVirtualSlots_OrientedUv(ctx As ViewContext, hole As HoleItem, textW As Double, textH As Double, groupInfo As NoteGroupInfo) As List(Of VirtualSlot)
        Dim result As New List(Of VirtualSlot)
        If ctx Is Nothing OrElse hole Is Nothing OrElse hole.Center Is Nothing Then Return result

        ' A recognised sheet policy returns its own slots; the U/V grid below runs only without
        ' the policy or for any other policy value.
        If _opt.AuxUseSheetPolicy Then
            Select Case ctx.AuxPolicy
                Case AuxSheetPolicy.SheetTopLike, AuxSheetPolicy.SheetBottomLike
                    If hole.AuxHasUvStack AndAlso hole.AuxPreferredNoteSide <> 0 Then
                        ' The stack side is counted along V; the sign of V on the sheet's Y axis
                        ' tells whether that is up or down.
                        Dim sheetSide As Integer = hole.AuxPreferredNoteSide * If(ctx.AuxVY >= 0.0R, 1, -1)
                        Dim policy As AuxSheetPolicy = ctx.AuxPolicy
                        ' The policy is switched on the shared ctx only for this call; the Finally
                        ' block restores it even if the builder throws, so later holes in this
                        ' view see the original policy.
                        ctx.AuxPolicy = If(sheetSide < 0, AuxSheetPolicy.SheetBottomLike, AuxSheetPolicy.SheetTopLike)
                        Try
                            Return BuildAuxSheetTopBottomVirtualSlots(ctx, hole, textW, textH, groupInfo)
                        Finally
                            ctx.AuxPolicy = policy
                        End Try
                    End If
                    ' Holes without a U/V stack preference use the view's own policy unchanged.
                    Return BuildAuxSheetTopBottomVirtualSlots(ctx, hole, textW, textH, groupInfo)
                Case AuxSheetPolicy.SheetLeftLike, AuxSheetPolicy.SheetRightLike
                    Return BuildAuxSheetSideVirtualSlots(ctx, hole, textW, textH, groupInfo)
            End Select
        End If

        If textW <= 0.0R Then textW = _opt.DefaultTextWidthCm
        If textH <= 0.0R Then textH = _opt.DefaultTextHeightCm

        ' NoteSide comes from the hole's stack side when it has one, otherwise from the sign of
        ' ctx.AuxNoteSide, where zero counts as +1.
        Dim rules As New AuxPlacementRules With {
            .Name = "UV",
            .NoteSide = If(hole.AuxHasUvStack AndAlso hole.AuxPreferredNoteSide <> 0, hole.AuxPreferredNoteSide, If(ctx.AuxNoteSide >= 0, 1, -1)),
            .OffsetCm = _opt.AuxOffsetCm,
            .RowsEachDirection = _opt.AuxRowsEachDirection,
            .AttemptsPerRow = Math.Max(1, _opt.AuxHorizontalAttemptsPerRow),
            .RowStepFactor = _opt.AuxRowStepFactor,
            .RowGapCm = _opt.AuxRowGapCm,
            .RowStepMinCm = _opt.AuxRowStepMinCm,
            .OutwardStepFactor = _opt.AuxHorizontalStepFactor,
            .UseLeaderAngleForBaseU = _opt.AuxUseLeaderAngleForBaseU,
            .LeaderUShiftSign = If(_opt.AuxLeaderUShiftSign < 0, -1, 1),
            .LeaderAngleMaxUShiftCm = _opt.AuxLeaderAngleMaxUShiftCm}

        Dim text As AuxProjectedTextInfo = BuildAuxProjectedTextInfo(ctx, textW, textH)
        ' The hole is expressed in view coordinates by projecting its centre on the U and V axes.
        Dim holeU As Double = ProjectOnAxis(hole.Center, ctx.AuxUX, ctx.AuxUY)
        Dim holeV As Double = ProjectOnAxis(hole.Center, ctx.AuxVX, ctx.AuxVY)

        Dim baseV As Double
        If rules.NoteSide > 0 Then
            ' The base row lies beyond the view's V extent by clearance, offset and half the
            ' text's V size, so the text's near edge clears the view.
            baseV = ctx.AuxMaxV + _opt.ViewClearanceCm + rules.OffsetCm + text.HalfV
        Else
            baseV = ctx.AuxMinV - _opt.ViewClearanceCm - rules.OffsetCm - text.HalfV
        End If

        ' The base row sits where a leader at LeaderAngleDeg from the hole reaches the base V,
        ' capped at LeaderAngleMaxUShiftCm.
        Dim baseU As Double = holeU
        If rules.UseLeaderAngleForBaseU Then
            Dim tanAngle As Double = Math.Tan(Math.Abs(_opt.LeaderAngleDeg) * Math.PI / 180.0R)
            ' A near-zero tangent (an angle near 0°) skips the shift instead of dividing by it.
            ' Example: at 45° with |baseV - holeV| = 2 the shift is 2, capped at
            ' LeaderAngleMaxUShiftCm, e.g. 1.5.
            If Math.Abs(tanAngle) >= 0.0001R Then
                baseU += rules.LeaderUShiftSign * Math.Min(Math.Max(0.0R, rules.LeaderAngleMaxUShiftCm), Math.Abs(baseV - holeV) / tanAngle)
            End If
        End If

        ' Rows step along U by the text's U size times the factor plus the gap, with RowStepMinCm
        ' as a floor. Tries step outward along V by the text's V size times the outward factor.
        Dim uStep As Double = Math.Max(rules.RowStepMinCm, text.SizeU * Math.Max(0.001, rules.RowStepFactor) + Math.Max(0.0R, rules.RowGapCm))
        Dim vStep As Double = Math.Max(0.001, text.SizeV * Math.Max(0.001, rules.OutwardStepFactor))

        ' Each row shifts the base along U by uStep, and each try pushes further out along V in
        ' the NoteSide direction.
        For Each rowIndex As Integer In BuildSignedOffsets(rules.RowsEachDirection)
            For tryIndex As Integer = 0 To rules.AttemptsPerRow - 1
                Dim center As Point2d = CreateAuxPoint(ctx, baseU + uStep * rowIndex, baseV + rules.NoteSide * vStep * tryIndex)
                ' Points that CreateAuxPoint cannot produce are skipped, so a row may yield fewer
                ' slots than AttemptsPerRow.
                If center Is Nothing Then Continue For
                ' The box is axis-aligned on the sheet and centred on the point, using the
                ' unprojected textW and textH.
                Dim box As Box2d = CreateBox(center.X - textW / 2.0R, center.Y - textH / 2.0R, center.X + textW / 2.0R, center.Y + textH / 2.0R)

                result.Add(New VirtualSlot With {
                    .Label = "AUX_" & rules.Name & "_row" & rowIndex.ToString() & "_out" & tryIndex.ToString(),
                    .Kind = ctx.Kind,
                    .TargetBox = box,
                    .Anchor = hole.Center,
                    .ColumnIndex = tryIndex,
                    .RowIndex = rowIndex,
                    .AuxSide = rules.NoteSide,
                    .AddPoint = BuildAuxAddPointForTargetBox(ctx, hole.Center, box, groupInfo)
                })
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Pionowy odpowiednik BuildAuxSheetAngleBaseX: wysokość, na jaką wznosi się odnośnik pod kątem
    ''' LeaderAngleDeg od punktu otworu do kolumny bazowej, ze znakiem AuxUY. Example at 45 degrees:
    ''' a run of 2 gives a rise of 2.
    ''' </summary>
    Private Function BuildAuxSheetAngleBaseY(anchor As Point2d, baseCenterX As Double, ctx As ViewContext) As Double
        Try
            If anchor Is Nothing OrElse ctx Is Nothing Then
                ' With missing inputs the anchor's own Y is returned, or 0 when there is no
                ' anchor; the Catch uses the same fallback.
                Return If(anchor Is Nothing, 0.0R, anchor.Y)
            End If

            ' The horizontal run to the base column becomes a rise at the leader angle, and the
            ' sign of AuxUY sets its direction.
            Dim pathY As Double = DxToDy(Math.Abs(baseCenterX - anchor.X), Math.Abs(_opt.LeaderAngleDeg))
            Dim vSign As Integer = If(ctx.AuxUY >= 0.0R, 1, -1)
            Return anchor.Y + vSign * pathY
        Catch
            Return If(anchor Is Nothing, 0.0R, anchor.Y)
        End Try
    End Function

    ''' <summary>
    ''' Okno slotu musi leżeć po stronie opisu poza widokiem, nie nachodzić na przeszkody arkusza
    ''' ani na okna (i odnośniki) opisów już postawionych w tym widoku.
    ''' </summary>
    Private Function IsVirtualSlotFree(ctx As ViewContext, slot As VirtualSlot, collision As RoboAnnotationCollisionHelper,
                                       localPlacedBoxes As List(Of PlacedBoxInfo), ByRef reason As String, stats As HoleStats) As Boolean
        ' Every rejection fills the ByRef reason and raises exactly one stats counter, so the
        ' caller can log why a slot was skipped.
        If slot Is Nothing OrElse slot.TargetBox Is Nothing Then
            reason = "virtual_slot_null"
            Return False
        End If

        ' Any positive side penalty rejects the slot, which is stricter than the real-note check,
        ' where the penalty may reach FitSideToleranceCm.
        Dim sidePenalty As Double = CalculateSidePenalty(ctx, slot, slot.TargetBox)
        If sidePenalty > 0.0R Then
            reason = "virtual_inside_view | penalty=" & F(sidePenalty)
            stats.VirtualRejectedByView += 1
            Return False
        End If

        If collision IsNot Nothing Then
            Dim score As Double = 0.0R
            Try
                ' An exception from the collision helper leaves the score at 0, so the slot passes
                ' this test.
                score = collision.ObliczWspolczynnikKolizjiBoxa(slot.TargetBox, _opt.VirtualBoxPaddingCm)
            Catch
            End Try
            If score > 0.0R Then
                reason = "virtual_sheet_collision | score=" & F(score)
                stats.VirtualRejectedByCollision += 1
                Return False
            End If
        End If

        ' The slot box is padded by VirtualBoxPaddingCm and each placed box by LocalBoxPaddingCm
        ' before the intersection test.
        Dim box As Box2d = ExpandBox(slot.TargetBox, _opt.VirtualBoxPaddingCm)
        If localPlacedBoxes IsNot Nothing Then
            For Each placed In localPlacedBoxes
                If placed Is Nothing OrElse placed.Box Is Nothing Then Continue For
                If BoxesIntersect(box, ExpandBox(placed.Box, _opt.LocalBoxPaddingCm)) Then
                    reason = "virtual_local_collision | localLabel=" & placed.Label
                    stats.VirtualRejectedByLocal += 1
                    Return False
                End If
            Next

            ' The leader check runs only when a placed-box list exists. It uses the add point
            ' built without group info, so the gap can differ from the real note's.
            If _opt.CheckLeaderCollisions Then
                Dim segments = BuildFallbackLeaderSegmentsForSlot(slot.Anchor, BuildAddPointForSlot(slot, Nothing), slot.TargetBox, slot.Label)
                If LocalLeaderSegmentsHaveCollision(segments, localPlacedBoxes, reason) Then
                    stats.VirtualRejectedByLocal += 1
                    Return False
                End If
            End If
        End If

        Return True
    End Function

#End Region

#Region "REAL NOTE"

    ''' <summary>
    ''' Tworzy prawdziwy opis w wolnym slocie i dosuwa jego tekst do okna slotu (do
    ''' MaxFitIterationsPerSlot kroków). Opis, który po dosunięciu jest po złej stronie widoku, nachodzi
    ''' na przeszkody albo ma kolidujący lub odwrócony odnośnik, jest usuwany; ponowna próba (z
    ''' przesunięciem RealCreateJitterStepCm) tylko dla odrzucenia po złej stronie, gdy tak ustawiono.
    ''' </summary>
    Private Function TryCreateAndFitRealNote(ctx As ViewContext, hole As HoleItem, groupInfo As NoteGroupInfo, slot As VirtualSlot,
                                             collision As RoboAnnotationCollisionHelper, localPlacedBoxes As List(Of PlacedBoxInfo),
                                             label As String, stats As HoleStats) As HoleThreadNote
        If ctx Is Nothing OrElse hole Is Nothing OrElse slot Is Nothing OrElse slot.TargetBox Is Nothing Then Return Nothing

        ' This counts once per slot, not once per attempt.
        stats.RealSlotsTried += 1
        Dim attempts As Integer = Math.Max(1, _opt.RealCreateAttemptsPerSlot)

        For attempt As Integer = 1 To attempts
            Dim note As HoleThreadNote = Nothing
            Dim reason As String = ""

            Try
                Dim addPoint As Point2d = BuildAddPointForSlot(slot, groupInfo)
                ' Each attempt may shift the add point along X only; a jitter of zero leaves it as
                ' built.
                Dim jitter As Double = GetSideViewRealCreateJitterX(ctx.Kind, attempt)
                If jitter <> 0.0R Then addPoint = _tg.CreatePoint2d(addPoint.X + jitter, addPoint.Y)

                note = _sheet.DrawingNotes.HoleThreadNotes.Add(addPoint, hole.Edge, False, Missing.Value)
                ApplyFormat(note, hole.Edge, "REAL_CREATE")
                RefreshDrawing("REAL_CREATE")

                ' Each pass measures the text box, moves the origin by the centre difference and
                ' redraws, stopping within FitToleranceCm. Example: slot centre (5, 3) and text
                ' centre (4.6, 3.2) give dx 0.4 and dy -0.2.
                For iteration As Integer = 1 To Math.Max(1, _opt.MaxFitIterationsPerSlot)
                    Dim current As Box2d = GetTextBox(note)
                    Dim origin As Point2d = GetTextOrigin(note)
                    If current Is Nothing OrElse origin Is Nothing Then Exit For

                    Dim dx As Double = BoxCenterX(slot.TargetBox) - BoxCenterX(current)
                    Dim dy As Double = BoxCenterY(slot.TargetBox) - BoxCenterY(current)
                    If Math.Abs(dx) <= _opt.FitToleranceCm AndAlso Math.Abs(dy) <= _opt.FitToleranceCm Then Exit For

                    stats.RealFitIterations += 1
                    note.Text.Origin = _tg.CreatePoint2d(origin.X + dx, origin.Y + dy)
                    If _opt.UseHideValueWorkaround Then
                        ' Toggling HideValue twice makes Inventor recompute the text range box.
                        note.HideValue = Not note.HideValue
                        note.HideValue = Not note.HideValue
                    End If
                    RefreshDrawing("REAL_FIT")
                Next

                ' The box is read again here because the loop can end right after a move without
                ' measuring again.
                Dim finalBox As Box2d = GetTextBox(note)
                reason = RealNoteRejectReason(ctx, hole, groupInfo, slot, note, finalBox, collision, localPlacedBoxes, label, stats)

                ' On acceptance the note is returned and kept; every other path falls through to
                ' its deletion.
                If reason = "" Then
                    If _opt.EnableVisualDebug AndAlso _opt.DrawRealAcceptedBoxes AndAlso collision IsNot Nothing Then collision.DebugWybranyBox(finalBox)
                    stats.Accepted = True
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogSummary("REAL_ACCEPT", "label=" & label & " | attempt=" & attempt.ToString() & " | finalBox=" & BoxText(finalBox) & " | slot=" & SlotText(slot))
                    End If
                    Return note
                End If

                If _opt.EnableVisualDebug AndAlso _opt.DrawRealRejectedBoxes AndAlso collision IsNot Nothing Then collision.DebugOdrzuconyBox(finalBox)
            Catch ex As Exception
                ' An exception is treated as a rejection, so a partly created note is still
                ' deleted below.
                reason = "real_create_exception:" & ex.Message
            End Try

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogDetail("REAL_REJECT", "label=" & label & " | attempt=" & attempt.ToString() & " | reason=" & reason & " | slot=" & SlotText(slot))
            End If

            Try
                ' Failures while deleting or redrawing are swallowed so the next attempt can still
                ' run.
                If note IsNot Nothing Then note.Delete()
                RefreshDrawing("REAL_REJECT_DELETE")
            Catch
            End Try

            ' With RetryOnlyWrongSideRealRejects set, any other reason, exceptions included, ends
            ' the attempts at once; without it all attempts run.
            If _opt.RetryOnlyWrongSideRealRejects AndAlso Not IsWrongSideRejectReason(reason) Then Exit For
        Next

        ' Returns Nothing once every attempt has been rejected; the slot's counters already record
        ' why.
        Return Nothing
    End Function

    ''' <summary>
    ''' Empty when the created note may stay; otherwise the reason, with the matching counter raised.
    ''' Wrong-side reasons start with the tokens IsWrongSideRejectReason knows.
    ''' </summary>
    Private Function RealNoteRejectReason(ctx As ViewContext, hole As HoleItem, groupInfo As NoteGroupInfo, slot As VirtualSlot,
                                          note As HoleThreadNote, finalBox As Box2d, collision As RoboAnnotationCollisionHelper,
                                          localPlacedBoxes As List(Of PlacedBoxInfo), label As String, stats As HoleStats) As String
        ' Checks run in a fixed order, and the first failure decides both the reason and which
        ' counter rises.
        If finalBox Is Nothing Then
            stats.RealRejectedByFit += 1
            Return "real_text_box_null"
        End If

        ' Only the vertical centre is checked here, against its own tolerance; any horizontal
        ' drift is caught by the side checks below.
        If Math.Abs(BoxCenterY(finalBox) - BoxCenterY(slot.TargetBox)) > _opt.FitCenterYToleranceCm Then
            stats.RealRejectedByFit += 1
            Return "real_text_center_y_off | dy=" & F(BoxCenterY(finalBox) - BoxCenterY(slot.TargetBox))
        End If

        Dim sideReason As String = ""
        Dim sideTol As Double = Math.Max(0.0R, _opt.FitSideToleranceCm)
        Select Case ctx.Kind
            Case SideViewKind.RightView
                ' Example: with LeftX 20, clearance 0.5 and tolerance 0.1, the text's MaxX must
                ' not exceed 19.6.
                If finalBox.MaxPoint.X > ctx.LeftX - _opt.ViewClearanceCm + sideTol Then sideReason = "real_text_not_left_of_view"
            Case SideViewKind.LeftView
                If finalBox.MinPoint.X < ctx.RightX + _opt.ViewClearanceCm - sideTol Then sideReason = "real_text_not_right_of_view"
            Case SideViewKind.TopView, SideViewKind.BottomView
                ' The slot's row sign picks the side to test, so a row-0 slot passes this check.
                If slot.RowIndex > 0 AndAlso finalBox.MinPoint.Y < ctx.TopY + _opt.ViewClearanceCm - sideTol Then sideReason = "real_text_not_above_view"
                If slot.RowIndex < 0 AndAlso finalBox.MaxPoint.Y > ctx.BottomY - _opt.ViewClearanceCm + sideTol Then sideReason = "real_text_not_below_view"
            Case SideViewKind.AuxView
                ' Aux views reuse the slot side penalty but allow it up to sideTol, unlike the
                ' strict virtual check.
                If CalculateSidePenalty(ctx, slot, finalBox) > sideTol Then sideReason = "real_text_aux_wrong_side"
        End Select
        If sideReason <> "" Then
            stats.RealRejectedBySide += 1
            Return sideReason
        End If

        ' The real text is tested with no padding. This call has no local Try, so an exception
        ' becomes the caller's real_create_exception.
        If collision IsNot Nothing AndAlso collision.ObliczWspolczynnikKolizjiBoxa(finalBox, 0.0R) > 0.0R Then
            stats.RealRejectedByCollision += 1
            Return "real_text_sheet_collision"
        End If
        If CalculateLocalBoxCollisionScore(finalBox, localPlacedBoxes) > 0.0R Then
            stats.RealRejectedByCollision += 1
            Return "real_text_local_collision"
        End If

        ' The leader point is recomputed from the final box, not from the add point used to create
        ' the note.
        Dim leaderPoint As Point2d = BuildLeaderPointFromTextBox(hole.Center, finalBox, groupInfo)

        If _opt.RejectBackwardsLeader AndAlso leaderPoint IsNot Nothing AndAlso hole.Center IsNot Nothing Then
            ' The leader must run from the hole towards the note side: its direction against the
            ' outward direction of the slot may not fall below BackwardsLeaderDotTolerance.
            Dim outX As Double = 0.0R, outY As Double = 0.0R
            Select Case ctx.Kind
                Case SideViewKind.RightView : outX = -1.0R
                Case SideViewKind.LeftView : outX = 1.0R
                ' Rows above point up and rows below point down; row 0 gives a zero direction,
                ' which skips the test.
                Case SideViewKind.TopView, SideViewKind.BottomView : outY = Math.Sign(slot.RowIndex)
                Case SideViewKind.AuxView
                    Dim side As Integer = If(slot.AuxSide <> 0, slot.AuxSide, If(ctx.AuxNoteSide >= 0, 1, -1))
                    outX = ctx.AuxVX * side : outY = ctx.AuxVY * side
            End Select
            Dim lx As Double = leaderPoint.X - hole.Center.X, ly As Double = leaderPoint.Y - hole.Center.Y
            Dim len As Double = Math.Sqrt(lx * lx + ly * ly)
            ' The check compares the leader's unit direction with the outward direction. Example:
            ' in a right view a leader of (-1, -1) against (-1, 0) scores about 0.707.
            If len > 0.000001 AndAlso (outX <> 0.0R OrElse outY <> 0.0R) AndAlso (lx * outX + ly * outY) / len < _opt.BackwardsLeaderDotTolerance Then
                stats.RealRejectedByLeader += 1
                Return "real_leader_backwards"
            End If
        End If

        If _opt.CheckLeaderCollisions Then
            ' Segments come from the real note and its final box. On a hit they are drawn for
            ' debugging before the reason is returned.
            Dim segments As List(Of LeaderSegmentInfo) = BuildHoleThreadNoteLeaderSegments(note, finalBox, hole.Center, leaderPoint, label)
            Dim leaderReason As String = ""
            If LocalLeaderSegmentsHaveCollision(segments, localPlacedBoxes, leaderReason) Then
                DebugDrawLeaderSegments(collision, segments, "REAL_REJECT")
                stats.RealRejectedByLeader += 1
                Return leaderReason
            End If
        End If

        Return ""
    End Function

#End Region

End Class
