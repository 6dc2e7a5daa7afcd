Namespace My
    ''' <summary>
    ''' Under Mono the settings provider writes a string setting still at its default as an empty value;
    ''' setting each property to its own value before the save makes it write the value.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each p As System.Configuration.SettingsProperty In Properties
                Me(p.Name) = Me(p.Name)
            Next
        End Sub
    End Class
End Namespace
