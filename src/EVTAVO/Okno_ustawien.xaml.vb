' Settings window for the Inventor add-in. It loads My.Settings values into checkboxes and combo
' boxes, writes them back and persists them on OK, and greys out each UI section whose license
' features are not active in the local license cache. On Loaded it resolves the login id, loads
' that cache and calls ApplyLicenseGate, which builds the section-to-feature map on first use and
' sets _uiUnlocked, the flag OK checks before saving. The library handlers pick or create a .mycc
' library, can set its admin password and manifest, and check, run or clear sync. RefreshLabels
' re-applies localized texts whenever the language changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports Microsoft.Win32

Namespace EVTAVO
Partial Public Class Okno_ustawien
    Inherits Window

    ''' <summary>
    ''' Passed to the login-id resolver and to the child editor windows that need the Inventor
    ''' session; it may be Nothing when the caller passes none, so every use hands it on unchanged.
    ''' </summary>
    Private _invApp As Inventor.Application
    ''' <summary>
    ''' Optional ribbon-button holder; it is Nothing when the one-argument constructor is used, so
    ''' each call on it is guarded with IsNot Nothing.
    ''' </summary>
    Private ReadOnly _myButtons As MyButton
    ''' <summary>
    ''' Set only in the Loaded handler; the license and status buttons resolve their own login id
    ''' again instead of reading this field.
    ''' </summary>
    Private _loginId As String = ""
    ''' <summary>
    ''' Mirrors the enabled state of BtnOK as set by ApplyLicenseGate; it stays False until that
    ''' method finds at least one active section, so OK refuses to save before the window has
    ''' loaded.
    ''' </summary>
    Private _uiUnlocked As Boolean = False

    ' ==========================================================================
    '  FEATURE GATING - mapowanie sekcji UI na wymagane uprawnienia
    '  Jesli _featureSections(kontrolka) zawiera co najmniej jedna feature
    '  ktora jest w aktywnym cache licencji -> kontrolka jest Enabled.
    '  W przeciwnym razie - wyszarzona (Enabled=False).
    '
    '  Queries w ApplyLicenseGate uzywaja LicenseCacheManager.IsFeatureActive.
    ' ==========================================================================
    Private _featureSections As Dictionary(Of FrameworkElement, String())
    ''' <summary>
    ''' Feature list for rowDrawingFolder: any one active license of these seven unlocks that row,
    ''' so it is the widest gate in the map.
    ''' </summary>
    Private Shared ReadOnly AnyRoboLicenseFeatures As String() = New String() {
        "EVTAVO",
        "ROBOEXTRAS_DRAW",
        "ROBOEXTRAS_MODEL",
        "ROBOPROJECT",
        "ROBOHOLE",
        "ROBOCLEANER",
        "ROBOLIBRARY"
    }

    ''' <summary>
    ''' Delegates with a Nothing button holder, so saving still works but no ribbon button refresh
    ''' happens afterwards.
    ''' </summary>
    Public Sub New(app As Inventor.Application)
        Me.New(app, Nothing)
    End Sub

    ''' <summary>
    ''' Order matters: controls must exist before the language is applied and labels and values are
    ''' filled. The license gate is not applied here; it waits for Loaded, so until then every
    ''' section stays enabled as declared in XAML.
    ''' </summary>
    Public Sub New(app As Inventor.Application, buttons As MyButton)
        InitializeComponent()
        _invApp = app
        _myButtons = buttons

        ' The language stored in settings is applied before RefreshLabels so the labels are filled
        ' in that language from the start.
        LocalizationManager.ApplyLanguageFromSettings()
        RefreshLabels()
        UpdateLibraryPathPreview()
        ' Runs last, because setting cbLanguage.SelectedItem can fire cbLanguage_SelectionChanged,
        ' which re-applies the language and calls RefreshLabels again.
        LoadSettingsToControls()
    End Sub

    ' Kazdy przelacznik i lista pokazuje swoje ustawienie z My.Settings.
    Private Sub LoadSettingsToControls()
        chkAllColorAsBlack.IsChecked = My.Settings.PDF_AllColorAsBlack
        chkRemoveLineWeights.IsChecked = My.Settings.PDF_RemoveLineWeights
        chkRoboPdfDxfGenerateLaser.IsChecked = My.Settings.ROBO_PDF_DXF_GENERUJ_LASER
        chkRoboEndLaserSheetMetalOnly.IsChecked = My.Settings.ROBOEND_LASER_TYLKO_BLACHY
        chkRdEnableInternalContourTable.IsChecked = My.Settings.RD_EnableInternalContourTable
        chkRdEnableSlotHoleTable.IsChecked = My.Settings.RD_EnableSlotHoleTable
        chkEnableSmartDrawBOM.IsChecked = My.Settings.EnableQuantityBOM
        chkGeneratingMiniature.IsChecked = My.Settings.GeneratingMiniature
        chkDoSorting.IsChecked = My.Settings.DoSorting
        chkEnableAutoBalloon.IsChecked = My.Settings.EnableAutoBalloon
        chkCleanAfterEOP.IsChecked = My.Settings.CleanFeaturesAfterEOP
        chkRoboHoleAssociativeProjection.IsChecked = My.Settings.RoboHole_AssociativeProjection
        chkRoboHoleCompactToolbarUi.IsChecked = My.Settings.RoboHole_CompactToolbarUi
        chkRoboHoleManualInsertLengthPerMount.IsChecked = My.Settings.RH_ManualInsert_AutoScrewLengthPerMount
        chkRoboNativeApplyFitTolerances.IsChecked = My.Settings.RN_ApplyFitTolerances
        ' Index 0 is "off" and index 1 is "on", as in RefreshLabels.
        cbSaveInterceptor.SelectedIndex = If(My.Settings.EnableSaveInterceptor, 1, 0)
        ' Matches items by Tag, ignoring case, so a stored "pl" selects an item tagged "PL". When
        ' no item matches, SelectedItem becomes Nothing and the selection handler returns early,
        ' leaving the combo empty.
        cbLanguage.SelectedItem = cbLanguage.Items.OfType(Of ComboBoxItem)().
            FirstOrDefault(Function(i) String.Equals(CStr(i.Tag), My.Settings.Language, StringComparison.OrdinalIgnoreCase))
    End Sub

    Private Sub SaveControlsToSettings()
        ' GetValueOrDefault turns an indeterminate (Nothing) checkbox into False, so a three-state
        ' box can never store a third value. The language is not written here; the selection
        ' handler writes it as soon as it changes.
        My.Settings.PDF_AllColorAsBlack = chkAllColorAsBlack.IsChecked.GetValueOrDefault()
        My.Settings.PDF_RemoveLineWeights = chkRemoveLineWeights.IsChecked.GetValueOrDefault()
        My.Settings.ROBO_PDF_DXF_GENERUJ_LASER = chkRoboPdfDxfGenerateLaser.IsChecked.GetValueOrDefault()
        My.Settings.ROBOEND_LASER_TYLKO_BLACHY = chkRoboEndLaserSheetMetalOnly.IsChecked.GetValueOrDefault()
        My.Settings.RD_EnableInternalContourTable = chkRdEnableInternalContourTable.IsChecked.GetValueOrDefault()
        My.Settings.RD_EnableSlotHoleTable = chkRdEnableSlotHoleTable.IsChecked.GetValueOrDefault()
        My.Settings.EnableQuantityBOM = chkEnableSmartDrawBOM.IsChecked.GetValueOrDefault()
        My.Settings.GeneratingMiniature = chkGeneratingMiniature.IsChecked.GetValueOrDefault()
        My.Settings.DoSorting = chkDoSorting.IsChecked.GetValueOrDefault()
        My.Settings.EnableAutoBalloon = chkEnableAutoBalloon.IsChecked.GetValueOrDefault()
        My.Settings.CleanFeaturesAfterEOP = chkCleanAfterEOP.IsChecked.GetValueOrDefault()
        My.Settings.RoboHole_AssociativeProjection = chkRoboHoleAssociativeProjection.IsChecked.GetValueOrDefault()
        My.Settings.RoboHole_CompactToolbarUi = chkRoboHoleCompactToolbarUi.IsChecked.GetValueOrDefault()
        My.Settings.RH_ManualInsert_AutoScrewLengthPerMount = chkRoboHoleManualInsertLengthPerMount.IsChecked.GetValueOrDefault()
        My.Settings.RN_ApplyFitTolerances = chkRoboNativeApplyFitTolerances.IsChecked.GetValueOrDefault()
        ' True only for index 1 ("on"); index 0 or no selection (-1) both store False.
        My.Settings.EnableSaveInterceptor = cbSaveInterceptor.SelectedIndex = 1
    End Sub

    ' Mapowanie sekcji UI na cechy licencji wymagane do ich odblokowania.
    Private Sub InitFeatureSections()
        ' Dictionary.Add throws on a duplicate or Nothing key, so each section element may appear
        ' once and must already be created by InitializeComponent when this runs.
        Dim sections As New Dictionary(Of FrameworkElement, String())
        sections.Add(rowDrawingFolder, AnyRoboLicenseFeatures)
        ' Listing several features means any one of them is enough, because HasAnyRequiredFeature
        ' stops at the first active one.
        sections.Add(rowSuffixes, {"EVTAVO", "ROBOEXTRAS_DRAW"})
        sections.Add(rowPdfOptions, {"EVTAVO", "ROBOEXTRAS_DRAW"})
        sections.Add(panelLaserOptions, {"ROBOEXTRAS_DRAW"})
        sections.Add(rowGenerateBom, {"EVTAVO", "ROBOEXTRAS_DRAW"})
        sections.Add(rowThumbnails, {"ROBOCLEANER"})
        sections.Add(rowSorting, {"ROBOCLEANER"})
        sections.Add(rowRoboDraw, {"EVTAVO"})
        sections.Add(rowHeatTreatment, {"EVTAVO", "ROBOEXTRAS_DRAW"})
        sections.Add(rowTemplateSettings, {"EVTAVO", "ROBOEXTRAS_DRAW"})
        sections.Add(rowSaveInterceptor, {"EVTAVO", "ROBOEXTRAS_DRAW"})
        sections.Add(rowCleanAfterEOP, {"ROBOCLEANER"})
        sections.Add(rowRoboHoleAssociativeProjection, {"ROBOHOLE"})
        ' Sekcje biblioteki - gate'owane osobna cecha ROBOLIBRARY.
        sections.Add(rowLibraryPath, {"ROBOLIBRARY"})
        sections.Add(rowLibrarySync, {"ROBOLIBRARY"})
        sections.Add(rowRoboNativeFitTolerances, {"EVTAVO"})
        ' rowLicenses, rowLanguage, rowActions - zawsze dostepne (brak w _featureSections = nie gate'owane)
        _featureSections = sections
    End Sub

    ''' <summary>
    ''' Checks features in array order and returns True at the first one the cache reports active; a
    ''' Nothing or empty list gives False, which greys out that section.
    ''' </summary>
    Private Function HasAnyRequiredFeature(features As IEnumerable(Of String)) As Boolean
        If features Is Nothing Then Return False
        For Each f As String In features
            If LicenseCacheManager.IsFeatureActive(f) Then Return True
        Next
        Return False
    End Function

    ' ---- OK --- tylko jezeli UI jest odblokowany -------------------------------
    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        ' OK dziala tylko gdy co najmniej jedna sekcja ma aktywna licencje (patrz ApplyLicenseGate).
        If Not _uiUnlocked Then
            MessageBox.Show(
                "Aby odblokować ustawienia pobierz licencje z serwera.",
                "Licencje TELDENEX", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Control values go into the in-memory settings first, then Save persists them and Reload
        ' re-reads the stored values, so later reads in this session see what was actually
        ' written.
        SaveControlsToSettings()
        My.Settings.Save()
        My.Settings.Reload()

        ' Odswiez widocznosc przycisku Laser DXF.
        If _myButtons IsNot Nothing Then _myButtons.RefreshLaserDxfButton()

        ' Labels are refreshed before setting DialogResult. Setting DialogResult requires the
        ' window to have been opened with ShowDialog; it ends the dialog and returns True to the
        ' caller.
        Me.RefreshLabels()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnChooseLibraryPath_Click(sender As Object, e As RoutedEventArgs)
        ' OpenFileDialog is used as a folder picker: with CheckFileExists off and a placeholder
        ' file name, the user browses to a folder and confirms, and the folder is taken from the
        ' returned file path.
        Dim dlg As New OpenFileDialog With {
            .CheckFileExists = False,
            .CheckPathExists = True,
            .FileName = "Wybierz folder",
            .Filter = "Folder|*.none",
            .Title = "Wybierz folder biblioteki ROBO LIBRARY"
        }

        If Not dlg.ShowDialog() Then Return

        ' Strips the placeholder name; for example, confirming in D:\Libs gives FileName
        ' D:\Libs\Wybierz folder and selectedPath D:\Libs.
        Dim selectedPath As String = Path.GetDirectoryName(dlg.FileName)
        If String.IsNullOrWhiteSpace(selectedPath) OrElse Not Directory.Exists(selectedPath) Then
            MessageBox.Show("Nie wybrano poprawnego folderu.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' The second dialog lists that folder and either asks for a new library or returns the
        ' chosen existing file path.
        Dim choiceDialog As New LibraryFileChoiceDialog(selectedPath) With {
            .Owner = Me
        }
        If Not choiceDialog.ShowDialog() Then Return

        If choiceDialog.CreateNewRequested Then
            ' The Boolean result is not used here; CreateNewLibraryInFolder shows its own message
            ' for each outcome and updates settings only on success.
            CreateNewLibraryInFolder(selectedPath)
        Else
            If String.IsNullOrWhiteSpace(choiceDialog.SelectedFilePath) OrElse Not File.Exists(choiceDialog.SelectedFilePath) Then
                MessageBox.Show("Nie wybrano poprawnego pliku biblioteki .mycc.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' The path is split into folder and file name, like the two settings
            ' UpdateLibraryPathPreview joins again. These are in-memory settings only; they are
            ' persisted by OK, or by the sync buttons that call My.Settings.Save.
            My.Settings.ROBO_LIBRARY_PATH = Path.GetDirectoryName(choiceDialog.SelectedFilePath)
            My.Settings.ROBO_LIBRARY_FILE_NAME = Path.GetFileName(choiceDialog.SelectedFilePath)
            OfferPasswordForExistingLibrary(choiceDialog.SelectedFilePath)
            UpdateLibraryPathPreview()
        End If

    End Sub

    ''' <summary>
    ''' Returns True once the empty library exists and settings point to it; it returns False on a
    ''' bad folder, a cancelled or blank name, a name collision, or any exception inside the Try.
    ''' </summary>
    Private Function CreateNewLibraryInFolder(folder As String) As Boolean
        If String.IsNullOrWhiteSpace(folder) OrElse Not Directory.Exists(folder) Then
            MessageBox.Show("Nieprawidłowy folder biblioteki.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End If

        Dim libraryName As String = LibraryNameDialog.Prompt(Me, "ROBO_LIBRARY")
        If String.IsNullOrWhiteSpace(libraryName) Then Return False

        ' The existence check and the saved file name both use the normalized name, so the
        ' collision test matches the file that would really be created.
        libraryName = LibraryBootstrap.NormalizeLibraryFileName(libraryName)
        Dim newPath As String = Path.Combine(folder, libraryName)

        If File.Exists(newPath) Then
            MessageBox.Show("Taka biblioteka już istnieje: " & libraryName, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End If

        Try
            ' Settings are changed only after CreateEmptyLibrary returns without throwing, so a
            ' failed creation leaves the previous library selection untouched.
            LibraryBootstrap.CreateEmptyLibrary(newPath)
            My.Settings.ROBO_LIBRARY_PATH = folder
            My.Settings.ROBO_LIBRARY_FILE_NAME = libraryName
            UpdateLibraryPathPreview()

            ' Nothing means the user gave no password. An exception from SetAdminPassword falls to
            ' the outer Catch, so the result is then False even though the library file and the
            ' settings were already updated above.
            Dim newPassword As String = LibraryPasswordDialog.PromptNewPassword(Me, "Opcjonalne hasło administratora")
            If Not newPassword Is Nothing Then
                LibrarySecurity.SetAdminPassword(newPath, newPassword)
                Try
                    ' A failed manifest write is swallowed, so the success message still appears
                    ' and the password remains set.
                    LibraryManifestService.WriteManifestNextToLibrary(newPath)
                Catch
                End Try
                MessageBox.Show("Biblioteka została utworzona i zabezpieczona hasłem.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show("Biblioteka została utworzona bez hasła administratora.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("Nie udało się utworzyć biblioteki:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks about a password only for an existing library without one. The library path settings
    ''' were already updated by the caller, whatever happens here.
    ''' </summary>
    Private Sub OfferPasswordForExistingLibrary(libraryPath As String)
        ' Libraries that already have a password are left as they are, and no prompt is shown.
        ' A library that cannot be read is reported and left as it is.
        Try
            If LibrarySecurity.IsPasswordConfigured(libraryPath) Then Return
        Catch ex As Exception
            MessageBox.Show("Nie udało się odczytać biblioteki:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try

        Dim answer As MessageBoxResult = MessageBox.Show(
            "Wybrana biblioteka nie ma hasła administratora." & vbCrLf & "Czy ustawić hasło teraz?",
            "ROBO LIBRARY",
            MessageBoxButton.YesNo,
            MessageBoxImage.Question)

        ' Any answer except Yes, including closing the box, leaves the library without a password.
        If answer <> MessageBoxResult.Yes Then Return

        Dim newPassword As String = LibraryPasswordDialog.PromptNewPassword(Me, "Ustaw hasło administratora biblioteki")
        If Not newPassword Is Nothing Then
            Try
                LibrarySecurity.SetAdminPassword(libraryPath, newPassword)
            Catch ex As Exception
                MessageBox.Show("Nie udało się ustawić hasła administratora:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            Try
                ' The manifest is written only after the password was set without error; a
                ' manifest failure is ignored, just as on creation.
                LibraryManifestService.WriteManifestNextToLibrary(libraryPath)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each editor below opens modally with this window as owner; these handlers do not read any
    ''' result back, except btnEditFolderNames_Click, which refreshes its preview.
    ''' </summary>
    Private Sub btnEditMaterials_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New TestDataGridWindow()
        win.Owner = Me
        win.ShowDialog()
    End Sub

    Private Sub btnEditSuffixes_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New SuffixEditorWindow()
        win.Owner = Me
        win.ShowDialog()
    End Sub

    Private Sub btnEditTemplateBindings_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New OknoTemplateBindingEditor(_invApp)
        win.Owner = Me
        win.ShowDialog()
    End Sub

    Private Sub btnReloadLicenses_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Unlike Loaded, this path fetches from the server first (GetAllLicenses) and only
            ' then reloads the local cache from it, so the gate below sees the new licenses.
            Dim loginId As String = RoboLoginIdResolver.GetEffectiveLoginId(_invApp)
            ' Fixed endpoint passed unchanged to GetAllLicenses.
            Dim flowUrl As String = "https://licensing.example/powerautomate/automations/direct/workflows/YOUR_WORKFLOW_ID/triggers/manual/paths/invoke?api-version=1&sp=%2Ftriggers%2Fmanual%2Frun&sv=1.0&sig=YOUR_FLOW_SIGNATURE"
            LicenseCacheManager.GetAllLicenses(loginId, flowUrl)
            ' Any exception in the fetch, cache load or gate reaches the outer Catch and shows an
            ' error; the ribbon refresh below has its own empty Catch, so its failure never hides
            ' the result message.
            LicenseCacheManager.InitFromCache(loginId)
            ' Odśwież UI — przyciski mogą teraz być dostępne po pobraniu licencji
            ApplyLicenseGate()
            ' Odswiez przyciski po pobraniu licencji.
            If LicenseCacheManager.HasAnyActiveLicense() Then
                Try
                    If _myButtons IsNot Nothing Then _myButtons.RefreshAfterLicenseReload()
                Catch
                End Try
            End If
            ' The alert message replaces the generic "updated" message only when one is returned
            ' and its ShouldShow is True; otherwise the plain confirmation is shown.
            Dim licenseAlert = LicenseCacheManager.BuildDailyAlert(loginId, 7)
            If licenseAlert IsNot Nothing AndAlso licenseAlert.ShouldShow Then
                MessageBox.Show(licenseAlert.Message, licenseAlert.Title,
                                MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show("Licencje zostały zaktualizowane.",
                                "Licencje TELDENEX", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Błąd pobierania licencji: " & ex.Message,
                            "Licencje", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes My.Settings.Language and switches the language at once, without waiting for OK; the
    ''' value is persisted only by a later My.Settings.Save. Each item needs a Tag, since
    ''' Tag.ToString() is called on it.
    ''' </summary>
    Private Sub cbLanguage_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbLanguage.SelectionChanged
        Dim selected As ComboBoxItem = TryCast(cbLanguage.SelectedItem, ComboBoxItem)
        If selected Is Nothing Then Return

        Dim langCode As String = selected.Tag.ToString()
        My.Settings.Language = langCode
        LocalizationManager.ApplyLanguage(langCode)
        RefreshLabels()
    End Sub

    ''' <summary>
    ''' Returns before touching anything while lblLanguage or lblDrawingFolder is still Nothing, for
    ''' example if the selection handler fires before InitializeComponent has connected the named
    ''' controls. Other optional controls are checked one by one.
    ''' </summary>
    Private Sub RefreshLabels()
        If lblLanguage Is Nothing Then Return
        If lblDrawingFolder Is Nothing Then Return

        ' Okno i sekcja język
        Me.Title = Strings.Settings_WindowTitle
        lblLanguage.Content = Strings.Settings_LanguageLabel

        lblDrawingFolder.Content = Strings.Settings_DrawingFolderLabel
        If btnEditFolderNames IsNot Nothing Then btnEditFolderNames.Content = Strings.Settings_EditButton
        ' The folder preview is rebuilt here too, so it is refreshed on every language change
        ' along with the labels.
        UpdateFolderNamesPreview()

        lblSuffixes.Content = Strings.Settings_SuffixesLabel
        btnEditSuffixes.Content = Strings.Settings_EditButton

        ' Opcje PDF
        lblPdfOptions.Content = Strings.Settings_PdfOptionsLabel
        chkAllColorAsBlack.Content = Strings.Settings_ExportPdf_AllColorAsBlack
        chkRemoveLineWeights.Content = Strings.Settings_ExportPdf_RemoveLineWeights

        If chkRoboPdfDxfGenerateLaser IsNot Nothing Then
            chkRoboPdfDxfGenerateLaser.Content = Strings.Settings_Laser_Enable
            chkRoboPdfDxfGenerateLaser.ToolTip = Strings.Settings_Laser_EnableToolTip
        End If
        If chkRoboEndLaserSheetMetalOnly IsNot Nothing Then
            chkRoboEndLaserSheetMetalOnly.Content = Strings.Settings_Laser_SheetMetalOnly
            chkRoboEndLaserSheetMetalOnly.ToolTip = Strings.Settings_Laser_SheetMetalOnlyToolTip
        End If

        lblGenerateBom.Content = Strings.Settings_BomLabel
        lblThumbnails.Content = Strings.Settings_ThumbnailsLabel
        lblSorting.Content = Strings.Settings_SortingLabel

        If lblRoboDraw IsNot Nothing Then lblRoboDraw.Content = Strings.Settings_RoboDraw_Label
        If lblAutoBalloon IsNot Nothing Then lblAutoBalloon.Content = Strings.Settings_RoboDraw_AutoBalloonToggle
        If lblRdInternalContourTable IsNot Nothing Then lblRdInternalContourTable.Content = Strings.Settings_RoboDraw_InternalContourTableToggle
        If chkRdEnableInternalContourTable IsNot Nothing Then chkRdEnableInternalContourTable.ToolTip = Strings.Settings_RoboDraw_InternalContourTableToolTip
        If lblRdSlotHoleTable IsNot Nothing Then lblRdSlotHoleTable.Content = Strings.Settings_RoboDraw_SlotHoleTableToggle
        If chkRdEnableSlotHoleTable IsNot Nothing Then chkRdEnableSlotHoleTable.ToolTip = Strings.Settings_RoboDraw_SlotHoleTableToolTip

        lblHeatTreatment.Content = Strings.Settings_HeatTreatmentLabel
        btnEditMaterials.Content = Strings.Settings_EditButton

        lblTemplateSettings.Content = Strings.Settings_TemplateSettingsLabel
        btnEditTemplateBindings.Content = Strings.Settings_EditButton

        LblSaveInterceptor.Content = Strings.Settings_SaveInterceptorLabel
        ' The two items are addressed by position: index 0 is "off" and index 1 is "on", the same
        ' meaning that LoadSettingsToControls and SaveControlsToSettings give to SelectedIndex.
        If cbSaveInterceptor IsNot Nothing AndAlso cbSaveInterceptor.Items.Count >= 2 Then
            Dim itemOff As ComboBoxItem = TryCast(cbSaveInterceptor.Items(0), ComboBoxItem)
            Dim itemOn As ComboBoxItem = TryCast(cbSaveInterceptor.Items(1), ComboBoxItem)
            If itemOff IsNot Nothing Then itemOff.Content = Strings.Settings_Interceptor_Off
            If itemOn IsNot Nothing Then itemOn.Content = Strings.Settings_Interceptor_On
        End If

        If lblCleanAfterEOP IsNot Nothing Then lblCleanAfterEOP.Content = Strings.Settings_CleanAfterEOPLabel

        lblLicenses.Content = Strings.Settings_LicensesLabel
        btnReloadLicenses.Content = Strings.Settings_LicenseButton
        If btnStationInfo IsNot Nothing Then btnStationInfo.Content = Strings.Settings_StationInfoButton
        If btnLicenseStatus IsNot Nothing Then btnLicenseStatus.Content = Strings.Settings_LicenseStatusButton

        lblLibraryPath.Content = Strings.Settings_LibraryPathLabel
        btnChooseLibraryPath.Content = Strings.Settings_SelectFolderButton
        If lblLibrarySync IsNot Nothing Then lblLibrarySync.Content = Strings.Settings_LibrarySyncLabel
        If lblLibrarySyncMycc IsNot Nothing Then lblLibrarySyncMycc.Text = Strings.Settings_LibrarySync_MyccLabel
        If lblLibrarySyncManifest IsNot Nothing Then lblLibrarySyncManifest.Text = Strings.Settings_LibrarySync_ManifestLabel
        If btnCheckLibrarySync IsNot Nothing Then btnCheckLibrarySync.Content = Strings.Settings_LibrarySync_CheckButton
        If btnSyncLibraryNow IsNot Nothing Then btnSyncLibraryNow.Content = Strings.Settings_LibrarySync_SyncButton
        If btnClearLibrarySync IsNot Nothing Then btnClearLibrarySync.Content = Strings.Settings_LibrarySync_ClearButton

        ' ROBO HOLE i ROBO NATIVE
        If lblRoboHole IsNot Nothing Then lblRoboHole.Content = Strings.Settings_RoboHole_Label
        If lblRoboHoleAssociativeMode IsNot Nothing Then lblRoboHoleAssociativeMode.Content = Strings.Settings_RoboHole_AssociativeModeLabel
        If lblRoboHoleCompactToolbarUi IsNot Nothing Then lblRoboHoleCompactToolbarUi.Content = Strings.Settings_RoboHole_CompactToolbarUiLabel
        If btnEditContentCenterBindings IsNot Nothing Then btnEditContentCenterBindings.Content = Strings.Settings_RoboHole_ContentCenterButton
        If lblRoboHoleManualInsertLengthPerMount IsNot Nothing Then lblRoboHoleManualInsertLengthPerMount.Content = Strings.Settings_RoboHole_ManualInsertLengthPerMountLabel
        If btnEditRoboHoleLimits IsNot Nothing Then btnEditRoboHoleLimits.Content = Strings.Settings_RoboHole_LimitsButton
        If lblRoboNative IsNot Nothing Then lblRoboNative.Content = Strings.Settings_RoboNative_Label
        If lblRoboNativeFitTolerances IsNot Nothing Then lblRoboNativeFitTolerances.Content = Strings.Settings_RoboNative_FitTolerancesLabel

        BtnOK.Content = Strings.Settings_OK
        BtnCancel.Content = Strings.Settings_Cancel
    End Sub

    Private Sub btnStationInfo_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New OknoDaneStanowiska(_invApp)
        win.Owner = Me
        win.ShowDialog()
    End Sub

    ''' <summary>
    ''' Any exception, for example while resolving the login id or reading the cache, still runs
    ''' ApplyLicenseGate, so the window never stays fully unlocked because the license state failed
    ''' to load.
    ''' </summary>
    Private Sub Okno_ustawien_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Przy Loaded bez pobierania z serwera: stan licencji tylko z lokalnego cache.
        ' Licencje uzytkownik pobiera recznie przyciskiem "Pobierz licencje".
        Try
            ' The login id is stored in _loginId, then the cache for that id is loaded before the
            ' gate reads it, since ApplyLicenseGate queries only the cache.
            _loginId = RoboLoginIdResolver.GetEffectiveLoginId(_invApp)
            LicenseCacheManager.InitFromCache(_loginId)
            ApplyLicenseGate()
            ' Przy aktywnej licencji odswiez przyciski.
            If LicenseCacheManager.HasAnyActiveLicense() AndAlso _myButtons IsNot Nothing Then
                _myButtons.RefreshAfterLicenseReload()
            End If
        Catch
            ApplyLicenseGate()
        End Try
    End Sub

    ' Wyszarza kontrolki bez aktywnej licencji.
    Private Sub ApplyLicenseGate()
        ' The map is built on first use, by which time InitializeComponent has created every
        ' section element used as a key.
        If _featureSections Is Nothing Then InitFeatureSections()

        ' Becomes True as soon as any one section is active. Example: with only ROBOHOLE active,
        ' only rowRoboHoleAssociativeProjection is enabled, yet OK is still unlocked and the info
        ' text is hidden.
        Dim anyGated As Boolean = False
        For Each kvp As KeyValuePair(Of FrameworkElement, String()) In _featureSections
            Dim section As FrameworkElement = kvp.Key
            Dim requiredFeatures As String() = kvp.Value
            ' Keys cannot be Nothing in a filled Dictionary, because Add rejects them, so this
            ' test never skips an entry that is actually present.
            If section Is Nothing Then Continue For
            Dim active As Boolean = HasAnyRequiredFeature(requiredFeatures)
            section.IsEnabled = active
            ' Inactive sections are both disabled and dimmed to 0.45 opacity. An active section
            ' gets full opacity and its tooltip cleared, so a section unlocked after a license
            ' reload loses the old hint.
            section.Opacity = If(active, 1.0, 0.45)
            If active Then
                anyGated = True
                ToolTipService.SetToolTip(section, Nothing)
            Else
                ' Czytelny tooltip dla uzytkownika pokazujacy co trzeba odblokowac
                ToolTipService.SetToolTip(section,
                    "Ta sekcja wymaga aktywnej licencji: " &
                    String.Join(" lub ", requiredFeatures))
            End If
        Next
        ' Zawsze dostepne - niezalezne od licencji
        If rowLanguage IsNot Nothing Then rowLanguage.IsEnabled = True : rowLanguage.Opacity = 1.0
        ' Run after the loop, because these rows and buttons are not in the map. In a single-line
        ' If, each statement after the colon also belongs to the Then branch.
        If rowLicenses IsNot Nothing Then rowLicenses.IsEnabled = True : rowLicenses.Opacity = 1.0
        If rowActions IsNot Nothing Then rowActions.IsEnabled = True : rowActions.Opacity = 1.0
        If btnReloadLicenses IsNot Nothing Then btnReloadLicenses.IsEnabled = True
        If btnStationInfo IsNot Nothing Then btnStationInfo.IsEnabled = True
        If btnLicenseStatus IsNot Nothing Then btnLicenseStatus.IsEnabled = True

        ' _uiUnlocked uzywany tylko jako walidacja przy klikniecie OK.
        _uiUnlocked = anyGated
        ' The OK button follows the same rule as the sections: enabled and full opacity only when
        ' anyGated is True, otherwise 0.45.
        If BtnOK IsNot Nothing Then BtnOK.IsEnabled = anyGated : BtnOK.Opacity = If(anyGated, 1.0, 0.45)
        If txtGateInfo IsNot Nothing Then
            ' The gate info text is the inverse of the OK state: visible only when no section is
            ' unlocked.
            txtGateInfo.Visibility = If(anyGated, Visibility.Collapsed, Visibility.Visible)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the cache before building the status text, so it reflects the cache on disk rather
    ''' than state loaded earlier in this window.
    ''' </summary>
    Private Sub btnLicenseStatus_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim loginId As String = RoboLoginIdResolver.GetEffectiveLoginId(_invApp)
            LicenseCacheManager.InitFromCache(loginId)
            Dim msg As String = LicenseCacheManager.BuildLicenseStatusMessage(loginId)
            MessageBox.Show(msg, "Status licencji TELDENEX",
                            MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Błąd odczytu statusu licencji: " & ex.Message,
                            "Status licencji", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub btnEditContentCenterBindings_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New OknoFastenerBindingEditor(_invApp)
        win.Owner = Me
        win.ShowDialog()
    End Sub

    Private Sub btnEditRoboHoleLimits_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New OknoRoboHoleLimitSettings()
        win.Owner = Me
        win.ShowDialog()
    End Sub

    Private Sub btnEditFolderNames_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New OknoFolderNames()
        win.Owner = Me
        ' Compared with True because ShowDialog returns a nullable Boolean; the preview is
        ' reloaded only when the editor was confirmed.
        If win.ShowDialog() = True Then
            UpdateFolderNamesPreview()
        End If
    End Sub

    Private Sub UpdateFolderNamesPreview()
        If txtFolderNamesPreview Is Nothing Then Return
        ' Pokazuje aktualne nazwy folderow, np. "Rysunki, PDF, DXF, STP, ...".
        txtFolderNamesPreview.Text = String.Join(", ", RoboFolderNameRow.LoadAll().Select(Function(r) r.Name))
        ' LoadAll is called twice, once for the names shown in the text and once for the "Label:
        ' Name" lines in the tooltip.
        txtFolderNamesPreview.ToolTip = String.Join(vbCrLf, RoboFolderNameRow.LoadAll().Select(Function(r) r.Label & ": " & r.Name))
    End Sub

    Private Sub btnCheckLibrarySync_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Persists every pending in-memory setting first, including a library path just chosen
            ' in this window, before the sync service runs.
            My.Settings.Save()
            Dim result As LibrarySyncCheckResult = LibrarySyncService.CheckForUpdate(True)
            If result Is Nothing OrElse Not result.Success Then
                ' A Nothing result and an unsuccessful result both show the warning; the detail
                ' line is blank only when the result itself is Nothing.
                MessageBox.Show("Nie udało się sprawdzić aktualizacji biblioteki." & vbCrLf & If(result Is Nothing, "", result.Message),
                                "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            If result.UpdateAvailable Then
                MessageBox.Show("Dostępna jest nowsza wersja biblioteki.",
                                "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show("Lokalna biblioteka jest aktualna.",
                                "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Błąd sprawdzania synchronizacji:" & vbCrLf & ex.Message,
                            "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub btnSyncLibraryNow_Click(sender As Object, e As RoutedEventArgs)
        ' Saves first for the same reason as the check button, then refreshes the path preview,
        ' since a sync may change the library settings.
        My.Settings.Save()
        LibrarySyncService.SyncNow(Me, True)
        UpdateLibraryPathPreview()
    End Sub

    Private Sub btnClearLibrarySync_Click(sender As Object, e As RoutedEventArgs)
        ' The four sync settings are blanked and saved immediately, independent of OK; the library
        ' path and file name stay as they are.
        My.Settings.ROBO_LIBRARY_REMOTE_FILE = ""
        My.Settings.ROBO_LIBRARY_REMOTE_MANIFEST = ""
        My.Settings.ROBO_LIBRARY_LAST_SYNC_CHECK = ""
        My.Settings.ROBO_LIBRARY_LAST_SYNC_PROMPT_HASH = ""
        My.Settings.Save()
        MessageBox.Show("Ustawienia synchronizacji biblioteki zostały wyczyszczone.",
                        "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub UpdateLibraryPathPreview()
        If txtLibraryPath Is Nothing Then Return

        ' Only the preview is built here; the stored settings are not changed, even when the file
        ' name is normalized for display.
        Dim folder As String = My.Settings.ROBO_LIBRARY_PATH
        Dim fileName As String = My.Settings.ROBO_LIBRARY_FILE_NAME

        ' When either part is missing, the text and tooltip show a "no library" message instead of
        ' a partial path.
        If String.IsNullOrWhiteSpace(folder) OrElse String.IsNullOrWhiteSpace(fileName) Then
            txtLibraryPath.Text = "Nie wybrano biblioteki .mycc"
            txtLibraryPath.ToolTip = txtLibraryPath.Text
            Return
        End If

        fileName = LibraryBootstrap.NormalizeLibraryFileName(fileName)
        Dim fullPath As String = Path.Combine(folder, fileName)
        txtLibraryPath.Text = fullPath
        txtLibraryPath.ToolTip = fullPath
    End Sub

End Class
End Namespace
