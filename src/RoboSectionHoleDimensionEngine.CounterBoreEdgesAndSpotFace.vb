' Places spot-face diameter and depth dimensions on a section view, and finds the profile line
' curves that the counterbore and spot-face fallbacks measure on. Each TryAdd method runs a fixed
' chain of strategies and stops at the first one that returns a DrawingDimension, then reports 1
' or 0 to its caller. The Find methods read analysis.Profile.LineCurves and pick curves in one of
' three ways: a single edge whose model length matches the expected depth, a pair of parallel side
' edges centred on the current hole whose spacing matches the expected diameter, or the longer
' edge of such a pair. Side-pair spacing is a sheet-coordinate difference divided by the curve's
' Scale, so it can be compared with the model-space diameter under LENGTH_TOL.
Imports System.Math
Imports Inventor

Partial Public Class RoboSectionHoleDimensionEngine

#Region "CBORE depth / side / real value fallback"

    ''' <summary>
    ''' CBORE depth fallback mức 2:
    ''' Tìm trực tiếp một đoạn đơn thẳng có đúng chiều sâu kỳ vọng.
    ''' </summary>
    Private Function FindCounterBoreSingleDepthEdge(req As SectionHoleDimensionRequest,
                                                    analysis As SectionHoleAnalysis) As CurveInfo

        ' Both the depth and the diameter must be positive, even though only the depth is matched
        ' below, so a counterbore with unknown diameter gets no depth edge here.
        If req Is Nothing Then Return Nothing
        If analysis Is Nothing OrElse analysis.Profile Is Nothing Then Return Nothing
        If analysis.CBoreDepth <= 0 OrElse analysis.CBoreDiameter <= 0 Then Return Nothing

        ' The wanted edge runs along the section orientation: a horizontal section yields
        ' Horizontal curves and any other section yields Vertical curves.
        Dim expectedKind As CurveKind = If(req.IsHorizontalSection, CurveKind.Horizontal, CurveKind.Vertical)

        ''' <summary>
        ''' 1) Lọc các line info có đúng kind section ngang/dọc.
        ''' Lưu ý: phương án này không nhất thiết giao với current hole.
        ''' Nó chỉ tìm "cạnh đơn có đúng chiều sâu" trên section.
        ''' </summary>
        Dim depthEdges = analysis.Profile.LineCurves _
            .Where(Function(c) c IsNot Nothing) _
            .Where(Function(c) c.Kind = expectedKind) _
            .Where(Function(c) c.ModelLength > LENGTH_TOL) _
            .Where(Function(c) IsClose(c.ModelLength, analysis.CBoreDepth, LENGTH_TOL)) _
            .OrderBy(Function(c) Abs(c.ModelLength - analysis.CBoreDepth)) _
            .ToList()

        ' No curve of that kind lies within LENGTH_TOL of the depth, so the caller must go on to
        ' its next fallback.
        If depthEdges.Count = 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("CBORE SINGLE_DEPTH_EDGE FAIL | expectedDepth=" & Fmt(analysis.CBoreDepth) &
                    " | expectedKind=" & expectedKind.ToString())
            End If

            Return Nothing
        End If

        ' The list is sorted by absolute length error, so the closest edge wins; for example, with
        ' depth 5.0 and edges of 5.02 and 4.99, the 4.99 edge is chosen. Ties keep profile order
        ' because LINQ OrderBy is stable.
        Dim selected = depthEdges(0)

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("CBORE SINGLE_DEPTH_EDGE OK | expectedDepth=" & Fmt(analysis.CBoreDepth) &
                " | curve=" & selected.ToLogText())
        End If

        Return selected
    End Function

    ''' <summary>
    ''' CBORE depth fallback mức 3:
    ''' Suy cạnh kích thước thành phần từ 2 cạnh bên.
    ''' </summary>
    Private Function FindCounterBoreSideEdgePair(req As SectionHoleDimensionRequest,
                                                 analysis As SectionHoleAnalysis) As Tuple(Of CurveInfo, CurveInfo)

        ' Same input rules as the single-edge search: a missing request, analysis or profile, or a
        ' non-positive depth or diameter, yields Nothing.
        If req Is Nothing Then Return Nothing
        If analysis Is Nothing OrElse analysis.Profile Is Nothing Then Return Nothing
        If analysis.CBoreDepth <= 0 OrElse analysis.CBoreDiameter <= 0 Then Return Nothing

        ''' <summary>
        ''' 1) Lấy line info cùng kind section.
        ''' </summary>
        Dim candidates = analysis.Profile.LineCurves _
            .Where(Function(c) c IsNot Nothing) _
            .Where(Function(c) c.Kind = If(req.IsHorizontalSection, CurveKind.Horizontal, CurveKind.Vertical)) _
            .Where(Function(c) IsAtRelativeSectionLevel(req, analysis, c)) _
            .ToList()

        ''' <summary>
        ''' 2) Tìm pair cân quanh current hole, có khoảng bằng CBoreDiameter.
        ''' </summary>
        For i = 0 To candidates.Count - 2
            ' Each unordered pair is visited once with i < j. With fewer than two candidates
            ' neither loop runs and the method falls through to the failure log.
            For j = i + 1 To candidates.Count - 1

                Dim a = candidates(i)
                Dim b = candidates(j)

                If a.Kind <> b.Kind Then Continue For
                ' The pair must be balanced around the current hole, so two edges of a
                ' neighbouring hole that happen to be the right distance apart are skipped.
                If Not PairCenteredOnCurrentHole(req, analysis, a, b) Then Continue For

                ' Vertical edges are spaced along X and horizontal edges along Y, and only start
                ' points are compared. For example, vertical edges starting at sheet X 10.0 and
                ' 12.5 with Scale 0.5 give 2.5 / 0.5 = 5.0, which matches a 5.0 diameter.
                Dim sideDistance As Double =
                    If(a.Kind = CurveKind.Vertical,
                       Abs(a.StartPoint.X - b.StartPoint.X) / a.Scale,
                       Abs(a.StartPoint.Y - b.StartPoint.Y) / a.Scale)

                ' The first pair in candidate order that matches is accepted. The loop does not
                ' look for the pair closest to the diameter.
                If IsClose(sideDistance, analysis.CBoreDiameter, LENGTH_TOL) Then
                    If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                        Log("CBORE SIDE_EDGES OK | depth=" & Fmt(analysis.CBoreDepth) &
                            " | diameter=" & Fmt(sideDistance) &
                            " | first=" & a.ToLogText() &
                            " | second=" & b.ToLogText())
                    End If

                    Return Tuple.Create(a, b)
                End If
            Next
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("CBORE SIDE_EDGES FAIL | expectedDepth=" & Fmt(analysis.CBoreDepth) &
                " | expectedDiameter=" & Fmt(analysis.CBoreDiameter) &
                " | candidates=" & candidates.Count.ToString())
        End If

        ' Nothing means no centred pair matched; the candidates count in the log shows whether any
        ' curves passed the level filter at all.
        Return Nothing
    End Function

    ''' <summary>
    ''' CBORE depth fallback mức 4:
    ''' Lấy đoạn local dài nhất trong cặp cạnh bên.
    ''' </summary>
    Private Function FindCounterBoreMinimumDepthCarrier(req As SectionHoleDimensionRequest,
                                                        analysis As SectionHoleAnalysis) As CurveInfo
        ' The null check must come before analysis.CBoreDiameter is read as an argument. All other
        ' checks are done inside the shared helper.
        If analysis Is Nothing Then Return Nothing
        Return FindMinimumDepthCarrier(req, analysis, analysis.CBoreDiameter, "CBORE", "cboreDia")
    End Function

    ''' <summary>
    ''' The carrier of a recess of the given diameter (counterbore or spot face): the longer of the
    ''' first pair of local side edges, centred on the hole, that stand the diameter apart.
    ''' </summary>
    Private Function FindMinimumDepthCarrier(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis,
                                             diameter As Double, logTag As String, diameterName As String) As CurveInfo

        ' The diameter is checked here instead of a depth, because this helper serves both
        ' counterbores and spot faces and the depth only matters to the dimension placed on the
        ' result.
        If req Is Nothing Then Return Nothing
        If analysis Is Nothing OrElse analysis.Profile Is Nothing Then Return Nothing
        If diameter <= 0 Then Return Nothing

        ''' <summary>
        ''' 1) Mức 4 vẫn phải là candidate local theo hole.
        ''' Không lấy bừa đoạn dài ở vị trí hole khác.
        ''' </summary>
        Dim localCandidates = analysis.Profile.LineCurves _
            .Where(Function(c) c IsNot Nothing) _
            .Where(Function(c) c.Kind = CurveKind.Vertical OrElse
                               c.Kind = CurveKind.Horizontal) _
            .Where(Function(c) c.ModelLength > LENGTH_TOL) _
            .Where(Function(c) IsAtRelativeSectionLevel(req, analysis, c)) _
            .ToList()

        ''' <summary>
        ''' 2) Với cặp cạnh có khoảng bằng diameter: chọn đoạn dài nhất.
        ''' </summary>
        For i = 0 To localCandidates.Count - 2
            ' Unlike the side-pair searches, candidates here include both Vertical and Horizontal
            ' curves of non-trivial length, so pairs are formed across both orientations.
            For j = i + 1 To localCandidates.Count - 1

                Dim first = localCandidates(i)
                Dim second = localCandidates(j)

                ' This check matters here because mixed orientations are present, and a vertical
                ' and a horizontal edge have no single spacing axis.
                If first.Kind <> second.Kind Then Continue For
                If Not PairCenteredOnCurrentHole(req, analysis, first, second) Then Continue For

                ' Same spacing rule as the other side-pair searches: the start-point difference on
                ' the axis across the edges, divided by the first edge's Scale.
                Dim sideDistance As Double =
                    If(first.Kind = CurveKind.Vertical,
                       Abs(first.StartPoint.X - second.StartPoint.X) / first.Scale,
                       Abs(first.StartPoint.Y - second.StartPoint.Y) / first.Scale)

                ' Pairs whose spacing differs from the diameter by more than LENGTH_TOL, as judged
                ' by IsClose, are skipped. The next pair is then tried.
                If Not IsClose(sideDistance, diameter, LENGTH_TOL) Then Continue For

                Dim candidates As New List(Of CurveInfo)
                candidates.Add(first)
                candidates.Add(second)

                ' Of the two side edges, the one with the greater model length is the carrier. If
                ' both have equal length, the first edge of the pair is kept because the sort is
                ' stable.
                Dim selected = candidates _
                    .OrderByDescending(Function(c) c.ModelLength) _
                    .First()

                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                    Log(logTag & " MIN LOCAL CARRIER OK | " & diameterName & "=" & Fmt(diameter) &
                        " | carrierLen=" & Fmt(selected.ModelLength) &
                        " | curve=" & selected.ToLogText())
                End If

                ' The method returns inside the loop, so only the first matching pair in list
                ' order is used, even if a later pair has a longer edge.
                Return selected
            Next
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log(logTag & " MIN LOCAL CARRIER FAIL | " & diameterName & "=" & Fmt(diameter) &
                " | localCandidates=" & localCandidates.Count.ToString())
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' SPOTFACE_DIAMETER:
    ''' - Có standard exact span.
    ''' - Nếu standard exact fail, tiếp tục fallback qua chuỗi phụ:
    '''   FALLBACK_MERGED_CHAIN -> FALLBACK_SIDE_EDGES -> FALLBACK_BOUNDARY_CENTERLINE.
    ''' </summary>
    Private Function TryAddSpotFaceDiameter(req As SectionHoleDimensionRequest,
                                            analysis As SectionHoleAnalysis) As Integer

        ' The Integer result is a count of dimensions added, 0 or 1, and a non-positive spot-face
        ' diameter means nothing is attempted.
        If analysis Is Nothing OrElse analysis.SpotFaceDiameter <= 0 Then Return 0

        ' Strategies run from the strictest proof to the loosest. Each later one is tried only
        ' while the result is still Nothing.
        Dim result As DrawingDimension = TryAddSpotFaceDiameterStandardExact(req, analysis)

        If result Is Nothing Then
            result = TryAddSpotFaceDiameterFallbackMergedChain(req, analysis)
        End If

        If result Is Nothing Then
            result = TryAddSpotFaceDiameterFallbackSideEdges(req, analysis)
        End If

        If result Is Nothing Then
            ' The last resort is the shared side-wall centerline routine, which takes the expected
            ' diameter, the tolerance derived from the hole's spot-face diameter parameter, and a
            ' log tag.
            result = TryAddDiameterFromSideWallCenterlineFallback(
                req,
                analysis,
                analysis.SpotFaceDiameter,
                SafeParamTolerance(req.Hole.SpotFaceDiameter),
                "SPOTFACE_DIAMETER FALLBACK_BOUNDARY_CENTERLINE")
        End If

        ' Only success or failure is reported. Which strategy produced the dimension is visible
        ' only in the log.
        Return If(result Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' SPOTFACE_DEPTH:
    ''' chuẩn -> các fallback theo thứ tự.
    ''' </summary>
    Private Function TryAddSpotFaceDepth(req As SectionHoleDimensionRequest,
                                         analysis As SectionHoleAnalysis) As Integer

        ' A non-positive spot-face depth means no depth dimension is attempted, and the method
        ' returns 0.
        If analysis Is Nothing OrElse analysis.SpotFaceDepth <= 0 Then Return 0

        Dim result As DrawingDimension = Nothing

        ''' <summary>
        ''' 1) Spot-face depth chuẩn: dùng depth curve / depth edge nếu provider trả ra.
        ''' </summary>
        If analysis.DepthCurves.Count > 0 Then
            ' Only the first depth curve reported by the analysis is tried. Any further depth
            ' curves are ignored.
            Dim depthCurve = analysis.DepthCurves(0)

            If depthCurve IsNot Nothing Then
                result = TryPlaceLinearSingleCurveByRole(
                    req,
                    analysis,
                    SectionDimensionRole.FeatureDepth,
                    depthCurve,
                    analysis.SpotFaceDepth,
                    "SPOTFACE_DEPTH STANDARD_EXACT",
                    SafeParamTolerance(req.Hole.SpotFaceDepth))
            End If
        End If

        ''' <summary>
        ''' 2) Fallback mức 1: lấy cặp cạnh bên để suy ra chiều sâu spot-face.
        ''' </summary>
        If result Is Nothing Then
            ' The side-edge pair is tried before the single depth edge, because its edges are tied
            ' to the current hole, while the single-edge search accepts any profile curve of the
            ' right length.
            result = TryAddSpotFaceDepthFallbackSideEdges(req, analysis)
        End If

        ''' <summary>
        ''' 3) Fallback mức 2: find cạnh đơn tương ứng chiều sâu kỳ vọng.
        ''' </summary>
        If result Is Nothing Then
            result = TryAddSpotFaceDepthFallbackSingleDepthEdge(req, analysis)
        End If

        ''' <summary>
        ''' 4) Fallback mức 3: lấy đoạn local để thể hiện giá trị tối thiểu.
        ''' </summary>
        If result Is Nothing Then
            ' The minimum-value placement comes last, because its carrier is not proven to measure
            ' the depth exactly.
            result = TryAddSpotFaceDepthFallbackMinimumRealValue(req, analysis)
        End If

        ' The result is 1 when any of the four steps placed a dimension, and 0 otherwise.
        Return If(result Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' SPOTFACE_DEPTH fallback mức 2:
    ''' tìm trực tiếp một cạnh đơn có đúng chiều sâu kỳ vọng.
    ''' </summary>
    Private Function TryAddSpotFaceDepthFallbackSingleDepthEdge(req As SectionHoleDimensionRequest,
                                                                analysis As SectionHoleAnalysis) As DrawingDimension

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=SPOTFACE_DEPTH | strategy=FALLBACK_SINGLE_DEPTH_EDGE")
        End If

        ' The edge may lie at any hole on the section, since the search filters only on
        ' orientation and length.
        Dim depthEdge = FindSpotFaceSingleDepthEdge(req, analysis)

        If depthEdge Is Nothing OrElse depthEdge.Curve Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=SPOTFACE_DEPTH | strategy=FALLBACK_SINGLE_DEPTH_EDGE | reason=no single depth edge")
            End If

            Return Nothing
        End If

        ' The dimension is placed on the edge with the FeatureDepth role, and the expected value
        ' is the spot-face depth. The tolerance comes from the hole's spot-face depth parameter.
        Dim result = TryPlaceLinearSingleCurveByRole(
            req,
            analysis,
            SectionDimensionRole.FeatureDepth,
            depthEdge.Curve,
            analysis.SpotFaceDepth,
            "SPOTFACE_DEPTH FALLBACK_SINGLE_DEPTH_EDGE",
            SafeParamTolerance(req.Hole.SpotFaceDepth))

        If result IsNot Nothing AndAlso RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY OK | kind=SPOTFACE_DEPTH | strategy=FALLBACK_SINGLE_DEPTH_EDGE")
        End If

        Return result
    End Function

    ''' <summary>
    ''' SPOTFACE_DEPTH fallback mức 1:
    ''' tìm cặp cạnh bên trước/sau để dựng dimension depth.
    ''' </summary>
    Private Function TryAddSpotFaceDepthFallbackSideEdges(req As SectionHoleDimensionRequest,
                                                          analysis As SectionHoleAnalysis) As DrawingDimension

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=SPOTFACE_DEPTH | strategy=FALLBACK_SIDE_EDGES")
        End If

        Dim sidePair = FindSpotFaceSideEdgePair(req, analysis)

        If sidePair Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=SPOTFACE_DEPTH | strategy=FALLBACK_SIDE_EDGES | reason=no side edge pair")
            End If

            Return Nothing
        End If

        If sidePair.Item1 Is Nothing OrElse sidePair.Item1.Curve Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=SPOTFACE_DEPTH | strategy=FALLBACK_SIDE_EDGES | reason=invalid first edge")
            End If

            Return Nothing
        End If

        ' The pair was found by its spacing matching the diameter, so the first edge's own length
        ' is what carries the depth here. The second edge is not used.
        Dim selectedCurve = sidePair.Item1.Curve

        ''' <summary>
        ''' Depth dùng cạnh thứ nhất của cặp cạnh bên.
        ''' </summary>
        Dim result = TryPlaceLinearSingleCurveByRole(
            req,
            analysis,
            SectionDimensionRole.FeatureDepth,
            selectedCurve,
            analysis.SpotFaceDepth,
            "SPOTFACE_DEPTH FALLBACK_SIDE_EDGES",
            SafeParamTolerance(req.Hole.SpotFaceDepth))

        If result IsNot Nothing AndAlso RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY OK | kind=SPOTFACE_DEPTH | strategy=FALLBACK_SIDE_EDGES")
        End If

        Return result
    End Function

    ''' <summary>
    ''' SPOTFACE_DEPTH fallback mức 3:
    ''' lấy đoạn local để thể hiện giá trị tối thiểu.
    ''' </summary>
    Private Function TryAddSpotFaceDepthFallbackMinimumRealValue(req As SectionHoleDimensionRequest,
                                                                 analysis As SectionHoleAnalysis) As DrawingDimension

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=SPOTFACE_DEPTH | strategy=FALLBACK_MIN_REAL_VALUE")
        End If

        ' These guards return without writing a STRATEGY FAIL line, so in the log a START line can
        ' appear with no matching end line.
        If req Is Nothing OrElse req.Sheet Is Nothing Then Return Nothing
        If analysis Is Nothing OrElse analysis.SpotFaceDepth <= 0 Then Return Nothing

        ''' <summary>
        ''' 1) Tìm local carrier.
        ''' Đây không phải cạnh đã chứng minh đúng 100%, nên chỉ dùng để thể hiện min/depth value.
        ''' </summary>
        Dim localCarrier = FindSpotFaceMinimumDepthCarrier(req, analysis)

        ' A missing carrier, or a carrier with no drawing curve, ends the whole spot-face depth
        ' chain with no dimension.
        If localCarrier Is Nothing OrElse localCarrier.Curve Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=SPOTFACE_DEPTH | strategy=FALLBACK_MIN_REAL_VALUE | reason=no local carrier")
            End If

            Return Nothing
        End If

        ''' <summary>
        ''' 2) Đặt dimension giá trị tối thiểu trên carrier.
        ''' </summary>
        Dim result = TryPlaceMinimumLinearSingleCurveByRole(
            req,
            analysis,
            SectionDimensionRole.FeatureDepth,
            localCarrier.Curve,
            analysis.SpotFaceDepth,
            "SPOTFACE_DEPTH FALLBACK_MIN_REAL_VALUE",
            SafeParamTolerance(req.Hole.SpotFaceDepth))

        ' Unlike the other depth strategies, this one places the dimension through the
        ' minimum-value placement routine. That routine still gets the same role, expected depth
        ' and tolerance.
        If result IsNot Nothing AndAlso RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY OK | kind=SPOTFACE_DEPTH | strategy=FALLBACK_MIN_REAL_VALUE")
        End If

        Return result
    End Function

#End Region

#Region "SPOTFACE_DIAMETER cascade fallback"

    ''' <summary>
    ''' SPOTFACE_DIAMETER chuẩn:
    ''' exact span.
    ''' </summary>
    Private Function TryAddSpotFaceDiameterStandardExact(req As SectionHoleDimensionRequest,
                                                         analysis As SectionHoleAnalysis) As DrawingDimension

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=SPOTFACE_DIAMETER | strategy=STANDARD_EXACT")
        End If

        ' The local profile is built for the current hole group and sized by the spot-face
        ' diameter. The merged-chain strategy builds the same profile again.
        Dim profile = BuildLocalProfileForCurrentGroup(req, analysis, analysis.SpotFaceDiameter)

        ' An exact span is a measurement whose endpoints already stand the spot-face diameter
        ' apart in this local profile. If there is none, the merged-chain fallback runs.
        Dim exact = FindExactDiameterSpan(
            req,
            profile,
            analysis.SpotFaceDiameter,
            "SPOTFACE_DIAMETER STANDARD_EXACT")

        If exact Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=SPOTFACE_DIAMETER | strategy=STANDARD_EXACT | reason=no exact span")
            End If

            Return Nothing
        End If

        ' This call differs from the merged-chain placement only in the span passed and in the
        ' False flag, where the merged chain passes True.
        Dim result = TryPlaceLinearFromSpanByRole(
            req,
            analysis,
            SectionDimensionRole.FeatureDiameter,
            exact,
            analysis.SpotFaceDiameter,
            "SPOTFACE_DIAMETER STANDARD_EXACT",
            False,
            SafeParamTolerance(req.Hole.SpotFaceDiameter))

        If result IsNot Nothing AndAlso RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY OK | kind=SPOTFACE_DIAMETER | strategy=STANDARD_EXACT")
        End If

        Return result
    End Function

    ''' <summary>
    ''' SPOTFACE_DIAMETER fallback mức A:
    ''' merge liên tiếp / line info chain.
    ''' </summary>
    Private Function TryAddSpotFaceDiameterFallbackMergedChain(req As SectionHoleDimensionRequest,
                                                               analysis As SectionHoleAnalysis) As DrawingDimension

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=SPOTFACE_DIAMETER | strategy=FALLBACK_MERGED_CHAIN")
        End If

        ' Rebuilt from the same inputs as the standard strategy, so both strategies search an
        ' equivalent profile.
        Dim profile = BuildLocalProfileForCurrentGroup(req, analysis, analysis.SpotFaceDiameter)

        Dim merged = FindMergedDiameterSpan(
            req,
            profile,
            analysis.SpotFaceDiameter,
            "SPOTFACE_DIAMETER FALLBACK_MERGED_CHAIN")

        If merged Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=SPOTFACE_DIAMETER | strategy=FALLBACK_MERGED_CHAIN | reason=no merged chain")
            End If

            Return Nothing
        End If

        ' A merged span chains consecutive line curves together. It is placed with the same role,
        ' expected diameter and tolerance as the exact span, but with the flag set to True.
        Dim result = TryPlaceLinearFromSpanByRole(
            req,
            analysis,
            SectionDimensionRole.FeatureDiameter,
            merged,
            analysis.SpotFaceDiameter,
            "SPOTFACE_DIAMETER FALLBACK_MERGED_CHAIN",
            True,
            SafeParamTolerance(req.Hole.SpotFaceDiameter))

        If result IsNot Nothing AndAlso RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY OK | kind=SPOTFACE_DIAMETER | strategy=FALLBACK_MERGED_CHAIN")
        End If

        Return result
    End Function

    ''' <summary>
    ''' SPOTFACE_DIAMETER fallback mức B:
    ''' cặp cạnh bên trước/sau.
    ''' </summary>
    Private Function TryAddSpotFaceDiameterFallbackSideEdges(req As SectionHoleDimensionRequest,
                                                             analysis As SectionHoleAnalysis) As DrawingDimension

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY START | kind=SPOTFACE_DIAMETER | strategy=FALLBACK_SIDE_EDGES")
        End If

        ' This uses the same pair search as the depth side-edge fallback, so a pair found there
        ' can also supply the diameter.
        Dim sideEdges = FindSpotFaceSideEdgePair(req, analysis)

        If sideEdges Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("STRATEGY FAIL | kind=SPOTFACE_DIAMETER | strategy=FALLBACK_SIDE_EDGES | reason=no side edge pair")
            End If

            Return Nothing
        End If

        ' The dimension runs across the edges. For example, vertical side edges give a horizontal
        ' dimension that measures their X spacing, and horizontal edges give a vertical one.
        Dim dimType = If(sideEdges.Item1.Kind = CurveKind.Vertical,
                         DimensionTypeEnum.kHorizontalDimensionType,
                         DimensionTypeEnum.kVerticalDimensionType)

        ' If the request does not allow this orientation for diameter dimensions, the strategy
        ' gives up. The boundary centerline fallback then runs.
        If Not IsAllowedDiameterDimensionType(req, dimType, "SPOTFACE_DIAMETER FALLBACK_SIDE_EDGES") Then
            Return Nothing
        End If

        ' The midpoint between the two side edges is passed to the placement call together with
        ' the two intents.
        Dim p1 = MidPointBetween(sideEdges.Item1, sideEdges.Item2)

        ' Item1 and Item2 need no null check here, because the pair search only pairs curves that
        ' passed its non-null filter.
        Dim i1 = req.Sheet.CreateGeometryIntent(sideEdges.Item1.Curve)
        Dim i2 = req.Sheet.CreateGeometryIntent(sideEdges.Item2.Curve)

        ' Both edges are attached as geometry intents, and the dimension is checked against the
        ' spot-face diameter within the tolerance from the hole's spot-face diameter parameter.
        Dim result = TryPlaceLinearPointPairByRole(
            req,
            analysis,
            SectionDimensionRole.FeatureDiameter,
            i1,
            i2,
            dimType,
            analysis.SpotFaceDiameter,
            p1,
            "SPOTFACE_DIAMETER FALLBACK_SIDE_EDGES",
            True,
            SafeParamTolerance(req.Hole.SpotFaceDiameter))

        If result IsNot Nothing AndAlso RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY OK | kind=SPOTFACE_DIAMETER | strategy=FALLBACK_SIDE_EDGES")
        End If

        Return result
    End Function

    ''' <summary>
    ''' SPOTFACE_DIAMETER fallback mức B:
    ''' Tìm cặp cạnh bên trước/sau để chứng minh đường kính spot face.
    ''' </summary>
    Private Function FindSpotFaceSideEdgePair(req As SectionHoleDimensionRequest,
                                              analysis As SectionHoleAnalysis) As Tuple(Of CurveInfo, CurveInfo)

        If req Is Nothing Then Return Nothing
        If analysis Is Nothing OrElse analysis.Profile Is Nothing Then Return Nothing
        ' The spot-face depth must also be positive, even though only the diameter is matched. A
        ' face with unknown depth therefore yields no pair for either the diameter fallback or the
        ' depth fallback.
        If analysis.SpotFaceDepth <= 0 OrElse analysis.SpotFaceDiameter <= 0 Then Return Nothing

        Dim candidates = analysis.Profile.LineCurves _
            .Where(Function(c) c IsNot Nothing) _
            .Where(Function(c) c.Kind = If(req.IsHorizontalSection, CurveKind.Horizontal, CurveKind.Vertical)) _
            .Where(Function(c) IsAtRelativeSectionLevel(req, analysis, c)) _
            .ToList()

        ' Pairs are visited in profile order with i < j. The first centred pair whose spacing
        ' matches is returned.
        For i = 0 To candidates.Count - 2
            For j = i + 1 To candidates.Count - 1

                Dim a = candidates(i)
                Dim b = candidates(j)

                If a.Kind <> b.Kind Then Continue For
                If Not PairCenteredOnCurrentHole(req, analysis, a, b) Then Continue For

                ' Sheet spacing is converted to model units through the first edge's Scale. For
                ' example, horizontal edges at sheet Y 3.0 and 7.0 with Scale 0.4 give 4.0 / 0.4 =
                ' 10.0.
                Dim d As Double =
                    If(a.Kind = CurveKind.Vertical,
                       Abs(a.StartPoint.X - b.StartPoint.X) / a.Scale,
                       Abs(a.StartPoint.Y - b.StartPoint.Y) / a.Scale)

                ' The match is judged only by spacing within LENGTH_TOL. The edges' lengths and
                ' the spot-face depth play no part in choosing the pair.
                If IsClose(d, analysis.SpotFaceDiameter, LENGTH_TOL) Then
                    If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                        Log("SPOTFACE SIDE_EDGES OK | depth=" & Fmt(analysis.SpotFaceDepth) &
                            " | diameter=" & Fmt(d) &
                            " | first=" & a.ToLogText() &
                            " | second=" & b.ToLogText())
                    End If

                    Return Tuple.Create(a, b)
                End If
            Next
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("SPOTFACE SIDE_EDGES FAIL | expectedDepth=" & Fmt(analysis.SpotFaceDepth) &
                " | expectedDiameter=" & Fmt(analysis.SpotFaceDiameter) &
                " | candidates=" & candidates.Count.ToString())
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' SPOTFACE_DEPTH fallback mức 2:
    ''' Tìm trực tiếp một đoạn đơn có đúng chiều sâu.
    ''' </summary>
    Private Function FindSpotFaceSingleDepthEdge(req As SectionHoleDimensionRequest,
                                                 analysis As SectionHoleAnalysis) As CurveInfo
        If req Is Nothing Then Return Nothing
        If analysis Is Nothing OrElse analysis.Profile Is Nothing Then Return Nothing
        If analysis.SpotFaceDepth <= 0 OrElse analysis.SpotFaceDiameter <= 0 Then Return Nothing

        ' The orientation follows the section: a horizontal section needs Horizontal curves and
        ' any other section needs Vertical ones.
        Dim expectedKind As CurveKind = If(req.IsHorizontalSection, CurveKind.Horizontal, CurveKind.Vertical)

        Dim depthEdges = analysis.Profile.LineCurves _
            .Where(Function(c) c IsNot Nothing) _
            .Where(Function(c) c.Kind = expectedKind) _
            .Where(Function(c) c.ModelLength > LENGTH_TOL) _
            .Where(Function(c) IsClose(c.ModelLength, analysis.SpotFaceDepth, LENGTH_TOL)) _
            .OrderBy(Function(c) Abs(c.ModelLength - analysis.SpotFaceDepth)) _
            .ToList()

        If depthEdges.Count = 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("SPOTFACE SINGLE_DEPTH_EDGE FAIL | expectedDepth=" & Fmt(analysis.SpotFaceDepth) &
                    " | expectedKind=" & expectedKind.ToString())
            End If

            Return Nothing
        End If

        ' The closest length wins, and equal errors keep profile order. For example, with depth
        ' 2.0, edges of 2.01 and 1.995 give the 1.995 edge.
        Dim selected = depthEdges(0)

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("SPOTFACE SINGLE_DEPTH_EDGE OK | expectedDepth=" & Fmt(analysis.SpotFaceDepth) &
                " | curve=" & selected.ToLogText())
        End If

        Return selected
    End Function

#End Region
End Class
