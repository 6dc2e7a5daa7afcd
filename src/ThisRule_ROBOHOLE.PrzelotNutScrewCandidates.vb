' Resolves the nut for a "przelot" join by scanning a fastener family snapshot for catalog rows
' whose normalized primary value equals a requested thread, and builds and checks shoulder-screw
' candidates for the "przelot fit" variant. Both nut entry points feed a thread text into
' BuildJoinSelectedResolvedNutByThread. That method turns each snapshot row into a primary-only
' match, reading cells by reflection through TryGetSnapshotRowCellTextLoose, keeps the lowest
' matching RowIndex, then resolves the content family and purchased file. The two representative
' helpers read the shared _joinPrzelotFitResolvedPairs list. A screw candidate is built by
' TryBuildJoinPrzelotFitScrewCandidate and then judged by EvaluateJoinPrzelotFitScrewCandidate.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO.Compression
Imports System.Globalization
Imports System.Reflection


Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor



    ''' <summary>
    ''' Builds a match that carries only the primary column value, and returns Nothing when the
    ''' binding names no primary column or the row has no non-blank text in it. LengthMm is fixed at
    ''' 0, so such a match would fail the fitted-length test in
    ''' TryBuildJoinPrzelotFitScrewCandidate.
    ''' </summary>
    Private Function BuildJoinCatalogPrimaryOnlyMatchFromSnapshotRowForBinding(
    rowDto As FastenerFamilyRowSnapshotDto,
    binding As FastenerBindingRow
) As RoboJoinCatalogMatch

        If rowDto Is Nothing OrElse binding Is Nothing Then Return Nothing

        If String.IsNullOrWhiteSpace(If(binding.PrimaryColumnName, "").Trim()) Then
            Return Nothing
        End If

        Dim primaryRaw As String = ""
        ' The cell lookup already returns False for blank text, so the blank test below is a
        ' second guard.
        If Not TryGetSnapshotRowCellTextLoose(rowDto, binding.PrimaryColumnName, primaryRaw) Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(primaryRaw) Then Return Nothing

        Dim out As New RoboJoinCatalogMatch()

        ' RowIndex is read under Try so a failing getter yields row 0 instead of aborting the
        ' whole row scan; such rows then sort first in the caller.
        Try
            out.RowIndex = rowDto.RowIndex
        Catch
            out.RowIndex = 0
        End Try

        out.PrimaryRaw = primaryRaw
        ' The same normalizer is applied to the requested thread in the caller, so the equality
        ' test there compares like with like.
        out.PrimaryNormalized = NormalizeJoinCatalogPrimaryRawForBinding(binding, primaryRaw)
        out.LengthMm = 0.0

        Return out

    End Function

    ''' <summary>
    ''' Shared worker for both nut entry points. Each failed step logs under logCaption and returns
    ''' Nothing: missing context, empty thread, no binding, unusable snapshot, empty normalized
    ''' thread, no matching row, unresolved family or purchased file. A success returns a fully
    ''' filled RoboJoinResolvedFastener of connection type Nut.
    ''' </summary>
    Private Function BuildJoinSelectedResolvedNutByThread(
    ctx As RoboHoleExecutionContext,
    requestedThreadDesignation As String,
    debugName As String,
    logCaption As String
) As RoboJoinResolvedFastener

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog(logCaption & " | ctx/req = Nothing")
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(requestedThreadDesignation) Then
            JoinLog(logCaption & " | requestedThreadDesignation empty")
            Return Nothing
        End If

        Dim binding As FastenerBindingRow = ResolveJoinPrzelotSelectedNutBinding(ctx)
        If binding Is Nothing Then
            JoinLog(logCaption & " | binding = Nothing")
            Return Nothing
        End If

        Dim snap As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(binding)
        If Not IsJoinFamilySnapshotUsable(snap) Then
            JoinLog(logCaption & " | snapshot unusable")
            Return Nothing
        End If

        Dim requestedPrimaryNormalized As String =
        NormalizeJoinCatalogPrimaryRawForBinding(binding, requestedThreadDesignation)

        If String.IsNullOrWhiteSpace(requestedPrimaryNormalized) Then
            JoinLog(logCaption & " | requestedPrimaryNormalized empty | thread=" & requestedThreadDesignation)
            Return Nothing
        End If

        Dim candidates As New List(Of RoboJoinCatalogMatch)()

        For Each rowDto In snap.Rows
            If rowDto Is Nothing Then Continue For

            Dim m As RoboJoinCatalogMatch = BuildJoinCatalogPrimaryOnlyMatchFromSnapshotRowForBinding(rowDto, binding)
            If m Is Nothing Then Continue For

            ' Comparison is ordinal and case-insensitive, and every matching row is kept, not just
            ' the first.
            If String.Equals(If(m.PrimaryNormalized, ""), requestedPrimaryNormalized, StringComparison.OrdinalIgnoreCase) Then
                candidates.Add(m)
            End If
        Next

        ' Ordering by RowIndex makes the choice independent of snapshot order: if rows 7 and 3
        ' both normalize to the requested thread, row 3 is selected.
        Dim ordered As List(Of RoboJoinCatalogMatch) =
        candidates.Where(Function(x) x IsNot Nothing).
               OrderBy(Function(x) x.RowIndex).
               ToList()

        Dim selected As RoboJoinCatalogMatch = ordered.FirstOrDefault()

        ' The summary is logged before the null test, so a miss still records Candidates=0 and
        ' SelectedRow=-.
        JoinLogSep(logCaption)
        JoinLog(
        "Binding=" & If(binding.DisplayName, "") &
        " | Thread=" & requestedThreadDesignation &
        " | PrimaryNorm=" & requestedPrimaryNormalized &
        " | Candidates=" & ordered.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
        " | SelectedRow=" & If(selected Is Nothing, "-", selected.RowIndex.ToString(Globalization.CultureInfo.InvariantCulture))
        )

        If selected Is Nothing Then
            JoinLog(logCaption & " | no candidate for requested thread")
            Return Nothing
        End If

        Dim res As New RoboJoinResolvedFastener()
        res.Binding = binding
        res.ConnectionType = RoboJoinInsertConnectionType.Nut
        res.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        res.BindingDisplayName = If(binding.DisplayName, "").Trim()
        res.BindingKind = If(binding.Kind, "").Trim()
        res.FamilyDisplayName = If(binding.FamilyDisplayName, "").Trim()
        res.FamilyFullPath = If(binding.FamilyFullPath, "").Trim()
        res.FamilyInternalName = If(binding.FamilyInternalName, "").Trim()
        res.FamilyContentIdentifier = If(binding.FamilyContentIdentifier, "").Trim()
        res.PrimaryColumnName = If(binding.PrimaryColumnName, "").Trim()
        ' A nut is matched by thread only: the length column is cleared and CatalogLengthMm is
        ' fixed at 1.0 regardless of the selected row.
        res.LengthColumnName = ""
        res.CatalogMatch = selected
        res.PrimaryNormalized = requestedPrimaryNormalized
        res.CatalogLengthMm = 1.0
        res.PrimaryIMateName = If(binding.InsertiMateName, "").Trim()
        res.SecondaryIMateName = If(binding.SeatiMateName, "").Trim()
        res.DebugName = debugName

        ' The family must resolve before success; otherwise the partly filled res is dropped.
        Dim fam As Inventor.ContentFamily = ResolveJoinContentFamilyForBinding(binding)
        If fam Is Nothing Then
            JoinLog(logCaption & " | ResolveJoinContentFamilyForBinding = Nothing")
            Return Nothing
        End If

        res.ResolvedFamily = fam
        res.HasResolvedFamily = True

        ' Name reads on the Inventor family are guarded because property access may throw; a
        ' failure leaves an empty string instead of ending resolution.
        Try
            res.ResolvedFamilyDisplayName = If(fam.DisplayName, "").Trim()
        Catch
            res.ResolvedFamilyDisplayName = ""
        End Try

        Try
            res.ResolvedFamilyInternalName = If(fam.InternalName, "").Trim()
        Catch
            res.ResolvedFamilyInternalName = ""
        End Try

        ' Last gate before success; the file path logged below is read from res after this call.
        If Not EnsureJoinPurchasedFileForResolvedFastener(res) Then
            JoinLog(logCaption & " | EnsureJoinPurchasedFileForResolvedFastener FAILED")
            Return Nothing
        End If

        JoinLog(
        logCaption & " | OK" &
        " | row=" & res.CatalogMatch.RowIndex.ToString(Globalization.CultureInfo.InvariantCulture) &
        " | file=" & res.PurchasedFilePath
    )

        Return res

    End Function

    ''' <summary>
    ''' Plain variant: the thread comes from ResolveJoinPrzelotRepresentativeThreadText without the
    ''' context, and only the debug name and log caption differ from the fit variant.
    ''' </summary>
    Private Function BuildJoinPrzelotSelectedResolvedNut(ctx As RoboHoleExecutionContext) As RoboJoinResolvedFastener

        Return BuildJoinSelectedResolvedNutByThread(
        ctx,
        ResolveJoinPrzelotRepresentativeThreadText(),
        "JOIN_PRZELOT_NUT_RESOLVED_SELECTED_ROW",
        "PRZELOT NUT RESOLUTION"
    )

    End Function

    ''' <summary>
    ''' Fit variant: the thread comes from ResolveJoinPrzelotFitRepresentativeNutThreadText(ctx);
    ''' the rest of the path is the shared worker.
    ''' </summary>
    Private Function BuildJoinPrzelotFitSelectedResolvedNut(
    ctx As RoboHoleExecutionContext
) As RoboJoinResolvedFastener

        Return BuildJoinSelectedResolvedNutByThread(
        ctx,
        ResolveJoinPrzelotFitRepresentativeNutThreadText(ctx),
        "JOIN_PRZELOTFIT_NUT_RESOLVED_SELECTED_ROW",
        "PRZELOT FIT NUT RESOLUTION"
    )

    End Function

    ''' <summary>
    ''' Returns the first listed property whose value is non-blank after ToString and Trim. Absent
    ''' properties, null values and getter exceptions are skipped silently, and "" means none
    ''' matched. Example: an item with Name="M8" and no ColumnName yields "M8".
    ''' </summary>
    Private Function TryReadObjectPropertyString(instance As Object, ParamArray propertyNames() As String) As String

        If instance Is Nothing Then Return ""

        For Each propertyName In propertyNames
            If String.IsNullOrWhiteSpace(propertyName) Then Continue For

            Try
                Dim pi = instance.GetType().GetProperty(propertyName)
                If pi Is Nothing Then Continue For

                Dim v = pi.GetValue(instance, Nothing)
                If v Is Nothing Then Continue For

                Dim s = v.ToString().Trim()
                If Not String.IsNullOrWhiteSpace(s) Then
                    Return s
                End If
            Catch
            End Try
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Looks up a cell in a row DTO of no fixed shape, matching the column name trimmed and
    ''' case-insensitively, in two passes. The first pass tries dictionary-valued properties. The
    ''' second tries enumerable properties whose items expose a name-like and a value-like property.
    ''' Returns True only for non-blank text.
    ''' </summary>
    Private Function TryGetSnapshotRowCellTextLoose(
    rowDto As FastenerFamilyRowSnapshotDto,
    columnName As String,
    ByRef cellText As String
) As Boolean

        cellText = ""

        If rowDto Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(columnName) Then Return False

        Dim targetCol = columnName.Trim()

        Dim dictProps As String() = {"Cells", "Values", "ColumnValues", "ValuesByColumn", "ValuesByColumnName", "Data"}

        For Each propName In dictProps
            Try
                Dim pi = rowDto.GetType().GetProperty(propName)
                If pi Is Nothing Then Continue For

                Dim v = pi.GetValue(rowDto, Nothing)
                If v Is Nothing Then Continue For

                Dim dict = TryCast(v, System.Collections.IDictionary)
                If dict Is Nothing Then Continue For

                ' Keys are compared after ToString and Trim, so a key " Thread " matches column
                ' "thread".
                For Each keyObj In dict.Keys
                    Dim k = If(keyObj, "").ToString().Trim()
                    If Not String.Equals(k, targetCol, StringComparison.OrdinalIgnoreCase) Then Continue For

                    Dim rawVal = dict(keyObj)
                    cellText = If(rawVal, "").ToString().Trim()
                    ' The first matching key ends the whole search even when its value is blank,
                    ' returning False without trying later properties.
                    Return Not String.IsNullOrWhiteSpace(cellText)
                Next
            Catch
            End Try
        Next

        ' Fallback pass for rows that hold cells as a list of objects rather than a dictionary.
        Dim collProps As String() = {"Cells", "Values", "Items", "Data"}
        For Each propName In collProps
            Try
                Dim pi = rowDto.GetType().GetProperty(propName)
                If pi Is Nothing Then Continue For

                Dim v = pi.GetValue(rowDto, Nothing)
                If v Is Nothing Then Continue For

                Dim items = TryCast(v, System.Collections.IEnumerable)
                If items Is Nothing Then Continue For

                For Each item In items
                    If item Is Nothing Then Continue For

                    Dim cName = TryReadObjectPropertyString(item, "ColumnName", "Name", "Key", "Header", "Column")
                    If Not String.Equals(cName.Trim(), targetCol, StringComparison.OrdinalIgnoreCase) Then Continue For

                    cellText = TryReadObjectPropertyString(item, "Value", "Text", "RawValue", "DisplayValue", "CellValue")
                    ' As in the dictionary pass, the first item with a matching name decides the
                    ' result.
                    Return Not String.IsNullOrWhiteSpace(cellText)
                Next
            Catch
            End Try
        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the first non-blank ScrewSizeText in list order. Distinct does not change which
    ''' value comes first, so later differing sizes are ignored. Example: "M6", "m6", "M8" gives
    ''' "M6".
    ''' </summary>
    Private Function ResolveJoinPrzelotFitRepresentativeScrewSizeText() As String

        If _joinPrzelotFitResolvedPairs Is Nothing OrElse _joinPrzelotFitResolvedPairs.Count = 0 Then Return ""

        Dim vals = _joinPrzelotFitResolvedPairs.
            Where(Function(x) x IsNot Nothing).
            Select(Function(x) If(x.ScrewSizeText, "").Trim()).
            Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        If vals.Count = 0 Then Return ""

        Return vals(0)

    End Function

    ''' <summary>
    ''' Returns the smallest positive OuterFaceSpanMm across the pairs, rounded to 3 places away
    ''' from zero; zero or negative spans are dropped and 0.0 means none. Example: spans 12.3456, 0
    ''' and 10.0004 give 10.0.
    ''' </summary>
    Private Function ResolveJoinPrzelotFitRequiredShoulderLengthMm() As Double

        If _joinPrzelotFitResolvedPairs Is Nothing OrElse _joinPrzelotFitResolvedPairs.Count = 0 Then Return 0.0

        Dim vals = _joinPrzelotFitResolvedPairs.
            Where(Function(x) x IsNot Nothing).
            Select(Function(x) Math.Round(Math.Max(0.0, x.OuterFaceSpanMm), 3, MidpointRounding.AwayFromZero)).
            Where(Function(v) v > 0.0).
            ToList()

        If vals.Count = 0 Then Return 0.0

        Return Math.Round(vals.Min(), 3, MidpointRounding.AwayFromZero)

    End Function

    ''' <summary>
    ''' Turns a shoulder-screw row into a candidate. Fitted length comes from match.LengthMm and
    ''' thread length from the snapshot row, each clamped at 0 and rounded to 3 places. Returns
    ''' False with candidate left Nothing on any missing input, a binding that is not a shoulder
    ''' screw, or a non-positive length.
    ''' </summary>
    Private Function TryBuildJoinPrzelotFitScrewCandidate(
    snap As FastenerFamilySnapshotDto,
    rowDto As FastenerFamilyRowSnapshotDto,
    binding As FastenerBindingRow,
    match As RoboJoinCatalogMatch,
    ByRef candidate As RoboJoinPrzelotFitScrewCandidate
) As Boolean

        candidate = Nothing

        If snap Is Nothing Then Return False
        If rowDto Is Nothing Then Return False
        If binding Is Nothing Then Return False
        If match Is Nothing Then Return False
        If Not IsJoinShoulderScrewBinding(binding) Then Return False

        Dim fittedLengthMm As Double = Math.Round(Math.Max(0.0, match.LengthMm), 3, MidpointRounding.AwayFromZero)
        If fittedLengthMm <= 0.0 Then Return False

        Dim threadLengthMm As Double = 0.0
        If Not TryResolveJoinShoulderThreadLengthMmFromSnapshotRow(snap, rowDto, threadLengthMm) Then Return False

        threadLengthMm = Math.Round(Math.Max(0.0, threadLengthMm), 3, MidpointRounding.AwayFromZero)
        If threadLengthMm <= 0.0 Then Return False

        Dim threadDesignation As String = ""
        ' The result of the designation lookup is ignored; on failure the candidate is still built
        ' with an empty ThreadDesignation.
        TryResolveJoinShoulderThreadDesignationFromSnapshotRow(snap, rowDto, threadDesignation)

        ' Total is the rounded sum, e.g. fitted 20 and thread 8 give TotalLengthMm 28.
        candidate = New RoboJoinPrzelotFitScrewCandidate() With {
        .Match = match,
        .RowDto = rowDto,
        .ThreadDesignation = If(threadDesignation, "").Trim(),
        .FittedLengthMm = fittedLengthMm,
        .ThreadLengthMm = threadLengthMm,
        .TotalLengthMm = Math.Round(fittedLengthMm + threadLengthMm, 3, MidpointRounding.AwayFromZero)
    }

        Return True

    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first failure sets a reason code and returns False;
    ''' success sets "OK". Every minimum allows 0.001 mm of slack, so values equal after 3-place
    ''' rounding still pass.
    ''' </summary>
    Private Function EvaluateJoinPrzelotFitScrewCandidate(
    req As JoinPrzelotFitGlobalRequirements,
    candidate As RoboJoinPrzelotFitScrewCandidate,
    ByRef reason As String
) As Boolean

        reason = ""

        If req Is Nothing Then
            reason = "NO_REQUIREMENTS"
            Return False
        End If

        If candidate Is Nothing Then
            reason = "NO_CANDIDATE"
            Return False
        End If

        ' The virtual spacer is clamped at 0 and added twice to the floating-pin minimum but once
        ' to the clamp minimum.
        Dim virtualPerSideMm As Double = Math.Round(Math.Max(0.0, req.MinimumVirtualSpacerMm), 3, MidpointRounding.AwayFromZero)

        If candidate.TotalLengthMm + 0.001 < req.RequiredTotalMinMm Then
            reason = "TOTAL_LT_MIN"
            Return False
        End If

        If candidate.ThreadLengthMm + 0.001 < req.RequiredThreadMinMm Then
            reason = "THREAD_LT_MIN"
            Return False
        End If

        Select Case req.Semantics

            Case RoboJoinPrzelotFitSemantics.FloatingPin

                ' Example: FloatingRequiredFittedMinMm 10 with a spacer of 0.5 gives a minimum of
                ' 11; a fitted length of 10.998 fails, since 10.999 < 11.
                Dim floatingMinFittedMm As Double = Math.Round(Math.Max(0.0, req.FloatingRequiredFittedMinMm) + (2.0 * virtualPerSideMm), 3, MidpointRounding.AwayFromZero)
                If candidate.FittedLengthMm + 0.001 < floatingMinFittedMm Then
                    reason = "FITTED_LT_FLOATING_MIN_WITH_VIRTUAL"
                    Return False
                End If

            Case RoboJoinPrzelotFitSemantics.ClampMounting

                ' Clamp mounting needs a valid clamp window first; only the window's lower bound
                ' is tested against the fitted length here.
                If Not req.HasClampWindow Then
                    reason = "CLAMP_WINDOW_INVALID"
                    Return False
                End If

                Dim clampMinFittedMm As Double = Math.Round(Math.Max(0.0, req.ClampAllowedFittedMinMm) + virtualPerSideMm, 3, MidpointRounding.AwayFromZero)
                If candidate.FittedLengthMm + 0.001 < clampMinFittedMm Then
                    reason = "FITTED_LT_CLAMP_MIN_WITH_VIRTUAL"
                    Return False
                End If

            ' Any semantics value other than the two handled ones rejects the candidate.
            Case Else
                reason = "UNKNOWN_SEMANTICS"
                Return False

        End Select

        reason = "OK"
        Return True

    End Function


End Class
