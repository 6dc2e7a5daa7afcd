''' <summary>
''' Sets the culture used by the localized string resources from the saved language setting, falling
''' back to "pl" when the setting is blank or the code is not a culture name that CultureInfo
''' accepts.
''' </summary>
Public Module LocalizationManager


    Public Sub ApplyLanguageFromSettings()
        Dim lang As String = My.Settings.Language
        If String.IsNullOrWhiteSpace(lang) Then lang = "pl"
        ApplyLanguage(lang)
    End Sub

    Public Sub ApplyLanguage(langCode As String)
        Dim cultureInfo As System.Globalization.CultureInfo
        Try
            cultureInfo = New System.Globalization.CultureInfo(langCode)
        Catch
            cultureInfo = New System.Globalization.CultureInfo("pl")
        End Try
        ' Set the culture used by the localized string resources
        Strings.Culture = cultureInfo
    End Sub
End Module
