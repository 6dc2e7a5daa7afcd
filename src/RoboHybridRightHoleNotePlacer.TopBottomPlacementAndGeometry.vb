' Sets note-side preferences for holes that stack along a shared coordinate in top, bottom and
' auxiliary views, and supplies the 2D geometry tests used to check leader and text collisions.
' The two placement methods reset per-hole flags, group holes whose position on one axis matches
' within a tolerance, sort each group along the other axis, and send the lower half to side -1 and
' the rest to +1. BuildLeaderPointFromTextBox, LocalLeaderHasCollision and the segment helpers
' share the _tg geometry factory and the _opt settings. Text helpers format numbers with the
' invariant culture for the log, and LogDetail and LogTrace filter by _opt.LogLevel before LogRaw
' writes through RoboLog.
Option Strict On
Option Explicit On

Imports Inventor
Imports System.Globalization
Imports System.Linq

Partial Friend Class RoboHybridRightHoleNotePlacer

''' <summary>
''' Groups auxiliary-view holes by their projection on the view's U axis and splits each group of
''' two or more by V projection. Bucket membership compares against a running mean, so it depends on
''' input order. Example with tol 0.1 and U values 1.0, 1.05, 1.2: 1.0 opens a bucket, 1.05 joins
''' and moves the mean to 1.025, and 1.2 is 0.175 away, so it opens a new bucket.
''' </summary>
Private Sub ApplyAuxTopBottomPreferredPlacement(ctx As ViewContext, holes As List(Of HoleItem))
    Try
        If ctx Is Nothing OrElse holes Is Nothing Then Exit Sub
        If ctx.Kind <> SideViewKind.AuxView Then Exit Sub
        If Not _opt.AuxTopBottomSplitSameUStacks Then Exit Sub
        ' Only sheet-top-like and sheet-bottom-like auxiliary policies are split. The early exits
        ' above come before the reset, so they leave earlier flag values untouched.
        If ctx.AuxPolicy <> AuxSheetPolicy.SheetTopLike AndAlso ctx.AuxPolicy <> AuxSheetPolicy.SheetBottomLike Then Exit Sub

        For Each h In holes
            If h Is Nothing Then Continue For
            ' The reset runs before grouping, so holes in single-item buckets or with no center
            ' end with side 0 and no stack flag.
            h.AuxPreferredNoteSide = 0
            h.AuxHasUvStack = False
        Next

        ' The tolerance is floored at 0.0001 rather than disabled, so a zero or negative option
        ' still groups holes that nearly coincide.
        Dim tol As Double = Math.Max(0.0001, _opt.AuxTopBottomSameUToleranceCm)
        Dim buckets As New List(Of AuxUStackBucket)()

        For Each h In holes
            If h Is Nothing OrElse h.Center Is Nothing Then Continue For

            Dim u As Double = ProjectOnAxis(h.Center, ctx.AuxUX, ctx.AuxUY)
            Dim b As AuxUStackBucket = Nothing

            For Each x In buckets
                If Math.Abs(u - x.RepresentativeU) <= tol Then
                    b = x
                    Exit For
                End If
            Next

            If b Is Nothing Then
                b = New AuxUStackBucket() With {.RepresentativeU = u}
                buckets.Add(b)
            Else
                Dim n0 As Integer = b.Items.Count
                ' Incremental mean: with n0 items already at mean m, the new mean is (m*n0 +
                ' u)/(n0+1).
                b.RepresentativeU = ((b.RepresentativeU * n0) + u) / (n0 + 1)
            End If

            b.Items.Add(h)
        Next

        For Each b In buckets
            If b Is Nothing OrElse b.Items.Count < 2 Then Continue For

            ' Ascending V order, so index 0 is the hole with the lowest V projection.
            b.Items.Sort(Function(p, q)
                             Dim vpP As Double = ProjectOnAxis(p.Center, ctx.AuxVX, ctx.AuxVY)
                             Dim vpQ As Double = ProjectOnAxis(q.Center, ctx.AuxVX, ctx.AuxVY)
                             Return vpP.CompareTo(vpQ)
                         End Function)

            ' Floor of half the count, so 2 items give 1, 3 give 1 and 5 give 2. The lower-V part
            ' therefore never outnumbers the rest.
            Dim splitIndex As Integer = CInt(Math.Floor(b.Items.Count / 2.0))
            If splitIndex < 1 Then splitIndex = 1

            For i As Integer = 0 To b.Items.Count - 1
                Dim h = b.Items(i)
                If h Is Nothing Then Continue For

                Dim vp As Double = ProjectOnAxis(h.Center, ctx.AuxVX, ctx.AuxVY)
                h.AuxHasUvStack = True

                ' Lower-V holes prefer side -1 and the remaining holes prefer +1. In the example
                ' of 3 items, one goes to -1 and two to +1.
                If i < splitIndex Then
                    h.AuxPreferredNoteSide = -1
                Else
                    h.AuxPreferredNoteSide = 1
                End If

                If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                    LogTrace("AUX_TB_STACK_SPLIT",
                             "view=" & ctx.Name &
                             " | policy=" & AuxPolicyName(ctx.AuxPolicy) &
                             " | bucketU=" & F(b.RepresentativeU) &
                             " | count=" & b.Items.Count.ToString() &
                             " | index=" & i.ToString() &
                             " | hole=" & h.GroupKey &
                             " | center=" & PointText(h.Center) &
                             " | U=" & F(b.RepresentativeU) &
                             " | V=" & F(vp) &
                             " | preferredSide=" & h.AuxPreferredNoteSide.ToString())
                End If
            Next
        Next
    Catch ex As Exception
        ' Exceptions are swallowed after logging, so holes already handled keep the flags they
        ' were given.
        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then LogTrace("AUX_TB_STACK_SPLIT_EXCEPTION", "ex=" & ex.Message)
    End Try
End Sub

''' <summary>
''' Top and bottom views reset every hole to side +1, not 0, and then split vertical stacks that
''' share X. Rows form by scanning holes sorted by X then Y. A hole joins while its X is within tol
''' of the row's first X, which stays fixed. Example with tol 0.5 and X values 0, 0.4, 0.8: the row
''' is {0, 0.4}, and 0.8 starts its own row.
''' </summary>
Private Sub ApplyTopBottomPreferredPlacement(ctx As ViewContext, holes As List(Of HoleItem))
    If ctx Is Nothing OrElse holes Is Nothing Then Exit Sub
    If ctx.Kind <> SideViewKind.TopView AndAlso ctx.Kind <> SideViewKind.BottomView Then Exit Sub

    For Each h In holes
        If h Is Nothing Then Continue For
        h.PreferredVerticalSide = 1
        h.TopBottomHasVerticalStack = False
    Next

    Dim tol As Double = Math.Max(0.0, _opt.TopBottomSameXToleranceCm)
    ' A zero or negative tolerance turns stacking off but keeps the +1 reset applied above.
    If tol <= 0.0 Then Exit Sub

    Dim ordered As List(Of HoleItem) =
        (From h In holes
         Where h IsNot Nothing AndAlso h.Center IsNot Nothing
         Order By h.Center.X, h.Center.Y).ToList()

    Dim i As Integer = 0

    While i < ordered.Count
        Dim current As HoleItem = ordered(i)
        Dim row As New List(Of HoleItem) From {current}
        Dim baseX As Double = current.Center.X

        i += 1

        While i < ordered.Count AndAlso Math.Abs(ordered(i).Center.X - baseX) <= tol
            row.Add(ordered(i))
            i += 1
        End While

        ' Single-hole rows keep the default +1 and no stack flag. i has already advanced past the
        ' row, so the loop cannot repeat.
        If row.Count <= 1 Then Continue While

        For Each h In row
            h.TopBottomHasVerticalStack = True
        Next

        ' The row is re-sorted by Y because X-first ordering does not guarantee Y order among
        ' holes whose X differs slightly.
        Dim rowOrdered As List(Of HoleItem) = row.OrderBy(Function(h) h.Center.Y).ToList()
        ' Integer division: 3 holes give splitIndex 1, so the lowest-Y hole goes to -1 and the
        ' other two to +1.
        Dim splitIndex As Integer = rowOrdered.Count \ 2

        For rowIndex As Integer = 0 To rowOrdered.Count - 1
            If rowIndex < splitIndex Then
                rowOrdered(rowIndex).PreferredVerticalSide = -1
            Else
                rowOrdered(rowIndex).PreferredVerticalSide = 1
            End If
        Next

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogDetail("TOPBOTTOM_X_STACK_SPLIT",
                      "view=" & ctx.Name &
                      " | count=" & row.Count.ToString() &
                      " | baseX=" & F(baseX) &
                      " | toleranceX=" & F(tol) &
                      " | lowerToBottom=" & splitIndex.ToString() &
                      " | upperToTop=" & (rowOrdered.Count - splitIndex).ToString() &
                      " | rowOrderMode=preferred_side_first")
        End If
    End While
End Sub

''' <summary>
''' Places the leader attach point beside the edge of the text box nearest the anchor, at the text's
''' vertical center. Text centered left of the anchor gets a point right of its MaxPoint.X;
''' otherwise the point goes left of its MinPoint.X. Example: text X 2..4, anchor X 5, group gap 0.1
''' and option offset 0.2 give X 4.3. Returns Nothing on missing inputs or any exception.
''' </summary>
Private Function BuildLeaderPointFromTextBox(anchor As Point2d, textBox As Box2d, groupInfo As NoteGroupInfo) As Point2d
    Try
        If anchor Is Nothing OrElse textBox Is Nothing OrElse _tg Is Nothing Then Return Nothing

        Dim addPointGapX As Double = 0.0R
        If groupInfo IsNot Nothing Then addPointGapX = Math.Max(0.0, groupInfo.AddPointToTextNearEdgeGapX)

        Dim textCenterX As Double = BoxCenterX(textBox)
        Dim textCenterY As Double = BoxCenterY(textBox)

        If textCenterX < anchor.X Then
            Dim xTextNear As Double = textBox.MaxPoint.X + addPointGapX + _opt.AddPointOffsetFromTargetMaxX
            Return _tg.CreatePoint2d(xTextNear, textCenterY)
        Else
            Dim xTextNear As Double = textBox.MinPoint.X - addPointGapX - _opt.AddPointOffsetFromTargetMaxX
            Return _tg.CreatePoint2d(xTextNear, textCenterY)
        End If
    Catch
        Return Nothing
    End Try
End Function

''' <summary>
''' Tests segment a-b against each locally placed text box and each leader segment, both widened by
''' the leader thickness, and returns at the first hit. reason is set only when True is returned. An
''' exception counts as a collision, so a failed check rejects the candidate.
''' </summary>
Private Function LocalLeaderHasCollision(a As Point2d,
                                         b As Point2d,
                                         localPlacedBoxes As List(Of PlacedBoxInfo),
                                         ByRef reason As String) As Boolean
    Try
        If a Is Nothing OrElse b Is Nothing Then Return False
        If localPlacedBoxes Is Nothing OrElse localPlacedBoxes.Count = 0 Then Return False

        For i As Integer = 0 To localPlacedBoxes.Count - 1
            Dim p = localPlacedBoxes(i)
            If p Is Nothing Then Continue For

            If p.Box IsNot Nothing Then
                If SegmentIntersectsBox(a, b, p.Box, _opt.LeaderThicknessCm) Then
                    reason = "real_leader_text_collision | localIndex=" & i.ToString() & " | localLabel=" & p.Label
                    Return True
                End If
            End If

            If p.LeaderSegments IsNot Nothing Then
                For Each s In p.LeaderSegments
                    If s Is Nothing OrElse s.A Is Nothing OrElse s.B Is Nothing Then Continue For
                    If SegmentsIntersectWithTolerance(a, b, s.A, s.B, _opt.LeaderThicknessCm) Then
                        reason = "real_leader_leader_collision | withSegmentKind=" & s.Kind & " | localIndex=" & i.ToString() & " | localLabel=" & p.Label
                        Return True
                    End If
                Next
            End If
        Next

        Return False
    Catch ex As Exception
        reason = "real_leader_local_collision_exception:" & ex.Message
        Return True
    End Try
End Function

''' <summary>
''' The box is grown by expand on every side before testing. Any exception or missing input reports
''' no intersection.
''' </summary>
Private Function SegmentIntersectsBox(a As Point2d, b As Point2d, rawBox As Box2d, Optional expand As Double = 0.0R) As Boolean
    Try
        If a Is Nothing OrElse b Is Nothing OrElse rawBox Is Nothing OrElse _tg Is Nothing Then Return False

        Dim bb As Box2d = ExpandBox(rawBox, Math.Max(0.0, expand))

        ' A segment lying wholly inside the box crosses none of its edges, so endpoint containment
        ' is checked first.
        If PointInBox(a, bb) Then Return True
        If PointInBox(b, bb) Then Return True

        Dim p1 As Point2d = _tg.CreatePoint2d(bb.MinPoint.X, bb.MinPoint.Y)
        Dim p2 As Point2d = _tg.CreatePoint2d(bb.MaxPoint.X, bb.MinPoint.Y)
        Dim p3 As Point2d = _tg.CreatePoint2d(bb.MaxPoint.X, bb.MaxPoint.Y)
        Dim p4 As Point2d = _tg.CreatePoint2d(bb.MinPoint.X, bb.MaxPoint.Y)

        If SegmentsIntersect(a, b, p1, p2) Then Return True
        If SegmentsIntersect(a, b, p2, p3) Then Return True
        If SegmentsIntersect(a, b, p3, p4) Then Return True
        If SegmentsIntersect(a, b, p4, p1) Then Return True

        Return False
    Catch
        Return False
    End Try
End Function

''' <summary>
''' Bounds are inclusive, so a point exactly on an edge counts as inside.
''' </summary>
Private Function PointInBox(p As Point2d, box As Box2d) As Boolean
    Try
        If p Is Nothing OrElse box Is Nothing Then Return False
        Return p.X >= box.MinPoint.X AndAlso p.X <= box.MaxPoint.X AndAlso
               p.Y >= box.MinPoint.Y AndAlso p.Y <= box.MaxPoint.Y
    Catch
        Return False
    End Try
End Function

''' <summary>
''' Two non-crossing 2D segments reach their minimum distance at an endpoint of one of them. The
''' four endpoint-to-segment distances therefore give that minimum, which is compared with the
''' tolerance.
''' </summary>
Private Function SegmentsIntersectWithTolerance(a As Point2d, b As Point2d, c As Point2d, d As Point2d, tolerance As Double) As Boolean
    Try
        If SegmentsIntersect(a, b, c, d) Then Return True

        Dim tol As Double = Math.Max(0.0, tolerance)
        If tol <= 0.0 Then Return False

        If DistancePointToSegment(a, c, d) <= tol Then Return True
        If DistancePointToSegment(b, c, d) <= tol Then Return True
        If DistancePointToSegment(c, a, b) <= tol Then Return True
        If DistancePointToSegment(d, a, b) <= tol Then Return True

        Return False
    Catch
        Return False
    End Try
End Function

''' <summary>
''' A proper crossing needs each segment's endpoints to lie strictly on opposite sides of the
''' other's line. The four near-zero checks then catch touching and collinear-overlap cases using a
''' fixed absolute epsilon of 1e-7.
''' </summary>
Private Function SegmentsIntersect(a As Point2d, b As Point2d, c As Point2d, d As Point2d) As Boolean
    Try
        Dim o1 As Double = Orientation(a, b, c)
        Dim o2 As Double = Orientation(a, b, d)
        Dim o3 As Double = Orientation(c, d, a)
        Dim o4 As Double = Orientation(c, d, b)

        If o1 * o2 < 0 AndAlso o3 * o4 < 0 Then Return True

        If Math.Abs(o1) < 0.0000001 AndAlso PointOnSegment(c, a, b) Then Return True
        If Math.Abs(o2) < 0.0000001 AndAlso PointOnSegment(d, a, b) Then Return True
        If Math.Abs(o3) < 0.0000001 AndAlso PointOnSegment(a, c, d) Then Return True
        If Math.Abs(o4) < 0.0000001 AndAlso PointOnSegment(b, c, d) Then Return True

        Return False
    Catch
        Return False
    End Try
End Function

''' <summary>
''' Cross product of (b-a) and (c-a): positive when c is left of a→b, negative when right, zero when
''' collinear. Example: a(0,0), b(1,0), c(0,1) gives 1*1 - 0*0 = 1.
''' </summary>
Private Function Orientation(a As Point2d, b As Point2d, c As Point2d) As Double
    Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
End Function

''' <summary>
''' Checks only the bounding box of a-b, so it decides overlap correctly only when p is already
''' known to be collinear, as the callers in SegmentsIntersect ensure.
''' </summary>
Private Function PointOnSegment(p As Point2d, a As Point2d, b As Point2d) As Boolean
    Return p.X >= Math.Min(a.X, b.X) - 0.0000001 AndAlso
           p.X <= Math.Max(a.X, b.X) + 0.0000001 AndAlso
           p.Y >= Math.Min(a.Y, b.Y) - 0.0000001 AndAlso
           p.Y <= Math.Max(a.Y, b.Y) + 0.0000001
End Function

''' <summary>
''' Projects p onto the line, clamps the parameter t to [0,1] to stay on the segment, and measures
''' to that point. Example: a(0,0), b(2,0), p(3,1) gives t = 6/4 = 1.5, clamped to 1, so the nearest
''' point is (2,0) and the distance is about 1.414. Missing points return Double.MaxValue, so
''' tolerance tests fail.
''' </summary>
Private Function DistancePointToSegment(p As Point2d, a As Point2d, b As Point2d) As Double
    Try
        If p Is Nothing OrElse a Is Nothing OrElse b Is Nothing Then Return Double.MaxValue

        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y
        Dim len2 As Double = dx * dx + dy * dy
        ' A near-zero length is treated as a single point, which avoids dividing by len2.
        If len2 <= 0.000000001 Then
            Return Math.Sqrt((p.X - a.X) * (p.X - a.X) + (p.Y - a.Y) * (p.Y - a.Y))
        End If

        Dim t As Double = ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / len2
        t = Math.Max(0.0, Math.Min(1.0, t))

        Dim x As Double = a.X + t * dx
        Dim y As Double = a.Y + t * dy

        Return Math.Sqrt((p.X - x) * (p.X - x) + (p.Y - y) * (p.Y - y))
    Catch
        Return Double.MaxValue
    End Try
End Function

''' <summary>
''' Rounds to 4 decimals and formats with the invariant culture, so logs always use a dot and drop
''' trailing zeros. Example: 2.50004 becomes "2.5".
''' </summary>
Private Function F(value As Double) As String
    Return Math.Round(value, 4).ToString("0.####", CultureInfo.InvariantCulture)
End Function

Private Function PointText(p As Point2d) As String
    If p Is Nothing Then Return "-"
    Return "(" & F(p.X) & "," & F(p.Y) & ")"
End Function

Private Function BoxText(box As Box2d) As String
    If box Is Nothing Then Return "-"
    Return "(" & F(box.MinPoint.X) & "," & F(box.MinPoint.Y) & ")-(" & F(box.MaxPoint.X) & "," & F(box.MaxPoint.Y) & ")"
End Function

Private Function SlotText(slot As VirtualSlot) As String
    If slot Is Nothing Then Return "-"
    Return "label=" & slot.Label & " | col=" & slot.ColumnIndex.ToString() & " | row=" & slot.RowIndex.ToString() & " | box=" & BoxText(slot.TargetBox)
End Function

Private Function StatsText(stats As HoleStats) As String
    If stats Is Nothing Then Return "-"
    Return "vBuilt=" & stats.VirtualSlotsBuilt.ToString() & " | vViewReject=" & stats.VirtualRejectedByView.ToString() & " | vCollisionReject=" & stats.VirtualRejectedByCollision.ToString() & " | vLocalReject=" & stats.VirtualRejectedByLocal.ToString() & " | realSlots=" & stats.RealSlotsTried.ToString() & " | fitIter=" & stats.RealFitIterations.ToString() & " | fitReject=" & stats.RealRejectedByFit.ToString() & " | sideReject=" & stats.RealRejectedBySide.ToString() & " | textReject=" & stats.RealRejectedByCollision.ToString() & " | leaderReject=" & stats.RealRejectedByLeader.ToString() & " | accepted=" & stats.Accepted.ToString()
End Function

Private Function OptionsText() As String
    Return "CheckLeader=" & _opt.CheckLeaderCollisions.ToString() & " | HideValueWorkaround=" & _opt.UseHideValueWorkaround.ToString() & " | MaxFitIter=" & _opt.MaxFitIterationsPerSlot.ToString() & " | RealCreateAttempts=" & _opt.RealCreateAttemptsPerSlot.ToString() & " | RetryOnlyWrongSide=" & _opt.RetryOnlyWrongSideRealRejects.ToString() & " | JitterStep=" & F(_opt.RealCreateJitterStepCm) & " | MaxSlots=" & _opt.MaxVirtualSlotsPerHole.ToString() & " | SideOffset=" & F(_opt.SideOffsetCm) & " | TopBottomRows=" & _opt.TopBottomRowsEachSide.ToString() & " | TopBottomXAttempts=" & _opt.TopBottomHorizontalAttemptsPerRow.ToString() & " | TopBottomXTol=" & F(_opt.TopBottomSameXToleranceCm) & " | ViewClearance=" & F(_opt.ViewClearanceCm) & " | FitTol=" & F(_opt.FitToleranceCm) & " | LogLevel=" & _opt.LogLevel.ToString() & " | VisualDebug=" & _opt.EnableVisualDebug.ToString()
End Function

''' <summary>
''' Summary messages skip the level filter; only the checks in LogRaw apply.
''' </summary>
Private Sub LogSummary(eventName As String, message As String)
    LogRaw(LogLevelEnum.Summary, eventName, message)
End Sub

Private Sub LogDetail(eventName As String, message As String)
    ' Relies on LogLevelEnum ordering, where higher values mean more verbose output.
    If _opt.LogLevel < LogLevelEnum.Detail Then Exit Sub
    LogRaw(LogLevelEnum.Detail, eventName, message)
End Sub

Private Sub LogTrace(eventName As String, message As String)
    If _opt.LogLevel < LogLevelEnum.Trace Then Exit Sub
    LogRaw(LogLevelEnum.Trace, eventName, message)
End Sub

''' <summary>
''' Writes only when the text log option and the RoboLog annotation flag are both on. Failures are
''' swallowed so logging never interrupts placement.
''' </summary>
Private Sub LogRaw(level As LogLevelEnum, eventName As String, message As String)
    Try
        If Not _opt.EnableTextLog Then Exit Sub
        RoboLog.LogLineToFileIf(
            RoboLog.ENABLE_ANNOTATION_COLLISION_LOG,
            LOG_FILE,
            "[HYBRID_RIGHT_NOTE_PLACER] | run=" & _runId & " | level=" & level.ToString() & " | event=" & eventName & " | " & message,
            LOG_FOLDER)
    Catch
    End Try
End Sub

''' <summary>
''' The first attempt (realAttempt 1 or less) gets no shift. Later attempts shift by
''' step*(attempt-1), toward negative X in right views and positive X in left views, and every other
''' view kind gets 0. Example: step 0.2 at attempt 3 in a right view gives -0.4.
''' </summary>
Private Function GetSideViewRealCreateJitterX(kind As SideViewKind, realAttempt As Integer) As Double
    Dim [step] As Double = Math.Max(0.0, _opt.RealCreateJitterStepCm)
    If [step] <= 0.0 Then Return 0.0

    Dim index As Integer = Math.Max(0, realAttempt - 1)
    If index <= 0 Then Return 0.0

    Select Case kind
        Case SideViewKind.RightView
            Return -[step] * index

        Case SideViewKind.LeftView
            Return [step] * index

        Case SideViewKind.TopView, SideViewKind.BottomView
            Return 0.0

        Case Else
            Return 0.0
    End Select
End Function

''' <summary>
''' Case-insensitive prefix match on the four side-placement rejection reasons. Null or blank input
''' returns False.
''' </summary>
Private Function IsWrongSideRejectReason(reason As String) As Boolean
    If String.IsNullOrWhiteSpace(reason) Then Return False

    Return reason.StartsWith("real_text_not_left_of_view", StringComparison.OrdinalIgnoreCase) OrElse
           reason.StartsWith("real_text_not_right_of_view", StringComparison.OrdinalIgnoreCase) OrElse
           reason.StartsWith("real_text_not_above_view", StringComparison.OrdinalIgnoreCase) OrElse
           reason.StartsWith("real_text_not_below_view", StringComparison.OrdinalIgnoreCase)
End Function

''' <summary>
''' Runs only with visual debug on. Each leader segment becomes a box of at least 0.01 thickness,
''' which is handed to the collision helper for drawing. Exceptions are logged and swallowed.
''' </summary>
Private Sub DebugDrawLeaderSegments(collision As RoboAnnotationCollisionHelper,
                                    segments As List(Of LeaderSegmentInfo),
                                    prefix As String)
    Try
        If Not _opt.EnableVisualDebug Then Exit Sub
        If collision Is Nothing Then Exit Sub
        If segments Is Nothing OrElse segments.Count = 0 Then Exit Sub

        For Each s In segments
            If s Is Nothing OrElse s.A Is Nothing OrElse s.B Is Nothing Then Continue For

            Dim b As Box2d = CreateSegmentBox(s.A, s.B, Math.Max(0.01, _opt.LeaderThicknessCm))
            If b Is Nothing Then Continue For

            collision.DebugOdrzuconyBox(b)

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogTrace("DEBUG_LEADER_SEGMENT_BOX",
                         "prefix=" & prefix &
                         " | label=" & s.Label &
                         " | kind=" & s.Kind &
                         " | A=" & PointText(s.A) &
                         " | B=" & PointText(s.B) &
                         " | box=" & BoxText(b))
            End If
        Next
    Catch ex As Exception
        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogTrace("DEBUG_LEADER_SEGMENT_BOX_EXCEPTION",
                     "prefix=" & prefix &
                     " | ex=" & ex.Message)
        End If
    End Try
End Sub

End Class
