' Picks and inserts a fitted screw for the PodSrubeFit join kind in two stages that share the
' field _joinPodSrubeFitLastPreResolution. ExecuteJoinPodSrubeFitPreResolution clears that field.
' It measures the gap from side A holes and the counterbore depth from side B holes, adds them to
' get a required shoulder length, and picks a catalog row of the requested diameter by exact or
' next-longer length. It then stores the result. ExecuteJoinPodSrubeFitDirectInsert must run after
' it, because it reads the stored result. It resolves a concrete fastener through the GWINT FIT
' resolver, builds one insert plan per usable source hole and executes the plans.
Imports Inventor
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Returns the first trimmed, non-blank thread designation in session order, or an empty string
    ''' if the session is null, empty or has no designation. The case-insensitive Distinct keeps
    ''' first occurrences, so it does not change which value ends up at index 0.
    ''' </summary>
    Private Function ResolveJoinRepresentativeThreadDesignationFromSideBSessionForPodSrubeFit(joinSession As List(Of SessionHole)) As String
        If joinSession Is Nothing OrElse joinSession.Count = 0 Then Return ""

        Dim values As List(Of String) = joinSession _
            .Where(Function(x) x IsNot Nothing) _
            .Select(Function(x) If(x.ThreadDesignation, "").Trim()) _
            .Where(Function(x) Not String.IsNullOrWhiteSpace(x)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        If values.Count = 0 Then Return ""
        Return values(0)
    End Function

    ''' <summary>
    ''' Reuses the GWINT FIT resolver instead of duplicating it. The PodSrubeFit pre-resolution is
    ''' swapped into the field that resolver reads, and the resolver's result is returned unchanged.
    ''' It returns Nothing and logs why when the context, request, stored pre-resolution or its
    ''' SelectedMatch is missing.
    ''' </summary>
    Private Function BuildJoinPodSrubeFitSelectedResolvedFastener(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext) As ThisRule_ROBOHOLE.RoboJoinResolvedFastener
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("BuildJoinPodSrubeFitSelectedResolvedFastener | ctx/req = Nothing")
            Return Nothing
        End If

        If _joinPodSrubeFitLastPreResolution Is Nothing Then
            JoinLog("BuildJoinPodSrubeFitSelectedResolvedFastener | _joinPodSrubeFitLastPreResolution = Nothing")
            Return Nothing
        End If

        If _joinPodSrubeFitLastPreResolution.SelectedMatch Is Nothing Then
            JoinLog("BuildJoinPodSrubeFitSelectedResolvedFastener | SelectedMatch = Nothing")
            Return Nothing
        End If

        ' The GWINT FIT pre-resolution is saved and restored in Finally. Without this, the GWINT
        ' FIT state would be left pointing at the PodSrubeFit result after the call, even if the
        ' resolver throws.
        Dim previousGwintFit As ThisRule_ROBOHOLE.RoboJoinFittedPreResolutionResult = _joinGwintFitLastPreResolution
        Try
            _joinGwintFitLastPreResolution = _joinPodSrubeFitLastPreResolution
            JoinLog("BuildJoinPodSrubeFitSelectedResolvedFastener | delegate -> GWINT FIT resolver | row=" & _joinPodSrubeFitLastPreResolution.SelectedMatch.RowIndex.ToString() & " | lenMm=" & _joinPodSrubeFitLastPreResolution.SelectedMatch.LengthMm.ToString("0.###", CultureInfo.InvariantCulture))
            Return BuildJoinGwintFitSelectedResolvedFastener(ctx)
        Finally
            _joinGwintFitLastPreResolution = previousGwintFit
        End Try
    End Function

    ''' <summary>
    ''' Builds one screw insert plan per active source hole that has both an insert reference edge
    ''' and a seat face. Holes lacking either are skipped silently. Any failed precondition returns
    ''' the empty list rather than Nothing, so callers only need a Count check.
    ''' </summary>
    Private Function BuildJoinPodSrubeFitDirectInsertPlans(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext, resolved As ThisRule_ROBOHOLE.RoboJoinResolvedFastener) As List(Of ThisRule_ROBOHOLE.RoboJoinInsertPlan)
        Dim plans As New List(Of ThisRule_ROBOHOLE.RoboJoinInsertPlan)()

        If ctx Is Nothing Then Return plans
        If resolved Is Nothing Then Return plans
        If _joinPodSrubeFitLastPreResolution Is Nothing Then Return plans

        Dim activeSourceSession As List(Of SessionHole) = ctx.ActiveJoinSourceSession
        ' Falls back to resolving the source session when the context's cached list is null or
        ' empty, and gives up only if both are empty.
        If activeSourceSession Is Nothing OrElse activeSourceSession.Count = 0 Then activeSourceSession = ResolveActiveJoinSourceSession(ctx)
        If activeSourceSession Is Nothing OrElse activeSourceSession.Count = 0 Then
            JoinLog("BuildJoinPodSrubeFitDirectInsertPlans | activeSourceSession empty")
            Return plans
        End If

        Dim sideBSession As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB)
        ' The thread comes from side B holes first and falls back to the request's ScrewSize. If
        ' both are blank, no plans are built.
        Dim threadDesignation As String = ResolveJoinRepresentativeThreadDesignationFromSideBSessionForPodSrubeFit(sideBSession)
        If String.IsNullOrWhiteSpace(threadDesignation) Then threadDesignation = If(ctx.Req.Wz?.ScrewSize, "").Trim()
        If String.IsNullOrWhiteSpace(threadDesignation) Then
            JoinLog("BuildJoinPodSrubeFitDirectInsertPlans | threadDesignation empty")
            Return plans
        End If

        ' The diameter is taken from the stored pre-resolution instead of being recomputed, so
        ' each plan uses the same diameter the catalog row was filtered by.
        Dim requestedPrimaryMm As Double = _joinPodSrubeFitLastPreResolution.RequestedPrimaryMm
        If requestedPrimaryMm <= 0.0 Then
            JoinLog("BuildJoinPodSrubeFitDirectInsertPlans | requestedPrimaryMm <= 0")
            Return plans
        End If

        For Each sh As SessionHole In activeSourceSession
            If sh Is Nothing Then Continue For
            If sh.InsertRefEdge Is Nothing Then Continue For
            If sh.SeatFace Is Nothing Then Continue For

            Dim plan As New ThisRule_ROBOHOLE.RoboJoinInsertPlan()
            plan.SourceSessionHole = sh
            plan.SourceFastenerRequest = Nothing
            plan.FastenerKind = ThisRule_ROBOHOLE.RoboJoinInsertFastenerKind.Screw
            plan.ConnectionType = ThisRule_ROBOHOLE.RoboJoinInsertConnectionType.ScrewSocket
            plan.GeometryFlavor = sh.GeometryFlavor
            plan.FilePath = If(resolved.PurchasedFilePath, "").Trim()
            plan.ThreadDesignation = threadDesignation
            plan.DiameterMm = requestedPrimaryMm
            ' Diameter comes from the requested value, while length comes from the resolved
            ' catalog row rather than the computed shoulder length, which can be shorter when no
            ' exact row existed.
            plan.LengthMm = resolved.CatalogLengthMm
            plan.FitName = If(ctx.Req.Wz?.PrimaryFitName, "").Trim()
            plan.InsertRefEdge = sh.InsertRefEdge
            plan.SeatFace = sh.SeatFace
            plan.PrimaryIMateName = If(resolved.PrimaryIMateName, "").Trim()
            plan.SecondaryIMateName = If(resolved.SecondaryIMateName, "").Trim()
            plan.DebugName = "JOIN_PODSRUBEFIT_INSERT_DIRECT"

            ' An invalid plan is logged and dropped while the remaining holes are still processed,
            ' so the list can hold fewer plans than there are source holes.
            If Not plan.IsValid() Then
                JoinLog("BuildJoinPodSrubeFitDirectInsertPlans | INVALID plan | sh=" & sh.DebugName)
            Else
                plans.Add(plan)
            End If
        Next

        Return plans
    End Function

    ''' <summary>
    ''' Returns True without doing anything when the join kind is not PodSrubeFit, so it can be
    ''' called unconditionally. Returns False, usually after a message box, when any stage fails. It
    ''' depends on ExecuteJoinPodSrubeFitPreResolution having stored a result with a SelectedMatch.
    ''' </summary>
    Private Function ExecuteJoinPodSrubeFitDirectInsert(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not (ResolveJoinConnectionKindFromContext(ctx) = RoboJoinConnectionKind.PodSrubeFit) Then Return True

        Dim gniazdo As String = ""
        ' Any exception while reading the socket option is treated as an empty value, which then
        ' fails the BRAK check below.
        Try
            gniazdo = If(ctx.Req.Wz?.Gniazdo, "").Trim().ToUpperInvariant()
        Catch ex As Exception
            gniazdo = ""
        End Try

        ' Only the BRAK socket variant is handled. Every other value, including an empty one,
        ' stops with an information message and returns False.
        If Not String.Equals(gniazdo, "BRAK", StringComparison.OrdinalIgnoreCase) Then
            JoinLog("ExecuteJoinPodSrubeFitDirectInsert | unsupported gniazdo=" & gniazdo)
            MsgBox("POD ŚRUBĘ FIT direct insert w tej kompilacji obsługuje tylko wariant BRAK.", MsgBoxStyle.Information, "POD ŚRUBĘ FIT")
            Return False
        End If

        Dim resolved As ThisRule_ROBOHOLE.RoboJoinResolvedFastener = BuildJoinPodSrubeFitSelectedResolvedFastener(ctx)
        If resolved Is Nothing Then
            MsgBox("POD ŚRUBĘ FIT: nie udało się przygotować konkretnego membera śruby pasowanej.", MsgBoxStyle.Exclamation, "POD ŚRUBĘ FIT")
            Return False
        End If

        Dim plans As List(Of ThisRule_ROBOHOLE.RoboJoinInsertPlan) = BuildJoinPodSrubeFitDirectInsertPlans(ctx, resolved)

        JoinLogSep("POD SRUBE FIT DIRECT INSERT")
        JoinLog("SelectedRow=" & resolved.CatalogMatch.RowIndex.ToString() & " | LengthMm=" & resolved.CatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & " | File=" & resolved.PurchasedFilePath & " | Plans=" & If(plans Is Nothing, 0, plans.Count).ToString())

        ' Diagnostics are shown before the empty-list check, so the user also sees them when no
        ' plan could be built.
        ShowJoinInsertPlanDiagnostics(plans, "PODSRUBE_FIT_DIRECT_INSERT")

        If plans Is Nothing OrElse plans.Count = 0 Then
            MsgBox("POD ŚRUBĘ FIT: nie udało się zbudować InsertPlan dla śruby pasowanej.", MsgBoxStyle.Exclamation, "POD ŚRUBĘ FIT")
            Return False
        End If

        Return ExecuteJoinInsertPlans(ctx, plans)
    End Function

    ''' <summary>
    ''' Returns the smallest positive available hole depth among side A holes, rounded to 3
    ''' decimals, or 0 when there is none. Example: depths 12.0004, 8.5, 8.5 and -1 become 12, 8.5,
    ''' 8.5 and 0; the 0 is dropped, leaving [8.5, 12], and 8.5 is returned.
    ''' </summary>
    Private Function ResolveJoinRepresentativeGapMmFromSideASession(joinSession As List(Of SessionHole)) As Double
        If joinSession Is Nothing OrElse joinSession.Count = 0 Then Return 0.0

        Dim values As List(Of Double) = joinSession _
            .Where(Function(x) x IsNot Nothing) _
            .Select(Function(x) Math.Round(Math.Max(0.0, x.AvailableHoleDepthMm), 3)) _
            .Where(Function(x) x > 0.0) _
            .Distinct() _
            .OrderBy(Function(x) x) _
            .ToList()

        If values.Count = 0 Then Return 0.0

        JoinLog("ResolveJoinRepresentativeGapMmFromSideASession | values=[" & String.Join(", ", values.Select(Function(x) x.ToString("0.###", CultureInfo.InvariantCulture))) & "] | selected=" & values(0).ToString("0.###", CultureInfo.InvariantCulture))
        Return values(0)
    End Function

    ''' <summary>
    ''' Same selection as the side A gap, but over counterbore depths of side B holes flagged
    ''' HasCounterbore. Holes without counterbore data are ignored, and 0 means no usable depth.
    ''' </summary>
    Private Function ResolveJoinRepresentativeCounterboreDepthMmFromSideBSession(joinSession As List(Of SessionHole)) As Double
        If joinSession Is Nothing OrElse joinSession.Count = 0 Then Return 0.0

        Dim values As List(Of Double) = joinSession _
            .Where(Function(x) x IsNot Nothing) _
            .Where(Function(x) x.Counterbore IsNot Nothing AndAlso x.Counterbore.HasCounterbore) _
            .Select(Function(x) Math.Round(Math.Max(0.0, x.Counterbore.CounterboreDepthMm), 3)) _
            .Where(Function(x) x > 0.0) _
            .Distinct() _
            .OrderBy(Function(x) x) _
            .ToList()

        If values.Count = 0 Then Return 0.0

        JoinLog("ResolveJoinRepresentativeCounterboreDepthMmFromSideBSession | values=[" & String.Join(", ", values.Select(Function(x) x.ToString("0.###", CultureInfo.InvariantCulture))) & "] | selected=" & values(0).ToString("0.###", CultureInfo.InvariantCulture))
        Return values(0)
    End Function

    ''' <summary>
    ''' Formats the pre-resolution as multi-line log text. Mode is EXACT only when the selected row
    ''' equals the exact-match row, and FIRST_LONGER_OR_EQUAL otherwise. Resolved thread and head
    ''' values are printed only when a row was selected.
    ''' </summary>
    Private Function BuildJoinPodSrubeFitPreResolutionDump(res As ThisRule_ROBOHOLE.RoboJoinFittedPreResolutionResult) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("POD SRUBE FIT PRE-RESOLUTION")

        If res Is Nothing Then
            sb.AppendLine("Result = Nothing")
            Return sb.ToString()
        End If

        sb.AppendLine("Binding=" & If(res.Binding?.DisplayName, "-"))
        sb.AppendLine("Family=" & If(res.Snapshot?.FamilyDisplayName, "-"))
        sb.AppendLine("ScrewProfile=" & If(res.Binding?.ScrewProfileDisplayName, "-"))
        sb.AppendLine("RequestedPrimaryMm=" & res.RequestedPrimaryMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.AppendLine("GapMm=" & res.GapMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.AppendLine("CurrentCounterboreDepthMm=" & res.CurrentCounterboreDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.AppendLine("MinimumCounterboreDepthMm=" & res.MinimumCounterboreDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.AppendLine("RequiredCounterboreDepthMm=" & res.RequiredCounterboreDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.AppendLine("RequiredShoulderLengthMm=" & res.RequiredShoulderLengthMm.ToString("0.###", CultureInfo.InvariantCulture))
        sb.AppendLine("Candidates.Count=" & If(res.Candidates Is Nothing, 0, res.Candidates.Count).ToString())

        If res.ExactMatch Is Nothing Then
            sb.AppendLine("ExactMatch = NONE")
        Else
            sb.AppendLine("ExactMatch = row#" & res.ExactMatch.RowIndex.ToString() & " | primary=" & res.ExactMatch.PrimaryRaw & " | length=" & res.ExactMatch.LengthRaw & " | lenMm=" & res.ExactMatch.LengthMm.ToString("0.###", CultureInfo.InvariantCulture))
        End If

        If res.SelectedMatch Is Nothing Then
            sb.AppendLine("SelectedMatch = NONE")
        Else
            Dim mode As String = If(res.ExactMatch IsNot Nothing AndAlso res.SelectedMatch.RowIndex = res.ExactMatch.RowIndex, "EXACT", "FIRST_LONGER_OR_EQUAL")
            sb.AppendLine("SelectedMatch = row#" & res.SelectedMatch.RowIndex.ToString() & " | primary=" & res.SelectedMatch.PrimaryRaw & " | length=" & res.SelectedMatch.LengthRaw & " | lenMm=" & res.SelectedMatch.LengthMm.ToString("0.###", CultureInfo.InvariantCulture) & " | mode=" & mode)
            sb.AppendLine("ResolvedThreadDesignation=" & If(res.ResolvedThreadDesignation, "-"))
            sb.AppendLine("ResolvedThreadLengthMm=" & res.ResolvedThreadLengthMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.AppendLine("ResolvedHeadDiameterMm=" & res.ResolvedHeadDiameterMm.ToString("0.###", CultureInfo.InvariantCulture))
            sb.AppendLine("ResolvedHeadHeightMm=" & res.ResolvedHeadHeightMm.ToString("0.###", CultureInfo.InvariantCulture))
        End If

        If res.Candidates IsNot Nothing AndAlso res.Candidates.Count > 0 Then
            sb.AppendLine()
            ' At most the first 12 candidates are listed, in their sorted order, each marked EXACT
            ' and/or SELECTED by row index.
            Dim maxCount As Integer = Math.Min(12, res.Candidates.Count)
            For idx As Integer = 0 To maxCount - 1
                Dim m As ThisRule_ROBOHOLE.RoboJoinCatalogMatch = res.Candidates(idx)
                If m Is Nothing Then Continue For

                Dim marks As New List(Of String)()
                If res.ExactMatch IsNot Nothing AndAlso m.RowIndex = res.ExactMatch.RowIndex Then marks.Add("EXACT")
                If res.SelectedMatch IsNot Nothing AndAlso m.RowIndex = res.SelectedMatch.RowIndex Then marks.Add("SELECTED")

                Dim suffix As String = If(marks.Count > 0, "  <-- " & String.Join(" + ", marks), "")
                sb.AppendLine("[" & (idx + 1).ToString() & "] row#" & m.RowIndex.ToString() & " | primary=" & m.PrimaryRaw & " | length=" & m.LengthRaw & " | lenMm=" & m.LengthMm.ToString("0.###", CultureInfo.InvariantCulture) & suffix)
            Next
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Clears the stored result first, so every early False leaves Nothing behind and a later
    ''' direct insert cannot reuse a stale selection. Returns True without work for other join
    ''' kinds.
    ''' </summary>
    Private Function ExecuteJoinPodSrubeFitPreResolution(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext) As Boolean
        _joinPodSrubeFitLastPreResolution = Nothing

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not (ResolveJoinConnectionKindFromContext(ctx) = RoboJoinConnectionKind.PodSrubeFit) Then Return True

        Dim binding As FastenerBindingRow = ResolveJoinGwintFitSelectedBinding(ctx)
        If binding Is Nothing Then
            JoinLog("ExecuteJoinPodSrubeFitPreResolution | binding = Nothing")
            Return False
        End If

        Dim snapshot As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(binding)
        If Not IsJoinFamilySnapshotUsable(snapshot) Then
            JoinLog("ExecuteJoinPodSrubeFitPreResolution | snapshot unusable")
            Return False
        End If

        Dim requestedPrimaryMm As Double = ResolveJoinRequestedFittedPrimaryMm(ctx)
        If requestedPrimaryMm <= 0.0 Then
            JoinLog("ExecuteJoinPodSrubeFitPreResolution | requestedPrimaryMm <= 0")
            Return False
        End If

        Dim sideASession As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA)
        Dim sideBSession As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB)

        Dim gapMm As Double = ResolveJoinRepresentativeGapMmFromSideASession(sideASession)
        Dim currentCboreDepthMm As Double = ResolveJoinRepresentativeCounterboreDepthMmFromSideBSession(sideBSession)

        If gapMm <= 0.0 Then
            JoinLog("ExecuteJoinPodSrubeFitPreResolution | gapMm <= 0")
            Return False
        End If

        If currentCboreDepthMm <= 0.0 Then
            JoinLog("ExecuteJoinPodSrubeFitPreResolution | currentCboreDepthMm <= 0")
            Return False
        End If

        Dim minCboreDepthMm As Double = ResolveJoinMinimumRequiredCounterboreDepthMm(ctx)
        If minCboreDepthMm <= 0.0 Then
            MsgBox("POD ŚRUBĘ FIT: wartość POGŁ MIN musi być większa od 0 mm.", MsgBoxStyle.Exclamation, "POD ŚRUBĘ FIT")
            Return False
        End If

        ' Projection applies only in Otwor mode with projection insert enabled and the request's
        ' kind set to PodSrubeFit. An exception while reading these settings counts as no
        ' projection.
        Dim useProjection As Boolean = False
        Try
            useProjection = ctx.Req.ActiveMode = RoboHoleMode.Otwor AndAlso ctx.Req.UseProjectionInsertFasteners AndAlso ctx.Req.ConnectionKind = RoboJoinConnectionKind.PodSrubeFit
        Catch ex As Exception
            useProjection = False
        End Try

        ' With projection, the deeper of the measured and minimum counterbore is required;
        ' otherwise only the minimum is. Example: measured 6.2 and minimum 5 give 6.2 with
        ' projection and 5 without. With a gap of 8.5 this yields a shoulder of 14.7 or 13.5.
        Dim requiredCboreDepthMm As Double = 0.0
        If useProjection Then
            requiredCboreDepthMm = Math.Max(currentCboreDepthMm, minCboreDepthMm)
        Else
            requiredCboreDepthMm = minCboreDepthMm
        End If
        requiredCboreDepthMm = Math.Round(Math.Max(0.0, requiredCboreDepthMm), 3, MidpointRounding.AwayFromZero)

        Dim requiredShoulderLengthMm As Double = Math.Round(gapMm + requiredCboreDepthMm, 3, MidpointRounding.AwayFromZero)

        ' Diameter key: rounded to 3 decimals and printed in invariant culture, so 10.0 becomes
        ' "10" and 8.5 becomes "8.5". It is compared as a string with each row's
        ' PrimaryNormalized, so both must use this format to match.
        Dim requestedPrimaryKey As String = Math.Round(requestedPrimaryMm, 3).ToString(CultureInfo.InvariantCulture)

        Dim candidates As New List(Of ThisRule_ROBOHOLE.RoboJoinCatalogMatch)()
        For Each row As FastenerFamilyRowSnapshotDto In snapshot.Rows
            If row Is Nothing Then Continue For

            Dim match As ThisRule_ROBOHOLE.RoboJoinCatalogMatch = BuildJoinCatalogMatchFromSnapshotRowForBinding(row, binding)
            If match Is Nothing Then Continue For

            If String.Equals(If(match.PrimaryNormalized, ""), requestedPrimaryKey, StringComparison.OrdinalIgnoreCase) Then candidates.Add(match)
        Next

        ' Sorting by length and then by row index makes both FirstOrDefault calls pick the
        ' shortest fitting row, with ties going to the lowest row.
        candidates = candidates.OrderBy(Function(x) x.LengthMm).ThenBy(Function(x) x.RowIndex).ToList()

        ' A row counts as exact within 0.001 mm. Otherwise the first row at least as long is
        ' taken. Example: with a required 14.7 and candidate lengths 12, 15 and 20, nothing is
        ' exact and the 15 row is selected; if every row is shorter, nothing is selected.
        Dim exactMatch As ThisRule_ROBOHOLE.RoboJoinCatalogMatch = candidates.FirstOrDefault(Function(x) Math.Abs(x.LengthMm - requiredShoulderLengthMm) < 0.001)
        Dim selectedMatch As ThisRule_ROBOHOLE.RoboJoinCatalogMatch = exactMatch
        If selectedMatch Is Nothing Then selectedMatch = candidates.FirstOrDefault(Function(x) x.LengthMm >= requiredShoulderLengthMm)

        Dim result As New ThisRule_ROBOHOLE.RoboJoinFittedPreResolutionResult() With {
            .Binding = binding,
            .Snapshot = snapshot,
            .RequestedPrimaryMm = requestedPrimaryMm,
            .GapMm = gapMm,
            .CurrentCounterboreDepthMm = currentCboreDepthMm,
            .MinimumCounterboreDepthMm = minCboreDepthMm,
            .RequiredCounterboreDepthMm = requiredCboreDepthMm,
            .RequiredShoulderLengthMm = requiredShoulderLengthMm,
            .Candidates = candidates,
            .ExactMatch = exactMatch,
            .SelectedMatch = selectedMatch
        }

        ' Runs before the result is stored and dumped, so the logged resolved thread and head
        ' values reflect whatever it sets.
        ResolveJoinFittedSelectedRowSemantics(result)

        ' The result is stored even when no row was selected.
        ' BuildJoinPodSrubeFitSelectedResolvedFastener rejects a stored result whose SelectedMatch
        ' is Nothing.
        _joinPodSrubeFitLastPreResolution = result

        JoinLogSep("POD SRUBE FIT PRE-RESOLUTION")
        JoinLog(BuildJoinPodSrubeFitPreResolutionDump(result))

        ' The dump is logged before this check, so the candidate list is available in the log when
        ' the user gets the no-match message.
        If selectedMatch Is Nothing Then
            MsgBox("POD ŚRUBĘ FIT: nie znaleziono śruby pasowanej o średnicy " & requestedPrimaryMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm i długości części pasowanej >= " & requiredShoulderLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm." & vbCrLf & vbCrLf & "Zwiększ zakres rodziny / wybierz inną średnicę / zmień geometrię połączenia.", MsgBoxStyle.Exclamation, "POD ŚRUBĘ FIT")
            Return False
        End If

        Return True
    End Function
End Class
