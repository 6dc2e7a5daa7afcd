' Finds a hole's diameter span in a section view by joining collinear line pieces, checks that a
' dimension runs in the direction the section needs, and works out which side a hole is entered
' from. The span search groups the profile's lines by axis position, tries each pair of pieces
' whose outer extent matches the expected length, and checks that the pieces between them leave no
' gap. Both span ends are then snapped to a profile line endpoint. Entry-side resolution tries a
' fixed order of strategies and stops at the first one that gives a side other than Auto. Model
' vectors are read through late-bound property lookups up to a fixed nesting depth.
Option Strict On
Option Explicit On

Imports Inventor
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices


Partial Public Class RoboSectionHoleDimensionEngine

    ''' <summary>
    ''' Returns the first matching span, so the pair order decides the result: start pieces in
    ''' ascending order, each tried with every later end piece. Returns Nothing if the profile is
    ''' Nothing or no pair in any group matches within LENGTH_TOL.
    ''' </summary>
    Private Function FindMergedDiameterSpan(req As SectionHoleDimensionRequest,
                                            profile As HoleProfile,
                                            expectedLength As Double,
                                            label As String) As SpanResult

        If profile Is Nothing Then Return Nothing

        ' A horizontal section needs a horizontal diameter, so horizontal lines are searched and
        ' positions are compared along MinAxis/MaxAxis for that orientation.
        Dim horizontalRef As Boolean =
            RequiredDiameterKind(req) = CurveKind.Horizontal

        Dim source As List(Of CurveInfo) =
            If(horizontalRef, profile.HorizontalLines, profile.VerticalLines)

        Dim groups = GroupAxisLines(source, horizontalRef)

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("DIAMETER MERGED_CHAIN START | label=" & label &
                " | expected=" & Fmt(expectedLength) &
                " | requiredKind=" & RequiredDiameterKind(req).ToString())
        End If

        For Each group In groups

            ' A single line cannot form a merged chain. A diameter drawn as one piece gives a
            ' group of one and is skipped here.
            If group.Count < 2 Then Continue For

            ' Sorting by MinAxis means startIndex < endIndex always pairs a piece with one that
            ' starts no earlier. Both the pair loops and CoversInterval depend on this order.
            Dim ordered As List(Of CurveInfo) =
                group.OrderBy(Function(x) MinAxis(x, horizontalRef)).ToList()

            For startIndex As Integer = 0 To ordered.Count - 2

                For endIndex As Integer = startIndex + 1 To ordered.Count - 1

                    Dim leftCoord As Double =
                        MinAxis(ordered(startIndex), horizontalRef)

                    Dim rightCoord As Double =
                        MaxAxis(ordered(endIndex), horizontalRef)

                    ' The span runs from the start piece's lowest extent to the end piece's
                    ' highest extent. It is divided by the start piece's Scale so it can be
                    ' compared with the expected length. Example: extents 0 and 10 with Scale 2
                    ' give span 5.
                    Dim span As Double =
                        Math.Abs(rightCoord - leftCoord) / ordered(startIndex).Scale

                    If Not IsClose(span, expectedLength, LENGTH_TOL) Then Continue For

                    ' Collects every piece in the group that reaches into the open interval by
                    ' more than LENGTH_TOL, so pieces that only touch an end are left out. The
                    ' list is re-sorted by MinAxis because CoversInterval walks it from left to
                    ' right.
                    Dim chain As List(Of CurveInfo) =
                        ordered.Where(Function(x)
                                          Return MaxAxis(x, horizontalRef) > leftCoord + LENGTH_TOL AndAlso
                                                 MinAxis(x, horizontalRef) < rightCoord - LENGTH_TOL
                                      End Function) _
                         .OrderBy(Function(x) MinAxis(x, horizontalRef)) _
                         .ToList()

                    ' Rejects pairs whose length matches but whose pieces between them leave a
                    ' gap, such as two separate lips at the same height.
                    If Not CoversInterval(chain, leftCoord, rightCoord, horizontalRef) Then Continue For

                    ' Each end is first taken from the pair piece's endpoint nearest the outer
                    ' coordinate. It is then moved onto the best-scoring profile line that touches
                    ' that point.
                    Dim first As SpanEndpoint =
                        BindEndpointToBestCarrier(profile,
                                                  EndpointAtAxis(ordered(startIndex),
                                                                 leftCoord,
                                                                 horizontalRef),
                                                  "FIRST")

                    Dim second As SpanEndpoint =
                        BindEndpointToBestCarrier(profile,
                                                  EndpointAtAxis(ordered(endIndex),
                                                                 rightCoord,
                                                                 horizontalRef),
                                                  "SECOND")
                    If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                        Log("DIAMETER MERGED_CHAIN OK | label=" & label &
                            " | count=" & chain.Count.ToString() &
                            " | span=" & Fmt(span))
                    End If
                    Return New SpanResult() With {
                    .Strategy = "DIAMETER_MERGED_CHAIN",
                    .First = first,
                    .Second = second,
                    .ModelLength = span,
                    .Kind = If(horizontalRef, CurveKind.Horizontal, CurveKind.Vertical)
                }

                Next

            Next

        Next

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("DIAMETER MERGED_CHAIN FAIL | label=" & label)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Horizontal sections need horizontal diameter curves. All other cases, including a Nothing
    ''' request, fall back to vertical.
    ''' </summary>
    Private Function RequiredDiameterKind(req As SectionHoleDimensionRequest) As CurveKind

        If req IsNot Nothing AndAlso req.IsHorizontalSection Then
            Return CurveKind.Horizontal
        End If

        Return CurveKind.Vertical

    End Function

    ''' <summary>
    ''' Matches RequiredDiameterKind, but in terms of Inventor dimension types. The two must stay in
    ''' step or a curve accepted by kind would be rejected by type.
    ''' </summary>
    Private Function RequiredDiameterDimensionType(req As SectionHoleDimensionRequest) _
        As DimensionTypeEnum

        If req IsNot Nothing AndAlso req.IsHorizontalSection Then
            Return DimensionTypeEnum.kHorizontalDimensionType
        End If

        Return DimensionTypeEnum.kVerticalDimensionType

    End Function

    ''' <summary>
    ''' Returns True only when the curve kind matches what the section needs. The context string
    ''' appears only in the reject log.
    ''' </summary>
    Private Function IsAllowedDiameterKind(req As SectionHoleDimensionRequest,
                                           kind As CurveKind,
                                           context As String) As Boolean

        Dim required As CurveKind = RequiredDiameterKind(req)

        If kind <> required Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("DIAMETER DIRECTION REJECT | context=" & context &
                    " | required=" & required.ToString() &
                    " | actual=" & kind.ToString())
            End If

            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same check as IsAllowedDiameterKind, but applied to an Inventor dimension type after the
    ''' dimension has been chosen.
    ''' </summary>
    Private Function IsAllowedDiameterDimensionType(req As SectionHoleDimensionRequest,
                                                    dimType As DimensionTypeEnum,
                                                    context As String) As Boolean
        Dim required As DimensionTypeEnum =
                RequiredDiameterDimensionType(req)

        If dimType <> required Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("DIAMETER DIMTYPE REJECT | context=" & context &
                    " | required=" & required.ToString() &
                    " | actual=" & dimType.ToString())
            End If

            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' True when both ends are bound to the same curve object, compared by reference rather than by
    ''' geometry. This is the case of one line spanning the whole diameter. Any missing end or curve
    ''' returns False.
    ''' </summary>
    Private Function IsSingleCurveExactSpan(span As SpanResult) As Boolean

        If span Is Nothing OrElse span.First Is Nothing OrElse span.Second Is Nothing Then
            Return False
        End If

        If span.First.Curve Is Nothing OrElse span.Second.Curve Is Nothing Then
            Return False
        End If

        Return ReferenceEquals(span.First.Curve, span.Second.Curve)

    End Function

    ''' <summary>
    ''' Builds the intent from the endpoint's curve and a fresh sheet point copied from
    ''' endpoint.Point. The endpoint and its Point must not be Nothing, as neither is checked here.
    ''' The second log reads back the sheet point Inventor resolved.
    ''' </summary>
    Private Function CreateEndpointIntent(sheet As Inventor.Sheet,
                                          endpoint As SpanEndpoint,
                                          context As String) As Inventor.GeometryIntent

        Dim point As Inventor.Point2d =
            _inventor.TransientGeometry.CreatePoint2d(
                endpoint.Point.X,
                endpoint.Point.Y)

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("INTENT POINT DIRECT TRY | context=" & context &
                " | point=(" & Fmt(point.X) & "," & Fmt(point.Y) & ")" &
                " | curveHash=" & If(endpoint.Curve Is Nothing, "<null>", endpoint.Curve.GetHashCode().ToString()))
        End If

        Dim intent As Inventor.GeometryIntent =
            sheet.CreateGeometryIntent(endpoint.Curve, point)

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("INTENT POINT DIRECT OK | context=" & context &
                " | pointOnSheet=(" & Fmt(intent.PointOnSheet.X) & "," & Fmt(intent.PointOnSheet.Y) & ")" &
                " | geometry=DrawingCurve")
        End If

        Return intent

    End Function

    ''' <summary>
    ''' Returns the endpoint unchanged when there is nothing to bind to. Otherwise returns a new
    ''' endpoint whose point is the chosen line's actual start or end, so the later intent sits
    ''' exactly on a curve end.
    ''' </summary>
    Private Function BindEndpointToBestCarrier(profile As HoleProfile,
                                               endpoint As SpanEndpoint,
                                               label As String) As SpanEndpoint

        If profile Is Nothing OrElse endpoint Is Nothing OrElse endpoint.Point Is Nothing Then
            Return endpoint
        End If

        Dim candidates As New List(Of CurveInfo)

        ' A line is a candidate if either of its ends lies within AXIS_TOL of the point. The
        ' line's kind is not checked, so lines of any orientation that meet there compete.
        For Each info As CurveInfo In profile.LineCurves
            If IsSamePoint(info.StartPoint, endpoint.Point, AXIS_TOL) OrElse
               IsSamePoint(info.EndPoint, endpoint.Point, AXIS_TOL) Then
                candidates.Add(info)
            End If
        Next

        If candidates.Count = 0 Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("CARRIER SELECT FAIL | label=" & label &
                    " | point=(" & Fmt(endpoint.Point.X) & "," & Fmt(endpoint.Point.Y) & ")")
            End If

            Return endpoint
        End If

        ' The lowest CarrierScore wins, and a tie goes to the shorter ModelLength. OrderBy is
        ' stable, so a full tie keeps the order from profile.LineCurves.
        Dim selected As CurveInfo =
            candidates _
                .OrderBy(Function(x) CarrierScore(x)) _
                .ThenBy(Function(x) x.ModelLength) _
                .First()

        ' Picks whichever end of the chosen line is nearer the point. An exact tie goes to the
        ' start point.
        Dim startSide As Boolean =
            Distance2d(selected.StartPoint, endpoint.Point) <=
            Distance2d(selected.EndPoint, endpoint.Point)

        Dim carrierPoint As Point2d =
            If(startSide, selected.StartPoint, selected.EndPoint)

        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("CARRIER SELECT OK | label=" & label &
                " | point=(" & Fmt(endpoint.Point.X) & "," & Fmt(endpoint.Point.Y) & ")" &
                " | carrierKind=" & selected.Kind.ToString() &
                " | carrierPoint=(" & Fmt(carrierPoint.X) & "," & Fmt(carrierPoint.Y) & ")" &
                " | curve=" & selected.ToLogText())
        End If

        Return New SpanEndpoint() With {
            .Curve = selected.Curve,
            .Point = carrierPoint,
            .Intent = If(startSide,
                         PointIntentEnum.kStartPointIntent,
                         PointIntentEnum.kEndPointIntent),
            .UsePointIntent = True
        }

    End Function

    ''' <summary>
    ''' Compares only the coordinate along the given axis (X when horizontal, Y otherwise) to choose
    ''' the line's start or end. Example: start X 2, end X 8, coord 7.9 gives the end point with
    ''' kEndPointIntent. Ties go to the start.
    ''' </summary>
    Private Function EndpointAtAxis(info As CurveInfo,
                                    coord As Double,
                                    horizontal As Boolean) As SpanEndpoint

        Dim startCoord As Double =
            If(horizontal, info.StartPoint.X, info.StartPoint.Y)

        Dim endCoord As Double =
            If(horizontal, info.EndPoint.X, info.EndPoint.Y)

        Dim startSide As Boolean =
            Math.Abs(startCoord - coord) <= Math.Abs(endCoord - coord)

        Dim point As Point2d =
            If(startSide, info.StartPoint, info.EndPoint)

        Return New SpanEndpoint() With {
            .Curve = info.Curve,
            .Intent = If(startSide, PointIntentEnum.kStartPointIntent,
                                    PointIntentEnum.kEndPointIntent),
            .Point = point,
            .UsePointIntent = True
        }

    End Function

    ''' <summary>
    ''' Lines share a group when their StartPoint offsets across the axis are within AXIS_TOL. That
    ''' is Y for horizontal lines and X for vertical ones.
    ''' </summary>
    Private Function GroupAxisLines(lines As List(Of CurveInfo),
                                    horizontal As Boolean) As List(Of List(Of CurveInfo))

        Dim groups As New List(Of List(Of CurveInfo))

        For Each info As CurveInfo In lines

            Dim coord As Double =
                If(horizontal, info.StartPoint.Y, info.StartPoint.X)

            Dim bucket As List(Of CurveInfo) = Nothing

            ' Each line is compared only with the first member of each group, and joins the first
            ' group that matches. Example: first members at Y 5.0 and 5.0 plus 0.9·AXIS_TOL, and a
            ' new line at 5.0 plus 0.5·AXIS_TOL. The line joins the earlier group, so grouping
            ' depends on input order and groups do not chain.
            For Each group In groups

                Dim groupCoord As Double =
                    If(horizontal, group(0).StartPoint.Y,
                                   group(0).StartPoint.X)

                If Math.Abs(groupCoord - coord) <= AXIS_TOL Then
                    bucket = group
                    Exit For
                End If
            Next

            If bucket Is Nothing Then
                bucket = New List(Of CurveInfo)
                groups.Add(bucket)
            End If

            bucket.Add(info)

        Next

        Return groups

    End Function

    ''' <summary>
    ''' Walks a chain sorted by MinAxis and pushes a covered frontier forward. A gap larger than
    ''' LENGTH_TOL fails, and reaching within LENGTH_TOL of rightCoord succeeds. An empty or Nothing
    ''' chain fails.
    ''' </summary>
    Private Function CoversInterval(chain As List(Of CurveInfo),
                                    leftCoord As Double,
                                    rightCoord As Double,
                                    horizontal As Boolean) As Boolean

        If chain Is Nothing OrElse chain.Count = 0 Then
            Return False
        End If

        Dim currentCoord As Double = leftCoord

        For Each info As CurveInfo In chain

            Dim s As Double = MinAxis(info, horizontal)
            Dim e As Double = MaxAxis(info, horizontal)

            ' Example: left 0, right 10, pieces [0,4], [3,7], [7,10]. The frontier moves 0 → 4 → 7
            ' → 10 and returns True. If the second piece were [5,7], then 5 > 4 + tol and it
            ' returns False.
            If s > currentCoord + LENGTH_TOL Then
                Return False
            End If

            ' Overlapping or nested pieces never move the frontier backwards. A short piece inside
            ' an earlier long one is simply absorbed.
            If e > currentCoord Then
                currentCoord = e
            End If

            If currentCoord >= rightCoord - LENGTH_TOL Then
                Return True
            End If

        Next

        ' Reached when the pieces run out before the right end is covered.
        Return False

    End Function

    ''' <summary>
    ''' A missing endpoint gives the sheet origin rather than Nothing. Both endpoint Points must be
    ''' set, as they are not checked.
    ''' </summary>
    Private Function MidPointOfSpan(span As SpanResult) As Point2d

        If span Is Nothing OrElse span.First Is Nothing OrElse span.Second Is Nothing Then
            Return _inventor.TransientGeometry.CreatePoint2d(0, 0)
        End If

        Return _inventor.TransientGeometry.CreatePoint2d(
            (span.First.Point.X + span.Second.Point.X) / 2.0,
            (span.First.Point.Y + span.Second.Point.Y) / 2.0)

    End Function

    ''' <summary>
    ''' Unlike MidPointOfSpan, this returns Nothing when either endpoint or its point is missing, so
    ''' callers have to check the result.
    ''' </summary>
    Private Function MidPointOfSpanEndpoints(a As SpanEndpoint,
                                             b As SpanEndpoint) As Point2d

        If a Is Nothing OrElse b Is Nothing Then Return Nothing
        If a.Point Is Nothing OrElse b.Point Is Nothing Then Return Nothing

        Return _inventor.TransientGeometry.CreatePoint2d(
            (a.Point.X + b.Point.X) / 2.0,
            (a.Point.Y + b.Point.Y) / 2.0)

    End Function

    ''' <summary>
    ''' Takes the plain average of all line endpoints. Shared corners are counted once for each line
    ''' that ends there, so this is a weighted centroid, not a bounding-box centre. With no usable
    ''' points it returns the origin.
    ''' </summary>
    Private Function GetProfileCenterPoint(profile As HoleProfile) As Point2d

        Dim pts As New List(Of Point2d)

        If profile IsNot Nothing Then

            For Each info As CurveInfo In profile.LineCurves
                If info.StartPoint IsNot Nothing Then pts.Add(info.StartPoint)
                If info.EndPoint IsNot Nothing Then pts.Add(info.EndPoint)
            Next

        End If

        If pts.Count = 0 Then
            Return _inventor.TransientGeometry.CreatePoint2d(0, 0)
        End If

        Return _inventor.TransientGeometry.CreatePoint2d(
            pts.Average(Function(p) p.X),
            pts.Average(Function(p) p.Y))

    End Function

    ''' <summary>
    ''' Tries each strategy in turn and returns the first result that is not Auto. sourceText is
    ''' cleared first and set by the strategy that succeeds, or to "unresolved" when none does.
    ''' </summary>
    Private Function ResolveHoleEntrySide(req As SectionHoleDimensionRequest,
                                         analysis As SectionHoleAnalysis,
                                         ByRef sourceText As String) As SectionPlacementSide

        sourceText = ""

        If req Is Nothing OrElse req.Hole Is Nothing OrElse analysis Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        Dim s As SectionPlacementSide = SectionPlacementSide.Auto

        ' For counterbore, spot-face and countersink holes, the sheet's own counter geometry comes
        ' before the model vector.
        If IsCounteredHole(req.Hole) Then
            s = ResolveCounteredEntrySideFromSheetGeometry(req, analysis, sourceText)
            If s <> SectionPlacementSide.Auto Then Return s
        End If

        s = ResolveEntrySideFromModelVector(req, sourceText)
        If s <> SectionPlacementSide.Auto Then Return s

        ' Falls back to HoleDiameter when no positive feature diameter was measured.
        Dim featureDiameter As Double =
            If(analysis.FeatureDiameter > 0, analysis.FeatureDiameter, analysis.HoleDiameter)

        If IsCounteredHole(req.Hole) Then
            s = ResolveEntrySideFromDiameterCurve(req,
                                          analysis,
                                          featureDiameter,
                                          "feature diameter",
                                          sourceText)
            If s <> SectionPlacementSide.Auto Then Return s
        End If

        s = ResolveEntrySideFromDiameterCurve(req,
                                      analysis,
                                      analysis.HoleDiameter,
                                      "hole diameter",
                                      sourceText)
        If s <> SectionPlacementSide.Auto Then Return s

        ' Last resort: the position of the analysis anchor curve.
        s = ResolveEntrySideFromCurvePosition(req,
                                              analysis,
                                              analysis.AnchorCurve,
                                              "anchor curve",
                                              sourceText)
        If s <> SectionPlacementSide.Auto Then Return s

        sourceText = "unresolved"
        Return SectionPlacementSide.Auto

    End Function

    ''' <summary>
    ''' Any exception from reading the hole type or resolving the side is swallowed and gives Auto,
    ''' so the caller moves on to the model vector. Hole types not listed here also give Auto.
    ''' </summary>
    Private Function ResolveCounteredEntrySideFromSheetGeometry(req As SectionHoleDimensionRequest,
                                                                analysis As SectionHoleAnalysis,
                                                                ByRef sourceText As String) As SectionPlacementSide

        If req Is Nothing OrElse req.Hole Is Nothing OrElse analysis Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        Try
            Select Case req.Hole.HoleType
                Case HoleTypeEnum.kCounterSinkHole
                    Return ResolveCounterSinkEntrySideFromSlopedLines(req, analysis, sourceText)
                Case HoleTypeEnum.kCounterBoreHole, HoleTypeEnum.kSpotFaceHole
                    ' Counterbore and spot-face holes are only tried when a counter diameter was
                    ' measured. Otherwise they give Auto.
                    If analysis.FeatureDiameter > 0 Then
                        Return ResolveEntrySideFromDiameterCurve(req,
                                                     analysis,
                                                     analysis.FeatureDiameter,
                                                     "counter feature geometry",
                                                     sourceText)
                    End If
            End Select
        Catch
        End Try

        Return SectionPlacementSide.Auto

    End Function

    ''' <summary>
    ''' The countersink cone appears as sloped lines. The sloped endpoint farthest from the profile
    ''' centre, measured across the section axis, marks the wide end, and its sign gives the side.
    ''' </summary>
    Private Function ResolveCounterSinkEntrySideFromSlopedLines(req As SectionHoleDimensionRequest,
                                                                analysis As SectionHoleAnalysis,
                                                                ByRef sourceText As String) As SectionPlacementSide

        If req Is Nothing OrElse analysis Is Nothing OrElse analysis.Profile Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        If analysis.Profile.SlopedLines Is Nothing OrElse analysis.Profile.SlopedLines.Count = 0 Then
            Return SectionPlacementSide.Auto
        End If

        Dim centerPoint As Point2d = GetProfileCenterPoint(analysis.Profile)

        If centerPoint Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        Dim bestDelta As Double = 0.0
        Dim found As Boolean = False

        For Each info As CurveInfo In analysis.Profile.SlopedLines
            If info Is Nothing Then Continue For
            ConsiderCounterSinkEntryPoint(req, centerPoint, info.StartPoint, bestDelta, found)
            ConsiderCounterSinkEntryPoint(req, centerPoint, info.EndPoint, bestDelta, found)
        Next

        ' If the farthest sloped point is within AXIS_TOL of the centre, no side can be told, so
        ' Auto is returned.
        If Not found OrElse Math.Abs(bestDelta) <= AXIS_TOL Then
            Return SectionPlacementSide.Auto
        End If

        sourceText = "sheet countersink sloped geometry"

        ' Example for a horizontal section: centre Y 10, sloped endpoints at Y 12.5 and 7. The
        ' deltas are 2.5 and −3, so bestDelta is −3 and the result is Bottom.
        If req.IsHorizontalSection Then
            Return If(bestDelta > 0, SectionPlacementSide.Top, SectionPlacementSide.Bottom)
        End If

        Return If(bestDelta > 0, SectionPlacementSide.Right, SectionPlacementSide.Left)

    End Function

    ''' <summary>
    ''' Keeps the delta with the largest absolute value seen so far, measured along Y for horizontal
    ''' sections and X otherwise. An equal magnitude does not replace the earlier value, so the
    ''' first one found wins a tie.
    ''' </summary>
    Private Sub ConsiderCounterSinkEntryPoint(req As SectionHoleDimensionRequest,
                                              center As Point2d,
                                              point As Point2d,
                                              ByRef bestDelta As Double,
                                              ByRef found As Boolean)

        If req Is Nothing OrElse center Is Nothing OrElse point Is Nothing Then Return

        Dim delta As Double =
            If(req.IsHorizontalSection,
               point.Y - center.Y,
               point.X - center.X)

        If Not found OrElse Math.Abs(delta) > Math.Abs(bestDelta) Then
            bestDelta = delta
            found = True
        End If

    End Sub

    ''' <summary>
    ''' Reads the hole's depth direction from the model and takes the side opposite its projection
    ''' into the view. sourceText is set only when that gives a side.
    ''' </summary>
    Private Function ResolveEntrySideFromModelVector(req As SectionHoleDimensionRequest,
                                                    ByRef sourceText As String) As SectionPlacementSide

        Dim vx As Double = 0.0
        Dim vy As Double = 0.0
        Dim vz As Double = 0.0

        If Not TryGetHoleDepthDirectionVector(req.Hole, vx, vy, vz) Then
            Return SectionPlacementSide.Auto
        End If

        Dim s As SectionPlacementSide =
            SideOppositeProjectedModelVector(req, vx, vy, vz)

        If s <> SectionPlacementSide.Auto Then
            sourceText = "model depth vector"
        End If

        Return s

    End Function

    ''' <summary>
    ''' Tries three sources in order: the extent's Direction, the placement definition's Direction,
    ''' then the placement plane normal. The first vector that can be read wins.
    ''' </summary>
    Private Function TryGetHoleDepthDirectionVector(hole As HoleFeature,
                                                    ByRef vx As Double,
                                                    ByRef vy As Double,
                                                    ByRef vz As Double) As Boolean

        If hole Is Nothing Then Return False

        Dim extent As Object = TryGetObjectProperty(hole, "Extent")
        ' The extent result is passed on without a null check, so a missing Extent has to come
        ' back as a Nothing direction.
        Dim direction As Object = TryGetObjectProperty(extent, "Direction")

        If TryReadVectorFromObject(direction, vx, vy, vz) Then Return True

        Dim placementDefinition As Object = TryGetObjectProperty(hole, "PlacementDefinition")
        Dim placementDirection As Object = TryGetObjectProperty(placementDefinition, "Direction")

        If TryReadVectorFromObject(placementDirection, vx, vy, vz) Then Return True

        ' A plane normal has no depth sense of its own. When the extent's Direction text names a
        ' negative, reversed or opposite direction, the normal is flipped to point the way the
        ' hole is cut.
        If TryGetHolePlacementNormalVector(hole, vx, vy, vz) Then
            Dim dirText As String = If(direction Is Nothing, "", direction.ToString().ToUpperInvariant())

            If dirText.Contains("NEGATIVE") OrElse dirText.Contains("REVERSE") OrElse dirText.Contains("OPPOSITE") Then
                vx = -vx
                vy = -vy
                vz = -vz
            End If

            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Collects possible planar sources from the placement definition and then the hole's sketch.
    ''' Each is tried through the recursive vector reader, and the first that gives a vector wins.
    ''' The order of the list sets priority.
    ''' </summary>
    Private Function TryGetHolePlacementNormalVector(hole As HoleFeature,
                                                     ByRef vx As Double,
                                                     ByRef vy As Double,
                                                     ByRef vz As Double) As Boolean

        If hole Is Nothing Then Return False

        Dim placementDefinition As Object = TryGetObjectProperty(hole, "PlacementDefinition")
        Dim sketch As Object = TryGetObjectProperty(hole, "Sketch")

        Dim candidates As New List(Of Object)

        AddObjectIfNotNothing(candidates, TryGetObjectProperty(placementDefinition, "Plane"))
        AddObjectIfNotNothing(candidates, TryGetObjectProperty(placementDefinition, "Face"))
        AddObjectIfNotNothing(candidates, TryGetObjectProperty(placementDefinition, "PlanarEntity"))
        AddObjectIfNotNothing(candidates, TryGetObjectProperty(placementDefinition, "PlanarEntityGeometry"))

        AddObjectIfNotNothing(candidates, TryGetObjectProperty(sketch, "PlanarEntity"))
        AddObjectIfNotNothing(candidates, TryGetObjectProperty(sketch, "PlanarEntityGeometry"))
        AddObjectIfNotNothing(candidates, TryGetObjectProperty(sketch, "Plane"))

        AddObjectIfNotNothing(candidates, placementDefinition)
        AddObjectIfNotNothing(candidates, sketch)

        For Each item As Object In candidates
            If TryReadVectorFromObject(item, vx, vy, vz) Then Return True
        Next

        Return False

    End Function

    Private Sub AddObjectIfNotNothing(target As List(Of Object), value As Object)
        If target Is Nothing Then Exit Sub
        If value Is Nothing Then Exit Sub
        target.Add(value)
    End Sub

    ''' <summary>
    ''' Reads components straight from the object if it can. Otherwise it looks in a fixed list of
    ''' child properties in order, recursing up to depth 4, so at most five levels are searched.
    ''' </summary>
    Private Function TryReadVectorFromObject(source As Object,
                                             ByRef vx As Double,
                                             ByRef vy As Double,
                                             ByRef vz As Double,
                                             Optional depth As Integer = 0) As Boolean
        If source Is Nothing Then Return False
        If depth > 4 Then Return False

        If TryReadDirectVectorComponents(source, vx, vy, vz) Then Return True

        Dim childNames() As String = {
            "Vector", "Direction", "Normal", "Axis", "AxisVector", "UnitVector",
            "Geometry", "Plane", "Face", "PlanarEntity", "PlanarEntityGeometry"
        }

        For Each childName As String In childNames
            Dim child As Object = TryGetObjectProperty(source, childName)
            If child Is Nothing Then Continue For
            ' Skips a property that returns the same object, which would otherwise recurse on
            ' itself until the depth limit.
            If ReferenceEquals(child, source) Then Continue For
            If TryReadVectorFromObject(child, vx, vy, vz, depth + 1) Then Return True
        Next

        Return False

    End Function

End Class
