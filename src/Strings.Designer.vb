Option Strict On
Option Explicit On

Imports System


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Friend Class Strings
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EVTAVO.Strings", GetType(Strings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Friend Shared ReadOnly Property BladModeluNieZnaleziono() As String
        Get
            Return ResourceManager.GetString("BladModeluNieZnaleziono", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BtnCancel() As String
        Get
            Return ResourceManager.GetString("BtnCancel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BtnOK() As String
        Get
            Return ResourceManager.GetString("BtnOK", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CannotFindCorner() As String
        Get
            Return ResourceManager.GetString("CannotFindCorner", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ClipboardCopyError() As String
        Get
            Return ResourceManager.GetString("ClipboardCopyError", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CopyToClipboard() As String
        Get
            Return ResourceManager.GetString("CopyToClipboard", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CreatedByFeatureError() As String
        Get
            Return ResourceManager.GetString("CreatedByFeatureError", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property DisconnectedElement() As String
        Get
            Return ResourceManager.GetString("DisconnectedElement", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property DocumentClosed() As String
        Get
            Return ResourceManager.GetString("DocumentClosed", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property DrawingAlreadyExists() As String
        Get
            Return ResourceManager.GetString("DrawingAlreadyExists", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorBomMissing() As String
        Get
            Return ResourceManager.GetString("ErrorBomMissing", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorBomNoItems() As String
        Get
            Return ResourceManager.GetString("ErrorBomNoItems", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorCentermark() As String
        Get
            Return ResourceManager.GetString("ErrorCentermark", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorCreateHoleTable() As String
        Get
            Return ResourceManager.GetString("ErrorCreateHoleTable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorCreatePartList() As String
        Get
            Return ResourceManager.GetString("ErrorCreatePartList", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorFileWrite() As String
        Get
            Return ResourceManager.GetString("ErrorFileWrite", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorForDocument() As String
        Get
            Return ResourceManager.GetString("ErrorForDocument", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorGeneral() As String
        Get
            Return ResourceManager.GetString("ErrorGeneral", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorImportSymbol() As String
        Get
            Return ResourceManager.GetString("ErrorImportSymbol", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorLinkedModel() As String
        Get
            Return ResourceManager.GetString("ErrorLinkedModel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorNoBomPosition() As String
        Get
            Return ResourceManager.GetString("ErrorNoBomPosition", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ErrorNoSymbolSettings() As String
        Get
            Return ResourceManager.GetString("ErrorNoSymbolSettings", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FileNamesCopied() As String
        Get
            Return ResourceManager.GetString("FileNamesCopied", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FileNotFound() As String
        Get
            Return ResourceManager.GetString("FileNotFound", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FoundTextFace() As String
        Get
            Return ResourceManager.GetString("FoundTextFace", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GabarytDeleted() As String
        Get
            Return ResourceManager.GetString("GabarytDeleted", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Info() As String
        Get
            Return ResourceManager.GetString("Info", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LblDoSorting() As String
        Get
            Return ResourceManager.GetString("LblDoSorting", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LblDrawingFolder() As String
        Get
            Return ResourceManager.GetString("LblDrawingFolder", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LblGenerateMiniature() As String
        Get
            Return ResourceManager.GetString("LblGenerateMiniature", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LblLanguage() As String
        Get
            Return ResourceManager.GetString("LblLanguage", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ListOfErrors() As String
        Get
            Return ResourceManager.GetString("ListOfErrors", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property MsgDrawingsOutOfFolder() As String
        Get
            Return ResourceManager.GetString("MsgDrawingsOutOfFolder", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property MsgError() As String
        Get
            Return ResourceManager.GetString("MsgError", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property MsgMoveDrawingError() As String
        Get
            Return ResourceManager.GetString("MsgMoveDrawingError", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property MsgMoveDrawingsQuestion() As String
        Get
            Return ResourceManager.GetString("MsgMoveDrawingsQuestion", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NieobslugiwanyTyp() As String
        Get
            Return ResourceManager.GetString("NieobslugiwanyTyp", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NoBomFile() As String
        Get
            Return ResourceManager.GetString("NoBomFile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NoBomPositions() As String
        Get
            Return ResourceManager.GetString("NoBomPositions", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NoBomValidPositions() As String
        Get
            Return ResourceManager.GetString("NoBomValidPositions", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NoGabarytFound() As String
        Get
            Return ResourceManager.GetString("NoGabarytFound", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NoLargestFaceFound() As String
        Get
            Return ResourceManager.GetString("NoLargestFaceFound", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NoLinkedPart() As String
        Get
            Return ResourceManager.GetString("NoLinkedPart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NotFoundViewName() As String
        Get
            Return ResourceManager.GetString("NotFoundViewName", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ObslugaBlachy() As String
        Get
            Return ResourceManager.GetString("ObslugaBlachy", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ObslugaCzesci() As String
        Get
            Return ResourceManager.GetString("ObslugaCzesci", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ObslugaZlozenia() As String
        Get
            Return ResourceManager.GetString("ObslugaZlozenia", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property PleaseSelectTextFace() As String
        Get
            Return ResourceManager.GetString("PleaseSelectTextFace", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ProcessingCanceled() As String
        Get
            Return ResourceManager.GetString("ProcessingCanceled", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ProcessingCompleted() As String
        Get
            Return ResourceManager.GetString("ProcessingCompleted", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ProcessingError() As String
        Get
            Return ResourceManager.GetString("ProcessingError", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ProcessingTime() As String
        Get
            Return ResourceManager.GetString("ProcessingTime", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SelectTargetFace() As String
        Get
            Return ResourceManager.GetString("SelectTargetFace", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_AutoBalloonLabel() As String
        Get
            Return ResourceManager.GetString("Settings_AutoBalloonLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_BomLabel() As String
        Get
            Return ResourceManager.GetString("Settings_BomLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_Cancel() As String
        Get
            Return ResourceManager.GetString("Settings_Cancel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_CleanAfterEOPLabel() As String
        Get
            Return ResourceManager.GetString("Settings_CleanAfterEOPLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_DrawingFolderLabel() As String
        Get
            Return ResourceManager.GetString("Settings_DrawingFolderLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_EditButton() As String
        Get
            Return ResourceManager.GetString("Settings_EditButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_ExportPdf_AllColorAsBlack() As String
        Get
            Return ResourceManager.GetString("Settings_ExportPdf_AllColorAsBlack", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_ExportPdf_RemoveLineWeights() As String
        Get
            Return ResourceManager.GetString("Settings_ExportPdf_RemoveLineWeights", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_ExportPdfLabel() As String
        Get
            Return ResourceManager.GetString("Settings_ExportPdfLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_HeatTreatmentLabel() As String
        Get
            Return ResourceManager.GetString("Settings_HeatTreatmentLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_Interceptor_Off() As String
        Get
            Return ResourceManager.GetString("Settings_Interceptor_Off", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_Interceptor_On() As String
        Get
            Return ResourceManager.GetString("Settings_Interceptor_On", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LanguageLabel() As String
        Get
            Return ResourceManager.GetString("Settings_LanguageLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_Laser_Enable() As String
        Get
            Return ResourceManager.GetString("Settings_Laser_Enable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_Laser_EnableToolTip() As String
        Get
            Return ResourceManager.GetString("Settings_Laser_EnableToolTip", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_Laser_SheetMetalOnly() As String
        Get
            Return ResourceManager.GetString("Settings_Laser_SheetMetalOnly", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_Laser_SheetMetalOnlyToolTip() As String
        Get
            Return ResourceManager.GetString("Settings_Laser_SheetMetalOnlyToolTip", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LibraryPathLabel() As String
        Get
            Return ResourceManager.GetString("Settings_LibraryPathLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LibrarySync_CheckButton() As String
        Get
            Return ResourceManager.GetString("Settings_LibrarySync_CheckButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LibrarySync_ClearButton() As String
        Get
            Return ResourceManager.GetString("Settings_LibrarySync_ClearButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LibrarySync_ManifestLabel() As String
        Get
            Return ResourceManager.GetString("Settings_LibrarySync_ManifestLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LibrarySync_MyccLabel() As String
        Get
            Return ResourceManager.GetString("Settings_LibrarySync_MyccLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LibrarySync_SyncButton() As String
        Get
            Return ResourceManager.GetString("Settings_LibrarySync_SyncButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LibrarySyncLabel() As String
        Get
            Return ResourceManager.GetString("Settings_LibrarySyncLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LicenseButton() As String
        Get
            Return ResourceManager.GetString("Settings_LicenseButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LicenseLabel() As String
        Get
            Return ResourceManager.GetString("Settings_LicenseLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LicensesLabel() As String
        Get
            Return ResourceManager.GetString("Settings_LicensesLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_LicenseStatusButton() As String
        Get
            Return ResourceManager.GetString("Settings_LicenseStatusButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_MaterialParamsLabel() As String
        Get
            Return ResourceManager.GetString("Settings_MaterialParamsLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_OK() As String
        Get
            Return ResourceManager.GetString("Settings_OK", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_PdfOptionsLabel() As String
        Get
            Return ResourceManager.GetString("Settings_PdfOptionsLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboDraw_AutoBalloonToggle() As String
        Get
            Return ResourceManager.GetString("Settings_RoboDraw_AutoBalloonToggle", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboDraw_InternalContourTableToggle() As String
        Get
            Return ResourceManager.GetString("Settings_RoboDraw_InternalContourTableToggle", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboDraw_InternalContourTableToolTip() As String
        Get
            Return ResourceManager.GetString("Settings_RoboDraw_InternalContourTableToolTip", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboDraw_Label() As String
        Get
            Return ResourceManager.GetString("Settings_RoboDraw_Label", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboDraw_SlotHoleTableToggle() As String
        Get
            Return ResourceManager.GetString("Settings_RoboDraw_SlotHoleTableToggle", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboDraw_SlotHoleTableToolTip() As String
        Get
            Return ResourceManager.GetString("Settings_RoboDraw_SlotHoleTableToolTip", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboHole_AssociativeModeLabel() As String
        Get
            Return ResourceManager.GetString("Settings_RoboHole_AssociativeModeLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboHole_AssociativeProjectionLabel() As String
        Get
            Return ResourceManager.GetString("Settings_RoboHole_AssociativeProjectionLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboHole_AssociativeProjectionToggle() As String
        Get
            Return ResourceManager.GetString("Settings_RoboHole_AssociativeProjectionToggle", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboHole_CompactToolbarUiLabel() As String
        Get
            Return ResourceManager.GetString("Settings_RoboHole_CompactToolbarUiLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboHole_ContentCenterButton() As String
        Get
            Return ResourceManager.GetString("Settings_RoboHole_ContentCenterButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboHole_Label() As String
        Get
            Return ResourceManager.GetString("Settings_RoboHole_Label", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboHole_LimitsButton() As String
        Get
            Return ResourceManager.GetString("Settings_RoboHole_LimitsButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboHole_ManualInsertLengthPerMountLabel() As String
        Get
            Return ResourceManager.GetString("Settings_RoboHole_ManualInsertLengthPerMountLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboNative_FitTolerancesLabel() As String
        Get
            Return ResourceManager.GetString("Settings_RoboNative_FitTolerancesLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_RoboNative_Label() As String
        Get
            Return ResourceManager.GetString("Settings_RoboNative_Label", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_SaveInterceptor_Disabled() As String
        Get
            Return ResourceManager.GetString("Settings_SaveInterceptor_Disabled", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_SaveInterceptor_Enabled() As String
        Get
            Return ResourceManager.GetString("Settings_SaveInterceptor_Enabled", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_SaveInterceptorLabel() As String
        Get
            Return ResourceManager.GetString("Settings_SaveInterceptorLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_SelectFolderButton() As String
        Get
            Return ResourceManager.GetString("Settings_SelectFolderButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_SortingLabel() As String
        Get
            Return ResourceManager.GetString("Settings_SortingLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_StationInfoButton() As String
        Get
            Return ResourceManager.GetString("Settings_StationInfoButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_SuffixButton() As String
        Get
            Return ResourceManager.GetString("Settings_SuffixButton", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_SuffixesLabel() As String
        Get
            Return ResourceManager.GetString("Settings_SuffixesLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_TemplateParamsLabel() As String
        Get
            Return ResourceManager.GetString("Settings_TemplateParamsLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_TemplateSettingsLabel() As String
        Get
            Return ResourceManager.GetString("Settings_TemplateSettingsLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_ThumbnailsLabel() As String
        Get
            Return ResourceManager.GetString("Settings_ThumbnailsLabel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Settings_WindowTitle() As String
        Get
            Return ResourceManager.GetString("Settings_WindowTitle", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SheetNameA0Landscape() As String
        Get
            Return ResourceManager.GetString("SheetNameA0Landscape", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SheetNameA1Landscape() As String
        Get
            Return ResourceManager.GetString("SheetNameA1Landscape", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SheetNameA2Landscape() As String
        Get
            Return ResourceManager.GetString("SheetNameA2Landscape", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SheetNameA3Landscape() As String
        Get
            Return ResourceManager.GetString("SheetNameA3Landscape", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SheetNameA4Landscape() As String
        Get
            Return ResourceManager.GetString("SheetNameA4Landscape", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SkippedDocument() As String
        Get
            Return ResourceManager.GetString("SkippedDocument", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SuccessNoErrors() As String
        Get
            Return ResourceManager.GetString("SuccessNoErrors", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property testp() As String
        Get
            Return ResourceManager.GetString("testp", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property TitleDrawingsOutOfFolder() As String
        Get
            Return ResourceManager.GetString("TitleDrawingsOutOfFolder", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property TitleMoveDrawingError() As String
        Get
            Return ResourceManager.GetString("TitleMoveDrawingError", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property TitleSettingsWindow() As String
        Get
            Return ResourceManager.GetString("TitleSettingsWindow", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Toolbar_AutomaticMode() As String
        Get
            Return ResourceManager.GetString("Toolbar_AutomaticMode", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Toolbar_AutomaticModeTooltip() As String
        Get
            Return ResourceManager.GetString("Toolbar_AutomaticModeTooltip", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Toolbar_Debug_Apply() As String
        Get
            Return ResourceManager.GetString("Toolbar_Debug_Apply", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Toolbar_Debug_Cancel() As String
        Get
            Return ResourceManager.GetString("Toolbar_Debug_Cancel", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Toolbar_Error_CloseToolbar() As String
        Get
            Return ResourceManager.GetString("Toolbar_Error_CloseToolbar", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Toolbar_Error_OnApplyPressed() As String
        Get
            Return ResourceManager.GetString("Toolbar_Error_OnApplyPressed", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Toolbar_Error_OnCancelPressed() As String
        Get
            Return ResourceManager.GetString("Toolbar_Error_OnCancelPressed", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Toolbar_Error_OnCheckbox() As String
        Get
            Return ResourceManager.GetString("Toolbar_Error_OnCheckbox", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameBottom() As String
        Get
            Return ResourceManager.GetString("ViewNameBottom", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameIso() As String
        Get
            Return ResourceManager.GetString("ViewNameIso", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameIso2() As String
        Get
            Return ResourceManager.GetString("ViewNameIso2", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameLeft() As String
        Get
            Return ResourceManager.GetString("ViewNameLeft", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameRight() As String
        Get
            Return ResourceManager.GetString("ViewNameRight", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameSheetMetalBottom() As String
        Get
            Return ResourceManager.GetString("ViewNameSheetMetalBottom", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameSheetMetalIso() As String
        Get
            Return ResourceManager.GetString("ViewNameSheetMetalIso", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameSheetMetalRight() As String
        Get
            Return ResourceManager.GetString("ViewNameSheetMetalRight", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameSheetMetalThickness() As String
        Get
            Return ResourceManager.GetString("ViewNameSheetMetalThickness", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewNameTop() As String
        Get
            Return ResourceManager.GetString("ViewNameTop", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ViewReference() As String
        Get
            Return ResourceManager.GetString("ViewReference", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property WrongViewOrientationX() As String
        Get
            Return ResourceManager.GetString("WrongViewOrientationX", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property WrongViewOrientationZ() As String
        Get
            Return ResourceManager.GetString("WrongViewOrientationZ", resourceCulture)
        End Get
    End Property
End Class
