' Recomputes which controls on the RoboHole toolbar are visible for the current _activeMode, and
' in a few places also their checked state or selection. A single pass first hides almost every
' mode-specific control, then shows the main-mode switcher as either a dropdown or a row of
' buttons depending on UseMethodComboUi, then lets one Case branch switch on only the controls its
' mode uses. Several branches call helper routines in a fixed order, some of them twice around a
' refresh. A shared tail of refresh calls runs for every mode. The _isUiUpdating flag is shared
' state that blocks nested passes and is always cleared in the Finally block.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Public Class Toolbar_ROBOHOLE
    ''' <summary>
    ''' Works in two phases: reset everything, then show. A branch therefore only has to list what
    ''' it shows, and controls from the previous mode cannot stay on screen. It also writes state:
    ''' it can force _checkboxWzThrough to checked, refill and reselect _comboBoxWzGniazdo, and call
    ''' Ensure* routines that set the connection kind.
    ''' </summary>
    Private Sub SetControlsVisibility()
        ' If any handler fired by the Visible, Checked, Clear or SelectedIndex changes below calls
        ' this method again, the nested call returns at once. The outer pass then finishes with a
        ' consistent result instead of being interleaved with a second one.
        If _isUiUpdating Then Exit Sub
        ' The flag is set just before the Try, so the Finally clears it on every exit path,
        ' including an exception thrown by a helper.
        _isUiUpdating = True
        Try
            ' ZAWSZE ukryj przyciski dla trybu Wzorce
            If _buttonWzor1 IsNot Nothing Then _buttonWzor1.Visible = False
            ' The Wzor geometry buttons are always hidden first. Only the Wzorce and JoinMode
            ' branches show them again, and only when the method combo UI is off.
            If _buttonWzor2 IsNot Nothing Then _buttonWzor2.Visible = False
            If _buttonWzor3 IsNot Nothing Then _buttonWzor3.Visible = False
            If _buttonWzorSketch IsNot Nothing Then _buttonWzorSketch.Visible = False

            ' Ukryj wszystkie kontrolki sterujące (wyczyść ToolBar)
            If _buttonWzGwint IsNot Nothing Then _buttonWzGwint.Visible = False
            ' Each reference is null-checked, so a control that was never assigned is skipped
            ' instead of throwing. _comboBoxFasolka, _comboBoxSlotWidth, _comboBoxGniazdo and
            ' _checkboxThroughHoles are not in this reset list. Every Case branch below therefore
            ' sets all four of them itself, and a new branch must do the same.
            If _buttonWzPodSrube IsNot Nothing Then _buttonWzPodSrube.Visible = False
            If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Visible = False
            If _buttonWzWkret IsNot Nothing Then _buttonWzWkret.Visible = False
            If _checkboxWzThrough IsNot Nothing Then _checkboxWzThrough.Visible = False
            If _comboBoxWzScrewSize IsNot Nothing Then _comboBoxWzScrewSize.Visible = False
            If _comboBoxWzFitScrewSize IsNot Nothing Then _comboBoxWzFitScrewSize.Visible = False
            If _comboBoxWzDowelSize IsNot Nothing Then _comboBoxWzDowelSize.Visible = False
            If _comboBoxWzGniazdo IsNot Nothing Then _comboBoxWzGniazdo.Visible = False
            If _veWzTapDepth IsNot Nothing Then _veWzTapDepth.Visible = False
            If _veWzDowelDepth IsNot Nothing Then _veWzDowelDepth.Visible = False
            If _veJoinMinCounterboreDepth IsNot Nothing Then _veJoinMinCounterboreDepth.Visible = False
            If _lblWzHoleCount IsNot Nothing Then _lblWzHoleCount.Visible = False
            If _comboBoxWzHoleCount IsNot Nothing Then _comboBoxWzHoleCount.Visible = False
            If _veWzPitch1 IsNot Nothing Then _veWzPitch1.Visible = False
            If _veWzPitch2 IsNot Nothing Then _veWzPitch2.Visible = False
            If _veWzPitch3 IsNot Nothing Then _veWzPitch3.Visible = False
            If _veWzOffset IsNot Nothing Then _veWzOffset.Visible = False
            If _checkboxOtwInsertFasteners IsNot Nothing Then _checkboxOtwInsertFasteners.Visible = False
            If _checkboxFasolkaInsertFasteners IsNot Nothing Then _checkboxFasolkaInsertFasteners.Visible = False
            If _checkboxMakeThreadFromRanges IsNot Nothing Then _checkboxMakeThreadFromRanges.Visible = False
            If _checkboxWzAutoPitch IsNot Nothing Then _checkboxWzAutoPitch.Visible = False
            If _checkboxKlucz IsNot Nothing Then _checkboxKlucz.Visible = False
            If _lblJoinScrewBinding IsNot Nothing Then _lblJoinScrewBinding.Visible = False
            If _comboBoxJoinScrewBinding IsNot Nothing Then _comboBoxJoinScrewBinding.Visible = False
            If _lblJoinCountersunkScrewBinding IsNot Nothing Then _lblJoinCountersunkScrewBinding.Visible = False
            If _comboBoxJoinCountersunkScrewBinding IsNot Nothing Then _comboBoxJoinCountersunkScrewBinding.Visible = False
            If _checkboxWzThreadInsert IsNot Nothing Then _checkboxWzThreadInsert.Visible = False
            If _checkboxWzRegulation IsNot Nothing Then _checkboxWzRegulation.Visible = False
            If _checkboxJoinMultiThrough IsNot Nothing Then _checkboxJoinMultiThrough.Visible = False
            If _checkboxProjectionInsertFork IsNot Nothing Then _checkboxProjectionInsertFork.Visible = False
            If _lblJoinInsertBinding IsNot Nothing Then _lblJoinInsertBinding.Visible = False
            If _comboBoxJoinInsertBinding IsNot Nothing Then _comboBoxJoinInsertBinding.Visible = False
            If _lblJoinDowelBinding IsNot Nothing Then _lblJoinDowelBinding.Visible = False
            If _comboBoxJoinDowelBinding IsNot Nothing Then _comboBoxJoinDowelBinding.Visible = False
            If _lblMethod IsNot Nothing Then _lblMethod.Visible = False
            If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = False
            If _lblWzorceType IsNot Nothing Then _lblWzorceType.Visible = False
            If _lblJoinModeType IsNot Nothing Then _lblJoinModeType.Visible = False
            If _lblJoinModeFit IsNot Nothing Then _lblJoinModeFit.Visible = False
            If _dropDownJoinType IsNot Nothing Then _dropDownJoinType.Visible = False
            If _lblCommonSettings IsNot Nothing Then _lblCommonSettings.Visible = False
            If _lblScrewSettings IsNot Nothing Then _lblScrewSettings.Visible = False
            If _lblDowelSettings IsNot Nothing Then _lblDowelSettings.Visible = False
            If _lblGeometrySettings IsNot Nothing Then _lblGeometrySettings.Visible = False
            If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Visible = False
            If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Visible = False
            If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Visible = False
            If _lblPrimaryFitSettings IsNot Nothing Then _lblPrimaryFitSettings.Visible = False
            If _comboBoxWzPrimaryFit IsNot Nothing Then _comboBoxWzPrimaryFit.Visible = False
            If _checkboxWzFitMounting IsNot Nothing Then _checkboxWzFitMounting.Visible = False
            If _lblJoinNutBinding IsNot Nothing Then _lblJoinNutBinding.Visible = False
            If _comboBoxJoinNutBinding IsNot Nothing Then _comboBoxJoinNutBinding.Visible = False
            If _lblJoinHeadWasherBinding IsNot Nothing Then _lblJoinHeadWasherBinding.Visible = False
            If _comboBoxJoinHeadWasherBinding IsNot Nothing Then _comboBoxJoinHeadWasherBinding.Visible = False
            If _lblJoinNutWasherBinding IsNot Nothing Then _lblJoinNutWasherBinding.Visible = False
            If _comboBoxJoinNutWasherBinding IsNot Nothing Then _comboBoxJoinNutWasherBinding.Visible = False
            If _lblJoinSpacerMaterial IsNot Nothing Then _lblJoinSpacerMaterial.Visible = False
            If _comboBoxJoinSpacerMaterial IsNot Nothing Then _comboBoxJoinSpacerMaterial.Visible = False
            ' The main-mode dropdown, mode buttons and separators are hidden here too. The block
            ' that follows chooses which of the two main-mode presentations to bring back.
            If _dropDownMainMode IsNot Nothing Then _dropDownMainMode.Visible = False
            If _buttonJoinMode IsNot Nothing Then _buttonJoinMode.Visible = False
            If _buttonWzorce IsNot Nothing Then _buttonWzorce.Visible = False
            If _buttonOtwor IsNot Nothing Then _buttonOtwor.Visible = False
            If _buttonFasolka IsNot Nothing Then _buttonFasolka.Visible = False
            If _sepMainModeAfterLabel IsNot Nothing Then _sepMainModeAfterLabel.Visible = False
            If _sepMainModeAfterJoin IsNot Nothing Then _sepMainModeAfterJoin.Visible = False
            If _sepMainModeAfterWzorce IsNot Nothing Then _sepMainModeAfterWzorce.Visible = False
            If _sepMainModeAfterOtwor IsNot Nothing Then _sepMainModeAfterOtwor.Visible = False
            If _lblManualInsertMode IsNot Nothing Then _lblManualInsertMode.Visible = False
            If _dropDownManualInsertMode IsNot Nothing Then _dropDownManualInsertMode.Visible = False
            If _buttonInsert IsNot Nothing Then _buttonInsert.Visible = False
            If _sepMainModeAfterInsert IsNot Nothing Then _sepMainModeAfterInsert.Visible = False
            If _lblManualInsertBinding IsNot Nothing Then _lblManualInsertBinding.Visible = False
            If _comboBoxManualInsertBinding IsNot Nothing Then _comboBoxManualInsertBinding.Visible = False
            If _lblManualInsertPrimaryValue IsNot Nothing Then _lblManualInsertPrimaryValue.Visible = False
            If _comboBoxManualInsertPrimaryValue IsNot Nothing Then _comboBoxManualInsertPrimaryValue.Visible = False
            If _lblManualInsertLengthValue IsNot Nothing Then _lblManualInsertLengthValue.Visible = False
            If _comboBoxManualInsertLengthValue IsNot Nothing Then _comboBoxManualInsertLengthValue.Visible = False
            ' Exactly one presentation of the main-mode switch survives this block. With the combo
            ' UI it is _dropDownMainMode alone. Otherwise it is the Join, Insert, Wzorce, Otwor
            ' and Fasolka buttons with their separators, and the dropdown is hidden.
            If UseMethodComboUi() Then
                If _sepMainModeAfterLabel IsNot Nothing Then _sepMainModeAfterLabel.Visible = False
                If _dropDownMainMode IsNot Nothing Then _dropDownMainMode.Visible = True
                If _buttonJoinMode IsNot Nothing Then _buttonJoinMode.Visible = False
                If _buttonInsert IsNot Nothing Then _buttonInsert.Visible = False
                If _buttonWzorce IsNot Nothing Then _buttonWzorce.Visible = False
                If _buttonOtwor IsNot Nothing Then _buttonOtwor.Visible = False
                If _buttonFasolka IsNot Nothing Then _buttonFasolka.Visible = False
                If _sepMainModeAfterJoin IsNot Nothing Then _sepMainModeAfterJoin.Visible = False
                If _sepMainModeAfterInsert IsNot Nothing Then _sepMainModeAfterInsert.Visible = False
                If _sepMainModeAfterWzorce IsNot Nothing Then _sepMainModeAfterWzorce.Visible = False
                If _sepMainModeAfterOtwor IsNot Nothing Then _sepMainModeAfterOtwor.Visible = False
            Else
                If _sepMainModeAfterLabel IsNot Nothing Then _sepMainModeAfterLabel.Visible = True
                If _buttonJoinMode IsNot Nothing Then _buttonJoinMode.Visible = True
                If _buttonInsert IsNot Nothing Then _buttonInsert.Visible = True
                If _buttonWzorce IsNot Nothing Then _buttonWzorce.Visible = True
                If _buttonOtwor IsNot Nothing Then _buttonOtwor.Visible = True
                If _buttonFasolka IsNot Nothing Then _buttonFasolka.Visible = True
                If _sepMainModeAfterJoin IsNot Nothing Then _sepMainModeAfterJoin.Visible = True
                If _sepMainModeAfterInsert IsNot Nothing Then _sepMainModeAfterInsert.Visible = True
                If _sepMainModeAfterWzorce IsNot Nothing Then _sepMainModeAfterWzorce.Visible = True
                If _sepMainModeAfterOtwor IsNot Nothing Then _sepMainModeAfterOtwor.Visible = True
                If _dropDownMainMode IsNot Nothing Then _dropDownMainMode.Visible = False
            End If

            ' Only the matching branch adds controls back. Anything a branch does not mention
            ' keeps the hidden state from the reset phase, apart from the four controls that every
            ' branch sets explicitly.
            Select Case _activeMode
                Case RoboHoleMode.Otwor
                    ' Read once at the start of the branch. It decides between the
                    ' projection-insert layout, which ends with Exit Select, and the plain Otwor
                    ' layout further down.
                    Dim usesProjectionInsert As Boolean = IsProjectionInsertModeActive()

                    ' Tryb Fasolka & Gniazdo pogłębiane nieaktywne
                    _comboBoxFasolka.Visible = False
                    ' The slot controls belong to Fasolka and are not covered by the reset list,
                    ' so they are hidden explicitly here.
                    _comboBoxSlotWidth.Visible = False
                    If _valueEditorCustomWidth IsNot Nothing Then _valueEditorCustomWidth.Visible = False

                    ' Dodaj elementy z trybu Otwór
                    If _checkboxOtwInsertFasteners IsNot Nothing Then _checkboxOtwInsertFasteners.Visible = True

                    ' The projection-insert layout reuses the join-style connection-kind buttons.
                    ' It always hides the method dropdown, the Wzor buttons and the join-type
                    ' dropdown, so the button layout is used here whatever UseMethodComboUi
                    ' returns.
                    If usesProjectionInsert Then
                        ' Called before ResolveToolbarConnectionKind so that the kind read on the
                        ' next line is the one in effect after this call.
                        EnsureProjectionInsertConnectionKind()
                        Dim kindProjInsert As RoboJoinConnectionKind = ResolveToolbarConnectionKind()
                        ' The kind is a single enum value, so at most one of these six flags is
                        ' true. For a kind outside the six, such as Wkret, all six are false and
                        ' only the Wkret-independent controls remain.
                        Dim usesGwint As Boolean = (kindProjInsert = RoboJoinConnectionKind.Gwint)
                        Dim usesPodSrube As Boolean = (kindProjInsert = RoboJoinConnectionKind.PodSrube)
                        Dim usesPrzelot As Boolean = (kindProjInsert = RoboJoinConnectionKind.Przelot)
                        Dim usesGwintFit As Boolean = (kindProjInsert = RoboJoinConnectionKind.GwintFit)
                        Dim usesPodSrubeFit As Boolean = (kindProjInsert = RoboJoinConnectionKind.PodSrubeFit)
                        Dim usesPrzelotFit As Boolean = (kindProjInsert = RoboJoinConnectionKind.PrzelotFit)
                        ' Example: with kind PrzelotFit, usesPrzelotFit and usesAnyFit are true.
                        ' The fit-mounting, multi-through and fork checkboxes are shown, as are
                        ' the primary fit label and combo. The min counterbore depth editor stays
                        ' hidden because it needs GwintFit or PodSrubeFit.
                        Dim usesAnyFit As Boolean = usesGwintFit OrElse usesPodSrubeFit OrElse usesPrzelotFit

                        _comboBoxGniazdo.Visible = False
                        _checkboxThroughHoles.Visible = False
                        If _checkboxMakeThreadFromRanges IsNot Nothing Then _checkboxMakeThreadFromRanges.Visible = False
                        If _checkboxWzFitMounting IsNot Nothing Then _checkboxWzFitMounting.Visible = usesAnyFit
                        If _checkboxJoinMultiThrough IsNot Nothing Then _checkboxJoinMultiThrough.Visible = (usesPrzelot OrElse usesPrzelotFit)
                        If _checkboxProjectionInsertFork IsNot Nothing Then _checkboxProjectionInsertFork.Visible = usesPrzelotFit
                        If _checkboxWzDowels IsNot Nothing Then _checkboxWzDowels.Visible = False
                        If _comboBoxWzDowelMode IsNot Nothing Then _comboBoxWzDowelMode.Visible = False
                        If _comboBoxWzDowelSize IsNot Nothing Then _comboBoxWzDowelSize.Visible = False
                        If _comboBoxWzScrewSize IsNot Nothing Then _comboBoxWzScrewSize.Visible = False
                        If _comboBoxWzFitScrewSize IsNot Nothing Then _comboBoxWzFitScrewSize.Visible = False
                        If _lblPrimaryFitSettings IsNot Nothing Then _lblPrimaryFitSettings.Visible = (usesPodSrubeFit OrElse usesPrzelotFit)
                        If _comboBoxWzPrimaryFit IsNot Nothing Then _comboBoxWzPrimaryFit.Visible = (usesPodSrubeFit OrElse usesPrzelotFit)
                        ' The minimum counterbore depth is shown only for GwintFit and
                        ' PodSrubeFit. The primary fit combo just above is shown only for
                        ' PodSrubeFit and PrzelotFit.
                        If _veJoinMinCounterboreDepth IsNot Nothing Then _veJoinMinCounterboreDepth.Visible = (usesGwintFit OrElse usesPodSrubeFit)
                        If _lblMethod IsNot Nothing Then _lblMethod.Visible = False
                        If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = False
                        If _buttonWzor1 IsNot Nothing Then _buttonWzor1.Visible = False
                        If _buttonWzor2 IsNot Nothing Then _buttonWzor2.Visible = False
                        If _buttonWzor3 IsNot Nothing Then _buttonWzor3.Visible = False
                        If _buttonWzorSketch IsNot Nothing Then _buttonWzorSketch.Visible = False
                        If _lblWzorceType IsNot Nothing Then _lblWzorceType.Visible = False
                        If _lblJoinModeType IsNot Nothing Then _lblJoinModeType.Visible = True
                        If _lblJoinModeFit IsNot Nothing Then _lblJoinModeFit.Visible = True
                        If _dropDownJoinType IsNot Nothing Then _dropDownJoinType.Visible = False
                        ' Every connection-kind button except Wkret is shown, together with the
                        ' type and fit labels, so the user can switch kind from inside this
                        ' sub-mode.
                        If _buttonWzGwint IsNot Nothing Then _buttonWzGwint.Visible = True
                        If _buttonWzPodSrube IsNot Nothing Then _buttonWzPodSrube.Visible = True
                        If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Visible = True
                        If _buttonWzWkret IsNot Nothing Then _buttonWzWkret.Visible = False
                        If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Visible = True
                        If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Visible = True
                        If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Visible = True
                        If _comboBoxWzGniazdo IsNot Nothing Then
                            ' The counterbore combo is rebuilt only for plain PodSrube and
                            ' Przelot. The current selection text is captured first, because Clear
                            ' would otherwise lose it. A missing item, missing text or any
                            ' exception while reading it becomes an empty string, and an empty
                            ' value defaults to IMBUS.
                            If usesPodSrube OrElse usesPrzelot Then
                                Dim currentCounterbore As String = ""
                                Try
                                    currentCounterbore = If(_comboBoxWzGniazdo.SelectedItem?.Text, "").Trim()
                                Catch
                                    currentCounterbore = ""
                                End Try
                                If String.IsNullOrWhiteSpace(currentCounterbore) Then currentCounterbore = "IMBUS"

                                _comboBoxWzGniazdo.Visible = True
                                Try : _comboBoxWzGniazdo.Clear()
                                Catch : End Try
                                ' The items are added in the fixed order BRAK, IMBUS, STOŻEK. The
                                ' numeric fallbacks below depend on this order.
                                _comboBoxWzGniazdo.AddItem("BRAK", "Rodzaj pogłębienia")
                                _comboBoxWzGniazdo.AddItem("IMBUS", "Rodzaj pogłębienia")
                                _comboBoxWzGniazdo.AddItem("STOŻEK", "Rodzaj pogłębienia")

                                ' A result of 0 or less is treated as not found. The code then
                                ' falls back to the IMBUS entry and finally to the literal 2,
                                ' which is IMBUS's position counting from 1 in the order added
                                ' above. Example: a previous selection of STOŻEK is found and
                                ' kept, while an empty previous selection ends on IMBUS.
                                Dim restoreIdx As Integer = FindComboIndexByText(_comboBoxWzGniazdo, currentCounterbore)
                                If restoreIdx <= 0 Then restoreIdx = FindComboIndexByText(_comboBoxWzGniazdo, "IMBUS")
                                If restoreIdx <= 0 Then restoreIdx = 2
                                ' If setting the restored index throws, one retry with 2 is made.
                                ' A second failure is swallowed, so the pass continues with
                                ' whatever selection the combo holds.
                                Try : _comboBoxWzGniazdo.SelectedIndex = restoreIdx
                                Catch
                                    Try : _comboBoxWzGniazdo.SelectedIndex = 2
                                    Catch : End Try
                                End Try
                            Else
                                _comboBoxWzGniazdo.Visible = False
                            End If
                        End If
                        ' With regulation on, plain PodSrube overrides the block above: the
                        ' counterbore is set to BRAK (falling back to index 1) and the combo is
                        ' hidden again. Any exception is ignored, so the rest of the pass still
                        ' runs.
                        If usesPodSrube AndAlso WzUseRegulation Then
                            Try
                                SelectComboByText(_comboBoxWzGniazdo, "BRAK", 1)
                                _comboBoxWzGniazdo.Visible = False
                            Catch
                            End Try
                        End If

                        If _checkboxWzThrough IsNot Nothing Then
                            ' The through option can be chosen only for Gwint and GwintFit. For
                            ' every PodSrube and Przelot kind, plain or Fit, the box is hidden and
                            ' forced to checked. That assignment happens before WzThrough is read
                            ' on the next step.
                            _checkboxWzThrough.Visible = (usesGwint OrElse usesGwintFit)
                            If usesPodSrube OrElse usesPodSrubeFit _
                                OrElse usesPrzelot OrElse usesPrzelotFit Then
                                _checkboxWzThrough.Checked = True
                            End If
                        End If
                        ' Example: Gwint with WzThrough false shows both the tap depth and dowel
                        ' depth editors. Gwint with WzThrough true, or any non-Gwint kind, hides
                        ' both.
                        Dim showProjTapDepth As Boolean = (usesGwint OrElse usesGwintFit) AndAlso Not WzThrough
                        If _veWzTapDepth IsNot Nothing Then _veWzTapDepth.Visible = showProjTapDepth
                        If _veWzDowelDepth IsNot Nothing Then _veWzDowelDepth.Visible = showProjTapDepth
                        ' The dowel checkbox is offered only for plain Przelot. The dowel mode and
                        ' size combos stay hidden in this sub-mode whatever that checkbox holds.
                        If _checkboxWzDowels IsNot Nothing Then _checkboxWzDowels.Visible = usesPrzelot
                        If _comboBoxWzDowelMode IsNot Nothing Then _comboBoxWzDowelMode.Visible = False
                        If _comboBoxWzDowelSize IsNot Nothing Then _comboBoxWzDowelSize.Visible = False

                        ' The combo's final visibility was set from PodSrubeFit or PrzelotFit, so
                        ' GwintFit passes the usesAnyFit test but skips this repopulation because
                        ' its combo is hidden.
                        If usesAnyFit AndAlso _comboBoxWzPrimaryFit IsNot Nothing AndAlso _comboBoxWzPrimaryFit.Visible Then
                            PopulatePrimaryFitOptionsForCurrentConnectionKind()
                        End If

                        ' The binding visibility update runs before and after
                        ' RefreshJoinBindingCombos(True). The refresh then sees visibility set for
                        ' the current kind, and the final visibility reflects any state the
                        ' refresh changed.
                        UpdateJoinBindingControlsVisibility()
                        RefreshJoinBindingCombos(True)
                        UpdateJoinBindingControlsVisibility()
                        ' Leaves the Select without running the plain Otwor controls below.
                        ' Execution continues with the shared tail after End Select, so those
                        ' refreshes still run for this sub-mode.
                        Exit Select
                    End If

                    ' Gniazdo pogłębiane aktywny
                    _comboBoxGniazdo.Visible = True

                    ' Dodaj elementy z trybu Otwór
                    _checkboxThroughHoles.Visible = True
                    ' Plain Otwor mode shows the countersink combo, the through-holes checkbox and
                    ' the thread-from-ranges option, none of which the projection-insert layout
                    ' uses.
                    If _checkboxMakeThreadFromRanges IsNot Nothing Then _checkboxMakeThreadFromRanges.Visible = True
                    ' False when the checkbox is missing, which keeps the depth editors hidden in
                    ' that case. The checked state is read once per pass, so toggling the checkbox
                    ' changes the editors only when this method runs again.
                    Dim isNonThroughOtwor As Boolean = (_checkboxThroughHoles IsNot Nothing AndAlso Not _checkboxThroughHoles.Checked)

                    If _checkboxWzDowels IsNot Nothing Then _checkboxWzDowels.Visible = False
                    If _comboBoxWzDowelMode IsNot Nothing Then _comboBoxWzDowelMode.Visible = False
                    If _comboBoxWzDowelSize IsNot Nothing Then _comboBoxWzDowelSize.Visible = False
                    If _veWzTapDepth IsNot Nothing Then _veWzTapDepth.Visible = isNonThroughOtwor
                    If _veWzDowelDepth IsNot Nothing Then _veWzDowelDepth.Visible = isNonThroughOtwor

                ' Fasolka hides every dowel and through-hole control. Its visible set depends on
                ' the klucz checkbox, the slot-width selection and whether slot insert mode is
                ' active.
                Case RoboHoleMode.Fasolka
                    ' Gniazdo pogłębiane nieaktywny
                    _comboBoxGniazdo.Visible = False
                    If _checkboxWzDowels IsNot Nothing Then _checkboxWzDowels.Visible = False
                    If _comboBoxWzDowelMode IsNot Nothing Then _comboBoxWzDowelMode.Visible = False
                    If _comboBoxWzDowelSize IsNot Nothing Then _comboBoxWzDowelSize.Visible = False
                    If _veWzDowelDepth IsNot Nothing Then _veWzDowelDepth.Visible = False
                    ' Otwory przelotowe nieaktywne
                    _checkboxThroughHoles.Visible = False

                    ' When klucz is checked, _comboBoxFasolka is hidden further down. The slot
                    ' width combo stays visible either way.
                    Dim klucz As Boolean = (_checkboxKlucz IsNot Nothing AndAlso _checkboxKlucz.Checked)

                    ' Pokaż opcję wstawiania elementów złącznych dla fasolki
                    If _checkboxFasolkaInsertFasteners IsNot Nothing Then
                        _checkboxFasolkaInsertFasteners.Visible = True
                    End If

                    ' Połączeniowy tryb Fasolki - wymuś kind zgodnie z aktualnym UI.
                    If IsSlotInsertModeActive() Then
                        ' This runs before any binding controls are updated, so the binding
                        ' refresh at the end of this branch works with the kind this call sets.
                        EnsureSlotInsertConnectionKind()
                    End If

                    _comboBoxFasolka.Visible = Not (klucz)
                    _comboBoxSlotWidth.Visible = True

                    If _checkboxMakeThreadFromRanges IsNot Nothing Then _checkboxMakeThreadFromRanges.Visible = False

                    ' The custom width editor appears only when the slot width selection's text is
                    ' exactly INNA. When nothing is selected, the null-conditional check yields
                    ' False and the editor stays hidden.
                    If _comboBoxSlotWidth?.SelectedItem IsNot Nothing AndAlso _comboBoxSlotWidth.SelectedItem.Text = "INNA" Then
                        If _valueEditorCustomWidth IsNot Nothing Then _valueEditorCustomWidth.Visible = True
                    Else
                        If _valueEditorCustomWidth IsNot Nothing Then _valueEditorCustomWidth.Visible = False
                    End If

                    If _veWzTapDepth IsNot Nothing Then _veWzTapDepth.Visible = False
                    If _veWzDowelDepth IsNot Nothing Then _veWzDowelDepth.Visible = False
                    ' The klucz checkbox itself is always visible in Fasolka. The JoinMode branch
                    ' hides it explicitly, and the other branches leave it hidden from the reset.
                    If _checkboxKlucz IsNot Nothing Then _checkboxKlucz.Visible = True

                    ' Binding controls are managed only in slot insert mode. This uses the same
                    ' update, refresh, update order as the other join-style paths.
                    If IsSlotInsertModeActive() Then
                        UpdateJoinBindingControlsVisibility()
                        RefreshJoinBindingCombos(True)
                        UpdateJoinBindingControlsVisibility()
                    End If
                ' Wzorce offers only the Gwint and PodSrube connection kinds. The Przelot, Wkret
                ' and all Fit buttons are hidden, and only the standard screw-size combo is shown.
                Case RoboHoleMode.Wzorce

                    _comboBoxGniazdo.Visible = False
                    _checkboxThroughHoles.Visible = False

                    _comboBoxFasolka.Visible = False
                    _comboBoxSlotWidth.Visible = False
                    If _valueEditorCustomWidth IsNot Nothing Then _valueEditorCustomWidth.Visible = False

                    ' Pokaż przyciski geometrii dla trybu Wzorce
                    If UseMethodComboUi() Then
                        If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = True
                        _buttonWzor1.Visible = False
                        _buttonWzor2.Visible = False
                        _buttonWzor3.Visible = False
                        _buttonWzorSketch.Visible = False
                    Else
                        _buttonWzor1.Visible = True
                        _buttonWzor2.Visible = True
                        _buttonWzor3.Visible = True
                        _buttonWzorSketch.Visible = True
                        If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = False
                    End If
                    _buttonWzGwint.Visible = True
                    _buttonWzPodSrube.Visible = True

                    If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Visible = False
                    If _buttonWzWkret IsNot Nothing Then _buttonWzWkret.Visible = False

                    If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Visible = False
                    If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Visible = False
                    If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Visible = False

                    If _comboBoxWzScrewSize IsNot Nothing Then _comboBoxWzScrewSize.Visible = True
                    If _comboBoxWzFitScrewSize IsNot Nothing Then _comboBoxWzFitScrewSize.Visible = False

                    ' Called before the kind is resolved and before the helpers at the end of this
                    ' branch.
                    UpdatePatternButtons()

                    Dim patternKindNow As RoboJoinConnectionKind = ResolveToolbarConnectionKind()
                    If _lblPrimaryFitSettings IsNot Nothing Then _lblPrimaryFitSettings.Visible = False
                    If _comboBoxWzPrimaryFit IsNot Nothing Then _comboBoxWzPrimaryFit.Visible = False

                    Dim usesPodSrubePattern As Boolean = (patternKindNow = RoboJoinConnectionKind.PodSrube)

                    If _checkboxWzThrough IsNot Nothing Then
                        ' For PodSrube the through checkbox is hidden and forced to checked. For
                        ' any other kind it is shown with its current value. The countersink combo
                        ' below is shown only for PodSrube.
                        _checkboxWzThrough.Visible = Not usesPodSrubePattern
                        If usesPodSrubePattern Then _checkboxWzThrough.Checked = True
                    End If
                    If _comboBoxWzGniazdo IsNot Nothing Then
                        ' Gniazdo tylko dla PodSrube.
                        _comboBoxWzGniazdo.Visible = usesPodSrubePattern
                    End If

                    ' Evaluated after the forced check above. Example: for PodSrube the box is now
                    ' checked, so the tap depth editor is hidden. For Gwint with the box unchecked
                    ' it is shown. For any other kind it stays hidden even when the box is
                    ' unchecked.
                    Dim isNonThroughPattern As Boolean = (patternKindNow = RoboJoinConnectionKind.Gwint AndAlso _checkboxWzThrough IsNot Nothing AndAlso Not _checkboxWzThrough.Checked)
                    If _veWzTapDepth IsNot Nothing Then _veWzTapDepth.Visible = isNonThroughPattern
                    If _veWzDowelDepth IsNot Nothing Then _veWzDowelDepth.Visible = False

                    If _lblMethod IsNot Nothing Then _lblMethod.Visible = True
                    If _lblWzorceType IsNot Nothing Then _lblWzorceType.Visible = True
                    If _lblJoinModeType IsNot Nothing Then _lblJoinModeType.Visible = False
                    ' These helpers run after this branch's own settings. Any visibility they
                    ' assign replaces what the branch set, so moving them earlier would change the
                    ' result.
                    UpdateWzGeometryControlsVisibility(True)
                    UpdateWzDowelControlsVisibility()

                ' JoinMode reads UseMethodComboUi three times. The combo UI uses the method and
                ' join-type dropdowns with only the type label. The button UI uses the Wzor
                ' buttons, all seven connection-kind buttons, and both the type and fit labels.
                Case RoboHoleMode.JoinMode
                    _comboBoxGniazdo.Visible = False
                    _checkboxThroughHoles.Visible = False
                    _comboBoxFasolka.Visible = False
                    _comboBoxSlotWidth.Visible = False
                    If _valueEditorCustomWidth IsNot Nothing Then _valueEditorCustomWidth.Visible = False
                    If _checkboxKlucz IsNot Nothing Then _checkboxKlucz.Visible = False

                    If UseMethodComboUi() Then
                        If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = True
                        _buttonWzor1.Visible = False
                        _buttonWzor2.Visible = False
                        _buttonWzor3.Visible = False
                        _buttonWzorSketch.Visible = False
                    Else
                        _buttonWzor1.Visible = True
                        _buttonWzor2.Visible = True
                        _buttonWzor3.Visible = True
                        _buttonWzorSketch.Visible = True
                        If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = False
                    End If

                    ' With the combo UI, every connection-kind button is hidden and
                    ' _dropDownJoinType takes their place. Without it, the buttons are shown and
                    ' the dropdown is hidden.
                    If UseMethodComboUi() Then
                        _buttonWzGwint.Visible = False
                        _buttonWzPodSrube.Visible = False
                        If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Visible = False
                        If _buttonWzWkret IsNot Nothing Then _buttonWzWkret.Visible = False
                        If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Visible = False
                        If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Visible = False
                        If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Visible = False
                        If _dropDownJoinType IsNot Nothing Then _dropDownJoinType.Visible = True
                    Else
                        _buttonWzGwint.Visible = True
                        _buttonWzPodSrube.Visible = True
                        If _buttonWzPrzelot IsNot Nothing Then _buttonWzPrzelot.Visible = True
                        If _buttonWzWkret IsNot Nothing Then _buttonWzWkret.Visible = True
                        If _buttonWzGwintFit IsNot Nothing Then _buttonWzGwintFit.Visible = True
                        If _buttonWzPodSrubeFit IsNot Nothing Then _buttonWzPodSrubeFit.Visible = True
                        If _buttonWzPrzelotFit IsNot Nothing Then _buttonWzPrzelotFit.Visible = True
                        If _dropDownJoinType IsNot Nothing Then _dropDownJoinType.Visible = False
                    End If

                    ' Aktualizuj kolory przycisków połączeń
                    UpdatePatternButtons()

                    Dim joinKind As RoboJoinConnectionKind = ResolveToolbarConnectionKind()
                    ' Exactly one of the two screw-size combos is visible. It is the fitted one
                    ' when UsesFittedScrewBinding is true for the resolved kind, and the standard
                    ' one otherwise.
                    Dim usesFittedBinding As Boolean = UsesFittedScrewBinding(joinKind)

                    If _comboBoxWzScrewSize IsNot Nothing Then _comboBoxWzScrewSize.Visible = Not usesFittedBinding

                    If _comboBoxWzFitScrewSize IsNot Nothing Then _comboBoxWzFitScrewSize.Visible = usesFittedBinding
                    ' The same test with the same kind, so the primary fit label and combo appear
                    ' exactly when the fitted screw-size combo does.
                    Dim showPrimaryFitLabel As Boolean = UsesFittedScrewBinding(joinKind)
                    If _lblPrimaryFitSettings IsNot Nothing Then _lblPrimaryFitSettings.Visible = showPrimaryFitLabel
                    If _comboBoxWzPrimaryFit IsNot Nothing Then _comboBoxWzPrimaryFit.Visible = showPrimaryFitLabel

                    If _lblMethod IsNot Nothing Then _lblMethod.Visible = True
                    If _lblWzorceType IsNot Nothing Then _lblWzorceType.Visible = False
                    If UseMethodComboUi() Then
                        If _lblJoinModeType IsNot Nothing Then _lblJoinModeType.Visible = True
                        If _lblJoinModeFit IsNot Nothing Then _lblJoinModeFit.Visible = False
                    Else
                        If _lblJoinModeType IsNot Nothing Then _lblJoinModeType.Visible = True
                        If _lblJoinModeFit IsNot Nothing Then _lblJoinModeFit.Visible = True
                    End If
                    ' The order matters: geometry, dowel and shared controls first, then the
                    ' binding controls updated around RefreshJoinBindingCombos(True). A later
                    ' helper can override visibility set by an earlier one or by this branch.
                    UpdateWzGeometryControlsVisibility(True)
                    UpdateWzDowelControlsVisibility()
                    UpdateJoinModeSharedControlsVisibility()
                    UpdateJoinBindingControlsVisibility()
                    RefreshJoinBindingCombos(True)
                    UpdateJoinBindingControlsVisibility()

                ' Insert mode uses only the manual insert controls. Everything from the other
                ' modes that the reset does not cover is hidden here, with null checks on every
                ' control.
                Case RoboHoleMode.Insert
                    If _comboBoxGniazdo IsNot Nothing Then _comboBoxGniazdo.Visible = False
                    If _checkboxThroughHoles IsNot Nothing Then _checkboxThroughHoles.Visible = False
                    If _comboBoxFasolka IsNot Nothing Then _comboBoxFasolka.Visible = False
                    If _comboBoxSlotWidth IsNot Nothing Then _comboBoxSlotWidth.Visible = False
                    If _valueEditorCustomWidth IsNot Nothing Then _valueEditorCustomWidth.Visible = False
                    If _checkboxOtwInsertFasteners IsNot Nothing Then _checkboxOtwInsertFasteners.Visible = False
                    If _checkboxFasolkaInsertFasteners IsNot Nothing Then _checkboxFasolkaInsertFasteners.Visible = False
                    If _lblMethod IsNot Nothing Then _lblMethod.Visible = False
                    If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = False
                    If _lblWzorceType IsNot Nothing Then _lblWzorceType.Visible = False
                    If _lblJoinModeType IsNot Nothing Then _lblJoinModeType.Visible = False
                    If _dropDownJoinType IsNot Nothing Then _dropDownJoinType.Visible = False

                    If _lblManualInsertMode IsNot Nothing Then _lblManualInsertMode.Visible = True
                    If _dropDownManualInsertMode IsNot Nothing Then _dropDownManualInsertMode.Visible = True

                    ' The binding visibility update runs before and after
                    ' RefreshManualInsertBindingCombos(True), the same pattern as the join paths.
                    UpdateManualInsertBindingControlsVisibility()
                    RefreshManualInsertBindingCombos(True)
                    UpdateManualInsertBindingControlsVisibility()

                ' For any other mode value, only the four controls that the reset does not cover
                ' are hidden. _valueEditorCustomWidth is not touched here, so it keeps its
                ' visibility from the previous pass.
                Case Else
                    _comboBoxGniazdo.Visible = False
                    _checkboxThroughHoles.Visible = False
                    _comboBoxFasolka.Visible = False
                    _comboBoxSlotWidth.Visible = False
            End Select


            ' The shared tail runs for every mode after the branch has finished, including the
            ' projection-insert path that left through Exit Select.
            RefreshVisibleSizeCombosAfterVisibility()

            ' Aktualizuj kolory przycisków trybu głównego
            UpdateAllToolbarButtonsPressedState()
            ' Runs after the pressed-state update and after every branch has set its controls, so
            ' it sees the final visibility of this pass.
            UpdateWzJoinSectionLabelsVisibility()
            RefreshWzHoleCountComboDisplay(0)

            ' Dropdown selections are synced after visibility is final.
            ' AutoFillVisibleDepthEditors then runs with every depth editor's Visible already
            ' decided for this pass.
            SyncDropdownSelections()
            AutoFillVisibleDepthEditors()

            ' Insert mode gets a final call after all the shared refreshes, so it has the last
            ' word over anything those refreshes changed.
            If _activeMode = RoboHoleMode.Insert Then
                ForceManualInsertOnlyControlsVisible()
            End If

        Finally
            ' Cleared even when a step throws. Otherwise the guard at the top would make every
            ' later call return without doing anything.
            _isUiUpdating = False
        End Try
    End Sub

End Class
