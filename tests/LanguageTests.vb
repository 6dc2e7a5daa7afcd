Imports EVTAVO
Imports EVTAVO.My

Public Class LanguageTests
    ' English as the settings window chooses it (cbLanguage_SelectionChanged): the texts come from the
    ' en satellite assembly, with their placeholders.
    <Fact>
    Public Sub EnglishChosenInTheSettingsWindowGivesTheEnglishTexts()
        Dim saved = MySettings.Default.Language
        Try
            MySettings.Default.Language = "en"
            LocalizationManager.ApplyLanguage("en")

            Assert.Equal("Settings", Strings.Settings_WindowTitle)
            Assert.Equal("Processing time: 1 h 2 min 3 s", String.Format(Strings.ProcessingTime, 1, 2, 3))
        Finally
            MySettings.Default.Language = saved
            LocalizationManager.ApplyLanguage("pl")
        End Try
    End Sub

    ' After a restart with English stored, the add-in's start applies it before it builds the ribbon
    ' (PrzedWstazka, which Activate calls; Activate itself can't load under Mono): ROBO DRAW's box for an
    ' unsupported document is in English before any window has run, on a machine whose language is Polish.
    <Fact>
    Public Sub StoredLanguageIsAppliedAtStart()
        Dim saved = MySettings.Default.Language
        Dim machineLanguage = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            MySettings.Default.Language = "en"
            Strings.Culture = Nothing ' a new session: no language applied yet
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("pl")

            GetType(Global.EVTAVO.RibbonAddIn.StandardAddInServer).GetMethod("PrzedWstazka", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static) _
                .Invoke(Nothing, {New Inventor.Application()})

            Assert.Equal("Unsupported document type.", Strings.NieobslugiwanyTyp)
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = machineLanguage
            MySettings.Default.Language = saved
            LocalizationManager.ApplyLanguage("pl")
        End Try
    End Sub
End Class
