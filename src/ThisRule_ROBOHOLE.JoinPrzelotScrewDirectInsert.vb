' Selects and places the parts for a PRZELOT join by direct insertion: a nut, optional washers on
' the head and nut sides, a screw long enough for that stack, and optional dowels.
' ExecuteJoinPrzelotDirectInsert drives the flow. It resolves the nut and washers first so their
' axial heights can feed the minimum screw length, then picks the shortest adequate screw from the
' family snapshot, builds insert plans for each part and runs them as one list. The screw goes
' through three steps: a base without a length, snapshot candidates filtered by normalized thread,
' then selection by length and resolution of the purchased file. Every step reads the main and
' dowel pair lists held on the class, and any failure returns Nothing or False, often after a
' message box.
Imports System.Globalization
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Builds a screw descriptor from the selected binding with no length chosen yet: binding
    ''' fields, the normalized primary size, the resolved content family and the iMate names.
    ''' CatalogLengthMm stays 0 and CatalogMatch stays Nothing until
    ''' BuildJoinPrzelotSelectedResolvedScrewForMinLength picks a row. Each failed precondition is
    ''' logged and returns Nothing, so callers only need to test the result for Nothing.
    ''' </summary>
    Private Function BuildJoinPrzelotResolvedScrewBase(ByVal ctx As RoboHoleExecutionContext) As RoboJoinResolvedFastener
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("BuildJoinPrzelotResolvedScrewBase | ctx/req = Nothing")
            Return Nothing
        End If

        ' A screw is only resolved for main pairs, so an empty or missing list stops resolution
        ' here.
        If _joinPrzelotResolvedMainPairs Is Nothing OrElse _joinPrzelotResolvedMainPairs.Count = 0 Then
            JoinLog("BuildJoinPrzelotResolvedScrewBase | main pairs empty")
            Return Nothing
        End If

        Dim screwBinding As FastenerBindingRow = ResolveJoinPrzelotSelectedScrewBinding(ctx)
        If screwBinding Is Nothing Then
            JoinLog("BuildJoinPrzelotResolvedScrewBase | binding = Nothing")
            Return Nothing
        End If

        ' The snapshot is only checked for usability here. BuildJoinPrzelotScrewSnapshotCandidates
        ' fetches it again for the same binding and reads its rows.
        Dim snapshot As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(screwBinding)
        If Not IsJoinFamilySnapshotUsable(snapshot) Then
            JoinLog("BuildJoinPrzelotResolvedScrewBase | snapshot unusable")
            Return Nothing
        End If

        Dim requestedThreadDesignation As String = ResolveJoinPrzelotRepresentativeScrewSizeText()
        If String.IsNullOrWhiteSpace(requestedThreadDesignation) Then
            JoinLog("BuildJoinPrzelotResolvedScrewBase | requestedThreadDesignation empty")
            Return Nothing
        End If

        ' The thread text is normalized with the binding's own rules. This gives the same form as
        ' each snapshot row's PrimaryNormalized, which the candidate filter compares ignoring
        ' case.
        Dim requestedPrimaryNormalized As String = _
            NormalizeJoinCatalogPrimaryRawForBinding(screwBinding, requestedThreadDesignation)

        If String.IsNullOrWhiteSpace(requestedPrimaryNormalized) Then
            JoinLog("BuildJoinPrzelotResolvedScrewBase | requestedPrimaryNormalized empty | thread=" & requestedThreadDesignation)
            Return Nothing
        End If

        ' The content family must resolve now, although no length is known yet, so a broken
        ' binding fails before any candidate work.
        Dim resolvedFamily As ContentFamily = ResolveJoinContentFamilyForBinding(screwBinding)
        If resolvedFamily Is Nothing Then
            JoinLog("BuildJoinPrzelotResolvedScrewBase | ResolveJoinContentFamilyForBinding = Nothing")
            Return Nothing
        End If

        Dim resolved As New RoboJoinResolvedFastener()

        resolved.Binding = screwBinding
        resolved.ConnectionType = RoboJoinInsertConnectionType.ScrewSocket
        resolved.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry

        ' If(x, "") replaces a missing binding field with an empty string before Trim, so absent
        ' fields become "" instead of raising an exception.
        resolved.BindingDisplayName = If(screwBinding.DisplayName, "").Trim()
        resolved.BindingKind = If(screwBinding.Kind, "").Trim()

        resolved.FamilyDisplayName = If(screwBinding.FamilyDisplayName, "").Trim()
        resolved.FamilyFullPath = If(screwBinding.FamilyFullPath, "").Trim()
        resolved.FamilyInternalName = If(screwBinding.FamilyInternalName, "").Trim()
        resolved.FamilyContentIdentifier = If(screwBinding.FamilyContentIdentifier, "").Trim()

        resolved.PrimaryColumnName = If(screwBinding.PrimaryColumnName, "").Trim()
        resolved.LengthColumnName = If(screwBinding.LengthColumnName, "").Trim()
        resolved.PrimaryNormalized = requestedPrimaryNormalized
        ' These are the placeholders that mark a base without a length. The min-length selection
        ' overwrites both once a catalog row is chosen.
        resolved.CatalogLengthMm = 0.0
        resolved.CatalogMatch = Nothing

        ' The binding's insert iMate becomes the primary name and its seat iMate the secondary
        ' name.
        resolved.PrimaryIMateName = If(screwBinding.InsertiMateName, "").Trim()
        resolved.SecondaryIMateName = If(screwBinding.SeatiMateName, "").Trim()

        resolved.DebugName = "JOIN_PRZELOT_SCREW_RESOLVED_SELECTED_ROW"

        resolved.ResolvedFamily = resolvedFamily
        ' HasResolvedFamily is set only on this path, after the Nothing check on resolvedFamily
        ' has passed.
        resolved.HasResolvedFamily = True

        ' Reading names from the content family is wrapped so that a failed property read leaves
        ' the name empty instead of aborting the build.
        Try
            resolved.ResolvedFamilyDisplayName = If(resolvedFamily.DisplayName, "").Trim()
        Catch
            resolved.ResolvedFamilyDisplayName = ""
        End Try

        Try
            resolved.ResolvedFamilyInternalName = If(resolvedFamily.InternalName, "").Trim()
        Catch
            resolved.ResolvedFamilyInternalName = ""
        End Try

        JoinLog( _
            "BuildJoinPrzelotResolvedScrewBase | OK" & _
            " | binding=" & screwBinding.DisplayName & _
            " | primaryNorm=" & requestedPrimaryNormalized)

        Return resolved
    End Function

    ''' <summary>
    ''' Turns every snapshot row into a catalog match through the binding and keeps rows with a
    ''' positive length whose normalized primary equals the base's, ignoring case. The result is
    ''' sorted by length, then by row index, and is never Nothing. Example for base M8: rows (M8, 20
    ''' mm, row 3), (M10, 20, row 4), (M8, 16, row 5), (M8, 20, row 1) give 16/5, 20/1, 20/3.
    ''' </summary>
    Private Function BuildJoinPrzelotScrewSnapshotCandidates(ByVal baseResolved As RoboJoinResolvedFastener) As List(Of RoboJoinCatalogMatch)
        Dim result As New List(Of RoboJoinCatalogMatch)

        If baseResolved Is Nothing Then Return result
        If baseResolved.Binding Is Nothing Then Return result
        ' Without a normalized primary no row could match, so the empty list is returned at once.
        If String.IsNullOrWhiteSpace(If(baseResolved.PrimaryNormalized, "").Trim()) Then Return result

        Dim snapshotDto As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(baseResolved.Binding)
        If Not IsJoinFamilySnapshotUsable(snapshotDto) Then
            JoinLog("BuildJoinPrzelotScrewSnapshotCandidates | snapshot unusable")
            Return result
        End If

        For Each rowDto As FastenerFamilyRowSnapshotDto In snapshotDto.Rows
            ' Null rows, rows that fail to convert and rows with no usable length are skipped
            ' silently. Only the final empty list is reported to the user, by the caller.
            If rowDto Is Nothing Then Continue For

            Dim item As RoboJoinCatalogMatch = _
                BuildJoinCatalogMatchFromSnapshotRowForBinding(rowDto, baseResolved.Binding)

            If item Is Nothing Then Continue For
            ' A length of zero or less cannot satisfy any minimum, so such rows are left out of
            ' the selection.
            If item.LengthMm <= 0 Then Continue For
            If Not String.Equals(If(item.PrimaryNormalized, ""), If(baseResolved.PrimaryNormalized, ""), StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            result.Add(item)
        Next

        ' Sorting by length makes FirstOrDefault in the selection return the shortest adequate
        ' screw. The row index breaks ties, so equal lengths always resolve to the lower row.
        result = result _
            .OrderBy(Function(x) x.LengthMm) _
            .ThenBy(Function(x) x.RowIndex) _
            .ToList()

        Return result
    End Function

    ''' <summary>
    ''' Chooses the shortest snapshot screw whose length is at least the required minimum, then
    ''' resolves its purchased file. Example: candidates 30, 35 and 40 mm with a minimum of 33.5
    ''' select 35. A minimum of 45 selects nothing and shows a message naming 40 mm as the longest
    ''' available. A non-positive minimum is rejected before any lookup.
    ''' </summary>
    Private Function BuildJoinPrzelotSelectedResolvedScrewForMinLength(ByVal ctx As RoboHoleExecutionContext, _
                                                                      ByVal minRequiredLengthMm As Double) As RoboJoinResolvedFastener
        If minRequiredLengthMm <= 0.0 Then
            JoinLog("BuildJoinPrzelotSelectedResolvedScrewForMinLength | FAIL | minRequiredLengthMm <= 0")
            Return Nothing
        End If

        Dim baseResolved As RoboJoinResolvedFastener = BuildJoinPrzelotResolvedScrewBase(ctx)
        If baseResolved Is Nothing Then
            JoinLog("BuildJoinPrzelotSelectedResolvedScrewForMinLength | FAIL | base resolved = Nothing")
            Return Nothing
        End If

        Dim candidates As List(Of RoboJoinCatalogMatch) = BuildJoinPrzelotScrewSnapshotCandidates(baseResolved)
        If candidates Is Nothing OrElse candidates.Count = 0 Then
            ' This message covers both a missing snapshot and a snapshot with no row for the
            ' requested thread, since both leave the list empty.
            MsgBox("PRZELOT: nie znaleziono żadnych kandydatów śruby w snapshotcie dla wybranego gwintu.", _
                   MsgBoxStyle.Exclamation, "PRZELOT")

            JoinLog( _
                "BuildJoinPrzelotSelectedResolvedScrewForMinLength | FAIL | candidates empty" & _
                " | primaryNorm=" & baseResolved.PrimaryNormalized)
            Return Nothing
        End If

        ' maxLength is only used to report the longest available variant when no candidate is long
        ' enough.
        Dim maxLength As Double = candidates.Max(Function(x) x.LengthMm)
        Dim selected As RoboJoinCatalogMatch = _
            candidates.FirstOrDefault(Function(x) x.LengthMm >= minRequiredLengthMm)

        If selected Is Nothing Then
            selected = candidates.FirstOrDefault(Function(x) x.LengthMm > 0.0 AndAlso x.LengthMm >= minRequiredLengthMm)
        End If

        JoinLogSep("PRZELOT SCREW RESOLUTION (MIN)")
        JoinLog( _
            "Binding=" & baseResolved.BindingDisplayName & _
            " | PrimaryNorm=" & baseResolved.PrimaryNormalized & _
            " | RequiredMinMm=" & minRequiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & _
            " | Candidates=" & candidates.Count.ToString(CultureInfo.InvariantCulture) & _
            " | SelectedRow=" & If(selected Is Nothing, "-", selected.RowIndex.ToString(CultureInfo.InvariantCulture)) & _
            " | SelectedLenMm=" & If(selected Is Nothing, "-", selected.LengthMm.ToString("0.###", CultureInfo.InvariantCulture)))

        ' Failing the minimum length is shown to the user with the required and the longest
        ' lengths before returning Nothing.
        If selected Is Nothing Then
            MsgBox( _
                "PRZELOT: nie znaleziono śruby spełniającej minimalną długość." & vbCrLf & _
                "Wymagane minimum: " & minRequiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm" & vbCrLf & _
                "Najdłuższy dostępny wariant: " & maxLength.ToString("0.###", CultureInfo.InvariantCulture) & " mm", _
                MsgBoxStyle.Exclamation, _
                "PRZELOT")

            JoinLog( _
                "BuildJoinPrzelotSelectedResolvedScrewForMinLength | FAIL" & _
                " | requiredMin=" & minRequiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & _
                " | maxAvailable=" & maxLength.ToString("0.###", CultureInfo.InvariantCulture))
            Return Nothing
        End If

        ' The base receives a clone of the chosen match from CloneJoinCatalogMatch rather than the
        ' candidate instance, along with its length as CatalogLengthMm.
        baseResolved.CatalogMatch = CloneJoinCatalogMatch(selected)
        baseResolved.CatalogLengthMm = selected.LengthMm
        ' Both file fields are cleared before EnsureJoinPurchasedFileForResolvedFastener resolves
        ' the purchased file for the selected row. A failure there discards the whole screw.
        baseResolved.MemberFileName = ""
        baseResolved.PurchasedFilePath = ""

        If Not EnsureJoinPurchasedFileForResolvedFastener(baseResolved) Then
            JoinLog("BuildJoinPrzelotSelectedResolvedScrewForMinLength | FAIL | purchased file resolution failed")
            Return Nothing
        End If

        JoinLog( _
            "BuildJoinPrzelotSelectedResolvedScrewForMinLength | OK" & _
            " | requiredMin=" & minRequiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & _
            " | selectedRow=" & selected.RowIndex.ToString(CultureInfo.InvariantCulture) & _
            " | selectedLen=" & selected.LengthMm.ToString("0.###", CultureInfo.InvariantCulture) & _
            " | file=" & baseResolved.PurchasedFilePath)

        Return baseResolved
    End Function

    ''' <summary>
    ''' Runs the whole PRZELOT insert. The nut and washers are resolved first, because their axial
    ''' heights (KOH and SD) set the minimum screw length; the screw and dowels follow. Plans are
    ''' built for each part and passed to ExecuteJoinPrzelotInsertPlansLocal, whose result is
    ''' returned. Each failure returns False, usually after a message box.
    ''' </summary>
    Private Function ExecuteJoinPrzelotDirectInsert(ByVal ctx As RoboHoleExecutionContext) As Boolean
        JoinLogSep("PRZELOT DIRECT INSERT START")

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("PRZELOT DIRECT INSERT | FAIL | ctx/req = Nothing")
            Return False
        End If

        Dim hasPrzelotMainPairs As Boolean = _
            (_joinPrzelotResolvedMainPairs IsNot Nothing AndAlso _joinPrzelotResolvedMainPairs.Count > 0)
        Dim hasPrzelotDowelPairs As Boolean = _
            (_joinPrzelotResolvedDowelPairs IsNot Nothing AndAlso _joinPrzelotResolvedDowelPairs.Count > 0)

        ' With no main pairs, the only path left is the dowel-only insert, and it needs both
        ' permission from the context and dowel pairs. Otherwise the insert fails.
        If Not hasPrzelotMainPairs Then
            If IsProjectionInsertPrzelotDowelOnlyAllowed(ctx) AndAlso hasPrzelotDowelPairs Then
                Return ExecuteJoinPrzelotDowelOnlyDirectInsert(ctx)
            End If

            JoinLog("PRZELOT DIRECT INSERT | FAIL | main pairs = 0")
            Return False
        End If

        ' Washers are optional. They count as selected only when the display name is non-blank,
        ' and a washer that is selected but cannot be built aborts the insert. A countersunk head
        ' (existing countersinks) takes no head washer, as the STOŻEK socket takes none.
        Dim hasHeadWasherSelection As Boolean = _
            Not String.IsNullOrWhiteSpace(If(ctx.Req.JoinSelectedHeadWasherBindingDisplayName, "").Trim()) AndAlso _
            ctx.Req.ProjectionInsertPrzelotDetectedHeadType <> RoboHoleHeadType.STOZEK
        Dim hasNutWasherSelection As Boolean = _
            Not String.IsNullOrWhiteSpace(If(ctx.Req.JoinSelectedNutWasherBindingDisplayName, "").Trim())

        ' The nut is resolved before the screw because its height, read as KOH in the next step,
        ' feeds the screw's required minimum length.
        Dim selectedNut As RoboJoinResolvedFastener = BuildJoinPrzelotSelectedResolvedNut(ctx)
        If selectedNut Is Nothing Then
            MsgBox("PRZELOT: nie udało się przygotować konkretnego membera nakrętki." & vbCrLf & _
                   "Sprawdź binding nakrętki i snapshot rodziny.", _
                   MsgBoxStyle.Exclamation, "PRZELOT")
            Return False
        End If

        If Not EnsureJoinPrzelotResolvedNutKoh(selectedNut) Then
            MsgBox("PRZELOT: nie udało się odczytać KOH dla wybranej nakrętki.", _
                   MsgBoxStyle.Exclamation, "PRZELOT")
            Return False
        End If

        Dim selectedHeadWasher As RoboJoinResolvedFastener = Nothing
        ' A washer selected but unresolved, or with an SD that cannot be read, aborts the whole
        ' insert instead of silently dropping the washer.
        If hasHeadWasherSelection Then
            selectedHeadWasher = BuildJoinPrzelotSelectedResolvedHeadWasher(ctx)
            If selectedHeadWasher Is Nothing Then
                MsgBox("PRZELOT: nie udało się przygotować konkretnego membera podkładki od strony łba.", _
                       MsgBoxStyle.Exclamation, "PRZELOT")
                Return False
            End If

            If Not EnsureJoinPrzelotResolvedWasherStack(selectedHeadWasher, "HEAD") Then
                MsgBox("PRZELOT: nie udało się odczytać SD dla podkładki od strony łba.", _
                       MsgBoxStyle.Exclamation, "PRZELOT")
                Return False
            End If
        End If

        Dim selectedNutWasher As RoboJoinResolvedFastener = Nothing
        If hasNutWasherSelection Then
            selectedNutWasher = BuildJoinPrzelotSelectedResolvedNutWasher(ctx)
            If selectedNutWasher Is Nothing Then
                MsgBox("PRZELOT: nie udało się przygotować konkretnego membera podkładki od strony nakrętki.", _
                       MsgBoxStyle.Exclamation, "PRZELOT")
                Return False
            End If

            If Not EnsureJoinPrzelotResolvedWasherStack(selectedNutWasher, "NUT") Then
                MsgBox("PRZELOT: nie udało się odczytać SD dla podkładki od strony nakrętki.", _
                       MsgBoxStyle.Exclamation, "PRZELOT")
                Return False
            End If
        End If

        ' A missing washer counts as 0, and Math.Max clamps negative stack values to 0. Example:
        ' nut KOH 8, head washer SD 1.6 and no nut washer pass 8, 1.6 and 0 to the length
        ' calculation.
        Dim headWasherStackMm As Double = If(selectedHeadWasher Is Nothing, 0.0, Math.Max(0.0, selectedHeadWasher.AxialStackMm))
        Dim nutWasherStackMm As Double = If(selectedNutWasher Is Nothing, 0.0, Math.Max(0.0, selectedNutWasher.AxialStackMm))

        Dim requiredMinScrewLenMm As Double = _
            BuildJoinPrzelotRequiredMainScrewMinLengthMm( _
                selectedNut.AxialStackMm, _
                headWasherStackMm, _
                nutWasherStackMm)

        ' A non-positive minimum is treated as a failed calculation, matching the rejection of
        ' such values in the min-length selection.
        If requiredMinScrewLenMm <= 0.0 Then
            MsgBox("PRZELOT: nie udało się policzyć minimalnej długości śruby.", _
                   MsgBoxStyle.Exclamation, "PRZELOT")
            Return False
        End If

        JoinLog( _
            "PRZELOT DIRECT INSERT | requiredMinScrewLenMm=" & _
            requiredMinScrewLenMm.ToString("0.###", CultureInfo.InvariantCulture))

        ' The screw is chosen only now, once the full stack height is known. It goes through the
        ' base resolution again with this minimum.
        Dim selectedScrew As RoboJoinResolvedFastener = _
            BuildJoinPrzelotSelectedResolvedScrewForMinLength(ctx, requiredMinScrewLenMm)

        If selectedScrew Is Nothing Then
            MsgBox("PRZELOT: nie udało się przygotować konkretnego membera śruby spełniającej wymaganą długość." & vbCrLf & _
                   "Sprawdź binding śruby i snapshot rodziny.", _
                   MsgBoxStyle.Exclamation, "PRZELOT")
            Return False
        End If

        ' selectedDowel stays Nothing and dowelInsertPlans stays an empty list when no dowel is
        ' selected, so the later AddRange and logging still work.
        Dim selectedDowel As RoboJoinResolvedFastener = Nothing
        Dim dowelInsertPlans As New List(Of RoboJoinInsertPlan)()

        ' Dowel plans are built before the screw plans but are appended last to allPlans. With no
        ' dowel binding (KOŁKI off) the dowel pairs take no dowel.
        If _joinPrzelotResolvedDowelPairs IsNot Nothing AndAlso _joinPrzelotResolvedDowelPairs.Count > 0 AndAlso
           Not String.IsNullOrWhiteSpace(ctx.Req.JoinSelectedDowelBindingDisplayName) Then
            selectedDowel = BuildJoinPrzelotSelectedResolvedDowel(ctx)

            If selectedDowel Is Nothing Then
                MsgBox("PRZELOT: nie udało się przygotować konkretnego membera kołka." & vbCrLf & _
                       "Sprawdź binding kołka i snapshot rodziny.", _
                       MsgBoxStyle.Exclamation, "PRZELOT")
                Return False
            End If

            ' A selected dowel that yields no plans aborts the insert, just like an unresolved
            ' dowel.
            dowelInsertPlans = BuildJoinPrzelotDowelDirectInsertPlans(ctx, selectedDowel)

            If dowelInsertPlans Is Nothing OrElse dowelInsertPlans.Count = 0 Then
                MsgBox("PRZELOT: nie udało się zbudować InsertPlan dla kołków.", _
                       MsgBoxStyle.Exclamation, "PRZELOT")
                Return False
            End If
        End If

        Dim headWasherInsertPlans As New List(Of RoboJoinInsertPlan)()
        If selectedHeadWasher IsNot Nothing Then
            headWasherInsertPlans = BuildJoinPrzelotHeadWasherDirectInsertPlans(ctx, selectedHeadWasher)

            If headWasherInsertPlans Is Nothing OrElse headWasherInsertPlans.Count = 0 Then
                MsgBox("PRZELOT: nie udało się zbudować InsertPlan dla podkładki od strony łba.", _
                       MsgBoxStyle.Exclamation, "PRZELOT")
                Return False
            End If
        End If

        ' The head-side washer height (0 without a washer) goes to the screw plan builder,
        ' mirroring the nut-side height passed to the nut plan builder below.
        Dim screwInsertPlans As List(Of RoboJoinInsertPlan) = _
            BuildJoinPrzelotDirectInsertPlans(ctx, selectedScrew, headWasherStackMm)

        If screwInsertPlans Is Nothing OrElse screwInsertPlans.Count = 0 Then
            MsgBox("PRZELOT: nie udało się zbudować InsertPlan dla śruby.", _
                   MsgBoxStyle.Exclamation, "PRZELOT")
            Return False
        End If

        Dim nutWasherInsertPlans As New List(Of RoboJoinInsertPlan)()
        If selectedNutWasher IsNot Nothing Then
            nutWasherInsertPlans = BuildJoinPrzelotNutWasherDirectInsertPlans(ctx, selectedNutWasher)

            If nutWasherInsertPlans Is Nothing OrElse nutWasherInsertPlans.Count = 0 Then
                MsgBox("PRZELOT: nie udało się zbudować InsertPlan dla podkładki od strony nakrętki.", _
                       MsgBoxStyle.Exclamation, "PRZELOT")
                Return False
            End If
        End If

        Dim nutInsertPlans As List(Of RoboJoinInsertPlan) = _
            BuildJoinPrzelotDirectInsertNutPlans(ctx, selectedNut, nutWasherStackMm)

        If nutInsertPlans Is Nothing OrElse nutInsertPlans.Count = 0 Then
            MsgBox("PRZELOT: nie udało się zbudować InsertPlan dla nakrętki.", _
                   MsgBoxStyle.Exclamation, "PRZELOT")
            Return False
        End If

        ' The list is assembled in a fixed order: head washers, screws, nut washers, nuts, then
        ' dowels. ExecuteJoinPrzelotInsertPlansLocal receives it in that order.
        Dim allPlans As New List(Of RoboJoinInsertPlan)()

        If headWasherInsertPlans IsNot Nothing Then
            allPlans.AddRange(headWasherInsertPlans)
        End If

        If screwInsertPlans IsNot Nothing Then
            allPlans.AddRange(screwInsertPlans)
        End If

        If nutWasherInsertPlans IsNot Nothing Then
            allPlans.AddRange(nutWasherInsertPlans)
        End If

        If nutInsertPlans IsNot Nothing Then
            allPlans.AddRange(nutInsertPlans)
        End If

        If dowelInsertPlans IsNot Nothing Then
            allPlans.AddRange(dowelInsertPlans)
        End If

        JoinLog( _
            "PRZELOT DIRECT INSERT | counts" & _
            " | headWasher=" & If(headWasherInsertPlans Is Nothing, 0, headWasherInsertPlans.Count).ToString(CultureInfo.InvariantCulture) & _
            " | screw=" & If(screwInsertPlans Is Nothing, 0, screwInsertPlans.Count).ToString(CultureInfo.InvariantCulture) & _
            " | nutWasher=" & If(nutWasherInsertPlans Is Nothing, 0, nutWasherInsertPlans.Count).ToString(CultureInfo.InvariantCulture) & _
            " | nut=" & If(nutInsertPlans Is Nothing, 0, nutInsertPlans.Count).ToString(CultureInfo.InvariantCulture) & _
            " | dowel=" & If(dowelInsertPlans Is Nothing, 0, dowelInsertPlans.Count).ToString(CultureInfo.InvariantCulture))

        ' CatalogMatch is set on both the screw and the nut at this point, because their
        ' resolution steps would otherwise have returned Nothing and ended the method.
        JoinLog( _
            "PRZELOT DIRECT INSERT | selected screw" & _
            " | row=" & selectedScrew.CatalogMatch.RowIndex.ToString(CultureInfo.InvariantCulture) & _
            " | lenMm=" & selectedScrew.CatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & _
            " | file=" & selectedScrew.PurchasedFilePath)

        JoinLog( _
            "PRZELOT DIRECT INSERT | selected nut" & _
            " | row=" & selectedNut.CatalogMatch.RowIndex.ToString(CultureInfo.InvariantCulture) & _
            " | KOH=" & selectedNut.AxialStackMm.ToString("0.###", CultureInfo.InvariantCulture) & _
            " | file=" & selectedNut.PurchasedFilePath)

        If selectedHeadWasher Is Nothing Then
            JoinLog("PRZELOT DIRECT INSERT | selected head washer | none")
        Else
            JoinLog( _
                "PRZELOT DIRECT INSERT | selected head washer" & _
                " | row=" & selectedHeadWasher.CatalogMatch.RowIndex.ToString(CultureInfo.InvariantCulture) & _
                " | SD=" & selectedHeadWasher.AxialStackMm.ToString("0.###", CultureInfo.InvariantCulture) & _
                " | file=" & selectedHeadWasher.PurchasedFilePath)
        End If

        If selectedNutWasher Is Nothing Then
            JoinLog("PRZELOT DIRECT INSERT | selected nut washer | none")
        Else
            JoinLog( _
                "PRZELOT DIRECT INSERT | selected nut washer" & _
                " | row=" & selectedNutWasher.CatalogMatch.RowIndex.ToString(CultureInfo.InvariantCulture) & _
                " | SD=" & selectedNutWasher.AxialStackMm.ToString("0.###", CultureInfo.InvariantCulture) & _
                " | file=" & selectedNutWasher.PurchasedFilePath)
        End If

        If selectedDowel Is Nothing Then
            JoinLog("PRZELOT DIRECT INSERT | selected dowel | none")
        Else
            JoinLog( _
                "PRZELOT DIRECT INSERT | selected dowel" & _
                " | row=" & selectedDowel.CatalogMatch.RowIndex.ToString(CultureInfo.InvariantCulture) & _
                " | lenMm=" & selectedDowel.CatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & _
                " | file=" & selectedDowel.PurchasedFilePath)
        End If

        ' Diagnostics run on the combined list before the final empty-list check and before
        ' execution.
        ShowJoinInsertPlanDiagnostics(allPlans, "PRZELOT_DIRECT_INSERT")

        If allPlans Is Nothing OrElse allPlans.Count = 0 Then
            MsgBox("PRZELOT: nie udało się zbudować InsertPlan dla śruby / nakrętki / podkładek / kołków.", _
                   MsgBoxStyle.Exclamation, "PRZELOT")
            Return False
        End If

        Return ExecuteJoinPrzelotInsertPlansLocal(ctx, allPlans)
    End Function

    ''' <summary>
    ''' Decides which side of the joint a plan belongs to. The source session hole's side is used
    ''' when it differs from the enum's default value. Otherwise the plan's DebugName is searched
    ''' for markers: _NUT_ gives SideB, _SCREW_ or _DOWEL_ give SideA, and anything else returns
    ''' fallbackSide. Example: a DebugName containing "_NUT_" and no usable hole side gives SideB.
    ''' </summary>
    Private Function ResolveJoinPrzelotPlanLogicalSideLocal(ByVal plan As RoboJoinInsertPlan, _
                                                           ByVal fallbackSide As RoboJoinLogicalSide) _
                                                           As RoboJoinLogicalSide

        If plan IsNot Nothing AndAlso plan.SourceSessionHole IsNot Nothing Then
            Try
                ' A failed read of the hole's side is swallowed, so the method falls through to
                ' matching on the debug name.
                If plan.SourceSessionHole.LogicalSide <> Nothing Then
                    Return plan.SourceSessionHole.LogicalSide
                End If
            Catch
            End Try
        End If

        Dim dbg As String = ""
        ' If plan is Nothing, reading DebugName throws. The catch leaves dbg empty, so no marker
        ' matches and fallbackSide is returned.
        Try
            dbg = If(plan.DebugName, "")
        Catch
            dbg = ""
        End Try

        ' The checks run in this order, so a name containing both _NUT_ and _SCREW_ resolves to
        ' SideB.
        If dbg.IndexOf("_NUT_", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return RoboJoinLogicalSide.SideB
        End If

        If dbg.IndexOf("_SCREW_", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return RoboJoinLogicalSide.SideA
        End If

        If dbg.IndexOf("_DOWEL_", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return RoboJoinLogicalSide.SideA
        End If

        Return fallbackSide
    End Function

End Class
