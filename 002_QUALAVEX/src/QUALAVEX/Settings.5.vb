Namespace QUALAVEX
    Partial Public Module Settings
        Public traceSvc As ServiceTrace = Diagnostics2.TraceService

        ''' <summary>
        ''' Loads the agent's settings into a new GlobalSettings: moves the settings key into place,
        ''' builds SettingsCrypter from the stored server and computer passwords and key, then runs the
        ''' loaders, the INI settings before the test-mode check that reads them.
        ''' </summary>
        Public Sub ReadSettings(ByVal serverAddress As String)
            GlobalSettings = Hashtable.Synchronized(New Hashtable)
            CheckForWowRegistrySettings()
            Using signup As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(IO.Path.Combine(RegistryHelpers.DisplayTitle, Defaults.SettingsSubKey))
                SettingsCrypter = New Classes.Security.RemoteAgentSettingsCryptorFactory(New LogErrorModuleWrapper(), New RemoteAgent.Service.UtilityFunctions()).CreateRemoteAgentSettingsCryptor(
                    CStr(signup.GetValue(ValueNames.encryptedServerPassword, "")), CStr(signup.GetValue("Password", "")), CStr(signup.GetValue("KeyOriginal", "")))
            End Using
            Dim reg As Microsoft.Win32.RegistryKey = Nothing
            LoadRegistrySettings(reg, serverAddress)
            LoadSystemSchedule(reg)
            LoadRegistryRecords(reg)
            LoadExtendedRecords(reg)
            LoadDetailedRecords(reg)
            LoadPluginTimestamps(reg)
            LoadPluginDates(reg)
            LoadInventoryRecords(reg)
            LoadSimpleRecords(reg)
            LoadKnownDevices(reg)
            LoadDetectionTemplates(reg)
            LoadCollectionTemplates(reg)
            LoadIniSettings()
            CheckFileWriteAccess()
            ' SaveSettings writes the intervals under the agent's key; the check-ins read them here.
            Using agentKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle)
                GlobalSettings(GSettings.HeartbeatInterval) = agentKey.GetValue(LTServiceKeys.HeartbeatInterval, 0)
                GlobalSettings(GSettings.CheckinInterval) = agentKey.GetValue(LTServiceKeys.CheckinInterval, 0)
            End Using
            ' The server channels read these under their GlobalSettings names.
            GlobalSettings(GSettings.ID) = SystemSettings(10)
            GlobalSettings(GSettings.Pass) = SystemSettings(14)
            GlobalSettings(GSettings.Server) = SystemSettings(16)
            GlobalSettings(GSettings.SvrPass) = SystemSettings(59)
        End Sub

        ''' <summary>
        ''' A time as the server stores it: yyyy-MM-dd HH:mm:ss.
        ''' </summary>
        Public Function FormatTimeForEvvaLinServer(ByVal time As Date) As String
            Return time.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
