' Fills the join toolbar's spacer-material combo and stores which binding the user picked in each
' binding combo. Spacer names come from the active project's material library, resolved by name or
' display name, with DEFAULT_JOIN_SPACER_MATERIAL as the fallback. Binding picks live in a
' dictionary keyed by workflow context and role. The dictionary loads lazily from a single setting
' and is written back in full on every change, with older per-setting names used as a fallback on
' reads. Selections the code makes itself are recorded for a short time, so the combo select
' handlers can tell them apart from picks made by the user.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Threading
Imports Inventor
Imports Newtonsoft.Json
Imports System.IO.Compression

Partial Public Class Toolbar_ROBOHOLE
    Private ReadOnly _inventor As Inventor.Application
    Private _comboBoxJoinScrewBinding As Inventor.MiniToolbarComboBox
    Private _comboBoxJoinCountersunkScrewBinding As Inventor.MiniToolbarComboBox
    Private _comboBoxJoinInsertBinding As Inventor.MiniToolbarComboBox
    Private _comboBoxJoinDowelBinding As Inventor.MiniToolbarComboBox
    ''' <summary>
    ''' Loaded on demand by FindJoinBindingOptionByDisplayName whenever the list is empty.
    ''' </summary>
    Private ReadOnly _joinBindingOptions As List(Of JoinToolbarBindingOption)

    ''' <summary>
    ''' Holds the whole binding-selection dictionary as one string of tab-separated, URI-escaped
    ''' key/value lines.
    ''' </summary>
    Private Const SETTING_BINDING_SELECTIONS_V2 As String = "RH_BindingSelectionsV2"
    ''' <summary>
    ''' Maps a context key (prefix plus role) to a chosen display name. It is filled once by
    ''' EnsureBindingSelectionsV2Loaded and serialized in full by
    ''' FlushBindingSelectionsV2ToSettings.
    ''' </summary>
    Private ReadOnly _bindingSelectionsV2 As Dictionary(Of String, String)
    ''' <summary>
    ''' Set before parsing begins, so later calls reuse the dictionary even when the stored text was
    ''' empty.
    ''' </summary>
    Private _bindingSelectionsV2Loaded As Boolean

    ''' <summary>
    ''' Maps a combo key such as "Screw" or "Nut" to text the code itself selected.
    ''' ShouldSuppressJoinBindingOnSelect consumes these entries.
    ''' </summary>
    Private ReadOnly _pendingProgrammaticBindingSelections As Dictionary(Of String, String)
    ''' <summary>
    ''' A single deadline shared by all pending entries; each mark moves it to 3000 ms from now.
    ''' </summary>
    Private _pendingProgrammaticBindingSelectionUntil As Date
    Private Const PROGRAMMATIC_BINDING_SELECTION_SUPPRESS_MS As Double = 3000.0

    Private _comboBoxJoinNutBinding As Inventor.MiniToolbarComboBox
    Private _comboBoxJoinHeadWasherBinding As Inventor.MiniToolbarComboBox
    Private _comboBoxJoinNutWasherBinding As Inventor.MiniToolbarComboBox

    Private Const DEFAULT_JOIN_SPACER_MATERIAL As String = "B101"
    Private _comboBoxJoinSpacerMaterial As Inventor.MiniToolbarComboBox

    Private _activeMode As RoboHoleMode
    Private _selectedManualInsertMode As RoboManualInsertMode

    ''' <summary>
    ''' Reads the active project's material library through late binding to get its Name and
    ''' DisplayName. It first tries a direct AssetLibraries lookup by name, then scans every library
    ''' for a case-insensitive match on either property. Any failure while reading the project
    ''' returns Nothing.
    ''' </summary>
    Private Function ResolveActiveProjectMaterialLibrary() As Inventor.AssetLibrary
        If _inventor Is Nothing Then Return Nothing

        Dim activeLibraryName As String = ""
        Dim activeLibraryDisplayName As String = ""

        Try
            Dim projectConcept = _inventor.DesignProjectManager.ActiveDesignProject
            If projectConcept Is Nothing Then Return Nothing

            Dim activeLibrary As Object = Nothing

            Try
                activeLibrary = projectConcept.ActiveMaterialLibrary
            Catch
                activeLibrary = Nothing
            End Try

            If activeLibrary Is Nothing Then Return Nothing

            Try
                ' Each property read fails on its own and leaves an empty string, so the other
                ' property can still produce a match.
                activeLibraryName = CStr(CallByName(activeLibrary, "Name", CallType.Get)).Trim()
            Catch
                activeLibraryName = ""
            End Try

            Try
                activeLibraryDisplayName = CStr(CallByName(activeLibrary, "DisplayName", CallType.Get)).Trim()
            Catch
                activeLibraryDisplayName = ""
            End Try
        Catch
            Return Nothing
        End Try

        If Not String.IsNullOrWhiteSpace(activeLibraryName) Then
            Try
                ' A failed indexer lookup is swallowed, and the scan below runs instead.
                Dim byName = _inventor.AssetLibraries(activeLibraryName)
                If byName IsNot Nothing Then Return byName
            Catch
            End Try
        End If

        Try
            For Each [lib] As Inventor.AssetLibrary In _inventor.AssetLibraries
                If [lib] Is Nothing Then Continue For

                Dim libName As String = ""
                Dim libDisplayName As String = ""

                Try
                    libName = CStr(If(CObj([lib]).Name, "").Trim())
                Catch
                    libName = ""
                End Try

                Try
                    libDisplayName = ([lib].DisplayName & "").Trim()
                Catch
                    libDisplayName = ""
                End Try

                ' Within one library a name match is tested before a display-name match, but the
                ' scan returns the first library that matches either one.
                If Not String.IsNullOrWhiteSpace(activeLibraryName) _
            AndAlso String.Equals(libName, activeLibraryName, StringComparison.OrdinalIgnoreCase) Then
                    Return [lib]
                End If

                If Not String.IsNullOrWhiteSpace(activeLibraryDisplayName) _
            AndAlso String.Equals(libDisplayName, activeLibraryDisplayName, StringComparison.OrdinalIgnoreCase) Then
                    Return [lib]
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects material display names, falling back to Name when the display name is blank.
    ''' Duplicates that differ only in case collapse to the first spelling added. The list is sorted
    ''' case-insensitively and is never empty.
    ''' </summary>
    Private Function GetJoinSpacerMaterialNamesFromActiveLibrary() As List(Of String)
        Dim result As New List(Of String)

        Try
            Dim [lib] = ResolveActiveProjectMaterialLibrary()

            If [lib] Is Nothing Then
                ' With no resolvable library, only the default material is offered.
                Return New List(Of String) From {DEFAULT_JOIN_SPACER_MATERIAL}
            End If

            Dim uniq As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Try
                For Each mat As Inventor.Asset In [lib].MaterialAssets
                    If mat Is Nothing Then Continue For

                    Dim nm As String = ""

                    Try
                        nm = (mat.DisplayName & "").Trim()
                    Catch
                        nm = ""
                    End Try

                    If String.IsNullOrWhiteSpace(nm) Then
                        Try
                            nm = (mat.Name & "").Trim()
                        Catch
                            nm = ""
                        End Try
                    End If

                    If Not String.IsNullOrWhiteSpace(nm) Then
                        uniq.Add(nm)
                    End If
                Next
            Catch
            End Try

            result = uniq.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
        Catch
        End Try

        ' Also covers a library with no usable material names, or an exception thrown during the
        ' scan.
        If result.Count = 0 Then
            result.Add(DEFAULT_JOIN_SPACER_MATERIAL)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the spacer combo and chooses the item to select in this order: the current
    ''' selection, then the saved setting for the current context, then the default material, then
    ''' the first item. A result of 0 or less from FindComboIndexByText is treated as not found, and
    ''' 1 is used as the first item.
    ''' </summary>
    Private Sub PopulateJoinSpacerMaterialCombo()
        If _comboBoxJoinSpacerMaterial Is Nothing Then Exit Sub

        Dim selectedText As String = ""

        Try
            ' The current selection is read before Clear, because clearing discards it.
            selectedText = (_comboBoxJoinSpacerMaterial.SelectedItem?.Text & "").Trim()
        Catch
            selectedText = ""
        End Try

        Dim preferredText As String = selectedText

        If String.IsNullOrWhiteSpace(preferredText) Then
            preferredText =
            GetOptionalSettingString(
                GetCurrentJoinSpacerMaterialSettingName(),
                DEFAULT_JOIN_SPACER_MATERIAL
            ).Trim()
        End If

        Dim materialNames = GetJoinSpacerMaterialNamesFromActiveLibrary()

        Try
            _comboBoxJoinSpacerMaterial.Clear()
        Catch
        End Try

        For Each matName In materialNames
            If String.IsNullOrWhiteSpace(matName) Then Continue For
            _comboBoxJoinSpacerMaterial.AddItem(matName, "Materiał ROBOSPACER")
        Next

        Dim targetIndex As Integer = 0

        If Not String.IsNullOrWhiteSpace(preferredText) Then
            targetIndex = FindComboIndexByText(_comboBoxJoinSpacerMaterial, preferredText)
        End If

        If targetIndex <= 0 Then
            targetIndex = FindComboIndexByText(_comboBoxJoinSpacerMaterial, DEFAULT_JOIN_SPACER_MATERIAL)
        End If

        If targetIndex <= 0 Then
            targetIndex = 1
        End If

        Try
            ' The guard avoids setting an index on a combo that received no items.
            If _comboBoxJoinSpacerMaterial.Count > 0 Then
                _comboBoxJoinSpacerMaterial.SelectedIndex = targetIndex
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Picks the legacy setting name for the screw binding, and the order of the checks decides the
    ''' bucket. Projection insert with Gwint maps to StdBrak whatever the head type. Wkret and
    ''' fitted kinds are checked before head type, so kind Wkret with head IMBUS gives
    ''' "RH_Join_ScrewBinding_Wkret".
    ''' </summary>
    Private Function GetCurrentJoinScrewBindingSettingName() As String
        Dim kind = ResolveToolbarConnectionKind()
        Dim isProjectionInsertMode = IsProjectionInsertModeActive()

        If isProjectionInsertMode AndAlso kind = RoboJoinConnectionKind.Gwint Then
            Return "RH_Join_ScrewBinding_StdBrak"
        End If

        If kind = RoboJoinConnectionKind.Wkret Then
            Return "RH_Join_ScrewBinding_Wkret"
        End If

        If UsesFittedScrewBinding(kind) Then
            Return "RH_Join_ScrewBinding_Fit"
        End If

        Select Case GetJoinSelectedHeadType()
            Case RoboHoleHeadType.IMBUS
                Return "RH_Join_ScrewBinding_StdImbus"
            Case RoboHoleHeadType.STOZEK
                Return "RH_Join_ScrewBinding_StdStozek"
            Case Else
                Return "RH_Join_ScrewBinding_StdBrak"
        End Select
    End Function

    Private Function GetCurrentJoinDowelBindingSettingName() As String
        Return "RH_Join_DowelBinding_Default"
    End Function

    Private Function GetCurrentJoinInsertBindingSettingName() As String
        Return "RH_Join_InsertBinding_Std"
    End Function

    Private Function GetCurrentJoinUseThreadInsertSettingName() As String
        Return "RH_Join_UseThreadInsert_Std"
    End Function

    Private Function GetCurrentJoinUseRegulationSettingName() As String
        Return "RH_Join_UseRegulation_Std"
    End Function

    ''' <summary>
    ''' Manual insert and slot insert return a two-part prefix early. Every other mode yields three
    ''' parts: workflow, connection kind, head type. For example, JoinMode with Gwint and IMBUS
    ''' gives "JoinMode|Gwint|IMBUS".
    ''' </summary>
    Private Function GetCurrentBindingContextPrefix() As String
        Dim workflowMode As String = ""

        If _activeMode = RoboHoleMode.Insert Then
            Return "ManualInsert|" & _selectedManualInsertMode.ToString()
        End If

        If IsSlotInsertModeActive() Then
            If FasolkaKlucz Then
                Return "SlotInsert|Klucz"
            Else
                Return "SlotInsert|" & GetJoinSelectedHeadType().ToString()
            End If

        Else
            workflowMode = _activeMode.ToString()

            ' Projection insert is tested first, so it takes precedence over whatever _activeMode
            ' holds.
            If IsProjectionInsertModeActive() Then
                workflowMode = "ProjectionInsert"
            ElseIf _activeMode = RoboHoleMode.JoinMode Then
                workflowMode = "JoinMode"
            ElseIf _activeMode = RoboHoleMode.Wzorce Then
                workflowMode = "Wzorce"
            End If
        End If

        Return String.Join("|",
                    workflowMode,
                    ResolveToolbarConnectionKind().ToString(),
                    GetJoinSelectedHeadType().ToString())
    End Function

    ''' <summary>
    ''' NoneRole produces an empty key. Readers then fall back to the legacy setting, and writers
    ''' skip the dictionary.
    ''' </summary>
    Private Function GetCurrentBindingSelectionKey(role As RoboToolbarBindingRole) As String
        If role = RoboToolbarBindingRole.NoneRole Then Return ""
        Return GetCurrentBindingContextPrefix() & "|" & role.ToString()
    End Function

    ''' <summary>
    ''' Escaping keeps tabs and line breaks out of each cell, since those characters delimit cells
    ''' and lines in the stored text. If escaping throws, only tabs are replaced.
    ''' </summary>
    Private Function EncodeBindingStorageCell(raw As String) As String
        Try
            Return Uri.EscapeDataString(If(raw, ""))
        Catch
            Return (If(raw, "")).Replace(vbTab, " ")
        End Try
    End Function

    ''' <summary>
    ''' If unescaping throws, the raw text is kept.
    ''' </summary>
    Private Function DecodeBindingStorageCell(raw As String) As String
        Try
            Return Uri.UnescapeDataString(If(raw, ""))
        Catch
            Return If(raw, "")
        End Try
    End Function

    ''' <summary>
    ''' Parses one entry per line as key TAB value. Lines with no tab, or with a tab at position 0,
    ''' are skipped. A later line overwrites an earlier one with the same key, and a blank value
    ''' removes it.
    ''' </summary>
    Private Sub EnsureBindingSelectionsV2Loaded()
        If _bindingSelectionsV2Loaded Then Exit Sub

        _bindingSelectionsV2Loaded = True
        _bindingSelectionsV2.Clear()

        Dim rawText As String = GetOptionalSettingString(SETTING_BINDING_SELECTIONS_V2, "")
        If String.IsNullOrWhiteSpace(rawText) Then Exit Sub

        ' CRLF is listed alongside LF so both line-ending styles split cleanly.
        Dim lines = rawText.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each ln In lines
            If String.IsNullOrWhiteSpace(ln) Then Continue For

            Dim idx = ln.IndexOf(vbTab)
            If idx <= 0 Then Continue For

            Dim key = DecodeBindingStorageCell(ln.Substring(0, idx)).Trim()
            ' Only the first tab splits the line; any further tabs stay in the value.
            Dim value = DecodeBindingStorageCell(ln.Substring(idx + vbTab.Length)).Trim()

            If String.IsNullOrWhiteSpace(key) Then Continue For

            If String.IsNullOrWhiteSpace(value) Then
                If _bindingSelectionsV2.ContainsKey(key) Then
                    _bindingSelectionsV2.Remove(key)
                End If
            Else
                _bindingSelectionsV2(key) = value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads first, so a flush before any read cannot wipe stored entries. Keys are written in
    ''' case-insensitive sorted order, blank values are dropped, and entries are joined by line
    ''' breaks with no trailing newline.
    ''' </summary>
    Private Sub FlushBindingSelectionsV2ToSettings()
        EnsureBindingSelectionsV2Loaded()

        Dim sb As New StringBuilder()

        For Each kv In _bindingSelectionsV2.Keys.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
            Dim value = (_bindingSelectionsV2(kv) & "").Trim()
            If String.IsNullOrWhiteSpace(value) Then Continue For

            If sb.Length > 0 Then sb.AppendLine()
            sb.Append(EncodeBindingStorageCell(kv))
            sb.Append(vbTab)
            sb.Append(EncodeBindingStorageCell(value))
        Next

        SetOptionalSettingString(SETTING_BINDING_SELECTIONS_V2, sb.ToString())
    End Sub

    Private Function GetBindingSelectionV2(role As RoboToolbarBindingRole, legacySettingName As String, Optional fallbackValue As String = "") As String
        Return GetBindingSelectionV2ByKey(GetCurrentBindingSelectionKey(role), legacySettingName, fallbackValue)
    End Function

    ''' <summary>
    ''' Lookup order is: a nonblank dictionary value for the key, then the legacy setting read with
    ''' fallbackValue as its default, then fallbackValue itself. A stored "BRAK" is returned as-is.
    ''' </summary>
    Private Function GetBindingSelectionV2ByKey(bindingKey As String, legacySettingName As String, Optional fallbackValue As String = "") As String
        EnsureBindingSelectionsV2Loaded()

        If Not String.IsNullOrWhiteSpace(bindingKey) AndAlso _bindingSelectionsV2.ContainsKey(bindingKey) Then
            Dim value = (_bindingSelectionsV2(bindingKey) & "").Trim()
            If Not String.IsNullOrWhiteSpace(value) Then Return value
        End If

        If Not String.IsNullOrWhiteSpace(legacySettingName) Then
            Return GetOptionalSettingString(legacySettingName, fallbackValue).Trim()
        End If

        Return (fallbackValue & "").Trim()
    End Function

    Private Function HasExplicitBindingSelectionV2(role As RoboToolbarBindingRole, legacySettingName As String) As Boolean
        Return HasExplicitBindingSelectionV2ByKey(GetCurrentBindingSelectionKey(role), legacySettingName)
    End Function

    ''' <summary>
    ''' When the key is present, its value alone decides the result, and the legacy setting is not
    ''' consulted. The legacy setting is checked only when the key is absent.
    ''' </summary>
    Private Function HasExplicitBindingSelectionV2ByKey(bindingKey As String, legacySettingName As String) As Boolean
        EnsureBindingSelectionsV2Loaded()

        If Not String.IsNullOrWhiteSpace(bindingKey) AndAlso _bindingSelectionsV2.ContainsKey(bindingKey) Then
            Return Not String.IsNullOrWhiteSpace((_bindingSelectionsV2(bindingKey) & "").Trim())
        End If

        If Not String.IsNullOrWhiteSpace(legacySettingName) Then
            Return Not String.IsNullOrWhiteSpace(GetOptionalSettingString(legacySettingName, "").Trim())
        End If

        Return False
    End Function

    Private Sub SetBindingSelectionV2(role As RoboToolbarBindingRole, displayName As String, Optional legacySettingName As String = "")
        SetBindingSelectionV2ByKey(GetCurrentBindingSelectionKey(role), displayName, legacySettingName)
    End Sub

    Private Sub SetBindingSelectionV2ByKey(bindingKey As String, displayName As String, Optional legacySettingName As String = "")
        Dim value As String = (displayName & "").Trim()

        ' "BRAK" means no selection. It removes the key and writes an empty legacy setting. Nut and
        ' washers (and WSTAW NORMALIA's insert) save their BRAK blank: that stays under the key as
        ' "BRAK", a choice the combos' refresh keeps (with no key a role shows its first binding).
        Dim chosenNone = String.IsNullOrWhiteSpace(value)
        If Normalize(value) = "BRAK" Then
            value = ""
        End If

        EnsureBindingSelectionsV2Loaded()

        ' A blank key skips the dictionary, but the legacy setting is still written and the flush
        ' still runs.
        If Not String.IsNullOrWhiteSpace(bindingKey) Then
            If chosenNone Then
                _bindingSelectionsV2(bindingKey) = "BRAK"
            ElseIf String.IsNullOrWhiteSpace(value) Then
                If _bindingSelectionsV2.ContainsKey(bindingKey) Then
                    _bindingSelectionsV2.Remove(bindingKey)
                End If
            Else
                _bindingSelectionsV2(bindingKey) = value
            End If
        End If

        ' The legacy setting receives an empty value both for a blank choice and for "BRAK".
        If Not String.IsNullOrWhiteSpace(legacySettingName) Then
            SetOptionalSettingString(legacySettingName, value)
        End If

        ' Each change is persisted immediately by rewriting the whole setting.
        FlushBindingSelectionsV2ToSettings()
    End Sub

    ''' <summary>
    ''' Maps one setting name to an older capitalization; every other name returns "".
    ''' </summary>
    Private Function GetLegacySettingNameFallback(settingName As String) As String
        Select Case If(settingName, "")
            Case "RH_Join_NutBinding_Fit"
                Return "RH_JOIN_NutBinding_Fit"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Matches by reference identity against the combo fields. A combo that matches none of them
    ''' yields "" and is ignored by the marking and suppression logic.
    ''' </summary>
    Private Function GetBindingComboKey(cb As Inventor.MiniToolbarComboBox) As String
        If cb Is Nothing Then Return ""

        If cb Is _comboBoxJoinScrewBinding Then Return "Screw"
        If cb Is _comboBoxJoinCountersunkScrewBinding Then Return "CountersunkScrew"
        If cb Is _comboBoxJoinDowelBinding Then Return "Dowel"
        If cb Is _comboBoxJoinInsertBinding Then Return "Insert"
        If cb Is _comboBoxJoinNutBinding Then Return "Nut"
        If cb Is _comboBoxJoinHeadWasherBinding Then Return "HeadWasher"
        If cb Is _comboBoxJoinNutWasherBinding Then Return "NutWasher"

        Return ""
    End Function

    ''' <summary>
    ''' A blank text clears the combo's pending entry. Marking any combo extends the deadline for
    ''' all pending entries.
    ''' </summary>
    Private Sub MarkProgrammaticBindingSelection(cb As Inventor.MiniToolbarComboBox, selectedText As String)
        Dim key = GetBindingComboKey(cb)
        If String.IsNullOrWhiteSpace(key) Then Exit Sub

        If String.IsNullOrWhiteSpace(selectedText) Then
            If _pendingProgrammaticBindingSelections.ContainsKey(key) Then
                _pendingProgrammaticBindingSelections.Remove(key)
            End If
        Else
            _pendingProgrammaticBindingSelections(key) = selectedText.Trim()
            _pendingProgrammaticBindingSelectionUntil = Date.Now.AddMilliseconds(PROGRAMMATIC_BINDING_SELECTION_SUPPRESS_MS)
        End If
    End Sub

    ''' <summary>
    ''' This parameterless overload checks the screw combo.
    ''' </summary>
    Private Function ShouldSuppressJoinBindingOnSelect() As Boolean
        Return ShouldSuppressJoinBindingOnSelect(_comboBoxJoinScrewBinding)
    End Function

    ''' <summary>
    ''' Returns True at most once per mark: a matching selection consumes the entry, and a mismatch
    ''' also consumes it without suppressing. For example, if the code selects "M6" on the Nut
    ''' combo, an event with "M6" within 3 s is suppressed, and a later user pick is handled
    ''' normally. Once the deadline passes, all pending entries are cleared.
    ''' </summary>
    Private Function ShouldSuppressJoinBindingOnSelect(cb As Inventor.MiniToolbarComboBox) As Boolean
        If cb Is Nothing Then Return False

        Try
            If Date.Now > _pendingProgrammaticBindingSelectionUntil Then
                _pendingProgrammaticBindingSelections.Clear()
                Return False
            End If

            Dim key = GetBindingComboKey(cb)
            If String.IsNullOrWhiteSpace(key) Then Return False
            If Not _pendingProgrammaticBindingSelections.ContainsKey(key) Then Return False

            Dim expectedText = (_pendingProgrammaticBindingSelections(key) & "").Trim()
            Dim currentText = SafeSelectedComboText(cb)

            If Normalize(currentText) = Normalize(expectedText) Then
                _pendingProgrammaticBindingSelections.Remove(key)
                Return True
            End If

            _pendingProgrammaticBindingSelections.Remove(key)
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the first option whose normalized display name equals the normalized input.
    ''' </summary>
    Private Function FindJoinBindingOptionByDisplayName(displayName As String) As JoinToolbarBindingOption
        If String.IsNullOrWhiteSpace(displayName) Then Return Nothing
        If _joinBindingOptions.Count = 0 Then LoadJoinBindingOptionsFromSettings()

        Dim n = Normalize(displayName)
        Return _joinBindingOptions.FirstOrDefault(Function(x) Normalize(x.DisplayName) = n)
    End Function

    ''' <summary>
    ''' Decides compatibility from substrings of the normalized setting name joined to the binding
    ''' key. Blank input, "BRAK", and unknown options are accepted. The fitted test runs first and
    ''' matches any text containing "FIT", ahead of the Wkret, countersunk, Imbus and no-counterbore
    ''' buckets.
    ''' </summary>
    Private Function IsScrewBindingCompatibleWithBucket(settingName As String, bindingKey As String, displayName As String) As Boolean
        If String.IsNullOrWhiteSpace(displayName) Then Return True
        If Normalize(displayName) = "BRAK" Then Return True

        Dim x = FindJoinBindingOptionByDisplayName(displayName)
        If x Is Nothing Then Return True

        Dim n = Normalize(settingName & "|" & bindingKey)

        If n.Contains("FITTEDSCREWS") OrElse n.Contains("FITTEDSCREW") OrElse n.Contains("FIT") Then
            Return x.UsageFitted
        End If

        If n.Contains("WKRET") OrElse n.Contains("WKRĘT") Then
            Return IsWkretBinding(x)
        End If

        If n.Contains("STOZEK") OrElse n.Contains("STOŻEK") Then
            Return x.UsageStozek
        End If

        If n.Contains("IMBUS") Then
            Return x.UsageImbus
        End If

        ' The no-counterbore bucket is recognized by the StdBrak setting name, a BRAK segment in
        ' the key, or a key ending in BRAK|SCREW.
        If n.Contains("STDBRAK") OrElse n.Contains("|BRAK|") OrElse n.EndsWith("|BRAK|SCREW", StringComparison.OrdinalIgnoreCase) Then
            Return x.UsageNoCounterbore
        End If

        ' The manual-insert screw bucket accepts only bindings that are not countersunk, not
        ' fitted and not Wkret.
        If n.Contains("MANUALINSERT|AUTOSCREWS|SCREW") OrElse n.Contains("RHMANUALINSERTSCREWBINDING") Then
            Return Not x.UsageStozek AndAlso Not x.UsageFitted AndAlso Not IsWkretBinding(x)
        End If

        ' When no bucket is recognized, any binding is accepted.
        Return True
    End Function

End Class
