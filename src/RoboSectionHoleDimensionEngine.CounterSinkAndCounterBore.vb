' Places counter-sink angle and diameter dimensions, and counter-bore diameter and depth
' dimensions, on a hole's section view. Each strategy method returns the placed DrawingDimension
' or Nothing, so callers can chain strategies in order of preference. When
' ENABLE_SECTION_VIEW_DIMENSION_LOG is set, each strategy logs its start, its failure reason or
' its success. TryAddCounterBoreDiameter and TryAddCounterBoreDepth run their strategies in a
' fixed order and stop at the first success, returning 1 or 0. Everything a strategy needs arrives
' through the request (sheet, view, hole parameters, scale) and the hole analysis (profile, depth
' curves, expected values).
Option Strict On
Option Explicit On

Imports Inventor

Partial Public Class RoboSectionHoleDimensionEngine

#Region "Counter Sink"

    ''' <summary>
    ''' Preferred counter-sink angle strategy. It uses the first two curves of analysis.DepthCurves
    ''' as the two legs of the angle, in the order the analysis stores them. A missing analysis or
    ''' fewer than two curves returns Nothing, which leaves the caller free to try a fallback.
    ''' </summary>
    Private Function TryAddCounterSinkAngleStandardDepthCurves(req As SectionHoleDimensionRequest,
                                                               analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CSINK_ANGLE | strategy=STANDARD_DEPTH_CURVES")
        End If

        If analysis Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=STANDARD_DEPTH_CURVES | reason=no analysis")
            End If
            Return Nothing
        End If

        ' The Count < 2 test also guards the (0) and (1) indexing below. A null list is treated
        ' the same as a short one.
        If analysis.DepthCurves Is Nothing OrElse analysis.DepthCurves.Count < 2 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=STANDARD_DEPTH_CURVES | reason=depthCurves<2")
            End If
            Return Nothing
        End If

        ' The context string is only a tag. It travels into the placement helper and the success
        ' log so the log shows which strategy produced the dimension.
        Return TryAddCounterSinkAngleFromCurves(req,
                                                analysis,
                                                analysis.DepthCurves(0),
                                                analysis.DepthCurves(1),
                                                "CSINK_ANGLE STANDARD_DEPTH_CURVES")
    End Function

    ''' <summary>
    ''' Angle fallback for when the depth curves can't be used. It takes the two longest sloped
    ''' lines of the profile as the legs and then uses the same shared placement step as the
    ''' standard strategy.
    ''' </summary>
    Private Function TryAddCounterSinkAngleFallbackSlopedLines(req As SectionHoleDimensionRequest,
                                                               analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CSINK_ANGLE | strategy=FALLBACK_SLOPED_LINES")
        End If

        If analysis Is Nothing OrElse analysis.Profile Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SLOPED_LINES | reason=no profile")
            End If
            Return Nothing
        End If

        If analysis.Profile.SlopedLines Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SLOPED_LINES | reason=no sloped lines")
            End If
            Return Nothing
        End If

        ' Null entries and entries without a curve are dropped before sorting, so sloped(0).Curve
        ' and sloped(1).Curve below are never Nothing. For ModelLength values 3, 5 and 4 this
        ' keeps 5 and 4. OrderByDescending is a stable sort, so equal lengths keep their profile
        ' order.
        Dim sloped = analysis.Profile.SlopedLines _
            .Where(Function(c) c IsNot Nothing AndAlso c.Curve IsNot Nothing) _
            .OrderByDescending(Function(c) c.ModelLength) _
            .Take(2) _
            .ToList()

        If sloped.Count < 2 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SLOPED_LINES | reason=sloped<2")
            End If
            Return Nothing
        End If

        Return TryAddCounterSinkAngleFromCurves(req,
                                                analysis,
                                                sloped(0).Curve,
                                                sloped(1).Curve,
                                                "CSINK_ANGLE FALLBACK_SLOPED_LINES")
    End Function

    ''' <summary>
    ''' Final step shared by both two-curve angle strategies. It rejects a missing request or sheet,
    ''' a missing analysis, either curve being Nothing, or a non-positive CSinkAngleRad, so a zero
    ''' or unset angle never produces a dimension. The full included angle is passed as the expected
    ''' value for the Angle role.
    ''' </summary>
    Private Function TryAddCounterSinkAngleFromCurves(req As SectionHoleDimensionRequest,
                                                     analysis As SectionHoleAnalysis,
                                                     curve1 As DrawingCurve,
                                                     curve2 As DrawingCurve,
                                                     context As String) As DrawingDimension
        If req Is Nothing OrElse req.Sheet Is Nothing Then Return Nothing
        If analysis Is Nothing Then Return Nothing
        If curve1 Is Nothing OrElse curve2 Is Nothing Then Return Nothing
        If analysis.CSinkAngleRad <= 0.0 Then Return Nothing

        Dim [dim] = TryPlaceAngularByRole(req,
                                        analysis,
                                        SectionDimensionRole.Angle,
                                        curve1,
                                        curve2,
                                        analysis.CSinkAngleRad,
                                        context)

        ' Only success is logged here. A Nothing result is returned as is, without a failure line
        ' of its own.
        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CSINK_ANGLE | context=" & context)
            End If
        End If

        Return [dim]
    End Function
    ''' <summary>
    ''' Exact counter-sink diameter strategy. It searches the whole analysis.Profile for a span
    ''' matching CSinkDiameter. The counter-bore version searches a group-local profile instead. The
    ''' analysis and req.Hole are dereferenced without a null check, so callers must supply both.
    ''' </summary>
    Private Function TryAddCounterSinkDiameterStandardExact(req As SectionHoleDimensionRequest,
                                                            analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CSINK_DIAMETER | strategy=STANDARD_EXACT")
        End If

        Dim spanRes = FindExactDiameterSpan(req,
                                            analysis.Profile,
                                            analysis.CSinkDiameter,
                                            "CSINK_DIAMETER")
        If spanRes Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_DIAMETER | strategy=STANDARD_EXACT | reason=no single curve")
            End If
            Return Nothing
        End If

        ' The expected value comes from analysis.CSinkDiameter, while the tolerance is derived
        ' from the request's hole parameter through SafeParamTolerance. The boolean argument is
        ' False here and True in the merged-chain fallback.
        Dim [dim] = TryPlaceLinearFromSpanByRole(req,
                                               analysis,
                                               SectionDimensionRole.FeatureDiameter,
                                               spanRes,
                                               analysis.CSinkDiameter,
                                               "CSINK_DIAMETER STANDARD_EXACT",
                                               False,
                                               SafeParamTolerance(req.Hole.CSinkDiameter))
        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CSINK_DIAMETER | strategy=STANDARD_EXACT")
            End If
        End If

        Return [dim]
    End Function
    ''' <summary>
    ''' Counter-sink diameter fallback. When no single span matches exactly, FindMergedDiameterSpan
    ''' looks for a chain of merged curves that together span CSinkDiameter. Placement is otherwise
    ''' the same as the exact strategy, except that the boolean flag is True.
    ''' </summary>
    Private Function TryAddCounterSinkDiameterFallbackMergedChain(req As SectionHoleDimensionRequest,
                                                                  analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CSINK_DIAMETER | strategy=FALLBACK_MERGED_CHAIN")
        End If

        Dim spanRes = FindMergedDiameterSpan(req,
                                             analysis.Profile,
                                             analysis.CSinkDiameter,
                                             "CSINK_DIAMETER")
        If spanRes Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_DIAMETER | strategy=FALLBACK_MERGED_CHAIN | reason=no merged chain")
            End If
            Return Nothing
        End If

        Dim [dim] = TryPlaceLinearFromSpanByRole(req,
                                               analysis,
                                               SectionDimensionRole.FeatureDiameter,
                                               spanRes,
                                               analysis.CSinkDiameter,
                                               "CSINK_DIAMETER FALLBACK_MERGED_CHAIN",
                                               True,
                                               SafeParamTolerance(req.Hole.CSinkDiameter))
        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CSINK_DIAMETER | strategy=FALLBACK_MERGED_CHAIN")
            End If
        End If

        Return [dim]
    End Function


    ''' <summary>
    ''' Angle fallback for when only one flank is usable. It measures between the longest sloped
    ''' line and the hole's axis centerline. Because the axis splits the cone symmetrically, this
    ''' angle is half the included counter-sink angle.
    ''' </summary>
    Private Function TryAddCounterSinkAngleFallbackSingleSlopedAndAxis(req As SectionHoleDimensionRequest,
                                                                      analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CSINK_ANGLE | strategy=FALLBACK_SINGLE_SLOPED_AXIS")
        End If

        ' This strategy needs req.View as well as the sheet, because the centerline search tests
        ' candidates against the view.
        If req Is Nothing OrElse req.Sheet Is Nothing OrElse req.View Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SINGLE_SLOPED_AXIS | reason=missing request context")
            End If
            Return Nothing
        End If

        If analysis Is Nothing OrElse analysis.Profile Is Nothing OrElse analysis.Profile.SlopedLines Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SINGLE_SLOPED_AXIS | reason=no sloped profile")
            End If
            Return Nothing
        End If

        ' There is no Take here, unlike the two-line fallback. Only the first, longest curve is
        ' used, and one valid sloped line is enough.
        Dim slopedInfo = analysis.Profile.SlopedLines _
        .Where(Function(c) c IsNot Nothing AndAlso c.Curve IsNot Nothing) _
        .OrderByDescending(Function(c) c.ModelLength) _
        .ToList()

        If slopedInfo.Count = 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SINGLE_SLOPED_AXIS | reason=no sloped curve")
            End If
            Return Nothing
        End If

        Dim slopedCurve As DrawingCurve = slopedInfo(0).Curve

        ' An axis is required. Without a matching centerline there is no second leg for the angle.
        Dim axisCenterline = FindCounterSinkAxisCenterline(req, analysis)
        If axisCenterline Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SINGLE_SLOPED_AXIS | reason=no matching centerline")
            End If
            Return Nothing
        End If

        ' The axis is a Centerline rather than a DrawingCurve, so both entities are turned into
        ' sheet geometry intents and placed through the intent-based helper.
        Dim slopedIntent As GeometryIntent = Nothing
        Dim axisIntent As GeometryIntent = Nothing

        ' Any exception raised while creating either intent ends the strategy with Nothing instead
        ' of propagating.
        Try
            slopedIntent = req.Sheet.CreateGeometryIntent(slopedCurve)
            axisIntent = req.Sheet.CreateGeometryIntent(axisCenterline)
        Catch ex As Exception
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SINGLE_SLOPED_AXIS | reason=intent creation failed | " & ex.GetType().Name & " | " & ex.Message)
            End If
            Return Nothing
        End Try

        ' Half the included angle is what the flank-to-axis dimension shows. For example, a 90°
        ' counter-sink (π/2 rad) gives π/4 rad, that is 45°. This halved value is passed to
        ' placement as the expected value.
        Dim displayedAngleRad As Double = analysis.CSinkAngleRad / 2.0

        Dim [dim] = TryPlaceAngularByIntentsByRole(req,
                                                 analysis,
                                                 SectionDimensionRole.Angle,
                                                 slopedIntent,
                                                 axisIntent,
                                                 displayedAngleRad,
                                                 "CSINK_ANGLE FALLBACK_SINGLE_SLOPED_AXIS")

        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CSINK_ANGLE | strategy=FALLBACK_SINGLE_SLOPED_AXIS | fullAngleDeg=" & Fmt(analysis.CSinkAngleRad * 180.0 / Math.PI) & " | displayedAngleDeg=" & Fmt(displayedAngleRad * 180.0 / Math.PI))
            End If
        Else
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CSINK_ANGLE | strategy=FALLBACK_SINGLE_SLOPED_AXIS | reason=placement failed")
            End If
        End If

        Return [dim]
    End Function
    ''' <summary>
    ''' Finds the sheet centerline that serves as the hole axis. A candidate must be visible, have
    ''' both endpoints, share the section's orientation, intersect the view with the 0.2 allowance,
    ''' and touch the profile bounds within searchMargin. Among the candidates left, it picks the
    ''' one whose midpoint lies closest to the profile centre across the axis direction. It returns
    ''' Nothing if the profile has no bounds or no centerline qualifies.
    ''' </summary>
    Private Function FindCounterSinkAxisCenterline(req As SectionHoleDimensionRequest,
                                                   analysis As SectionHoleAnalysis) As Centerline
        If req Is Nothing OrElse req.Sheet Is Nothing OrElse req.View Is Nothing OrElse analysis Is Nothing Then
            Return Nothing
        End If
        If analysis.Profile Is Nothing Then
            Return Nothing
        End If

        Dim minX As Double = 0.0
        Dim maxX As Double = 0.0
        Dim minY As Double = 0.0
        Dim maxY As Double = 0.0
        ' The bounds are filled through the ByRef arguments. Their 0.0 start values matter only if
        ' TryGetProfileBounds fails, and in that case the method has already returned.
        If Not TryGetProfileBounds(analysis, minX, maxX, minY, maxY) Then
            Return Nothing
        End If

        ' A horizontal section expects a horizontal axis centerline, and any other section expects
        ' a vertical one.
        Dim expectedKind As CurveKind = If(req.IsHorizontalSection, CurveKind.Horizontal, CurveKind.Vertical)

        Dim profileCenter = GetProfileCenterPoint(analysis.Profile)
        ' The margin grows with scale but never drops below 0.05. Scale 2 gives 0.1, while scale
        ' 0.5 gives 0.025, which is raised to 0.05.
        Dim searchMargin As Double = Math.Max(0.05, 0.05 * req.Scale)

        Dim best As Centerline = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each c As Centerline In req.Sheet.Centerlines
            If c Is Nothing OrElse Not c.Visible Then Continue For
            If c.StartPoint Is Nothing OrElse c.EndPoint Is Nothing Then Continue For
            If CenterlineKind(c) <> expectedKind Then Continue For
            If Not SegmentIntersectsView(c.StartPoint, c.EndPoint, req.View, 0.2) Then Continue For

            If Not CenterlineTouchesBounds(c, minX, maxX, minY, maxY, searchMargin) Then
                Continue For
            End If

            Dim dist As Double

            ' Only the coordinate across the axis is compared. For a horizontal centerline from
            ' (1, 2.0) to (5, 2.2), the midpoint Y is 2.1. Against a profile centre Y of 2.05,
            ' that gives dist 0.05.
            If expectedKind = CurveKind.Horizontal Then
                Dim y As Double = (c.StartPoint.Y + c.EndPoint.Y) / 2.0
                dist = Math.Abs(y - profileCenter.Y)
            Else
                Dim x As Double = (c.StartPoint.X + c.EndPoint.X) / 2.0
                dist = Math.Abs(x - profileCenter.X)
            End If

            ' The strict less-than means that, among equally distant centerlines, the first one in
            ' sheet order is kept.
            If dist < bestDist Then
                bestDist = dist
                best = c
            End If
        Next

        If best Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("CSINK AXIS CENTERLINE FAIL | expectedKind=" & expectedKind.ToString())
            End If
        Else
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("CSINK AXIS CENTERLINE OK | expectedKind=" & expectedKind.ToString() &
                    " | distance=" & Fmt(bestDist) &
                    " | start=" & PointText(best.StartPoint) &
                    " | end=" & PointText(best.EndPoint))
            End If
        End If

        Return best
    End Function

#End Region

#Region "CBORE"

    ''' <summary>
    ''' Counter-bore diameter entry point. It does nothing and returns 0 when the analysis is
    ''' missing or CBoreDiameter is not positive. Otherwise it tries these strategies in order and
    ''' stops at the first that returns a dimension: exact span, merged chain, side-edge pair, then
    ''' side wall with centerline. The 0 or 1 result lets callers add it to a running count.
    ''' </summary>
    Private Function TryAddCounterBoreDiameter(req As SectionHoleDimensionRequest,
                                               analysis As SectionHoleAnalysis) As Integer
        If analysis Is Nothing OrElse analysis.CBoreDiameter <= 0.0 Then Return 0

        Dim [dim] = TryAddCounterBoreDiameterStandardExact(req, analysis)

        If [dim] Is Nothing Then
            [dim] = TryAddCounterBoreDiameterFallbackMergedChain(req, analysis)
        End If

        If [dim] Is Nothing Then
            [dim] = TryAddCounterBoreDiameterFallbackSideEdges(req, analysis)
        End If

        If [dim] Is Nothing Then
            ' Last resort. The shared side-wall and centerline helper receives the expected
            ' diameter and tolerance directly, because it is not specific to counter-bores.
            [dim] = TryAddDiameterFromSideWallCenterlineFallback(req,
                                                               analysis,
                                                               analysis.CBoreDiameter,
                                                               SafeParamTolerance(req.Hole.CBoreDiameter),
                                                               "CBORE_DIAMETER FALLBACK_BOUNDARY_CENTERLINE")
        End If

        Return If([dim] Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' Counter-bore depth entry point. It returns 0 when the analysis is missing or CBoreDepth is
    ''' not positive. Otherwise it tries these strategies in order: the first depth curve, the
    ''' side-edge pair, a single depth edge, and finally the minimum real-value carrier. It returns
    ''' 1 as soon as one strategy places a dimension.
    ''' </summary>
    Private Function TryAddCounterBoreDepth(req As SectionHoleDimensionRequest,
                                            analysis As SectionHoleAnalysis) As Integer
        If analysis Is Nothing OrElse analysis.CBoreDepth <= 0.0 Then Return 0

        Dim [dim] As DrawingDimension = Nothing

        ' DepthCurves is read without a null check, so it must exist whenever CBoreDepth is
        ' positive. Only the first depth curve is tried, and a Nothing entry at index 0 skips
        ' straight to the fallbacks.
        If analysis.DepthCurves.Count > 0 Then
            Dim depthCurve = analysis.DepthCurves(0)
            If depthCurve IsNot Nothing Then
                [dim] = TryPlaceLinearSingleCurveByRole(req,
                                                      analysis,
                                                      SectionDimensionRole.FeatureDepth,
                                                      depthCurve,
                                                      analysis.CBoreDepth,
                                                      "CBORE_DEPTH STANDARD_EXACT",
                                                      SafeParamTolerance(req.Hole.CBoreDepth))
            End If
        End If

        If [dim] Is Nothing Then
            [dim] = TryAddCounterBoreDepthFallbackSideEdges(req, analysis)
        End If
        If [dim] Is Nothing Then
            [dim] = TryAddCounterBoreDepthFallbackSingleDepthEdge(req, analysis)
        End If
        If [dim] Is Nothing Then
            [dim] = TryAddCounterBoreDepthFallbackMinimumRealValue(req, analysis)
        End If

        Return If([dim] Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' Depth fallback that measures one edge, chosen by FindCounterBoreSingleDepthEdge, as a single
    ''' curve against the expected CBoreDepth.
    ''' </summary>
    Private Function TryAddCounterBoreDepthFallbackSingleDepthEdge(req As SectionHoleDimensionRequest,
                                                                   analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CBORE_DEPTH | strategy=FALLBACK_SINGLE_DEPTH_EDGE")
        End If

        Dim edgeInfo = FindCounterBoreSingleDepthEdge(req, analysis)
        ' The curve check keeps a found edge whose Curve is Nothing from reaching placement.
        If edgeInfo Is Nothing OrElse edgeInfo.Curve Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CBORE_DEPTH | strategy=FALLBACK_SINGLE_DEPTH_EDGE | reason=no single depth edge")
            End If
            Return Nothing
        End If

        Dim [dim] = TryPlaceLinearSingleCurveByRole(req,
                                              analysis,
                                              SectionDimensionRole.FeatureDepth,
                                              edgeInfo.Curve,
                                              analysis.CBoreDepth,
                                              "CBORE_DEPTH FALLBACK_SINGLE_DEPTH_EDGE",
                                              SafeParamTolerance(req.Hole.CBoreDepth))

        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CBORE_DEPTH | strategy=FALLBACK_SINGLE_DEPTH_EDGE")
            End If
        End If

        Return [dim]
    End Function

    ''' <summary>
    ''' Depth fallback built on the same side-edge pair as the diameter fallback. For depth, only
    ''' the first edge (Item1) is measured along its own length, and Item2 is not used.
    ''' </summary>
    Private Function TryAddCounterBoreDepthFallbackSideEdges(req As SectionHoleDimensionRequest,
                                                             analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CBORE_DEPTH | strategy=FALLBACK_SIDE_EDGES")
        End If

        Dim pair As Tuple(Of CurveInfo, CurveInfo) = FindCounterBoreSideEdgePair(req, analysis)
        If pair Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CBORE_DEPTH | strategy=FALLBACK_SIDE_EDGES | reason=no side edge pair")
            End If
            Return Nothing
        End If

        ' Only Item1 is validated, because it is the only edge this strategy reads.
        If pair.Item1 Is Nothing OrElse pair.Item1.Curve Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CBORE_DEPTH | strategy=FALLBACK_SIDE_EDGES | reason=invalid first edge")
            End If
            Return Nothing
        End If

        Dim curve As DrawingCurve = pair.Item1.Curve

        Dim [dim] = TryPlaceLinearSingleCurveByRole(req,
                                                  analysis,
                                                  SectionDimensionRole.FeatureDepth,
                                                  curve,
                                                  analysis.CBoreDepth,
                                                  "CBORE_DEPTH FALLBACK_SIDE_EDGES",
                                                  SafeParamTolerance(req.Hole.CBoreDepth))

        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CBORE_DEPTH | strategy=FALLBACK_SIDE_EDGES")
            End If
        End If

        Return [dim]
    End Function

    ''' <summary>
    ''' Final depth fallback. It finds a local carrier curve and places the dimension through the
    ''' minimum-placement helper. It repeats the request and CBoreDepth checks, so it still rejects
    ''' bad input when called without the entry point's guard.
    ''' </summary>
    Private Function TryAddCounterBoreDepthFallbackMinimumRealValue(req As SectionHoleDimensionRequest,
                                                                    analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CBORE_DEPTH | strategy=FALLBACK_MIN_REAL_VALUE")
        End If

        If req Is Nothing OrElse req.Sheet Is Nothing Then
            Return Nothing
        End If
        If analysis Is Nothing OrElse analysis.CBoreDepth <= 0.0 Then
            Return Nothing
        End If

        Dim carrier = FindCounterBoreMinimumDepthCarrier(req, analysis)
        If carrier Is Nothing OrElse carrier.Curve Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CBORE_DEPTH | strategy=FALLBACK_MIN_REAL_VALUE | reason=no local carrier")
            End If
            Return Nothing
        End If

        ' This uses the minimum variant of the single-curve placement, with the same role,
        ' expected depth and tolerance as the other depth strategies.
        Dim [dim] = TryPlaceMinimumLinearSingleCurveByRole(req,
                                                         analysis,
                                                         SectionDimensionRole.FeatureDepth,
                                                         carrier.Curve,
                                                         analysis.CBoreDepth,
                                                         "CBORE_DEPTH FALLBACK_MIN_REAL_VALUE",
                                                         SafeParamTolerance(req.Hole.CBoreDepth))

        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CBORE_DEPTH | strategy=FALLBACK_MIN_REAL_VALUE")
            End If
        End If

        Return [dim]
    End Function
    ''' <summary>
    ''' Exact counter-bore diameter strategy. Unlike the counter-sink version, it first builds a
    ''' profile limited to the current group for the expected CBoreDiameter and searches that, not
    ''' analysis.Profile.
    ''' </summary>
    Private Function TryAddCounterBoreDiameterStandardExact(req As SectionHoleDimensionRequest,
                                                            analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CBORE_DIAMETER | strategy=STANDARD_EXACT")
        End If

        ' The local profile is rebuilt from scratch in each diameter strategy. The merged-chain
        ' fallback makes its own copy rather than reusing this one.
        Dim localProfile = BuildLocalProfileForCurrentGroup(req,
                                                        analysis,
                                                        analysis.CBoreDiameter)

        Dim spanRes = FindExactDiameterSpan(req,
                                            localProfile,
                                            analysis.CBoreDiameter,
                                            "CBORE_DIAMETER STANDARD_EXACT")
        If spanRes Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CBORE_DIAMETER | strategy=STANDARD_EXACT | reason=no exact span")
            End If
            Return Nothing
        End If

        ' As with the counter-sink, the flag is False for an exact span, and the tolerance is
        ' derived from req.Hole.CBoreDiameter.
        Dim [dim] = TryPlaceLinearFromSpanByRole(req,
                                            analysis,
                                            SectionDimensionRole.FeatureDiameter,
                                            spanRes,
                                            analysis.CBoreDiameter,
                                            "CBORE_DIAMETER STANDARD_EXACT",
                                            False,
                                            SafeParamTolerance(req.Hole.CBoreDiameter))

        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CBORE_DIAMETER | strategy=STANDARD_EXACT")
            End If
        End If

        Return [dim]
    End Function

    ''' <summary>
    ''' Counter-bore diameter fallback. It searches the group-local profile for a merged chain of
    ''' curves spanning CBoreDiameter and places the dimension with the flag set to True.
    ''' </summary>
    Private Function TryAddCounterBoreDiameterFallbackMergedChain(req As SectionHoleDimensionRequest,
                                                                  analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CBORE_DIAMETER | strategy=FALLBACK_MERGED_CHAIN")
        End If

        Dim localProfile = BuildLocalProfileForCurrentGroup(req,
                                                        analysis,
                                                        analysis.CBoreDiameter)

        Dim spanRes = FindMergedDiameterSpan(req,
                                             localProfile,
                                             analysis.CBoreDiameter,
                                             "CBORE_DIAMETER FALLBACK_MERGED_CHAIN")
        If spanRes Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CBORE_DIAMETER | strategy=FALLBACK_MERGED_CHAIN | reason=no merged chain")
            End If
            Return Nothing
        End If

        Dim [dim] = TryPlaceLinearFromSpanByRole(req,
                                               analysis,
                                               SectionDimensionRole.FeatureDiameter,
                                               spanRes,
                                               analysis.CBoreDiameter,
                                               "CBORE_DIAMETER FALLBACK_MERGED_CHAIN",
                                               True,
                                               SafeParamTolerance(req.Hole.CBoreDiameter))
        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CBORE_DIAMETER | strategy=FALLBACK_MERGED_CHAIN")
            End If
        End If

        Return [dim]
    End Function

    ''' <summary>
    ''' Diameter fallback that measures between the two side walls returned by
    ''' FindCounterBoreSideEdgePair. The pair's two edges are used as the dimension's two intents,
    ''' placed at their midpoint.
    ''' </summary>
    Private Function TryAddCounterBoreDiameterFallbackSideEdges(req As SectionHoleDimensionRequest,
                                                                analysis As SectionHoleAnalysis) As DrawingDimension
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=CBORE_DIAMETER | strategy=FALLBACK_SIDE_EDGES")
        End If

        Dim pair As Tuple(Of CurveInfo, CurveInfo) = FindCounterBoreSideEdgePair(req, analysis)
        If pair Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=CBORE_DIAMETER | strategy=FALLBACK_SIDE_EDGES | reason=no side edge pair")
            End If
            Return Nothing
        End If

        ' Unlike the depth variant, both edges are read here, and they are used without a null
        ' check once the pair itself exists.
        Dim edge1 As CurveInfo = pair.Item1
        Dim edge2 As CurveInfo = pair.Item2

        ' The dimension runs perpendicular to the walls. Vertical walls produce a horizontal
        ' dimension measuring the distance across them. Any other kind of edge1 produces a
        ' vertical dimension.
        Dim diaType As DimensionTypeEnum =
        If(edge1.Kind = CurveKind.Vertical,
           DimensionTypeEnum.kHorizontalDimensionType,
           DimensionTypeEnum.kVerticalDimensionType)

        ' The chosen orientation must be one the request allows for diameter dimensions. If not,
        ' the strategy gives up with Nothing and no placement is attempted.
        If Not IsAllowedDiameterDimensionType(req, diaType, "CBORE_DIAMETER FALLBACK_SIDE_EDGES") Then
            Return Nothing
        End If

        ' The midpoint between the two walls is passed to placement as p1.
        Dim p1 = MidPointBetween(edge1, edge2)

        Dim g1 = req.Sheet.CreateGeometryIntent(edge1.Curve)
        Dim g2 = req.Sheet.CreateGeometryIntent(edge2.Curve)

        ' The point-pair helper receives the explicit dimension type and the placement point. Its
        ' boolean argument is True, as in the merged-chain fallbacks.
        Dim [dim] = TryPlaceLinearPointPairByRole(req,
                                                analysis,
                                                SectionDimensionRole.FeatureDiameter,
                                                g1,
                                                g2,
                                                diaType,
                                                analysis.CBoreDiameter,
                                                p1,
                                                "CBORE_DIAMETER FALLBACK_SIDE_EDGES",
                                                True,
                                                SafeParamTolerance(req.Hole.CBoreDiameter))

        If [dim] IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY OK | kind=CBORE_DIAMETER | strategy=FALLBACK_SIDE_EDGES")
            End If
        End If

        Return [dim]
    End Function



#End Region

End Class
