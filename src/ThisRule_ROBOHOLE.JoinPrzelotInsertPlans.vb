' Turns the resolved przelot pairs held in the shared fields _joinPrzelotResolvedDowelPairs and
' _joinPrzelotResolvedMainPairs into RoboJoinInsertPlan objects. Dowel and screw plans go on each
' pair's side A hole, and nut plans go on its side B hole. Every plan in one call takes the file
' path, catalog length and iMate names of a single resolved fastener. The main screw length rule
' takes the largest per-pair sum of effective span, nut KOH, both washer stacks and a fixed
' protrusion. The catalog picker then chooses the shortest row of the same primary size that
' reaches that sum. Nut KOH and washer SD thicknesses are read from a family snapshot first and
' from the live content family table second, then cached in AxialStackMm so later calls skip the
' catalog read.
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

#Region "ENGINE_CONTENT_CENTER"

#End Region

#Region "CONTENT_CENTER_STATE"

#End Region

#Region "JOIN_PRZELOT_RESOLVED_BUILDER"

    ''' <summary>
    ''' Emits at most one dowel plan per resolved dowel pair. A pair is skipped when its side A
    ''' hole, reference edge or seat face is missing. ctx is only tested for Nothing here, so a
    ''' non-null context is a precondition rather than a data source.
    ''' </summary>
    Private Function BuildJoinPrzelotDowelDirectInsertPlans(ctx As RoboHoleExecutionContext, resolved As RoboJoinResolvedFastener) As List(Of RoboJoinInsertPlan)
        Dim plans As New List(Of RoboJoinInsertPlan)()

        If ctx Is Nothing Then Return plans
        If resolved Is Nothing Then Return plans
        ' With no dowel pairs the result is an empty list, never Nothing, so callers can iterate
        ' or check Count without a null test.
        If _joinPrzelotResolvedDowelPairs Is Nothing OrElse _joinPrzelotResolvedDowelPairs.Count = 0 Then Return plans

        For Each pairItem As RoboJoinPrzelotResolvedDowelPair In _joinPrzelotResolvedDowelPairs
            If pairItem Is Nothing Then Continue For
            If pairItem.SideAHole Is Nothing Then Continue For
            If pairItem.SideAHole.InsertRefEdge Is Nothing Then Continue For
            If pairItem.SideAHole.SeatFace Is Nothing Then Continue For

            ' Negative diameters are clamped to 0 and then rounded to 3 decimals away from zero.
            ' For example, 7.9995 becomes 8.0, while -2 becomes 0 and the pair is logged and
            ' skipped by the check below.
            Dim diameterMm As Double = Math.Round(Math.Max(0.0, pairItem.SideAHole.DiameterMm), 3, MidpointRounding.AwayFromZero)
            If diameterMm <= 0.0 Then
                JoinLog("BuildJoinPrzelotDowelDirectInsertPlans | invalid dowel diameter | pairIndex=" & pairItem.PairIndex.ToString(CultureInfo.InvariantCulture))
                Continue For
            End If

            Dim plan As New RoboJoinInsertPlan()
            plan.SourceSessionHole = pairItem.SideAHole
            ' The plan is built from the resolved pair and the resolved fastener, so it carries no
            ' fastener request.
            plan.SourceFastenerRequest = Nothing
            plan.FastenerKind = RoboJoinInsertFastenerKind.Dowel
            plan.ConnectionType = RoboJoinInsertConnectionType.Dowel
            plan.GeometryFlavor = pairItem.SideAHole.GeometryFlavor
            ' Null strings are coalesced to "" before Trim, so a missing path or iMate name yields
            ' an empty string instead of a NullReferenceException.
            plan.FilePath = If(resolved.PurchasedFilePath, "").Trim()
            plan.ThreadDesignation = ""
            plan.DiameterMm = diameterMm
            ' Every dowel gets the same catalog length from the one resolved fastener, whatever
            ' the pair.
            plan.LengthMm = resolved.CatalogLengthMm
            plan.FitName = If(pairItem.FitName, "").Trim()
            plan.InsertRefEdge = pairItem.SideAHole.InsertRefEdge
            plan.SeatFace = pairItem.SideAHole.SeatFace
            plan.PrimaryIMateName = If(resolved.PrimaryIMateName, "").Trim()
            plan.SecondaryIMateName = If(resolved.SecondaryIMateName, "").Trim()
            plan.DebugName = "JOIN_PRZELOT_DOWEL_DIRECT"

            ' Plans rejected by IsValid are logged by PairIndex and dropped, so the returned list
            ' can be shorter than the pair list.
            If Not plan.IsValid() Then
                JoinLog("BuildJoinPrzelotDowelDirectInsertPlans | INVALID dowel plan | pairIndex=" & pairItem.PairIndex.ToString(CultureInfo.InvariantCulture))
                Continue For
            End If

            plans.Add(plan)
        Next

        Return plans
    End Function

    ''' <summary>
    ''' Emits one screw plan per resolved main pair on its side A hole. The diameter is parsed per
    ''' pair from ScrewSizeText, but the file path and length come from the single resolved
    ''' fastener.
    ''' </summary>
    Private Function BuildJoinPrzelotDirectInsertPlans(ctx As RoboHoleExecutionContext, resolved As RoboJoinResolvedFastener, additionalHeadWasherStackMm As Double) As List(Of RoboJoinInsertPlan)
        Dim plans As New List(Of RoboJoinInsertPlan)()

        If ctx Is Nothing Then Return plans
        If resolved Is Nothing Then Return plans
        If _joinPrzelotResolvedMainPairs Is Nothing OrElse _joinPrzelotResolvedMainPairs.Count = 0 Then Return plans

        For Each pairItem As RoboJoinPrzelotResolvedMainPair In _joinPrzelotResolvedMainPairs
            If pairItem Is Nothing Then Continue For
            If pairItem.SideAHole Is Nothing Then Continue For
            If pairItem.SideAHole.InsertRefEdge Is Nothing Then Continue For
            If pairItem.SideAHole.SeatFace Is Nothing Then Continue For

            Dim diameterMm As Double = 0.0
            ' Size text that cannot be parsed skips only that pair, and the other pairs still
            ' produce plans.
            If Not TryParseJoinDiameterMm(pairItem.ScrewSizeText, diameterMm) Then
                JoinLog("BuildJoinPrzelotDirectInsertPlans | cannot parse screw diameter | " & pairItem.ScrewSizeText)
                Continue For
            End If

            Dim plan As New RoboJoinInsertPlan()
            plan.SourceSessionHole = pairItem.SideAHole
            plan.SourceFastenerRequest = Nothing
            plan.FastenerKind = RoboJoinInsertFastenerKind.Screw
            plan.ConnectionType = RoboJoinInsertConnectionType.ScrewSocket
            plan.GeometryFlavor = pairItem.SideAHole.GeometryFlavor
            plan.FilePath = If(resolved.PurchasedFilePath, "").Trim()
            plan.ThreadDesignation = If(pairItem.ScrewSizeText, "").Trim()
            plan.DiameterMm = diameterMm
            plan.LengthMm = resolved.CatalogLengthMm
            plan.FitName = ""
            plan.InsertRefEdge = pairItem.SideAHole.InsertRefEdge
            plan.SeatFace = pairItem.SideAHole.SeatFace
            plan.PrimaryIMateName = If(resolved.PrimaryIMateName, "").Trim()
            plan.SecondaryIMateName = If(resolved.SecondaryIMateName, "").Trim()
            ' The head-side washer stack is added to the insertion distance, and a negative input
            ' counts as 0.
            plan.AdditionalInsertDistanceMm = Math.Max(0.0, additionalHeadWasherStackMm)
            plan.DebugName = "JOIN_PRZELOT_SCREW_DIRECT"

            If Not plan.IsValid() Then
                JoinLog("BuildJoinPrzelotDirectInsertPlans | INVALID plan | pairIndex=" & pairItem.PairIndex.ToString(CultureInfo.InvariantCulture))
                Continue For
            End If

            plans.Add(plan)
        Next

        Return plans
    End Function

    ''' <summary>
    ''' Emits nut plans on each main pair's side B hole. The thread designation is resolved once,
    ''' not per pair, so when it is empty or unparseable no nut plan is produced at all.
    ''' </summary>
    Private Function BuildJoinPrzelotDirectInsertNutPlans(ctx As RoboHoleExecutionContext, resolved As RoboJoinResolvedFastener, additionalNutWasherStackMm As Double) As List(Of RoboJoinInsertPlan)
        Dim plans As New List(Of RoboJoinInsertPlan)()

        If ctx Is Nothing Then Return plans
        If resolved Is Nothing Then Return plans
        If _joinPrzelotResolvedMainPairs Is Nothing OrElse _joinPrzelotResolvedMainPairs.Count = 0 Then Return plans

        Dim nutThreadDesignation As String = ResolveJoinPrzelotRepresentativeThreadText()
        If String.IsNullOrWhiteSpace(nutThreadDesignation) Then
            JoinLog("BuildJoinPrzelotDirectInsertNutPlans | nutThreadDesignation empty")
            Return plans
        End If

        Dim nutDiameterMm As Double = 0.0
        If Not TryParseJoinDiameterMm(nutThreadDesignation, nutDiameterMm) Then
            JoinLog("BuildJoinPrzelotDirectInsertNutPlans | cannot parse nut diameter | " & nutThreadDesignation)
            Return plans
        End If

        For Each pairItem As RoboJoinPrzelotResolvedMainPair In _joinPrzelotResolvedMainPairs
            If pairItem Is Nothing Then Continue For
            If pairItem.SideBHole Is Nothing Then Continue For
            If pairItem.SideBHole.InsertRefEdge Is Nothing Then Continue For
            If pairItem.SideBHole.SeatFace Is Nothing Then Continue For

            Dim plan As New RoboJoinInsertPlan()
            plan.SourceSessionHole = pairItem.SideBHole
            plan.SourceFastenerRequest = Nothing
            plan.FastenerKind = RoboJoinInsertFastenerKind.Nut
            plan.ConnectionType = RoboJoinInsertConnectionType.Nut
            plan.GeometryFlavor = pairItem.SideBHole.GeometryFlavor
            plan.FilePath = If(resolved.PurchasedFilePath, "").Trim()
            plan.ThreadDesignation = nutThreadDesignation
            plan.DiameterMm = nutDiameterMm
            ' The length has a floor of 1 mm, so a resolved nut whose catalog length is 0 or
            ' negative still gets a length of 1.0.
            plan.LengthMm = Math.Max(1.0, resolved.CatalogLengthMm)
            plan.FitName = ""
            plan.InsertRefEdge = pairItem.SideBHole.InsertRefEdge
            plan.SeatFace = pairItem.SideBHole.SeatFace
            plan.PrimaryIMateName = If(resolved.PrimaryIMateName, "").Trim()
            plan.SecondaryIMateName = If(resolved.SecondaryIMateName, "").Trim()
            plan.AdditionalInsertDistanceMm = Math.Max(0.0, additionalNutWasherStackMm)
            ' Only nut plans set LiveLogicalSide, marking them as sitting on side B.
            plan.LiveLogicalSide = RoboJoinLogicalSide.SideB
            plan.DebugName = "JOIN_PRZELOT_NUT_DIRECT"

            If Not plan.IsValid() Then
                JoinLog("BuildJoinPrzelotDirectInsertNutPlans | INVALID nut plan | pairIndex=" & pairItem.PairIndex.ToString(CultureInfo.InvariantCulture))
                Continue For
            End If

            plans.Add(plan)
        Next

        Return plans
    End Function

    ''' <summary>
    ''' Maps the mini toolbar socket text to a head type for the length calculation. The text is
    ''' upper-cased with invariant rules, so "imbus" matches IMBUS, and both spellings of the cone
    ''' head map to STOZEK.
    ''' </summary>
    Private Function ResolveJoinPrzelotSelectedHeadTypeForLength() As RoboHoleHeadType
        Dim gniazdoText As String = ""

        Try
            If miniToolBar IsNot Nothing Then gniazdoText = If(miniToolBar.WzGniazdoText, "").Trim().ToUpperInvariant()
        Catch ex As Exception
            ' A missing toolbar or any exception while reading it falls through to BRAK, which
            ' gives no head reduction.
            gniazdoText = ""
        End Try

        Select Case gniazdoText
            Case "IMBUS"
                Return RoboHoleHeadType.IMBUS
            Case "STOŻEK", "STOZEK"
                Return RoboHoleHeadType.STOZEK
            Case Else
                Return RoboHoleHeadType.BRAK
        End Select
    End Function

    ''' <summary>
    ''' Returns 0 when there is no hole, no counterbore data or no counterbore flag, and clamps a
    ''' negative depth to 0. Any exception also yields 0, so the length calculation never fails
    ''' here.
    ''' </summary>
    Private Function ResolveJoinPrzelotCounterboreDepthMm(sh As SessionHole) As Double
        Try
            If sh Is Nothing Then Return 0.0
            If sh.Counterbore Is Nothing Then Return 0.0
            If Not sh.Counterbore.HasCounterbore Then Return 0.0
            Return Math.Max(0.0, sh.Counterbore.CounterboreDepthMm)
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Only an IMBUS head subtracts the side A counterbore depth from the grip span. STOZEK and
    ''' every other head type subtract nothing.
    ''' </summary>
    Private Function ResolveJoinPrzelotHeadReductionMmForPair(pairItem As RoboJoinPrzelotResolvedMainPair, headType As RoboHoleHeadType) As Double
        If pairItem Is Nothing Then Return 0.0

        Select Case headType
            Case RoboHoleHeadType.IMBUS
                Return ResolveJoinPrzelotCounterboreDepthMm(pairItem.SideAHole)
            Case RoboHoleHeadType.STOZEK
                Return 0.0
        End Select

        Return 0.0
    End Function

    ''' <summary>
    ''' Returns the largest required length over all main pairs, or 0 when there are none. For
    ''' example, span 40, IMBUS with an 8 mm counterbore, KOH 6.4 and both washers 1.6 gives 32 +
    ''' 6.4 + 1.6 + 1.6 = 41.6, plus the policy protrusion.
    ''' </summary>
    Private Function BuildJoinPrzelotRequiredMainScrewMinLengthMm(nutKohMm As Double, headWasherStackMm As Double, nutWasherStackMm As Double) As Double
        If _joinPrzelotResolvedMainPairs Is Nothing OrElse _joinPrzelotResolvedMainPairs.Count = 0 Then Return 0.0

        ' The head type is read once, before the loop, so every pair uses the same toolbar
        ' selection.
        Dim headType As RoboHoleHeadType = ResolveJoinPrzelotSelectedHeadTypeForLength()
        Dim maxRequiredMm As Double = 0.0

        For Each pairItem As RoboJoinPrzelotResolvedMainPair In _joinPrzelotResolvedMainPairs
            If pairItem Is Nothing Then Continue For

            Dim outerSpanMm As Double = 0.0
            ' A positive stored span is used as is. Zero or negative falls back to measuring
            ' between the two side holes.
            If pairItem.OuterFaceSpanMm > 0.0 Then
                outerSpanMm = pairItem.OuterFaceSpanMm
            Else
                outerSpanMm = ComputePrzelotOuterFaceSpanMm(pairItem.SideAHole, pairItem.SideBHole)
            End If

            Dim headReductionMm As Double = ResolveJoinPrzelotHeadReductionMmForPair(pairItem, headType)
            ' Clamped so that a counterbore deeper than the span gives 0 rather than a negative
            ' contribution.
            Dim effectiveSpanMm As Double = Math.Max(0.0, outerSpanMm - headReductionMm)
            ' Negative nut or washer inputs are treated as 0 and cannot shorten the result.
            Dim requiredMm As Double = effectiveSpanMm + Math.Max(0.0, nutKohMm) + Math.Max(0.0, headWasherStackMm) + Math.Max(0.0, nutWasherStackMm) + RoboHoleLimitPolicy.PrzelotMainScrewProtrusionMm
            ' Rounded to 3 decimals away from zero so the logged value and the value compared
            ' against catalog lengths match.
            requiredMm = Math.Round(requiredMm, 3, MidpointRounding.AwayFromZero)

            JoinLog("PRZELOT LENGTH | pair=" & pairItem.PairIndex.ToString(CultureInfo.InvariantCulture) &
                    " | outerSpanMm=" & outerSpanMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | headReductionMm=" & headReductionMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | nutKohMm=" & nutKohMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | headWasherMm=" & headWasherStackMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | nutWasherMm=" & nutWasherStackMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | protrusionMm=" & RoboHoleLimitPolicy.PrzelotMainScrewProtrusionMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | requiredMm=" & requiredMm.ToString("0.###", CultureInfo.InvariantCulture))

            ' Keeps the maximum, so the longest pair decides one screw length for all pairs.
            If requiredMm > maxRequiredMm Then maxRequiredMm = requiredMm
        Next

        Return maxRequiredMm
    End Function

    ''' <summary>
    ''' Returns the catalog row probes for a resolved fastener, or an empty list when no content
    ''' family can be found. A missing family is resolved from the binding and stored back on the
    ''' resolved fastener, so the lookup happens once.
    ''' </summary>
    Private Function ReadJoinCatalogRowProbesForResolvedFastener(resolved As RoboJoinResolvedFastener, fastenerKind As RoboJoinFastenerKind) As List(Of RoboJoinCatalogMatch)
        If resolved Is Nothing Then Return New List(Of RoboJoinCatalogMatch)()

        Dim family As Inventor.ContentFamily = resolved.ResolvedFamily
        If family Is Nothing AndAlso resolved.Binding IsNot Nothing Then
            family = ResolveJoinContentFamilyForBinding(resolved.Binding)
            resolved.ResolvedFamily = family
        End If

        If family Is Nothing Then Return New List(Of RoboJoinCatalogMatch)()

        ' Fasteners that came from a request read rows through the snapshot fallback path. All
        ' others read live rows by their primary and length columns.
        If resolved.SourceFastenerRequest IsNot Nothing Then
            Return ReadJoinCatalogRowProbesWithSnapshotFallback(family, resolved)
        End If

        Return ReadJoinCatalogRowProbes(family, fastenerKind, resolved.PrimaryColumnName, resolved.LengthColumnName)
    End Function

    ''' <summary>
    ''' Picks the shortest catalog row with exactly the same primary value whose length reaches the
    ''' minimum. For example, lengths 30, 35, 35 and 40 with a minimum of 33 select the 35 row with
    ''' the lower RowIndex. A minimum of 50 returns False with maxAvailableMm = 40 so the shortfall
    ''' can be reported.
    ''' </summary>
    Private Function TryPickJoinCatalogMatchAboveOrEqualMinLength(resolved As RoboJoinResolvedFastener, fastenerKind As RoboJoinFastenerKind, minRequiredLengthMm As Double, ByRef selected As RoboJoinCatalogMatch, ByRef maxAvailableMm As Double) As Boolean
        selected = Nothing
        maxAvailableMm = 0.0

        If resolved Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(resolved.PrimaryNormalized) Then Return False
        ' A non-positive minimum returns False without reading the catalog, and maxAvailableMm
        ' stays 0.
        If minRequiredLengthMm <= 0.0 Then Return False

        Dim probes As List(Of RoboJoinCatalogMatch) = ReadJoinCatalogRowProbesForResolvedFastener(resolved, fastenerKind)
        If probes Is Nothing OrElse probes.Count = 0 Then Return False

        ' The primary match is an ordinal, case-sensitive comparison. Rows with no length are
        ' excluded, and ties on length are broken by row index so the choice is repeatable.
        Dim candidates As List(Of RoboJoinCatalogMatch) = probes.
            Where(Function(x) x IsNot Nothing).
            Where(Function(x) x.LengthMm > 0.0).
            Where(Function(x) String.Equals(If(x.PrimaryNormalized, ""), resolved.PrimaryNormalized, StringComparison.Ordinal)).
            OrderBy(Function(x) x.LengthMm).
            ThenBy(Function(x) x.RowIndex).
            ToList()

        If candidates.Count = 0 Then Return False

        ' The maximum is set whenever candidates exist, even when no row is long enough.
        maxAvailableMm = candidates.Max(Function(x) x.LengthMm)
        selected = candidates.FirstOrDefault(Function(x) x.LengthMm >= minRequiredLengthMm)

        Return selected IsNot Nothing
    End Function

    ''' <summary>
    ''' Reads the first candidate column that parses as a length from the row of the fastener's
    ''' catalog match. A RowIndex of 0 or below means there is no row to read.
    ''' </summary>
    Private Function TryReadJoinResolvedFastenerNumericColumnMm(resolved As RoboJoinResolvedFastener, ByRef mm As Double, ParamArray candidateColumns As String()) As Boolean
        mm = 0.0

        If resolved Is Nothing Then Return False
        If resolved.CatalogMatch Is Nothing Then Return False
        If Not (resolved.CatalogMatch.RowIndex > 0) Then Return False
        If candidateColumns Is Nothing OrElse candidateColumns.Length = 0 Then Return False

        Dim rowIndex As Integer = resolved.CatalogMatch.RowIndex

        ' The snapshot is tried first. Any exception there is swallowed so the live family table
        ' is still consulted.
        Try
            If resolved.Binding IsNot Nothing Then
                Dim snapshot As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(resolved.Binding)
                If IsJoinFamilySnapshotUsable(snapshot) Then
                    Dim snapshotRow As FastenerFamilyRowSnapshotDto = snapshot.Rows.FirstOrDefault(Function(r) r IsNot Nothing AndAlso r.RowIndex = rowIndex)
                    If snapshotRow IsNot Nothing Then
                        For Each columnName As String In candidateColumns
                            If String.IsNullOrWhiteSpace(columnName) Then Continue For

                            Dim cellText As String = ""
                            ' A column that is missing from the snapshot row or not parseable
                            ' moves on to the next candidate name.
                            If TryGetSnapshotRowCellText(snapshotRow, columnName, cellText) Then
                                Dim parsedMm As Double = 0.0
                                If TryParseJoinLengthMm(cellText, parsedMm) Then
                                    mm = parsedMm
                                    Return True
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            Dim family As Inventor.ContentFamily = resolved.ResolvedFamily
            If family Is Nothing AndAlso resolved.Binding IsNot Nothing Then
                family = ResolveJoinContentFamilyForBinding(resolved.Binding)
                resolved.ResolvedFamily = family
            End If

            If family Is Nothing Then Return False

            ' Reading TableColumns has its own guard, so a family whose columns cannot be read
            ' returns False instead of reaching the outer catch.
            Dim tableColumns As Inventor.ContentTableColumns = Nothing
            Try
                tableColumns = family.TableColumns
            Catch ex As Exception
                tableColumns = Nothing
            End Try

            If tableColumns Is Nothing OrElse Not (tableColumns.Count > 0) Then Return False

            Dim rowsObject As Object = Nothing
            If Not TryGetJoinFamilyTableRowsObject(family, rowsObject) Then Return False

            Dim rowObject As Object = Nothing
            ' The stored RowIndex is used directly as the item index into the late-bound rows
            ' collection.
            If Not TryGetJoinLateBoundItem(rowsObject, rowIndex, rowObject) Then Return False
            If rowObject Is Nothing Then Return False

            For Each tableColumnName As String In candidateColumns
                If String.IsNullOrWhiteSpace(tableColumnName) Then Continue For

                Dim columnIndex As Integer = FindJoinContentTableColumnIndex(tableColumns, tableColumnName)
                ' A column index that is not positive means the name is not in the table, so that
                ' candidate is skipped.
                If Not (columnIndex > 0) Then Continue For

                Dim rawValue As Object = Nothing
                If Not TryGetJoinCatalogCellRawValue(rowObject, tableColumnName, columnIndex, rawValue) Then Continue For

                Dim parsedValueMm As Double = 0.0
                If TryParseJoinLengthMm(rawValue, parsedValueMm) Then
                    mm = parsedValueMm
                    Return True
                End If
            Next
        Catch ex As Exception
        End Try

        ' Reached when neither source gives a parseable value, and mm is left at 0.
        Return False
    End Function

    ''' <summary>
    ''' Guarantees a positive nut height in AxialStackMm. An already positive value is returned as
    ''' success without touching the catalog, so KOH is read at most once per resolved nut.
    ''' </summary>
    Private Function EnsureJoinPrzelotResolvedNutKoh(resolvedNut As RoboJoinResolvedFastener) As Boolean
        If resolvedNut Is Nothing Then Return False
        If resolvedNut.AxialStackMm > 0.0 Then Return True

        Dim kohMm As Double = 0.0
        If Not TryReadJoinResolvedFastenerNumericColumnMm(resolvedNut, kohMm, "KOH") Then
            JoinLog("EnsureJoinPrzelotResolvedNutKoh | FAIL | KOH not found")
            Return False
        End If

        ' A KOH that parses but is 0 or negative is a failure, leaving AxialStackMm unchanged for
        ' a later retry.
        If kohMm <= 0.0 Then
            JoinLog("EnsureJoinPrzelotResolvedNutKoh | FAIL | KOH <= 0")
            Return False
        End If

        ' The cached KOH is the value later passed as the nut height into the screw length sum.
        resolvedNut.AxialStackMm = kohMm
        JoinLog("EnsureJoinPrzelotResolvedNutKoh | OK | KOH=" & kohMm.ToString("0.###", CultureInfo.InvariantCulture))
        Return True
    End Function

    ''' <summary>
    ''' Same lazy caching as the nut, using the SD column as the washer thickness. The label only
    ''' distinguishes head-side from nut-side washers in the log.
    ''' </summary>
    Private Function EnsureJoinPrzelotResolvedWasherStack(resolvedWasher As RoboJoinResolvedFastener, label As String) As Boolean
        If resolvedWasher Is Nothing Then Return False
        If resolvedWasher.AxialStackMm > 0.0 Then Return True

        Dim sdMm As Double = 0.0
        If Not TryReadJoinResolvedFastenerNumericColumnMm(resolvedWasher, sdMm, "SD") Then
            JoinLog("EnsureJoinPrzelotResolvedWasherStack | FAIL | " & label & " | SD not found")
            Return False
        End If

        If sdMm <= 0.0 Then
            JoinLog("EnsureJoinPrzelotResolvedWasherStack | FAIL | " & label & " | SD <= 0")
            Return False
        End If

        ' Storing SD here means a second call for the same washer returns True immediately from
        ' the check above.
        resolvedWasher.AxialStackMm = sdMm
        JoinLog("EnsureJoinPrzelotResolvedWasherStack | OK | " & label & " | SD=" & sdMm.ToString("0.###", CultureInfo.InvariantCulture))
        Return True
    End Function

#End Region
End Class
