' Exposes the MySettings.Default instance to the project as My.Settings.
Namespace My
    <HideModuleName(), DebuggerNonUserCode()>
    Friend Module MySettingsProperty

        <System.ComponentModel.Design.HelpKeyword("My.Settings")>
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property

    End Module
End Namespace
