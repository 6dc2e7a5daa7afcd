Imports Inventor

Partial Public Class Toolbar_ROBOHOLE

    Private Enum RoboToolbarBindingRole
        NoneRole = 0
        Screw = 1
        CountersunkScrew = 2
        Insert = 3
        Dowel = 4
        Nut = 5
        HeadWasher = 6
        NutWasher = 7
    End Enum

#Region "Controls"
    ''' <summary>
    ''' Nothing once the toolbar is closed; ThisRule_ROBOHOLE's pick loops stop on that.
    ''' </summary>
    Public _toolBar As MiniToolbar

    ''' <summary>
    ''' Both forms of the main-mode choice are built, the TRYB dropdown with its label and the five
    ''' buttons with their separators; only their visibility decides which of the two the user sees.
    ''' </summary>
    Private _lblMainMode As MiniToolbarControl
    Private _dropDownMainMode As MiniToolbarDropdown
    Private _sepMainModeAfterLabel As MiniToolbarControl
    Private _buttonJoinMode As MiniToolbarButton
    Private _sepMainModeAfterJoin As MiniToolbarControl
    Private _buttonInsert As MiniToolbarButton
    Private _sepMainModeAfterInsert As MiniToolbarControl
    Private _buttonWzorce As MiniToolbarButton
    Private _sepMainModeAfterWzorce As MiniToolbarControl
    Private _buttonOtwor As MiniToolbarButton
    Private _sepMainModeAfterOtwor As MiniToolbarControl
    Private _buttonFasolka As MiniToolbarButton

    ''' <summary>
    ''' The manual-insert row: mode dropdown, catalogue binding, then ROZMIAR and DŁUGOŚĆ, where
    ''' each combo's items depend on the one before it.
    ''' </summary>
    Private _lblManualInsertMode As MiniToolbarControl
    Private _dropDownManualInsertMode As MiniToolbarDropdown
    Private _lblManualInsertBinding As MiniToolbarControl
    Private _comboBoxManualInsertBinding As MiniToolbarComboBox
    Private _lblManualInsertPrimaryValue As MiniToolbarControl
    Private _comboBoxManualInsertPrimaryValue As MiniToolbarComboBox
    Private _lblManualInsertLengthValue As MiniToolbarControl
    Private _comboBoxManualInsertLengthValue As MiniToolbarComboBox

    ''' <summary>
    ''' METODA: UpdatePatternButtons shows either the label and dropdown or the four pattern
    ''' buttons, and only in the Wzorce and JoinMode modes.
    ''' </summary>
    Private _lblMethod As MiniToolbarControl
    Private _dropDownMethod As MiniToolbarDropdown
    Private _buttonWzor1 As MiniToolbarButton
    Private _buttonWzor2 As MiniToolbarButton
    Private _buttonWzor3 As MiniToolbarButton
    Private _buttonWzorSketch As MiniToolbarButton

    ''' <summary>
    ''' Two TYP labels share one row: _lblWzorceType shows only in Wzorce and _lblJoinModeType only
    ''' in JoinMode; the GWINT and POD ŚRUBĘ buttons serve both modes.
    ''' </summary>
    Private _lblWzorceType As MiniToolbarControl
    Private _lblJoinModeType As MiniToolbarControl
    Private _dropDownJoinType As MiniToolbarDropdown
    Private _buttonWzGwint As MiniToolbarButton
    Private _buttonWzPodSrube As MiniToolbarButton
    Private _buttonWzPrzelot As MiniToolbarButton
    Private _buttonWzWkret As MiniToolbarButton
    Private _lblJoinModeFit As MiniToolbarControl
    Private _buttonWzGwintFit As MiniToolbarButton
    Private _buttonWzPodSrubeFit As MiniToolbarButton
    Private _buttonWzPrzelotFit As MiniToolbarButton

    ''' <summary>
    ''' Controls of the Otwor and Fasolka modes; their values go straight into the RH_* settings in
    ''' SaveSettings.
    ''' </summary>
    Private _checkboxThroughHoles As MiniToolbarCheckBox
    Private _comboBoxGniazdo As MiniToolbarComboBox
    Private _checkboxOtwInsertFasteners As MiniToolbarCheckBox
    Private _checkboxMakeThreadFromRanges As MiniToolbarCheckBox
    Private _checkboxKlucz As MiniToolbarCheckBox
    Private _comboBoxSlotWidth As MiniToolbarComboBox
    Private _valueEditorCustomWidth As MiniToolbarValueEditor
    Private _checkboxFasolkaInsertFasteners As MiniToolbarCheckBox

    ''' <summary>
    ''' Section labels with their settings; each label's visibility follows its section's controls
    ''' in UpdateWzJoinSectionLabelsVisibility.
    ''' </summary>
    Private _lblCommonSettings As MiniToolbarControl
    Private _checkboxWzFitMounting As MiniToolbarCheckBox
    Private _checkboxJoinMultiThrough As MiniToolbarCheckBox
    Private _checkboxProjectionInsertFork As MiniToolbarCheckBox
    Private _lblScrewSettings As MiniToolbarControl
    Private _comboBoxWzScrewSize As MiniToolbarComboBox
    Private _comboBoxWzFitScrewSize As MiniToolbarComboBox
    Private _lblPrimaryFitSettings As MiniToolbarControl
    Private _comboBoxWzPrimaryFit As MiniToolbarComboBox
    Private _veJoinMinCounterboreDepth As MiniToolbarValueEditor
    Private _lblDowelSettings As MiniToolbarControl
    Private _checkboxWzDowels As MiniToolbarCheckBox
    Private _comboBoxWzDowelMode As MiniToolbarComboBox
    Private _lblGeometrySettings As MiniToolbarControl
    Private _lblWzHoleCount As MiniToolbarControl
    Private _comboBoxWzHoleCount As MiniToolbarComboBox
    Private _checkboxWzAutoPitch As MiniToolbarCheckBox
    Private _veWzPitch1 As MiniToolbarValueEditor
    Private _veWzPitch2 As MiniToolbarValueEditor
    Private _veWzPitch3 As MiniToolbarValueEditor
    Private _veWzOffset As MiniToolbarValueEditor

    ''' <summary>
    ''' For each dropdown, the list items AddDropdown created, in order, so SelectDropdownItem can
    ''' find an item by its text and select it.
    ''' </summary>
    Private ReadOnly _dropDownItems As New Dictionary(Of MiniToolbarDropdown, List(Of MiniToolbarListItem))()
#End Region

#Region "Events and state read by ThisRule_ROBOHOLE"

    ''' <summary>
    ''' Raised after the user changes a setting of the toolbar.
    ''' </summary>
    Public Event ToolbarChanged As EventHandler

    ''' <summary>
    ''' Raised when the user closes the toolbar (Cancel); the rule then ends its session and calls
    ''' CloseToolbar.
    ''' </summary>
    Public Event RequestClose As EventHandler

    ''' <summary>
    ''' Set by the rule while it runs an operation: the toolbar then ignores its controls.
    ''' </summary>
    Public Property IsInputLocked As Boolean

    Public ReadOnly Property ActiveMode As RoboHoleMode
        Get
            Return _activeMode
        End Get
    End Property

    Public ReadOnly Property SelectedManualInsertMode As RoboManualInsertMode
        Get
            Return _selectedManualInsertMode
        End Get
    End Property

    ''' <summary>
    ''' In Wzorce this is derived from the fastener family, so it can only be Gwint or PodSrube
    ''' there; Unknown is reported as Gwint.
    ''' </summary>
    Public ReadOnly Property SelectedConnectionKind As RoboJoinConnectionKind
        Get
            Return ResolveToolbarConnectionKind()
        End Get
    End Property

    ''' <summary>
    ''' PRZEJŚCIOWY as the mode shows it: RH_WzThrough in RZUTY with WSTAW NORMALIA and in
    ''' POŁĄCZENIE, RH_ThroughHoles otherwise.
    ''' </summary>
    Public ReadOnly Property ThroughHoles As Boolean
        Get
            If UsesWzHoleControls() Then Return WzThrough
            ' A missing checkbox reads as not through.
            Return _checkboxThroughHoles IsNot Nothing AndAlso CBool(_checkboxThroughHoles.Checked)
        End Get
    End Property

    ''' <summary>
    ''' The socket as the mode shows it: RH_WzGniazdo (BRAK where REGULACJA forces it) in RZUTY
    ''' with WSTAW NORMALIA and in POŁĄCZENIE, RH_Gniazdo otherwise.
    ''' </summary>
    Public ReadOnly Property SelectedGniazdo As String
        Get
            If UsesWzHoleControls() Then Return WzGniazdoText
            Return SafeSelectedComboText(_comboBoxGniazdo)
        End Get
    End Property

    Private Function UsesWzHoleControls() As Boolean
        ' True in POŁĄCZENIE, and in OTWORY RZUTY only while its WSTAW NORMALIA box is ticked.
        Return _activeMode = RoboHoleMode.JoinMode OrElse IsProjectionInsertModeActive()
    End Function

    Public ReadOnly Property UseProjectionInsertFasteners As Boolean
        Get
            Return IsProjectionInsertModeActive()
        End Get
    End Property

    Public ReadOnly Property UseSlotInsertFasteners As Boolean
        Get
            Return IsSlotInsertModeActive()
        End Get
    End Property

    Public ReadOnly Property ProjectionInsertForkModeRequested As Boolean
        Get
            ' A box that is hidden but still ticked reads as False, so a choice left over from
            ' another connection kind has no effect.
            Return IsVisibleCheckbox(_checkboxProjectionInsertFork) AndAlso CBool(_checkboxProjectionInsertFork.Checked)
        End Get
    End Property

    ''' <summary>
    ''' WIELE PRZELOTÓW as shown (PRZELOT and PRZELOT FIT): more parts are picked, one screw goes
    ''' through them all.
    ''' </summary>
    Public ReadOnly Property JoinAllowMultiThrough As Boolean
        Get
            Return IsVisibleCheckbox(_checkboxJoinMultiThrough) AndAlso CBool(_checkboxJoinMultiThrough.Checked)
        End Get
    End Property

    ''' <summary>
    ''' CBORE MIN in mm (the editor holds database units, cm).
    ''' </summary>
    Public ReadOnly Property JoinMinimumCounterboreDepthMm As Double
        Get
            ' Gives 0 when the editor is missing or its value cannot be read; otherwise the cm
            ' value times ten, e.g. 0.25 cm gives 2.5 mm.
            If _veJoinMinCounterboreDepth Is Nothing Then Return 0.0
            Try
                Return CDbl(_veJoinMinCounterboreDepth.Value) * 10.0
            Catch
                Return 0.0
            End Try
        End Get
    End Property

    Private Function SelectedBindingText(cb As MiniToolbarComboBox) As String
        ' BRAK in any case or spacing ("Brak", "B RAK") comes back as an empty string, meaning no
        ' binding; any other text is returned unchanged.
        Dim text = SafeSelectedComboText(cb)
        Return If(Normalize(text) = "BRAK", "", text)
    End Function

    Public ReadOnly Property SelectedJoinScrewBindingDisplayName As String
        Get
            Return SelectedBindingText(_comboBoxJoinScrewBinding)
        End Get
    End Property

    Public ReadOnly Property SelectedJoinCountersunkScrewBindingDisplayName As String
        Get
            Return SelectedBindingText(_comboBoxJoinCountersunkScrewBinding)
        End Get
    End Property

    ''' <summary>
    ''' None while KOŁKI is shown and off (its combo hidden, UpdateJoinBindingControlsVisibility).
    ''' </summary>
    Public ReadOnly Property SelectedJoinDowelBindingDisplayName As String
        Get
            ' A KOŁKI box that is hidden does not block the dowel binding; only a visible,
            ' unticked box does.
            If IsVisibleCheckbox(_checkboxWzDowels) AndAlso Not WzUseDowels Then Return ""
            Return SelectedBindingText(_comboBoxJoinDowelBinding)
        End Get
    End Property

    Public ReadOnly Property SelectedJoinHeadWasherBindingDisplayName As String
        Get
            Return SelectedBindingText(_comboBoxJoinHeadWasherBinding)
        End Get
    End Property

    Public ReadOnly Property SelectedJoinNutBindingDisplayName As String
        Get
            Return SelectedBindingText(_comboBoxJoinNutBinding)
        End Get
    End Property

    Public ReadOnly Property SelectedJoinInsertBindingDisplayName As String
        Get
            Return SelectedBindingText(_comboBoxJoinInsertBinding)
        End Get
    End Property

    ' ---- "Wz" values: the pattern and join settings (WzSettingsHelper reads them) ----

    Public ReadOnly Property WzFastenerFamily As RoboHoleFastenerFamily
        Get
            ' Wzorce keeps its own family; elsewhere Gwint, GwintFit and Wkret map to Gwint, and
            ' every other kind (PodSrube, Przelot and the other FIT kinds) maps to PodSrube.
            If _activeMode = RoboHoleMode.Wzorce Then Return _selectedFastenerFamily
            Select Case ResolveToolbarConnectionKind()
                Case RoboJoinConnectionKind.Gwint, RoboJoinConnectionKind.GwintFit, RoboJoinConnectionKind.Wkret
                    Return RoboHoleFastenerFamily.Gwint
                Case Else
                    Return RoboHoleFastenerFamily.PodSrube
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The screw size of the current connection: the fitted screw's size for the FIT kinds
    ''' (Ø8 gives M8), the plain screw size otherwise.
    ''' </summary>
    Public ReadOnly Property WzEffectiveScrewSizeText As String
        Get
            ' Only PodSrubeFit, GwintFit and PrzelotFit read the Ø combo; the other kinds read the
            ' M size combo, whichever of the two is visible.
            If UsesFittedScrewBinding(ResolveToolbarConnectionKind()) Then
                Return NormalizeFitScrewSizeForLegacyPipeline(SafeSelectedComboText(_comboBoxWzFitScrewSize))
            End If
            Return SafeSelectedComboText(_comboBoxWzScrewSize)
        End Get
    End Property

    Public ReadOnly Property WzDowelSizeText As String
        Get
            Return SafeSelectedComboText(_comboBoxWzDowelSize)
        End Get
    End Property

    Public ReadOnly Property WzGniazdoText As String
        Get
            Return SafeSelectedComboText(_comboBoxWzGniazdo)
        End Get
    End Property

    Public ReadOnly Property WzPrimaryFitText As String
        Get
            Return SafeSelectedComboText(_comboBoxWzPrimaryFit)
        End Get
    End Property

    Public ReadOnly Property WzThrough As Boolean
        Get
            Return _checkboxWzThrough IsNot Nothing AndAlso CBool(_checkboxWzThrough.Checked)
        End Get
    End Property

    Public ReadOnly Property WzUseDowels As Boolean
        Get
            Return _checkboxWzDowels IsNot Nothing AndAlso CBool(_checkboxWzDowels.Checked)
        End Get
    End Property

    Private ReadOnly Property WzUseThreadInsert As Boolean
        Get
            Return _checkboxWzThreadInsert IsNot Nothing AndAlso CBool(_checkboxWzThreadInsert.Checked)
        End Get
    End Property

    Private ReadOnly Property WzUseRegulation As Boolean
        Get
            Return _checkboxWzRegulation IsNot Nothing AndAlso CBool(_checkboxWzRegulation.Checked)
        End Get
    End Property

    ''' <summary>
    ''' The selected hole count as shown (1-4 without dowels, 3-6 with them).
    ''' </summary>
    Public ReadOnly Property WzHoleCount As Integer
        Get
            Dim n As Integer
            ' The shown text is parsed. When nothing parses (empty or non-numeric text), the top
            ' of the range is used: 6 with dowels ticked, 4 without.
            If Integer.TryParse(SafeSelectedComboText(_comboBoxWzHoleCount), n) Then Return n
            Return If(WzUseDowels, 6, 4)
        End Get
    End Property

    ''' <summary>
    ''' Reads the expression as typed (e.g. "12 mm"), not the evaluated value, so settings keep the
    ''' user's units; gives "" when the editor is missing or the read fails.
    ''' </summary>
    Private Shared Function EditorExpression(ve As MiniToolbarValueEditor) As String
        If ve Is Nothing Then Return ""
        Try
            Return CStr(ve.Expression)
        Catch
            Return ""
        End Try
    End Function

    Public ReadOnly Property WzPitch1Expr As String
        Get
            Return EditorExpression(_veWzPitch1)
        End Get
    End Property

    Public ReadOnly Property WzPitch2Expr As String
        Get
            Return EditorExpression(_veWzPitch2)
        End Get
    End Property

    Public ReadOnly Property WzPitch3Expr As String
        Get
            Return EditorExpression(_veWzPitch3)
        End Get
    End Property

    Public ReadOnly Property WzOffsetExpr As String
        Get
            Return EditorExpression(_veWzOffset)
        End Get
    End Property

    Public ReadOnly Property WzTapDepthExpr As String
        Get
            Return EditorExpression(_veWzTapDepth)
        End Get
    End Property

    Public ReadOnly Property WzDowelDepthExpr As String
        Get
            Return EditorExpression(_veWzDowelDepth)
        End Get
    End Property

    Public ReadOnly Property WzDowelMode As RoboHoleDowelMode
        Get
            ' A failed read leaves 0, and any index outside 1-3 becomes 1. The 1-based index is
            ' cast straight to the enum, so the combo's item order in BuildControls must follow
            ' the enum's values.
            Dim i As Integer = 0
            Try
                i = CInt(_comboBoxWzDowelMode.SelectedIndex)
            Catch
            End Try
            If i < 1 OrElse i > 3 Then i = 1
            Return CType(i, RoboHoleDowelMode)
        End Get
    End Property

    Private ReadOnly Property FasolkaKlucz As Boolean
        Get
            Return _checkboxKlucz IsNot Nothing AndAlso CBool(_checkboxKlucz.Checked)
        End Get
    End Property

#End Region

#Region "Construction, settings, closing"

    ''' <summary>
    ''' Runs settings, toolbar creation, controls and binding data in that order, and shows the
    ''' toolbar only once all of them are in place.
    ''' </summary>
    Public Sub New(inventor As Inventor.Application)
        _inventor = inventor
        _joinBindingOptions = New List(Of JoinToolbarBindingOption)()
        ' Binding dictionaries are keyed case-insensitively, so setting or bucket names that
        ' differ only in case share one entry.
        _bindingSelectionsV2 = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        _pendingProgrammaticBindingSelections = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        _joinScrewBindingMemory = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' While set, RaiseChanged and every control handler do nothing, so filling and selecting
        ' controls here neither raises ToolbarChanged nor runs selection logic.
        _isInitializing = True
        Try
            ' Must precede BuildControls: the initial thread-insert and regulation boxes use
            ' setting names that depend on the loaded mode and connection kind.
            LoadModeSettings()
            ' Every Add* helper adds to _toolBar.Controls, so the toolbar has to exist before
            ' BuildControls.
            _toolBar = _inventor.CommandManager.CreateMiniToolbar()
            _toolBar.ShowOK = False
            _toolBar.ShowApply = False
            _toolBar.ShowCancel = True
            ' Cancel only raises RequestClose; removing the toolbar is left to CloseToolbar, which
            ' the rule calls.
            AddHandler _toolBar.OnCancel, AddressOf OnToolbarCancel
            BuildControls()
            ' The binding combos are created at the end of BuildControls, so their real items can
            ' be filled only after it; True selects each bucket's stored choice.
            LoadJoinBindingOptionsFromSettings()
            RefreshJoinBindingCombos(True)
            PopulateJoinSpacerMaterialCombo()
        Finally
            ' Cleared in Finally so an exception while building cannot leave every later event
            ' ignored.
            _isInitializing = False
        End Try
        ' Runs after the flag is cleared; if building threw, the exception propagates and the
        ' toolbar is never shown.
        SetControlsVisibility()
        _toolBar.Visible = True
    End Sub

    Private Sub LoadModeSettings()
        With My.Settings
            ' Each stored integer is checked with Enum.IsDefined before the cast, e.g. a stored
            ' RH_Mode of 99 falls back to Otwor.
            _activeMode = If([Enum].IsDefined(GetType(RoboHoleMode), .RH_Mode), CType(.RH_Mode, RoboHoleMode), RoboHoleMode.Otwor)
            _selectedPattern = If([Enum].IsDefined(GetType(RoboHolePattern), .RH_Wz_Pattern), CType(.RH_Wz_Pattern, RoboHolePattern), RoboHolePattern.Wzor1)
            _selectedFastenerFamily = If([Enum].IsDefined(GetType(RoboHoleFastenerFamily), .RH_Wz_FastenerFamily), CType(.RH_Wz_FastenerFamily, RoboHoleFastenerFamily), RoboHoleFastenerFamily.Gwint)
            _selectedJoinConnectionKind = If([Enum].IsDefined(GetType(RoboJoinConnectionKind), .RH_Join_ConnectionKind), CType(.RH_Join_ConnectionKind, RoboJoinConnectionKind), RoboJoinConnectionKind.Gwint)
            ' Unknown is a defined value, so it passes the IsDefined check and has to be replaced
            ' with Gwint separately.
            If _selectedJoinConnectionKind = RoboJoinConnectionKind.Unknown Then _selectedJoinConnectionKind = RoboJoinConnectionKind.Gwint
            Dim manualMode As RoboManualInsertMode
            ' Stored as a name. Enum.TryParse also accepts numeric text such as "42" and returns
            ' an undefined value, which the IsDefined check then rejects, giving AutoScrews.
            _selectedManualInsertMode = If([Enum].TryParse(.RH_ManualInsert_Mode, manualMode) AndAlso [Enum].IsDefined(GetType(RoboManualInsertMode), manualMode),
                                          manualMode, RoboManualInsertMode.AutoScrews)
        End With
    End Sub

    ''' <summary>
    ''' Stores the toolbar's choices in the RH_* settings, so the next session starts with them.
    ''' </summary>
    Private Sub SaveSettings()
        ' One Try covers everything, so the first failing read ends the save and the settings
        ' already assigned are not written by .Save().
        Try
            With My.Settings
                .RH_Mode = CInt(_activeMode)
                .RH_Wz_Pattern = CInt(_selectedPattern)
                .RH_Wz_FastenerFamily = CInt(_selectedFastenerFamily)
                .RH_Join_ConnectionKind = CInt(_selectedJoinConnectionKind)
                ' Saved by name, matching the TryParse in LoadModeSettings.
                .RH_ManualInsert_Mode = _selectedManualInsertMode.ToString()
                If _checkboxThroughHoles IsNot Nothing Then .RH_ThroughHoles = CBool(_checkboxThroughHoles.Checked)
                If _comboBoxGniazdo IsNot Nothing Then .RH_Gniazdo = SafeSelectedComboText(_comboBoxGniazdo)
                If _comboBoxFasolka IsNot Nothing Then .RH_Fasolka = SafeSelectedComboText(_comboBoxFasolka)
                If _comboBoxSlotWidth IsNot Nothing Then .RH_SlotWidthText = SafeSelectedComboText(_comboBoxSlotWidth)
                ' The editor holds cm while the setting holds mm, e.g. 1.2 cm is stored as 12;
                ' BuildControls turns it back into "12 mm" with FormatMm.
                If _valueEditorCustomWidth IsNot Nothing Then .RH_SlotWidthValue = CDbl(_valueEditorCustomWidth.Value) * 10.0
                If _checkboxKlucz IsNot Nothing Then .RH_FasolkaKlucz = FasolkaKlucz
                If _checkboxMakeThreadFromRanges IsNot Nothing Then .RH_MakeThreadFromRanges = CBool(_checkboxMakeThreadFromRanges.Checked)
                ' Stored as "1"/"0" text; BuildControls compares with "1", so any other value
                ' reads as unticked.
                If _checkboxOtwInsertFasteners IsNot Nothing Then .RH_Otw_InsertFasteners = If(CBool(_checkboxOtwInsertFasteners.Checked), "1", "0")
                If _checkboxFasolkaInsertFasteners IsNot Nothing Then .RH_Fasolka_InsertFasteners = If(CBool(_checkboxFasolkaInsertFasteners.Checked), "1", "0")
                .RH_Wz_Through = WzThrough
                .RH_Wz_UseDowels = WzUseDowels
                .RH_Wz_ScrewSize = SafeSelectedComboText(_comboBoxWzScrewSize)
                .RH_Wz_FitScrewSize = SafeSelectedComboText(_comboBoxWzFitScrewSize)
                .RH_Wz_DowelSize = WzDowelSizeText
                .RH_Wz_Gniazdo = WzGniazdoText
                .RH_Wz_PrimaryFit = WzPrimaryFitText
                ' Stores the shown count, or the 4/6 fallback when the combo is empty.
                .RH_Wz_HoleCount = WzHoleCount
                .RH_Wz_DowelMode = CInt(WzDowelMode)
                If _checkboxWzAutoPitch IsNot Nothing Then .RH_Wz_AutoPitch = CBool(_checkboxWzAutoPitch.Checked)
                If _checkboxWzFitMounting IsNot Nothing Then .RH_Wz_FitMounting = CBool(_checkboxWzFitMounting.Checked)
                .RH_Wz_Pitch1 = WzPitch1Expr
                .RH_Wz_Pitch2 = WzPitch2Expr
                .RH_Wz_Pitch3 = WzPitch3Expr
                .RH_Wz_Offset = WzOffsetExpr
                .RH_Wz_TapDepth = WzTapDepthExpr
                .RH_Wz_DowelDepth = WzDowelDepthExpr
                .RH_Join_MinCounterboreDepth = EditorExpression(_veJoinMinCounterboreDepth)
                ' These setting names depend on the current connection kind, so each kind keeps
                ' its own WKŁADKA and REGULACJA state.
                SetOptionalSettingString(GetCurrentJoinUseThreadInsertSettingName(), If(WzUseThreadInsert, "1", "0"))
                SetOptionalSettingString(GetCurrentJoinUseRegulationSettingName(), If(WzUseRegulation, "1", "0"))
                If _comboBoxJoinSpacerMaterial IsNot Nothing Then SetOptionalSettingString(GetCurrentJoinSpacerMaterialSettingName(), SafeSelectedComboText(_comboBoxJoinSpacerMaterial))
                .Save()
            End With
        Catch
        End Try
    End Sub

    Private Sub OnToolbarCancel()
        ' Only raises RequestClose; the toolbar stays until the rule calls CloseToolbar.
        RaiseEvent RequestClose(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Saves the choices and removes the toolbar; _toolBar is Nothing afterwards.
    ''' </summary>
    Public Sub CloseToolbar()
        ' A second call returns at once, because the first one sets _toolBar to Nothing.
        If _toolBar Is Nothing Then Exit Sub
        ' Committed first, while the combos and the current mode still describe the visible
        ' selection.
        CommitVisibleBindingSelections()
        ' Set before saving and deleting, so no change event reaches the rule while the toolbar
        ' goes away.
        _isClosing = True
        SaveSettings()
        Try
            RemoveHandler _toolBar.OnCancel, AddressOf OnToolbarCancel
            _toolBar.Visible = False
            ' Errors in removing the toolbar are ignored; _toolBar is cleared regardless, which
            ' ends the rule's pick loops.
            _toolBar.Delete()
        Catch
        End Try
        _toolBar = Nothing
    End Sub

    Private Sub RaiseChanged()
        ' No ToolbarChanged while controls are built or the toolbar is closing.
        If _isInitializing OrElse _isClosing Then Exit Sub
        RaiseEvent ToolbarChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Control events are ignored while the toolbar builds, closes, updates itself or the rule
    ''' has locked it.
    ''' </summary>
    Private Function IgnoreControlEvent() As Boolean
        Return _isInitializing OrElse _isClosing OrElse _isUiUpdating OrElse IsInputLocked
    End Function

#End Region

#Region "Building the controls"

    Private Function AddButton(name As String, text As String, tip As String, onClick As Action) As MiniToolbarButton
        ' The click action runs only when IgnoreControlEvent allows it; refreshing visibility and
        ' raising the change are left to the action (SetActiveMode, SetPattern and the like).
        Dim b As MiniToolbarButton = _toolBar.Controls.AddButton(name, text, tip)
        AddHandler b.OnClick, Sub()
                                  If IgnoreControlEvent() Then Exit Sub
                                  onClick()
                              End Sub
        Return b
    End Function

    ''' <summary>
    ''' On a click the order is: the control's own action, then SetControlsVisibility, then
    ''' ToolbarChanged, so listeners see the refreshed layout, e.g. WzThrough already forced on for
    ''' a non-thread kind.
    ''' </summary>
    Private Function AddCheck(name As String, text As String, tip As String, isChecked As Boolean, Optional onChange As Action = Nothing) As MiniToolbarCheckBox
        Dim c As MiniToolbarCheckBox = _toolBar.Controls.AddCheckBox(name, text, tip, isChecked)
        AddHandler c.OnClick, Sub()
                                  If IgnoreControlEvent() Then Exit Sub
                                  If onChange IsNot Nothing Then onChange()
                                  SetControlsVisibility()
                                  RaiseChanged()
                              End Sub
        Return c
    End Function

    ''' <summary>
    ''' The initial selection is chosen by normalized text, falling back to the first item, e.g. an
    ''' empty stored value selects item 1.
    ''' </summary>
    Private Function AddCombo(name As String, tip As String, items As IEnumerable(Of String), selected As String, Optional onSelect As Action(Of MiniToolbarComboBox) = Nothing) As MiniToolbarComboBox
        Dim cb As MiniToolbarComboBox = _toolBar.Controls.AddComboBox(name, False, True, 0)
        For Each itemText In items
            cb.AddItem(itemText, tip, "")
        Next
        SelectComboByText(cb, selected, 1)
        AddHandler cb.OnSelect, Sub(item As MiniToolbarListItem)
                                    If IgnoreControlEvent() Then Exit Sub
                                    ' The handler gets the combo itself, not the list item, so it
                                    ' can read the selected text through the combo.
                                    If onSelect IsNot Nothing Then onSelect(cb)
                                    SetControlsVisibility()
                                    RaiseChanged()
                                End Sub
        Return cb
    End Function

    Private Function AddDropdown(name As String, items As IEnumerable(Of String), tip As String, onSelect As Action(Of String)) As MiniToolbarDropdown
        ' Items are recorded in _dropDownItems so they can be reselected by text later. The
        ' wrapper calls neither SetControlsVisibility nor RaiseChanged; the onSelect action gets
        ' the item's text and must do any refresh itself.
        Dim dd As MiniToolbarDropdown = _toolBar.Controls.AddDropdown(name, False, True, True, False)
        Dim added As New List(Of MiniToolbarListItem)()
        For Each itemText In items
            added.Add(dd.AddItem(itemText, tip))
        Next
        _dropDownItems(dd) = added
        AddHandler dd.OnSelect, Sub(item As MiniToolbarListItem)
                                    If IgnoreControlEvent() OrElse item Is Nothing Then Exit Sub
                                    onSelect(CStr(item.Text))
                                End Sub
        Return dd
    End Function

    ''' <summary>
    ''' Length editor; a blank stored expression starts as "0 mm". A change only raises
    ''' ToolbarChanged and leaves visibility as it is.
    ''' </summary>
    Private Function AddEditor(name As String, tip As String, expression As String, label As String) As MiniToolbarValueEditor
        Dim ve As MiniToolbarValueEditor = _toolBar.Controls.AddValueEditor(name, tip, ValueUnitsTypeEnum.kLengthUnits, If(String.IsNullOrWhiteSpace(expression), "0 mm", expression), label)
        AddHandler ve.OnChange, Sub()
                                    If IgnoreControlEvent() Then Exit Sub
                                    RaiseChanged()
                                End Sub
        Return ve
    End Function

    ''' <summary>
    ''' lbl is ByRef so the caller's label field is set. The combo starts with only BRAK; the
    ''' binding names are filled in later by the Refresh*BindingCombos methods.
    ''' </summary>
    Private Function AddBindingCombo(name As String, label As String, ByRef lbl As MiniToolbarControl, role As RoboToolbarBindingRole) As MiniToolbarComboBox
        lbl = _toolBar.Controls.AddLabel(name & "Label", label, label)
        Return AddCombo(name, label, {"BRAK"}, "BRAK",
                        Sub(cb)
                            ' Checked first, so selections the toolbar makes itself are not saved
                            ' back as user choices.
                            If ShouldSuppressJoinBindingOnSelect(cb) Then Exit Sub
                            ' In WSTAW NORMALIA every manual binding is saved together and the
                            ' size list is rebuilt for the new binding.
                            If _activeMode = RoboHoleMode.Insert Then
                                SaveManualInsertBindingSelections(True)
                                RefreshManualInsertPrimaryValues()
                            ElseIf role = RoboToolbarBindingRole.Screw Then
                                ' The join screw binding has its own per-bucket memory; every
                                ' other role goes through SaveBindingSettingIfVisible with its
                                ' role's setting and pending names, with the flag set only for
                                ' Nut, HeadWasher and NutWasher.
                                SaveCurrentVisibleJoinScrewBindingToCurrentBucket()
                            Else
                                SaveBindingSettingIfVisible(cb, BindingSettingName(role), PendingBindingName(role),
                                                            role = RoboToolbarBindingRole.Nut OrElse role = RoboToolbarBindingRole.HeadWasher OrElse role = RoboToolbarBindingRole.NutWasher,
                                                            role, True)
                            End If
                        End Sub)
    End Function

    ''' <summary>
    ''' MANUAL's ROZMIAR: the bound family's primary values as ThisRule_ROBOHOLE reads them (the
    ''' length source asked for no size), the screw sizes with none; then DŁUGOŚĆ for the size shown.
    ''' </summary>
    Private Sub RefreshManualInsertPrimaryValues()
        ' Sizes come from the length source called with Nothing as the size; with no source or an
        ' empty answer, the M sizes are used instead. The shown size is kept when it is still
        ' listed, otherwise the first item is selected.
        Dim sizes = If(_manualInsertLengthsOf Is Nothing, New String() {}, _manualInsertLengthsOf(SelectedManualInsertBindingDisplayName, Nothing).ToArray())
        FillCombo(_comboBoxManualInsertPrimaryValue, If(sizes.Length > 0, sizes, ScrewSizes), SafeSelectedComboText(_comboBoxManualInsertPrimaryValue), "Rozmiar z katalogu")
        ' Lengths depend on the size, so they are rebuilt after every size refresh.
        RefreshManualInsertLengthValues()
    End Sub

    ''' <summary>
    ''' Maps a binding role to the setting name of the current bucket; Screw and NoneRole both fall
    ''' to Case Else, the screw binding setting.
    ''' </summary>
    Private Function BindingSettingName(role As RoboToolbarBindingRole) As String
        Select Case role
            Case RoboToolbarBindingRole.CountersunkScrew : Return GetCurrentJoinCountersunkScrewBindingSettingName()
            Case RoboToolbarBindingRole.Insert : Return GetCurrentJoinInsertBindingSettingName()
            Case RoboToolbarBindingRole.Dowel : Return GetCurrentJoinDowelBindingSettingName()
            Case RoboToolbarBindingRole.Nut : Return GetCurrentJoinNutBindingSettingName()
            Case RoboToolbarBindingRole.HeadWasher : Return GetCurrentJoinHeadWasherBindingSettingName()
            Case RoboToolbarBindingRole.NutWasher : Return GetCurrentJoinNutWasherBindingSettingName()
            Case Else : Return GetCurrentJoinScrewBindingSettingName()
        End Select
    End Function

    ''' <summary>
    ''' Same mapping for the pending display names; Screw and NoneRole again share the screw entry.
    ''' </summary>
    Private Function PendingBindingName(role As RoboToolbarBindingRole) As String
        Select Case role
            Case RoboToolbarBindingRole.CountersunkScrew : Return _pendingJoinCountersunkScrewBindingDisplayName
            Case RoboToolbarBindingRole.Insert : Return _pendingJoinInsertBindingDisplayName
            Case RoboToolbarBindingRole.Dowel : Return _pendingJoinDowelBindingDisplayName
            Case RoboToolbarBindingRole.Nut : Return _pendingJoinNutBindingDisplayName
            Case RoboToolbarBindingRole.HeadWasher : Return _pendingJoinHeadWasherBindingDisplayName
            Case RoboToolbarBindingRole.NutWasher : Return _pendingJoinNutWasherBindingDisplayName
            Case Else : Return _pendingJoinScrewBindingDisplayName
        End Select
    End Function

    ''' <summary>
    ''' Fixed item lists. CounterboreTypes starts with BRAK, the first-item fallback for socket
    ''' combos.
    ''' </summary>
    Private Shared ReadOnly ScrewSizes As String() = {"M3", "M4", "M5", "M6", "M8", "M10", "M12", "M16"}
    Private Shared ReadOnly FitScrewSizes As String() = {"Ø6", "Ø8", "Ø10", "Ø12", "Ø16"}
    Private Shared ReadOnly DowelSizes As String() = {"Ø3 H7", "Ø4 H7", "Ø5 H7", "Ø6 H7", "Ø8 H7", "Ø10 H7", "Ø12 H7"}
    Private Shared ReadOnly CounterboreTypes As String() = {"BRAK", "IMBUS", "STOŻEK"}
    Private Shared ReadOnly SlotWidths As String() = {"6 mm", "8 mm", "10 mm", "12 mm", "16 mm", "20 mm", "INNA"}

    ''' <summary>
    ''' Controls appear in the order they are added, and AddNewLine starts a new row. Every control
    ''' is created whatever the mode; SetControlsVisibility later hides what the mode does not use.
    ''' </summary>
    Private Sub BuildControls()
        Dim s = My.Settings
        Dim modes = {RoboHoleMode.JoinMode, RoboHoleMode.Insert, RoboHoleMode.Wzorce, RoboHoleMode.Otwor, RoboHoleMode.Fasolka}

        ' Line 1: the main mode, as one dropdown (compact UI) or as buttons.
        _lblMainMode = _toolBar.Controls.AddLabel("RH_MainModeLabel", "TRYB", BuildMainModeTooltip())
        ' The captions come from RoboHoleModeMeta.Caption, the same texts SyncDropdownSelections
        ' searches for, so the lookup can find the current mode.
        _dropDownMainMode = AddDropdown("RH_MainMode", modes.Select(Function(m) RoboHoleModeMeta.Caption(m)), BuildMainModeTooltip(), AddressOf ApplyMainModeFromDropdownText)
        _sepMainModeAfterLabel = _toolBar.Controls.AddSeparator()
        _buttonJoinMode = AddButton("RH_JoinMode", RoboHoleModeMeta.Caption(RoboHoleMode.JoinMode), BuildMainModeTooltip(), Sub() SetActiveMode(RoboHoleMode.JoinMode))
        _sepMainModeAfterJoin = _toolBar.Controls.AddSeparator()
        _buttonInsert = AddButton("RH_Insert", RoboHoleModeMeta.Caption(RoboHoleMode.Insert), BuildMainModeTooltip(), Sub() SetActiveMode(RoboHoleMode.Insert))
        _sepMainModeAfterInsert = _toolBar.Controls.AddSeparator()
        _buttonWzorce = AddButton("RH_Wzorce", RoboHoleModeMeta.Caption(RoboHoleMode.Wzorce), BuildMainModeTooltip(), Sub() SetActiveMode(RoboHoleMode.Wzorce))
        _sepMainModeAfterWzorce = _toolBar.Controls.AddSeparator()
        _buttonOtwor = AddButton("RH_Otwor", RoboHoleModeMeta.Caption(RoboHoleMode.Otwor), BuildMainModeTooltip(), Sub() SetActiveMode(RoboHoleMode.Otwor))
        _sepMainModeAfterOtwor = _toolBar.Controls.AddSeparator()
        _buttonFasolka = AddButton("RH_Fasolka", RoboHoleModeMeta.Caption(RoboHoleMode.Fasolka), BuildMainModeTooltip(), Sub() SetActiveMode(RoboHoleMode.Fasolka))
        _toolBar.Controls.AddNewLine()

        ' Manual insert (WSTAW NORMALIA).
        Dim manualModes = {RoboManualInsertMode.AutoScrews, RoboManualInsertMode.FittedScrews, RoboManualInsertMode.Washers,
                           RoboManualInsertMode.Nuts, RoboManualInsertMode.ThreadInserts, RoboManualInsertMode.Manual}
        _lblManualInsertMode = _toolBar.Controls.AddLabel("RH_ManualInsertModeLabel", "NORMALIA", "Rodzaj wstawianych normaliów")
        _dropDownManualInsertMode = AddDropdown("RH_ManualInsertMode", manualModes.Select(Function(m) RoboManualInsertModeMeta.Caption(m)), "Rodzaj wstawianych normaliów", AddressOf ApplyManualInsertModeFromDropdownText)
        ' NoneRole: in the Insert mode its selection saves the manual bindings and refreshes
        ' ROZMIAR.
        _comboBoxManualInsertBinding = AddBindingCombo("RH_ManualInsertBinding", "NORMALIA", _lblManualInsertBinding, RoboToolbarBindingRole.NoneRole)
        _lblManualInsertPrimaryValue = _toolBar.Controls.AddLabel("RH_ManualInsertPrimaryLabel", "ROZMIAR", "Rozmiar z katalogu")
        ' Defaults to M8 among the M sizes until RefreshManualInsertPrimaryValues replaces the
        ' items; picking a size refreshes the lengths.
        _comboBoxManualInsertPrimaryValue = AddCombo("RH_ManualInsertPrimary", "Rozmiar z katalogu", ScrewSizes, "M8", Sub(cb) RefreshManualInsertLengthValues())
        _lblManualInsertLengthValue = _toolBar.Controls.AddLabel("RH_ManualInsertLengthLabel", "DŁUGOŚĆ", "Długość z katalogu")
        ' Starts with only AUTO; catalogue lengths are added once a length source is set.
        _comboBoxManualInsertLengthValue = AddCombo("RH_ManualInsertLength", "Długość z katalogu", {"AUTO"}, "AUTO")

        ' Methods (OTWORY NOWE / POŁĄCZENIE).
        Dim patterns = {RoboHolePattern.Wzor1, RoboHolePattern.Wzor2, RoboHolePattern.Wzor3, RoboHolePattern.FromSketch}
        _lblMethod = _toolBar.Controls.AddLabel("RH_MethodLabel", "METODA", BuildMethodTooltip())
        _dropDownMethod = AddDropdown("RH_Method", patterns.Select(Function(p) RoboHolePatternMeta.Caption(p)), BuildMethodTooltip(), AddressOf ApplyMethodFromDropdownText)
        _buttonWzor1 = AddButton("RH_Wzor1", RoboHolePatternMeta.ButtonText(RoboHolePattern.Wzor1), RoboHolePatternMeta.ToolTip(RoboHolePattern.Wzor1), Sub() SetPattern(RoboHolePattern.Wzor1))
        _buttonWzor2 = AddButton("RH_Wzor2", RoboHolePatternMeta.ButtonText(RoboHolePattern.Wzor2), RoboHolePatternMeta.ToolTip(RoboHolePattern.Wzor2), Sub() SetPattern(RoboHolePattern.Wzor2))
        _buttonWzor3 = AddButton("RH_Wzor3", RoboHolePatternMeta.ButtonText(RoboHolePattern.Wzor3), RoboHolePatternMeta.ToolTip(RoboHolePattern.Wzor3), Sub() SetPattern(RoboHolePattern.Wzor3))
        _buttonWzorSketch = AddButton("RH_WzorSketch", RoboHolePatternMeta.ButtonText(RoboHolePattern.FromSketch), RoboHolePatternMeta.ToolTip(RoboHolePattern.FromSketch), Sub() SetPattern(RoboHolePattern.FromSketch))
        _toolBar.Controls.AddNewLine()

        ' Connection kinds.
        Dim kinds = {RoboJoinConnectionKind.Gwint, RoboJoinConnectionKind.PodSrube, RoboJoinConnectionKind.Przelot, RoboJoinConnectionKind.Wkret,
                     RoboJoinConnectionKind.GwintFit, RoboJoinConnectionKind.PodSrubeFit, RoboJoinConnectionKind.PrzelotFit}
        _lblWzorceType = _toolBar.Controls.AddLabel("RH_WzorceTypeLabel", "TYP", BuildWzorceTypeTooltip())
        _lblJoinModeType = _toolBar.Controls.AddLabel("RH_JoinTypeLabel", "TYP", BuildJoinModeTypeTooltip())
        _dropDownJoinType = AddDropdown("RH_JoinType", kinds.Select(Function(k) RoboJoinConnectionMeta.Caption(k)), BuildJoinModeTypeTooltip(), AddressOf ApplyJoinTypeFromDropdownText)
        ' In Wzorce the GWINT and POD ŚRUBĘ buttons change the fastener family, not the join kind
        ' (SetToolbarConnectionKind).
        _buttonWzGwint = AddButton("RH_WzGwint", RoboJoinConnectionMeta.Caption(RoboJoinConnectionKind.Gwint), BuildJoinModeTypeTooltip(), Sub() SetToolbarConnectionKind(RoboJoinConnectionKind.Gwint))
        _buttonWzPodSrube = AddButton("RH_WzPodSrube", RoboJoinConnectionMeta.Caption(RoboJoinConnectionKind.PodSrube), BuildJoinModeTypeTooltip(), Sub() SetToolbarConnectionKind(RoboJoinConnectionKind.PodSrube))
        _buttonWzPrzelot = AddButton("RH_WzPrzelot", RoboJoinConnectionMeta.Caption(RoboJoinConnectionKind.Przelot), BuildJoinModeTypeTooltip(), Sub() SetToolbarConnectionKind(RoboJoinConnectionKind.Przelot))
        _buttonWzWkret = AddButton("RH_WzWkret", RoboJoinConnectionMeta.Caption(RoboJoinConnectionKind.Wkret), BuildJoinModeTypeTooltip(), Sub() SetToolbarConnectionKind(RoboJoinConnectionKind.Wkret))
        _lblJoinModeFit = _toolBar.Controls.AddLabel("RH_JoinFitLabel", "FIT", BuildJoinModeTypeTooltip())
        _buttonWzGwintFit = AddButton("RH_WzGwintFit", RoboJoinConnectionMeta.Caption(RoboJoinConnectionKind.GwintFit), BuildJoinModeTypeTooltip(), Sub() SetToolbarConnectionKind(RoboJoinConnectionKind.GwintFit))
        _buttonWzPodSrubeFit = AddButton("RH_WzPodSrubeFit", RoboJoinConnectionMeta.Caption(RoboJoinConnectionKind.PodSrubeFit), BuildJoinModeTypeTooltip(), Sub() SetToolbarConnectionKind(RoboJoinConnectionKind.PodSrubeFit))
        _buttonWzPrzelotFit = AddButton("RH_WzPrzelotFit", RoboJoinConnectionMeta.Caption(RoboJoinConnectionKind.PrzelotFit), BuildJoinModeTypeTooltip(), Sub() SetToolbarConnectionKind(RoboJoinConnectionKind.PrzelotFit))
        _toolBar.Controls.AddNewLine()

        ' OTWORY RZUTY and FASOLKI/KLUCZE RZUTY.
        _checkboxThroughHoles = AddCheck("RH_ThroughHoles", "PRZEJŚCIOWY", "Otwory przelotowe", s.RH_ThroughHoles)
        _comboBoxGniazdo = AddCombo("RH_Gniazdo", "Rodzaj pogłębienia", CounterboreTypes, s.RH_Gniazdo)
        ' The setting is "1"/"0" text, not a Boolean, hence the comparison.
        _checkboxOtwInsertFasteners = AddCheck("RH_OtwInsertFasteners", "WSTAW NORMALIA", "Wstaw normalia w rzutowane otwory", s.RH_Otw_InsertFasteners = "1")
        _checkboxMakeThreadFromRanges = AddCheck("RH_MakeThreadFromRanges", "GWINT Z ZAKRESU", "Gwint dobierany z zakresu średnic", s.RH_MakeThreadFromRanges)
        _checkboxKlucz = AddCheck("RH_Klucz", "KLUCZ", "Otwór klucza zamiast fasolki", s.RH_FasolkaKlucz)
        _comboBoxFasolka = AddCombo("RH_FasolkaType", "Rodzaj pogłębienia fasolki", CounterboreTypes, s.RH_Fasolka)
        _comboBoxSlotWidth = AddCombo("RH_SlotWidth", "Szerokość fasolki", SlotWidths, s.RH_SlotWidthText)
        ' The setting holds mm; FormatMm gives an invariant "N mm" expression for the editor.
        _valueEditorCustomWidth = AddEditor("RH_SlotWidthValue", "Szerokość fasolki", FormatMm(s.RH_SlotWidthValue), "SZER.")
        _checkboxFasolkaInsertFasteners = AddCheck("RH_FasolkaInsertFasteners", "WSTAW NORMALIA", "Wstaw normalia w fasolki", s.RH_Fasolka_InsertFasteners = "1")
        _toolBar.Controls.AddNewLine()

        ' Common, screw, dowel and geometry settings.
        _lblCommonSettings = _toolBar.Controls.AddLabel("RH_CommonLabel", GearLabel("WSPÓLNE"), BuildCommonSettingsTooltip())
        _checkboxWzThrough = AddCheck("RH_WzThrough", "PRZEJŚCIOWY", "Otwór przelotowy", s.RH_Wz_Through)
        _checkboxWzFitMounting = AddCheck("RH_WzFitMounting", "MOCOWANIE", "Wariant mocujący śruby pasowanej", s.RH_Wz_FitMounting)
        ' WIELE PRZELOTÓW and WIDEŁKI always start unticked; SaveSettings does not store them.
        _checkboxJoinMultiThrough = AddCheck("RH_JoinMultiThrough", "WIELE PRZELOTÓW", "Połączenie przez kilka elementów", False)
        _checkboxProjectionInsertFork = AddCheck("RH_ProjectionInsertFork", "WIDEŁKI", "Nakrętka po drugiej stronie widełek", False)
        ' Creates the spacer material label and combo here, so they sit in the common section.
        _lblJoinSpacerMaterialHolder()
        _lblScrewSettings = _toolBar.Controls.AddLabel("RH_ScrewLabel", GearLabel("ŚRUBA"), BuildScrewSettingsTooltip())
        ' A new screw size makes AutoFillVisibleDepthEditors rerun, since depth editors follow the
        ' size.
        _comboBoxWzScrewSize = AddCombo("RH_WzScrewSize", "Rozmiar śruby", ScrewSizes, s.RH_Wz_ScrewSize, Sub(cb) AutoFillVisibleDepthEditors())
        _comboBoxWzFitScrewSize = AddCombo("RH_WzFitScrewSize", "Rozmiar śruby pasowanej", FitScrewSizes, s.RH_Wz_FitScrewSize, Sub(cb) AutoFillVisibleDepthEditors())
        _comboBoxWzGniazdo = AddCombo("RH_WzGniazdo", "Rodzaj pogłębienia", CounterboreTypes, s.RH_Wz_Gniazdo)
        _lblPrimaryFitSettings = _toolBar.Controls.AddLabel("RH_PrimaryFitLabel", "PASOWANIE", "Pasowanie otworu")
        _comboBoxWzPrimaryFit = AddCombo("RH_WzPrimaryFit", "Pasowanie otworu", PrimaryFits, s.RH_Wz_PrimaryFit)
        _veJoinMinCounterboreDepth = AddEditor("RH_JoinMinCbore", "Minimalna głębokość pogłębienia pasowanego", s.RH_Join_MinCounterboreDepth, "CBORE MIN")
        _veWzTapDepth = AddEditor("RH_WzTapDepth", "Głębokość gwintu", s.RH_Wz_TapDepth, "↓GWINT")
        ' The initial state is read from the setting name of the connection kind loaded by
        ' LoadModeSettings; "0" is assumed when the setting is blank or undefined.
        _checkboxWzThreadInsert = AddCheck("RH_WzThreadInsert", "WKŁADKA", "Wkładka gwintowana", GetOptionalSettingString(GetCurrentJoinUseThreadInsertSettingName(), "0") = "1")
        _checkboxWzRegulation = AddCheck("RH_WzRegulation", "REGULACJA", "Śruba z regulacją", GetOptionalSettingString(GetCurrentJoinUseRegulationSettingName(), "0") = "1")
        _lblDowelSettings = _toolBar.Controls.AddLabel("RH_DowelLabel", GearLabel("KOŁKI"), BuildDowelSettingsTooltip())
        ' Toggling dowels rebuilds the hole-count display, whose range differs with dowels.
        _checkboxWzDowels = AddCheck("RH_WzDowels", "KOŁKI", "Otwory pod kołki", s.RH_Wz_UseDowels, Sub() RefreshWzHoleCountComboDisplay(0))
        ' Starts with no text match (""), so AddCombo selects item 1; a stored mode of 1-3 then
        ' overrides that by index.
        _comboBoxWzDowelMode = AddCombo("RH_WzDowelMode", "Rozmieszczenie kołków",
                                        {RoboHoleDowelMode.LongSides, RoboHoleDowelMode.ShortSides, RoboHoleDowelMode.AllSides}.Select(Function(m) RoboHoleDowelModeMeta.Caption(m)), "")
        If s.RH_Wz_DowelMode >= 1 AndAlso s.RH_Wz_DowelMode <= 3 Then _comboBoxWzDowelMode.SelectedIndex = s.RH_Wz_DowelMode
        _comboBoxWzDowelSize = AddCombo("RH_WzDowelSize", "Rozmiar kołka", DowelSizes, s.RH_Wz_DowelSize, Sub(cb) AutoFillVisibleDepthEditors())
        _veWzDowelDepth = AddEditor("RH_WzDowelDepth", "Głębokość otworu pod kołek", s.RH_Wz_DowelDepth, "↓KOŁEK")
        _lblGeometrySettings = _toolBar.Controls.AddLabel("RH_GeometryLabel", GearLabel("GEOMETRIA"), BuildGeometrySettingsTooltip())
        _lblWzHoleCount = _toolBar.Controls.AddLabel("RH_WzHoleCountLabel", "ILOŚĆ", "Ilość otworów")
        ' The items here are replaced by RefreshWzHoleCountComboDisplay, which sets the list and
        ' selection from the stored canonical count.
        _comboBoxWzHoleCount = AddCombo("RH_WzHoleCount", "Ilość otworów", {"3", "4", "5", "6"}, "")
        RefreshWzHoleCountComboDisplay(GetWzHoleCountIndexFromCanonical(s.RH_Wz_HoleCount))
        _checkboxWzAutoPitch = AddCheck("RH_WzAutoPitch", "AUTO ROZSTAW", "Automatyczny rozstaw otworów", s.RH_Wz_AutoPitch)
        _veWzPitch1 = AddEditor("RH_WzPitch1", "Rozstaw 1", s.RH_Wz_Pitch1, "PITCH 1")
        _veWzPitch2 = AddEditor("RH_WzPitch2", "Rozstaw 2", s.RH_Wz_Pitch2, "PITCH 2")
        _veWzPitch3 = AddEditor("RH_WzPitch3", "Rozstaw 3", s.RH_Wz_Pitch3, "PITCH 3")
        _veWzOffset = AddEditor("RH_WzOffset", "Odsunięcie od krawędzi", s.RH_Wz_Offset, "OFFSET")
        _toolBar.Controls.AddNewLine()

        ' Fastener bindings.
        _comboBoxJoinScrewBinding = AddBindingCombo("RH_JoinScrewBinding", "ŚRUBA", _lblJoinScrewBinding, RoboToolbarBindingRole.Screw)
        _comboBoxJoinCountersunkScrewBinding = AddBindingCombo("RH_JoinCountersunkBinding", "ŚRUBA STOŻ.", _lblJoinCountersunkScrewBinding, RoboToolbarBindingRole.CountersunkScrew)
        _comboBoxJoinDowelBinding = AddBindingCombo("RH_JoinDowelBinding", "KOŁEK", _lblJoinDowelBinding, RoboToolbarBindingRole.Dowel)
        _comboBoxJoinInsertBinding = AddBindingCombo("RH_JoinInsertBinding", "WKŁADKA", _lblJoinInsertBinding, RoboToolbarBindingRole.Insert)
        _comboBoxJoinNutBinding = AddBindingCombo("RH_JoinNutBinding", "NAKRĘTKA", _lblJoinNutBinding, RoboToolbarBindingRole.Nut)
        _comboBoxJoinHeadWasherBinding = AddBindingCombo("RH_JoinHeadWasherBinding", "PODKŁ. ŁBA", _lblJoinHeadWasherBinding, RoboToolbarBindingRole.HeadWasher)
        _comboBoxJoinNutWasherBinding = AddBindingCombo("RH_JoinNutWasherBinding", "PODKŁ. NAKR.", _lblJoinNutWasherBinding, RoboToolbarBindingRole.NutWasher)
    End Sub

    ''' <summary>
    ''' The combo starts empty; PopulateJoinSpacerMaterialCombo fills it after building, in the
    ''' constructor.
    ''' </summary>
    Private Sub _lblJoinSpacerMaterialHolder()
        _lblJoinSpacerMaterial = _toolBar.Controls.AddLabel("RH_JoinSpacerMaterialLabel", "MATERIAŁ PODKŁADKI", BuildCommonSettingsTooltip())
        _comboBoxJoinSpacerMaterial = AddCombo("RH_JoinSpacerMaterial", "Materiał ROBOSPACER", New String() {}, "")
    End Sub

    Private Shared Function FormatMm(valueMm As Double) As String
        ' Up to three decimals, invariant culture: 12.5 gives "12.5 mm", 8 gives "8 mm", 0.12345
        ' gives "0.123 mm".
        Return valueMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " mm"
    End Function

#End Region

#Region "Mode, pattern and connection changes"

    Private Sub SetActiveMode(mode As RoboHoleMode)
        ' Committed before the mode changes, because the binding setting names depend on mode and
        ' connection kind.
        CommitVisibleBindingSelections()
        _activeMode = mode
        SetControlsVisibility()
        RaiseChanged()
    End Sub

    Private Sub SetPattern(pattern As RoboHolePattern)
        ' SetControlsVisibility runs after the pattern buttons are updated, since geometry and
        ' dowel controls depend on the pattern.
        _selectedPattern = pattern
        UpdatePatternButtons()
        SetControlsVisibility()
        RaiseChanged()
    End Sub

    ''' <summary>
    ''' In OTWORY NOWE only GWINT and POD ŚRUBĘ exist and choose the fastener family; elsewhere the
    ''' join connection kind is set.
    ''' </summary>
    Private Sub SetToolbarConnectionKind(kind As RoboJoinConnectionKind)
        ' Committed first, so the shown bindings are stored under the old kind's settings before
        ' the names switch.
        CommitVisibleBindingSelections()
        ' In Wzorce only Gwint and PodSrube change anything; other kinds leave the family as it
        ' was.
        If _activeMode = RoboHoleMode.Wzorce Then
            If kind = RoboJoinConnectionKind.Gwint Then _selectedFastenerFamily = RoboHoleFastenerFamily.Gwint
            If kind = RoboJoinConnectionKind.PodSrube Then _selectedFastenerFamily = RoboHoleFastenerFamily.PodSrube
        Else
            _selectedJoinConnectionKind = kind
        End If
        ' The fit list is refilled for each kind, keeping the current fit when it is still listed.
        PopulatePrimaryFitOptionsForCurrentConnectionKind()
        SetControlsVisibility()
        RaiseChanged()
    End Sub

    Private Function ResolveToolbarConnectionKind() As RoboJoinConnectionKind
        ' Wzorce ignores the stored join kind: PodSrube family gives PodSrube and anything else
        ' gives Gwint.
        If _activeMode = RoboHoleMode.Wzorce Then
            Return If(_selectedFastenerFamily = RoboHoleFastenerFamily.PodSrube, RoboJoinConnectionKind.PodSrube, RoboJoinConnectionKind.Gwint)
        End If
        ' Unknown never reaches callers; it reads as Gwint.
        If _selectedJoinConnectionKind = RoboJoinConnectionKind.Unknown Then Return RoboJoinConnectionKind.Gwint
        Return _selectedJoinConnectionKind
    End Function

    Private Function UsesFittedScrewBinding(kind As RoboJoinConnectionKind) As Boolean
        Select Case kind
            Case RoboJoinConnectionKind.PodSrubeFit, RoboJoinConnectionKind.GwintFit, RoboJoinConnectionKind.PrzelotFit
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function IsJoinLikeToolbarMode() As Boolean
        Return _activeMode = RoboHoleMode.JoinMode
    End Function

    ''' <summary>
    ''' OTWORY RZUTY with WSTAW NORMALIA ticked: projected holes get fasteners like a join.
    ''' </summary>
    Private Function IsProjectionInsertModeActive() As Boolean
        ' Needs the Otwor mode and a ticked box; a missing checkbox means false.
        Return _activeMode = RoboHoleMode.Otwor AndAlso _checkboxOtwInsertFasteners IsNot Nothing AndAlso CBool(_checkboxOtwInsertFasteners.Checked)
    End Function

    Private Function IsSlotInsertModeActive() As Boolean
        ' Same rule for Fasolka and its own WSTAW NORMALIA box.
        Return _activeMode = RoboHoleMode.Fasolka AndAlso _checkboxFasolkaInsertFasteners IsNot Nothing AndAlso CBool(_checkboxFasolkaInsertFasteners.Checked)
    End Function

    ''' <summary>
    ''' Projection insert works with every connection kind except WKRĘT.
    ''' </summary>
    Private Function IsProjectionInsertSupportedConnectionKind(kind As RoboJoinConnectionKind) As Boolean
        Return kind <> RoboJoinConnectionKind.Wkret AndAlso kind <> RoboJoinConnectionKind.Unknown
    End Function

    Private Sub EnsureProjectionInsertConnectionKind()
        ' E.g. a stored Wkret kind becomes Gwint on entering projection insert; any supported kind
        ' stays.
        If Not IsProjectionInsertSupportedConnectionKind(_selectedJoinConnectionKind) Then _selectedJoinConnectionKind = RoboJoinConnectionKind.Gwint
    End Sub

    ''' <summary>
    ''' Slots take screws through them into a thread: GWINT or POD ŚRUBĘ.
    ''' </summary>
    Private Sub EnsureSlotInsertConnectionKind()
        ' Every other kind, Przelot and GwintFit included, becomes PodSrube; Gwint and PodSrube
        ' are kept.
        If _selectedJoinConnectionKind <> RoboJoinConnectionKind.Gwint AndAlso _selectedJoinConnectionKind <> RoboJoinConnectionKind.PodSrube Then
            _selectedJoinConnectionKind = RoboJoinConnectionKind.PodSrube
        End If
    End Sub

    Private Function IsToolbarThreadConnection() As Boolean
        Dim kind = ResolveToolbarConnectionKind()
        ' True for Gwint and GwintFit only; Wkret does not count here.
        Return kind = RoboJoinConnectionKind.Gwint OrElse kind = RoboJoinConnectionKind.GwintFit
    End Function

    Private Function IsToolbarWkretConnection() As Boolean
        Return ResolveToolbarConnectionKind() = RoboJoinConnectionKind.Wkret
    End Function

    ''' <summary>
    ''' Through connections end in a nut, which may take a washer.
    ''' </summary>
    Private Function IsToolbarNutWasherConnection() As Boolean
        Dim kind = ResolveToolbarConnectionKind()
        Return kind = RoboJoinConnectionKind.Przelot OrElse kind = RoboJoinConnectionKind.PrzelotFit
    End Function

    Private Function IsToolbarThreadInsertSupportedConnection() As Boolean
        Return ResolveToolbarConnectionKind() = RoboJoinConnectionKind.Gwint
    End Function

    Private Function IsToolbarRegulationSupportedConnection() As Boolean
        Return ResolveToolbarConnectionKind() = RoboJoinConnectionKind.PodSrube
    End Function

    ''' <summary>
    ''' Fitted connections and WKRĘT have no dowels.
    ''' </summary>
    Private Function ToolbarAllowsDowels() As Boolean
        ' Only Gwint, PodSrube and Przelot allow dowels; this hides the KOŁKI box in
        ' UpdateWzDowelControlsVisibility.
        Select Case ResolveToolbarConnectionKind()
            Case RoboJoinConnectionKind.Gwint, RoboJoinConnectionKind.PodSrube, RoboJoinConnectionKind.Przelot
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function GetJoinSelectedHeadType() As RoboHoleHeadType
        ' Text from the join socket combo, normalized; STOZEK without the diacritic is accepted as
        ' well, and any other text means BRAK.
        Select Case Normalize(SafeSelectedComboText(_comboBoxWzGniazdo))
            Case "IMBUS" : Return RoboHoleHeadType.IMBUS
            Case "STOŻEK", "STOZEK" : Return RoboHoleHeadType.STOZEK
            Case Else : Return RoboHoleHeadType.BRAK
        End Select
    End Function

    ''' <summary>
    ''' A countersunk head sits in its cone and takes no washer.
    ''' </summary>
    Private Function CanUseJoinHeadWasher() As Boolean
        Return GetJoinSelectedHeadType() <> RoboHoleHeadType.STOZEK
    End Function

    Private Function CanUseJoinHeadWasherForRegulation() As Boolean
        ' A regulation head washer needs both the PodSrube kind and a ticked REGULACJA.
        Return IsToolbarRegulationSupportedConnection() AndAlso WzUseRegulation
    End Function

    Private Function CanUseJoinNutWasher() As Boolean
        Return IsToolbarNutWasherConnection()
    End Function

    Private Sub ForceBindingNone(cb As MiniToolbarComboBox)
        ' Does nothing when BRAK is already selected.
        If cb Is Nothing Then Exit Sub
        If Normalize(SafeSelectedComboText(cb)) = "BRAK" Then Exit Sub
        ' Recorded before the selection changes, so the change is registered as programmatic by
        ' the time it is made.
        MarkProgrammaticBindingSelection(cb, "BRAK")
        SelectComboByText(cb, "BRAK", 1)
    End Sub

    Private Sub ForceJoinHeadWasherBindingNone()
        ForceBindingNone(_comboBoxJoinHeadWasherBinding)
    End Sub

    Private Sub ForceJoinNutWasherBindingNone()
        ForceBindingNone(_comboBoxJoinNutWasherBinding)
    End Sub

    Private Function GetCurrentJoinNutBindingSettingName() As String
        Dim kind = ResolveToolbarConnectionKind()
        ' Three nut buckets: Wkret, the FIT kinds, and everything else (Std).
        If kind = RoboJoinConnectionKind.Wkret Then Return "RH_Join_NutBinding_Wkret"
        Return If(UsesFittedScrewBinding(kind), "RH_Join_NutBinding_Fit", "RH_Join_NutBinding_Std")
    End Function

    Private Function GetCurrentJoinHeadWasherBindingSettingName() As String
        ' Head and nut washers have two buckets each, FIT and Std; Wkret counts as Std here.
        Return If(UsesFittedScrewBinding(ResolveToolbarConnectionKind()), "RH_Join_HeadWasherBinding_Fit", "RH_Join_HeadWasherBinding_Std")
    End Function

    Private Function GetCurrentJoinNutWasherBindingSettingName() As String
        Return If(UsesFittedScrewBinding(ResolveToolbarConnectionKind()), "RH_Join_NutWasherBinding_Fit", "RH_Join_NutWasherBinding_Std")
    End Function

    Private Function GetCurrentJoinSpacerMaterialSettingName() As String
        ' One fixed setting name, whatever the connection kind.
        Return "RH_Join_SpacerMaterial_PrzelotFit"
    End Function

#End Region

#Region "Combos and settings text"

    ''' <summary>
    ''' Comparison key: upper case, without spaces ("POD ŚRUBĘ FIT" gives "PODŚRUBĘFIT").
    ''' </summary>
    Private Shared Function Normalize(text As String) As String
        ' Nothing is treated as "".
        Return New String(If(text, "").Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray()).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' The 1-based index of the item with this text, or 0.
    ''' </summary>
    Private Function FindComboIndexByText(cb As MiniToolbarComboBox, text As String) As Integer
        ' Items are 1-based. The first matching item wins when texts repeat; a failure in reading
        ' the items gives 0, like no match.
        If cb Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return 0
        Dim wanted = Normalize(text)
        Try
            For i = 1 To CInt(cb.Count)
                If Normalize(CStr(cb.Item(i).Text)) = wanted Then Return i
            Next
        Catch
        End Try
        Return 0
    End Function

    Private Sub SelectComboByText(cb As MiniToolbarComboBox, text As String, fallbackIndex As Integer)
        If cb Is Nothing Then Exit Sub
        Dim index = FindComboIndexByText(cb, text)
        ' An index outside 1..Count leaves the selection unchanged, e.g. a fallback of 1 on an
        ' empty combo.
        If index <= 0 Then index = fallbackIndex
        Try
            If index >= 1 AndAlso index <= CInt(cb.Count) Then cb.SelectedIndex = index
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The setting's text, or fallbackValue when it is blank or not defined (a legacy name is
    ''' tried first).
    ''' </summary>
    Private Function GetOptionalSettingString(settingName As String, Optional fallbackValue As String = "") As String
        Dim value As String = Nothing
        Try
            ' My.Settings.Item throws for a name that is not defined; only then is the legacy name
            ' tried.
            value = CStr(My.Settings.Item(settingName))
        Catch
            Dim legacySettingName = GetLegacySettingNameFallback(settingName)
            If Not String.IsNullOrWhiteSpace(legacySettingName) Then
                Try
                    value = CStr(My.Settings.Item(legacySettingName))
                Catch
                End Try
            End If
        End Try
        ' A blank value (whitespace included) gives the fallback, and a Nothing fallback gives "".
        Return If(String.IsNullOrWhiteSpace(value), If(fallbackValue, ""), value)
    End Function

    Private Sub FillCombo(cb As MiniToolbarComboBox, items As IEnumerable(Of String), selectedText As String, tip As String)
        If cb Is Nothing Then Exit Sub
        ' The previous flag is restored rather than cleared, so a FillCombo called during another
        ' update keeps events suppressed until the outer one ends.
        Dim old = _isUiUpdating
        _isUiUpdating = True
        Try
            ' Clearing and refilling runs with events ignored, so neither selection handlers nor
            ' ToolbarChanged fire here.
            cb.Clear()
            For Each itemText In items
                cb.AddItem(itemText, tip, "")
            Next
            SelectComboByText(cb, selectedText, 1)
        Finally
            _isUiUpdating = old
        End Try
    End Sub

    Private Shared ReadOnly PrimaryFits As String() = {"H7", "H8", "F7", "G7"}

    ''' <summary>
    ''' Hole fits offered for fitted screws: H7 for every FIT kind, with H8 and the clearance fits
    ''' F7/G7 besides.
    ''' </summary>
    Private Sub PopulatePrimaryFitOptionsForCurrentConnectionKind()
        If _comboBoxWzPrimaryFit Is Nothing Then Exit Sub
        ' The shown fit is kept; when nothing is shown, the stored RH_Wz_PrimaryFit is tried, and
        ' then the first item.
        Dim current = SafeSelectedComboText(_comboBoxWzPrimaryFit)
        If String.IsNullOrWhiteSpace(current) Then current = My.Settings.RH_Wz_PrimaryFit
        FillCombo(_comboBoxWzPrimaryFit, PrimaryFits, current, "Pasowanie otworu")
    End Sub

    ''' <summary>
    ''' Reads the fastener bindings (FastenerBindingList) into the toolbar's options.
    ''' </summary>
    Private Sub LoadJoinBindingOptionsFromSettings()
        _joinBindingOptions.Clear()
        ' Rows with a blank display name are skipped. Kind codes are normalized and Nothing texts
        ' become "", so later comparisons never meet Nothing.
        For Each row In FastenerBindingHelpers.ParseBindingList(My.Settings.FastenerBindingList)
            If String.IsNullOrWhiteSpace(row.DisplayName) Then Continue For
            _joinBindingOptions.Add(New JoinToolbarBindingOption() With {
                .Kind = FastenerBindingHelpers.NormalizeKindCode(row.Kind), .DisplayName = row.DisplayName.Trim(),
                .Profile = row.ScrewProfile, .UsageNoCounterbore = row.UsageNoCounterbore, .UsageImbus = row.UsageImbus,
                .UsageStozek = row.UsageStozek, .UsageFitted = row.UsageFitted, .LibraryName = If(row.LibraryName, ""),
                .FamilyFullPath = If(row.FamilyFullPath, ""), .FamilyInternalName = If(row.FamilyInternalName, ""),
                .FamilyContentIdentifier = If(row.FamilyContentIdentifier, ""), .PrimaryColumnName = If(row.PrimaryColumnName, ""),
                .LengthColumnName = If(row.LengthColumnName, "")})
        Next
    End Sub

    Private Function BindingNames(kindCode As String, Optional filter As Func(Of JoinToolbarBindingOption, Boolean) = Nothing) As List(Of String)
        ' BRAK is always item 1, so index 2 holds the first real binding.
        Dim names As New List(Of String) From {"BRAK"}
        For Each o In _joinBindingOptions
            ' Kinds are compared ignoring case, but duplicate display names are dropped only on an
            ' exact, case-sensitive match.
            If Not String.Equals(o.Kind, kindCode, StringComparison.OrdinalIgnoreCase) Then Continue For
            If filter IsNot Nothing AndAlso Not filter(o) Then Continue For
            If Not names.Contains(o.DisplayName) Then names.Add(o.DisplayName)
        Next
        Return names
    End Function

    Private Sub FillBindingCombo(cb As MiniToolbarComboBox, names As List(Of String), role As RoboToolbarBindingRole, legacySettingName As String, force As Boolean)
        If cb Is Nothing Then Exit Sub
        ' Choice: with force, or with nothing shown, the stored bucket value; otherwise the shown
        ' text. If that is blank or not listed, the first real binding is used, or BRAK. Example:
        ' names {BRAK, A, B} with stored "X" gives A.
        Dim current = SafeSelectedComboText(cb)
        Dim stored = GetBindingSelectionV2(role, legacySettingName, "")
        Dim wanted = If(force OrElse String.IsNullOrWhiteSpace(current), stored, current)
        If String.IsNullOrWhiteSpace(wanted) OrElse Not names.Any(Function(n) Normalize(n) = Normalize(wanted)) Then
            wanted = If(names.Count > 1, names(1), "BRAK")
        End If
        ' Marked before FillCombo selects the item, so the later selection is recorded as
        ' programmatic.
        MarkProgrammaticBindingSelection(cb, wanted)
        FillCombo(cb, names, wanted, "Normalia z bindingów ROBOHOLE")
    End Sub

    ''' <summary>
    ''' Fills the join binding combos with the bindings that fit the current connection and head;
    ''' force prefers the stored choice of the current bucket over what is shown.
    ''' </summary>
    Private Sub RefreshJoinBindingCombos(force As Boolean)
        ' Options are reloaded when the list is empty, e.g. when a refresh comes before any load.
        If _joinBindingOptions.Count = 0 Then LoadJoinBindingOptionsFromSettings()
        Dim screwSetting = GetCurrentJoinScrewBindingSettingName()
        Dim screwKey = GetCurrentBindingSelectionKey(RoboToolbarBindingRole.Screw)
        ' Screw names are filtered by bucket compatibility; countersunk screws by UsageStozek.
        ' Dowels, inserts, nuts and washers are not filtered.
        FillBindingCombo(_comboBoxJoinScrewBinding,
                         BindingNames("Screw", Function(o) IsScrewBindingCompatibleWithBucket(screwSetting, screwKey, o.DisplayName)),
                         RoboToolbarBindingRole.Screw, screwSetting, force)
        FillBindingCombo(_comboBoxJoinCountersunkScrewBinding, BindingNames("Screw", Function(o) o.UsageStozek),
                         RoboToolbarBindingRole.CountersunkScrew, GetCurrentJoinCountersunkScrewBindingSettingName(), force)
        FillBindingCombo(_comboBoxJoinDowelBinding, BindingNames("Dowel"), RoboToolbarBindingRole.Dowel, GetCurrentJoinDowelBindingSettingName(), force)
        FillBindingCombo(_comboBoxJoinInsertBinding, BindingNames("Insert"), RoboToolbarBindingRole.Insert, GetCurrentJoinInsertBindingSettingName(), force)
        FillBindingCombo(_comboBoxJoinNutBinding, BindingNames("Nut"), RoboToolbarBindingRole.Nut, GetCurrentJoinNutBindingSettingName(), force)
        FillBindingCombo(_comboBoxJoinHeadWasherBinding, BindingNames("Washer"), RoboToolbarBindingRole.HeadWasher, GetCurrentJoinHeadWasherBindingSettingName(), force)
        FillBindingCombo(_comboBoxJoinNutWasherBinding, BindingNames("Washer"), RoboToolbarBindingRole.NutWasher, GetCurrentJoinNutWasherBindingSettingName(), force)
        ' The bucket just filled is remembered for the next screw binding save.
        _lastJoinScrewBindingSettingName = screwSetting
        _lastJoinScrewBindingSelectionKey = screwKey
    End Sub

    ''' <summary>
    ''' WSTAW NORMALIA: the binding combos of the selected insert mode (their buckets are the
    ''' RH_ManualInsert_* settings), and MANUAL's free choice of any binding.
    ''' </summary>
    Private Sub RefreshManualInsertBindingCombos(force As Boolean)
        If _joinBindingOptions.Count = 0 Then LoadJoinBindingOptionsFromSettings()
        ' FittedScrews lists only fitted screws; other modes list plain screws only, without
        ' countersunk, fitted or IsWkretBinding ones.
        Dim fitted = _selectedManualInsertMode = RoboManualInsertMode.FittedScrews
        FillBindingCombo(_comboBoxJoinScrewBinding,
                         BindingNames("Screw", Function(o) If(fitted, o.UsageFitted, Not o.UsageStozek AndAlso Not o.UsageFitted AndAlso Not IsWkretBinding(o))),
                         RoboToolbarBindingRole.Screw, If(fitted, "RH_ManualInsert_FittedScrewBinding", "RH_ManualInsert_ScrewBinding"), force)
        FillBindingCombo(_comboBoxJoinCountersunkScrewBinding, BindingNames("Screw", Function(o) o.UsageStozek),
                         RoboToolbarBindingRole.CountersunkScrew, "RH_ManualInsert_CountersunkBinding", force)
        FillBindingCombo(_comboBoxJoinDowelBinding, BindingNames("Dowel"), RoboToolbarBindingRole.Dowel, "RH_ManualInsert_DowelBinding", force)
        FillBindingCombo(_comboBoxJoinHeadWasherBinding, BindingNames("Washer"), RoboToolbarBindingRole.HeadWasher, "RH_ManualInsert_WasherBinding", force)
        FillBindingCombo(_comboBoxJoinNutBinding, BindingNames("Nut"), RoboToolbarBindingRole.Nut, "RH_ManualInsert_NutBinding", force)
        FillBindingCombo(_comboBoxJoinInsertBinding, BindingNames("Insert"), RoboToolbarBindingRole.Insert, "RH_ManualInsert_InsertBinding", force)
        ' MANUAL lists every binding of any kind, after BRAK; Distinct is case-sensitive, and
        ' force is always False, so the shown choice is kept while it is listed.
        Dim all As New List(Of String) From {"BRAK"}
        all.AddRange(_joinBindingOptions.Select(Function(o) o.DisplayName).Distinct())
        FillBindingCombo(_comboBoxManualInsertBinding, all, RoboToolbarBindingRole.NoneRole, "", False)
        ' ROZMIAR and then DŁUGOŚĆ are rebuilt for the binding now shown.
        RefreshManualInsertPrimaryValues()
    End Sub

    ''' <summary>
    ''' MANUAL's DŁUGOŚĆ: AUTO and the lengths the bound family's rows hold for the size shown, as
    ''' ThisRule_ROBOHOLE reads them (SetManualInsertLengthSource); a chosen length still listed stays.
    ''' </summary>
    Private Sub RefreshManualInsertLengthValues()
        Dim lengths As IEnumerable(Of String) = If(_manualInsertLengthsOf Is Nothing, New String() {},
                                                   _manualInsertLengthsOf(SelectedManualInsertBindingDisplayName, SelectedManualInsertPrimaryValueText))
        FillCombo(_comboBoxManualInsertLengthValue, {"AUTO"}.Concat(lengths), SafeSelectedComboText(_comboBoxManualInsertLengthValue), "Długość z katalogu")
    End Sub

    ''' <summary>
    ''' Lengths callback (binding name, size); Nothing until SetManualInsertLengthSource is called.
    ''' </summary>
    Private _manualInsertLengthsOf As Func(Of String, String, IEnumerable(Of String))

    Public Sub SetManualInsertLengthSource(lengthsOf As Func(Of String, String, IEnumerable(Of String)))
        ' The lengths are refreshed at once, so a source set after building is used straight away.
        _manualInsertLengthsOf = lengthsOf
        RefreshManualInsertLengthValues()
    End Sub

    Private Sub SaveManualInsertBindingSelections(forceSave As Boolean)
        ' The screw combo's setting depends on the mode: fitted or plain screws have separate
        ' settings.
        Dim fitted = _selectedManualInsertMode = RoboManualInsertMode.FittedScrews
        SaveManualBindingIfVisible(_comboBoxJoinScrewBinding, If(fitted, "RH_ManualInsert_FittedScrewBinding", "RH_ManualInsert_ScrewBinding"), RoboToolbarBindingRole.Screw, False, forceSave)
        SaveManualBindingIfVisible(_comboBoxJoinCountersunkScrewBinding, "RH_ManualInsert_CountersunkBinding", RoboToolbarBindingRole.CountersunkScrew, False, forceSave)
        SaveManualBindingIfVisible(_comboBoxJoinDowelBinding, "RH_ManualInsert_DowelBinding", RoboToolbarBindingRole.Dowel, False, forceSave)
        ' The flag is True for washer, nut and insert and False for screws and dowels.
        SaveManualBindingIfVisible(_comboBoxJoinHeadWasherBinding, "RH_ManualInsert_WasherBinding", RoboToolbarBindingRole.HeadWasher, True, forceSave)
        SaveManualBindingIfVisible(_comboBoxJoinNutBinding, "RH_ManualInsert_NutBinding", RoboToolbarBindingRole.Nut, True, forceSave)
        SaveManualBindingIfVisible(_comboBoxJoinInsertBinding, "RH_ManualInsert_InsertBinding", RoboToolbarBindingRole.Insert, True, forceSave)
        ' Written at once; a failing save is ignored.
        Try
            My.Settings.Save()
        Catch
        End Try
    End Sub

#End Region

#Region "Visibility helpers used by SetControlsVisibility"

    Private Sub UpdatePatternButtons()
        ' Methods show in Wzorce and JoinMode; UseMethodComboUi decides between dropdowns and
        ' buttons.
        Dim showMethods = (_activeMode = RoboHoleMode.Wzorce OrElse _activeMode = RoboHoleMode.JoinMode)
        Dim combo = UseMethodComboUi()
        If _lblMethod IsNot Nothing Then _lblMethod.Visible = showMethods AndAlso combo
        If _dropDownMethod IsNot Nothing Then _dropDownMethod.Visible = showMethods AndAlso combo
        For Each b In {_buttonWzor1, _buttonWzor2, _buttonWzor3, _buttonWzorSketch}
            If b IsNot Nothing Then b.Visible = showMethods AndAlso Not combo
        Next
        Dim isJoin = _activeMode = RoboHoleMode.JoinMode
        If _lblWzorceType IsNot Nothing Then _lblWzorceType.Visible = (_activeMode = RoboHoleMode.Wzorce)
        If _lblJoinModeType IsNot Nothing Then _lblJoinModeType.Visible = isJoin
        If _dropDownJoinType IsNot Nothing Then _dropDownJoinType.Visible = isJoin AndAlso combo
        ' GWINT and POD ŚRUBĘ buttons show in Wzorce in either UI, and in JoinMode only when the
        ' dropdown is not used.
        If _buttonWzGwint IsNot Nothing Then _buttonWzGwint.Visible = showMethods AndAlso Not (isJoin AndAlso combo)
        If _buttonWzPodSrube IsNot Nothing Then _buttonWzPodSrube.Visible = showMethods AndAlso Not (isJoin AndAlso combo)
        ' The other five kind buttons and the FIT label show only in JoinMode with buttons, e.g.
        ' Wzorce in compact UI shows the method dropdown and the two family buttons only.
        For Each b In {_buttonWzPrzelot, _buttonWzWkret, _buttonWzGwintFit, _buttonWzPodSrubeFit, _buttonWzPrzelotFit}
            If b IsNot Nothing Then b.Visible = isJoin AndAlso Not combo
        Next
        If _lblJoinModeFit IsNot Nothing Then _lblJoinModeFit.Visible = isJoin AndAlso Not combo
    End Sub

    ''' <summary>
    ''' Hole count, auto pitch, pitches and offset: the METODA CENTERLINE / LINII rows use the
    ''' count and pitches (PITCH k for the k-th pair from the middle), METODA OFFSETU the offset;
    ''' SZKIC uses none of them.
    ''' </summary>
    Private Sub UpdateWzGeometryControlsVisibility(show As Boolean)
        ' Wzor2/Wzor3 use count and pitches, Wzor1 uses the offset, and FromSketch uses neither.
        Dim linePattern = (_selectedPattern = RoboHolePattern.Wzor2 OrElse _selectedPattern = RoboHolePattern.Wzor3)
        Dim offsetPattern = (_selectedPattern = RoboHolePattern.Wzor1)
        Dim autoPitch = _checkboxWzAutoPitch IsNot Nothing AndAlso CBool(_checkboxWzAutoPitch.Checked)
        If _lblWzHoleCount IsNot Nothing Then _lblWzHoleCount.Visible = show AndAlso linePattern
        If _comboBoxWzHoleCount IsNot Nothing Then _comboBoxWzHoleCount.Visible = show AndAlso linePattern
        If _checkboxWzAutoPitch IsNot Nothing Then _checkboxWzAutoPitch.Visible = show AndAlso linePattern
        Dim count = WzHoleCount
        ' Pitches follow the count and are hidden with AUTO ROZSTAW: 3 holes show PITCH 1, 4 or 5
        ' show PITCH 1-2, and 6 shows all three.
        If _veWzPitch1 IsNot Nothing Then _veWzPitch1.Visible = show AndAlso linePattern AndAlso Not autoPitch AndAlso count >= 2
        If _veWzPitch2 IsNot Nothing Then _veWzPitch2.Visible = show AndAlso linePattern AndAlso Not autoPitch AndAlso count >= 4
        If _veWzPitch3 IsNot Nothing Then _veWzPitch3.Visible = show AndAlso linePattern AndAlso Not autoPitch AndAlso count >= 6
        If _veWzOffset IsNot Nothing Then _veWzOffset.Visible = show AndAlso offsetPattern
    End Sub

    Private Sub UpdateWzDowelControlsVisibility()
        Dim patternMode = (_activeMode = RoboHoleMode.Wzorce OrElse _activeMode = RoboHoleMode.JoinMode)
        ' Dowels need a pattern mode (Wzorce or JoinMode) and a kind that allows them; with either
        ' missing the box and its controls hide, whatever the box holds.
        Dim allowDowels = patternMode AndAlso ToolbarAllowsDowels()
        Dim useDowels = allowDowels AndAlso WzUseDowels
        If _checkboxWzDowels IsNot Nothing Then _checkboxWzDowels.Visible = allowDowels
        ' The dowel layout is used only by Wzor1; the depth editor hides for through holes.
        If _comboBoxWzDowelMode IsNot Nothing Then _comboBoxWzDowelMode.Visible = useDowels AndAlso _selectedPattern = RoboHolePattern.Wzor1
        If _comboBoxWzDowelSize IsNot Nothing Then _comboBoxWzDowelSize.Visible = useDowels
        If _veWzDowelDepth IsNot Nothing Then _veWzDowelDepth.Visible = useDowels AndAlso Not WzThrough
    End Sub

    ''' <summary>
    ''' POŁĄCZENIE: the controls its connection kind uses besides sizes and bindings.
    ''' </summary>
    Private Sub UpdateJoinModeSharedControlsVisibility()
        ' Outside POŁĄCZENIE this leaves every control as it was.
        If _activeMode <> RoboHoleMode.JoinMode Then Exit Sub
        Dim kind = ResolveToolbarConnectionKind()
        Dim fitted = UsesFittedScrewBinding(kind)
        Dim thread = (kind = RoboJoinConnectionKind.Gwint OrElse kind = RoboJoinConnectionKind.GwintFit OrElse kind = RoboJoinConnectionKind.Wkret)
        If _checkboxWzFitMounting IsNot Nothing Then _checkboxWzFitMounting.Visible = fitted
        If _checkboxJoinMultiThrough IsNot Nothing Then _checkboxJoinMultiThrough.Visible = (kind = RoboJoinConnectionKind.Przelot OrElse kind = RoboJoinConnectionKind.PrzelotFit)
        If _veJoinMinCounterboreDepth IsNot Nothing Then _veJoinMinCounterboreDepth.Visible = (kind = RoboJoinConnectionKind.GwintFit OrElse kind = RoboJoinConnectionKind.PodSrubeFit)
        ' The socket combo shows only for Gwint, PodSrube and Przelot, the kinds without a fitted
        ' screw or WKRĘT.
        If _comboBoxWzGniazdo IsNot Nothing Then _comboBoxWzGniazdo.Visible = (kind = RoboJoinConnectionKind.Gwint OrElse kind = RoboJoinConnectionKind.PodSrube OrElse kind = RoboJoinConnectionKind.Przelot)
        If _checkboxWzThrough IsNot Nothing Then
            _checkboxWzThrough.Visible = thread
            ' Kinds without a thread go through, so the box is set ticked and hidden, e.g.
            ' PodSrube; it stays ticked after switching back to a thread kind.
            If Not thread Then _checkboxWzThrough.Checked = True
        End If
        ' Tap depth matters only for a blind thread: a thread kind and an unticked PRZEJŚCIOWY.
        If _veWzTapDepth IsNot Nothing Then _veWzTapDepth.Visible = thread AndAlso Not WzThrough
    End Sub

    ''' <summary>
    ''' Section labels show only when a control of their section is visible.
    ''' </summary>
    Private Sub UpdateWzJoinSectionLabelsVisibility()
        ' The controls have different types, so Visible is read late-bound with CallByName; a
        ' missing control or a failing read counts as hidden.
        Dim v = Function(c As Object) As Boolean
                    If c Is Nothing Then Return False
                    Try
                        Return CBool(CallByName(c, "Visible", CallType.Get))
                    Catch
                        Return False
                    End Try
                End Function
        ' A section label shows when at least one of its listed controls is visible.
        If _lblCommonSettings IsNot Nothing Then _lblCommonSettings.Visible = v(_checkboxWzThrough) OrElse v(_checkboxWzFitMounting) OrElse v(_checkboxJoinMultiThrough) OrElse v(_comboBoxJoinSpacerMaterial)
        If _lblScrewSettings IsNot Nothing Then _lblScrewSettings.Visible = v(_comboBoxWzScrewSize) OrElse v(_comboBoxWzFitScrewSize) OrElse v(_comboBoxWzGniazdo) OrElse v(_veWzTapDepth)
        If _lblDowelSettings IsNot Nothing Then _lblDowelSettings.Visible = v(_checkboxWzDowels)
        If _lblGeometrySettings IsNot Nothing Then _lblGeometrySettings.Visible = v(_comboBoxWzHoleCount) OrElse v(_veWzOffset)
    End Sub

    ''' <summary>
    ''' Every visible size combo has an item selected.
    ''' </summary>
    Private Sub RefreshVisibleSizeCombosAfterVisibility()
        For Each cb In {_comboBoxWzScrewSize, _comboBoxWzFitScrewSize, _comboBoxWzDowelSize, _comboBoxWzGniazdo, _comboBoxWzPrimaryFit, _comboBoxWzDowelMode, _comboBoxGniazdo, _comboBoxSlotWidth, _comboBoxFasolka}
            If cb Is Nothing Then Continue For
            Try
                ' Only visible, non-empty combos without a selection get item 1; hidden combos and
                ' existing selections stay as they are.
                If CBool(cb.Visible) AndAlso CInt(cb.Count) > 0 AndAlso (cb.SelectedItem Is Nothing OrElse CInt(cb.SelectedIndex) < 1) Then cb.SelectedIndex = 1
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The compact dropdowns show the current mode, method, connection and insert mode.
    ''' </summary>
    Private Sub SyncDropdownSelections()
        ' The captions must be the same texts AddDropdown was given, or no item matches and the
        ' dropdown keeps its selection.
        SelectDropdownItem(_dropDownMainMode, RoboHoleModeMeta.Caption(_activeMode))
        SelectDropdownItem(_dropDownMethod, RoboHolePatternMeta.Caption(_selectedPattern))
        SelectDropdownItem(_dropDownJoinType, RoboJoinConnectionMeta.Caption(ResolveToolbarConnectionKind()))
        SelectDropdownItem(_dropDownManualInsertMode, RoboManualInsertModeMeta.Caption(_selectedManualInsertMode))
    End Sub

    Private Sub SelectDropdownItem(dd As MiniToolbarDropdown, text As String)
        ' A dropdown not built by AddDropdown, or a text with no normalized match, leaves the
        ' selection unchanged; errors from setting it are ignored.
        If dd Is Nothing OrElse Not _dropDownItems.ContainsKey(dd) Then Exit Sub
        Dim item = _dropDownItems(dd).FirstOrDefault(Function(i) Normalize(CStr(i.Text)) = Normalize(text))
        If item Is Nothing Then Exit Sub
        Try
            dd.SelectedItem = item
        Catch
        End Try
    End Sub

#End Region

End Class
