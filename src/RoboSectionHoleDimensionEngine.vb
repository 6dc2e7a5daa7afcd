' Turns the hole-related drawing curves of one section view into dimensions, grouped by hole and
' handled one group at a time. ProcessHoles opens a placement session on the layout engine, builds
' curve buckets, sends each bucket through DimensionHole, and then closes the session.
' DimensionHole analyzes the hole geometry once, drops holes whose axis lies in the section plane
' (judged from sheet centerlines near the hole profile), and then runs a fixed pipeline of steps
' chosen by hole type. Every step goes through RunDimensionStep, which checks an instance-wide
' registry of hole, step and spec keys, so a step that already added a dimension for a hole
' feature with the same spec is not repeated by later buckets handled by this engine.
Imports Inventor

Partial Public Class RoboSectionHoleDimensionEngine

    Private ReadOnly _inventor As Inventor.Application
    ''' <summary>
    ''' Built in the constructor with Log as its logging callback; each ProcessHoles call brackets
    ''' its work with BeginSectionViewPlacement and EndSectionViewPlacement on it.
    ''' </summary>
    Private ReadOnly _layout As RoboSectionDimensionLayoutEngine

    Private Const LOG_FILE As String = "sectionview_dimension_log.txt"
    Private Const LOG_FOLDER As String = "ROBODRAW"
    Private Const LOG_PREFIX As String = "[SECTION_VIEW_DIM]"

    Private Const LENGTH_TOL As Double = 0.01
    ''' <summary>
    ''' CenterlineKind uses this: a centerline counts as vertical when its X extent is at most 0.002
    ''' and its Y extent is larger, and as horizontal the other way round.
    ''' </summary>
    Private Const AXIS_TOL As Double = 0.002
    ''' <summary>
    ''' One degree in radians (pi / 180).
    ''' </summary>
    Private Const ANGLE_TOL_RAD As Double = 0.0174532925199433

    ''' <summary>
    ''' Registry keys from BuildDimensionStepRegistryKey. The comparison ignores case, so keys that
    ''' differ only in case collide. A key is added only after a step reports at least one
    ''' dimension, so a step that failed or threw can be tried again by a later bucket. Entries are
    ''' only ever added here, so they last for the life of the engine instance.
    ''' </summary>
    Private ReadOnly _dimensionedStepKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(inventorApp As Inventor.Application)
        _inventor = inventorApp
        ' The layout options below are set once per engine and apply to every later ProcessHoles
        ' call, because nothing in this class resets them.
        _layout = New RoboSectionDimensionLayoutEngine(inventorApp, AddressOf Log)

        _layout.EnableSectionCollisionHandling = True
        _layout.EnableSectionScoreLogging = True
        _layout.EnableSectionVisualDebug = False
        _layout.SectionProbeStepCm = 0.35
        _layout.SectionProbeMaxRadius = 6
        _layout.SectionProbeStopAtFirstClean = True
    End Sub

    ''' <summary>
    ''' Handles one section view. The curve count is logged as 0 when oCurves is Nothing, but
    ''' oCurves is still passed unchanged to bucket building and to each request. Per-bucket results
    ''' are only logged and not returned, so callers see no outcome from this method.
    ''' </summary>
    Public Sub ProcessHoles(
            oCurves As HashSet(Of DrawingCurve),
            sheet As Sheet,
            view As DrawingView,
            isHorizontal As Boolean,
            scale As Double,
            curveToHoleMap As Dictionary(Of DrawingCurve, HoleFeature),
            curveToPatternMap As Dictionary(Of DrawingCurve, HoleFeature))

        LogSep("ENGINE PROCESS HOLES START view=" & SafeName(view))

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("ENGINE PROCESS HOLES INPUT | view=" & SafeName(view) &
                " | curves=" & If(oCurves Is Nothing, 0, oCurves.Count).ToString() &
                " | isHorizontal=" & isHorizontal.ToString() &
                " | scale=" & Fmt(scale))
        End If

        ' Diagnostic only: it logs the centerlines that overlap this view before any placement
        ' starts.
        LogCenterlinesForView(sheet, view)

        ' Opens the layout session for this sheet and view before any bucket is dimensioned. It is
        ' closed after the loop, once every bucket has been visited.
        _layout.BeginSectionViewPlacement(sheet, view)

        Dim buckets = BuildSectionHoleCurveBuckets(
        oCurves,
        isHorizontal,
        scale,
        curveToHoleMap,
        curveToPatternMap)

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("ENGINE BUCKETS READY | count=" & buckets.Count.ToString())
        End If

        For Each bucket In buckets
            ' Starts as a placeholder so the error log still has a key when the failure happens
            ' before GroupKeyText is read.
            Dim keyText As String = "<unknown>"

            Try
                ' Continue For inside the Try moves to the next bucket without reaching the Catch.
                If bucket Is Nothing OrElse bucket.Hole Is Nothing Then Continue For

                keyText = bucket.GroupKeyText
                LogSep("ENGINE BUCKET PROCESS key=" & keyText)

                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                    Log("ENGINE BUCKET REPRESENTATIVE | key=" & keyText &
                        " | hole=" & HoleText(bucket.Hole) &
                        " | allCurves=" & bucket.AllCurves.Count.ToString() &
                        " | primary=" & bucket.PrimaryCurves.Count.ToString() &
                        " | sidewallFallback=" & bucket.SideWallFallbackCurves.Count.ToString() &
                        " | priority=" & bucket.HolePriority.ToString() &
                        " | curves=" & BucketCurveSummary(bucket, scale))
                End If

                ' Empty buckets are dropped before a request is built, so strategies never receive
                ' an empty CurveGroup.
                If bucket.AllCurves.Count = 0 Then
                    If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                        Log("ENGINE BUCKET SKIP | reason=no curves | key=" & keyText)
                    End If
                    Continue For
                End If

                ' AllCurves holds the whole curve set of the view, while CurveGroup holds only
                ' this bucket's curves. Strategies can therefore look at geometry outside the
                ' bucket while targeting this hole.
                Dim req As New SectionHoleDimensionRequest With {
            .Sheet = sheet,
            .View = view,
            .Hole = bucket.Hole,
            .AllCurves = oCurves,
            .CurveGroup = bucket.AllCurves,
            .CurveToHoleMap = curveToHoleMap,
            .CurveToPatternMap = curveToPatternMap,
            .IsHorizontalSection = isHorizontal,
            .Scale = scale,
            .GroupKeyText = keyText
        }

                Dim result = DimensionHole(req)

                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                    Log(result.ToLogText())
                End If

            Catch ex As Exception
                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                    Log("ENGINE BUCKET ERROR | key=" & keyText & " | " & ex.GetType().Name & " | " & ex.Message)
                End If
            End Try
        Next

        _layout.EndSectionViewPlacement()

        LogSep("ENGINE PROCESS HOLES END view=" & SafeName(view))
    End Sub

    ''' <summary>
    ''' Counts the visible centerlines whose bounding box overlaps the view rectangle widened by 0.2
    ''' on every side. Centerlines without both end points are skipped. Any exception is logged and
    ''' swallowed, because this only produces log output.
    ''' </summary>
    Private Sub LogCenterlinesForView(sheet As Sheet, view As DrawingView)
        Try
            If sheet Is Nothing OrElse view Is Nothing Then Exit Sub

            Dim c As Integer = 0
            For Each cl As Centerline In sheet.Centerlines
                If cl Is Nothing OrElse Not cl.Visible Then Continue For
                If cl.StartPoint Is Nothing OrElse cl.EndPoint Is Nothing Then Continue For

                If SegmentIntersectsView(cl.StartPoint, cl.EndPoint, view, 0.2) Then
                    c += 1
                    If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                        Log("CENTERLINE IN VIEW | view=" & SafeName(view) &
                            " | sp=" & PointText(cl.StartPoint) &
                            " | ep=" & PointText(cl.EndPoint))
                    End If
                End If
            Next

            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("CENTERLINE COUNT | view=" & SafeName(view) & " | count=" & c.ToString())
            End If

        Catch ex As Exception
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("CENTERLINE LOG FAIL | " & ex.GetType().Name & " | " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Tests bounding-box overlap rather than true segment intersection, so a diagonal segment
    ''' whose box touches a corner of the padded view still counts. Example: view Left=10, Width=5,
    ''' Top=20, Height=4 with pad 0.2 gives x from 9.8 to 15.2 and y from 15.8 to 20.2; a segment
    ''' from (15.1, 10) to (15.1, 16) overlaps and returns True.
    ''' </summary>
    Private Function SegmentIntersectsView(p1 As Inventor.Point2d, p2 As Inventor.Point2d, view As DrawingView, pad As Double) As Boolean
        If p1 Is Nothing OrElse p2 Is Nothing OrElse view Is Nothing Then Return False

        Dim left As Double = view.Left - pad
        Dim right As Double = view.Left + view.Width + pad
        ' Sheet Y grows upward here: the upper edge is Top, and the lower edge is Top minus
        ' Height.
        Dim top As Double = view.Top + pad
        Dim bottom As Double = view.Top - view.Height - pad

        Dim minX As Double = Math.Min(p1.X, p2.X)
        Dim maxX As Double = Math.Max(p1.X, p2.X)
        Dim minY As Double = Math.Min(p1.Y, p2.Y)
        Dim maxY As Double = Math.Max(p1.Y, p2.Y)

        Return maxX >= left AndAlso minX <= right AndAlso maxY >= bottom AndAlso minY <= top
    End Function

    ''' <summary>
    ''' Missing input and unsupported hole types return OwnedByEngine False, so the caller can tell
    ''' the engine did not take the hole. A hole skipped as parallel to the section stays owned but
    ''' is returned with Success False.
    ''' </summary>
    Public Function DimensionHole(req As SectionHoleDimensionRequest) As SectionHoleDimensionResult
        Dim result As New SectionHoleDimensionResult()

        If req Is Nothing OrElse req.Hole Is Nothing Then
            result.OwnedByEngine = False
            result.Success = False
            result.Message = "missing request or hole"
            Return result
        End If

        result.OwnedByEngine = True
        result.HoleTypeText = req.Hole.HoleType.ToString()

        ' The analysis is computed once and shared by the parallel-axis filter and every step of
        ' the chosen pipeline.
        Dim rawAnalysis As SectionHoleAnalysis = AnalyzeHoleGeometry(req)

        If ShouldSkipHoleParallelToSection(req, rawAnalysis) Then
            result.Success = False
            result.Message = "skipped hole parallel to section/view"
            Return result
        End If

        ' The hole type selects which steps run and in what order; each pipeline registers its own
        ' step keys.
        Select Case req.Hole.HoleType
            Case HoleTypeEnum.kCounterSinkHole
                Return DimensionCounterSinkHole(req, rawAnalysis)

            Case HoleTypeEnum.kCounterBoreHole
                Return DimensionCounterBoreHole(req, rawAnalysis)

            Case HoleTypeEnum.kSpotFaceHole
                Return DimensionSpotFaceHole(req, rawAnalysis)

            Case HoleTypeEnum.kDrilledHole
                Return DimensionDrilledHole(req, rawAnalysis)

            Case Else
                result.OwnedByEngine = False
                result.Success = False
                result.Message = "unsupported hole type"
                Return result
        End Select
    End Function

#Region "Current Section / Parallel Axis Filter"
    ''' <summary>
    ''' Returns True only when at least one centerline near the hole profile has the parallel
    ''' orientation and none has the expected one. Missing sheet, view, profile or bounds all return
    ''' False, so the hole is dimensioned rather than skipped. A horizontal section expects a
    ''' horizontal centerline.
    ''' </summary>
    Private Function ShouldSkipHoleParallelToSection(
        req As SectionHoleDimensionRequest,
        analysis As SectionHoleAnalysis) As Boolean

        If req Is Nothing OrElse req.Sheet Is Nothing OrElse req.View Is Nothing Then
            Return False
        End If

        If analysis Is Nothing OrElse analysis.Profile Is Nothing Then
            Return False
        End If

        Dim minX As Double = 0.0
        Dim maxX As Double = 0.0
        Dim minY As Double = 0.0
        Dim maxY As Double = 0.0

        If Not TryGetProfileBounds(analysis, minX, maxX, minY, maxY) Then
            Return False
        End If

        Dim expectedAxisKind As CurveKind =
        If(req.IsHorizontalSection, CurveKind.Horizontal, CurveKind.Vertical)

        Dim parallelAxisKind As CurveKind =
        If(req.IsHorizontalSection, CurveKind.Vertical, CurveKind.Horizontal)

        Dim hasExpectedAxis As Boolean = False
        Dim hasParallelAxis As Boolean = False

        ' The pad grows with scale and never drops below 0.05. For example, scale 0.5 gives
        ' max(0.05, 0.025) = 0.05, and scale 2 gives 0.1.
        Dim pad As Double = Math.Max(0.05, 0.05 * req.Scale)

        For Each cl As Centerline In req.Sheet.Centerlines
            If cl Is Nothing OrElse Not cl.Visible Then Continue For
            If cl.StartPoint Is Nothing OrElse cl.EndPoint Is Nothing Then Continue For
            ' Uses the same 0.2 view padding as LogCenterlinesForView, so the centerlines logged
            ' for the view are the candidates checked here.
            If Not SegmentIntersectsView(cl.StartPoint, cl.EndPoint, req.View, 0.2) Then Continue For
            ' Only centerlines whose box overlaps the padded profile bounds count as belonging to
            ' this hole.
            If Not CenterlineTouchesBounds(cl, minX, maxX, minY, maxY, pad) Then Continue For

            Dim clKind As CurveKind = CenterlineKind(cl)

            If clKind = expectedAxisKind Then
                hasExpectedAxis = True
            End If

            If clKind = parallelAxisKind Then
                hasParallelAxis = True
            End If
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("SECTION AXIS FILTER | hole=" & SafeName(req.Hole) &
            " | group=" & req.GroupKeyText &
            " | expectedAxis=" & expectedAxisKind.ToString() &
            " | hasExpectedAxis=" & hasExpectedAxis.ToString() &
            " | hasParallelAxis=" & hasParallelAxis.ToString())
        End If

        ' The expected orientation wins, so a hole that also has a parallel-looking centerline
        ' nearby is still dimensioned.
        If hasExpectedAxis Then
            Return False
        End If

        If hasParallelAxis Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("SECTION HOLE SKIP | reason=hole axis parallel to section/view" &
                " | hole=" & SafeName(req.Hole) &
                " | group=" & req.GroupKeyText &
                " | view=" & SafeName(req.View))
            End If

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds the axis-aligned bounds of every profile curve that has both end points. It returns
    ''' False when no such curve exists, and the ByRef values are then left as the caller passed
    ''' them. Example: curves (1,2)-(3,2) and (2,0)-(2,5) give minX=1, maxX=3, minY=0, maxY=5.
    ''' </summary>
    Private Function TryGetProfileBounds(
        analysis As SectionHoleAnalysis,
        ByRef minX As Double,
        ByRef maxX As Double,
        ByRef minY As Double,
        ByRef maxY As Double) As Boolean

        If analysis Is Nothing OrElse analysis.Profile Is Nothing Then Return False

        Dim first As Boolean = False

        For Each ci As CurveInfo In analysis.Profile.AllCurves
            If ci Is Nothing OrElse ci.StartPoint Is Nothing OrElse ci.EndPoint Is Nothing Then Continue For

            ' The first usable curve seeds the bounds, so the caller's starting zeros never widen
            ' the box.
            If Not first Then
                minX = Math.Min(ci.StartPoint.X, ci.EndPoint.X)
                maxX = Math.Max(ci.StartPoint.X, ci.EndPoint.X)
                minY = Math.Min(ci.StartPoint.Y, ci.EndPoint.Y)
                maxY = Math.Max(ci.StartPoint.Y, ci.EndPoint.Y)
                first = True
            Else
                minX = Math.Min(minX, Math.Min(ci.StartPoint.X, ci.EndPoint.X))
                maxX = Math.Max(maxX, Math.Max(ci.StartPoint.X, ci.EndPoint.X))
                minY = Math.Min(minY, Math.Min(ci.StartPoint.Y, ci.EndPoint.Y))
                maxY = Math.Max(maxY, Math.Max(ci.StartPoint.Y, ci.EndPoint.Y))
            End If
        Next

        Return first
    End Function

    ''' <summary>
    ''' Classifies by end-point deltas against AXIS_TOL. Example: dx=0.001 and dy=3 gives Vertical.
    ''' A segment shorter than the tolerance in both directions is Other, as is a diagonal one.
    ''' </summary>
    Private Function CenterlineKind(cl As Centerline) As CurveKind
        If cl Is Nothing OrElse cl.StartPoint Is Nothing OrElse cl.EndPoint Is Nothing Then
            Return CurveKind.Other
        End If

        Dim dx As Double = Math.Abs(cl.StartPoint.X - cl.EndPoint.X)
        Dim dy As Double = Math.Abs(cl.StartPoint.Y - cl.EndPoint.Y)

        If dx <= AXIS_TOL AndAlso dy > AXIS_TOL Then Return CurveKind.Vertical
        If dy <= AXIS_TOL AndAlso dx > AXIS_TOL Then Return CurveKind.Horizontal

        Return CurveKind.Other
    End Function

    ''' <summary>
    ''' Box overlap between the centerline and the profile bounds widened by pad on every side,
    ''' using the same test form as SegmentIntersectsView.
    ''' </summary>
    Private Function CenterlineTouchesBounds(
        cl As Centerline,
        minX As Double,
        maxX As Double,
        minY As Double,
        maxY As Double,
        pad As Double) As Boolean

        If cl Is Nothing OrElse cl.StartPoint Is Nothing OrElse cl.EndPoint Is Nothing Then
            Return False
        End If

        Dim clMinX As Double = Math.Min(cl.StartPoint.X, cl.EndPoint.X)
        Dim clMaxX As Double = Math.Max(cl.StartPoint.X, cl.EndPoint.X)
        Dim clMinY As Double = Math.Min(cl.StartPoint.Y, cl.EndPoint.Y)
        Dim clMaxY As Double = Math.Max(cl.StartPoint.Y, cl.EndPoint.Y)

        Return clMaxX >= minX - pad AndAlso clMinX <= maxX + pad AndAlso
           clMaxY >= minY - pad AndAlso clMinY <= maxY + pad
    End Function
#End Region


#Region "Pipeline Dispatcher"
    ''' <summary>
    ''' Countersink order: thread note and depth, main diameter, countersink diameter and angle,
    ''' then blind depth. Each step has its own registry key, so one step's success does not block
    ''' another.
    ''' </summary>
    Private Function DimensionCounterSinkHole(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As SectionHoleDimensionResult
        Dim result As SectionHoleDimensionResult = NewOwnedResult(req, "CounterSink pipeline")
        Dim added As Integer = 0

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("COUNTERSINK PIPELINE START | group=" & req.GroupKeyText &
            " | hole=" & SafeName(req.Hole))
        End If

        added += RunDimensionStep(req, "COUNTERSINK", "THREAD_NOTE", Function() TryAddThreadNote(req, analysis))
        added += RunDimensionStep(req, "COUNTERSINK", "THREAD_DEPTH", Function() TryAddThreadDepth(req, analysis))
        added += RunDimensionStep(req, "COUNTERSINK", "HOLE_DIAMETER", Function() TryAddMainHoleDiameter(req, analysis))
        added += RunDimensionStep(req, "COUNTERSINK", "CSINK_DIAMETER", Function() TryAddCounterSinkDiameter(req, analysis))
        added += RunDimensionStep(req, "COUNTERSINK", "CSINK_ANGLE", Function() TryAddCounterSinkAngle(req, analysis))
        added += RunDimensionStep(req, "COUNTERSINK", "MAIN_BLIND_DEPTH", Function() TryAddMainHoleBlindDepth(req, analysis))

        Return FinishResult(result, added, "CounterSink")
    End Function

    ''' <summary>
    ''' Counterbore and spot-face pipelines place depths before diameters, unlike the countersink
    ''' pipeline.
    ''' </summary>
    Private Function DimensionCounterBoreHole(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As SectionHoleDimensionResult
        Dim result As SectionHoleDimensionResult = NewOwnedResult(req, "CounterBore pipeline")
        Dim added As Integer = 0

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("COUNTERBORE PIPELINE START | group=" & req.GroupKeyText &
                " | hole=" & SafeName(req.Hole))
        End If

        added += RunDimensionStep(req, "COUNTERBORE", "THREAD_NOTE", Function() TryAddThreadNote(req, analysis))
        added += RunDimensionStep(req, "COUNTERBORE", "THREAD_DEPTH", Function() TryAddThreadDepth(req, analysis))
        added += RunDimensionStep(req, "COUNTERBORE", "CBORE_DEPTH", Function() TryAddCounterBoreDepth(req, analysis))
        added += RunDimensionStep(req, "COUNTERBORE", "MAIN_BLIND_DEPTH", Function() TryAddMainHoleBlindDepth(req, analysis))
        added += RunDimensionStep(req, "COUNTERBORE", "HOLE_DIAMETER", Function() TryAddMainHoleDiameter(req, analysis))
        added += RunDimensionStep(req, "COUNTERBORE", "CBORE_DIAMETER", Function() TryAddCounterBoreDiameter(req, analysis))

        Return FinishResult(result, added, "CounterBore")
    End Function

    Private Function DimensionSpotFaceHole(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As SectionHoleDimensionResult
        Dim result As SectionHoleDimensionResult = NewOwnedResult(req, "SpotFace pipeline")
        Dim added As Integer = 0

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("SPOTFACE PIPELINE START | group=" & req.GroupKeyText &
                " | hole=" & SafeName(req.Hole))
        End If

        added += RunDimensionStep(req, "SPOTFACE", "THREAD_NOTE", Function() TryAddThreadNote(req, analysis))
        added += RunDimensionStep(req, "SPOTFACE", "THREAD_DEPTH", Function() TryAddThreadDepth(req, analysis))
        added += RunDimensionStep(req, "SPOTFACE", "SPOTFACE_DEPTH", Function() TryAddSpotFaceDepth(req, analysis))
        added += RunDimensionStep(req, "SPOTFACE", "MAIN_BLIND_DEPTH", Function() TryAddMainHoleBlindDepth(req, analysis))
        added += RunDimensionStep(req, "SPOTFACE", "HOLE_DIAMETER", Function() TryAddMainHoleDiameter(req, analysis))
        added += RunDimensionStep(req, "SPOTFACE", "SPOTFACE_DIAMETER", Function() TryAddSpotFaceDiameter(req, analysis))

        Return FinishResult(result, added, "SpotFace")
    End Function

    ''' <summary>
    ''' The main diameter is tried once before the blind depth and, if it added nothing, once more
    ''' after it under the BLIND_DIAMETER name.
    ''' </summary>
    Private Function DimensionDrilledHole(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As SectionHoleDimensionResult
        Dim result As SectionHoleDimensionResult = NewOwnedResult(req, "Drilled pipeline")
        Dim added As Integer = 0

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("DRILLED PIPELINE START | group=" & req.GroupKeyText &
                " | hole=" & SafeName(req.Hole))
        End If

        added += RunDimensionStep(req, "DRILLED", "THREAD_NOTE", Function() TryAddThreadNote(req, analysis))
        added += RunDimensionStep(req, "DRILLED", "THREAD_DEPTH", Function() TryAddThreadDepth(req, analysis))

        ' Kept separately so the later BLIND_DIAMETER step can tell whether the first diameter
        ' attempt added anything.
        Dim holeDiaAdded As Integer = RunDimensionStep(req, "DRILLED", "HOLE_DIAMETER", Function() TryAddMainHoleDiameter(req, analysis))
        added += holeDiaAdded

        added += RunDimensionStep(req, "DRILLED", "BLIND_DEPTH", Function() TryAddMainHoleBlindDepth(req, analysis))

        If holeDiaAdded = 0 Then
            ' BLIND_DIAMETER normalizes to the HOLE_DIAMETER registry key, so if an earlier bucket
            ' already dimensioned this diameter, this retry is skipped by the registry as well.
            added += RunDimensionStep(req, "DRILLED", "BLIND_DIAMETER", Function() TryAddMainHoleDiameter(req, analysis))
        Else
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("PIPELINE STEP SKIP | pipeline=DRILLED | step=BLIND_DIAMETER | reason=hole diameter already added")
            End If
        End If

        Return FinishResult(result, added, "Drilled")
    End Function

    ''' <summary>
    ''' Returns the number of dimensions the action reports. Returns 0 when the registry already
    ''' holds the key or when the action throws, and a throwing step is not registered.
    ''' </summary>
    Private Function RunDimensionStep(
        req As SectionHoleDimensionRequest,
        pipelineName As String,
        stepName As String,
        action As Func(Of Integer)) As Integer

        Try
            Dim registryKey As String = BuildDimensionStepRegistryKey(req, stepName)

            ' BuildDimensionStepRegistryKey always includes a separator text, so the blank-key
            ' guard never bypasses the registry for keys built here.
            If Not String.IsNullOrWhiteSpace(registryKey) _
            AndAlso _dimensionedStepKeys.Contains(registryKey) Then

                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                    Log("PIPELINE STEP SKIP | reason=already dimensioned" &
                    " | pipeline=" & pipelineName &
                    " | step=" & stepName &
                    " | registryKey=" & registryKey)
                End If

                Return 0
            End If

            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("PIPELINE STEP START | pipeline=" & pipelineName & " | step=" & stepName)
            End If

            Dim added As Integer = action.Invoke()

            ' Only a positive count marks the step as done; a step that returned 0 stays open for
            ' later buckets.
            If added > 0 AndAlso Not String.IsNullOrWhiteSpace(registryKey) Then
                _dimensionedStepKeys.Add(registryKey)

                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                    Log("PIPELINE STEP MARK DIMENSIONED | pipeline=" & pipelineName &
                    " | step=" & stepName &
                    " | registryKey=" & registryKey)
                End If
            End If

            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("PIPELINE STEP END | pipeline=" & pipelineName &
                " | step=" & stepName &
                " | added=" & added.ToString())
            End If

            Return added

        Catch ex As Exception
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("PIPELINE STEP ERROR | pipeline=" & pipelineName &
                " | step=" & stepName &
                " | " & ex.GetType().Name &
                " | " & ex.Message)
            End If

            Return 0
        End Try
    End Function

    Private Function BuildDimensionStepRegistryKey(
    req As SectionHoleDimensionRequest,
    stepName As String) As String

        Dim normalizedStep As String = NormalizeDimensionStepNameForRegistry(stepName)

        If req Is Nothing OrElse req.Hole Is Nothing Then
            Return "NO_REQ|" & SafeKeyPart(normalizedStep)
        End If

        Dim holeKey As String = SafeKeyPart(SafeHoleFeatureKey(req.Hole))
        Dim stepKey As String = SafeKeyPart(normalizedStep)
        Dim specKey As String = SafeKeyPart(BuildHoleSpecKey(req.Hole))

        Return holeKey & "|STEP=" & stepKey & "|SPEC=" & specKey
    End Function

    ''' <summary>
    ''' Maps step names that must share a registry slot; other names are only trimmed and keep their
    ''' case.
    ''' </summary>
    Private Function NormalizeDimensionStepNameForRegistry(stepName As String) As String
        If String.IsNullOrWhiteSpace(stepName) Then Return ""

        Select Case stepName.Trim().ToUpperInvariant()
            Case "BLIND_DIAMETER"
                Return "HOLE_DIAMETER"
            Case Else
                Return stepName.Trim()
        End Select
    End Function

    ''' <summary>
    ''' Reads Parent.Document.FullFileName through late binding, and any failure is swallowed. Holes
    ''' whose document path cannot be read all get the placeholder, so their keys differ only by
    ''' feature name.
    ''' </summary>
    Private Function SafeHoleFeatureKey(hole As HoleFeature) As String
        If hole Is Nothing Then Return "<null-hole>"

        Dim docPath As String = ""

        Try
            Dim parentObj As Object = CallByName(hole, "Parent", CallType.Get)
            Dim partDocObj As Object = CallByName(parentObj, "Document", CallType.Get)
            docPath = CStr(CallByName(partDocObj, "FullFileName", CallType.Get))
        Catch
        End Try

        If String.IsNullOrWhiteSpace(docPath) Then docPath = "<unknown-doc>"

        Return docPath & "::" & SafeName(hole)
    End Function

    ''' <summary>
    ''' Joins the hole type, diameter, tapped flag, optional tap designation and type-specific
    ''' parameters with ";". A change to any of these values gives a new key, so the steps run
    ''' again.
    ''' </summary>
    Private Function BuildHoleSpecKey(hole As HoleFeature) As String
        If hole Is Nothing Then Return ""

        Dim parts As New List(Of String)

        parts.Add("type=" & hole.HoleType.ToString())
        parts.Add("dia=" & Fmt(GetHoleDiameter(hole)))

        Try
            parts.Add("tapped=" & hole.Tapped.ToString())
        Catch
        End Try

        If hole.Tapped AndAlso hole.TapInfo IsNot Nothing Then
            parts.Add("tap=" & SafeTapDesignation(hole))
        End If

        ' Only the parameters of the hole's own type are added; drilled holes carry only type,
        ' diameter and tap data.
        If hole.HoleType = HoleTypeEnum.kCounterBoreHole Then
            parts.Add("cbDia=" & Fmt(SafeParamValue(hole.CBoreDiameter)))
            parts.Add("cbDepth=" & Fmt(SafeParamValue(hole.CBoreDepth)))
        ElseIf hole.HoleType = HoleTypeEnum.kCounterSinkHole Then
            parts.Add("csDia=" & Fmt(SafeParamValue(hole.CSinkDiameter)))
            parts.Add("csAngle=" & Fmt(SafeParamValue(hole.CSinkAngle)))
        ElseIf hole.HoleType = HoleTypeEnum.kSpotFaceHole Then
            parts.Add("sfDia=" & Fmt(SafeParamValue(hole.SpotFaceDiameter)))
            parts.Add("sfDepth=" & Fmt(SafeParamValue(hole.SpotFaceDepth)))
        End If

        Return String.Join(";", parts.ToArray())
    End Function

    ''' <summary>
    ''' ThreadDesignation is read through late binding, and any failure gives an empty string.
    ''' </summary>
    Private Function SafeTapDesignation(hole As HoleFeature) As String
        Try
            If hole Is Nothing OrElse hole.TapInfo Is Nothing Then Return ""
            Return CStr(CallByName(hole.TapInfo, "ThreadDesignation", CallType.Get))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' "|" is the registry field separator, so it is replaced with "_" in each part; CR and LF
    ''' become spaces so keys stay on one log line.
    ''' </summary>
    Private Function SafeKeyPart(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("|", "_").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    ''' <summary>
    ''' Starts as owned and failed with zero added; FinishResult overwrites the count, the success
    ''' flag and the message at the end of a pipeline.
    ''' </summary>
    Private Function NewOwnedResult(req As SectionHoleDimensionRequest, message As String) As SectionHoleDimensionResult
        Dim result As New SectionHoleDimensionResult()
        result.OwnedByEngine = True
        result.Success = False
        result.AddedCount = 0
        result.HoleTypeText = If(req IsNot Nothing AndAlso req.Hole IsNot Nothing, req.Hole.HoleType.ToString(), "")
        result.Message = message
        Return result
    End Function

    Private Function FinishResult(result As SectionHoleDimensionResult, added As Integer, pipelineName As String) As SectionHoleDimensionResult
        result.AddedCount = added
        ' Success means at least one step added a dimension. For example, two added gives "Drilled
        ' handled by new engine", and none added gives "Drilled owned by new engine but no
        ' dimensions added".
        result.Success = added > 0
        result.Message = If(result.Success,
                        pipelineName & " handled by new engine",
                        pipelineName & " owned by new engine but no dimensions added")

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log(UCaseInvariant(pipelineName) & " PIPELINE END | added=" & added.ToString())
        End If

        Return result
    End Function

#End Region


#Region "Countersink strategies"
    ''' <summary>
    ''' Tries three strategies in turn: exact standard placement, a merged-chain fallback, and a
    ''' side-wall and centerline fallback that uses the analysed countersink diameter with the
    ''' parameter's tolerance. It stops at the first dimension created and returns 1, or 0 when all
    ''' three fail. It reads analysis without a null check, so it expects a non-null analysis.
    ''' </summary>
    Private Function TryAddCounterSinkDiameter(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As Integer
        If analysis.CSinkDiameter <= 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY FAIL | kind=CSINK_DIAMETER | reason=missing CSinkDiameter")
            Return 0
        End If

        Dim [dim] As DrawingDimension = Nothing

        [dim] = TryAddCounterSinkDiameterStandardExact(req, analysis)

        If [dim] Is Nothing Then
            [dim] = TryAddCounterSinkDiameterFallbackMergedChain(req, analysis)
        End If

        If [dim] Is Nothing Then
            [dim] = TryAddDiameterFromSideWallCenterlineFallback(
            req,
            analysis,
            analysis.CSinkDiameter,
            SafeParamTolerance(req.Hole.CSinkDiameter),
            "CSINK_DIAMETER FALLBACK_BOUNDARY_CENTERLINE")
        End If

        Return If([dim] Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' Tries standard placement from the depth curves, then two sloped-line fallbacks. The result
    ''' is 1 for the first dimension created and 0 when the angle is missing or every strategy
    ''' fails.
    ''' </summary>
    Private Function TryAddCounterSinkAngle(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As Integer
        If analysis Is Nothing OrElse analysis.CSinkAngleRad <= 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY FAIL | kind=CSINK_ANGLE | reason=missing CSinkAngle")
            Return 0
        End If

        Dim [dim] As DrawingDimension = Nothing
        [dim] = TryAddCounterSinkAngleStandardDepthCurves(req, analysis)
        If [dim] Is Nothing Then [dim] = TryAddCounterSinkAngleFallbackSlopedLines(req, analysis)
        If [dim] Is Nothing Then [dim] = TryAddCounterSinkAngleFallbackSingleSlopedAndAxis(req, analysis)

        Return If([dim] Is Nothing, 0, 1)
    End Function
#End Region

End Class
