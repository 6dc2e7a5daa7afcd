Imports Inventor
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE

#Region "JOIN_CATALOG_CONTENT_CENTER"

    ''' <summary>
    ''' The Content Center family of a binding: by its content identifier first, else by walking
    ''' the category path to a family of the same internal (or display) name. Cached per binding.
    ''' </summary>
    Private Function ResolveJoinContentFamilyForBinding(binding As FastenerBindingRow) As ContentFamily
        ' A missing binding returns Nothing before any cache key is built or any lookup runs.
        If binding Is Nothing Then Return Nothing
        ' Results are cached by the snapshot key of the binding. Bindings that give the same key
        ' share one resolved family.
        Dim key As String = BuildJoinFamilySnapshotKey(binding)
        Dim cached As RoboJoinResolvedFamilyCacheEntry = Nothing
        ' A cache hit counts only when the entry holds a family. An entry with a Nothing family
        ' falls through to a fresh lookup.
        If _joinResolvedFamilyRuntimeCache.TryGetValue(key, cached) AndAlso cached IsNot Nothing AndAlso cached.Family IsNot Nothing Then
            Return cached.Family
        End If

        ' Failed lookups are not stored. A binding whose family cannot be found is searched again
        ' on every call.
        Dim fam As ContentFamily = FindJoinContentFamily(ThisApplication, binding)
        If fam Is Nothing Then Return Nothing
        ' The display and internal names are read once and kept with the family. A Nothing name
        ' becomes "" in the cache entry.
        _joinResolvedFamilyRuntimeCache(key) = New RoboJoinResolvedFamilyCacheEntry() With {
            .Family = fam,
            .ResolvedFamilyDisplayName = If(CStr(fam.DisplayName), ""),
            .ResolvedFamilyInternalName = If(CStr(fam.InternalName), "")}
        Return fam
    End Function

    ''' <summary>
    ''' The binding's family in the application's Content Center, uncached; the fastener binding
    ''' editor takes its snapshot from the same family.
    ''' </summary>
    Friend Shared Function FindJoinContentFamily(app As Object, binding As FastenerBindingRow) As ContentFamily
        ' fam stays Nothing unless one of the two lookups finds a ContentFamily. Any exception in
        ' either lookup also leaves it Nothing.
        Dim fam As ContentFamily = Nothing
        Try
            ' The application arrives as Object because the method is Shared and cannot use
            ' ThisApplication. ContentCenter is therefore read late-bound by name.
            Dim cc As Object = CallByName(app, "ContentCenter", CallType.Get)
            ' A Nothing or blank content identifier skips the direct lookup and goes straight to
            ' the tree walk.
            Dim id As String = If(binding.FamilyContentIdentifier, "").Trim()
            If id <> "" Then
                ' A failing or non-family GetContentObject result is swallowed, so the
                ' category-path walk still gets its chance.
                Try : fam = TryCast(cc.GetContentObject(id), ContentFamily) : Catch : fam = Nothing : End Try
            End If
            If fam Is Nothing Then
                ' The walk starts at the Content Center's top tree node and descends one child per
                ' path part.
                Dim node As Object = cc.TreeViewTopNode
                ' Both backslash and slash separate parts, and empty parts are dropped. "A\B//C"
                ' gives A, B, C, and an empty path leaves the walk at the top node.
                For Each part As String In If(binding.FamilyFullPath, "").Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim child As Object = Nothing
                    For Each c As Object In node.ChildNodes
                        ' Child nodes are matched by trimmed display name, ignoring case. The
                        ' first match wins.
                        If String.Equals(CStr(c.DisplayName).Trim(), part.Trim(), StringComparison.OrdinalIgnoreCase) Then child = c : Exit For
                    Next
                    ' The last part of the path may be the family itself, not a category.
                    If child Is Nothing Then Exit For
                    ' The walk only ever goes down. After a break, node is the deepest category
                    ' that matched.
                    node = child
                Next
                ' Families are searched only in that deepest matched node. Other categories are
                ' not looked at.
                For Each f As Object In node.Families
                    ' A family matches on either internal name or display name, ignoring case.
                    ' Only the binding's side of the comparison is trimmed.
                    If String.Equals(CStr(f.InternalName), If(binding.FamilyInternalName, "").Trim(), StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(CStr(f.DisplayName), If(binding.FamilyDisplayName, "").Trim(), StringComparison.OrdinalIgnoreCase) Then
                        ' TryCast gives Nothing for a non-family object. The loop still exits on
                        ' that name match.
                        fam = TryCast(f, ContentFamily)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' The log caption names ResolveJoinContentFamilyForBinding, the cached caller, so
            ' failures from both entry points appear under one caption.
            JoinLog("ResolveJoinContentFamilyForBinding | " & If(binding.DisplayName, "") & " | ex=" & ex.Message)
            fam = Nothing
        End Try
        Return fam
    End Function

    ''' <summary>
    ''' Makes (or reuses) the Content Center member file of the matched row and stores its path on
    ''' the resolved fastener. False when there is no row or Inventor gives no file.
    ''' </summary>
    Private Function EnsureJoinPurchasedFileForResolvedFastener(rf As RoboJoinResolvedFastener) As Boolean
        ' Without a catalogue match, or with a row index of zero or less, there is no member to
        ' create.
        If rf Is Nothing OrElse rf.CatalogMatch Is Nothing OrElse rf.CatalogMatch.RowIndex <= 0 Then Return False
        ' A path already stored on the fastener is reused only while the file still exists on
        ' disk. A deleted file forces the lookups below.
        If Not String.IsNullOrWhiteSpace(rf.PurchasedFilePath) AndAlso System.IO.File.Exists(rf.PurchasedFilePath) Then Return True

        ' A family already on the fastener is used first. Otherwise it is resolved through the
        ' cached binding lookup and stored back on the fastener for later calls.
        Dim fam As ContentFamily = rf.ResolvedFamily
        If fam Is Nothing AndAlso rf.Binding IsNot Nothing Then
            fam = ResolveJoinContentFamilyForBinding(rf.Binding)
            rf.ResolvedFamily = fam
        End If
        If fam Is Nothing Then Return False

        ' The key joins the family internal name and the row index, for example "name|12". When
        ' the family's internal name is Nothing, the fastener's own internal name stands in.
        ' Fasteners of the same family and row share one file.
        Dim key As String = If(CStr(fam.InternalName), rf.FamilyInternalName) & "|" & rf.CatalogMatch.RowIndex.ToString(CultureInfo.InvariantCulture)
        Dim cached As RoboJoinPurchasedFileCacheEntry = Nothing
        ' As with the fastener's own path, a cached entry is trusted only if its file still
        ' exists. Otherwise the member is created again and the entry is replaced.
        If _joinPurchasedFileRuntimeCache.TryGetValue(key, cached) AndAlso cached IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(cached.PurchasedFilePath) AndAlso System.IO.File.Exists(cached.PurchasedFilePath) Then
            rf.MemberFileName = cached.MemberFileName
            rf.PurchasedFilePath = cached.PurchasedFilePath
            Return True
        End If

        Dim path As String = ""
        Try
            Dim famObj As Object = fam
            Dim failureReason As Object = Nothing
            Dim failureMessage As String = ""
            ' CreateMember is called late-bound on the family with the catalogue row index. It
            ' returns the member file path, and its failure reason and message come back through
            ' the ByRef arguments.
            path = CStr(famObj.CreateMember(rf.CatalogMatch.RowIndex, failureReason, failureMessage))
            If String.IsNullOrWhiteSpace(path) Then
                ' An empty path is not an exception. The failure message from CreateMember is
                ' logged, and the method returns False below.
                JoinLog("EnsureJoinPurchasedFileForResolvedFastener | CreateMember empty | " & rf.DebugName & " | " & failureMessage)
            End If
        Catch ex As Exception
            JoinLog("EnsureJoinPurchasedFileForResolvedFastener | CreateMember ERROR | " & rf.DebugName & " | ex=" & ex.Message)
            path = ""
        End Try
        If String.IsNullOrWhiteSpace(path) Then Return False

        ' On success the path and its bare file name go onto the fastener and into the runtime
        ' cache, so the next fastener of this family and row skips CreateMember.
        rf.PurchasedFilePath = path
        rf.MemberFileName = System.IO.Path.GetFileName(path)
        _joinPurchasedFileRuntimeCache(key) = New RoboJoinPurchasedFileCacheEntry() With {.MemberFileName = rf.MemberFileName, .PurchasedFilePath = path}
        Return True
    End Function

    ''' <summary>
    ''' The catalogue row of the fastener's diameter whose length fits the request's window (or, with
    ''' no window, is the shortest at least the required length; with no length, the first row).
    ''' </summary>
    Private Function ResolveJoinBestCatalogMatch(fam As ContentFamily, rf As RoboJoinResolvedFastener) As RoboJoinCatalogMatch
        ' Rows come from the family's table, or from the binding snapshot when that read fails,
        ' through ReadJoinCatalogRowProbesWithSnapshotFallback.
        If fam Is Nothing OrElse rf Is Nothing Then Return Nothing
        Dim rows As List(Of RoboJoinCatalogMatch) = ReadJoinCatalogRowProbesWithSnapshotFallback(fam, rf)
        If rows Is Nothing OrElse rows.Count = 0 Then Return Nothing

        ' Only rows whose normalized primary (the diameter) equals the fastener's are kept,
        ' ignoring case. They are sorted by length, then row index.
        ' SelectBestJoinCatalogMatchFromWindow relies on this order: its strict less-than keeps
        ' the shorter or lower row on a tie.
        Dim primary As List(Of RoboJoinCatalogMatch) =
            rows.Where(Function(x) x IsNot Nothing AndAlso String.Equals(If(x.PrimaryNormalized, ""), If(rf.PrimaryNormalized, ""), StringComparison.OrdinalIgnoreCase)).
                 OrderBy(Function(x) x.LengthMm).ThenBy(Function(x) x.RowIndex).ToList()
        ' No row of that diameter means no match, whatever the length.
        If primary.Count = 0 Then Return Nothing

        Dim lengthInfo As RoboJoinLengthInfo = If(rf.SourceFastenerRequest IsNot Nothing, rf.SourceFastenerRequest.Length, Nothing)
        ' With a window, the window result is stored on the fastener. An inside match is returned
        ' at once.
        If lengthInfo IsNot Nothing AndAlso lengthInfo.HasCatalogWindow() Then
            rf.WindowResolution = ResolveJoinCatalogWindowResolution(primary, lengthInfo.MinCatalogLengthMm, lengthInfo.PreferredCatalogLengthMm, lengthInfo.MaxCatalogLengthMm)
            If rf.WindowResolution IsNot Nothing AndAlso rf.WindowResolution.HasInsideMatch() Then Return rf.WindowResolution.InsideMatch
            ' With no inside match, an unaccepted window decision ends the search with Nothing. An
            ' accepted one falls through to the required-length rule.
            If Not IsJoinCatalogWindowDecisionAccepted(rf.WindowResolution) Then Return Nothing
        End If

        Dim requiredMm As Double = ResolveJoinRequiredLengthMm(rf.SourceFastenerRequest)
        ' A required length of zero or less takes the shortest row of the diameter.
        If requiredMm <= 0.0 Then Return primary(0)
        ' This takes the first row, which is the shortest, at least the required length, with
        ' 0.001 mm slack. Rows of 16, 20 and 25 with 19.9995 required give 20; with 30 required
        ' they give Nothing.
        Return primary.FirstOrDefault(Function(x) x.LengthMm >= requiredMm - 0.001)
    End Function

#End Region

#Region "JOIN_SELECTED_BINDING_MEMBERS"

    ''' <summary>
    ''' The countersunk screw binding: the ŚRUBA STOŻ. combo where the toolbar shows it (OTWORY RZUTY
    ''' with WSTAW NORMALIA, GWINT and PRZELOT); elsewhere the shown ŚRUBA combo, which lists the
    ''' countersunk bindings under STOŻEK.
    ''' </summary>
    Private Function JoinCountersunkScrewBindingDisplayName(req As RoboHoleOperationRequest) As String
        ' The countersunk combo applies only in hole mode with projection insert on and a GWINT or
        ' PRZELOT connection. Every other case reads the ordinary screw combo, which already lists
        ' the countersunk bindings.
        If req.ActiveMode = RoboHoleMode.Otwor AndAlso req.UseProjectionInsertFasteners AndAlso
           (req.ConnectionKind = RoboJoinConnectionKind.Gwint OrElse req.ConnectionKind = RoboJoinConnectionKind.Przelot) Then
            Return If(req.JoinSelectedCountersunkScrewBindingDisplayName, "")
        End If
        Return If(req.JoinSelectedScrewBindingDisplayName, "")
    End Function

    ''' <summary>
    ''' Returns the screw binding chosen for PRZELOT. It is Nothing, with a log line, when the name
    ''' is empty, unknown, not a screw or lacks a primary or length column.
    ''' </summary>
    Private Function ResolveJoinPrzelotSelectedScrewBinding(ctx As RoboHoleExecutionContext) As FastenerBindingRow
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("ResolveJoinPrzelotSelectedScrewBinding | ctx/req = Nothing")
            Return Nothing
        End If

        ' A countersunk head (STOŻEK, or the existing countersinks RZUTY's heads go into) takes the
        ' countersunk screw binding when one is chosen.
        Dim head As String = If(ctx.Req.Wz?.Gniazdo, "").Trim().ToUpperInvariant()
        ' The ordinary screw combo is the default. The check below may replace it.
        Dim displayName As String = If(ctx.Req.JoinSelectedScrewBindingDisplayName, "").Trim()
        ' The head text is upper-cased with the invariant culture, so both the Polish spelling and
        ' the plain-letter spelling match. A detected STOZEK head type also qualifies. The
        ' override happens only when the countersunk name is not blank.
        If (head = "STOŻEK" OrElse head = "STOZEK" OrElse ctx.Req.ProjectionInsertPrzelotDetectedHeadType = RoboHoleHeadType.STOZEK) AndAlso Not String.IsNullOrWhiteSpace(JoinCountersunkScrewBindingDisplayName(ctx.Req)) Then
            displayName = JoinCountersunkScrewBindingDisplayName(ctx.Req).Trim()
        End If
        If String.IsNullOrWhiteSpace(displayName) Then
            JoinLog("ResolveJoinPrzelotSelectedScrewBinding | screw binding display name empty")
            Return Nothing
        End If

        ' The binding is looked up by its display name, the same text the combo shows.
        Dim binding As FastenerBindingRow = ResolveJoinBindingByDisplayName(displayName)
        If binding Is Nothing Then
            JoinLog("ResolveJoinPrzelotSelectedScrewBinding | binding not found | " & displayName)
            Return Nothing
        End If
        ' A non-screw binding is refused even when the name resolves.
        If Not binding.IsScrewKind Then
            JoinLog("ResolveJoinPrzelotSelectedScrewBinding | binding is not Screw | " & displayName)
            Return Nothing
        End If
        ' Both column names are required because screws are picked by diameter (primary) and by
        ' length.
        If String.IsNullOrWhiteSpace(If(binding.PrimaryColumnName, "").Trim()) OrElse String.IsNullOrWhiteSpace(If(binding.LengthColumnName, "").Trim()) Then
            JoinLog("ResolveJoinPrzelotSelectedScrewBinding | empty Primary/LengthColumnName | " & displayName)
            Return Nothing
        End If
        Return binding
    End Function

    ''' <summary>
    ''' A resolved fastener of the binding: its names, family, columns and iMates, trimmed.
    ''' </summary>
    Private Function NewJoinResolvedFastenerFromBinding(binding As FastenerBindingRow, connectionType As RoboJoinInsertConnectionType) As RoboJoinResolvedFastener
        ' Every text taken from the binding is trimmed, and Nothing becomes "". The catalogue row,
        ' family and file are filled in afterwards by the caller.
        Return New RoboJoinResolvedFastener() With {
            .Binding = binding,
            .ConnectionType = connectionType,
            .BindingDisplayName = If(binding.DisplayName, "").Trim(),
            .BindingKind = If(binding.Kind, "").Trim(),
            .FamilyDisplayName = If(binding.FamilyDisplayName, "").Trim(),
            .FamilyFullPath = If(binding.FamilyFullPath, "").Trim(),
            .FamilyInternalName = If(binding.FamilyInternalName, "").Trim(),
            .FamilyContentIdentifier = If(binding.FamilyContentIdentifier, "").Trim(),
            .PrimaryColumnName = If(binding.PrimaryColumnName, "").Trim(),
            .LengthColumnName = If(binding.LengthColumnName, "").Trim(),
            .PrimaryIMateName = If(binding.InsertiMateName, "").Trim(),
            .SecondaryIMateName = If(binding.SeatiMateName, "").Trim()}
    End Function

    ''' <summary>
    ''' A member of a binding chosen by primary value (and length when the binding has a length
    ''' column): the row of that diameter whose length is the shortest at least requiredLengthMm.
    ''' </summary>
    Private Function BuildJoinSelectedResolvedByPrimary(binding As FastenerBindingRow, primaryText As String, requiredLengthMm As Double,
                                                        connectionType As RoboJoinInsertConnectionType, debugName As String, logCaption As String) As RoboJoinResolvedFastener
        ' Every early exit logs under logCaption, so each caller's failures stay apart in the join
        ' log.
        If binding Is Nothing Then
            JoinLog(logCaption & " | binding = Nothing")
            Return Nothing
        End If
        ' Candidate rows come from the binding's stored family snapshot, not from the live Content
        ' Center table. The family is only needed later, to create the member file.
        Dim snap As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(binding)
        If Not IsJoinFamilySnapshotUsable(snap) Then
            JoinLog(logCaption & " | snapshot unusable")
            Return Nothing
        End If
        ' The raw primary text is normalized in the binding's own way, so it compares against each
        ' row's PrimaryNormalized. A blank result stops here.
        Dim primaryNorm As String = NormalizeJoinCatalogPrimaryRawForBinding(binding, primaryText)
        If String.IsNullOrWhiteSpace(primaryNorm) Then
            JoinLog(logCaption & " | primary empty | " & primaryText)
            Return Nothing
        End If

        ' A binding without a length column, such as a washer, is built from primary-only rows,
        ' and its required length is ignored below.
        Dim hasLength As Boolean = Not String.IsNullOrWhiteSpace(If(binding.LengthColumnName, "").Trim())
        Dim candidates As New List(Of RoboJoinCatalogMatch)()
        For Each rowDto In snap.Rows
            If rowDto Is Nothing Then Continue For
            Dim m As RoboJoinCatalogMatch = If(hasLength, BuildJoinCatalogMatchFromSnapshotRowForBinding(rowDto, binding), BuildJoinCatalogPrimaryOnlyMatchFromSnapshotRowForBinding(rowDto, binding))
            If m Is Nothing Then Continue For
            ' Rows that cannot be built are skipped. The rest are kept only when their normalized
            ' primary equals the requested one, ignoring case.
            If String.Equals(If(m.PrimaryNormalized, ""), primaryNorm, StringComparison.OrdinalIgnoreCase) Then candidates.Add(m)
        Next
        ' Sorting by length, then row index, makes the first fitting row the shortest fit. Equal
        ' lengths go to the lower row.
        Dim ordered = candidates.OrderBy(Function(x) x.LengthMm).ThenBy(Function(x) x.RowIndex).ToList()
        ' With a length column and a positive requirement, this picks the shortest row at least
        ' that long, with 0.001 mm slack. Otherwise it picks the first row of the sorted list.
        Dim selected As RoboJoinCatalogMatch =
            If(hasLength AndAlso requiredLengthMm > 0.0, ordered.FirstOrDefault(Function(x) x.LengthMm >= requiredLengthMm - 0.001), ordered.FirstOrDefault())

        JoinLogSep(logCaption)
        JoinLog("Binding=" & If(binding.DisplayName, "") & " | Primary=" & primaryNorm &
                " | RequiredLenMm=" & requiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
                " | Candidates=" & ordered.Count.ToString(CultureInfo.InvariantCulture) &
                " | SelectedRow=" & If(selected Is Nothing, "-", selected.RowIndex.ToString(CultureInfo.InvariantCulture)))
        ' No fitting row still writes the log line above, with SelectedRow "-", before returning
        ' Nothing.
        If selected Is Nothing Then Return Nothing

        Dim res As RoboJoinResolvedFastener = NewJoinResolvedFastenerFromBinding(binding, connectionType)
        res.CatalogMatch = selected
        res.PrimaryNormalized = primaryNorm
        ' A binding without a length column, or a selected row whose length is not positive, gets
        ' a catalogue length of 1.0.
        res.CatalogLengthMm = If(hasLength AndAlso selected.LengthMm > 0.0, selected.LengthMm, 1.0)
        res.DebugName = debugName

        ' The family is resolved only after a row is chosen. A snapshot row with no findable
        ' family still gives Nothing.
        Dim fam As ContentFamily = ResolveJoinContentFamilyForBinding(binding)
        If fam Is Nothing Then
            JoinLog(logCaption & " | ResolveJoinContentFamilyForBinding = Nothing")
            Return Nothing
        End If
        res.ResolvedFamily = fam
        res.HasResolvedFamily = True
        ' The family name reads are wrapped separately, so a failing COM property leaves "" and
        ' does not abandon the fastener.
        Try : res.ResolvedFamilyDisplayName = If(CStr(fam.DisplayName), "").Trim() : Catch : res.ResolvedFamilyDisplayName = "" : End Try
        Try : res.ResolvedFamilyInternalName = If(CStr(fam.InternalName), "").Trim() : Catch : res.ResolvedFamilyInternalName = "" : End Try

        ' The member file is created or reused last. Without a file the fastener cannot be placed,
        ' so Nothing is returned.
        If Not EnsureJoinPurchasedFileForResolvedFastener(res) Then
            JoinLog(logCaption & " | EnsureJoinPurchasedFileForResolvedFastener FAILED")
            Return Nothing
        End If
        JoinLog(logCaption & " | OK | row=" & res.CatalogMatch.RowIndex.ToString(CultureInfo.InvariantCulture) & " | file=" & res.PurchasedFilePath)
        Return res
    End Function

    ''' <summary>
    ''' Picks a washer by hole diameter alone. A diameter of zero or less is refused, and length
    ''' plays no part.
    ''' </summary>
    Private Function BuildJoinSelectedResolvedWasherByDiameter(binding As FastenerBindingRow, holeDiameterMm As Double, debugName As String, logCaption As String) As RoboJoinResolvedFastener
        If holeDiameterMm <= 0.0 Then
            JoinLog(logCaption & " | holeDiameterMm <= 0")
            Return Nothing
        End If
        ' The diameter is rounded to 3 decimals and written with the invariant culture, so
        ' 8.4000001 becomes "8.4" with a point separator before normalization. The zero length
        ' makes the first row of that diameter win.
        Return BuildJoinSelectedResolvedByPrimary(binding, Math.Round(holeDiameterMm, 3).ToString(CultureInfo.InvariantCulture), 0.0,
                                                  RoboJoinInsertConnectionType.Washer, debugName, logCaption)
    End Function

    ''' <summary>
    ''' In PRZELOT FIT the head washer's diameter comes from the representative FIT screw size text.
    ''' Otherwise it is the representative PRZELOT washer hole diameter.
    ''' </summary>
    Private Function BuildJoinPrzelotSelectedResolvedHeadWasher(ctx As RoboHoleExecutionContext) As RoboJoinResolvedFastener
        ' PRZELOT FIT's head washer goes round the shoulder (the fitted size); its nut washer takes the nut's thread.
        Dim diameterMm As Double = If(IsJoinPrzelotFitContext(ctx), ResolveJoinRepresentativeWasherHoleDiameterMmFromThreadText(ResolveJoinPrzelotFitRepresentativeScrewSizeText()),
                                      ResolveJoinPrzelotRepresentativeWasherHoleDiameterMm())
        Return BuildJoinSelectedResolvedWasherByDiameter(ResolveJoinPrzelotSelectedHeadWasherBinding(ctx), diameterMm,
                                                         "JOIN_PRZELOT_HEAD_WASHER_RESOLVED_SELECTED_ROW", "PRZELOT HEAD WASHER RESOLUTION")
    End Function

    ''' <summary>
    ''' The nut washer follows the same split. FIT takes its diameter from the context's FIT washer
    ''' hole diameter.
    ''' </summary>
    Private Function BuildJoinPrzelotSelectedResolvedNutWasher(ctx As RoboHoleExecutionContext) As RoboJoinResolvedFastener
        Dim diameterMm As Double = If(IsJoinPrzelotFitContext(ctx), ResolveJoinPrzelotFitRepresentativeWasherHoleDiameterMm(ctx), ResolveJoinPrzelotRepresentativeWasherHoleDiameterMm())
        Return BuildJoinSelectedResolvedWasherByDiameter(ResolveJoinPrzelotSelectedNutWasherBinding(ctx), diameterMm,
                                                         "JOIN_PRZELOT_NUT_WASHER_RESOLVED_SELECTED_ROW", "PRZELOT NUT WASHER RESOLUTION")
    End Function

    ''' <summary>
    ''' True only when the context and its request exist and the context's connection kind is
    ''' PRZELOT FIT.
    ''' </summary>
    Private Function IsJoinPrzelotFitContext(ctx As RoboHoleExecutionContext) As Boolean
        Return ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing AndAlso ResolveJoinConnectionKindFromContext(ctx) = RoboJoinConnectionKind.PrzelotFit
    End Function

    ''' <summary>
    ''' The dowel of the PRZELOT dowel pairs: diameter from the pairs' holes, length long enough for
    ''' the deepest pair (ResolveJoinPrzelotRequiredDowelLengthMm).
    ''' </summary>
    Private Function BuildJoinPrzelotSelectedResolvedDowel(ctx As RoboHoleExecutionContext) As RoboJoinResolvedFastener
        ' An unset or empty list of resolved dowel pairs gives no dowel.
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return Nothing
        If _joinPrzelotResolvedDowelPairs Is Nothing OrElse _joinPrzelotResolvedDowelPairs.Count = 0 Then Return Nothing

        Dim binding As FastenerBindingRow = ResolveJoinBindingByDisplayName(If(ctx.Req.JoinSelectedDowelBindingDisplayName, "").Trim())
        ' The binding kind must read "Dowel" after trimming, ignoring case.
        If binding Is Nothing OrElse Not String.Equals(If(binding.Kind, "").Trim(), "Dowel", StringComparison.OrdinalIgnoreCase) Then
            JoinLog("BuildJoinPrzelotSelectedResolvedDowel | dowel binding missing or not Dowel")
            Return Nothing
        End If

        ' Each pair gives side A's diameter when positive, otherwise side B's, otherwise 0. Zeros
        ' are dropped and the largest is kept. Pairs of 6 and 8 give 8. When no pair has a
        ' diameter, the request's DowelMm is used.
        Dim diameterMm As Double = _joinPrzelotResolvedDowelPairs.
            Select(Function(p) If(p.SideAHole IsNot Nothing AndAlso p.SideAHole.DiameterMm > 0.0, p.SideAHole.DiameterMm, If(p.SideBHole IsNot Nothing, p.SideBHole.DiameterMm, 0.0))).
            Where(Function(d) d > 0.0).DefaultIfEmpty(ctx.Req.DowelMm).Max()
        ' The dowel row is the shortest of that diameter at least the length from
        ' ResolveJoinPrzelotRequiredDowelLengthMm.
        Dim rf = BuildJoinSelectedResolvedByPrimary(binding, Math.Round(diameterMm, 3).ToString(CultureInfo.InvariantCulture), ResolveJoinPrzelotRequiredDowelLengthMm(),
                                                    RoboJoinInsertConnectionType.Dowel, "JOIN_PRZELOT_DOWEL_RESOLVED_SELECTED_ROW", "PRZELOT DOWEL RESOLUTION")
        Return rf
    End Function

    ''' <summary>
    ''' ROBO INSERT, fitted screws: the member of the chosen fitted screw binding for one picked
    ''' mount (diameter from the mount, length from the mount's limit), with the request it was built for.
    ''' </summary>
    Private Function BuildManualFittedScrewResolvedFastener(item As RoboManualResolvedMount, index As Integer, req As RoboJoinFastenerRequest) As RoboJoinResolvedFastener
        If item Is Nothing OrElse item.Mount Is Nothing Then Return Nothing
        Dim binding As FastenerBindingRow = ResolveJoinBindingByDisplayName(If(item.BindingDisplayName, "").Trim())
        If binding Is Nothing OrElse Not binding.IsScrewKind Then
            ManualInsertLog("BuildManualFittedScrewResolvedFastener | [" & index.ToString() & "] screw binding missing")
            Return Nothing
        End If
        ' A positive nominal diameter on the picked mount wins over the mount's own diameter.
        Dim primaryMm As Double = If(item.NominalDiameterMm > 0.0, item.NominalDiameterMm, item.Mount.DiameterMm)
        Dim rf = BuildJoinSelectedResolvedByPrimary(binding, Math.Round(primaryMm, 3).ToString(CultureInfo.InvariantCulture), item.RequiredLengthMm,
                                                    RoboJoinInsertConnectionType.ScrewSocket, "MANUAL_FITTED_SCREW_" & index.ToString(), "MANUAL FITTED SCREW")
        If rf IsNot Nothing Then
            ' The flavor and source request are set only on success. The plan builder later reads
            ' the request for its session hole, thread and diameter.
            rf.GeometryFlavor = RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore
            rf.SourceFastenerRequest = req
        End If
        Return rf
    End Function

#End Region

#Region "JOIN_INSERT_PLANS"

    ''' <summary>
    ''' One insert plan per resolved fastener, mounted on the source hole's reference edge and seat.
    ''' </summary>
    Private Function BuildJoinInsertPlansFromResolvedFasteners(ctx As RoboHoleExecutionContext, resolvedFasteners As List(Of RoboJoinResolvedFastener)) As List(Of RoboJoinInsertPlan)
        Dim plans As New List(Of RoboJoinInsertPlan)()
        ' An empty list, never Nothing, is returned when the context or fastener list is missing.
        If ctx Is Nothing OrElse resolvedFasteners Is Nothing Then Return plans
        For Each rf In resolvedFasteners
            Dim plan = BuildSingleJoinInsertPlanFromResolvedFastener(ctx, rf)
            If plan IsNot Nothing Then
                ' REGULACJA: the head washer whose stack lengthened the screw goes under its head first, and the
                ' screw is raised by that stack, as PRZELOT places them.
                Dim stackMm As Double = If(rf.SourceFastenerRequest Is Nothing, 0.0, rf.SourceFastenerRequest.HeadWasherStackMm)
                ' Only screw plans with a positive head washer stack get the extra washer.
                If plan.FastenerKind = RoboJoinInsertFastenerKind.Screw AndAlso stackMm > 0.0 Then
                    ' The washer hole size is derived from the screw plan's thread designation.
                    Dim washerHoleMm As Double = ResolveJoinRepresentativeWasherHoleDiameterMmFromThreadText(plan.ThreadDesignation)
                    Dim washer = BuildJoinSelectedResolvedWasherByDiameter(
                        ResolveJoinSelectedWasherBindingCore(ctx.Req.JoinSelectedHeadWasherBindingDisplayName, "REGULATION HEAD WASHER"),
                        washerHoleMm, "JOIN_REGULATION_HEAD_WASHER", "REGULATION HEAD WASHER")
                    ' When no washer resolves, the screw plan is still added, with no extra insert
                    ' distance.
                    If washer IsNot Nothing Then
                        ' The washer plan is added before its screw, so ExecuteJoinInsertPlans
                        ' places it first. It uses the screw's reference edge and seat, and its
                        ' length is 1.0.
                        plans.Add(New RoboJoinInsertPlan() With {
                            .SourceSessionHole = plan.SourceSessionHole, .FastenerKind = RoboJoinInsertFastenerKind.Washer,
                            .ConnectionType = RoboJoinInsertConnectionType.Washer, .GeometryFlavor = plan.GeometryFlavor,
                            .FilePath = washer.PurchasedFilePath, .ThreadDesignation = plan.ThreadDesignation,
                            .DiameterMm = washerHoleMm, .LengthMm = 1.0,
                            .InsertRefEdge = plan.InsertRefEdge, .SeatFace = plan.SeatFace, .PrimaryIMateName = washer.PrimaryIMateName,
                            .SecondaryIMateName = washer.SecondaryIMateName, .DebugName = "JOIN_REGULATION_HEAD_WASHER_" & plan.DebugName,
                            .LiveLogicalSide = plan.LiveLogicalSide})
                        ' The screw is offset by the stack only when its washer plan exists.
                        plan.AdditionalInsertDistanceMm = stackMm
                    End If
                End If
                plans.Add(plan)
            Else
                ' Fasteners that give no valid plan are logged and left out. The rest of the list
                ' still gets plans.
                JoinLog("BuildJoinInsertPlansFromResolvedFasteners | SKIP | " & If(rf?.DebugName, "-"))
            End If
        Next
        Return plans
    End Function

    ''' <summary>
    ''' Builds one insert plan from a resolved fastener. Hole data comes from the fastener's request
    ''' and its session hole, and Nothing is returned when the plan fails IsValid.
    ''' </summary>
    Private Function BuildSingleJoinInsertPlanFromResolvedFastener(ctx As RoboHoleExecutionContext, rf As RoboJoinResolvedFastener) As RoboJoinInsertPlan
        If ctx Is Nothing OrElse rf Is Nothing Then Return Nothing
        Dim fr As RoboJoinFastenerRequest = rf.SourceFastenerRequest
        Dim sh As SessionHole = If(fr IsNot Nothing, fr.SourceSessionHole, Nothing)

        Dim kind As RoboJoinInsertFastenerKind
        Select Case rf.ConnectionType
            Case RoboJoinInsertConnectionType.ScrewSocket, RoboJoinInsertConnectionType.ScrewCountersunk
                kind = RoboJoinInsertFastenerKind.Screw
            Case RoboJoinInsertConnectionType.Dowel
                kind = RoboJoinInsertFastenerKind.Dowel
            Case RoboJoinInsertConnectionType.Nut
                kind = RoboJoinInsertFastenerKind.Nut
            Case RoboJoinInsertConnectionType.Washer
                kind = RoboJoinInsertFastenerKind.Washer
            Case Else
                ' An unmapped connection type becomes a dowel when the request is a dowel. In
                ' every other case it becomes a screw.
                kind = If(fr IsNot Nothing AndAlso fr.Kind = RoboJoinFastenerKind.Dowel, RoboJoinInsertFastenerKind.Dowel, RoboJoinInsertFastenerKind.Screw)
        End Select

        ' An Unknown connection type is replaced by Dowel or ScrewSocket to suit the kind. The
        ' session hole's geometry flavor wins over the fastener's.
        Dim p As New RoboJoinInsertPlan() With {
            .SourceSessionHole = sh,
            .SourceFastenerRequest = fr,
            .FastenerKind = kind,
            .ConnectionType = If(rf.ConnectionType = RoboJoinInsertConnectionType.Unknown,
                                 If(kind = RoboJoinInsertFastenerKind.Dowel, RoboJoinInsertConnectionType.Dowel, RoboJoinInsertConnectionType.ScrewSocket), rf.ConnectionType),
            .GeometryFlavor = If(sh IsNot Nothing, sh.GeometryFlavor, rf.GeometryFlavor),
            .FilePath = If(rf.PurchasedFilePath, "").Trim(),
            .ThreadDesignation = If(fr IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(fr.ThreadDesignation), fr.ThreadDesignation, If(sh?.ThreadDesignation, "")),
            .DiameterMm = If(fr IsNot Nothing, If(fr.NominalDiameterMm > 0.0, fr.NominalDiameterMm, fr.TargetDiameterMm), If(sh IsNot Nothing, sh.DiameterMm, 0.0)),
            .LengthMm = rf.CatalogLengthMm,
            .FitName = If(sh?.FitName, ""),
            .InsertRefEdge = If(sh?.InsertRefEdge, Nothing),
            .SeatFace = If(sh?.SeatFace, Nothing),
            .PrimaryIMateName = If(rf.PrimaryIMateName, "").Trim(),
            .SecondaryIMateName = If(rf.SecondaryIMateName, "").Trim(),
            .DebugName = If(rf.DebugName, ""),
            .LiveLogicalSide = If(sh IsNot Nothing, sh.LogicalSide, RoboJoinLogicalSide.Unknown)}
        If p.DiameterMm <= 0.0 Then
            ' A diameter still not positive is parsed with TryParseMetricNominalMm from the plan's
            ' thread text.
            p.DiameterMm = TryParseMetricNominalMm(If(p.ThreadDesignation, rf.PrimaryNormalized))
        End If

        If Not p.IsValid() Then
            ' The log line records the file, length, edge and seat presence, the fields to check
            ' when a plan is refused.
            JoinLog("BuildSingleJoinInsertPlanFromResolvedFastener | INVALID | " & p.DebugName &
                    " | file=" & p.FilePath & " | len=" & p.LengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | edge=" & (p.InsertRefEdge IsNot Nothing).ToString() & " | seat=" & (p.SeatFace IsNot Nothing).ToString())
            Return Nothing
        End If
        Return p
    End Function

    ''' <summary>
    ''' Runs the plans in order; the first failure stops the rest. True when all were placed.
    ''' </summary>
    Private Function ExecuteJoinInsertPlans(ctx As RoboHoleExecutionContext, plans As List(Of RoboJoinInsertPlan)) As Boolean
        ' A missing context or an empty or missing list counts as failure, since nothing would be
        ' placed.
        If ctx Is Nothing OrElse plans Is Nothing OrElse plans.Count = 0 Then Return False
        Dim idx As Integer = 0
        For Each plan In plans
            ' The index counts Nothing entries too, so PLAN[n] in the log matches the position in
            ' the list.
            idx += 1
            If plan Is Nothing Then Continue For
            ' Occurrences placed by earlier plans stay in the assembly when a later plan fails.
            If Not ExecuteSingleJoinInsertPlan(ctx, plan) Then
                JoinLog("ExecuteJoinInsertPlans | PLAN[" & idx.ToString() & "] FAILED | " & plan.DebugName)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Places the plan's member file in the assembly and ties its insert iMate's edge to the hole's
    ''' reference edge with an insert constraint (offset by AdditionalInsertDistanceMm); the new
    ''' occurrence goes into the normalia folder.
    ''' </summary>
    Private Function ExecuteSingleJoinInsertPlan(ctx As RoboHoleExecutionContext, plan As RoboJoinInsertPlan) As Boolean
        If plan Is Nothing OrElse Not plan.IsValid() Then
            JoinLog("ExecuteSingleJoinInsertPlan | invalid plan")
            Return False
        End If
        ' The assembly document is taken from the active document the first time it is needed and
        ' kept in the asmDoc field.
        If asmDoc Is Nothing Then asmDoc = TryCast(ThisApplication.ActiveDocument, AssemblyDocument)
        If asmDoc Is Nothing Then Return False
        Dim asmDef As AssemblyComponentDefinition = asmDoc.ComponentDefinition

        Dim occ As ComponentOccurrence = Nothing
        Try
            ' The member is placed with an identity matrix. Its real position comes from the
            ' insert constraint below.
            occ = asmDef.Occurrences.Add(plan.FilePath, ThisApplication.TransientGeometry.CreateMatrix())
        Catch ex As Exception
            JoinLog("ExecuteSingleJoinInsertPlan | Occurrences.Add FAILED | " & plan.FilePath & " | ex=" & ex.Message)
            Return False
        End Try
        If occ Is Nothing Then Return False

        Try
            Dim fastenerEdge As Object = ResolveJoinOccurrenceIMateEdge(occ, plan.PrimaryIMateName)
            If fastenerEdge Is Nothing Then
                JoinLog("ExecuteSingleJoinInsertPlan | iMate edge not found | iMate=" & plan.PrimaryIMateName & " | " & plan.DebugName)
                ' Without an iMate edge the new occurrence is deleted, so no unconstrained part is
                ' left behind.
                occ.Delete()
                Return False
            End If
            ' Inventor's API works in centimetres, so the millimetre offset is divided by 10. A 2
            ' mm stack gives 0.2.
            Dim offsetCm As Double = plan.AdditionalInsertDistanceMm / 10.0
            ' The insert constraint joins the hole's reference edge to the fastener edge with the
            ' axes opposed (True), offset along the axis by the given distance.
            asmDef.Constraints.AddInsertConstraint(plan.InsertRefEdge, fastenerEdge, True, offsetCm)
        Catch ex As Exception
            JoinLog("ExecuteSingleJoinInsertPlan | constraint FAILED | " & plan.DebugName & " | ex=" & ex.Message)
            ' A failed constraint also removes the occurrence. The delete is wrapped so a second
            ' failure cannot escape.
            Try : occ.Delete() : Catch : End Try
            Return False
        End Try

        TryAddJoinOccurrenceToNormaliaFolder(occ)
        JoinLog("ExecuteSingleJoinInsertPlan | OK | " & plan.DebugName & " | occ=" & GetJoinOccurrenceNameSafe(occ))
        Return True
    End Function

    ''' <summary>
    ''' The circular edge that the member's insert iMate is defined on, as a proxy in the assembly;
    ''' without an iMate name the member's first circular edge.
    ''' </summary>
    Private Function ResolveJoinOccurrenceIMateEdge(occ As ComponentOccurrence, iMateName As String) As Object
        Dim native As Object = Nothing
        Dim def As Object = occ.Definition
        If Not String.IsNullOrWhiteSpace(iMateName) Then
            ' iMate names are compared trimmed and ignoring case. The iMate's Entity is the edge
            ' used for the constraint.
            For Each im As Object In def.iMateDefinitions
                If String.Equals(CStr(im.Name), iMateName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    native = im.Entity
                    Exit For
                End If
            Next
        End If
        If native Is Nothing Then
            ' Without a matching iMate, the first circular edge of the first body that has one is
            ' used.
            For Each body As SurfaceBody In def.SurfaceBodies
                For Each e As Edge In body.Edges
                    If e.GeometryType = CurveTypeEnum.kCircleCurve Then native = e : Exit For
                Next
                If native IsNot Nothing Then Exit For
            Next
        End If
        If native Is Nothing Then Return Nothing
        Dim proxy As Object = Nothing
        ' The edge lives in the part's definition. CreateGeometryProxy gives its assembly-context
        ' proxy, which the assembly constraint needs.
        occ.CreateGeometryProxy(native, proxy)
        Return proxy
    End Function

    ''' <summary>
    ''' A PRZELOT FIT fork plan on the fork's nut rim: the nut, its washer or the nut-side spacer.
    ''' </summary>
    Private Function IsJoinPrzelotFitForkNutSidePlan(plan As RoboJoinInsertPlan) As Boolean
        If plan Is Nothing Then Return False
        If _joinPrzelotFitResolvedPairs Is Nothing Then Return False
        ' Only fork-mode pairs count. A plan matches by reference identity, either on the pair's
        ' nut-side reference edge or on its nut-side session hole.
        Return _joinPrzelotFitResolvedPairs.Any(Function(p) p IsNot Nothing AndAlso p.IsForkMode AndAlso
                                                    (p.NutSideInsertRefEdge Is plan.InsertRefEdge OrElse
                                                     (p.NutSideSessionHole IsNot Nothing AndAlso p.NutSideSessionHole Is plan.SourceSessionHole)))
    End Function

#End Region

End Class
