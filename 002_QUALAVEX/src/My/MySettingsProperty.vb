' Returns the shared MySettings.Default instance as My.Settings; HideModuleName lets callers leave
' out the module name.
Namespace My
    <HideModuleName(), DebuggerNonUserCode()> _
    Friend Module MySettingsProperty
        <ComponentModel.Design.HelpKeyword("My.Settings")> _
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
