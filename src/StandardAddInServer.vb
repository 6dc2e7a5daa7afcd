Imports System.Runtime.InteropServices

Namespace RibbonAddIn

    ''' <summary>
    ''' Klasa, którą Inventor ładuje według pliku EVTAVO.addin (ClassId = Guid poniżej): licencje,
    ''' wstążka z przyciskami, rejestracja workspace i przechwytywanie zapisu.
    ''' </summary>
    <ProgId("EVTAVO.StandardAddInServer"),
     Guid("d4e22779-f173-4706-b2e6-46b6cc6bf849"),
     ComVisible(True)>
    Public Class StandardAddInServer
        Implements Inventor.ApplicationAddInServer

        ' Ten sam (zastępczy) adres serwera licencji co w oknie ustawień.
        Private Const LicenseEndpoint As String = "https://licensing.example/powerautomate/automations/direct/workflows/YOUR_WORKFLOW_ID/triggers/manual/paths/invoke?api-version=1&sp=%2Ftriggers%2Fmanual%2Frun&sv=1.0&sig=YOUR_FLOW_SIGNATURE"

        Private _inventor As Inventor.Application
        ' Trzyma przyciski przy życiu: bez referencji ich handlery OnExecute znikną z GC.
        Private _myButton As MyButton
        Private _saveInterceptor As RoboSaveInterceptor

        Public Sub Activate(AddInSiteObject As Inventor.ApplicationAddInSite, FirstTime As Boolean) Implements Inventor.ApplicationAddInServer.Activate
            _inventor = AddInSiteObject.Application

            Dim loginId As String = PrzedWstazka(_inventor)

            _myButton = New MyButton(_inventor)

            WorkspaceUsageManager.RegisterCurrentWorkspace(_inventor)

            Dim alert = LicenseCacheManager.BuildDailyAlert(loginId)
            If alert.ShouldShow Then
                MsgBox(alert.Message, MsgBoxStyle.Exclamation, alert.Title)
            End If

            ' Podpięty zawsze; ustawienie EnableSaveInterceptor jest sprawdzane przy każdym zapisie,
            ' więc przełącznik w oknie ustawień działa bez restartu Inventora.
            _saveInterceptor = New RoboSaveInterceptor(_inventor, AddressOf _myButton.TryUruchomRoboSave)
            _saveInterceptor.Attach()
        End Sub

        ''' <summary>
        ''' What the start does before the ribbon: the stored language, so the buttons and the jobs'
        ''' boxes speak it from the start, and the licence cache. Returns the login id.
        ''' </summary>
        Private Shared Function PrzedWstazka(app As Inventor.Application) As String
            LocalizationManager.ApplyLanguageFromSettings()

            ' Kolejność ma znaczenie: MyButton tworzy przyciski licencjonowane z cache, więc cache
            ' musi być wczytany przed nim.
            Dim loginId As String = RoboLoginIdResolver.GetEffectiveLoginId(app)
            LicenseCacheManager.GetAllLicensesIfNeeded(loginId, LicenseEndpoint)
            LicenseCacheManager.InitFromCache(loginId)
            Return loginId
        End Function

        Public Sub Deactivate() Implements Inventor.ApplicationAddInServer.Deactivate
            If _saveInterceptor IsNot Nothing Then
                _saveInterceptor.Detach()
                _saveInterceptor = Nothing
            End If

            WorkspaceUsageManager.Unregister()

            _myButton = Nothing
            _inventor = Nothing
        End Sub

        ''' <summary>
        ''' Inventor no longer calls this: commands run through the ButtonDefinitions MyButton made.
        ''' </summary>
        Public Sub ExecuteCommand(CommandID As Integer) Implements Inventor.ApplicationAddInServer.ExecuteCommand
        End Sub

        ''' <summary>
        ''' Other programs reach the add-in's public commands (ROBO SAVE, licence refresh) through
        ''' this object.
        ''' </summary>
        Public ReadOnly Property Automation As Object Implements Inventor.ApplicationAddInServer.Automation
            Get
                Return _myButton
            End Get
        End Property
    End Class

End Namespace
