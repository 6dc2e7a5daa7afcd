' Resolves manual mount points into thread-insert, direct-insert and fitted-screw data by turning
' text specs and measured edge diameters into metric nominal sizes and thread keys. For thread
' inserts, a carrier thread key is matched against the rows of the binding's family snapshot. An
' exact key wins, and a coarse-pitch key is used only as a fallback. The chosen row, the binding
' fields and the resolved content family are packed into a RoboJoinResolvedFastener, which
' BuildManualThreadInsertPlan turns into an insert plan. Edge diameters are snapped to fixed lists
' of standard nominals within a small tolerance, and ISO coarse pitches come from a lookup table.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor


    ''' <summary>
    ''' Runs a chain of checks in order: carrier text, then the binding, which must be of kind
    ''' Insert, then a usable snapshot, then a row match, then the content family, then the
    ''' purchased file. Any failing step logs its reason and returns Nothing, so callers only ever
    ''' get a fully populated result. The index parameter is not read here.
    ''' </summary>
    Private Function BuildManualThreadInsertResolved(item As RoboManualResolvedMount,
                                                      index As Integer) As RoboJoinResolvedFastener
        If item Is Nothing Then Return Nothing

        ' A null spec becomes an empty string, so blank or missing carrier text ends resolution
        ' before any catalog lookup.
        Dim carrierText As String = If(item.SpecText, "").Trim()
        If String.IsNullOrWhiteSpace(carrierText) Then Return Nothing

        Dim bindingRow As FastenerBindingRow = ResolveJoinBindingByDisplayName(item.BindingDisplayName)
        If bindingRow Is Nothing Then
            ManualInsertLog("MANUAL THREAD INSERT | binding not found | " & item.BindingDisplayName)
            Return Nothing
        End If

        ' Kind is compared trimmed and case-insensitively, and a null Kind counts as empty. Only
        ' an "insert" binding, in any casing, goes past this point.
        If Not String.Equals(If(bindingRow.Kind, "").Trim(), "Insert", StringComparison.OrdinalIgnoreCase) Then
            ManualInsertLog("MANUAL THREAD INSERT | binding is not Insert | kind=" & bindingRow.Kind)
            Return Nothing
        End If

        Dim snapshot As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(bindingRow)
        If Not IsJoinFamilySnapshotUsable(snapshot) Then
            ManualInsertLog("MANUAL THREAD INSERT | snapshot unusable")
            Return Nothing
        End If

        ' Example: " m8 × 1,25 " normalizes to "M8X1.25". Row carriers go through the same
        ' normalization below, so both sides compare in one form.
        Dim requestedCarrierKey As String = NormalizeManualThreadInsertThreadKey(carrierText)
        If String.IsNullOrWhiteSpace(requestedCarrierKey) Then
            ManualInsertLog("MANUAL THREAD INSERT | requestedCarrierKey empty | carrier=" & carrierText)
            Return Nothing
        End If

        ' Example: carrier "M8" gives requested key "M8" and coarse key "M8X1.25", so rows that
        ' list "M8X1.25" can act as a fallback. Carrier "M8X1" already has a pitch, so its coarse
        ' key equals the requested key and the fallback stays off. An unknown size gives an empty
        ' coarse key, which also disables the fallback.
        Dim coarseCarrierKey As String = ResolveManualThreadInsertCoarseThreadKey(carrierText)
        Dim allowCoarseFallback As Boolean =
            Not String.IsNullOrWhiteSpace(coarseCarrierKey) AndAlso
            Not String.Equals(coarseCarrierKey, requestedCarrierKey, StringComparison.OrdinalIgnoreCase)

        Dim exactMatches As New List(Of RoboJoinCatalogMatch)
        Dim coarseMatches As New List(Of RoboJoinCatalogMatch)
        Dim fallbackCarriers As New List(Of String)
        Dim sampleCarriers As New List(Of String)

        ' Rows whose carrier thread cannot be read, or that normalize to empty, are skipped before
        ' any sampling or matching.
        For Each rowDto As FastenerFamilyRowSnapshotDto In snapshot.Rows
            If rowDto Is Nothing Then Continue For

            Dim rawCarrierFromRow As String = ""
            If Not TryResolveJoinThreadInsertCarrierThreadFromSnapshotRow(rowDto, rawCarrierFromRow) Then Continue For

            Dim rowCarrierKey As String = NormalizeManualThreadInsertThreadKey(rawCarrierFromRow)
            If String.IsNullOrWhiteSpace(rowCarrierKey) Then Continue For

            ' Only the first 12 readable rows are sampled, in the form "row:raw=>key", and this is
            ' used only for the summary log.
            If sampleCarriers.Count < 12 Then
                sampleCarriers.Add(rowDto.RowIndex.ToString() & ":" & rawCarrierFromRow & "=>" & rowCarrierKey)
            End If

            Dim isExactMatch As Boolean =
                String.Equals(rowCarrierKey, requestedCarrierKey, StringComparison.OrdinalIgnoreCase)

            ' Exact and coarse are exclusive for a row, so no row lands in both lists.
            Dim isCoarseMatch As Boolean =
                Not isExactMatch AndAlso
                allowCoarseFallback AndAlso
                String.Equals(rowCarrierKey, coarseCarrierKey, StringComparison.OrdinalIgnoreCase)

            If Not isExactMatch AndAlso Not isCoarseMatch Then Continue For

            ' A row can match on carrier thread and still be dropped when the catalog match cannot
            ' be built. That case is logged with the row index.
            Dim match As RoboJoinCatalogMatch = BuildJoinCatalogMatchFromSnapshotRowForInsertBinding(rowDto, bindingRow)
            If match Is Nothing Then
                ManualInsertLog("MANUAL THREAD INSERT | row carrier matched but catalog match failed | row=" & rowDto.RowIndex.ToString() & " | carrier=" & rawCarrierFromRow)
                Continue For
            End If

            If isExactMatch Then
                exactMatches.Add(match)
            Else
                coarseMatches.Add(match)
                ' Distinct coarse keys are collected case-insensitively, only for the summary log.
                If Not fallbackCarriers.Any(Function(x) String.Equals(x, rowCarrierKey, StringComparison.OrdinalIgnoreCase)) Then
                    fallbackCarriers.Add(rowCarrierKey)
                End If
            End If
        Next

        ' Exact matches always take priority. Coarse matches are considered only when no exact
        ' match survives, and both lists are ordered by RowIndex before selection.
        Dim sortedMatches As List(Of RoboJoinCatalogMatch) =
            exactMatches _
                .Where(Function(x) x IsNot Nothing) _
                .OrderBy(Function(x) x.RowIndex) _
                .ToList()

        Dim matchMode As String = "EXACT"

        If sortedMatches.Count = 0 Then
            coarseMatches =
                coarseMatches _
                    .Where(Function(x) x IsNot Nothing) _
                    .OrderBy(Function(x) x.RowIndex) _
                    .ToList()
            If coarseMatches.Count > 0 Then
                sortedMatches = coarseMatches
                matchMode = "COARSE_FALLBACK"
            End If
        End If

        ' The selection rule lives in SelectBestJoinThreadInsertCatalogMatch. The list may be
        ' empty here, and a Nothing result is handled after the summary log.
        Dim selected As RoboJoinCatalogMatch = SelectBestJoinThreadInsertCatalogMatch(sortedMatches)

        ' The summary is written before the Nothing check, so a failed lookup still records the
        ' keys, the match mode and the sampled row carriers.
        ManualInsertLog(
            "MANUAL THREAD INSERT | " &
            "binding=" & bindingRow.DisplayName &
            " | requestedCarrier=" & carrierText &
            " | carrierKey=" & requestedCarrierKey &
            " | coarseKey=" & coarseCarrierKey &
            " | allowCoarseFallback=" & allowCoarseFallback.ToString() &
            " | matchMode=" & matchMode &
            " | candidates=" & sortedMatches.Count.ToString() &
            " | selectedRow=" & If(selected Is Nothing, "-", selected.RowIndex.ToString()) &
            " | fallbackCarriers=[" & String.Join("; ", fallbackCarriers) & "]" &
            " | sampleCarriers=[" & String.Join("; ", sampleCarriers) & "]")

        If selected Is Nothing Then
            ManualInsertLog(
            "MANUAL THREAD INSERT | no row for carrier thread" &
            " | availableCols=[" & BuildJoinThreadInsertAvailableColumnsSummary(snapshot) & "]")
            Return Nothing
        End If

        ' Binding strings are copied trimmed, with null mapped to empty, so later code can read
        ' them without null checks.
        Dim resolved As New RoboJoinResolvedFastener()
        resolved.Binding = bindingRow
        resolved.ConnectionType = RoboJoinInsertConnectionType.Dowel
        resolved.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry

        resolved.BindingDisplayName = If(bindingRow.DisplayName, "").Trim()
        resolved.BindingKind = If(bindingRow.Kind, "").Trim()
        resolved.FamilyDisplayName = If(bindingRow.FamilyDisplayName, "").Trim()
        resolved.FamilyFullPath = If(bindingRow.FamilyFullPath, "").Trim()
        resolved.FamilyInternalName = If(bindingRow.FamilyInternalName, "").Trim()
        resolved.FamilyContentIdentifier = If(bindingRow.FamilyContentIdentifier, "").Trim()
        resolved.PrimaryColumnName = If(bindingRow.PrimaryColumnName, "").Trim()
        resolved.LengthColumnName = If(bindingRow.LengthColumnName, "").Trim()

        resolved.CatalogMatch = selected
        resolved.PrimaryNormalized = If(selected.PrimaryNormalized, "").Trim()
        ' The catalog length is floored at 0.001 mm. A zero or negative row length therefore
        ' becomes 0.001 and not a non-positive value.
        resolved.CatalogLengthMm = Math.Max(0.001, selected.LengthMm)
        resolved.PrimaryIMateName = If(bindingRow.InsertiMateName, "").Trim()
        resolved.SecondaryIMateName = If(bindingRow.SeatiMateName, "").Trim()
        ' In fallback mode the debug name carries the coarse key that actually matched, for
        ' example MANUAL_THREAD_INSERT_CARRIER_M8X1.25, with ':', '/' and '\' replaced by '_'.
        Dim effectiveCarrierKey As String =
            If(matchMode = "COARSE_FALLBACK",
               coarseCarrierKey,
               requestedCarrierKey)

        resolved.DebugName =
            "MANUAL_THREAD_INSERT_CARRIER_" &
            If(effectiveCarrierKey, "").Replace(":", "_").Replace("/", "_").Replace("\", "_")

        ' A matched catalog row is still rejected when its content family cannot be resolved for
        ' the binding.
        Dim family As ContentFamily = ResolveJoinContentFamilyForBinding(bindingRow)
        If family Is Nothing Then
            ManualInsertLog("MANUAL THREAD INSERT | ResolveJoinContentFamilyForBinding = Nothing")
            Return Nothing
        End If

        resolved.ResolvedFamily = family
        resolved.HasResolvedFamily = True

        ' The family name reads are guarded separately, so a getter that throws leaves an empty
        ' name without aborting resolution.
        Try
            resolved.ResolvedFamilyDisplayName = If(family.DisplayName, "").Trim()
        Catch
            resolved.ResolvedFamilyDisplayName = ""
        End Try

        Try
            resolved.ResolvedFamilyInternalName = If(family.InternalName, "").Trim()
        Catch
            resolved.ResolvedFamilyInternalName = ""
        End Try

        ' This is the last gate. Only after it succeeds is the fastener returned, and the success
        ' log then reports PurchasedFilePath.
        If Not EnsureJoinPurchasedFileForResolvedFastener(resolved) Then
            ManualInsertLog("MANUAL THREAD INSERT | EnsureJoinPurchasedFileForResolvedFastener FAILED")
            Return Nothing
        End If

        ManualInsertLog(
            "MANUAL THREAD INSERT | OK | carrier=" & carrierText &
            " | effectiveCarrier=" & effectiveCarrierKey &
            " | matchMode=" & matchMode &
            " | selectedPrimary=" & selected.PrimaryNormalized &
            " | row=" & selected.RowIndex.ToString() &
            " | lenMm=" & resolved.CatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | file=" & resolved.PurchasedFilePath)

        Return resolved
    End Function

    ''' <summary>
    ''' Uppercases with the invariant culture, removes plain spaces, maps '×' to 'X' and the decimal
    ''' comma to a dot. Example: "m10 x 1,5" becomes "M10X1.5". Null or blank input gives "".
    ''' </summary>
    Private Function NormalizeManualThreadInsertThreadKey(rawText As String) As String
        Dim text As String = If(rawText, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        text = text.ToUpperInvariant()
        text = text.Replace(" ", "")
        text = text.Replace("×", "X")
        text = text.Replace(",", ".")
        Return text
    End Function

    ''' <summary>
    ''' Builds the plan only when the resolved fastener passes IsManualResolvedFastenerUsable. The
    ''' diameter comes from the mount item, while the length comes from the catalog row, again
    ''' floored at 0.001 mm. Thread designation and fit name are left empty, and the live side is
    ''' fixed to SideA.
    ''' </summary>
    Private Function BuildManualThreadInsertPlan(ctx As RoboHoleExecutionContext,
                                                 item As RoboManualResolvedMount,
                                                 index As Integer) As RoboJoinInsertPlan
        If item Is Nothing OrElse item.Mount Is Nothing Then Return Nothing

        Dim resolvedInsert As RoboJoinResolvedFastener = BuildManualThreadInsertResolved(item, index)
        If Not IsManualResolvedFastenerUsable(resolvedInsert) Then
            ManualInsertLog("MANUAL THREAD INSERT | resolvedInsert invalid")
            Return Nothing
        End If

        Dim plan As New RoboJoinInsertPlan()
        plan.FastenerKind = RoboJoinInsertFastenerKind.Dowel
        plan.ConnectionType = RoboJoinInsertConnectionType.Dowel
        plan.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry

        plan.FilePath = If(resolvedInsert.PurchasedFilePath, "").Trim()
        plan.ThreadDesignation = ""
        plan.DiameterMm = item.NominalDiameterMm
        plan.LengthMm = Math.Max(0.001, resolvedInsert.CatalogLengthMm)
        plan.FitName = ""
        plan.InsertRefEdge = item.Mount.InsertRefEdge
        ' The seat face comes from ResolveManualDirectSeatFace, while the reference edge comes
        ' straight from the mount.
        plan.SeatFace = ResolveManualDirectSeatFace(item)
        plan.PrimaryIMateName = If(resolvedInsert.PrimaryIMateName, "").Trim()
        plan.SecondaryIMateName = If(resolvedInsert.SecondaryIMateName, "").Trim()
        plan.LiveLogicalSide = RoboJoinLogicalSide.SideA
        ' The plan's debug name uses the mount index, unlike the resolved fastener's debug name,
        ' which is built from the carrier key.
        plan.DebugName = "MANUAL_THREAD_INSERT_" & index.ToString()

        Return plan
    End Function

    ''' <summary>
    ''' Requires a request on the context, a mount and its insert reference edge before dispatching
    ''' on role. Any role other than Washer, Nut or ThreadInsert gives Nothing.
    ''' </summary>
    Private Function BuildManualDirectInsertPlan(ctx As RoboHoleExecutionContext,
                                                 item As RoboManualResolvedMount,
                                                 index As Integer) As RoboJoinInsertPlan
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return Nothing
        If item Is Nothing OrElse item.Mount Is Nothing Then Return Nothing
        If item.Mount.InsertRefEdge Is Nothing Then Return Nothing

        Select Case item.Role
            Case RoboManualFastenerRole.Washer
                Return BuildManualWasherInsertPlan(ctx, item, index)

            Case RoboManualFastenerRole.Nut
                Return BuildManualNutInsertPlan(ctx, item, index)

            Case RoboManualFastenerRole.ThreadInsert
                Return BuildManualThreadInsertPlan(ctx, item, index)

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Out values are reset first. The clearance-edge lookup is tried before the external-thread
    ''' snap, and only the snap path sets holeType to NOMINAL_EDGE with resolvedFromRange False and
    ''' writes its own log line.
    ''' </summary>
    Private Function TryResolveManualNominalFromHardwareEdge(edgeDiameterMm As Double,
                                                              resolver As HoleMapResolver,
                                                              ByRef threadText As String,
                                                              ByRef nominalMm As Double,
                                                              ByRef holeType As String,
                                                              ByRef resolvedFromRange As Boolean) As Boolean
        threadText = ""
        nominalMm = 0.0
        holeType = ""
        resolvedFromRange = False

        If TryResolveManualNominalFromClearanceEdge(edgeDiameterMm, resolver,
                                                    threadText, nominalMm,
                                                    holeType, resolvedFromRange) Then
            Return True
        End If

        If TryResolveManualNominalFromExternalThreadEdge(edgeDiameterMm, threadText, nominalMm) Then
            holeType = "NOMINAL_EDGE"
            resolvedFromRange = False
            ManualInsertLog(
                "HARDWARE EDGE RESOLVE | nominal edge fallback" &
                " | edgeDiaMm=" & edgeDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) &
                " | spec=" & threadText)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Snaps the edge diameter to the nearest standard metric nominal. Example: 7.97 mm is 0.03
    ''' from 8, so the result is "M8". 7.9 mm is 0.1 away, which is over the 0.05 tolerance, so it
    ''' fails. Non-positive diameters fail at once.
    ''' </summary>
    Private Function TryResolveManualNominalFromExternalThreadEdge(edgeDiameterMm As Double,
                                                                    ByRef threadText As String,
                                                                    ByRef nominalMm As Double) As Boolean
        threadText = ""
        nominalMm = 0.0

        If edgeDiameterMm <= 0.0 Then Return False

        Dim nominalCandidates() As Double = {
        1.0, 1.2, 1.4, 1.6, 1.8,
        2.0, 2.5, 3.0, 3.5, 4.0,
        5.0, 6.0, 7.0, 8.0, 10.0,
        12.0, 14.0, 16.0, 18.0, 20.0,
        22.0, 24.0, 27.0, 30.0, 33.0,
        36.0, 39.0, 42.0, 45.0, 48.0,
        52.0, 56.0, 60.0, 64.0, 68.0,
        72.0, 76.0, 80.0
    }

        Dim bestNominal As Double = 0.0
        Dim bestDelta As Double = Double.MaxValue

        ' The comparison is strict "<", so when an edge lies exactly between two candidates the
        ' smaller, earlier one is kept.
        For Each cand As Double In nominalCandidates
            Dim d As Double = Math.Abs(edgeDiameterMm - cand)
            If d < bestDelta Then
                bestDelta = d
                bestNominal = cand
            End If
        Next

        If bestNominal <= 0.0 Then Return False
        If bestDelta > 0.05 Then Return False

        nominalMm = bestNominal
        threadText = "M" & FormatManualNominalMm(bestNominal)
        Return True
    End Function

    ''' <summary>
    ''' Invariant culture with at most three decimals, so 8 formats as "8" and 2.5 as "2.5" whatever
    ''' the machine locale.
    ''' </summary>
    Private Function FormatManualNominalMm(valueMm As Double) As String
        Return valueMm.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Keys that already contain 'X' are treated as carrying their own pitch and are returned
    ''' unchanged. Otherwise the nominal is parsed and its coarse pitch appended. Example: "M10"
    ''' becomes "M10X1.5". Keys that don't start with 'M', and sizes missing from the pitch table
    ''' such as M9, give "".
    ''' </summary>
    Private Function ResolveManualThreadInsertCoarseThreadKey(rawText As String) As String
        Dim exactKey As String = NormalizeManualThreadInsertThreadKey(rawText)
        If String.IsNullOrWhiteSpace(exactKey) Then Return ""
        If exactKey.Contains("X") Then Return exactKey

        Dim nominalMm As Double = 0.0
        If Not TryParseManualThreadInsertNominalFromKey(exactKey, nominalMm) Then Return ""

        Dim coarsePitch As Double = ResolveIsoMetricCoarsePitchMm(nominalMm)
        If coarsePitch <= 0.0 Then Return ""

        Return "M" & nominalMm.ToString("0.###", CultureInfo.InvariantCulture) & "X" & coarsePitch.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Re-normalizes, so callers may pass raw text. The value is the text between the leading 'M'
    ''' and the first 'X'. Example: "M12X1.75" gives body "12" and nominal 12.
    ''' </summary>
    Private Function TryParseManualThreadInsertNominalFromKey(key As String,
                                                              ByRef nominalMm As Double) As Boolean
        nominalMm = 0.0

        key = NormalizeManualThreadInsertThreadKey(key)
        If String.IsNullOrWhiteSpace(key) Then Return False
        If Not key.StartsWith("M", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim body As String = key.Substring(1)
        Dim xIndex As Integer = body.IndexOf("X"c)
        If xIndex >= 0 Then
            body = body.Substring(0, xIndex)
        End If

        Return Double.TryParse(body,
                           System.Globalization.NumberStyles.Any,
                           CultureInfo.InvariantCulture,
                           nominalMm)
    End Function

    ''' <summary>
    ''' Rounding to three decimals lets near values such as 7.99999 hit the exact Double cases. The
    ''' table holds ISO metric coarse pitches for 1 to 80 mm, and any other size returns 0.0, which
    ''' callers treat as having no coarse key.
    ''' </summary>
    Private Function ResolveIsoMetricCoarsePitchMm(nominalMm As Double) As Double
        nominalMm = Math.Round(nominalMm, 3)

        Select Case nominalMm
            Case 1.0 : Return 0.25
            Case 1.2 : Return 0.25
            Case 1.4 : Return 0.3
            Case 1.6 : Return 0.35
            Case 1.8 : Return 0.35
            Case 2.0 : Return 0.4
            Case 2.5 : Return 0.45
            Case 3.0 : Return 0.5
            Case 3.5 : Return 0.6
            Case 4.0 : Return 0.7
            Case 5.0 : Return 0.8
            Case 6.0 : Return 1.0
            Case 7.0 : Return 1.0
            Case 8.0 : Return 1.25
            Case 10.0 : Return 1.5
            Case 12.0 : Return 1.75
            Case 14.0 : Return 2.0
            Case 16.0 : Return 2.0
            Case 18.0 : Return 2.5
            Case 20.0 : Return 2.5
            Case 22.0 : Return 2.5
            Case 24.0 : Return 3.0
            Case 27.0 : Return 3.0
            Case 30.0 : Return 3.5
            Case 33.0 : Return 3.5
            Case 36.0 : Return 4.0
            Case 39.0 : Return 4.0
            Case 42.0 : Return 4.5
            Case 45.0 : Return 4.5
            Case 48.0 : Return 5.0
            Case 52.0 : Return 5.0
            Case 56.0 : Return 5.5
            Case 60.0 : Return 5.5
            Case 64.0 : Return 6.0
            Case 68.0 : Return 6.0
            Case 72.0 : Return 6.0
            Case 76.0 : Return 6.0
            Case 80.0 : Return 6.0
            Case Else
                Return 0.0
        End Select
    End Function

    ''' <summary>
    ''' Screw-specific binding name first, then the general insert binding name. When the edge
    ''' cannot be snapped, the item is still returned with role Unknown and an error text, so
    ''' callers see the failure on the item and not as Nothing. ctx.Req is read without a null
    ''' check.
    ''' </summary>
    Private Function ResolveManualFittedScrewMount(ctx As RoboHoleExecutionContext,
                                               mount As RoboManualMountPoint) As RoboManualResolvedMount
        Dim item As New RoboManualResolvedMount()
        item.Mount = mount
        item.EdgeDiameterMm = mount.DiameterMm
        item.Role = RoboManualFastenerRole.StandardScrew

        item.BindingDisplayName = If(ctx.Req.ManualInsertScrewBindingDisplayName, "").Trim()
        If String.IsNullOrWhiteSpace(item.BindingDisplayName) Then
            item.BindingDisplayName = If(ctx.Req.ManualInsertBindingDisplayName, "").Trim()
        End If

        ' The length is resolved before the nominal check, so even a failed item carries it.
        item.RequiredLengthMm = ResolveManualCurrentMountRequiredLengthMm(mount)

        Dim threadText As String = ""
        Dim nominalMm As Double = 0.0

        If Not TryResolveManualFittedScrewNominalFromEdge(mount.DiameterMm, threadText, nominalMm) Then
            item.Role = RoboManualFastenerRole.Unknown
            item.ErrorText =
            "nie rozpoznano średnicy śruby pasowanej | edgeDiaMm=" &
            mount.DiameterMm.ToString("0.###", CultureInfo.InvariantCulture)
            Return item
        End If

        item.HoleType = "MANUAL_FITTED_SCREW"
        ' SpecText here is the bare number, for example "12", not "M12" as on the external-thread
        ' path.
        item.SpecText = threadText
        item.NominalDiameterMm = nominalMm
        item.ResolvedFromRange = False

        ManualInsertLog(
        "FITTED SCREW RESOLVE | edgeDiaMm=" & mount.DiameterMm.ToString("0.###", CultureInfo.InvariantCulture) &
        " | spec=" & item.SpecText &
        " | nominalMm=" & item.NominalDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) &
        " | L=" & item.RequiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
        " | binding=" & item.BindingDisplayName)

        Return item
    End Function

    ''' <summary>
    ''' This uses a narrower candidate list (3 to 80 mm, with no 7 mm) and a looser 0.08 tolerance.
    ''' Example: 12.05 snaps to 12, while 12.1 fails. A 7 mm edge is 1 mm from both 6 and 8, so it
    ''' fails.
    ''' </summary>
    Private Function TryResolveManualFittedScrewNominalFromEdge(edgeDiameterMm As Double,
                                                            ByRef threadText As String,
                                                            ByRef nominalMm As Double) As Boolean
        threadText = ""
        nominalMm = 0.0

        If edgeDiameterMm <= 0.0 Then Return False

        Dim nominalCandidates() As Double = {
        3.0, 4.0, 5.0, 6.0, 8.0,
        10.0, 12.0, 14.0, 16.0, 18.0,
        20.0, 22.0, 24.0, 27.0, 30.0,
        33.0, 36.0, 39.0, 42.0, 45.0,
        48.0, 52.0, 56.0, 60.0, 64.0,
        68.0, 72.0, 76.0, 80.0
    }

        Dim bestNominal As Double = 0.0
        Dim bestDelta As Double = Double.MaxValue

        For Each cand As Double In nominalCandidates
            Dim d As Double = Math.Abs(edgeDiameterMm - cand)
            If d < bestDelta Then
                bestDelta = d
                bestNominal = cand
            End If
        Next

        If bestNominal <= 0.0 Then Return False
        If bestDelta > 0.08 Then Return False

        nominalMm = bestNominal
        threadText = bestNominal.ToString("0.###", CultureInfo.InvariantCulture)
        Return True
    End Function

    ''' <summary>
    ''' Reads LengthLimitMm by reflection on the mount's runtime type, so the property is honoured
    ''' whenever that type exposes it. Only positive values are used. Conversion or reflection
    ''' errors are swallowed and fall through to the session limit.
    ''' </summary>
    Private Function ResolveManualCurrentMountRequiredLengthMm(mount As RoboManualMountPoint) As Double
        If mount IsNot Nothing Then
            Try
                Dim mountType As Type = mount.GetType()
                Dim p As PropertyInfo = mountType.GetProperty("LengthLimitMm")
                If p IsNot Nothing Then
                    Dim rawValue As Object = p.GetValue(mount, Nothing)
                    If rawValue IsNot Nothing Then
                        Dim dblValue As Double = Convert.ToDouble(rawValue, CultureInfo.InvariantCulture)
                        If dblValue > 0.0 Then
                            Return dblValue
                        End If
                    End If
                End If
            Catch
            End Try

        End If

        ' The session limit is floored at zero. With no session and no usable mount value the
        ' result is 0.0.
        If _manualInsertSession IsNot Nothing Then
            Return Math.Max(0.0, _manualInsertSession.LengthLimitMm)
        End If

        Return 0.0
    End Function

End Class
