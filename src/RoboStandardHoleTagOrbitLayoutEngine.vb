' Repositions the hole tags of one Inventor hole table so each tag's text box sits on a circle
' around its hole, clear of nearby drawing content. Execute collects one OrbitItem per usable row,
' snapshots the surrounding obstacles into value structures, then visits the items in row order. A
' colliding tag is moved by MoveTag to the best spot that FindOrbitCandidate finds by stepping
' around the orbit and scoring each step with ScoreCandidate. Each finalized tag's real box joins
' the obstacles, so earlier rows constrain later ones. Optional overrides can replace detected
' centers and radii.
Imports Inventor
Imports System.Globalization

Public Class RoboStandardHoleTagOrbitLayoutEngine

    ''' <summary>
    ''' File and folder names handed to RoboLog by Log; every entry is also gated by
    ''' RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG.
    ''' </summary>
    Private Const LOG_FILE As String = "RoboStandardHoleTagOrbitLayout_log.txt"
    Private Const LOG_FOLDER As String = "ROBODRAW"
    ''' <summary>
    ''' When true and the layout log is on, one log line is written per scored orbit step; with the
    ''' default 35 steps per tag this multiplies the log size.
    ''' </summary>
    Private ENABLE_VERBOSE_CANDIDATE_LOG As Boolean = False

    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _view As Inventor.DrawingView
    Private ReadOnly _table As Inventor.HoleTable
    ''' <summary>
    ''' Taken from the view's Parent in the constructor; dimensions, notes, other hole tables and
    ''' the debug sketches are all read from or written to this sheet.
    ''' </summary>
    Private ReadOnly _sheet As Inventor.Sheet
    ''' <summary>
    ''' Creates every Point2d and Box2d this class builds; it stays Nothing when no application was
    ''' passed, which Execute reports as an invalid state.
    ''' </summary>
    Private ReadOnly _tg As Inventor.TransientGeometry
    ''' <summary>
    ''' Raw obstacle lists in sheet coordinates, filled by BuildObstacleMap; they feed
    ''' BuildFastObstacleSnapshot and the debug sketches rather than being scored directly.
    ''' </summary>
    Private ReadOnly _annotationRects As New List(Of Inventor.Box2d)
    Private ReadOnly _annotationSegments As New List(Of SegmentObstacle)
    Private ReadOnly _modelSegments As New List(Of SegmentObstacle)
    Private ReadOnly _modelCircles As New List(Of CircleObstacle)
    ''' <summary>
    ''' Holds only tags of other hole tables near the view; tags of this table become obstacles
    ''' later through _finalizedFastTagRects as they are finalized.
    ''' </summary>
    Private ReadOnly _existingTagRects As New List(Of Inventor.Box2d)
    ''' <summary>
    ''' Value-type copies of the raw lists, rebuilt by BuildFastObstacleSnapshot after the obstacle
    ''' map; of the obstacle lists, ScoreCandidate reads only these and _finalizedFastTagRects.
    ''' </summary>
    Private ReadOnly _fastAnnotationRects As New List(Of FastRect)
    Private ReadOnly _fastExistingTagRects As New List(Of FastRect)
    Private ReadOnly _fastAnnotationSegments As New List(Of FastSegmentObstacle)
    Private ReadOnly _fastModelSegments As New List(Of FastSegmentObstacle)
    Private ReadOnly _fastModelCircles As New List(Of FastCircleObstacle)
    ''' <summary>
    ''' Grows by one box per finalized tag, each already padded by TextPaddingCm, so later
    ''' candidates must keep clear of earlier results.
    ''' </summary>
    Private ReadOnly _finalizedFastTagRects As New List(Of FastRect)
    ''' <summary>
    ''' Deduplicates rectangle obstacles across both rectangle lists by kind plus corners rounded to
    ''' three decimals; see BoxKey.
    ''' </summary>
    Private ReadOnly _rectKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Debug rectangles gathered during the run and drawn by DrawVisualDebug: rejected candidates,
    ''' planned target boxes, and actual boxes after moves.
    ''' </summary>
    Private ReadOnly _debugRejectedRects As New List(Of Inventor.Box2d)
    Private ReadOnly _debugPlannedRects As New List(Of Inventor.Box2d)
    Private ReadOnly _debugActualRects As New List(Of Inventor.Box2d)
    ''' <summary>
    ''' Caller-supplied per-hole overrides with null entries removed; matched to rows by
    ''' FindGeometryOverride.
    ''' </summary>
    Private ReadOnly _geometryOverrides As New List(Of LorbetorStandardHoleTagOrbitGeometryOverride)

    ' --- Professional orbit settings (runtime tunables) ---
    Public Property VisualDebug As Boolean = False
    ''' <summary>
    ''' Step between tried orbit positions, in degrees; FindOrbitCandidate raises anything below 1
    ''' to 1.
    ''' </summary>
    Public Property AngleStepDegrees As Double = 10.0
    ''' <summary>
    ''' Largest sweep tried; the step count is Floor(MaximumSweepDegrees / step), so 350 with step
    ''' 10 tries sweeps 10 through 350 and does not come back to the starting angle.
    ''' </summary>
    Public Property MaximumSweepDegrees As Double = 350.0
    ''' <summary>
    ''' Clearance around tag text: added to the candidate box for rectangle tests, to each segment
    ''' and circle padding in the fast snapshot, and to each finalized tag box.
    ''' </summary>
    Public Property TextPaddingCm As Double = 0.04
    ''' <summary>
    ''' Padding for lines and circles taken from the view's drawing curves.
    ''' </summary>
    Public Property ModelLinePaddingCm As Double = 0.025
    ''' <summary>
    ''' Padding for dimension lines, extension lines and view sketch lines.
    ''' </summary>
    Public Property AnnotationLinePaddingCm As Double = 0.035
    ''' <summary>
    ''' Orbits below this radius, measured after any override, are dropped in CollectOrbitItems.
    ''' </summary>
    Public Property MinimumOrbitRadiusCm As Double = 0.05
    ''' <summary>
    ''' Cap on rejected candidate boxes kept per tag for the debug drawing.
    ''' </summary>
    Public Property DebugRejectedPerTag As Integer = 12
    ''' <summary>
    ''' When true the first collision-free step is used; when false every step is scored and
    ''' IsBetterFallback picks the winner, where a clean step still beats any colliding one.
    ''' </summary>
    Public Property StopOnFirstCleanCandidate As Boolean = True
    ''' <summary>
    ''' Margin around the view's box used by RectIsNearCurrentView to filter notes and other tables'
    ''' tags.
    ''' </summary>
    Public Property NearbyViewMarginCm As Double = 2.0

    ''' <summary>
    ''' Only stores references; no drawing geometry is read until Execute. _tg and _sheet stay
    ''' Nothing when their sources are Nothing, and Execute then refuses to run.
    ''' </summary>
    Public Sub New(inventorApp As Inventor.Application, view As Inventor.DrawingView, table As Inventor.HoleTable,
                   Optional geometryOverrides As List(Of LorbetorStandardHoleTagOrbitGeometryOverride) = Nothing)
        _inventor = inventorApp
        _view = view
        _table = table
        If geometryOverrides IsNot Nothing Then
            ' Null entries are dropped while copying, so the internal list holds only real
            ' overrides.
            For Each geometryOverride In geometryOverrides
                If geometryOverride IsNot Nothing Then
                    _geometryOverrides.Add(geometryOverride)
                End If
            Next
        End If
        If inventorApp IsNot Nothing Then _tg = inventorApp.TransientGeometry
        ' The view's Parent is taken as its sheet.
        If view IsNot Nothing Then _sheet = view.Parent
    End Sub

    ''' <summary>
    ''' Runs one full layout pass and reports counts; exceptions inside the pass are caught and
    ''' returned as a failed result carrying the exception type and message instead of being thrown.
    ''' </summary>
    Public Function Execute() As LorbetorStandardHoleTagOrbitLayoutResult
        Dim result As New LorbetorStandardHoleTagOrbitLayoutResult()
        Dim watch = Stopwatch.StartNew()

        If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
            Log("EXECUTE ENTER | inventorNothing=" & (_inventor Is Nothing).ToString() & _
                " | viewNothing=" & (_view Is Nothing).ToString() & _
                " | tableNothing=" & (_table Is Nothing).ToString() & _
                " | sheetNothing=" & (_sheet Is Nothing).ToString())
        End If

        ' All five references are required: _tg builds every point and box, _sheet supplies
        ' obstacles, and _table supplies the tags.
        If _inventor Is Nothing OrElse _view Is Nothing OrElse _table Is Nothing OrElse _sheet Is Nothing OrElse _tg Is Nothing Then
            result.Success = False
            result.Message = "Invalid engine state."
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("EXECUTE EXIT | reason=invalid state")
            Return result
        End If

        Try
            ' Lists are emptied first so the same instance can run Execute again without carrying
            ' obstacles or finalized boxes over from an earlier pass.
            ClearInternalState()

            Dim items = CollectOrbitItems()
            ' TotalTags counts collected items, not table rows; rows dropped during collection
            ' appear in no counter.
            result.TotalTags = items.Count

            ' A table without usable tags still counts as success, and no obstacles are collected.
            If items.Count = 0 Then
                result.Success = True
                result.Message = "No standard tags."
                If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("EXECUTE EXIT | reason=no orbit items | rows=" & _table.HoleTableRows.Count.ToString())
                Return result
            End If

            ' The obstacle map must be complete before the fast snapshot, because the snapshot
            ' only copies the raw lists.
            BuildObstacleMap(items)
            BuildFastObstacleSnapshot()

            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("RUN START | view=" & _view.Name &
                    " | tags=" & items.Count.ToString() &
                    " | annotationRects=" & _annotationRects.Count.ToString() &
                    " | annotationSegments=" & _annotationSegments.Count.ToString() &
                    " | modelSegments=" & _modelSegments.Count.ToString() &
                    " | modelCircles=" & _modelCircles.Count.ToString() &
                    " | existingTags=" & _existingTagRects.Count.ToString())
            End If

            ' Items are handled strictly in row order; each finalized tag becomes an obstacle, so
            ' a tag placed early can push later ones further around their orbits.
            For Each item In items
                ' Scores the tag where it is now, as sweep 0, against the obstacles and the tags
                ' finalized so far.
                Dim current = EvaluateCurrentCandidate(item, items)

                ' A clean current spot is kept, except when an override put the working contact on
                ' a different orbit; then the tag is moved to that normalized spot even though it
                ' is already clean.
                If current.IsClean Then
                    If item.RequiresGeometryCorrection Then
                        If VisualDebug Then _debugPlannedRects.Add(FastRectToBox(current.Rect))
                        ' The current candidate carries the normalized contact and the working
                        ' rectangle built in CollectOrbitItems.
                        Dim moved = MoveTag(item, current)
                        ' The actual box is recorded grown by 0.018 on every side, so its outline
                        ' sits just outside a planned box it matches exactly.
                        If item.CurrentRect IsNot Nothing Then _debugActualRects.Add(ExpandBox(item.CurrentRect, 0.018))
                        If moved Then
                            ' Clearing the flag records that the correction has been applied to
                            ' this item.
                            item.RequiresGeometryCorrection = False
                            result.MovedTags += 1
                            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                                Log("NORMALIZE OK | tag=" & item.Label &
                                    " | source=" & item.GeometryOverrideSource &
                                    " | radius=" & F(item.Radius) &
                                    " | finalPosition=" & PointText(item.CurrentPosition))
                            End If
                        Else
                            ' A failed normalization still finalizes the tag below, using whatever
                            ' box Inventor reports after the attempt.
                            result.SkippedTags += 1
                            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("NORMALIZE FAIL | tag=" & item.Label)
                        End If
                    Else
                        result.UnchangedTags += 1
                        ' An unchanged tag is recorded with the same box as both planned and
                        ' actual.
                        _debugPlannedRects.Add(CloneBox(item.CurrentRect))
                        _debugActualRects.Add(CloneBox(item.CurrentRect))
                        If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                            Log("KEEP | tag=" & item.Label &
                                " | quadrant=" & QuadrantText(current.Quadrant) &
                                " | position=" & PointText(item.CurrentPosition))
                        End If
                    End If
                    ' Finalizing refreshes the item from the live tag and adds its box as an
                    ' obstacle for the remaining items.
                    MarkItemFinalized(item)
                    Continue For
                End If

                ' Reached only when the current spot collides; searches the orbit for a better
                ' spot.
                Dim candidate = FindOrbitCandidate(item, items)
                ' Nothing comes back only when no step was scored, for example when
                ' MaximumSweepDegrees is smaller than the step.
                If candidate Is Nothing Then
                    result.SkippedTags += 1
                    If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("SKIP | tag=" & item.Label & " | reason=no candidate")
                    MarkItemFinalized(item)
                    Continue For
                End If

                ' A colliding candidate is still applied as the least bad spot found and is
                ' counted as a fallback.
                If Not candidate.IsClean Then result.FallbackTags += 1
                If VisualDebug Then _debugPlannedRects.Add(FastRectToBox(candidate.Rect))

                ' MoveTag reports success only when the final RangeBox lies within 0.01 of the
                ' planned box.
                Dim movedToCandidate = MoveTag(item, candidate)
                If item.CurrentRect IsNot Nothing Then _debugActualRects.Add(ExpandBox(item.CurrentRect, 0.018))

                If movedToCandidate Then
                    result.MovedTags += 1
                    If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                        Log("MOVE OK | tag=" & item.Label &
                            " | sweep=" & F(candidate.SweepDegrees) &
                            " | quadrant=" & QuadrantText(candidate.Quadrant) &
                            " | clean=" & candidate.IsClean.ToString() &
                            " | score=" & F(candidate.CollisionScore) &
                            " | actual=" & PointText(item.CurrentPosition))
                    End If
                Else
                    result.SkippedTags += 1
                    If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("MOVE FAIL | tag=" & item.Label)
                End If

                ' Finalized even after a failed move, so the tag blocks later tags from wherever
                ' it ended up.
                MarkItemFinalized(item)
            Next

            ' Debug sketches are drawn after all moves so the planned and actual lists are
            ' complete.
            If VisualDebug Then DrawVisualDebug()

            watch.Stop()
            result.Success = True
            ' SkippedTags is set on the result and logged but left out of Message.
            result.Message = "OK | moved=" & result.MovedTags.ToString() &
                             " | unchanged=" & result.UnchangedTags.ToString() &
                             " | fallback=" & result.FallbackTags.ToString()

            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("RUN END | elapsedMs=" & watch.ElapsedMilliseconds.ToString() &
                    " | moved=" & result.MovedTags.ToString() &
                    " | unchanged=" & result.UnchangedTags.ToString() &
                    " | fallback=" & result.FallbackTags.ToString() &
                    " | skipped=" & result.SkippedTags.ToString())
            End If

            Return result
        Catch ex As Exception
            watch.Stop()
            result.Success = False
            result.Message = ex.GetType().Name & " | " & ex.Message

            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("RUN FAIL | elapsedMs=" & watch.ElapsedMilliseconds.ToString() &
                    " | error=" & OneLine(ex.Message))
            End If

            If VisualDebug Then
                ' Debug drawing is wrapped so a failure there cannot replace the original error in
                ' the result.
                Try
                    DrawVisualDebug()
                Catch
                End Try
            End If

            Return result
        End Try
    End Function

    ''' <summary>
    ''' The override list is kept because it comes from the constructor; old debug sketches for this
    ''' view are deleted only when VisualDebug is on.
    ''' </summary>
    Private Sub ClearInternalState()
        _annotationRects.Clear()
        _annotationSegments.Clear()
        _modelSegments.Clear()
        _modelCircles.Clear()
        _existingTagRects.Clear()
        _fastAnnotationRects.Clear()
        _fastExistingTagRects.Clear()
        _fastAnnotationSegments.Clear()
        _fastModelSegments.Clear()
        _fastModelCircles.Clear()
        _finalizedFastTagRects.Clear()
        _rectKeys.Clear()
        _debugRejectedRects.Clear()
        _debugPlannedRects.Clear()
        _debugActualRects.Clear()
        If VisualDebug Then DeleteOldDebugSketches()
    End Sub

    ''' <summary>
    ''' An identity match on the referenced hole object wins over position; only when no override
    ''' holds the same object is the first override whose center lies within 0.003 of the detected
    ''' center used. Returns Nothing when neither matches.
    ''' </summary>
    Private Function FindGeometryOverride(referencedHole As Object, detectedCenter As Inventor.Point2d) As LorbetorStandardHoleTagOrbitGeometryOverride
        If _geometryOverrides Is Nothing OrElse _geometryOverrides.Count = 0 Then Return Nothing

        For Each geometryOverride In _geometryOverrides
            If geometryOverride Is Nothing Then Continue For
            If ReferenceEquals(geometryOverride.ReferencedHole, referencedHole) Then Return geometryOverride
        Next

        If detectedCenter IsNot Nothing Then
            For Each geometryOverride In _geometryOverrides
                If geometryOverride Is Nothing OrElse geometryOverride.Center Is Nothing Then Continue For
                If Distance(detectedCenter, geometryOverride.Center) <= 0.003 Then Return geometryOverride
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Turns each usable table row into an OrbitItem. A row is dropped if it has no tag, no
    ''' referenced hole, no readable center, no position or RangeBox, a zero-size box, or an orbit
    ''' radius below MinimumOrbitRadiusCm; most of these drops write a log line.
    ''' </summary>
    Private Function CollectOrbitItems() As List(Of OrbitItem)
        Dim items As New List(Of OrbitItem)

        ' Rows are enumerated in the table's own order, which becomes the processing order in
        ' Execute.
        For Each rowObj As Inventor.HoleTableRow In _table.HoleTableRows
            Dim tag As Inventor.HoleTag = Nothing
            Try
                ' Reads are wrapped so a row whose tag or hole cannot be read is skipped instead
                ' of aborting the pass.
                tag = rowObj.HoleTag
            Catch
            End Try

            If tag Is Nothing Then Continue For

            Dim referencedObject As Object = Nothing
            Try
                referencedObject = rowObj.ReferencedHole
            Catch
            End Try

            If referencedObject Is Nothing Then
                If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                    Log("COLLECT SKIP | tag=" & SafeTagText(tag) &
                        " | reason=ReferencedHole Nothing")
                End If
                Continue For
            End If

            ' Depth 0 starts TryGetHoleCenter's recursive search, which gives up beyond depth 5.
            Dim center = TryGetHoleCenter(referencedObject, 0)
            If center Is Nothing Then
                If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                    Log("COLLECT SKIP | tag=" & SafeTagText(tag) &
                        " | reason=center unavailable" &
                        " | referencedType=" & TypeName(referencedObject))
                End If
                Continue For
            End If

            Dim contactPoint As Inventor.Point2d = Nothing
            Dim existingRect As Inventor.Box2d = Nothing

            Try
                ' Fresh copies are made through _tg, so these values stay fixed when the tag moves
                ' later.
                contactPoint = ClonePoint(tag.Position)
                existingRect = CloneBox(tag.RangeBox)
            Catch
            End Try

            If contactPoint Is Nothing OrElse existingRect Is Nothing Then
                If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                    Log("COLLECT SKIP | tag=" & SafeTagText(tag) &
                        " | reason=position or RangeBox unavailable")
                End If
                Continue For
            End If

            ' Width and height come from the current RangeBox and are reused unchanged for every
            ' candidate box built later.
            Dim textWidth As Double = existingRect.MaxPoint.X - existingRect.MinPoint.X
            Dim textHeight As Double = existingRect.MaxPoint.Y - existingRect.MinPoint.Y

            ' A zero or negative width or height drops the row without a log entry.
            If textWidth <= 0.0 OrElse textHeight <= 0.0 Then
                Continue For
            End If

            Dim orbitCenter As Inventor.Point2d = ClonePoint(center)
            ' Without an override the orbit radius is the distance from the hole center to the tag
            ' position; center (0,0) and tag at (0.3,0.4) give radius 0.5.
            Dim radius As Double = Distance(orbitCenter, contactPoint)
            Dim normalizedContactPoint As Inventor.Point2d = ClonePoint(contactPoint)
            Dim requiresGeometryCorrection As Boolean = False
            ' Stays empty without an override; it only appears in log lines.
            Dim geometryOverrideSource As String = ""
            Dim geometryOverride As LorbetorStandardHoleTagOrbitGeometryOverride =
                FindGeometryOverride(referencedObject, center)

            ' An override applies only when it has a center and a radius above 0.0001.
            If geometryOverride IsNot Nothing AndAlso geometryOverride.Center IsNot Nothing AndAlso
               geometryOverride.Radius > 0.0001 Then
                orbitCenter = ClonePoint(geometryOverride.Center)
                radius = geometryOverride.Radius
                geometryOverrideSource = geometryOverride.Source

                Dim directionX As Double
                Dim directionY As Double
                ' The working direction is the override's preferred direction when it has one,
                ' otherwise the direction from the override center toward the tag's actual
                ' position.
                If geometryOverride.HasPreferredDirection Then
                    directionX = geometryOverride.PreferredDirectionX
                    directionY = geometryOverride.PreferredDirectionY
                Else
                    directionX = contactPoint.X - orbitCenter.X
                    directionY = contactPoint.Y - orbitCenter.Y
                End If

                Dim directionLength As Double = Math.Sqrt(directionX * directionX + directionY * directionY)
                ' A zero-length direction, such as a tag sitting exactly on the override center,
                ' falls back to the 45-degree diagonal (1,1)/√2.
                If directionLength <= 0.000001 Then
                    directionX = 1.0
                    directionY = 1.0
                    directionLength = Math.Sqrt(2.0)
                End If
                directionX /= directionLength
                directionY /= directionLength

                ' The working contact is placed on the override circle: center (0,0), radius 1 and
                ' tag at (2,0) give (1,0).
                normalizedContactPoint = _tg.CreatePoint2d(orbitCenter.X + directionX * radius,
                                                          orbitCenter.Y + directionY * radius)
                ' In that example the contact moved by 1, above 0.001, so the tag is flagged and
                ' will be moved even if its spot is clean.
                requiresGeometryCorrection = Distance(contactPoint, normalizedContactPoint) > 0.001

                If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                    Log("COLLECT OVERRIDE | tag=" & SafeTagText(tag) &
                        " | source=" & geometryOverrideSource &
                        " | detectedCenter=" & PointText(center) &
                        " | overrideCenter=" & PointText(orbitCenter) &
                        " | actualContact=" & PointText(contactPoint) &
                        " | normalizedContact=" & PointText(normalizedContactPoint) &
                        " | actualRadius=" & F(Distance(orbitCenter, contactPoint)) &
                        " | overrideRadius=" & F(radius) &
                        " | requiresCorrection=" & requiresGeometryCorrection.ToString())
                End If
            End If

            ' Checked after the override, so an override radius below the minimum also drops the
            ' row.
            If radius < MinimumOrbitRadiusCm Then
                If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                    Log("COLLECT SKIP | tag=" & SafeTagText(tag) &
                        " | reason=orbit radius too small" &
                        " | radius=" & F(radius))
                End If
                Continue For
            End If

            Dim item As New OrbitItem() With {
                .Row = rowObj,
                .Tag = tag,
                .ReferencedHole = referencedObject,
                .Label = SafeTagText(tag),
                .Center = orbitCenter,
                .CurrentPosition = normalizedContactPoint,
                .CurrentRect = existingRect,
                .TextWidth = textWidth,
                .TextHeight = textHeight,
                .Radius = radius,
                .RequiresGeometryCorrection = requiresGeometryCorrection,
                .GeometryOverrideSource = geometryOverrideSource
            }
            ' The working box hangs off the working contact on the side facing away from the
            ' center, chosen by quadrant.
            Dim initialWorkingRect As Inventor.Box2d =
                BuildRectFromContact(item, normalizedContactPoint, GetQuadrant(orbitCenter, normalizedContactPoint))
            ' The rebuilt box replaces the actual RangeBox only under an override; otherwise the
            ' real box is what gets scored.
            If geometryOverride IsNot Nothing AndAlso geometryOverride.Center IsNot Nothing AndAlso
               geometryOverride.Radius > 0.0001 Then
                item.CurrentRect = CloneBox(initialWorkingRect)
            End If

            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("COLLECT TAG | tag=" & item.Label &
                    " | center=" & PointText(orbitCenter) &
                    " | actualContact=" & PointText(contactPoint) &
                    " | workingContact=" & PointText(item.CurrentPosition) &
                    " | quadrant=" & QuadrantText(GetQuadrant(orbitCenter, item.CurrentPosition)) &
                    " | radius=" & F(radius) &
                    " | width=" & F(textWidth) &
                    " | height=" & F(textHeight) &
                    " | actualRect=" & BoxText(existingRect) &
                    " | workingRect=" & BoxText(item.CurrentRect) &
                    " | requiresCorrection=" & item.RequiresGeometryCorrection.ToString())
            End If

            items.Add(item)
        Next

        Return items
    End Function

    ''' <summary>
    ''' Copies the raw obstacle lists into value structures for the scoring loop, skipping null
    ''' entries, segments without both endpoints and circles without a positive radius.
    ''' </summary>
    Private Sub BuildFastObstacleSnapshot()
        _fastAnnotationRects.Clear()
        _fastExistingTagRects.Clear()
        _fastAnnotationSegments.Clear()
        _fastModelSegments.Clear()
        _fastModelCircles.Clear()

        For Each sourceRect In _annotationRects
            If sourceRect Is Nothing Then Continue For
            _fastAnnotationRects.Add(ToFastRect(sourceRect))
        Next

        For Each sourceRect In _existingTagRects
            If sourceRect Is Nothing Then Continue For
            _fastExistingTagRects.Add(ToFastRect(sourceRect))
        Next

        ' Segment and circle padding absorb TextPaddingCm here because ScoreCandidate tests them
        ' against the unpadded candidate box; an annotation line with the default 0.035 thus needs
        ' 0.075 of clearance.
        For Each segment In _annotationSegments
            If segment Is Nothing OrElse segment.A Is Nothing OrElse segment.B Is Nothing Then Continue For
            _fastAnnotationSegments.Add(New FastSegmentObstacle With {
                .AX = segment.A.X,
                .AY = segment.A.Y,
                .BX = segment.B.X,
                .BY = segment.B.Y,
                .Padding = segment.Padding + TextPaddingCm
            })
        Next

        ' A view line with the default 0.025 padding ends up needing 0.065 of clearance.
        For Each segment In _modelSegments
            If segment Is Nothing OrElse segment.A Is Nothing OrElse segment.B Is Nothing Then Continue For
            _fastModelSegments.Add(New FastSegmentObstacle With {
                .AX = segment.A.X,
                .AY = segment.A.Y,
                .BX = segment.B.X,
                .BY = segment.B.Y,
                .Padding = segment.Padding + TextPaddingCm
            })
        Next

        For Each circle In _modelCircles
            If circle Is Nothing OrElse circle.Center Is Nothing OrElse circle.Radius <= 0.0 Then Continue For
            _fastModelCircles.Add(New FastCircleObstacle With {
                .CenterX = circle.Center.X,
                .CenterY = circle.Center.Y,
                .Radius = circle.Radius,
                .Padding = circle.Padding + TextPaddingCm
            })
        Next

        If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
            Log("FAST SNAPSHOT | annotationRects=" & _fastAnnotationRects.Count.ToString() &
                " | existingTagRects=" & _fastExistingTagRects.Count.ToString() &
                " | annotationSegments=" & _fastAnnotationSegments.Count.ToString() &
                " | modelSegments=" & _fastModelSegments.Count.ToString() &
                " | modelCircles=" & _fastModelCircles.Count.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Wraps the item's working contact and box as a sweep-0 candidate and scores it; the quadrant
    ''' is recomputed from the contact, but the box is the stored one rather than a rebuilt one.
    ''' </summary>
    Private Function EvaluateCurrentCandidate(item As OrbitItem, allItems As List(Of OrbitItem)) As OrbitCandidate
        Dim fastPosition As FastPoint = ToFastPoint(item.CurrentPosition)

        Dim candidate As New OrbitCandidate() With {
            .Position = fastPosition,
            .Rect = ToFastRect(item.CurrentRect),
            .Quadrant = GetFastQuadrant(item.Center.X, item.Center.Y, fastPosition.X, fastPosition.Y),
            .SweepDegrees = 0.0
        }

        ScoreCandidate(item, candidate, allItems)
        Return candidate
    End Function

    ''' <summary>
    ''' Walks the orbit in fixed steps from the working contact's angle, keeping the radius and
    ''' increasing the Atan2 angle, and returns either the first clean step or the best colliding
    ''' one.
    ''' </summary>
    Private Function FindOrbitCandidate(item As OrbitItem, allItems As List(Of OrbitItem)) As OrbitCandidate
        Dim cx As Double = item.Center.X
        Dim cy As Double = item.Center.Y
        Dim px As Double = item.CurrentPosition.X
        Dim py As Double = item.CurrentPosition.Y

        ' Start angle in radians; a contact straight above the center gives π/2.
        Dim startAngle As Double = Math.Atan2(py - cy, px - cx)

        Dim angleStep As Double = Math.Max(1.0, AngleStepDegrees)      ' radyan değil, DERECE olmalı!
        Dim maxSweepDeg As Double = MaximumSweepDegrees
        ' With the defaults, Floor(350 / 10) = 35 steps at sweeps 10, 20, …, 350; with step 7,
        ' Floor(350 / 7) = 50 steps, the last landing exactly on 350.
        Dim maxSteps As Integer = CInt(Math.Floor(maxSweepDeg / angleStep))
        Dim debugRejectedForTag As Integer = 0

        Dim bestFallback As OrbitCandidate = Nothing

        ' Starting at 1 skips the current angle, which EvaluateCurrentCandidate already scored.
        For stepIndex As Integer = 1 To maxSteps
            Dim sweepDeg As Double = angleStep * stepIndex
            ' From a start of π/2, sweep 90 lands directly left of the center.
            Dim angle As Double = startAngle + DegreesToRadians(sweepDeg)

            Dim cand As New OrbitCandidate
            ' Each step stays on the same radius; only the angle changes, and the box is rebuilt
            ' from the new contact and its quadrant.
            cand.Position = New FastPoint With {
                .X = cx + item.Radius * Math.Cos(angle),
                .Y = cy + item.Radius * Math.Sin(angle)
            }
            cand.Quadrant = GetFastQuadrant(cx, cy, cand.Position.X, cand.Position.Y)
            cand.Rect = BuildFastRectFromContact(item, cand.Position, cand.Quadrant)
            cand.SweepDegrees = sweepDeg

            ScoreCandidate(item, cand, allItems)

            If ENABLE_VERBOSE_CANDIDATE_LOG AndAlso RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("CANDIDATE | tag=" & item.Label & _
                    " | sweep=" & F(sweepDeg) & _
                    " | quadrant=" & QuadrantText(cand.Quadrant) & _
                    " | contact=" & FastPointText(cand.Position) & _
                    " | rect=" & FastRectText(cand.Rect) & _
                    " | clean=" & cand.IsClean.ToString() & _
                    " | collisions=" & cand.CollisionCount.ToString() & _
                    " | severity=" & F(cand.CollisionSeverity) & _
                    " | score=" & F(cand.CollisionScore))
            End If

            ' With StopOnFirstCleanCandidate the smallest clean sweep wins; otherwise clean steps
            ' compete through IsBetterFallback, where zero collisions ranks ahead of any hit.
            If cand.IsClean Then
                If StopOnFirstCleanCandidate Then Return cand
                If IsBetterFallback(cand, bestFallback) Then bestFallback = cand
            Else
                ' Only the first DebugRejectedPerTag colliding boxes per tag are kept for the
                ' debug sketch.
                If VisualDebug AndAlso debugRejectedForTag < DebugRejectedPerTag Then
                    _debugRejectedRects.Add(FastRectToBox(cand.Rect))
                    debugRejectedForTag += 1
                End If
                If IsBetterFallback(cand, bestFallback) Then bestFallback = cand
            End If
        Next

        ' Returns the best colliding step when no clean step was returned early, or Nothing when
        ' the loop ran zero times.
        Return bestFallback
    End Function

    ''' <summary>
    ''' Ranks by collision count, then by severity (differences up to 0.000001 count as equal), then
    ''' by the smaller sweep, so ties go to the spot nearest the start. CollisionScore is not
    ''' consulted; one hit of severity 18 beats two hits of severity 6 each.
    ''' </summary>
    Private Function IsBetterFallback(candidate As OrbitCandidate, currentBest As OrbitCandidate) As Boolean
        If candidate Is Nothing Then Return False
        If currentBest Is Nothing Then Return True

        If candidate.CollisionCount <> currentBest.CollisionCount Then
            Return candidate.CollisionCount < currentBest.CollisionCount
        End If

        If Math.Abs(candidate.CollisionSeverity - currentBest.CollisionSeverity) > 0.000001 Then
            Return candidate.CollisionSeverity < currentBest.CollisionSeverity
        End If

        Return candidate.SweepDegrees < currentBest.SweepDegrees
    End Function

    ''' <summary>
    ''' Classifies the contact's offset from the center; dy = 0 falls into First or Second, dx = 0
    ''' into First or Fourth, and a contact exactly on the center gives First.
    ''' </summary>
    Private Function GetQuadrant(center As Inventor.Point2d, contactPoint As Inventor.Point2d) As OrbitQuadrant
        Dim dx As Double = contactPoint.X - center.X
        Dim dy As Double = contactPoint.Y - center.Y

        If dx >= 0.0 AndAlso dy >= 0.0 Then Return OrbitQuadrant.First
        If dx < 0.0 AndAlso dy >= 0.0 Then Return OrbitQuadrant.Second
        If dx < 0.0 AndAlso dy < 0.0 Then Return OrbitQuadrant.Third
        Return OrbitQuadrant.Fourth
    End Function

    ''' <summary>
    ''' Places the text box with one corner on the contact so it extends away from the center: right
    ''' and up in First, left and up in Second, left and down in Third, right and down otherwise.
    ''' Center (0,0), contact (1,1), width 2 and height 0.5 give (1,1)-(3,1.5).
    ''' </summary>
    Private Function BuildRectFromContact(item As OrbitItem,
                                          contactPoint As Inventor.Point2d,
                                          quadrant As OrbitQuadrant) As Inventor.Box2d
        Dim minX As Double
        Dim minY As Double
        Dim maxX As Double
        Dim maxY As Double

        Select Case quadrant
            Case OrbitQuadrant.First
                minX = contactPoint.X
                minY = contactPoint.Y
                maxX = contactPoint.X + item.TextWidth
                maxY = contactPoint.Y + item.TextHeight

            Case OrbitQuadrant.Second
                minX = contactPoint.X - item.TextWidth
                minY = contactPoint.Y
                maxX = contactPoint.X
                maxY = contactPoint.Y + item.TextHeight

            Case OrbitQuadrant.Third
                minX = contactPoint.X - item.TextWidth
                minY = contactPoint.Y - item.TextHeight
                maxX = contactPoint.X
                maxY = contactPoint.Y

            Case Else
                minX = contactPoint.X
                minY = contactPoint.Y - item.TextHeight
                maxX = contactPoint.X + item.TextWidth
                maxY = contactPoint.Y
        End Select

        Return CreateBox(minX, minY, maxX, maxY)
    End Function

    ''' <summary>
    ''' Same corner placement as BuildRectFromContact on value types, used for every orbit step so
    ''' the search creates no Inventor objects.
    ''' </summary>
    Private Function BuildFastRectFromContact(item As OrbitItem,
                                               contactPoint As FastPoint,
                                               quadrant As OrbitQuadrant) As FastRect
        Dim rect As New FastRect()

        Select Case quadrant
            Case OrbitQuadrant.First
                rect.MinX = contactPoint.X
                rect.MinY = contactPoint.Y
                rect.MaxX = contactPoint.X + item.TextWidth
                rect.MaxY = contactPoint.Y + item.TextHeight

            Case OrbitQuadrant.Second
                rect.MinX = contactPoint.X - item.TextWidth
                rect.MinY = contactPoint.Y
                rect.MaxX = contactPoint.X
                rect.MaxY = contactPoint.Y + item.TextHeight

            Case OrbitQuadrant.Third
                rect.MinX = contactPoint.X - item.TextWidth
                rect.MinY = contactPoint.Y - item.TextHeight
                rect.MaxX = contactPoint.X
                rect.MaxY = contactPoint.Y

            Case Else
                rect.MinX = contactPoint.X
                rect.MinY = contactPoint.Y - item.TextHeight
                rect.MaxX = contactPoint.X + item.TextWidth
                rect.MaxY = contactPoint.Y
        End Select

        Return rect
    End Function

    ''' <summary>
    ''' Same rule as GetQuadrant, applied to plain coordinates.
    ''' </summary>
    Private Function GetFastQuadrant(centerX As Double, centerY As Double, contactX As Double, contactY As Double) As OrbitQuadrant
        Dim dx As Double = contactX - centerX
        Dim dy As Double = contactY - centerY

        If dx >= 0.0 AndAlso dy >= 0.0 Then Return OrbitQuadrant.First
        If dx < 0.0 AndAlso dy >= 0.0 Then Return OrbitQuadrant.Second
        If dx < 0.0 AndAlso dy < 0.0 Then Return OrbitQuadrant.Third
        Return OrbitQuadrant.Fourth
    End Function

    ''' <summary>
    ''' Text used only in log output.
    ''' </summary>
    Private Function QuadrantText(quadrant As OrbitQuadrant) As String
        Select Case quadrant
            Case OrbitQuadrant.First : Return "Q1_LEFT_BOTTOM"
            Case OrbitQuadrant.Second : Return "Q2_RIGHT_BOTTOM"
            Case OrbitQuadrant.Third : Return "Q3_RIGHT_TOP"
            Case OrbitQuadrant.Fourth : Return "Q4_LEFT_TOP"
            Case Else : Return "UNKNOWN"
        End Select
    End Function

    Private Sub ScoreCandidate(item As OrbitItem,
                               candidate As OrbitCandidate,
                               allItems As List(Of OrbitItem))
        ' Invalid input gets maximum values so such a candidate loses every comparison.
        If item Is Nothing OrElse item.Center Is Nothing OrElse candidate Is Nothing Then
            If candidate IsNot Nothing Then
                candidate.CollisionCount = Integer.MaxValue
                candidate.CollisionSeverity = Double.MaxValue
                candidate.CollisionScore = Double.MaxValue
            End If
            Return
        End If

        Dim rect = candidate.Rect
        ' A 2×0.5 box with padding 0.04 becomes 2.08×0.58 for the rectangle tests.
        Dim expandedRect = FastExpandRect(rect, TextPaddingCm)
        Dim centerX As Double = item.Center.X
        Dim centerY As Double = item.Center.Y
        Dim collisionCount As Integer = 0
        Dim collisionSeverity As Double = 0.0

        For Each obj In _fastAnnotationRects
            If FastRectsIntersect(expandedRect, obj) Then
                collisionCount += 1
                ' Overlap is a share of the padded candidate box, so burying half of it under a
                ' note adds 10 + 0.5×20 = 20.
                collisionSeverity += 10.0 + FastOverlapRatio(expandedRect, obj) * 20.0
            End If
        Next

        For Each obj In _fastExistingTagRects
            If FastRectsIntersect(expandedRect, obj) Then
                collisionCount += 1
                collisionSeverity += 12.0 + FastOverlapRatio(expandedRect, obj) * 25.0
            End If
        Next

        For Each seg In _fastAnnotationSegments
            Dim penetrationRatio As Double = 0.0
            If FastTryGetSegmentPenetrationRatio(seg, rect, penetrationRatio) Then
                collisionCount += 1
                collisionSeverity += 5.0 + penetrationRatio * 10.0
            End If
        Next

        For Each seg In _fastModelSegments
            Dim penetrationRatio As Double = 0.0
            If FastTryGetSegmentPenetrationRatio(seg, rect, penetrationRatio) Then
                collisionCount += 1
                collisionSeverity += 1.0 + penetrationRatio * 10.0
            End If
        Next

        ' The tolerance is compared with a squared distance, so centers within 0.02 of each other
        ' count as the same.
        Dim centerTolerance As Double = 0.0004
        For Each circle In _fastModelCircles
            Dim dx As Double = centerX - circle.CenterX
            Dim dy As Double = centerY - circle.CenterY
            ' A circle concentric with the orbit and within 0.03 of its radius is ignored; each
            ' candidate's corner lies on that circle, so testing it would flag every step.
            Dim isSelfCircle As Boolean = (dx * dx + dy * dy <= centerTolerance) AndAlso Math.Abs(item.Radius - circle.Radius) <= 0.03
            If isSelfCircle Then Continue For

            Dim penetrationRatio As Double = 0.0
            If FastTryGetCirclePenetrationRatio(circle, rect, penetrationRatio) Then
                collisionCount += 1
                collisionSeverity += 1.0 + penetrationRatio * 10.0
            End If
        Next

        ' Finalized boxes already carry TextPaddingCm and the candidate is padded again, so two
        ' tags of this table keep about twice that gap apart.
        For Each finalizedRect In _finalizedFastTagRects
            If FastRectsIntersect(expandedRect, finalizedRect) Then
                collisionCount += 1
                collisionSeverity += 12.0 + FastOverlapRatio(expandedRect, finalizedRect) * 25.0
            End If
        Next

        candidate.CollisionCount = collisionCount
        candidate.CollisionSeverity = collisionSeverity
        ' Count dominates at 100000 per hit; one hit of severity 15 scores 115000. The value
        ' appears in logs and in the result's fallback reporting only through the log.
        candidate.CollisionScore = collisionCount * 100000.0 + collisionSeverity * 1000.0
    End Sub

    ''' <summary>
    ''' Reads the four corner values once so scoring works on plain doubles.
    ''' </summary>
    Private Function ToFastRect(source As Inventor.Box2d) As FastRect
        Dim minPoint = source.MinPoint
        Dim maxPoint = source.MaxPoint

        Return New FastRect With {
            .MinX = minPoint.X,
            .MinY = minPoint.Y,
            .MaxX = maxPoint.X,
            .MaxY = maxPoint.Y
        }
    End Function

    Private Function ToFastPoint(source As Inventor.Point2d) As FastPoint
        Return New FastPoint With {
            .X = source.X,
            .Y = source.Y
        }
    End Function

    Private Function FastRectToBox(source As FastRect) As Inventor.Box2d
        Return CreateBox(source.MinX, source.MinY, source.MaxX, source.MaxY)
    End Function

    Private Function FastPointText(point As FastPoint) As String
        Return "(" & F(point.X) & "," & F(point.Y) & ")"
    End Function

    Private Function FastRectText(rect As FastRect) As String
        Return "(" & F(rect.MinX) & "," & F(rect.MinY) & ")-(" & F(rect.MaxX) & "," & F(rect.MaxY) & ")"
    End Function

    ''' <summary>
    ''' Largest absolute difference among the four corner coordinates; actual (1.1,0.95)-(3.1,1.45)
    ''' against (1,1)-(3,1.5) gives 0.1. A missing box gives Double.MaxValue, which fails any
    ''' tolerance check.
    ''' </summary>
    Private Function FastBoxDifference(actualBox As Inventor.Box2d, targetBox As FastRect) As Double
        If actualBox Is Nothing Then Return Double.MaxValue

        Return Math.Max(
            Math.Max(Math.Abs(actualBox.MinPoint.X - targetBox.MinX), _
                Math.Abs(actualBox.MinPoint.Y - targetBox.MinY)),
            Math.Max(Math.Abs(actualBox.MaxPoint.X - targetBox.MaxX), _
                Math.Abs(actualBox.MaxPoint.Y - targetBox.MaxY)))
    End Function

    ''' <summary>
    ''' Straight-line distance between actual and planned contact, used in the move log; a missing
    ''' point gives Double.MaxValue.
    ''' </summary>
    Private Function FastPointDifference(actualPoint As Inventor.Point2d, targetPoint As FastPoint) As Double
        If actualPoint Is Nothing Then Return Double.MaxValue

        Dim dx As Double = actualPoint.X - targetPoint.X
        Dim dy As Double = actualPoint.Y - targetPoint.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    Private Function FastExpandRect(source As FastRect, padding As Double) As FastRect
        Return New FastRect With {
            .MinX = source.MinX - padding,
            .MinY = source.MinY - padding,
            .MaxX = source.MaxX + padding,
            .MaxY = source.MaxY + padding
        }
    End Function

    ''' <summary>
    ''' Touching edges count as intersecting, since only strict separation returns False.
    ''' </summary>
    Private Function FastRectsIntersect(first As FastRect, second As FastRect) As Boolean
        If first.MaxX < second.MinX Then Return False
        If first.MinX > second.MaxX Then Return False
        If first.MaxY < second.MinY Then Return False
        If first.MinY > second.MaxY Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Overlap area divided by the first box's area, floored at 0.000001; a 2×1 box overlapped over
    ''' 1×0.5 gives 0.25. Boxes that only touch give 0.
    ''' </summary>
    Private Function FastOverlapRatio(first As FastRect, second As FastRect) As Double
        Dim overlapWidth As Double = Math.Min(first.MaxX, second.MaxX) - Math.Max(first.MinX, second.MinX)
        Dim overlapHeight As Double = Math.Min(first.MaxY, second.MaxY) - Math.Max(first.MinY, second.MinY)
        If overlapWidth <= 0.0 OrElse overlapHeight <= 0.0 Then Return 0.0

        Dim overlapArea As Double = overlapWidth * overlapHeight
        Dim firstArea As Double = Math.Max(0.000001, (first.MaxX - first.MinX) * (first.MaxY - first.MinY))
        Return overlapArea / firstArea
    End Function

    ''' <summary>
    ''' Reports a hit when the segment passes through the box grown by the segment's padding, and
    ''' measures depth by how close the clipped segment comes to the box center, scaled by
    ''' half-width and half-height with the larger ratio used: 1 through the center, 0 along the
    ''' edge.
    ''' </summary>
    Private Function FastTryGetSegmentPenetrationRatio(segment As FastSegmentObstacle,
                                                       rect As FastRect,
                                                       ByRef penetrationRatio As Double) As Boolean
        penetrationRatio = 0.0
        Dim expandedRect As FastRect = FastExpandRect(rect, segment.Padding)
        Dim clippedX0 As Double
        Dim clippedY0 As Double
        Dim clippedX1 As Double
        Dim clippedY1 As Double

        If Not FastTryClipSegmentToRect(segment.AX, segment.AY,
                                        segment.BX, segment.BY,
                                        expandedRect, clippedX0, clippedY0,
                                        clippedX1, clippedY1) Then Return False

        Dim centerX As Double = (expandedRect.MinX + expandedRect.MaxX) / 2.0
        Dim centerY As Double = (expandedRect.MinY + expandedRect.MaxY) / 2.0
        Dim halfWidth As Double = Math.Max((expandedRect.MaxX - expandedRect.MinX) / 2.0, 0.000001)
        Dim halfHeight As Double = Math.Max((expandedRect.MaxY - expandedRect.MinY) / 2.0, 0.000001)
        Dim dx As Double = clippedX1 - clippedX0
        Dim dy As Double = clippedY1 - clippedY0
        Dim lengthSquared As Double = dx * dx + dy * dy
        Dim nearestX As Double = clippedX0
        Dim nearestY As Double = clippedY0

        ' For a clipped part shorter than 0.00001 the first clipped point stands in for the
        ' segment.
        If lengthSquared > 0.0000000001 Then
            Dim t As Double = ((centerX - clippedX0) * dx + (centerY - clippedY0) * dy) / lengthSquared
            t = Math.Max(0.0, Math.Min(1.0, t))
            nearestX = clippedX0 + t * dx
            nearestY = clippedY0 + t * dy
        End If

        ' A horizontal line crossing a box with half-height 0.5 at 0.25 above its center gives
        ' offset 0.5 and penetration 0.5.
        Dim normalizedDx As Double = Math.Abs(nearestX - centerX) / halfWidth
        Dim normalizedDy As Double = Math.Abs(nearestY - centerY) / halfHeight
        Dim normalizedOffset As Double = Math.Max(normalizedDx, normalizedDy)
        normalizedOffset = Math.Max(0.0, Math.Min(1.0, normalizedOffset))
        penetrationRatio = 1.0 - normalizedOffset
        Return True
    End Function

    ''' <summary>
    ''' Liang–Barsky clipping: each of the four box sides narrows the segment's parameter range
    ''' [0,1], and the surviving range gives the clipped endpoints; False when the segment misses
    ''' the box.
    ''' </summary>
    Private Function FastTryClipSegmentToRect(x0 As Double,
                                              y0 As Double,
                                              x1 As Double,
                                              y1 As Double,
                                              rect As FastRect,
                                              ByRef clippedX0 As Double,
                                              ByRef clippedY0 As Double,
                                              ByRef clippedX1 As Double,
                                              ByRef clippedY1 As Double) As Boolean
        Dim dx As Double = x1 - x0
        Dim dy As Double = y1 - y0
        Dim t0 As Double = 0.0
        Dim t1 As Double = 1.0

        If Not ClipSegmentParameter(-dx, x0 - rect.MinX, t0, t1) Then Return False
        If Not ClipSegmentParameter(dx, rect.MaxX - x0, t0, t1) Then Return False
        If Not ClipSegmentParameter(-dy, y0 - rect.MinY, t0, t1) Then Return False
        If Not ClipSegmentParameter(dy, rect.MaxY - y0, t0, t1) Then Return False

        clippedX0 = x0 + t0 * dx
        clippedY0 = y0 + t0 * dy
        clippedX1 = x0 + t1 * dx
        clippedY1 = y0 + t1 * dy
        Return True
    End Function

    ''' <summary>
    ''' A hit means the circle's outline crosses the padded box: the nearest box point must lie
    ''' within the radius and the farthest corner beyond it. A box entirely inside the disc, or
    ''' entirely outside, is therefore no collision.
    ''' </summary>
    Private Function FastTryGetCirclePenetrationRatio(circle As FastCircleObstacle,
                                                      rect As FastRect,
                                                      ByRef penetrationRatio As Double) As Boolean
        penetrationRatio = 0.0
        If circle.Radius <= 0.0 Then Return False
        Dim expandedRect As FastRect = FastExpandRect(rect, circle.Padding)
        Dim nearestX As Double = Math.Max(expandedRect.MinX, Math.Min(circle.CenterX, expandedRect.MaxX))
        Dim nearestY As Double = Math.Max(expandedRect.MinY, Math.Min(circle.CenterY, expandedRect.MaxY))
        Dim dx0 As Double = nearestX - circle.CenterX
        Dim dy0 As Double = nearestY - circle.CenterY
        Dim nearestDistanceSquared As Double = dx0 * dx0 + dy0 * dy0
        Dim radiusSquared As Double = circle.Radius * circle.Radius

        If radiusSquared < nearestDistanceSquared Then Return False

        Dim cornerDx1 As Double = expandedRect.MinX - circle.CenterX
        Dim cornerDx2 As Double = expandedRect.MaxX - circle.CenterX
        Dim cornerDy1 As Double = expandedRect.MinY - circle.CenterY
        Dim cornerDy2 As Double = expandedRect.MaxY - circle.CenterY
        Dim maxCornerDistanceSquared As Double = Math.Max(
            Math.Max(cornerDx1 * cornerDx1 + cornerDy1 * cornerDy1, cornerDx2 * cornerDx2 + cornerDy1 * cornerDy1),
            Math.Max(cornerDx2 * cornerDx2 + cornerDy2 * cornerDy2, cornerDx1 * cornerDx1 + cornerDy2 * cornerDy2))
        If radiusSquared > maxCornerDistanceSquared Then Return False

        Dim rectCenterX As Double = (expandedRect.MinX + expandedRect.MaxX) / 2.0
        Dim rectCenterY As Double = (expandedRect.MinY + expandedRect.MaxY) / 2.0
        Dim centerOffsetX As Double = rectCenterX - circle.CenterX
        Dim centerOffsetY As Double = rectCenterY - circle.CenterY
        Dim centerDistance As Double = Math.Sqrt(centerOffsetX * centerOffsetX + centerOffsetY * centerOffsetY)
        ' Depth compares the box center's distance from the outline with half the box diagonal:
        ' half-diagonal 0.5, radius 1 and center distance 1.2 give 1 − 0.2/0.5 = 0.6.
        Dim radialOffset As Double = Math.Abs(centerDistance - circle.Radius)
        Dim halfWidth As Double = (expandedRect.MaxX - expandedRect.MinX) / 2.0
        Dim halfHeight As Double = (expandedRect.MaxY - expandedRect.MinY) / 2.0
        Dim rectHalfDiagonal As Double = Math.Max(Math.Sqrt(halfWidth * halfWidth + halfHeight * halfHeight), 0.000001)
        penetrationRatio = 1.0 - Math.Min(1.0, radialOffset / rectHalfDiagonal)
        penetrationRatio = Math.Max(0.0, Math.Min(1.0, penetrationRatio))
        Return True
    End Function

    Private Function TryGetCirclePenetrationRatio(circle As CircleObstacle,
                                                  rect As Inventor.Box2d,
                                                  padding As Double,
                                                  ByRef penetrationRatio As Double) As Boolean
        penetrationRatio = 0.0
        If circle Is Nothing OrElse circle.Center Is Nothing OrElse circle.Radius <= 0.0 OrElse rect Is Nothing Then Return False
        Dim expandedRect = ExpandBox(rect, Math.Max(0.0, padding))
        Dim nearestX As Double = Math.Max(expandedRect.MinPoint.X, Math.Min(circle.Center.X, expandedRect.MaxPoint.X))
        Dim nearestY As Double = Math.Max(expandedRect.MinPoint.Y, Math.Min(circle.Center.Y, expandedRect.MaxPoint.Y))
        Dim nearestDx As Double = nearestX - circle.Center.X
        Dim nearestDy As Double = nearestY - circle.Center.Y
        Dim nearestDistance As Double = Math.Sqrt(nearestDx * nearestDx + nearestDy * nearestDy)
        Dim furthestDistance As Double = 0.0
        Dim corners() As Inventor.Point2d = {
            _tg.CreatePoint2d(expandedRect.MinPoint.X, expandedRect.MinPoint.Y),
            _tg.CreatePoint2d(expandedRect.MaxPoint.X, expandedRect.MinPoint.Y),
            _tg.CreatePoint2d(expandedRect.MaxPoint.X, expandedRect.MaxPoint.Y),
            _tg.CreatePoint2d(expandedRect.MinPoint.X, expandedRect.MaxPoint.Y)
        }
        For Each corner In corners
            furthestDistance = Math.Max(furthestDistance, Distance(circle.Center, corner))
        Next
        If circle.Radius < nearestDistance OrElse circle.Radius > furthestDistance Then Return False
        Dim centerOffsetX As Double = (expandedRect.MinPoint.X + expandedRect.MaxPoint.X) / 2.0 - circle.Center.X
        Dim centerOffsetY As Double = (expandedRect.MinPoint.Y + expandedRect.MaxPoint.Y) / 2.0 - circle.Center.Y
        Dim centerDistance As Double = Math.Sqrt(centerOffsetX * centerOffsetX + centerOffsetY * centerOffsetY)
        Dim radialOffset As Double = Math.Abs(centerDistance - circle.Radius)
        Dim halfWidth As Double = (expandedRect.MaxPoint.X - expandedRect.MinPoint.X) / 2.0
        Dim halfHeight As Double = (expandedRect.MaxPoint.Y - expandedRect.MinPoint.Y) / 2.0
        Dim rectHalfDiagonal = Math.Max(Math.Sqrt(halfWidth * halfWidth + halfHeight * halfHeight), 0.000001)
        penetrationRatio = 1.0 - Math.Min(1.0, radialOffset / rectHalfDiagonal)
        penetrationRatio = Math.Max(0.0, Math.Min(1.0, penetrationRatio))
        Return True
    End Function

    Private Function TryGetSegmentPenetrationRatio(segment As SegmentObstacle,
                                                   rect As Inventor.Box2d,
                                                   padding As Double,
                                                   ByRef penetrationRatio As Double) As Boolean
        penetrationRatio = 0.0
        If segment Is Nothing OrElse segment.A Is Nothing OrElse segment.B Is Nothing OrElse rect Is Nothing Then Return False
        Dim expandedRect = ExpandBox(rect, padding)
        Dim clippedX0 As Double, clippedY0 As Double, clippedX1 As Double, clippedY1 As Double
        If Not TryClipSegmentToRect(segment.A.X, segment.A.Y, segment.B.X, segment.B.Y, expandedRect, clippedX0, clippedY0, clippedX1, clippedY1) Then Return False
        Dim centerX As Double = (expandedRect.MinPoint.X + expandedRect.MaxPoint.X) / 2.0
        Dim centerY As Double = (expandedRect.MinPoint.Y + expandedRect.MaxPoint.Y) / 2.0
        Dim halfWidth As Double = Math.Max((expandedRect.MaxPoint.X - expandedRect.MinPoint.X) / 2.0, 0.000001)
        Dim halfHeight As Double = Math.Max((expandedRect.MaxPoint.Y - expandedRect.MinPoint.Y) / 2.0, 0.000001)
        Dim dx As Double = clippedX1 - clippedX0
        Dim dy As Double = clippedY1 - clippedY0
        Dim lengthSquared As Double = dx * dx + dy * dy
        Dim nearestX As Double = clippedX0
        Dim nearestY As Double = clippedY0
        If lengthSquared > 0.0000000001 Then
            Dim t As Double = ((centerX - clippedX0) * dx + (centerY - clippedY0) * dy) / lengthSquared
            t = Math.Max(0.0, Math.Min(1.0, t))
            nearestX = clippedX0 + t * dx
            nearestY = clippedY0 + t * dy
        End If
        Dim normalizedDx As Double = Math.Abs(nearestX - centerX) / halfWidth
        Dim normalizedDy As Double = Math.Abs(nearestY - centerY) / halfHeight
        Dim normalizedOffset As Double = Math.Max(normalizedDx, normalizedDy)
        normalizedOffset = Math.Max(0.0, Math.Min(1.0, normalizedOffset))
        penetrationRatio = 1.0 - normalizedOffset
        Return True
    End Function

    Private Function TryClipSegmentToRect(x0 As Double, y0 As Double, x1 As Double, y1 As Double,
                                          rect As Inventor.Box2d, ByRef clippedX0 As Double,
                                          ByRef clippedY0 As Double, ByRef clippedX1 As Double,
                                          ByRef clippedY1 As Double) As Boolean
        Dim dx As Double = x1 - x0
        Dim dy As Double = y1 - y0
        Dim t0 As Double = 0.0
        Dim t1 As Double = 1.0
        If Not ClipSegmentParameter(-dx, x0 - rect.MinPoint.X, t0, t1) Then Return False
        If Not ClipSegmentParameter(dx, rect.MaxPoint.X - x0, t0, t1) Then Return False
        If Not ClipSegmentParameter(-dy, y0 - rect.MinPoint.Y, t0, t1) Then Return False
        If Not ClipSegmentParameter(dy, rect.MaxPoint.Y - y0, t0, t1) Then Return False
        clippedX0 = x0 + t0 * dx
        clippedY0 = y0 + t0 * dy
        clippedX1 = x0 + t1 * dx
        clippedY1 = y0 + t1 * dy
        Return True
    End Function

    ''' <summary>
    ''' One Liang–Barsky side test. p is the direction component against the side and q the distance
    ''' inside it; p near zero means the segment runs parallel and is kept only if q ≥ 0. Entering
    ''' sides (p &lt; 0) raise tMin, leaving sides lower tMax, and rejection comes as soon as they
    ''' would cross.
    ''' </summary>
    Private Function ClipSegmentParameter(p As Double, q As Double, ByRef tMin As Double, ByRef tMax As Double) As Boolean
        If Math.Abs(p) <= 0.000000000001 Then Return q >= 0.0
        Dim r As Double = q / p
        If p < 0.0 Then
            If r > tMax Then Return False
            If r > tMin Then tMin = r
        Else
            If r < tMin Then Return False
            If r < tMax Then tMax = r
        End If
        Return True
    End Function

    Private Function SegmentOverlapRatio(segment As SegmentObstacle, rect As Inventor.Box2d, padding As Double) As Double
        If segment Is Nothing OrElse segment.A Is Nothing OrElse segment.B Is Nothing OrElse rect Is Nothing Then Return 0.0

        Dim expandedRect = ExpandBox(rect, padding)
        Dim x0 As Double = segment.A.X
        Dim y0 As Double = segment.A.Y
        Dim x1 As Double = segment.B.X
        Dim y1 As Double = segment.B.Y
        Dim dx As Double = x1 - x0
        Dim dy As Double = y1 - y0
        Dim t0 As Double = 0.0
        Dim t1 As Double = 1.0

        If Not ClipSegmentParameter(-dx, x0 - expandedRect.MinPoint.X, t0, t1) Then Return 0.0
        If Not ClipSegmentParameter(dx, expandedRect.MaxPoint.X - x0, t0, t1) Then Return 0.0
        If Not ClipSegmentParameter(-dy, y0 - expandedRect.MinPoint.Y, t0, t1) Then Return 0.0
        If Not ClipSegmentParameter(dy, expandedRect.MaxPoint.Y - y0, t0, t1) Then Return 0.0
        If t1 <= t0 Then Return 0.0

        Dim lineLength As Double = Math.Sqrt(dx * dx + dy * dy)
        Dim overlapLength As Double = lineLength * (t1 - t0)
        Dim rectW As Double = expandedRect.MaxPoint.X - expandedRect.MinPoint.X
        Dim rectH As Double = expandedRect.MaxPoint.Y - expandedRect.MinPoint.Y
        Dim rectDiagonal As Double = Math.Sqrt(rectW * rectW + rectH * rectH)

        If rectDiagonal < 0.000001 Then Return 0.0
        Return Math.Min(1.0, overlapLength / rectDiagonal)
    End Function

    ''' <summary>
    ''' Fills the raw lists in a fixed order; each collector catches its own failures, so a broken
    ''' category leaves the others intact.
    ''' </summary>
    Private Sub BuildObstacleMap(targetItems As List(Of OrbitItem))
        CollectDrawingCurvesOfCurrentView()
        CollectDimensionsOfCurrentView()
        CollectCurrentViewLabel()
        CollectCurrentViewSketches()
        CollectNearbyNotes()
        CollectOtherHoleTags(targetItems)
    End Sub

    ''' <summary>
    ''' Turns the view's drawing curves into model obstacles: straight lines become segments,
    ''' circles and arcs become circle obstacles with center and radius only, so an arc is recorded
    ''' as its whole circle. Other curve types are ignored, and an exception while iterating ends
    ''' the scan with what was gathered so far.
    ''' </summary>
    Private Sub CollectDrawingCurvesOfCurrentView()
        Try
            ' Missing.Value leaves the optional filter argument of the COM call unset.
            For Each curve As Inventor.DrawingCurve In _view.DrawingCurves(System.Reflection.Missing.Value)
                If curve Is Nothing Then Continue For
                Select Case curve.CurveType
                    Case CurveTypeEnum.kLineSegmentCurve
                        Dim pointA As Inventor.Point2d = Nothing
                        Dim pointB As Inventor.Point2d = Nothing
                        If Not TryGetDrawingCurveEndpoints(curve, pointA, pointB) Then Continue For
                        AddSegment(_modelSegments, pointA, pointB, "view_line", ModelLinePaddingCm)
                    Case CurveTypeEnum.kCircleCurve, CurveTypeEnum.kCircleArcCurve
                        Dim circleCenter As Inventor.Point2d = Nothing
                        Dim circleRadius As Double = 0.0
                        If Not TryGetCircularDrawingCurveGeometry(curve, circleCenter, circleRadius) Then
                            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                                Log("MODEL CIRCLE SKIP | curveType=" & curve.CurveType.ToString() &
                                    " | centerAvailable=" & (circleCenter IsNot Nothing).ToString() &
                                    " | radius=" & F(circleRadius))
                            End If
                            Continue For
                        End If
                        AddCircleObstacle(circleCenter, circleRadius, "view_circle", ModelLinePaddingCm)
                        If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                            Log("MODEL CIRCLE ADD | curveType=" & curve.CurveType.ToString() &
                                " | center=" & PointText(circleCenter) &
                                " | radius=" & F(circleRadius))
                        End If
                End Select
            Next
        Catch ex As Exception
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("MODEL SNAPSHOT FAIL | error=" & OneLine(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Radius is the distance from CenterPoint to the curve's MidPoint; if that is not usable it
    ''' falls back to half the larger side of the curve's range box, which for a full circle equals
    ''' the radius. Succeeds only with a center and a radius above 0.0001.
    ''' </summary>
    Private Function TryGetCircularDrawingCurveGeometry(curve As Inventor.DrawingCurve,
                                                        ByRef center As Inventor.Point2d,
                                                        ByRef radius As Double) As Boolean
        center = Nothing
        radius = 0.0
        If curve Is Nothing Then Return False
        Try
            center = curve.CenterPoint
        Catch
            center = Nothing
        End Try
        If center Is Nothing Then Return False

        Try
            Dim midPoint = curve.MidPoint
            If midPoint IsNot Nothing Then radius = center.DistanceTo(midPoint)
        Catch
            radius = 0.0
        End Try

        If radius <= 0.0001 Then
            Try
                Dim rangeBox = curve.Evaluator2D.RangeBox
                If rangeBox IsNot Nothing Then
                    Dim widthCm = rangeBox.MaxPoint.X - rangeBox.MinPoint.X
                    Dim heightCm = rangeBox.MaxPoint.Y - rangeBox.MinPoint.Y
                    radius = Math.Max(widthCm, heightCm) / 2.0
                End If
            Catch
                radius = 0.0
            End Try
        End If
        Return center IsNot Nothing AndAlso radius > 0.0001
    End Function

    ''' <summary>
    ''' Skips a circle already listed within 0.0001 in both center and radius, so coincident curves
    ''' add one obstacle.
    ''' </summary>
    Private Sub AddCircleObstacle(center As Inventor.Point2d,
                                  radius As Double,
                                  kind As String,
                                  padding As Double)
        If center Is Nothing OrElse radius <= 0.0001 Then Return
        For Each existing In _modelCircles
            If Distance(existing.Center, center) <= 0.0001 AndAlso
               Math.Abs(existing.Radius - radius) <= 0.0001 Then Return
        Next
        _modelCircles.Add(New CircleObstacle() With {
            .Center = ClonePoint(center),
            .Radius = radius,
            .Kind = kind,
            .Padding = Math.Max(0.0, padding)
        })
    End Sub

    ''' <summary>
    ''' Keeps dimensions whose intent resolves to a curve of this view; each adds its text box, with
    ''' no nearness check, and its dimension and extension lines as annotation segments. Properties
    ''' are read late-bound, so a missing one simply adds nothing.
    ''' </summary>
    Private Sub CollectDimensionsOfCurrentView()
        Try
            For Each dimObj As Object In _sheet.DrawingDimensions
                If Not DimensionBelongsToView(dimObj) Then Continue For
                AddObjectRangeBox(GetObjectProperty(dimObj, "Text"), "dimension_text", False)
                CollectGeometrySegment(GetObjectProperty(dimObj, "DimensionLine"), "dimension_line", 0)
                CollectGeometrySegment(GetObjectProperty(dimObj, "ExtensionLineOne"), "extension_line_1", 0)
                CollectGeometrySegment(GetObjectProperty(dimObj, "ExtensionLineTwo"), "extension_line_2", 0)
            Next
        Catch ex As Exception
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("DIMENSION SNAPSHOT FAIL | error=" & OneLine(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The label counts only while it is shown.
    ''' </summary>
    Private Sub CollectCurrentViewLabel()
        Try
            If _view.ShowLabel AndAlso _view.Label IsNot Nothing Then AddObjectRangeBox(_view.Label, "view_label", False)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Straight lines of the view's own sketches become annotation segments; sketches whose name
    ''' starts with ROBO_DEBUG_ are skipped so debug output is not treated as an obstacle.
    ''' </summary>
    Private Sub CollectCurrentViewSketches()
        Try
            For Each sketch As Inventor.DrawingSketch In _view.Sketches
                Dim nm As String = ""
                Try : nm = sketch.Name : Catch : End Try
                If nm.StartsWith("ROBO_DEBUG_", StringComparison.OrdinalIgnoreCase) Then Continue For

                For Each ln As Inventor.SketchLine In sketch.SketchLines
                    ' SketchToSheetSpace puts these lines in the same sheet coordinates as the
                    ' other obstacles.
                    Dim p1 = sketch.SketchToSheetSpace(ln.StartSketchPoint.Geometry)
                    Dim p2 = sketch.SketchToSheetSpace(ln.EndSketchPoint.Geometry)
                    AddSegment(_annotationSegments, p1, p2, "view_sketch", AnnotationLinePaddingCm)
                Next
            Next
        Catch ex As Exception
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("VIEW SKETCH SNAPSHOT FAIL | error=" & OneLine(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Notes anywhere on the sheet are kept only if their box lies within NearbyViewMarginCm of the
    ''' view; each note collection has its own Try so one failing type does not stop the others.
    ''' </summary>
    Private Sub CollectNearbyNotes()
        Try
            For Each obj As Inventor.GeneralNote In _sheet.DrawingNotes.GeneralNotes
                AddObjectRangeBox(obj, "general_note", True)
            Next
        Catch
        End Try

        Try
            For Each obj As Inventor.LeaderNote In _sheet.DrawingNotes.LeaderNotes
                AddObjectRangeBox(obj, "leader_note", True)
            Next
        Catch
        End Try

        Try
            For Each obj As Inventor.ChamferNote In _sheet.DrawingNotes.ChamferNotes
                AddObjectRangeBox(obj, "chamfer_note", True)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tags of other hole tables near the view become obstacles; this engine's own table is skipped
    ''' by COM identity, since its tags enter the obstacle set only as they are finalized.
    ''' </summary>
    Private Sub CollectOtherHoleTags(targetItems As List(Of OrbitItem))
        Try
            For Each table As Inventor.HoleTable In _sheet.HoleTables
                If IsSameComObject(table, _table) Then Continue For

                For Each rowObj As Inventor.HoleTableRow In table.HoleTableRows
                    Dim tag As Inventor.HoleTag = Nothing
                    Try : tag = rowObj.HoleTag : Catch : End Try
                    If tag Is Nothing Then Continue For

                    Dim rect As Inventor.Box2d = Nothing
                    Try : rect = CloneBox(tag.RangeBox) : Catch : End Try
                    If rect Is Nothing Then Continue For
                    If Not RectIsNearCurrentView(rect) Then Continue For

                    AddRectObstacle(_existingTagRects, rect, "other_hole_tag")
                Next
            Next
        Catch ex As Exception
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then Log("OTHER TAG SNAPSHOT FAIL | error=" & OneLine(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' requireNearView = False lets dimension text and the view label bypass the distance filter.
    ''' </summary>
    Private Sub AddObjectRangeBox(obj As Object, kind As String, requireNearView As Boolean)
        Dim rect = GetRangeBox(obj)
        If rect Is Nothing Then Return
        If requireNearView AndAlso Not RectIsNearCurrentView(rect) Then Return
        AddRectObstacle(_annotationRects, rect, kind)
    End Sub

    ''' <summary>
    ''' Stores a copy once per kind and rounded corners; a second identical box of the same kind is
    ''' ignored.
    ''' </summary>
    Private Sub AddRectObstacle(target As List(Of Inventor.Box2d), rect As Inventor.Box2d, kind As String)
        If rect Is Nothing Then Return
        Dim norm = CloneBox(rect)
        Dim key = BoxKey(norm, kind)
        If _rectKeys.Contains(key) Then Return
        _rectKeys.Add(key)
        target.Add(norm)
    End Sub

    ''' <summary>
    ''' Segments shorter than 0.0001 are dropped and negative padding becomes 0; segments are not
    ''' deduplicated.
    ''' </summary>
    Private Sub AddSegment(target As List(Of SegmentObstacle), pointA As Inventor.Point2d, pointB As Inventor.Point2d, kind As String, padding As Double)
        If pointA Is Nothing OrElse pointB Is Nothing Then Return
        If Distance(pointA, pointB) < 0.0001 Then Return
        target.Add(New SegmentObstacle() With {.A = ClonePoint(pointA), .B = ClonePoint(pointB), .Kind = kind, .Padding = Math.Max(0.0, padding)})
    End Sub

    ''' <summary>
    ''' Tries the intent properties found on different dimension types; the first that resolves to
    ''' this view decides.
    ''' </summary>
    Private Function DimensionBelongsToView(dimensionObject As Object) As Boolean
        If dimensionObject Is Nothing Then Return False
        If ObjectBelongsToView(GetObjectProperty(dimensionObject, "Intent"), 0) Then Return True
        If ObjectBelongsToView(GetObjectProperty(dimensionObject, "IntentOne"), 0) Then Return True
        If ObjectBelongsToView(GetObjectProperty(dimensionObject, "IntentTwo"), 0) Then Return True
        If ObjectBelongsToView(GetObjectProperty(dimensionObject, "GeometryIntent"), 0) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Follows GeometryIntent.Geometry, curve-segment parents and late-bound Geometry and Intent
    ''' properties until a DrawingCurve is reached, then compares that curve's parent view by COM
    ''' identity. Depth above 4 ends the search, so a cyclic property chain cannot recurse forever.
    ''' </summary>
    Private Function ObjectBelongsToView(obj As Object, depth As Integer) As Boolean
        If obj Is Nothing OrElse depth > 4 Then Return False
        Try
            If TypeOf obj Is Inventor.GeometryIntent Then
                Dim gi = CType(obj, Inventor.GeometryIntent)
                Return ObjectBelongsToView(gi.Geometry, depth + 1)
            End If
            If TypeOf obj Is Inventor.DrawingCurve Then
                Dim curve = CType(obj, Inventor.DrawingCurve)
                Dim parentView = curve.Parent
                ' A curve without a parent falls through to the late-bound checks below.
                If parentView IsNot Nothing Then Return IsSameComObject(parentView, _view)
            End If
            If TypeOf obj Is Inventor.DrawingCurveSegment Then Return ObjectBelongsToView(CType(obj, Inventor.DrawingCurveSegment).Parent, depth + 1)

            Dim geom As Object = GetObjectProperty(obj, "Geometry")
            If geom IsNot Nothing AndAlso ObjectBelongsToView(geom, depth + 1) Then Return True

            Dim intent As Object = GetObjectProperty(obj, "Intent")
            If intent IsNot Nothing AndAlso ObjectBelongsToView(intent, depth + 1) Then Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Takes StartPoint and EndPoint directly, or descends into Geometry up to depth 3 to find
    ''' them.
    ''' </summary>
    Private Sub CollectGeometrySegment(obj As Object, kind As String, depth As Integer)
        If obj Is Nothing OrElse depth > 3 Then Return
        Dim p1 = TryGetPointProperty(obj, "StartPoint")
        Dim p2 = TryGetPointProperty(obj, "EndPoint")
        If p1 IsNot Nothing AndAlso p2 IsNot Nothing Then
            AddSegment(_annotationSegments, p1, p2, kind, AnnotationLinePaddingCm)
            Return
        End If
        Dim geom = GetObjectProperty(obj, "Geometry")
        If geom IsNot Nothing Then CollectGeometrySegment(geom, kind, depth + 1)
    End Sub

    Private Function TryGetPointProperty(obj As Object, propertyName As String) As Inventor.Point2d
        Try
            Return TryCast(GetObjectProperty(obj, propertyName), Inventor.Point2d)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries the curve's own StartPoint and EndPoint by late binding, then those of its Geometry
    ''' object; True only when both come back as Point2d.
    ''' </summary>
    Private Function TryGetDrawingCurveEndpoints(curve As Inventor.DrawingCurve,
                                                 ByRef pointA As Inventor.Point2d,
                                                 ByRef pointB As Inventor.Point2d) As Boolean
        pointA = Nothing
        pointB = Nothing

        Try
            pointA = TryCast(CallByName(curve, "StartPoint", CallType.Get), Inventor.Point2d)
            pointB = TryCast(CallByName(curve, "EndPoint", CallType.Get), Inventor.Point2d)
            If pointA IsNot Nothing AndAlso pointB IsNot Nothing Then Return True
        Catch
        End Try

        Try
            Dim geometry As Object = CObj(curve).Geometry
            pointA = TryGetPointProperty(geometry, "StartPoint")
            pointB = TryGetPointProperty(geometry, "EndPoint")
            Return pointA IsNot Nothing AndAlso pointB IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the tag's real position and box back from Inventor so the obstacle matches where the
    ''' tag actually ended; if that read fails the earlier working values are used. IsFinalized
    ''' keeps it to one obstacle per item even if called twice.
    ''' </summary>
    Private Sub MarkItemFinalized(item As OrbitItem)
        If item Is Nothing Then Return

        Try
            If item.Tag IsNot Nothing Then
                item.CurrentPosition = ClonePoint(item.Tag.Position)
                item.CurrentRect = CloneBox(item.Tag.RangeBox)
            End If
        Catch ex As Exception
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("FINALIZE REFRESH WARNING | tag=" & item.Label & " | error=" & OneLine(ex.Message))
            End If
        End Try

        If Not item.IsFinalized AndAlso item.CurrentRect IsNot Nothing Then
            _finalizedFastTagRects.Add(FastExpandRect(ToFastRect(item.CurrentRect), TextPaddingCm))
        End If
        item.IsFinalized = True

        If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
            Log("FINALIZED | tag=" & item.Label &
                " | position=" & PointText(item.CurrentPosition) &
                " | rect=" & BoxText(item.CurrentRect))
        End If
    End Sub

    ''' <summary>
    ''' Shifts the tag by the difference between its actual position and the candidate contact, then
    ''' runs up to two passes that recenter the actual RangeBox on the planned box while any corner
    ''' is more than 0.01 off. Success is judged on the final box alone; the contact error is only
    ''' logged.
    ''' </summary>
    Private Function MoveTag(item As OrbitItem, candidate As OrbitCandidate) As Boolean
        If item Is Nothing OrElse item.Tag Is Nothing OrElse candidate Is Nothing Then Return False

        ' Nothing when the active document is not a drawing; UpdateDrawing then does nothing.
        Dim drawingDocument = TryCast(_inventor.ActiveDocument, Inventor.DrawingDocument)

        Try
            Dim tag As Inventor.HoleTag = item.Tag
            Dim start = ClonePoint(tag.Position)
            If start Is Nothing Then Return False

            Dim dx As Double = candidate.Position.X - start.X
            Dim dy As Double = candidate.Position.Y - start.Y

            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("MOVE START | tag=" & item.Label &
                    " | quadrant=" & QuadrantText(candidate.Quadrant) &
                    " | start=" & PointText(start) &
                    " | targetContact=" & FastPointText(candidate.Position) &
                    " | targetRect=" & FastRectText(candidate.Rect) &
                    " | dx=" & F(dx) &
                    " | dy=" & F(dy))
            End If

            If Not TranslateTagAndRoot(tag, dx, dy, drawingDocument, item.Label, "INITIAL") Then Return False

            Dim rangeBoxPass As Integer = 1
            Do While rangeBoxPass <= 2
                ' The box is read fresh each pass because the drawing was updated after the last
                ' translate.
                Dim actualBox = CloneBox(tag.RangeBox)
                If actualBox Is Nothing Then Exit Do

                Dim beforeError As Double = FastBoxDifference(actualBox, candidate.Rect)
                ' A pass stops once the box is within 0.01, the same tolerance as the final
                ' verdict.
                If beforeError <= 0.01 Then Exit Do

                Dim targetCenterX As Double = (candidate.Rect.MinX + candidate.Rect.MaxX) / 2.0
                Dim targetCenterY As Double = (candidate.Rect.MinY + candidate.Rect.MaxY) / 2.0
                Dim actualCenterX As Double = (actualBox.MinPoint.X + actualBox.MaxPoint.X) / 2.0
                Dim actualCenterY As Double = (actualBox.MinPoint.Y + actualBox.MaxPoint.Y) / 2.0
                ' Planned (1,1)-(3,1.5) and actual (1.1,0.95)-(3.1,1.45) give a correction of
                ' (−0.1, +0.05).
                Dim correctionX As Double = targetCenterX - actualCenterX
                Dim correctionY As Double = targetCenterY - actualCenterY

                If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                    Log("RANGEBOX CORRECTION | tag=" & item.Label &
                        " | pass=" & rangeBoxPass.ToString() &
                        " | beforeError=" & F(beforeError) &
                        " | correctionX=" & F(correctionX) &
                        " | correctionY=" & F(correctionY))
                End If

                ' Corrections under 0.0001 on both axes would change nothing measurable, so the
                ' loop ends.
                If Math.Abs(correctionX) <= 0.0001 AndAlso Math.Abs(correctionY) <= 0.0001 Then Exit Do
                If Not TranslateTagAndRoot(tag, correctionX, correctionY, drawingDocument, item.Label, "RANGEBOX_" & rangeBoxPass.ToString()) Then
                    Exit Do
                End If

                rangeBoxPass += 1
            Loop

            ' Item values are refreshed from the tag so logging and finalization see the real
            ' result.
            item.CurrentPosition = ClonePoint(tag.Position)
            item.CurrentRect = CloneBox(tag.RangeBox)

            Dim positionError As Double = FastPointDifference(item.CurrentPosition, candidate.Position)
            Dim rectError As Double = FastBoxDifference(item.CurrentRect, candidate.Rect)

            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("MOVE VERIFY | tag=" & item.Label &
                    " | quadrant=" & QuadrantText(candidate.Quadrant) &
                    " | targetContact=" & FastPointText(candidate.Position) &
                    " | actualContact=" & PointText(item.CurrentPosition) &
                    " | positionError=" & F(positionError) &
                    " | targetRect=" & FastRectText(candidate.Rect) &
                    " | actualRect=" & BoxText(item.CurrentRect) &
                    " | rectError=" & F(rectError))
            End If

            Return rectError <= 0.01
        Catch ex As Exception
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("MOVE EXCEPTION | tag=" & item.Label & " | error=" & OneLine(ex.Message))
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the leader root node and the tag position by the same delta, then updates the drawing
    ''' so the next RangeBox read reflects the move. Beyond missing input, False comes back only
    ''' when setting the tag position fails; a failure moving the root is just logged.
    ''' </summary>
    Private Function TranslateTagAndRoot(tag As Inventor.HoleTag,
                                         dx As Double,
                                         dy As Double,
                                         drawingDocument As Inventor.DrawingDocument,
                                         tagLabel As String,
                                         operationName As String) As Boolean
        If tag Is Nothing Then Return False

        Dim start = ClonePoint(tag.Position)
        If start Is Nothing Then Return False

        Try
            ' The root is moved relative to its own start, so leader and text keep their offset
            ' from each other.
            If tag.Leader IsNot Nothing AndAlso tag.Leader.HasRootNode AndAlso tag.Leader.RootNode IsNot Nothing Then
                Dim leaderNode As Inventor.LeaderNode = tag.Leader.RootNode
                Dim rootStart = ClonePoint(leaderNode.Position)
                If rootStart IsNot Nothing Then
                    leaderNode.Position = _tg.CreatePoint2d(rootStart.X + dx, rootStart.Y + dy)
                End If
            End If
        Catch ex As Exception
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("TRANSLATE ROOT WARNING | tag=" & tagLabel &
                    " | operation=" & operationName &
                    " | error=" & OneLine(ex.Message))
            End If
        End Try

        Try
            ' Position is set relative to the value read at entry, so dx and dy act as increments.
            tag.Position = _tg.CreatePoint2d(start.X + dx, start.Y + dy)
            UpdateDrawing(drawingDocument)
            Return True
        Catch ex As Exception
            If RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG Then
                Log("TRANSLATE TAG FAIL | tag=" & tagLabel &
                    " | operation=" & operationName &
                    " | error=" & OneLine(ex.Message))
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any exception from Update is swallowed so the layout continues.
    ''' </summary>
    Private Sub UpdateDrawing(drawingDocument As Inventor.DrawingDocument)
        Try
            If drawingDocument IsNot Nothing Then drawingDocument.Update()
        Catch
        End Try
    End Sub

    Private Function RectsIntersect(firstRect As Inventor.Box2d, secondRect As Inventor.Box2d) As Boolean
        If firstRect Is Nothing OrElse secondRect Is Nothing Then Return False
        If firstRect.MaxPoint.X < secondRect.MinPoint.X Then Return False
        If firstRect.MinPoint.X > secondRect.MaxPoint.X Then Return False
        If firstRect.MaxPoint.Y < secondRect.MinPoint.Y Then Return False
        If firstRect.MinPoint.Y > secondRect.MaxPoint.Y Then Return False
        Return True
    End Function

    Private Function SegmentIntersectsRect(segment As SegmentObstacle,
                                           rect As Inventor.Box2d,
                                           padding As Double) As Boolean
        If segment Is Nothing OrElse rect Is Nothing Then Return False
        Dim expandedRect = ExpandBox(rect, padding)
        If PointInsideRect(segment.A, expandedRect) OrElse PointInsideRect(segment.B, expandedRect) Then Return True

        Dim p1 = _tg.CreatePoint2d(expandedRect.MinPoint.X, expandedRect.MinPoint.Y)
        Dim p2 = _tg.CreatePoint2d(expandedRect.MaxPoint.X, expandedRect.MinPoint.Y)
        Dim p3 = _tg.CreatePoint2d(expandedRect.MaxPoint.X, expandedRect.MaxPoint.Y)
        Dim p4 = _tg.CreatePoint2d(expandedRect.MinPoint.X, expandedRect.MaxPoint.Y)

        If SegmentsIntersect(segment.A, segment.B, p1, p2) Then Return True
        If SegmentsIntersect(segment.A, segment.B, p2, p3) Then Return True
        If SegmentsIntersect(segment.A, segment.B, p3, p4) Then Return True
        If SegmentsIntersect(segment.A, segment.B, p4, p1) Then Return True
        Return False
    End Function

    Private Function PointInsideRect(point As Inventor.Point2d, rect As Inventor.Box2d) As Boolean
        Return point.X >= rect.MinPoint.X AndAlso point.X <= rect.MaxPoint.X AndAlso point.Y >= rect.MinPoint.Y AndAlso point.Y <= rect.MaxPoint.Y
    End Function

    Private Function SegmentsIntersect(a1 As Inventor.Point2d, a2 As Inventor.Point2d, b1 As Inventor.Point2d, b2 As Inventor.Point2d) As Boolean
        Dim d1 As Double = Direction(b1, b2, a1)
        Dim d2 As Double = Direction(b1, b2, a2)
        Dim d3 As Double = Direction(a1, a2, b1)
        Dim d4 As Double = Direction(a1, a2, b2)
        If ((d1 > 0 AndAlso d2 < 0) OrElse (d1 < 0 AndAlso d2 > 0)) AndAlso ((d3 > 0 AndAlso d4 < 0) OrElse (d3 < 0 AndAlso d4 > 0)) Then Return True
        Dim eps As Double = 0.000001
        If Math.Abs(d1) <= eps AndAlso PointOnSegment(b1, b2, a1) Then Return True
        If Math.Abs(d2) <= eps AndAlso PointOnSegment(b1, b2, a2) Then Return True
        If Math.Abs(d3) <= eps AndAlso PointOnSegment(a1, a2, b1) Then Return True
        If Math.Abs(d4) <= eps AndAlso PointOnSegment(a1, a2, b2) Then Return True
        Return False
    End Function

    Private Function Direction(a As Inventor.Point2d, b As Inventor.Point2d, c As Inventor.Point2d) As Double
        Return (c.X - a.X) * (b.Y - a.Y) - (c.Y - a.Y) * (b.X - a.X)
    End Function

    Private Function PointOnSegment(a As Inventor.Point2d, b As Inventor.Point2d, point As Inventor.Point2d) As Boolean
        Return point.X >= Math.Min(a.X, b.X) - 0.000001 AndAlso point.X <= Math.Max(a.X, b.X) + 0.000001 AndAlso point.Y >= Math.Min(a.Y, b.Y) - 0.000001 AndAlso point.Y <= Math.Max(a.Y, b.Y) + 0.000001
    End Function

    ''' <summary>
    ''' Redraws this view's debug sketches: old ones with the same prefix are deleted first, then
    ''' one sketch per category in its own color. Empty categories produce no sketch.
    ''' </summary>
    Private Sub DrawVisualDebug()
        Dim prefix = GetDebugSketchPrefix()
        DeleteOldDebugSketches()

        ' Model geometry should be visible too, otherwise tags can look as if
        ' they are moving over empty space. Draw it first, thinner than annotations.
        DrawSegmentSketch(prefix & "MODEL", _modelSegments, 150, 50, 50)  ' koyu kırmızı

        DrawSegmentSketch(prefix & "ANNOTATION_SEGMENTS", _annotationSegments, 255, 0, 0)
        DrawRectSketch(prefix & "ANNOTATION_RECTS", _annotationRects, 255, 0, 0)
        DrawRectSketch(prefix & "EXISTING_TAGS", _existingTagRects, 0, 200, 255)
        DrawRectSketch(prefix & "REJECTED", _debugRejectedRects, 255, 145, 0)
        DrawRectSketch(prefix & "PLANNED", _debugPlannedRects, 0, 220, 0)
        DrawRectSketch(prefix & "ACTUAL", _debugActualRects, 255, 0, 200)
    End Sub


    ''' <summary>
    ''' Adds one sheet sketch holding a two-point rectangle per box, colored and weighted 0.025;
    ''' ExitEdit runs in Finally so the sketch leaves edit mode even after an error.
    ''' </summary>
    Private Sub DrawRectSketch(name As String,
                               rectangles As List(Of Inventor.Box2d),
                               red As Byte,
                               green As Byte,
                               blue As Byte)
        If rectangles Is Nothing OrElse rectangles.Count = 0 Then Return

        Dim sketch As Inventor.DrawingSketch = _sheet.Sketches.Add()
        Try
            sketch.Name = name
        Catch
        End Try

        Dim color As Inventor.Color = _inventor.TransientObjects.CreateColor(red, green, blue, 1.0)

        sketch.Edit()
        Try
            For Each rect In rectangles
                If rect Is Nothing Then Continue For

                Dim nodes = sketch.SketchLines.AddAsTwoPointRectangle(
                    _tg.CreatePoint2d(rect.MinPoint.X, rect.MinPoint.Y),
                    _tg.CreatePoint2d(rect.MaxPoint.X, rect.MaxPoint.Y)
                )

                ' Entries that are not SketchLine are ignored.
                For Each obj As Object In CType(nodes, System.Collections.IEnumerable)
                    Dim ln As Inventor.SketchLine = TryCast(obj, Inventor.SketchLine)
                    If ln IsNot Nothing Then
                        ln.OverrideColor = color
                        ln.LineWeight = 0.025
                    End If
                Next
            Next
        Finally
            sketch.ExitEdit()
        End Try
    End Sub

    ''' <summary>
    ''' Same as DrawRectSketch for segments, one line each at weight 0.03.
    ''' </summary>
    Private Sub DrawSegmentSketch(name As String,
                                  segments As List(Of SegmentObstacle),
                                  red As Byte,
                                  green As Byte,
                                  blue As Byte)
        If segments Is Nothing OrElse segments.Count = 0 Then Return

        Dim sketch As Inventor.DrawingSketch = _sheet.Sketches.Add()
        Try
            sketch.Name = name
        Catch
        End Try

        Dim color As Inventor.Color = _inventor.TransientObjects.CreateColor(red, green, blue, 1.0)

        sketch.Edit()
        Try
            For Each segment In segments
                If segment Is Nothing Then Continue For

                Dim ln As Inventor.SketchLine = sketch.SketchLines.AddByTwoPoints(
                    _tg.CreatePoint2d(segment.A.X, segment.A.Y),
                    _tg.CreatePoint2d(segment.B.X, segment.B.Y)
                )
                ln.OverrideColor = color
                ln.LineWeight = 0.03
            Next
        Finally
            sketch.ExitEdit()
        End Try
    End Sub

    ''' <summary>
    ''' The view name is sanitized so the prefix is a plain name; a view named A-1 gives
    ''' ROBO_DEBUG_STANDARD_ORBIT_A_1_.
    ''' </summary>
    Private Function GetDebugSketchPrefix() As String
        Return "ROBO_DEBUG_STANDARD_ORBIT_" & SafeViewName() & "_"
    End Function

    ''' <summary>
    ''' Matches the prefix ignoring case and collects matches before deleting, so the sheet's sketch
    ''' collection is not changed while being enumerated; each delete is attempted on its own.
    ''' </summary>
    Private Sub DeleteOldDebugSketches()
        Dim prefix = GetDebugSketchPrefix()
        Dim sketchesToDelete As New List(Of Inventor.DrawingSketch)

        Try
            For Each sketch As Inventor.DrawingSketch In _sheet.Sketches
                Dim nm As String = ""
                Try
                    nm = sketch.Name
                Catch
                End Try

                If nm.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                    sketchesToDelete.Add(sketch)
                End If
            Next

            For Each sketch In sketchesToDelete
                Try
                    sketch.Delete()
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tries, in order: a Centermark's position, a DrawingCurve's center point, the parent of a
    ''' curve segment, the geometry of a GeometryIntent, then late-bound CenterPoint, Position,
    ''' AttachedEntity and Geometry properties. Recursion beyond depth 5 or any exception gives
    ''' Nothing, and the caller then skips the row.
    ''' </summary>
    Private Function TryGetHoleCenter(referencedObject As Object, depth As Integer) As Inventor.Point2d
        If referencedObject Is Nothing Then Return Nothing
        If depth > 5 Then Return Nothing

        Try
            If TypeOf referencedObject Is Inventor.Centermark Then Return ClonePoint(CType(referencedObject, Inventor.Centermark).Position)

            If TypeOf referencedObject Is Inventor.DrawingCurve Then
                Dim dc As Inventor.DrawingCurve = CType(referencedObject, Inventor.DrawingCurve)
                ' A DrawingCurve without a center point falls through to the late-bound probes.
                If dc.CenterPoint IsNot Nothing Then Return ClonePoint(dc.CenterPoint)
            End If

            If TypeOf referencedObject Is Inventor.DrawingCurveSegment Then Return TryGetHoleCenter(CType(referencedObject, Inventor.DrawingCurveSegment).Parent, depth + 1)

            If TypeOf referencedObject Is Inventor.GeometryIntent Then
                Dim gi As Inventor.GeometryIntent = CType(referencedObject, Inventor.GeometryIntent)
                Return TryGetHoleCenter(gi.Geometry, depth + 1)
            End If

            Dim centerPointProp As Inventor.Point2d = TryCast(GetObjectProperty(referencedObject, "CenterPoint"), Inventor.Point2d)
            If centerPointProp IsNot Nothing Then Return ClonePoint(centerPointProp)

            Dim positionProp As Inventor.Point2d = TryCast(GetObjectProperty(referencedObject, "Position"), Inventor.Point2d)
            If positionProp IsNot Nothing Then Return ClonePoint(positionProp)

            Dim attached As Object = GetObjectProperty(referencedObject, "AttachedEntity")
            If attached IsNot Nothing Then
                Dim attachedCenter = TryGetHoleCenter(attached, depth + 1)
                If attachedCenter IsNot Nothing Then Return attachedCenter
            End If

            Dim geom As Object = GetObjectProperty(referencedObject, "Geometry")
            If geom IsNot Nothing Then
                Dim geomCenter = TryGetHoleCenter(geom, depth + 1)
                If geomCenter IsNot Nothing Then Return geomCenter
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Orders the corners so swapped inputs still give a valid box: (3,1,1,2) becomes (1,1)-(3,2).
    ''' </summary>
    Private Function CreateBox(minX As Double, minY As Double, maxX As Double, maxY As Double) As Inventor.Box2d
        Dim box As Inventor.Box2d = _tg.CreateBox2d()
        box.MinPoint = _tg.CreatePoint2d(Math.Min(minX, maxX), Math.Min(minY, maxY))
        box.MaxPoint = _tg.CreatePoint2d(Math.Max(minX, maxX), Math.Max(minY, maxY))
        Return box
    End Function

    ''' <summary>
    ''' Rebuilds the box through _tg instead of keeping the source reference.
    ''' </summary>
    Private Function CloneBox(source As Inventor.Box2d) As Inventor.Box2d
        If source Is Nothing Then Return Nothing
        Return CreateBox(source.MinPoint.X, source.MinPoint.Y, source.MaxPoint.X, source.MaxPoint.Y)
    End Function

    ''' <summary>
    ''' Grows each side by value, so width and height each increase by twice value.
    ''' </summary>
    Private Function ExpandBox(source As Inventor.Box2d, value As Double) As Inventor.Box2d
        If source Is Nothing Then Return Nothing
        Return CreateBox(
            source.MinPoint.X - value,
            source.MinPoint.Y - value,
            source.MaxPoint.X + value,
            source.MaxPoint.Y + value
        )
    End Function

    Private Function BoxDifference(firstBox As Inventor.Box2d, secondBox As Inventor.Box2d) As Double
        If firstBox Is Nothing OrElse secondBox Is Nothing Then Return Double.MaxValue

        Return Math.Max(
            Math.Max(
                Math.Abs(firstBox.MinPoint.X - secondBox.MinPoint.X),
                Math.Abs(firstBox.MinPoint.Y - secondBox.MinPoint.Y)
            ),
            Math.Max(
                Math.Abs(firstBox.MaxPoint.X - secondBox.MaxPoint.X),
                Math.Abs(firstBox.MaxPoint.Y - secondBox.MaxPoint.Y)
            )
        )
    End Function

    Private Function OverlapRatio(firstBox As Inventor.Box2d, secondBox As Inventor.Box2d) As Double
        Dim overlapWidth As Double = Math.Min(firstBox.MaxPoint.X, secondBox.MaxPoint.X) -
                                     Math.Max(firstBox.MinPoint.X, secondBox.MinPoint.X)
        Dim overlapHeight As Double = Math.Min(firstBox.MaxPoint.Y, secondBox.MaxPoint.Y) -
                                      Math.Max(firstBox.MinPoint.Y, secondBox.MinPoint.Y)

        If overlapWidth <= 0.0 OrElse overlapHeight <= 0.0 Then Return 0.0

        Dim overlapArea As Double = overlapWidth * overlapHeight
        Dim firstArea As Double = Math.Max(0.000001,
                                           (firstBox.MaxPoint.X - firstBox.MinPoint.X) *
                                           (firstBox.MaxPoint.Y - firstBox.MinPoint.Y))
        Return overlapArea / firstArea
    End Function

    ''' <summary>
    ''' Treats the view's Position as its center. A view at (10,10) sized 8×6 with margin 2 gives
    ''' the window x 4..16, y 5..15, and any box overlapping it even partly counts as near.
    ''' </summary>
    Private Function RectIsNearCurrentView(rect As Inventor.Box2d) As Boolean
        Dim x0 As Double = _view.Position.X - (_view.Width / 2.0) - NearbyViewMarginCm
        Dim x1 As Double = _view.Position.X + (_view.Width / 2.0) + NearbyViewMarginCm
        Dim y0 As Double = _view.Position.Y - (_view.Height / 2.0) - NearbyViewMarginCm
        Dim y1 As Double = _view.Position.Y + (_view.Height / 2.0) + NearbyViewMarginCm
        Return Not (rect.MaxPoint.X < x0 OrElse rect.MinPoint.X > x1 OrElse rect.MaxPoint.Y < y0 OrElse rect.MinPoint.Y > y1)
    End Function

    ''' <summary>
    ''' Rounded to three decimals with invariant culture, so keys do not depend on locale and
    ''' near-equal boxes collapse: 1.2344 and 1.2341 both give 1.234.
    ''' </summary>
    Private Function BoxKey(rect As Inventor.Box2d, kind As String) As String
        Return kind & "|" & Math.Round(rect.MinPoint.X, 3).ToString(CultureInfo.InvariantCulture) & "|" & Math.Round(rect.MinPoint.Y, 3).ToString(CultureInfo.InvariantCulture) & "|" & Math.Round(rect.MaxPoint.X, 3).ToString(CultureInfo.InvariantCulture) & "|" & Math.Round(rect.MaxPoint.Y, 3).ToString(CultureInfo.InvariantCulture)
    End Function

    Private Function ClonePoint(source As Inventor.Point2d) As Inventor.Point2d
        If source Is Nothing Then Return Nothing
        Return _tg.CreatePoint2d(source.X, source.Y)
    End Function

    ''' <summary>
    ''' Nothing on either side yields Double.MaxValue, which fails every tolerance check here.
    ''' </summary>
    Private Function Distance(firstPoint As Inventor.Point2d, secondPoint As Inventor.Point2d) As Double
        If firstPoint Is Nothing OrElse secondPoint Is Nothing Then Return Double.MaxValue
        Dim dx As Double = firstPoint.X - secondPoint.X
        Dim dy As Double = firstPoint.Y - secondPoint.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    Private Function DegreesToRadians(degrees As Double) As Double
        Return degrees * Math.PI / 180.0
    End Function

    ''' <summary>
    ''' Accepts a Box2d itself or any object with a RangeBox property; anything else yields Nothing.
    ''' </summary>
    Private Function GetRangeBox(obj As Object) As Inventor.Box2d
        If obj Is Nothing Then Return Nothing
        Try
            If TypeOf obj Is Inventor.Box2d Then Return CloneBox(CType(obj, Inventor.Box2d))
            Return CloneBox(TryCast(GetObjectProperty(obj, "RangeBox"), Inventor.Box2d))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Late-bound property read; a missing property or COM error yields Nothing, which lets the
    ''' code probe objects of unknown type.
    ''' </summary>
    Private Function GetObjectProperty(obj As Object, propertyName As String) As Object
        If obj Is Nothing Then Return Nothing
        Try
            Return CallByName(obj, propertyName, CallType.Get)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Trimmed tag text for logs: TAG when empty or unreadable, a dash when there is no tag.
    ''' </summary>
    Private Function SafeTagText(tag As Inventor.HoleTag) As String
        If tag Is Nothing Then Return "-"
        Try
            Dim text As String = tag.Text
            If Not String.IsNullOrWhiteSpace(text) Then Return text.Trim()
        Catch
        End Try
        Return "TAG"
    End Function

    ''' <summary>
    ''' Compares COM identity through IUnknown pointers, since two wrappers can stand for the same
    ''' object; the references added by GetIUnknownForObject are released in Finally.
    ''' </summary>
    Private Function IsSameComObject(firstObject As Object, secondObject As Object) As Boolean
        If firstObject Is Nothing OrElse secondObject Is Nothing Then Return False
        If Object.ReferenceEquals(firstObject, secondObject) Then Return True

        Dim firstPtr As IntPtr = IntPtr.Zero
        Dim secondPtr As IntPtr = IntPtr.Zero
        Try
            firstPtr = Runtime.InteropServices.Marshal.GetIUnknownForObject(firstObject)
            secondPtr = Runtime.InteropServices.Marshal.GetIUnknownForObject(secondObject)
            Return firstPtr = secondPtr
        Catch
            Return False
        Finally
            If firstPtr <> IntPtr.Zero Then Runtime.InteropServices.Marshal.Release(firstPtr)
            If secondPtr <> IntPtr.Zero Then Runtime.InteropServices.Marshal.Release(secondPtr)
        End Try
    End Function

    ''' <summary>
    ''' Every character that is not a letter or digit becomes an underscore; VIEW is used if the
    ''' name cannot be read.
    ''' </summary>
    Private Function SafeViewName() As String
        Dim name As String = "VIEW"
        Try : name = _view.Name : Catch : End Try
        Dim chars = name.ToCharArray()
        For i As Integer = 0 To chars.Length - 1
            If Not Char.IsLetterOrDigit(chars(i)) Then chars(i) = "_"c
        Next
        Return New String(chars)
    End Function

    Private Function PointText(point As Inventor.Point2d) As String
        If point Is Nothing Then Return "-"
        Return "(" & F(point.X) & "," & F(point.Y) & ")"
    End Function

    Private Function BoxText(rect As Inventor.Box2d) As String
        If rect Is Nothing Then Return "-"
        Return "(" & F(rect.MinPoint.X) & "," & F(rect.MinPoint.Y) & ")-(" & F(rect.MaxPoint.X) & "," & F(rect.MaxPoint.Y) & ")"
    End Function

    ''' <summary>
    ''' Rounds to four decimals and drops trailing zeros: 1.23456 gives 1.2346 and 2.0 gives 2.
    ''' </summary>
    Private Function F(value As Double) As String
        Return Math.Round(value, 4).ToString("0.####", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Keeps exception text on one log line.
    ''' </summary>
    Private Function OneLine(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    ''' <summary>
    ''' Logging failures are swallowed so they cannot affect the layout.
    ''' </summary>
    Private Sub Log(text As String)
        Try
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG, LOG_FILE, "[STANDARD_TAG_ORBIT_STANDALONE] " & text, LOG_FOLDER)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Per-tag working state. Center and Radius define the orbit, possibly from an override;
    ''' CurrentPosition and CurrentRect start as the working contact and box and are replaced by the
    ''' tag's real values after a move and at finalization.
    ''' </summary>
    Private Class OrbitItem
        Public Row As Inventor.HoleTableRow
        Public Tag As Inventor.HoleTag
        Public ReferencedHole As Object
        Public Label As String
        Public Center As Inventor.Point2d
        Public CurrentPosition As Inventor.Point2d
        Public CurrentRect As Inventor.Box2d
        Public TextWidth As Double
        Public TextHeight As Double
        Public Radius As Double
        Public RequiresGeometryCorrection As Boolean
        Public GeometryOverrideSource As String
        Public IsFinalized As Boolean
    End Class

    ''' <summary>
    ''' One scored spot: contact, the box built from it, its quadrant, the sweep from the starting
    ''' angle, and the collision totals from ScoreCandidate.
    ''' </summary>
    Private Class OrbitCandidate
        Public Position As FastPoint
        Public Rect As FastRect
        Public Quadrant As OrbitQuadrant
        Public SweepDegrees As Double
        Public CollisionCount As Integer
        Public CollisionScore As Double
        Public CollisionSeverity As Double

        ''' <summary>
        ''' Clean means no obstacle was hit at all, whatever the severity.
        ''' </summary>
        Public ReadOnly Property IsClean As Boolean
            Get
                Return CollisionCount = 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Raw segment obstacle; Kind records the source category and Padding is the clearance before
    ''' TextPaddingCm is added.
    ''' </summary>
    Private Class SegmentObstacle
        Public A As Inventor.Point2d
        Public B As Inventor.Point2d
        Public Kind As String
        Public Padding As Double
    End Class

    ''' <summary>
    ''' Raw circle obstacle; Padding is the clearance before TextPaddingCm is added.
    ''' </summary>
    Private Class CircleObstacle
        Public Center As Inventor.Point2d
        Public Radius As Double
        Public Kind As String
        Public Padding As Double
    End Class

    ''' <summary>
    ''' Plain coordinate copies read by the scoring loop in place of Inventor geometry objects.
    ''' </summary>
    Private Structure FastPoint
        Public X As Double
        Public Y As Double
    End Structure

    Private Structure FastRect
        Public MinX As Double
        Public MinY As Double
        Public MaxX As Double
        Public MaxY As Double
    End Structure

    ''' <summary>
    ''' Padding here already includes TextPaddingCm.
    ''' </summary>
    Private Structure FastSegmentObstacle
        Public AX As Double
        Public AY As Double
        Public BX As Double
        Public BY As Double
        Public Padding As Double
    End Structure

    ''' <summary>
    ''' Padding here already includes TextPaddingCm and is applied to the candidate box, not the
    ''' circle.
    ''' </summary>
    Private Structure FastCircleObstacle
        Public CenterX As Double
        Public CenterY As Double
        Public Radius As Double
        Public Padding As Double
    End Structure

    ''' <summary>
    ''' Numbering follows the sign of the contact's offset from the center: First x≥0, y≥0; Second
    ''' x&lt;0, y≥0; Third x&lt;0, y&lt;0; Fourth x≥0, y&lt;0.
    ''' </summary>
    Private Enum OrbitQuadrant
        First = 1
        Second = 2
        Third = 3
        Fourth = 4
    End Enum

End Class
