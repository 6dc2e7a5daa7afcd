' Turns join target-hole requests into screw or dowel fastener requests, each paired with a hole
' from the active source session and filled with seat, anchor, gap, insertion pose and length
' data. BuildJoinFastenerRequests drives the flow: it resolves the source hole, builds a base
' request from it, sets the head-washer stack for screws, then fills anchor, pose, gap and length
' in that order, because pose and gap both read the anchor. The anchor face and point depend on
' the context's active join side and on any opposite seed hole carried by the target request. The
' engagement, depth and catalog-window helpers supply the policy limits and warnings that go with
' a length.
Option Strict Off
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.InteropServices
Imports Inventor
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Builds one fastener request per usable target request and keeps only those whose IsValid
    ''' passes after all parts are filled. A missing context or an empty input list gives an empty
    ''' list, never Nothing. Skipped targets are dropped silently, except those with no matching
    ''' source hole, which are logged.
    ''' </summary>
    Private Function BuildJoinFastenerRequests(
    ctx As RoboHoleExecutionContext,
    targetRequests As List(Of RoboJoinTargetHoleRequest),
    activeSourceSession As List(Of SessionHole)) As List(Of RoboJoinFastenerRequest)

        Dim result As New List(Of RoboJoinFastenerRequest)

        If ctx Is Nothing Then Return result
        If targetRequests Is Nothing OrElse targetRequests.Count = 0 Then Return result
        If activeSourceSession Is Nothing OrElse activeSourceSession.Count = 0 Then Return result

        For Each targetReq In targetRequests
            If targetReq Is Nothing Then Continue For

            ' The target request already carries a source session hole, but the entry from the
            ' active session is looked up again so that later steps read that session's current
            ' data.
            Dim sourceHole As SessionHole = ResolveFastenerSourceSessionHole(targetReq, activeSourceSession)
            If sourceHole Is Nothing Then
                JoinLog("BuildJoinFastenerRequests | skip | sourceHole = Nothing | req=" & targetReq.DebugName)
                Continue For
            End If

            Dim req As RoboJoinFastenerRequest = BuildSingleJoinFastenerRequest(targetReq, sourceHole)
            If req Is Nothing Then Continue For

            ' Only screws get a head-washer stack. A failed regulation lookup falls back to 0
            ' rather than keeping a value from an earlier step.
            Dim resolvedHeadWasherStackMm As Double = 0.0#

            If req.Kind = RoboJoinFastenerKind.Screw Then
                If TryResolveRegulationHeadWasherStackMm(
        ctx,
        req.ThreadDesignation,
        resolvedHeadWasherStackMm) Then

                    req.HeadWasherStackMm = resolvedHeadWasherStackMm
                Else
                    req.HeadWasherStackMm = 0.0#
                End If
            Else
                req.HeadWasherStackMm = 0.0#
            End If

            ' Chooses the reduced path: when RoboInventorVersion reports the running application
            ' as older than 2024 and the context is a projection-insert slot, the anchor and gap
            ' stay empty objects and the insertion pose keeps the axis origin and direction set by
            ' BuildSingleJoinFastenerRequest.
            Dim isStabilnyPispelniacz As Boolean =
                    RoboInventorVersion.IsOlderThan(ThisApplication, 2024) AndAlso
                    IsProjectionInsertSlotContext(ctx)

            If isStabilnyPispelniacz Then
                req.Anchor = New RoboJoinAnchorInfo()
                req.Gap = New RoboJoinGapInfo()
                req.Length = BuildJoinLengthInfoFromFastenerRequest(ctx, req)
            Else
                ' Order matters here: ApplyJoinInsertionPoseFromSeatAndAnchor and
                ' BuildJoinGapInfoFromFastenerRequest both return early without an anchor entry
                ' point, so the anchor must be built first. The length is computed last so that it
                ' can read the anchor, pose and gap.
                req.Anchor = BuildJoinAnchorInfoFromFastenerRequest(ctx, req)
                ApplyJoinInsertionPoseFromSeatAndAnchor(req)
                req.Gap = BuildJoinGapInfoFromFastenerRequest(req)
                req.Length = BuildJoinLengthInfoFromFastenerRequest(ctx, req)
            End If

            ' A request is checked again after enrichment, because anchor or gap builders may have
            ' returned Nothing.
            If Not req.IsValid() Then Continue For

            result.Add(req)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Finds the active-session counterpart of the request's seed hole. A case-insensitive
    ''' SessionId match is tried first and the first hit wins; otherwise the candidate with the
    ''' lowest mount-reference score is chosen. Returns Nothing when the seed is missing or no
    ''' candidate can be scored.
    ''' </summary>
    Private Function ResolveFastenerSourceSessionHole(
    req As RoboJoinTargetHoleRequest,
    activeSourceSession As List(Of SessionHole)) As SessionHole

        If req Is Nothing Then Return Nothing
        If req.SourceSessionHole Is Nothing Then Return Nothing
        If activeSourceSession Is Nothing OrElse activeSourceSession.Count = 0 Then Return Nothing

        Dim seed As SessionHole = req.SourceSessionHole

        '   1) najpierw stabilny identyfikator sesji
        If Not String.IsNullOrWhiteSpace(seed.SessionId) Then
            For Each sh In activeSourceSession
                If sh Is Nothing Then Continue For

                ' A session hole with a null SessionId is compared as an empty string, so it can
                ' never match a seed whose id is not blank.
                If String.Equals(If(sh.SessionId, ""), seed.SessionId, StringComparison.OrdinalIgnoreCase) Then
                    Return sh
                End If
            Next
        End If

        '    2) fallback geometryczny / identity-based
        '    przez wspólne referencje + face seat + axis
        Dim bestMatch As SessionHole = Nothing
        ' Starting at Double.MaxValue means any scored candidate beats the start value. Because
        ' the comparison is strict, the first of several equal scores is kept.
        Dim bestScore As Double = Double.MaxValue

        For Each sh In activeSourceSession
            If sh Is Nothing Then Continue For

            Dim score As Double = 0.0#
            If Not TryGetJoinMountRefMatchScore(seed, sh, score) Then Continue For

            If score < bestScore Then
                bestScore = score
                bestMatch = sh
            End If
        Next

        Return bestMatch

    End Function

    ''' <summary>
    ''' Creates the base request: kind, points, axis, seat, thread and diameters. Anchor, gap and
    ''' length are set to empty objects here and are replaced later by the caller. Returns Nothing
    ''' for an unknown kind or when the built request fails IsValid, and logs that second case.
    ''' </summary>
    Private Function BuildSingleJoinFastenerRequest(
    targetReq As RoboJoinTargetHoleRequest,
    sourceHole As SessionHole) As RoboJoinFastenerRequest

        If targetReq Is Nothing Then Return Nothing
        If sourceHole Is Nothing Then Return Nothing

        Dim usesExistingOppositeSeed As Boolean =
    (targetReq.OppositeSeedSessionHole IsNot Nothing)

        ' Without an existing opposite seed, both the projected source point and the target sketch
        ' point are required, since the fallback anchor is computed from the target sketch point.
        If Not usesExistingOppositeSeed Then
            If targetReq.SourceProjectedPoint Is Nothing Then Return Nothing
            If targetReq.TargetSketchPoint Is Nothing Then Return Nothing
        End If

        Dim sh As SessionHole = sourceHole
        Dim kind As RoboJoinFastenerKind = ResolveJoinFastenerKind(targetReq)
        If kind = RoboJoinFastenerKind.Unknown Then Return Nothing

        Dim req As New RoboJoinFastenerRequest()
        req.SourceSessionHole = sh
        req.TargetRequest = targetReq
        req.SourceProjectedPoint = targetReq.SourceProjectedPoint
        req.TargetSketchPoint = targetReq.TargetSketchPoint

        req.Kind = kind

        req.GeometryFlavor = targetReq.GeometryFlavor
        If req.GeometryFlavor = RoboJoinHoleGeometryFlavor.Unknown AndAlso sh IsNot Nothing Then
            req.GeometryFlavor = sh.GeometryFlavor
        End If

        ' The axis is copied into a new line object holding the session hole's origin and
        ' direction, so later code can reassign the request's axis without touching the session
        ' hole.
        If sh.Axis IsNot Nothing Then
            req.Axis = New RoboJoinAxisLine() With {
            .Origin = sh.Axis.Origin,
            .Direction = sh.Axis.Direction
        }
        End If

        ' The insertion pose starts as the raw axis; ApplyJoinInsertionPoseFromSeatAndAnchor may
        ' later move the origin to the seat and flip the direction.
        If req.Axis IsNot Nothing Then
            req.InsertionOrigin = req.Axis.Origin
            req.InsertionDirection = req.Axis.Direction
        End If

        req.Seat = BuildJoinSeatInfoFromSessionHole(sh)
        req.Anchor = New RoboJoinAnchorInfo()
        req.Gap = New RoboJoinGapInfo()
        req.Length = New RoboJoinLengthInfo()

        ' The thread designation from the target request wins; the source hole's designation is
        ' used only when the target's is blank.
        req.ThreadDesignation = If(targetReq.ThreadDesignation, "")
        If String.IsNullOrWhiteSpace(req.ThreadDesignation) Then
            req.ThreadDesignation = If(sh.ThreadDesignation, "")
        End If

        req.NominalDiameterMm = ResolveJoinFastenerNominalDiameterMm(targetReq, sh)
        req.TargetDiameterMm = targetReq.TargetDiameterMm

        Select Case req.Kind

            Case RoboJoinFastenerKind.Screw
                ' For screws, a zero nominal diameter (for example from an intent other than
                ' thread-on-target) falls back to the source hole diameter.
                If req.NominalDiameterMm <= 0.0# AndAlso sh.DiameterMm > 0.0# Then
                    req.NominalDiameterMm = sh.DiameterMm
                End If

                req.DebugName = "JOIN_FASTENER_SCREW"

            Case RoboJoinFastenerKind.Dowel
                ' For dowels, the target diameter falls back first to the source hole diameter and
                ' then to the target request's own diameter. The nominal diameter then copies the
                ' target diameter, so a dowel with only a 6 mm source hole ends with both values
                ' at 6.
                If req.TargetDiameterMm <= 0.0# Then
                    If sh.DiameterMm > 0.0# Then
                        req.TargetDiameterMm = sh.DiameterMm
                    ElseIf targetReq.DiameterMm > 0.0# Then
                        req.TargetDiameterMm = targetReq.DiameterMm
                    End If
                End If

                If req.NominalDiameterMm <= 0.0# Then
                    req.NominalDiameterMm = req.TargetDiameterMm
                End If

                req.DebugName = "JOIN_FASTENER_DOWEL"

            Case Else
                Return Nothing
        End Select

        ' Replaces the kind-specific placeholder with a name carrying kind, diameter and thread,
        ' which the invalid-request log below reports.
        req.DebugName = BuildJoinFastenerRequestDebugName(req)

        If Not req.IsValid() Then
            JoinLog("BuildSingleJoinFastenerRequest | INVALID | debug=" & req.DebugName &
            " | usesExistingOppositeSeed=" & usesExistingOppositeSeed.ToString() &
            " | thread=" & req.ThreadDesignation &
            " | nominalMm=" & req.NominalDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | axisValid=" & If(req.Axis Is Nothing, "False", req.Axis.IsValid().ToString()) &
            " | sourceProjectedPoint=" & If(req.SourceProjectedPoint Is Nothing, "Nothing", "OK") &
            " | targetSketchPoint=" & If(req.TargetSketchPoint Is Nothing, "Nothing", "OK"))
            Return Nothing
        End If

        Return req

    End Function

    ''' <summary>
    ''' Derives the nominal diameter from the target's intent. Thread-on-target uses a positive
    ''' result of TryParseMetricNominalMm on the target's thread designation, or on the source's
    ''' when the target's is blank, and otherwise the source diameter, but only for a Thread-kind
    ''' source hole. Dowel-on-target prefers the target diameter, then the source diameter. Any
    ''' other intent gives 0.
    ''' </summary>
    Private Function ResolveJoinFastenerNominalDiameterMm(
    targetReq As RoboJoinTargetHoleRequest,
    sourceSessionHole As SessionHole) As Double

        If targetReq Is Nothing Then Return 0.0#

        Select Case targetReq.Intent
            Case RoboJoinTargetHoleIntent.ThreadOnTarget

                Dim threadDesignation As String = If(targetReq.ThreadDesignation, "")

                If String.IsNullOrWhiteSpace(threadDesignation) AndAlso sourceSessionHole IsNot Nothing Then
                    threadDesignation = If(sourceSessionHole.ThreadDesignation, "")
                End If

                Dim parsedNominalMm As Double =
                    TryParseMetricNominalMm(threadDesignation)

                If parsedNominalMm > 0.0# Then
                    Return parsedNominalMm
                End If

                If sourceSessionHole IsNot Nothing AndAlso
               sourceSessionHole.HoleKind = RoboJoinHoleKind.Thread AndAlso
               sourceSessionHole.DiameterMm > 0.0# Then
                    Return sourceSessionHole.DiameterMm
                End If

                Return 0.0#

            Case RoboJoinTargetHoleIntent.DowelOnTarget
                If targetReq.TargetDiameterMm > 0.0# Then
                    Return targetReq.TargetDiameterMm
                End If

                If sourceSessionHole IsNot Nothing AndAlso sourceSessionHole.DiameterMm > 0.0# Then
                    Return sourceSessionHole.DiameterMm
                End If

                Return 0.0#

            Case Else
                Return 0.0#
        End Select

    End Function

    ''' <summary>
    ''' Copies the seat face, head side and counterbore and countersink data from the session hole.
    ''' A missing counterbore or countersink object leaves those fields at their defaults, and a
    ''' seat that fails IsValid comes back as Nothing.
    ''' </summary>
    Private Function BuildJoinSeatInfoFromSessionHole(sh As SessionHole) As RoboJoinSeatInfo
        If sh Is Nothing Then Return Nothing

        Dim result As New RoboJoinSeatInfo()
        result.SeatFace = sh.SeatFace
        result.HeadSide = sh.HeadSide

        If sh.Counterbore IsNot Nothing Then
            result.HasCounterbore = sh.Counterbore.HasCounterbore
            result.CounterboreDiameterMm = sh.Counterbore.CounterboreDiameterMm
            result.CounterboreDepthMm = sh.Counterbore.CounterboreDepthMm
        End If

        If sh.Countersink IsNot Nothing Then
            result.HasCountersink = sh.Countersink.HasCountersink
            result.CountersinkDiameterMm = sh.Countersink.CountersinkDiameterMm
            result.CountersinkAngleDeg = sh.Countersink.CountersinkAngleDeg
        End If

        If Not result.IsValid() Then Return Nothing
        Return result
    End Function

    ''' <summary>
    ''' Uses the nominal diameter, else the target diameter, rounded to 3 places with invariant
    ''' culture. For example, a screw with nominal 8 and thread "M8x1.25" gives "Screw_8mm_M8x1.25",
    ''' and a dowel with nominal 0 and target 6 gives "Dowel_6mm".
    ''' </summary>
    Private Function BuildJoinFastenerRequestDebugName(req As RoboJoinFastenerRequest) As String
        If req Is Nothing Then Return "JOIN_FASTENER_UNKNOWN"

        Dim kindText As String = req.Kind.ToString()
        Dim diameter As Double = 0.0#

        If req.NominalDiameterMm > 0.0# Then
            diameter = req.NominalDiameterMm
        ElseIf req.TargetDiameterMm > 0.0# Then
            diameter = req.TargetDiameterMm
        End If

        Dim dText As String =
        Math.Round(diameter, 3).ToString(CultureInfo.InvariantCulture)

        If req.Kind = RoboJoinFastenerKind.Screw AndAlso
       Not String.IsNullOrWhiteSpace(req.ThreadDesignation) Then
            Return kindText & "_" & dText & "mm_" & req.ThreadDesignation.Trim()
        End If

        Return kindText & "_" & dText & "mm"
    End Function

    ''' <summary>
    ''' Builds a one-line log summary. A null entry counts only as invalid.
    ''' </summary>
    Private Function BuildJoinFastenerRequestSummary(requests As List(Of RoboJoinFastenerRequest)) As String
        If requests Is Nothing OrElse requests.Count = 0 Then
            Return "JOIN MODE: fastener requests=0"
        End If

        Dim screwCount As Integer = 0
        Dim dowelCount As Integer = 0
        Dim invalidCount As Integer = 0
        Dim unknownCount As Integer = 0
        Dim withAnchorCount As Integer = 0
        Dim withGapCount As Integer = 0
        Dim withLengthCount As Integer = 0

        For Each req In requests
            If req Is Nothing Then
                invalidCount += 1
                Continue For
            End If

            ' The anchor, gap and length counts are taken before the validity check, so invalid
            ' requests can still add to them; only the kind counts are limited to valid requests.
            If req.Anchor IsNot Nothing AndAlso req.Anchor.HasEntry() Then
                withAnchorCount += 1
            End If

            If req.Gap IsNot Nothing AndAlso req.Gap.IsValid() Then
                withGapCount += 1
            End If

            If req.Length IsNot Nothing AndAlso req.Length.HasRequiredLength() Then
                withLengthCount += 1
            End If

            If Not req.IsValid() Then
                invalidCount += 1
                Continue For
            End If

            Select Case req.Kind
                Case RoboJoinFastenerKind.Screw
                    screwCount += 1
                Case RoboJoinFastenerKind.Dowel
                    dowelCount += 1
                Case Else
                    unknownCount += 1
            End Select
        Next

        Return "JOIN MODE: fastener requests=" & requests.Count.ToString() &
           " | screw=" & screwCount.ToString() &
           " | dowel=" & dowelCount.ToString() &
           " | withAnchor=" & withAnchorCount.ToString() &
           " | withGap=" & withGapCount.ToString() &
           " | withLength=" & withLengthCount.ToString() &
           " | invalid=" & invalidCount.ToString() &
           " | unknown=" & unknownCount.ToString()
    End Function

    ''' <summary>
    ''' The entry face is chosen first and is then passed in as the plane for the entry point.
    ''' Without an entry point the whole anchor is Nothing, which later makes pose and gap return
    ''' early.
    ''' </summary>
    Private Function BuildJoinAnchorInfoFromFastenerRequest(
    ctx As RoboHoleExecutionContext,
    req As RoboJoinFastenerRequest) As RoboJoinAnchorInfo

        If ctx Is Nothing Then Return Nothing
        If req Is Nothing Then Return Nothing

        Dim result As New RoboJoinAnchorInfo()
        result.EntryFace = ResolveJoinAnchorEntryFaceForFastenerRequest(ctx, req)
        result.EntryPoint = ResolveJoinAnchorEntryPointForFastenerRequest(ctx, req, result.EntryFace)

        If result.EntryPoint Is Nothing Then Return Nothing
        Return result
    End Function

    ''' <summary>
    ''' Measures the distance from the gap start point to the anchor entry point. The vector length
    ''' is in Inventor's internal centimetres, so a 0.35 length is stored as 3.5 mm. Any missing
    ''' input gives Nothing.
    ''' </summary>
    Private Function BuildJoinGapInfoFromFastenerRequest(req As RoboJoinFastenerRequest) As RoboJoinGapInfo
        If req Is Nothing Then Return Nothing
        If req.Axis Is Nothing OrElse Not req.Axis.IsValid() Then Return Nothing
        If req.Seat Is Nothing Then Return Nothing
        If req.Anchor Is Nothing Then Return Nothing
        If req.Anchor.EntryPoint Is Nothing Then Return Nothing

        Dim gapStartPoint As Inventor.Point = ResolveJoinGapStartPointFromFastenerRequest(req)
        If gapStartPoint Is Nothing Then Return Nothing

        Dim gapVector As Inventor.Vector =
        gapStartPoint.VectorTo(req.Anchor.EntryPoint)

        If gapVector Is Nothing Then Return Nothing

        Dim result As New RoboJoinGapInfo()
        result.SeatPoint = gapStartPoint
        result.AnchorPoint = req.Anchor.EntryPoint
        result.GapMm = gapVector.Length * 10.0#

        Return result
    End Function

    ''' <summary>
    ''' For a countersunk screw, the gap starts where the axis meets the insert face
    ''' (SourceTargetFace, else TargetFace), then at the centre of the insert reference edge. When
    ''' neither works, and for all other fasteners, it falls back to the axis crossing the seat face
    ''' plane.
    ''' </summary>
    Private Function ResolveJoinGapStartPointFromFastenerRequest(req As RoboJoinFastenerRequest) As Inventor.Point
        If req Is Nothing Then Return Nothing
        If req.Axis Is Nothing OrElse Not req.Axis.IsValid() Then Return Nothing

        If req.Kind = RoboJoinFastenerKind.Screw Then
            If req.Seat IsNot Nothing AndAlso req.Seat.HasCountersink Then
                Dim insertFace As FaceProxy = Nothing

                If req.SourceSessionHole IsNot Nothing Then
                    insertFace = req.SourceSessionHole.SourceTargetFace
                    If insertFace Is Nothing Then
                        insertFace = req.SourceSessionHole.TargetFace
                    End If
                End If

                If insertFace IsNot Nothing Then
                    Dim insertOrigin As Inventor.Point =
                IntersectJoinAxisWithFacePlaneSafe(req.Axis, insertFace)

                    If insertOrigin IsNot Nothing Then
                        Return insertOrigin
                    End If
                End If

                If req.SourceSessionHole IsNot Nothing AndAlso
               req.SourceSessionHole.InsertRefEdge IsNot Nothing Then

                    Dim edgeCenter As Inventor.Point =
                GetCircularEdgeCenterSafe(req.SourceSessionHole.InsertRefEdge)

                    If edgeCenter IsNot Nothing Then
                        Return edgeCenter
                    End If
                End If
            End If
        End If

        If req.Seat Is Nothing Then Return Nothing
        If req.Seat.SeatFace Is Nothing Then Return Nothing

        Return IntersectJoinAxisWithFacePlaneSafe(req.Axis, req.Seat.SeatFace)
    End Function
    ''' <summary>
    ''' Moves the insertion origin to the seat point and points the direction from seat toward
    ''' anchor. For example, with axis direction (0,0,1), seat (0,0,0) and anchor (0,0,-2), the dot
    ''' product is -2, so the direction becomes (0,0,-1). Without a seat point, anchor or valid
    ''' axis, the pose keeps the raw axis values.
    ''' </summary>
    Private Sub ApplyJoinInsertionPoseFromSeatAndAnchor(req As RoboJoinFastenerRequest)
        If req Is Nothing Then Return
        If req.Axis Is Nothing OrElse Not req.Axis.IsValid() Then Return
        If req.Seat Is Nothing Then Return
        If req.Anchor Is Nothing Then Return
        If req.Anchor.EntryPoint Is Nothing Then Return

        Dim seatPoint As Inventor.Point = ResolveJoinSeatPointFromFastenerRequest(req)
        If seatPoint Is Nothing Then Return

        Dim baseDir As Inventor.UnitVector = req.Axis.Direction
        If baseDir Is Nothing Then Return

        Dim seatToAnchor As Inventor.Vector =
        seatPoint.VectorTo(req.Anchor.EntryPoint)

        If seatToAnchor Is Nothing Then Return
        ' A seat-to-anchor distance of 1e-6 or less (internal units) gives no usable direction
        ' sign, so the pose is left as it is.
        If seatToAnchor.Length <= 0.000001 Then Return

        Dim tg As Inventor.TransientGeometry = ThisApplication.TransientGeometry
        Dim axisDirVec As Inventor.Vector =
        tg.CreateVector(baseDir.X, baseDir.Y, baseDir.Z)

        Dim dot As Double = axisDirVec.DotProduct(seatToAnchor)

        req.InsertionOrigin = seatPoint

        ' A dot product of exactly 0 (anchor perpendicular to the axis) keeps the original
        ' direction.
        If dot < 0.0# Then
            req.InsertionDirection =
            tg.CreateUnitVector(-baseDir.X, -baseDir.Y, -baseDir.Z)
        Else
            req.InsertionDirection = baseDir
        End If
    End Sub

    Private Function ResolveJoinSeatPointFromFastenerRequest(req As RoboJoinFastenerRequest) As Inventor.Point
        If req Is Nothing Then Return Nothing
        If req.Axis Is Nothing OrElse Not req.Axis.IsValid() Then Return Nothing
        If req.Seat Is Nothing Then Return Nothing
        If req.Seat.SeatFace Is Nothing Then Return Nothing

        Return IntersectJoinAxisWithFacePlaneSafe(req.Axis, req.Seat.SeatFace)
    End Function

    ''' <summary>
    ''' Only planar faces are handled. Reading the face geometry is wrapped so that a failing COM
    ''' call yields Nothing instead of an exception. The actual intersection is done by
    ''' IntersectJoinAxisWithPlaneSafe.
    ''' </summary>
    Private Function IntersectJoinAxisWithFacePlaneSafe(
    axis As RoboJoinAxisLine,
    faceProxy As Inventor.FaceProxy) As Inventor.Point

        If axis Is Nothing OrElse Not axis.IsValid() Then Return Nothing
        If faceProxy Is Nothing Then Return Nothing
        If faceProxy.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Return Nothing

        Dim p As Inventor.Plane = Nothing
        Try
            p = TryCast(faceProxy.Geometry, Inventor.Plane)
        Catch
            p = Nothing
        End Try

        If p Is Nothing Then Return Nothing
        Return IntersectJoinAxisWithPlaneSafe(axis, p)
    End Function

    ''' <summary>
    ''' Returns only an explicit opposite seed and never falls back to the source hole. Anchor face
    ''' and point selection rely on this to tell whether an opposite seed exists.
    ''' </summary>
    Private Function ResolveProjectionInsertOppositeSeedForFastenerRequest(req As RoboJoinFastenerRequest) As SessionHole
        If req Is Nothing Then Return Nothing
        If req.TargetRequest Is Nothing Then Return Nothing

        If req.TargetRequest.OppositeSeedSessionHole IsNot Nothing Then
            Return req.TargetRequest.OppositeSeedSessionHole
        End If

        Return Nothing
    End Function

    Private Function HasProjectionInsertOppositeSeed(req As RoboJoinFastenerRequest) As Boolean
        Return (ResolveProjectionInsertOppositeSeedForFastenerRequest(req) IsNot Nothing)
    End Function

    Private Function UsesProjectionInsertExistingOppositeSeed(req As RoboJoinFastenerRequest) As Boolean
        If req Is Nothing Then Return False
        If req.TargetRequest Is Nothing Then Return False
        Return (req.TargetRequest.OppositeSeedSessionHole IsNot Nothing)
    End Function

    ''' <summary>
    ''' Unlike ResolveProjectionInsertOppositeSeedForFastenerRequest, falls back to the target
    ''' request's source session hole when there is no opposite seed.
    ''' </summary>
    Private Function ResolveProjectionInsertOppositeSeed(req As RoboJoinFastenerRequest) As SessionHole
        If req Is Nothing Then Return Nothing
        If req.TargetRequest Is Nothing Then Return Nothing

        If req.TargetRequest.OppositeSeedSessionHole IsNot Nothing Then
            Return req.TargetRequest.OppositeSeedSessionHole
        End If

        Return req.TargetRequest.SourceSessionHole
    End Function

    ''' <summary>
    ''' Picks the plane the anchor point is taken on, by active join side. When the context's side
    ''' is Unknown it is resolved from the context. Whenever a side-specific choice finds no face,
    ''' the result falls through to the context's target face.
    ''' </summary>
    Private Function ResolveJoinAnchorEntryFaceForFastenerRequest(
    ctx As RoboHoleExecutionContext,
    req As RoboJoinFastenerRequest) As Inventor.FaceProxy

        If ctx Is Nothing Then Return Nothing
        If req Is Nothing Then Return Nothing

        Dim activeSide As RoboJoinLogicalSide = ctx.ActiveJoinSourceSide
        If activeSide = RoboJoinLogicalSide.Unknown Then
            activeSide = ResolveActiveJoinSourceSide(ctx)
        End If

        If activeSide = RoboJoinLogicalSide.SideB Then

            ' This branch applies only on SideB, in a projection-insert thread context on an
            ' application reported older than 2024, and with an opposite seed. It prefers the
            ' opposite seed's AnchorEntryFace, then its planar SourceTargetFace. Exceptions while
            ' checking the surface type are swallowed, so the search goes on to the source hole.
            If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) AndAlso
           IsProjectionInsertGwintContext(ctx) Then

                Dim oppositeSeed As SessionHole = ResolveProjectionInsertOppositeSeedForFastenerRequest(req)

                If oppositeSeed IsNot Nothing Then
                    If oppositeSeed.AnchorEntryFace IsNot Nothing Then
                        JoinLog("[JOIN2020] PROJ GWINT anchor from opposite AnchorEntryFace | opposite=" & oppositeSeed.DebugName &
                    " | face=" & DescribeFaceProxySurface(oppositeSeed.AnchorEntryFace))

                        Return oppositeSeed.AnchorEntryFace
                    End If

                    Try
                        If oppositeSeed.SourceTargetFace IsNot Nothing AndAlso
                       oppositeSeed.SourceTargetFace.SurfaceType = Inventor.SurfaceTypeEnum.kPlaneSurface Then

                            JoinLog("[JOIN2020] PROJ GWINT anchor from opposite SourceTargetFace fallback | opposite=" & oppositeSeed.DebugName &
                        " | face=" & DescribeFaceProxySurface(oppositeSeed.SourceTargetFace))

                            Return oppositeSeed.SourceTargetFace
                        End If
                    Catch
                    End Try
                End If
            End If
            ' The general SideB choice is the source session hole's AnchorEntryFace, then its
            ' SourceTargetFace. This face is not checked for being planar here, so a non-planar
            ' face makes the later axis intersection return Nothing.
            If req.TargetRequest IsNot Nothing AndAlso
           req.TargetRequest.SourceSessionHole IsNot Nothing Then

                If req.TargetRequest.SourceSessionHole.AnchorEntryFace IsNot Nothing Then
                    Return req.TargetRequest.SourceSessionHole.AnchorEntryFace
                End If

                If req.TargetRequest.SourceSessionHole.SourceTargetFace IsNot Nothing Then
                    Return req.TargetRequest.SourceSessionHole.SourceTargetFace
                End If
            End If
        End If

        ' On SideA, the anchor face comes from the opposite seed's seat face or its planar
        ' SourceTargetFace; without an opposite seed the context target face is used.
        If activeSide = RoboJoinLogicalSide.SideA Then
            Dim oppositeSeed As SessionHole = ResolveProjectionInsertOppositeSeedForFastenerRequest(req)

            If oppositeSeed IsNot Nothing Then
                If oppositeSeed.SeatFace IsNot Nothing Then
                    Return oppositeSeed.SeatFace
                End If

                If oppositeSeed.SourceTargetFace IsNot Nothing AndAlso
               oppositeSeed.SourceTargetFace.SurfaceType = Inventor.SurfaceTypeEnum.kPlaneSurface Then
                    Return oppositeSeed.SourceTargetFace
                End If
            End If
        End If

        Return ctx.TargetFace
    End Function

    ''' <summary>
    ''' Computes the anchor point by intersecting the axis with the chosen entry face on SideB, or
    ''' on SideA when an opposite seed exists. When that yields nothing, it converts the target
    ''' sketch point into assembly space through the target occurrence.
    ''' </summary>
    Private Function ResolveJoinAnchorEntryPointForFastenerRequest(
        ctx As RoboHoleExecutionContext,
        req As RoboJoinFastenerRequest,
        entryFace As Inventor.FaceProxy) As Inventor.Point

        If ctx Is Nothing Then Return Nothing
        If req Is Nothing Then Return Nothing

        Dim activeSide As RoboJoinLogicalSide = ctx.ActiveJoinSourceSide
        If activeSide = RoboJoinLogicalSide.Unknown Then
            activeSide = ResolveActiveJoinSourceSide(ctx)
        End If

        ' JOIN SideB:
        ' anchorPoint ma być zawsze wyliczany jako przecięcie osi X:H
        ' z faktycznie wybraną płaszczyzną kotwicy.
        If activeSide = RoboJoinLogicalSide.SideB Then
            If entryFace IsNot Nothing AndAlso
               req.Axis IsNot Nothing AndAlso
               req.Axis.IsValid() Then

                Dim anchorPoint As Inventor.Point =
                    IntersectJoinAxisWithFacePlaneSafe(req.Axis, entryFace)

                If anchorPoint IsNot Nothing Then
                    Return anchorPoint
                End If
            End If
        End If

        ' JOIN SideA:
        ' anchorPoint ma być wyliczany jako przecięcie osi X:H
        ' z faktycznie wybraną płaszczyzną kotwicy.
        If activeSide = RoboJoinLogicalSide.SideA Then

            ' A. mamy opposite seed -> liczymy kotwicę po płaszczyźnie kotwicy
            Dim oppositeSeed As SessionHole =
                ResolveProjectionInsertOppositeSeedForFastenerRequest(req)

            ' On SideA without an opposite seed, the entry face is the context target face, but
            ' the point still comes from the sketch-point fallback below.
            If oppositeSeed IsNot Nothing Then
                If entryFace IsNot Nothing AndAlso
                   req.Axis IsNot Nothing AndAlso
                   req.Axis.IsValid() Then

                    Dim anchorPoint As Inventor.Point =
                        IntersectJoinAxisWithFacePlaneSafe(req.Axis, entryFace)

                    If anchorPoint IsNot Nothing Then
                        Return anchorPoint
                    End If
                End If
            End If

        End If

        ' Fallback / inne konteksty:
        ' używamy klasycznej kotwicy A od targetRequest.
        If req.TargetSketchPoint Is Nothing Then Return Nothing
        ' The sketch point belongs to the target part, so the target occurrence is needed to map
        ' it into assembly coordinates.
        If ctx.TargetOccurrence Is Nothing Then Return Nothing

        Return ConvertSketchPointToAssemblyPointSafe(
        req.TargetSketchPoint,
        ctx.TargetOccurrence)

    End Function


    ''' <summary>
    ''' The min, preferred and max engagement and embedment helpers all scale the nominal diameter
    ''' by a factor from RoboHoleLimitPolicy, and return 0 for a zero or negative diameter.
    ''' </summary>
    Private Function ResolveJoinScrewMinEngagementMm(nominalDiameterMm As Double) As Double
        If nominalDiameterMm <= 0.0# Then Return 0.0#
        Return nominalDiameterMm * RoboHoleLimitPolicy.JoinScrewMinEngagementD
    End Function

    Private Function ResolveJoinScrewPreferredEngagementMm(nominalDiameterMm As Double) As Double
        If nominalDiameterMm <= 0.0# Then Return 0.0#
        Return nominalDiameterMm * RoboHoleLimitPolicy.JoinScrewPreferredEngagementD
    End Function

    Private Function ResolveJoinScrewMaxEngagementMm(nominalDiameterMm As Double) As Double
        If nominalDiameterMm <= 0.0# Then Return 0.0#
        Return nominalDiameterMm * RoboHoleLimitPolicy.JoinScrewMaxEngagementD
    End Function

    Private Function ResolveJoinDowelMinEmbedmentMm(nominalDiameterMm As Double) As Double
        If nominalDiameterMm <= 0.0# Then Return 0.0#
        Return nominalDiameterMm * RoboHoleLimitPolicy.JoinDowelMinEmbedmentD
    End Function

    Private Function ResolveJoinDowelPreferredEmbedmentMm(nominalDiameterMm As Double) As Double
        If nominalDiameterMm <= 0.0# Then Return 0.0#
        Return nominalDiameterMm * RoboHoleLimitPolicy.JoinDowelPreferredEmbedmentD
    End Function

    Private Function ResolveJoinDowelMaxEmbedmentMm(nominalDiameterMm As Double) As Double
        If nominalDiameterMm <= 0.0# Then Return 0.0#
        Return nominalDiameterMm * RoboHoleLimitPolicy.JoinDowelMaxEmbedmentD
    End Function

    ''' <summary>
    ''' Subtracts the policy's extra drill depth of a blind thread hole from the measured depth,
    ''' floored at 0. A depth no greater than that allowance gives 0, which makes the caller fall
    ''' back to other depth sources.
    ''' </summary>
    Private Function NormalizeJoinBlindThreadUsableDepthMm(measuredDepthMm As Double) As Double
        If measuredDepthMm <= 0.0# Then Return 0.0#
        Return Math.Max(0.0#, measuredDepthMm - RoboHoleLimitPolicy.ThreadBlindExtraDrillMm)
    End Function

    ''' <summary>
    ''' Returns the thread depth a screw can use. A positive AvailableHoleDepthMm is used as is for
    ''' through holes and reduced by the blind-hole drill allowance otherwise. For example, a
    ''' through hole with 15 available gives 15, and a through hole with no depth or engagement data
    ''' and nominal 6 gives 12. Non-thread holes give 0.
    ''' </summary>
    Private Function ResolveJoinUsableThreadDepthMmFromSessionHole(
    sh As SessionHole,
    nominalDiameterMm As Double) As Double
        If sh Is Nothing Then Return 0.0#
        If sh.HoleKind <> RoboJoinHoleKind.Thread Then Return 0.0#

        Dim availableDepthMm As Double =
        Math.Max(0.0#, sh.AvailableHoleDepthMm)

        If availableDepthMm > 0.0# Then
            If sh.IsThrough Then
                Return availableDepthMm
            End If

            Dim normalizedBlindDepthMm As Double =
            NormalizeJoinBlindThreadUsableDepthMm(availableDepthMm)

            If normalizedBlindDepthMm > 0.0# Then
                Return normalizedBlindDepthMm
            End If
        End If

        ' Fallbacky dla sesji / obiektów, które jeszcze nie mają AvailableHoleDepthMm.
        If sh.IsThrough Then
            If sh.EngagementMm > 0.0# Then
                Return sh.EngagementMm
            End If

            If nominalDiameterMm > 0.0# Then
                Return nominalDiameterMm * 2.0#
            End If

            Return 0.0#
        End If

        ' For blind holes with no usable available depth, the recorded thread depth wins over the
        ' engagement value.
        If sh.ThreadDepthMm > 0.0# Then
            Return sh.ThreadDepthMm
        End If

        If sh.EngagementMm > 0.0# Then
            Return sh.EngagementMm
        End If

        Return 0.0#
    End Function

    ''' <summary>
    ''' Usable dowel depth exists only for blind Dowel-kind holes; through holes give 0. The
    ''' available hole depth is preferred over the recorded embedment.
    ''' </summary>
    Private Function ResolveJoinUsableBlindDowelDepthMmFromSessionHole(
    sh As SessionHole) As Double
        If sh Is Nothing Then Return 0.0#
        If sh.HoleKind <> RoboJoinHoleKind.Dowel Then Return 0.0#
        If sh.IsThrough Then Return 0.0#

        If sh.AvailableHoleDepthMm > 0.0# Then
            Return Math.Max(0.0#, sh.AvailableHoleDepthMm)
        End If

        If sh.DowelEmbedmentMm > 0.0# Then
            Return Math.Max(0.0#, sh.DowelEmbedmentMm)
        End If

        Return 0.0#
    End Function

    ''' <summary>
    ''' Stores the effective critical depth and its ratio to the nominal diameter (12 mm on an 8 mm
    ''' screw gives 1.5), then raises up to three warnings and joins their texts with spaces. Each
    ''' comparison has a 0.001 mm tolerance, so values equal to a limit raise no warning.
    ''' </summary>
    Private Sub ApplyJoinScrewCriticalDepthWarnings(
    info As RoboJoinLengthInfo,
    nominalDiameterMm As Double,
    policyMinCriticalMm As Double,
    policyMaxCriticalMm As Double,
    availableCriticalDepthMm As Double,
    effectiveCriticalDepthMm As Double)

        If info Is Nothing Then Exit Sub

        info.EffectiveCriticalDepthMm =
        Math.Max(0.0#, effectiveCriticalDepthMm)

        If nominalDiameterMm > 0.0# Then
            info.EffectiveCriticalDepthD =
            info.EffectiveCriticalDepthMm / nominalDiameterMm
        Else
            info.EffectiveCriticalDepthD = 0.0#
        End If

        Dim warningParts As List(Of String) = New List(Of String)()

        ' Raised when the geometry caps the depth below the policy maximum, for example 10 mm
        ' available against a 16 mm maximum. A zero available depth counts as unknown and raises
        ' nothing.
        If availableCriticalDepthMm > 0.0# AndAlso
       availableCriticalDepthMm + 0.001 < policyMaxCriticalMm Then

            info.HasGeometryCapWarning = True
            warningParts.Add(
            "Geometria ogranicza maksymalne wejście gwintu do " &
            availableCriticalDepthMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm.")
        End If

        If effectiveCriticalDepthMm > 0.0# AndAlso
       effectiveCriticalDepthMm + 0.001 < policyMinCriticalMm Then

            info.HasBelowPolicyMinWarning = True
            warningParts.Add(
            "Dostępne wejście gwintu jest poniżej minimum polityki (" &
            policyMinCriticalMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm).")
        End If

        ' The threshold is the nominal diameter times JoinWarningMinEngagementD, while the message
        ' text reports the nominal diameter.
        If nominalDiameterMm > 0.0# AndAlso
       effectiveCriticalDepthMm > 0.0# AndAlso
       effectiveCriticalDepthMm + 0.001 < nominalDiameterMm * RoboHoleLimitPolicy.JoinWarningMinEngagementD Then

            info.HasBelowOneDWarning = True
            warningParts.Add(
            "Dostępne wejście gwintu spada poniżej 1D (" &
            nominalDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm).")
        End If

        info.WarningMessage =
        String.Join(" ", warningParts.ToArray())
    End Sub

    ''' <summary>
    ''' Resets every window, critical-depth and warning field before delegating by kind, so that
    ''' values from an earlier run cannot remain when the kind-specific policy leaves a field unset.
    ''' Unknown kinds end with IsWindowValid False and an explanatory message.
    ''' </summary>
    Private Sub ApplyJoinCatalogWindowPolicy(
    ctx As RoboHoleExecutionContext,
    req As RoboJoinFastenerRequest,
    info As RoboJoinLengthInfo)

        If req Is Nothing Then Exit Sub
        If info Is Nothing Then Exit Sub

        info.IsWindowValid = False
        info.ValidationMessage = ""

        info.MinCatalogLengthMm = 0.0#
        info.PreferredCatalogLengthMm = 0.0#
        info.MaxCatalogLengthMm = 0.0#

        info.MinCriticalEmbedmentMm = 0.0#
        info.PreferredCriticalEmbedmentMm = 0.0#
        info.MaxCriticalEmbedmentMm = 0.0#

        info.CriticalCarrierSide = RoboJoinLogicalSide.Unknown
        info.AvailableCriticalDepthMm = 0.0#
        info.CurrentCriticalDepthMm = 0.0#
        info.BaseLengthWithoutCriticalMm = 0.0#

        info.EffectiveCriticalDepthMm = 0.0#
        info.EffectiveCriticalDepthD = 0.0#

        info.HasGeometryCapWarning = False
        info.HasBelowPolicyMinWarning = False
        info.HasBelowOneDWarning = False
        info.WarningMessage = ""

        Select Case req.Kind
            Case RoboJoinFastenerKind.Screw
                ApplyJoinScrewCatalogWindowPolicy(ctx, req, info)

            Case RoboJoinFastenerKind.Dowel
                ApplyJoinDowelCatalogWindowPolicy(ctx, req, info)

            Case Else
                info.ValidationMessage = "Unsupported fastener kind."
        End Select
    End Sub

End Class
