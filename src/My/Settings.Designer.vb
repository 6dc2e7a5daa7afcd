Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.14.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("pl")>  _
        Public Property Language() As String
            Get
                Return CType(Me("Language"),String)
            End Get
            Set
                Me("Language") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Rysunki")>  _
        Public Property DrawingFolderName() As String
            Get
                Return CType(Me("DrawingFolderName"),String)
            End Get
            Set
                Me("DrawingFolderName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("MATERIAL,OBROBKA,42 - 46")>  _
        Public Property MaterialPropertiesList() As String
            Get
                Return CType(Me("MaterialPropertiesList"),String)
            End Get
            Set
                Me("MaterialPropertiesList") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("InventorMaterialLibrary;;Standard.idw;;;;;TELDENEX_LIBRARY;;;;;;"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"_;;Standard.idw;;;;;TELDENEX_LIBRARY;;;"& _ 
            ";;;")>  _
        Public Property TemplateBindingList() As String
            Get
                Return CType(Me("TemplateBindingList"),String)
            End Get
            Set
                Me("TemplateBindingList") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property EnableSaveInterceptor() As Boolean
            Get
                Return CType(Me("EnableSaveInterceptor"),Boolean)
            End Get
            Set
                Me("EnableSaveInterceptor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("_SPAWANIE,_MONTAŻ")>  _
        Public Property AdditionalDrawingSuffixes() As String
            Get
                Return CType(Me("AdditionalDrawingSuffixes"),String)
            End Get
            Set
                Me("AdditionalDrawingSuffixes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property PDF_AllColorAsBlack() As Boolean
            Get
                Return CType(Me("PDF_AllColorAsBlack"),Boolean)
            End Get
            Set
                Me("PDF_AllColorAsBlack") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property PDF_RemoveLineWeights() As Boolean
            Get
                Return CType(Me("PDF_RemoveLineWeights"),Boolean)
            End Get
            Set
                Me("PDF_RemoveLineWeights") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DimFullTextList() As String
            Get
                Return CType(Me("DimFullTextList"),String)
            End Get
            Set
                Me("DimFullTextList") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("TRUE")>  _
        Public Property EnableQuantityBOM() As Boolean
            Get
                Return CType(Me("EnableQuantityBOM"),Boolean)
            End Get
            Set
                Me("EnableQuantityBOM") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property GeneratingMiniature() As Boolean
            Get
                Return CType(Me("GeneratingMiniature"),Boolean)
            End Get
            Set
                Me("GeneratingMiniature") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DoSorting() As Boolean
            Get
                Return CType(Me("DoSorting"),Boolean)
            End Get
            Set
                Me("DoSorting") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ROBO_LIBRARY_PATH() As String
            Get
                Return CType(Me("ROBO_LIBRARY_PATH"),String)
            End Get
            Set
                Me("ROBO_LIBRARY_PATH") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property EnableAutoBalloon() As Boolean
            Get
                Return CType(Me("EnableAutoBalloon"),Boolean)
            End Get
            Set
                Me("EnableAutoBalloon") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property CleanFeaturesAfterEOP() As Boolean
            Get
                Return CType(Me("CleanFeaturesAfterEOP"),Boolean)
            End Get
            Set
                Me("CleanFeaturesAfterEOP") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property RH_Mode() As Integer
            Get
                Return CType(Me("RH_Mode"),Integer)
            End Get
            Set
                Me("RH_Mode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RH_AllHoles() As Boolean
            Get
                Return CType(Me("RH_AllHoles"),Boolean)
            End Get
            Set
                Me("RH_AllHoles") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RH_ThroughHoles() As Boolean
            Get
                Return CType(Me("RH_ThroughHoles"),Boolean)
            End Get
            Set
                Me("RH_ThroughHoles") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("IMBUS")>  _
        Public Property RH_Gniazdo() As String
            Get
                Return CType(Me("RH_Gniazdo"),String)
            End Get
            Set
                Me("RH_Gniazdo") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("BRAK")>  _
        Public Property RH_Fasolka() As String
            Get
                Return CType(Me("RH_Fasolka"),String)
            End Get
            Set
                Me("RH_Fasolka") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10 mm")>  _
        Public Property RH_SlotWidthText() As String
            Get
                Return CType(Me("RH_SlotWidthText"),String)
            End Get
            Set
                Me("RH_SlotWidthText") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property RH_SlotWidthValue() As Double
            Get
                Return CType(Me("RH_SlotWidthValue"),Double)
            End Get
            Set
                Me("RH_SlotWidthValue") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property RH_Wz_Pattern() As Integer
            Get
                Return CType(Me("RH_Wz_Pattern"),Integer)
            End Get
            Set
                Me("RH_Wz_Pattern") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property RH_Wz_FastenerFamily() As Integer
            Get
                Return CType(Me("RH_Wz_FastenerFamily"),Integer)
            End Get
            Set
                Me("RH_Wz_FastenerFamily") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RH_Wz_Through() As Boolean
            Get
                Return CType(Me("RH_Wz_Through"),Boolean)
            End Get
            Set
                Me("RH_Wz_Through") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("BRAK")>  _
        Public Property RH_Wz_Gniazdo() As String
            Get
                Return CType(Me("RH_Wz_Gniazdo"),String)
            End Get
            Set
                Me("RH_Wz_Gniazdo") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("M8")>  _
        Public Property RH_Wz_ScrewSize() As String
            Get
                Return CType(Me("RH_Wz_ScrewSize"),String)
            End Get
            Set
                Me("RH_Wz_ScrewSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Ø8 H7")>  _
        Public Property RH_Wz_DowelSize() As String
            Get
                Return CType(Me("RH_Wz_DowelSize"),String)
            End Get
            Set
                Me("RH_Wz_DowelSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RH_DidUpgrade() As Boolean
            Get
                Return CType(Me("RH_DidUpgrade"),Boolean)
            End Get
            Set
                Me("RH_DidUpgrade") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("6")>  _
        Public Property RH_Wz_HoleCount() As Integer
            Get
                Return CType(Me("RH_Wz_HoleCount"),Integer)
            End Get
            Set
                Me("RH_Wz_HoleCount") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("60 mm")>  _
        Public Property RH_Wz_Pitch1() As String
            Get
                Return CType(Me("RH_Wz_Pitch1"),String)
            End Get
            Set
                Me("RH_Wz_Pitch1") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("120 mm")>  _
        Public Property RH_Wz_Pitch2() As String
            Get
                Return CType(Me("RH_Wz_Pitch2"),String)
            End Get
            Set
                Me("RH_Wz_Pitch2") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("180 mm")>  _
        Public Property RH_Wz_Pitch3() As String
            Get
                Return CType(Me("RH_Wz_Pitch3"),String)
            End Get
            Set
                Me("RH_Wz_Pitch3") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10 mm")>  _
        Public Property RH_Wz_Offset() As String
            Get
                Return CType(Me("RH_Wz_Offset"),String)
            End Get
            Set
                Me("RH_Wz_Offset") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("28 mm")>  _
        Public Property RH_Wz_TapDepth() As String
            Get
                Return CType(Me("RH_Wz_TapDepth"),String)
            End Get
            Set
                Me("RH_Wz_TapDepth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("20 mm")>  _
        Public Property RH_Wz_DowelDepth() As String
            Get
                Return CType(Me("RH_Wz_DowelDepth"),String)
            End Get
            Set
                Me("RH_Wz_DowelDepth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RH_Wz_UseDowels() As Boolean
            Get
                Return CType(Me("RH_Wz_UseDowels"),Boolean)
            End Get
            Set
                Me("RH_Wz_UseDowels") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property RH_Wz_DowelMode() As Integer
            Get
                Return CType(Me("RH_Wz_DowelMode"),Integer)
            End Get
            Set
                Me("RH_Wz_DowelMode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RH_MakeThreadFromRanges() As Boolean
            Get
                Return CType(Me("RH_MakeThreadFromRanges"),Boolean)
            End Get
            Set
                Me("RH_MakeThreadFromRanges") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property RoboHole_AssociativeProjection() As Boolean
            Get
                Return CType(Me("RoboHole_AssociativeProjection"),Boolean)
            End Get
            Set
                Me("RoboHole_AssociativeProjection") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RH_Wz_AutoPitch() As Boolean
            Get
                Return CType(Me("RH_Wz_AutoPitch"),Boolean)
            End Get
            Set
                Me("RH_Wz_AutoPitch") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property BgToggle_IsWhiteMode() As Boolean
            Get
                Return CType(Me("BgToggle_IsWhiteMode"),Boolean)
            End Get
            Set
                Me("BgToggle_IsWhiteMode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property BgToggle_PreviousSchemeName() As String
            Get
                Return CType(Me("BgToggle_PreviousSchemeName"),String)
            End Get
            Set
                Me("BgToggle_PreviousSchemeName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property BgToggle_PreviousBackgroundTypeValue() As Integer
            Get
                Return CType(Me("BgToggle_PreviousBackgroundTypeValue"),Integer)
            End Get
            Set
                Me("BgToggle_PreviousBackgroundTypeValue") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property RH_FasolkaKlucz() As Boolean
            Get
                Return CType(Me("RH_FasolkaKlucz"),Boolean)
            End Get
            Set
                Me("RH_FasolkaKlucz") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property FastenerBindingList() As String
            Get
                Return CType(Me("FastenerBindingList"),String)
            End Get
            Set
                Me("FastenerBindingList") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property FastenerFamilySnapshotsJson() As String
            Get
                Return CType(Me("FastenerFamilySnapshotsJson"),String)
            End Get
            Set
                Me("FastenerFamilySnapshotsJson") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_ScrewBindingDisplayName() As String
            Get
                Return CType(Me("RH_Join_ScrewBindingDisplayName"),String)
            End Get
            Set
                Me("RH_Join_ScrewBindingDisplayName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_DowelBindingDisplayName() As String
            Get
                Return CType(Me("RH_Join_DowelBindingDisplayName"),String)
            End Get
            Set
                Me("RH_Join_DowelBindingDisplayName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Ø8")>  _
        Public Property RH_Wz_FitScrewSize() As String
            Get
                Return CType(Me("RH_Wz_FitScrewSize"),String)
            End Get
            Set
                Me("RH_Wz_FitScrewSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("H7")>  _
        Public Property RH_Wz_PrimaryFit() As String
            Get
                Return CType(Me("RH_Wz_PrimaryFit"),String)
            End Get
            Set
                Me("RH_Wz_PrimaryFit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property RH_Wz_FitMounting() As Boolean
            Get
                Return CType(Me("RH_Wz_FitMounting"),Boolean)
            End Get
            Set
                Me("RH_Wz_FitMounting") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property RH_Join_ConnectionKind() As Integer
            Get
                Return CType(Me("RH_Join_ConnectionKind"),Integer)
            End Get
            Set
                Me("RH_Join_ConnectionKind") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_ScrewBinding_StdBrak() As String
            Get
                Return CType(Me("RH_Join_ScrewBinding_StdBrak"),String)
            End Get
            Set
                Me("RH_Join_ScrewBinding_StdBrak") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_ScrewBinding_StdImbus() As String
            Get
                Return CType(Me("RH_Join_ScrewBinding_StdImbus"),String)
            End Get
            Set
                Me("RH_Join_ScrewBinding_StdImbus") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_ScrewBinding_StdStozek() As String
            Get
                Return CType(Me("RH_Join_ScrewBinding_StdStozek"),String)
            End Get
            Set
                Me("RH_Join_ScrewBinding_StdStozek") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_ScrewBinding_Fit() As String
            Get
                Return CType(Me("RH_Join_ScrewBinding_Fit"),String)
            End Get
            Set
                Me("RH_Join_ScrewBinding_Fit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_DowelBinding_Default() As String
            Get
                Return CType(Me("RH_Join_DowelBinding_Default"),String)
            End Get
            Set
                Me("RH_Join_DowelBinding_Default") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_ScrewBinding_Wkret() As String
            Get
                Return CType(Me("RH_Join_ScrewBinding_Wkret"),String)
            End Get
            Set
                Me("RH_Join_ScrewBinding_Wkret") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_NutBinding_Std() As String
            Get
                Return CType(Me("RH_Join_NutBinding_Std"),String)
            End Get
            Set
                Me("RH_Join_NutBinding_Std") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_NutBinding_Fit() As String
            Get
                Return CType(Me("RH_Join_NutBinding_Fit"),String)
            End Get
            Set
                Me("RH_Join_NutBinding_Fit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_HeadWasherBinding_Std() As String
            Get
                Return CType(Me("RH_Join_HeadWasherBinding_Std"),String)
            End Get
            Set
                Me("RH_Join_HeadWasherBinding_Std") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_HeadWasherBinding_Fit() As String
            Get
                Return CType(Me("RH_Join_HeadWasherBinding_Fit"),String)
            End Get
            Set
                Me("RH_Join_HeadWasherBinding_Fit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_NutWasherBinding_Std() As String
            Get
                Return CType(Me("RH_Join_NutWasherBinding_Std"),String)
            End Get
            Set
                Me("RH_Join_NutWasherBinding_Std") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_NutWasherBinding_Fit() As String
            Get
                Return CType(Me("RH_Join_NutWasherBinding_Fit"),String)
            End Get
            Set
                Me("RH_Join_NutWasherBinding_Fit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("B101")>  _
        Public Property RH_Join_SpacerMaterial_PrzelotFit() As String
            Get
                Return CType(Me("RH_Join_SpacerMaterial_PrzelotFit"),String)
            End Get
            Set
                Me("RH_Join_SpacerMaterial_PrzelotFit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RoboHole_CompactToolbarUi() As Boolean
            Get
                Return CType(Me("RoboHole_CompactToolbarUi"),Boolean)
            End Get
            Set
                Me("RoboHole_CompactToolbarUi") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_InsertBinding_Std() As String
            Get
                Return CType(Me("RH_Join_InsertBinding_Std"),String)
            End Get
            Set
                Me("RH_Join_InsertBinding_Std") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property RH_Join_UseThreadInsert_Std() As String
            Get
                Return CType(Me("RH_Join_UseThreadInsert_Std"),String)
            End Get
            Set
                Me("RH_Join_UseThreadInsert_Std") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property RH_Join_UseRegulation_Std() As String
            Get
                Return CType(Me("RH_Join_UseRegulation_Std"),String)
            End Get
            Set
                Me("RH_Join_UseRegulation_Std") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10 mm")>  _
        Public Property RH_Join_MinCounterboreDepth() As String
            Get
                Return CType(Me("RH_Join_MinCounterboreDepth"),String)
            End Get
            Set
                Me("RH_Join_MinCounterboreDepth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property RH_Otw_InsertFasteners() As String
            Get
                Return CType(Me("RH_Otw_InsertFasteners"),String)
            End Get
            Set
                Me("RH_Otw_InsertFasteners") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property RH_Fasolka_InsertFasteners() As String
            Get
                Return CType(Me("RH_Fasolka_InsertFasteners"),String)
            End Get
            Set
                Me("RH_Fasolka_InsertFasteners") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_NutBinding_Wkret() As String
            Get
                Return CType(Me("RH_Join_NutBinding_Wkret"),String)
            End Get
            Set
                Me("RH_Join_NutBinding_Wkret") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_Join_ScrewBinding_ProjInsertGwintStozek() As String
            Get
                Return CType(Me("RH_Join_ScrewBinding_ProjInsertGwintStozek"),String)
            End Get
            Set
                Me("RH_Join_ScrewBinding_ProjInsertGwintStozek") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_ManualInsert_ScrewBinding() As String
            Get
                Return CType(Me("RH_ManualInsert_ScrewBinding"),String)
            End Get
            Set
                Me("RH_ManualInsert_ScrewBinding") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_ManualInsert_CountersunkBinding() As String
            Get
                Return CType(Me("RH_ManualInsert_CountersunkBinding"),String)
            End Get
            Set
                Me("RH_ManualInsert_CountersunkBinding") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_ManualInsert_DowelBinding() As String
            Get
                Return CType(Me("RH_ManualInsert_DowelBinding"),String)
            End Get
            Set
                Me("RH_ManualInsert_DowelBinding") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_ManualInsert_WasherBinding() As String
            Get
                Return CType(Me("RH_ManualInsert_WasherBinding"),String)
            End Get
            Set
                Me("RH_ManualInsert_WasherBinding") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_ManualInsert_NutBinding() As String
            Get
                Return CType(Me("RH_ManualInsert_NutBinding"),String)
            End Get
            Set
                Me("RH_ManualInsert_NutBinding") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_ManualInsert_InsertBinding() As String
            Get
                Return CType(Me("RH_ManualInsert_InsertBinding"),String)
            End Get
            Set
                Me("RH_ManualInsert_InsertBinding") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_ManualInsert_FittedScrewBinding() As String
            Get
                Return CType(Me("RH_ManualInsert_FittedScrewBinding"),String)
            End Get
            Set
                Me("RH_ManualInsert_FittedScrewBinding") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_ManualInsert_Mode() As String
            Get
                Return CType(Me("RH_ManualInsert_Mode"),String)
            End Get
            Set
                Me("RH_ManualInsert_Mode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_BindingSelectionsV2() As String
            Get
                Return CType(Me("RH_BindingSelectionsV2"),String)
            End Get
            Set
                Me("RH_BindingSelectionsV2") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RH_ManualInsert_AutoScrewLengthPerMount() As Boolean
            Get
                Return CType(Me("RH_ManualInsert_AutoScrewLengthPerMount"),Boolean)
            End Get
            Set
                Me("RH_ManualInsert_AutoScrewLengthPerMount") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RH_RoboHoleLimitPolicy() As String
            Get
                Return CType(Me("RH_RoboHoleLimitPolicy"),String)
            End Get
            Set
                Me("RH_RoboHoleLimitPolicy") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Drawings;Rysunki")>  _
        Public Property RoboFolderNamesList() As String
            Get
                Return CType(Me("RoboFolderNamesList"),String)
            End Get
            Set
                Me("RoboFolderNamesList") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ROBO_LIBRARY.mycc")>  _
        Public Property ROBO_LIBRARY_FILE_NAME() As String
            Get
                Return CType(Me("ROBO_LIBRARY_FILE_NAME"),String)
            End Get
            Set
                Me("ROBO_LIBRARY_FILE_NAME") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ROBO_LIBRARY_REMOTE_FILE() As String
            Get
                Return CType(Me("ROBO_LIBRARY_REMOTE_FILE"),String)
            End Get
            Set
                Me("ROBO_LIBRARY_REMOTE_FILE") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ROBO_LIBRARY_REMOTE_MANIFEST() As String
            Get
                Return CType(Me("ROBO_LIBRARY_REMOTE_MANIFEST"),String)
            End Get
            Set
                Me("ROBO_LIBRARY_REMOTE_MANIFEST") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ROBO_LIBRARY_LAST_SYNC_CHECK() As String
            Get
                Return CType(Me("ROBO_LIBRARY_LAST_SYNC_CHECK"),String)
            End Get
            Set
                Me("ROBO_LIBRARY_LAST_SYNC_CHECK") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ROBO_LIBRARY_LAST_SYNC_PROMPT_HASH() As String
            Get
                Return CType(Me("ROBO_LIBRARY_LAST_SYNC_PROMPT_HASH"),String)
            End Get
            Set
                Me("ROBO_LIBRARY_LAST_SYNC_PROMPT_HASH") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RN_ApplyFitTolerances() As Boolean
            Get
                Return CType(Me("RN_ApplyFitTolerances"),Boolean)
            End Get
            Set
                Me("RN_ApplyFitTolerances") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RD_EnableInternalContourTable() As Boolean
            Get
                Return CType(Me("RD_EnableInternalContourTable"),Boolean)
            End Get
            Set
                Me("RD_EnableInternalContourTable") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property RD_EnableSlotHoleTable() As Boolean
            Get
                Return CType(Me("RD_EnableSlotHoleTable"),Boolean)
            End Get
            Set
                Me("RD_EnableSlotHoleTable") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ROBO_PDF_DXF_GENERUJ_LASER() As Boolean
            Get
                Return CType(Me("ROBO_PDF_DXF_GENERUJ_LASER"),Boolean)
            End Get
            Set
                Me("ROBO_PDF_DXF_GENERUJ_LASER") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ROBOEND_LASER_TYLKO_BLACHY() As Boolean
            Get
                Return CType(Me("ROBOEND_LASER_TYLKO_BLACHY"),Boolean)
            End Get
            Set
                Me("ROBOEND_LASER_TYLKO_BLACHY") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
End Namespace
