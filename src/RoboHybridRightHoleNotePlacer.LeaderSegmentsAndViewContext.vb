' Models the leader of a hole or thread note as a few straight segments and tests them against
' note boxes and leaders already placed. It also builds the view context that note placement works
' in. A leader is traced as up to three pieces: the dimension line read from the note, a
' horizontal stub leaving the side of the text box, and a diagonal from that stub's knee back to
' the dimension-line end nearest the text. LocalLeaderSegmentsHaveCollision then checks those
' segments against every placed box and its stored segments. Side views are recognized by their
' normalized name and reduced to sheet bounds. Auxiliary views get unit axes, padded projected
' extents and a sheet policy that decides which sheet edge they behave like.
Imports Inventor

Partial Friend Class RoboHybridRightHoleNotePlacer

    ''' <summary>
    ''' Segments are added in a fixed order: the dimension line (when the note has one), then
    ''' text_stub, then reconstructed_diagonal. The list is empty when textBox, _tg or every anchor
    ''' is missing. An exception leaves whatever segments were already collected, so callers may
    ''' receive a partial leader.
    ''' </summary>
    Private Function BuildHoleThreadNoteLeaderSegments(note As Inventor.HoleThreadNote,
                                                       textBox As Inventor.Box2d,
                                                       fallbackAnchor As Inventor.Point2d,
                                                       fallbackLeaderPoint As Inventor.Point2d,
                                                       label As String) As List(Of LeaderSegmentInfo)

        Dim result As New List(Of LeaderSegmentInfo)

        Try
            ' _tg creates every derived point, so without it nothing can be built.
            If textBox Is Nothing OrElse _tg Is Nothing Then Return result

            Dim dimLine As Inventor.LineSegment2d = TryGetDimensionLineSegment(note)

            Dim dimNearTextPoint As Inventor.Point2d = Nothing
            Dim dimNearHolePoint As Inventor.Point2d = Nothing

            If dimLine IsNot Nothing AndAlso dimLine.StartPoint IsNot Nothing AndAlso dimLine.EndPoint IsNot Nothing Then

                Dim p1 As Inventor.Point2d = dimLine.StartPoint
                Dim p2 As Inventor.Point2d = dimLine.EndPoint

                ' Segment 1: ślad realnej kreski wymiarowo-odnośnikowej.
                AddLeaderSegmentIfValid(result, label, "api_dimension_line", p1, p2)

                ' The end closer to the text box becomes the text side, and a tie goes to
                ' StartPoint. Example: box x 10..14, y 0..5, p1 (9,2) gives d1 = 1 and p2 (2,-4)
                ' gives d2 ≈ 8.9, so p1 is the end near the text.
                Dim d1 As Double = DistancePointToBox(p1, textBox)
                Dim d2 As Double = DistancePointToBox(p2, textBox)

                If d1 <= d2 Then
                    dimNearTextPoint = p1
                    dimNearHolePoint = p2
                Else
                    dimNearTextPoint = p2
                    dimNearHolePoint = p1
                End If

            End If

            ' fallbackAnchor is used only when no usable dimension line was read. In that case
            ' dimNearHolePoint stays Nothing, and it is only logged.
            If dimNearTextPoint Is Nothing Then
                dimNearTextPoint = fallbackAnchor
            End If

            If dimNearTextPoint Is Nothing Then Return result

            ' The attach point and the knee can each fail independently; either failure ends the
            ' model with just the dimension-line segment, if any.
            Dim textAttach As Inventor.Point2d = BuildTextSideAttachPoint(textBox, dimNearTextPoint, fallbackLeaderPoint)
            If textAttach Is Nothing Then Return result

            Dim kneePoint As Inventor.Point2d = BuildLeaderKneePoint(textBox, textAttach, fallbackLeaderPoint)
            If kneePoint Is Nothing Then Return result

            ' AddLeaderSegmentIfValid drops pieces of near-zero length, so a knee that lands on
            ' the attach point or on the anchor yields fewer than three segments.
            AddLeaderSegmentIfValid(result, label, "text_stub", textAttach, kneePoint)

            AddLeaderSegmentIfValid(result, label, "reconstructed_diagonal", kneePoint, dimNearTextPoint)

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogTrace("LEADER_MODEL",
                         "label=" & label &
                         " | textBox=" & BoxText(textBox) &
                         " | textAttach=" & PointText(textAttach) &
                         " | knee=" & PointText(kneePoint) &
                         " | dimNearText=" & PointText(dimNearTextPoint) &
                         " | dimNearHole=" & PointText(dimNearHolePoint) &
                         " | segments=" & result.Count.ToString())
            End If

        Catch ex As Exception
            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogTrace("LEADER_MODEL_EXCEPTION", "label=" & label & " | ex=" & ex.Message)
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Any failure reading DimensionLine, or a value that is not a LineSegment2d, yields Nothing,
    ''' which makes the caller fall back to its anchor point.
    ''' </summary>
    Private Function TryGetDimensionLineSegment(note As Inventor.HoleThreadNote) As Inventor.LineSegment2d
        Try
            If note Is Nothing Then Return Nothing

            Dim raw As Object = Nothing
            Try
                raw = note.DimensionLine
            Catch
                raw = Nothing
            End Try

            Return TryCast(raw, Inventor.LineSegment2d)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The attach point always sits at the box's vertical centre, on either the left or the right
    ''' edge. The side is chosen by leaderPoint.X when that lies horizontally outside the box,
    ''' otherwise by towardPoint.X, otherwise by the centre itself. Example: box x 10..14 gives cx
    ''' 12, and leaderPoint x 8 gives (10, cy). With leaderPoint x 11 (inside the box), towardPoint
    ''' decides instead.
    ''' </summary>
    Private Function BuildTextSideAttachPoint(textBox As Inventor.Box2d,
                                              towardPoint As Inventor.Point2d,
                                              leaderPoint As Inventor.Point2d) As Inventor.Point2d
        Try
            If textBox Is Nothing OrElse _tg Is Nothing Then Return Nothing

            Dim cx As Double = BoxCenterX(textBox)
            Dim cy As Double = BoxCenterY(textBox)

            Dim referenceX As Double = cx

            If leaderPoint IsNot Nothing AndAlso
               (leaderPoint.X < textBox.MinPoint.X OrElse leaderPoint.X > textBox.MaxPoint.X) Then
                referenceX = leaderPoint.X
            ElseIf towardPoint IsNot Nothing Then
                referenceX = towardPoint.X
            End If

            ' A reference exactly at the centre counts as the right side.
            Dim attachX As Double = If(referenceX >= cx, textBox.MaxPoint.X, textBox.MinPoint.X)

            Return _tg.CreatePoint2d(attachX, cy)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The knee shares the attach point's Y, so the text stub is always horizontal. It lies on the
    ''' attach side, at least offsetFromWindow beyond the box edge. Example: right side, box MaxX
    ''' 14, offset 0.05. A leaderPoint at x 13 is clamped to 14.05, while one at x 20 stays at 20.
    ''' </summary>
    Private Function BuildLeaderKneePoint(textBox As Inventor.Box2d,
                                          textAttach As Inventor.Point2d,
                                          leaderPoint As Inventor.Point2d) As Inventor.Point2d
        Try
            If textBox Is Nothing OrElse textAttach Is Nothing OrElse _tg Is Nothing Then Return Nothing

            Dim cx As Double = BoxCenterX(textBox)
            Dim cy As Double = BoxCenterY(textBox)
            Dim towardDir As Double = If(textAttach.X >= cx, 1.0, -1.0)

            ' Taking the absolute value and a floor of 0.02 keeps the offset positive even when
            ' the option is zero or negative.
            Dim offsetFromWindow As Double = Math.Max(0.02, Math.Abs(_opt.AddPointOffsetFromTargetMaxX))

            ' Without a leader point, the knee steps exactly one offset outward from the attach
            ' point; the clamp below still applies.
            Dim kneeX As Double = If(leaderPoint IsNot Nothing, leaderPoint.X, textAttach.X + towardDir * offsetFromWindow)

            If towardDir > 0.0 Then
                kneeX = Math.Max(kneeX, textBox.MaxPoint.X + offsetFromWindow)
            Else
                kneeX = Math.Min(kneeX, textBox.MinPoint.X - offsetFromWindow)
            End If

            Return _tg.CreatePoint2d(kneeX, cy)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Segments with a missing end or shorter than 0.0001 are skipped. An exception while adding is
    ''' swallowed, so the segment is simply absent.
    ''' </summary>
    Private Sub AddLeaderSegmentIfValid(result As List(Of LeaderSegmentInfo),
                                        label As String,
                                        kind As String,
                                        a As Inventor.Point2d,
                                        b As Inventor.Point2d)
        Try
            If result Is Nothing OrElse a Is Nothing OrElse b Is Nothing Then Return
            If Distance2d(a, b) < 0.0001 Then Return

            result.Add(New LeaderSegmentInfo() With {
                .Label = label,
                .Kind = kind,
                .A = a,
                .B = b
            })
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stops at the first hit. For each candidate segment and each placed entry, the box is tested
    ''' before that entry's stored segments, and both tests are widened by LeaderThicknessCm. reason
    ''' is written only when True is returned. Empty or missing inputs return False and leave reason
    ''' untouched.
    ''' </summary>
    Private Function LocalLeaderSegmentsHaveCollision(candidateSegments As List(Of LeaderSegmentInfo),
                                                      localPlacedBoxes As List(Of PlacedBoxInfo),
                                                      ByRef reason As String) As Boolean
        Try
            If candidateSegments Is Nothing OrElse candidateSegments.Count = 0 Then Return False
            If localPlacedBoxes Is Nothing OrElse localPlacedBoxes.Count = 0 Then Return False

            For Each seg In candidateSegments
                If seg Is Nothing OrElse seg.A Is Nothing OrElse seg.B Is Nothing Then Continue For

                For f As Integer = 0 To localPlacedBoxes.Count - 1
                    Dim placed As PlacedBoxInfo = localPlacedBoxes(f)
                    If placed Is Nothing Then Continue For

                    ' Kolizje realnych kresek z już ustawionymi oknami.
                    If placed.Box IsNot Nothing Then
                        ' placed.Box is the text window of an earlier label, so this catches a new
                        ' leader crossing existing text.
                        If SegmentIntersectsBox(seg.A, seg.B, placed.Box, _opt.LeaderThicknessCm) Then
                            reason = "real_leader_text_collision | segmentKind=" & seg.Kind & " | localIndex=" & f.ToString() & " | localLabel=" & placed.Label
                            Return True
                        End If
                    End If

                    ' Kolizje realnych kresek z realnymi kreskami już ustawionych etykiet.
                    If placed.LeaderSegments IsNot Nothing Then
                        For Each oldSeg In placed.LeaderSegments
                            If oldSeg Is Nothing OrElse oldSeg.A Is Nothing OrElse oldSeg.B Is Nothing Then Continue For

                            ' These stored segments come from earlier calls to
                            ' BuildHoleThreadNoteLeaderSegments, so both sides of the test use the
                            ' same three-part leader model.
                            If SegmentsIntersectWithTolerance(seg.A, seg.B, oldSeg.A, oldSeg.B, _opt.LeaderThicknessCm) Then
                                reason = "real_leader_leader_collision | segmentKind=" & seg.Kind &
                                         " | withSegmentKind=" & oldSeg.Kind &
                                         " | localIndex=" & f.ToString() &
                                         " | localLabel=" & placed.Label
                                Return True
                            End If
                        Next
                    End If
                Next
            Next

            Return False

        Catch ex As Exception
            ' A failure is reported as a collision, so an unverifiable candidate is never counted
            ' as free.
            reason = "real_leader_local_collision_exception:" & ex.Message
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Points outside the box are clamped onto it. Points inside are pushed to the nearest edge,
    ''' with ties resolved left, right, bottom, top. Example: box x 0..10, y 0..4 and p (3,1) give
    ''' distances 3, 7, 1, 3, so the result is (3,0).
    ''' </summary>
    Private Function ClosestPointOnBox(box As Inventor.Box2d, p As Inventor.Point2d) As Inventor.Point2d
        Try
            If box Is Nothing OrElse p Is Nothing OrElse _tg Is Nothing Then Return Nothing

            Dim x As Double = Math.Max(box.MinPoint.X, Math.Min(box.MaxPoint.X, p.X))
            Dim y As Double = Math.Max(box.MinPoint.Y, Math.Min(box.MaxPoint.Y, p.Y))

            If p.X >= box.MinPoint.X AndAlso p.X <= box.MaxPoint.X AndAlso
               p.Y >= box.MinPoint.Y AndAlso p.Y <= box.MaxPoint.Y Then

                Dim d1 As Double = Math.Abs(p.X - box.MinPoint.X)
                Dim d2 As Double = Math.Abs(box.MaxPoint.X - p.X)
                Dim d3 As Double = Math.Abs(p.Y - box.MinPoint.Y)
                Dim d4 As Double = Math.Abs(box.MaxPoint.Y - p.Y)
                Dim m As Double = Math.Min(Math.Min(d1, d2), Math.Min(d3, d4))

                If m = d1 Then
                    x = box.MinPoint.X
                ElseIf m = d2 Then
                    x = box.MaxPoint.X
                ElseIf m = d3 Then
                    y = box.MinPoint.Y
                Else
                    y = box.MaxPoint.Y
                End If
            End If

            Return _tg.CreatePoint2d(x, y)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 for a point inside or on the box, otherwise the Euclidean gap to the box. Example:
    ''' box x 10..14, y 0..5 and p (17,8) give dx 3, dy 3, distance ≈ 4.24. A missing input or an
    ''' error gives Double.MaxValue, which loses any nearest comparison.
    ''' </summary>
    Private Function DistancePointToBox(p As Inventor.Point2d, box As Inventor.Box2d) As Double
        Try
            If p Is Nothing OrElse box Is Nothing Then Return Double.MaxValue

            Dim dx As Double = 0.0
            Dim dy As Double = 0.0

            If p.X < box.MinPoint.X Then
                dx = box.MinPoint.X - p.X
            ElseIf p.X > box.MaxPoint.X Then
                dx = p.X - box.MaxPoint.X
            End If

            If p.Y < box.MinPoint.Y Then
                dy = box.MinPoint.Y - p.Y
            ElseIf p.Y > box.MaxPoint.Y Then
                dy = p.Y - box.MaxPoint.Y
            End If

            Return Math.Sqrt(dx * dx + dy * dy)
        Catch
            Return Double.MaxValue
        End Try
    End Function

    ''' <summary>
    ''' Double.MaxValue on missing points keeps them from ever passing as a zero-length segment.
    ''' </summary>
    Private Function Distance2d(a As Inventor.Point2d, b As Inventor.Point2d) As Double
        Try
            If a Is Nothing OrElse b Is Nothing Then Return Double.MaxValue
            Dim dx As Double = a.X - b.X
            Dim dy As Double = a.Y - b.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        Catch
            Return Double.MaxValue
        End Try
    End Function

    ''' <summary>
    ''' Keeps only circular curves that GeometriaHelper.SprawdzCzyOtwor returns ids for and whose
    ''' centre can be read. idx counts every enumerated curve, including skipped ones, so logged
    ''' indices match enumeration positions. That is why each early Continue For increments it
    ''' itself, since the increment at the loop's end is bypassed. The exception path falls through
    ''' to that increment.
    ''' </summary>
    Private Function CollectSideViewHoles(view As Inventor.DrawingView) As List(Of HoleItem)
        Dim result As New List(Of HoleItem)

        If view Is Nothing Then Return result

        Dim idx As Integer = 0

        For Each curve As Inventor.DrawingCurve In view.DrawingCurves()
            Try
                If curve Is Nothing Then
                    idx += 1
                    Continue For
                End If

                If curve.ProjectedCurveType <> Inventor.Curve2dTypeEnum.kCircleCurve2d Then
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogTrace("CURVE_SKIP", "view=" & view.Name & " | curveIndex=" & idx.ToString() & " | reason=not_circle | type=" & curve.ProjectedCurveType.ToString())
                    End If
                    idx += 1
                    Continue For
                End If

                Dim ids As HashSet(Of String) = GeometriaHelper.SprawdzCzyOtwor(curve)

                If ids Is Nothing Then
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogTrace("CURVE_SKIP", "view=" & view.Name & " | curveIndex=" & idx.ToString() & " | reason=ids_null")
                    End If
                    idx += 1
                    Continue For
                End If

                ' These two ids are removed before grouping. A curve carrying only them ends up
                ' with an empty set and is skipped below.
                If ids.Contains("IMPORT STEP") Then ids.Remove("IMPORT STEP")
                If ids.Contains("REFERENCE") Then ids.Remove("REFERENCE")

                If ids.Count = 0 Then
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogTrace("CURVE_SKIP", "view=" & view.Name & " | curveIndex=" & idx.ToString() & " | reason=ids_empty_after_filter")
                    End If
                    idx += 1
                    Continue For
                End If

                Dim center As Inventor.Point2d = GetCenter(curve)
                If center Is Nothing Then
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogTrace("CURVE_SKIP", "view=" & view.Name & " | curveIndex=" & idx.ToString() & " | reason=center_null")
                    End If
                    idx += 1
                    Continue For
                End If

                ' Sorting case-insensitively makes the same id set give the same key in any order.
                ' Example: {"b","A"} gives GroupKey "A+b" and HoleIdsText "A,b".
                Dim sortedIds = New List(Of String)(ids)
                sortedIds.Sort(StringComparer.OrdinalIgnoreCase)

                Dim groupKey As String = String.Join("+", sortedIds)
                Dim holeIdsText As String = String.Join(",", sortedIds)
                ' Priority 0, 1 or 2 is stored with the item so that, within a GroupKey, a curve
                ' can be ranked as the group's representative.
                Dim repPriority As Integer = GetRepresentativePriority(curve)

                result.Add(New HoleItem() With {
                    .Edge = curve,
                    .Center = center,
                    .GroupKey = groupKey,
                    .HoleIdsText = holeIdsText,
                    .RepresentativePriority = repPriority
                })

                If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                    LogTrace("CURVE_ACCEPT", "view=" & view.Name & " | curveIndex=" & idx.ToString() & " | key=" & groupKey & " | center=" & PointText(center))
                End If
            Catch ex As Exception
                If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                    LogTrace("CURVE_EXCEPTION", "view=" & view.Name & " | curveIndex=" & idx.ToString() & " | ex=" & ex.Message)
                End If
            End Try

            idx += 1
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns 0 when no feature is found or on error, 2 when
    ''' RoboSideHoleDimensionHelper.CzyGwintowanyNieprzelotowy accepts the feature, and 1 for any
    ''' other feature.
    ''' </summary>
    Private Function GetRepresentativePriority(curve As Inventor.DrawingCurve) As Integer
        Try
            Dim feature As Inventor.HoleFeature = RoboSideHoleDimensionHelper.PobierzNajlepszyHoleFeatureZKrzywej(curve)
            If feature Is Nothing Then Return 0

            If RoboSideHoleDimensionHelper.CzyGwintowanyNieprzelotowy(feature) Then Return 2
            Return 1
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Formatting is delegated entirely to _formatAction. When that delegate is unset nothing
    ''' happens, and its exceptions are logged, not rethrown.
    ''' </summary>
    Private Sub ApplyFormat(note As Inventor.HoleThreadNote,
                            edge As Inventor.DrawingCurve,
                            reason As String)
        Try
            If note Is Nothing Then Return
            If _formatAction Is Nothing Then Return

            _formatAction(note, edge)

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogTrace("FORMAT_APPLIED", "reason=" & reason)
            End If
        Catch ex As Exception
            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogTrace("FORMAT_EXCEPTION", "reason=" & reason & " | ex=" & ex.Message)
            End If
        End Try
    End Sub

    Private Sub RefreshDrawing(reason As String)
        Try
            If _sheet IsNot Nothing AndAlso _sheet.Parent IsNot Nothing Then
                Try
                    ' Update is invoked late-bound on the sheet's parent, so the method is
                    ' resolved at runtime.
                    CallByName(_sheet.Parent, "Update", CallType.Method)
                Catch ex As Exception
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogTrace("SHEET_UPDATE_FAIL", "reason=" & reason & " | ex=" & ex.Message)
                    End If
                End Try
            End If

            ' Each update has its own Try, so a failed sheet update does not skip the active view
            ' update.
            If _app IsNot Nothing AndAlso _app.ActiveView IsNot Nothing Then
                Try
                    _app.ActiveView.Update()
                Catch ex As Exception
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogTrace("ACTIVE_VIEW_UPDATE_FAIL", "reason=" & reason & " | ex=" & ex.Message)
                    End If
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only four normalized names are recognized; any other view returns Nothing and is not treated
    ''' as a side view. Bottom is Top minus Height because sheet Y grows upward. Example: Left 5,
    ''' Width 10, Top 20, Height 8 give x 5..15 and y 12..20.
    ''' </summary>
    Private Function BuildSideViewContext(view As Inventor.DrawingView) As ViewContext
        If view Is Nothing Then Return Nothing

        Dim norm As String = NormalizeViewName(view.Name)
        Dim kind As SideViewKind = SideViewKind.Unknown

        Select Case norm
            Case "WIDOK PRAWY"
                kind = SideViewKind.RightView
            Case "WIDOK LEWY"
                kind = SideViewKind.LeftView
            Case "WIDOK GORA"
                kind = SideViewKind.TopView
            Case "WIDOK DOL"
                kind = SideViewKind.BottomView
            Case Else
                Return Nothing
        End Select

        Dim leftX As Double = view.Left
        Dim rightX As Double = view.Left + view.Width
        Dim topY As Double = view.Top
        Dim bottomY As Double = view.Top - view.Height

        Return New ViewContext() With {
            .View = view,
            .Name = view.Name,
            .Kind = kind,
            .LeftX = leftX,
            .RightX = rightX,
            .TopY = topY,
            .BottomY = bottomY,
            .Width = view.Width,
            .Height = view.Height
        }
    End Function

    ''' <summary>
    ''' The name is uppercased, then each listed accented capital is replaced with its plain letter,
    ''' so differently accented spellings compare equal. Example: "Widok góra" becomes "WIDOK GORA".
    ''' Blank or null input gives "".
    ''' </summary>
    Friend Shared Function NormalizeViewName(viewName As String) As String
        If String.IsNullOrWhiteSpace(viewName) Then Return ""

        Return viewName.ToUpperInvariant().
        Replace("Ó", "O").
        Replace("Ł", "L").
        Replace("Ą", "A").
        Replace("Ę", "E").
        Replace("Ś", "S").
        Replace("Ć", "C").
        Replace("Ń", "N").
        Replace("Ż", "Z").
        Replace("Ź", "Z")
    End Function

    ''' <summary>
    ''' u and v are normalized first, and near-zero vectors make the context Nothing. Example: u
    ''' (3,4) becomes (0.6,0.8). Extents along u and v, and in sheet X and Y, come from content
    ''' curves when that option is on and succeeds, otherwise from the view box corners. Both sets
    ''' are then padded. LeftX to BottomY stay the plain view box regardless of the source.
    ''' </summary>
    Private Function BuildAuxViewContext(view As Inventor.DrawingView,
                                         ux As Double,
                                         uy As Double,
                                         vx As Double,
                                         vy As Double,
                                         noteSide As Integer,
                                         auxLabel As String) As ViewContext
        If view Is Nothing OrElse _tg Is Nothing Then Return Nothing

        Dim lenU As Double = Math.Sqrt(ux * ux + uy * uy)
        Dim lenV As Double = Math.Sqrt(vx * vx + vy * vy)
        If lenU <= 0.0000001 OrElse lenV <= 0.0000001 Then Return Nothing

        ux /= lenU
        uy /= lenU
        vx /= lenV
        vy /= lenV

        Dim bvLeftX As Double = view.Left
        Dim bvRightX As Double = view.Left + view.Width
        Dim bvTopY As Double = view.Top
        Dim bvBottomY As Double = view.Top - view.Height

        ' These start values let the first projected point set each extent.
        Dim minU As Double = Double.MaxValue
        Dim maxU As Double = Double.MinValue
        Dim minV As Double = Double.MaxValue
        Dim maxV As Double = Double.MinValue

        Dim contentMinX As Double = Double.MaxValue
        Dim contentMaxX As Double = Double.MinValue
        Dim contentMinY As Double = Double.MaxValue
        Dim contentMaxY As Double = Double.MinValue

        Dim extentsSource As String = "drawing_view_box"

        Dim usedContent As Boolean = False
        ' When TryBuildAuxContentExtents reports success, the corner projection below is skipped.
        If _opt.AuxUseContentExtents Then
            usedContent = TryBuildAuxContentExtents(view, ux, uy, vx, vy,
                                                    minU, maxU, minV, maxV,
                                                    contentMinX, contentMaxX, contentMinY, contentMaxY)
            If usedContent Then extentsSource = "content_curves"
        End If

        If Not usedContent Then
            Dim p1 As Inventor.Point2d = _tg.CreatePoint2d(bvLeftX, bvTopY)
            Dim p2 As Inventor.Point2d = _tg.CreatePoint2d(bvRightX, bvTopY)
            Dim p3 As Inventor.Point2d = _tg.CreatePoint2d(bvRightX, bvBottomY)
            Dim p4 As Inventor.Point2d = _tg.CreatePoint2d(bvLeftX, bvBottomY)

            ' The four box corners are projected onto the axes. Example: with u (1,0) and v (0,1),
            ' minU/maxU equal the left/right edges and minV/maxV equal the bottom/top.
            For Each p In New Inventor.Point2d() {p1, p2, p3, p4}
                Dim u As Double = ProjectOnAxis(p, ux, uy)
                Dim v As Double = ProjectOnAxis(p, vx, vy)

                minU = Math.Min(minU, u)
                maxU = Math.Max(maxU, u)
                minV = Math.Min(minV, v)
                maxV = Math.Max(maxV, v)

                contentMinX = Math.Min(contentMinX, p.X)
                contentMaxX = Math.Max(contentMaxX, p.X)
                contentMinY = Math.Min(contentMinY, p.Y)
                contentMaxY = Math.Max(contentMaxY, p.Y)
            Next
        End If

        ' A negative padding option is treated as zero, so the extents never shrink.
        Dim padCm As Double = Math.Max(0.0, _opt.AuxContentPaddingCm)

        minU -= padCm
        maxU += padCm
        minV -= padCm
        maxV += padCm

        contentMinX -= padCm
        contentMaxX += padCm
        contentMinY -= padCm
        contentMaxY += padCm

        ' A noteSide of zero counts as the positive side. The outward direction is v, flipped for
        ' the negative side.
        Dim sideSign As Integer = If(noteSide >= 0, 1, -1)

        Dim outX As Double = sideSign * vx
        Dim outY As Double = sideSign * vy
        Dim axisAngle As Double = AuxAxisAngle180Deg(ux, uy)

        ' The policy is derived from u and the outward direction, not from the view's position on
        ' the sheet.
        Dim policy As AuxSheetPolicy = ClassifyAuxSheetPolicy(ux, uy, outX, outY)

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogSummary("AUX_EXTENTS",
                       "view=" & view.Name &
                       " | mode=" & extentsSource &
                       " | u=(" & F(ux) & "," & F(uy) & ")" &
                       " | v=(" & F(vx) & "," & F(vy) & ")" &
                       " | out=(" & F(outX) & "," & F(outY) & ")" &
                       " | axisAngle=" & F(axisAngle) &
                       " | policy=" & AuxPolicyName(policy) &
                       " | policyId=" & CInt(policy).ToString() &
                       " | minU=" & F(minU) &
                       " | maxU=" & F(maxU) &
                       " | minV=" & F(minV) &
                       " | maxV=" & F(maxV) &
                       " | minX=" & F(contentMinX) &
                       " | maxX=" & F(contentMaxX) &
                       " | minY=" & F(contentMinY) &
                       " | maxY=" & F(contentMaxY) &
                       " | pad=" & F(padCm))
        End If

        Return New ViewContext() With {
            .View = view,
            .Name = If(String.IsNullOrWhiteSpace(auxLabel), view.Name, view.Name & " [" & auxLabel & "]"),
            .Kind = SideViewKind.AuxView,
            .LeftX = bvLeftX,
            .RightX = bvRightX,
            .TopY = bvTopY,
            .BottomY = bvBottomY,
            .Width = view.Width,
            .Height = view.Height,
            .AuxUX = ux,
            .AuxUY = uy,
            .AuxVX = vx,
            .AuxVY = vy,
            .AuxNoteSide = sideSign,
            .AuxMinU = minU,
            .AuxMaxU = maxU,
            .AuxMinV = minV,
            .AuxMaxV = maxV,
            .AuxContentMinX = contentMinX,
            .AuxContentMaxX = contentMaxX,
            .AuxContentMinY = contentMinY,
            .AuxContentMaxY = contentMaxY,
            .AuxOutX = outX,
            .AuxOutY = outY,
            .AuxPolicy = policy
        }
    End Function

    ''' <summary>
    ''' An override of 1 to 4 wins outright. Otherwise, in main-axis mode, a u axis within the limit
    ''' of horizontal (0° or 180°) gives top or bottom by the sign of outY, and any other axis gives
    ''' right or left by the sign of outX. Otherwise the outward vector decides: top or bottom when
    ''' |outY| ≥ |outX|·ratio. Example: ratio 1 and out (0.6,-0.8) give 0.8 ≥ 0.6, so
    ''' SheetBottomLike. Errors give Unknown.
    ''' </summary>
    Private Function ClassifyAuxSheetPolicy(ux As Double,
                                            uy As Double,
                                            outX As Double,
                                            outY As Double) As AuxSheetPolicy
        Try
            Select Case _opt.AuxPolicyOverride
                Case 1
                    Return AuxSheetPolicy.SheetTopLike
                Case 2
                    Return AuxSheetPolicy.SheetBottomLike
                Case 3
                    Return AuxSheetPolicy.SheetLeftLike
                Case 4
                    Return AuxSheetPolicy.SheetRightLike
            End Select

            If _opt.AuxUseMainAxisPolicyClassification Then
                Dim axisAngle As Double = AuxAxisAngle180Deg(ux, uy)
                ' The limit is clamped to 1..89 degrees so the horizontal and vertical bands can
                ' never overlap or vanish.
                Dim topBottomLimit As Double = Math.Max(1.0, Math.Min(89.0, _opt.AuxMainAxisTopBottomLimitDeg))

                If axisAngle <= topBottomLimit OrElse axisAngle >= (180.0 - topBottomLimit) Then
                    Return If(outY >= 0.0, AuxSheetPolicy.SheetTopLike, AuxSheetPolicy.SheetBottomLike)
                End If

                Return If(outX >= 0.0, AuxSheetPolicy.SheetRightLike, AuxSheetPolicy.SheetLeftLike)
            End If

            Dim absX As Double = Math.Abs(outX)
            Dim absY As Double = Math.Abs(outY)
            Dim ratio As Double = Math.Max(0.0001, _opt.AuxSheetPolicyDominanceRatio)

            If absY >= absX * ratio Then
                Return If(outY >= 0.0, AuxSheetPolicy.SheetTopLike, AuxSheetPolicy.SheetBottomLike)
            End If

            Return If(outX >= 0.0, AuxSheetPolicy.SheetRightLike, AuxSheetPolicy.SheetLeftLike)
        Catch
            Return AuxSheetPolicy.Unknown
        End Try
    End Function

    ''' <summary>
    ''' Folds a direction into [0,180), so opposite directions share an angle. Example: (-1,-1)
    ''' gives Atan2 -135°, which becomes 45°.
    ''' </summary>
    Private Function AuxAxisAngle180Deg(ax As Double, ay As Double) As Double
        Try
            Dim a As Double = Math.Atan2(ay, ax) * 180.0 / Math.PI
            While a < 0.0
                a += 180.0
            End While
            While a >= 180.0
                a -= 180.0
            End While
            Return a
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Text for log lines; any value outside the four sheet policies reads "Unknown".
    ''' </summary>
    Private Function AuxPolicyName(policy As AuxSheetPolicy) As String
        Select Case policy
            Case AuxSheetPolicy.SheetTopLike : Return "SheetTopLike"
            Case AuxSheetPolicy.SheetBottomLike : Return "SheetBottomLike"
            Case AuxSheetPolicy.SheetLeftLike : Return "SheetLeftLike"
            Case AuxSheetPolicy.SheetRightLike : Return "SheetRightLike"
            Case Else : Return "Unknown"
        End Select
    End Function

End Class
