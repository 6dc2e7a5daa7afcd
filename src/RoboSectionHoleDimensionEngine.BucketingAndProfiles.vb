' Groups the drawing curves of a section view into per-hole buckets and builds curve profiles in
' which diameter spans are searched. Seeds, which are curves tagged with a hole, an owner key and
' role flags, are compared pairwise by SeedsBelongToSameSpatialInstance using endpoint contact,
' padded box overlap, or a shared axis band plus nearby boxes. A list of seeds passed in as one
' component becomes a bucket that carries a hole-type priority and a sort centre for ordering
' along the section direction. On the profile side, CollectCurvesForHole filters curves by their
' mapped hole, and BuildProfile or AddCurveInfoToProfile files each CurveInfo under horizontal,
' vertical, sloped or other. The exact-diameter finders then scan LineCurves for an allowed kind
' whose model length is within LENGTH_TOL of the expected diameter.
Option Strict Off
Imports Inventor

Partial Public Class RoboSectionHoleDimensionEngine

#Region "Vertical / horizontal hole support - bucket + coordinate proximity"

    ''' <summary>
    ''' Returns Nothing for an empty or missing component. Hole and owner key come from the seed
    ''' with the lowest OriginalIndex, so the result does not depend on the order of the list, and
    ''' bucket.OriginalIndex is that same minimum.
    ''' </summary>
    Private Function CreateBucketFromComponent(component As List(Of SectionHoleCurveSeed), instanceIndex As Integer) As SectionHoleCurveBucket

        If component Is Nothing OrElse component.Count = 0 Then Return Nothing

        Dim seed = component.OrderBy(Function(s) s.OriginalIndex).First()

        Dim bucket As New SectionHoleCurveBucket()
        bucket.Hole = seed.Hole
        bucket.OwnerKey = seed.OwnerKey
        bucket.InstanceIndex = instanceIndex
        bucket.OriginalIndex = component.Min(Function(s) s.OriginalIndex)
        bucket.HolePriority = GetHoleDimensionProcessPriority(seed.Hole)
        ' Example: owner key "P::Hole1" with instance 2 gives "HOLEBUCKET:P::Hole1:I2", so two
        ' spatial instances of one hole get distinct keys.
        bucket.GroupKeyText = "HOLEBUCKET:" & seed.OwnerKey & ":I" & instanceIndex.ToString()

        ' The sort centre uses every seed that has both endpoints in Info, including seeds skipped
        ' below because their Curve is Nothing.
        AssignBucketSortCenter(bucket, component)

        For Each s In component
            ' Every seed with a curve goes into AllCurves. A curve can also appear in both
            ' PrimaryCurves and SideWallFallbackCurves. Two seeds sharing one curve add it twice.
            If s Is Nothing OrElse s.Curve Is Nothing Then Continue For

            bucket.AllCurves.Add(s.Curve)

            If s.IsPrimaryDiameterCandidate Then
                bucket.PrimaryCurves.Add(s.Curve)
            End If

            If s.IsSideWallFallbackCandidate Then
                bucket.SideWallFallbackCurves.Add(s.Curve)
            End If
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("BUCKET CREATE | key=" & bucket.GroupKeyText &
                " | hole=" & HoleText(bucket.Hole) &
                " | seeds=" & component.Count.ToString() &
                " | all=" & bucket.AllCurves.Count.ToString() &
                " | primary=" & bucket.PrimaryCurves.Count.ToString() &
                " | sidewall=" & bucket.SideWallFallbackCurves.Count.ToString())
        End If

        Return bucket
    End Function

    ''' <summary>
    ''' The centre is the midpoint of the joint bounding box of all seed endpoints, not an average
    ''' of the seeds. For example, seeds spanning X 1..3 and X 5..6 give SortCenterX = (1 + 6) / 2 =
    ''' 3.5. If no seed has both points, the existing centre values are left unchanged.
    ''' </summary>
    Private Sub AssignBucketSortCenter(bucket As SectionHoleCurveBucket,
                                       component As List(Of SectionHoleCurveSeed))
        If bucket Is Nothing OrElse component Is Nothing OrElse component.Count = 0 Then Return

        Dim minX As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim minY As Double = Double.MaxValue
        Dim maxY As Double = Double.MinValue
        Dim found As Boolean = False

        For Each s In component
            If s Is Nothing OrElse s.Info Is Nothing Then Continue For
            If s.Info.StartPoint Is Nothing OrElse s.Info.EndPoint Is Nothing Then Continue For

            minX = Math.Min(minX, Math.Min(s.Info.StartPoint.X, s.Info.EndPoint.X))
            maxX = Math.Max(maxX, Math.Max(s.Info.StartPoint.X, s.Info.EndPoint.X))
            minY = Math.Min(minY, Math.Min(s.Info.StartPoint.Y, s.Info.EndPoint.Y))
            maxY = Math.Max(maxY, Math.Max(s.Info.StartPoint.Y, s.Info.EndPoint.Y))
            found = True
        Next

        If Not found Then Return

        bucket.SortCenterX = (minX + maxX) / 2.0R
        bucket.SortCenterY = (minY + maxY) / 2.0R
    End Sub

    ''' <summary>
    ''' Horizontal sections order buckets by X and vertical sections by Y. A null bucket or a NaN
    ''' centre returns Double.MaxValue, so in an ascending sort it lands after every real
    ''' coordinate.
    ''' </summary>
    Private Function BucketSpatialSortCoord(bucket As SectionHoleCurveBucket,
                                            isHorizontal As Boolean) As Double
        If bucket Is Nothing Then Return Double.MaxValue

        Dim v = If(isHorizontal, bucket.SortCenterX, bucket.SortCenterY)

        If Double.IsNaN(v) Then Return Double.MaxValue

        Return v
    End Function

    ''' <summary>
    ''' Decides whether two seeds are the same physical hole instance. Different owner keys
    ''' (compared case-insensitively) never join, and the same curve object always joins. Any of
    ''' three tests passing is enough: close endpoints, touching padded boxes, or a shared axis band
    ''' together with nearby boxes.
    ''' </summary>
    Private Function SeedsBelongToSameSpatialInstance(a As SectionHoleCurveSeed,
                                                      b As SectionHoleCurveSeed,
                                                      isHorizontal As Boolean,
                                                      scale As Double) As Boolean

        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.Curve Is Nothing OrElse b.Curve Is Nothing Then Return False
        If Not String.Equals(a.OwnerKey, b.OwnerKey, StringComparison.OrdinalIgnoreCase) Then Return False

        If Object.ReferenceEquals(a.Curve, b.Curve) Then Return True

        Dim diaModel As Double = Math.Max(
        GetMaxRelevantHoleDiameter(a.Hole),
        GetMaxRelevantHoleDiameter(b.Hole))

        ' The gap is the larger relevant diameter scaled to the sheet, with a minimum of 0.1.
        ' Example: diameter 1.0 at scale 0.5 gives 0.5. That same case gives contactTol 0.02,
        ' overlapPad max(0.03, 0.04) = 0.04, a near gap of max(0.08, 0.375) = 0.375, and an axis
        ' band of max(0.08, 0.325) = 0.325.
        Dim clusterGapModel As Double = Math.Max(diaModel * scale, 0.1R)

        ' The contact tolerance grows only when scale exceeds 1; below that it stays at 0.02.
        Dim contactTolSheet As Double = Math.Max(0.02R, 0.02R * Math.Max(scale, 1.0R))
        Dim overlapPadSheet As Double = Math.Max(0.03R, clusterGapModel * 0.08R)

        If CurveInfosHaveCloseEndpoints(a.Info, b.Info, contactTolSheet) Then Return True
        If CurveInfoBoxesTouch(a.Info, b.Info, overlapPadSheet) Then Return True

        ' The band test alone could link distant curves lying on the same centre line, so the
        ' boxes must also be within 0.75 of the gap.
        If SameHoleAxisBand(a.Info, b.Info, isHorizontal, clusterGapModel) Then
            If CurveInfoBoxesNear(a.Info, b.Info, Math.Max(0.08R, clusterGapModel * 0.75R)) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' All four endpoint pairings are tried, so the direction in which either curve was drawn does
    ''' not matter.
    ''' </summary>
    Private Function CurveInfosHaveCloseEndpoints(a As CurveInfo,
                                                  b As CurveInfo,
                                                  tol As Double) As Boolean

        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.StartPoint Is Nothing OrElse a.EndPoint Is Nothing Then Return False
        If b.StartPoint Is Nothing OrElse b.EndPoint Is Nothing Then Return False

        If PointsClose(a.StartPoint, b.StartPoint, tol) Then Return True
        If PointsClose(a.StartPoint, b.EndPoint, tol) Then Return True
        If PointsClose(a.EndPoint, b.StartPoint, tol) Then Return True
        If PointsClose(a.EndPoint, b.EndPoint, tol) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Euclidean distance, inclusive of the tolerance.
    ''' </summary>
    Private Function PointsClose(a As Point2d,
                                 b As Point2d,
                                 tol As Double) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False

        Dim dx As Double = a.X - b.X
        Dim dy As Double = a.Y - b.Y
        Return Math.Sqrt(dx * dx + dy * dy) <= tol
    End Function

    ''' <summary>
    ''' The boxes come only from the two endpoints, so for a curved segment the box covers its
    ''' chord, not its bulge. The pad widens the separation test on every side.
    ''' </summary>
    Private Function CurveInfoBoxesTouch(a As CurveInfo,
                                         b As CurveInfo,
                                         pad As Double) As Boolean

        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.StartPoint Is Nothing OrElse a.EndPoint Is Nothing Then Return False
        If b.StartPoint Is Nothing OrElse b.EndPoint Is Nothing Then Return False

        Dim aMinX As Double = Math.Min(a.StartPoint.X, a.EndPoint.X)
        Dim aMaxX As Double = Math.Max(a.StartPoint.X, a.EndPoint.X)
        Dim aMinY As Double = Math.Min(a.StartPoint.Y, a.EndPoint.Y)
        Dim aMaxY As Double = Math.Max(a.StartPoint.Y, a.EndPoint.Y)

        Dim bMinX As Double = Math.Min(b.StartPoint.X, b.EndPoint.X)
        Dim bMaxX As Double = Math.Max(b.StartPoint.X, b.EndPoint.X)
        Dim bMinY As Double = Math.Min(b.StartPoint.Y, b.EndPoint.Y)
        Dim bMaxY As Double = Math.Max(b.StartPoint.Y, b.EndPoint.Y)

        ' Boxes are apart only when a gap strictly larger than pad exists on some axis. Example:
        ' aMaxX 1.0, bMinX 1.05, pad 0.04 gives 1.04 < 1.05, so they do not touch.
        If aMaxX + pad < bMinX Then Return False
        If bMaxX + pad < aMinX Then Return False
        If aMaxY + pad < bMinY Then Return False
        If bMaxY + pad < aMinY Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Measures the shortest gap between the two endpoint boxes. The gap on each axis is zero when
    ''' the boxes overlap there, and the two axis gaps are combined as a distance. Example: a X 0..1
    ''' and b X 1.3..2 with overlapping Y give dx 0.3, dy 0, distance 0.3.
    ''' </summary>
    Private Function CurveInfoBoxesNear(a As CurveInfo,
                                        b As CurveInfo,
                                        maxGap As Double) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.StartPoint Is Nothing OrElse a.EndPoint Is Nothing Then Return False
        If b.StartPoint Is Nothing OrElse b.EndPoint Is Nothing Then Return False

        Dim aMinX As Double = Math.Min(a.StartPoint.X, a.EndPoint.X)
        Dim aMaxX As Double = Math.Max(a.StartPoint.X, a.EndPoint.X)
        Dim aMinY As Double = Math.Min(a.StartPoint.Y, a.EndPoint.Y)
        Dim aMaxY As Double = Math.Max(a.StartPoint.Y, a.EndPoint.Y)

        Dim bMinX As Double = Math.Min(b.StartPoint.X, b.EndPoint.X)
        Dim bMaxX As Double = Math.Max(b.StartPoint.X, b.EndPoint.X)
        Dim bMinY As Double = Math.Min(b.StartPoint.Y, b.EndPoint.Y)
        Dim bMaxY As Double = Math.Max(b.StartPoint.Y, b.EndPoint.Y)

        Dim dx As Double = 0.0R
        If aMaxX < bMinX Then
            dx = bMinX - aMaxX
        ElseIf bMaxX < aMinX Then
            dx = aMinX - bMaxX
        End If

        Dim dy As Double = 0.0R
        If aMaxY < bMinY Then
            dy = bMinY - aMaxY
        ElseIf bMaxY < aMinY Then
            dy = aMinY - bMaxY
        End If

        Return Math.Sqrt(dx * dx + dy * dy) <= maxGap
    End Function

    ''' <summary>
    ''' Compares the curve midpoints across the section direction (X for horizontal, Y for
    ''' vertical). The tolerance is 0.65 of the passed diameter with a floor of 0.08; the caller
    ''' passes the scaled cluster gap here.
    ''' </summary>
    Private Function SameHoleAxisBand(a As CurveInfo,
                                      b As CurveInfo,
                                      isHorizontal As Boolean,
                                      maxDiaSheet As Double) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.StartPoint Is Nothing OrElse a.EndPoint Is Nothing Then Return False
        If b.StartPoint Is Nothing OrElse b.EndPoint Is Nothing Then Return False

        Dim aAxis As Double
        Dim bAxis As Double

        If isHorizontal Then
            aAxis = (a.StartPoint.X + a.EndPoint.X) / 2.0R
            bAxis = (b.StartPoint.X + b.EndPoint.X) / 2.0R
        Else
            aAxis = (a.StartPoint.Y + a.EndPoint.Y) / 2.0R
            bAxis = (b.StartPoint.Y + b.EndPoint.Y) / 2.0R
        End If

        Dim tol As Double = Math.Max(0.08R, maxDiaSheet * 0.65R)
        Return Math.Abs(aAxis - bAxis) <= tol
    End Function

    ''' <summary>
    ''' The key is the document's full file name, then "::", then the feature name. If reading the
    ''' parent document throws, only the name is used, so keys for same-named holes in different
    ''' files can coincide. All null holes share "&lt;null-hole&gt;".
    ''' </summary>
    Private Function GetHoleOwnerKey(hole As HoleFeature) As String
        If hole Is Nothing Then Return "<null-hole>"

        Try
            Dim doc As Document = TryCast(hole.Parent.Document, Document)
            Dim path As String = If(doc Is Nothing, "", doc.FullFileName)
            Return path & "::" & SafeName(hole)
        Catch
            Return SafeName(hole)
        End Try
    End Function

    ''' <summary>
    ''' A seed is primary when its line runs along the section direction (a horizontal line in a
    ''' horizontal section) and its model length matches, within LENGTH_TOL, the drill diameter or
    ''' the diameter of the hole's own counterbore, spot face or countersink. Diameters of other
    ''' types are held at 0.
    ''' </summary>
    Private Function IsPrimaryDiameterSeed(seedHole As HoleFeature,
                                           seedInfo As CurveInfo,
                                           isHorizontal As Boolean) As Boolean

        If seedHole Is Nothing OrElse seedInfo Is Nothing Then Return False

        Dim expectedRole As Boolean = (isHorizontal AndAlso seedInfo.Kind = CurveKind.Horizontal) OrElse
                                  (Not isHorizontal AndAlso seedInfo.Kind = CurveKind.Vertical)
        If Not expectedRole Then Return False

        Dim narrowDia As Double = GetHoleDiameter(seedHole)
        Dim cbDia As Double = If(seedHole.HoleType = HoleTypeEnum.kCounterBoreHole, SafeParamValue(seedHole.CBoreDiameter), 0.0R)
        Dim spotDia As Double = If(seedHole.HoleType = HoleTypeEnum.kSpotFaceHole, SafeParamValue(seedHole.SpotFaceDiameter), 0.0R)
        Dim sinkDia As Double = If(seedHole.HoleType = HoleTypeEnum.kCounterSinkHole, SafeParamValue(seedHole.CSinkDiameter), 0.0R)

        Return IsClose(seedInfo.ModelLength, narrowDia, LENGTH_TOL) OrElse
           IsClose(seedInfo.ModelLength, cbDia, LENGTH_TOL) OrElse
           IsClose(seedInfo.ModelLength, spotDia, LENGTH_TOL) OrElse
           IsClose(seedInfo.ModelLength, sinkDia, LENGTH_TOL)
    End Function

    ''' <summary>
    ''' Returns the largest of the drill diameter, the type-specific head diameter and the major
    ''' thread diameter. If a lookup throws, the maximum reached so far is returned.
    ''' </summary>
    Private Function GetMaxRelevantHoleDiameter(hole As HoleFeature) As Double
        If hole Is Nothing Then Return 0.0R

        Dim dia As Double = GetHoleDiameter(hole)

        Try
            If hole.HoleType = HoleTypeEnum.kCounterBoreHole Then
                dia = Math.Max(dia, SafeParamValue(hole.CBoreDiameter))
            End If

            If hole.HoleType = HoleTypeEnum.kCounterSinkHole Then
                dia = Math.Max(dia, SafeParamValue(hole.CSinkDiameter))
            End If

            If hole.HoleType = HoleTypeEnum.kSpotFaceHole Then
                dia = Math.Max(dia, SafeParamValue(hole.SpotFaceDiameter))
            End If

            dia = Math.Max(dia, SafeMajorThreadDiameter(hole))
        Catch
        End Try

        Return dia
    End Function

    ''' <summary>
    ''' Maps hole type to a fixed number: countersink 100, counterbore 110, spot face 120, drilled
    ''' with other extents 200, drilled through-all 300, any other type 800, and 900 for a null hole
    ''' or a failed read.
    ''' </summary>
    Private Function GetHoleDimensionProcessPriority(hole As HoleFeature) As Integer
        If hole Is Nothing Then Return 900

        Try
            Select Case hole.HoleType
                Case HoleTypeEnum.kCounterSinkHole
                    Return 100

                Case HoleTypeEnum.kCounterBoreHole
                    Return 110

                Case HoleTypeEnum.kSpotFaceHole
                    Return 120

                Case HoleTypeEnum.kDrilledHole
                    If hole.ExtentType = PartFeatureExtentEnum.kThroughAllExtent Then
                        Return 300
                    End If

                    Return 200

                Case Else
                    Return 800
            End Select
        Catch
            Return 900
        End Try
    End Function

    ''' <summary>
    ''' Produces log text only. Hash codes identify curve objects within one run and carry no
    ''' geometric meaning.
    ''' </summary>
    Private Function BucketCurveSummary(bucket As SectionHoleCurveBucket,
                                        scale As Double) As String
        If bucket Is Nothing OrElse bucket.AllCurves Is Nothing Then
            Return "<no bucket>"
        End If

        Dim parts As New List(Of String)()

        For Each c In bucket.AllCurves
            If c Is Nothing Then Continue For
            parts.Add("curveHash=" & c.GetHashCode().ToString() &
                  " len=" & Fmt(SafeCurveModelLength(c, scale)))
        Next

        If parts.Count = 0 Then Return "<empty>"

        Return String.Join(" ; ", parts)
    End Function

#End Region

#Region "Extra support for narrow hole bucketing"

    ''' <summary>
    ''' Accepts a short, perpendicular curve as a possible remnant of a hole wall. Curves no longer
    ''' than AXIS_TOL are rejected, as are holes with no positive diameter.
    ''' </summary>
    Private Function IsDiameterSideWallRemnantCandidate(curve As DrawingCurve,
                                                    hole As HoleFeature,
                                                    scale As Double,
                                                    isHorizontalSection As Boolean) As Boolean
        If curve Is Nothing OrElse hole Is Nothing Then Return False

        Dim len As Double = SafeCurveModelLength(curve, scale)
        If len <= AXIS_TOL Then Return False

        Dim dia As Double = GetHoleDiameter(hole)
        Dim cb As Double = If(hole.HoleType = HoleTypeEnum.kCounterBoreHole, SafeParamValue(hole.CBoreDiameter), 0.0R)
        Dim cs As Double = If(hole.HoleType = HoleTypeEnum.kCounterSinkHole, SafeParamValue(hole.CSinkDiameter), 0.0R)
        Dim spot As Double = If(hole.HoleType = HoleTypeEnum.kSpotFaceHole, SafeParamValue(hole.SpotFaceDiameter), 0.0R)

        Dim maxDia As Double = Math.Max(dia, Math.Max(cb, Math.Max(cs, spot)))
        ' The length limit is the larger of 1.25 × and +0.25 over the biggest diameter. Example:
        ' 0.4 gives max(0.5, 0.65) = 0.65, while 2.0 gives max(2.5, 2.25) = 2.5, so the additive
        ' term governs small holes.
        If maxDia <= 0.0R Then Return False

        ' narrow diameter/circle chord/side-wall remnant budur
        If len > Math.Max(maxDia * 1.25R, maxDia + 0.25R) Then Return False

        ' horizontal kesitte circle narrowin side wall'u vertical olur
        ' vertical kesitte circle narrowin side wall'u horizontal olur
        If isHorizontalSection Then
            Return IsVerticalCurve(curve)
        Else
            Return IsHorizontalCurve(curve)
        End If
    End Function

    ''' <summary>
    ''' Returns a profile holding only the analysis curves that CurveInfoInsideCurrentHoleWindow
    ''' accepts for this request. The same CurveInfo instances are reused. Missing inputs give an
    ''' empty profile, never Nothing.
    ''' </summary>
    Private Function BuildLocalProfileForCurrentGroup(req As SectionHoleDimensionRequest,
                                                  analysis As SectionHoleAnalysis,
                                                  featureDiameterModel As Double) As HoleProfile

        Dim local As New HoleProfile()

        If req Is Nothing OrElse analysis Is Nothing OrElse analysis.Profile Is Nothing Then Return local

        For Each info In analysis.Profile.AllCurves
            If info Is Nothing Then Continue For

            If CurveInfoInsideCurrentHoleWindow(req, analysis, info, featureDiameterModel) Then
                AddCurveInfoToProfile(local, info)
            End If
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("LOCAL PROFILE | group=" & req.GroupKeyText &
                " | featureDiameter=" & Fmt(featureDiameterModel) &
                " | all=" & local.AllCurves.Count.ToString() &
                " | horizontal=" & local.HorizontalLines.Count.ToString() &
                " | vertical=" & local.VerticalLines.Count.ToString())
        End If

        Return local
    End Function

    ''' <summary>
    ''' Uses the same classification as BuildProfile: every line kind also goes into LineCurves, so
    ''' LineCurves is the union of horizontal, vertical and sloped lines.
    ''' </summary>
    Private Sub AddCurveInfoToProfile(profile As HoleProfile,
                                  info As CurveInfo)
        If profile Is Nothing OrElse info Is Nothing Then Return

        profile.AllCurves.Add(info)

        Select Case info.Kind
            Case CurveKind.Horizontal
                profile.HorizontalLines.Add(info)
                profile.LineCurves.Add(info)

            Case CurveKind.Vertical
                profile.VerticalLines.Add(info)
                profile.LineCurves.Add(info)

            Case CurveKind.Sloped
                profile.SlopedLines.Add(info)
                profile.LineCurves.Add(info)

            Case Else
                profile.OtherCurves.Add(info)
        End Select
    End Sub

#End Region

#Region "Profile collection and exact diameter lookup"

    ''' <summary>
    ''' Keeps the curves whose hole, resolved through the direct and pattern maps by GetMappedHole,
    ''' is judged the same feature as expectedHole. Input order is preserved, and the result is
    ''' empty, not Nothing, when allCurves is missing.
    ''' </summary>
    Private Function CollectCurvesForHole(allCurves As IEnumerable(Of DrawingCurve),
                                          expectedHole As HoleFeature,
                                          curveToHoleMap As Dictionary(Of DrawingCurve, HoleFeature),
                                          curveToPatternMap As Dictionary(Of DrawingCurve, HoleFeature)) As List(Of DrawingCurve)

        Dim result As New List(Of DrawingCurve)()

        If allCurves Is Nothing Then Return result

        For Each curve In allCurves
            If curve Is Nothing Then Continue For

            Dim actualHole As HoleFeature = GetMappedHole(curve, curveToHoleMap, curveToPatternMap)
            If SameHoleFeature(expectedHole, actualHole) Then
                result.Add(curve)
            End If
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("PROFILE COLLECT | hole=" & SafeName(expectedHole) & " | curves=" & result.Count.ToString())
        End If

        Return result
    End Function

    ''' <summary>
    ''' Converts each curve at the given scale. Curves for which CurveInfo.FromCurve yields Nothing
    ''' are dropped, so AllCurves can be shorter than the input.
    ''' </summary>
    Private Function BuildProfile(curves As IEnumerable(Of DrawingCurve), scale As Double) As HoleProfile
        Dim profile As New HoleProfile()
        If curves Is Nothing Then Return profile

        For Each curve In curves
            Dim info As CurveInfo = CurveInfo.FromCurve(curve, scale)
            If info Is Nothing Then Continue For

            profile.AllCurves.Add(info)

            Select Case info.Kind
                Case CurveKind.Horizontal
                    profile.HorizontalLines.Add(info)
                    profile.LineCurves.Add(info)

                Case CurveKind.Vertical
                    profile.VerticalLines.Add(info)
                    profile.LineCurves.Add(info)

                Case CurveKind.Sloped
                    profile.SlopedLines.Add(info)
                    profile.LineCurves.Add(info)

                Case Else
                    profile.OtherCurves.Add(info)
            End Select
        Next

        Return profile
    End Function

    ''' <summary>
    ''' Returns the first line in LineCurves order whose kind is allowed and whose length matches,
    ''' not the closest one. Returns Nothing on a missing profile or when nothing matches. The start
    ''' log is written before the null check.
    ''' </summary>
    Private Function FindExactDiameterSpan(req As SectionHoleDimensionRequest,
                                       profile As HoleProfile,
                                       expectedLength As Double,
                                       label As String) As SpanResult

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("DIAMETER EXACT START | label=" & label &
        " | expected=" & Fmt(expectedLength) &
        " | requiredKind=" & RequiredDiameterKind(req).ToString())
        End If

        If profile Is Nothing Then Return Nothing

        For Each line In profile.LineCurves
            If Not IsAllowedDiameterKind(req, line.Kind, label) Then Continue For

            If IsClose(line.ModelLength, expectedLength, LENGTH_TOL) Then
                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                    Log("DIAMETER EXACT OK | label=" & label & " | curve=" & line.ToLogText())
                End If
                Return SpanResult.FromSingleCurve(line, "DIAMETER_EXACT")
            End If
        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("DIAMETER EXACT FAIL | label=" & label)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike FindExactDiameterSpan, this collects every matching line, leaving the choice among
    ''' several equal-length candidates to the caller. It also skips entries without a drawing
    ''' curve. On a miss it returns an empty list, never Nothing.
    ''' </summary>
    Private Function FindExactDiameterInfoCandidates(req As SectionHoleDimensionRequest,
                                                    profile As HoleProfile,
                                                    expectedLength As Double,
                                                    label As String) As List(Of CurveInfo)
        Dim results As New List(Of CurveInfo)()

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("DIAMETER EXACT CANDIDATES START | label=" & label &
            " | expected=" & Fmt(expectedLength) &
            " | requiredKind=" & RequiredDiameterKind(req).ToString())
        End If

        If profile Is Nothing Then Return results

        For Each info In profile.LineCurves
            If info Is Nothing OrElse info.Curve Is Nothing Then Continue For

            If Not IsAllowedDiameterKind(req, info.Kind, label) Then
                Continue For
            End If

            If IsClose(info.ModelLength, expectedLength, LENGTH_TOL) Then
                results.Add(info)
            End If
        Next

        If results.Count = 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("DIAMETER EXACT CANDIDATES FAIL | label=" & label)
            End If
            Return results
        End If

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("DIAMETER EXACT CANDIDATES OK | label=" & label & " | count=" & results.Count.ToString())
            For i As Integer = 0 To results.Count - 1
                Log("DIAMETER EXACT CANDIDATE | label=" & label &
                " | index=" & i.ToString() &
                " | curve=" & results(i).ToLogText())
            Next
        End If

        Return results
    End Function

#End Region

End Class
