' Reads the rows of a fastener content family's table into a list of catalog matches, each holding
' a row index, the raw primary and length cell text, a normalized primary key and a length in
' millimetres. The entry point tries a family snapshot found from the item's binding first. When
' no usable snapshot exists, or it yields no matches, it scans the live family table through
' late-bound reflection calls, and that live result is cached under a key built from family, kind
' and column names. Both paths trim cells, drop rows whose primary fails to normalize or whose
' length fails to parse, and build matches with the same fields. Further helpers check a selected
' match's length against the request's min/max catalog window and format a one-line summary of
' that window for logging.
Imports System.Globalization
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    '========================================================
    Private Function ReadJoinCatalogRowProbesWithSnapshotFallback(
        ByVal fam As ContentFamily,
        ByVal item As RoboJoinResolvedFastener
    ) As List(Of RoboJoinCatalogMatch)

        ' Starts as an empty list so that every early exit hands back an empty list rather than
        ' Nothing, and callers can test Count directly.
        Dim result As New List(Of RoboJoinCatalogMatch)()

        ' The fastener kind, column names and binding all come from the item, so a missing item,
        ' request or binding returns empty without trying the live read either.
        If item Is Nothing Then
            JoinLog("ReadJoinCatalogRowProbesWithSnapshotFallback | item = Nothing")
            Return result
        End If

        If item.SourceFastenerRequest Is Nothing Then
            JoinLog("ReadJoinCatalogRowProbesWithSnapshotFallback | SourceFastenerRequest = Nothing | " & item.DebugName)
            Return result
        End If

        If item.Binding Is Nothing Then
            JoinLog("ReadJoinCatalogRowProbesWithSnapshotFallback | Binding = Nothing | " & item.DebugName)
            Return result
        End If

        ' The snapshot is looked up from the binding, not from fam; fam is only used by the live
        ' fallback below.
        Dim snapFam As FastenerFamilySnapshotDto =
            FindJoinFamilySnapshotForBinding(item.Binding)

        ' An unusable snapshot goes straight to the live read. A usable one that yields zero
        ' matches also falls through to it, so an empty snapshot never blocks a live scan.
        If IsJoinFamilySnapshotUsable(snapFam) Then
            result = ReadJoinCatalogRowProbesFromSnapshot(
            snapFam,
            item.SourceFastenerRequest.Kind,
            item.PrimaryColumnName,
            item.LengthColumnName
        )

            If result IsNot Nothing AndAlso result.Count > 0 Then
                JoinLog(
                "ReadJoinCatalogRowProbesWithSnapshotFallback | SNAPSHOT HIT" &
                " | binding=" & item.BindingDisplayName &
                " | count=" & result.Count.ToString()
            )
                Return result
            End If

            JoinLog(
            "ReadJoinCatalogRowProbesWithSnapshotFallback | SNAPSHOT EMPTY -> LIVE FALLBACK" &
            " | binding=" & item.BindingDisplayName
        )
        Else
            JoinLog(
            "ReadJoinCatalogRowProbesWithSnapshotFallback | SNAPSHOT NOT AVAILABLE -> LIVE FALLBACK" &
            " | binding=" & item.BindingDisplayName
        )
        End If

        ' The live read uses the same kind and column names as the snapshot attempt, so matches
        ' from either source carry comparable keys and lengths.
        result = ReadJoinCatalogRowProbes(
        fam,
        item.SourceFastenerRequest.Kind,
        item.PrimaryColumnName,
        item.LengthColumnName
    )

        JoinLog(
        "ReadJoinCatalogRowProbesWithSnapshotFallback | LIVE RESULT" &
        " | binding=" & item.BindingDisplayName &
        " | count=" & CStr(If(result Is Nothing, 0, result.Count))
    )

        ' Keeps the contract that this method returns an empty list, never Nothing, whichever path
        ' produced the result.
        If result Is Nothing Then Return New List(Of RoboJoinCatalogMatch)()
        Return result
    End Function
    '========================================================


    '========================================================
    Private Function ReadJoinCatalogRowProbesFromSnapshot(
    ByVal snap As FastenerFamilySnapshotDto,
    ByVal fastenerKind As RoboJoinFastenerKind,
    ByVal primaryColumnInternalName As String,
    ByVal lengthColumnInternalName As String
) As List(Of RoboJoinCatalogMatch)

        ' Each failed precondition here returns an empty list without logging. The caller treats
        ' that the same as a snapshot with no rows and falls back to the live read.
        Dim result As New List(Of RoboJoinCatalogMatch)()

        If snap Is Nothing Then Return result
        If snap.Rows Is Nothing OrElse snap.Rows.Count = 0 Then Return result
        If snap.Columns Is Nothing OrElse snap.Columns.Count = 0 Then Return result
        If String.IsNullOrWhiteSpace(primaryColumnInternalName) Then Return result
        If String.IsNullOrWhiteSpace(lengthColumnInternalName) Then Return result

        ' Columns are checked once against the snapshot's column list before any row is read, so a
        ' missing column is logged once instead of every row being dropped silently.
        If Not SnapshotHasColumn(snap, primaryColumnInternalName) Then
            JoinLog(
            "ReadJoinCatalogRowProbesFromSnapshot | primary column NOT FOUND" &
            " | " & primaryColumnInternalName &
            " | snap=" & snap.SnapshotKey
        )
            Return result
        End If

        If Not SnapshotHasColumn(snap, lengthColumnInternalName) Then
            JoinLog(
            "ReadJoinCatalogRowProbesFromSnapshot | length column NOT FOUND" &
            " | " & lengthColumnInternalName &
            " | snap=" & snap.SnapshotKey
        )
            Return result
        End If

        ' Rows that fail to build are skipped one by one; a single bad row does not stop the scan.
        For Each rowDto As FastenerFamilyRowSnapshotDto In snap.Rows
            If rowDto Is Nothing Then Continue For

            Dim item As RoboJoinCatalogMatch =
            BuildJoinCatalogMatchFromSnapshotRow(
                rowDto,
                fastenerKind,
                primaryColumnInternalName,
                lengthColumnInternalName
            )

            If item Is Nothing Then Continue For
            result.Add(item)
        Next

        ' Sorting by RowIndex gives ascending row order, the same order the live scan produces by
        ' walking rows 1 to count. OrderBy is stable, so rows sharing an index keep their snapshot
        ' order.
        result = result.OrderBy(Function(x) x.RowIndex).ToList()

        JoinLog(
        "ReadJoinCatalogRowProbesFromSnapshot | OK" &
        " | snap=" & snap.SnapshotKey &
        " | count=" & result.Count.ToString()
    )

        Return result
    End Function
    '========================================================


    '========================================================
    Private Function BuildJoinCatalogMatchFromSnapshotRow(
    ByVal rowDto As FastenerFamilyRowSnapshotDto,
    ByVal fastenerKind As RoboJoinFastenerKind,
    ByVal primaryColumnInternalName As String,
    ByVal lengthColumnInternalName As String
) As RoboJoinCatalogMatch

        If rowDto Is Nothing Then Return Nothing
        ' Row indexes are treated as 1-based, matching the live path; zero or a negative index
        ' marks the row as invalid.
        If rowDto.RowIndex <= 0 Then Return Nothing

        Dim primaryRaw As String = ""
        ' A row with no value entry for either column is dropped entirely, not given an empty
        ' cell.
        If Not TryGetSnapshotRowCellText(rowDto, primaryColumnInternalName, primaryRaw) Then Return Nothing

        Dim lengthRaw As String = ""
        If Not TryGetSnapshotRowCellText(rowDto, lengthColumnInternalName, lengthRaw) Then Return Nothing

        ' Text from TryGetSnapshotRowCellText is already trimmed and never Nothing, so this step
        ' only changes anything for other inputs; it keeps this builder's handling the same as the
        ' live builder's.
        primaryRaw = (If(primaryRaw, "")).Trim()
        lengthRaw = (If(lengthRaw, "")).Trim()

        If String.IsNullOrWhiteSpace(primaryRaw) Then Return Nothing
        If String.IsNullOrWhiteSpace(lengthRaw) Then Return Nothing

        ' The primary key depends on the fastener kind. A dowel whose diameter parses to 8.12345
        ' gets the key "8.123", and kinds other than Screw or Dowel get an empty key, so their
        ' rows are dropped on the next line.
        Dim primaryNormalized As String =
        NormalizeJoinCatalogPrimaryRaw(fastenerKind, primaryRaw)

        If String.IsNullOrWhiteSpace(primaryNormalized) Then Return Nothing

        Dim lengthMm As Double = 0.0
        ' The length must parse to millimetres, or the whole row is dropped; a row is never kept
        ' with a zero length.
        If Not TryParseJoinLengthMm(lengthRaw, lengthMm) Then Return Nothing

        ' IsPrimaryMatch and IsLengthMatch are left at their defaults here; this builder only
        ' fills the probe data.
        Return New RoboJoinCatalogMatch() With {
        .RowIndex = rowDto.RowIndex,
        .PrimaryRaw = primaryRaw,
        .LengthRaw = lengthRaw,
        .PrimaryNormalized = primaryNormalized,
        .LengthMm = lengthMm
    }
    End Function
    '========================================================


    '========================================================
    Private Function SnapshotHasColumn(
    ByVal snap As FastenerFamilySnapshotDto,
    ByVal internalName As String
) As Boolean

        ' Column names are compared trimmed and case-insensitively, so a stored " Len " matches a
        ' requested "len". Null column entries are skipped instead of failing the check.
        If snap Is Nothing Then Return False
        If snap.Columns Is Nothing OrElse snap.Columns.Count = 0 Then Return False
        If String.IsNullOrWhiteSpace(internalName) Then Return False

        For Each colDto As FastenerFamilyColumnSnapshotDto In snap.Columns
            If colDto Is Nothing Then Continue For

            If String.Equals(
            (If(colDto.InternalName, "")).Trim(),
            internalName.Trim(),
            StringComparison.OrdinalIgnoreCase
        ) Then
                Return True
            End If
        Next

        Return False
    End Function
    '========================================================


    '========================================================
    Private Function TryGetSnapshotRowCellText(
    ByVal rowDto As FastenerFamilyRowSnapshotDto,
    ByVal columnInternalName As String,
    ByRef text As String
) As Boolean

        ' The output is reset first, so every False return leaves it as an empty string rather
        ' than Nothing or a stale value.
        text = ""

        If rowDto Is Nothing Then Return False
        If rowDto.Values Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(columnInternalName) Then Return False

        ' A linear scan with a trimmed, case-insensitive key compare finds keys stored with
        ' different casing or padding; the first such key wins. A found key returns True even when
        ' its value is empty, and the row builder then rejects the empty text.
        For Each kv As KeyValuePair(Of String, String) In rowDto.Values
            If String.Equals(
            (If(kv.Key, "")).Trim(),
            columnInternalName.Trim(),
            StringComparison.OrdinalIgnoreCase
        ) Then
                text = (If(kv.Value, "")).Trim()
                Return True
            End If
        Next

        Return False
    End Function
    '========================================================


    '========================================================
    Private Function ResolveJoinRequiredLengthMm(
    ByVal req As RoboJoinFastenerRequest
) As Double

        ' A missing request, missing length info or a non-positive required length all collapse to
        ' 0.0, so a required length of -5 comes back as 0.0 and zero means no usable length.
        If req Is Nothing Then Return 0.0
        If req.Length Is Nothing Then Return 0.0
        If req.Length.RequiredLengthMm <= 0.0 Then Return 0.0

        Return req.Length.RequiredLengthMm
    End Function
    '========================================================


    '========================================================
    Private Function ValidateJoinSelectedCatalogMatchAgainstWindow(
    ByVal item As RoboJoinResolvedFastener,
    ByRef reason As String
) As Boolean

        ' The reason is always overwritten, so callers can log it after any return.
        reason = ""

        If item Is Nothing Then
            reason = "item = Nothing"
            Return False
        End If

        If item.SourceFastenerRequest Is Nothing Then
            reason = "SourceFastenerRequest = Nothing"
            Return False
        End If

        If item.CatalogMatch Is Nothing Then
            reason = "CatalogMatch = Nothing"
            Return False
        End If

        Dim req As RoboJoinFastenerRequest = item.SourceFastenerRequest
        Dim lenInfo As RoboJoinLengthInfo = req.Length

        If lenInfo Is Nothing Then
            reason = "Length = Nothing"
            Return False
        End If

        ' A missing or invalid window counts as a pass with reason "NO_WINDOW"; because this
        ' returns True, callers must read the reason to tell it apart from "OK".
        If Not lenInfo.IsWindowValid OrElse Not lenInfo.HasCatalogWindow() Then
            reason = "NO_WINDOW"
            Return True
        End If

        Dim selectedLen As Double = item.CatalogMatch.LengthMm

        ' A non-positive selected length fails before the window comparison, even though it is not
        ' checked against the window itself.
        If selectedLen <= 0.0 Then
            reason = "selected length <= 0"
            Return False
        End If

        ' A 0.001 mm tolerance applies on each side. With min 20, a selected 19.9995 passes
        ' because 19.9995 + 0.001 is at least 20, while 19.998 fails; with max 40, 40.0009 passes
        ' and 40.002 fails.
        If selectedLen + 0.001 < lenInfo.MinCatalogLengthMm Then
            ' The format "0.############" with the invariant culture prints up to twelve decimals,
            ' drops trailing zeros and always uses a dot, so 20.5 prints as "20.5" and 20 prints
            ' as "20".
            reason = "selected length below min window" &
                 " | selected=" & selectedLen.ToString("0.############", CultureInfo.InvariantCulture) &
                 " | min=" & lenInfo.MinCatalogLengthMm.ToString("0.############", CultureInfo.InvariantCulture)
            Return False
        End If

        If selectedLen > lenInfo.MaxCatalogLengthMm + 0.001 Then
            reason = "selected length above max window" &
                 " | selected=" & selectedLen.ToString("0.############", CultureInfo.InvariantCulture) &
                 " | max=" & lenInfo.MaxCatalogLengthMm.ToString("0.############", CultureInfo.InvariantCulture)
            Return False
        End If

        reason = "OK"
        Return True
    End Function
    '========================================================


    '========================================================
    Private Function BuildJoinCatalogWindowValidationSummary(
    ByVal item As RoboJoinResolvedFastener
) As String

        ' Each missing piece returns a short marker string instead of throwing, so the summary can
        ' always be logged. The summary only prints the values and applies no tolerance or
        ' pass/fail judgement.
        If item Is Nothing Then
            Return "JOIN CATALOG WINDOW CHECK | item=Nothing"
        End If

        If item.SourceFastenerRequest Is Nothing Then
            Return "JOIN CATALOG WINDOW CHECK | req=Nothing"
        End If

        If item.CatalogMatch Is Nothing Then
            Return "JOIN CATALOG WINDOW CHECK | match=Nothing"
        End If

        Dim req As RoboJoinFastenerRequest = item.SourceFastenerRequest
        Dim lenInfo As RoboJoinLengthInfo = req.Length

        If lenInfo Is Nothing Then
            Return "JOIN CATALOG WINDOW CHECK | req=" & req.DebugName & " | len=Nothing"
        End If

        Return "JOIN CATALOG WINDOW CHECK" &
           " | req=" & req.DebugName &
           " | selected=" & item.CatalogMatch.LengthMm.ToString("0.############", CultureInfo.InvariantCulture) &
           " | min=" & lenInfo.MinCatalogLengthMm.ToString("0.############", CultureInfo.InvariantCulture) &
           " | pref=" & lenInfo.PreferredCatalogLengthMm.ToString("0.############", CultureInfo.InvariantCulture) &
           " | max=" & lenInfo.MaxCatalogLengthMm.ToString("0.############", CultureInfo.InvariantCulture) &
           " | validWindow=" & lenInfo.IsWindowValid.ToString()
    End Function
    '========================================================

    '========================================================
    Private Function BuildJoinCatalogProbeCacheKey(
    ByVal fam As ContentFamily,
    ByVal fastenerKind As RoboJoinFastenerKind,
    ByVal primaryColumnInternalName As String,
    ByVal lengthColumnInternalName As String
) As String

        ' Reading InternalName is wrapped in Try so a failing property read leaves the family part
        ' of the key empty instead of aborting the probe.
        Dim famKey As String = ""
        If fam IsNot Nothing Then
            Try
                famKey = (If(fam.InternalName, "")).Trim()
            Catch
                famKey = ""
            End Try
        End If

        ' The column parts are uppercased but the family part is not. Family "ABC", kind Screw,
        ' columns "size" and " len " give "ABC|Screw|SIZE|LEN", so differently cased column names
        ' share one entry while family name casing does not.
        Return String.Join("|", New String() {
        famKey,
        fastenerKind.ToString(),
        (If(primaryColumnInternalName, "")).Trim().ToUpperInvariant(),
        (If(lengthColumnInternalName, "")).Trim().ToUpperInvariant()
    })
    End Function
    '========================================================


    '========================================================
    ' LEKTÜR SCROLL:
    ' ReadJoinCatalogRowProbes
    ' -> tek tarama ile tüm row'ları okur
    ' -> primary + length ham değerlerini alır
    ' -> kind'a göre primary normalize eder
    ' -> legacy row probe listesi döner
    Private Function ReadJoinCatalogRowProbes(
    ByVal fam As ContentFamily,
    ByVal fastenerKind As RoboJoinFastenerKind,
    ByVal primaryColumnInternalName As String,
    ByVal lengthColumnInternalName As String
) As List(Of RoboJoinCatalogMatch)

        Dim probeCacheKey As String =
        BuildJoinCatalogProbeCacheKey(fam, fastenerKind, primaryColumnInternalName, lengthColumnInternalName)

        Dim cached As RoboJoinCatalogProbeCacheEntry = Nothing
        ' The cache is checked before the fam and column checks below, so a key with an empty
        ' family part can still be served from the cache.
        If Not String.IsNullOrWhiteSpace(probeCacheKey) Then
            ' An entry whose Items is Nothing counts as a miss and is rebuilt by a full scan.
            If _joinCatalogProbeCache.TryGetValue(probeCacheKey, cached) Then
                If cached IsNot Nothing AndAlso cached.Items IsNot Nothing Then
                    JoinLog(
                    "ReadJoinCatalogRowProbes | CACHE HIT" &
                    " | key=" & probeCacheKey &
                    " | count=" & cached.Items.Count.ToString()
                )

                    ' A cache hit returns fresh copies with both match flags reset to False, so
                    ' callers that change the returned matches never alter the cached entry.
                    Return cached.Items.
                    Select(Function(x) New RoboJoinCatalogMatch() With {
                    .RowIndex = x.RowIndex,
                    .PrimaryRaw = x.PrimaryRaw,
                    .LengthRaw = x.LengthRaw,
                    .PrimaryNormalized = x.PrimaryNormalized,
                    .LengthMm = x.LengthMm,
                    .IsPrimaryMatch = False,
                    .IsLengthMatch = False
                }).
                    ToList()
                End If
            End If
        End If

        ' Reached only on a cache miss; every early return from here down leaves the cache
        ' unchanged, so the next call scans again.
        Dim result As New List(Of RoboJoinCatalogMatch)()

        If fam Is Nothing Then Return result
        If String.IsNullOrWhiteSpace(primaryColumnInternalName) Then Return result
        If String.IsNullOrWhiteSpace(lengthColumnInternalName) Then Return result

        Dim cols As ContentTableColumns = Nothing
        ' Reading TableColumns can throw; the error is logged and the probe returns empty without
        ' caching.
        Try
            cols = fam.TableColumns
        Catch ex As Exception
            JoinLog("ReadJoinCatalogRowProbes | TableColumns ERROR: " & ex.Message)
            Return result
        End Try

        If cols Is Nothing OrElse cols.Count <= 0 Then Return result

        ' Column indexes are 1-based and 0 means not found, which the "<= 0" test below relies on.
        Dim primaryColIndex As Integer =
        FindJoinContentTableColumnIndex(cols, primaryColumnInternalName)

        Dim lengthColIndex As Integer =
        FindJoinContentTableColumnIndex(cols, lengthColumnInternalName)

        If primaryColIndex <= 0 OrElse lengthColIndex <= 0 Then
            JoinLog(
            "ReadJoinCatalogRowProbes | column index not found" &
            " | primaryCol=" & primaryColumnInternalName &
            " | lengthCol=" & lengthColumnInternalName
        )
            Return result
        End If

        Dim rowsObj As Object = Nothing
        ' The rows collection is fetched by reflection and then handled as a plain Object through
        ' the late-bound helpers.
        If Not TryGetJoinFamilyTableRowsObject(fam, rowsObj) Then
            JoinLog("ReadJoinCatalogRowProbes | TableRows not available")
            Return result
        End If

        Dim rowCount As Integer = 0
        If Not TryGetJoinLateBoundCount(rowsObj, rowCount) Then
            JoinLog("ReadJoinCatalogRowProbes | row count not available")
            Return result
        End If

        ' A table with zero rows returns empty before the cache store, so it is not cached and is
        ' read again on the next call.
        If rowCount <= 0 Then Return result

        ' Rows are visited 1 to rowCount. A row whose fetch fails is skipped, but the index still
        ' advances, so RowIndex always records the row's position in the table.
        For rowIndex As Integer = 1 To rowCount
            Dim rowObj As Object = Nothing
            If Not TryGetJoinLateBoundItem(rowsObj, rowIndex, rowObj) Then Continue For
            If rowObj Is Nothing Then Continue For
            Dim item As RoboJoinCatalogMatch

            item = BuildJoinCatalogMatchFromRow(
            rowObj,
            rowIndex,
            fastenerKind,
            primaryColumnInternalName,
            primaryColIndex,
            lengthColumnInternalName,
            lengthColIndex
        )

            If item Is Nothing Then Continue For
            result.Add(item)
        Next

        ' The stored copy is kept separate from the returned list. A scan that built zero matches
        ' from existing rows is still stored, so later calls get an empty list from the cache
        ' without rescanning.
        If Not String.IsNullOrWhiteSpace(probeCacheKey) Then
            _joinCatalogProbeCache(probeCacheKey) =
            New RoboJoinCatalogProbeCacheEntry() With {
            .Items = result.
                Select(Function(x) New RoboJoinCatalogMatch() With {
                    .RowIndex = x.RowIndex,
                    .PrimaryRaw = x.PrimaryRaw,
                    .LengthRaw = x.LengthRaw,
                    .PrimaryNormalized = x.PrimaryNormalized,
                    .LengthMm = x.LengthMm,
                    .IsPrimaryMatch = False,
                    .IsLengthMatch = False
                }).
                ToList()
        }

            JoinLog(
            "ReadJoinCatalogRowProbes | CACHE STORE" &
            " | key=" & probeCacheKey &
            " | count=" & result.Count.ToString()
        )
        End If

        ' The caller gets the original list, not the cached copy, so changes to it do not reach
        ' the cache.
        Return result
    End Function
    '========================================================


    '========================================================
    ' LEKTÜR SCROLL:
    ' BuildJoinCatalogMatchFromRow
    ' -> tek row'dan primary/length ikilisini okur
    ' -> primary kind'a göre normalize edilir
    ' -> length mm'ye parse edilir
    ' -> eşleşmeye hazır catalog match nesnesi döner
    Private Function BuildJoinCatalogMatchFromRow(
    ByVal rowObj As Object,
    ByVal rowIndex As Integer,
    ByVal fastenerKind As RoboJoinFastenerKind,
    ByVal primaryColumnInternalName As String,
    ByVal primaryColIndex As Integer,
    ByVal lengthColumnInternalName As String,
    ByVal lengthColIndex As Integer
) As RoboJoinCatalogMatch

        ' Rejects the same inputs as the snapshot builder: no row, or an index below 1.
        If rowObj Is Nothing Then Return Nothing
        If rowIndex <= 0 Then Return Nothing

        Dim primaryRawObj As Object = Nothing
        ' Each cell is read by column name first and then by column index, through
        ' TryGetJoinCatalogCellRawValue; if either cell can't be read, the row is dropped.
        If Not TryGetJoinCatalogCellRawValue(rowObj, primaryColumnInternalName, primaryColIndex, primaryRawObj) Then
            Return Nothing
        End If

        Dim lengthRawObj As Object = Nothing
        If Not TryGetJoinCatalogCellRawValue(rowObj, lengthColumnInternalName, lengthColIndex, lengthRawObj) Then
            Return Nothing
        End If

        Dim primaryRaw As String = ""
        Try
            ' The invariant culture makes a numeric cell such as 12.5 become "12.5" whatever the
            ' machine locale; a null cell becomes an empty string and is rejected below.
            primaryRaw = Convert.ToString(primaryRawObj, CultureInfo.InvariantCulture)
        Catch
            primaryRaw = ""
        End Try

        Dim lengthRaw As String = ""
        Try
            lengthRaw = Convert.ToString(lengthRawObj, CultureInfo.InvariantCulture)
        Catch
            lengthRaw = ""
        End Try

        primaryRaw = (If(primaryRaw, "")).Trim()
        lengthRaw = (If(lengthRaw, "")).Trim()

        If String.IsNullOrWhiteSpace(primaryRaw) Then Return Nothing
        If String.IsNullOrWhiteSpace(lengthRaw) Then Return Nothing

        Dim primaryNormalized As String =
        NormalizeJoinCatalogPrimaryRaw(fastenerKind, primaryRaw)

        If String.IsNullOrWhiteSpace(primaryNormalized) Then Return Nothing

        Dim lengthMm As Double = 0.0
        If Not TryParseJoinLengthMm(lengthRaw, lengthMm) Then Return Nothing

        Return New RoboJoinCatalogMatch() With {
        .RowIndex = rowIndex,
        .PrimaryRaw = primaryRaw,
        .LengthRaw = lengthRaw,
        .PrimaryNormalized = primaryNormalized,
        .LengthMm = lengthMm
    }
    End Function
    '========================================================


    '========================================================
    ' LEKTÜR SCROLL:
    ' NormalizeJoinCatalogPrimaryRaw
    ' -> screw: thread designation normalize eder
    ' -> dowel: diameter'ı mm string olarak normalize eder
    ' -> böylece tüm match zinciri aynı anahtar formatında yürür
    Private Function NormalizeJoinCatalogPrimaryRaw(
    ByVal fastenerKind As RoboJoinFastenerKind,
    ByVal raw As String
) As String

        ' Empty or whitespace input yields an empty key for every kind, which the callers treat as
        ' a dropped row.
        If String.IsNullOrWhiteSpace(raw) Then Return ""

        Select Case fastenerKind
            Case RoboJoinFastenerKind.Screw
                Return NormalizeJoinThreadDesignation(raw)

            Case RoboJoinFastenerKind.Dowel
                Dim diaMm As Double = 0.0
                If Not TryParseJoinDiameterMm(raw, diaMm) Then Return ""
                ' Rounding to three decimals gives dowel keys a fixed shape: a diameter of 6.0
                ' gives "6", and 7.9999 rounds to 8.0 and gives "8".
                Return Math.Round(diaMm, 3).ToString(CultureInfo.InvariantCulture)
        End Select

        ' Kinds other than Screw and Dowel fall out of the Select and get an empty key, so both
        ' row builders drop every row for them.
        Return ""
    End Function
    '========================================================


    '========================================================
    Private Function FindJoinContentTableColumnIndex(
    ByVal cols As ContentTableColumns,
    ByVal internalName As String
) As Integer

        ' Returns the 1-based column position, or 0 when nothing matches; 0 is never a valid
        ' column here.
        If cols Is Nothing Then Return 0
        If String.IsNullOrWhiteSpace(internalName) Then Return 0

        Dim colCount As Integer = cols.Count
        For i As Integer = 1 To colCount
            Dim col As ContentTableColumn = Nothing
            Try
                ' A column that fails to load or whose name can't be read is skipped, so one bad
                ' column does not stop the search.
                col = cols.Item(i)
            Catch
                col = Nothing
            End Try

            If col Is Nothing Then Continue For

            Dim curName As String = ""
            Try
                curName = (If(col.InternalName, "")).Trim()
            Catch
                curName = ""
            End Try

            ' The first column whose trimmed name matches without regard to case wins; later
            ' duplicates are never reached.
            If String.Equals(curName, internalName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next

        Return 0
    End Function

    Private Function TryGetJoinFamilyTableRowsObject(
    ByVal fam As ContentFamily,
    ByRef rowsObj As Object
) As Boolean

        rowsObj = Nothing
        If fam Is Nothing Then Return False

        Try
            ' TableRows is read as a public instance property through reflection, and any
            ' exception becomes a False return with rowsObj left as Nothing.
            rowsObj = fam.GetType().InvokeMember(
            "TableRows",
            Reflection.BindingFlags.Instance Or
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.GetProperty,
            Nothing,
            fam,
            Nothing)
        Catch
            rowsObj = Nothing
        End Try

        Return rowsObj IsNot Nothing
    End Function

    Private Function TryGetJoinLateBoundCount(
    ByVal obj As Object,
    ByRef count As Integer
) As Boolean

        count = 0
        If obj Is Nothing Then Return False

        Try
            Dim rawValue As Object = obj.GetType().InvokeMember(
            "Count",
            Reflection.BindingFlags.Instance Or
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.GetProperty,
            Nothing,
            obj,
            Nothing)

            If rawValue Is Nothing Then Return False
            ' The late-bound Count is converted to Int32 with the invariant culture; a Nothing
            ' value, a failed conversion or a negative count all give False.
            count = Convert.ToInt32(rawValue, CultureInfo.InvariantCulture)
            Return count >= 0
        Catch
            count = 0
            Return False
        End Try
    End Function

    Private Function TryGetJoinLateBoundItem(
    ByVal obj As Object,
    ByVal index As Integer,
    ByRef item As Object
) As Boolean

        item = Nothing
        If obj Is Nothing Then Return False
        If index <= 0 Then Return False

        Try
            ' Item is tried first as a method. If that throws or returns Nothing, it is tried
            ' again as an indexed property getter with the same 1-based index, and only a
            ' non-Nothing result counts as success.
            item = obj.GetType().InvokeMember(
            "Item",
            Reflection.BindingFlags.Instance Or
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.InvokeMethod,
            Nothing,
            obj,
            New Object() {index})
        Catch
            item = Nothing
        End Try

        If item IsNot Nothing Then Return True

        Try
            item = obj.GetType().InvokeMember(
            "Item",
            Reflection.BindingFlags.Instance Or
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.GetProperty,
            Nothing,
            obj,
            New Object() {index})
        Catch
            item = Nothing
        End Try

        Return item IsNot Nothing
    End Function

    Private Function TryGetJoinCatalogCellRawValue(
    ByVal rowObj As Object,
    ByVal columnInternalName As String,
    ByVal columnIndex As Integer,
    ByRef rawValue As Object
) As Boolean

        rawValue = Nothing
        If rowObj Is Nothing Then Return False

        ' Accessors are tried in a fixed order: GetCellValue by name, Item by name, GetCellValue
        ' by index, then Item by index. The first that succeeds supplies the value, and a blank
        ' name or an index below 1 skips that pair.
        If Not String.IsNullOrWhiteSpace(columnInternalName) Then
            If TryInvokeJoinRowAccessor(rowObj, "GetCellValue", New Object() {columnInternalName}, rawValue) Then
                Return True
            End If

            If TryInvokeJoinRowAccessor(rowObj, "Item", New Object() {columnInternalName}, rawValue) Then
                Return True
            End If
        End If

        If columnIndex > 0 Then
            If TryInvokeJoinRowAccessor(rowObj, "GetCellValue", New Object() {columnIndex}, rawValue) Then
                Return True
            End If

            If TryInvokeJoinRowAccessor(rowObj, "Item", New Object() {columnIndex}, rawValue) Then
                Return True
            End If
        End If

        Return False
    End Function

End Class
