Imports Inventor
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE

#Region "JOIN_STAGES_SESSION_AND_CATALOG"

    ''' <summary>
    ''' Fixes the session the later stages work from (the head side's executable holes) on the
    ''' context and returns it; an empty or incomplete session stops the pipeline.
    ''' </summary>
    Private Function ExecuteJoinModeSelectActiveSession(ctx As RoboHoleExecutionContext, ByRef activeList As List(Of SessionHole)) As Boolean
        ' Clears the out list first, so every early False leaves the caller with Nothing rather
        ' than a list from an earlier call.
        activeList = Nothing
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        ' The connection recipe names the side the fasteners are driven from, unless an earlier
        ' stage (a projection side swap) has fixed the side already.
        Dim side As RoboJoinLogicalSide = ctx.ActiveJoinSourceSide
        ' Falls back to the side the connection recipe prefers only when the context carries no
        ' side yet. A side set earlier, for example by a projection swap, is kept.
        If side = RoboJoinLogicalSide.Unknown Then side = ResolvePreferredActiveSourceSide(ResolveJoinConnectionKindFromContext(ctx))
        ' Last resort when neither the context nor the recipe names a side: side A.
        If side = RoboJoinLogicalSide.Unknown Then side = RoboJoinLogicalSide.SideA
        ' Refresh is False here, so the snapshot keeps the insert edges and seat faces stored in
        ' the session; they are not re-read from the model.
        Dim snapshot As List(Of SessionHole) = BuildExecutableJoinSessionSnapshotForSide(side, False)
        ' When the chosen side yields no complete holes, the context's own source session is used
        ' instead, whichever side that came from.
        If snapshot Is Nothing OrElse snapshot.Count = 0 Then snapshot = ResolveActiveJoinSourceSession(ctx)

        JoinLog("ExecuteJoinModeSelectActiveSession | side=" & side.ToString() & " | count=" & If(snapshot Is Nothing, 0, snapshot.Count).ToString())
        ' Validation runs before anything is written to ctx. A rejected session leaves
        ' ActiveJoinSourceSide and ActiveJoinSourceSession as they were.
        If Not ValidateJoinSessionForExecution(snapshot, True) Then Return False

        ' Side and list are stored together, so later stages that read the context see the same
        ' holes this method returns through activeList.
        ctx.ActiveJoinSourceSide = side
        ctx.ActiveJoinSourceSession = snapshot
        activeList = snapshot
        Return True
    End Function

    ''' <summary>
    ''' Resolves every planned fastener to a catalogue member with a purchased file. Any request
    ''' that cannot be resolved stops the run with a message naming it.
    ''' </summary>
    Private Function ExecuteJoinModeCatalogResolution(ctx As RoboHoleExecutionContext,
                                                      fastenerRequests As List(Of RoboJoinFastenerRequest),
                                                      ByRef resolvedFasteners As List(Of RoboJoinResolvedFastener)) As Boolean
        ' The list is created before any guard, so callers always get a non-null list, even when
        ' the method returns False.
        resolvedFasteners = New List(Of RoboJoinResolvedFastener)()
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If fastenerRequests Is Nothing OrElse fastenerRequests.Count = 0 Then
            JoinLog("ExecuteJoinModeCatalogResolution | no fastener requests")
            Return False
        End If

        JoinLogSep("CATALOG RESOLUTION")
        ' Clears the previous failure text, so the message shown below describes only a failure
        ' from this run.
        ResetJoinCatalogResolutionLastError()
        For Each fr In fastenerRequests
            ' Null or invalid requests are skipped without a message. If all of them are skipped,
            ' the empty list makes the final Count > 0 check return False.
            If fr Is Nothing OrElse Not fr.IsValid() Then Continue For

            Dim displayName As String
            Dim connectionType As RoboJoinInsertConnectionType
            ' Binding choice: dowels use the dowel binding. Screws use the countersunk binding
            ' only when their source hole has a countersink and such a binding is named; every
            ' other screw uses the socket binding.
            If fr.Kind = RoboJoinFastenerKind.Dowel Then
                displayName = If(ctx.Req.JoinSelectedDowelBindingDisplayName, "")
                connectionType = RoboJoinInsertConnectionType.Dowel
            ElseIf HasSessionHoleCountersink(fr.SourceSessionHole) AndAlso
                   Not String.IsNullOrWhiteSpace(JoinCountersunkScrewBindingDisplayName(ctx.Req)) Then
                displayName = JoinCountersunkScrewBindingDisplayName(ctx.Req)
                connectionType = RoboJoinInsertConnectionType.ScrewCountersunk
            Else
                displayName = If(ctx.Req.JoinSelectedScrewBindingDisplayName, "")
                connectionType = RoboJoinInsertConnectionType.ScrewSocket
            End If

            ' The name is trimmed before lookup. An unknown name gives a Nothing binding, the
            ' request is not resolved, and the generic message below is used.
            Dim binding As FastenerBindingRow = ResolveJoinBindingByDisplayName(displayName.Trim())
            Dim rf As RoboJoinResolvedFastener = Nothing
            If binding IsNot Nothing Then rf = ResolveJoinFastenerRequestAgainstBinding(fr, binding, connectionType)

            If rf Is Nothing Then
                JoinLog("ExecuteJoinModeCatalogResolution | FAILED | " & fr.DebugName & " | binding=" & displayName)
                Dim userMessage As String = GetJoinCatalogResolutionLastErrorUserMessage()
                ' No specific error was recorded, for example because the binding itself was not
                ' found, so the fallback text names the display name.
                If userMessage = "" Then
                    userMessage = "Nie znaleziono bindingu '" & displayName & "' albo jego rodziny w Content Center."
                End If
                ' The first unresolved request ends the run. Fasteners resolved before it stay in
                ' the out list, but the False return tells the caller to stop.
                MsgBox("JOIN MODE: " & userMessage, MsgBoxStyle.Exclamation, "JOIN MODE")
                Return False
            End If
            resolvedFasteners.Add(rf)
            JoinLog("ExecuteJoinModeCatalogResolution | OK | " & fr.DebugName & " | " & BuildJoinCatalogMatchShortText(rf.CatalogMatch))
        Next
        Return resolvedFasteners.Count > 0
    End Function

    ''' <summary>
    ''' Builds one resolved fastener from a request and a binding in a fixed order: catalogue key,
    ''' family, best row, length window, purchased file. Any failed step returns Nothing. The row
    ''' and window steps also record a user message for the caller to show.
    ''' </summary>
    Private Function ResolveJoinFastenerRequestAgainstBinding(fr As RoboJoinFastenerRequest, binding As FastenerBindingRow,
                                                              connectionType As RoboJoinInsertConnectionType) As RoboJoinResolvedFastener
        ' Dowels are looked up by diameter, preferring the target over the nominal and rounded to
        ' 3 decimals in invariant culture; for example 7.9996 becomes "8". Screws are looked up by
        ' their thread designation text.
        Dim primaryRaw As String = If(fr.Kind = RoboJoinFastenerKind.Dowel,
                                      Math.Round(If(fr.TargetDiameterMm > 0.0, fr.TargetDiameterMm, fr.NominalDiameterMm), 3).ToString(CultureInfo.InvariantCulture),
                                      fr.ThreadDesignation)
        Dim rf As RoboJoinResolvedFastener = NewJoinResolvedFastenerFromBinding(binding, connectionType)
        rf.SourceFastenerRequest = fr
        rf.GeometryFlavor = fr.GeometryFlavor
        rf.PrimaryNormalized = NormalizeJoinCatalogPrimaryRawForBinding(binding, primaryRaw)
        rf.AxialStackMm = fr.HeadWasherStackMm
        rf.DebugName = "JOIN_RESOLVED_" & fr.DebugName

        Dim fam As ContentFamily = ResolveJoinContentFamilyForBinding(binding)
        If fam Is Nothing Then Return Nothing
        rf.ResolvedFamily = fam
        rf.HasResolvedFamily = True
        ' Family names are read inside Try blocks, so a COM property that throws leaves the name
        ' unset instead of aborting resolution.
        Try : rf.ResolvedFamilyDisplayName = If(CStr(fam.DisplayName), "") : Catch : End Try
        Try : rf.ResolvedFamilyInternalName = If(CStr(fam.InternalName), "") : Catch : End Try

        ' The row search works on the partly filled rf, so PrimaryNormalized and AxialStackMm must
        ' be set before this call.
        rf.CatalogMatch = ResolveJoinBestCatalogMatch(fam, rf)
        If rf.CatalogMatch Is Nothing Then
            SetJoinCatalogResolutionLastError(BuildJoinCatalogMatchNotFoundUserMessage(rf), "no catalog row | " & rf.DebugName)
            Return Nothing
        End If
        rf.CatalogLengthMm = rf.CatalogMatch.LengthMm
        ' Side effect: the request's own length record receives the catalogue length, so later
        ' readers of the request see the chosen row.
        If fr.Length IsNot Nothing Then
            fr.Length.CatalogLengthMm = rf.CatalogLengthMm
            fr.Length.HasCatalogMatch = True
        End If

        Dim reason As String = ""
        ' A row can exist and still fall outside the allowed length window. The rejection reason
        ' is logged and stored as the detail of the last error.
        If Not ValidateJoinSelectedCatalogMatchAgainstWindow(rf, reason) Then
            JoinLog("ResolveJoinFastenerRequestAgainstBinding | window rejected | " & reason)
            SetJoinCatalogResolutionLastError(BuildJoinCatalogMatchNotFoundUserMessage(rf), reason)
            Return Nothing
        End If
        ' Without a purchased file on disk the fastener cannot be inserted, so it counts as
        ' unresolved.
        If Not EnsureJoinPurchasedFileForResolvedFastener(rf) Then Return Nothing
        Return rf
    End Function

    ''' <summary>
    ''' Turns resolved fasteners into insert plans and executes them. Diagnostics are shown before
    ''' the empty check, so an empty plan list is still displayed before the warning.
    ''' </summary>
    Private Function ExecuteJoinModeInsertExecutionFromCatalogResolution(ctx As RoboHoleExecutionContext, resolvedFasteners As List(Of RoboJoinResolvedFastener)) As Boolean
        If ctx Is Nothing Then Return False
        Dim plans As List(Of RoboJoinInsertPlan) = BuildJoinInsertPlansFromResolvedFasteners(ctx, resolvedFasteners)
        ShowJoinInsertPlanDiagnostics(plans, "CATALOG_INSERT_EXECUTION")
        If plans Is Nothing OrElse plans.Count = 0 Then
            MsgBox("JOIN MODE: nie udało się zbudować planu wstawienia normaliów.", MsgBoxStyle.Exclamation, "JOIN MODE")
            Return False
        End If
        Return ExecuteJoinInsertPlans(ctx, plans)
    End Function

#End Region

#Region "JOIN_STAGES_GWINT_FIT"

    ''' <summary>
    ''' GWINT FIT: the fitted shoulder must span the plate of side B (the gap) plus the minimum
    ''' counterbore in side A. Picks the shortest row of the requested diameter at least that long.
    ''' Does not change geometry.
    ''' </summary>
    Private Function ExecuteJoinGwintFitPreResolution(ctx As RoboHoleExecutionContext) As Boolean
        ' Reset first, so a failed or skipped run leaves no stale result for
        ' ApplyJoinGwintFitSelectedRowToSideAGeometry, which reads this field.
        _joinGwintFitLastPreResolution = Nothing
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        ' Other connection kinds pass through with True, so the stage can sit in every pipeline.
        If ResolveJoinConnectionKindFromContext(ctx) <> RoboJoinConnectionKind.GwintFit Then Return True

        Dim binding As FastenerBindingRow = ResolveJoinGwintFitSelectedBinding(ctx)
        If binding Is Nothing Then Return False
        Dim snapshot As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(binding)
        If Not IsJoinFamilySnapshotUsable(snapshot) Then
            JoinLog("ExecuteJoinGwintFitPreResolution | snapshot unusable")
            Return False
        End If

        Dim requestedPrimaryMm As Double = ResolveJoinRequestedFittedPrimaryMm(ctx)
        If requestedPrimaryMm <= 0.0 Then
            JoinLog("ExecuteJoinGwintFitPreResolution | requestedPrimaryMm <= 0")
            Return False
        End If

        Dim sideBSession As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB)
        ' The gap is measured from side B's holes. Side A's holes are used only when side B has
        ' none.
        Dim gapSession As List(Of SessionHole) = If(sideBSession IsNot Nothing AndAlso sideBSession.Count > 0, sideBSession, GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA))
        Dim gapMm As Double = ResolveJoinRepresentativeGapMmFromSideASession(gapSession)
        If gapMm <= 0.0 Then
            JoinLog("ExecuteJoinGwintFitPreResolution | gapMm <= 0")
            Return False
        End If

        Dim minCboreDepthMm As Double = ResolveJoinMinimumRequiredCounterboreDepthMm(ctx)
        If minCboreDepthMm <= 0.0 Then
            MsgBox("GWINT FIT: wartość POGŁ MIN musi być większa od 0 mm.", MsgBoxStyle.Exclamation, "GWINT FIT")
            Return False
        End If

        ' Required shoulder = gap + minimum counterbore, e.g. 12 + 3 = 15 mm, rounded away from
        ' zero at 3 decimals.
        Dim requiredShoulderLengthMm As Double = Math.Round(gapMm + minCboreDepthMm, 3, MidpointRounding.AwayFromZero)
        ' The requested diameter as text, e.g. 8.0 gives "8". Each row's normalised primary is
        ' compared to it case-insensitively.
        Dim requestedPrimaryKey As String = Math.Round(requestedPrimaryMm, 3).ToString(CultureInfo.InvariantCulture)

        Dim candidates As New List(Of RoboJoinCatalogMatch)()
        For Each row As FastenerFamilyRowSnapshotDto In snapshot.Rows
            If row Is Nothing Then Continue For
            Dim match As RoboJoinCatalogMatch = BuildJoinCatalogMatchFromSnapshotRowForBinding(row, binding)
            If match Is Nothing Then Continue For
            If String.Equals(If(match.PrimaryNormalized, ""), requestedPrimaryKey, StringComparison.OrdinalIgnoreCase) Then candidates.Add(match)
        Next
        ' Sorting by length and then row index makes both FirstOrDefault calls below return the
        ' shortest qualifying row, with the earlier row winning a tie.
        candidates = candidates.OrderBy(Function(x) x.LengthMm).ThenBy(Function(x) x.RowIndex).ToList()

        ' The exact test allows 0.001 mm either way, so a row of 14.9995 mm is accepted for 15 mm
        ' even though it is shorter.
        Dim exactMatch As RoboJoinCatalogMatch = candidates.FirstOrDefault(Function(x) Math.Abs(x.LengthMm - requiredShoulderLengthMm) < 0.001)
        ' Without an exact row the shortest row at least as long is taken. For a requirement of 15
        ' and rows 12, 16 and 20, the choice is 16. With no such row the result is Nothing.
        Dim selectedMatch As RoboJoinCatalogMatch = If(exactMatch, candidates.FirstOrDefault(Function(x) x.LengthMm >= requiredShoulderLengthMm))

        Dim result As New RoboJoinFittedPreResolutionResult() With {
            .Binding = binding,
            .Snapshot = snapshot,
            .RequestedPrimaryMm = requestedPrimaryMm,
            .GapMm = gapMm,
            .CurrentCounterboreDepthMm = 0.0,
            .MinimumCounterboreDepthMm = minCboreDepthMm,
            .RequiredCounterboreDepthMm = minCboreDepthMm,
            .RequiredShoulderLengthMm = requiredShoulderLengthMm,
            .Candidates = candidates,
            .ExactMatch = exactMatch,
            .SelectedMatch = selectedMatch}
        ResolveJoinFittedSelectedRowSemantics(result)
        ' The result is stored even when no row was found, so the dump below shows the candidates.
        ' The method then returns False.
        _joinGwintFitLastPreResolution = result

        JoinLogSep("GWINT FIT PRE-RESOLUTION")
        JoinLog(BuildJoinGwintFitPreResolutionDump(result))

        If selectedMatch Is Nothing Then
            MsgBox("GWINT FIT: nie znaleziono śruby pasowanej o średnicy " & requestedPrimaryMm.ToString("0.###", CultureInfo.InvariantCulture) &
                   " mm i długości części pasowanej >= " & requiredShoulderLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm.",
                   MsgBoxStyle.Exclamation, "GWINT FIT")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the side-A threaded holes under a fitted counterbore to the selected row: thread
    ''' designation, counterbore depth (row + mounting bonus) and, for blind holes, thread and
    ''' drill depth. The holes are the features the side-A session recorded.
    ''' </summary>
    Private Function ApplyJoinGwintFitSelectedRowToSideAGeometry(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If ResolveJoinConnectionKindFromContext(ctx) <> RoboJoinConnectionKind.GwintFit Then Return True

        ' Depends on ExecuteJoinGwintFitPreResolution having run earlier in the same run. Its
        ' stored result supplies the row, the thread and the thread length.
        Dim pre As RoboJoinFittedPreResolutionResult = _joinGwintFitLastPreResolution
        If pre Is Nothing OrElse pre.SelectedMatch Is Nothing Then
            JoinLog("ApplyJoinGwintFitSelectedRowToSideAGeometry | preResolution result empty")
            Return False
        End If

        ' Only holes that already have a created feature and the fitted-counterbore flavour are
        ' rewritten. Other side-A holes are left alone.
        Dim holes As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA).
            Where(Function(h) h IsNot Nothing AndAlso h.CreatedHoleFeature IsNot Nothing AndAlso
                              h.GeometryFlavor = RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore).ToList()
        If holes.Count = 0 Then
            JoinLog("ApplyJoinGwintFitSelectedRowToSideAGeometry | no side-A fitted thread holes")
            Return False
        End If

        ' Row depth plus the mounting bonus. For a row 18 mm long and a 12 mm gap, the row depth
        ' is 6 mm, but never less than the minimum counterbore.
        Dim newCBoreDepthMm As Double = ResolveJoinSelectedCounterboreDepthMm(pre) + ResolveJoinFitMountingCounterboreBonusMm(ctx)
        If newCBoreDepthMm <= 0.0 Then
            JoinLog("ApplyJoinGwintFitSelectedRowToSideAGeometry | newCboreDepthMm <= 0")
            Return False
        End If

        Dim isThrough As Boolean = (ctx.Req.Wz IsNot Nothing AndAlso ctx.Req.Wz.Through)
        ' The thread comes from the pre-resolution, else from the request's screw size. With
        ' neither, nothing is changed.
        Dim thread As String = If(pre.ResolvedThreadDesignation, "").Trim()
        If thread = "" Then thread = If(ctx.Req.Wz?.ScrewSize, "").Trim()
        If thread = "" Then Return False

        Dim apiThreadDepthMm As Double = 0.0
        Dim totalHoleDepthMm As Double = 0.0
        If Not isThrough Then
            ' The row's thread length is rounded up to whole millimetres, e.g. 15.2 becomes 16.
            ' Without it, the request's tap depth is used, clamped at 0.
            Dim userThreadDepthMm As Double = If(pre.ResolvedThreadLengthMm > 0.0, Math.Ceiling(pre.ResolvedThreadLengthMm), Math.Max(0.0, ctx.Req.TapDepthMm))
            If userThreadDepthMm <= 0.0 Then Return False
            ' The counterbore depth is added, so the thread runs the user length past the
            ' counterbore floor: 6 + 16 = 22 mm. The drill depth then adds the policy's extra
            ' drill below that.
            apiThreadDepthMm = newCBoreDepthMm + userThreadDepthMm
            totalHoleDepthMm = apiThreadDepthMm + RoboHoleLimitPolicy.ThreadBlindExtraDrillMm
        End If

        ' A new list for each run. RefreshJoinGwintFitSideASessionAfterApply later finds the
        ' rewritten features again by these names.
        _joinGwintFitSideAFeatureNames = New List(Of String)()
        Dim targetDef As PartComponentDefinition = Nothing
        For Each sh In holes
            Dim hf As HoleFeature = sh.CreatedHoleFeature
            Try
                ' Each feature supplies its own part definition. The one from the last feature is
                ' the one updated after the loop.
                targetDef = TryCast(hf.Parent, PartComponentDefinition)
                ' Through holes get no depth string; blind holes get the combined thread depth as
                ' invariant text.
                Dim tap As HoleTapInfo = CreateTapInfoSafe(targetDef, thread, isThrough, If(isThrough, Nothing, FormatLengthMmInvariant(apiThreadDepthMm)))
                If tap Is Nothing Then Return False
                ' TapInfo is assigned late-bound through CallByName rather than by a typed
                ' property set.
                CallByName(hf, "TapInfo", CallType.Set, tap)
                SetJoinParameterMm(hf.CBoreDepth, newCBoreDepthMm)
                If Not isThrough Then
                    ' The tap info is read back after assignment and its ThreadDepth parameter is
                    ' set directly to the same combined depth.
                    Dim refreshed As HoleTapInfo = TryCast(hf.TapInfo, HoleTapInfo)
                    If refreshed IsNot Nothing Then SetJoinParameterMm(refreshed.ThreadDepth, apiThreadDepthMm)
                    hf.SetDistanceExtent(FormatLengthMmInvariant(totalHoleDepthMm), PartFeatureExtentDirectionEnum.kPositiveExtentDirection, False)
                End If
            Catch ex As Exception
                JoinLog("ApplyJoinGwintFitSelectedRowToSideAGeometry | ERROR | feature=" & SafeGetHoleFeatureName(hf) & " | ex=" & ex.Message)
                Return False
            End Try
            ' Names are kept once, ignoring case. Occurrence, face and head side are overwritten
            ' on each pass, so the last hole's values are the ones kept.
            Dim name As String = SafeGetHoleFeatureName(hf)
            If Not _joinGwintFitSideAFeatureNames.Contains(name, StringComparer.OrdinalIgnoreCase) Then _joinGwintFitSideAFeatureNames.Add(name)
            _joinGwintFitSideATargetOccurrence = sh.SourceOccurrence
            _joinGwintFitSideATargetFace = sh.SourceTargetFace
            _joinGwintFitSideAHeadSide = sh.HeadSide
        Next

        Try
            ' Update2(True) is tried first. If it throws, a plain Update is tried, and a failure
            ' there is ignored too.
            targetDef.Document.Update2(True)
        Catch
            Try : targetDef.Document.Update() : Catch : End Try
        End Try
        JoinLog("ApplyJoinGwintFitSelectedRowToSideAGeometry | UPDATED | count=" & _joinGwintFitSideAFeatureNames.Count.ToString() &
                " | cboreMm=" & newCBoreDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
        Return True
    End Function

    ''' <summary>
    ''' Re-registers the rewritten side-A holes in the join session, so the session carries the new
    ''' thread and counterbore depths.
    ''' </summary>
    Private Function RefreshJoinGwintFitSideASessionAfterApply(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If ResolveJoinConnectionKindFromContext(ctx) <> RoboJoinConnectionKind.GwintFit Then Return True
        ' Needs the names and occurrence recorded by ApplyJoinGwintFitSelectedRowToSideAGeometry;
        ' without them there is nothing to recapture.
        If _joinGwintFitSideATargetOccurrence Is Nothing OrElse _joinGwintFitSideAFeatureNames Is Nothing OrElse _joinGwintFitSideAFeatureNames.Count = 0 Then
            JoinLog("RefreshJoinGwintFitSideASessionAfterApply | nothing applied")
            Return False
        End If
        Dim targetDef As PartComponentDefinition = TryCast(_joinGwintFitSideATargetOccurrence.Definition, PartComponentDefinition)
        If targetDef Is Nothing Then Return False

        ' All features are found before the session is touched, so one missing name returns False
        ' with side A's session unchanged.
        Dim features As New List(Of HoleFeature)()
        For Each name In _joinGwintFitSideAFeatureNames
            Dim hf As HoleFeature = FindJoinHoleFeatureByName(targetDef, name)
            If hf Is Nothing Then
                JoinLog("RefreshJoinGwintFitSideASessionAfterApply | feature not found | " & name)
                Return False
            End If
            features.Add(hf)
        Next

        Dim pre As RoboJoinFittedPreResolutionResult = _joinGwintFitLastPreResolution
        Dim isThrough As Boolean = (ctx.Req.Wz IsNot Nothing AndAlso ctx.Req.Wz.Through)
        Dim knownThreadDepthMm As Double = 0.0
        ' Same thread-depth rule as the apply step, rounded up from the row else the tap depth, so
        ' the session records the depth that was written.
        If Not isThrough Then knownThreadDepthMm = If(pre IsNot Nothing AndAlso pre.ResolvedThreadLengthMm > 0.0, Math.Ceiling(pre.ResolvedThreadLengthMm), Math.Max(0.0, ctx.Req.TapDepthMm))
        Dim thread As String = If(pre?.ResolvedThreadDesignation, "").Trim()
        If thread = "" Then thread = If(ctx.Req.Wz?.ScrewSize, "")

        ' The current-target fields are shared state that registration reads. They are captured
        ' here and restored in Finally, on success or failure.
        Dim snap As RoboJoinRuntimeContextSnapshot = CaptureJoinRuntimeContextSnapshot()
        Try
            ' Registration reads these fields to decide where each captured hole belongs, so they
            ' point at the side-A target and GWINT FIT for the duration.
            _joinCurrentTargetOccurrence = _joinGwintFitSideATargetOccurrence
            _joinCurrentTargetFace = _joinGwintFitSideATargetFace
            _joinCurrentHeadSide = _joinGwintFitSideAHeadSide
            _joinCurrentLogicalSide = RoboJoinLogicalSide.SideA
            _joinCurrentConnectionKind = RoboJoinConnectionKind.GwintFit
            _joinCurrentPrimaryFitName = If(ctx.Req.PrimaryFitName, "").Trim().ToUpperInvariant()
            _joinCurrentCounterboreFitName = If(ctx.Req.CounterboreFitName, "").Trim().ToUpperInvariant()

            ' Side A's raw session is emptied first, so the re-registered holes replace the old
            ' entries instead of being added beside them.
            ClearJoinRawSessionBySide(RoboJoinLogicalSide.SideA)
            For Each hf In features
                ' Each feature is captured again as a thread with the fitted-counterbore flavour.
                ' A count of 0 means nothing was registered for it, and the method stops.
                Dim cnt As Integer = RegisterJoinSessionHolesFromCapturedFeature(hf, RoboJoinHoleKind.Thread, knownThreadDepthMm, 0.0, 0.0, isThrough,
                                                                                 thread, If(ctx.Req.CounterboreFitName, ""), Nothing,
                                                                                 If(isThrough, "JOIN_TAPPED_FIT_THROUGH", "JOIN_TAPPED_FIT_BLIND"),
                                                                                 RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore)
                If cnt <= 0 Then
                    JoinLog("RefreshJoinGwintFitSideASessionAfterApply | recapture failed | feature=" & SafeGetHoleFeatureName(hf))
                    Return False
                End If
            Next
            JoinLog(BuildJoinSessionDebugDump(GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA), "AFTER_APPLY_GWINTFIT_RECAPTURE | SIDE A"))
            Return True
        Finally
            RestoreJoinRuntimeContextSnapshot(snap)
        End Try
    End Function

#End Region

#Region "JOIN_STAGES_PRZELOT_FIT"

    ''' <summary>
    ''' PRZELOT FIT: pairs the through holes of both sides (as PRZELOT does) and keeps them as fitted
    ''' pairs with the fit and the fork mode of the request.
    ''' </summary>
    Private Function ExecuteJoinPrzelotFitPreResolution(ctx As RoboHoleExecutionContext) As Boolean
        ' The FIT-specific state is cleared before pairing, so a failure does not leave the pairs
        ' of an earlier run in place.
        ClearJoinPrzelotFitRuntimeResolutionState()
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        ' Pairing itself is done by the plain PRZELOT stage. This stage only copies its main pairs
        ' and adds fit data to them.
        If Not ExecuteJoinPrzelotPreResolution(ctx) Then
            JoinLog("ExecuteJoinPrzelotFitPreResolution | PRZELOT pairing FAILED")
            Return False
        End If

        _joinPrzelotFitResolvedPairs = New List(Of RoboJoinPrzelotResolvedPair)()
        For Each mp In GetJoinPrzelotResolvedMainPairsSnapshot()
            If mp Is Nothing Then Continue For
            Dim pair As New RoboJoinPrzelotResolvedPair() With {
                .PairIndex = mp.PairIndex,
                .ConnectionKind = RoboJoinConnectionKind.PrzelotFit,
                .ScrewSizeText = mp.ScrewSizeText,
                .FitName = If(ctx.Req.PrimaryFitName, "").Trim().ToUpperInvariant(),
                .SpanMm = mp.SpanMm,
                .OuterFaceSpanMm = mp.OuterFaceSpanMm,
                .SideAHole = mp.SideAHole,
                .SideBHole = mp.SideBHole,
                .IsForkMode = ctx.Req.JoinIsForkMode}
            ' Fork mode applies only when a nut seat face was picked. Otherwise the pair keeps the
            ' pairing's own holes and span.
            If pair.IsForkMode AndAlso ctx.Req.JoinForkNutSeatFace IsNot Nothing Then
                pair.NutSideSessionHole = mp.SideBHole
                ' The nut sits on the fork's outer face picked for it, on the rim of the bore there.
                For Each e As EdgeProxy In ctx.Req.JoinForkNutSeatFace.Edges
                    Dim rimCenter As Point = Nothing, rimRadius As Double = 0.0
                    ' A circular edge counts as the bore rim when its centre lies within 0.02 cm
                    ' (0.2 mm) of side B's axis. The last matching edge wins. With none, the nut
                    ' falls back to the hole's own edge when plans are built.
                    If TryGetCircularEdgeCenterAndRadius(e, rimCenter, rimRadius) AndAlso DistancePointToAxisCm(rimCenter, mp.SideBHole?.Axis) < 0.02 Then pair.NutSideInsertRefEdge = e
                Next
                pair.NutSideSeatFace = ctx.Req.JoinForkNutSeatFace
                pair.NutSideLogicalSide = RoboJoinLogicalSide.SideB
                ' The fork's span, for the screw as for its spacer, runs from the head's seat to the fork face the nut sits on.
                Dim headPlane As Inventor.Plane = Nothing, nutPlane As Inventor.Plane = Nothing, tHeadCm As Double, tNutCm As Double
                ' Both seat planes are intersected with side A's axis, and the parameter
                ' difference in cm times 10 gives mm, e.g. |4.7 − 1.2| × 10 = 35 mm. If any step
                ' fails, the pairing's span is kept.
                If TryGetPlanarFacePlaneSafe(mp.SideAHole?.SeatFace, headPlane) AndAlso TryGetPlanarFacePlaneSafe(pair.NutSideSeatFace, nutPlane) AndAlso
                   TryGetJoinSessionHolePlaneIntersectionParameterCm(mp.SideAHole, headPlane, tHeadCm) AndAlso
                   TryGetJoinSessionHolePlaneIntersectionParameterCm(mp.SideAHole, nutPlane, tNutCm) Then pair.OuterFaceSpanMm = Math.Abs(tNutCm - tHeadCm) * 10.0
            End If
            _joinPrzelotFitResolvedPairs.Add(pair)
        Next
        ' Built after the pair list is filled, because the requirements loop over
        ' _joinPrzelotFitResolvedPairs.
        _joinPrzelotFitLastRequirements = BuildJoinPrzelotFitRequirements(ctx)
        JoinLog("ExecuteJoinPrzelotFitPreResolution | pairs=" & _joinPrzelotFitResolvedPairs.Count.ToString() &
                " | shoulderMinMm=" & ResolveJoinPrzelotFitRequiredShoulderLengthMm().ToString("0.###", CultureInfo.InvariantCulture))
        ' Dowel pairs alone also count as success; the insert stage then takes its dowel-only
        ' path.
        Return _joinPrzelotFitResolvedPairs.Count > 0 OrElse GetJoinPrzelotResolvedDowelPairsSnapshot().Count > 0
    End Function

    ''' <summary>
    ''' PRZELOT FIT: a fitted shoulder screw at least as long as the shortest pair span, the ROBOSPACER
    ''' of the shoulder left over the span and the head washer under its head (and its nut), its nut
    ''' on the other side (washers when chosen), each past what lies under it, and the dowels of the
    ''' dowel pairs.
    ''' </summary>
    Private Function ExecuteJoinPrzelotFitDirectInsert(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If _joinPrzelotFitResolvedPairs Is Nothing OrElse _joinPrzelotFitResolvedPairs.Count = 0 Then
            ' With no screw pairs, only dowels are inserted.
            Return ExecuteJoinPrzelotDowelOnlyDirectInsert(ctx)
        End If

        Dim binding As FastenerBindingRow = ResolveJoinPrzelotSelectedScrewBinding(ctx)
        Dim screwSize As String = ResolveJoinPrzelotFitRepresentativeScrewSizeText()
        ' May be Nothing when no row meets the requirements; screw then stays Nothing and the
        ' method stops at the message below.
        Dim chosen As RoboJoinPrzelotFitScrewCandidate = SelectJoinPrzelotFitScrewCandidate(binding, screwSize, _joinPrzelotFitLastRequirements)
        Dim screw As RoboJoinResolvedFastener = Nothing
        If chosen IsNot Nothing Then
            screw = BuildJoinSelectedResolvedByPrimary(binding, screwSize, chosen.Match.LengthMm, RoboJoinInsertConnectionType.ScrewSocket,
                                                       "JOIN_PRZELOTFIT_SCREW_RESOLVED_SELECTED_ROW", "PRZELOT FIT SCREW RESOLUTION")
        End If
        If screw Is Nothing Then
            MsgBox("PRZELOT FIT: nie znaleziono śruby pasowanej " & screwSize & " spełniającej wymagania połączenia (część pasowana >= " &
                   ResolveJoinPrzelotFitRequiredShoulderLengthMm().ToString("0.###", CultureInfo.InvariantCulture) & " mm).", MsgBoxStyle.Exclamation, "PRZELOT FIT")
            Return False
        End If
        Dim nut As RoboJoinResolvedFastener = BuildJoinPrzelotFitSelectedResolvedNut(ctx)
        ' A washer counts as wanted when a binding name is set. If a wanted washer cannot be
        ' built, the run stops rather than inserting without it.
        Dim headWasherBound As Boolean = Not String.IsNullOrWhiteSpace(ctx.Req.JoinSelectedHeadWasherBindingDisplayName)
        Dim nutWasherBound As Boolean = Not String.IsNullOrWhiteSpace(ctx.Req.JoinSelectedNutWasherBindingDisplayName)
        Dim headWasher As RoboJoinResolvedFastener = If(headWasherBound, BuildJoinPrzelotSelectedResolvedHeadWasher(ctx), Nothing)
        Dim nutWasher As RoboJoinResolvedFastener = If(nutWasherBound, BuildJoinPrzelotSelectedResolvedNutWasher(ctx), Nothing)
        If (headWasherBound AndAlso headWasher Is Nothing) OrElse (nutWasherBound AndAlso nutWasher Is Nothing) Then
            MsgBox("PRZELOT FIT: nie udało się przygotować konkretnego membera podkładki.", MsgBoxStyle.Exclamation, "PRZELOT FIT")
            Return False
        End If
        ' The thickness is used only when the washer's stack can be established; otherwise it
        ' counts as 0 in every distance below.
        Dim headWasherMm As Double = If(headWasher IsNot Nothing AndAlso EnsureJoinPrzelotResolvedWasherStack(headWasher, "HEAD"), headWasher.AxialStackMm, 0.0)
        Dim nutWasherMm As Double = If(nutWasher IsNot Nothing AndAlso EnsureJoinPrzelotResolvedWasherStack(nutWasher, "NUT"), nutWasher.AxialStackMm, 0.0)

        ' ROBOSPACER: inside the chosen row's shoulder (its primary) plus the clearance limit, outside the row's head
        ' (KOD); as thick as the shoulder left over each pair's span and the head washer (which sits on the shoulder),
        ' split on both sides of a floating pin and once (side A) when clamp mounting, as the screw rule counts the spacer;
        ' when clamp mounting, the shoulder stays short of the stack by the clamp window's smallest gap (its max offset).
        Dim shoulderMm As Double = 0.0
        ' chosen is not Nothing here, because screw is built only from it and the method has
        ' returned otherwise. The shoulder diameter comes from the row's primary text.
        TryParseJoinDiameterMm(chosen.Match.PrimaryRaw, shoulderMm)
        Dim spacerOdMm As Double = 0.0
        TryResolveJoinShoulderHeadDiameterMmFromSnapshotRow(FindJoinFamilySnapshotForBinding(binding), chosen.RowDto, spacerOdMm)
        Dim spacerMaterial As String = If(String.IsNullOrWhiteSpace(ctx.Req.JoinSelectedSpacerMaterialName), PRZELOTFIT_ROBOSPACER_DEFAULT_MATERIAL, ctx.Req.JoinSelectedSpacerMaterialName.Trim())
        Dim floatingPin As Boolean = _joinPrzelotFitLastRequirements.Semantics = RoboJoinPrzelotFitSemantics.FloatingPin
        ' Spacer bore = shoulder diameter plus the policy clearance, e.g. an 8 mm shoulder plus
        ' the clearance.
        Dim spacerIdMm As Double = shoulderMm + RoboHoleLimitPolicy.PrzelotFitRobospacerIdClearanceMm

        ' A washer or spacer on the hole's edge, past what lies under it (AdditionalInsertDistanceMm), as PRZELOT places washers.
        Dim stackPlan = Function(hole As SessionHole, edge As EdgeProxy, seat As FaceProxy, side As RoboJoinLogicalSide, filePath As String, diaMm As Double,
                                 thickMm As Double, underMm As Double, primaryIMate As String, secondaryIMate As String, debugName As String) _
            New RoboJoinInsertPlan() With {
                .SourceSessionHole = hole, .FastenerKind = RoboJoinInsertFastenerKind.Washer, .ConnectionType = RoboJoinInsertConnectionType.Washer,
                .FilePath = filePath, .ThreadDesignation = screwSize, .DiameterMm = diaMm, .LengthMm = thickMm, .InsertRefEdge = edge, .SeatFace = seat,
                .PrimaryIMateName = primaryIMate, .SecondaryIMateName = secondaryIMate, .AdditionalInsertDistanceMm = underMm, .DebugName = debugName,
                .LiveLogicalSide = side}

        Dim plans As New List(Of RoboJoinInsertPlan)()
        For Each pair In _joinPrzelotFitResolvedPairs
            If pair Is Nothing OrElse pair.SideAHole Is Nothing Then Continue For
            ' The fork span measured between the outer faces wins over the pairing span when
            ' known.
            Dim spanMm As Double = If(pair.OuterFaceSpanMm > 0.0, pair.OuterFaceSpanMm, pair.SpanMm)
            ' Floating pin example: fitted 40, span 30, head washer 2 gives (40 − 30 − 2) / 2 = 4
            ' mm on each side. Clamp mounting adds the max offset and does not halve.
            Dim spacerMm As Double = Math.Round((chosen.FittedLengthMm - spanMm - headWasherMm + If(floatingPin, 0.0, RoboHoleLimitPolicy.PrzelotFitClampWindowMaxOffsetMm)) / If(floatingPin, 2.0, 1.0), 3, MidpointRounding.AwayFromZero)
            Dim spacerFile As String = ""
            ' A zero or negative thickness creates no spacer file, and no spacer plan follows.
            If spacerMm > 0.0 Then
                spacerFile = EnsureJoinPrzelotFitRobospacerFile(spacerIdMm, spacerOdMm, spacerMm, spacerMaterial)
                If String.IsNullOrWhiteSpace(spacerFile) Then
                    MsgBox("PRZELOT FIT: nie udało się przygotować ROBOSPACER (ID " & spacerIdMm.ToString("0.###", CultureInfo.InvariantCulture) & " / OD " &
                           spacerOdMm.ToString("0.###", CultureInfo.InvariantCulture) & " / SD " & spacerMm.ToString("0.###", CultureInfo.InvariantCulture) & ", " & spacerMaterial & ").",
                           MsgBoxStyle.Exclamation, "PRZELOT FIT")
                    Return False
                End If
            End If
            ' Side A's spacer counts only when its file exists. Side B gets the same thickness
            ' only for a floating pin.
            Dim spacerAMm As Double = If(spacerFile = "", 0.0, spacerMm)
            Dim spacerBMm As Double = If(floatingPin, spacerAMm, 0.0)
            JoinLog("PRZELOT FIT ROBOSPACER | pair=" & pair.PairIndex.ToString() & " | spanMm=" & spanMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | sideAMm=" & spacerAMm.ToString("0.###", CultureInfo.InvariantCulture) & " | sideBMm=" & spacerBMm.ToString("0.###", CultureInfo.InvariantCulture) & " | file=" & spacerFile)

            Dim sideA As SessionHole = pair.SideAHole
            If spacerAMm > 0.0 Then plans.Add(stackPlan(sideA, sideA.InsertRefEdge, sideA.SeatFace, RoboJoinLogicalSide.SideA, spacerFile, spacerIdMm, spacerAMm, 0.0,
                                                          PRZELOTFIT_ROBOSPACER_PRIMARY_IMATE, PRZELOTFIT_ROBOSPACER_SECONDARY_IMATE, "JOIN_PRZELOTFIT_SPACER_A_" & pair.PairIndex.ToString()))
            ' The head washer goes past spacer A, so it sits on top of the spacer at the seat.
            If headWasher IsNot Nothing Then plans.Add(stackPlan(sideA, sideA.InsertRefEdge, sideA.SeatFace, RoboJoinLogicalSide.SideA, headWasher.PurchasedFilePath, shoulderMm, headWasherMm, spacerAMm,
                                                                 headWasher.PrimaryIMateName, headWasher.SecondaryIMateName, "JOIN_PRZELOTFIT_HEAD_WASHER_" & pair.PairIndex.ToString()))
            ' The screw is pushed past the spacer and the head washer, so its head rests on the
            ' top of that stack.
            Dim p As New RoboJoinInsertPlan() With {
                .SourceSessionHole = pair.SideAHole, .FastenerKind = RoboJoinInsertFastenerKind.Screw,
                .ConnectionType = RoboJoinInsertConnectionType.ScrewSocket, .GeometryFlavor = pair.SideAHole.GeometryFlavor,
                .FilePath = screw.PurchasedFilePath, .ThreadDesignation = If(pair.ScrewSizeText, screwSize),
                .DiameterMm = If(pair.SideAHole.DiameterMm > 0.0, pair.SideAHole.DiameterMm, 0.0), .LengthMm = screw.CatalogLengthMm,
                .FitName = pair.FitName, .InsertRefEdge = pair.SideAHole.InsertRefEdge, .SeatFace = pair.SideAHole.SeatFace,
                .PrimaryIMateName = screw.PrimaryIMateName, .SecondaryIMateName = screw.SecondaryIMateName, .AdditionalInsertDistanceMm = spacerAMm + headWasherMm,
                .DebugName = "JOIN_PRZELOTFIT_SCREW_" & pair.PairIndex.ToString(), .LiveLogicalSide = RoboJoinLogicalSide.SideA}
            ' When the hole has no diameter, the nominal size parsed from the thread text is used.
            If p.DiameterMm <= 0.0 Then p.DiameterMm = TryParseMetricNominalMm(p.ThreadDesignation)
            If p.IsValid() Then plans.Add(p)

            ' Outside fork mode the nut goes on the pair's side-B hole, using that hole's edge and
            ' seat face.
            Dim nutHole As SessionHole = If(pair.NutSideSessionHole, pair.SideBHole)
            If nut IsNot Nothing AndAlso nutHole IsNot Nothing Then
                Dim nutEdge As EdgeProxy = If(pair.NutSideInsertRefEdge, nutHole.InsertRefEdge)
                Dim nutSeat As FaceProxy = If(pair.NutSideSeatFace, nutHole.SeatFace)
                Dim nutSide As RoboJoinLogicalSide = If(pair.NutSideLogicalSide = RoboJoinLogicalSide.Unknown, RoboJoinLogicalSide.SideB, pair.NutSideLogicalSide)
                If spacerBMm > 0.0 Then plans.Add(stackPlan(nutHole, nutEdge, nutSeat, nutSide, spacerFile, spacerIdMm, spacerBMm, 0.0,
                                                              PRZELOTFIT_ROBOSPACER_PRIMARY_IMATE, PRZELOTFIT_ROBOSPACER_SECONDARY_IMATE, "JOIN_PRZELOTFIT_SPACER_B_" & pair.PairIndex.ToString()))
                If nutWasher IsNot Nothing Then plans.Add(stackPlan(nutHole, nutEdge, nutSeat, nutSide, nutWasher.PurchasedFilePath, shoulderMm, nutWasherMm, spacerBMm,
                                                                    nutWasher.PrimaryIMateName, nutWasher.SecondaryIMateName, "JOIN_PRZELOTFIT_NUT_WASHER_" & pair.PairIndex.ToString()))
                ' The nut is offset by spacer B and the nut washer, mirroring the screw on side A.
                ' Its diameter is copied from the screw plan.
                Dim n As New RoboJoinInsertPlan() With {
                    .SourceSessionHole = nutHole, .FastenerKind = RoboJoinInsertFastenerKind.Nut, .ConnectionType = RoboJoinInsertConnectionType.Nut,
                    .FilePath = nut.PurchasedFilePath, .ThreadDesignation = If(pair.ScrewSizeText, screwSize), .DiameterMm = p.DiameterMm,
                    .LengthMm = nut.CatalogLengthMm, .InsertRefEdge = nutEdge, .SeatFace = nutSeat, .PrimaryIMateName = nut.PrimaryIMateName,
                    .SecondaryIMateName = nut.SecondaryIMateName, .AdditionalInsertDistanceMm = spacerBMm + nutWasherMm,
                    .DebugName = "JOIN_PRZELOTFIT_NUT_" & pair.PairIndex.ToString(), .LiveLogicalSide = nutSide}
                If n.IsValid() Then plans.Add(n)
            End If
        Next
        ' Dowel plans are added after all screw pairs, so they are present in both the screw and
        ' dowel-only paths.
        plans.AddRange(BuildJoinPrzelotDowelDirectInsertPlans(ctx, BuildJoinPrzelotSelectedResolvedDowel(ctx)))

        ShowJoinInsertPlanDiagnostics(plans, "PRZELOT_FIT_DIRECT_INSERT")
        If plans.Count = 0 Then
            MsgBox("PRZELOT FIT: nie udało się zbudować InsertPlan.", MsgBoxStyle.Exclamation, "PRZELOT FIT")
            Return False
        End If
        Return ExecuteJoinPrzelotInsertPlansLocal(ctx, plans)
    End Function

    ''' <summary>
    ''' What the fitted screw of PRZELOT FIT must meet: the nut (KOH) and washers (SD) of the chosen
    ''' members plus the protrusion on the thread; the span and the head washer (on the shoulder) as
    ''' the fitted minimum of a floating pin, or the clamp window below the span and the head washer
    ''' (policy offsets) when mounting is on.
    ''' </summary>
    Private Function BuildJoinPrzelotFitRequirements(ctx As RoboHoleExecutionContext) As JoinPrzelotFitGlobalRequirements
        ' Fit mounting selects clamp semantics and drops the minimum virtual spacer to 0. Without
        ' it the pin floats and the policy minimum applies.
        Dim req As New JoinPrzelotFitGlobalRequirements() With {
            .MountingEnabled = ctx.Req.FitMounting,
            .Semantics = If(ctx.Req.FitMounting, RoboJoinPrzelotFitSemantics.ClampMounting, RoboJoinPrzelotFitSemantics.FloatingPin),
            .ProtrusionMm = RoboHoleLimitPolicy.PrzelotMainScrewProtrusionMm,
            .MinimumVirtualSpacerMm = If(ctx.Req.FitMounting, 0.0, RoboHoleLimitPolicy.PrzelotFitMinVirtualSpacerMm)}

        Dim nut As RoboJoinResolvedFastener = BuildJoinPrzelotFitSelectedResolvedNut(ctx)
        ' The nut height counts only when it can be established; otherwise the nut adds 0 to the
        ' thread minimum.
        If nut IsNot Nothing AndAlso EnsureJoinPrzelotResolvedNutKoh(nut) Then req.NutKohMm = nut.AxialStackMm
        If Not String.IsNullOrWhiteSpace(ctx.Req.JoinSelectedHeadWasherBindingDisplayName) Then
            Dim w = BuildJoinPrzelotSelectedResolvedHeadWasher(ctx)
            If w IsNot Nothing AndAlso EnsureJoinPrzelotResolvedWasherStack(w, "HEAD") Then req.HeadWasherStackMm = w.AxialStackMm
        End If
        If Not String.IsNullOrWhiteSpace(ctx.Req.JoinSelectedNutWasherBindingDisplayName) Then
            Dim w = BuildJoinPrzelotSelectedResolvedNutWasher(ctx)
            If w IsNot Nothing AndAlso EnsureJoinPrzelotResolvedWasherStack(w, "NUT") Then req.NutWasherStackMm = w.AxialStackMm
        End If

        For Each pair In _joinPrzelotFitResolvedPairs
            ' Uses the same span preference as the insert stage, so the screw chosen here fits the
            ' spacers computed there.
            Dim spanMm As Double = If(pair.OuterFaceSpanMm > 0.0, pair.OuterFaceSpanMm, pair.SpanMm)
            ' Example: span 30, head washer 2, nut washer 1.6, nut 6.8 and protrusion p give a
            ' thread minimum of 8.4 + p, a floating minimum of 32, and a total of 40.4 + p.
            Dim pr As New JoinPrzelotFitPairRequirements() With {
                .GuidedStackMm = spanMm,
                .RequiredThreadMinMm = req.NutWasherStackMm + req.NutKohMm + req.ProtrusionMm,
                .FloatingRequiredFittedMinMm = spanMm + req.HeadWasherStackMm,
                .ClampAllowedFittedMinMm = spanMm + req.HeadWasherStackMm - RoboHoleLimitPolicy.PrzelotFitClampWindowMinOffsetMm,
                .ClampAllowedFittedMaxMm = spanMm + req.HeadWasherStackMm - RoboHoleLimitPolicy.PrzelotFitClampWindowMaxOffsetMm}
            ' Total = head washer + span + thread minimum; it does not depend on the semantics.
            pr.RequiredTotalMinMm = req.HeadWasherStackMm + spanMm + pr.RequiredThreadMinMm
            req.PairRequirements.Add(pr)
        Next
        If req.PairRequirements.Count > 0 Then
            ' One screw serves every pair: the strictest minimum and the narrowest clamp window.
            req.RequiredTotalMinMm = req.PairRequirements.Max(Function(x) x.RequiredTotalMinMm)
            req.RequiredThreadMinMm = req.PairRequirements.Max(Function(x) x.RequiredThreadMinMm)
            req.FloatingRequiredFittedMinMm = req.PairRequirements.Max(Function(x) x.FloatingRequiredFittedMinMm)
            req.ClampAllowedFittedMinMm = req.PairRequirements.Max(Function(x) x.ClampAllowedFittedMinMm)
            req.ClampAllowedFittedMaxMm = req.PairRequirements.Min(Function(x) x.ClampAllowedFittedMaxMm)
        End If
        Return req
    End Function

    ''' <summary>
    ''' The shortest shoulder screw of the size in the binding's family that meets the requirements.
    ''' </summary>
    Private Function SelectJoinPrzelotFitScrewCandidate(binding As FastenerBindingRow, screwSize As String,
                                                        requirements As JoinPrzelotFitGlobalRequirements) As RoboJoinPrzelotFitScrewCandidate
        ' Without a binding, requirements or a usable family snapshot there is no candidate, and
        ' the caller reports that no screw was found.
        If binding Is Nothing OrElse requirements Is Nothing Then Return Nothing
        Dim snap As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(binding)
        If Not IsJoinFamilySnapshotUsable(snap) Then Return Nothing
        Dim primaryNorm As String = NormalizeJoinCatalogPrimaryRawForBinding(binding, screwSize)
        Dim passed As New List(Of RoboJoinPrzelotFitScrewCandidate)()
        For Each rowDto In snap.Rows
            Dim m As RoboJoinCatalogMatch = BuildJoinCatalogMatchFromSnapshotRowForBinding(rowDto, binding)
            ' Only rows whose normalised primary equals the requested size, normalised the same
            ' way, are considered.
            If m Is Nothing OrElse Not String.Equals(If(m.PrimaryNormalized, ""), primaryNorm, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim cand As RoboJoinPrzelotFitScrewCandidate = Nothing
            If Not TryBuildJoinPrzelotFitScrewCandidate(snap, rowDto, binding, m, cand) Then Continue For
            Dim reason As String = ""
            ' Every evaluated row is logged with its reason, whether it passes or not.
            Dim ok As Boolean = EvaluateJoinPrzelotFitScrewCandidate(requirements, cand, reason)
            JoinLog("PRZELOT FIT CANDIDATE | row=" & m.RowIndex.ToString() & " | fitted=" & cand.FittedLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | thread=" & cand.ThreadLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & " | " & reason)
            If ok Then passed.Add(cand)
        Next
        ' Shortest fitted length first, then shortest total, then the earlier row; Nothing when no
        ' row passed.
        Return passed.OrderBy(Function(x) x.FittedLengthMm).ThenBy(Function(x) x.TotalLengthMm).ThenBy(Function(x) x.Match.RowIndex).FirstOrDefault()
    End Function

#End Region

#Region "JOIN_STAGES_WKRET"

    ''' <summary>
    ''' WKRĘT: before side A is drilled, the depth reference picked by the user limits the screw
    ''' (max length) and the blind thread of side A (that length less the extra drill).
    ''' </summary>
    Private Function ExecuteJoinWkretPreSideAResolution(ctx As RoboHoleExecutionContext) As Boolean
        ' Both values are written into the request for the side-A stage that follows.
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        Dim maxLengthMm As Double = ResolveJoinWkretReferenceMaxLengthMm(ctx)
        ' Clamped at 0, so a missing or negative reference stores 0 rather than a negative limit.
        ctx.Req.WkretResolvedFastenerMaxLengthMm = Math.Max(0.0, maxLengthMm)
        ' Hole depth = max length less the policy's extra drill, e.g. 20 − d, and never below 0.
        ctx.Req.WkretResolvedHoleDepthMm = Math.Max(0.0, maxLengthMm - RoboHoleLimitPolicy.ThreadBlindExtraDrillMm)
        JoinLog("ExecuteJoinWkretPreSideAResolution | maxLenMm=" & ctx.Req.WkretResolvedFastenerMaxLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
                " | holeDepthMm=" & ctx.Req.WkretResolvedHoleDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
        Return True
    End Function

    ''' <summary>
    ''' WKRĘT: one screw (e.g. a set screw) of the requested thread and length into every hole of
    ''' the active session.
    ''' </summary>
    Private Function ExecuteJoinWkretDirectInsert(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        Dim binding As FastenerBindingRow = ResolveJoinWkretSelectedBinding(ctx)
        Dim thread As String = ResolveJoinRequestedWkretThreadDesignation(ctx)
        Dim lengthMm As Double = ResolveJoinRequestedWkretLengthMm(ctx)
        ' One catalogue row is resolved for the whole session, so every hole gets the same screw
        ' and length.
        Dim screw As RoboJoinResolvedFastener = BuildJoinSelectedResolvedByPrimary(binding, thread, lengthMm, RoboJoinInsertConnectionType.ScrewSocket,
                                                                                     "JOIN_WKRET_RESOLVED_SELECTED_ROW", "WKRET RESOLUTION")
        If screw Is Nothing Then
            MsgBox("WKRĘT: nie znaleziono wkrętu " & thread & " o długości >= " & lengthMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm.",
                   MsgBoxStyle.Exclamation, "WKRĘT")
            Return False
        End If
        Dim plans As New List(Of RoboJoinInsertPlan)()
        ' Uses the context's active session, the one ExecuteJoinModeSelectActiveSession stored.
        For Each sh In ResolveActiveJoinSourceSession(ctx)
            If sh Is Nothing Then Continue For
            Dim p As New RoboJoinInsertPlan() With {
                .SourceSessionHole = sh, .FastenerKind = RoboJoinInsertFastenerKind.Screw, .ConnectionType = RoboJoinInsertConnectionType.ScrewSocket,
                .GeometryFlavor = sh.GeometryFlavor, .FilePath = screw.PurchasedFilePath, .ThreadDesignation = thread, .LengthMm = screw.CatalogLengthMm,
                .InsertRefEdge = sh.InsertRefEdge, .SeatFace = sh.SeatFace, .PrimaryIMateName = screw.PrimaryIMateName,
                .SecondaryIMateName = screw.SecondaryIMateName, .DebugName = "JOIN_WKRET_" & sh.DebugName, .LiveLogicalSide = sh.LogicalSide}
            ' The diameter is parsed from the requested thread. Plans that fail IsValid are
            ' dropped without a message.
            p.DiameterMm = TryParseMetricNominalMm(thread)
            If p.IsValid() Then plans.Add(p)
        Next
        ShowJoinInsertPlanDiagnostics(plans, "WKRET_DIRECT_INSERT")
        ' An empty list, whether from an empty session or all plans failing IsValid, stops the run
        ' with a warning.
        If plans.Count = 0 Then
            MsgBox("WKRĘT: nie udało się zbudować InsertPlan.", MsgBoxStyle.Exclamation, "WKRĘT")
            Return False
        End If
        Return ExecuteJoinInsertPlans(ctx, plans)
    End Function

#End Region

End Class
