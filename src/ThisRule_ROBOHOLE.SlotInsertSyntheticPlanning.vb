' Turns slot-insert host seeds into synthetic join data and runs fastener planning on it for the
' Fasolka mode. For each seed, TryResolveSlotInsertSeedRole looks up the seed diameter in the hole
' map and picks a screw or dowel role. From that role the builders make a side-A source session
' hole, then a target request that carries a side-B opposite seed on the target face.
' ExecuteSlotInsertPlanningPreview collects the rows and stores their holes and requests on the
' context. It makes side A the active join source, logs summaries, and passes the target requests
' to ExecuteJoinModeFastenerPlanning. The planned fastener requests are stored back on the same
' context.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports Inventor


Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' A True result does not always mean planning ran. It is True when slot-insert fasteners are
    ''' switched off, or when every stage produced data. It is False for a missing context or
    ''' request, for a mode other than Fasolka, and for any stage that comes back empty or fails.
    ''' </summary>
    Private Function ExecuteSlotInsertPlanningPreview(ctx As RoboHoleExecutionContext, resolver As HoleMapResolver) As Boolean
        If ctx Is Nothing Then Return False
        If ctx.Req Is Nothing Then Return False
        If Not (ctx.ActiveMode = RoboHoleMode.Fasolka) Then Return False
        ' The check on UseSlotInsertFasteners comes after the mode check, so a disabled option in
        ' Fasolka mode returns True without touching ctx.
        If Not ctx.Req.UseSlotInsertFasteners Then Return True

        Dim syntheticRows As List(Of RoboSlotInsertSyntheticRow) = Nothing
        Dim syntheticSourceSession As List(Of SessionHole) = Nothing
        Dim syntheticTargetRequests As List(Of RoboJoinTargetHoleRequest) = Nothing
        ' This starts as Nothing and is handed to the planner. The check after planning treats
        ' Nothing or empty as failure, so a planner that returns True without filling it still
        ' fails the preview.
        Dim plannedFastenerRequests As List(Of RoboJoinFastenerRequest) = Nothing

        JoinLogSep("SLOT INSERT PLANNING PREVIEW START")

        syntheticRows = BuildSlotInsertSyntheticRows(ctx, resolver)
        If syntheticRows Is Nothing OrElse syntheticRows.Count = 0 Then
            JoinLog("SLOT INSERT PLANNING | syntheticRows empty")
            Return False
        End If

        ' Nulls are filtered out here even though the builder only adds rows that passed IsValid.
        ' The two empty checks below therefore guard against a row whose hole or request is
        ' missing.
        syntheticSourceSession = syntheticRows.Where(Function(r) r IsNot Nothing AndAlso r.SourceSessionHole IsNot Nothing).Select(Function(r) r.SourceSessionHole).ToList()
        syntheticTargetRequests = syntheticRows.Where(Function(r) r IsNot Nothing AndAlso r.TargetRequest IsNot Nothing).Select(Function(r) r.TargetRequest).ToList()

        If syntheticSourceSession.Count = 0 Then
            JoinLog("SLOT INSERT PLANNING | syntheticSourceSession empty")
            Return False
        End If

        If syntheticTargetRequests.Count = 0 Then
            JoinLog("SLOT INSERT PLANNING | syntheticTargetRequests empty")
            Return False
        End If

        ' These three lists are written to ctx before planning runs. They stay on ctx even if the
        ' planner or the fastener check below returns False, while
        ' SlotInsertPlannedFastenerRequests is written only on full success.
        ctx.SlotInsertSyntheticRows = syntheticRows
        ctx.SlotInsertSyntheticSourceSession = syntheticSourceSession
        ctx.SlotInsertSyntheticTargetRequests = syntheticTargetRequests

        ' Every synthetic source hole is built with LogicalSide SideA, so the active source side
        ' and session match the holes the planner receives.
        ctx.ActiveJoinSourceSide = RoboJoinLogicalSide.SideA
        ctx.ActiveJoinSourceSession = syntheticSourceSession

        JoinLog(BuildSlotInsertSyntheticSessionSummary(syntheticSourceSession))
        JoinLog(BuildSlotInsertSyntheticTargetRequestSummary(syntheticTargetRequests))

        If Not ExecuteJoinModeFastenerPlanning(ctx, syntheticTargetRequests, plannedFastenerRequests) Then
            JoinLog("SLOT INSERT PLANNING | ExecuteJoinModeFastenerPlanning FAILED")
            Return False
        End If

        If plannedFastenerRequests Is Nothing OrElse plannedFastenerRequests.Count = 0 Then
            JoinLog("SLOT INSERT PLANNING | plannedFastenerRequests empty")
            Return False
        End If

        ctx.SlotInsertPlannedFastenerRequests = plannedFastenerRequests

        JoinLog("SLOT INSERT PLANNING READY | rows=" & syntheticRows.Count.ToString() &
                " | sourceSession=" & syntheticSourceSession.Count.ToString() &
                " | targetRequests=" & syntheticTargetRequests.Count.ToString() &
                " | fastenerRequests=" & plannedFastenerRequests.Count.ToString())

        Return True
    End Function

    ''' <summary>
    ''' Seeds are kept or skipped one at a time, and a failure at any stage only logs and moves on
    ''' to the next seed. The loop index is passed down to the builders for session IDs, so the IDs
    ''' follow seed position and have gaps. For example, if only seeds 0 and 2 survive, the source
    ''' IDs are SLOT_SRC_1 and SLOT_SRC_3.
    ''' </summary>
    Private Function BuildSlotInsertSyntheticRows(ctx As RoboHoleExecutionContext, resolver As HoleMapResolver) As List(Of RoboSlotInsertSyntheticRow)
        Dim result As New List(Of RoboSlotInsertSyntheticRow)()

        If ctx Is Nothing Then Return result
        If ctx.Req Is Nothing Then Return result
        If ctx.SlotInsertHostSeeds Is Nothing OrElse ctx.SlotInsertHostSeeds.Count = 0 Then Return result

        ' The dowel switch is read once per build, and the same value is used for every seed.
        Dim useDowels As Boolean = ShouldBuildSlotInsertDowels(ctx)

        For i As Integer = 0 To ctx.SlotInsertHostSeeds.Count - 1
            Dim seed As RoboSlotInsertHostSeed = ctx.SlotInsertHostSeeds(i)
            If seed Is Nothing Then Continue For
            If Not seed.IsValid() Then Continue For

            Dim role As RoboSlotInsertSeedRole = RoboSlotInsertSeedRole.Unknown
            Dim resolvedThreadDesignation As String = ""
            Dim resolvedTargetDiameterMm As Double = 0.0

            ' The role, thread designation and target diameter come back ByRef from the resolver
            ' call. They feed both builders unchanged, and the row records them as well.
            If Not TryResolveSlotInsertSeedRole(ctx, resolver, seed, useDowels, role, resolvedThreadDesignation, resolvedTargetDiameterMm) Then
                JoinLog("BuildSlotInsertSyntheticRows | skip unresolved seed | debug=" & seed.DebugName)
            Else
                Dim sourceHole As SessionHole = BuildSingleSlotInsertSyntheticSourceSessionHole(ctx, seed, i, role, resolvedThreadDesignation, resolvedTargetDiameterMm)
                If sourceHole Is Nothing OrElse Not sourceHole.IsValid() Then
                    JoinLog("BuildSlotInsertSyntheticRows | INVALID source session hole | debug=" & seed.DebugName)
                Else
                    ' The source hole is built first because the target request copies its
                    ' GeometryFlavor and DiameterMm and keeps a reference to it.
                    Dim targetRequest As RoboJoinTargetHoleRequest = BuildSingleSlotInsertSyntheticTargetRequest(ctx, seed, i, role, resolvedThreadDesignation, resolvedTargetDiameterMm, sourceHole)
                    If targetRequest Is Nothing OrElse Not targetRequest.IsValid() Then
                        JoinLog("BuildSlotInsertSyntheticRows | INVALID target request | debug=" & seed.DebugName)
                    Else
                        Dim row As New RoboSlotInsertSyntheticRow() With {
                            .Seed = seed,
                            .Role = role,
                            .SourceSessionHole = sourceHole,
                            .TargetRequest = targetRequest,
                            .ResolvedThreadDesignation = resolvedThreadDesignation,
                            .ResolvedTargetDiameterMm = resolvedTargetDiameterMm
                        }
                        If Not row.IsValid() Then
                            JoinLog("BuildSlotInsertSyntheticRows | INVALID row | debug=" & seed.DebugName)
                        Else
                            result.Add(row)
                        End If
                    End If
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds the side-A hole in the carrier part at the seed axis. It is always marked through,
    ''' with the head on the start side. Its available depth is the source carrier thickness,
    ''' clamped to zero or more. The seed's SeatFace is used both as SeatFace and as
    ''' SourceTargetFace, while the target occurrence and face come from ctx.
    ''' </summary>
    Private Function BuildSingleSlotInsertSyntheticSourceSessionHole(ctx As RoboHoleExecutionContext, seed As RoboSlotInsertHostSeed, index As Integer, role As RoboSlotInsertSeedRole, resolvedThreadDesignation As String, resolvedTargetDiameterMm As Double) As SessionHole
        If ctx Is Nothing Then Return Nothing
        If seed Is Nothing Then Return Nothing
        If seed.Axis Is Nothing OrElse Not seed.Axis.IsValid() Then Return Nothing
        If seed.SeatFace Is Nothing Then Return Nothing
        If seed.InsertRefEdge Is Nothing Then Return Nothing

        Dim hole As New SessionHole()
        hole.SessionId = "SLOT_SRC_" & (index + 1).ToString(CultureInfo.InvariantCulture)
        hole.DebugName = "SLOT_SYNTH_SOURCE_" & role.ToString().ToUpperInvariant()
        hole.LogicalSide = RoboJoinLogicalSide.SideA
        hole.CaptureStage = "SLOT_INSERT_SYNTH_SOURCE"
        hole.CaptureSource = "SLOT_INSERT"
        hole.SourceOccurrence = seed.SourceOccurrence
        hole.SourceTargetFace = seed.SeatFace
        hole.CreatedHoleFeature = Nothing
        hole.Axis = New RoboJoinAxisLine() With {.Origin = seed.Axis.Origin, .Direction = seed.Axis.Direction}
        ' This is the default diameter, with negative values clamped to 0. The role switch below
        ' may replace it.
        hole.DiameterMm = Math.Max(0.0, seed.SourceDiameterMm)
        hole.ThreadDesignation = ""
        hole.FitName = ""
        hole.IsThrough = True
        hole.ThreadDepthMm = 0.0
        hole.DowelEmbedmentMm = 0.0
        hole.EngagementMm = 0.0
        hole.AvailableHoleDepthMm = Math.Max(0.0, seed.SourceCarrierThicknessMm)
        hole.HeadSide = RoboJoinHeadSide.StartSide
        hole.InsertRefEdge = seed.InsertRefEdge
        hole.SeatFace = seed.SeatFace
        hole.Counterbore = Nothing
        hole.Countersink = Nothing
        hole.TargetOccurrence = ctx.TargetOccurrence
        hole.TargetFace = ctx.TargetFace
        hole.AnchorEntryFace = Nothing

        ' A screw seed becomes a clearance hole and a dowel seed becomes a dowel hole. Any other
        ' role, including Unknown, returns Nothing, so no row is made.
        Select Case role
            Case RoboSlotInsertSeedRole.Screw
                hole.HoleKind = RoboJoinHoleKind.Clearance
                hole.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
                hole.ThreadDesignation = ""
                hole.ThreadDepthMm = 0.0
                hole.EngagementMm = 0.0
                ' If TryParseMetricNominalMm returns a positive value, the clearance hole takes
                ' that value. For example, a parsed 5.0 replaces a seed diameter of 5.5. Otherwise
                ' the seed diameter stays.
                Dim nominalMm As Double = TryParseMetricNominalMm(resolvedThreadDesignation)
                If nominalMm > 0.0 Then hole.DiameterMm = nominalMm

            Case RoboSlotInsertSeedRole.Dowel
                hole.HoleKind = RoboJoinHoleKind.Dowel
                hole.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
                ' A resolved dowel diameter of 0 or less leaves the seed diameter in place.
                If resolvedTargetDiameterMm > 0.0 Then hole.DiameterMm = resolvedTargetDiameterMm

            Case Else
                Return Nothing
        End Select

        ' Setting the fields is not enough; the final IsValid check decides if the hole is
        ' returned, and a hole that fails it is returned as Nothing.
        If Not hole.IsValid() Then Return Nothing
        Return hole
    End Function

    ''' <summary>
    ''' Builds the request that planning consumes. DiameterMm and GeometryFlavor come from the
    ''' source hole, and the intent, thread data, depths and opposite seed come from the role.
    ''' </summary>
    Private Function BuildSingleSlotInsertSyntheticTargetRequest(ctx As RoboHoleExecutionContext, seed As RoboSlotInsertHostSeed, index As Integer, role As RoboSlotInsertSeedRole, resolvedThreadDesignation As String, resolvedTargetDiameterMm As Double, sourceHole As SessionHole) As RoboJoinTargetHoleRequest
        If ctx Is Nothing Then Return Nothing
        If ctx.Req Is Nothing Then Return Nothing
        If seed Is Nothing Then Return Nothing
        If sourceHole Is Nothing OrElse Not sourceHole.IsValid() Then Return Nothing

        Dim request As New RoboJoinTargetHoleRequest()
        request.SourceSessionHole = sourceHole
        request.SourceProjectedPoint = Nothing
        request.TargetSketchPoint = Nothing
        request.GeometryFlavor = sourceHole.GeometryFlavor
        request.DiameterMm = sourceHole.DiameterMm
        ' IsThrough defaults to False. Only the screw branch overwrites it, with the opposite
        ' seed's value, and that seed is built blind, so in practice it stays False.
        request.IsThrough = False

        Select Case role
            Case RoboSlotInsertSeedRole.Screw
                ' If the opposite seed cannot be built or fails IsValid, the whole request is
                ' dropped, and with it the row.
                Dim screwSeed As SessionHole = BuildSingleSlotInsertSyntheticOppositeSeedForScrew(ctx, seed, index, resolvedThreadDesignation)
                If screwSeed Is Nothing OrElse Not screwSeed.IsValid() Then Return Nothing
                request.OppositeSeedSessionHole = screwSeed
                request.Intent = RoboJoinTargetHoleIntent.ThreadOnTarget
                request.ThreadDesignation = resolvedThreadDesignation
                ' The clearance hole type is only filled in for screws. Dowel requests leave it
                ' unset.
                request.ClearanceHoleType = ResolveSlotInsertClearanceHoleType(ctx)
                request.IsThrough = screwSeed.IsThrough
                request.ThreadDepthMm = screwSeed.ThreadDepthMm
                request.EngagementMm = screwSeed.EngagementMm
                ' For screws the target size is carried by ThreadDesignation and the opposite
                ' seed's diameter, so TargetDiameterMm stays 0.
                request.TargetDiameterMm = 0.0
                request.DowelEmbedmentMm = 0.0
                request.DebugName = "SLOT_INSERT_TARGETREQ_THREAD"

            Case RoboSlotInsertSeedRole.Dowel
                Dim dowelSeed As SessionHole = BuildSingleSlotInsertSyntheticOppositeSeedForDowel(ctx, seed, index, resolvedTargetDiameterMm)
                If dowelSeed Is Nothing OrElse Not dowelSeed.IsValid() Then Return Nothing
                request.OppositeSeedSessionHole = dowelSeed
                request.Intent = RoboJoinTargetHoleIntent.DowelOnTarget
                request.ThreadDesignation = ""
                request.ThreadDepthMm = 0.0
                request.EngagementMm = 0.0
                request.TargetDiameterMm = resolvedTargetDiameterMm
                ' The dowel embedment equals the effective carrier thickness, clamped to zero or
                ' more. The opposite dowel seed uses the same value for its DowelEmbedmentMm.
                request.DowelEmbedmentMm = Math.Max(0.0, seed.EffectiveCarrierThicknessMm)
                request.DebugName = "SLOT_INSERT_TARGETREQ_DOWEL"

            Case Else
                Return Nothing
        End Select

        ' IsValid on the request gets the last word, even after every field has been set.
        If Not request.IsValid() Then Return Nothing
        Return request
    End Function

    ''' <summary>
    ''' Builds the side-B threaded hole on ctx.TargetFace along the seed axis. The target face is
    ''' used as the source face, seat face and anchor entry face. It is blind, and it has no insert
    ''' reference edge.
    ''' </summary>
    Private Function BuildSingleSlotInsertSyntheticOppositeSeedForScrew(ctx As RoboHoleExecutionContext, seed As RoboSlotInsertHostSeed, index As Integer, resolvedThreadDesignation As String) As SessionHole
        If ctx Is Nothing Then Return Nothing
        If ctx.TargetFace Is Nothing Then Return Nothing
        If seed Is Nothing Then Return Nothing
        If seed.Axis Is Nothing OrElse Not seed.Axis.IsValid() Then Return Nothing

        Dim hole As New SessionHole()
        hole.SessionId = "SLOT_OPP_SCREW_" & (index + 1).ToString(CultureInfo.InvariantCulture)
        hole.DebugName = "SLOT_SYNTH_OPPOSITE_TARGET_THREAD"
        hole.LogicalSide = RoboJoinLogicalSide.SideB
        hole.CaptureStage = "SLOT_INSERT_SYNTH_OPPOSITE"
        hole.CaptureSource = "SLOT_INSERT"
        hole.SourceOccurrence = ctx.TargetOccurrence
        hole.SourceTargetFace = ctx.TargetFace
        hole.CreatedHoleFeature = Nothing
        hole.Axis = New RoboJoinAxisLine() With {.Origin = seed.Axis.Origin, .Direction = seed.Axis.Direction}
        hole.HeadSide = RoboJoinHeadSide.StartSide
        hole.InsertRefEdge = Nothing
        hole.SeatFace = ctx.TargetFace
        hole.Counterbore = Nothing
        hole.Countersink = Nothing
        hole.TargetOccurrence = ctx.TargetOccurrence
        hole.TargetFace = ctx.TargetFace
        hole.AnchorEntryFace = ctx.TargetFace
        hole.IsThrough = False
        ' Available depth, thread depth and engagement all come from the effective carrier
        ' thickness clamped at 0. For example, a value of 12 gives 12 for all three.
        hole.AvailableHoleDepthMm = Math.Max(0.0, seed.EffectiveCarrierThicknessMm)
        hole.HoleKind = RoboJoinHoleKind.Thread
        hole.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry

        ' The nominal metric diameter parsed from the designation is preferred. The seed's source
        ' diameter is used only when parsing yields 0 or less.
        Dim nominalMm As Double = TryParseMetricNominalMm(resolvedThreadDesignation)
        If nominalMm > 0.0 Then
            hole.DiameterMm = nominalMm
        Else
            hole.DiameterMm = Math.Max(0.0, seed.SourceDiameterMm)
        End If

        hole.ThreadDesignation = If(resolvedThreadDesignation, "")
        hole.ThreadDepthMm = Math.Max(0.0, seed.EffectiveCarrierThicknessMm)
        hole.EngagementMm = Math.Max(0.0, seed.EffectiveCarrierThicknessMm)
        hole.DowelEmbedmentMm = 0.0
        hole.FitName = ""

        If Not hole.IsValid() Then Return Nothing
        Return hole
    End Function

    ''' <summary>
    ''' Returns "IMBUS" only when BuildKey is off and TypFasolka, after trimming and upper-casing,
    ''' equals "IMBUS". A value such as " imbus " qualifies. Every other case, including a missing
    ''' context, request or type, returns "BRAK".
    ''' </summary>
    Private Function ResolveSlotInsertClearanceHoleType(ctx As RoboHoleExecutionContext) As String
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return "BRAK"
        If ctx.Req.BuildKey Then Return "BRAK"

        Dim typ As String = If(ctx.Req.TypFasolka, "").Trim().ToUpperInvariant()
        If typ = "IMBUS" Then Return "IMBUS"

        Return "BRAK"
    End Function

    ''' <summary>
    ''' Builds the dowel counterpart on the target face. Unlike the screw seed, it is through and
    ''' keeps the seed's InsertRefEdge. Its diameter is the resolved target diameter, clamped at 0.
    ''' </summary>
    Private Function BuildSingleSlotInsertSyntheticOppositeSeedForDowel(ctx As RoboHoleExecutionContext, seed As RoboSlotInsertHostSeed, index As Integer, resolvedTargetDiameterMm As Double) As SessionHole
        If ctx Is Nothing Then Return Nothing
        If ctx.TargetFace Is Nothing Then Return Nothing
        If seed Is Nothing Then Return Nothing
        If seed.Axis Is Nothing OrElse Not seed.Axis.IsValid() Then Return Nothing

        Dim hole As New SessionHole()
        ' The prefix SLOT_OPP_ differs from the screw seed's SLOT_OPP_SCREW_. Screw and dowel
        ' opposite seeds at the same index therefore never share a SessionId.
        hole.SessionId = "SLOT_OPP_" & (index + 1).ToString(CultureInfo.InvariantCulture)
        hole.DebugName = "SLOT_SYNTH_OPPOSITE_DOWEL"
        hole.LogicalSide = RoboJoinLogicalSide.SideB
        hole.CaptureStage = "SLOT_INSERT_SYNTH_OPPOSITE"
        hole.CaptureSource = "SLOT_INSERT"
        hole.SourceOccurrence = ctx.TargetOccurrence
        hole.SourceTargetFace = ctx.TargetFace
        hole.CreatedHoleFeature = Nothing
        hole.Axis = New RoboJoinAxisLine() With {.Origin = seed.Axis.Origin, .Direction = seed.Axis.Direction}
        hole.HeadSide = RoboJoinHeadSide.StartSide
        hole.InsertRefEdge = seed.InsertRefEdge
        hole.SeatFace = ctx.TargetFace
        hole.Counterbore = Nothing
        hole.Countersink = Nothing
        hole.TargetOccurrence = ctx.TargetOccurrence
        hole.TargetFace = ctx.TargetFace
        hole.AnchorEntryFace = ctx.TargetFace
        hole.IsThrough = True
        ' Depth and dowel embedment both use the effective carrier thickness. This is not the
        ' SourceCarrierThicknessMm used for the side-A hole.
        hole.AvailableHoleDepthMm = Math.Max(0.0, seed.EffectiveCarrierThicknessMm)
        hole.HoleKind = RoboJoinHoleKind.Dowel
        hole.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        hole.DiameterMm = Math.Max(0.0, resolvedTargetDiameterMm)
        hole.ThreadDesignation = ""
        hole.ThreadDepthMm = 0.0
        hole.EngagementMm = 0.0
        hole.DowelEmbedmentMm = Math.Max(0.0, seed.EffectiveCarrierThicknessMm)
        hole.FitName = ""

        If Not hole.IsValid() Then Return Nothing
        Return hole
    End Function

    ''' <summary>
    ''' The out values are reset first, so any False return leaves the role Unknown, an empty
    ''' designation and a diameter of 0. Only an exact hole-map match whose type is threaded with a
    ''' spec, or a dowel type with dowels on, yields True.
    ''' </summary>
    Private Function TryResolveSlotInsertSeedRole(ctx As RoboHoleExecutionContext, resolver As HoleMapResolver, seed As RoboSlotInsertHostSeed, useDowels As Boolean, ByRef role As RoboSlotInsertSeedRole, ByRef resolvedThreadDesignation As String, ByRef resolvedTargetDiameterMm As Double) As Boolean
        role = RoboSlotInsertSeedRole.Unknown
        resolvedThreadDesignation = ""
        resolvedTargetDiameterMm = 0.0

        If ctx Is Nothing Then Return False
        If resolver Is Nothing Then Return False
        If seed Is Nothing Then Return False
        If seed.SourceDiameterMm <= 0.0 Then Return False

        ' The resolver is keyed in centimetres, so a seed diameter of 8 mm is looked up as 0.8.
        Dim keyDiameterCm As Double = seed.SourceDiameterMm / 10.0
        Dim resolveResult As HoleResolveResult = Nothing

        ' Any exception from Resolve is treated the same as no match, so the seed is skipped
        ' instead of stopping the whole build.
        Try
            resolveResult = resolver.Resolve(keyDiameterCm, False)
        Catch ex As Exception
            resolveResult = Nothing
        End Try

        If resolveResult Is Nothing Then
            JoinLog("TryResolveSlotInsertSeedRole | SKIP rr=None | diaMm=" & seed.SourceDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " | debug=" & seed.DebugName)
            Return False
        End If

        ' Inexact matches are rejected, and their key diameter, spec and type are logged to help
        ' with diagnosis.
        If Not resolveResult.IsExact Then
            JoinLog("TryResolveSlotInsertSeedRole | SKIP rr.IsExact=False | diaMm=" & seed.SourceDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | keyDia=" & resolveResult.KeyDiameter.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | spec=" & resolveResult.Spec &
                    " | holeType=" & resolveResult.HoleType &
                    " | debug=" & seed.DebugName)
            Return False
        End If

        ' The type and spec are normalized before comparison. A null from the resolver is turned
        ' into an empty string first.
        Dim holeType As String = NormalizeProjectionInsertHoleType(If(resolveResult.HoleType, ""))
        Dim spec As String = NormalizeProjectionInsertSpec(If(resolveResult.Spec, ""))

        If String.Equals(holeType, "THREADED", StringComparison.OrdinalIgnoreCase) Then
            ' A threaded type needs a spec, because the spec becomes the thread designation for
            ' both the source and opposite holes.
            If String.IsNullOrWhiteSpace(spec) Then
                JoinLog("TryResolveSlotInsertSeedRole | SKIP threaded with empty spec | diaMm=" & seed.SourceDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " | debug=" & seed.DebugName)
                Return False
            End If

            role = RoboSlotInsertSeedRole.Screw
            resolvedThreadDesignation = spec

            ' The target diameter is the parsed nominal size when that is positive. Otherwise it
            ' is the seed diameter rounded to 3 decimals, so 6.80049 becomes 6.8.
            Dim nominalMm As Double = TryParseMetricNominalMm(spec)
            If nominalMm > 0.0 Then
                resolvedTargetDiameterMm = nominalMm
            Else
                resolvedTargetDiameterMm = Math.Round(seed.SourceDiameterMm, 3, MidpointRounding.AwayFromZero)
            End If

            JoinLog("TryResolveSlotInsertSeedRole | SCREW | spec=" & resolvedThreadDesignation & " | diaMm=" & seed.SourceDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " | debug=" & seed.DebugName)
            Return True
        End If

        If IsProjectionInsertDowelHoleType(holeType) Then
            ' Dowel-type seeds are dropped entirely when dowels are off. They do not become
            ' screws.
            If Not useDowels Then
                JoinLog("TryResolveSlotInsertSeedRole | SKIP dowel seed because dowels OFF | spec=" & spec & " | diaMm=" & seed.SourceDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " | debug=" & seed.DebugName)
                Return False
            End If

            role = RoboSlotInsertSeedRole.Dowel
            resolvedThreadDesignation = ""

            ' The key diameter is converted from cm back to mm and rounded to 3 decimals. Rounding
            ' removes float noise: 0.6 * 10 gives 6.000000000000001, which rounds to 6.0. A key of
            ' 0 or less falls back to the rounded seed diameter.
            If resolveResult.KeyDiameter > 0.0 Then
                resolvedTargetDiameterMm = Math.Round(resolveResult.KeyDiameter * 10.0, 3, MidpointRounding.AwayFromZero)
            Else
                resolvedTargetDiameterMm = Math.Round(seed.SourceDiameterMm, 3, MidpointRounding.AwayFromZero)
            End If

            JoinLog("TryResolveSlotInsertSeedRole | DOWEL | spec=" & spec & " | targetDiaMm=" & resolvedTargetDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " | debug=" & seed.DebugName)
            Return True
        End If

        ' An exact match of any other hole type is logged and skipped.
        JoinLog("TryResolveSlotInsertSeedRole | SKIP unsupported exact CSV type | holeType=" & holeType & " | spec=" & spec & " | diaMm=" & seed.SourceDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) & " | debug=" & seed.DebugName)
        Return False
    End Function

    ''' <summary>
    ''' Req.Prm decides when it exists, even if its UseDowels is False, and the toolbar is then not
    ''' consulted. The toolbar is read only when Prm is missing or reading it throws. If both are
    ''' unavailable or throw, the answer is False.
    ''' </summary>
    Private Function ShouldBuildSlotInsertDowels(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        Try
            If ctx.Req.Prm IsNot Nothing Then
                Return ctx.Req.Prm.UseDowels
            End If
        Catch ex As Exception
        End Try

        If miniToolBar IsNot Nothing Then
            Try
                Return miniToolBar.WzUseDowels
            Catch ex As Exception
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' The count is the full list size, including null entries, which the loop then skips. A null
    ''' list logs count=0.
    ''' </summary>
    Private Function BuildSlotInsertSyntheticSessionSummary(items As List(Of SessionHole)) As String
        Dim sb As New StringBuilder()
        sb.Append("[SLOT-INSERT] SYNTH SOURCE SESSION")

        If items Is Nothing Then
            sb.Append(" | count=0")
            Return sb.ToString()
        End If

        sb.Append(" | count=").Append(items.Count.ToString())

        ' Each hole is appended as a " || " separated segment on one line, so the whole session
        ' logs as a single JoinLog entry.
        For Each item As SessionHole In items
            If item Is Nothing Then Continue For

            sb.Append(" || ")
            sb.Append(If(item.DebugName, ""))
            sb.Append(" | kind=").Append(item.HoleKind.ToString())
            sb.Append(" | diaMm=").Append(item.DiameterMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | thread=").Append(If(item.ThreadDesignation, ""))
            sb.Append(" | isThrough=").Append(item.IsThrough.ToString())
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Uses the same format as the session summary, with count including nulls. It adds depth
    ''' fields and the opposite seed's DebugName, or "None" when no opposite seed is set.
    ''' </summary>
    Private Function BuildSlotInsertSyntheticTargetRequestSummary(items As List(Of RoboJoinTargetHoleRequest)) As String
        Dim sb As New StringBuilder()
        sb.Append("[SLOT-INSERT] SYNTH TARGET REQUESTS")

        If items Is Nothing Then
            sb.Append(" | count=0")
            Return sb.ToString()
        End If

        sb.Append(" | count=").Append(items.Count.ToString())

        For Each item As RoboJoinTargetHoleRequest In items
            If item Is Nothing Then Continue For

            sb.Append(" || ")
            sb.Append(If(item.DebugName, ""))
            sb.Append(" | intent=").Append(item.Intent.ToString())
            sb.Append(" | diaMm=").Append(item.DiameterMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | targetDiaMm=").Append(item.TargetDiameterMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | thread=").Append(If(item.ThreadDesignation, ""))
            sb.Append(" | threadDepthMm=").Append(item.ThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | engagementMm=").Append(item.EngagementMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | dowelDepthMm=").Append(item.DowelEmbedmentMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.Append(" | oppSeed=").Append(If(item.OppositeSeedSessionHole Is Nothing, "None", item.OppositeSeedSessionHole.DebugName))
        Next

        Return sb.ToString()
    End Function

End Class
