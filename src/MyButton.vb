' Builds the add-in's ribbon inside Inventor and routes each ribbon click to a tool. The
' constructor runs three steps in a fixed order. EnsureCoreUI creates or reuses the tabs and
' panels on the Assembly, Part, Drawing and ZeroDoc ribbons, plus the unlicensed settings button.
' EnsureLicensedButtons creates a definition per tool only when that tool's licence date has not
' passed, and EnsureRibbonControls places whichever definitions exist onto panels found by
' internal name. The same sequence reruns after licence changes, so every step reuses what already
' exists, and a shared set keeps each click handler attached once.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Partial Public Class MyButton

    ''' <summary>
    ''' Inventor session handed in by the constructor. Every lookup of ribbons, command definitions,
    ''' the active document and the main frame handle goes through it, and it is passed on to each
    ''' rule and window.
    ''' </summary>
    Private ReadOnly _inventor As Inventor.Application

    ''' <summary>
    ''' Instance field for the single inspector window. RoboInspectorWindow_Closed sets it back to
    ''' Nothing, so a later click creates a new window instead of activating a closed one.
    ''' </summary>
    Private _roboInspectorWindow As ROBOINSPECTOR = Nothing

    ''' <summary>
    ''' Filled by EnsureCoreUI or EnsureLicensedButtons. A licensed field stays Nothing when its
    ''' feature has no valid date, and AddIfNotExists skips Nothing, so that tool simply gets no
    ''' control on any panel.
    ''' </summary>
    Public _massDrawButton As Inventor.ButtonDefinition
    Public _drawButton As Inventor.ButtonDefinition
    Public _settingsButton As Inventor.ButtonDefinition
    Public _bomButton As Inventor.ButtonDefinition
    Public _sheetUpButton As Inventor.ButtonDefinition
    Public _sheetDownButton As Inventor.ButtonDefinition
    Public _saveButton As Inventor.ButtonDefinition
    Public _changeRefButton As Inventor.ButtonDefinition
    Public _copyIdwButton As Inventor.ButtonDefinition
    Public _keepOriginButton As Inventor.ButtonDefinition
    Public _titleBlockFixButton As Inventor.ButtonDefinition
    Public _quantityButton As Inventor.ButtonDefinition

    Public _pdfDxfButton As Inventor.ButtonDefinition
    Public _laserDxfButton As Inventor.ButtonDefinition

    Public _formButton As Inventor.ButtonDefinition
    Public _centerlineButton As Inventor.ButtonDefinition
    Public _heatManualButton As Inventor.ButtonDefinition
    Public _dimEditButton As Inventor.ButtonDefinition
    Public _closeModelButton As Inventor.ButtonDefinition
    Public _stepExportButton As Inventor.ButtonDefinition
    Public _openButton As Inventor.ButtonDefinition
    Public _closeButton As Inventor.ButtonDefinition
    Public _neutralButton As Inventor.ButtonDefinition
    ''' <summary>
    ''' Private, unlike most button fields, yet EnsureRibbonControls places both of them on the
    ''' assembly and part panels like the others.
    ''' </summary>
    Private _backgroundButton As Inventor.ButtonDefinition
    Private _imageButton As Inventor.ButtonDefinition
    Public _featuresOnButton As Inventor.ButtonDefinition
    Public _featuresOffButton As Inventor.ButtonDefinition
    Public _roboEndButton As Inventor.ButtonDefinition
    Public _roboStartButton As Inventor.ButtonDefinition
    Public _roboHoleButton As Inventor.ButtonDefinition
    Public _roboCleanerButton As Inventor.ButtonDefinition
    Public _saveCopyWithDrawingButton As Inventor.ButtonDefinition
    Public _roboLibraryButton As Inventor.ButtonDefinition
    Public _roboInsertButton As Inventor.ButtonDefinition
    Public _roboNativeButton As Inventor.ButtonDefinition

    ''' <summary>
    ''' Shared, so one window per tool exists across all MyButton instances. Each click handler
    ''' reuses the window while IsLoaded is True and creates a new one once it has been closed,
    ''' because a closed WPF window cannot be shown again.
    ''' </summary>
    Private Shared _roboEndWindow As ROBOEND = Nothing
    Private Shared _roboStartWindow As ROBOSTART = Nothing
    Private Shared _roboCleanerWindow As ROBOCLEANER = Nothing
    Private Shared _roboLibraryWindow As ROBO_LIBRARY_Browser = Nothing

    ''' <summary>
    ''' Holds the internal names of definitions whose OnExecute already has a handler. Shared and
    ''' case-insensitive, so reruns of EnsureCoreUI and EnsureLicensedButtons, which get the
    ''' existing definition back, do not attach a second handler and make one click fire a tool
    ''' twice. Keys are never removed.
    ''' </summary>
    Private Shared ReadOnly _wiredExecuteHandlers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Placed on the assembly panel like the others. Its click handler checks the licence a second
    ''' time before opening the window.
    ''' </summary>
    Private _roboInspectorButton As Inventor.ButtonDefinition

    ''' <summary>
    ''' One flag shared by ROBO MASS DRAW, ROBO HOLE and ROBO INSERT, not one per tool, so while any
    ''' of them holds it the others show their already-running message. MASS DRAW and INSERT reset
    ''' it in Finally; ROBO HOLE resets it only when its toolbar closes or its start fails.
    ''' </summary>
    Public Property IsButtonPressed As Boolean = False
    ''' <summary>
    ''' The live ROBO HOLE run. It is non-Nothing from a successful start in RoboHole_OnExecute
    ''' until ResetRoboHoleButtonState or the failure path clears it, and RoboHole_OnExecute uses it
    ''' to tell a running tool from a stale IsButtonPressed flag.
    ''' </summary>
    Public Property ThisRuleInstance_ROBOHOLE As ThisRule_ROBOHOLE = Nothing

    ''' <summary>
    ''' Gives code outside this class read-only access to the settings and ROBO HOLE definitions.
    ''' They return the field as it is now, so RoboHoleButton is Nothing while that licence is
    ''' missing.
    ''' </summary>
    Public ReadOnly Property SettingsButton As Inventor.ButtonDefinition
        Get
            Return _settingsButton
        End Get
    End Property

    Public ReadOnly Property RoboHoleButton As Inventor.ButtonDefinition
        Get
            Return _roboHoleButton
        End Get
    End Property

    ''' <summary>
    ''' Internal names of the four add-in tabs. EnsureCoreUI creates tabs with these names and
    ''' EnsureRibbonControls indexes RibbonTabs by the same names, so both sides must change
    ''' together.
    ''' </summary>
    Private Const TAB_ASM As String = "id_TELDENEX"
    Private Const TAB_PART As String = "id_TELDENEX_Part"
    Private Const TAB_DWG As String = "id_TELDENEX_Drawing"
    Private Const TAB_ZERO As String = "id_TELDENEX_ZeroDoc"

    ''' <summary>
    ''' Internal names of the main panel on each tab, used the same way as the tab names.
    ''' </summary>
    Private Const PANEL_ASM As String = "evtavo.TELDENEXPanelAssembly"
    Private Const PANEL_PART As String = "evtavo.TELDENEXPanelPart"
    Private Const PANEL_DWG As String = "evtavo.TELDENEXPanelDrawing"
    Private Const PANEL_ZERO As String = "evtavo.TELDENEXPanelZeroDoc"

    ''' <summary>
    ''' Fixed GUID strings passed to RibbonTabs.Add when a tab is first created; they play no part
    ''' when the tab already exists.
    ''' </summary>
    Private Const GUID_TAB_ASM As String = "0b281635-faeb-42d5-88a0-ef1b9a126cc5"
    Private Const GUID_TAB_PART As String = "57ec45e8-e12e-4b5e-95f7-f12b16b5a2c1"
    Private Const GUID_TAB_DWG As String = "552229d2-4092-4f3f-84d7-719d8f6ccf93"
    Private Const GUID_TAB_ZERO As String = "9d3baa66-68a8-40a4-a926-e924f859aa96"

    ''' <summary>
    ''' Panel GUIDs for RibbonPanels.Add, likewise used only on first creation.
    ''' </summary>
    Private Const GUID_PANEL_ASM As String = "1ea923a2-73bd-4917-a742-c62e462e40b1"
    Private Const GUID_PANEL_PART As String = "7c1bf3b0-1c6a-4e7a-9b6a-9e0f3f6a1a11"
    Private Const GUID_PANEL_DWG As String = "4827c4e6-f1a0-44c9-ab5b-3e18416cd433"
    Private Const GUID_PANEL_ZERO As String = "c4b9d91f-8a6b-46c1-9b8a-0e1d0a3f2c77"

    ''' <summary>
    ''' The Drawing tab carries two further panels: a common save panel holding only ROBO SAVE, and
    ''' an extras panel for the ROBOEXTRAS_DRAW tools.
    ''' </summary>
    Private Const PANEL_DWG_COMMON As String = "robocommon.panel.drawing"
    Private Const PANEL_DWG_EXTRAS As String = "evtavo.TELDENEXPanelExtras"
    Private Const GUID_PANEL_DWG_COMMON As String = "9ab2e519-3de0-48a3-9a6c-45cb840e78c1"
    Private Const GUID_PANEL_DWG_EXTRAS As String = "f19c53a1-bd9b-4b6c-b938-bb7cc7c8c8e7"

    ''' <summary>
    ''' Order matters. EnsureCoreUI must run first because EnsureRibbonControls indexes tabs and
    ''' panels without checking that they exist. EnsureLicensedButtons must run before
    ''' EnsureRibbonControls because placement reads the button fields it fills.
    ''' </summary>
    Public Sub New(inventor As Inventor.Application)
        _inventor = inventor

        EnsureCoreUI()

        EnsureLicensedButtons()
        EnsureRibbonControls()
    End Sub

    ''' <summary>
    ''' Places each existing definition onto its panels, taking tabs and panels straight from the
    ''' indexers because EnsureCoreUI has created them. Nothing buttons and controls already present
    ''' are skipped. On a rerun, only newly licensed buttons are appended at the end of a panel, and
    ''' controls already there keep their position.
    ''' </summary>
    Private Sub EnsureRibbonControls()
        Dim uiMgr = _inventor.UserInterfaceManager

        '--- ZŁOŻENIE ---
        Dim asmTab = uiMgr.Ribbons("Assembly").RibbonTabs(TAB_ASM)
        ' The assembly panel gets most tools. ROBO SETTINGS goes on all four tabs because it is
        ' the only button created without a licence check.
        Dim asmPanel = asmTab.RibbonPanels(PANEL_ASM)

        AddIfNotExists(asmPanel, _settingsButton)      ' ROBO SETTINGS
        AddIfNotExists(asmPanel, _massDrawButton)      ' ROBO MASS DRAW
        AddIfNotExists(asmPanel, _roboNativeButton)    ' ROBO NATIVE
        AddIfNotExists(asmPanel, _drawButton)          ' ROBO DRAW
        AddIfNotExists(asmPanel, _bomButton)           ' ROBO BOM
        AddIfNotExists(asmPanel, _quantityButton)      ' ROBO QUANTITY
        AddIfNotExists(asmPanel, _stepExportButton)    ' ROBO STEP
        AddIfNotExists(asmPanel, _openButton)          ' ROBO OPEN
        AddIfNotExists(asmPanel, _closeButton)         ' ROBO CLOSE
        AddIfNotExists(asmPanel, _neutralButton)       ' ROBO NEUTRAL
        AddIfNotExists(asmPanel, _backgroundButton)    ' ROBO BACKGROUND
        AddIfNotExists(asmPanel, _imageButton)         ' ROBO IMAGE
        AddIfNotExists(asmPanel, _featuresOnButton)    ' ROBO ON
        AddIfNotExists(asmPanel, _featuresOffButton)   ' ROBO OFF
        AddIfNotExists(asmPanel, _roboEndButton)       ' ROBO END
        AddIfNotExists(asmPanel, _roboHoleButton)      ' ROBO HOLE
        AddIfNotExists(asmPanel, _roboInsertButton)    ' ROBO INSERT
        AddIfNotExists(asmPanel, _roboInspectorButton) ' ROBO INSPECTOR
        AddIfNotExists(asmPanel, _roboCleanerButton)   ' ROBO CLEANER
        AddIfNotExists(asmPanel, _saveCopyWithDrawingButton)
        AddIfNotExists(asmPanel, _roboLibraryButton)

        '--- CZĘŚĆ ---
        Dim partTab = uiMgr.Ribbons("Part").RibbonTabs(TAB_PART)
        ' The part panel reuses some of the same definitions. One definition can back controls on
        ' several panels, since AddIfNotExists checks presence per panel.
        Dim partPanel = partTab.RibbonPanels(PANEL_PART)

        AddIfNotExists(partPanel, _settingsButton)     ' ROBO SETTINGS
        AddIfNotExists(partPanel, _drawButton)         ' ROBO DRAW
        AddIfNotExists(partPanel, _roboNativeButton)   ' ROBO NATIVE
        AddIfNotExists(partPanel, _stepExportButton)   ' ROBO STEP
        AddIfNotExists(partPanel, _backgroundButton)   ' ROBO BACKGROUND
        AddIfNotExists(partPanel, _imageButton)        ' ROBO IMAGE
        AddIfNotExists(partPanel, _featuresOnButton)   ' ROBO ON
        AddIfNotExists(partPanel, _featuresOffButton)  ' ROBO OFF

        '--- RYSUNKI ---
        Dim dwgTab = uiMgr.Ribbons("Drawing").RibbonTabs(TAB_DWG)

        ' Panel właściwy dla wersji DRAWING
        Dim dwgPanel = dwgTab.RibbonPanels(PANEL_DWG)
        ' Main drawing panel: settings, draw and the two sheet-size buttons.
        AddIfNotExists(dwgPanel, _settingsButton)      ' ROBO SETTINGS
        AddIfNotExists(dwgPanel, _drawButton)          ' ROBO DRAW
        AddIfNotExists(dwgPanel, _sheetUpButton)       ' ROBO SHEET UP
        AddIfNotExists(dwgPanel, _sheetDownButton)     ' ROBO SHEET DOWN

        ' Panel wspólny SAVE
        Dim dwgCommonPanel = dwgTab.RibbonPanels(PANEL_DWG_COMMON)
        ' The common save panel holds only ROBO SAVE.
        AddIfNotExists(dwgCommonPanel, _saveButton)    ' ROBO SAVE

        ' Panel EXTRAS
        Dim extrasPanel = dwgTab.RibbonPanels(PANEL_DWG_EXTRAS)
        ' Extras panel: controls are appended in this order the first time each is added.
        AddIfNotExists(extrasPanel, _changeRefButton)
        AddIfNotExists(extrasPanel, _copyIdwButton)
        AddIfNotExists(extrasPanel, _keepOriginButton)
        AddIfNotExists(extrasPanel, _titleBlockFixButton)
        AddIfNotExists(extrasPanel, _pdfDxfButton)
        ' The laser DXF button needs both its ROBOEXTRAS_DRAW licence, shown by a non-Nothing
        ' field, and RoboLaserAccess.CanExport returning True; if either is missing, it is not
        ' added.
        If RoboLaserAccess.CanExport() AndAlso _laserDxfButton IsNot Nothing Then
            AddIfNotExists(extrasPanel, _laserDxfButton)
        End If
        ' AddIfNotExists never removes a control, so a laser control placed earlier is hidden here
        ' when the condition turns False and shown again when it is True. CanExport is evaluated a
        ' second time for this. When the control was never added, SetControlVisibility finds no
        ' match and changes nothing.
        SetControlVisibility(extrasPanel, "ROBO_DXF_LASER_BTN", RoboLaserAccess.CanExport() AndAlso _laserDxfButton IsNot Nothing)
        AddIfNotExists(extrasPanel, _formButton)
        AddIfNotExists(extrasPanel, _centerlineButton)
        AddIfNotExists(extrasPanel, _heatManualButton)
        AddIfNotExists(extrasPanel, _dimEditButton)
        AddIfNotExists(extrasPanel, _closeModelButton)

        '--- ZEROWY DOKUMENT ---
        Dim zeroTab = uiMgr.Ribbons("ZeroDoc").RibbonTabs(TAB_ZERO)
        ' The ZeroDoc ribbon is the one shown with no document open; it gets settings, ROBO START
        ' and ROBO LIBRARY.
        Dim zeroPanel = zeroTab.RibbonPanels(PANEL_ZERO)

        AddIfNotExists(zeroPanel, _settingsButton)
        AddIfNotExists(zeroPanel, _roboStartButton)
        AddIfNotExists(zeroPanel, _roboLibraryButton) ' ROBO LIBRARY
    End Sub
    ''' <summary>
    ''' Looks up a control definition by internal name. The indexer throws when the name is unknown,
    ''' and the Catch turns that into Nothing. TryCast also gives Nothing when the definition found
    ''' is not a ButtonDefinition.
    ''' </summary>
    Private Function GetExistingButtonDefinition(internalName As String) As Inventor.ButtonDefinition
        Dim defs = _inventor.CommandManager.ControlDefinitions

        Try
            Return TryCast(defs(internalName), Inventor.ButtonDefinition)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the existing definition with this internal name or creates it, which lets
    ''' EnsureCoreUI and EnsureLicensedButtons run any number of times. For an existing definition
    ''' only the handler wiring is attempted. Its display name, tooltip and icons keep whatever they
    ''' had when it was created.
    ''' </summary>
    Private Function GetOrCreateButtonDefinition(internalName As String,
                                            displayName As String,
                                            tooltip As String,
                                            cmdType As Inventor.CommandTypesEnum,
                                            icon16 As Object,
                                            icon32 As Object,
                                            handler As Inventor.ButtonDefinitionSink_OnExecuteEventHandler) As Inventor.ButtonDefinition

        Dim existing = GetExistingButtonDefinition(internalName)
        If existing IsNot Nothing Then
            WireExecuteHandlerOnce(existing, internalName, handler)
            Return existing
        End If

        Dim defs = _inventor.CommandManager.ControlDefinitions
        ' The tooltip text is passed as both the description and the tooltip argument, and no
        ' icons are given here. The fourth argument is a fresh random GUID string each time a
        ' definition is created.
        Dim btnDef As Inventor.ButtonDefinition = defs.AddButtonDefinition(
        displayName,
        internalName,
        cmdType,
        Guid.NewGuid().ToString(),
        tooltip,
        tooltip,
        Nothing, Nothing,
        Inventor.ButtonDisplayEnum.kDisplayTextInLearningMode
    )

        ' Icons are set after creation, converted from the resource objects by
        ' PictureDispConverter.ToIPictureDisp. The small resource becomes the standard icon and
        ' the large one the large icon.
        btnDef.StandardIcon = PictureDispConverter.ToIPictureDisp(icon16)
        btnDef.LargeIcon = PictureDispConverter.ToIPictureDisp(icon32)

        WireExecuteHandlerOnce(btnDef, internalName, handler)

        Return btnDef
    End Function

    ''' <summary>
    ''' Attaches handler to OnExecute at most once per internal name. The key is remembered, not the
    ''' definition object, so a later call with the same name does nothing and the first handler
    ''' stays. This holds even when the later call passes another handler or comes from another
    ''' MyButton instance.
    ''' </summary>
    Private Sub WireExecuteHandlerOnce(btn As Inventor.ButtonDefinition,
                                   key As String,
                                   handler As Inventor.ButtonDefinitionSink_OnExecuteEventHandler)

        ' Nothing on either side returns without recording the key, so a later call with a real
        ' definition and handler still wires it.
        If btn Is Nothing OrElse handler Is Nothing Then Return

        If _wiredExecuteHandlers.Contains(key) Then Return
        ' The key is recorded only after AddHandler succeeds, so if attaching throws, the next
        ' call for the same name tries again.
        AddHandler btn.OnExecute, handler
        _wiredExecuteHandlers.Add(key)
    End Sub

    ''' <summary>
    ''' Licence gate for every button except settings. LicenseCacheManager.GetLicenseDate gives the
    ''' feature's expiry date or no value; no value, or a date before today, returns Nothing and no
    ''' definition is made or fetched. Only the date parts are compared, so an expiry of today still
    ''' passes and one of yesterday fails.
    ''' </summary>
    Private Function TryCreateLicensedButton(featureKey As String,
                                        title As String,
                                        internalName As String,
                                        tooltip As String,
                                        cmdType As Inventor.CommandTypesEnum,
                                        icon16 As Object,
                                        icon32 As Object,
                                        handler As Inventor.ButtonDefinitionSink_OnExecuteEventHandler) As Inventor.ButtonDefinition

        Dim expDate = LicenseCacheManager.GetLicenseDate(featureKey)
        If Not expDate.HasValue Then Return Nothing
        ' Najpierw sprawdź rzeczywistą datę wygaśnięcia
        If expDate.Value.Date < DateTime.Today Then Return Nothing

        ' The argument order differs from this method's own: GetOrCreateButtonDefinition takes the
        ' internal name first and the title second.
        Return GetOrCreateButtonDefinition(internalName, title, tooltip, cmdType, icon16, icon32, handler)
    End Function

    ''' <summary>
    ''' Runs ROBO MASS DRAW synchronously. The shared IsButtonPressed flag blocks a second start,
    ''' and the button shows pressed while rule.Main runs. Finally clears both even when Main
    ''' throws, so the tool can always be started again.
    ''' </summary>
    Private Sub MassDraw_OnExecute(Context As Inventor.NameValueMap)
        If IsButtonPressed Then
            MsgBox("Narzędzie ROBO MASS DRAW jest już uruchomione.")
            Exit Sub
        End If

        Try
            IsButtonPressed = True
            _massDrawButton.Pressed = True

            Dim rule = New ThisRule_MassDraw(_inventor, Me)
            rule.Main()
        Catch ex As Exception
            MsgBox("Wystąpił błąd: " & ex.Message)
        Finally
            IsButtonPressed = False
            _massDrawButton.Pressed = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs RoboNativeRunner.RunActive on the active document. Every option is fixed here except
    ''' ApplyFitTolerances, which is read from the user settings. Any exception is shown in an
    ''' exclamation box titled ROBONATIVE.
    ''' </summary>
    Private Sub RoboNative_OnExecute(Context As Inventor.NameValueMap)
        Try
            Dim options As New RoboNativeOptions() With {
            .RecognizeThreads = True,
            .ApplyFitTolerances = My.Settings.RN_ApplyFitTolerances,
            .MatchToleranceMm = 0.01,
            .GeometryToleranceMm = 0.001,
            .DiameterReductionMm = 1.0,
            .MaxThreadDiameterChangeMm = 0.02,
            .MaxShapeErrorMm3 = 0.01
        }

            ' SkipPreviouslyConverted is set on the runner, not in the options object.
            Dim runner As New RoboNativeRunner(_inventor) With {
            .SkipPreviouslyConverted = True
        }
            runner.RunActive(options)
        Catch ex As Exception
            MsgBox("ROBONATIVE: " & ex.Message, MsgBoxStyle.Exclamation, "ROBONATIVE")
        End Try
    End Sub

    ''' <summary>
    ''' Like most of the short handlers below, builds one rule object around the session and runs it
    ''' at once, with no busy flag and no Try of its own.
    ''' </summary>
    Private Sub Draw_OnExecute(Context As Inventor.NameValueMap)
        Dim Draw As New ThisRule_Draw(_inventor, Me, False, Nothing)
        Draw.Main()
    End Sub
    ''' <summary>
    ''' Opens the settings window modally with ShowDialog, so the handler does not return until the
    ''' window closes. The window receives this instance as well as the session.
    ''' </summary>
    Private Sub Settings_OnExecute(Context As Inventor.NameValueMap)
        Dim form As New Global.EVTAVO.EVTAVO.Okno_ustawien(_inventor, Me)
        form.ShowDialog()
    End Sub

    Private Sub BOM_OnExecute(Context As Inventor.NameValueMap)
        Dim BOM As New ThisRule_BOM(_inventor, Me)
        BOM.Main()
    End Sub
    Private Sub SheetUp_OnExecute(Context As Inventor.NameValueMap)
        Dim sheetUp As New ThisRule_SheetUp(_inventor, Me)
        sheetUp.Main()
    End Sub
    Private Sub SheetDown_OnExecute(Context As Inventor.NameValueMap)
        Dim sheetDown As New ThisRule_SheetDown(_inventor, Me)
        sheetDown.Main()
    End Sub

    ''' <summary>
    ''' ROBO SAVE goes through UruchomRoboSave, which drops the success flag that TryUruchomRoboSave
    ''' returns. TryUruchomRoboSave already catches and shows its own exceptions.
    ''' </summary>
    Private Sub Save_OnExecute(Context As Inventor.NameValueMap)
        Try
            UruchomRoboSave(_inventor)
        Catch ex As Exception
            MsgBox("Błąd wykonania ROBO SAVE: " & ex.Message)
        End Try
    End Sub
    Private Sub ChangeRef_OnExecute(Context As Inventor.NameValueMap)
        Dim changeRef As New ThisRule_ROBOCHANGEREFERENCE(_inventor)
        changeRef.Main()
    End Sub
    Private Sub CopyIDW_OnExecute(Context As Inventor.NameValueMap)
        Dim copyIDW As New ThisRule_ROBOCOPYIDW(_inventor, False)
        copyIDW.Start()
    End Sub
    Private Sub KeepOrigin_OnExecute(Context As Inventor.NameValueMap)
        Dim keepOrigin As New ThisRule_ROBOKEEPORIGIN(_inventor)
        keepOrigin.Start()
    End Sub
    Private Sub TitleBlockFix_OnExecute(Context As Inventor.NameValueMap)
        Dim Title As New ThisRule_ROBOTITLEBLOCK(_inventor, False)
        Title.Start()
    End Sub
    Private Sub Quantity_OnExecute(Context As Inventor.NameValueMap)
        Dim Quantity As New ThisRule_ROBOQUANTITY(_inventor)
        Quantity.Start()
    End Sub
    Private Sub PdfDxf_OnExecute(Context As Inventor.NameValueMap)
        Dim PdfDxf As New ThisRule_PDF_DXF(_inventor)
        PdfDxf.Start()
    End Sub

    Private Sub LaserDxf_OnExecute(Context As Inventor.NameValueMap)
        Dim laserDxf As New ThisRule_DXF_LASER(_inventor)
        laserDxf.Start()
    End Sub
    Private Sub Form_OnExecute(Context As Inventor.NameValueMap)
        Dim Form As New ThisRule_ROBOFORM(_inventor)

        Form.Start()
    End Sub
    Private Sub Centerline_OnExecute(Context As Inventor.NameValueMap)
        Dim Centerline As New ThisRule_ROBOCENTERLINE(_inventor)

        Centerline.Start()
    End Sub
    Private Sub HeatManual_OnExecute(Context As Inventor.NameValueMap)
        Dim HeatManual As New ThisRule_ROBOHEATMANUAL(_inventor)

        HeatManual.Start()
    End Sub
    Private Sub DimEdit_OnExecute(Context As Inventor.NameValueMap)
        Dim DimEdit As New ThisRule_ROBODIMEDIT(_inventor)

        DimEdit.Start()
    End Sub
    Private Sub CloseModel_OnExecute(Context As Inventor.NameValueMap)
        Dim CloseModel As New ThisRule_ROBOCLOSEMODEL(_inventor)

        CloseModel.Start()
    End Sub
    Private Sub StepExport_OnExecute(Context As Inventor.NameValueMap)
        Dim STP As New ThisRule_STP(_inventor)

        STP.Start()
    End Sub
    Private Sub Open_OnExecute(Context As Inventor.NameValueMap)
        ' Open, Close and Neutral share ThisRule_OPEN_CLOSE and differ only in the StateMode
        ' value; the third argument is True in all three.
        Dim Open As New ThisRule_OPEN_CLOSE(_inventor, ThisRule_OPEN_CLOSE.StateMode.Open, True)
        Open.Start()
    End Sub
    Private Sub Close_OnExecute(Context As Inventor.NameValueMap)
        Dim Closing As New ThisRule_OPEN_CLOSE(_inventor, ThisRule_OPEN_CLOSE.StateMode.Close, True)
        Closing.Start()
    End Sub
    Private Sub Neutral_OnExecute(Context As Inventor.NameValueMap)
        Dim Neutral As New ThisRule_OPEN_CLOSE(_inventor, ThisRule_OPEN_CLOSE.StateMode.Neutral, True)
        Neutral.Start()
    End Sub
    Private Sub Background_OnExecute(Context As Inventor.NameValueMap)
        Dim Background As New ThisRule_BACKGROUND(_inventor)

        Background.Start()
    End Sub
    Private Sub ImageExport_OnExecute(Context As Inventor.NameValueMap)
        Dim Image As New ThisRule_IMAGE(_inventor)

        Image.Start()
    End Sub
    Private Sub FeaturesOn_OnExecute(Context As Inventor.NameValueMap)

        ' ROBO ON and ROBO OFF share ThisRule_PLANE_ON_OFF. The first flag is True for on and
        ' False for off, and the second is False for both.
        Dim oPartcomp As New ThisRule_PLANE_ON_OFF(_inventor, True, False)

        oPartcomp.Start()
    End Sub
    Private Sub FeaturesOff_OnExecute(Context As Inventor.NameValueMap)

        Dim oPartcomp As New ThisRule_PLANE_ON_OFF(_inventor, False, False)

        oPartcomp.Start()
    End Sub
    Private Sub ROBOEND_OnExecute(Context As Inventor.NameValueMap)

        ' Opens the ROBO END window after two checks, in this order: the active document must be
        ' an assembly, and its active model state must be the one named [Główny]. A failed check
        ' shows a message and returns before any window is touched. Any other exception is
        ' reported with MsgBox.
        Try
            ' 1) Blokada: uruchamiamy TYLKO na złożeniu
            Dim asmDoc = TryCast(_inventor.ActiveDocument, Inventor.AssemblyDocument)
            If asmDoc Is Nothing Then
                System.Windows.Forms.MessageBox.Show(
                "Aktywny dokument nie jest złożeniem. Otwórz dokument złożenia i spróbuj ponownie.",
                "Niepoprawny dokument",
                System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' 1a) Blokada: uruchamiamy TYLKO w stanie modelu "[Główny]"
            Try
                ' ModelStates is read late-bound through CObj. If reading the state throws, the
                ' empty Catch lets the handler continue as if the state were correct.
                Dim curState As String = CStr(CObj(asmDoc.ComponentDefinition).ModelStates.ActiveModelState.Name)
                ' The match ignores only letter case, so any other model state name blocks the
                ' tool.
                If Not String.Equals(curState, "[Główny]", StringComparison.OrdinalIgnoreCase) Then
                    System.Windows.Forms.MessageBox.Show(
                    "Przełącz stan modelu na 'Główny' i spróbuj ponownie.",
                    "Niepoprawny stan modelu",
                    System.Windows.Forms.MessageBoxButtons.OK,
                    System.Windows.Forms.MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Catch
                ' ignorujemy błędy pobierania stanu
            End Try

            ' 2) Jedna instancja okna; jeśli już jest, wyciągnij na wierzch
            If _roboEndWindow Is Nothing OrElse Not _roboEndWindow.IsLoaded Then
                ' Owner is set to the Inventor main frame handle through WindowInteropHelper
                ' before Show, so the WPF window is owned by Inventor's window. The helper is
                ' needed only for that assignment.
                _roboEndWindow = New ROBOEND(_inventor)
                Dim parentHwnd As New IntPtr(_inventor.MainFrameHWND)
                Dim win = New System.Windows.Interop.WindowInteropHelper(_roboEndWindow) With {
                .Owner = parentHwnd
            }
                ' Show is modeless, so the handler returns while the window stays open.
                _roboEndWindow.Show()
            Else
                ' An open window is restored and brought forward instead of a second one being
                ' created.
                _roboEndWindow.WindowState = System.Windows.WindowState.Normal
                _roboEndWindow.Activate()
            End If

        Catch ex As Exception
            MsgBox("Błąd przy otwieraniu ROBO END: " & ex.Message)
        End Try

    End Sub
    Private Sub ROBOSTART_OnExecute(Context As Inventor.NameValueMap)
        Try
            ' The workspace check runs before anything else, so ROBO START never opens while
            ' WorkspaceUsageManager.IsWorkspaceConflicted returns True for this session.
            If WorkspaceUsageManager.IsWorkspaceConflicted(_inventor) Then
                System.Windows.Forms.MessageBox.Show(
                "ROBO START jest zablokowany, ponieważ ten sam projekt (workspace) jest otwarty w więcej niż jednej instancji Inventora." & vbCrLf &
                "Zamknij pozostałe Inventor'y z tym projektem lub przełącz projekt.",
                "ROBO START - blokada bezpieczeństwa",
                System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            If _roboStartWindow Is Nothing OrElse Not _roboStartWindow.IsLoaded Then

                _roboStartWindow = New ROBOSTART(_inventor)
                Dim parentHwnd As New IntPtr(_inventor.MainFrameHWND)
                Dim win = New System.Windows.Interop.WindowInteropHelper(_roboStartWindow) With {
                .Owner = parentHwnd
            }
                _roboStartWindow.Show()
            Else

                _roboStartWindow.WindowState = System.Windows.WindowState.Normal
                _roboStartWindow.Activate()
            End If
        Catch ex As Exception
            MsgBox("Błąd przy otwieraniu ROBO START: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ROBO HOLE keeps the button pressed after this handler returns, so its state lives in
    ''' IsButtonPressed and ThisRuleInstance_ROBOHOLE. A set flag with no instance is treated as
    ''' stale and cleared first. Then a live instance is reactivated, or else a new one is started.
    ''' </summary>
    Private Sub RoboHole_OnExecute(Context As Inventor.NameValueMap)
        If IsButtonPressed AndAlso ThisRuleInstance_ROBOHOLE Is Nothing Then
            IsButtonPressed = False
            If _roboHoleButton IsNot Nothing Then
                _roboHoleButton.Pressed = False
            End If
        End If

        If IsButtonPressed Then
            Try
                ' A live instance is asked to ReactivateFromRibbon and the handler stops. If that
                ' call throws, the empty Catch falls through to the already-running message.
                If ThisRuleInstance_ROBOHOLE IsNot Nothing Then
                    ThisRuleInstance_ROBOHOLE.ReactivateFromRibbon()
                    Exit Sub
                End If
            Catch
            End Try
            MsgBox("Narzędzie ROBO HOLE jest już uruchomione.")
        Else
            ' Flag and pressed state are set first; the failure path below undoes both.
            IsButtonPressed = True
            If _roboHoleButton IsNot Nothing Then
                _roboHoleButton.Pressed = True
            End If

            Try
                ThisRuleInstance_ROBOHOLE = New ThisRule_ROBOHOLE(_inventor, Me)
                ' Zawsze odpinamy najpierw - w przypadku wielokrotnego użycia przycisku
                ' nowa instancja mogłaby mieć podwójny handler.
                Try
                    ' A brand-new instance has no subscription yet, so RemoveHandler does nothing.
                    ' Removing before adding keeps at most one ResetRoboHoleButtonState
                    ' subscription.
                    RemoveHandler ThisRuleInstance_ROBOHOLE.OnMiniToolbarClosed, AddressOf ResetRoboHoleButtonState
                Catch
                End Try
                AddHandler ThisRuleInstance_ROBOHOLE.OnMiniToolbarClosed, AddressOf ResetRoboHoleButtonState
                ' Nothing after Main resets the state. It stays pressed until OnMiniToolbarClosed
                ' calls ResetRoboHoleButtonState, or until Main throws and the Catch below clears
                ' it.
                ThisRuleInstance_ROBOHOLE.Main()
            Catch ex As Exception
                ' Jeśli handler został podpięty, ale Main() się wywrócił -
                ' czyścimy handler i reset stanu przycisku, żeby mógł być użyty ponownie.
                Try
                    If ThisRuleInstance_ROBOHOLE IsNot Nothing Then
                        RemoveHandler ThisRuleInstance_ROBOHOLE.OnMiniToolbarClosed, AddressOf ResetRoboHoleButtonState
                    End If
                Catch
                End Try
                ' The failure path matches ResetRoboHoleButtonState: instance, flag and pressed
                ' state are all cleared before the error is shown, so the next click starts fresh.
                ThisRuleInstance_ROBOHOLE = Nothing
                IsButtonPressed = False
                If _roboHoleButton IsNot Nothing Then
                    _roboHoleButton.Pressed = False
                End If
                MsgBox("Błąd ROBO HOLE: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub ROBOCLEANER_OnExecute(Context As Inventor.NameValueMap)
        Try
            ' Checks run in order: the workspace conflict first, then an active assembly. Only
            ' then is the single shared ROBO CLEANER window opened or brought forward.
            If WorkspaceUsageManager.IsWorkspaceConflicted(_inventor) Then
                MessageBox.Show(
                "ROBO CLEANER jest zablokowany, ponieważ ten sam projekt (workspace) jest otwarty w więcej niż jednej instancji Inventora." & vbCrLf &
                "Zamknij pozostałe Inventor'y z tym projektem lub przełącz projekt.",
                "ROBO CLEANER - blokada bezpieczeństwa",
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            Dim asmDoc = TryCast(_inventor.ActiveDocument, Inventor.AssemblyDocument)
            If asmDoc Is Nothing Then
                MessageBox.Show("Aktywny dokument nie jest złożeniem. Otwórz dokument złożenia i spróbuj ponownie.",
                            "Niepoprawny dokument", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            If _roboCleanerWindow Is Nothing OrElse Not _roboCleanerWindow.IsLoaded Then
                _roboCleanerWindow = New ROBOCLEANER(_inventor)
                Dim parentHwnd As New IntPtr(_inventor.MainFrameHWND)
                Dim win = New System.Windows.Interop.WindowInteropHelper(_roboCleanerWindow) With {.Owner = parentHwnd}
                _roboCleanerWindow.Show()
            Else
                _roboCleanerWindow.WindowState = System.Windows.WindowState.Normal
                _roboCleanerWindow.Activate()
            End If
        Catch ex As Exception
            MsgBox("Błąd przy otwieraniu ROBO CLEANER: " & ex.Message)
        End Try
    End Sub
    Private Sub SaveCopyWithDrawing_OnExecute(Context As Inventor.NameValueMap)
        ' Moduł nie posiada dodatkowych ustawień – bez otwierania okna
        ' Start z pustym zestawem opcji
        Dim runner As New ThisRule_SaveCopyWithDrawing(_inventor)
        ' Runs straight away with no window; Start receives Nothing for its options.
        runner.Start(Nothing)
    End Sub

    Private Sub ROBO_LIBRARY_OnExecute(Context As Inventor.NameValueMap)
        Try
            Try
                ' The library update prompt runs first, with Nothing as its argument. Any
                ' exception from it is swallowed, so the browser window still opens.
                LibrarySyncService.PromptForUpdateIfNeeded(Nothing)
            Catch
            End Try

            If _roboLibraryWindow Is Nothing OrElse Not _roboLibraryWindow.IsLoaded Then
                ' The browser is created with a fixed folder path as its second argument.
                _roboLibraryWindow = New ROBO_LIBRARY_Browser(_inventor, "C:\ProgramData\Autodesk\Inventor Addins\ROBO SMART DRAW\Logs")
                Dim parentHwnd As New IntPtr(_inventor.MainFrameHWND)
                Dim win = New System.Windows.Interop.WindowInteropHelper(_roboLibraryWindow) With {.Owner = parentHwnd}
                _roboLibraryWindow.Show()
            Else
                _roboLibraryWindow.WindowState = System.Windows.WindowState.Normal
                _roboLibraryWindow.Activate()
            End If
        Catch ex As Exception
            MsgBox("Błąd przy otwieraniu ROBO LIBRARY: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as ROBO MASS DRAW: the shared flag blocks a second start, the button shows
    ''' pressed while ROBO INSERT runs, and Finally clears both even on an exception. Here the
    ''' button field is checked for Nothing first.
    ''' </summary>
    Private Sub RoboInsert_OnExecute(Context As Inventor.NameValueMap)
        If IsButtonPressed Then
            MsgBox("Narzędzie ROBO INSERT jest już uruchomione.")
            Exit Sub
        End If

        Try
            IsButtonPressed = True
            If _roboInsertButton IsNot Nothing Then _roboInsertButton.Pressed = True

            Dim rule = New ThisRule_ROBOINSERT(_inventor)
            rule.Start()
        Catch ex As Exception
            MsgBox("Błąd ROBO INSERT: " & ex.Message)
        Finally
            IsButtonPressed = False
            If _roboInsertButton IsNot Nothing Then _roboInsertButton.Pressed = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns the tab with this internal name, creating it only when none of the ribbon's tabs has
    ''' that name. Scanning first means the indexer is called only for a name known to exist, and
    ''' the GUID is used only on creation.
    ''' </summary>
    Private Function EnsureRibbonTab(ribbon As Inventor.Ribbon, displayName As String, internalName As String, guid As String) As Inventor.RibbonTab
        If ribbon.RibbonTabs.Cast(Of Inventor.RibbonTab).Any(Function(tab) tab.InternalName = internalName) Then
            Return ribbon.RibbonTabs(internalName)
        Else
            Return ribbon.RibbonTabs.Add(displayName, internalName, guid, "", False, False)
        End If
    End Function

    ''' <summary>
    ''' Same check-then-add as EnsureRibbonTab, one level down, for a panel on the given tab.
    ''' </summary>
    Private Function EnsureRibbonPanel(ribbonTab As Inventor.RibbonTab, displayName As String, internalName As String, guid As String) As Inventor.RibbonPanel
        If ribbonTab.RibbonPanels.Cast(Of Inventor.RibbonPanel).Any(Function(panel) panel.InternalName = internalName) Then
            Return ribbonTab.RibbonPanels(internalName)
        Else
            Return ribbonTab.RibbonPanels.Add(displayName, internalName, guid, "", False)
        End If
    End Function

    ''' <summary>
    ''' Tabs and panels on the four ribbons, and the Settings button, which needs no licence: it is
    ''' where licences are fetched. Safe to call again: existing tabs, panels and buttons are reused.
    ''' </summary>
    Private Sub EnsureCoreUI()
        Dim ribbons = _inventor.UserInterfaceManager.Ribbons

        ' Ensures the four tab and panel pairs, and gives the drawing tab its two extra panels.
        ' EnsureRibbonControls later fetches all six panels by these internal names.
        Dim asmTab = EnsureRibbonTab(ribbons("Assembly"), "TELDENEX", TAB_ASM, GUID_TAB_ASM)
        EnsureRibbonPanel(asmTab, "TELDENEX", PANEL_ASM, GUID_PANEL_ASM)

        Dim partTab = EnsureRibbonTab(ribbons("Part"), "TELDENEX", TAB_PART, GUID_TAB_PART)
        EnsureRibbonPanel(partTab, "TELDENEX", PANEL_PART, GUID_PANEL_PART)

        Dim dwgTab = EnsureRibbonTab(ribbons("Drawing"), "TELDENEX", TAB_DWG, GUID_TAB_DWG)
        EnsureRibbonPanel(dwgTab, "TELDENEX", PANEL_DWG, GUID_PANEL_DWG)
        EnsureRibbonPanel(dwgTab, "ZAPIS", PANEL_DWG_COMMON, GUID_PANEL_DWG_COMMON)
        EnsureRibbonPanel(dwgTab, "EXTRAS", PANEL_DWG_EXTRAS, GUID_PANEL_DWG_EXTRAS)

        Dim zeroTab = EnsureRibbonTab(ribbons("ZeroDoc"), "TELDENEX", TAB_ZERO, GUID_TAB_ZERO)
        EnsureRibbonPanel(zeroTab, "TELDENEX", PANEL_ZERO, GUID_PANEL_ZERO)

        ' Created unconditionally, unlike every button in EnsureLicensedButtons; it is the only
        ' button field this method sets.
        _settingsButton = GetOrCreateButtonDefinition("ROBO_SETTINGS_BTN", "ROBO SETTINGS", "Ustawienia i licencje",
                                                      Inventor.CommandTypesEnum.kNonShapeEditCmdType,
                                                      My.Resources.EVTAVO_SETTINGS_16x16, My.Resources.EVTAVO_SETTINGS_32_32,
                                                      AddressOf Settings_OnExecute)
    End Sub

    ''' <summary>
    ''' Every other button, each behind its licence feature key (the settings window's sections). A
    ''' feature with no valid date leaves its field Nothing, so the button is not placed.
    ''' </summary>
    Private Sub EnsureLicensedButtons()
        ' All buttons share one command type. Creation order here has no effect on placement;
        ' EnsureRibbonControls decides panel and order.
        Dim cmd = Inventor.CommandTypesEnum.kNonShapeEditCmdType

        ' EVTAVO: rysunki, BOM, zapis
        _massDrawButton = TryCreateLicensedButton("EVTAVO", "ROBO MASS DRAW", "ROBO_MASS_DRAW_BTN", "Rysunki wszystkich części złożenia", cmd, My.Resources.ROBO_DRAW_OKRAG_16x16, My.Resources.ROBO_DRAW_OKRAG_32x32, AddressOf MassDraw_OnExecute)
        _roboNativeButton = TryCreateLicensedButton("EVTAVO", "ROBO NATIVE", "ROBO_NATIVE_BTN", "Otwory importowanej bryły jako natywne otwory", cmd, My.Resources.ROBO_NATIVE_16x16, My.Resources.ROBO_NATIVE_32x32, AddressOf RoboNative_OnExecute)
        _drawButton = TryCreateLicensedButton("EVTAVO", "ROBO DRAW", "ROBO_DRAW_BTN", "Rysunek z wymiarami", cmd, My.Resources.ROBO_DRAW_16x16_CYRKIEL, My.Resources.ROBO_DRAW_32x32_CYRKIEL, AddressOf Draw_OnExecute)
        _bomButton = TryCreateLicensedButton("EVTAVO", "ROBO BOM", "ROBO_BOM_BTN", "BOM.xls złożenia", cmd, My.Resources.BOM_16x16, My.Resources.BOM_32x32, AddressOf BOM_OnExecute)
        _quantityButton = TryCreateLicensedButton("EVTAVO", "ROBO QUANTITY", "ROBO_QUANTITY_BTN", "Ilości sztuk na rysunkach", cmd, My.Resources.ROBO_QUANTITY_16x16, My.Resources.ROBO_QUANTITY_32x32, AddressOf Quantity_OnExecute)
        _sheetUpButton = TryCreateLicensedButton("EVTAVO", "ROBO SHEET UP", "ROBO_SHEET_UP_BTN", "Arkusz o rozmiar większy", cmd, My.Resources.EVTAVO_SHEET_UP_16x16, My.Resources.EVTAVO_SHEET_UP_32x32, AddressOf SheetUp_OnExecute)
        _sheetDownButton = TryCreateLicensedButton("EVTAVO", "ROBO SHEET DOWN", "ROBO_SHEET_DOWN_BTN", "Arkusz o rozmiar mniejszy", cmd, My.Resources.EVTAVO_SHEET_DOWN_16x16, My.Resources.EVTAVO_SHEET_DOWN_32x32, AddressOf SheetDown_OnExecute)
        _saveButton = TryCreateLicensedButton("EVTAVO", "ROBO SAVE", "ROBO_SAVE_BTN", "Zapis rysunku z aktualizacją danych", cmd, My.Resources.ROBO_SAVE_16x16, My.Resources.ROBO_SAVE_32x32, AddressOf Save_OnExecute)
        ' ROBO INSPECTOR is gated twice: here by date, and again at click time by
        ' LicenseCacheManager.IsFeatureActive.
        _roboInspectorButton = TryCreateLicensedButton("EVTAVO", "ROBO INSPECTOR", "ROBO_INSPECTOR_BTN", "Kontrola otworów i kolizji", cmd, My.Resources.ROBO_INSPECTOR_16x16, My.Resources.ROBO_INSPECTOR_32x32, AddressOf RoboInspector_OnExecute)

        ' ROBOEXTRAS_DRAW: dodatki rysunkowe
        _changeRefButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO CHANGE REFERENCE", "ROBO_CHANGE_REFERENCE_BTN", "Zmiana modelu widoku", cmd, My.Resources.ROBO_CHANGE_REFERENCE_16x16, My.Resources.ROBO_CHANGE_REFERENCE_32x32, AddressOf ChangeRef_OnExecute)
        _copyIdwButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO COPY IDW", "ROBO_COPY_IDW_BTN", "Rysunek na aktualnym szablonie", cmd, My.Resources.ROBO_COPY_IDW_16x16, My.Resources.ROBO_COPY_IDW_32x32, AddressOf CopyIDW_OnExecute)
        _keepOriginButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO KEEP ORIGIN", "ROBO_KEEP_ORIGIN_BTN", "Przełącz ROBO_KEEP_ORIGIN", cmd, My.Resources.ROBO_KEEP_ORIGIN_16x16, My.Resources.ROBO_KEEP_ORIGIN_32x32, AddressOf KeepOrigin_OnExecute)
        _titleBlockFixButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO TITLEBLOCK", "ROBO_TITLEBLOCK_BTN", "Naprawa tabelki i symboli", cmd, My.Resources.ROBO_TITLEBLOCK_16x16, My.Resources.ROBO_TITLEBLOCK_32x32, AddressOf TitleBlockFix_OnExecute)
        _pdfDxfButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO PDF/DXF", "ROBO_PDF_DXF_BTN", "Eksport PDF, DXF i STEP", cmd, My.Resources.DXF_PDF_16x16, My.Resources.DXF_PDF_32x32, AddressOf PdfDxf_OnExecute)
        ' A created laser definition is placed only when RoboLaserAccess.CanExport also allows it,
        ' as checked in EnsureRibbonControls.
        _laserDxfButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO DXF LASER", "ROBO_DXF_LASER_BTN", "DXF do cięcia laserem", cmd, My.Resources.ROBO_LASER_16x16, My.Resources.ROBO_LASER_32x32, AddressOf LaserDxf_OnExecute)
        _formButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO FORM", "ROBO_FORM_BTN", "Uwagi i symbol naroża", cmd, My.Resources.ROBO_FORM_16x16, My.Resources.ROBO_FORM_32x32, AddressOf Form_OnExecute)
        _centerlineButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO CENTERLINE", "ROBO_CENTERLINE_BTN", "Osie na wszystkich widokach", cmd, My.Resources.ROBO_CENTERLINE_16x16, My.Resources.ROBO_CENTERLINE_32x32, AddressOf Centerline_OnExecute)
        _heatManualButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO HEAT MANUAL", "ROBO_HEAT_MANUAL_BTN", "Obróbka cieplna i twardość", cmd, My.Resources.ROBO_HEAT_16x16, My.Resources.ROBO_HEAT_32x32, AddressOf HeatManual_OnExecute)
        _dimEditButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO DIM EDIT", "ROBO_DIM_EDIT_BTN", "Szablon tekstu i tolerancji wymiaru", cmd, My.Resources.ROBO_ADDITIONAL_DIMENSION_16x16, My.Resources.ROBO_ADDITIONAL_DIMENSION_32x32, AddressOf DimEdit_OnExecute)
        _closeModelButton = TryCreateLicensedButton("ROBOEXTRAS_DRAW", "ROBO CLOSE MODEL", "ROBO_CLOSE_MODEL_BTN", "Zapis rysunku i zamknięcie modelu", cmd, My.Resources.ROBO_SHUT_DRAWING_16x16, My.Resources.ROBO_SHUT_DRAWING_32x32, AddressOf CloseModel_OnExecute)

        ' ROBOEXTRAS_MODEL: dodatki modelowe
        _stepExportButton = TryCreateLicensedButton("ROBOEXTRAS_MODEL", "ROBO STEP", "ROBO_STEP_BTN", "Eksport STEP", cmd, My.Resources.ROBO_STEP_16x16, My.Resources.ROBO_STEP_32x32, AddressOf StepExport_OnExecute)
        _openButton = TryCreateLicensedButton("ROBOEXTRAS_MODEL", "ROBO OPEN", "ROBO_OPEN_BTN", "Stan otwarty", cmd, My.Resources.ROBO_OPEN_16x16, My.Resources.ROBO_OPEN_32x32, AddressOf Open_OnExecute)
        _closeButton = TryCreateLicensedButton("ROBOEXTRAS_MODEL", "ROBO CLOSE", "ROBO_CLOSE_BTN", "Stan zamknięty", cmd, My.Resources.ROBO_CLOSE_16x16, My.Resources.ROBO_CLOSE_32x32, AddressOf Close_OnExecute)
        _neutralButton = TryCreateLicensedButton("ROBOEXTRAS_MODEL", "ROBO NEUTRAL", "ROBO_NEUTRAL_BTN", "Stan neutralny", cmd, My.Resources.ROBO_NEUTRAL_16x16, My.Resources.ROBO_NEUTRAL_32x32, AddressOf Neutral_OnExecute)
        _backgroundButton = TryCreateLicensedButton("ROBOEXTRAS_MODEL", "ROBO BACKGROUND", "ROBO_BACKGROUND_BTN", "Przełącz schemat kolorów", cmd, My.Resources.ROBO_BACKGROUND_16x16, My.Resources.ROBO_BACKGROUND_32x32, AddressOf Background_OnExecute)
        _imageButton = TryCreateLicensedButton("ROBOEXTRAS_MODEL", "ROBO IMAGE", "ROBO_IMAGE_BTN", "Obraz widoku", cmd, My.Resources.ROBO_IMAGE_16x16, My.Resources.ROBO_IMAGE_32x32, AddressOf ImageExport_OnExecute)
        _featuresOnButton = TryCreateLicensedButton("ROBOEXTRAS_MODEL", "ROBO ON", "ROBO_FEATURES_ON_BTN", "Pokaż elementy konstrukcyjne", cmd, My.Resources.ROBO_PLANE_ON_16x16, My.Resources.ROBO_PLANE_ON_32x32, AddressOf FeaturesOn_OnExecute)
        _featuresOffButton = TryCreateLicensedButton("ROBOEXTRAS_MODEL", "ROBO OFF", "ROBO_FEATURES_OFF_BTN", "Ukryj elementy konstrukcyjne", cmd, My.Resources.ROBO_PLANE_OFF_16x16, My.Resources.ROBO_PLANE_OFF_32x32, AddressOf FeaturesOff_OnExecute)

        ' ROBOPROJECT: projekt
        _roboEndButton = TryCreateLicensedButton("ROBOPROJECT", "ROBO END", "ROBO_END_BTN", "Dokumentacja końcowa projektu", cmd, My.Resources.ROBO_END_16x16_ok, My.Resources.ROBO_END_32x32_ok, AddressOf ROBOEND_OnExecute)
        _roboStartButton = TryCreateLicensedButton("ROBOPROJECT", "ROBO START", "ROBO_START_BTN", "Nowy projekt", cmd, My.Resources.ROBO_START_16x16, My.Resources.ROBO_START_32x32, AddressOf ROBOSTART_OnExecute)
        _saveCopyWithDrawingButton = TryCreateLicensedButton("ROBOPROJECT", "ROBO COPY", "ROBO_SAVE_COPY_WITH_DRAWING_BTN", "Kopia komponentu z rysunkiem", cmd, My.Resources.OTW_16x16, My.Resources.OTW_32x32, AddressOf SaveCopyWithDrawing_OnExecute)

        ' ROBOHOLE, ROBOCLEANER, ROBOLIBRARY
        _roboHoleButton = TryCreateLicensedButton("ROBOHOLE", "ROBO HOLE", "ROBO_HOLE_BTN", "Otwory i łączniki między częściami", cmd, My.Resources.ROBO_HOLE_16x16, My.Resources.ROBO_HOLE_32x32, AddressOf RoboHole_OnExecute)
        _roboInsertButton = TryCreateLicensedButton("ROBOHOLE", "ROBO INSERT", "ROBO_INSERT_BTN", "Łączniki w istniejących otworach", cmd, My.Resources.ROBO_INSERT_16x16, My.Resources.ROBO_INSERT_32x32, AddressOf RoboInsert_OnExecute)
        _roboCleanerButton = TryCreateLicensedButton("ROBOCLEANER", "ROBO CLEANER", "ROBO_CLEANER_BTN", "Kopia projektu z nowymi nazwami", cmd, My.Resources.ROBO_CLEANER_OKRAG_16x16, My.Resources.ROBO_CLEANER_OKRAG_32x32, AddressOf ROBOCLEANER_OnExecute)
        _roboLibraryButton = TryCreateLicensedButton("ROBOLIBRARY", "ROBO LIBRARY", "ROBO_LIBRARY_BTN", "Biblioteka elementów", cmd, My.Resources.ROBO_LIBRARY_16x16, My.Resources.ROBO_LIBRARY_32x32, AddressOf ROBO_LIBRARY_OnExecute)
    End Sub

    ' Handler resetujący stan przycisku ROBOHOLE, gdy zamknięty został
    ' MiniToolbarControl (Escape / kliknięcie poza toolbarem w modelu).
    Private Sub ResetRoboHoleButtonState(sender As Object, e As EventArgs)
        ' Odpinamy handler, żeby uniknąć wielokrotnego odpalania
        Try
            ' The handler is detached before the field is cleared, because once
            ' ThisRuleInstance_ROBOHOLE is Nothing it can no longer be removed from that instance.
            If ThisRuleInstance_ROBOHOLE IsNot Nothing Then
                RemoveHandler ThisRuleInstance_ROBOHOLE.OnMiniToolbarClosed, AddressOf ResetRoboHoleButtonState
            End If
        Catch
        End Try

        ' Clearing the instance makes the next RoboHole_OnExecute start a new run instead of
        ' reactivating. Resetting the flag also releases ROBO MASS DRAW and ROBO INSERT, which
        ' check the same flag.
        ThisRuleInstance_ROBOHOLE = Nothing
        IsButtonPressed = False
        If _roboHoleButton IsNot Nothing Then
            _roboHoleButton.Pressed = False
        End If
    End Sub

    ' Zwraca True gdy ROBO SAVE wykonał się bez blokujących błędów.
    Public Function TryUruchomRoboSave(app As Inventor.Application) As Boolean
        Try
            ' Passes the active design project's workspace path, the drawings folder name and two
            ' lists from the user settings. Regex.Replace turns every comma into a semicolon, so
            ' "a,b;c" arrives as "a;b;c". Any exception, including one from reading the active
            ' project, is shown in a message box and returns False.
            Dim result = RoboSaveProxy.ExecuteSaveManual(app,
                                                       app.DesignProjectManager.ActiveDesignProject.WorkspacePath,
                                                       RoboFolders.DrawingsName,
                                                       Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"),
                                                       Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))
            ' Each of the three result flags means failure, so any one of them returns False. No
            ' message is shown here for them.
            If result.BrakBom Then
                Return False
            End If
            If result.BrakWBom Then
                Return False
            End If
            If result.BladZapisu Then
                Return False
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show("Błąd uruchamiania ROBO SAVE: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for callers that do not need the result; the Boolean from TryUruchomRoboSave is
    ''' discarded.
    ''' </summary>
    Public Sub UruchomRoboSave(app As Inventor.Application)
        TryUruchomRoboSave(app)
    End Sub


    ''' <summary>
    ''' Adds btn to panel unless the panel already has a control with the same internal name,
    ''' compared case-insensitively, so reruns and shared definitions never give duplicates on one
    ''' panel. Nothing for either argument is skipped.
    ''' </summary>
    Private Sub AddIfNotExists(panel As Inventor.RibbonPanel, btn As Inventor.ButtonDefinition)
        If panel Is Nothing OrElse btn Is Nothing Then Exit Sub

        ' A failure on one control is swallowed, so the remaining buttons in EnsureRibbonControls
        ' are still placed.
        Try
            Dim exists As Boolean = panel.CommandControls.Cast(Of Inventor.CommandControl).Any(Function(cc) String.Equals(cc.InternalName, btn.InternalName, StringComparison.OrdinalIgnoreCase))

            If Not exists Then
                ' No target control is named, so the button is appended at the panel's end, with
                ' the small icon and its text shown.
                panel.CommandControls.AddButton(btn, False, True, "", False)
            End If
        Catch
            ' Ignoruj błędy dodawania kontrolki
        End Try
    End Sub

    ''' <summary>
    ''' Reruns the constructor's three steps in the same order after licences change, so newly
    ''' licensed buttons get definitions and controls. The whole sequence shares one empty Catch, so
    ''' an exception in one step skips the steps after it without a message.
    ''' </summary>
    Public Sub RefreshAfterLicenseReload()
        Try
            EnsureCoreUI()
            EnsureLicensedButtons()
            EnsureRibbonControls()
        Catch
        End Try
    End Sub

    Private Sub RoboInspector_OnExecute(Context As Inventor.NameValueMap)
        Try
            ' Opens the single inspector window. The licence is checked again through
            ' IsFeatureActive, and an assembly must be active.
            If Not LicenseCacheManager.IsFeatureActive("EVTAVO") Then
                MessageBox.Show("Brak aktywnej licencji ROBOPAKIET.", "ROBO INSPECTOR")
                Return
            End If

            Dim asmDoc = TryCast(_inventor.ActiveDocument, Inventor.AssemblyDocument)
            If asmDoc Is Nothing Then
                MessageBox.Show("Otwórz złożenie, aby uruchomić ROBO INSPECTOR.", "ROBO INSPECTOR")
                Return
            End If

            If _roboInspectorWindow Is Nothing OrElse Not _roboInspectorWindow.IsLoaded Then
                Dim window As New ROBOINSPECTOR(_inventor)
                Dim interopHelper As New System.Windows.Interop.WindowInteropHelper(window)
                interopHelper.Owner = New IntPtr(_inventor.MainFrameHWND)
                ' Attached before Show so that closing the window always clears the field through
                ' RoboInspectorWindow_Closed.
                AddHandler window.Closed, AddressOf RoboInspectorWindow_Closed
                window.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                _roboInspectorWindow = window
                window.Show()
                ' Positioning has to follow Show. Before Show the window has no handle, and
                ' PositionInspectorAtRight returns without moving it when the handle is zero.
                PositionInspectorAtRight(window)
            Else
                ' Only a minimized window is restored; a maximized one keeps its state and is then
                ' moved and activated.
                If _roboInspectorWindow.WindowState = System.Windows.WindowState.Minimized Then
                    _roboInspectorWindow.WindowState = System.Windows.WindowState.Normal
                End If
                PositionInspectorAtRight(_roboInspectorWindow)
                _roboInspectorWindow.Activate()
            End If
        Catch ex As Exception
            MessageBox.Show("Błąd otwierania ROBO INSPECTOR: " & ex.Message, "ROBO INSPECTOR")
        End Try
    End Sub

    ''' <summary>
    ''' Detaches itself from the closed window, and clears the field only when it still points at
    ''' that window. A Closed event from an older window therefore cannot clear the reference to a
    ''' newer one.
    ''' </summary>
    Private Sub RoboInspectorWindow_Closed(sender As Object, e As EventArgs)
        Dim window = TryCast(sender, ROBOINSPECTOR)
        If window IsNot Nothing Then
            RemoveHandler window.Closed, AddressOf RoboInspectorWindow_Closed
        End If

        If Object.ReferenceEquals(_roboInspectorWindow, window) Then
            _roboInspectorWindow = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Moves the window to the top right of the working area on the screen that shows Inventor's
    ''' main frame, keeping its size. Take a working area from 0,0 to 1920,1040 and a 400 by 600
    ''' window: x = max(0, 1920 - 400 - 16) = 1504 and y = max(0, min(48, 1040 - 600 - 16)) = 48. A
    ''' window 1000 tall gets min(48, 24) = 24, and one taller than the area is clamped to 0.
    ''' </summary>
    Private Sub PositionInspectorAtRight(window As ROBOINSPECTOR)
        Dim hwnd = (New System.Windows.Interop.WindowInteropHelper(window)).Handle
        If hwnd = IntPtr.Zero Then Return

        Dim rect As InspectorWindowRect
        ' If GetWindowRect fails, the window is left where it is and no error is raised.
        If Not InspectorGetWindowRect(hwnd, rect) Then
            Return
        End If

        Dim mainScreen = System.Windows.Forms.Screen.FromHandle(New IntPtr(_inventor.MainFrameHWND))
        Dim workingArea = mainScreen.WorkingArea

        Dim width As Integer = rect.Right - rect.Left
        Dim height As Integer = rect.Bottom - rect.Top
        Dim targetX As Integer = Math.Max(workingArea.Left, workingArea.Right - width - 16)
        Dim targetY As Integer = Math.Max(workingArea.Top, Math.Min(workingArea.Top + 48, workingArea.Bottom - height - 16))

        ' Flags &H10, &H4 and &H1 are SWP_NOACTIVATE, SWP_NOZORDER and SWP_NOSIZE, so only the
        ' position changes and the zero width and height are ignored. A failure becomes a
        ' Win32Exception with the last error code, which RoboInspector_OnExecute catches and
        ' shows.
        If Not InspectorSetWindowPos(hwnd, IntPtr.Zero, targetX, targetY, 0, 0, &H10 Or &H4 Or &H1) Then
            Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If
    End Sub

    ''' <summary>
    ''' A user32 import under a private name. SetLastError:=True is what makes
    ''' Marshal.GetLastWin32Error return the error of a failed call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True, EntryPoint:="GetWindowRect")>
    Private Shared Function InspectorGetWindowRect(hwnd As IntPtr, ByRef rectangle As InspectorWindowRect) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True, EntryPoint:="SetWindowPos")>
    Private Shared Function InspectorSetWindowPos(hwnd As IntPtr, insertAfter As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, flags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Matches the Win32 RECT layout: four 32-bit integers in left, top, right, bottom order, laid
    ''' out sequentially as VB structures are by default. The field order must not change, since
    ''' GetWindowRect fills the fields by position.
    ''' </summary>
    Private Structure InspectorWindowRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Sets Visible on the first control whose internal name matches, case-insensitively, then
    ''' stops. When no control matches, nothing changes.
    ''' </summary>
    Private Sub SetControlVisibility(panel As Inventor.RibbonPanel, internalName As String, isVisible As Boolean)
        For Each cc As Inventor.CommandControl In panel.CommandControls
            If String.Equals(cc.InternalName, internalName, StringComparison.OrdinalIgnoreCase) Then
                cc.Visible = isVisible
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recreates the licensed definitions and places them again, which re-evaluates
    ''' RoboLaserAccess.CanExport for the laser control. Unlike RefreshAfterLicenseReload, it skips
    ''' EnsureCoreUI and has no Catch, so it depends on the tabs and panels already existing.
    ''' </summary>
    Public Sub RefreshLaserDxfButton()
        EnsureLicensedButtons()
        EnsureRibbonControls()
    End Sub

End Class
