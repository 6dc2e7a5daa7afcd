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
End Class
