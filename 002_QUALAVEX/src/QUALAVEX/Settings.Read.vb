Namespace QUALAVEX
    Partial Public Module Settings
        Public traceSvc As ServiceTrace = Diagnostics2.TraceService

        ''' <summary>
        ''' Indexes of SystemSettings.
        ''' </summary>
        Public Enum SSettings
            ''' <summary>
            ''' Slot 0, which LoadRegistrySettings fixes at 300.
            ''' </summary>
            PokeSeconds = 0
        End Enum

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
            LoadMonitors(reg)
            LoadIniSettings()
            CheckFileWriteAccess()
            ' SaveSettings writes these under the agent's key; texts default to "", numbers to 0.
            Using agentKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle)
                For Each entry In {(GSettings.ProxyUser, LTServiceKeys.ProxyUser), (GSettings.ProxyServerURL, LTServiceKeys.ProxyServerUrl),
                                   (GSettings.ProxyServerPort, LTServiceKeys.ProxyServerPort), (GSettings.ProxyDomain, LTServiceKeys.ProxyDomain)}
                    GlobalSettings(entry.Item1) = CStr(agentKey.GetValue(entry.Item2, ""))
                Next
                For Each entry In {(GSettings.CheckinControlChannelPort, LTServiceKeys.CheckinControlChannelPort), (GSettings.CommandTimeout, LTServiceKeys.CommandTimeout),
                                   (GSettings.Logging, LTServiceKeys.Debuging), (GSettings.MaxServerCount, LTServiceKeys.MaxServerCount),
                                   (GSettings.HeartbeatInterval, LTServiceKeys.HeartbeatInterval), (GSettings.CheckinInterval, LTServiceKeys.CheckinInterval),
                                   (GSettings.ProbeInstalled, LTServiceKeys.ProbeInstalled)}
                    GlobalSettings(entry.Item1) = CInt(agentKey.GetValue(entry.Item2, 0))
                Next
                GlobalSettings(GSettings.UsingProxy) = CBool(agentKey.GetValue(LTServiceKeys.UsingProxy, False))
                For Each entry In {(GSettings.ServerPassword, LTServiceKeys.ServerPassword), (GSettings.ProxyPassword, LTServiceKeys.ProxyPassword)}
                    Dim secret As String = ""
                    SettingsCrypter.TryDecrypt(CStr(agentKey.GetValue(entry.Item2, "")), secret)
                    GlobalSettings(entry.Item1) = secret
                Next
                Diagnostics2.TrayPassword = CStr(agentKey.GetValue(LTServiceKeys.TrayPassword, ""))
                Diagnostics2.TicketLink = CStr(agentKey.GetValue(LTServiceKeys.TicketLink, ""))
                Diagnostics2.ProxyServerPassword = CStr(agentKey.GetValue(LTServiceKeys.ProxyServerPassword, ""))
                AgentConfig.Deployment = CStr(agentKey.GetValue(LTSettingsKeys.Deployment, ""))
                SavedMac = CStr(agentKey.GetValue(LTServiceKeys.SavedMAC, ""))
            End Using
            ' The server channels read these under their GlobalSettings names.
            GlobalSettings(GSettings.ID) = SystemSettings(10)
            GlobalSettings(GSettings.Pass) = SystemSettings(14)
            GlobalSettings(GSettings.Server) = SystemSettings(16)
            GlobalSettings(GSettings.SvrPass) = SystemSettings(59)
            ' The computer's location (slot 26) for the probe's push, its pages and the script tokens;
            ' the probe's verbose logging starts off.
            GlobalSettings(GSettings.LocID) = CInt(Val(SystemSettings(26)))
            GlobalSettings(GSettings.LocationId) = SystemSettings(26)
            GlobalSettings(GSettings.NoDebug) = False
        End Sub

        ''' <summary>
        ''' True while the agent has no computer ID or cryptor yet, so there are no signup keys to
        ''' keep.
        ''' </summary>
        Public Function ShouldValidateSignUpKeys() As Boolean
            Return SettingsCrypter Is Nothing OrElse Val(GlobalSettings(GSettings.ID)) <= 0
        End Function

        ''' <summary>
        ''' Keeps the cryptor's key, the computer password and the computer ID in the settings key,
        ''' where ReadSettings finds them.
        ''' </summary>
        Public Sub SaveSignupKeys()
            Dim password As String = CStr(SystemSettings(14))
            Using signup As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(IO.Path.Combine(RegistryHelpers.DisplayTitle, Defaults.SettingsSubKey))
                SaveSignupKeysToRegistry(SettingsCrypter.KeyEncrypted, password, SettingsCrypter.Encrypt(password), SettingsCrypter.SystemPasswordEncrypted,
                                         CInt(Val(GlobalSettings(GSettings.ID))), New GALRIZO.System.Wrappers.Win32.RegistryKeyWrapper(signup), New LogErrorModuleWrapper())
            End Using
        End Sub

        ''' <summary>
        ''' Replaces the agent's own %tokens% in a script or command value, ignoring case: its folder
        ''' (%ltsvcdir% and %startpath%), its service name, the computer and location IDs, the server
        ''' address, the domain, and this computer's address and MAC as the agent last saw them.
        ''' Other text, and a token whose value is not known, stay as they are.
        ''' </summary>
        Public Function EvvaLinReplacements(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return value
            For Each token In {("%ltsvcdir%", SystemTasks.ExpandEvvaLinPath(BasePath)), ("%startpath%", SystemTasks.ExpandEvvaLinPath(BasePath)),
                               ("%ltsvcinstallname%", LTServiceName), ("%computerid%", GlobalSettings(GSettings.ID)), ("%ID%", GlobalSettings(GSettings.ID)),
                               ("%locationid%", GlobalSettings(GSettings.LocationId)), ("%server%", GlobalSettings(GSettings.Server)),
                               ("%domain%", Environment.UserDomainName), ("%IP%", GlobalSettings(GSettings.IpAddress)), ("%MAC%", SavedMac)}
                If token.Item2 IsNot Nothing Then
                    value = Text.RegularExpressions.Regex.Replace(value, token.Item1, CStr(token.Item2).Replace("$", "$$"), Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
            Next
            Return value
        End Function

        ''' <summary>
        ''' A time as the server stores it: yyyy-MM-dd HH:mm:ss.
        ''' </summary>
        Public Function FormatTimeForEvvaLinServer(ByVal time As Date) As String
            Return time.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
