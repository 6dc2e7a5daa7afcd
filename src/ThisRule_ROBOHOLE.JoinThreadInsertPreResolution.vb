' Picks which catalog row of a threaded-insert fastener family to use for a join, and runs the
' insert for groups of projected threaded holes, one group per thread.
' ExecuteJoinThreadInsertPreResolution checks the selected Insert binding and finds its family
' snapshot. It then works out the target screw thread and keeps the snapshot rows whose normalized
' primary value equals that normalized thread. From these it picks a row and stores the result in
' _joinThreadInsertLastPreResolution. RefreshAndInsertProjectionGwintThreadInsertGroups puts each
' group's stored result into that same field before calling ExecuteJoinThreadInsertDirectInsert,
' so the field is shared state between the steps. Failures are reported by a message box or a log
' line and a False return.
Imports System.Threading
Imports System.Globalization
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports Application = System.Windows.Application
Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing
Imports Forms = System.Windows.Forms
Imports WinForms = System.Windows.Forms
Imports System.Text.RegularExpressions
Imports Inventor

Imports Autodesk.Inventor.Interop
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

#Region "ROBOHOLE - PRE-RESOLVE JOIN INSERT WKLADKA GWINTOWANA THREAD"

    ''' <summary>
    ''' Accepts the binding named in the request only if its kind is "Insert" and it has both a
    ''' primary and a length column name. Each failed check writes its own log line and returns
    ''' Nothing, which ExecuteJoinThreadInsertPreResolution turns into a message box.
    ''' </summary>
    Private Function ResolveJoinThreadInsertSelectedBinding(ctx As RoboHoleExecutionContext) As FastenerBindingRow
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("ResolveJoinThreadInsertSelectedBinding | ctx/req = Nothing")
            Return Nothing
        End If

        Dim selectedDisp As String = If(ctx.Req.JoinSelectedInsertBindingDisplayName, "").Trim()
        If String.IsNullOrWhiteSpace(selectedDisp) Then
            JoinLog("ResolveJoinThreadInsertSelectedBinding | JoinSelectedInsertBindingDisplayName empty")
            Return Nothing
        End If

        Dim binding As FastenerBindingRow = ResolveJoinBindingByDisplayName(selectedDisp)
        If binding Is Nothing Then
            JoinLog("ResolveJoinThreadInsertSelectedBinding | binding not found | " & selectedDisp)
            Return Nothing
        End If

        ' The kind is trimmed and compared ignoring case, so " insert " passes, while a null kind
        ' compares as empty and fails.
        If Not String.Equals((If(binding.Kind, "")).Trim(), "Insert", StringComparison.OrdinalIgnoreCase) Then
            JoinLog("ResolveJoinThreadInsertSelectedBinding | binding is not Insert | " & selectedDisp & " | kind=" & binding.Kind)
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace((If(binding.PrimaryColumnName, "")).Trim()) Then
            JoinLog("ResolveJoinThreadInsertSelectedBinding | empty PrimaryColumnName | " & selectedDisp)
            Return Nothing
        End If

        ' The length column is required here, even though
        ' BuildJoinCatalogMatchFromSnapshotRowForInsertBinding copes with an empty one, so every
        ' candidate row has a column to read its insert length from.
        If String.IsNullOrWhiteSpace((If(binding.LengthColumnName, "")).Trim()) Then
            JoinLog("ResolveJoinThreadInsertSelectedBinding | empty LengthColumnName | " & selectedDisp)
            Return Nothing
        End If

        Return binding
    End Function

    ''' <summary>
    ''' Sources are tried in a fixed priority, and the first non-blank one wins. The order is: the
    ''' override field; in projection insert mode, the side A session; the request's Wz.ScrewSize;
    ''' then the connection kind (side A session for Gwint, side B fit for PodSrube). An empty
    ''' string is returned when all fail, and the caller treats it as an error.
    ''' </summary>
    Private Function ResolveJoinRequestedThreadInsertFinalThreadDesignation(ctx As RoboHoleExecutionContext) As String
        If Not String.IsNullOrWhiteSpace(_joinThreadInsertRequestedThreadOverride) Then
            Return _joinThreadInsertRequestedThreadOverride.Trim()
        End If

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return ""

        Dim res As String = ""

        ' Projection mode requires the Gwint kind, so if side A gives nothing here and ScrewSize
        ' is blank, the Gwint branch below queries side A again and returns that same blank
        ' result.
        If IsProjectionInsertGwintThreadInsert(ctx) Then
            Dim sess As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA)
            res = ResolveJoinRepresentativeThreadDesignationFromSideASession(sess)
            If Not String.IsNullOrWhiteSpace(res) Then
                Return res.Trim()
            End If
        End If

        ' Any exception while reading Wz or ScrewSize is treated as "no screw size", so resolution
        ' falls through to the kind-based fallbacks instead of failing.
        Try
            res = (If(ctx.Req.Wz?.ScrewSize, "")).Trim()
        Catch
            res = ""
        End Try

        If Not String.IsNullOrWhiteSpace(res) Then
            Return res
        End If

        Dim kind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)

        If kind = RoboJoinConnectionKind.Gwint Then
            Dim sess As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA)
            res = ResolveJoinRepresentativeThreadDesignationFromSideASession(sess)
            Return (If(res, "")).Trim()
        End If

        If kind = RoboJoinConnectionKind.PodSrube Then
            Dim sess As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB)
            res = ResolveJoinRepresentativeThreadDesignationFromSideBSessionForPodSrubeFit(sess)
            Return (If(res, "")).Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Turns one snapshot row into a match, or Nothing if the row index is not positive, the
    ''' primary cell is missing or blank, or the primary value normalizes to blank. The length is
    ''' optional: a missing length column or a blank cell leaves LengthMm at 0.0, which
    ''' SelectBestJoinThreadInsertCatalogMatch treats as "no length".
    ''' </summary>
    Private Function BuildJoinCatalogMatchFromSnapshotRowForInsertBinding(rowDto As FastenerFamilyRowSnapshotDto,
                                                                      binding As FastenerBindingRow) As RoboJoinCatalogMatch
        If rowDto Is Nothing Then Return Nothing
        If binding Is Nothing Then Return Nothing
        If rowDto.RowIndex <= 0 Then Return Nothing

        Dim primaryCol As String = (If(binding.PrimaryColumnName, "")).Trim()
        Dim lengthCol As String = (If(binding.LengthColumnName, "")).Trim()

        If String.IsNullOrWhiteSpace(primaryCol) Then Return Nothing

        Dim primaryRaw As String = ""
        If Not TryGetSnapshotRowCellText(rowDto, primaryCol, primaryRaw) Then Return Nothing
        primaryRaw = (If(primaryRaw, "")).Trim()
        If String.IsNullOrWhiteSpace(primaryRaw) Then Return Nothing

        ' The requested thread is normalized by the same binding-aware function, which is what
        ' makes the equality test against PrimaryNormalized meaningful.
        Dim primaryNorm As String = NormalizeJoinCatalogPrimaryRawForBinding(binding, primaryRaw)
        If String.IsNullOrWhiteSpace(primaryNorm) Then Return Nothing

        Dim lengthRaw As String = ""
        Dim lengthMm As Double = 0.0
        If Not String.IsNullOrWhiteSpace(lengthCol) Then
            If TryGetSnapshotRowCellText(rowDto, lengthCol, lengthRaw) Then
                lengthRaw = (If(lengthRaw, "")).Trim()
                If Not String.IsNullOrWhiteSpace(lengthRaw) Then
                    ' The parse result is not checked; lengthMm keeps whatever the call leaves in
                    ' it.
                    TryParseJoinLengthMm(lengthRaw, lengthMm)
                End If
            End If
        End If

        Return New RoboJoinCatalogMatch() With {
        .RowIndex = rowDto.RowIndex,
        .PrimaryRaw = primaryRaw,
        .LengthRaw = lengthRaw,
        .PrimaryNormalized = primaryNorm,
        .LengthMm = lengthMm
    }
    End Function

    ''' <summary>
    ''' Prefers the shortest positive length, with ties broken by row index. For example, rows 5 (12
    ''' mm), 3 (8 mm), 7 (8 mm) and 9 (0 mm) give row 3. If no candidate has a positive length, the
    ''' lowest row index wins; for example, rows 9 and 4, both with 0 mm, give row 4.
    ''' </summary>
    Private Function SelectBestJoinThreadInsertCatalogMatch(candidates As List(Of RoboJoinCatalogMatch)) As RoboJoinCatalogMatch
        If candidates Is Nothing OrElse candidates.Count = 0 Then Return Nothing

        Dim pos As List(Of RoboJoinCatalogMatch) =
        candidates _
            .Where(Function(x) x IsNot Nothing AndAlso x.LengthMm > 0.0) _
            .OrderBy(Function(x) x.LengthMm) _
            .ThenBy(Function(x) x.RowIndex) _
            .ToList()

        If pos.Count > 0 Then Return pos(0)

        Return candidates _
        .Where(Function(x) x IsNot Nothing) _
        .OrderBy(Function(x) x.RowIndex) _
        .FirstOrDefault()
    End Function

    ''' <summary>
    ''' The output is cleared first, so a False return always leaves an empty string.
    ''' "Gwint1:Oznaczenie" is tried first, then each name in the list in order. The first trimmed,
    ''' non-blank cell wins.
    ''' </summary>
    Private Function TryResolveJoinThreadInsertCarrierThreadFromSnapshotRow(rowDto As FastenerFamilyRowSnapshotDto,
                                                                        ByRef carrierThreadDesignation As String) As Boolean
        carrierThreadDesignation = ""
        If rowDto Is Nothing Then Return False

        Dim outCarrierThread As String = ""

        If Me.TryGetSnapshotRowCellText(rowDto, "Gwint1:Oznaczenie", outCarrierThread) Then
            outCarrierThread = (If(outCarrierThread, "")).Trim()
            If Not String.IsNullOrWhiteSpace(outCarrierThread) Then
                carrierThreadDesignation = outCarrierThread
                Return True
            End If
        End If

        Dim cands As String() = New String() {
        "GWINT1:Oznaczenie",
        "GWINT_ZEW",
        "GWINTZEW",
        "THREAD_OUTER",
        "OUTER_THREAD",
        "THREAD_EXT",
        "MOUNT_THREAD",
        "MATERIAL_THREAD",
        "INSTALL_THREAD",
        "GWINT_MONTAZOWY",
        "GWINTMATERIALU",
        "BDM",
        "DN1",
        "ND1",
        "DN1:Oznaczenie",
        "ND1:Oznaczenie"
    }

        For Each colName As String In cands
            ' This is reset before each lookup, so text left by a failed earlier lookup cannot
            ' leak into the result.
            outCarrierThread = ""
            If Me.TryGetSnapshotRowCellText(rowDto, colName, outCarrierThread) Then
                outCarrierThread = (If(outCarrierThread, "")).Trim()
                If Not String.IsNullOrWhiteSpace(outCarrierThread) Then
                    carrierThreadDesignation = outCarrierThread
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Builds a sorted, comma-separated list of the distinct column internal names, with case
    ''' ignored. It is used only in the log line written when the carrier thread cannot be found.
    ''' For example, "dn1", "DN1" and "BDM" give "BDM, dn1", because Distinct keeps the first
    ''' spelling it sees.
    ''' </summary>
    Private Function BuildJoinThreadInsertAvailableColumnsSummary(snap As FastenerFamilySnapshotDto) As String
        If snap Is Nothing OrElse snap.Columns Is Nothing OrElse snap.Columns.Count = 0 Then Return ""

        Dim names As List(Of String) =
        snap.Columns _
            .Where(Function(x) x IsNot Nothing) _
            .Select(Function(x) (If(x.InternalName, "")).Trim()) _
            .Where(Function(x) Not String.IsNullOrWhiteSpace(x)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase) _
            .ToList()

        Return String.Join(", ", names)
    End Function

    ''' <summary>
    ''' The stored result is cleared first, so a skipped or failed run never leaves a result from an
    ''' earlier call. Skipping returns True so the caller goes on; every False return follows a
    ''' message box shown to the user.
    ''' </summary>
    Private Function ExecuteJoinThreadInsertPreResolution(ctx As RoboHoleExecutionContext) As Boolean
        _joinThreadInsertLastPreResolution = Nothing

        ' When the insert is not needed, this is not an error, so the run continues with no
        ' pre-resolution stored.
        If Not ShouldUseJoinThreadInsert(ctx) Then
            JoinLog("ExecuteJoinThreadInsertPreResolution | SKIPPED")
            Return True
        End If

        Dim binding As FastenerBindingRow = ResolveJoinThreadInsertSelectedBinding(ctx)
        If binding Is Nothing Then
            MsgBox("WKŁADKA GWINTOWANA: nie znaleziono poprawnego bindingu typu Insert." & vbCrLf & vbCrLf &
                   "Sprawdź combobox 'Wkładka CC' oraz settings.",
                   vbExclamation,
                   "WKŁADKA GWINTOWANA")
            Return False
        End If

        Dim snap As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(binding)
        If Not IsJoinFamilySnapshotUsable(snap) Then
            MsgBox("WKŁADKA GWINTOWANA: snapshot rodziny jest pusty albo niepoprawny." & vbCrLf & vbCrLf &
                   "Binding: " & binding.DisplayName,
                   vbExclamation,
                   "WKŁADKA GWINTOWANA")
            Return False
        End If

        Dim threadDesignation As String = ResolveJoinRequestedThreadInsertFinalThreadDesignation(ctx)
        If String.IsNullOrWhiteSpace(threadDesignation) Then
            MsgBox("WKŁADKA GWINTOWANA: nie udało się ustalić docelowego gwintu śruby.",
                   vbExclamation,
                   "WKŁADKA GWINTOWANA")
            Return False
        End If

        ' The target thread is normalized by the binding's rules so it can be compared with each
        ' row's normalized primary value.
        Dim requestedPrimaryNormalized As String = NormalizeJoinCatalogPrimaryRawForBinding(binding, threadDesignation)
        If String.IsNullOrWhiteSpace(requestedPrimaryNormalized) Then
            MsgBox("WKŁADKA GWINTOWANA: nie udało się znormalizować gwintu '" & threadDesignation & "'.",
                   vbExclamation,
                   "WKŁADKA GWINTOWANA")
            Return False
        End If

        Dim candidates As New List(Of RoboJoinCatalogMatch)()

        For Each rowDto As FastenerFamilyRowSnapshotDto In snap.Rows
            If rowDto Is Nothing Then Continue For

            Dim m As RoboJoinCatalogMatch = BuildJoinCatalogMatchFromSnapshotRowForInsertBinding(rowDto, binding)
            If m Is Nothing Then Continue For

            ' Matching ignores case and compares only the primary value; length plays no part in
            ' choosing candidates.
            If String.Equals(If(m.PrimaryNormalized, ""), requestedPrimaryNormalized, StringComparison.OrdinalIgnoreCase) Then
                candidates.Add(m)
            End If
        Next

        ' Sorting by row index keeps the stored and logged candidate list in catalog order;
        ' SelectBestJoinThreadInsertCatalogMatch applies its own ordering.
        candidates =
        candidates _
            .Where(Function(x) x IsNot Nothing) _
            .OrderBy(Function(x) x.RowIndex) _
            .ToList()

        Dim selectedMatch As RoboJoinCatalogMatch = SelectBestJoinThreadInsertCatalogMatch(candidates)

        JoinLogSep("THREAD INSERT PRE-RESOLUTION")
        JoinLog("Binding=" & binding.DisplayName &
            " | FinalThread=" & threadDesignation &
            " | PrimaryNorm=" & requestedPrimaryNormalized &
            " | Candidates=" & candidates.Count.ToString() &
            " | SelectedRow=" & If(selectedMatch Is Nothing, "-", selectedMatch.RowIndex.ToString()) &
            " | CarrierSide=" & ResolveJoinThreadInsertCarrierSide(ctx).ToString())

        If selectedMatch Is Nothing Then
            MsgBox("WKŁADKA GWINTOWANA: w snapshotcie rodziny nie znaleziono wiersza dla gwintu '" & threadDesignation & "'." & vbCrLf & vbCrLf &
                   "Binding: " & binding.DisplayName,
                   vbExclamation,
                   "WKŁADKA GWINTOWANA")
            Return False
        End If

        ' If the row lookup returns Nothing, the carrier thread stays empty, but the run still
        ' succeeds with SelectedRow set to Nothing.
        Dim selectedRow As FastenerFamilyRowSnapshotDto = FindJoinSnapshotRowByRowIndex(snap, selectedMatch.RowIndex)

        Dim resolvedCarrierThread As String = ""
        If selectedRow IsNot Nothing Then
            ' A missing carrier thread is only logged, with the available column names, and does
            ' not stop the pre-resolution.
            If Not TryResolveJoinThreadInsertCarrierThreadFromSnapshotRow(selectedRow, resolvedCarrierThread) Then
                JoinLog("ExecuteJoinThreadInsertPreResolution | carrier thread NOT RESOLVED from row | row=" & selectedMatch.RowIndex.ToString() & " | availableCols=[" & BuildJoinThreadInsertAvailableColumnsSummary(snap) & "]")
            End If
        End If

        ' The carrier side is evaluated again here, separately from the call in the log line
        ' above.
        Dim preRes As New RoboJoinThreadInsertPreResolutionResult() With {
        .Binding = binding,
        .Snapshot = snap,
        .SelectedRow = selectedRow,
        .SelectedMatch = selectedMatch,
        .RequestedFinalThreadDesignation = threadDesignation,
        .RequestedPrimaryNormalized = requestedPrimaryNormalized,
        .CarrierLogicalSide = ResolveJoinThreadInsertCarrierSide(ctx),
        .ResolvedCarrierThreadDesignation = resolvedCarrierThread,
        .Candidates = candidates
    }

        ' The result is published only once every required check has passed, so a non-Nothing
        ' value always has a binding, a snapshot, a selected match and a non-blank target thread.
        _joinThreadInsertLastPreResolution = preRes

        JoinLog("ExecuteJoinThreadInsertPreResolution | OK | row=" & selectedMatch.RowIndex.ToString() &
            " | finalThread=" & threadDesignation &
            " | insertLengthMm=" & selectedMatch.LengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | carrierThread=" & resolvedCarrierThread)

        Return True
    End Function

#End Region

#Region "ROBOHOLE - PROJECTION INSERT GWINT THREAD INSERT"

    ''' <summary>
    ''' True only in Otwor mode with projection insert fasteners enabled and a Gwint connection
    ''' kind. This same test changes thread resolution to read side A first.
    ''' </summary>
    Private Function IsProjectionInsertGwintThreadInsert(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        Return ctx.Req.ActiveMode = RoboHoleMode.Otwor AndAlso
           ctx.Req.UseProjectionInsertFasteners AndAlso
           ResolveJoinConnectionKindFromContext(ctx) = RoboJoinConnectionKind.Gwint
    End Function

    ''' <summary>
    ''' Groups side B session holes of the Thread kind by thread designation, ignoring case, and
    ''' collects each group's distinct feature names. Holes with no thread, no created feature or a
    ''' blank feature name are skipped. For example, M6/F1, m6/F2, M8/F3 and M6/F1 give M6:[F1, F2]
    ''' and M8:[F3]. Each group keeps the spelling it was first seen with, and its PreResolution is
    ''' left unset here.
    ''' </summary>
    Private Function BuildProjectionGwintInsertGroups() As List(Of ProjectionGwintInsertGroup)
        Dim groups As New List(Of ProjectionGwintInsertGroup)()
        Dim sessSideB As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB)

        If sessSideB Is Nothing Then Return groups

        For Each hole As SessionHole In sessSideB
            If hole Is Nothing Then Continue For
            If hole.HoleKind <> RoboJoinHoleKind.Thread Then Continue For

            Dim thread As String = (If(hole.ThreadDesignation, "")).Trim()
            If String.IsNullOrWhiteSpace(thread) Then Continue For

            Dim holeFeature As HoleFeature = hole.CreatedHoleFeature
            If holeFeature Is Nothing Then Continue For

            Dim featureName As String = (If(SafeGetHoleFeatureName(holeFeature), "")).Trim()
            If String.IsNullOrWhiteSpace(featureName) Then Continue For

            Dim grp As ProjectionGwintInsertGroup = groups.
            FirstOrDefault(Function(x) x IsNot Nothing AndAlso
                                       String.Equals(x.ThreadDesignation, thread, StringComparison.OrdinalIgnoreCase))

            If grp Is Nothing Then
                grp = New ProjectionGwintInsertGroup() With {
                .ThreadDesignation = thread
            }
                groups.Add(grp)
            End If

            If Not grp.FeatureNames.Any(Function(x) String.Equals(x, featureName, StringComparison.OrdinalIgnoreCase)) Then
                grp.FeatureNames.Add(featureName)
            End If
        Next

        Return groups
    End Function

    ''' <summary>
    ''' A null or empty group list counts as success. The side B session refresh must succeed before
    ''' any insert is attempted. The loop stops at the first group that has no pre-resolution or
    ''' whose insert fails, so groups already inserted stay in place.
    ''' </summary>
    Private Function RefreshAndInsertProjectionGwintThreadInsertGroups(ctx As RoboHoleExecutionContext,
                                                                   groups As List(Of ProjectionGwintInsertGroup)) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If groups Is Nothing OrElse groups.Count = 0 Then Return True

        If Not RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply(ctx, groups) Then
            JoinLog("PROJ-INSERT GWINT THREAD INSERT | GROUP SIDEB SESSION REFRESH FAILED")
            Return False
        End If

        For Each grp As ProjectionGwintInsertGroup In groups
            If grp Is Nothing Then Continue For

            If grp.PreResolution Is Nothing Then
                JoinLog("PROJ-INSERT GWINT THREAD INSERT | group preResolution empty | thread=" & grp.ThreadDesignation)
                Return False
            End If

            ' Each group's own result is placed in the shared field, so it is the one held there
            ' while ExecuteJoinThreadInsertDirectInsert runs for that group. After the loop, the
            ' field holds the last group's result.
            _joinThreadInsertLastPreResolution = grp.PreResolution

            If Not ExecuteJoinThreadInsertDirectInsert(ctx) Then
                JoinLog("PROJ-INSERT GWINT THREAD INSERT | GROUP DIRECT INSERT FAILED | thread=" & grp.ThreadDesignation)
                Return False
            End If
        Next

        Return True
    End Function

#End Region

End Class
