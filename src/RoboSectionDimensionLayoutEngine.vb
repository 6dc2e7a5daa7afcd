Imports Inventor

''' <summary>
''' Creates the section-view hole dimensions asked for by RoboSectionHoleDimensionEngine and finds
''' their text a place: first beside the hole profile on the requested side, then, when the text
''' collides with model edges or other annotations, on rings of probe points around it.
''' A dimension whose measured value does not match the expected one is deleted again.
''' </summary>
Public Class RoboSectionDimensionLayoutEngine

    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _log As Action(Of String)

    ''' <summary>
    ''' When False the text stays at its first point, but RegisterPlacedText still records it as an
    ''' obstacle for later placements.
    ''' </summary>
    Public Property EnableSectionCollisionHandling As Boolean = True
    ''' <summary>
    ''' LogScore writes a score line when either this flag or EnableSectionVisualDebug is set;
    ''' neither flag changes where any text goes.
    ''' </summary>
    Public Property EnableSectionScoreLogging As Boolean
    Public Property EnableSectionVisualDebug As Boolean
    ''' <summary>Distance between probe rings, in sheet cm.</summary>
    Public Property SectionProbeStepCm As Double = 0.35
    ''' <summary>Number of probe rings around the first text position.</summary>
    Public Property SectionProbeMaxRadius As Double = 6
    ''' <summary>
    ''' When False, every probe is scored and the lowest total wins. Only a strictly lower score
    ''' replaces the best one, so on ties the earlier probe, nearer the first point, is kept.
    ''' </summary>
    Public Property SectionProbeStopAtFirstClean As Boolean = True

    ''' <summary>
    ''' Tolerance in the units ModelValue reports. It is used for exact linear matches and as slack
    ''' above MaxDepthFrom3D in the minimum mode.
    ''' </summary>
    Private Const VALUE_TOL As Double = 0.01
    ''' <summary>
    ''' 0.0174532925199433 is π/180, so an angle passes when it lies within one degree of
    ''' ExpectedAngleRad.
    ''' </summary>
    Private Const ANGLE_TOL_RAD As Double = 0.0174532925199433
    ' Used when the created text cannot report its own box.
    Private Const DEFAULT_TEXT_WIDTH As Double = 1.2
    ''' <summary>
    ''' With the default width, a text that cannot report its box is treated as a 1.2 by 0.4
    ''' rectangle centred on its text point.
    ''' </summary>
    Private Const DEFAULT_TEXT_HEIGHT As Double = 0.4

    ''' <summary>
    ''' Set by BeginSectionViewPlacement and cleared by EndSectionViewPlacement. Creation itself
    ''' takes its sheet from each request.
    ''' </summary>
    Private _sheet As Sheet
    Private _view As DrawingView
    ''' <summary>
    ''' Every score is computed against this list. Begin fills it with the view's model edges and
    ''' the sheet's existing dimension texts, and each placed text is appended, so later dimensions
    ''' steer around earlier ones.
    ''' </summary>
    Private ReadOnly _obstacles As New List(Of RoboSectionObstacle)
    ''' <summary>
    ''' Counts placed dimensions per stack key within the current view. The comparer ignores case,
    ''' so tags differing only in case share one counter.
    ''' </summary>
    Private ReadOnly _stackCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(inventorApp As Inventor.Application, log As Action(Of String))
        _inventor = inventorApp
        _log = log
    End Sub

    ''' <summary>
    ''' Starts a view: model edges of the view and texts of the dimensions already on the sheet
    ''' become obstacles for every text placed until EndSectionViewPlacement.
    ''' </summary>
    Public Sub BeginSectionViewPlacement(sheet As Sheet, view As DrawingView)
        ' Calling this again without EndSectionViewPlacement simply discards the previous view's
        ' obstacles and stack counts.
        _sheet = sheet
        _view = view
        _obstacles.Clear()
        _stackCounts.Clear()

        If view IsNot Nothing Then
            Try
                ' Each curve is stored as the straight chord from start to end point, so the bulge
                ' of an arc is not tested.
                For Each curve As DrawingCurve In view.DrawingCurves
                    ' A curve missing an endpoint is skipped instead of ending the loop.
                    If curve Is Nothing OrElse curve.StartPoint Is Nothing OrElse curve.EndPoint Is Nothing Then Continue For
                    _obstacles.Add(New RoboSectionObstacle With {
                        .Kind = RoboSectionObstacleKind.ModelSegment,
                        .Label = "curve",
                        .A = curve.StartPoint,
                        .B = curve.EndPoint})
                Next
            Catch ex As Exception
                ' An exception mid-loop keeps the obstacles added so far and only loses the
                ' remaining curves.
                WriteLog("LAYOUT OBSTACLES CURVES FAIL | " & ex.GetType().Name & " | " & ex.Message)
            End Try
        End If

        If sheet IsNot Nothing Then
            Try
                ' This covers every dimension on the sheet, not just this view's. Texts placed
                ' later are added separately by RegisterPlacedText.
                For Each d As Object In sheet.DrawingDimensions
                    ' A dimension whose text box cannot be read contributes no obstacle.
                    Dim box As Box2d = TextBoxOf(d)
                    If box Is Nothing Then Continue For
                    _obstacles.Add(New RoboSectionObstacle With {
                        .Kind = RoboSectionObstacleKind.AnnotationText,
                        .Label = "dimension",
                        .Box = box})
                Next
            Catch ex As Exception
                WriteLog("LAYOUT OBSTACLES DIMENSIONS FAIL | " & ex.GetType().Name & " | " & ex.Message)
            End Try
        End If

        WriteLog("LAYOUT BEGIN | view=" & SafeName(view) & " | obstacles=" & _obstacles.Count.ToString())
    End Sub

    Public Sub EndSectionViewPlacement()
        WriteLog("LAYOUT END | view=" & SafeName(_view) & " | obstacles=" & _obstacles.Count.ToString())
        ' Clearing here means a TryPlace made after End scores only against texts placed after it.
        _obstacles.Clear()
        _stackCounts.Clear()
        _sheet = Nothing
        _view = Nothing
    End Sub

    ''' <summary>
    ''' Runs side choice, first text point, creation, value check, tolerance, Ø prefix, collision
    ''' search and registration, in that order. Any skip, create failure or rejected value returns a
    ''' result whose CreatedDimension is Nothing.
    ''' </summary>
    Public Function TryPlace(request As SectionDimensionPlacementRequest) As SectionDimensionPlacementResult
        Dim result As New SectionDimensionPlacementResult()

        If request Is Nothing OrElse request.Sheet Is Nothing Then
            WriteLog("LAYOUT PLACE SKIP | reason=missing request or sheet")
            Return result
        End If

        ' The side is resolved once and drives both the first text point and the direction of the
        ' probe rings.
        Dim side As SectionPlacementSide = ResolveSide(request)
        ' FirstTextPoint advances the stack counter before creation. A dimension that fails or is
        ' rejected still pushes later ones of the same stack one OffsetFar further out.
        Dim textPoint As Point2d = FirstTextPoint(request, side)

        Dim created As Object = Nothing
        Try
            ' CreateDimension returns Nothing when the mode's inputs are missing. API exceptions
            ' are caught here and logged with the mode and context.
            created = CreateDimension(request, textPoint)
        Catch ex As Exception
            WriteLog("LAYOUT CREATE FAIL | mode=" & request.CreateMode.ToString() & " | context=" & request.Context &
                     " | " & ex.GetType().Name & " | " & ex.Message)
            Return result
        End Try

        If created Is Nothing Then
            WriteLog("LAYOUT CREATE FAIL | mode=" & request.CreateMode.ToString() & " | context=" & request.Context & " | reason=nothing created")
            Return result
        End If

        If Not ValueAccepted(request, created) Then
            Try
                ' A failed delete is ignored, and the empty result is returned either way.
                created.Delete()
            Catch
            End Try
            Return result
        End If

        ' Tolerance and prefix are applied before the collision search, so the text box measured
        ' there already includes the longer text.
        ApplyTolerance(request, created)
        ApplyDiameterPrefix(request, created)

        If EnableSectionCollisionHandling Then
            textPoint = ResolveTextCollisions(request, side, created, textPoint)
        End If

        ' Registration happens whether or not collision handling ran, at the point where the text
        ' finally stands.
        RegisterPlacedText(created, textPoint)

        WriteLog("LAYOUT PLACE OK | mode=" & request.CreateMode.ToString() & " | role=" & request.Role.ToString() &
                 " | side=" & side.ToString() & " | text=" & PointText(textPoint) & " | context=" & request.Context)

        ' TryCast yields Nothing for any created object that is not a DrawingDimension.
        result.CreatedDimension = TryCast(created, DrawingDimension)
        Return result
    End Function

#Region "Creation"

    Private Function CreateDimension(request As SectionDimensionPlacementRequest, textPoint As Point2d) As Object
        Dim sheet As Sheet = request.Sheet

        ' Each case returns Nothing when its required input is missing, and any mode not listed
        ' falls through to Nothing at the end.
        Select Case request.CreateMode
            Case SectionDimensionCreateMode.LinearSingleCurve,
                 SectionDimensionCreateMode.MinimumLinearSingleCurveRealValue
                If request.Curve Is Nothing Then Return Nothing
                Dim intent = sheet.CreateGeometryIntent(request.Curve)
                Dim dimType As DimensionTypeEnum
                ' An axis-aligned line is forced to a horizontal or vertical dimension. Any other
                ' curve lets AddLinear choose the type.
                If TryCurveDimensionType(request.Curve, dimType) Then
                    Return sheet.DrawingDimensions.GeneralDimensions.AddLinear(textPoint, intent, , dimType)
                End If
                Return sheet.DrawingDimensions.GeneralDimensions.AddLinear(textPoint, intent)

            Case SectionDimensionCreateMode.DiameterSingleCurve
                If request.Curve Is Nothing Then Return Nothing
                Dim intent = sheet.CreateGeometryIntent(request.Curve)
                ' A circle or arc takes a true diameter dimension; a line of a section (the hole
                ' seen from the side) is measured along its length and shown with a Ø prefix.
                If IsCircular(request.Curve) Then
                    Return sheet.DrawingDimensions.GeneralDimensions.AddDiameter(textPoint, intent)
                End If
                ' The same axis-aligned forcing as the linear modes; ApplyDiameterPrefix later
                ' adds the Ø for this branch.
                Dim dimType As DimensionTypeEnum
                If TryCurveDimensionType(request.Curve, dimType) Then
                    Return sheet.DrawingDimensions.GeneralDimensions.AddLinear(textPoint, intent, , dimType)
                End If
                Return sheet.DrawingDimensions.GeneralDimensions.AddLinear(textPoint, intent)

            Case SectionDimensionCreateMode.LinearPointPair, SectionDimensionCreateMode.LinearTwoIntent
                If request.Intent1 Is Nothing OrElse request.Intent2 Is Nothing Then Return Nothing
                ' PointPair passes the request's DimType, while TwoIntent leaves the type to the
                ' API.
                If request.CreateMode = SectionDimensionCreateMode.LinearPointPair Then
                    Return sheet.DrawingDimensions.GeneralDimensions.AddLinear(textPoint, request.Intent1, request.Intent2, request.DimType)
                End If
                Return sheet.DrawingDimensions.GeneralDimensions.AddLinear(textPoint, request.Intent1, request.Intent2)

            Case SectionDimensionCreateMode.LinearDiameterCenterline,
                 SectionDimensionCreateMode.LinearDiameterCenterlinePoint
                If request.CenterLine Is Nothing Then Return Nothing
                Dim boundaryIntent As Object
                ' The point-qualified intent needs both BoundaryCurve and BoundaryPoint. Without
                ' the point it falls back to the whole curve, and without a BoundaryCurve nothing
                ' is created.
                If request.CreateMode = SectionDimensionCreateMode.LinearDiameterCenterlinePoint AndAlso
                   request.BoundaryCurve IsNot Nothing AndAlso request.BoundaryPoint IsNot Nothing Then
                    boundaryIntent = sheet.CreateGeometryIntent(request.BoundaryCurve, request.BoundaryPoint)
                ElseIf request.BoundaryCurve IsNot Nothing Then
                    boundaryIntent = sheet.CreateGeometryIntent(request.BoundaryCurve)
                Else
                    Return Nothing
                End If
                Dim axisIntent = sheet.CreateGeometryIntent(request.CenterLine)
                ' A symmetric dimension from the wall to the axis shows the full diameter.
                Return sheet.DrawingDimensions.GeneralDimensions.AddLinear(textPoint, boundaryIntent, axisIntent, DimensionTypeEnum.kSymmetricDimensionType)

            Case SectionDimensionCreateMode.Angular
                If request.Intent1 Is Nothing OrElse request.Intent2 Is Nothing Then Return Nothing
                Return sheet.DrawingDimensions.GeneralDimensions.AddAngular(textPoint, request.Intent1, request.Intent2)

            Case SectionDimensionCreateMode.HoleThreadNote
                If request.Curve Is Nothing Then Return Nothing
                ' The formatted note text is replaced only when the request supplies a non-blank
                ' one.
                Dim note = sheet.DrawingNotes.HoleThreadNotes.Add(textPoint, request.Curve, False)
                If note IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(request.FormattedHoleThreadNote) Then
                    note.FormattedHoleThreadNote = request.FormattedHoleThreadNote
                End If
                Return note
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' The created value must match: ExpectedValue (model cm) or ExpectedAngleRad when given, or
    ''' for the minimum mode a positive value no larger than MaxDepthFrom3D. A value that cannot be
    ''' read keeps the dimension, as in the other dimension helpers.
    ''' </summary>
    Private Function ValueAccepted(request As SectionDimensionPlacementRequest, created As Object) As Boolean
        ' Notes have no ModelValue to compare, so they are always kept.
        If request.CreateMode = SectionDimensionCreateMode.HoleThreadNote Then Return True

        Dim actual As Double = Double.NaN
        Try
            ' ModelValue is read late-bound. If the read or the conversion fails, actual stays NaN
            ' and the next line keeps the dimension.
            actual = CDbl(CallByName(created, "ModelValue", CallType.Get))
        Catch
        End Try
        If Double.IsNaN(actual) Then Return True

        Dim ok As Boolean = True
        Dim expectedText As String = ""

        If request.CreateMode = SectionDimensionCreateMode.Angular Then
            ' With no expected angle, ok stays True and any angular value is accepted. For
            ' example, expected 0.5236 with actual 0.53 differs by 0.0064, which passes.
            If Not Double.IsNaN(request.ExpectedAngleRad) Then
                ok = Math.Abs(actual - request.ExpectedAngleRad) <= ANGLE_TOL_RAD
                expectedText = Fmt(request.ExpectedAngleRad)
            End If
        ElseIf request.CreateMode = SectionDimensionCreateMode.MinimumLinearSingleCurveRealValue Then
            ' A MaxDepthFrom3D of zero or less removes the upper bound. With 1.2, an actual of
            ' 1.205 passes (≤ 1.21) and 1.22 is rejected; zero or negative values always fail.
            ok = actual > 0 AndAlso (request.MaxDepthFrom3D <= 0 OrElse actual <= request.MaxDepthFrom3D + VALUE_TOL)
            expectedText = "<=" & Fmt(request.MaxDepthFrom3D)
        ElseIf Not Double.IsNaN(request.ExpectedValue) Then
            ok = Math.Abs(actual - request.ExpectedValue) <= VALUE_TOL
            ' A wall-to-axis dimension shows the diameter but may report the radius it spans.
            If Not ok AndAlso (request.CreateMode = SectionDimensionCreateMode.LinearDiameterCenterline OrElse
                               request.CreateMode = SectionDimensionCreateMode.LinearDiameterCenterlinePoint) Then
                ' For example, expected 1.0 with reported 0.5 gives 2 × 0.5 = 1.0, which passes.
                ' Doubling also doubles the error, so the radius must be within 0.005.
                ok = Math.Abs(2 * actual - request.ExpectedValue) <= VALUE_TOL
            End If
            expectedText = Fmt(request.ExpectedValue)
        End If

        If Not ok Then
            WriteLog("LAYOUT VALUE REJECT | mode=" & request.CreateMode.ToString() & " | actual=" & Fmt(actual) &
                     " | expected=" & expectedText & " | context=" & request.Context)
        End If

        Return ok
    End Function

    Private Sub ApplyTolerance(request As SectionDimensionPlacementRequest, created As Object)
        ' Tolerance types not listed below leave the created dimension's tolerance as it is.
        Dim tol As Tolerance = request.Tolerance
        If tol Is Nothing Then Return

        Try
            Select Case tol.ToleranceType
                Case ToleranceTypeEnum.kSymmetricTolerance
                    created.Tolerance.SetToSymmetric(tol.Upper)
                Case ToleranceTypeEnum.kDeviationTolerance
                    created.Tolerance.SetToDeviation(tol.Upper, tol.Lower)
                Case ToleranceTypeEnum.kLimitsFitsShowSizeTolerance,
                     ToleranceTypeEnum.kLimitsFitsShowTolerance,
                     ToleranceTypeEnum.kLimitsFitsStackedTolerance,
                     ToleranceTypeEnum.kLimitsFitsLinearTolerance
                    created.Tolerance.SetToFits(tol.ToleranceType, tol.HoleTolerance, tol.ShaftTolerance)
            End Select
        Catch ex As Exception
            WriteLog("LAYOUT TOLERANCE FAIL | context=" & request.Context & " | " & ex.GetType().Name & " | " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A linear dimension standing for a diameter (asked for, or a diameter taken on a line) shows Ø.
    ''' </summary>
    Private Sub ApplyDiameterPrefix(request As SectionDimensionPlacementRequest, created As Object)
        ' This mirrors CreateDimension's non-circular diameter branch, so a diameter measured
        ' along a line always gets the prefix.
        Dim linearDiameter As Boolean = request.CreateMode = SectionDimensionCreateMode.DiameterSingleCurve AndAlso
                                        Not IsCircular(request.Curve)
        If Not request.ApplyManualDiameterPrefix AndAlso Not linearDiameter Then Return
        Try
            ' The whole formatted text is replaced, and <DimensionValue/> keeps the measured value
            ' live after the Ø.
            created.Text.FormattedText = "Ø<DimensionValue/>"
        Catch ex As Exception
            WriteLog("LAYOUT DIAMETER PREFIX FAIL | context=" & request.Context & " | " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Text position"

    ''' <summary>
    ''' Auto follows the section: above a horizontal section, left of any other.
    ''' </summary>
    Private Function ResolveSide(request As SectionDimensionPlacementRequest) As SectionPlacementSide
        ' An explicit side always wins over the section orientation.
        If request.PreferredSide <> SectionPlacementSide.Auto Then Return request.PreferredSide
        Return If(request.IsHorizontalSection, SectionPlacementSide.Top, SectionPlacementSide.Left)
    End Function

    ''' <summary>
    ''' Gives the unit step for the side. Left and any other value map to (-1, 0).
    ''' </summary>
    Private Shared Sub SideDirection(side As SectionPlacementSide, ByRef dx As Double, ByRef dy As Double)
        dx = 0 : dy = 0
        Select Case side
            Case SectionPlacementSide.Top : dy = 1
            Case SectionPlacementSide.Bottom : dy = -1
            Case SectionPlacementSide.Right : dx = 1
            Case Else : dx = -1
        End Select
    End Sub

    ''' <summary>
    ''' Depth dimensions (a positive shift) sit the shift away from their anchor on the hole axis,
    ''' inside the hole. Every other dimension starts past the edge of the hole profile on its side,
    ''' one offset out, and a further OffsetFar out for each earlier dimension of the same stack tag.
    ''' </summary>
    Private Function FirstTextPoint(request As SectionDimensionPlacementRequest, side As SectionPlacementSide) As Point2d
        ' The anchor falls back in this order: the request's AnchorPoint, then the centre of the
        ' profile box, then the view centre, then the sheet origin.
        Dim anchor As Point2d = request.AnchorPoint
        Dim box As Box2d = If(request.Layout Is Nothing, Nothing, request.Layout.ProfileBox)

        If anchor Is Nothing AndAlso box IsNot Nothing Then
            anchor = NewPoint((box.MinPoint.X + box.MaxPoint.X) / 2.0, (box.MinPoint.Y + box.MaxPoint.Y) / 2.0)
        End If
        If anchor Is Nothing AndAlso request.View IsNot Nothing Then anchor = request.View.Center
        If anchor Is Nothing Then anchor = NewPoint(0, 0)

        Dim dx, dy As Double
        SideDirection(side, dx, dy)

        ' For example, with OffsetNear 0.5 and OffsetFar NaN (0.75), the third dimension of a
        ' stack has n = 2 and gets offset 0.5 + 2 × 0.75 = 2.0.
        Dim offset As Double = If(Double.IsNaN(request.OffsetNear), 0.5, request.OffsetNear)
        Dim stackName As String = StackKey(request)
        If stackName <> "" Then
            Dim n As Integer = 0
            _stackCounts.TryGetValue(stackName, n)
            offset += n * If(Double.IsNaN(request.OffsetFar), 0.75, request.OffsetFar)
            _stackCounts(stackName) = n + 1
        End If

        ' The shift ignores the offset, the stack and the profile box; the text sits ShiftAmount
        ' from the anchor along the side.
        If request.ShiftAmount > 0 Then
            Return NewPoint(anchor.X + dx * request.ShiftAmount, anchor.Y + dy * request.ShiftAmount)
        End If

        Dim x As Double = anchor.X + dx * offset
        Dim y As Double = anchor.Y + dy * offset
        ' Only the coordinate along the side is taken from the box edge; the other stays at the
        ' anchor's. For side Top, anchor (3, 4), box top 5.0 and offset 0.5, the result is (3,
        ' 5.5).
        If box IsNot Nothing Then
            Select Case side
                Case SectionPlacementSide.Top : y = box.MaxPoint.Y + offset
                Case SectionPlacementSide.Bottom : y = box.MinPoint.Y - offset
                Case SectionPlacementSide.Right : x = box.MaxPoint.X + offset
                Case Else : x = box.MinPoint.X - offset
            End Select
        End If

        Return NewPoint(x, y)
    End Function

    ''' <summary>
    ''' Takes the first ';'-separated part starting with STACK_, trimmed, and joins it with the hole
    ''' key. The same tag therefore stacks separately per hole, and no tag means no stacking.
    ''' </summary>
    Private Shared Function StackKey(request As SectionDimensionPlacementRequest) As String
        If String.IsNullOrWhiteSpace(request.PlacementPolicyTag) Then Return ""
        For Each part In request.PlacementPolicyTag.Split(";"c)
            If part.Trim().StartsWith("STACK_", StringComparison.OrdinalIgnoreCase) Then
                Return part.Trim() & "|" & If(request.Layout Is Nothing, "", request.Layout.HoleKey)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Scores the text where it stands; if it is not clean, tries probe points on rings around it
    ''' (nearest ring first) and moves the text to the first clean one, or else to the lowest
    ''' score. A hard-side tag keeps every probe on the requested side of the first point.
    ''' </summary>
    Private Function ResolveTextCollisions(request As SectionDimensionPlacementRequest,
                                           side As SectionPlacementSide,
                                           created As Object,
                                           textPoint As Point2d) As Point2d

        ' Sizes are floored at 0.01 so a degenerate text box still occupies some area.
        Dim width As Double = DEFAULT_TEXT_WIDTH
        Dim height As Double = DEFAULT_TEXT_HEIGHT
        Dim ownBox As Box2d = TextBoxOf(created)
        If ownBox IsNot Nothing Then
            width = Math.Max(0.01, ownBox.MaxPoint.X - ownBox.MinPoint.X)
            height = Math.Max(0.01, ownBox.MaxPoint.Y - ownBox.MinPoint.Y)
        End If

        Dim bestPoint As Point2d = textPoint
        ' The new text is not yet in _obstacles, so it cannot collide with itself; textPoint is
        ' taken as the centre of its box.
        Dim bestScore As RoboSectionPlacementScore = ScoreAt(textPoint, width, height)
        LogScore("ORIGINAL", textPoint, bestScore, request)
        ' When the first point is clean, no probes are built or scored.
        If bestScore.IsClean Then Return textPoint

        ' HARD_SIDE is matched case-insensitively anywhere in the tag, including inside a longer
        ' part.
        Dim hardSide As Boolean = request.PlacementPolicyTag IsNot Nothing AndAlso
                                  request.PlacementPolicyTag.ToUpperInvariant().Contains("HARD_SIDE")
        Dim candidates = ProbeCandidates(textPoint, side, hardSide)

        For Each c In candidates
            Dim s = ScoreAt(c.Origin, width, height)
            LogScore("PROBE r" & c.RowIndex.ToString() & " c" & c.ColumnIndex.ToString(), c.Origin, s, request)
            If s.TotalScore < bestScore.TotalScore Then
                bestScore = s
                bestPoint = c.Origin
                If s.IsClean AndAlso SectionProbeStopAtFirstClean Then Exit For
            End If
        Next

        ' bestPoint differs from textPoint only when some probe scored strictly lower.
        If Not Object.ReferenceEquals(bestPoint, textPoint) Then
            Try
                created.Text.Origin = bestPoint
            Catch ex As Exception
                WriteLog("LAYOUT MOVE TEXT FAIL | context=" & request.Context & " | " & ex.Message)
                ' When the move fails the original point is returned, so registration records
                ' where the text actually stayed.
                Return textPoint
            End Try
        End If

        Return bestPoint
    End Function

    Private Function ProbeCandidates(origin As Point2d, side As SectionPlacementSide, hardSide As Boolean) As List(Of SectionTextProbeCandidate)
        Dim list As New List(Of SectionTextProbeCandidate)
        ' A non-positive step falls back to 0.35. With the defaults there are 6 rings, the
        ' outermost 2.1 cm out, giving at most 48 probes.
        Dim stepCm As Double = If(SectionProbeStepCm > 0, SectionProbeStepCm, 0.35)
        Dim rings As Integer = CInt(Math.Max(1, Math.Floor(SectionProbeMaxRadius)))
        Dim dx, dy As Double
        SideDirection(side, dx, dy)

        For ring As Integer = 1 To rings
            Dim r As Double = ring * stepCm
            ' Eight points per ring, starting straight out on the requested side.
            For k As Integer = 0 To 7
                ' Angles step 45° from the side direction. For side Top they run 90°, 135°, 180°
                ' and so on.
                Dim a As Double = Math.Atan2(dy, dx) + k * Math.PI / 4.0
                ' Rounding makes the sideways points' dot product exactly 0, so a hard side keeps
                ' them. For Top, 5 of the 8 points per ring survive: 45°, 90°, 135°, 180° and 0°.
                Dim ox As Double = Math.Round(Math.Cos(a), 12) * r
                Dim oy As Double = Math.Round(Math.Sin(a), 12) * r
                If hardSide AndAlso ox * dx + oy * dy < -0.000001 Then Continue For
                list.Add(New SectionTextProbeCandidate With {
                    .Origin = NewPoint(origin.X + ox, origin.Y + oy),
                    .Label = "ring" & ring.ToString() & "/" & k.ToString(),
                    .DistanceFromOriginal = r,
                    .Side = side,
                    .RowIndex = ring,
                    .ColumnIndex = k})
            Next
        Next

        Return list
    End Function

    ''' <summary>
    ''' Builds an axis-aligned box of the given size centred on the point and counts every obstacle
    ''' touching it.
    ''' </summary>
    Private Function ScoreAt(center As Point2d, width As Double, height As Double) As RoboSectionPlacementScore
        Dim score As New RoboSectionPlacementScore()
        Dim minX As Double = center.X - width / 2.0, maxX As Double = center.X + width / 2.0
        Dim minY As Double = center.Y - height / 2.0, maxY As Double = center.Y + height / 2.0

        For Each o In _obstacles
            Dim hit As Boolean
            If o.HasSegment Then
                hit = SegmentHitsBox(o.A, o.B, minX, maxX, minY, maxY)
            ElseIf o.Box IsNot Nothing Then
                ' The comparisons use >= and <=, so boxes that only share an edge still count as a
                ' hit.
                hit = o.Box.MaxPoint.X >= minX AndAlso o.Box.MinPoint.X <= maxX AndAlso
                      o.Box.MaxPoint.Y >= minY AndAlso o.Box.MinPoint.Y <= maxY
            End If
            If Not hit Then Continue For

            score.DetailCount += 1
            Select Case o.Kind
                Case RoboSectionObstacleKind.ModelSegment : score.ModelSegmentHits += 1
                ' Envelopes are counted as annotation text and weigh the same.
                Case RoboSectionObstacleKind.AnnotationText, RoboSectionObstacleKind.AnnotationEnvelope : score.AnnotationTextHits += 1
                Case RoboSectionObstacleKind.AnnotationLine : score.AnnotationLineHits += 1
                Case RoboSectionObstacleKind.PlacedAnnotationText : score.PlacedTextHits += 1
                Case RoboSectionObstacleKind.PlacedAnnotationLine : score.PlacedLineHits += 1
            End Select
        Next

        ' Texts over texts are worst, then texts over model edges, then lines.
        score.TotalScore = score.ModelSegmentHits * 2 + score.AnnotationTextHits * 4 + score.AnnotationLineHits +
                           score.PlacedTextHits * 5 + score.PlacedLineHits
        Return score
    End Function

    ''' <summary>
    ''' True when the segment has an end inside the box or crosses one of its edges.
    ''' </summary>
    Private Shared Function SegmentHitsBox(a As Point2d, b As Point2d, minX As Double, maxX As Double, minY As Double, maxY As Double) As Boolean
        ' Crossings must be proper, so a segment that only grazes a corner, or runs along a box
        ' edge with both ends outside, does not count.
        If Inside(a, minX, maxX, minY, maxY) OrElse Inside(b, minX, maxX, minY, maxY) Then Return True
        Return SegmentsCross(a.X, a.Y, b.X, b.Y, minX, minY, maxX, minY) OrElse
               SegmentsCross(a.X, a.Y, b.X, b.Y, maxX, minY, maxX, maxY) OrElse
               SegmentsCross(a.X, a.Y, b.X, b.Y, maxX, maxY, minX, maxY) OrElse
               SegmentsCross(a.X, a.Y, b.X, b.Y, minX, maxY, minX, minY)
    End Function

    Private Shared Function Inside(p As Point2d, minX As Double, maxX As Double, minY As Double, maxY As Double) As Boolean
        Return p.X >= minX AndAlso p.X <= maxX AndAlso p.Y >= minY AndAlso p.Y <= maxY
    End Function

    Private Shared Function SegmentsCross(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                                          x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Boolean
        ' The segments cross only when each one's endpoints lie strictly on opposite sides of the
        ' other's line. Zero results, meaning touching or collinear, give False.
        Dim d1 = Cross(x3, y3, x4, y4, x1, y1)
        Dim d2 = Cross(x3, y3, x4, y4, x2, y2)
        Dim d3 = Cross(x1, y1, x2, y2, x3, y3)
        Dim d4 = Cross(x1, y1, x2, y2, x4, y4)
        Return ((d1 > 0 AndAlso d2 < 0) OrElse (d1 < 0 AndAlso d2 > 0)) AndAlso
               ((d3 > 0 AndAlso d4 < 0) OrElse (d3 < 0 AndAlso d4 > 0))
    End Function

    Private Shared Function Cross(ax As Double, ay As Double, bx As Double, by As Double, px As Double, py As Double) As Double
        ' Positive when p lies left of the direction a→b, negative when it lies right, and zero on
        ' the line.
        Return (bx - ax) * (py - ay) - (by - ay) * (px - ax)
    End Function

    Private Sub RegisterPlacedText(created As Object, textPoint As Point2d)
        ' The box is read after any move. When none is reported, a default-size box around the
        ' final point stands in.
        Dim box As Box2d = TextBoxOf(created)
        If box Is Nothing AndAlso textPoint IsNot Nothing Then
            box = _inventor.TransientGeometry.CreateBox2d()
            box.MinPoint = NewPoint(textPoint.X - DEFAULT_TEXT_WIDTH / 2.0, textPoint.Y - DEFAULT_TEXT_HEIGHT / 2.0)
            box.MaxPoint = NewPoint(textPoint.X + DEFAULT_TEXT_WIDTH / 2.0, textPoint.Y + DEFAULT_TEXT_HEIGHT / 2.0)
        End If
        If box Is Nothing Then Return

        _obstacles.Add(New RoboSectionObstacle With {
            .Kind = RoboSectionObstacleKind.PlacedAnnotationText,
            .Label = "placed",
            .Box = box})
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' The sheet box of an annotation's text, or Nothing when it has none to report.
    ''' </summary>
    Private Shared Function TextBoxOf(annotation As Object) As Box2d
        ' Any exception while reading Text.RangeBox, or a box missing a corner, yields Nothing so
        ' callers fall back to defaults.
        If annotation Is Nothing Then Return Nothing
        Try
            Dim box As Box2d = TryCast(annotation.Text.RangeBox, Box2d)
            If box Is Nothing OrElse box.MinPoint Is Nothing OrElse box.MaxPoint Is Nothing Then Return Nothing
            Return box
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function TryCurveDimensionType(curve As DrawingCurve, ByRef dimType As DimensionTypeEnum) As Boolean
        Try
            Dim dx As Double = Math.Abs(curve.EndPoint.X - curve.StartPoint.X)
            Dim dy As Double = Math.Abs(curve.EndPoint.Y - curve.StartPoint.Y)
            ' 0.002 is the sheet-unit tolerance. For example, dx 1.5 with dy 0.001 is horizontal;
            ' when both are tiny or both large, the result is False and the default type is used.
            If dy <= 0.002 AndAlso dx > 0.002 Then
                dimType = DimensionTypeEnum.kHorizontalDimensionType
                Return True
            End If
            If dx <= 0.002 AndAlso dy > 0.002 Then
                dimType = DimensionTypeEnum.kVerticalDimensionType
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    Private Shared Function IsCircular(curve As DrawingCurve) As Boolean
        Try
            ' A missing curve or unreadable type is caught and treated as not circular.
            Return curve.ProjectedCurveType = DrawingCurveTypeEnum.kCircleCurve OrElse
                   curve.ProjectedCurveType = DrawingCurveTypeEnum.kCircularArcCurve
        Catch
            Return False
        End Try
    End Function

    Private Function NewPoint(x As Double, y As Double) As Point2d
        ' Requires _inventor; every point and the fallback box depend on its TransientGeometry.
        Return _inventor.TransientGeometry.CreatePoint2d(x, y)
    End Function

    Private Sub LogScore(label As String, p As Point2d, s As RoboSectionPlacementScore, request As SectionDimensionPlacementRequest)
        If Not EnableSectionScoreLogging AndAlso Not EnableSectionVisualDebug Then Return
        WriteLog("LAYOUT SCORE " & label & " | at=" & PointText(p) & " | total=" & s.TotalScore.ToString() &
                 " | model=" & s.ModelSegmentHits.ToString() & " | annText=" & s.AnnotationTextHits.ToString() &
                 " | placedText=" & s.PlacedTextHits.ToString() & " | context=" & request.Context)
    End Sub

    Private Sub WriteLog(text As String)
        ' With no log delegate, messages are dropped silently.
        If _log IsNot Nothing Then _log(text)
    End Sub

    Private Shared Function Fmt(v As Double) As String
        ' Invariant culture with up to six decimals and no trailing zeros, so 1.5 prints "1.5"
        ' whatever the machine locale.
        Return v.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function PointText(p As Point2d) As String
        If p Is Nothing Then Return "<null point>"
        Return "(" & Fmt(p.X) & ", " & Fmt(p.Y) & ")"
    End Function

    Private Shared Function SafeName(o As Object) As String
        If o Is Nothing Then Return "<null>"
        Try
            ' Name is read late-bound; objects without it log their type name instead.
            Return CStr(CallByName(o, "Name", CallType.Get))
        Catch
            Return o.GetType().Name
        End Try
    End Function

#End Region

End Class
