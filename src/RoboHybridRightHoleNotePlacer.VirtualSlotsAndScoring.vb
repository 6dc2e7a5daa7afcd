' Builds and scores candidate positions ("virtual slots") for hole thread notes around a drawing
' view, and places a fallback note when no collision-free slot exists. The slot builders lay text
' boxes out in a grid of rows and outward offsets beyond the view or aux content limits, with the
' base row set on the leader angle line from the hole centre. The scoring functions give each
' candidate penalties: how far it crosses the view's clearance line, how much it overlaps notes
' already placed locally, and how its predicted leader segments hit placed boxes, placed leaders
' or the collision helper. TryCreateFallbackNote then adds a real note at a chosen candidate's add
' point. All of these read the shared options in _opt, and geometry is created through _tg.
Imports Inventor
Imports System.Reflection

Partial Friend Class RoboHybridRightHoleNotePlacer

#Region "VIRTUAL SLOTS"

    ''' <summary>
    ''' Places a real hole thread note at the candidate's slot even if it collides: add at the
    ''' slot's add point, format, refresh, read the text box back, mark stats accepted. It returns
    ''' Nothing when the candidate or its slot is missing, or when any step throws; in that case a
    ''' note that was already added is deleted, so a failure never leaves a half-placed note on the
    ''' sheet.
    ''' </summary>
    Private Function TryCreateFallbackNote(
    ctx As ViewContext,
    hole As HoleItem,
    groupInfo As NoteGroupInfo,
    candidate As FallbackCandidate,
    collision As RoboAnnotationCollisionHelper,
    label As String,
    stats As HoleStats) As HoleThreadNote

        If candidate Is Nothing OrElse candidate.Slot Is Nothing Then Return Nothing

        ' Declared outside the Try so the Catch block can still reach and delete a note that was
        ' added before a later step failed.
        Dim createdNote As HoleThreadNote = Nothing

        Try
            Dim usedAddPoint As Point2d =
            BuildAddPointForSlot(candidate.Slot, groupInfo)

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("FALLBACK_CREATE",
                "label=" & label &
                " | score=" & F(candidate.Score) &
                " | sidePenalty=" & F(candidate.SidePenalty) &
                " | textScore=" & F(candidate.TextScore) &
                " | leaderScore=" & F(candidate.LeaderScore) &
                " | slotPenalty=" & F(candidate.SlotPenalty) &
                " | addPoint=" & PointText(usedAddPoint) &
                " | slot=" & SlotText(candidate.Slot))
            End If

            ' The note is attached to hole.Edge, and its position comes from the slot's add point,
            ' not from the slot's target box directly.
            createdNote = _sheet.DrawingNotes.HoleThreadNotes.Add(
            usedAddPoint,
            hole.Edge,
            False,
            Missing.Value)

            ApplyFormat(createdNote, hole.Edge, "FALLBACK_CREATE")
            ' ApplyFormat and RefreshDrawing run before GetTextBox, so the box read on the next
            ' line is taken after the formatting step.
            RefreshDrawing("FALLBACK_CREATE")

            Dim finalBox As Box2d = GetTextBox(createdNote)

            ' The debug box is drawn only when both debug options are on and both the helper and
            ' the box exist; a Nothing finalBox skips the drawing but the note is still counted as
            ' accepted.
            If _opt.EnableVisualDebug AndAlso
           _opt.DrawRealAcceptedBoxes AndAlso
           Not collision Is Nothing AndAlso
           Not finalBox Is Nothing Then

                collision.DebugWybranyBox(finalBox)

            End If

            ' Set even though the note may overlap other annotations; the log that follows records
            ' this with reason no_clean_slot_found.
            stats.Accepted = True

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("FALLBACK_ACCEPT_COLLIDING",
                "label=" & label &
                " | finalBox=" & BoxText(finalBox) &
                " | score=" & F(candidate.Score) &
                " | reason=no_clean_slot_found")
            End If

            Return createdNote

        Catch ex As Exception

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("FALLBACK_EXCEPTION",
                "label=" & label &
                " | ex=" & ex.Message)
            End If

            ' The cleanup delete has its own empty Try, so an error while deleting cannot escape
            ' and the method still returns Nothing.
            Try
                If Not createdNote Is Nothing Then
                    createdNote.Delete()
                End If
            Catch
            End Try

            Return Nothing

        End Try

    End Function

#End Region

#Region "BOX GEOMETRY"

    ''' <summary>
    ''' Returns 0 when the box lies wholly on the note side of the view's clearance line, and
    ''' otherwise returns the distance by which the relevant box edge crosses that line. Missing
    ''' input, an unlisted view kind and top/bottom row 0 all get a flat 1.0. Example: RightView,
    ''' LeftX 10, ViewClearanceCm 0.5 gives a limit of 9.5; a box with MaxX 9.8 scores 0.3, and one
    ''' with MaxX 9.2 scores 0.
    ''' </summary>
    Private Function CalculateSidePenalty(
    ctx As ViewContext,
    slot As VirtualSlot,
    box As Box2d) As Double

        If ctx Is Nothing OrElse
       slot Is Nothing OrElse
       box Is Nothing Then

            Return 1.0R

        End If

        Select Case ctx.Kind

            Case SideViewKind.RightView

                If box.MaxPoint.X <= ctx.LeftX - _opt.ViewClearanceCm Then
                    Return 0.0R
                End If

                Return Math.Abs(
                box.MaxPoint.X -
                (ctx.LeftX - _opt.ViewClearanceCm))

            Case SideViewKind.LeftView

                If box.MinPoint.X >= ctx.RightX + _opt.ViewClearanceCm Then
                    Return 0.0R
                End If

                Return Math.Abs(
                ctx.RightX + _opt.ViewClearanceCm -
                box.MinPoint.X)

            Case SideViewKind.TopView,
             SideViewKind.BottomView

                ' For top and bottom views the row sign picks the side: positive rows must sit
                ' above TopY plus clearance, negative rows below BottomY minus clearance, and row
                ' 0 always gets the fixed 1.0.
                If slot.RowIndex > 0 Then

                    If box.MinPoint.Y >= ctx.TopY + _opt.ViewClearanceCm Then
                        Return 0.0R
                    End If

                    Return Math.Abs(
                    ctx.TopY + _opt.ViewClearanceCm -
                    box.MinPoint.Y)

                ElseIf slot.RowIndex < 0 Then

                    If box.MaxPoint.Y <= ctx.BottomY - _opt.ViewClearanceCm Then
                        Return 0.0R
                    End If

                    Return Math.Abs(
                    box.MaxPoint.Y -
                    (ctx.BottomY - _opt.ViewClearanceCm))

                Else

                    Return 1.0R

                End If

            Case SideViewKind.AuxView

                ' With AuxUseSheetPolicy on, the aux view is scored against its content rectangle
                ' in sheet X/Y rather than by projection on the (AuxVX, AuxVY) direction.
                If _opt.AuxUseSheetPolicy Then
                    Return CalculateAuxSheetSidePenalty(ctx, box)
                End If

                ' Both extreme projections of the box onto the (AuxVX, AuxVY) direction are taken;
                ' AuxNoteSide then decides which one must clear the content range
                ' AuxMinV..AuxMaxV.
                Dim minProjection As Double =
                BoxMinProjection(box, ctx.AuxVX, ctx.AuxVY)

                Dim maxProjection As Double =
                BoxMaxProjection(box, ctx.AuxVX, ctx.AuxVY)

                ' An AuxNoteSide of zero counts as the positive side. Example: AuxMaxV 4 and
                ' clearance 0.5 give a limit of 4.5, so a box whose minimum projection is 4.2
                ' scores 0.3.
                If ctx.AuxNoteSide >= 0 Then

                    Dim limit As Double =
                    ctx.AuxMaxV +
                    _opt.ViewClearanceCm

                    If minProjection >= limit Then
                        Return 0.0R
                    End If

                    Return Math.Abs(limit - minProjection)

                Else

                    Dim limit As Double =
                    ctx.AuxMinV -
                    _opt.ViewClearanceCm

                    If maxProjection <= limit Then
                        Return 0.0R
                    End If

                    Return Math.Abs(maxProjection - limit)

                End If

        End Select

        ' Reached only by view kinds that no Case handles.
        Return 1.0R

    End Function

    ''' <summary>
    ''' Applies the same clear-the-line rule against the aux content rectangle, with the side chosen
    ''' by ctx.AuxPolicy. An unmatched policy or any exception yields 1.0. Example, SheetTopLike:
    ''' AuxContentMaxY 12 and clearance 0.5 give a limit of 12.5, so a box with MinY 12.0 scores
    ''' 0.5.
    ''' </summary>
    Private Function CalculateAuxSheetSidePenalty(
        ctx As ViewContext,
        box As Box2d) As Double

        Try

            If ctx Is Nothing OrElse box Is Nothing Then
                Return 1.0R
            End If

            Select Case ctx.AuxPolicy

                Case AuxSheetPolicy.SheetTopLike
                    Dim limit As Double =
                ctx.AuxContentMaxY + _opt.ViewClearanceCm

                    If box.MinPoint.Y >= limit Then Return 0.0R

                    Return Math.Abs(limit - box.MinPoint.Y)

                Case AuxSheetPolicy.SheetBottomLike
                    Dim limit As Double =
                ctx.AuxContentMinY - _opt.ViewClearanceCm

                    If box.MaxPoint.Y <= limit Then Return 0.0R

                    Return Math.Abs(box.MaxPoint.Y - limit)

                Case AuxSheetPolicy.SheetLeftLike
                    Dim limit As Double =
                ctx.AuxContentMinX - _opt.ViewClearanceCm

                    If box.MaxPoint.X <= limit Then Return 0.0R

                    Return Math.Abs(box.MaxPoint.X - limit)

                Case AuxSheetPolicy.SheetRightLike
                    Dim limit As Double =
                ctx.AuxContentMaxX + _opt.ViewClearanceCm

                    If box.MinPoint.X >= limit Then Return 0.0R

                    Return Math.Abs(limit - box.MinPoint.X)

            End Select

            Return 1.0R

        Catch
            Return 1.0R
        End Try

    End Function

#End Region

#Region "LOCAL COLLISION SCORING"

    ''' <summary>
    ''' Adds up, over every locally placed box, the share of the padded candidate's area that box
    ''' covers. Padding by LocalBoxPaddingCm makes near-touches count as overlap. Each term is
    ''' relative to the padded candidate, so overlaps with several boxes can sum past 1. A Nothing
    ''' candidate scores 1.0, and an empty or Nothing list scores 0.
    ''' </summary>
    Private Function CalculateLocalBoxCollisionScore(
        candidateBox As Box2d,
        localPlacedBoxes As List(Of PlacedBoxInfo)) As Double

        If candidateBox Is Nothing Then Return 1.0R
        If localPlacedBoxes Is Nothing OrElse localPlacedBoxes.Count = 0 Then
            Return 0.0R
        End If

        Dim totalPenalty As Double = 0.0R
        Dim expandedBox As Box2d =
            ExpandBox(candidateBox, _opt.LocalBoxPaddingCm)

        For Each other As PlacedBoxInfo In localPlacedBoxes

            ' Entries without a box add nothing here, even if they carry leader segments.
            If other Is Nothing OrElse other.Box Is Nothing Then Continue For

            totalPenalty +=
                BoxOverlapRatio(expandedBox, other.Box)

        Next

        Return totalPenalty

    End Function

    ''' <summary>
    ''' Checks each candidate leader segment against each placed note. It adds 2 if the segment
    ''' crosses the placed text box (widened by LeaderThicknessCm) and 5 for each placed leader
    ''' segment it crosses. A placed segment that is not crossed but is closer than minDistance adds
    ''' a proximity term between 0 and 1. Crossing another leader is therefore the costliest case.
    ''' </summary>
    Private Function CalculateLocalLeaderCollisionScore(
        candidateSegments As List(Of LeaderSegmentInfo),
        localPlacedBoxes As List(Of PlacedBoxInfo)) As Double

        If candidateSegments Is Nothing OrElse candidateSegments.Count = 0 Then
            Return 0.0R
        End If

        If localPlacedBoxes Is Nothing OrElse localPlacedBoxes.Count = 0 Then
            Return 0.0R
        End If

        Dim totalPenalty As Double = 0.0R

        For Each candidate As LeaderSegmentInfo In candidateSegments

            If candidate Is Nothing OrElse
               candidate.A Is Nothing OrElse
               candidate.B Is Nothing Then
                Continue For
            End If

            For Each placed As PlacedBoxInfo In localPlacedBoxes

                If placed Is Nothing Then Continue For

                If Not placed.Box Is Nothing Then

                    If SegmentIntersectsBox(
                    candidate.A,
                    candidate.B,
                    placed.Box,
                    _opt.LeaderThicknessCm) Then

                        totalPenalty += 2.0R

                    End If

                End If

                If Not placed.LeaderSegments Is Nothing Then

                    For Each placedSegment As LeaderSegmentInfo In
                        placed.LeaderSegments

                        If placedSegment Is Nothing OrElse
                           placedSegment.A Is Nothing OrElse
                           placedSegment.B Is Nothing Then
                            Continue For
                        End If

                        If SegmentsIntersectWithTolerance(
                        candidate.A,
                        candidate.B,
                        placedSegment.A,
                        placedSegment.B,
                        _opt.LeaderThicknessCm) Then

                            totalPenalty += 5.0R

                        Else

                            ' minDistance never drops below 0.05; for example a thickness of 0.02
                            ' gives max(0.04, 0.05) = 0.05.
                            Dim minDistance As Double =
                            Math.Max(
                            _opt.LeaderThicknessCm * 2.0R,
                            0.05R)

                            Dim dist As Double =
                            DistanceSegmentToSegment(
                            candidate.A,
                            candidate.B,
                            placedSegment.A,
                            placedSegment.B)

                            ' The proximity term ramps linearly: with minDistance 0.05, a gap of
                            ' 0.02 adds (0.05 - 0.02) / 0.05 = 0.6. Gaps at or above minDistance
                            ' add nothing, and the Double.MaxValue from a failed distance call
                            ' never triggers it.
                            If dist < minDistance Then

                                totalPenalty +=
                                (minDistance - dist) / minDistance

                            End If

                        End If

                    Next

                End If

            Next

        Next

        Return totalPenalty

    End Function

    ''' <summary>
    ''' Asks the collision helper through CzyLeaderOpisuMaKolizje about each valid candidate segment
    ''' and adds 3 for each flagged one. A Nothing helper or an empty segment list scores 0.
    ''' </summary>
    Private Function CalculateGlobalLeaderCollisionScore(
        candidateSegments As List(Of LeaderSegmentInfo),
        collision As RoboAnnotationCollisionHelper) As Double

        If candidateSegments Is Nothing OrElse
           candidateSegments.Count = 0 Then

            Return 0.0R

        End If

        If collision Is Nothing Then

            Return 0.0R

        End If

        Dim totalPenalty As Double = 0.0R

        For Each segment As LeaderSegmentInfo In candidateSegments

            If segment Is Nothing OrElse
           segment.A Is Nothing OrElse
           segment.B Is Nothing Then

                Continue For

            End If

            Try

                If collision.CzyLeaderOpisuMaKolizje(
                segment.A,
                segment.B,
                _opt.LeaderThicknessCm) Then

                    totalPenalty += 3.0R

                End If

            Catch

                ' A segment whose check throws adds 1 rather than 3, so a check that cannot run is
                ' penalised lightly instead of ignored.
                totalPenalty += 1.0R

            End Try

        Next

        Return totalPenalty

    End Function

#End Region

#Region "LEADERS"

    ''' <summary>
    ''' Predicts the leader as two segments: a short stub from the text-side attach point to a knee,
    ''' then a diagonal from the knee to the anchor. Any missing input, a missing _tg, a helper
    ''' returning Nothing or an exception gives back the list built so far, which is empty in each
    ''' of those early cases. It never returns Nothing, so callers can always loop over the result.
    ''' </summary>
    Private Function BuildFallbackLeaderSegmentsForSlot(
    anchor As Point2d,
    addPoint As Point2d,
    textBox As Box2d,
    label As String) As List(Of LeaderSegmentInfo)

        Dim result As New List(Of LeaderSegmentInfo)

        Try

            If anchor Is Nothing OrElse
           textBox Is Nothing Then

                Return result

            End If

            If _tg Is Nothing Then
                Return result
            End If

            Dim textSidePoint As Point2d =
            BuildTextSideAttachPoint(textBox, addPoint, addPoint)

            If textSidePoint Is Nothing Then
                Return result
            End If

            Dim kneePoint As Point2d =
            BuildLeaderKneePoint(textBox, textSidePoint, addPoint)

            If kneePoint Is Nothing Then
                Return result
            End If

            ' Segments go through AddLeaderSegmentIfValid, so the list can end up with fewer than
            ' two entries even when both points were built.
            AddLeaderSegmentIfValid(
            result,
            label,
            "fallback_text_stub",
            textSidePoint,
            kneePoint)

            AddLeaderSegmentIfValid(
            result,
            label,
            "fallback_diagonal",
            kneePoint,
            anchor)

            Return result

        Catch

            Return result

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when the segments cross. Otherwise it returns the smallest of the four
    ''' endpoint-to-segment distances, which for two non-crossing segments in a plane is their true
    ''' minimum distance. Nothing input or an exception returns Double.MaxValue, so callers treat
    ''' the pair as far apart.
    ''' </summary>
    Private Function DistanceSegmentToSegment(
    a As Point2d,
    b As Point2d,
    c As Point2d,
    d As Point2d) As Double

        Try

            If a Is Nothing OrElse
               b Is Nothing OrElse
               c Is Nothing OrElse
               d Is Nothing Then

                Return Double.MaxValue

            End If

            ' The crossing test must come first: crossing segments can have every endpoint well
            ' away from the other segment, and the four distances alone would miss that.
            If SegmentsIntersect(a, b, c, d) Then
                Return 0.0R
            End If

            Dim d1 As Double = DistancePointToSegment(a, c, d)
            Dim d2 As Double = DistancePointToSegment(b, c, d)
            Dim d3 As Double = DistancePointToSegment(c, a, b)
            Dim d4 As Double = DistancePointToSegment(d, a, b)

            Return Math.Min(
            Math.Min(d1, d2),
            Math.Min(d3, d4))

        Catch

            Return Double.MaxValue

        End Try

    End Function


    ''' <summary>
    ''' Builds the axis-aligned bounds of a segment, grown by expand on all four sides; the order of
    ''' a and b does not matter. Example: a (1,3), b (4,2), expand 0.1 gives (0.9, 1.9) to (4.1,
    ''' 3.1). It returns Nothing when _tg is unavailable.
    ''' </summary>
    Private Function CreateSegmentBox(
    a As Point2d,
    b As Point2d,
    expand As Double) As Box2d

        If a Is Nothing OrElse
           b Is Nothing OrElse
           _tg Is Nothing Then

            Return Nothing

        End If

        Dim minX As Double =
        Math.Min(a.X, b.X) - expand

        Dim maxX As Double =
        Math.Max(a.X, b.X) + expand

        Dim minY As Double =
        Math.Min(a.Y, b.Y) - expand

        Dim maxY As Double =
        Math.Max(a.Y, b.Y) + expand

        Return CreateBox(minX, minY, maxX, maxY)

    End Function

#End Region

#Region "COLLISION SCORES"

    ''' <summary>
    ''' Divides the intersection area by the area of a alone, so the ratio is asymmetric: a small
    ''' box a lying fully inside a large b scores 1. Example: a (0,0)-(2,1) and b (1,0)-(3,1)
    ''' intersect in 1×1, giving 1 / 2 = 0.5.
    ''' </summary>
    Private Function BoxOverlapRatio(
        a As Box2d,
        b As Box2d) As Double

        If a Is Nothing OrElse
           b Is Nothing Then
            Return 0.0R
        End If

        Dim ix1 As Double =
            Math.Max(a.MinPoint.X, b.MinPoint.X)

        Dim ix2 As Double =
            Math.Min(a.MaxPoint.X, b.MaxPoint.X)

        Dim iy1 As Double =
            Math.Max(a.MinPoint.Y, b.MinPoint.Y)

        Dim iy2 As Double =
            Math.Min(a.MaxPoint.Y, b.MaxPoint.Y)

        Dim w As Double = ix2 - ix1
        Dim h As Double = iy2 - iy1

        ' Boxes that only touch along an edge have zero width or height here and count as no
        ' overlap.
        If w <= 0.0R OrElse h <= 0.0R Then
            Return 0.0R
        End If

        Dim overlapArea As Double = w * h

        ' The 1e-7 floor prevents division by zero when a is degenerate.
        Dim area As Double =
            Math.Max(
                0.0000001R,
                BoxWidth(a) * BoxHeight(a))

        Return overlapArea / area

    End Function

#End Region

#Region "SIDE VIEW SLOTS"

    ''' <summary>
    ''' Picks the slot builder for the view kind. Left and right views anchor on hole.Center; a
    ''' Nothing ctx or hole, or an unlisted kind, returns an empty list.
    ''' </summary>
    Private Function BuildVirtualSlotsForView(
    ctx As ViewContext,
    hole As HoleItem,
    textW As Double,
    textH As Double,
    groupInfo As NoteGroupInfo) As List(Of VirtualSlot)

        If ctx Is Nothing OrElse hole Is Nothing Then
            Return New List(Of VirtualSlot)()
        End If

        Select Case ctx.Kind

            Case SideViewKind.RightView,
             SideViewKind.LeftView

                Return BuildSideViewVirtualSlots(
                ctx,
                hole.Center,
                textW,
                textH,
                groupInfo)

            Case SideViewKind.TopView,
             SideViewKind.BottomView

                Return BuildTopBottomViewVirtualSlots(ctx, hole, textW, textH, groupInfo)

            Case SideViewKind.AuxView

                Return BuildAuxViewVirtualSlots(ctx, hole, textW, textH, groupInfo)

        End Select

        Return New List(Of VirtualSlot)()

    End Function

    ''' <summary>
    ''' Builds a grid of candidate text boxes beside a left or right view: rows spaced by yStep,
    ''' columns pushed outward from baseTextBoxX by the horizontal offsets. The base row's centre is
    ''' shifted from anchor.Y by DxToDy of the horizontal distance at LeaderAngleDeg, so it follows
    ''' the angled leader line. All columns of one row are added before the next row, so the list
    ''' follows BuildSideRowOrder. These slots leave AddPoint unset, unlike the aux sheet builders
    ''' below.
    ''' </summary>
    Private Function BuildSideViewVirtualSlots(
    ctx As ViewContext,
    anchor As Point2d,
    textW As Double,
    textH As Double,
    groupInfo As NoteGroupInfo) As List(Of VirtualSlot)

        Dim result As New List(Of VirtualSlot)

        If ctx Is Nothing OrElse anchor Is Nothing Then
            Return result
        End If

        ' Non-positive measured sizes are replaced by the option defaults, so a note that could
        ' not be measured still gets a full-size box.
        If textW <= 0.0R Then
            textW = _opt.DefaultTextWidthCm
        End If

        If textH <= 0.0R Then
            textH = _opt.DefaultTextHeightCm
        End If

        Dim addPointToTextGapX As Double = 0.0R

        ' The gap is clamped at 0 and stays 0 when there is no group info.
        If Not groupInfo Is Nothing Then

            addPointToTextGapX =
            Math.Max(
            0.0R,
            groupInfo.AddPointToTextNearEdgeGapX)

        End If

        Dim sideSign As Integer
        Dim prefix As String
        Dim baseTextBoxX As Double

        ' For RightView the notes go left of the view (sideSign -1), and for LeftView to the right
        ' (+1); any other kind returns an empty list.
        Select Case ctx.Kind

            Case SideViewKind.RightView
                sideSign = -1
                prefix = "RIGHT_"

                '——— x textbox jest powiązane z ctx.LeftX
                baseTextBoxX =
                ctx.LeftX -
                _opt.ViewClearanceCm -
                _opt.SideOffsetCm

            Case SideViewKind.LeftView
                sideSign = 1
                prefix = "LEFT_"

                '——— x textbox jest powiązane z ctx.RightX
                baseTextBoxX =
                ctx.RightX +
                _opt.ViewClearanceCm +
                _opt.SideOffsetCm

            Case Else
                Return result

        End Select

        'odległość c1 = jedna wartość na cały przypadek, wyliczana z x targetu
        Dim baseDx As Double =
        Math.Abs(baseTextBoxX - anchor.X)

        'y textbox jest powiązane z anchor.y (layout kątowy)
        Dim baseCenterY As Double =
        anchor.Y + DxToDy(
        baseDx,
        _opt.LeaderAngleDeg)

        ' Worked example: textH 0.5, factor 1.2 and gap 0.1 give 0.5 × 1.2 + 0.1 = 0.7, which is
        ' raised to SideRowStepMinCm if that is larger. The factor floor of 0.001 keeps the step
        ' positive.
        Dim yStep As Double =
        Math.Max(
        _opt.SideRowStepMinCm,
        textH * Math.Max(
            0.001,
            _opt.SideRowStepFactor) +
        Math.Max(0.0R, _opt.SideRowGapCm))

        Dim rowOrder As List(Of Integer) =
        BuildSideRowOrder(
        _opt.SideRowsEachDirection)

        'stała pozioma siatka: x textbox to tylko przesunięcie od baseTextBoxX
        Dim horizontalOutwardOffsets As List(Of Double) =
        BuildSideHorizontalOutwardOffsets(textW)

        For Each rowIndex As Integer In rowOrder

            ' A negative row index puts the row below the base row by the same step.
            Dim centerY As Double =
            baseCenterY +
            yStep * rowIndex

            Dim minY As Double =
            centerY - textH / 2.0R

            Dim maxY As Double =
            centerY + textH / 2.0R

            For tryIndex As Integer = 0 To horizontalOutwardOffsets.Count - 1

                Dim outwardDistance As Double =
                horizontalOutwardOffsets(tryIndex)

                'oś pozioma układu wychodzi ciągle z baseTextBoxX
                Dim textBoxAnchorX As Double =
                baseTextBoxX +
                sideSign * outwardDistance

                Dim textBoxMinX As Double
                Dim textBoxMaxX As Double

                ' RightView pins the box's right edge and LeftView its left edge. Example: LeftX
                ' 10, clearance 0.5 and SideOffsetCm 1 give baseTextBoxX 8.5; an outward offset of
                ' 0.4 moves it to 8.1, and a gap of 0.2 plus AddPointOffsetFromTargetMaxX 0.3
                ' gives MaxX 7.6 and MinX 7.6 - textW.
                If ctx.Kind = SideViewKind.RightView Then

                    'RIGHT: wyrównanie do prawej krawędzi
                    'prawa krawędź textbox jest powiązana z textBoxAnchorX
                    textBoxMaxX =
                    textBoxAnchorX -
                    addPointToTextGapX -
                    _opt.AddPointOffsetFromTargetMaxX

                    textBoxMinX =
                    textBoxMaxX - textW

                Else

                    'LEFT: wyrównanie do lewej krawędzi
                    'lewa krawędź textbox jest powiązana z textBoxAnchorX
                    textBoxMinX =
                    textBoxAnchorX +
                    addPointToTextGapX +
                    _opt.AddPointOffsetFromTargetMaxX

                    textBoxMaxX =
                    textBoxMinX + textW

                End If

                Dim box As Box2d =
                CreateBox(
                textBoxMinX,
                minY,
                textBoxMaxX,
                maxY)

                ' The label records row, column and outward offset, and RowIndex and ColumnIndex
                ' are stored too for later scoring and logging.
                result.Add(
                New VirtualSlot With {
                .Label = prefix &
                    "row" & rowIndex.ToString() &
                    "_xTry" & tryIndex.ToString() &
                    "_out" & F(outwardDistance),
                .Kind = ctx.Kind,
                .TargetBox = box,
                .Anchor = anchor,
                .ColumnIndex = tryIndex,
                .RowIndex = rowIndex
                })

            Next

        Next

        Return result

    End Function

#End Region

    ''' <summary>
    ''' After the ctx check, every aux view is handed to the oriented UV builder.
    ''' </summary>
    Private Function BuildAuxViewVirtualSlots(
    ctx As ViewContext,
    hole As HoleItem,
    textW As Double,
    textH As Double,
    groupInfo As NoteGroupInfo) As List(Of VirtualSlot)

        If ctx Is Nothing Then
            Return New List(Of VirtualSlot)()
        End If

        Return BuildAuxViewVirtualSlots_OrientedUv(ctx, hole, textW, textH, groupInfo)

    End Function


    ''' <summary>
    ''' Builds aux slots for the top-like and bottom-like policies. Rows step sideways in X, and the
    ''' outward attempts push the box vertically away from the content. The base centre Y is offset
    ''' from the content edge by clearance, AuxOffsetCm and half the text height, so the box edge
    ''' itself clears the content. Example: AuxContentMaxY 12, clearance 0.5, offset 1 and textH 0.6
    ''' give a centre of 13.8 and MinY 13.5.
    ''' </summary>
    Private Function BuildAuxSheetTopBottomVirtualSlots(
    ctx As ViewContext,
    hole As HoleItem,
    textW As Double,
    textH As Double,
    groupInfo As NoteGroupInfo) As List(Of VirtualSlot)

        Dim result As New List(Of VirtualSlot)

        If ctx Is Nothing OrElse hole Is Nothing OrElse hole.Center Is Nothing Then
            Return result
        End If

        If textW <= 0.0R Then textW = _opt.DefaultTextWidthCm
        If textH <= 0.0R Then textH = _opt.DefaultTextHeightCm

        'AuxSheetTopLike: notatki powyżej kontentu
        'AuxSheetBottomLike: notatki poniżej kontentu
        Dim sideY As Integer =
        If(ctx.AuxPolicy = AuxSheetPolicy.SheetTopLike, 1, -1)

        'odległość c2 = jedna wartość na cały przypadek, liczona od pionowego ramienia wycinka
        'uwzględnia: najbardziej wysunięty punkt kontentu AUX + X_VIEW_CLEARANCE_CM + Y_AUX_OFFSET_CM
        Dim baseCenterY As Double
        If sideY > 0 Then
            baseCenterY =
            ctx.AuxContentMaxY +
            _opt.ViewClearanceCm +
            _opt.AuxOffsetCm +
            textH / 2.0R
        Else
            baseCenterY =
            ctx.AuxContentMinY -
            _opt.ViewClearanceCm -
            _opt.AuxOffsetCm -
            textH / 2.0R
        End If

        Dim rowOrder As List(Of Integer) =
        BuildSideRowOrder(_opt.AuxRowsEachDirection)

        ' The step is based on textW because these rows advance horizontally. Example: textW 3,
        ' factor 1.1 and gap 0.2 give 3.5, unless AuxSheetRowStepMinCm is larger.
        Dim xStep As Double =
        Math.Max(
            _opt.AuxSheetRowStepMinCm,
            textW * Math.Max(0.001, _opt.AuxSheetRowStepFactor) +
            Math.Max(0.0R, _opt.AuxSheetRowGapCm))

        Dim outwardOffsets As List(Of Double) =
        BuildAuxSheetOutwardOffsets(textH)

        ' The base X sits where a leader at LeaderAngleDeg from the hole centre reaches
        ' baseCenterY, so row 0 starts on the angle line.
        Dim baseCenterX As Double =
        BuildAuxSheetAngleBaseX(hole.Center, baseCenterY, ctx)

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogTrace(
            "AUX_SHEET_SLOT_PARAMS",
            "policy=" & ctx.AuxPolicy.ToString() &
            " | hole=" & hole.GroupKey &
            " | center=" & PointText(hole.Center) &
            " | sideY=" & sideY.ToString() &
            " | baseAngleX=" & F(baseCenterX) &
            " | baseCenterY=" & F(baseCenterY) &
            " | rowStepX=" & F(xStep) &
            " | contentX=(" & F(ctx.AuxContentMinX) & "," & F(ctx.AuxContentMaxX) & ")" &
            " | contentY=(" & F(ctx.AuxContentMinY) & "," & F(ctx.AuxContentMaxY) & ")")
        End If

        For Each rowIndex As Integer In rowOrder

            Dim rowAngleX As Double =
            baseCenterX + xStep * rowIndex

            For tryIndex As Integer = 0 To outwardOffsets.Count - 1

                Dim outwardAmount As Double =
                outwardOffsets(tryIndex)

                'pionowy ruch czytania skośnej linii na stronę notatki
                Dim centerY As Double =
                baseCenterY +
                sideY * outwardAmount

                Dim minX As Double =
                rowAngleX - textW / 2.0R

                Dim maxX As Double =
                rowAngleX + textW / 2.0R

                Dim minY As Double =
                centerY - textH / 2.0R

                Dim maxY As Double =
                centerY + textH / 2.0R

                Dim box As Box2d =
                CreateBox(minX, minY, maxX, maxY)

                Dim addPoint As Point2d =
                BuildAuxAddPointForTargetBox(
                ctx,
                hole.Center,
                box,
                groupInfo)

                ' When no add point can be derived for the box, the box centre is used so every
                ' aux slot carries an AddPoint.
                If addPoint Is Nothing Then
                    addPoint = _tg.CreatePoint2d(rowAngleX, centerY)
                End If

                result.Add(
                New VirtualSlot With {
                .Label = "AUX_" & ctx.AuxPolicy.ToString() &
                    "_row" & rowIndex.ToString() &
                    "_out" & tryIndex.ToString() &
                    "_dy" & F(outwardAmount),
                .Kind = ctx.Kind,
                .TargetBox = box,
                .Anchor = hole.Center,
                .ColumnIndex = tryIndex,
                .RowIndex = rowIndex,
                .AddPoint = addPoint
                })

            Next

        Next

        Return result

    End Function


    ''' <summary>
    ''' Mirrors the top/bottom builder for the left-like and right-like policies. Rows step
    ''' vertically by a step based on textH, and outward attempts push horizontally by steps based
    ''' on textW. The base centre X clears the content edge by clearance, AuxOffsetCm and half the
    ''' text width.
    ''' </summary>
    Private Function BuildAuxSheetSideVirtualSlots(
    ctx As ViewContext,
    hole As HoleItem,
    textW As Double,
    textH As Double,
    groupInfo As NoteGroupInfo) As List(Of VirtualSlot)

        Dim result As New List(Of VirtualSlot)

        If ctx Is Nothing OrElse hole Is Nothing OrElse hole.Center Is Nothing Then
            Return result
        End If

        If textW <= 0.0R Then textW = _opt.DefaultTextWidthCm
        If textH <= 0.0R Then textH = _opt.DefaultTextHeightCm

        'AuxSheetRightLike: notatki po prawej od kontentu
        'AuxSheetLeftLike: notatki po lewej od kontentu
        Dim sideX As Integer =
        If(ctx.AuxPolicy = AuxSheetPolicy.SheetRightLike, 1, -1)

        'odległość c2 = jedna wartość na cały przypadek, liczona od poziomego ramienia wycinka
        'uwzględnia: najbardziej wysunięty punkt kontentu AUX + X_VIEW_CLEARANCE_CM + X_AUX_OFFSET_CM
        Dim baseCenterX As Double
        If sideX > 0 Then
            baseCenterX =
            ctx.AuxContentMaxX +
            _opt.ViewClearanceCm +
            _opt.AuxOffsetCm +
            textW / 2.0R
        Else
            baseCenterX =
            ctx.AuxContentMinX -
            _opt.ViewClearanceCm -
            _opt.AuxOffsetCm -
            textW / 2.0R
        End If

        Dim rowOrder As List(Of Integer) =
        BuildSideRowOrder(_opt.AuxRowsEachDirection)

        Dim yStep As Double =
        Math.Max(
            _opt.AuxSheetRowStepMinCm,
            textH * Math.Max(0.001, _opt.AuxSheetRowStepFactor) +
            Math.Max(0.0R, _opt.AuxSheetRowGapCm))

        'ruch poziomy czytania skośnej linii na stronę notatki
        Dim outwardOffsets As List(Of Double) =
        BuildAuxSheetOutwardOffsets(textW)

        'start skosu = pionowy górny-dolny środek textboxa, liczony od anchor.y pod kątem prowadzenia
        Dim baseCenterY As Double =
        BuildAuxSheetAngleBaseY(hole.Center, baseCenterX, ctx)

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogTrace(
            "AUX_SHEET_SLOT_PARAMS",
            "policy=" & ctx.AuxPolicy.ToString() &
            " | hole=" & hole.GroupKey &
            " | center=" & PointText(hole.Center) &
            " | sideX=" & sideX.ToString() &
            " | baseCenterX=" & F(baseCenterX) &
            " | baseAngleY=" & F(baseCenterY) &
            " | rowStepY=" & F(yStep) &
            " | contentX=(" & F(ctx.AuxContentMinX) & "," & F(ctx.AuxContentMaxX) & ")" &
            " | contentY=(" & F(ctx.AuxContentMinY) & "," & F(ctx.AuxContentMaxY) & ")")
        End If

        For Each rowIndex As Integer In rowOrder

            Dim rowAngleY As Double =
            baseCenterY + yStep * rowIndex

            For tryIndex As Integer = 0 To outwardOffsets.Count - 1

                Dim outwardAmount As Double =
                outwardOffsets(tryIndex)

                'poziomy ruch czytania skośnej linii na stronę notatki
                Dim centerX As Double =
                baseCenterX +
                sideX * outwardAmount

                Dim minX As Double =
                centerX - textW / 2.0R

                Dim maxX As Double =
                centerX + textW / 2.0R

                Dim minY As Double =
                rowAngleY - textH / 2.0R

                Dim maxY As Double =
                rowAngleY + textH / 2.0R

                Dim box As Box2d =
                CreateBox(minX, minY, maxX, maxY)

                Dim addPoint As Point2d =
                BuildAuxAddPointForTargetBox(
                ctx,
                hole.Center,
                box,
                groupInfo)

                ' As in the top/bottom builder, the box centre stands in when no add point is
                ' derived.
                If addPoint Is Nothing Then
                    addPoint = _tg.CreatePoint2d(centerX, rowAngleY)
                End If

                result.Add(
                New VirtualSlot With {
                .Label = "AUX_" & ctx.AuxPolicy.ToString() &
                    "_row" & rowIndex.ToString() &
                    "_out" & tryIndex.ToString() &
                    "_dx" & F(outwardAmount),
                .Kind = ctx.Kind,
                .TargetBox = box,
                .Anchor = hole.Center,
                .ColumnIndex = tryIndex,
                .RowIndex = rowIndex,
                .AddPoint = addPoint
                })

            Next

        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns attempts offsets 0, step, 2×step and so on, so the first attempt in each row is
    ''' always the unshifted base position. There is always at least one attempt, and the step is at
    ''' least 0.001. Example: baseSize 0.6, factor 0.5 and 3 attempts give 0, 0.3 and 0.6.
    ''' </summary>
    Private Function BuildAuxSheetOutwardOffsets(
    baseSize As Double) As List(Of Double)

        Dim result As New List(Of Double)

        Dim attempts As Integer =
        Math.Max(1, _opt.AuxSheetOutwardAttemptsPerRow)

        Dim [step] As Double =
        Math.Max(
            0.001,
            baseSize * Math.Max(0.001, _opt.AuxSheetOutwardStepFactor))

        For i As Integer = 0 To attempts - 1
            result.Add([step] * i)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Gives the X reached by a leader rising from the anchor at |LeaderAngleDeg| to baseCenterY:
    ''' the run is |dy| / tan(angle), and its direction follows the sign of AuxUX, with 0 taken as
    ''' positive. Example: 45°, anchor (5, 10) and baseCenterY 13.8 give 5 + 3.8 = 8.8. A Nothing
    ''' anchor returns 0, and a Nothing ctx returns anchor.X.
    ''' </summary>
    Private Function BuildAuxSheetAngleBaseX(
        anchor As Point2d,
        baseCenterY As Double,
        ctx As ViewContext) As Double

        Try

            If anchor Is Nothing OrElse ctx Is Nothing Then
                Return If(anchor Is Nothing, 0.0R, anchor.X)
            End If

            Dim angleRad As Double =
            Math.Abs(_opt.LeaderAngleDeg) * Math.PI / 180.0R

            Dim tanAngle As Double =
            Math.Tan(angleRad)

            ' A near-zero tangent means an angle close to 0° or 180°, where the division would
            ' blow up, so the anchor X is used. Near 90° the run shrinks towards 0 and the result
            ' also lands close to anchor.X.
            If Math.Abs(tanAngle) < 0.0001R Then
                Return anchor.X
            End If

            Dim pathY As Double =
            Math.Abs(baseCenterY - anchor.Y)

            Dim pathX As Double =
            pathY / tanAngle

            'x = y / tan(kąt)
            Dim uSign As Integer =
            If(ctx.AuxUX >= 0.0R, 1, -1)

            Return anchor.X + uSign * pathX

        Catch

            Return If(anchor Is Nothing, 0.0R, anchor.X)

        End Try

    End Function

End Class
