' Persists and inspects the toolbar's fastener binding choices. Each visible mini-toolbar combo
' box is read, then filtered for hidden boxes, empty text, BRAK, screw picks that don't fit the
' bucket, and roles with no earlier explicit selection unless a save is forced. What passes is
' written either to the V2 binding-selection store, keyed by role and current context, or to a
' named My.Settings entry. CommitVisibleBindingSelections runs this for every join role and then
' saves settings. The screw path also keeps a per-setting memory and remembers the last bucket it
' wrote, so a later call can flush into that same bucket.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports Inventor
Imports EVTAVO.InventorLibrary.RectangularPattern

Partial Public Class Toolbar_ROBOHOLE

    Private _comboBoxFasolka As Inventor.MiniToolbarComboBox
    Private _selectedPattern As RoboHolePattern
    Private _selectedFastenerFamily As RoboHoleFastenerFamily
    Private _selectedJoinConnectionKind As RoboJoinConnectionKind
    Private _comboBoxWzGniazdo As Inventor.MiniToolbarComboBox
    ''' <summary>
    ''' Receives, through the ByRef argument of SaveBindingSettingIfVisible or directly in
    ''' SaveVisibleJoinScrewBindingToBucket, the text of the last screw selection that passed every
    ''' check.
    ''' </summary>
    Private _pendingJoinScrewBindingDisplayName As String
    ''' <summary>
    ''' Setting name of the bucket last written by SaveVisibleJoinScrewBindingToBucket;
    ''' SaveCurrentVisibleJoinScrewBindingToLastBucket writes back into it.
    ''' </summary>
    Private _lastJoinScrewBindingSettingName As String
    ''' <summary>
    ''' Maps a screw setting name to the display text last saved for it; in this file it is written
    ''' only when the setting name is not blank.
    ''' </summary>
    Private ReadOnly _joinScrewBindingMemory As Dictionary(Of String, String)
    ''' <summary>
    ''' V2 key paired with _lastJoinScrewBindingSettingName; either one being non-blank is enough
    ''' for a flush to the last bucket.
    ''' </summary>
    Private _lastJoinScrewBindingSelectionKey As String
    ''' <summary>
    ''' When True, role-bound selections are saved even if the role has no explicit V2 selection
    ''' yet.
    ''' </summary>
    Private _forceSaveVisibleBindingSelections As Boolean

    ''' <summary>
    ''' These pending names are filled the same way as the screw one, one per join role, by
    ''' CommitVisibleBindingSelections.
    ''' </summary>
    Private _pendingJoinInsertBindingDisplayName As String
    Private _pendingJoinDowelBindingDisplayName As String
    Private _pendingJoinCountersunkScrewBindingDisplayName As String
    Private _pendingJoinNutBindingDisplayName As String
    Private _pendingJoinHeadWasherBindingDisplayName As String
    Private _pendingJoinNutWasherBindingDisplayName As String
#Region "Join mode support"
    ''' <summary>
    ''' While either flag is set, CommitVisibleBindingSelections writes nothing.
    ''' </summary>
    Private _isClosing As Boolean
    Private _isInitializing As Boolean
#End Region

#Region "Debug - bindingi"
    ''' <summary>
    ''' Legacy per-bucket setting for the countersunk screw; the dump's legacy snapshot lists it
    ''' too.
    ''' </summary>
    Private Const SETTING_JOIN_COUNTERSUNK_SCREW_BINDING As String = "RH_Join_ScrewBinding_ProjInsertGwintStozek"

    ''' <summary>
    ''' DEBUG ONLY.
    ''' Zrzuca aktualny stan RH_BindingSelectionsV2 do pliku TXT na pulpit.
    ''' </summary>
    Public Function DumpBindingSelectionsV2ToFile(Optional reason As String = "") As String
        ' Stays empty if the failure happens before the path is built; the catch returns it as is,
        ' so the caller always gets a string.
        Dim filePath As String = ""

        Try
            Dim debugDir As String = System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                "ROBOHOLE_DEBUG")

            Try
                If Not System.IO.Directory.Exists(debugDir) Then
                    System.IO.Directory.CreateDirectory(debugDir)
                End If
            Catch
                ' If the desktop subfolder cannot be created, the dump goes to the user's temp
                ' folder instead.
                debugDir = System.IO.Path.GetTempPath()
            End Try

            ' The name is stamped to the second, so two dumps within the same second write to the
            ' same file and the later one replaces the earlier.
            filePath = System.IO.Path.Combine(
                debugDir,
                "RH_BindingSelectionsV2_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt")

            ' Makes sure _bindingSelectionsV2 is populated before the role and parsed sections
            ' below read it.
            EnsureBindingSelectionsV2Loaded()

            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("ROBOHOLE - RH_BindingSelectionsV2 dump")
            sb.AppendLine("Generated: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            sb.AppendLine("Reason: " & reason)
            sb.AppendLine(New String("="c, 90))
            sb.AppendLine()

            sb.AppendLine("CURRENT TOOLBAR CONTEXT")
            sb.AppendLine("ActiveMode: " & _activeMode.ToString())
            sb.AppendLine("SelectedPattern: " & _selectedPattern.ToString())
            sb.AppendLine("SelectedFastenerFamily: " & _selectedFastenerFamily.ToString())
            sb.AppendLine("SelectedJoinConnectionKind field: " & _selectedJoinConnectionKind.ToString())

            ' Each resolver has its own Try, so one failing lookup becomes an ERROR line and the
            ' rest of the dump is still written.
            Try
                sb.AppendLine("ResolvedConnectionKind: " & ResolveToolbarConnectionKind().ToString())
            Catch ex As Exception
                sb.AppendLine("ResolvedConnectionKind ERROR: " & ex.Message)
            End Try

            Try
                sb.AppendLine("HeadType: " & GetJoinSelectedHeadType().ToString())
            Catch ex As Exception
                sb.AppendLine("HeadType ERROR: " & ex.Message)
            End Try

            Try
                sb.AppendLine("BindingContextPrefix: " & GetCurrentBindingContextPrefix())
            Catch ex As Exception
                sb.AppendLine("BindingContextPrefix ERROR: " & ex.Message)
            End Try

            Try
                sb.AppendLine("Current Screw Key: " & GetCurrentBindingSelectionKey(RoboToolbarBindingRole.Screw))
            Catch ex As Exception
                sb.AppendLine("Current Screw Key ERROR: " & ex.Message)
            End Try

            Try
                sb.AppendLine("Current Screw Legacy Setting: " & GetCurrentJoinScrewBindingSettingName())
            Catch ex As Exception
                sb.AppendLine("Current Screw Legacy Setting ERROR: " & ex.Message)
            End Try

            sb.AppendLine()

            sb.AppendLine("VISIBLE / SELECTED COMBO VALUES")
            sb.AppendLine("WzGniazdo: " & SafeSelectedComboText(_comboBoxWzGniazdo))
            sb.AppendLine("Fasolka: " & SafeSelectedComboText(_comboBoxFasolka))
            sb.AppendLine("Join Screw: " & SafeSelectedComboText(_comboBoxJoinScrewBinding))
            sb.AppendLine("Join Countersunk Screw: " & SafeSelectedComboText(_comboBoxJoinCountersunkScrewBinding))
            sb.AppendLine("Join Dowel: " & SafeSelectedComboText(_comboBoxJoinDowelBinding))
            sb.AppendLine("Join Insert: " & SafeSelectedComboText(_comboBoxJoinInsertBinding))
            sb.AppendLine("Join Nut: " & SafeSelectedComboText(_comboBoxJoinNutBinding))
            sb.AppendLine("Join Head Washer: " & SafeSelectedComboText(_comboBoxJoinHeadWasherBinding))
            sb.AppendLine("Join Nut Washer: " & SafeSelectedComboText(_comboBoxJoinNutWasherBinding))
            sb.AppendLine()

            sb.AppendLine("CURRENT ROLE KEYS")
            ' One line per role except NoneRole. The value column stays empty when the key is
            ' absent; on an exception, the key column carries the error text.
            For Each bindingRole As RoboToolbarBindingRole In System.Enum.GetValues(GetType(RoboToolbarBindingRole))
                If bindingRole = RoboToolbarBindingRole.NoneRole Then Continue For

                Dim key As String = ""
                Dim value As String = ""

                Try
                    key = GetCurrentBindingSelectionKey(bindingRole)

                    If _bindingSelectionsV2.ContainsKey(key) Then
                        value = _bindingSelectionsV2(key)
                    End If
                Catch ex As Exception
                    key = "ERROR: " & ex.Message
                End Try

                ' PadRight(18) only aligns the columns; longer role names are printed in full.
                sb.AppendLine(bindingRole.ToString().PadRight(18) & " | " & key & " | " & value)
            Next

            sb.AppendLine()
            sb.AppendLine("PARSED RH_BindingSelectionsV2")

            If _bindingSelectionsV2.Count = 0 Then
                sb.AppendLine("(empty)")
            Else
                ' Sorted with case-insensitive ordinal comparison so the order of lines does not
                ' depend on dictionary insertion order.
                For Each kvp In _bindingSelectionsV2.OrderBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)
                    sb.AppendLine(kvp.Key & " = " & kvp.Value)
                Next
            End If

            sb.AppendLine()
            sb.AppendLine("LEGACY SETTINGS SNAPSHOT")

            ' These names are read with "" as the fallback argument, so a setting with no value
            ' shows as blank after the equals sign.
            Dim legacySettings As String() = {
            "RH_Join_ScrewBinding_StdBrak",
            "RH_Join_ScrewBinding_StdImbus",
            "RH_Join_ScrewBinding_StdStozek",
            "RH_Join_ScrewBinding_Fit",
            "RH_Join_ScrewBinding_Wkret",
            SETTING_JOIN_COUNTERSUNK_SCREW_BINDING,
            "RH_Join_DowelBinding_Default",
            "RH_Join_InsertBinding_Std",
            "RH_Join_NutBinding_Std",
            "RH_Join_NutBinding_Fit",
            "RH_JOIN_NutBinding_Fit",
            "RH_Join_HeadWasherBinding_Std",
            "RH_Join_HeadWasherBinding_Fit",
            "RH_Join_NutWasherBinding_Std",
            "RH_Join_NutWasherBinding_Fit",
            "RH_ManualInsert_ScrewBinding",
            "RH_ManualInsert_FittedScrewBinding",
            "RH_ManualInsert_CountersunkBinding",
            "RH_ManualInsert_DowelBinding",
            "RH_ManualInsert_WasherBinding",
            "RH_ManualInsert_NutBinding",
            "RH_ManualInsert_InsertBinding"
        }

            For Each legacySetting As String In legacySettings
                sb.AppendLine(legacySetting.PadRight(45) & " = " & GetOptionalSettingString(legacySetting, ""))
            Next

            sb.AppendLine()
            sb.AppendLine("RAW RH_BindingSelectionsV2")
            ' The unparsed stored string is printed last so it can be compared with the parsed
            ' section above.
            sb.AppendLine(GetOptionalSettingString(SETTING_BINDING_SELECTIONS_V2, ""))

            System.IO.File.WriteAllText(filePath, sb.ToString(), System.Text.Encoding.UTF8)
            Return filePath

        Catch ex As Exception
            ' The message box is guarded too, so a failure while reporting cannot escape the
            ' handler.
            Try
                MsgBox("DumpBindingSelectionsV2ToFile ERROR:" & vbCrLf & ex.ToString(),
                       MsgBoxStyle.Exclamation)
            Catch
            End Try
            Return filePath
        End Try
    End Function


    ''' <summary>
    ''' Returns False for a blank name or null options; otherwise both sides go through Normalize
    ''' and are compared ordinally, ignoring case.
    ''' </summary>
    Private Function ContainsBindingOption(options As IEnumerable(Of JoinToolbarBindingOption),
                                           displayName As String) As Boolean
        If String.IsNullOrWhiteSpace(displayName) Then Return False
        If options Is Nothing Then Return False

        Return options.Any(
            Function(x)
                Return String.Equals(
                    Normalize(x.DisplayName),
                    Normalize(displayName),
                    StringComparison.OrdinalIgnoreCase)
            End Function)
    End Function

    ''' <summary>
    ''' A null value is stored as "". If the indexer throws, the value is retried under
    ''' GetLegacySettingNameFallback's name, and a second failure is ignored. Nothing is saved here;
    ''' CommitVisibleBindingSelections and the screw path call My.Settings.Save.
    ''' </summary>
    Private Sub SetOptionalSettingString(settingName As String, value As String)
        Try
            My.Settings.Item(settingName) = If(value, "")
        Catch
            Dim legacySettingName As String = GetLegacySettingNameFallback(settingName)
            If Not String.IsNullOrWhiteSpace(legacySettingName) Then
                Try
                    My.Settings.Item(legacySettingName) = If(value, "")
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Gives trimmed text, or "" for a null box, no selection, null text or any exception from the
    ''' control.
    ''' </summary>
    Private Function SafeSelectedComboText(cb As Inventor.MiniToolbarComboBox) As String
        Try
            If cb IsNot Nothing AndAlso cb.SelectedItem IsNot Nothing Then
                Return If(cb.SelectedItem.Text, "").Trim()
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Writes one role's visible selection after a chain of filters and reports the saved text back
    ''' through pendingDisplayName. A role other than NoneRole goes to the V2 store; NoneRole goes
    ''' to a plain setting.
    ''' </summary>
    Private Sub SaveBindingSettingIfVisible(cb As Inventor.MiniToolbarComboBox,
                                            settingName As String,
                                            ByRef pendingDisplayName As String,
                                            Optional noneAsEmpty As Boolean = False,
                                            Optional bindingRole As RoboToolbarBindingRole = RoboToolbarBindingRole.NoneRole,
                                            Optional forceSave As Boolean = False)
        If cb Is Nothing Then Exit Sub

        ' If reading Visible throws, the method carries on as though the box were shown, unlike
        ' TryGetVisibleSelectedComboText, which returns False in that case.
        Try
            If Not cb.Visible Then Exit Sub
        Catch
        End Try

        Dim sel As String = SafeSelectedComboText(cb)

        ' For example, a nut box showing BRAK with noneAsEmpty True stores "", which clears the
        ' binding. With noneAsEmpty False, an empty selection leaves at the next check without
        ' writing.
        If noneAsEmpty AndAlso Normalize(sel) = "BRAK" Then
            sel = ""
        End If

        If String.IsNullOrWhiteSpace(sel) AndAlso Not noneAsEmpty Then Exit Sub

        ' Only screw selections are checked against the bucket that the current V2 key and setting
        ' name describe.
        If bindingRole = RoboToolbarBindingRole.Screw AndAlso
           Not IsScrewBindingCompatibleWithBucket(settingName, GetCurrentBindingSelectionKey(bindingRole), sel) Then
            Exit Sub
        End If

        ' A role-bound write needs forceSave, the class-wide force flag, or an explicit V2
        ' selection already on record; otherwise a role with no explicit choice stays unsaved.
        If bindingRole <> RoboToolbarBindingRole.NoneRole AndAlso
           Not forceSave AndAlso
           Not _forceSaveVisibleBindingSelections AndAlso
           Not HasExplicitBindingSelectionV2(bindingRole, settingName) Then
            Exit Sub
        End If

        ' The pending name changes only after every filter has passed.
        pendingDisplayName = sel

        If bindingRole <> RoboToolbarBindingRole.NoneRole Then
            SetBindingSelectionV2(bindingRole, sel, settingName)
        Else
            SetOptionalSettingString(settingName, sel)
        End If
    End Sub

    ''' <summary>
    ''' Insert mode hands off to SaveManualInsertBindingSelections. In join mode, screw,
    ''' countersunk, insert and dowel skip empty selections, while nut and both washers treat BRAK
    ''' as a clear; settings are saved once after all seven calls.
    ''' </summary>
    Private Sub CommitVisibleBindingSelections()
        If _isClosing OrElse _isInitializing Then Exit Sub

        If _activeMode = RoboHoleMode.Insert Then
            SaveManualInsertBindingSelections(False)
        Else
            SaveBindingSettingIfVisible(_comboBoxJoinScrewBinding, GetCurrentJoinScrewBindingSettingName(), _pendingJoinScrewBindingDisplayName, False, RoboToolbarBindingRole.Screw, False)
            SaveBindingSettingIfVisible(_comboBoxJoinCountersunkScrewBinding, GetCurrentJoinCountersunkScrewBindingSettingName(), _pendingJoinCountersunkScrewBindingDisplayName, False, RoboToolbarBindingRole.CountersunkScrew, False)
            SaveBindingSettingIfVisible(_comboBoxJoinInsertBinding, GetCurrentJoinInsertBindingSettingName(), _pendingJoinInsertBindingDisplayName, False, RoboToolbarBindingRole.Insert, False)
            SaveBindingSettingIfVisible(_comboBoxJoinDowelBinding, GetCurrentJoinDowelBindingSettingName(), _pendingJoinDowelBindingDisplayName, False, RoboToolbarBindingRole.Dowel, False)

            SaveBindingSettingIfVisible(_comboBoxJoinNutBinding, GetCurrentJoinNutBindingSettingName(), _pendingJoinNutBindingDisplayName, True, RoboToolbarBindingRole.Nut, False)
            SaveBindingSettingIfVisible(_comboBoxJoinHeadWasherBinding, GetCurrentJoinHeadWasherBindingSettingName(), _pendingJoinHeadWasherBindingDisplayName, True, RoboToolbarBindingRole.HeadWasher, False)
            SaveBindingSettingIfVisible(_comboBoxJoinNutWasherBinding, GetCurrentJoinNutWasherBindingSettingName(), _pendingJoinNutWasherBindingDisplayName, True, RoboToolbarBindingRole.NutWasher, False)

            Try
                My.Settings.Save()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a visible box with non-blank selected text. An exception from Visible
    ''' counts as hidden, and an exception while reading the item leaves the text empty.
    ''' </summary>
    Private Function TryGetVisibleSelectedComboText(cb As Inventor.MiniToolbarComboBox, ByRef selectedText As String) As Boolean
        selectedText = ""

        If cb Is Nothing Then Return False

        Try
            If Not cb.Visible Then Return False
        Catch
            Return False
        End Try

        Try
            If cb.SelectedItem Is Nothing Then Return False
            selectedText = If(cb.SelectedItem.Text, "").Trim()
        Catch
            selectedText = ""
        End Try

        Return Not String.IsNullOrWhiteSpace(selectedText)
    End Function

    ''' <summary>
    ''' With no remembered bucket there is nothing to write into, so the call does nothing.
    ''' </summary>
    Private Sub SaveCurrentVisibleJoinScrewBindingToLastBucket(Optional forceSave As Boolean = False)
        If String.IsNullOrWhiteSpace(_lastJoinScrewBindingSettingName) AndAlso
       String.IsNullOrWhiteSpace(_lastJoinScrewBindingSelectionKey) Then
            Exit Sub
        End If

        SaveVisibleJoinScrewBindingToBucket(_lastJoinScrewBindingSettingName, _lastJoinScrewBindingSelectionKey, forceSave)
    End Sub

    ''' <summary>
    ''' Requires a setting name or a key, a visible non-BRAK selection, a screw that fits the
    ''' bucket, and an existing explicit selection unless forceSave is set. It then updates memory,
    ''' the pending name, the last-bucket fields, the V2 store and the global display-name setting.
    ''' </summary>
    Private Sub SaveVisibleJoinScrewBindingToBucket(settingName As String, Optional bindingKey As String = "", Optional forceSave As Boolean = False)
        If String.IsNullOrWhiteSpace(settingName) AndAlso String.IsNullOrWhiteSpace(bindingKey) Then
            Exit Sub
        End If

        If _comboBoxJoinScrewBinding Is Nothing Then
            Exit Sub
        End If

        Dim sel As String = ""

        If Not TryGetVisibleSelectedComboText(_comboBoxJoinScrewBinding, sel) Then
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(sel) OrElse Normalize(sel) = "BRAK" Then
            Exit Sub
        End If

        ' A blank key falls back to the key for the current toolbar context.
        If String.IsNullOrWhiteSpace(bindingKey) Then
            bindingKey = GetCurrentBindingSelectionKey(RoboToolbarBindingRole.Screw)
        End If

        If Not IsScrewBindingCompatibleWithBucket(settingName, bindingKey, sel) Then
            Exit Sub
        End If

        ' Without forceSave, only a bucket that already holds an explicit selection is
        ' overwritten.
        If Not forceSave AndAlso Not HasExplicitBindingSelectionV2ByKey(bindingKey, settingName) Then
            Exit Sub
        End If

        If Not String.IsNullOrWhiteSpace(settingName) Then
            _joinScrewBindingMemory(settingName) = sel
        End If

        ' The last-bucket fields now point at the bucket just written, so the next flush to the
        ' last bucket targets it.
        _pendingJoinScrewBindingDisplayName = sel
        _lastJoinScrewBindingSettingName = settingName
        _lastJoinScrewBindingSelectionKey = bindingKey

        SetBindingSelectionV2ByKey(bindingKey, sel, settingName)

        Try
            ' The same text is mirrored into the global screw display-name setting and saved at
            ' once; any failure there is ignored after the V2 write has already happened.
            My.Settings.RH_Join_ScrewBindingDisplayName = sel
            My.Settings.Save()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Forces the save into the bucket for the current context, skipping the explicit-selection
    ''' requirement.
    ''' </summary>
    Private Sub SaveCurrentVisibleJoinScrewBindingToCurrentBucket()
        SaveVisibleJoinScrewBindingToBucket(
        GetCurrentJoinScrewBindingSettingName(),
        GetCurrentBindingSelectionKey(RoboToolbarBindingRole.Screw),
        True)
    End Sub

    ''' <summary>
    ''' Returns False for a null box or if reading Visible throws.
    ''' </summary>
    Private Function IsVisibleCheckbox(chk As Inventor.MiniToolbarCheckBox) As Boolean
        If chk Is Nothing Then Return False
        Try
            Return chk.Visible
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses expr, or "&lt;fallbackMm&gt; mm" when expr is blank, in the document's display length
    ''' units; GetValueFromExpression returns database units, which in Inventor are centimetres. For
    ''' example, blank expr with fallbackMm 5 gives "5 mm", so the editor is set to 0.5.
    ''' </summary>
    Private Sub SetVEFromLenExpr(ByVal ve As Inventor.MiniToolbarValueEditor,
                                 ByVal expr As String,
                                 ByVal fallbackMm As Double)
        Try
            If ve Is Nothing Then Exit Sub

            Dim uom As Inventor.UnitsOfMeasure = _inventor.ActiveDocument.UnitsOfMeasure
            Dim sExpr As String = If(String.IsNullOrWhiteSpace(expr),
                         String.Format("{0} mm", fallbackMm),
                         expr)

            Dim dCm As Double
            dCm = uom.GetValueFromExpression(sExpr, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits)

            ve.Value = dCm
        Catch
            ' On any failure, such as no active document or an expression that cannot be parsed,
            ' fallbackMm is converted from millimetres to database units directly. If that also
            ' fails, the editor keeps its old value.
            Try
                Dim uom As Inventor.UnitsOfMeasure = _inventor.ActiveDocument.UnitsOfMeasure
                ve.Value = uom.ConvertUnits(fallbackMm,
                                    Inventor.UnitsTypeEnum.kMillimeterLengthUnits,
                                    Inventor.UnitsTypeEnum.kDatabaseLengthUnits)
            Catch
            End Try
        End Try
    End Sub

#End Region

End Class
