' Pairs the through-joint (przelot) dowel holes found on two sides of a joint and records each
' pair with its span, fit name and, on Inventor versions older than 2024, an outer-face span.
' ResolveJoinPrzelotDowelPairs drives the flow: it takes dowel lists produced by
' FilterJoinPrzelotDowelCandidates, greedily picks the closest coaxial side B hole for each side A
' hole, and appends results to the shared _joinPrzelotResolvedDowelPairs list. The outer-face span
' is taken from planar faces on each hole, intersected with side A's axis, and falls back to the
' origin-to-origin axis span whenever a face or plane cannot be read.
' NormalizeJoinPrzelotMainOuterSpansFromDowelOuterSpansLegacy must run after both main and dowel
' pairs are resolved, because it copies the largest dowel outer span onto main pairs. The
' remaining helpers resolve screw size, fit name and washer bindings, with toolbar fallbacks.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms
Imports System.Windows.Media

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor


    ''' <summary>
    ''' Returns a new list holding only the non-null dowel holes, in input order, so callers can
    ''' change it without touching sessionHoles. The side argument is used only in the log line, and
    ''' empty or Nothing input gives an empty list rather than Nothing.
    ''' </summary>
    Private Function FilterJoinPrzelotDowelCandidates(
    ByVal sessionHoles As List(Of SessionHole),
    ByVal side As RoboJoinLogicalSide
) As List(Of SessionHole)

        Dim result As New List(Of SessionHole)

        If sessionHoles Is Nothing OrElse sessionHoles.Count = 0 Then
            JoinLog("PRZELOT PRE-RESOLUTION | DOWEL FILTER | side=" & side.ToString() & " | count=0")
            Return result
        End If

        For Each sh In sessionHoles
            If sh Is Nothing Then Continue For
            If sh.HoleKind <> RoboJoinHoleKind.Dowel Then Continue For
            result.Add(sh)
        Next

        JoinLog("PRZELOT PRE-RESOLUTION | DOWEL FILTER | side=" & side.ToString() & " | count=" & result.Count.ToString(Globalization.CultureInfo.InvariantCulture))
        Return result

    End Function

    Private Function PopBestMatchingJoinPrzelotHole(
        ByVal sideAHole As SessionHole,
        ByVal sideBCandidates As List(Of SessionHole)
    ) As SessionHole

        If sideAHole Is Nothing Then Return Nothing
        If sideBCandidates Is Nothing OrElse sideBCandidates.Count = 0 Then Return Nothing

        ' bestIndex stays -1 until a candidate passes the coaxial test, so a list of only null or
        ' non-matching holes yields Nothing.
        Dim bestIndex As Integer = -1
        Dim bestScore As Double = Double.MaxValue

        For i As Integer = 0 To sideBCandidates.Count - 1
            Dim sideBHole As SessionHole = sideBCandidates(i)
            If sideBHole Is Nothing Then Continue For

            Dim score As Double = 0.0
            If Not TryGetJoinPrzelotMatchScoreCm(sideAHole, sideBHole, score) Then Continue For

            ' Strict less-than keeps the earliest candidate when two scores tie.
            If score < bestScore Then
                bestScore = score
                bestIndex = i
            End If
        Next

        If bestIndex < 0 Then Return Nothing

        ' Removing the winner from the caller's list means each side B hole can be matched at most
        ' once across successive calls. The matching is greedy in side A order, so an earlier side
        ' A hole can take a side B hole that a later one fits better.
        Dim picked As SessionHole = sideBCandidates(bestIndex)
        sideBCandidates.RemoveAt(bestIndex)
        Return picked

    End Function

    ''' <summary>
    ''' Accepts a pair only when the axes are nearly parallel and each axis origin lies within 0.02
    ''' cm (0.2 mm) of the other axis. The score is the larger of the two point-to-axis distances,
    ''' so lower means better aligned and 0 means collinear. scoreCm is preset to Double.MaxValue so
    ''' a rejected pair never looks like a good match.
    ''' </summary>
    Private Function TryGetJoinPrzelotMatchScoreCm(
        ByVal sideAHole As SessionHole,
        ByVal sideBHole As SessionHole,
        ByRef scoreCm As Double
    ) As Boolean

        scoreCm = Double.MaxValue

        If sideAHole Is Nothing OrElse sideBHole Is Nothing Then Return False
        If sideAHole.Axis Is Nothing OrElse Not sideAHole.Axis.IsValid() Then Return False
        If sideBHole.Axis Is Nothing OrElse Not sideBHole.Axis.IsValid() Then Return False

        Dim dirDot As Double = GetJoinAxisDirectionDotAbs(sideAHole.Axis.Direction, sideBHole.Axis.Direction)
        ' The absolute dot product ignores whether the axes point the same way or opposite ways. A
        ' threshold of 0.98 allows about 11.5 degrees between unit directions.
        If dirDot < 0.98 Then Return False

        Dim cAB As Double = DistancePointToAxisCm(sideAHole.Axis.Origin, sideBHole.Axis)
        Dim cBA As Double = DistancePointToAxisCm(sideBHole.Axis.Origin, sideAHole.Axis)
        ' Taking the maximum of both directions makes the score symmetric: an origin close to the
        ' other axis while the reverse is far still fails.
        Dim axisScoreCm As Double = Math.Max(cAB, cBA)

        If axisScoreCm > 0.02 Then Return False

        scoreCm = axisScoreCm
        Return True

    End Function

    ''' <summary>
    ''' Measures the straight distance between the two axis origins and converts cm to mm; for
    ''' example, origins (0,0,0) and (0,0,3.6) give 36 mm. Any missing hole, axis or origin, or an
    ''' exception, returns 0.0, and callers elsewhere in this file use that 0 as the fallback span.
    ''' </summary>
    Private Function ComputeJoinPrzelotSpanMm(
    ByVal sideAHole As SessionHole,
    ByVal sideBHole As SessionHole
) As Double

        Try
            If sideAHole Is Nothing OrElse sideBHole Is Nothing Then Return 0.0
            If sideAHole.Axis Is Nothing OrElse sideBHole.Axis Is Nothing Then Return 0.0
            If sideAHole.Axis.Origin Is Nothing OrElse sideBHole.Axis.Origin Is Nothing Then Return 0.0

            Dim dx As Double = sideBHole.Axis.Origin.X - sideAHole.Axis.Origin.X
            Dim dy As Double = sideBHole.Axis.Origin.Y - sideAHole.Axis.Origin.Y
            Dim dz As Double = sideBHole.Axis.Origin.Z - sideAHole.Axis.Origin.Z

            ' Inventor internal coords are cm
            Return Math.Sqrt(dx * dx + dy * dy + dz * dz) * 10.0

        Catch
            Return 0.0
        End Try

    End Function

    ''' <summary>
    ''' Solves for t where origin + t * direction meets the plane: t = n·(root − origin) /
    ''' n·direction. t counts multiples of the direction vector, so it equals cm along the axis only
    ''' when that vector has unit length.
    ''' </summary>
    Private Function TryGetJoinSessionHolePlaneIntersectionParameterCm(
        ByVal sh As SessionHole,
        ByVal planeObj As Inventor.Plane,
        ByRef tCm As Double
    ) As Boolean

        tCm = 0.0

        If sh Is Nothing Then Return False
        If sh.Axis Is Nothing OrElse Not sh.Axis.IsValid() Then Return False
        If planeObj Is Nothing Then Return False
        If sh.Axis.Origin Is Nothing Then Return False
        If sh.Axis.Direction Is Nothing Then Return False
        If planeObj.RootPoint Is Nothing Then Return False
        If planeObj.Normal Is Nothing Then Return False

        Try
            Dim ox As Double = sh.Axis.Origin.X
            Dim oy As Double = sh.Axis.Origin.Y
            Dim oz As Double = sh.Axis.Origin.Z

            Dim dx As Double = sh.Axis.Direction.X
            Dim dy As Double = sh.Axis.Direction.Y
            Dim dz As Double = sh.Axis.Direction.Z

            Dim px As Double = planeObj.RootPoint.X
            Dim py As Double = planeObj.RootPoint.Y
            Dim pz As Double = planeObj.RootPoint.Z

            Dim nx As Double = planeObj.Normal.X
            Dim ny As Double = planeObj.Normal.Y
            Dim nz As Double = planeObj.Normal.Z

            ' A denominator near zero means the axis is parallel to the plane, so there is no
            ' single intersection and the method reports failure instead of dividing.
            Dim denom As Double = nx * dx + ny * dy + nz * dz
            If Math.Abs(denom) < 0.0000001 Then Return False

            Dim vx As Double = px - ox
            Dim vy As Double = py - oy
            Dim vz As Double = pz - oz

            ' Example: origin (0,0,0), direction (0,0,1), plane root (0,0,5) and normal (0,0,1)
            ' give denom 1 and t = 5.
            tCm = (nx * vx + ny * vy + nz * vz) / denom
            Return True

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lookup order is side A thread designation, then side B, then the toolbar's effective screw
    ''' size. Each value is trimmed, and whitespace counts as missing.
    ''' </summary>
    Private Function ResolveJoinPrzelotMainScrewSizeText(
    ByVal sideAHole As SessionHole,
    ByVal sideBHole As SessionHole
) As String

        Dim screwTxt As String = ""

        If sideAHole IsNot Nothing Then
            screwTxt = If(sideAHole.ThreadDesignation, "").Trim()
        End If

        If String.IsNullOrWhiteSpace(screwTxt) AndAlso sideBHole IsNot Nothing Then
            screwTxt = If(sideBHole.ThreadDesignation, "").Trim()
        End If

        If Not String.IsNullOrWhiteSpace(screwTxt) Then
            Return screwTxt
        End If

        ' The toolbar read is wrapped so an exception there gives an empty result instead of
        ' stopping pair resolution.
        Try
            If miniToolBar IsNot Nothing Then screwTxt = If(miniToolBar.WzEffectiveScrewSizeText, "").Trim()
        Catch
            screwTxt = ""
        End Try

        Return If(screwTxt, "").Trim()

    End Function

    Private Function ResolvePrzelotResolvedPairScrewSizeText(
    ByVal sideAHole As SessionHole,
    ByVal sideBHole As SessionHole
) As String

        Return ResolveJoinPrzelotMainScrewSizeText(sideAHole, sideBHole)

    End Function

    ''' <summary>
    ''' Uses the same precedence as the screw size lookup: side A fit, then side B fit, then the
    ''' toolbar's primary fit text, with an empty string when none is set.
    ''' </summary>
    Private Function ResolveJoinPrzelotDowelFitName(
        ByVal sideAHole As SessionHole,
        ByVal sideBHole As SessionHole
    ) As String

        Dim fitNameText As String = ""

        If sideAHole IsNot Nothing Then
            fitNameText = If(sideAHole.FitName, "").Trim()
        End If

        If String.IsNullOrWhiteSpace(fitNameText) AndAlso sideBHole IsNot Nothing Then
            fitNameText = If(sideBHole.FitName, "").Trim()
        End If

        If Not String.IsNullOrWhiteSpace(fitNameText) Then
            Return fitNameText
        End If

        Try
            If miniToolBar IsNot Nothing Then fitNameText = If(miniToolBar.WzPrimaryFitText, "").Trim()
        Catch
            fitNameText = ""
        End Try

        Return If(fitNameText, "").Trim()

    End Function

    ''' <summary>
    ''' Builds a one-line log description of a hole. Axis origin coordinates are printed in internal
    ''' units with up to three decimals, while the diameter is shown in mm.
    ''' </summary>
    Private Function BuildJoinPrzelotResolutionHoleShort(ByVal sh As SessionHole) As String
        If sh Is Nothing Then Return "NULL"

        Dim axisTxt As String = "(null)"
        Try
            ' An invalid or origin-less axis keeps "(null)", and an exception while reading the
            ' axis shows "(err)", so logging never throws for a bad axis.
            If sh.Axis IsNot Nothing AndAlso sh.Axis.IsValid() AndAlso sh.Axis.Origin IsNot Nothing Then
                axisTxt = "(" &
                      sh.Axis.Origin.X.ToString("0.###", CultureInfo.InvariantCulture) & "," &
                      sh.Axis.Origin.Y.ToString("0.###", CultureInfo.InvariantCulture) & "," &
                      sh.Axis.Origin.Z.ToString("0.###", CultureInfo.InvariantCulture) & ")"
            End If
        Catch
            axisTxt = "(err)"
        End Try

        Return "Debug=" & sh.DebugName &
           " | Kind=" & sh.HoleKind.ToString() &
           " | Geo=" & sh.GeometryFlavor.ToString() &
           " | Dia=" & sh.DiameterMm.ToString("0.###", CultureInfo.InvariantCulture) &
           " | Thread=" & sh.ThreadDesignation &
           " | Fit=" & sh.FitName &
           " | Axis=" & axisTxt
    End Function

    Private Function BuildPrzelotResolvedHoleShort(ByVal sh As SessionHole) As String
        Return BuildJoinPrzelotResolutionHoleShort(sh)
    End Function

    ''' <summary>
    ''' True only when the context and request exist, the active mode is Otwor, projection-insert
    ''' fasteners are enabled, and the connection kind is Przelot. Any exception counts as not
    ''' allowed.
    ''' </summary>
    Private Function IsProjectionInsertPrzelotDowelOnlyAllowed(ByVal ctx As RoboHoleExecutionContext) As Boolean
        Try
            If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
            If ctx.ActiveMode <> RoboHoleMode.Otwor Then Return False
            If Not ctx.Req.UseProjectionInsertFasteners Then Return False
            Return (ctx.Req.ConnectionKind = RoboJoinConnectionKind.Przelot)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when both lists are empty or every side A dowel gets a coaxial side B partner.
    ''' It returns False, with a FAIL log, on a count mismatch, a null side A entry, or a side A
    ''' hole with no match. Each successful pair is appended to _joinPrzelotResolvedDowelPairs as
    ''' soon as it is built, so pairs already added before a failure stay in that list.
    ''' </summary>
    Private Function ResolveJoinPrzelotDowelPairs(
        ByVal sideADowelCandidates As List(Of SessionHole),
        ByVal sideBDowelCandidates As List(Of SessionHole)
    ) As Boolean
        If sideADowelCandidates Is Nothing Then sideADowelCandidates = New List(Of SessionHole)
        If sideBDowelCandidates Is Nothing Then sideBDowelCandidates = New List(Of SessionHole)

        If sideADowelCandidates.Count = 0 AndAlso sideBDowelCandidates.Count = 0 Then
            JoinLog("PRZELOT PRE-RESOLUTION | DOWELS | none")
            Return True
        End If

        ' Equal counts are required up front because matching is one-to-one; for example, 3 side A
        ' and 2 side B dowels fail here before any pairing.
        If sideADowelCandidates.Count <> sideBDowelCandidates.Count Then
            JoinLog("PRZELOT PRE-RESOLUTION | FAIL | dowel count mismatch | sideA=" & sideADowelCandidates.Count.ToString(CultureInfo.InvariantCulture) & " | sideB=" & sideBDowelCandidates.Count.ToString(CultureInfo.InvariantCulture))
            Return False
        End If

        ' Matching works on a copy, because PopBestMatchingJoinPrzelotHole removes picked holes
        ' and the caller's side B list must stay intact.
        Dim remainingSideB As New List(Of SessionHole)(sideBDowelCandidates)

        For i As Integer = 0 To sideADowelCandidates.Count - 1
            Dim sideAHole As SessionHole = sideADowelCandidates(i)
            If sideAHole Is Nothing Then
                JoinLog("PRZELOT PRE-RESOLUTION | FAIL | dowel sideAHole is Nothing | idx=" & (i + 1).ToString())
                Return False
            End If

            Dim sideBHole As SessionHole = PopBestMatchingJoinPrzelotHole(sideAHole, remainingSideB)
            If sideBHole Is Nothing Then
                JoinLog("PRZELOT PRE-RESOLUTION | FAIL | no dowel SideB match | idx=" & (i + 1).ToString(CultureInfo.InvariantCulture) & " | sideA=" & BuildJoinPrzelotResolutionHoleShort(sideAHole))
                Return False
            End If

            ' The outer-face span is computed only on versions older than 2024. Newer versions
            ' store 0.0 there and leave the field out of the log.
            Dim isOlderThan2024 As Boolean = RoboInventorVersion.IsOlderThan(ThisApplication, 2024)
            Dim axisSpanMm As Double = ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
            Dim outerFaceSpanMm As Double = 0.0
            If isOlderThan2024 Then
                outerFaceSpanMm = ComputePrzelotOuterFaceSpanMm(sideAHole, sideBHole)
            End If

            Dim item As New RoboJoinPrzelotResolvedDowelPair With {
                .PairIndex = i + 1,
                .FitName = ResolveJoinPrzelotDowelFitName(sideAHole, sideBHole),
                .SpanMm = axisSpanMm,
                .OuterFaceSpanMm = outerFaceSpanMm,
                .SideAHole = sideAHole,
                .SideBHole = sideBHole
            }

            _joinPrzelotResolvedDowelPairs.Add(item)

            JoinLog("PRZELOT PRE-RESOLUTION | DOWEL ITEM " &
                    item.PairIndex.ToString(CultureInfo.InvariantCulture) &
                    " | fit=" & item.FitName &
                    " | spanMm=" & item.SpanMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    If(isOlderThan2024, " | outerSpanMm=" & item.OuterFaceSpanMm.ToString("0.###", CultureInfo.InvariantCulture), "") &
                    " | sideA=" & BuildJoinPrzelotResolutionHoleShort(item.SideAHole) &
                    " | sideB=" & BuildJoinPrzelotResolutionHoleShort(item.SideBHole))
        Next

        ' Confirms that every side B dowel was used by some side A dowel.
        If remainingSideB.Count <> 0 Then
            JoinLog("PRZELOT PRE-RESOLUTION | FAIL | unmatched dowel SideB remaining=" & remainingSideB.Count.ToString(CultureInfo.InvariantCulture))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Prefers the distance between outer planar faces measured along side A's axis, and returns
    ''' the axis-origin span whenever any step cannot be completed. Before 2024 it first tries the
    ''' widest span over all candidate faces. Otherwise it uses one readable face per side.
    ''' </summary>
    Private Function ComputePrzelotOuterFaceSpanMm(
    ByVal sideAHole As SessionHole,
    ByVal sideBHole As SessionHole
) As Double

        Try
            If sideAHole Is Nothing OrElse sideBHole Is Nothing Then
                Return ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
            End If

            If sideAHole.Axis Is Nothing OrElse Not sideAHole.Axis.IsValid() Then
                Return ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
            End If

            If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) Then
                Dim legacyComputedOuterSpanMm As Double = 0.0
                If TryComputePrzelotOuterFaceSpanFromCandidateFacesLegacy(
                sideAHole,
                sideBHole,
                legacyComputedOuterSpanMm
            ) Then
                    JoinLog(
                    "[JOIN2020] ComputePrzelotOuterFaceSpanMm | candidate span OK | outerSpanMm=" &
                    legacyComputedOuterSpanMm.ToString("0.###", CultureInfo.InvariantCulture)
                )
                    Return legacyComputedOuterSpanMm
                End If
            End If

            Dim faceA As Inventor.FaceProxy = ResolvePrzelotReadableOuterFaceForSpan(sideAHole)
            Dim faceB As Inventor.FaceProxy = ResolvePrzelotReadableOuterFaceForSpan(sideBHole)

            If faceA Is Nothing OrElse faceB Is Nothing Then
                JoinLog(
                "ComputePrzelotOuterFaceSpanMm | readable outer face missing | faceA=" &
                DescribeFaceProxySurface(faceA) &
                " | faceB=" &
                DescribeFaceProxySurface(faceB) &
                " | fallback=axisSpan"
            )
                Return ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
            End If

            Dim planeA As Inventor.Plane = Nothing
            Dim planeB As Inventor.Plane = Nothing

            If Not TryGetPlanarFacePlaneSafe(faceA, planeA) Then
                JoinLog(
                "ComputePrzelotOuterFaceSpanMm | planeA unreadable | faceA=" &
                DescribeFaceProxySurface(faceA) &
                " | fallback=axisSpan"
            )
                Return ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
            End If

            If Not TryGetPlanarFacePlaneSafe(faceB, planeB) Then
                JoinLog(
                "ComputePrzelotOuterFaceSpanMm | planeB unreadable | faceB=" &
                DescribeFaceProxySurface(faceB) &
                " | fallback=axisSpan"
            )
                Return ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
            End If

            Dim tA As Double = 0.0
            Dim tB As Double = 0.0

            ' Both planes are intersected with side A's axis, so tA and tB lie on one line and
            ' their difference is a true distance along it.
            If Not TryGetJoinSessionHolePlaneIntersectionParameterCm(sideAHole, planeA, tA) Then
                Return ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
            End If

            If Not TryGetJoinSessionHolePlaneIntersectionParameterCm(sideAHole, planeB, tB) Then
                Return ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
            End If

            ' The parameters are in cm for a unit direction, so multiplying by 10 gives mm; for
            ' example, tA = 0.5 and tB = 4.1 give 36 mm.
            Dim outerSpanMm As Double = Math.Abs(tB - tA) * 10.0
            JoinLog(
            "ComputePrzelotOuterFaceSpanMm | outerSpanMm=" &
            outerSpanMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | tAcm=" &
            tA.ToString("0.###", CultureInfo.InvariantCulture) &
            " | tBcm=" &
            tB.ToString("0.###", CultureInfo.InvariantCulture) &
            " | faceA=" &
            DescribeFaceProxySurface(faceA) &
            " | faceB=" &
            DescribeFaceProxySurface(faceB)
        )

            ' A zero span, meaning both faces are cut at the same point, is not returned; control
            ' falls through to the axis-span fallback below.
            If outerSpanMm > 0.0 Then
                Return outerSpanMm
            End If

        Catch ex As Exception
            JoinLog("ComputePrzelotOuterFaceSpanMm | ERROR | " & ex.Message)
        End Try

        Return ComputeJoinPrzelotSpanMm(sideAHole, sideBHole)
    End Function

    ''' <summary>
    ''' Tries every pairing of planar candidate faces from the two holes and keeps the widest span,
    ''' rounded to 0.001 mm. It returns False when either side has no planar candidate or no pairing
    ''' gives a positive span.
    ''' </summary>
    Private Function TryComputePrzelotOuterFaceSpanFromCandidateFacesLegacy(
    ByVal sideAHole As SessionHole,
    ByVal sideBHole As SessionHole,
    ByRef spanMm As Double
) As Boolean

        spanMm = 0.0

        If sideAHole Is Nothing OrElse sideBHole Is Nothing Then Return False
        If sideAHole.Axis Is Nothing OrElse Not sideAHole.Axis.IsValid() Then Return False

        Dim facesA As New List(Of Inventor.FaceProxy)()
        Dim facesB As New List(Of Inventor.FaceProxy)()

        AddPrzelotOuterSpanFaceCandidateLegacy(facesA, sideAHole.SourceTargetFace)
        AddPrzelotOuterSpanFaceCandidateLegacy(facesA, sideAHole.AnchorEntryFace)
        AddPrzelotOuterSpanFaceCandidateLegacy(facesA, sideAHole.SeatFace)

        AddPrzelotOuterSpanFaceCandidateLegacy(facesB, sideBHole.SourceTargetFace)
        AddPrzelotOuterSpanFaceCandidateLegacy(facesB, sideBHole.AnchorEntryFace)
        AddPrzelotOuterSpanFaceCandidateLegacy(facesB, sideBHole.SeatFace)

        If facesA.Count = 0 OrElse facesB.Count = 0 Then
            Return False
        End If

        Dim bestSpanMm As Double = 0.0
        Dim bestTA As Double = 0.0
        Dim bestTB As Double = 0.0

        ' Side B's planes are also intersected with side A's axis, matching the single-face path
        ' in ComputePrzelotOuterFaceSpanMm.
        For Each faceA In facesA
            Dim planeA As Inventor.Plane = Nothing
            If Not TryGetPlanarFacePlaneSafe(faceA, planeA) Then Continue For

            Dim tA As Double = 0.0
            If Not TryGetJoinSessionHolePlaneIntersectionParameterCm(sideAHole, planeA, tA) Then
                Continue For
            End If

            For Each faceB In facesB
                Dim planeB As Inventor.Plane = Nothing
                If Not TryGetPlanarFacePlaneSafe(faceB, planeB) Then Continue For

                Dim tB As Double = 0.0
                If Not TryGetJoinSessionHolePlaneIntersectionParameterCm(sideAHole, planeB, tB) Then
                    Continue For
                End If

                Dim candidateSpanMm As Double = Math.Abs(tB - tA) * 10.0
                ' A candidate must beat the current best by more than 0.001 mm to replace it, so
                ' near-equal spans keep the first pairing found. For example, spans 36.0 then
                ' 36.0005 keep 36.0.
                If candidateSpanMm > bestSpanMm + 0.001 Then
                    bestSpanMm = candidateSpanMm
                    bestTA = tA
                    bestTB = tB
                End If
            Next
        Next

        If bestSpanMm <= 0.0 Then Return False

        spanMm = Math.Round(bestSpanMm, 3, MidpointRounding.AwayFromZero)

        JoinLog(
        "[JOIN2020] ComputePrzelotOuterFaceSpanMm candidate faces | outerSpanMm=" &
        spanMm.ToString("0.###", CultureInfo.InvariantCulture) &
        " | tAcm=" &
        bestTA.ToString("0.###", CultureInfo.InvariantCulture) &
        " | tBcm=" &
        bestTB.ToString("0.###", CultureInfo.InvariantCulture)
    )

        Return True

    End Function

    ''' <summary>
    ''' Adds a face to the candidate list only when it is non-null and planar. The same face can be
    ''' added twice if a hole refers to it through more than one property, which does not change
    ''' which span wins.
    ''' </summary>
    Private Sub AddPrzelotOuterSpanFaceCandidateLegacy(
    ByVal faces As List(Of Inventor.FaceProxy),
    ByVal face As Inventor.FaceProxy
)

        If faces Is Nothing OrElse face Is Nothing Then Exit Sub

        Dim facePlane As Inventor.Plane = Nothing
        If Not TryGetPlanarFacePlaneSafe(face, facePlane) Then Exit Sub

        faces.Add(face)

    End Sub

    ''' <summary>
    ''' Returns True with the face's plane geometry only for plane surfaces. Any exception while
    ''' reading the surface type or geometry leaves planeObj as Nothing and returns False.
    ''' </summary>
    Private Function TryGetPlanarFacePlaneSafe(ByVal face As Inventor.FaceProxy, ByRef planeObj As Inventor.Plane) As Boolean
        planeObj = Nothing
        If face Is Nothing Then Return False
        Try
            If face.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Return False
            planeObj = TryCast(face.Geometry, Inventor.Plane)
        Catch
            planeObj = Nothing
        End Try
        Return (planeObj IsNot Nothing)
    End Function

    ''' <summary>
    ''' Chooses the face to measure a hole's outer span from, in this order: the source target face,
    ''' a face rebuilt from the stored seed (before 2024 only), the anchor entry face, and the seat
    ''' face. Nothing means none of them passed IsFaceProxyReadableBasic.
    ''' </summary>
    Private Function ResolvePrzelotReadableOuterFaceForSpan(ByVal sh As SessionHole) As Inventor.FaceProxy
        If sh Is Nothing Then Return Nothing

        If IsFaceProxyReadableBasic(sh.SourceTargetFace) Then
            Return sh.SourceTargetFace
        End If

        If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) AndAlso
           sh.SourceTargetFaceSeed IsNot Nothing AndAlso
           sh.SourceOccurrence IsNot Nothing Then

            Dim seedFace As Inventor.FaceProxy = Nothing
            Try
                seedFace = ResolveStablePlanarFaceSeedToLiveFace(
                sh.SourceTargetFaceSeed,
                sh.SourceOccurrence,
                Nothing)
            Catch
                seedFace = Nothing
            End Try

            If IsFaceProxyReadableBasic(seedFace) Then
                ' The rebuilt face is written back onto the hole, so later calls for the same hole
                ' take the first branch and skip the rebuild.
                sh.SourceTargetFace = seedFace
                Return seedFace
            End If
        End If

        If IsFaceProxyReadableBasic(sh.AnchorEntryFace) Then
            Return sh.AnchorEntryFace
        End If

        If IsFaceProxyReadableBasic(sh.SeatFace) Then
            Return sh.SeatFace
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs only on versions older than 2024, and only when both main and dowel pairs exist. It
    ''' overwrites the outer span of a main pair with the largest positive dowel outer span when the
    ''' main pair has no outer span, or when its outer span equals its axis span (within 0.001 mm)
    ''' and exceeds the reference by more than 10 mm.
    ''' </summary>
    Private Sub NormalizeJoinPrzelotMainOuterSpansFromDowelOuterSpansLegacy()
        If Not RoboInventorVersion.IsOlderThan(ThisApplication, 2024) Then Exit Sub
        If _joinPrzelotResolvedMainPairs Is Nothing OrElse _joinPrzelotResolvedMainPairs.Count = 0 Then Exit Sub
        If _joinPrzelotResolvedDowelPairs Is Nothing OrElse _joinPrzelotResolvedDowelPairs.Count = 0 Then Exit Sub

        ' Dowel spans are clamped at zero, rounded to 0.001 mm and filtered to positive values, so
        ' dowels stored with 0.0 do not pull the reference down.
        Dim dowelOuterSpans As List(Of Double) =
        (From d In _joinPrzelotResolvedDowelPairs
         Where d IsNot Nothing
         Select Math.Round(Math.Max(0.0, d.OuterFaceSpanMm), 3, MidpointRounding.AwayFromZero)).
        Where(Function(s) s > 0.0).ToList()

        If dowelOuterSpans.Count = 0 Then Exit Sub

        Dim referenceOuterSpanMm As Double = dowelOuterSpans.Max()
        If referenceOuterSpanMm <= 0.0 Then Exit Sub

        For Each pair In _joinPrzelotResolvedMainPairs
            If pair Is Nothing Then Continue For

            Dim normalizedOuterSpan As Double = Math.Round(Math.Max(0.0, pair.OuterFaceSpanMm), 3, MidpointRounding.AwayFromZero)
            Dim normalizedAxisSpan As Double = Math.Round(Math.Max(0.0, pair.SpanMm), 3, MidpointRounding.AwayFromZero)

            ' Example: dowel outer spans 36 and 38 make the reference 38. A main pair with outer
            ' 60 and axis 60 meets the second condition because 60 > 48, so it becomes 38. A main
            ' pair with outer 60 and axis 55 is left unchanged.
            Dim shouldNormalize As Boolean =
            normalizedOuterSpan <= 0.0 OrElse
            (
                normalizedAxisSpan > 0.0 AndAlso
                Math.Abs(normalizedOuterSpan - normalizedAxisSpan) <= 0.001 AndAlso
                normalizedOuterSpan > referenceOuterSpanMm + 10.0
            )

            If shouldNormalize Then
                JoinLog(
                "[JOIN2020] PRZELOT main outerSpan normalized from dowel span | pair=" &
                pair.PairIndex.ToString(CultureInfo.InvariantCulture) &
                " | oldOuterMm=" &
                normalizedOuterSpan.ToString("0.###", CultureInfo.InvariantCulture) &
                " | axisSpanMm=" &
                normalizedAxisSpan.ToString("0.###", CultureInfo.InvariantCulture) &
                " | referenceOuterMm=" &
                referenceOuterSpanMm.ToString("0.###", CultureInfo.InvariantCulture)
            )

                pair.OuterFaceSpanMm = referenceOuterSpanMm
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a binding only when the trimmed display name is non-empty, a binding is found for
    ''' it, its Kind is "Washer" (case-insensitive), and it has a non-empty PrimaryColumnName. Each
    ''' rejection logs the reason with logCaption and returns Nothing.
    ''' </summary>
    Private Function ResolveJoinSelectedWasherBindingCore(
    ByVal displayName As String,
    ByVal logCaption As String
) As FastenerBindingRow
        displayName = If(displayName, "").Trim()

        If String.IsNullOrWhiteSpace(displayName) Then
            JoinLog(logCaption & " | displayName empty -> NONE")
            Return Nothing
        End If

        Dim binding As FastenerBindingRow = ResolveJoinBindingByDisplayName(displayName)
        If binding Is Nothing Then
            JoinLog(logCaption & " | binding not found | " & displayName)
            Return Nothing
        End If

        If Not String.Equals(If(binding.Kind, "").Trim(), "Washer", StringComparison.OrdinalIgnoreCase) Then
            JoinLog(logCaption & " | binding is not Washer | " & displayName)
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(If(binding.PrimaryColumnName, "").Trim()) Then
            JoinLog(logCaption & " | empty PrimaryColumnName | " & displayName)
            Return Nothing
        End If

        Return binding
    End Function

    ''' <summary>
    ''' Reads the head-side washer display name from the request and validates it through
    ''' ResolveJoinSelectedWasherBindingCore; a missing context or request gives Nothing.
    ''' </summary>
    Private Function ResolveJoinPrzelotSelectedHeadWasherBinding(ByVal ctx As RoboHoleExecutionContext) As FastenerBindingRow
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("ResolveJoinPrzelotSelectedHeadWasherBinding | ctx/req = Nothing")
            Return Nothing
        End If

        Return ResolveJoinSelectedWasherBindingCore(
        If(ctx.Req.JoinSelectedHeadWasherBindingDisplayName, "").Trim(),
        "ResolveJoinPrzelotSelectedHeadWasherBinding")
    End Function

    ''' <summary>
    ''' Same validation as the head washer, applied to the nut-side washer display name.
    ''' </summary>
    Private Function ResolveJoinPrzelotSelectedNutWasherBinding(ByVal ctx As RoboHoleExecutionContext) As FastenerBindingRow
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("ResolveJoinPrzelotSelectedNutWasherBinding | ctx/req = Nothing")
            Return Nothing
        End If

        Return ResolveJoinSelectedWasherBindingCore(
        If(ctx.Req.JoinSelectedNutWasherBindingDisplayName, "").Trim(),
        "ResolveJoinPrzelotSelectedNutWasherBinding")
    End Function

    ''' <summary>
    ''' Turns a thread text into a diameter in mm through TryParseJoinDiameterMm and rounds it to
    ''' 0.001 mm away from zero. Empty text, a failed parse or a non-positive result gives 0.0.
    ''' </summary>
    Private Function ResolveJoinRepresentativeWasherHoleDiameterMmFromThreadText(ByVal threadText As String) As Double
        threadText = If(threadText, "").Trim()
        If String.IsNullOrWhiteSpace(threadText) Then Return 0.0

        Dim holeDiaMm As Double = 0.0
        If Not TryParseJoinDiameterMm(threadText, holeDiaMm) Then Return 0.0
        If holeDiaMm <= 0.0 Then Return 0.0

        Return Math.Round(holeDiaMm, 3, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Takes its thread text from ResolveJoinPrzelotRepresentativeThreadText and applies the same
    ''' parsing and rounding rules.
    ''' </summary>
    Private Function ResolveJoinPrzelotRepresentativeWasherHoleDiameterMm() As Double
        Return ResolveJoinRepresentativeWasherHoleDiameterMmFromThreadText(
        ResolveJoinPrzelotRepresentativeThreadText())
    End Function

    ''' <summary>
    ''' Uses the nut thread text from ResolveJoinPrzelotFitRepresentativeNutThreadText for the given
    ''' context, with the same 0.0 result on empty or unparsable text.
    ''' </summary>
    Private Function ResolveJoinPrzelotFitRepresentativeWasherHoleDiameterMm(
    ByVal ctx As RoboHoleExecutionContext
) As Double
        Return ResolveJoinRepresentativeWasherHoleDiameterMmFromThreadText(
        ResolveJoinPrzelotFitRepresentativeNutThreadText(ctx))
    End Function


End Class
