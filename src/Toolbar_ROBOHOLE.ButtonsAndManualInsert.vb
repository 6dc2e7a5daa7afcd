' Keeps the Inventor mini-toolbar controls in step with the toolbar's state: which mode, pattern
' and connection buttons show as pressed, which binding combos are visible in Insert mode, and
' which counts the hole-count combo offers. UpdateAllToolbarButtonsPressedState and
' RefreshWzHoleCountComboDisplay set the shared _isUiUpdating flag while they change controls, and
' afterwards put back whatever value it had before. A pick in the manual-insert dropdown flows
' through ApplyManualInsertModeFromDropdownText, which commits visible selections, switches
' _selectedManualInsertMode, refreshes the combos, re-applies visibility, saves and raises a
' change. SaveManualBindingIfVisible writes one combo's selection only when it is visible and its
' save rules pass, while GetRememberedJoinScrewBinding caches setting reads in
' _joinScrewBindingMemory.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Partial Public Class Toolbar_ROBOHOLE

    ''' <summary>
    ''' Rebuilds the hole-count item list for the current dowel setting and keeps the selection at
    ''' the same position; a missing combo makes it a no-op.
    ''' </summary>
    Private Sub RefreshWzHoleCountComboDisplay(Optional forcedSelectedIndex As Integer = 0)
        If _comboBoxWzHoleCount Is Nothing Then Exit Sub

        ' The previous guard value is kept and restored in Finally rather than reset to False, so
        ' a call made inside another guarded update leaves the outer guard on.
        Dim oldGuard As Boolean = _isUiUpdating
        Dim desiredIndex As Integer = forcedSelectedIndex
        Try
            _isUiUpdating = True

            ' A forced index of zero or less means "keep what is selected now", so the current
            ' SelectedIndex is read before the list is cleared; if reading it throws, 0 is used
            ' and the clamp below turns it into 4.
            If desiredIndex <= 0 Then
                Try
                    desiredIndex = _comboBoxWzHoleCount.SelectedIndex
                Catch
                    desiredIndex = 0
                End Try
            End If

            ' The kept position is always between 1 and 4, one for each of the four items added
            ' below; e.g. a current index of 0 or 7 becomes 4, while 2 stays 2.
            If desiredIndex < 1 OrElse desiredIndex > 4 Then
                desiredIndex = 4
            End If

            Dim useSoftMode As Boolean = False
            Try
                ' Soft mode is the opposite of WzUseDowels; if reading WzUseDowels throws, the
                ' dowel list (3 to 6) is used.
                useSoftMode = Not WzUseDowels
            Catch
                useSoftMode = False
            End Try

            Try
                ' A failing Clear is ignored and the items are still added.
                _comboBoxWzHoleCount.Clear()
            Catch
            End Try

            ' Both lists have four entries, so the same index works with either one.
            If useSoftMode Then
                _comboBoxWzHoleCount.AddItem("1", "Ilość otworów", "")
                _comboBoxWzHoleCount.AddItem("2", "Ilość otworów", "")
                _comboBoxWzHoleCount.AddItem("3", "Ilość otworów", "")
                _comboBoxWzHoleCount.AddItem("4", "Ilość otworów", "")
            Else
                _comboBoxWzHoleCount.AddItem("3", "Ilość otworów", "")
                _comboBoxWzHoleCount.AddItem("4", "Ilość otworów", "")
                _comboBoxWzHoleCount.AddItem("5", "Ilość otworów", "")
                _comboBoxWzHoleCount.AddItem("6", "Ilość otworów", "")
            End If

            ' The index is kept by position, not by value: index 2 shows "2" in soft mode but "4"
            ' in dowel mode, so switching WzUseDowels changes the shown count. Any exception in
            ' the body is swallowed by the empty Catch.
            _comboBoxWzHoleCount.SelectedIndex = desiredIndex
        Catch
        Finally
            _isUiUpdating = oldGuard
        End Try
    End Sub

    ''' <summary>
    ''' Clears the pressed flag on every mode, pattern and connection button, skipping buttons that
    ''' were never created; it does not touch _isUiUpdating, so callers that need the guard set it
    ''' themselves.
    ''' </summary>
    Private Sub ResetAllToolbarButtonsPressed()
        If _buttonJoinMode IsNot Nothing Then _buttonJoinMode.Pressed = False
        If _buttonInsert IsNot Nothing Then _buttonInsert.Pressed = False

        If _buttonWzorce IsNot Nothing Then _buttonWzorce.Pressed = False
        If _buttonOtwor IsNot Nothing Then _buttonOtwor.Pressed = False
        If _buttonFasolka IsNot Nothing Then _buttonFasolka.Pressed = False

        If _buttonWzor1 IsNot Nothing Then _buttonWzor1.Pressed = False
        If _buttonWzor2 IsNot Nothing Then _buttonWzor2.Pressed = False
        If _buttonWzor3 IsNot Nothing Then _buttonWzor3.Pressed = False
        If _buttonWzorSketch IsNot Nothing Then _buttonWzorSketch.Pressed = False

        If _buttonWzGwint IsNot Nothing Then _buttonWzGwint.Pressed = False
        If _buttonWzPodSrube IsNot Nothing Then _buttonWzPodSrube.Pressed = False
        If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Pressed = False
        If _buttonWzWkret IsNot Nothing Then _buttonWzWkret.Pressed = False
        If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Pressed = False
        If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Pressed = False
        If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Pressed = False
    End Sub

    ''' <summary>
    ''' Makes the pressed buttons match _activeMode, _selectedPattern and the connection or fastener
    ''' choice; all changes happen under the _isUiUpdating guard, and the guard is restored even if
    ''' a step throws.
    ''' </summary>
    Private Sub UpdateAllToolbarButtonsPressedState()
        Dim oldGuard As Boolean = _isUiUpdating
        Try
            _isUiUpdating = True

            ' Reset first so only the buttons chosen below end up pressed; without it a button
            ' from an earlier mode would stay down.
            ResetAllToolbarButtonsPressed()

            Select Case _activeMode
                Case RoboHoleMode.JoinMode
                    If _buttonJoinMode IsNot Nothing Then _buttonJoinMode.Pressed = True
                Case RoboHoleMode.Wzorce
                    If _buttonWzorce IsNot Nothing Then _buttonWzorce.Pressed = True
                Case RoboHoleMode.Otwor
                    If _buttonOtwor IsNot Nothing Then _buttonOtwor.Pressed = True
                Case RoboHoleMode.Fasolka
                    If _buttonFasolka IsNot Nothing Then _buttonFasolka.Pressed = True
                Case RoboHoleMode.Insert
                    If _buttonInsert IsNot Nothing Then _buttonInsert.Pressed = True
            End Select

            ' The pattern buttons are chosen separately from the mode, so one mode button and one
            ' pattern button can be pressed at the same time.
            Select Case _selectedPattern
                Case RoboHolePattern.Wzor1
                    If _buttonWzor1 IsNot Nothing Then _buttonWzor1.Pressed = True
                Case RoboHolePattern.Wzor2
                    If _buttonWzor2 IsNot Nothing Then _buttonWzor2.Pressed = True
                Case RoboHolePattern.Wzor3
                    If _buttonWzor3 IsNot Nothing Then _buttonWzor3.Pressed = True
                Case RoboHolePattern.FromSketch
                    If _buttonWzorSketch IsNot Nothing Then _buttonWzorSketch.Pressed = True
            End Select

            ' Connection buttons are pressed only in JoinMode, Wzorce, or Otwor with projection
            ' insert active; in any other mode they all stay released after the reset.
            If _activeMode = RoboHoleMode.JoinMode Then
                ' JoinMode handles all seven connection kinds, including Wkret.
                Dim activeConnection As RoboJoinConnectionKind = ResolveToolbarConnectionKind()
                Select Case activeConnection
                    Case RoboJoinConnectionKind.Gwint
                        If _buttonWzGwint IsNot Nothing Then _buttonWzGwint.Pressed = True
                    Case RoboJoinConnectionKind.PodSrube
                        If _buttonWzPodSrube IsNot Nothing Then _buttonWzPodSrube.Pressed = True
                    Case RoboJoinConnectionKind.Przelot
                        If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Pressed = True
                    Case RoboJoinConnectionKind.Wkret
                        If _buttonWzWkret IsNot Nothing Then _buttonWzWkret.Pressed = True
                    Case RoboJoinConnectionKind.GwintFit
                        If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Pressed = True
                    Case RoboJoinConnectionKind.PodSrubeFit
                        If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Pressed = True
                    Case RoboJoinConnectionKind.PrzelotFit
                        If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Pressed = True
                End Select
            ElseIf _activeMode = RoboHoleMode.Wzorce Then
                ' In Wzorce the choice comes from _selectedFastenerFamily, and only Gwint and
                ' PodSrube press a button; any other family leaves every connection button
                ' released.
                Select Case _selectedFastenerFamily
                    Case RoboHoleFastenerFamily.Gwint
                        If _buttonWzGwint IsNot Nothing Then _buttonWzGwint.Pressed = True
                    Case RoboHoleFastenerFamily.PodSrube
                        If _buttonWzPodSrube IsNot Nothing Then _buttonWzPodSrube.Pressed = True
                End Select
            ElseIf _activeMode = RoboHoleMode.Otwor AndAlso IsProjectionInsertModeActive() Then
                ' Otwor with projection insert handles six kinds; Wkret has no case here, so it
                ' presses nothing in this mode.
                Select Case ResolveToolbarConnectionKind()
                    Case RoboJoinConnectionKind.Gwint
                        If _buttonWzGwint IsNot Nothing Then _buttonWzGwint.Pressed = True
                    Case RoboJoinConnectionKind.PodSrube
                        If _buttonWzPodSrube IsNot Nothing Then _buttonWzPodSrube.Pressed = True
                    Case RoboJoinConnectionKind.GwintFit
                        If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Pressed = True
                    Case RoboJoinConnectionKind.PodSrubeFit
                        If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Pressed = True
                    Case RoboJoinConnectionKind.Przelot
                        If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Pressed = True
                    Case RoboJoinConnectionKind.PrzelotFit
                        If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Pressed = True
                End Select
            End If

        Finally
            _isUiUpdating = oldGuard
        End Try
    End Sub

    ''' <summary>
    ''' Always returns the same constant, whatever the current state.
    ''' </summary>
    Private Function GetCurrentJoinCountersunkScrewBindingSettingName() As String
        Return SETTING_JOIN_COUNTERSUNK_SCREW_BINDING
    End Function

    ''' <summary>
    ''' Returns a remembered screw binding, first from _joinScrewBindingMemory and then from the
    ''' stored setting, trimmed; a blank or whitespace name gives "".
    ''' </summary>
    Private Function GetRememberedJoinScrewBinding(settingName As String) As String
        If String.IsNullOrWhiteSpace(settingName) Then Return ""

        If _joinScrewBindingMemory.ContainsKey(settingName) Then
            Return _joinScrewBindingMemory(settingName)
        End If

        ' The setting is read only on a cache miss, with "" as its default.
        Dim rememberedText As String = GetOptionalSettingString(settingName, "").Trim()

        ' Only non-blank values are cached, so a setting that is still empty is read again on the
        ' next call and a later stored value is picked up.
        If Not String.IsNullOrWhiteSpace(rememberedText) Then
            _joinScrewBindingMemory(settingName) = rememberedText
        End If

        Return rememberedText
    End Function

    ''' <summary>
    ''' Maps the dropdown's text to a RoboManualInsertMode by comparing normalized captions, then
    ''' refreshes and saves the manual-insert UI.
    ''' </summary>
    Private Sub ApplyManualInsertModeFromDropdownText(rawText As String)
        Dim normalizedText As String = Normalize(rawText)

        ' Runs before the mode changes, so it sees the binding controls of the mode being left; it
        ' runs even when the text then matches no caption.
        CommitVisibleBindingSelections()

        ' Both sides go through Normalize, so the match uses the same normalization as the
        ' captions; the first matching caption wins.
        If normalizedText = Normalize(RoboManualInsertModeMeta.Caption(RoboManualInsertMode.AutoScrews)) Then
            _selectedManualInsertMode = RoboManualInsertMode.AutoScrews
        ElseIf normalizedText = Normalize(RoboManualInsertModeMeta.Caption(RoboManualInsertMode.FittedScrews)) Then
            _selectedManualInsertMode = RoboManualInsertMode.FittedScrews
        ElseIf normalizedText = Normalize(RoboManualInsertModeMeta.Caption(RoboManualInsertMode.Washers)) Then
            _selectedManualInsertMode = RoboManualInsertMode.Washers
        ElseIf normalizedText = Normalize(RoboManualInsertModeMeta.Caption(RoboManualInsertMode.Nuts)) Then
            _selectedManualInsertMode = RoboManualInsertMode.Nuts
        ElseIf normalizedText = Normalize(RoboManualInsertModeMeta.Caption(RoboManualInsertMode.ThreadInserts)) Then
            _selectedManualInsertMode = RoboManualInsertMode.ThreadInserts
        ElseIf normalizedText = Normalize(RoboManualInsertModeMeta.Caption(RoboManualInsertMode.Manual)) Then
            _selectedManualInsertMode = RoboManualInsertMode.Manual
        Else
            ' Unknown text leaves the mode unchanged and skips the refresh, save and change event.
            Exit Sub
        End If

        ' Order matters: the combos are refilled for the new mode, visibility is applied so the
        ' right combos are visible, and then the save runs, which relies on visibility to pick
        ' what to write; RaiseChanged comes last so listeners see the finished state.
        RefreshManualInsertBindingCombos(False)
        SetControlsVisibility()
        SaveManualInsertBindingSelections(False)
        RaiseChanged()
    End Sub

    ''' <summary>
    ''' MANUAL: the binding, size and length as their combos show them (BRAK gives "").
    ''' </summary>
    Public ReadOnly Property SelectedManualInsertBindingDisplayName As String
        Get
            Return SelectedBindingText(_comboBoxManualInsertBinding)
        End Get
    End Property

    Public ReadOnly Property SelectedManualInsertPrimaryValueText As String
        Get
            Return SafeSelectedComboText(_comboBoxManualInsertPrimaryValue)
        End Get
    End Property

    Public ReadOnly Property SelectedManualInsertLengthValueText As String
        Get
            Return SafeSelectedComboText(_comboBoxManualInsertLengthValue)
        End Get
    End Property

    ''' <summary>
    ''' Shows only the binding controls that belong to the selected manual-insert mode; outside
    ''' Insert mode every flag below is False, so all of these controls are hidden.
    ''' </summary>
    Private Sub UpdateManualInsertBindingControlsVisibility()
        Dim isInsertMode As Boolean = (_activeMode = RoboHoleMode.Insert)
        Dim isAutoScrews As Boolean = isInsertMode AndAlso (_selectedManualInsertMode = RoboManualInsertMode.AutoScrews)
        Dim isFittedScrews As Boolean = isInsertMode AndAlso (_selectedManualInsertMode = RoboManualInsertMode.FittedScrews)
        Dim isWashers As Boolean = isInsertMode AndAlso (_selectedManualInsertMode = RoboManualInsertMode.Washers)
        Dim isNuts As Boolean = isInsertMode AndAlso (_selectedManualInsertMode = RoboManualInsertMode.Nuts)
        Dim isThreadInserts As Boolean = isInsertMode AndAlso (_selectedManualInsertMode = RoboManualInsertMode.ThreadInserts)
        Dim isManual As Boolean = isInsertMode AndAlso (_selectedManualInsertMode = RoboManualInsertMode.Manual)

        ' The screw binding is shared by AutoScrews and FittedScrews; the countersunk screw and
        ' dowel bindings appear only for AutoScrews.
        If _lblJoinScrewBinding IsNot Nothing Then _lblJoinScrewBinding.Visible = (isAutoScrews OrElse isFittedScrews)
        If _comboBoxJoinScrewBinding IsNot Nothing Then _comboBoxJoinScrewBinding.Visible = (isAutoScrews OrElse isFittedScrews)

        If _lblJoinCountersunkScrewBinding IsNot Nothing Then _lblJoinCountersunkScrewBinding.Visible = isAutoScrews
        If _comboBoxJoinCountersunkScrewBinding IsNot Nothing Then _comboBoxJoinCountersunkScrewBinding.Visible = isAutoScrews

        If _lblJoinDowelBinding IsNot Nothing Then _lblJoinDowelBinding.Visible = isAutoScrews
        If _comboBoxJoinDowelBinding IsNot Nothing Then _comboBoxJoinDowelBinding.Visible = isAutoScrews

        If _lblJoinHeadWasherBinding IsNot Nothing Then _lblJoinHeadWasherBinding.Visible = isWashers
        If _comboBoxJoinHeadWasherBinding IsNot Nothing Then _comboBoxJoinHeadWasherBinding.Visible = isWashers

        If _lblJoinNutBinding IsNot Nothing Then _lblJoinNutBinding.Visible = isNuts
        If _comboBoxJoinNutBinding IsNot Nothing Then _comboBoxJoinNutBinding.Visible = isNuts

        If _lblJoinInsertBinding IsNot Nothing Then _lblJoinInsertBinding.Visible = isThreadInserts
        If _comboBoxJoinInsertBinding IsNot Nothing Then _comboBoxJoinInsertBinding.Visible = isThreadInserts

        ' The nut-washer and spacer-material controls are hidden in every mode here.
        If _lblJoinNutWasherBinding IsNot Nothing Then _lblJoinNutWasherBinding.Visible = False
        If _comboBoxJoinNutWasherBinding IsNot Nothing Then _comboBoxJoinNutWasherBinding.Visible = False

        If _lblJoinSpacerMaterial IsNot Nothing Then _lblJoinSpacerMaterial.Visible = False
        If _comboBoxJoinSpacerMaterial IsNot Nothing Then _comboBoxJoinSpacerMaterial.Visible = False

        ' The three Manual combos are shown together; their text is what the SelectedManualInsert
        ' properties above return.
        If _lblManualInsertBinding IsNot Nothing Then _lblManualInsertBinding.Visible = isManual
        If _comboBoxManualInsertBinding IsNot Nothing Then _comboBoxManualInsertBinding.Visible = isManual

        If _lblManualInsertPrimaryValue IsNot Nothing Then _lblManualInsertPrimaryValue.Visible = isManual
        If _comboBoxManualInsertPrimaryValue IsNot Nothing Then _comboBoxManualInsertPrimaryValue.Visible = isManual

        If _lblManualInsertLengthValue IsNot Nothing Then _lblManualInsertLengthValue.Visible = isManual
        If _comboBoxManualInsertLengthValue IsNot Nothing Then _comboBoxManualInsertLengthValue.Visible = isManual

        If isManual Then
            If _lblJoinScrewBinding IsNot Nothing Then _lblJoinScrewBinding.Visible = False
            If _comboBoxJoinScrewBinding IsNot Nothing Then _comboBoxJoinScrewBinding.Visible = False

            If _lblJoinCountersunkScrewBinding IsNot Nothing Then _lblJoinCountersunkScrewBinding.Visible = False
            If _comboBoxJoinCountersunkScrewBinding IsNot Nothing Then _comboBoxJoinCountersunkScrewBinding.Visible = False

            If _lblJoinDowelBinding IsNot Nothing Then _lblJoinDowelBinding.Visible = False
            If _comboBoxJoinDowelBinding IsNot Nothing Then _comboBoxJoinDowelBinding.Visible = False

            If _lblJoinInsertBinding IsNot Nothing Then _lblJoinInsertBinding.Visible = False
            If _comboBoxJoinInsertBinding IsNot Nothing Then _comboBoxJoinInsertBinding.Visible = False

            If _lblJoinNutBinding IsNot Nothing Then _lblJoinNutBinding.Visible = False
            If _comboBoxJoinNutBinding IsNot Nothing Then _comboBoxJoinNutBinding.Visible = False

            If _lblJoinHeadWasherBinding IsNot Nothing Then _lblJoinHeadWasherBinding.Visible = False
            If _comboBoxJoinHeadWasherBinding IsNot Nothing Then _comboBoxJoinHeadWasherBinding.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' In Insert mode, hides every control that belongs to the other modes, shows the manual-insert
    ''' mode dropdown and then sets the binding controls; in any other mode it does nothing.
    ''' </summary>
    Private Sub ForceManualInsertOnlyControlsVisible()
        If _activeMode <> RoboHoleMode.Insert Then
            Exit Sub
        End If

        If _lblMethod IsNot Nothing Then _lblMethod.Visible = False
        If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = False

        If _lblWzorceType IsNot Nothing Then _lblWzorceType.Visible = False
        If _lblJoinModeType IsNot Nothing Then _lblJoinModeType.Visible = False
        If _lblJoinModeFit IsNot Nothing Then _lblJoinModeFit.Visible = False
        If _dropDownJoinType IsNot Nothing Then _dropDownJoinType.Visible = False

        If _buttonWzor1 IsNot Nothing Then _buttonWzor1.Visible = False
        If _buttonWzor2 IsNot Nothing Then _buttonWzor2.Visible = False
        If _buttonWzor3 IsNot Nothing Then _buttonWzor3.Visible = False
        If _buttonWzorSketch IsNot Nothing Then _buttonWzorSketch.Visible = False

        If _buttonWzGwint IsNot Nothing Then _buttonWzGwint.Visible = False
        If _buttonWzPodSrube IsNot Nothing Then _buttonWzPodSrube.Visible = False
        If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Visible = False
        If _buttonWzWkret IsNot Nothing Then _buttonWzWkret.Visible = False
        If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Visible = False
        If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Visible = False
        If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Visible = False

        If _comboBoxGniazdo IsNot Nothing Then _comboBoxGniazdo.Visible = False
        If _checkboxThroughHoles IsNot Nothing Then _checkboxThroughHoles.Visible = False
        If _comboBoxFasolka IsNot Nothing Then _comboBoxFasolka.Visible = False
        If _comboBoxSlotWidth IsNot Nothing Then _comboBoxSlotWidth.Visible = False
        If _valueEditorCustomWidth IsNot Nothing Then _valueEditorCustomWidth.Visible = False
        If _checkboxKlucz IsNot Nothing Then _checkboxKlucz.Visible = False
        If _checkboxOtwInsertFasteners IsNot Nothing Then _checkboxOtwInsertFasteners.Visible = False
        If _checkboxFasolkaInsertFasteners IsNot Nothing Then _checkboxFasolkaInsertFasteners.Visible = False
        If _checkboxMakeThreadFromRanges IsNot Nothing Then _checkboxMakeThreadFromRanges.Visible = False

        If _lblCommonSettings IsNot Nothing Then _lblCommonSettings.Visible = False
        If _lblScrewSettings IsNot Nothing Then _lblScrewSettings.Visible = False
        If _lblDowelSettings IsNot Nothing Then _lblDowelSettings.Visible = False
        If _lblGeometrySettings IsNot Nothing Then _lblGeometrySettings.Visible = False

        If _checkboxWzThrough IsNot Nothing Then _checkboxWzThrough.Visible = False
        If _checkboxWzFitMounting IsNot Nothing Then _checkboxWzFitMounting.Visible = False
        If _checkboxJoinMultiThrough IsNot Nothing Then _checkboxJoinMultiThrough.Visible = False
        If _checkboxProjectionInsertFork IsNot Nothing Then _checkboxProjectionInsertFork.Visible = False

        If _comboBoxWzScrewSize IsNot Nothing Then _comboBoxWzScrewSize.Visible = False
        If _comboBoxWzFitScrewSize IsNot Nothing Then _comboBoxWzFitScrewSize.Visible = False
        If _comboBoxWzGniazdo IsNot Nothing Then _comboBoxWzGniazdo.Visible = False

        If _lblPrimaryFitSettings IsNot Nothing Then _lblPrimaryFitSettings.Visible = False
        If _comboBoxWzPrimaryFit IsNot Nothing Then _comboBoxWzPrimaryFit.Visible = False
        If _veWzTapDepth IsNot Nothing Then _veWzTapDepth.Visible = False
        If _veJoinMinCounterboreDepth IsNot Nothing Then _veJoinMinCounterboreDepth.Visible = False

        If _checkboxWzDowels IsNot Nothing Then _checkboxWzDowels.Visible = False
        If _comboBoxWzDowelMode IsNot Nothing Then _comboBoxWzDowelMode.Visible = False
        If _comboBoxWzDowelSize IsNot Nothing Then _comboBoxWzDowelSize.Visible = False
        If _veWzDowelDepth IsNot Nothing Then _veWzDowelDepth.Visible = False

        If _lblWzHoleCount IsNot Nothing Then _lblWzHoleCount.Visible = False
        If _comboBoxWzHoleCount IsNot Nothing Then _comboBoxWzHoleCount.Visible = False
        If _checkboxWzAutoPitch IsNot Nothing Then _checkboxWzAutoPitch.Visible = False
        If _veWzPitch1 IsNot Nothing Then _veWzPitch1.Visible = False
        If _veWzPitch2 IsNot Nothing Then _veWzPitch2.Visible = False
        If _veWzPitch3 IsNot Nothing Then _veWzPitch3.Visible = False
        If _veWzOffset IsNot Nothing Then _veWzOffset.Visible = False
        If _checkboxWzThreadInsert IsNot Nothing Then _checkboxWzThreadInsert.Visible = False
        If _checkboxWzRegulation IsNot Nothing Then _checkboxWzRegulation.Visible = False

        If _lblJoinNutWasherBinding IsNot Nothing Then _lblJoinNutWasherBinding.Visible = False
        If _comboBoxJoinNutWasherBinding IsNot Nothing Then _comboBoxJoinNutWasherBinding.Visible = False

        If _lblJoinSpacerMaterial IsNot Nothing Then _lblJoinSpacerMaterial.Visible = False
        If _comboBoxJoinSpacerMaterial IsNot Nothing Then _comboBoxJoinSpacerMaterial.Visible = False

        ' The mode dropdown is the one control this method turns on directly.
        If _lblManualInsertMode IsNot Nothing Then _lblManualInsertMode.Visible = True
        If _dropDownManualInsertMode IsNot Nothing Then _dropDownManualInsertMode.Visible = True

        ' Called last so the per-mode binding visibility is applied after the blanket hide above
        ' and is not overwritten by it.
        UpdateManualInsertBindingControlsVisibility()
    End Sub

    ''' <summary>
    ''' Saves one binding combo's selection under its role, only when the combo is visible with a
    ''' selected item and the save conditions below hold; every failed check exits without writing.
    ''' </summary>
    Private Sub SaveManualBindingIfVisible(cb As Inventor.MiniToolbarComboBox, legacySettingName As String, role As RoboToolbarBindingRole, Optional noneAsEmpty As Boolean = True, Optional forceSave As Boolean = False)
        If cb Is Nothing Then Exit Sub

        Dim txt As String = ""
        ' A hidden combo or one with no readable selection is never saved, so controls of other
        ' modes keep their stored values.
        If Not TryGetVisibleSelectedComboText(cb, txt) Then Exit Sub

        ' When noneAsEmpty is True, text that normalizes to BRAK is stored as "", so "no binding"
        ' is saved as an empty value.
        If noneAsEmpty AndAlso Normalize(txt) = "BRAK" Then
            txt = ""
        End If

        ' Unless forced by the argument or by _forceSaveVisibleBindingSelections, the value is
        ' written only when the role already has an explicit selection, so a default the user
        ' never chose is not stored.
        If Not forceSave AndAlso Not _forceSaveVisibleBindingSelections Then
            If Not HasExplicitBindingSelectionV2(role, legacySettingName) Then Exit Sub
        End If

        ' Screw bindings must also fit the current selection key's bucket; a screw that does not
        ' fit is dropped instead of saved.
        If role = RoboToolbarBindingRole.Screw Then
            If Not IsScrewBindingCompatibleWithBucket(legacySettingName, GetCurrentBindingSelectionKey(role), txt) Then
                Exit Sub
            End If
        End If

        ' Both the role and the legacy setting name are passed, so the value is stored for the
        ' role with its older setting name as well.
        SetBindingSelectionV2(role, txt, legacySettingName)
    End Sub

End Class
