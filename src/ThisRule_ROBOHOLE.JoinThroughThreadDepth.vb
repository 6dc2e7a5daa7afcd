' Measures how far a thread can run along a given axis, in millimetres, from the planar faces that
' border the edges of captured cylinder faces. Each bordering plane is hit by the axis, and the
' hit becomes a candidate position in centimetres along the axis. A candidate also carries an end
' correction of radius times the tangent of the tilt between the axis and the plane. If fewer than
' two distinct plane positions are found, the centres of the cylinders' edges are added as extra
' candidates with no correction. Candidates are sorted and merged within 0.001 cm; the start is
' the one nearest the axis origin, and the end is the one that minimises corrected distance from
' the start. The last function uses the same axis projection to pick a round cylinder edge nearest
' to or farthest from the axis origin, together with its bordering planar face.
Imports Inventor
Imports System.IO
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    Private Function MeasureJoinThroughThreadDepthMmFromCylinderAdjacentPlanarFaces(
    ByVal axisOrigin As Inventor.Point,
    ByVal axisDirection As Inventor.UnitVector,
    ByVal captureSeed As RoboJoinFeatureCaptureSeed
) As Double

        ' Missing inputs give 0 rather than an error, so callers must treat 0 as "no usable depth"
        ' as well as a true zero length.
        If axisOrigin Is Nothing Then Return 0.0
        If axisDirection Is Nothing Then Return 0.0
        If captureSeed Is Nothing Then Return 0.0

        If captureSeed.Cylinders Is Nothing OrElse captureSeed.Cylinders.Count = 0 Then
            JoinCaptureLog("AvailableThreadDepth | cylinders=0")
            Return 0.0
        End If

        ' Only the cylinders returned by GetJoinMainCapturedCylinders feed the candidates; if none
        ' remain, the depth is 0.
        Dim mainCylinders As List(Of RoboJoinCapturedCylinder) = GetJoinMainCapturedCylinders(captureSeed.Cylinders)
        If mainCylinders Is Nothing OrElse mainCylinders.Count = 0 Then
            JoinCaptureLog("AvailableThreadDepth | mainCylinders=0")
            Return 0.0
        End If

        Dim planarCandidates As List(Of RoboJoinAxisBoundaryCandidate) =
        CollectJoinAxisBoundaryCandidatesFromCylinderAdjacentPlanarFaces(mainCylinders, axisOrigin, axisDirection)

        If planarCandidates Is Nothing Then
            planarCandidates = New List(Of RoboJoinAxisBoundaryCandidate)()
        End If

        ' The merged list starts as a copy of the plane candidates, so the edge-centre fallback
        ' below adds to them rather than replacing them.
        Dim mergedCandidates As New List(Of RoboJoinAxisBoundaryCandidate)(planarCandidates)

        ' This first merge only decides whether the fallback is needed. The tolerance argument is
        ' divided by 10 inside, so 0.01 becomes 0.001 cm along the axis.
        Dim uniqueCandidates As List(Of RoboJoinAxisBoundaryCandidate) =
        BuildJoinUniqueSortedAxisBoundaryCandidates(planarCandidates, 0.01)

        ' A length needs two distinct axis positions, so one plane hit, or several that merge into
        ' one, triggers the edge-centre fallback.
        If uniqueCandidates Is Nothing OrElse uniqueCandidates.Count < 2 Then
            JoinCaptureLog(
            "AvailableThreadDepth | planar path insufficient | count=" &
            If(uniqueCandidates Is Nothing, 0, uniqueCandidates.Count).ToString() &
            " | trying round-edge center fallback"
        )

            Dim centerCandidates As List(Of RoboJoinAxisBoundaryCandidate) =
            CollectJoinAxisBoundaryCandidatesFromCylinderEdgeCenters(mainCylinders, axisOrigin, axisDirection)

            If centerCandidates IsNot Nothing AndAlso centerCandidates.Count > 0 Then
                mergedCandidates.AddRange(centerCandidates)
            End If
        End If

        If mergedCandidates Is Nothing OrElse mergedCandidates.Count < 2 Then
            JoinCaptureLog(
            "AvailableThreadDepth | mergedCandidates<2 | count=" &
            If(mergedCandidates Is Nothing, 0, mergedCandidates.Count).ToString()
        )
            Return 0.0
        End If

        ' Merging again after the fallback collapses centre positions that coincide with plane
        ' positions. Centre candidates carry zero correction, so at a shared position the larger
        ' plane correction survives.
        uniqueCandidates = BuildJoinUniqueSortedAxisBoundaryCandidates(mergedCandidates, 0.01)

        If uniqueCandidates Is Nothing OrElse uniqueCandidates.Count < 2 Then
            JoinCaptureLog(
            "AvailableThreadDepth | uniqueCandidates<2 | count=" &
            If(uniqueCandidates Is Nothing, 0, uniqueCandidates.Count).ToString()
        )
            Return 0.0
        End If

        ' The start is the candidate closest to the axis origin by absolute position, so the sign
        ' of the axis direction does not affect which boundary is chosen.
        Dim startCand As RoboJoinAxisBoundaryCandidate = FindJoinStartBoundaryCandidate(uniqueCandidates, 0.01)
        If startCand Is Nothing Then
            JoinCaptureLog("AvailableThreadDepth | startCand=None")
            Return 0.0
        End If

        ' The end search skips positions within tolerance of the start, and it may pick a position
        ' on either side of it.
        Dim endCand As RoboJoinAxisBoundaryCandidate =
        FindJoinEndBoundaryCandidateWithEndOnlyCorrection(uniqueCandidates, startCand, 0.01)

        If endCand Is Nothing Then
            JoinCaptureLog("AvailableThreadDepth | endCand=None")
            Return 0.0
        End If

        ' Worked example: start at 0.0 cm and end at 1.5 cm with a correction of 0.06 cm gives a
        ' raw 1.5 cm and a corrected 1.44 cm, which returns 14.4 mm.
        Dim rawAxisDistCm As Double = Math.Abs(endCand.ParamCm - startCand.ParamCm)
        ' Only the end boundary's correction is subtracted, which is why the log below always
        ' reports the start correction as 0.
        Dim correctedDistCm As Double = rawAxisDistCm - Math.Max(0.0, endCand.CorrectionCm)

        ' A correction larger than the raw span would give a negative depth, so the depth is
        ' clamped to zero.
        If correctedDistCm < 0.0 Then correctedDistCm = 0.0

        ' Positions are in centimetres, so multiplying by 10 gives the millimetres that are logged
        ' and returned.
        Dim rawDistMm As Double = rawAxisDistCm * 10.0
        Dim correctedDistMm As Double = correctedDistCm * 10.0

        JoinCaptureLog(
        "AvailableThreadDepth | " &
        "mainCylinders=" & mainCylinders.Count.ToString() &
        " | planarCandidates=" & BuildJoinAxisBoundaryCandidateListText(planarCandidates) &
        " | mergedCandidates=" & BuildJoinAxisBoundaryCandidateListText(mergedCandidates) &
        " | uniqueCandidates=" & BuildJoinAxisBoundaryCandidateListText(uniqueCandidates) &
        " | startTcm=" & startCand.ParamCm.ToString("0.######", CultureInfo.InvariantCulture) &
        " | endTcm=" & endCand.ParamCm.ToString("0.######", CultureInfo.InvariantCulture) &
        " | startCorrMm=0" &
        " | endCorrMm=" & (Math.Max(0.0, endCand.CorrectionCm) * 10.0).ToString("0.###", CultureInfo.InvariantCulture) &
        " | rawDistMm=" & rawDistMm.ToString("0.###", CultureInfo.InvariantCulture) &
        " | correctedDistMm=" & correctedDistMm.ToString("0.###", CultureInfo.InvariantCulture)
    )

        Return Math.Max(0.0, correctedDistMm)
    End Function


    ''' <summary>
    ''' Produces at most one candidate per edge of each cylinder face, so a cylinder with planes at
    ''' both ends contributes two positions.
    ''' </summary>
    Private Function CollectJoinAxisBoundaryCandidatesFromCylinderAdjacentPlanarFaces(
        ByVal cylinders As List(Of RoboJoinCapturedCylinder),
        ByVal axisOrigin As Inventor.Point,
        ByVal axisDirection As Inventor.UnitVector
    ) As List(Of RoboJoinAxisBoundaryCandidate)

        Dim results As New List(Of RoboJoinAxisBoundaryCandidate)()

        If cylinders Is Nothing OrElse cylinders.Count = 0 Then Return results
        If axisOrigin Is Nothing Then Return results
        If axisDirection Is Nothing Then Return results

        For Each cyl As RoboJoinCapturedCylinder In cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For
            If cyl.Face Is Nothing Then Continue For

            ' A face whose containing occurrence cannot be read, or is Nothing, is skipped
            ' entirely, because its edges cannot be placed in the occurrence's context.
            Dim occurrence As ComponentOccurrence = Nothing
            Try
                occurrence = cyl.Face.ContainingOccurrence
            Catch
                occurrence = Nothing
            End Try
            If occurrence Is Nothing Then Continue For

            For Each inventorEdge As Inventor.Edge In cyl.Face.Edges
                If inventorEdge Is Nothing Then Continue For

                ' Each edge is converted with ToEdgeProxySafe against the cylinder's occurrence
                ' before the bordering face is looked up; edges that fail to convert are skipped.
                Dim edgeProxy As Inventor.EdgeProxy = ToEdgeProxySafe(inventorEdge, occurrence)
                If edgeProxy Is Nothing Then Continue For

                Dim candidate As RoboJoinAxisBoundaryCandidate = Nothing
                ' The cylinder's own radius is passed through so the tilt correction is scaled to
                ' this cylinder.
                If TryGetJoinAxisBoundaryCandidateFromCylinderEdgeAdjacentPlanarFace(
                cyl.Face,
                edgeProxy,
                axisOrigin,
                axisDirection,
                cyl.RadiusCm,
                candidate
            ) Then
                    results.Add(candidate)
                    JoinCaptureLog(
                    "AvailableThreadDepth | accepted edge | edge=" & JoinEdgeText(edgeProxy) &
                    " | axisParamCm=" & candidate.ParamCm.ToString("0.######", CultureInfo.InvariantCulture) &
                    " | correctionMm=" & (candidate.CorrectionCm * 10.0).ToString("0.###", CultureInfo.InvariantCulture)
                )
                End If
            Next
        Next

        Return results
    End Function

    ''' <summary>
    ''' Returns True only when a bordering planar face exists and the axis meets its plane. The
    ''' candidate's position is the hit point projected onto the axis, and its correction is never
    ''' negative.
    ''' </summary>
    Private Function TryGetJoinAxisBoundaryCandidateFromCylinderEdgeAdjacentPlanarFace(
        ByVal cylinderFace As Inventor.FaceProxy,
        ByVal edgeProxy As Inventor.EdgeProxy,
        ByVal axisOrigin As Inventor.Point,
        ByVal axisDirection As Inventor.UnitVector,
        ByVal cylinderRadiusCm As Double,
        ByRef candidate As RoboJoinAxisBoundaryCandidate
    ) As Boolean

        ' The output is cleared first so every False return leaves candidate as Nothing.
        candidate = Nothing

        If cylinderFace Is Nothing Then Return False
        If edgeProxy Is Nothing Then Return False
        If axisOrigin Is Nothing Then Return False
        If axisDirection Is Nothing Then Return False
        If cylinderRadiusCm <= 0.0 Then Return False

        ' The cylinder face itself is excluded, so the result is the plane on the other side of
        ' the shared edge.
        Dim adjacentPlanarFace As Inventor.FaceProxy =
        GetAdjacentPlanarFaceFromEdgeExcludingFace(edgeProxy, cylinderFace)

        If adjacentPlanarFace Is Nothing Then Return False

        ' The axis line is rebuilt for every edge, and an invalid line rejects the edge.
        Dim axisLine As RoboJoinAxisLine = CreateJoinAxisLine(axisOrigin, axisDirection)
        If axisLine Is Nothing OrElse Not axisLine.IsValid() Then Return False

        ' An axis parallel to the plane, or any other failed intersection, gives Nothing and the
        ' edge is rejected.
        Dim hitPoint As Inventor.Point = IntersectJoinAxisWithFacePlaneSafe(axisLine, adjacentPlanarFace)
        If hitPoint Is Nothing Then Return False

        Dim paramCm As Double = ProjectPointToJoinAxisParamCm(axisOrigin, axisDirection, hitPoint)

        Dim correctionCm As Double = ResolveJoinAxisEndCorrectionCm(axisDirection, adjacentPlanarFace, cylinderRadiusCm)

        candidate = New RoboJoinAxisBoundaryCandidate() With {
        .ParamCm = paramCm,
        .CorrectionCm = Math.Max(0.0, correctionCm)
    }

        Return True
    End Function

    ''' <summary>
    ''' Computes radius times the tangent of the angle between the axis and the plane's normal. This
    ''' is how far along the axis a tilted plane rises across the cylinder's radius. Any non-planar
    ''' face, missing geometry or degenerate vector gives 0.
    ''' </summary>
    Private Function ResolveJoinAxisEndCorrectionCm(
        ByVal axisDirection As Inventor.UnitVector,
        ByVal planarFace As Inventor.FaceProxy,
        ByVal radiusCm As Double
    ) As Double

        If axisDirection Is Nothing Then Return 0.0
        If planarFace Is Nothing Then Return 0.0
        If planarFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return 0.0
        If radiusCm <= 0.0 Then Return 0.0

        Dim planeGeom As Inventor.Plane = Nothing
        Try
            ' A failure reading the face geometry is treated the same as a non-plane, giving no
            ' correction.
            planeGeom = TryCast(planarFace.Geometry, Inventor.Plane)
        Catch
            planeGeom = Nothing
        End Try

        If planeGeom Is Nothing Then Return 0.0
        If planeGeom.Normal Is Nothing Then Return 0.0

        Dim axisX As Double = axisDirection.X
        Dim axisY As Double = axisDirection.Y
        Dim axisZ As Double = axisDirection.Z

        Dim normalX As Double = planeGeom.Normal.X
        Dim normalY As Double = planeGeom.Normal.Y
        Dim normalZ As Double = planeGeom.Normal.Z

        Dim axisLen As Double = Math.Sqrt(axisX * axisX + axisY * axisY + axisZ * axisZ)
        Dim normalLen As Double = Math.Sqrt(normalX * normalX + normalY * normalY + normalZ * normalZ)

        ' Lengths are recomputed rather than trusted as unit length, and near-zero vectors would
        ' divide by zero below.
        If axisLen <= 0.0000001 Then Return 0.0
        If normalLen <= 0.0000001 Then Return 0.0

        ' The absolute value makes the result independent of which way the normal points; the
        ' clamps keep rounding from pushing cosA out of [0, 1].
        Dim cosA As Double = Math.Abs((axisX * normalX + axisY * normalY + axisZ * normalZ) / (axisLen * normalLen))
        If cosA > 1.0 Then cosA = 1.0
        If cosA < 0.0 Then cosA = 0.0

        ' cosA near 1 means the plane is square to the axis, so there is no tilt. cosA near 0
        ' means the plane runs along the axis, where the tangent would blow up; both give 0.
        If cosA >= 0.9999999 Then Return 0.0
        If cosA <= 0.0000001 Then Return 0.0

        Dim sinA As Double = Math.Sqrt(Math.Max(0.0, 1.0 - (cosA * cosA)))
        Dim tanA As Double = sinA / cosA

        ' Worked example: radius 0.25 cm and a normal 60 degrees off the axis give cosA 0.5 and
        ' tanA about 1.732, so the correction is about 0.433 cm (4.33 mm).
        Dim correctionCm As Double = radiusCm * tanA

        Return Math.Max(0.0, correctionCm)
    End Function


    ''' <summary>
    ''' This is the fallback source of candidates. It turns each edge of the cylinder faces into an
    ''' axis position via its centre and never adds an end correction.
    ''' </summary>
    Private Function CollectJoinAxisBoundaryCandidatesFromCylinderEdgeCenters(
        ByVal cylinders As List(Of RoboJoinCapturedCylinder),
        ByVal axisOrigin As Inventor.Point,
        ByVal axisDirection As Inventor.UnitVector
    ) As List(Of RoboJoinAxisBoundaryCandidate)

        Dim results As New List(Of RoboJoinAxisBoundaryCandidate)()

        If cylinders Is Nothing OrElse cylinders.Count = 0 Then Return results
        If axisOrigin Is Nothing Then Return results
        If axisDirection Is Nothing Then Return results

        ' Unlike the plane path, the axis line is built once and reused for all edges; an invalid
        ' line yields an empty list.
        Dim axisLine As RoboJoinAxisLine = CreateJoinAxisLine(axisOrigin, axisDirection)
        If axisLine Is Nothing OrElse Not axisLine.IsValid() Then Return results

        For Each cyl As RoboJoinCapturedCylinder In cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For
            If cyl.Face Is Nothing Then Continue For

            Dim occurrence As ComponentOccurrence = Nothing
            Try
                occurrence = cyl.Face.ContainingOccurrence
            Catch
                occurrence = Nothing
            End Try
            If occurrence Is Nothing Then Continue For

            For Each inventorEdge As Inventor.Edge In cyl.Face.Edges
                If inventorEdge Is Nothing Then Continue For

                Dim edgeProxy As Inventor.EdgeProxy = ToEdgeProxySafe(inventorEdge, occurrence)
                If edgeProxy Is Nothing Then Continue For

                Dim paramCm As Double = 0.0
                ' Edges for which TryGetJoinAxisParamFromCylinderEdgeCenter returns False
                ' contribute nothing.
                If TryGetJoinAxisParamFromCylinderEdgeCenter(edgeProxy, axisLine, paramCm) Then
                    results.Add(New RoboJoinAxisBoundaryCandidate() With {
                    .ParamCm = paramCm,
                    .CorrectionCm = 0.0
                })

                    JoinCaptureLog(
                    "AvailableThreadDepth | center fallback accepted edge | edge=" & JoinEdgeText(edgeProxy) &
                    " | axisParamCm=" & paramCm.ToString("0.######", CultureInfo.InvariantCulture) &
                    " | correctionMm=0"
                )
                End If
            Next
        Next

        Return results
    End Function


    ''' <summary>
    ''' Sorts candidates by axis position and collapses runs closer than the tolerance into one new
    ''' candidate per group, keeping the largest correction. The inputs are not edited, and Nothing
    ''' entries are dropped.
    ''' </summary>
    Private Function BuildJoinUniqueSortedAxisBoundaryCandidates(
        ByVal rawCandidates As List(Of RoboJoinAxisBoundaryCandidate),
        ByVal tolMm As Double
    ) As List(Of RoboJoinAxisBoundaryCandidate)

        Dim result As New List(Of RoboJoinAxisBoundaryCandidate)()

        If rawCandidates Is Nothing OrElse rawCandidates.Count = 0 Then Return result

        Dim sorted As List(Of RoboJoinAxisBoundaryCandidate) =
        rawCandidates.
        Where(Function(x) x IsNot Nothing).
        OrderBy(Function(x) x.ParamCm).
        ToList()

        If sorted.Count = 0 Then Return result

        ' The tolerance argument is divided by 10, so 0.01 becomes 0.001 cm; its sign is ignored.
        Dim tolCm As Double = Math.Abs(tolMm) / 10.0
        Dim cur As New RoboJoinAxisBoundaryCandidate() With {
        .ParamCm = sorted(0).ParamCm,
        .CorrectionCm = Math.Max(0.0, sorted(0).CorrectionCm)
    }

        For i As Integer = 1 To sorted.Count - 1
            Dim item As RoboJoinAxisBoundaryCandidate = sorted(i)
            If item Is Nothing Then Continue For

            ' Each item is compared with the first position of the current group, not the previous
            ' item. Example: 0.0, 0.0008 and 0.0016 give two groups, at 0.0 and 0.0016, because
            ' 0.0016 is more than 0.001 from 0.0.
            If Math.Abs(item.ParamCm - cur.ParamCm) <= tolCm Then
                ' The group's correction starts clamped at zero, so a negative item correction can
                ' never replace it.
                If item.CorrectionCm > cur.CorrectionCm Then
                    cur.CorrectionCm = item.CorrectionCm
                End If
            Else
                result.Add(cur)
                cur = New RoboJoinAxisBoundaryCandidate() With {
                .ParamCm = item.ParamCm,
                .CorrectionCm = Math.Max(0.0, item.CorrectionCm)
            }
            End If
        Next

        ' The last open group is never added inside the loop, so it is appended here; any
        ' non-empty input yields at least one result.
        result.Add(cur)
        Return result
    End Function

    ''' <summary>
    ''' Builds the bracketed text used in log lines: positions in centimetres to six decimals, and
    ''' corrections clamped at zero and shown in millimetres.
    ''' </summary>
    Private Function BuildJoinAxisBoundaryCandidateListText(ByVal values As List(Of RoboJoinAxisBoundaryCandidate)) As String
        If values Is Nothing OrElse values.Count = 0 Then Return "[]"

        Dim parts As New List(Of String)()
        For Each item As RoboJoinAxisBoundaryCandidate In values
            If item Is Nothing Then Continue For
            parts.Add(
            "{t=" & item.ParamCm.ToString("0.######", CultureInfo.InvariantCulture) &
            ",corrMm=" & (Math.Max(0.0, item.CorrectionCm) * 10.0).ToString("0.###", CultureInfo.InvariantCulture) & "}"
        )
        Next

        Return "[" & String.Join(", ", parts) & "]"
    End Function

    ''' <summary>
    ''' Picks the candidate with the smallest absolute axis position. Within the tolerance, a
    ''' candidate with a smaller correction wins, and an exact tie keeps the earlier one. Example:
    ''' candidates at -0.3 and 0.8 cm choose -0.3, since 0.3 is nearer the origin.
    ''' </summary>
    Private Function FindJoinStartBoundaryCandidate(
     ByVal candidates As List(Of RoboJoinAxisBoundaryCandidate),
     ByVal tolMm As Double
    ) As RoboJoinAxisBoundaryCandidate

        If candidates Is Nothing OrElse candidates.Count = 0 Then Return Nothing

        Dim tolCm As Double = Math.Abs(tolMm) / 10.0

        Dim result As RoboJoinAxisBoundaryCandidate = Nothing
        Dim bestAbsParamCm As Double = Double.MaxValue
        Dim bestCorrectionSizeCm As Double = Double.MaxValue

        For Each item As RoboJoinAxisBoundaryCandidate In candidates
            If item Is Nothing Then Continue For

            Dim absParamCm As Double = Math.Abs(item.ParamCm)
            Dim corrCm As Double = Math.Max(0.0, item.CorrectionCm)

            ' The first non-Nothing item seeds the best values, so the later comparisons never see
            ' Double.MaxValue.
            If result Is Nothing Then
                result = item
                bestAbsParamCm = absParamCm
                bestCorrectionSizeCm = corrCm
                Continue For
            End If

            ' A candidate must be nearer by more than the tolerance to win outright; otherwise it
            ' only wins the tie-break on a smaller correction.
            If absParamCm < (bestAbsParamCm - tolCm) Then
                result = item
                bestAbsParamCm = absParamCm
                bestCorrectionSizeCm = corrCm
            ElseIf Math.Abs(absParamCm - bestAbsParamCm) <= tolCm Then
                If corrCm < bestCorrectionSizeCm Then
                    result = item
                    bestAbsParamCm = absParamCm
                    bestCorrectionSizeCm = corrCm
                End If
            End If
        Next

        Return result
    End Function


    ''' <summary>
    ''' Chooses the end candidate that minimises raw distance from the start minus its own
    ''' correction. Among near-equal results it prefers the farther raw position. Returns Nothing
    ''' when every candidate lies within tolerance of the start.
    ''' </summary>
    Private Function FindJoinEndBoundaryCandidateWithEndOnlyCorrection(
        ByVal candidates As List(Of RoboJoinAxisBoundaryCandidate),
        ByVal startCand As RoboJoinAxisBoundaryCandidate,
        ByVal tolMm As Double
    ) As RoboJoinAxisBoundaryCandidate

        If candidates Is Nothing OrElse candidates.Count = 0 Then Return Nothing
        If startCand Is Nothing Then Return Nothing

        Dim tolCm As Double = Math.Abs(tolMm) / 10.0

        Dim result As RoboJoinAxisBoundaryCandidate = Nothing
        Dim bestEffectiveDistCm As Double = Double.MaxValue
        Dim bestRawDistCm As Double = Double.MaxValue

        For Each item As RoboJoinAxisBoundaryCandidate In candidates
            If item Is Nothing Then Continue For

            Dim rawDistCm As Double = Math.Abs(item.ParamCm - startCand.ParamCm)
            ' This excludes the start itself, and any candidate merged onto it, from being its own
            ' end.
            If rawDistCm <= tolCm Then Continue For

            Dim endCorrCm As Double = Math.Max(0.0, item.CorrectionCm)
            ' Worked example: start 0, candidates at 1.0 (correction 0) and 1.5 (correction 0.6)
            ' give effective distances 1.0 and 0.9, so 1.5 is chosen.
            Dim effectiveDistCm As Double = rawDistCm - endCorrCm
            If effectiveDistCm < 0.0 Then effectiveDistCm = 0.0

            If result Is Nothing Then
                result = item
                bestEffectiveDistCm = effectiveDistCm
                bestRawDistCm = rawDistCm
                Continue For
            End If

            ' Effective distances within the tolerance of the current best count as ties rather
            ' than improvements.
            If effectiveDistCm < (bestEffectiveDistCm - tolCm) Then
                result = item
                bestEffectiveDistCm = effectiveDistCm
                bestRawDistCm = rawDistCm
            ElseIf Math.Abs(effectiveDistCm - bestEffectiveDistCm) <= tolCm Then
                ' On a tie, the larger raw distance wins, so the farther boundary is kept when
                ' corrections make two ends equivalent.
                If rawDistCm > bestRawDistCm Then
                    result = item
                    bestEffectiveDistCm = effectiveDistCm
                    bestRawDistCm = rawDistCm
                End If
            End If
        Next

        Return result
    End Function


    ''' <summary>
    ''' Among the round edges of the cylindrical feature faces whose centres lie within axisTolCm of
    ''' the axis, picks the edge whose centre is farthest from the axis origin when preferTargetEnd
    ''' is set, and nearest otherwise. Ties within 1e-7 cm are broken by larger radius. The seat
    ''' face is that edge's bordering planar face.
    ''' </summary>
    Private Function TryResolvePlainTappedEdgeFromFeatureCylindersLegacy(ByVal featureFaces As List(Of Inventor.FaceProxy),
                                                                     ByVal axis As RoboJoinAxisLine,
                                                                     ByVal preferTargetEnd As Boolean,
                                                                     ByRef resolvedSeatFace As Inventor.FaceProxy,
                                                                     ByRef resolvedInsertEdge As Inventor.EdgeProxy,
                                                                     Optional ByVal axisTolCm As Double = 0.02) As Boolean
        resolvedSeatFace = Nothing
        resolvedInsertEdge = Nothing

        If featureFaces Is Nothing OrElse featureFaces.Count = 0 Then Return False
        If axis Is Nothing OrElse Not axis.IsValid() Then Return False
        If axis.Origin Is Nothing OrElse axis.Direction Is Nothing Then Return False

        Dim insertChosen As Inventor.EdgeProxy = Nothing
        Dim seatChosen As Inventor.FaceProxy = Nothing
        ' Starting at -1 when preferring the far end lets the first edge (absolute position 0 or
        ' more) win; Double.MaxValue does the same for the near end.
        Dim bestExtremeParamCm As Double = If(preferTargetEnd, -1.0, Double.MaxValue)
        Dim bestRadiusCm As Double = -1.0

        For Each f As Inventor.FaceProxy In featureFaces
            If f Is Nothing Then Continue For
            If f.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For

            Dim occurrence As Inventor.ComponentOccurrence = Nothing
            Try
                occurrence = f.ContainingOccurrence
            Catch
                occurrence = Nothing
            End Try
            If occurrence Is Nothing Then Continue For

            ' An exception while walking a face's edges abandons the remaining edges of that face
            ' only; edges already picked stay picked.
            Try
                For Each e As Inventor.Edge In f.Edges
                    If e Is Nothing Then Continue For
                    If Not IsRoundCurveType(e.GeometryType) Then Continue For

                    Dim ep As Inventor.EdgeProxy = ToEdgeProxySafe(e, occurrence)
                    If ep Is Nothing Then Continue For

                    Dim geomCenter As Inventor.Point = Nothing
                    Dim geomRadiusCm As Double = 0.0
                    If Not TryGetCircularEdgeCenterAndRadius(ep, geomCenter, geomRadiusCm) Then Continue For
                    If geomCenter Is Nothing Then Continue For

                    ' Edges whose centre lies farther than axisTolCm from the axis belong to other
                    ' holes or features and are ignored.
                    Dim axisOffsetCm As Double = DistancePointToAxisCm(geomCenter, axis)
                    If axisOffsetCm > axisTolCm Then Continue For

                    ' Only the absolute position is compared, so edges equally far from the origin
                    ' on opposite sides of it count as ties.
                    Dim absParamCm As Double = Math.Abs(ProjectPointToJoinAxisParamCm(axis.Origin, axis.Direction, geomCenter))
                    Dim isBetter As Boolean = False
                    If preferTargetEnd Then
                        If absParamCm > bestExtremeParamCm + 0.0000001 Then
                            isBetter = True
                        ElseIf Math.Abs(absParamCm - bestExtremeParamCm) <= 0.0000001 Then
                            If geomRadiusCm > bestRadiusCm Then isBetter = True
                        End If
                    Else
                        If absParamCm < bestExtremeParamCm - 0.0000001 Then
                            isBetter = True
                        ElseIf Math.Abs(absParamCm - bestExtremeParamCm) <= 0.0000001 Then
                            If geomRadiusCm > bestRadiusCm Then isBetter = True
                        End If
                    End If

                    If isBetter Then
                        bestExtremeParamCm = absParamCm
                        bestRadiusCm = geomRadiusCm
                        insertChosen = ep
                        ' The seat face may be Nothing even though the edge is chosen, and the
                        ' function still returns True in that case.
                        seatChosen = GetAdjacentPlanarFaceFromEdgeExcludingFace(ep, f)
                    End If
                Next
            Catch
            End Try
        Next

        ' No qualifying round edge means both outputs stay Nothing.
        If insertChosen Is Nothing Then Return False

        resolvedInsertEdge = insertChosen
        resolvedSeatFace = seatChosen
        JoinLog("[JOIN2020] selected cylinder edge | preferTargetEnd=" & preferTargetEnd.ToString() &
            " | axisAbsCm=" & bestExtremeParamCm.ToString("0.######", CultureInfo.InvariantCulture) &
            " | radiusCm=" & bestRadiusCm.ToString("0.######", CultureInfo.InvariantCulture))
        Return True
    End Function

End Class
