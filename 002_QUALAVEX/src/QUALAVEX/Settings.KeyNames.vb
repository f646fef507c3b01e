Namespace QUALAVEX
    Partial Public Module Settings
        ''' <summary>
        ''' Subkeys under DisplayTitle that SaveSettings deletes and writes again, named as the
        ''' loaders in Settings.vb read them.
        ''' </summary>
        Public ReadOnly LTErrorsKeys As String = StringTable.fmf(229930)
        Public ReadOnly LTStartupSetKeys As String = StringTable.fmf(230043)
        Public ReadOnly LTEventSetKeys As String = StringTable.fmf(230250)
        Public ReadOnly LTRoleDefinitionSetKeys As String = StringTable.fmf(230493)
        Public ReadOnly LTPluginKeys As String = StringTable.fmf(230626)
        Public ReadOnly LTPluginUpdateTimeKeys As String = StringTable.fmf(230780)
        Public ReadOnly LTCleanupRuleSetKeys As String = StringTable.fmf(230688)
        Public ReadOnly LTCheckItemSetKeys As String = StringTable.fmf(230840)

        ''' <summary>
        ''' The subkey under DisplayTitle that SaveSettings writes the monitors to and LoadMonitors
        ''' reads them from.
        ''' </summary>
        Public Const LTMonitorSetKeys As String = "LTMonitorSetKeys"

        ''' <summary>
        ''' Subkeys under DisplayTitle that no loader reads.
        ''' </summary>
        Public Const LTChannelSetKeys As String = "LTChannelSetKeys"
        Public Const LTCredentialSetKeys As String = "LTCredentialSetKeys"

        ''' <summary>
        ''' The INI file under BasePath that SaveSettings writes, the one LoadIniSettings reads.
        ''' </summary>
        Public Const LTSettingsFilePath As String = "\" & Defaults.RegistrySafeIni

        ''' <summary>
        ''' Prefixes of the record subkey names, followed by the record Id. The loaders read every
        ''' subkey whatever its name.
        ''' </summary>
        Public Const regStartupKeyName As String = "regStartupKeyName"
        Public Const regEventKeyName As String = "regEventKeyName"
        Public Const regRoleDefinitionKeyName As String = "regRoleDefinitionKeyName"
        Public Const regCleanupRuleKeyName As String = "regCleanupRuleKeyName"
        Public Const regCheckItemKeyName As String = "regCheckItemKeyName"

        ''' <summary>
        ''' The schedule subkey of the system key, the one LoadRegistrySettings reads SystemSchedule
        ''' from.
        ''' </summary>
        Public Const nextTimeKeyName As String = ValueNames.Counters
    End Module
End Namespace
