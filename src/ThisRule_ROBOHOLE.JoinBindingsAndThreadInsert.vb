' Resolves fastener binding rows from a tab-separated text list and builds a user message for when
' a catalog match fails. It also tracks the hole features created during a threaded-insert join so
' they can later be retapped to the carrier thread. While a hole is created in the matching side
' mode, the Remember subs record the hole's feature name, target occurrence, face and head side in
' the _joinThreadInsert fields. ClearJoinThreadInsertRuntimeResolutionState resets all of that
' state. ApplyJoinThreadInsertSelectedRowToSideAGeometry reads the pre-resolution result in
' _joinThreadInsertLastPreResolution together with the side A state. It checks the carrier depth
' against the side A session holes and then rewrites each remembered feature's tap info and
' extent.
Option Strict Off
Imports Inventor
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Newtonsoft.Json
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor


    ''' <summary>
    ''' Compares trimmed, upper-cased names, so " m6 screw " finds a row named "M6 SCREW". The first
    ''' matching row in list order is returned, so with duplicate names the earlier row wins.
    ''' Returns Nothing for a blank name, an empty or missing list, or no match.
    ''' </summary>
    Private Function ResolveJoinBindingByDisplayName(displayName As String) As FastenerBindingRow
        Dim target As String = NormalizeJoinBindingDisplayName(displayName)
        If String.IsNullOrWhiteSpace(target) Then
            JoinLog("ResolveJoinBindingByDisplayName | empty displayName")
            Return Nothing
        End If

        Dim bindings As List(Of FastenerBindingRow) = GetJoinFastenerBindings()
        If bindings Is Nothing OrElse bindings.Count = 0 Then
            JoinLog("ResolveJoinBindingByDisplayName | bindings empty")
            Return Nothing
        End If

        For Each row In bindings
            If row Is Nothing Then Continue For

            Dim rowDisplayName As String = ""
            ' A DisplayName getter that throws is treated as an empty name. Because the target was
            ' already checked to be non-blank, such a row can never match and is simply passed
            ' over.
            Try
                rowDisplayName = If(row.DisplayName, "")
            Catch
                rowDisplayName = ""
            End Try

            If NormalizeJoinBindingDisplayName(rowDisplayName) = target Then
                JoinLog("ResolveJoinBindingByDisplayName | FOUND | " & rowDisplayName)
                Return row
            End If
        Next

        JoinLog("ResolveJoinBindingByDisplayName | NOT FOUND | " & displayName)
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing maps to "". The invariant culture makes the result the same whatever the machine
    ''' locale, which is what lets display names match case-insensitively.
    ''' </summary>
    Private Function NormalizeJoinBindingDisplayName(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' result is always replaced with a new list first, so blank input returns True with an empty
    ''' list. Any exception during parsing sets result to Nothing and returns False. Callers must
    ''' therefore check the return value before using result.
    ''' </summary>
    Private Function TryParseJoinFastenerBindingList(raw As String, ByRef result As List(Of FastenerBindingRow)) As Boolean
        result = New List(Of FastenerBindingRow)()

        If String.IsNullOrWhiteSpace(raw) Then Return True

        Try
            ' vbCrLf comes before vbLf, so a Windows line ending is consumed as one separator and
            ' no stray carriage return is left on a column. Lines containing only whitespace are
            ' skipped below.
            Dim lines() As String = raw.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)

            For Each line As String In lines
                If String.IsNullOrWhiteSpace(line) Then Continue For

                Dim row As FastenerBindingRow = ParseJoinFastenerBindingLine(line)
                If row Is Nothing Then Continue For

                result.Add(row)
            Next

            Return True

        Catch ex As Exception
            JoinLog("TryParseJoinFastenerBindingList | ERROR: " & ex.Message)
            result = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps one tab-separated line to a row, choosing the layout by column count. With 12 or more
    ''' columns the row gets family ids, iMate names and column names, and Screw rows also get usage
    ''' flags and a profile. With 10 or 11 columns it gets family ids and iMate names. With fewer,
    ''' the iMate names are read from columns 6 and 7. For example, an 8-column line puts column 6
    ''' into InsertiMateName and column 7 into SeatiMateName.
    ''' </summary>
    Private Function ParseJoinFastenerBindingLine(line As String) As FastenerBindingRow
        If String.IsNullOrWhiteSpace(line) Then Return Nothing

        ' StringSplitOptions.None keeps empty columns, so every value stays at its fixed position
        ' even when a field in the middle is blank.
        Dim parts() As String = line.Split(New String() {vbTab}, StringSplitOptions.None)

        Dim row As New FastenerBindingRow() With {
            .Kind = GetJoinBindingPart(parts, 0),
            .DisplayName = GetJoinBindingPart(parts, 1),
            .LibraryName = GetJoinBindingPart(parts, 2),
            .LibraryFilePath = GetJoinBindingPart(parts, 3),
            .FamilyDisplayName = GetJoinBindingPart(parts, 4),
            .FamilyFullPath = GetJoinBindingPart(parts, 5)
        }

        If parts.Length >= 12 Then
            row.FamilyInternalName = GetJoinBindingPart(parts, 6)
            row.FamilyContentIdentifier = GetJoinBindingPart(parts, 7)
            row.InsertiMateName = GetJoinBindingPart(parts, 8)
            row.SeatiMateName = GetJoinBindingPart(parts, 9)
            row.PrimaryColumnName = GetJoinBindingPart(parts, 10)
            row.LengthColumnName = GetJoinBindingPart(parts, 11)

            ' Kind is compared case-insensitively. When a flag column is blank or unrecognised,
            ' NoCounterbore, Imbus and Stozek default to True and Fitted defaults to False. A
            ' 12-column Screw line therefore gets True, True, True, False. Non-Screw rows do not
            ' have their usage flags set here.
            If String.Equals(row.Kind, "Screw", StringComparison.OrdinalIgnoreCase) Then
                row.UsageNoCounterbore = ParseJoinBindingBoolPart(parts, 12, True)
                row.UsageImbus = ParseJoinBindingBoolPart(parts, 13, True)
                row.UsageStozek = ParseJoinBindingBoolPart(parts, 14, True)
                row.UsageFitted = ParseJoinBindingBoolPart(parts, 15, False)

                ' The profile column, index 16, exists only on lines with at least 17 columns.
                ' Shorter Screw lines get an empty profile.
                If parts.Length >= 17 Then
                    row.ScrewProfile = FastenerBindingHelpers.NormalizeScrewProfileCode(GetJoinBindingPart(parts, 16))
                Else
                    row.ScrewProfile = ""
                End If
            Else
                row.ScrewProfile = ""
            End If

        ElseIf parts.Length >= 10 Then
            row.FamilyInternalName = GetJoinBindingPart(parts, 6)
            row.FamilyContentIdentifier = GetJoinBindingPart(parts, 7)
            row.InsertiMateName = GetJoinBindingPart(parts, 8)
            row.SeatiMateName = GetJoinBindingPart(parts, 9)
            row.ScrewProfile = ""

        Else
            row.InsertiMateName = GetJoinBindingPart(parts, 6)
            row.SeatiMateName = GetJoinBindingPart(parts, 7)
            row.ScrewProfile = ""
        End If

        Return row
    End Function

    ''' <summary>
    ''' Returns "" for a missing array or an out-of-range index, which lets short lines be read with
    ''' the full column map. Values are trimmed.
    ''' </summary>
    Private Function GetJoinBindingPart(parts() As String, index As Integer) As String
        If parts Is Nothing Then Return ""
        If index < 0 OrElse index >= parts.Length Then Return ""

        Return (If(parts(index), "")).Trim()
    End Function

    ''' <summary>
    ''' Matching is case-insensitive, so "TAK" or "Yes" give True and "NIE" or "0" give False. Blank
    ''' or unrecognised text such as "maybe" falls back to defaultValue.
    ''' </summary>
    Private Function ParseJoinBindingBoolPart(parts() As String, index As Integer, defaultValue As Boolean) As Boolean
        Dim raw As String = GetJoinBindingPart(parts, index)
        If String.IsNullOrWhiteSpace(raw) Then Return defaultValue

        Select Case raw.Trim().ToLowerInvariant()
            Case "1", "true", "tak", "yes"
                Return True
            Case "0", "false", "nie", "no"
                Return False
            Case Else
                Return defaultValue
        End Select
    End Function

    ''' <summary>
    ''' The user and debug messages are kept as a pair and are cleared together here.
    ''' </summary>
    Private Sub ResetJoinCatalogResolutionLastError()
        _joinCatalogResolutionLastErrorUserMessage = ""
        _joinCatalogResolutionLastErrorDebugMessage = ""
    End Sub

    ''' <summary>
    ''' Both messages are stored trimmed and never as Nothing, so the getter below always returns a
    ''' string.
    ''' </summary>
    Private Sub SetJoinCatalogResolutionLastError(userMessage As String, Optional debugMessage As String = "")
        _joinCatalogResolutionLastErrorUserMessage = If(userMessage, "").Trim()
        _joinCatalogResolutionLastErrorDebugMessage = If(debugMessage, "").Trim()
    End Sub

    Private Function GetJoinCatalogResolutionLastErrorUserMessage() As String
        Return If(_joinCatalogResolutionLastErrorUserMessage, "").Trim()
    End Function

    ''' <summary>
    ''' Builds a multi-line message in Polish. Lines for size, required length, binding and family
    ''' appear only when those values are present. Without a request, or for a kind other than Screw
    ''' or Dowel, the generic kind word is used. Dowel sizes get a Ø prefix, so "8" becomes "Ø8".
    ''' The final Trim removes the trailing line break.
    ''' </summary>
    Private Function BuildJoinCatalogMatchNotFoundUserMessage(item As RoboJoinResolvedFastener) As String
        If item Is Nothing Then
            Return "Nie udało się dobrać fastenera z katalogu."
        End If

        Dim req As RoboJoinFastenerRequest = item.SourceFastenerRequest

        Dim kindText As String = "fastener"
        If req IsNot Nothing Then
            Select Case req.Kind
                Case RoboJoinFastenerKind.Screw
                    kindText = "śruba"
                Case RoboJoinFastenerKind.Dowel
                    kindText = "kołek"
            End Select
        End If

        Dim sizeText As String = If(item.PrimaryNormalized, "").Trim()
        If req IsNot Nothing AndAlso req.Kind = RoboJoinFastenerKind.Dowel AndAlso Not String.IsNullOrWhiteSpace(sizeText) Then
            sizeText = "Ø" & sizeText
        End If

        Dim requiredLengthMm As Double = 0.0
        If req IsNot Nothing Then
            ' The length is shown only when it is above zero. It is formatted with up to three
            ' decimals in the invariant culture, so 25.5 prints as "25.5" and 30 as "30".
            requiredLengthMm = ResolveJoinRequiredLengthMm(req)
        End If

        Dim bindingName As String = If(item.BindingDisplayName, "").Trim()

        Dim familyName As String = ""
        ' Reading the family DisplayName can throw. In that case the name is treated as empty and
        ' the family line is left out.
        Try
            If item.ResolvedFamily IsNot Nothing Then
                familyName = If(item.ResolvedFamily.DisplayName, "").Trim()
            End If
        Catch
            familyName = ""
        End Try

        Dim sb As New StringBuilder()
        sb.AppendLine("Nie udało się dobrać fastenera z katalogu.")
        sb.AppendLine("")
        sb.AppendLine("Typ: " & kindText)

        If Not String.IsNullOrWhiteSpace(sizeText) Then
            sb.AppendLine("Rozmiar: " & sizeText)
        End If

        If requiredLengthMm > 0.0 Then
            sb.AppendLine("Wymagana długość: " & requiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm")
        End If

        If Not String.IsNullOrWhiteSpace(bindingName) Then
            sb.AppendLine("Wybrany binding: " & bindingName)
        End If

        If Not String.IsNullOrWhiteSpace(familyName) Then
            sb.AppendLine("Rodzina Content Center: " & familyName)
        End If

        sb.AppendLine("")
        sb.AppendLine("W wybranej rodzinie nie znaleziono pasującego wariantu.")
        sb.AppendLine("Najczęściej oznacza to, że binding nie obsługuje tego rozmiaru lub długości.")

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Returns every threaded-insert field to its empty state, and both head sides to StartSide.
    ''' The feature-name lists are created or cleared in place, so afterwards both lists exist and
    ''' are empty.
    ''' </summary>
    Private Sub ClearJoinThreadInsertRuntimeResolutionState()
        _joinThreadInsertLastPreResolution = Nothing

        _joinThreadInsertSideATargetOccurrence = Nothing
        _joinThreadInsertSideATargetFace = Nothing
        _joinThreadInsertSideAHeadSide = RoboJoinHeadSide.StartSide

        _joinThreadInsertSideBTargetOccurrence = Nothing
        _joinThreadInsertSideBTargetFace = Nothing
        _joinThreadInsertSideBHeadSide = RoboJoinHeadSide.StartSide
        _joinThreadInsertSideBTargetFaceSeed = Nothing

        If _joinThreadInsertSideAFeatureNames Is Nothing Then
            _joinThreadInsertSideAFeatureNames = New List(Of String)()
        Else
            _joinThreadInsertSideAFeatureNames.Clear()
        End If

        If _joinThreadInsertSideBFeatureNames Is Nothing Then
            _joinThreadInsertSideBFeatureNames = New List(Of String)()
        Else
            _joinThreadInsertSideBFeatureNames.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Side A mode requires an execution context, SideA as the current logical side and Gwint as
    ''' the connection kind.
    ''' </summary>
    Private Function IsJoinThreadInsertSideAModeActive() As Boolean
        If Not HasJoinExecutionContext() Then Return False
        If JoinCurrentLogicalSide <> RoboJoinLogicalSide.SideA Then Return False

        Return JoinCurrentConnectionKind = RoboJoinConnectionKind.Gwint
    End Function

    ''' <summary>
    ''' On side B, PodSrube always activates the mode. Gwint activates it only while
    ''' _projectionInsertJoinCaptureActive is set.
    ''' </summary>
    Private Function IsJoinThreadInsertSideBModeActive() As Boolean
        If Not HasJoinExecutionContext() Then Return False
        If JoinCurrentLogicalSide <> RoboJoinLogicalSide.SideB Then Return False

        If JoinCurrentConnectionKind = RoboJoinConnectionKind.PodSrube Then
            Return True
        End If

        If _projectionInsertJoinCaptureActive AndAlso
           JoinCurrentConnectionKind = RoboJoinConnectionKind.Gwint Then
            Return True
        End If


        Return False
    End Function

    ''' <summary>
    ''' Records a hole only when side A mode is active, the current target occurrence and face
    ''' exist, and the hole has a non-blank name. Names are stored rather than HoleFeature objects
    ''' and are looked up again later by FindJoinHoleFeatureByName. Each accepted call overwrites
    ''' the stored occurrence, face and head side, so the last recorded hole's target is the one
    ''' kept.
    ''' </summary>
    Private Sub RememberJoinThreadInsertSideACreatedFeature(oHole As HoleFeature)
        If oHole Is Nothing Then Return
        If Not IsJoinThreadInsertSideAModeActive() Then Return

        If JoinCurrentTargetOccurrence Is Nothing Then Return
        If JoinCurrentTargetFace Is Nothing Then Return

        If _joinThreadInsertSideAFeatureNames Is Nothing Then
            _joinThreadInsertSideAFeatureNames = New List(Of String)()
        End If

        Dim holeFeatureName As String = If(SafeGetHoleFeatureName(oHole), "").Trim()
        If String.IsNullOrWhiteSpace(holeFeatureName) Then Return

        _joinThreadInsertSideATargetOccurrence = JoinCurrentTargetOccurrence
        _joinThreadInsertSideATargetFace = JoinCurrentTargetFace
        _joinThreadInsertSideAHeadSide = JoinCurrentHeadSide

        ' Names are de-duplicated case-insensitively, so recording the same hole twice does not
        ' retap it twice later.
        If Not _joinThreadInsertSideAFeatureNames.Any(Function(x) String.Equals(x, holeFeatureName, StringComparison.OrdinalIgnoreCase)) Then
            _joinThreadInsertSideAFeatureNames.Add(holeFeatureName)
        End If

        JoinLog("RememberJoinThreadInsertSideACreatedFeature | feature=" & holeFeatureName & " | occ=" & If(_joinThreadInsertSideATargetOccurrence?.Name, "-"))
    End Sub

    ''' <summary>
    ''' Follows the same rules as the side A version and also stores a face seed for side B.
    ''' </summary>
    Private Sub RememberJoinThreadInsertSideBCreatedFeature(oHole As HoleFeature)
        If oHole Is Nothing Then Return
        If Not IsJoinThreadInsertSideBModeActive() Then Return

        If JoinCurrentTargetOccurrence Is Nothing Then Return
        If JoinCurrentTargetFace Is Nothing Then Return

        If _joinThreadInsertSideBFeatureNames Is Nothing Then
            _joinThreadInsertSideBFeatureNames = New List(Of String)()
        End If

        Dim holeFeatureName As String = If(SafeGetHoleFeatureName(oHole), "").Trim()
        If String.IsNullOrWhiteSpace(holeFeatureName) Then Return

        _joinThreadInsertSideBTargetOccurrence = JoinCurrentTargetOccurrence
        _joinThreadInsertSideBTargetFace = JoinCurrentTargetFace
        _joinThreadInsertSideBTargetFaceSeed = JoinCurrentTargetFaceSeed
        _joinThreadInsertSideBHeadSide = JoinCurrentHeadSide

        ' When the current context supplies no face seed, one is built with
        ' CreateStablePlanarFaceSeed from the current face and occurrence.
        If _joinThreadInsertSideBTargetFaceSeed Is Nothing Then
            _joinThreadInsertSideBTargetFaceSeed = CreateStablePlanarFaceSeed(JoinCurrentTargetFace, JoinCurrentTargetOccurrence)
        End If


        If Not _joinThreadInsertSideBFeatureNames.Any(Function(x) String.Equals(x, holeFeatureName, StringComparison.OrdinalIgnoreCase)) Then
            _joinThreadInsertSideBFeatureNames.Add(holeFeatureName)
        End If

        JoinLog("RememberJoinThreadInsertSideBCreatedFeature | feature=" & holeFeatureName & " | occ=" & If(_joinThreadInsertSideBTargetOccurrence?.Name, "-"))
    End Sub

    ''' <summary>
    ''' Only a request whose Wz.Through is set counts as through. A missing context, request or Wz,
    ''' or any exception, is treated as a blind hole.
    ''' </summary>
    Private Function ResolveJoinThreadInsertIsThrough(ctx As RoboHoleExecutionContext) As Boolean
        Try
            Return ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing AndAlso ctx.Req.Wz IsNot Nothing AndAlso ctx.Req.Wz.Through
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds ThreadInsertCarrierExtraThreadMm to the selected insert length and rounds to three
    ''' decimals, away from zero. For example, 12 mm plus an extra of 1.5 mm gives 13.5. It returns
    ''' 0 when there is no selected match or the length is not positive, and callers treat 0 as
    ''' "cannot apply".
    ''' </summary>
    Private Function ResolveJoinThreadInsertRequiredCarrierThreadDepthMm(res As RoboJoinThreadInsertPreResolutionResult) As Double
        If res Is Nothing OrElse res.SelectedMatch Is Nothing Then Return 0.0
        If res.SelectedMatch.LengthMm <= 0.0 Then Return 0.0

        Return Math.Round(res.SelectedMatch.LengthMm + RoboHoleLimitPolicy.ThreadInsertCarrierExtraThreadMm, 3, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Adds ThreadBlindExtraDrillMm to the carrier thread depth, so a blind drill always goes
    ''' deeper than its thread. A zero thread depth stays 0.
    ''' </summary>
    Private Function ResolveJoinThreadInsertRequiredBlindHoleDepthMm(res As RoboJoinThreadInsertPreResolutionResult) As Double
        Dim carrierThreadDepth As Double = ResolveJoinThreadInsertRequiredCarrierThreadDepthMm(res)
        If carrierThreadDepth <= 0.0 Then Return 0.0

        Return Math.Round(carrierThreadDepth + RoboHoleLimitPolicy.ThreadBlindExtraDrillMm, 3, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Takes non-null Thread holes, clamps negative depths to 0 and drops them, then returns the
    ''' smallest distinct positive depth. Depths of 18.2, 15 and 15 give 15, so the shallowest hole
    ''' decides.
    ''' </summary>
    Private Function ResolveJoinRepresentativeAvailableThreadDepthMmFromSession(joinSession As List(Of SessionHole)) As Double
        If joinSession Is Nothing OrElse joinSession.Count = 0 Then Return 0.0

        Dim depths As List(Of Double) =
            joinSession _
                .Where(Function(x) x IsNot Nothing) _
                .Where(Function(x) x.HoleKind = RoboJoinHoleKind.Thread) _
                .Select(Function(x) Math.Round(Math.Max(0.0, x.AvailableHoleDepthMm), 3)) _
                .Where(Function(x) x > 0.0) _
                .Distinct() _
                .OrderBy(Function(x) x) _
                .ToList()

        If depths.Count = 0 Then Return 0.0
        Return depths(0)
    End Function

    ''' <summary>
    ''' Returns False only when the required depth is not positive or the carrier holes are too
    ''' shallow. When no session hole gives a measurable depth, the check cannot be made and the
    ''' method passes.
    ''' </summary>
    Private Function ValidateJoinThreadInsertCarrierDepth(ctx As RoboHoleExecutionContext,
                                                          carrierSide As RoboJoinLogicalSide,
                                                          requiredThreadDepthMm As Double,
                                                          isThrough As Boolean) As Boolean
        If requiredThreadDepthMm <= 0.0 Then Return False

        Dim sessionList As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(carrierSide)
        Dim availableThreadDepth As Double = ResolveJoinRepresentativeAvailableThreadDepthMmFromSession(sessionList)

        If availableThreadDepth <= 0.0 Then
            JoinLog("ValidateJoinThreadInsertCarrierDepth | no measurable available depth | side=" & carrierSide.ToString())
            Return True
        End If

        ' A 0.001 mm tolerance absorbs rounding, so an available depth of 13.9995 still passes
        ' against a required 14.
        If availableThreadDepth + 0.001 >= requiredThreadDepthMm Then
            JoinLog("ValidateJoinThreadInsertCarrierDepth | OK | side=" & carrierSide.ToString() &
                    " | availableHoleDepthMm=" & availableThreadDepth.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | requiredThreadDepthMm=" & requiredThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
            Return True
        End If

        ' On failure a modal message box reports the required and available depths and whether the
        ' hole is through or blind before False is returned.
        MsgBox("WKŁADKA GWINTOWANA: za mało materiału po stronie nośnej." & vbCrLf & vbCrLf &
               "Wymagane minimum gwintu nośnego: " & requiredThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm" & vbCrLf &
               "Dostępna głębokość: " & availableThreadDepth.ToString("0.###", CultureInfo.InvariantCulture) & " mm" & vbCrLf &
               "Wariant: " & If(isThrough, "PRZELOTOWY", "ŚLEPY"),
               MsgBoxStyle.Exclamation, "WKŁADKA GWINTOWANA")

        JoinLog("ValidateJoinThreadInsertCarrierDepth | FAIL | side=" & carrierSide.ToString() &
                " | availableHoleDepthMm=" & availableThreadDepth.ToString("0.###", CultureInfo.InvariantCulture) &
                " | requiredThreadDepthMm=" & requiredThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
        Return False
    End Function

    ''' <summary>
    ''' Retaps every remembered hole to the carrier thread and then updates the document. The first
    ''' missing feature or failure returns False at once. Features handled earlier in the loop keep
    ''' their new tap info.
    ''' </summary>
    Private Function ApplyJoinThreadInsertToRememberedFeatures(targetDef As PartComponentDefinition,
                                                               rememberedFeatureNames As List(Of String),
                                                               carrierThreadDesignation As String,
                                                               requiredThreadDepthMm As Double,
                                                               requiredBlindHoleDepthMm As Double,
                                                               isThrough As Boolean,
                                                               debugTitle As String) As Boolean
        If targetDef Is Nothing Then Return False
        If rememberedFeatureNames Is Nothing OrElse rememberedFeatureNames.Count = 0 Then Return False
        If String.IsNullOrWhiteSpace(carrierThreadDesignation) Then Return False

        JoinLogSep(debugTitle)
        JoinLog("carrierThread=" & carrierThreadDesignation &
                " | isThrough=" & isThrough.ToString() &
                " | requiredThreadDepthMm=" & requiredThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture) &
                " | requiredBlindHoleDepthMm=" & requiredBlindHoleDepthMm.ToString("0.###", CultureInfo.InvariantCulture))

        For Each holeFeatureName As String In rememberedFeatureNames
            If String.IsNullOrWhiteSpace(holeFeatureName) Then Continue For

            Dim oHole As HoleFeature = FindJoinHoleFeatureByName(targetDef, holeFeatureName)
            If oHole Is Nothing Then
                JoinLog(debugTitle & " | feature not found | " & holeFeatureName)
                Return False
            End If

            Try
                Dim replacementTapInfo As HoleTapInfo = Nothing

                ' A through hole gets full-depth tap info with no depth text. A blind hole gets
                ' its thread depth passed as invariant millimetre text.
                If isThrough Then
                    replacementTapInfo = CreateTapInfoSafe(targetDef, carrierThreadDesignation, True, Nothing)
                Else
                    replacementTapInfo = CreateTapInfoSafe(targetDef, carrierThreadDesignation, False, FormatLengthMmInvariant(requiredThreadDepthMm))
                End If

                If replacementTapInfo Is Nothing Then
                    JoinLog(debugTitle & " | replacementTapInfo = Nothing | feature=" & holeFeatureName)
                    Return False
                End If

                ' The new tap info is assigned through late binding, trying a Set assignment first
                ' and then a Let assignment. If both fail, the method returns False.
                Try
                    CallByName(oHole, "TapInfo", CallType.Set, replacementTapInfo)
                Catch
                    Try
                        CallByName(oHole, "TapInfo", CallType.Let, replacementTapInfo)
                    Catch exLet As Exception
                        JoinLog(debugTitle & " | cannot replace TapInfo | feature=" & holeFeatureName & " | ex=" & exLet.Message)
                        Return False
                    End Try
                End Try

                ' For blind holes, the hole's current TapInfo is read back and its ThreadDepth set
                ' to the required depth. The hole extent is then set to the blind drill depth in
                ' the positive direction, leaving the drill ThreadBlindExtraDrillMm deeper than
                ' the thread.
                If Not isThrough Then
                    Dim refreshedTapInfo As HoleTapInfo =
                        TryCast(oHole.TapInfo, HoleTapInfo)

                    If refreshedTapInfo Is Nothing Then
                        JoinLog(debugTitle & " | refreshed TapInfo is not HoleTapInfo | feature=" & holeFeatureName)
                        Return False
                    End If

                    SetJoinParameterMm(refreshedTapInfo.ThreadDepth, requiredThreadDepthMm)

                    Dim blindExtentDistanceText As String = FormatLengthMmInvariant(requiredBlindHoleDepthMm)
                    oHole.SetDistanceExtent(blindExtentDistanceText,
                                            PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
                End If


                JoinLog(debugTitle & " | UPDATED | feature=" & SafeGetHoleFeatureName(oHole))

            Catch ex As Exception
                JoinLog(debugTitle & " | ERROR | feature=" & holeFeatureName & " | ex=" & ex.Message)
                Return False
            End Try
        Next

        ' Tries Update2(True) and falls back to Update. Errors from both are ignored, so once all
        ' features are retapped the result is True even if the update failed.
        Try
            targetDef.Document.Update2(True)
        Catch
            Try
                targetDef.Document.Update()
            Catch
            End Try
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns True without doing anything when no threaded insert is used or the connection kind
    ''' is not Gwint. It returns False when the pre-resolution match, side A occurrence, remembered
    ''' features, part definition, carrier thread or a positive depth is missing. The target
    ''' occurrence must be a part. Otherwise it validates depth on side A before retapping.
    ''' </summary>
    Private Function ApplyJoinThreadInsertSelectedRowToSideAGeometry(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        If Not ShouldUseJoinThreadInsert(ctx) Then Return True
        If ResolveJoinConnectionKindFromContext(ctx) <> RoboJoinConnectionKind.Gwint Then Return True

        Dim res As RoboJoinThreadInsertPreResolutionResult = _joinThreadInsertLastPreResolution
        If res Is Nothing OrElse res.SelectedMatch Is Nothing Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideAGeometry | preResolution result empty")
            Return False
        End If

        If _joinThreadInsertSideATargetOccurrence Is Nothing Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideAGeometry | _joinThreadInsertSideATargetOccurrence = Nothing")
            Return False
        End If

        If _joinThreadInsertSideAFeatureNames Is Nothing OrElse _joinThreadInsertSideAFeatureNames.Count = 0 Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideAGeometry | no remembered SideA features")
            Return False
        End If

        Dim targetDef As PartComponentDefinition = TryCast(_joinThreadInsertSideATargetOccurrence.Definition, PartComponentDefinition)
        If targetDef Is Nothing Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideAGeometry | targetDef = Nothing")
            Return False
        End If

        Dim carrierThreadDesignation As String = If(res.ResolvedCarrierThreadDesignation, "").Trim()
        If String.IsNullOrWhiteSpace(carrierThreadDesignation) Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideAGeometry | carrierThreadDesignation empty")
            Return False
        End If

        Dim isThrough As Boolean = ResolveJoinThreadInsertIsThrough(ctx)
        Dim requiredThreadDepthMm As Double = ResolveJoinThreadInsertRequiredCarrierThreadDepthMm(res)
        Dim requiredBlindHoleDepthMm As Double = ResolveJoinThreadInsertRequiredBlindHoleDepthMm(res)

        If requiredThreadDepthMm <= 0.0 Then
            JoinLog("ApplyJoinThreadInsertSelectedRowToSideAGeometry | requiredThreadDepthMm <= 0")
            Return False
        End If

        If Not ValidateJoinThreadInsertCarrierDepth(ctx,
                                                    RoboJoinLogicalSide.SideA,
                                                    requiredThreadDepthMm,
                                                    isThrough) Then
            Return False
        End If

        Return ApplyJoinThreadInsertToRememberedFeatures(
            targetDef,
            _joinThreadInsertSideAFeatureNames,
            carrierThreadDesignation,
            requiredThreadDepthMm,
            requiredBlindHoleDepthMm,
            isThrough,
            "THREAD INSERT APPLY TO SIDE A"
        )
    End Function

End Class
