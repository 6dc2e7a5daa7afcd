' Places hole and thread notes on a drawing sheet, one note per hole, on either whole sheet views
' chosen by name or on one auxiliary view whose axes the caller passes in. For each view it
' collects the holes, reorders them, and builds a collision helper holding the sheet's obstacles.
' Each hole group (keyed by view kind and group key) is measured once with a temporary sample
' note, and that size is reused for later holes. Each hole then tries a series of virtual slots.
' The first free slot that yields a real note wins; otherwise, if allowed, the lowest-scoring
' fallback slot is used. Notes already placed in the view become local obstacles for the next
' holes.
Imports Inventor
Imports System.Globalization

Partial Friend Class RoboHybridRightHoleNotePlacer

    Private Const LOG_FILE As String = "RoboAnnotationCollision_log.txt"
    Private Const LOG_FOLDER As String = "ROBODRAW"
    Private Const LOG_PREFIX As String = "[HYBRID_RIGHT_NOTE_PLACER]"

    Private ReadOnly _app As Inventor.Application
    Private ReadOnly _sheet As Inventor.Sheet
    ''' <summary>
    ''' Stays Nothing when the constructor gets no application, and both run entry points abort when
    ''' it is Nothing.
    ''' </summary>
    Private ReadOnly _tg As Inventor.TransientGeometry
    Private ReadOnly _formatAction As Action(Of Inventor.HoleThreadNote, Inventor.DrawingCurve)
    Private ReadOnly _opt As Options
    ''' <summary>
    ''' Set once per instance from the time of day, so two instances created in the same millisecond
    ''' get the same value.
    ''' </summary>
    Private ReadOnly _runId As String

    ''' <summary>
    ''' Keyed by "&lt;view kind&gt;|&lt;group key&gt;", ignoring case, and kept for the life of this
    ''' instance. Measurements are therefore shared across every view and every run made by the same
    ''' placer.
    ''' </summary>
    Private ReadOnly _sampleCache As New Dictionary(Of String, NoteGroupInfo)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Only stores its arguments. No view or sheet is read until one of the Run methods is called.
    ''' </summary>
    Public Sub New(app As Inventor.Application,
                           sheet As Inventor.Sheet,
                           formatAction As Action(Of Inventor.HoleThreadNote, Inventor.DrawingCurve),
                           Optional options As Options = Nothing)
        _app = app
        _sheet = sheet
        _formatAction = formatAction
        ' A Nothing options argument is replaced by a fresh Options, so later code can read _opt
        ' members without a null check.
        _opt = If(options, New Options())
        ' Format "HHmmssfff" gives hours, minutes, seconds and milliseconds, for example
        ' "142305123", and carries no date.
        _runId = DateTime.Now.ToString("HHmmssfff", CultureInfo.InvariantCulture)

        If _app IsNot Nothing Then
            _tg = _app.TransientGeometry
        End If
    End Sub

    ''' <summary>
    ''' Each public RunOnSheet wrapper only fixes which of the four named views are processed; all
    ''' of them share the loop below.
    ''' </summary>
    Public Sub RunOnSheetRightViewOnly()
        RunOnSheetSupportedViewsInternal(includeLeft:=False,
                                         includeRight:=True,
                                         includeTop:=False,
                                         includeBottom:=False)
    End Sub

    Public Sub RunOnSheetLeftViewOnly()
        RunOnSheetSupportedViewsInternal(includeLeft:=True,
                                         includeRight:=False,
                                         includeTop:=False,
                                         includeBottom:=False)
    End Sub

    Public Sub RunOnSheetTopViewOnly()
        RunOnSheetSupportedViewsInternal(includeLeft:=False,
                                         includeRight:=False,
                                         includeTop:=True,
                                         includeBottom:=False)
    End Sub

    Public Sub RunOnSheetBottomViewOnly()
        RunOnSheetSupportedViewsInternal(includeLeft:=False,
                                         includeRight:=False,
                                         includeTop:=False,
                                         includeBottom:=True)
    End Sub

    Public Sub RunOnSheetTopBottomViewsOnly()
        RunOnSheetSupportedViewsInternal(includeLeft:=False,
                                         includeRight:=False,
                                         includeTop:=True,
                                         includeBottom:=True)
    End Sub

    Public Sub RunOnSheetSideViewsOnly()
        RunOnSheetSupportedViewsInternal(includeLeft:=True,
                                         includeRight:=True,
                                         includeTop:=False,
                                         includeBottom:=False)
    End Sub

    ''' <summary>
    ''' Passes the same four flags as RunOnSheetAllSupportedViewsOnly, so the two entry points
    ''' behave identically.
    ''' </summary>
    Public Sub RunOnSheetSideAndTopBottomViewsOnly()
        RunOnSheetSupportedViewsInternal(includeLeft:=True,
                                         includeRight:=True,
                                         includeTop:=True,
                                         includeBottom:=True)
    End Sub

    Public Sub RunOnSheetAllSupportedViewsOnly()
        RunOnSheetSupportedViewsInternal(includeLeft:=True,
                                         includeRight:=True,
                                         includeTop:=True,
                                         includeBottom:=True)
    End Sub

    ''' <summary>
    ''' Walks every view on the sheet and keeps only those whose normalized name equals one of four
    ''' fixed names and whose matching include flag is set. It then builds a context for each kept
    ''' view and hands it to RunOnSideView. Views are handled one at a time in the sheet's
    ''' collection order.
    ''' </summary>
    Private Sub RunOnSheetSupportedViewsInternal(includeLeft As Boolean,
                                                 includeRight As Boolean,
                                                 includeTop As Boolean,
                                                 includeBottom As Boolean)
        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("RUN_START",
                       "sheet=" & If(_sheet Is Nothing, "-", _sheet.Name) &
                       " | includeLeft=" & includeLeft.ToString() &
                       " | includeRight=" & includeRight.ToString() &
                       " | includeTop=" & includeTop.ToString() &
                       " | includeBottom=" & includeBottom.ToString() &
                       " | options=" & OptionsText())
        End If

        ' _tg is derived from _app, so a missing application shows up here as both appNull and
        ' tgNull.
        If _app Is Nothing OrElse _sheet Is Nothing OrElse _tg Is Nothing Then
            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("RUN_ABORT",
                           "reason=invalid_state" &
                           " | appNull=" & (_app Is Nothing).ToString() &
                           " | sheetNull=" & (_sheet Is Nothing).ToString() &
                           " | tgNull=" & (_tg Is Nothing).ToString())
            End If
            Return
        End If

        ' Nothing entries are skipped rather than failing the run.
        For Each v As Inventor.DrawingView In _sheet.DrawingViews
            If v Is Nothing Then Continue For

            Dim nameNorm As String = NormalizeViewName(v.Name)

            ' Each of the four fixed names is matched to its own flag: "WIDOK PRAWY" to
            ' includeRight, "WIDOK LEWY" to includeLeft, "WIDOK GORA" to includeTop, and "WIDOK
            ' DOL" to includeBottom.
            If nameNorm = "WIDOK PRAWY" AndAlso Not includeRight Then Continue For
            If nameNorm = "WIDOK LEWY" AndAlso Not includeLeft Then Continue For
            If nameNorm = "WIDOK GORA" AndAlso Not includeTop Then Continue For
            If nameNorm = "WIDOK DOL" AndAlso Not includeBottom Then Continue For

            ' Any view whose normalized name is not one of the four is never processed, whatever
            ' flags are set.
            If nameNorm <> "WIDOK PRAWY" AndAlso
               nameNorm <> "WIDOK LEWY" AndAlso
               nameNorm <> "WIDOK GORA" AndAlso
               nameNorm <> "WIDOK DOL" Then
                Continue For
            End If

            Dim ctx As ViewContext = BuildSideViewContext(v)

            ' A name that passed the filter can still be dropped if the context builder returns
            ' Nothing or cannot decide a kind.
            If ctx Is Nothing OrElse ctx.Kind = SideViewKind.Unknown Then
                Continue For
            End If

            RunOnSideView(ctx)
        Next

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("RUN_DONE", "finished")
        End If
    End Sub

    ''' <summary>
    ''' Runs the same per-view placement on a single view, using caller-supplied direction
    ''' components (ux, uy) and (vx, vy) and a noteSide value. BuildInitialSamplePoint reads
    ''' noteSide only by its sign: zero or more means the positive side, anything below zero the
    ''' negative side.
    ''' </summary>
    Public Sub RunOnAuxiliaryView(auxView As Inventor.DrawingView,
                              ux As Double,
                              uy As Double,
                              vx As Double,
                              vy As Double,
                              noteSide As Integer,
                              Optional auxLabel As String = "")

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("AUX_RUN_START",
                   "view=" & If(auxView Is Nothing, "-", auxView.Name) &
                   " | u=(" & F(ux) & "," & F(uy) & ")" &
                   " | v=(" & F(vx) & "," & F(vy) & ")" &
                   " | noteSide=" & noteSide.ToString() &
                   " | label=" & auxLabel &
                   " | options=" & OptionsText())
        End If

        If _app Is Nothing OrElse _sheet Is Nothing OrElse _tg Is Nothing Then
            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("AUX_RUN_ABORT", "reason=invalid_state")
            End If
            Exit Sub
        End If

        ' Unlike the sheet run, no Unknown-kind check is made here; only a Nothing context stops
        ' the run.
        Dim ctx As ViewContext = BuildAuxViewContext(auxView, ux, uy, vx, vy, noteSide, auxLabel)

        If ctx Is Nothing Then
            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("AUX_RUN_ABORT",
                       "reason=ctx_null | view=" & If(auxView Is Nothing, "-", auxView.Name))
            End If
            Exit Sub
        End If

        RunOnSideView(ctx)

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("AUX_RUN_DONE", "view=" & ctx.Name)
        End If
    End Sub

    ''' <summary>
    ''' Does the full placement for one view. It collects the holes, reorders them, builds a fresh
    ''' collision helper for the view, and then places notes hole by hole. Each accepted note is fed
    ''' back both into the helper and into the local placedBoxes list, so later holes in the same
    ''' view see it as an obstacle.
    ''' </summary>
    Private Sub RunOnSideView(ctx As ViewContext)
        If ctx Is Nothing OrElse ctx.View Is Nothing Then Exit Sub

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("VIEW_START",
                       "view=" & ctx.Name &
                       " | kind=" & ctx.Kind.ToString() &
                       " | box=(" & F(ctx.LeftX) & "," & F(ctx.BottomY) & ")-(" & F(ctx.RightX) & "," & F(ctx.TopY) & ")" &
                       " | w=" & F(ctx.Width) &
                       " | h=" & F(ctx.Height))
        End If

        ' With no holes, the method returns before a collision helper is created, so no debug
        ' output is started or finished for this view.
        Dim holes = CollectSideViewHoles(ctx.View)

        If holes Is Nothing OrElse holes.Count = 0 Then
            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("VIEW_SKIP", "view=" & ctx.Name & " | reason=no_holes")
            End If
            Exit Sub
        End If

        ' These calls run on the same list in this fixed order before any note is made: top/bottom
        ' preference, then sorting, then duplicate-center representative choice.
        ApplyTopBottomPreferredPlacement(ctx, holes)
        SortHolesForView(ctx, holes)
        PreferBestRepresentativeForDuplicateCenters(holes)

        ' The auxiliary-view preference step runs only for auxiliary contexts, and only after the
        ' sort and duplicate steps.
        If ctx.Kind = SideViewKind.AuxView Then
            ApplyAuxTopBottomPreferredPlacement(ctx, holes)
        End If

        ' Used only for the log line. Group keys that differ only in case count as one group.
        Dim groupCount As Integer =
        holes.
        Select(Function(h) h.GroupKey).
        Distinct(StringComparer.OrdinalIgnoreCase).
        Count()

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("HOLES_COLLECTED",
                       "view=" & ctx.Name &
                       " | holes=" & holes.Count.ToString() &
                       " | groups=" & groupCount.ToString())
        End If

        Dim collision As New RoboAnnotationCollisionHelper(
            _app,
            _sheet,
            ctx.View,
            0.08,
            _opt.EnableVisualDebug,
            _opt.EnableTextLog,
            _opt.DrawVirtualRejectedBoxes OrElse _opt.DrawRealRejectedBoxes,
            _opt.EnableTextLog,
            True)

        ' Only auxiliary views treat model segments as obstacles. Their padding is the leader
        ' thickness, but never less than 0.01 cm.
        If ctx.Kind = SideViewKind.AuxView Then
            collision.UseSegmentModelObstacles = True
            collision.ModelSegmentPaddingCm = Math.Max(0.01, _opt.LeaderThicknessCm)
            collision.DebugDrawSegmentModelObstacleBoxes = False
        End If
        ' Clears and rebuilds the helper's obstacles before any hole is placed.
        collision.ResetObstacles(True)

        ' Grows only with accepted notes in this view. It holds each note's padded text box and
        ' leader segments, and is passed to slot tests as local obstacles.
        Dim placedBoxes As New List(Of PlacedBoxInfo)()
        ' Holds the centers of holes that already got a note. A hole that failed does not block a
        ' later hole at the same center.
        Dim placedCentersKeys As New List(Of Point2d)()
        ' Two centers closer than 0.001 are treated as the same point by
        ' GeometriaHelper.IsPointInList.
        Dim centerTolerance As Double = 0.001
        Dim placedNotesCount As Integer = 0
        Dim failedHolesCount As Integer = 0
        Dim duplicateHolesCount As Integer = 0
        Dim detailCounter As Integer = 0
        ' detailCounter advances exactly once per hole on every path, so the index in the log
        ' matches the hole's position in the list.
        For Each hole As HoleItem In holes
            Try
                ' Holes without an edge or center cannot take a note and are counted as failures.
                If hole Is Nothing OrElse hole.Edge Is Nothing OrElse hole.Center Is Nothing Then
                    failedHolesCount += 1
                    detailCounter += 1
                    Continue For
                End If

                ' The check runs against centers of notes already placed. It runs after
                ' PreferBestRepresentativeForDuplicateCenters, so the hole reached first at a
                ' shared center is the one that gets the note.
                If GeometriaHelper.IsPointInList(hole.Center,
                                 placedCentersKeys,
                                 centerTolerance) Then
                    duplicateHolesCount += 1
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogDetail("HOLE_SKIP_DUPLICATE",
                   "index=" & detailCounter.ToString() &
                   " | center=" & PointText(hole.Center) &
                   " | key=" & hole.GroupKey)
                    End If
                    detailCounter += 1
                    Continue For
                End If

                Dim label As String = ctx.Name & " hole#" & detailCounter.ToString() & " key=" & hole.GroupKey

                If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                    LogSummary("HOLE_START",
                               "index=" & detailCounter.ToString() &
                               " | label=" & label &
                               " | center=" & PointText(hole.Center) &
                               " | ids=" & hole.HoleIdsText)
                End If

                ' May create and delete a temporary sample note on the sheet the first time a
                ' group is seen. Later holes of the same view kind and group reuse the cached
                ' result.
                Dim groupInfo As NoteGroupInfo = GetOrMeasureGroupInfo(ctx, hole, collision)

                ' A failed measurement is cached too, so every later hole of that group and view
                ' kind is skipped here without a retry.
                If groupInfo Is Nothing OrElse Not groupInfo.SampleOk Then
                    failedHolesCount += 1
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogSummary("HOLE_FAIL_SAMPLE",
                                   "index=" & detailCounter.ToString() &
                                   " | key=" & hole.GroupKey &
                                   " | error=" & If(groupInfo Is Nothing, "groupInfo_null", groupInfo.SampleError))
                    End If
                    detailCounter += 1
                    Continue For
                End If

                ' A fresh stats object per hole collects counters from the slot search, for
                ' logging only.
                Dim stats As New HoleStats()
                Dim createdNote As Inventor.HoleThreadNote =
                PlaceHoleByHybridSlots(ctx, hole, groupInfo, collision, placedBoxes, label, stats)

                If createdNote IsNot Nothing Then
                    placedNotesCount += 1
                    ' The center is recorded only after success, so a duplicate check never
                    ' depends on a failed attempt.
                    placedCentersKeys.Add(hole.Center)
                    ' Makes the new note an obstacle inside the collision helper for the holes
                    ' that follow.
                    collision.RegisterCreatedNote(createdNote, label)

                    ' If the created note has no readable text box, the note is kept and counted
                    ' as placed, but it is not added to placedBoxes.
                    Dim acceptedTextBox As Inventor.Box2d = GetTextBox(createdNote)
                    If acceptedTextBox IsNot Nothing Then
                        ' The leader point is rebuilt from the note's actual text box, not from
                        ' the slot that was tested. This way the stored leader segments match the
                        ' note as it was placed.
                        Dim acceptedLeaderPoint = BuildLeaderPointFromTextBox(
                                        hole.Center,
                                        acceptedTextBox,
                                        groupInfo)

                        Dim acceptedLeaderSegments As List(Of LeaderSegmentInfo) =
                                        BuildHoleThreadNoteLeaderSegments(createdNote,
                                                          acceptedTextBox,
                                                          hole.Center,
                                                          acceptedLeaderPoint,
                                                          label)

                        DebugDrawLeaderSegments(collision, acceptedLeaderSegments, "accepted_note")

                        ' The stored box is padded by LocalBoxPaddingCm, so later local checks
                        ' keep that margin around this note.
                        placedBoxes.Add(New PlacedBoxInfo() With {
                    .Label = label,
                    .Box = ExpandBox(acceptedTextBox, _opt.LocalBoxPaddingCm),
                    .LeaderSegments = acceptedLeaderSegments
                })
                    End If

                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogSummary("HOLE_ACCEPT",
                                   "index=" & detailCounter.ToString() &
                                   " | label=" & label &
                                   " | finalBox=" & BoxText(acceptedTextBox) &
                                   " | stats=" & StatsText(stats))
                    End If
                Else
                    failedHolesCount += 1
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogSummary("HOLE_FAIL",
                                   "index=" & detailCounter.ToString() &
                                   " | label=" & label &
                                   " | stats=" & StatsText(stats))
                    End If
                End If

            Catch ex As Exception
                ' An exception on one hole is counted as a failure, and the loop moves on to the
                ' next hole.
                failedHolesCount += 1
                If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                    LogSummary("HOLE_EXCEPTION",
                               "index=" & detailCounter.ToString() &
                               " | ex=" & ex.Message)
                End If
            End Try

            detailCounter += 1
        Next

        ' Called once per processed view, after all of its holes.
        collision.FinishDebug()

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("VIEW_DONE",
                   "view=" & ctx.Name &
                   " | holes=" & holes.Count.ToString() &
                   " | placed=" & placedNotesCount.ToString() &
                   " | duplicates=" & duplicateHolesCount.ToString() &
                   " | failed=" & failedHolesCount.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Measures the text size of a group's note by adding a real sample note at the view's initial
    ''' sample point. It applies the formatting, reads the note's range box, and then always deletes
    ''' the note. The result is cached under the view kind and group key, so any group is measured
    ''' at most once per view kind for this instance.
    ''' </summary>
    Private Function GetOrMeasureGroupInfo(ctx As ViewContext,
                                           hole As HoleItem,
                                           collision As RoboAnnotationCollisionHelper) As NoteGroupInfo
        If hole Is Nothing Then Return Nothing

        ' The view kind is part of the key because the sample point, and so the measured gap,
        ' depends on the view kind.
        Dim cacheKey As String = ctx.Kind.ToString() & "|" & hole.GroupKey

        If _sampleCache.ContainsKey(cacheKey) Then
            Dim cached As NoteGroupInfo = _sampleCache(cacheKey)
            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogDetail("GROUP_CACHE_HIT",
                          "key=" & cacheKey &
                          " | text=" & cached.SampleText &
                          " | size=" & F(cached.Width) & "x" & F(cached.Height) &
                          " | gap=" & F(cached.AddPointToTextNearEdgeGapX))
            End If
            Return cached
        End If

        Dim info As New NoteGroupInfo() With {.GroupKey = hole.GroupKey}
        ' The entry is stored before measuring, so even an exception or a null box leaves a cached
        ' record with SampleOk False.
        _sampleCache(cacheKey) = info

        Dim sample As Inventor.HoleThreadNote = Nothing

        Try
            Dim initialSamplePoint As Inventor.Point2d = BuildInitialSamplePoint(ctx, hole.Center)

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("GROUP_SAMPLE_CREATE",
                           "key=" & hole.GroupKey &
                           " | point=" & PointText(initialSamplePoint) &
                           " | center=" & PointText(hole.Center))
            End If

            ' The note is added at the initial sample point and attached to the hole's edge.
            sample = _sheet.DrawingNotes.HoleThreadNotes.Add(initialSamplePoint,
                                                             hole.Edge,
                                                             False)
            ApplyFormat(sample, hole.Edge, "GROUP_SAMPLE")
            ' The drawing is refreshed before the range box is read.
            RefreshDrawing("GROUP_SAMPLE")

            Dim box As Inventor.Box2d = GetTextBox(sample)

            ' The early Return still goes through Finally, so the sample note is deleted on this
            ' path too.
            If box Is Nothing Then
                info.SampleOk = False
                info.SampleError = "sample_rangebox_null"
                Return info
            End If

            info.SampleText = GetNoteTextSafe(sample)
            ' Each measured dimension is raised to at least the option's default text size. For
            ' example, a 1.2 cm wide box with DefaultTextWidthCm 2.0 gives Width 2.0.
            info.Width = Math.Max(_opt.DefaultTextWidthCm, BoxWidth(box))
            info.Height = Math.Max(_opt.DefaultTextHeightCm, BoxHeight(box))
            info.SampleBox = CloneBox(box)
            ' Records how far the add point sat from the nearer vertical edge of the real text
            ' box. BuildAddPointForSlot receives groupInfo alongside each slot.
            info.AddPointToTextNearEdgeGapX = CalculateAddPointToTextNearEdgeGapX(initialSamplePoint, box)
            info.SampleOk = True

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("GROUP_SAMPLE_SIZE",
                           "key=" & hole.GroupKey &
                           " | text=" & info.SampleText &
                           " | box=" & BoxText(box) &
                           " | w=" & F(info.Width) &
                           " | h=" & F(info.Height) &
                           " | addPointGapX=" & F(info.AddPointToTextNearEdgeGapX))
            End If

            Return info

        Catch ex As Exception
            info.SampleOk = False
            info.SampleError = ex.Message

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("GROUP_SAMPLE_EXCEPTION",
                           "key=" & hole.GroupKey &
                           " | ex=" & ex.Message)
            End If

            Return info
        Finally
            ' Deletion and refresh errors are swallowed, so cleanup can never replace the Return
            ' value or the exception already handled above.
            Try
                If sample IsNot Nothing Then sample.Delete()
                RefreshDrawing("GROUP_SAMPLE_DELETE")
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Picks the point where the sample note is first added, from the view kind. Side views put it
    ''' a fixed offset outside the opposite vertical edge of the view box. Top and bottom views put
    ''' it above the view. Auxiliary views use either the sheet policy or the view's own u/v axes.
    ''' An unknown kind returns Nothing.
    ''' </summary>
    Private Function BuildInitialSamplePoint(ctx As ViewContext,
                                             anchor As Inventor.Point2d) As Inventor.Point2d
        If ctx Is Nothing OrElse anchor Is Nothing Then Return Nothing

        Dim finalX As Double
        Dim finalY As Double

        Select Case ctx.Kind

            Case SideViewKind.RightView
                ' A RightView note goes to the left of the view box. For example, LeftX 10 and
                ' SideOffsetCm 2 give x = 8.
                finalX = ctx.LeftX - _opt.SideOffsetCm
                ' The y coordinate rises from the anchor by DxToDy applied to the horizontal
                ' distance and LeaderAngleDeg. With anchor.X 12 and x 8, that distance is 4.
                finalY = anchor.Y + DxToDy(Math.Abs(finalX - anchor.X), _opt.LeaderAngleDeg)

                Return _tg.CreatePoint2d(finalX, finalY)

            Case SideViewKind.LeftView
                finalX = ctx.RightX + _opt.SideOffsetCm
                finalY = anchor.Y + DxToDy(Math.Abs(finalX - anchor.X), _opt.LeaderAngleDeg)

                Return _tg.CreatePoint2d(finalX, finalY)

            ' Top and bottom views share this branch, so both place the sample above the view's
            ' TopY.
            Case SideViewKind.TopView,
         SideViewKind.BottomView

                finalX = anchor.X
                finalY = ctx.TopY + _opt.ViewClearanceCm + _opt.TopBottomOffsetCm

                Return _tg.CreatePoint2d(finalX, finalY)

            Case SideViewKind.AuxView

                ' When the sheet policy is used, the sample goes outside the auxiliary content
                ' bounds on the side the policy names, keeping the anchor's other coordinate.
                If _opt.AuxUseSheetPolicy Then
                    Select Case ctx.AuxPolicy

                        Case AuxSheetPolicy.SheetTopLike
                            finalX = anchor.X
                            finalY = ctx.AuxContentMaxY + _opt.ViewClearanceCm + _opt.AuxOffsetCm

                            Return _tg.CreatePoint2d(finalX, finalY)

                        Case AuxSheetPolicy.SheetBottomLike
                            finalX = anchor.X
                            finalY = ctx.AuxContentMinY - _opt.ViewClearanceCm - _opt.AuxOffsetCm

                            Return _tg.CreatePoint2d(finalX, finalY)

                        Case AuxSheetPolicy.SheetLeftLike
                            finalX = ctx.AuxContentMinX - _opt.ViewClearanceCm - _opt.AuxOffsetCm
                            finalY = anchor.Y

                            Return _tg.CreatePoint2d(finalX, finalY)

                        Case AuxSheetPolicy.SheetRightLike
                            finalX = ctx.AuxContentMaxX + _opt.ViewClearanceCm + _opt.AuxOffsetCm
                            finalY = anchor.Y

                            Return _tg.CreatePoint2d(finalX, finalY)
                    End Select
                End If

                ' This path runs when the sheet policy is off, and also when it is on but
                ' AuxPolicy matches none of the four cases. The anchor keeps its position along u
                ' and is pushed out along v.
                Dim uCoord As Double = ProjectOnAxis(anchor, ctx.AuxUX, ctx.AuxUY)
                ' A noteSide of zero counts as positive.
                Dim noteSign As Integer = If(ctx.AuxNoteSide >= 0, 1, -1)
                Dim vPoint As Double

                ' On the positive side, v is placed beyond AuxMaxV. On the negative side, it is
                ' placed below AuxMinV, each time by the clearance plus the offset.
                If noteSign > 0 Then
                    vPoint = ctx.AuxMaxV + _opt.ViewClearanceCm + _opt.AuxOffsetCm
                Else
                    vPoint = ctx.AuxMinV - _opt.ViewClearanceCm - _opt.AuxOffsetCm
                End If

                Return CreateAuxPoint(ctx, uCoord, vPoint)

            Case Else
                Return Nothing

        End Select
    End Function

    ''' <summary>
    ''' Returns the horizontal distance from the add point to the nearer of the text box's left and
    ''' right edges. For example, an add point at x = 8 with a box from 8.2 to 11 gives min(0.2,
    ''' 3.0) = 0.2.
    ''' </summary>
    Private Function CalculateAddPointToTextNearEdgeGapX(addPoint As Inventor.Point2d,
                                                     textBox As Inventor.Box2d) As Double
        Try
            If addPoint Is Nothing OrElse textBox Is Nothing Then Return 0.0

            Dim distanceToMin As Double = Math.Abs(textBox.MinPoint.X - addPoint.X)
            Dim distanceToMax As Double = Math.Abs(textBox.MaxPoint.X - addPoint.X)
            Dim nearestEdgeDistance As Double = Math.Min(distanceToMin, distanceToMax)

            If Double.IsNaN(nearestEdgeDistance) OrElse
           Double.IsInfinity(nearestEdgeDistance) Then
                Return 0.0
            End If

            ' Distances below 0.001, and NaN, infinity, null inputs or any exception, all yield 0.
            If nearestEdgeDistance < 0.001 Then
                Return 0.0
            End If

            Return nearestEdgeDistance

        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Searches the view's virtual slots in the order they were built, up to
    ''' MaxVirtualSlotsPerHole. Every probed slot is scored as a fallback before its freedom test,
    ''' so blocked slots can still become the forced placement. The first free slot whose real note
    ''' can be created and fitted ends the search. If none succeeds and ForcePlaceIfNoCleanSlot is
    ''' set, the best-scored candidate is placed instead.
    ''' </summary>
    Private Function PlaceHoleByHybridSlots(ctx As ViewContext,
                                        hole As HoleItem,
                                        groupInfo As NoteGroupInfo,
                                        collision As RoboAnnotationCollisionHelper,
                                        localPlacedBoxes As List(Of PlacedBoxInfo),
                                        label As String,
                                        stats As HoleStats) As Inventor.HoleThreadNote
        Dim virtualSlots As List(Of VirtualSlot) =
        BuildVirtualSlotsForView(ctx, hole, groupInfo.Width, groupInfo.Height, groupInfo)

        stats.VirtualSlotsBuilt = If(virtualSlots Is Nothing, 0, virtualSlots.Count)

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("VIRTUAL_SLOTS_BUILT",
               "label=" & label &
               " | count=" & stats.VirtualSlotsBuilt.ToString() &
               " | textSize=" & F(groupInfo.Width) & "x" & F(groupInfo.Height))
        End If

        ' Nothing is returned with no fallback attempt, even when forced placement is enabled.
        If virtualSlots Is Nothing OrElse virtualSlots.Count = 0 Then
            Return Nothing
        End If

        Dim bestFallback As FallbackCandidate = Nothing
        ' If MaxVirtualSlotsPerHole is zero or negative, no slot is probed, no fallback is
        ' recorded, and the method returns Nothing.
        Dim probeLimit As Integer = Math.Min(virtualSlots.Count, _opt.MaxVirtualSlotsPerHole)

        For i As Integer = 0 To probeLimit - 1
            Dim slot As VirtualSlot = virtualSlots(i)
            Dim rej As String = ""

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogTrace("VIRTUAL_SLOT_TEST",
                 "label=" & label &
                 " | i=" & i.ToString() &
                 " | slot=" & SlotText(slot))
            End If

            ' Scoring happens before the freedom test, so free slots are also candidates. This
            ' matters if the real note on a free slot then fails to fit.
            Dim fallbackCandidate As FallbackCandidate =
            EvaluateFallbackCandidate(ctx,
                              hole,
                              groupInfo,
                              slot,
                              collision,
                              localPlacedBoxes,
                              i,
                              "virtual_probe")

            UpdateBestFallback(bestFallback, fallbackCandidate, label, i)

            ' The rejection reason is written into rej, and the counters into stats.
            If Not IsVirtualSlotFree(ctx, slot, collision, localPlacedBoxes, rej, stats) Then
                If _opt.EnableVisualDebug AndAlso _opt.DrawVirtualRejectedBoxes AndAlso collision IsNot Nothing Then
                    collision.DebugOdrzuconyBox(slot.TargetBox)
                End If

                If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                    LogTrace("VIRTUAL_SLOT_REJECT",
                     "label=" & label &
                     " | i=" & i.ToString() &
                     " | reason=" & rej &
                     " | fallbackScore=" & If(fallbackCandidate Is Nothing, "-", F(fallbackCandidate.Score)) &
                     " | slot=" & SlotText(slot))
                End If

                Continue For
            End If

            If _opt.EnableVisualDebug AndAlso _opt.DrawVirtualAcceptedBoxes AndAlso collision IsNot Nothing Then
                collision.DebugWybranyBox(slot.TargetBox)
            End If

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogDetail("VIRTUAL_SLOT_ACCEPT",
                 "label=" & label &
                 " | i=" & i.ToString() &
                 " | slot=" & SlotText(slot))
            End If

            Dim createdNote As Inventor.HoleThreadNote =
            TryCreateAndFitRealNote(ctx,
                                    hole,
                                    groupInfo,
                                    slot,
                                    collision,
                                    localPlacedBoxes,
                                    label,
                                    stats)

            ' A free slot whose real note fails does not stop the search; the loop goes on to the
            ' next slot.
            If createdNote IsNot Nothing Then
                Return createdNote
            End If
        Next

        ' Reached only when no probed slot produced a note.
        If _opt.ForcePlaceIfNoCleanSlot AndAlso bestFallback IsNot Nothing Then
            Return TryCreateFallbackNote(ctx,
                                     hole,
                                     groupInfo,
                                     bestFallback,
                                     collision,
                                     label,
                                     stats)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps the lowest-scoring candidate seen so far, through a ByRef parameter. The comparison is
    ''' strict, so on a tie the earlier slot stays best.
    ''' </summary>
    Private Sub UpdateBestFallback(ByRef bestFallback As FallbackCandidate,
                               candidate As FallbackCandidate,
                               label As String,
                               slotIndex As Integer)
        If candidate Is Nothing OrElse candidate.Slot Is Nothing Then Exit Sub

        If bestFallback Is Nothing OrElse candidate.Score < bestFallback.Score Then
            bestFallback = candidate

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogDetail("FALLBACK_BEST_UPDATE",
                      "label=" & label &
                      " | i=" & slotIndex.ToString() &
                      " | score=" & F(candidate.Score) &
                      " | sidePenalty=" & F(candidate.SidePenalty) &
                      " | textScore=" & F(candidate.TextScore) &
                      " | leaderScore=" & F(candidate.LeaderScore) &
                      " | slotPenalty=" & F(candidate.SlotPenalty) &
                      " | reason=" & candidate.Reason &
                      " | slot=" & SlotText(candidate.Slot))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scores a slot as a placement of last resort; lower is better. The score is a weighted sum of
    ''' four parts: a wrong-side penalty, text-box collisions against the helper and against local
    ''' boxes, leader collisions when enabled, and a slot-order penalty. The score is recorded even
    ''' for slots that later pass the freedom test.
    ''' </summary>
    Private Function EvaluateFallbackCandidate(ctx As ViewContext,
                                               hole As HoleItem,
                                               groupInfo As NoteGroupInfo,
                                               slot As VirtualSlot,
                                               collision As RoboAnnotationCollisionHelper,
                                               localPlacedBoxes As List(Of PlacedBoxInfo),
                                               slotIndex As Integer,
                                               reason As String) As FallbackCandidate
        ' Without a target box, no candidate is produced, and UpdateBestFallback ignores the
        ' Nothing.
        If ctx Is Nothing OrElse hole Is Nothing OrElse slot Is Nothing OrElse slot.TargetBox Is Nothing Then
            Return Nothing
        End If

        Dim box As Inventor.Box2d = slot.TargetBox
        Dim addPt As Inventor.Point2d = BuildAddPointForSlot(slot, groupInfo)
        Dim sidePenalty As Double = CalculateSidePenalty(ctx, slot, box)
        Dim textScore As Double = 0.0

        If collision IsNot Nothing Then
            Try
                ' The collision helper's box score is added with -1.0 as its second argument. If
                ' the helper throws, this term adds nothing.
                textScore += collision.ObliczWspolczynnikKolizjiBoxa(box, -1.0)
            Catch
            End Try
        End If

        ' The local box score uses only the notes placed earlier in this view.
        textScore += CalculateLocalBoxCollisionScore(box, localPlacedBoxes)

        Dim leaderScore As Double = 0.0

        ' With CheckLeaderCollisions off, leaderScore stays 0, and only side, text and order terms
        ' rank candidates.
        If _opt.CheckLeaderCollisions Then
            Dim leaderSegments As List(Of LeaderSegmentInfo) =
            BuildFallbackLeaderSegmentsForSlot(hole.Center,
                                               addPt,
                                               box,
                                               "fallback_candidate")

            leaderScore += CalculateLocalLeaderCollisionScore(leaderSegments, localPlacedBoxes)
            leaderScore += CalculateGlobalLeaderCollisionScore(leaderSegments, collision)
        End If

        ' Slots farther from row and column zero, and slots later in the list, cost more. For
        ' example, row 1, column -2, index 3 with weight 0.5 gives 0.5 + 1.0 + 0.15 = 1.65.
        Dim slotPenalty As Double =
        Math.Abs(slot.RowIndex) * _opt.FallbackSlotOrderWeight +
        Math.Abs(slot.ColumnIndex) * _opt.FallbackSlotOrderWeight +
        slotIndex * _opt.FallbackSlotOrderWeight * 0.1

        ' The side, text and leader parts are scaled by their own option weights. The slot penalty
        ' is added as is, since its weight is already applied.
        Dim totalScore As Double =
        sidePenalty * _opt.FallbackWrongSidePenalty +
        textScore * _opt.FallbackTextCollisionWeight +
        leaderScore * _opt.FallbackLeaderCollisionWeight +
        slotPenalty

        Return New FallbackCandidate() With {
            .Slot = slot,
            .Score = totalScore,
            .SidePenalty = sidePenalty,
            .TextScore = textScore,
            .LeaderScore = leaderScore,
            .SlotPenalty = slotPenalty,
            .Reason = reason
        }
    End Function

End Class
