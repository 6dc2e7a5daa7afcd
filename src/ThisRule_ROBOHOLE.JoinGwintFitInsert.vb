' Builds and runs the direct insertion of fitted shoulder screws for the GwintFit join kind.
' ExecuteJoinGwintFitDirectInsert first checks the connection kind. It then obtains a resolved
' fastener, builds one insert plan per usable active source-session hole, logs and shows
' diagnostics, and passes the plans to ExecuteJoinInsertPlans. Plan building reads the field
' _joinGwintFitLastPreResolution, which an earlier pre-resolution step must have filled, for the
' requested primary diameter. Supporting helpers turn a catalogue snapshot row into a catalog
' match through a binding's column names, and fill thread and head values of a selected shoulder
' row into a pre-resolution result. Others derive representative gap and counterbore depths from
' session holes and a minimum counterbore depth from the request or the mini toolbar, and a dump
' builder formats the whole pre-resolution as text.
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor
    ''' <summary>
    ''' Returns a list of plans that is never Nothing; every failure path returns it empty. Each
    ''' plan shares the thread designation, diameter, catalog length, file path, fit name and iMate
    ''' names, and takes only the source hole, geometry flavor, insert edge and seat face from its
    ''' own hole.
    ''' </summary>
    Private Function BuildJoinGwintFitDirectInsertPlans(
        ByVal ctx As RoboHoleExecutionContext,
        ByVal resolved As RoboJoinResolvedFastener) As List(Of RoboJoinInsertPlan)

        Dim outList As New List(Of RoboJoinInsertPlan)

        ' Missing inputs give an empty list rather than Nothing, so callers can test Count without
        ' a null check; the pre-resolution field must already be set or no plans are built.
        If ctx Is Nothing Then Return outList
        If resolved Is Nothing Then Return outList
        If _joinGwintFitLastPreResolution Is Nothing Then Return outList

        ' The session cached on the context is preferred; it is only resolved again when it is
        ' Nothing or has no holes.
        Dim activeSourceSession As List(Of SessionHole) = ctx.ActiveJoinSourceSession
        If activeSourceSession Is Nothing OrElse activeSourceSession.Count = 0 Then
            activeSourceSession = ResolveActiveJoinSourceSession(ctx)
        End If

        If activeSourceSession Is Nothing OrElse activeSourceSession.Count = 0 Then
            JoinLog("BuildJoinGwintFitDirectInsertPlans | activeSourceSession empty")
            Return outList
        End If

        ' The thread designation comes from the side A session; the request's ScrewSize, trimmed,
        ' is the fallback, and if both are blank no plan can be built.
        Dim sideASession As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA)
        Dim threadDesignation As String = ResolveJoinRepresentativeThreadDesignationFromSideASession(sideASession)

        If String.IsNullOrWhiteSpace(threadDesignation) Then
            threadDesignation = (If(ctx.Req.Wz?.ScrewSize, "")).Trim()
        End If

        If String.IsNullOrWhiteSpace(threadDesignation) Then
            JoinLog("BuildJoinGwintFitDirectInsertPlans | threadDesignation empty")
            Return outList
        End If

        ' The diameter put into every plan is the pre-resolution's requested primary value, not a
        ' value read from the resolved fastener; zero or negative stops plan building.
        Dim requestedPrimaryMm As Double = _joinGwintFitLastPreResolution.RequestedPrimaryMm
        If requestedPrimaryMm <= 0.0R Then
            JoinLog("BuildJoinGwintFitDirectInsertPlans | requestedPrimaryMm <= 0")
            Return outList
        End If

        ' Holes with no insert reference edge or seat face are skipped without a log line, so five
        ' holes with two missing seat faces give at most three plans.
        For Each sh As SessionHole In activeSourceSession
            If sh Is Nothing Then Continue For
            If sh.InsertRefEdge Is Nothing Then Continue For
            If sh.SeatFace Is Nothing Then Continue For

            Dim p As New RoboJoinInsertPlan()
            p.SourceSessionHole = sh
            ' The plan carries no fastener request; all its fastener data comes from the resolved
            ' fastener, the pre-resolution and the request.
            p.SourceFastenerRequest = Nothing
            p.FastenerKind = RoboJoinInsertFastenerKind.Screw
            p.ConnectionType = RoboJoinInsertConnectionType.ScrewSocket
            p.GeometryFlavor = sh.GeometryFlavor
            ' Nothing strings are turned into "" before Trim so a missing file path or fit name
            ' yields an empty value instead of an exception.
            p.FilePath = (If(resolved.PurchasedFilePath, "")).Trim()
            p.ThreadDesignation = threadDesignation
            p.DiameterMm = requestedPrimaryMm
            p.LengthMm = resolved.CatalogLengthMm
            p.FitName = (If(ctx.Req.Wz?.PrimaryFitName, "")).Trim()

            p.InsertRefEdge = sh.InsertRefEdge
            p.SeatFace = sh.SeatFace

            p.PrimaryIMateName = (If(resolved.PrimaryIMateName, "")).Trim()
            p.SecondaryIMateName = (If(resolved.SecondaryIMateName, "")).Trim()
            p.DebugName = "JOIN_GWINTFIT_INSERT_DIRECT"

            ' A plan that fails IsValid is dropped with a log line naming its hole, and the loop
            ' carries on with the remaining holes.
            If p.IsValid() Then
                outList.Add(p)
            Else
                JoinLog("BuildJoinGwintFitDirectInsertPlans | INVALID plan | sh=" & sh.DebugName)
            End If
        Next

        Return outList
    End Function
    ''' <summary>
    ''' Returns True without inserting anything when the join kind is not GwintFit, so it can be
    ''' called for any join. It returns False when ctx or Req is missing, when the resolved fastener
    ''' cannot be built or when no plans result; the last two cases also show a message. Otherwise
    ''' the result is that of ExecuteJoinInsertPlans.
    ''' </summary>
    Private Function ExecuteJoinGwintFitDirectInsert(
    ByVal ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        If ResolveJoinConnectionKindFromContext(ctx) <> RoboJoinConnectionKind.GwintFit Then
            Return True
        End If

        ' The resolved fastener has to exist before planning because the plans copy its file path,
        ' catalog length and iMate names.
        Dim resolved As RoboJoinResolvedFastener = BuildJoinGwintFitSelectedResolvedFastener(ctx)
        If resolved Is Nothing Then
            MsgBox("GWINT FIT: nie udało się przygotować konkretnego membera śruby pasowanej.", vbExclamation, "GWINT FIT")
            Return False
        End If

        Dim plans As List(Of RoboJoinInsertPlan) = BuildJoinGwintFitDirectInsertPlans(ctx, resolved)

        JoinLogSep("GWINT FIT DIRECT INSERT")
        ' Length is written in invariant culture with at most three decimals, so 12.5 logs as
        ' "12.5" and 12 as "12".
        JoinLog(
            "SelectedRow=" & resolved.CatalogMatch.RowIndex.ToString &
            " | LengthMm=" & resolved.CatalogLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | File=" & resolved.PurchasedFilePath &
            " | Plans=" & If(plans Is Nothing, 0, plans.Count).ToString()
        )

        ' Diagnostics are shown before the empty check, so an empty plan list is still displayed
        ' before the failure message.
        ShowJoinInsertPlanDiagnostics(plans, "GWINT_FIT_DIRECT_INSERT")

        If plans Is Nothing OrElse plans.Count = 0 Then
            MsgBox("GWINT FIT: nie udało się zbudować InsertPlan dla śruby pasowanej.", vbExclamation, "GWINT FIT")
            Return False
        End If

        Return ExecuteJoinInsertPlans(ctx, plans)
    End Function
    ''' <summary>
    ''' Parses the request's ScrewSize as a diameter; a missing request, missing Wz and an
    ''' unparseable size all give 0, so the caller cannot tell these cases apart.
    ''' </summary>
    Private Function ResolveJoinRequestedFittedPrimaryMm(ByVal ctx As RoboHoleExecutionContext) As Double
        If ctx Is Nothing OrElse ctx.Req Is Nothing OrElse ctx.Req.Wz Is Nothing Then Return 0.0R

        Dim parsed As Double = 0.0R
        If Not TryParseJoinDiameterMm(ctx.Req.Wz.ScrewSize, parsed) Then
            Return 0.0R
        End If

        Return parsed
    End Function
    ''' <summary>
    ''' Picks the smallest distinct positive AvailableHoleDepthMm after rounding to three decimals.
    ''' Negatives are clamped to 0 and then dropped, so depths 8.0004, 5.2, -1 and 5.2 give values
    ''' [5.2, 8] and select 5.2; no positive depth gives 0.
    ''' </summary>
    Private Function ResolveJoinRepresentativeGapMmFromSideBSession(ByVal joinSession As List(Of SessionHole)) As Double
        If joinSession Is Nothing OrElse joinSession.Count = 0 Then Return 0.0R

        ' Math.Round here uses the default to-even midpoint rule, unlike the away-from-zero
        ' rounding used for the counterbore minimum and the snapshot dimensions.
        Dim values As List(Of Double) =
        (
            From x In joinSession
            Where x IsNot Nothing
            Let v As Double = Math.Round(Math.Max(0.0R, x.AvailableHoleDepthMm), 3)
            Where v > 0.0R
            Select v
        ).Distinct().
           OrderBy(Function(x) x).
           ToList()

        If values.Count = 0 Then Return 0.0R

        JoinLog(
        "ResolveJoinRepresentativeGapMmFromSideBSession | values=[" &
        String.Join(", ", values.Select(Function(x) x.ToString("0.###", Globalization.CultureInfo.InvariantCulture))) &
        "] | selected=" & values(0).ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    )

        Return values(0)
    End Function

    ''' <summary>
    ''' The request's minimum counterbore depth is clamped at 0 and rounded to three decimals. Only
    ''' when that is not positive, or reading it throws, is the mini toolbar value used instead. A
    ''' result of 0 means neither source gave a positive depth.
    ''' </summary>
    Private Function ResolveJoinMinimumRequiredCounterboreDepthMm(ByVal ctx As RoboHoleExecutionContext) As Double
        Dim minDepth As Double = 0.0R

        Try
            If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing Then
                minDepth = Math.Round(Math.Max(0.0R, ctx.Req.JoinMinimumCounterboreDepthMm), 3, MidpointRounding.AwayFromZero)
            End If
        Catch
            minDepth = 0.0R
        End Try

        If minDepth <= 0.0R Then
            Try
                If miniToolBar IsNot Nothing Then
                    minDepth = Math.Round(Math.Max(0.0R, miniToolBar.JoinMinimumCounterboreDepthMm), 3, MidpointRounding.AwayFromZero)
                End If
            Catch
                minDepth = 0.0R
            End Try
        End If

        Return minDepth
    End Function
    ''' <summary>
    ''' Gives 1 mm when the request has FitMounting set and 0 otherwise; an exception while reading
    ''' the request also gives 0.
    ''' </summary>
    Private Function ResolveJoinFitMountingCounterboreBonusMm(ByVal ctx As RoboHoleExecutionContext) As Double
        Try
            If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing AndAlso ctx.Req.FitMounting Then
                Return 1.0R
            End If
        Catch
        End Try

        Return 0.0R
    End Function
    ''' <summary>
    ''' Considers only holes whose Counterbore reports HasCounterbore and returns the smallest
    ''' distinct positive depth rounded to three decimals. For example, depths 6 and 4.5 plus a hole
    ''' without a counterbore give [4.5, 6] and select 4.5; none gives 0.
    ''' </summary>
    Private Function ResolveJoinRepresentativeCounterboreDepthMmFromSideASession(ByVal joinSession As List(Of SessionHole)) As Double
        If joinSession Is Nothing OrElse joinSession.Count = 0 Then Return 0.0R

        Dim values As List(Of Double) =
        (
            From x In joinSession
            Where x IsNot Nothing _
              AndAlso x.Counterbore IsNot Nothing _
              AndAlso x.Counterbore.HasCounterbore
            Let v As Double = Math.Round(Math.Max(0.0R, x.Counterbore.CounterboreDepthMm), 3)
            Where v > 0.0R
            Select v
        ).Distinct().
           OrderBy(Function(x) x).
           ToList()

        If values.Count = 0 Then Return 0.0R

        JoinLog(
        "ResolveJoinRepresentativeCounterboreDepthMmFromSideASession | values=[" &
        String.Join(", ", values.Select(Function(x) x.ToString("0.###", Globalization.CultureInfo.InvariantCulture))) &
        "] | selected=" & values(0).ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    )

        Return values(0)
    End Function
    ''' <summary>
    ''' An empty return means the raw primary value is rejected. Fitted bindings parse it as a
    ''' diameter and write it back rounded to three decimals in invariant culture, so a parsed 6.35
    ''' becomes "6.35" and 8.0 becomes "8". Other bindings go through the screw normalization.
    ''' </summary>
    Private Function NormalizeJoinCatalogPrimaryRawForBinding(ByVal binding As FastenerBindingRow,
                                                          ByVal raw As String) As String
        If binding Is Nothing Then Return ""
        If String.IsNullOrWhiteSpace(raw) Then Return ""

        If binding.UsageFitted Then
            ' GWINT FIT: binding trzyma fitted diameter
            Dim fittedDiameterMm As Double = 0.0R
            If Not TryParseJoinDiameterMm(raw, fittedDiameterMm) Then Return ""
            Return Math.Round(fittedDiameterMm, 3).ToString(Globalization.CultureInfo.InvariantCulture)
        End If

        Return NormalizeJoinCatalogPrimaryRaw(RoboJoinFastenerKind.Screw, raw)
    End Function
    ''' <summary>
    ''' Returns Nothing unless the row index is positive, both column names are set, both cells
    ''' exist and are non-blank, the primary value normalizes to a non-empty text and the length
    ''' parses. The trimmed raw texts are kept beside the normalized values.
    ''' </summary>
    Private Function BuildJoinCatalogMatchFromSnapshotRowForBinding(ByVal rowDto As FastenerFamilyRowSnapshotDto,
                                                                ByVal binding As FastenerBindingRow) As RoboJoinCatalogMatch
        If rowDto Is Nothing Then Return Nothing
        If binding Is Nothing Then Return Nothing
        If rowDto.RowIndex <= 0 Then Return Nothing

        Dim primaryCol As String = (If(binding.PrimaryColumnName, "")).Trim()
        Dim lengthCol As String = (If(binding.LengthColumnName, "")).Trim()

        If String.IsNullOrWhiteSpace(primaryCol) Then Return Nothing
        If String.IsNullOrWhiteSpace(lengthCol) Then Return Nothing

        Dim primaryRaw As String = ""
        If Not TryGetSnapshotRowCellText(rowDto, primaryCol, primaryRaw) Then Return Nothing

        Dim lengthRaw As String = ""
        If Not TryGetSnapshotRowCellText(rowDto, lengthCol, lengthRaw) Then Return Nothing

        primaryRaw = (If(primaryRaw, "")).Trim()
        lengthRaw = (If(lengthRaw, "")).Trim()

        If String.IsNullOrWhiteSpace(primaryRaw) Then Return Nothing
        If String.IsNullOrWhiteSpace(lengthRaw) Then Return Nothing

        Dim primaryNormalized As String = NormalizeJoinCatalogPrimaryRawForBinding(binding, primaryRaw)
        If String.IsNullOrWhiteSpace(primaryNormalized) Then Return Nothing

        Dim lengthMm As Double = 0.0R
        If Not TryParseJoinLengthMm(lengthRaw, lengthMm) Then Return Nothing

        Return New RoboJoinCatalogMatch() With {
        .RowIndex = rowDto.RowIndex,
        .PrimaryRaw = primaryRaw,
        .LengthRaw = lengthRaw,
        .PrimaryNormalized = primaryNormalized,
        .LengthMm = lengthMm
    }
    End Function
    ''' <summary>
    ''' A Nothing binding or profile yields an empty code, which never equals "Shoulder", so the
    ''' shoulder test is False.
    ''' </summary>
    Private Function ResolveJoinBindingScrewProfileCode(ByVal binding As FastenerBindingRow) As String
        If binding Is Nothing Then Return ""
        Return FastenerBindingHelpers.NormalizeScrewProfileCode((If(binding.ScrewProfile, "")).Trim())
    End Function

    Private Function IsJoinShoulderScrewBinding(ByVal binding As FastenerBindingRow) As Boolean
        Return String.Equals(ResolveJoinBindingScrewProfileCode(binding), "Shoulder", StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Matches on each row's RowIndex property, not on list position; with duplicate indices the
    ''' first row wins, and indices of zero or less are never looked up.
    ''' </summary>
    Private Function FindJoinSnapshotRowByRowIndex(ByVal snap As FastenerFamilySnapshotDto,
                                               ByVal rowIndex As Integer) As FastenerFamilyRowSnapshotDto
        If snap Is Nothing Then Return Nothing
        If snap.Rows Is Nothing OrElse snap.Rows.Count = 0 Then Return Nothing
        If rowIndex <= 0 Then Return Nothing

        Return snap.Rows.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.RowIndex = rowIndex)
    End Function
    ''' <summary>
    ''' SIZE_SEL is tried before THREADDESC, and the first non-blank value wins; each column is read
    ''' only when the snapshot declares it.
    ''' </summary>
    Private Function TryResolveJoinShoulderThreadDesignationFromSnapshotRow(ByVal snap As FastenerFamilySnapshotDto,
                                                                        ByVal rowDto As FastenerFamilyRowSnapshotDto,
                                                                        ByRef threadDesignation As String) As Boolean
        threadDesignation = ""

        If snap Is Nothing OrElse rowDto Is Nothing Then Return False

        Dim raw As String = ""

        If SnapshotHasColumn(snap, "SIZE_SEL") Then
            If TryGetSnapshotRowCellText(rowDto, "SIZE_SEL", raw) Then
                raw = (If(raw, "")).Trim()
                If Not String.IsNullOrWhiteSpace(raw) Then
                    threadDesignation = raw
                    Return True
                End If
            End If
        End If

        If SnapshotHasColumn(snap, "THREADDESC") Then
            If TryGetSnapshotRowCellText(rowDto, "THREADDESC", raw) Then
                raw = (If(raw, "")).Trim()
                If Not String.IsNullOrWhiteSpace(raw) Then
                    threadDesignation = raw
                    Return True
                End If
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' A positive parsable GEL is used directly; otherwise the thread length is NLG minus SLG, so
    ''' NLG 40 and SLG 30 give 10 mm. A GEL of 0 falls through to the derived value, and NLG not
    ''' greater than SLG gives False.
    ''' </summary>
    Private Function TryResolveJoinShoulderThreadLengthMmFromSnapshotRow(ByVal snap As FastenerFamilySnapshotDto,
                                                                     ByVal rowDto As FastenerFamilyRowSnapshotDto,
                                                                     ByRef threadLengthMm As Double) As Boolean
        threadLengthMm = 0.0R

        If snap Is Nothing OrElse rowDto Is Nothing Then Return False

        Dim rawGel As String = ""
        If SnapshotHasColumn(snap, "GEL") Then
            If TryGetSnapshotRowCellText(rowDto, "GEL", rawGel) Then
                rawGel = (If(rawGel, "")).Trim()

                Dim parsedGel As Double = 0.0R
                If TryParseJoinLengthMm(rawGel, parsedGel) AndAlso parsedGel > 0.0R Then
                    threadLengthMm = Math.Round(parsedGel, 3, MidpointRounding.AwayFromZero)
                    Return True
                End If
            End If
        End If

        Dim rawNlg As String = ""
        Dim rawSlg As String = ""

        If SnapshotHasColumn(snap, "NLG") AndAlso SnapshotHasColumn(snap, "SLG") Then
            If TryGetSnapshotRowCellText(rowDto, "NLG", rawNlg) AndAlso
           TryGetSnapshotRowCellText(rowDto, "SLG", rawSlg) Then

                rawNlg = (If(rawNlg, "")).Trim()
                rawSlg = (If(rawSlg, "")).Trim()

                Dim nlg As Double = 0.0R
                Dim slg As Double = 0.0R

                If TryParseJoinLengthMm(rawNlg, nlg) AndAlso
               TryParseJoinLengthMm(rawSlg, slg) Then

                    ' Rounding away from zero to three decimals, so a difference of 10.0005
                    ' becomes 10.001.
                    Dim derivedThread As Double = Math.Round(nlg - slg, 3, MidpointRounding.AwayFromZero)
                    If derivedThread > 0.0R Then
                        threadLengthMm = derivedThread
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Head diameter comes from the KOD column parsed as a diameter; only a positive value is
    ''' accepted, rounded away from zero to three decimals, so 12.3456 becomes 12.346.
    ''' </summary>
    Private Function TryResolveJoinShoulderHeadDiameterMmFromSnapshotRow(ByVal snap As FastenerFamilySnapshotDto,
                                                                      ByVal rowDto As FastenerFamilyRowSnapshotDto,
                                                                      ByRef headDiameterMm As Double) As Boolean
        headDiameterMm = 0.0R

        If snap Is Nothing OrElse rowDto Is Nothing Then Return False
        If Not SnapshotHasColumn(snap, "KOD") Then Return False

        Dim raw As String = ""
        If Not TryGetSnapshotRowCellText(rowDto, "KOD", raw) Then Return False

        raw = (If(raw, "")).Trim()

        Dim parsed As Double = 0.0R
        If Not TryParseJoinDiameterMm(raw, parsed) Then Return False
        If parsed <= 0.0R Then Return False

        headDiameterMm = Math.Round(parsed, 3, MidpointRounding.AwayFromZero)
        Return True
    End Function
    ''' <summary>
    ''' Head height comes from the KOH column parsed as a length, with the same positive-only check
    ''' and three-decimal rounding as the head diameter.
    ''' </summary>
    Private Function TryResolveJoinShoulderHeadHeightMmFromSnapshotRow(ByVal snap As FastenerFamilySnapshotDto,
                                                                    ByVal rowDto As FastenerFamilyRowSnapshotDto,
                                                                    ByRef headHeightMm As Double) As Boolean
        headHeightMm = 0.0R

        If snap Is Nothing OrElse rowDto Is Nothing Then Return False
        If Not SnapshotHasColumn(snap, "KOH") Then Return False

        Dim raw As String = ""
        If Not TryGetSnapshotRowCellText(rowDto, "KOH", raw) Then Return False

        raw = (If(raw, "")).Trim()

        Dim parsed As Double = 0.0R
        If Not TryParseJoinLengthMm(raw, parsed) Then Return False
        If parsed <= 0.0R Then Return False

        headHeightMm = Math.Round(parsed, 3, MidpointRounding.AwayFromZero)
        Return True
    End Function
    ''' <summary>
    ''' The early returns for a missing result, binding, snapshot or selected match happen before
    ''' the reset, so in those cases any values already in the result are left unchanged.
    ''' </summary>
    Private Sub ResolveJoinFittedSelectedRowSemantics(ByVal res As RoboJoinFittedPreResolutionResult)
        If res Is Nothing Then Return
        If res.Binding Is Nothing Then Return
        If res.Snapshot Is Nothing Then Return
        If res.SelectedMatch Is Nothing Then Return

        ' Resetting first means a non-shoulder binding or a missing row leaves empty and zero
        ' values rather than results from an earlier selection.
        res.ResolvedThreadDesignation = ""
        res.ResolvedThreadLengthMm = 0.0R
        res.ResolvedHeadDiameterMm = 0.0R
        res.ResolvedHeadHeightMm = 0.0R

        ' Na tym etapie ta semantyka jest na razie rozpoznawana tylko dla Shoulder.
        If Not IsJoinShoulderScrewBinding(res.Binding) Then
            Return
        End If

        ' The row is found by the selected match's RowIndex, the same index the catalog match took
        ' from the snapshot row.
        Dim rowDto As FastenerFamilyRowSnapshotDto =
        FindJoinSnapshotRowByRowIndex(res.Snapshot, res.SelectedMatch.RowIndex)

        If rowDto Is Nothing Then
            JoinLog("ResolveJoinFittedSelectedRowSemantics | selected row not found | row=" & res.SelectedMatch.RowIndex.ToString())
            Return
        End If

        ' Each of the four values is resolved on its own, so a missing column leaves only its own
        ' field at zero or empty.
        Dim threadDesignation As String = ""
        If TryResolveJoinShoulderThreadDesignationFromSnapshotRow(res.Snapshot, rowDto, threadDesignation) Then
            res.ResolvedThreadDesignation = threadDesignation
        End If

        Dim threadLengthMm As Double = 0.0R
        If TryResolveJoinShoulderThreadLengthMmFromSnapshotRow(res.Snapshot, rowDto, threadLengthMm) Then
            res.ResolvedThreadLengthMm = threadLengthMm
        End If

        Dim headDiameterMm As Double = 0.0R
        If TryResolveJoinShoulderHeadDiameterMmFromSnapshotRow(res.Snapshot, rowDto, headDiameterMm) Then
            res.ResolvedHeadDiameterMm = headDiameterMm
        End If

        Dim headHeightMm As Double = 0.0R
        If TryResolveJoinShoulderHeadHeightMmFromSnapshotRow(res.Snapshot, rowDto, headHeightMm) Then
            res.ResolvedHeadHeightMm = headHeightMm
        End If

        ' The "-" fallback applies only to Nothing; after the reset an unresolved thread is "", so
        ' it logs as blank.
        JoinLog(
        "ResolveJoinFittedSelectedRowSemantics | profile=Shoulder" &
        " | row=" & res.SelectedMatch.RowIndex.ToString() &
        " | thread=" & If(res.ResolvedThreadDesignation, "-") &
        " | threadLenMm=" & res.ResolvedThreadLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | headDiaMm=" & res.ResolvedHeadDiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | headHgtMm=" & res.ResolvedHeadHeightMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    )
    End Sub
    ''' <summary>
    ''' Accepts the binding named in the request only if it is of kind Screw, fitted, has the
    ''' Shoulder profile and has both primary and length column names, which are the columns catalog
    ''' matching reads. Each rejection is logged with the name, and Nothing is returned.
    ''' </summary>
    Private Function ResolveJoinGwintFitSelectedBinding(ByVal ctx As RoboHoleExecutionContext) As FastenerBindingRow
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("ResolveJoinGwintFitSelectedBinding | ctx/req = Nothing")
            Return Nothing
        End If

        Dim selectedBindingName As String = (If(ctx.Req.JoinSelectedScrewBindingDisplayName, "")).Trim()
        If String.IsNullOrWhiteSpace(selectedBindingName) Then
            JoinLog("ResolveJoinGwintFitSelectedBinding | JoinSelectedScrewBindingDisplayName empty")
            Return Nothing
        End If

        Dim binding As FastenerBindingRow =
        ResolveJoinBindingByDisplayName(selectedBindingName)

        If binding Is Nothing Then
            JoinLog("ResolveJoinGwintFitSelectedBinding | binding not found | " & selectedBindingName)
            Return Nothing
        End If

        If Not String.Equals((If(binding.Kind, "")).Trim(), "Screw", StringComparison.OrdinalIgnoreCase) Then
            JoinLog("ResolveJoinGwintFitSelectedBinding | binding is not Screw | " & selectedBindingName)
            Return Nothing
        End If

        If Not binding.UsageFitted Then
            JoinLog("ResolveJoinGwintFitSelectedBinding | binding is not UsageFitted=True | " & selectedBindingName)
            Return Nothing
        End If

        If Not IsJoinShoulderScrewBinding(binding) Then
            JoinLog("ResolveJoinGwintFitSelectedBinding | fitted binding must have ScrewProfile=Shoulder | " & selectedBindingName & " | profile=" & binding.ScrewProfile)
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace((If(binding.PrimaryColumnName, "")).Trim()) Then
            JoinLog("ResolveJoinGwintFitSelectedBinding | empty PrimaryColumnName | " & selectedBindingName)
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace((If(binding.LengthColumnName, "")).Trim()) Then
            JoinLog("ResolveJoinGwintFitSelectedBinding | empty LengthColumnName | " & selectedBindingName)
            Return Nothing
        End If

        Return binding
    End Function
    ''' <summary>
    ''' Builds a plain text report of a pre-resolution result; a Nothing result still yields a
    ''' header and one line saying so.
    ''' </summary>
    Private Function BuildJoinGwintFitPreResolutionDump(
    ByVal res As RoboJoinFittedPreResolutionResult) As String

        Dim sb As New Text.StringBuilder()
        sb.AppendLine("GWINT FIT PRE-RESOLUTION")

        If res Is Nothing Then
            sb.AppendLine("Result = Nothing")
            Return sb.ToString()
        End If

        sb.AppendLine("Binding=" & If(res.Binding?.DisplayName, "-"))
        sb.AppendLine("Family=" & If(res.Snapshot?.FamilyDisplayName, "-"))
        sb.AppendLine("ScrewProfile=" & If(res.Binding?.ScrewProfileDisplayName, "-"))
        sb.AppendLine("RequestedPrimaryMm=" & res.RequestedPrimaryMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("GapMm=" & res.GapMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("CurrentCounterboreDepthMm=" & res.CurrentCounterboreDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("MinimumCounterboreDepthMm=" & res.MinimumCounterboreDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("RequiredCounterboreDepthMm=" & res.RequiredCounterboreDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("RequiredShoulderLengthMm=" & res.RequiredShoulderLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("Candidates.Count=" & If(res.Candidates Is Nothing, 0, res.Candidates.Count).ToString())

        If res.ExactMatch Is Nothing Then
            sb.AppendLine("ExactMatch = NONE")
        Else
            sb.AppendLine(
            "ExactMatch = row#" & res.ExactMatch.RowIndex.ToString() &
            " | primary=" & res.ExactMatch.PrimaryRaw &
            " | length=" & res.ExactMatch.LengthRaw &
            " | lenMm=" & res.ExactMatch.LengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
        )
        End If

        If res.SelectedMatch Is Nothing Then
            sb.AppendLine("SelectedMatch = NONE")
        Else
            ' The mode label comes only from comparing row indices: EXACT when the selected row is
            ' the exact match's row, otherwise FIRST_LONGER_OR_EQUAL, which this code does not
            ' check against lengths.
            Dim modeText As String =
            If(res.ExactMatch IsNot Nothing AndAlso res.SelectedMatch.RowIndex = res.ExactMatch.RowIndex,
               "EXACT",
               "FIRST_LONGER_OR_EQUAL")

            sb.AppendLine(
            "SelectedMatch = row#" & res.SelectedMatch.RowIndex.ToString() &
            " | primary=" & res.SelectedMatch.PrimaryRaw &
            " | length=" & res.SelectedMatch.LengthRaw &
            " | lenMm=" & res.SelectedMatch.LengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | mode=" & modeText
        )

            sb.AppendLine("ResolvedThreadDesignation=" & If(res.ResolvedThreadDesignation, "-"))
            sb.AppendLine("ResolvedThreadLengthMm=" & res.ResolvedThreadLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
            sb.AppendLine("ResolvedHeadDiameterMm=" & res.ResolvedHeadDiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
            sb.AppendLine("ResolvedHeadHeightMm=" & res.ResolvedHeadHeightMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
        End If

        If res.Candidates IsNot Nothing AndAlso res.Candidates.Count > 0 Then
            sb.AppendLine()
            ' At most twelve candidates are listed, so with 20 candidates only [1] to [12] appear.
            Dim maxCount As Integer = Math.Min(12, res.Candidates.Count)

            For i As Integer = 0 To maxCount - 1
                Dim cand As RoboJoinCatalogMatch = res.Candidates(i)
                ' A Nothing candidate is skipped but still uses its number, so the numbering can
                ' have gaps.
                If cand Is Nothing Then Continue For

                Dim markers As New List(Of String)()

                ' A candidate can carry both markers, shown as "EXACT + SELECTED", when the exact
                ' match is also the selected one.
                If res.ExactMatch IsNot Nothing AndAlso cand.RowIndex = res.ExactMatch.RowIndex Then
                    markers.Add("EXACT")
                End If

                If res.SelectedMatch IsNot Nothing AndAlso cand.RowIndex = res.SelectedMatch.RowIndex Then
                    markers.Add("SELECTED")
                End If

                Dim markerText As String =
                If(markers.Count > 0,
                   "  <-- " & String.Join(" + ", markers),
                   "")

                sb.AppendLine(
                "[" & (i + 1).ToString() & "] row#" & cand.RowIndex.ToString() &
                " | primary=" & cand.PrimaryRaw &
                " | length=" & cand.LengthRaw &
                " | lenMm=" & cand.LengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
                markerText
            )
            Next
        End If

        Return sb.ToString()
    End Function
End Class
