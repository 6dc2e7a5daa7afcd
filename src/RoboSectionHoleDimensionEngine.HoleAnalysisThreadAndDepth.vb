Imports Inventor

Partial Public Class RoboSectionHoleDimensionEngine

#Region "Buckets"

    ''' <summary>
    ''' Splits the hole curves of a view into one bucket per hole instance: curves of the same hole
    ''' owner that touch or lie on one axis band join (SeedsBelongToSameSpatialInstance, taken
    ''' transitively). Buckets come ordered by hole priority, then along the section, then by the
    ''' first curve's index. Curves mapped to no hole are left out.
    ''' </summary>
    Private Function BuildSectionHoleCurveBuckets(
        oCurves As HashSet(Of DrawingCurve),
        isHorizontal As Boolean,
        scale As Double,
        curveToHoleMap As Dictionary(Of DrawingCurve, HoleFeature),
        curveToPatternMap As Dictionary(Of DrawingCurve, HoleFeature)) As List(Of SectionHoleCurveBucket)

        Dim buckets As New List(Of SectionHoleCurveBucket)()
        If oCurves Is Nothing Then Return buckets

        Dim seeds As New List(Of SectionHoleCurveSeed)()
        Dim index As Integer = 0

        For Each curve In oCurves
            Dim originalIndex As Integer = index
            index += 1

            Dim hole As HoleFeature = GetMappedHole(curve, curveToHoleMap, curveToPatternMap)
            If hole Is Nothing Then Continue For

            Dim info As CurveInfo = CurveInfo.FromCurve(curve, scale)
            If info Is Nothing Then Continue For

            seeds.Add(New SectionHoleCurveSeed With {
                .Curve = curve,
                .Hole = hole,
                .OwnerKey = GetHoleOwnerKey(hole),
                .Info = info,
                .OriginalIndex = originalIndex,
                .IsPrimaryDiameterCandidate = IsPrimaryDiameterSeed(hole, info, isHorizontal),
                .IsSideWallFallbackCandidate = IsDiameterSideWallRemnantCandidate(curve, hole, scale, isHorizontal)
            })
        Next

        ' Union-find over the seeds. Curves without endpoints (arcs) cannot be placed, so they
        ' join the first instance of their owner afterwards.
        Dim parent(seeds.Count - 1) As Integer
        For i As Integer = 0 To seeds.Count - 1
            parent(i) = i
        Next

        Dim findRoot As Func(Of Integer, Integer) =
            Function(k)
                While parent(k) <> k
                    parent(k) = parent(parent(k))
                    k = parent(k)
                End While
                Return k
            End Function

        For i As Integer = 0 To seeds.Count - 1
            If seeds(i).Info.StartPoint Is Nothing Then Continue For
            For j As Integer = i + 1 To seeds.Count - 1
                If seeds(j).Info.StartPoint Is Nothing Then Continue For
                If SeedsBelongToSameSpatialInstance(seeds(i), seeds(j), isHorizontal, scale) Then
                    Dim ri = findRoot(i), rj = findRoot(j)
                    If ri <> rj Then parent(Math.Max(ri, rj)) = Math.Min(ri, rj)
                End If
            Next
        Next

        Dim components As New Dictionary(Of Integer, List(Of SectionHoleCurveSeed))()
        Dim componentOrder As New List(Of Integer)()
        Dim pointless As New List(Of SectionHoleCurveSeed)()

        For i As Integer = 0 To seeds.Count - 1
            If seeds(i).Info.StartPoint Is Nothing Then
                pointless.Add(seeds(i))
                Continue For
            End If
            Dim root = findRoot(i)
            If Not components.ContainsKey(root) Then
                components(root) = New List(Of SectionHoleCurveSeed)()
                componentOrder.Add(root)
            End If
            components(root).Add(seeds(i))
        Next

        For Each s In pointless
            Dim owner = s.OwnerKey
            Dim target = componentOrder.Select(Function(r) components(r)).
                FirstOrDefault(Function(c) String.Equals(c(0).OwnerKey, owner, StringComparison.OrdinalIgnoreCase))
            If target Is Nothing Then
                target = New List(Of SectionHoleCurveSeed)()
                components(-1 - componentOrder.Count) = target
                componentOrder.Add(-1 - componentOrder.Count)
            End If
            target.Add(s)
        Next

        ' Instances of one owner are numbered from 1 in the order their first curve came.
        Dim instanceByOwner As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each root In componentOrder.OrderBy(Function(r) components(r).Min(Function(s) s.OriginalIndex))
            Dim component = components(root)
            Dim owner = component(0).OwnerKey
            Dim n As Integer = 0
            instanceByOwner.TryGetValue(owner, n)
            n += 1
            instanceByOwner(owner) = n

            Dim bucket = CreateBucketFromComponent(component, n)
            If bucket IsNot Nothing Then buckets.Add(bucket)
        Next

        Return buckets _
            .OrderBy(Function(b) b.HolePriority) _
            .ThenBy(Function(b) BucketSpatialSortCoord(b, isHorizontal)) _
            .ThenBy(Function(b) b.OriginalIndex) _
            .ToList()
    End Function

#End Region

#Region "Analysis"

    ''' <summary>
    ''' Reads the hole's sizes from its feature and finds, among its curves in this view, the ones
    ''' that carry them: the thread line, the depth curves of the counter feature (the cone flanks
    ''' for a countersink), the thread depth lines and the lead-in before the thread.
    ''' </summary>
    Private Function AnalyzeHoleGeometry(req As SectionHoleDimensionRequest) As SectionHoleAnalysis
        Dim a As New SectionHoleAnalysis()
        If req Is Nothing Then Return a

        a.Hole = req.Hole
        a.Scale = req.Scale
        a.IsHorizontal = req.IsHorizontalSection
        a.GroupCurves = req.CurveGroup

        ' The bucket's own curves are the hole instance; without them every curve mapped to the
        ' hole in the view is taken.
        If req.CurveGroup IsNot Nothing AndAlso req.CurveGroup.Count > 0 Then
            a.HoleCurves.AddRange(req.CurveGroup.Where(Function(c) c IsNot Nothing))
        Else
            a.HoleCurves = CollectCurvesForHole(req.AllCurves, req.Hole, req.CurveToHoleMap, req.CurveToPatternMap)
        End If

        a.Profile = BuildProfile(a.HoleCurves, req.Scale)

        Dim measured = a.HoleCurves.
            Select(Function(c) New With {.Curve = c, .Length = SafeCurveModelLength(c, req.Scale)}).
            Where(Function(x) x.Length > 0).
            OrderBy(Function(x) x.Length).
            ToList()
        If measured.Count > 0 Then
            a.ShortestCurve = measured.First().Curve
            a.LongestCurve = measured.Last().Curve
        End If

        Dim hole As HoleFeature = req.Hole
        a.HoleDiameter = GetHoleDiameter(hole)

        Select Case hole.HoleType
            Case HoleTypeEnum.kCounterBoreHole
                a.CBoreDiameter = SafeParamValue(hole.CBoreDiameter)
                a.CBoreDepth = SafeParamValue(hole.CBoreDepth)
                a.FeatureDiameter = a.CBoreDiameter
                a.FeatureDepth = a.CBoreDepth
            Case HoleTypeEnum.kSpotFaceHole
                a.SpotFaceDiameter = SafeParamValue(hole.SpotFaceDiameter)
                a.SpotFaceDepth = SafeParamValue(hole.SpotFaceDepth)
                a.FeatureDiameter = a.SpotFaceDiameter
                a.FeatureDepth = a.SpotFaceDepth
            Case HoleTypeEnum.kCounterSinkHole
                a.CSinkDiameter = SafeParamValue(hole.CSinkDiameter)
                a.CSinkAngleRad = SafeParamValue(hole.CSinkAngle)
                a.FeatureDiameter = a.CSinkDiameter
                a.FeatureDepth = CalculateConeHeight(a.CSinkDiameter, a.HoleDiameter, a.CSinkAngleRad)
        End Select

        Dim isTapped As Boolean = False
        Try
            isTapped = CBool(hole.Tapped)
        Catch
        End Try

        If isTapped Then
            a.ThreadCurveDiameter = FindCurveByModelLength(a.HoleCurves, SafeMajorThreadDiameter(hole), req.Scale)
        End If

        ' Depth curves: the counter feature's walls, or for a countersink its two cone flanks.
        ' Lines across the hole (its rims seen edge-on) are never depth curves.
        Dim depthLength As Double = a.FeatureDepth
        If hole.HoleType = HoleTypeEnum.kCounterSinkHole Then
            depthLength = CalculateConeLongest(a.CSinkDiameter, a.HoleDiameter, a.CSinkAngleRad)
        End If
        If depthLength > 0 Then
            For Each c In AlongAxisCurves(req, a)
                If IsClose(SafeCurveModelLength(c, req.Scale), depthLength, LENGTH_TOL) Then a.DepthCurves.Add(c)
            Next
        End If

        If isTapped Then
            a.ThreadDepthExpected = SafeThreadDepth(hole)
            a.ThreadLeadInDepth = GetThreadLeadInDepth(req, a)
            a.ThreadVisibleDepth = a.ThreadLeadInDepth + a.ThreadDepthExpected

            If a.ThreadDepthExpected > 0 Then
                For Each c In AlongAxisCurves(req, a)
                    If IsClose(SafeCurveModelLength(c, req.Scale), a.ThreadDepthExpected, LENGTH_TOL) Then a.DepthThread.Add(c)
                Next
                ' The thread line nearest the thread diameter line belongs to this thread.
                a.ThreadDepthCurve = FindNearestCurveByLength(a.DepthThread, a.ThreadDepthExpected, req.Scale, a.ThreadCurveDiameter)
            End If

            a.ThreadLeadInCurve = FindThreadLeadInCurve(req, a, a.ThreadLeadInDepth)
        End If

        a.AnchorCurve = If(a.ThreadCurveDiameter, If(a.DepthCurves.FirstOrDefault(), a.LongestCurve))

        Dim source As String = ""
        a.EntrySide = ResolveHoleEntrySide(req, a, source)
        a.EntrySideSource = source

        a.Layout = BuildLayoutInfo(req, a)

        LogAnalysis(req, a)

        Return a
    End Function

    ''' <summary>
    ''' The hole's curves that do not run in the diameter direction: walls along the axis, cone
    ''' flanks and arcs.
    ''' </summary>
    Private Function AlongAxisCurves(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As List(Of DrawingCurve)
        Dim acrossKind As CurveKind = RequiredDiameterKind(req)
        Return analysis.HoleCurves.Where(Function(c)
                                             Dim info = CurveInfo.FromCurve(c, req.Scale)
                                             Return info IsNot Nothing AndAlso info.Kind <> acrossKind
                                         End Function).ToList()
    End Function

    Private Function BuildLayoutInfo(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As SectionDimensionLayoutInfo
        Dim info As New SectionDimensionLayoutInfo With {
            .HoleKey = req.GroupKeyText,
            .AxisCoord = CurrentHoleAxisCoord(req, analysis, analysis.FeatureDiameter)
        }

        Dim minX, maxX, minY, maxY As Double
        If TryGetProfileBounds(analysis, minX, maxX, minY, maxY) Then
            Dim box As Box2d = _inventor.TransientGeometry.CreateBox2d()
            box.MinPoint = _inventor.TransientGeometry.CreatePoint2d(minX, minY)
            box.MaxPoint = _inventor.TransientGeometry.CreatePoint2d(maxX, maxY)
            info.ProfileBox = box
        End If

        Return info
    End Function

    ''' <summary>
    ''' A curve is at the current hole's level when it reaches into the window of the hole's widest
    ''' diameter around the hole axis, so edges of a neighbouring hole are left out.
    ''' </summary>
    Private Function IsAtRelativeSectionLevel(req As SectionHoleDimensionRequest,
                                              analysis As SectionHoleAnalysis,
                                              info As CurveInfo) As Boolean
        If req Is Nothing OrElse analysis Is Nothing OrElse info Is Nothing Then Return False

        Dim widest As Double = Math.Max(analysis.FeatureDiameter,
                               Math.Max(analysis.CBoreDiameter,
                               Math.Max(analysis.SpotFaceDiameter, analysis.HoleDiameter)))

        Return CurveInfoTouchesCurrentHoleWindow(req, analysis, info, widest)
    End Function

    ''' <summary>
    ''' The hole axis passes through the curve: its extent along its own direction contains the axis
    ''' coordinate (within AXIS_TOL). An unknown axis accepts every curve.
    ''' </summary>
    Private Function IsCurveOnHoleAxis(info As CurveInfo, holeAxisCoord As Double) As Boolean
        If info Is Nothing OrElse info.StartPoint Is Nothing OrElse info.EndPoint Is Nothing Then Return False
        If Double.IsNaN(holeAxisCoord) Then Return True

        Dim horizontal As Boolean = info.Kind <> CurveKind.Vertical
        Return holeAxisCoord >= MinAxis(info, horizontal) - AXIS_TOL AndAlso
               holeAxisCoord <= MaxAxis(info, horizontal) + AXIS_TOL
    End Function

    ''' <summary>
    ''' The curve spans the whole hole diameter: its model length is the hole diameter and its middle
    ''' lies on the hole axis.
    ''' </summary>
    Private Function span_curve_crosses_hole_diameter(info As CurveInfo,
                                                     analysis As SectionHoleAnalysis,
                                                     req As SectionHoleDimensionRequest) As Boolean
        If info Is Nothing OrElse analysis Is Nothing OrElse req Is Nothing Then Return False
        If Not IsClose(info.ModelLength, analysis.HoleDiameter, LENGTH_TOL) Then Return False

        Dim axis As Double = CurrentHoleAxisCoord(req, analysis, 0.0)
        If Double.IsNaN(axis) Then Return True

        Dim mid As Double = CurveInfoAxisCoord(req, info)
        Return Not Double.IsNaN(mid) AndAlso Math.Abs(mid - axis) <= Math.Max(0.03, LENGTH_TOL * req.Scale)
    End Function

    ''' <summary>
    ''' The spot face's carrier, found as FindCounterBoreMinimumDepthCarrier finds the counterbore's.
    ''' </summary>
    Private Function FindSpotFaceMinimumDepthCarrier(req As SectionHoleDimensionRequest,
                                                     analysis As SectionHoleAnalysis) As CurveInfo
        If analysis Is Nothing Then Return Nothing
        Return FindMinimumDepthCarrier(req, analysis, analysis.SpotFaceDiameter, "SPOTFACE", "spotDia")
    End Function

#End Region

#Region "Thread, main diameter and blind depth"

    Private Function IsTappedHole(hole As HoleFeature) As Boolean
        Try
            Return hole IsNot Nothing AndAlso CBool(hole.Tapped) AndAlso hole.TapInfo IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A tapped hole gets its thread note on the thread line of the section (the major diameter),
    ''' or on the line of the hole diameter when no thread line is drawn.
    ''' </summary>
    Private Function TryAddThreadNote(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As Integer
        If req Is Nothing OrElse analysis Is Nothing OrElse Not IsTappedHole(req.Hole) Then Return 0

        Dim curve As DrawingCurve = analysis.ThreadCurveDiameter
        If curve Is Nothing Then curve = FindCurveByModelLength(analysis.HoleCurves, analysis.HoleDiameter, req.Scale)

        If curve Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY FAIL | kind=THREAD_NOTE | reason=no thread curve")
            Return 0
        End If

        Dim anchor As Point2d = SafeCurveAnchorPoint(curve)
        If anchor Is Nothing Then anchor = GetProfileCenterPoint(analysis.Profile)

        Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
            .Sheet = req.Sheet,
            .View = req.View,
            .IsHorizontalSection = req.IsHorizontalSection,
            .Layout = analysis.Layout,
            .Role = SectionDimensionRole.ThreadNote,
            .PreferredSide = ResolvePreferredSideForRole(req, analysis, SectionDimensionRole.ThreadNote, "THREAD_NOTE"),
            .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, SectionDimensionRole.ThreadNote, "THREAD_NOTE"),
            .CreateMode = SectionDimensionCreateMode.HoleThreadNote,
            .AnchorPoint = anchor,
            .ShiftAmount = 0.0,
            .OffsetNear = 0.5,
            .OffsetFar = 0.75,
            .Curve = curve,
            .Context = "THREAD_NOTE"
        })

        Return If(placeResult.CreatedDimension Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' A blind thread gets its depth on the thread line of that length nearest the thread diameter,
    ''' then on any other thread line of that length. A thread through the whole hole gets none.
    ''' </summary>
    Private Function TryAddThreadDepth(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As Integer
        If req Is Nothing OrElse analysis Is Nothing OrElse Not IsTappedHole(req.Hole) Then Return 0

        Dim fullDepth As Object = TryGetObjectProperty(req.Hole.TapInfo, "FullThreadDepth")
        If fullDepth IsNot Nothing AndAlso CBool(fullDepth) Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY SKIP | kind=THREAD_DEPTH | reason=full thread depth")
            Return 0
        End If

        If analysis.ThreadDepthExpected <= 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY FAIL | kind=THREAD_DEPTH | reason=missing thread depth")
            Return 0
        End If

        Dim tolerance As Tolerance = SafeParamTolerance(TryCast(TryGetObjectProperty(req.Hole.TapInfo, "ThreadDepth"), Parameter))

        Dim ordered As New List(Of DrawingCurve)
        If analysis.ThreadDepthCurve IsNot Nothing Then ordered.Add(analysis.ThreadDepthCurve)
        ordered.AddRange(analysis.DepthThread.Where(Function(c) c IsNot Nothing AndAlso Not ordered.Contains(c)))

        For Each curve In ordered
            Dim [dim] = TryPlaceLinearSingleCurveByRole(req, analysis, SectionDimensionRole.ThreadDepth, curve,
                                                        analysis.ThreadDepthExpected, "THREAD_DEPTH STANDARD_EXACT", tolerance)
            If [dim] IsNot Nothing Then Return 1
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY FAIL | kind=THREAD_DEPTH | expected=" & Fmt(analysis.ThreadDepthExpected) &
                " | candidates=" & ordered.Count.ToString())
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The main hole diameter: first a line across the hole on its axis, then a diameter drawn as
    ''' several collinear pieces, last a side wall measured to the axis centerline.
    ''' </summary>
    Private Function TryAddMainHoleDiameter(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As Integer
        If req Is Nothing OrElse req.Hole Is Nothing OrElse analysis Is Nothing OrElse analysis.HoleDiameter <= 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY FAIL | kind=HOLE_DIAMETER | reason=missing HoleDiameter")
            Return 0
        End If

        Dim tolerance As Tolerance = SafeParamTolerance(req.Hole.HoleDiameter)

        Dim [dim] As DrawingDimension = TryPlaceFirstAcceptedDiameterCandidate(
            req, analysis,
            FindStandardHoleDiameterCurveCandidates(req, analysis, "HOLE_DIAMETER"),
            SectionDimensionRole.MainHoleDiameter,
            analysis.HoleDiameter,
            "HOLE_DIAMETER",
            tolerance)

        If [dim] Is Nothing Then
            Dim span = FindMergedDiameterSpan(req, analysis.Profile, analysis.HoleDiameter, "HOLE_DIAMETER FALLBACK_MERGED_CHAIN")
            If span IsNot Nothing Then
                [dim] = TryPlaceLinearFromSpanByRole(req, analysis, SectionDimensionRole.MainHoleDiameter, span,
                                                     analysis.HoleDiameter, "HOLE_DIAMETER FALLBACK_MERGED_CHAIN", True, tolerance)
            End If
        End If

        If [dim] Is Nothing Then
            [dim] = TryAddDiameterFromSideWallCenterlineFallback(req, analysis, analysis.HoleDiameter, tolerance,
                                                                 "HOLE_DIAMETER FALLBACK_BOUNDARY_CENTERLINE")
        End If

        Return If([dim] Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' Only a hole with a distance extent is blind. Its depth goes on the hole wall of that length;
    ''' behind a counterbore, spot face or countersink the wall is shorter by the lead-in, and the
    ''' depth is then measured from the lead-in's far end to the wall's far end.
    ''' </summary>
    Private Function TryAddMainHoleBlindDepth(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As Integer
        If req Is Nothing OrElse req.Hole Is Nothing OrElse analysis Is Nothing Then Return 0

        Dim depth As Double = SafeDistanceExtentDepth(req.Hole)
        If depth <= 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY SKIP | kind=BLIND_DEPTH | reason=not a distance extent")
            Return 0
        End If

        Dim tolerance As Tolerance = Nothing
        Try
            tolerance = SafeParamTolerance(TryCast(TryGetObjectProperty(req.Hole.Extent, "Distance"), Parameter))
        Catch
        End Try

        Dim wall As DrawingCurve = FindNearestCurveByLength(AlongAxisCurves(req, analysis), depth, req.Scale, analysis.AnchorCurve)
        If wall IsNot Nothing Then
            Dim [dim] = TryPlaceLinearSingleCurveByRole(req, analysis, SectionDimensionRole.BlindDepth, wall, depth,
                                                        "MAIN_BLIND_DEPTH STANDARD_EXACT", tolerance)
            If [dim] IsNot Nothing Then Return 1
        End If

        Dim leadIn As Double = GetThreadLeadInDepth(req, analysis)
        If leadIn <= 0 OrElse leadIn >= depth Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY FAIL | kind=BLIND_DEPTH | expected=" & Fmt(depth))
            Return 0
        End If

        Dim leadInCurve As DrawingCurve = FindThreadLeadInCurve(req, analysis, leadIn)
        If leadInCurve Is Nothing Then Return 0

        For Each candidate In AlongAxisCurves(req, analysis)
            If candidate Is Nothing OrElse Object.ReferenceEquals(candidate, leadInCurve) Then Continue For
            If Not IsClose(SafeCurveModelLength(candidate, req.Scale), depth - leadIn, LENGTH_TOL) Then Continue For
            If Not HasCommonPoint(candidate, leadInCurve) Then Continue For

            Dim dimType As DimensionTypeEnum
            If Not TryGetAxisDimensionType(candidate, dimType) Then Continue For

            ' The far ends are the ones the two curves do not share.
            Dim leadFar As Point2d = If(Distance2d(leadInCurve.StartPoint, candidate.StartPoint) < 0.001 OrElse
                                        Distance2d(leadInCurve.StartPoint, candidate.EndPoint) < 0.001,
                                        leadInCurve.EndPoint, leadInCurve.StartPoint)
            Dim wallFar As Point2d = If(Distance2d(candidate.StartPoint, leadInCurve.StartPoint) < 0.001 OrElse
                                        Distance2d(candidate.StartPoint, leadInCurve.EndPoint) < 0.001,
                                        candidate.EndPoint, candidate.StartPoint)

            If Not IsClose(PointPairModelDistanceByDimensionType(leadFar, wallFar, dimType, req.Scale), depth, LENGTH_TOL) Then Continue For

            Dim intent1 As GeometryIntent = req.Sheet.CreateGeometryIntent(leadInCurve, leadFar)
            Dim intent2 As GeometryIntent = req.Sheet.CreateGeometryIntent(candidate, wallFar)

            Dim [dim] = TryPlaceLinearPointPairByRole(req, analysis, SectionDimensionRole.BlindDepth, intent1, intent2, dimType,
                                                      depth, SafeCurveAnchorPoint(candidate), "MAIN_BLIND_DEPTH LEAD_IN_CHAIN", False, tolerance)
            If [dim] IsNot Nothing Then Return 1
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY FAIL | kind=BLIND_DEPTH | expected=" & Fmt(depth) & " | leadIn=" & Fmt(leadIn))
        Return 0
    End Function

    ''' <summary>
    ''' Last diameter fallback: a wall line of the hole, parallel to the hole axis centerline and half
    ''' the diameter away from it, dimensioned symmetrically to the centerline. Walls of this hole's
    ''' own curves are tried first, nearer matches before farther ones.
    ''' </summary>
    Private Function TryAddDiameterFromSideWallCenterlineFallback(req As SectionHoleDimensionRequest,
                                                                  analysis As SectionHoleAnalysis,
                                                                  expectedDiameter As Double,
                                                                  tolerance As Tolerance,
                                                                  context As String) As DrawingDimension
        If req Is Nothing OrElse req.Sheet Is Nothing OrElse analysis Is Nothing OrElse analysis.Profile Is Nothing Then Return Nothing
        If expectedDiameter <= 0 OrElse req.Scale <= 0 Then Return Nothing

        Dim axis As Centerline = FindCounterSinkAxisCenterline(req, analysis)
        If axis Is Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY FAIL | kind=" & context & " | reason=no axis centerline")
            Return Nothing
        End If

        Dim axisKind As CurveKind = CenterlineKind(axis)
        Dim axisCoord As Double = If(axisKind = CurveKind.Horizontal,
                                     (axis.StartPoint.Y + axis.EndPoint.Y) / 2.0,
                                     (axis.StartPoint.X + axis.EndPoint.X) / 2.0)
        Dim radiusSheet As Double = expectedDiameter * req.Scale / 2.0
        Dim tol As Double = Math.Max(AXIS_TOL, LENGTH_TOL * req.Scale)

        Dim candidates As New List(Of DiameterCenterlineCandidate)
        For Each info In analysis.Profile.LineCurves
            If info Is Nothing OrElse info.Curve Is Nothing OrElse info.Kind <> axisKind Then Continue For

            Dim wallCoord As Double = If(axisKind = CurveKind.Horizontal,
                                         (info.StartPoint.Y + info.EndPoint.Y) / 2.0,
                                         (info.StartPoint.X + info.EndPoint.X) / 2.0)
            Dim miss As Double = Math.Abs(Math.Abs(wallCoord - axisCoord) - radiusSheet)
            If miss > tol Then Continue For

            Dim p As Point2d = SafeCurvePointForIntent(info.Curve)
            candidates.Add(New DiameterCenterlineCandidate With {
                .Curve = info.Curve,
                .PointOnCurve = p,
                .CenterLine = axis,
                .Score = miss,
                .Priority = If(req.CurveGroup IsNot Nothing AndAlso req.CurveGroup.Contains(info.Curve), 0, 1),
                .AxisPoint = CenterlineAxisPointForDiameterCandidate(req, p, axis)
            })
        Next

        Dim role As SectionDimensionRole = If(context IsNot Nothing AndAlso context.ToUpperInvariant().StartsWith("HOLE_DIAMETER"),
                                             SectionDimensionRole.MainHoleDiameter,
                                             SectionDimensionRole.FeatureDiameter)

        For Each c In candidates.OrderBy(Function(x) x.Priority).ThenBy(Function(x) x.Score)
            Dim placeResult As SectionDimensionPlacementResult = _layout.TryPlace(New SectionDimensionPlacementRequest() With {
                .Sheet = req.Sheet,
                .View = req.View,
                .IsHorizontalSection = req.IsHorizontalSection,
                .Layout = analysis.Layout,
                .Role = role,
                .PreferredSide = ResolvePreferredSideForRole(req, analysis, role, context),
                .PlacementPolicyTag = ResolvePlacementPolicyTagForRole(req, analysis, role, context),
                .CreateMode = SectionDimensionCreateMode.LinearDiameterCenterlinePoint,
                .AnchorPoint = c.AxisPoint,
                .ShiftAmount = 0.0,
                .OffsetNear = 0.5,
                .OffsetFar = 0.75,
                .BoundaryCurve = c.Curve,
                .BoundaryPoint = c.PointOnCurve,
                .CenterLine = c.CenterLine,
                .ExpectedValue = expectedDiameter,
                .ApplyManualDiameterPrefix = True,
                .Tolerance = tolerance,
                .Context = context
            })

            If placeResult.CreatedDimension IsNot Nothing Then
                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("STRATEGY OK | kind=" & context)
                Return placeResult.CreatedDimension
            End If
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("STRATEGY FAIL | kind=" & context & " | candidates=" & candidates.Count.ToString())
        End If
        Return Nothing
    End Function

#End Region

End Class
