' Builds section-view hole dimensions one at a time. Each TryPlace…ByRole method checks its inputs
' and picks an anchor point: a curve midpoint, a span midpoint or the profile center. It then
' packs sheet, view, layout, role, create mode, offsets and expected value into a
' SectionDimensionPlacementRequest for the shared _layout object, and returns the CreatedDimension
' from the result. Every request also carries a preferred side and a policy tag; both are worked
' out from the role and from whether the hole is countered or blind-distance. In the single-curve
' and point-pair linear paths, depth roles have their anchor moved onto the hole axis and shifted
' by roughly the sheet radius. The remaining helpers read curve points defensively, classify
' straight curves by axis, measure point pairs in model units, and collect ordered diameter-curve
' candidates that the first-accepted loop tries in turn.
Option Strict On
Option Explicit On

Imports System.Linq
Imports Inventor

Partial Public Class RoboSectionHoleDimensionEngine

#Region "CẤU TRÚC DỮ LIỆU"

#End Region

#Region "PART 4 - primitive / placement truyền role"

    ''' <summary>
    ''' Places a linear dimension on one drawing curve. For depth roles, the anchor and shift are
    ''' first moved onto the hole axis, so the dimension sits inside the hole outline rather than at
    ''' the curve's own midpoint.
    ''' </summary>
    Private Function TryPlaceLinearSingleCurveByRole(req As SectionHoleDimensionRequest,
                                                     analysis As SectionHoleAnalysis,
                                                     role As SectionDimensionRole,
                                                     curve As DrawingCurve,
                                                     expectedValue As Double,
                                                     context As String,
                                                     Optional tolerance As Tolerance = Nothing) As DrawingDimension

        ' Missing request, analysis or curve yields Nothing before any layout work. Unlike the
        ' other placers, expectedValue is not checked for being positive here.
        If req Is Nothing Then Return Nothing
        If analysis Is Nothing Then Return Nothing
        If curve Is Nothing Then Return Nothing

        ' Prefers a point on the curve itself and falls back to the profile center only when no
        ' curve point can be read.
        Dim anchor As Point2d = SafeCurveAnchorPoint(curve)
        If anchor Is Nothing Then
            anchor = GetProfileCenterPoint(analysis.Profile)
        End If

        ' For non-depth roles these two calls leave the anchor as is and return a shift of 0.0, so
        ' the request is built from the raw anchor.
        Dim placementAnchor As Point2d = ResolveDepthPlacementAxisAnchor(req, analysis, role, anchor, context)
        Dim placementShift As Double = ResolveDepthPlacementShift(req, analysis, role, context)
        ' The near offset defaults to 0.5 sheet units; the far offset below stays fixed at 0.75.
        Dim placementOffsetNear As Double = 0.5
        If role = SectionDimensionRole.FeatureDepth Then
            ' A Nothing context is treated as an empty string, and upper-casing makes the marker
            ' match case-insensitive.
            Dim ctx = (If(context, "")).ToUpperInvariant()
            ' Counterbore and spotface depth contexts use a near offset of 1.0 instead of 0.5. For
            ' example, a context "hole cbore_depth" becomes "HOLE CBORE_DEPTH", which matches, so
            ' OffsetNear is 1.0. Countersink depth contexts keep 0.5.
            If ctx.Contains("CBORE_DEPTH") OrElse ctx.Contains("SPOTFACE_DEPTH") OrElse ctx.Contains("COUNTERBORE_DEPTH") Then
                placementOffsetNear = 1.0
            End If
        End If

        Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
            .Sheet = req.Sheet,
            .View = req.View,
            .IsHorizontalSection = req.IsHorizontalSection,
            .Layout = analysis.Layout,
            .Role = role,
            .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
            .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
            .CreateMode = SectionDimensionCreateMode.LinearSingleCurve,
            .AnchorPoint = placementAnchor,
            .ShiftAmount = placementShift,
            .OffsetNear = placementOffsetNear,
            .OffsetFar = 0.75,
            .Curve = curve,
            .ExpectedValue = expectedValue,
            .Tolerance = tolerance,
            .Context = context
        })

        ' The caller receives only the CreatedDimension from the layout result; any other outcome
        ' data is dropped here.
        Return placeResult.CreatedDimension

    End Function


    ''' <summary>
    ''' Same flow as TryPlaceLinearSingleCurveByRole, but in the MinimumLinearSingleCurveRealValue
    ''' mode. It hands the layout MaxDepthFrom3D instead of an expected value, so there is no
    ''' positive-value guard, and the near offset is always 0.5.
    ''' </summary>
    Private Function TryPlaceMinimumLinearSingleCurveByRole(req As SectionHoleDimensionRequest,
                                                            analysis As SectionHoleAnalysis,
                                                            role As SectionDimensionRole,
                                                            curve As DrawingCurve,
                                                            maxDepthFrom3D As Double,
                                                            context As String,
                                                            Optional tolerance As Tolerance = Nothing) As DrawingDimension

        If req Is Nothing Then Return Nothing
        If analysis Is Nothing Then Return Nothing
        If curve Is Nothing Then Return Nothing

        Dim anchor As Point2d = SafeCurveAnchorPoint(curve)
        If anchor Is Nothing Then
            anchor = GetProfileCenterPoint(analysis.Profile)
        End If

        ' The depth axis anchor and shift are computed inline here. They follow the same role
        ' rules as in the single-curve placer.
        Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
            .Sheet = req.Sheet,
            .View = req.View,
            .IsHorizontalSection = req.IsHorizontalSection,
            .Layout = analysis.Layout,
            .Role = role,
            .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
            .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
            .CreateMode = SectionDimensionCreateMode.MinimumLinearSingleCurveRealValue,
            .AnchorPoint = ResolveDepthPlacementAxisAnchor(req, analysis, role, anchor, context),
            .ShiftAmount = ResolveDepthPlacementShift(req, analysis, role, context),
            .OffsetNear = 0.5,
            .OffsetFar = 0.75,
            .Curve = curve,
            .MaxDepthFrom3D = maxDepthFrom3D,
            .Tolerance = tolerance,
            .Context = context
        })

        Return placeResult.CreatedDimension

    End Function


    ''' <summary>
    ''' Builds an angular dimension from two curves by first turning each curve into a sheet
    ''' GeometryIntent. The actual placement is delegated to the intent-based overload.
    ''' </summary>
    Private Function TryPlaceAngularByRole(req As SectionHoleDimensionRequest,
                                           analysis As SectionHoleAnalysis,
                                           role As SectionDimensionRole,
                                           curve1 As DrawingCurve,
                                           curve2 As DrawingCurve,
                                           expectedAngleRad As Double,
                                           context As String) As DrawingDimension

        If req Is Nothing OrElse req.Sheet Is Nothing Then Return Nothing
        If analysis Is Nothing Then Return Nothing
        If curve1 Is Nothing OrElse curve2 Is Nothing Then Return Nothing
        ' A zero or negative expected angle is rejected before any intent is created.
        If expectedAngleRad <= 0 Then Return Nothing

        Dim intent1 As GeometryIntent = Nothing
        Dim intent2 As GeometryIntent = Nothing

        ' Both intents are created inside one Try, so a failure on either curve abandons the whole
        ' angle.
        Try
            intent1 = req.Sheet.CreateGeometryIntent(curve1)
            intent2 = req.Sheet.CreateGeometryIntent(curve2)
        Catch ex As Exception
            ' The failure is logged with the exception type and message, and only when
            ' section-view dimension logging is switched on.
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("ANGULAR INTENT FAIL | context=" & context & " | " & ex.GetType().Name & " | " & ex.Message)
            End If
            Return Nothing
        End Try

        Return TryPlaceAngularByIntentsByRole(req,
                                             analysis,
                                             role,
                                             intent1,
                                             intent2,
                                             expectedAngleRad,
                                             context)

    End Function


    ''' <summary>
    ''' Places an angular dimension from intents the caller already has. The anchor is always the
    ''' profile center, and no offsets, shift or tolerance are passed to the layout.
    ''' </summary>
    Private Function TryPlaceAngularByIntentsByRole(req As SectionHoleDimensionRequest,
                                                    analysis As SectionHoleAnalysis,
                                                    role As SectionDimensionRole,
                                                    intent1 As GeometryIntent,
                                                    intent2 As GeometryIntent,
                                                    expectedAngleRad As Double,
                                                    context As String) As DrawingDimension

        If req Is Nothing OrElse req.Sheet Is Nothing Then Return Nothing
        If analysis Is Nothing Then Return Nothing
        If intent1 Is Nothing OrElse intent2 Is Nothing Then Return Nothing
        If expectedAngleRad <= 0 Then Return Nothing

        ' Angles never use a curve-based or depth-axis anchor; only the profile center is used
        ' here.
        Dim anchor As Point2d = GetProfileCenterPoint(analysis.Profile)

        Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
            .Sheet = req.Sheet,
            .View = req.View,
            .IsHorizontalSection = req.IsHorizontalSection,
            .Layout = analysis.Layout,
            .Role = role,
            .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
            .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
            .CreateMode = SectionDimensionCreateMode.Angular,
            .AnchorPoint = anchor,
            .Intent1 = intent1,
            .Intent2 = intent2,
            .ExpectedAngleRad = expectedAngleRad,
            .Context = context
        })

        Return placeResult.CreatedDimension

    End Function


    ''' <summary>
    ''' Places a linear dimension between two intents in the LinearTwoIntent mode. The anchor is
    ''' used as given, with no depth-axis adjustment, and no ShiftAmount is set on the request.
    ''' </summary>
    Private Function TryPlaceLinearTwoIntentByRole(req As SectionHoleDimensionRequest,
                                                   analysis As SectionHoleAnalysis,
                                                   role As SectionDimensionRole,
                                                   intent1 As GeometryIntent,
                                                   intent2 As GeometryIntent,
                                                   expectedValue As Double,
                                                   anchor As Point2d,
                                                   context As String,
                                                   Optional tolerance As Tolerance = Nothing) As DrawingDimension

        If req Is Nothing OrElse req.Sheet Is Nothing Then Return Nothing
        If analysis Is Nothing Then Return Nothing
        If intent1 Is Nothing OrElse intent2 Is Nothing Then Return Nothing
        ' A zero or negative expected length yields Nothing, so placement never runs for absent
        ' measurements.
        If expectedValue <= 0 Then Return Nothing

        ' A Nothing anchor falls back to the profile center, so callers may pass Nothing when they
        ' have no better point.
        If anchor Is Nothing Then
            anchor = GetProfileCenterPoint(analysis.Profile)
        End If

        Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
            .Sheet = req.Sheet,
            .View = req.View,
            .IsHorizontalSection = req.IsHorizontalSection,
            .Layout = analysis.Layout,
            .Role = role,
            .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
            .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
            .CreateMode = SectionDimensionCreateMode.LinearTwoIntent,
            .AnchorPoint = anchor,
            .OffsetNear = 0.5,
            .OffsetFar = 0.75,
            .Intent1 = intent1,
            .Intent2 = intent2,
            .ExpectedValue = expectedValue,
            .Tolerance = tolerance,
            .Context = context
        })

        Return placeResult.CreatedDimension

    End Function


    ''' <summary>
    ''' Places a diameter dimension on one curve. It uses the curve's own point as anchor, with a
    ''' zero shift, whatever the role.
    ''' </summary>
    Private Function TryPlaceDiameterSingleCurveByRole(req As SectionHoleDimensionRequest,
                                                       analysis As SectionHoleAnalysis,
                                                       role As SectionDimensionRole,
                                                       curve As DrawingCurve,
                                                       expectedValue As Double,
                                                       context As String,
                                                       Optional tolerance As Tolerance = Nothing) As DrawingDimension

        If req Is Nothing OrElse req.Sheet Is Nothing Then Return Nothing
        If analysis Is Nothing OrElse curve Is Nothing Then Return Nothing
        If expectedValue <= 0 Then Return Nothing

        ' Despite its name, this variable is the anchor point, taken from the curve's midpoint,
        ' start point or end point in that order.
        Dim line As Point2d = SafeCurveAnchorPoint(curve)

        If line Is Nothing Then
            line = GetProfileCenterPoint(analysis.Profile)
        End If

        Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
            .Sheet = req.Sheet,
            .View = req.View,
            .IsHorizontalSection = req.IsHorizontalSection,
            .Layout = analysis.Layout,
            .Role = role,
            .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
            .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
            .CreateMode = SectionDimensionCreateMode.DiameterSingleCurve,
            .AnchorPoint = line,
            .ShiftAmount = 0.0,
            .OffsetNear = 0.5,
            .OffsetFar = 0.75,
            .Curve = curve,
            .ExpectedValue = expectedValue,
            .Tolerance = tolerance,
            .Context = context
        })

        Return placeResult.CreatedDimension

    End Function


    ''' <summary>
    ''' Tries each candidate curve in list order and returns the first diameter dimension the layout
    ''' creates. The order of the list therefore decides which curve wins, for example the ordering
    ''' produced by FindStandardHoleDiameterCurveCandidates.
    ''' </summary>
    Private Function TryPlaceFirstAcceptedDiameterCandidate(req As SectionHoleDimensionRequest,
                                                            analysis As SectionHoleAnalysis,
                                                            candidates As List(Of CurveInfo),
                                                            role As SectionDimensionRole,
                                                            expectedDiameter As Double,
                                                            context As String,
                                                            Optional tolerance As Tolerance = Nothing) As DrawingDimension

        If req Is Nothing OrElse analysis Is Nothing Then Return Nothing
        ' An empty or Nothing list, or a non-positive expected diameter, returns Nothing without
        ' logging.
        If candidates Is Nothing OrElse candidates.Count = 0 Then Return Nothing
        If expectedDiameter <= 0 Then Return Nothing

        For i As Integer = 0 To candidates.Count - 1
            Dim info = candidates(i)
            ' Entries without a curve are skipped silently and produce no TRY or REJECTED log
            ' line.
            If info Is Nothing OrElse info.Curve Is Nothing Then Continue For

            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log(context & " EXACT TRY | index=" & i.ToString() &
                    " / " & candidates.Count.ToString() &
                    " | curve=" & info.ToLogText())
            End If

            ' Each attempt gets a context suffix with its index, such as "EXACT_CANDIDATE_2", so
            ' layout logs can be tied back to the candidate.
            Dim d As DrawingDimension = TryPlaceDiameterSingleCurveByRole(req,
                                                                         analysis,
                                                                         role,
                                                                         info.Curve,
                                                                         expectedDiameter,
                                                                         context & " EXACT_CANDIDATE_" & i.ToString(),
                                                                         tolerance)

            ' The first non-Nothing dimension ends the loop, so later candidates are never tried.
            If d IsNot Nothing Then
                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                    Log(context & " EXACT ACCEPTED | index=" & i.ToString() &
                        " | curve=" & info.ToLogText())
                End If
                Return d
            End If

            ' A Nothing result here comes from the placement call; the log labels it as rejected
            ' by Inventor.
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log(context & " EXACT REJECTED_BY_INVENTOR | index=" & i.ToString() &
                    " | curve=" & info.ToLogText())
            End If
        Next

        ' Reached only when no candidate produced a dimension; the logged count includes any
        ' skipped Nothing entries.
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log(context & " EXACT ALL_REJECTED | count=" & candidates.Count.ToString())
        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Dimensions a SpanResult. A span covered by one curve is placed as a single-curve linear
    ''' dimension; otherwise a point-pair dimension is built from the endpoints of its first and
    ''' second curve infos. Neither branch moves the anchor to the hole axis, and both use a zero
    ''' shift.
    ''' </summary>
    Private Function TryPlaceLinearFromSpanByRole(req As SectionHoleDimensionRequest,
                                                  analysis As SectionHoleAnalysis,
                                                  role As SectionDimensionRole,
                                                  span As SpanResult,
                                                  expectedValue As Double,
                                                  context As String,
                                                  applyManualDiameterPrefix As Boolean,
                                                  Optional tolerance As Tolerance = Nothing) As DrawingDimension

        If req Is Nothing OrElse req.Sheet Is Nothing Then Return Nothing
        If analysis Is Nothing OrElse span Is Nothing Then Return Nothing
        If expectedValue <= 0 Then Return Nothing

        ' The anchor starts at the span midpoint and falls back to the profile center when the
        ' midpoint is Nothing.
        Dim anchor As Point2d = MidPointOfSpan(span)

        If anchor Is Nothing Then
            anchor = GetProfileCenterPoint(analysis.Profile)
        End If

        ' For a single-curve span, only span.First is used; span.Second is not read on this
        ' branch.
        If IsSingleCurveExactSpan(span) Then
            If span.First Is Nothing OrElse span.First.Curve Is Nothing Then Return Nothing

            ' The context gains " SINGLE_CURVE" so logs tell this branch apart from the point-pair
            ' one.
            Dim singlePlaceResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
                .Sheet = req.Sheet,
                .View = req.View,
                .IsHorizontalSection = req.IsHorizontalSection,
                .Layout = analysis.Layout,
                .Role = role,
                .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
                .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
                .CreateMode = SectionDimensionCreateMode.LinearSingleCurve,
                .AnchorPoint = anchor,
                .ShiftAmount = 0.0,
                .OffsetNear = 0.5,
                .OffsetFar = 0.75,
                .Curve = span.First.Curve,
                .ExpectedValue = expectedValue,
                .ApplyManualDiameterPrefix = applyManualDiameterPrefix,
                .Tolerance = tolerance,
                .Context = context & " SINGLE_CURVE"
            })

            Return singlePlaceResult.CreatedDimension
        End If

        ' Only a Vertical span gives a vertical dimension; every other span kind, including
        ' horizontal, is measured horizontally.
        Dim dimType As DimensionTypeEnum = If(span.Kind = CurveKind.Vertical,
                                              DimensionTypeEnum.kVerticalDim,
                                              DimensionTypeEnum.kHorizontalDim)

        ' Endpoint intents are created with "_FIRST" and "_SECOND" context suffixes to label their
        ' own diagnostics.
        Dim intent1 As GeometryIntent = CreateEndpointIntent(req.Sheet, span.First, context & "_FIRST")
        Dim intent2 As GeometryIntent = CreateEndpointIntent(req.Sheet, span.Second, context & "_SECOND")

        ' If either endpoint intent is missing, nothing is placed: a point-pair dimension needs
        ' both points.
        If intent1 Is Nothing OrElse intent2 Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log(context & " POINT_PAIR SKIP | reason=null endpoint intent")
            End If
            Return Nothing
        End If

        ' Both branches pass applyManualDiameterPrefix through, so a span measured across a hole
        ' can still be shown with a diameter prefix.
        Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
            .Sheet = req.Sheet,
            .View = req.View,
            .IsHorizontalSection = req.IsHorizontalSection,
            .Layout = analysis.Layout,
            .Role = role,
            .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
            .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
            .CreateMode = SectionDimensionCreateMode.LinearPointPair,
            .AnchorPoint = anchor,
            .ShiftAmount = 0.0,
            .OffsetNear = 0.5,
            .OffsetFar = 0.75,
            .Intent1 = intent1,
            .Intent2 = intent2,
            .DimType = dimType,
            .ExpectedValue = expectedValue,
            .ApplyManualDiameterPrefix = applyManualDiameterPrefix,
            .Tolerance = tolerance,
            .Context = context & " POINT_PAIR"
        })

        Return placeResult.CreatedDimension

    End Function


    ''' <summary>
    ''' Point-pair counterpart of TryPlaceLinearSingleCurveByRole. The caller supplies both intents
    ''' and the axis dimension type, and depth roles get the same hole-axis anchor and radius-based
    ''' shift as in the single-curve placer.
    ''' </summary>
    Private Function TryPlaceLinearPointPairByRole(req As SectionHoleDimensionRequest,
                                                   analysis As SectionHoleAnalysis,
                                                   role As SectionDimensionRole,
                                                   intent1 As GeometryIntent,
                                                   intent2 As GeometryIntent,
                                                   dimType As DimensionTypeEnum,
                                                   expectedValue As Double,
                                                   anchor As Point2d,
                                                   context As String,
                                                   applyManualDiameterPrefix As Boolean,
                                                   Optional tolerance As Tolerance = Nothing) As DrawingDimension

        If req Is Nothing OrElse req.Sheet Is Nothing Then Return Nothing
        If analysis Is Nothing Then Return Nothing
        If intent1 Is Nothing OrElse intent2 Is Nothing Then Return Nothing
        If expectedValue <= 0 Then Return Nothing

        ' The Nothing fallback happens before the depth adjustment, so a depth role can still be
        ' snapped to the axis from the profile center.
        If anchor Is Nothing Then
            anchor = GetProfileCenterPoint(analysis.Profile)
        End If

        ' For a non-depth role, these return the given anchor and a shift of 0.0.
        Dim placementAnchor As Point2d = ResolveDepthPlacementAxisAnchor(req, analysis, role, anchor, context)
        Dim placementShift As Double = ResolveDepthPlacementShift(req, analysis, role, context)

        Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
            .Sheet = req.Sheet,
            .View = req.View,
            .IsHorizontalSection = req.IsHorizontalSection,
            .Layout = analysis.Layout,
            .Role = role,
            .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
            .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
            .CreateMode = SectionDimensionCreateMode.LinearPointPair,
            .AnchorPoint = placementAnchor,
            .ShiftAmount = placementShift,
            .OffsetNear = 0.5,
            .OffsetFar = 0.75,
            .Intent1 = intent1,
            .Intent2 = intent2,
            .DimType = dimType,
            .ExpectedValue = expectedValue,
            .ApplyManualDiameterPrefix = applyManualDiameterPrefix,
            .Tolerance = tolerance,
            .Context = context
        })

        Return placeResult.CreatedDimension

    End Function

#End Region

#Region "PART 4 - Custom hole entry side / placement policy"

    ''' <summary>
    ''' Returns a representative point of a curve: its midpoint, otherwise its start point,
    ''' otherwise its end point. Each property read is in its own Try, so an exception on one falls
    ''' through to the next, and Nothing is returned only when all three fail or are Nothing.
    ''' </summary>
    Private Function SafeCurveAnchorPoint(curve As DrawingCurve) As Point2d

        If curve Is Nothing Then Return Nothing

        Try
            If curve.MidPoint IsNot Nothing Then
                Return curve.MidPoint
            End If
        Catch
        End Try

        Try
            If curve.StartPoint IsNot Nothing Then
                Return curve.StartPoint
            End If
        Catch
        End Try

        Try
            If curve.EndPoint IsNot Nothing Then
                Return curve.EndPoint
            End If
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Chooses the preferred placement side for a role. Regular through holes always get the
    ''' default through side. Blind-distance holes, and most countered roles, follow the entry side.
    ''' On countered through holes, the thread note and main hole diameter go to the side opposite
    ''' the entry.
    ''' </summary>
    Private Function ResolvePreferredSideForRole(req As SectionHoleDimensionRequest,
                                                 analysis As SectionHoleAnalysis,
                                                 role As SectionDimensionRole,
                                                 context As String) As SectionPlacementSide

        ' Without a hole there is nothing to classify, so the layout gets Auto.
        If req Is Nothing OrElse req.Hole Is Nothing Then Return SectionPlacementSide.Auto

        ' PART 4:
        ' DiameterSymbol không còn quyết định mặt đặt.
        Dim entrySide As SectionPlacementSide = SectionPlacementSide.Auto
        Dim entrySource As String = ""

        ' When analysis is Nothing, the entry side stays Auto and is replaced below by the default
        ' through side.
        If analysis IsNot Nothing Then
            entrySide = analysis.EntrySide
            entrySource = analysis.EntrySideSource
        End If


        Dim isCountered As Boolean = IsCounteredHole(req.Hole)
        Dim isBlindDistance As Boolean = IsDistanceExtentHole(req.Hole)

        ' An Auto entry is resolved here so that every later branch, including
        ' OppositePlacementSide, gets a concrete side. The source text records that a fallback was
        ' used.
        If entrySide = SectionPlacementSide.Auto Then
            entrySide = DefaultThroughPlacementSide(req)
            entrySource = "fallback default side"
        End If

        Dim result As SectionPlacementSide = SectionPlacementSide.Auto

        ' Precedence số 2: countered dimension logic overrides entry for counter item roles.
        If isCountered Then
            ' A countered blind-distance hole uses the entry side for every role; the role-based
            ' split applies only to countered through holes.
            If isBlindDistance Then
                result = entrySide
            Else
                Select Case role
                    Case SectionDimensionRole.ThreadDepth,
                         SectionDimensionRole.FeatureDiameter,
                         SectionDimensionRole.FeatureDepth,
                         SectionDimensionRole.BlindDepth,
                         SectionDimensionRole.Angle
                        ' Thread, counter item diameter, counter item depth and countered angle follow entry side.
                        result = entrySide

                    ' For example, with entry Top on a countered through hole, ThreadNote and
                    ' MainHoleDiameter get OppositePlacementSide(Top), while FeatureDepth stays
                    ' Top.
                    Case SectionDimensionRole.ThreadNote,
                         SectionDimensionRole.MainHoleDiameter
                        ' Two countered through main diameters use a "stack to main hole" relationship:
                        ' thread note and main diameter stay on the opposite side from the entry line.
                        result = OppositePlacementSide(entrySide)

                    Case Else
                        result = entrySide
                End Select
            End If
        ElseIf isBlindDistance Then
            ' Precedence số 3: regular blind hole uses entry side.
            result = entrySide

        Else
            ' Precedence số 1: regular through holes use the default through side.
            result = DefaultThroughPlacementSide(req)
        End If

        ' Entry side and entry source are logged even for regular through holes, where they do not
        ' affect the result.
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("PLACEMENT SIDE POLICY | role=" & role.ToString() &
                " | result=" & result.ToString() &
                " | entry=" & entrySide.ToString() &
                " | entrySource=" & entrySource &
                " | countered=" & isCountered.ToString() &
                " | blindDistance=" & isBlindDistance.ToString() &
                " | context=" & context)
        End If

        Return result

    End Function


    ''' <summary>
    ''' Builds the policy tag string sent with each request. The base is "HARD_SIDE", replaced by
    ''' "SOFT_SIDE_THROUGH_NON_COUNTERED" only for thread note and main diameter on plain through
    ''' holes. Any countered stack marker is then appended.
    ''' </summary>
    Private Function ResolvePlacementPolicyTagForRole(req As SectionHoleDimensionRequest,
                                                      analysis As SectionHoleAnalysis,
                                                      role As SectionDimensionRole,
                                                      context As String) As String

        ' Returns an empty tag rather than "HARD_SIDE" when no hole is available.
        If req Is Nothing OrElse req.Hole Is Nothing Then Return ""

        Dim isCountered As Boolean = IsCounteredHole(req.Hole)
        Dim isBlindDistance As Boolean = IsDistanceExtentHole(req.Hole)

        Dim result As String = "HARD_SIDE"

        ' A hole that is neither countered nor blind-distance is a plain through hole. For
        ' example, ThreadNote on such a hole gives "SOFT_SIDE_THROUGH_NON_COUNTERED", with no
        ' suffix, because the stack tag is empty when the hole is not countered.
        If Not isCountered AndAlso Not isBlindDistance Then
            Select Case role
                Case SectionDimensionRole.ThreadNote,
                     SectionDimensionRole.MainHoleDiameter
                    result = "SOFT_SIDE_THROUGH_NON_COUNTERED"
            End Select
        End If

        ' A countersink through hole with role Angle ends up as
        ' "HARD_SIDE;STACK_THROUGH_COUNTERSINK_ANGLE". The leading semicolon in each suffix
        ' separates it from the base tag.
        result &= ResolveCounteredStackPolicyTag(req, role, isCountered, isBlindDistance)

        Return result

    End Function


    ''' <summary>
    ''' Returns a ";STACK_…" suffix for the role/hole combinations that need stacking, and an empty
    ''' string otherwise. The returned markers are: blind countersink feature diameter and angle,
    ''' through countersink angle, and blind counterbore or spotface feature diameter.
    ''' </summary>
    Private Function ResolveCounteredStackPolicyTag(req As SectionHoleDimensionRequest,
                                                    role As SectionDimensionRole,
                                                    isCountered As Boolean,
                                                    isBlindDistance As Boolean) As String

        If req Is Nothing OrElse req.Hole Is Nothing Then Return ""
        ' Non-countered holes never get a stack marker, whatever their hole type.
        If Not isCountered Then Return ""

        ' Reading HoleType is guarded, so an exception from it results in no marker rather than a
        ' failed placement.
        Try
            Select Case req.Hole.HoleType

                Case HoleTypeEnum.kCounterSinkHole
                    If isBlindDistance Then
                        Select Case role
                            Case SectionDimensionRole.FeatureDiameter
                                Return ";STACK_BLIND_COUNTERSINK_FEATURE"
                            Case SectionDimensionRole.Angle
                                Return ";STACK_BLIND_COUNTERSINK_ANGLE"
                        End Select
                    Else
                        Select Case role
                            Case SectionDimensionRole.Angle
                                Return ";STACK_THROUGH_COUNTERSINK_ANGLE"
                        End Select
                    End If

                ' Counterbore and spotface holes share one rule: only a blind-distance hole with
                ' the FeatureDiameter role is tagged. Through versions get no marker.
                Case HoleTypeEnum.kCounterBoreHole,
                     HoleTypeEnum.kSpotFaceHole
                    If isBlindDistance AndAlso role = SectionDimensionRole.FeatureDiameter Then
                        Return ";STACK_BLIND_COUNTERED_FEATURE"
                    End If

            End Select
        Catch
        End Try

        Return ""

    End Function


    ''' <summary>
    ''' Exactly these three roles count as depth roles; only they get the hole-axis anchor and the
    ''' radius-based shift.
    ''' </summary>
    Private Function IsDepthPlacementRole(role As SectionDimensionRole) As Boolean

        Select Case role
            Case SectionDimensionRole.ThreadDepth,
                 SectionDimensionRole.FeatureDepth,
                 SectionDimensionRole.BlindDepth
                Return True

            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Picks the model diameter that decides how far a depth dimension is shifted from the hole
    ''' axis. Each role walks its own fallback chain, and every role ends with hole diameter, then
    ''' feature diameter. It returns 0.0 when none of the candidates is positive.
    ''' </summary>
    Private Function ResolveDepthPlacementDiameterModel(analysis As SectionHoleAnalysis,
                                                        role As SectionDimensionRole,
                                                        context As String) As Double

        If analysis Is Nothing Then Return 0.0

        ' Context markers are matched on an upper-cased copy; a Nothing context matches no marker.
        Dim ctx As String = If(context, "").ToUpperInvariant()

        ' Thread depth tries the major thread diameter first, then the model length of the thread
        ' diameter curve, then the hole and feature diameters.
        If role = SectionDimensionRole.ThreadDepth Then
            Dim majorThread As Double = SafeMajorThreadDiameter(analysis.Hole)
            If majorThread > 0 Then Return majorThread

            If analysis.ThreadCurveDiameter IsNot Nothing Then
                ' The sheet length of the thread curve is converted to model units with the
                ' analysis scale.
                Dim threadLen As Double = SafeCurveModelLength(analysis.ThreadCurveDiameter, analysis.Scale)
                If threadLen > 0 Then Return threadLen
            End If

            If analysis.HoleDiameter > 0 Then
                Return analysis.HoleDiameter
            End If

            If analysis.FeatureDiameter > 0 Then
                Return analysis.FeatureDiameter
            End If
        End If

        ' Feature depth picks the diameter of the feature named in the context. For example,
        ' context "CSINK_DEPTH" with CSinkDiameter 1.2 returns 1.2; if CSinkDiameter were 0, the
        ' feature diameter would be used instead.
        If role = SectionDimensionRole.FeatureDepth Then
            If ctx.Contains("CBORE_DEPTH") AndAlso analysis.CBoreDiameter > 0 Then
                Return analysis.CBoreDiameter
            End If
            If ctx.Contains("SPOTFACE_DEPTH") AndAlso analysis.SpotFaceDiameter > 0 Then
                Return analysis.SpotFaceDiameter
            End If
            If ctx.Contains("CSINK") AndAlso analysis.CSinkDiameter > 0 Then
                Return analysis.CSinkDiameter
            End If
            If analysis.FeatureDiameter > 0 Then
                Return analysis.FeatureDiameter
            End If
            If analysis.HoleDiameter > 0 Then
                Return analysis.HoleDiameter
            End If
        End If

        ' Reached by BlindDepth, and by the other depth roles when their chains found nothing
        ' positive.
        If analysis.HoleDiameter > 0 Then Return analysis.HoleDiameter
        If analysis.FeatureDiameter > 0 Then Return analysis.FeatureDiameter

        Return 0.0

    End Function

    ''' <summary>
    ''' Returns how far a depth dimension is shifted, in sheet units: 0.0 for non-depth roles, 0.5
    ''' when no diameter or request is available, and otherwise the sheet radius minus a 0.1 gap,
    ''' with a floor of 0.05.
    ''' </summary>
    Private Function ResolveDepthPlacementShift(req As SectionHoleDimensionRequest,
                                                analysis As SectionHoleAnalysis,
                                                role As SectionDimensionRole,
                                                context As String) As Double

        If Not IsDepthPlacementRole(role) Then Return 0.0
        If req Is Nothing Then Return 0.5

        Dim modelDiameter As Double = ResolveDepthPlacementDiameterModel(analysis, role, context)
        If modelDiameter <= 0 Then Return 0.5

        ' A non-positive request scale is treated as 1.0 so the radius cannot come out negative or
        ' zero from the scale alone.
        Dim sheetScale As Double = req.Scale
        If sheetScale <= 0 Then sheetScale = 1.0

        ' Worked example: model diameter 1.0 at scale 0.5 gives radius 0.25 and shift 0.15. A
        ' diameter of 0.2 at scale 1.0 gives 0.1 − 0.1 = 0, which is raised to the floor of 0.05.
        Dim radiusSheet As Double = modelDiameter * sheetScale / 2.0
        Dim gapSheet As Double = 0.1

        Return Math.Max(0.05, radiusSheet - gapSheet)

    End Function


    ''' <summary>
    ''' Moves a depth dimension's anchor onto the hole axis while keeping its other coordinate.
    ''' Other roles, and cases where no axis coordinate is available, keep the base anchor.
    ''' </summary>
    Private Function ResolveDepthPlacementAxisAnchor(req As SectionHoleDimensionRequest,
                                                     analysis As SectionHoleAnalysis,
                                                     role As SectionDimensionRole,
                                                     baseAnchor As Point2d,
                                                     context As String) As Point2d

        If baseAnchor Is Nothing Then Return Nothing
        If Not IsDepthPlacementRole(role) Then Return baseAnchor

        Dim modelDiameter As Double = ResolveDepthPlacementDiameterModel(analysis, role, context)
        ' The axis coordinate comes from CurrentHoleAxisCoord, which is given the role's model
        ' diameter; NaN means no axis could be found.
        Dim axisCoord As Double = CurrentHoleAxisCoord(req, analysis, modelDiameter)

        If Double.IsNaN(axisCoord) Then Return baseAnchor

        ' In a horizontal section the axis coordinate replaces X and Y is kept. For example, base
        ' (3, 7) with axis 5 becomes (5, 7); in other sections it becomes (3, 5).
        If req IsNot Nothing AndAlso req.IsHorizontalSection Then
            Return _inventor.TransientGeometry.CreatePoint2d(axisCoord, baseAnchor.Y)
        End If

        Return _inventor.TransientGeometry.CreatePoint2d(baseAnchor.X, axisCoord)

    End Function


    ''' <summary>
    ''' Classifies a straight curve as vertical or horizontal by its endpoint deltas against
    ''' AXIS_TOL. It returns False, leaving dimType untouched, when both deltas are within tolerance
    ''' or both exceed it.
    ''' </summary>
    Private Function TryGetAxisDimensionType(curve As DrawingCurve,
                                             ByRef dimType As DimensionTypeEnum) As Boolean

        If curve Is Nothing OrElse curve.StartPoint Is Nothing OrElse curve.EndPoint Is Nothing Then Return False

        Dim dx As Double = Math.Abs(curve.EndPoint.X - curve.StartPoint.X)
        Dim dy As Double = Math.Abs(curve.EndPoint.Y - curve.StartPoint.Y)

        ' A curve counts as vertical only if its X change stays within tolerance while its Y
        ' change exceeds it; the horizontal test mirrors this.
        If dx <= AXIS_TOL AndAlso dy > AXIS_TOL Then
            dimType = DimensionTypeEnum.kVerticalDim
            Return True
        ElseIf dy <= AXIS_TOL AndAlso dx > AXIS_TOL Then
            dimType = DimensionTypeEnum.kHorizontalDim
            Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' Converts the sheet distance between two points into a model distance along one axis. Only Y
    ''' is compared for a vertical dimension; X is compared for every other dimension type.
    ''' </summary>
    Private Function PointPairModelDistanceByDimensionType(p1 As Point2d,
                                                           p2 As Point2d,
                                                           dimType As DimensionTypeEnum,
                                                           scale As Double) As Double

        If p1 Is Nothing OrElse p2 Is Nothing Then Return 0.0
        ' Scale values with magnitude up to 1e-7 return 0.0 instead of dividing.
        If Math.Abs(scale) <= 0.0000001 Then Return 0.0

        If dimType = DimensionTypeEnum.kVerticalDim Then
            ' Example: points (2, 3) and (5, 4.5), vertical, scale 0.5 give |3 − 4.5| / 0.5 = 3.
            Return Math.Abs(p1.Y - p2.Y) / scale
        End If

        Return Math.Abs(p1.X - p2.X) / scale

    End Function

    ''' <summary>
    ''' Same midpoint, then start, then end order as SafeCurveAnchorPoint, with each read guarded on
    ''' its own.
    ''' </summary>
    Private Function SafeCurvePointForIntent(curve As DrawingCurve) As Point2d
        If curve Is Nothing Then Return Nothing

        Try
            If curve.MidPoint IsNot Nothing Then Return curve.MidPoint
        Catch
        End Try

        Try
            If curve.StartPoint IsNot Nothing Then Return curve.StartPoint
        Catch
        End Try

        Try
            If curve.EndPoint IsNot Nothing Then Return curve.EndPoint
        Catch
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Collects line curves in the profile that could carry the hole diameter: curves running in
    ''' the diameter direction, lying on the hole axis, and accepted by
    ''' span_curve_crosses_hole_diameter. They are ordered by SheetMin, then by sheet length.
    ''' </summary>
    Private Function FindStandardHoleDiameterCurveCandidates(req As SectionHoleDimensionRequest,
                                                             analysis As SectionHoleAnalysis,
                                                             label As String) As List(Of CurveInfo)

        ' The list is created up front so every early exit returns an empty list, never Nothing.
        Dim results As New List(Of CurveInfo)

        If req Is Nothing OrElse analysis Is Nothing Then Return results
        If analysis.Profile Is Nothing Then Return results
        ' A non-positive hole diameter means there is no diameter to match, so no candidates are
        ' searched.
        If analysis.HoleDiameter <= 0 Then Return results

        ' In a horizontal section the diameter is measured across horizontal curves, otherwise
        ' across vertical ones.
        Dim diameterCurveKind As CurveKind = If(req.IsHorizontalSection,
                                                CurveKind.Horizontal,
                                                CurveKind.Vertical)

        ' A model diameter of 0.0 is passed, so the axis coordinate is found without a diameter
        ' hint.
        Dim holeAxisCoord As Double = CurrentHoleAxisCoord(req, analysis, 0.0)

        Dim candidates = analysis.Profile.LineCurves

        ' The ascending SheetMin order, with ties broken by shorter sheet length, sets the order
        ' in which TryPlaceFirstAcceptedDiameterCandidate tries these curves.
        results = candidates _
            .Where(Function(q) q IsNot Nothing AndAlso q.Curve IsNot Nothing) _
            .Where(Function(q) q.Kind = diameterCurveKind) _
            .Where(Function(q) IsCurveOnHoleAxis(q, holeAxisCoord)) _
            .Where(Function(q) span_curve_crosses_hole_diameter(q, analysis, req)) _
            .OrderBy(Function(q) q.SheetMin) _
            .ThenBy(Function(q) SafeCurveSheetLength(q.Curve)) _
            .ToList()

        ' An empty result is logged with the expected diameter and required curve kind, then
        ' returned as an empty list.
        If results.Count = 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("HOLE_DIAMETER EXACT CANDIDATES FAIL | label=" & label &
                    " | reason=no diameter-direction curve" &
                    " | expected=" & Fmt(analysis.HoleDiameter) &
                    " | requiredKind=" & diameterCurveKind.ToString())
            End If
            Return results
        End If

        ' Every candidate is logged with its index so these lines can be matched with the
        ' per-index TRY and ACCEPTED lines of the placement loop.
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("HOLE_DIAMETER EXACT CANDIDATES | label=" & label &
                " | count=" & results.Count.ToString() &
                " | expected=" & Fmt(analysis.HoleDiameter) &
                " | requiredKind=" & diameterCurveKind.ToString())

            For i As Integer = 0 To results.Count - 1
                Log("HOLE_DIAMETER EXACT CANDIDATE | label=" & label &
                    " | index=" & i.ToString() &
                    " | curve=" & results(i).ToLogText())
            Next
        End If

        Return results

    End Function

#End Region

End Class
