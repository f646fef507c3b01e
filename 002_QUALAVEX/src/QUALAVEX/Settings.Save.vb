' Saves the agent's in-memory configuration to the local machine registry under the
' RegistryHelpers.DisplayTitle key, and to an INI file, in one long pass through SaveSettings.
' Values come from the shared GlobalSettings and SystemSettings tables, from Diagnostics2
' properties and from the plugin tables on clsPlugin. Most list-shaped settings are written by
' deleting their subtree, creating it again and adding one child key or value per item. Nearly
' every section has its own Try, so a failure is logged under that section's name and the next
' section still runs. The pass ends by storing the INI settings under a lock and then, when the
' compatibility check allows it, calling SettingsUpdater.UpdateSystemSettings.
Imports System.Reflection

Imports EvvaLin.Interfaces
Imports MeldeLix.Constants.modEnums
Imports Microsoft.Win32

Namespace QUALAVEX
Partial Public Module Settings
    ''' <summary>
    ''' Writes every saved setting in a fixed order: the flat main values, the trouble times, each
    ''' list-shaped setting, the system values and schedule, the device and template tables, the INI
    ''' file and finally the server-side update. It returns nothing and lets no exception reach the
    ''' caller, so failures show only through Diagnostics2.Log and AgentMaintenance.LogTraced. Each
    ''' list is rebuilt from memory, so whatever GlobalSettings holds when this runs replaces what
    ''' was stored before, including an empty list.
    ''' </summary>
    Public Sub SaveSettings()
        ' This is the outermost guard. Anything that escapes the inner handlers is only traced
        ' here and never rethrown.
        Try

            ' Save all the settings
            Try
                ' CreateSubKey opens the key when it already exists, so the flat values below
                ' overwrite it in place without a delete first. Any value this block does not
                ' write again keeps its earlier content.
                Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle)


                    If regKey IsNot Nothing Then
                        'Save Credentials
                        If CInt(GlobalSettings(GSettings.CredentialMode)) > 0 Then
                            ' The credential password is written only when the credential mode
                            ' converts to a number above zero. A mode of 1 writes it, and a mode
                            ' of 0 leaves whatever value the key already holds. The value is
                            ' SystemSettings slot 16, converted with CStr.
                            regKey.SetValue(LTServiceKeys.CredentialPassword, CStr(SystemSettings(16)))
                        End If

                        ' SaveSignupKeys runs only when ShouldValidateSignUpKeys returns False.
                        ' Its outcome affects nothing else in this method.
                        If Not ShouldValidateSignUpKeys() Then _
                            SaveSignupKeys()

                        'Set the version
                        regKey.SetValue(LTServiceKeys.Version,
                                        Assembly.GetExecutingAssembly().GetName().Version.Major & "." &
                                        Assembly.GetExecutingAssembly().GetName().Version.Minor)

                        ' SetValue stores a Boolean as its string form ("True" or "False") because
                        ' the registry has no Boolean type. The CInt values further down are
                        ' stored as DWORDs.
                        regKey.SetValue(LTServiceKeys.UsingProxy, CBool(GlobalSettings(GSettings.UsingProxy)))
                        ' The server password passes through SettingsCrypter.Encrypt before it is
                        ' stored. A Nothing setting is turned into an empty string first, so
                        ' Encrypt always gets a string and ToString is never called on Nothing.
                        regKey.SetValue(LTServiceKeys.ServerPassword,
                                        SettingsCrypter.Encrypt(
                                            (If(GlobalSettings(GSettings.ServerPassword) _
                                            Is Nothing, String.Empty, GlobalSettings(GSettings.ServerPassword).ToString()))))
                        ' CInt of Nothing gives 0 in VB, so an unset control-channel port is
                        ' stored as 0. A value that cannot convert throws, which ends the whole
                        ' main-key section and is logged under LTSettings.
                        regKey.SetValue(LTServiceKeys.CheckinControlChannelPort, CInt(GlobalSettings(GSettings.CheckinControlChannelPort)))
                        ' The proxy password follows the same Nothing-to-empty-string and Encrypt
                        ' steps as the server password above.
                        regKey.SetValue(LTServiceKeys.ProxyPassword,
                                        SettingsCrypter.Encrypt(
                                            (If(GlobalSettings(GSettings.ProxyPassword) _
                                            Is Nothing, String.Empty, GlobalSettings(GSettings.ProxyPassword).ToString()))))
                        ' The proxy user, URL, port and domain are all stored as strings through
                        ' CStr. The proxy port is therefore text, while the control-channel port
                        ' above is a DWORD.
                        regKey.SetValue(LTServiceKeys.ProxyUser, CStr(GlobalSettings(GSettings.ProxyUser)))
                        regKey.SetValue(LTServiceKeys.ProxyServerUrl, CStr(GlobalSettings(GSettings.ProxyServerURL)))
                        regKey.SetValue(LTServiceKeys.ProxyServerPort, CStr(GlobalSettings(GSettings.ProxyServerPort)))
                        regKey.SetValue(LTServiceKeys.ProxyDomain, CStr(GlobalSettings(GSettings.ProxyDomain)))
                        ' CommandTimeout, the logging level and MaxServerCount are stored as
                        ' DWORDs. The logging setting is written under the value name Debuging, so
                        ' a reader must look for that name.
                        regKey.SetValue(LTServiceKeys.CommandTimeout, CInt(GlobalSettings(GSettings.CommandTimeout)))
                        regKey.SetValue(LTServiceKeys.Debuging, CInt(GlobalSettings(GSettings.Logging)))
                        regKey.SetValue(LTServiceKeys.MaxServerCount, CInt(GlobalSettings(GSettings.MaxServerCount)))

                        ' These three values come from Diagnostics2 properties rather than from
                        ' GlobalSettings, and are written exactly as Diagnostics2 holds them.
                        regKey.SetValue(LTServiceKeys.TrayPassword, Diagnostics2.TrayPassword)
                        regKey.SetValue(LTServiceKeys.TicketLink, Diagnostics2.TicketLink)
                        regKey.SetValue(LTServiceKeys.ProxyServerPassword, Diagnostics2.ProxyServerPassword)


                        ' The saved MAC and the deployment value share the main key. The
                        ' deployment value uses an LTSettingsKeys name rather than an
                        ' LTServiceKeys name.
                        regKey.SetValue(LTServiceKeys.SavedMAC, SavedMac)
                        regKey.SetValue(LTSettingsKeys.Deployment, AgentConfig.Deployment)
                        ' The heartbeat and check-in intervals and the probe-installed flag go
                        ' through CInt, so each is stored as a DWORD and an unset one is stored as
                        ' 0.
                        regKey.SetValue(LTServiceKeys.HeartbeatInterval, CInt(GlobalSettings(GSettings.HeartbeatInterval)))
                        regKey.SetValue(LTServiceKeys.CheckinInterval, CInt(GlobalSettings(GSettings.CheckinInterval)))
                        regKey.SetValue(LTServiceKeys.ProbeInstalled, CInt(GlobalSettings(GSettings.ProbeInstalled)))


                        ' These record the up or down state that Diagnostics2 reports for the
                        ' three channels at the moment of saving.
                        regKey.SetValue(LTServiceKeys.CheckinControlChannel, Diagnostics2.CheckinControlChannelUp)
                        regKey.SetValue(LTServiceKeys.EvvaLinDriverChannel, Diagnostics2.DriverChannelUp)
                        regKey.SetValue(LTServiceKeys.EvvaLinChannel, Diagnostics2.ChannelUp)

                        ' This single write has its own empty Catch, so a failure in its CStr
                        ' conversion or in SetValue is dropped silently and the main key is still
                        ' closed. The same setting is read as a Hashtable further down, where it
                        ' fills the log-location child key.
                        Try
                            regKey.SetValue(LTServiceKeys.LogLocation, CStr(GlobalSettings(GSettings.LogLocation)))
                        Catch
                        End Try

                        ' Close flushes and releases the key. The Dispose that End Using performs
                        ' afterwards has nothing left to release.
                        regKey.Close()
                    End If
                End Using
            Catch ex As Exception
                ' Every section reports a failure twice: a full trace of the exception, then a
                ' one-line error naming the registry area (here LTSettings). After that, control
                ' falls through to the next section.
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTSettings'." & vbTab & ex.Message)
            End Try

            ' Save the last contact time
            Try
                Try
                    ' This is the pattern most sections below follow: delete the whole subtree,
                    ' then create it again, so items that no longer exist in memory do not remain
                    ' in the registry. The one-argument DeleteSubKeyTree throws when the subtree
                    ' is absent, as on a first save, and the empty Catch absorbs that.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTErrorsKeys)
                Catch
                    ' Ignore errors here
                End Try

                ' This key is not opened with Using. The Finally below disposes it instead.
                Dim ltss As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTErrorsKeys)
                Try
                    ' The trouble times are cast to a DateTime array. If the setting is Nothing,
                    ' the first index access below throws, and the section handler logs it under
                    ' LTErrors.
                    Dim LTTagNames As DateTime() = CType(GlobalSettings(GSettings.RegTroubleTimes), DateTime())
                    ' The loop writes values named "1" to "16" from array indexes 1 to 16, so
                    ' index 0 is never stored. Each DateTime is stored as its string form. If the
                    ' array has fewer than 17 elements, writing stops at the first missing index
                    ' and the earlier values stay written.
                    For i As Integer = 1 To 16
                        ltss.SetValue(CStr(i), LTTagNames(i))
                        ' Sleep(0) gives the rest of the current time slice to any other ready
                        ' thread. The item loops below repeat it after every item, so a long save
                        ' keeps yielding between writes.
                        Threading.Thread.Sleep(0)
                    Next
                    ltss.Close()
                Finally
                    ' The key is disposed even when a SetValue above throws. On the normal path
                    ' the earlier Close has already released it.
                    If ltss IsNot Nothing Then
                        ltss.Dispose()
                    End If
                End Try
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTErrors'." & vbTab & ex.Message)
            End Try

            ' Save the startup definitions
            Try
                ' The startup definitions come from the TicketTaskList setting and are read before
                ' the delete. If the setting is Nothing, the Count check below throws after the
                ' subtree has already been emptied and created again, so the stored list ends up
                ' empty.
                Dim startupItems As ArrayList = _
                        CType(GlobalSettings(GSettings.TicketTaskList), ArrayList)

                Try
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTStartupSetKeys)
                Catch
                    ' Ignore errors here
                End Try

                ' The subtree is created empty. Each kept definition is added as a child key whose
                ' name is regStartupKeyName followed by the definition's Id.
                Using ltss As RegistryKey = _
                        Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTStartupSetKeys)
                    If ltss IsNot Nothing Then
                        ' An empty list skips the loop, but the key is still closed, leaving an
                        ' empty subtree that replaces the old one.
                        If startupItems.Count > 0 Then
                            ' Each element is cast to StartupDefinition. An element of any other
                            ' type throws an invalid cast, which ends the section while the items
                            ' already written stay in place.
                            For Each startupItem As AutoStartupScanner.StartupDefinition In startupItems
                                ' Only positive Ids are stored. Id 42 becomes a child named
                                ' regStartupKeyName & "42", while Id 0 or a negative Id is skipped
                                ' entirely. Two definitions with the same Id write into one child,
                                ' and the later one's values win.
                                If (startupItem.Id > 0) Then
                                    Using regKey As RegistryKey = ltss.CreateSubKey(regStartupKeyName & startupItem.Id)
                                        ' Each child holds the four fields Id, Kind, Path and
                                        ' Flags. Each is stored with the registry type SetValue
                                        ' picks for the property's runtime type.
                                        regKey.SetValue(LTStartupKeys.Id, startupItem.Id)
                                        regKey.SetValue(LTStartupKeys.Kind, startupItem.Kind)
                                        regKey.SetValue(LTStartupKeys.Path, startupItem.Path)
                                        regKey.SetValue(LTStartupKeys.Flags, startupItem.Flags)
                                    End Using
                                End If

                                ' The yield runs for every element, including skipped ones.
                                Threading.Thread.Sleep(0)
                            Next
                        End If
                        ltss.Close()
                    End If
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTStartupSet'." & vbTab & ex.Message)
            End Try

            ' Save The Event Information
            Try
                ' Obtain a reference to all the active event settings
                Dim EventSet As ArrayList =
                        CType(GlobalSettings(GSettings.TaskListShown), ArrayList)

                Try
                    ' The event subtree is deleted and created again like the others, so events
                    ' missing from TaskListShown disappear from the registry.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTEventSetKeys)
                Catch
                    ' Ignore errors here
                End Try

                Using regKey As RegistryKey = _
                        Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTEventSetKeys)

                    If regKey IsNot Nothing Then
                        ' The event list comes from the TaskListShown setting. A Nothing list
                        ' throws on Count and is logged under LTEventSet.
                        If EventSet.Count > 0 Then
                            ' Each element is cast to RecordStore.ExtendedRecord. A wrong type
                            ' stops the loop and leaves the earlier records written.
                            For Each singleEventItem As RecordStore.ExtendedRecord In EventSet
                                ' There is one child key per record, named regEventKeyName plus
                                ' the record's Id. Records that share an Id share a child, and the
                                ' later one's fields win.
                                Using EventKey As RegistryKey = regKey.CreateSubKey(regEventKeyName & singleEventItem.Id)
                                ' Ten fields are stored per record, each under the matching
                                ' LTEventKeys name, and each is stored in the form SetValue
                                ' chooses for its runtime type.
                                EventKey.SetValue(LTEventKeys.Id, singleEventItem.Id)
                                EventKey.SetValue(LTEventKeys.ClearResults, singleEventItem.ClearResults)
                                EventKey.SetValue(LTEventKeys.LastModified, singleEventItem.LastModified)
                                EventKey.SetValue(LTEventKeys.ClearDeviceSoftware, singleEventItem.ClearDeviceSoftware)
                                EventKey.SetValue(LTEventKeys.Config, singleEventItem.Config)
                                EventKey.SetValue(LTEventKeys.DeviceId, singleEventItem.DeviceId)
                                EventKey.SetValue(LTEventKeys.Parameters, singleEventItem.Parameters)
                                EventKey.SetValue(LTEventKeys.Result, singleEventItem.Result)
                                EventKey.SetValue(LTEventKeys.RegenSoftware, singleEventItem.RegenSoftware)
                                EventKey.SetValue(LTEventKeys.RunAgent, singleEventItem.RunAgent)
                                End Using
                                Threading.Thread.Sleep(0)
                            Next
                        End If

                        ' Clearing the local variable only drops this method's reference. The list
                        ' kept in GlobalSettings is untouched.
                        EventSet = Nothing
                        regKey.Close()
                    End If
                End Using

            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTEventSet'." & vbTab & ex.Message)
            End Try

            ' Save The Plugins
            Try
                Try
                    ' Deleting the plugin subtree first means plugins absent from
                    ' clsPlugin.PluginVersions no longer appear in the registry.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTPluginKeys)
                Catch
                    ' Ignore errors here
                End Try

                Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTPluginKeys)

                    ' Plugins are stored as flat name/value pairs directly in the key, one value
                    ' per entry, named by the table key. A table that is Nothing or has no entries
                    ' leaves the key empty.
                    If regKey IsNot Nothing AndAlso clsPlugin.PluginVersions IsNot Nothing AndAlso clsPlugin.PluginVersions.Count > 0 Then
                        ' Save the Plugin Names and Versions from the PluginVersions table
                        For Each key As String In clsPlugin.PluginVersions.Keys
                            regKey.SetValue(key, clsPlugin.PluginVersions(key))
                        Next
                    End If

                    ' Close runs whether or not any plugin value was written.
                    regKey.Close()
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTPlugins'." & vbTab & ex.Message)
            End Try

            ' Save the plugin update times
            Try
                Try
                    ' The update-time subtree is deleted and created again in the same way as the
                    ' plugin-version subtree.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTPluginUpdateTimeKeys)
                Catch
                    ' Ignore errors here
                End Try

                Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTPluginUpdateTimeKeys)

                    ' Each entry in clsPlugin.PluginUpdateTimes becomes a value named by the
                    ' plugin key, holding that plugin's update time. A missing or empty table
                    ' leaves the key empty.
                    If regKey IsNot Nothing AndAlso clsPlugin.PluginUpdateTimes IsNot Nothing AndAlso clsPlugin.PluginUpdateTimes.Count > 0 Then
                        ' Save the Plugin Names and update times from the PluginUpdateTimes table
                        For Each key As String In clsPlugin.PluginUpdateTimes.Keys
                            regKey.SetValue(key, clsPlugin.PluginUpdateTimes(key))
                        Next
                    End If

                    regKey.Close()
                End Using
            Catch ex As Exception
                ' This section logs under the same LTPlugins label as the version section, so only
                ' the trace tells the two failures apart.
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTPlugins'." & vbTab & ex.Message)
            End Try

            ' Save the role definitions
            Try
                ' The role definitions come from the RoleDefinitionPaths setting. A Nothing value
                ' throws on Count after the subtree has been created again.
                Dim RoleDefinitionSet As ArrayList =
                        CType(GlobalSettings(GSettings.RoleDefinitionPaths), ArrayList)

                Try
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTRoleDefinitionSetKeys)
                Catch
                    ' Ignore errors here
                End Try

                Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTRoleDefinitionSetKeys)

                    If regKey IsNot Nothing Then
                        If RoleDefinitionSet.Count > 0 Then
                            ' Each element is cast to RoleDefinitionLoader.RoleDefinition. A wrong
                            ' type ends the section with the earlier roles kept.
                            For Each singleRoleItem As RoleDefinitionLoader.RoleDefinition In RoleDefinitionSet
                                ' Each role gets a child named regRoleDefinitionKeyName plus its
                                ' Id, so two roles with one Id overwrite each other's fields.
                                Using roleKey As RegistryKey = regKey.CreateSubKey(regRoleDefinitionKeyName & singleRoleItem.Id)
                                    ' Ten fields per role are stored, including ParentId and
                                    ' ElementKind, each under its LTRoleDefinitionKeys name.
                                    roleKey.SetValue(LTRoleDefinitionKeys.Id, singleRoleItem.Id)
                                    roleKey.SetValue(LTRoleDefinitionKeys.Name, singleRoleItem.Name)
                                    roleKey.SetValue(LTRoleDefinitionKeys.FieldName, singleRoleItem.FieldName)
                                    roleKey.SetValue(LTRoleDefinitionKeys.ComparisonText, singleRoleItem.ComparisonText)
                                    roleKey.SetValue(LTRoleDefinitionKeys.Result, singleRoleItem.Result)
                                    roleKey.SetValue(LTRoleDefinitionKeys.ValueTemplate, singleRoleItem.ValueTemplate)
                                    roleKey.SetValue(LTRoleDefinitionKeys.AlternateValue, singleRoleItem.AlternateValue)
                                    roleKey.SetValue(LTRoleDefinitionKeys.MatchKey, singleRoleItem.MatchKey)
                                    roleKey.SetValue(LTRoleDefinitionKeys.ParentId, singleRoleItem.ParentId)
                                    roleKey.SetValue(LTRoleDefinitionKeys.ElementKind, singleRoleItem.ElementKind)
                                End Using

                                Threading.Thread.Sleep(0)
                            Next
                        End If

                        ' Clearing the local variable leaves the GlobalSettings list intact.
                        RoleDefinitionSet = Nothing
                        regKey.Close()
                    End If
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTRoleDefinitionSet'." & vbTab & ex.Message)
            End Try

            ' Save the folder cleanup rules
            Try
                ' The folder cleanup rules come from the FolderCleanup setting. A Nothing value
                ' throws on Count and is logged under LTCleanupRuleSet.
                Dim CleanupRuleSet As ArrayList =
                        CType(GlobalSettings(GSettings.FolderCleanup), ArrayList)

                Try
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTCleanupRuleSetKeys)
                Catch
                    ' Ignore errors here
                End Try

                Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTCleanupRuleSetKeys)

                    If regKey IsNot Nothing Then
                        If CleanupRuleSet.Count > 0 Then
                            For Each singleCleanupItem As modDiskCleanUp.DiskCleanUp In CleanupRuleSet
                                ' Each rule is stored under regCleanupRuleKeyName plus its Id.
                                Using cleanupKey As RegistryKey = regKey.CreateSubKey(regCleanupRuleKeyName & singleCleanupItem.Id)
                                    cleanupKey.SetValue(LTCleanupRuleKeys.Id, singleCleanupItem.Id)
                                    ' Property names differ from the stored names: Location is
                                    ' stored as Path, SubDirs as Recurse, Keep as AgeDays and
                                    ' Match as NamePattern. Any code reading these back must use
                                    ' the stored names.
                                    cleanupKey.SetValue(LTCleanupRuleKeys.Path, singleCleanupItem.Location)
                                    cleanupKey.SetValue(LTCleanupRuleKeys.Recurse, singleCleanupItem.SubDirs)
                                    cleanupKey.SetValue(LTCleanupRuleKeys.AgeDays, singleCleanupItem.Keep)
                                    cleanupKey.SetValue(LTCleanupRuleKeys.NamePattern, singleCleanupItem.Match)
                                End Using

                                Threading.Thread.Sleep(0)
                            Next
                        End If

                        CleanupRuleSet = Nothing
                        regKey.Close()
                    End If
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTCleanupRuleSet'." & vbTab & ex.Message)
            End Try

            ' Save the condition check items
            Try
                ' The condition checks come from the TriggerChecks setting. A Nothing list throws
                ' on Count after the subtree has been emptied.
                Dim CheckItemSet As ArrayList =
                        CType(GlobalSettings(GSettings.TriggerChecks), ArrayList)

                Try
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTCheckItemSetKeys)
                Catch
                    ' Ignore errors here
                End Try

                Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTCheckItemSetKeys)

                    If regKey IsNot Nothing Then
                        If CheckItemSet.Count > 0 Then
                            For Each singleCheckItem As ConditionChecker.CheckItem In CheckItemSet
                                ' Each check item gets a child named regCheckItemKeyName plus its
                                ' Id, holding five fields: Id, FilePath, Definition, Comparator
                                ' and Result.
                                Using checkKey As RegistryKey = regKey.CreateSubKey(regCheckItemKeyName & singleCheckItem.Id)
                                    checkKey.SetValue(LTCheckItemKeys.Id, singleCheckItem.Id)
                                    checkKey.SetValue(LTCheckItemKeys.FilePath, singleCheckItem.FilePath)
                                    checkKey.SetValue(LTCheckItemKeys.Definition, singleCheckItem.Definition)
                                    checkKey.SetValue(LTCheckItemKeys.Comparator, singleCheckItem.Comparator)
                                    checkKey.SetValue(LTCheckItemKeys.Result, singleCheckItem.Result)
                                End Using

                                Threading.Thread.Sleep(0)
                            Next
                        End If

                        CheckItemSet = Nothing
                        regKey.Close()
                    End If
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTCheckItemSet'." & vbTab & ex.Message)
            End Try

            ' Save The Monitor Information
            Try
                ' Obtain a reference to all the active monitor settings
                Dim monitorSet As Hashtable =
                        CType(GlobalSettings(GSettings.Monitors), Hashtable)

                Try
                    ' Deleting this subtree removes both ordinary and event monitors, since both
                    ' kinds are written below under the same key.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTMonitorSetKeys)
                Catch
                    ' Ignore errors here
                End Try

                ' Monitors and event monitors share this one key created fresh here. Each is
                ' stored as a child key named after its Name.
                Using regMonitorKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTMonitorSetKeys)
                    If regMonitorKey IsNot Nothing Then
                        ' A Nothing monitor table is skipped quietly here, unlike the lists above,
                        ' and the event loop below still runs.
                        If monitorSet IsNot Nothing Then
                            ' The loop goes over the table's values, so the hashtable keys
                            ' themselves are never stored. Two monitors with the same Name write
                            ' into the same child, and the one enumerated later wins.
                            For Each m As NetMonitor.MonitorDef In monitorSet.Values
                                ' Nothing entries in the table are skipped, but the yield still
                                ' runs for them.
                                If m IsNot Nothing Then
                                    Using regMonitorinstanceKey As RegistryKey = regMonitorKey.CreateSubKey(m.Name)
                                        ' The stored OriginalDataIn is the comparer's text form, a
                                        ' slash, then the string PackMonitorInformation builds
                                        ' from six fields. For example, comparer text C and packed
                                        ' text P give "C/P".
                                        Dim packed As String = String.Format("{0}/{1}", _
                                                     MeldeLix.Utilities.EvvaLinComparer.GetTextComparorFromEnum(m.Comparer), _
                                                     NetMonitor.MonitorDef.PackMonitorInformation(m.OriginalDataIn, m.SmoothingConstant, m.EvaluateExpression, CInt(m.ValueToUse), m.LanguageOverrides, m.ResultType)
                                                    )
                                        ' Twelve fields joined by slashes are logged at
                                        ' NormalActivity before any value is written. The message
                                        ' embeds the same packed text, so the log shows exactly
                                        ' what OriginalDataIn receives.
                                        Dim debugMessage As String = _
                                            String.Format("{0}/{1}/{2}/{3}/{4}/{5}/{6}/{7}/{8}/{9}/{10}/{11}", _
                                                      m.Name, _
                                                      m.Address, _
                                                      m.Port, _
                                                      CInt(m.Action), _
                                                      packed, _
                                                      m.DataOut, _
                                                      m.Interval, _
                                                      m.AlertType, _
                                                      m.DataCollector, _
                                                      m.CurrentState, _
                                                      m.DeviceId, _
                                                      m.FailCount
                                                     )
                                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, debugMessage)

                                        ' Twelve values are stored per monitor. Action is stored
                                        ' as its integer value, and CurrentState is stored under
                                        ' the LastCollection name.
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.Address, m.Address)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.Port, m.Port)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.Action, CInt(m.Action))
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.OriginalDataIn, packed)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.DataOut, m.DataOut)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.Interval, m.Interval)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.AlertType, m.AlertType)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.DataCollector, m.DataCollector)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.LastCollection, m.CurrentState)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.DeviceId, m.DeviceId)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.Version, m.Version)
                                        regMonitorinstanceKey.SetValue(LTMonitorKeys.FailCount, m.FailCount)
                                        regMonitorinstanceKey.Close()

                                        ' The per-monitor log line is written only after every
                                        ' value has been set and the key closed, so its absence
                                        ' points to a failure inside this monitor.
                                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("Saving monitor: {0}", m.Name))
                                    End Using
                                End If

                                Threading.Thread.Sleep(0)
                            Next
                            ' Only the local reference is cleared. The table in GlobalSettings
                            ' stays, which the Catch below relies on.
                            monitorSet = Nothing
                        End If

                        ' Event monitors go into the same LTMonitorSet key as ordinary monitors,
                        ' one subkey per e.Name. If an event and a monitor share a name, the
                        ' event's values overwrite the monitor's in that subkey. DataCollector,
                        ' DeviceId and FailCount are not written for events, so those keep the
                        ' monitor's values. If Diagnostics2.Events is Nothing, the For Each throws
                        ' and the Catch below logs it.
                        For Each e As NetMonitor.EventDef In Diagnostics2.Events.Values
                            ' Nothing entries in Diagnostics2.Events are skipped, in the same way
                            ' as Nothing monitors.
                            If Not e Is Nothing Then
                                ' When an ordinary monitor has already created a child of this
                                ' name, CreateSubKey opens that existing child rather than
                                ' failing.
                                Using regMonitorinstanceKey As RegistryKey = regMonitorKey.CreateSubKey(e.Name)
                                    ' The event's text is packed with the same
                                    ' MonitorDef.PackMonitorInformation call and comparer prefix
                                    ' as a monitor, so both kinds decode the same way.
                                    Dim packed As String = String.Format("{0}/{1}", _
                                                             MeldeLix.Utilities.EvvaLinComparer.GetTextComparorFromEnum(e.Comparer), _
                                                             NetMonitor.MonitorDef.PackMonitorInformation(e.OriginalDataIn, e.SmoothingConstant, e.EvaluateExpression, CInt(e.ValueToUse), e.LanguageOverrides, e.ResultType)
                                                            )
                                    ' Nine fields are logged for an event, ending with
                                    ' CurrentState.
                                    Dim debugMessage As String = _
                                        String.Format("{0}/{1}/{2}/{3}/{4}/{5}/{6}/{7}/{8}", _
                                                  e.Name, _
                                                  e.Address, _
                                                  e.Port, _
                                                  CInt(e.Action), _
                                                  packed, _
                                                  e.DataOut, _
                                                  e.Interval, _
                                                  e.AlertType, _
                                                  e.CurrentState
                                                 )
                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, debugMessage)

                                    ' Action is stored as an integer and CurrentState under
                                    ' LastCollection, matching the monitor layout for the fields
                                    ' that events write.
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.Address, e.Address)
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.Port, e.Port)
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.Action, CInt(e.Action))
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.OriginalDataIn, packed)
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.DataOut, e.DataOut)
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.Interval, e.Interval)
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.AlertType, e.AlertType)
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.LastCollection, e.CurrentState)
                                    regMonitorinstanceKey.SetValue(LTMonitorKeys.Version, e.Version)
                                    regMonitorinstanceKey.Close()
                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("Saving event monitor: {0}", e.Name))

                                End Using
                            End If

                            Threading.Thread.Sleep(0)
                        Next
                        monitorSet = Nothing
                        ' Closing here happens only after both the monitor loop and the event loop
                        ' have finished.
                        regMonitorKey.Close()
                    End If
                End Using

            Catch ex As Exception
                ' Any exception anywhere in the monitor section ends here. By then the
                ' LTMonitorSet subtree may already be deleted or only partly written. The
                ' in-memory monitor table is kept so a later save writes it again; a new, empty
                ' synchronized Hashtable is set only when no table exists.
                If GlobalSettings(GSettings.Monitors) Is Nothing Then
                    GlobalSettings(GSettings.Monitors) = Hashtable.Synchronized(New Hashtable())
                End If
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTMonitorSet'." & vbTab & ex.Message)
            End Try

            ' Save the SNMP variable bindings
            Try
                Try
                    ' The SNMP variable-binding subtree sits under the display title at
                    ' evteno.regBase and is deleted first like the other sets.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & evteno.regBase)
                Catch
                    ' Ignore errors here
                End Try

                Using regSSIKey As RegistryKey = _
                        Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & evteno.regBase)

                    If regSSIKey IsNot Nothing Then
                        ' If the SnmpVarBinds setting is Nothing, the loop is skipped, but the key
                        ' created again still replaces the old subtree with an empty one.
                        If Not IsNothing(GlobalSettings(GSettings.SnmpVarBinds)) Then
                            Dim serviceItems As ArrayList = CType(GlobalSettings(GSettings.SnmpVarBinds), ArrayList)

                            ' Each var-bind becomes a child named by its Name. ID, Oid, ValueType,
                            ' Result and Value are stored under the LTServicekeyNames names Id,
                            ' Address, Type, Result and Value.
                            For Each ssi As SnmpModels.SnmpVarBind In serviceItems
                                ' Nothing elements are skipped, while the yield still runs for
                                ' them.
                                If Not IsNothing(ssi) Then
                                    Using regSServicetateKey As RegistryKey = regSSIKey.CreateSubKey(ssi.Name)
                                        regSServicetateKey.SetValue(LTServicekeyNames.Id, ssi.ID)
                                        regSServicetateKey.SetValue(LTServicekeyNames.Address, ssi.Oid)
                                        regSServicetateKey.SetValue(LTServicekeyNames.Type, ssi.ValueType)
                                        regSServicetateKey.SetValue(LTServicekeyNames.Result, ssi.Result)
                                        regSServicetateKey.SetValue(LTServicekeyNames.Value, ssi.Value)
                                        regSServicetateKey.Close()
                                    End Using
                                End If

                                Threading.Thread.Sleep(0)
                            Next

                            ' Clearing the local variable leaves the SnmpVarBinds list untouched.
                            serviceItems = Nothing
                        End If

                        regSSIKey.Close()
                    End If
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTServiceStatusInternal'." & vbTab & ex.Message)
            End Try

            ' Save the channel records
            Try
                Try
                    ' The channel subtree is removed and written again in full on every save.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTChannelSetKeys)
                Catch
                    ' Ignore errors here
                End Try

                Using regChannelKey As RegistryKey = _
                        Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTChannelSetKeys)

                    If regChannelKey IsNot Nothing Then
                        ' If the Channels setting is Nothing, the subtree is left empty.
                        If Not IsNothing(GlobalSettings(GSettings.Channels)) Then
                            Dim channelItems As ArrayList = CType(GlobalSettings(GSettings.Channels), ArrayList)

                            ' Each element is cast to ChannelRecord. Records are stored under
                            ' children named by channel.Name, so two channels with the same Name
                            ' share one child.
                            For Each channel As ChannelRecord In channelItems
                                If Not IsNothing(channel) Then
                                    Using regChannelItemKey As RegistryKey = regChannelKey.CreateSubKey(channel.Name)
                                        ' Channels reuse the LTServicekeyNames value names, with
                                        ' the channel's Port stored under Type, and then add
                                        ' ChannelType and Options under LTChannelKeys names.
                                        regChannelItemKey.SetValue(LTServicekeyNames.Id, channel.ID)
                                        regChannelItemKey.SetValue(LTServicekeyNames.Address, channel.Address)
                                        regChannelItemKey.SetValue(LTServicekeyNames.Type, channel.Port)
                                        regChannelItemKey.SetValue(LTServicekeyNames.Result, channel.Result)
                                        regChannelItemKey.SetValue(LTChannelKeys.ChannelType, channel.ChannelType)
                                        regChannelItemKey.SetValue(LTChannelKeys.Options, channel.Options)
                                        regChannelItemKey.Close()
                                    End Using
                                End If

                                Threading.Thread.Sleep(0)
                            Next

                            channelItems = Nothing
                        End If

                        regChannelKey.Close()
                    End If
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTChannels'." & vbTab & ex.Message)
            End Try

            ' Save the stored credentials
            Try
                Try
                    ' The credential subtree is deleted so that slots which are now Nothing lose
                    ' their stored password.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & Settings.LTCredentialSetKeys)
                Catch
                    ' Ignore errors here
                End Try

                Using regCredentialKey As RegistryKey = _
                        Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTCredentialSetKeys)

                    If regCredentialKey IsNot Nothing Then
                        If Not IsNothing(GlobalSettings(GSettings.Credentials)) Then
                            ' The Credentials setting is read as a String array.
                            Dim credentialSet As String() = CType(GlobalSettings(GSettings.Credentials), String())

                            ' The loop covers the array's full bounds. A zero-length array has
                            ' UBound -1, so nothing is written. Children are named by index: with
                            ' elements 0 and 2 set and element 1 Nothing, the children are "0" and
                            ' "2", so each password keeps its slot number.
                            For i As Integer = LBound(credentialSet) To UBound(credentialSet)
                                If Not IsNothing(credentialSet(i)) Then
                                    Using regCredentialItemKey As RegistryKey = regCredentialKey.CreateSubKey(i.ToString())
                                        ' Every stored password passes through
                                        ' SettingsCrypter.Encrypt. Nothing entries never reach
                                        ' this line because of the check above.
                                        regCredentialItemKey.SetValue(LTCredentialKeys.Password, SettingsCrypter.Encrypt(credentialSet(i)))
                                        regCredentialItemKey.Close()
                                    End Using
                                End If

                                Threading.Thread.Sleep(0)
                            Next

                            credentialSet = Nothing
                        End If

                        regCredentialKey.Close()
                    End If
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTCredentials'." & vbTab & ex.Message)
            End Try

            ' Save the log locations
            Try
                Try
                    ' Log locations are kept in a child key named with the LogLocation value name.
                    ' It is separate from the LogLocation value attempted in the main key.
                    Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & LTServiceKeys.LogLocation)
                Catch
                    ' Ignore errors here
                End Try

                Using regLogKey As RegistryKey = _
                        Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & LTServiceKeys.LogLocation)

                    If regLogKey IsNot Nothing Then
                        If Not IsNothing(GlobalSettings(GSettings.LogLocation)) Then
                            ' The setting is treated as a Hashtable here. Each entry becomes a
                            ' string value named by its key, and a Nothing entry throws on
                            ' ToString, ending this section with the earlier entries written.
                            Dim logLocations As Hashtable = CType(GlobalSettings(GSettings.LogLocation), Hashtable)

                            For Each key As String In logLocations.Keys
                                regLogKey.SetValue(key, logLocations(key).ToString())
                            Next

                            logLocations = Nothing
                        End If

                        regLogKey.Close()
                    End If
                End Using
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTLogLocations'." & vbTab & ex.Message)
            End Try

            ' This Try covers the system values, the schedule, the device and template tables, the
            ' INI save and the server update. If CreateSubKey for the system key throws, all of
            ' them are skipped and the failure is logged as a settings-service error.
            Try
                Using regSystemKey As RegistryKey = _
                        Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & LTSystemKeyNames.Base)
                    If regSystemKey IsNot Nothing Then
                        ' nexttime stays Nothing unless the second block below reaches its last
                        ' line, and the schedule is written only in that case.
                        Dim nexttime As RegistryKey = Nothing

                        ' The plain system values are written in one block. The first failure
                        ' skips the rest of this block, but the encrypted values and the schedule
                        ' below still run.
                        Try
                            ' Each value comes from a fixed SystemSettings slot and is stored in
                            ' the form SetValue picks for its runtime type. The slot order here
                            ' does not follow the index order.
                            regSystemKey.SetValue(LTSystemKeyNames.LastLogChange, SystemSettings(25))
                            regSystemKey.SetValue(LTSystemKeyNames.UninstallString, SystemSettings(10))

                            ' The SQL password and SQL login go through Encrypt, with Nothing
                            ' turned into an empty string first, the same pattern as the passwords
                            ' in the main key.
                            regSystemKey.SetValue(LTSystemKeyNames.SQLPassword, SettingsCrypter.Encrypt((If(SystemSettings(15) Is Nothing, String.Empty, SystemSettings(15)).ToString())))
                            regSystemKey.SetValue(LTSystemKeyNames.AutoUpdateScript, SystemSettings(13))
                            regSystemKey.SetValue(LTSystemKeyNames.curver, SystemSettings(3))
                            regSystemKey.SetValue(LTSystemKeyNames.SQLLogin, SettingsCrypter.Encrypt((If(SystemSettings(14) Is Nothing, String.Empty, SystemSettings(14)).ToString())))

                            regSystemKey.SetValue(LTSystemKeyNames.ComputerName, SystemSettings(5))
                            regSystemKey.SetValue(LTSystemKeyNames.LocalNameOSID, SystemSettings(7))
                            regSystemKey.SetValue(LTSystemKeyNames.PingMask, SystemSettings(8))
                            regSystemKey.SetValue(LTSystemKeyNames.ComputerModel, SystemSettings(9))
                            regSystemKey.SetValue(LTSystemKeyNames.usrlocsystemno, SystemSettings(22))
                            regSystemKey.SetValue(LTSystemKeyNames.SystemLocationID, SystemSettings(26))
                            regSystemKey.SetValue(LTSystemKeyNames.SystemNumber, SystemSettings(20))
                            regSystemKey.SetValue(LTSystemKeyNames.Logging, SystemSettings(4))
                            ' A few names in this block come from LTSystemKeys rather than
                            ' LTSystemKeyNames, but every value lands in the same system key.
                            regSystemKey.SetValue(LTSystemKeys.InNetLoada, SystemSettings(12))

                            regSystemKey.SetValue(LTSystemKeyNames.AllowDLL, SystemSettings(0))
                            regSystemKey.SetValue(LTSystemKeyNames.DriveType, SystemSettings(16))
                            regSystemKey.SetValue(LTSystemKeyNames.Prevcontime, SystemSettings(23))
                            regSystemKey.SetValue(LTSystemKeyNames.Checkingrpchcmte, SystemSettings(21))
                            regSystemKey.SetValue(LTSystemKeyNames.TimeZone, SystemSettings(19))
                            regSystemKey.SetValue(LTSystemKeyNames.Prevcontime, SystemSettings(23))
                            regSystemKey.SetValue(LTSystemKeyNames.Checkssps, SystemSettings(24))
                            regSystemKey.SetValue(LTSystemKeyNames.InstallPath, SystemSettings(2))
                            regSystemKey.SetValue(LTSystemKeyNames.UtcOffset, SystemSettings(18))
                            regSystemKey.SetValue(LTSystemKeyNames.SystemLocation, SystemSettings(6))
                            regSystemKey.SetValue(LTSystemKeyNames.LastUpdate, SystemSettings(17))
                            regSystemKey.SetValue(LTSystemKeyNames.nxtrefchk, SystemSettings(1))
                            regSystemKey.SetValue(LTSystemKeyNames.ServerPasswordType, SystemSettings(11))

                            regSystemKey.SetValue(LTSystemKeyNames.SysLogAuto, SystemSettings(27))
                            regSystemKey.SetValue(LTSystemKeyNames.SysLogAllowPurge, SystemSettings(28))

                            regSystemKey.SetValue(LTSystemKeyNames.ShellLogging, SystemSettings(29))
                            regSystemKey.SetValue(LTSystemKeyNames.ShellRunAsUser, SystemSettings(30))

                            regSystemKey.SetValue(LTSystemKeyNames.SysLogLengthLimit, SystemSettings(31))
                            regSystemKey.SetValue(LTSystemKeyNames.SysLogIncludeWTF, SystemSettings(32))

                            regSystemKey.SetValue(LTSystemKeyNames.SysLogAutoMon, SystemSettings(33))
                            regSystemKey.SetValue(LTSystemKeyNames.SysLogAutoTicket, SystemSettings(34))

                            ' The security check flag is SystemSettings slot 35.
                            regSystemKey.SetValue(LTSystemKeyNames.SecurityCheck, SystemSettings(35))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHist, SystemSettings(36))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistRemote, SystemSettings(37))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistTicket, SystemSettings(38))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistMon, SystemSettings(39))

                            ' Slots 70 and 71 are written among the slots from the thirties and
                            ' forties; they are not at the end of the block.
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistMonEmail, SystemSettings(70))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistMonReboot, SystemSettings(71))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistScript, SystemSettings(40))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistScriptscheuid, SystemSettings(41))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistScriptnmt, SystemSettings(42))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistScriptnmtuid, SystemSettings(43))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistScripochm, SystemSettings(44))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistScripoch, SystemSettings(45))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistScripochusechk, SystemSettings(46))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistScripochuid, SystemSettings(47))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistSched, SystemSettings(48))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistSchedteuid, SystemSettings(49))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistCfgCh, SystemSettings(50))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistCfgChEmail, SystemSettings(51))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistCfgChUsrId, SystemSettings(52))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistMsg, SystemSettings(53))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistMsgEmail, SystemSettings(54))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistMsgUsrId, SystemSettings(55))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistEvntMsg, SystemSettings(56))

                            regSystemKey.SetValue(LTSystemKeyNames.SysHistEvntMsgUsrId, SystemSettings(57))
                            regSystemKey.SetValue(LTSystemKeyNames.SysHistEvntMsgEmail, SystemSettings(58))

                            ' Slots 64 to 69 use LTSystemKeys names and are written after slot 58,
                            ' before the final slot 72.
                            regSystemKey.SetValue(LTSystemKeys.SysHistStateCh, SystemSettings(64))
                            regSystemKey.SetValue(LTSystemKeys.SysHistStateChEmail, SystemSettings(65))
                            regSystemKey.SetValue(LTSystemKeys.SysHistStateChUsrId, SystemSettings(66))

                            regSystemKey.SetValue(LTSystemKeys.SysHistPatchEmail, SystemSettings(67))

                            regSystemKey.SetValue(LTSystemKeys.SysHistPatchUsrId, SystemSettings(68))
                            regSystemKey.SetValue(LTSystemKeys.UsrLocSystemNumber, SystemSettings(69))

                            ' Slot 72 is the last plain value. If it throws, nothing else in this
                            ' block is skipped.
                            regSystemKey.SetValue(LTSystemKeyNames.Proxy, SystemSettings(72))
                        Catch ex As Exception
                            Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTSystem'." & vbTab & ex.Message)
                        End Try

                        'utilities
                        Try
                            ' Slots 59 to 62 are encrypted with the same Nothing-to-empty-string
                            ' step. Slot 63 is stored as it is.
                            regSystemKey.SetValue(LTSystemKeyNames.NaPass, SettingsCrypter.Encrypt((If(SystemSettings(59) Is Nothing, String.Empty, SystemSettings(59)).ToString())))
                            regSystemKey.SetValue(LTSystemKeyNames.CheckinControlChannelPassword, SettingsCrypter.Encrypt((If(SystemSettings(60) Is Nothing, String.Empty, SystemSettings(60)).ToString())))
                            regSystemKey.SetValue(LTSystemKeys.SecondaryServer, SettingsCrypter.Encrypt((If(SystemSettings(61) Is Nothing, String.Empty, SystemSettings(61)).ToString())))
                            regSystemKey.SetValue(LTSystemKeys.DeviceSessionId, SettingsCrypter.Encrypt((If(SystemSettings(62) Is Nothing, String.Empty, SystemSettings(62)).ToString())))
                            regSystemKey.SetValue(LTSystemKeys.Deployment, SystemSettings(63))
                            ' The schedule child is created only after all five writes above
                            ' succeed. A failure in any of them leaves nexttime as Nothing, so the
                            ' schedule is not written.
                            nexttime = regSystemKey.CreateSubKey(nextTimeKeyName)
                        Catch ex As Exception
                            Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTSystem'." & vbTab & ex.Message)
                        End Try

                        ' Save the system schedule
                        Try
                            If nexttime IsNot Nothing Then
                                ' Using an existing variable makes End Using dispose nexttime. The
                                ' Close before it releases the key first.
                                Using nexttime
                                    ' Sixteen schedule values named "0" to "15" come from
                                    ' SystemSchedule indexes 0 to 15. Unlike the trouble times,
                                    ' index 0 is kept.
                                    For i As Integer = 0 To 15
                                        nexttime.SetValue(CStr(i), SystemSchedule(i))
                                    Next
                                    nexttime.Close()
                                End Using
                            End If
                        Catch ex As Exception
                            Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTScheduleNmt'." & vbTab & ex.Message)
                        End Try
                    End If
                End Using

                Try
                    Try
                        ' The known-devices subtree is emptied first so that removed devices
                        ' disappear from the registry.
                        Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & LTKnownDevicesKey.RegKeyBase)
                    Catch ex As Exception
                        ' Ignore errors here
                    End Try

                    Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & LTKnownDevicesKey.RegKeyBase)
                        If regKey IsNot Nothing Then
                            ' If the KnownDevices table is Nothing, the key is left empty.
                            If GlobalSettings(GSettings.KnownDevices) IsNot Nothing Then
                                Dim rollingCollection As Hashtable = _
                                        CType(GlobalSettings(GSettings.KnownDevices), Hashtable)

                                ' Each table value is cast to clsKnownDevice.
                                For Each key As Integer In rollingCollection.Keys
                                    Dim thisDevice As clsKnownDevice = CType(rollingCollection(key), clsKnownDevice)

                                    ' Each device is stored under a child named by its UniqueId,
                                    ' not by the table key. Devices with equal UniqueId share one
                                    ' child, and the later one wins.
                                    Using regDeviceKey As RegistryKey = regKey.CreateSubKey(CStr(thisDevice.UniqueId))
                                        ' The device GUID is stored under the RegKeyName value
                                        ' name. The parent GUID uses a name from LTSystemKeys.
                                        regDeviceKey.SetValue(LTKnownDevicesKey.RegKeyName, thisDevice.GUID)
                                        regDeviceKey.SetValue(LTKnownDevicesKey.RegKeyDeviceName, thisDevice.DeviceName)
                                        regDeviceKey.SetValue(LTKnownDevicesKey.RegKeyDefaultCollection, thisDevice.DefaultCollection)
                                        regDeviceKey.SetValue(LTSystemKeys.ParentDeviceGUID, thisDevice.ParentGUID)

                                        regDeviceKey.Close()
                                    End Using
                                Next

                                rollingCollection = Nothing
                            End If

                            regKey.Close()
                        End If
                    End Using

                Catch ex As Exception
                    Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")

                    AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTKnownDevices'." & vbTab & ex.Message)
                End Try

                Try
                    Try
                        ' Detection templates are deleted and written again in the same way, so a
                        ' template removed in memory is removed here.
                        Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & LTDetectionTemplateKey.RegKeyBase)
                    Catch ex As Exception
                        ' Ignore errors here
                    End Try

                    Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & LTDetectionTemplateKey.RegKeyBase)
                        If regKey IsNot Nothing Then
                            ' If the DetectionTemplates table is Nothing, the key is left empty.
                            If GlobalSettings(GSettings.DetectionTemplates) IsNot Nothing Then
                                Dim rollingCollection As Hashtable = _
                                        CType(GlobalSettings(GSettings.DetectionTemplates), Hashtable)

                                For Each key As Integer In rollingCollection.Keys
                                    Dim thisTemplate As clsDetectionTemplate = CType(rollingCollection(key), clsDetectionTemplate)

                                    ' Templates are stored under their TemplateId text, so Id 7
                                    ' becomes the child "7".
                                    Using regTemplateKey As RegistryKey = regKey.CreateSubKey(thisTemplate.TemplateId.ToString())
                                        regTemplateKey.SetValue(LTDetectionTemplateKey.RegKeyGUID, thisTemplate.TemplateGuid)
                                        regTemplateKey.SetValue(LTDetectionTemplateKey.RegKeyName, thisTemplate.TemplateName)
                                        regTemplateKey.SetValue(LTDetectionTemplateKey.RegKeyAppliesTo, thisTemplate.AppliesToGuid)
                                        regTemplateKey.SetValue(LTDetectionTemplateKey.RegKeyResultsIn, thisTemplate.ResultsInGuid)
                                        ' Each requirement from CreateCloneTemplateList becomes
                                        ' one value named RegKeyRuleBase plus its rule number,
                                        ' holding the text from GetEncodedRule. Rule 3 is stored
                                        ' as RegKeyRuleBase & "3", and requirements with equal
                                        ' numbers overwrite each other.
                                        Dim clonedList As List(Of clsDetectionTemplateRequirement) = thisTemplate.CreateCloneTemplateList()
                                        For Each templateRequirement As clsDetectionTemplateRequirement In clonedList
                                            regTemplateKey.SetValue(LTDetectionTemplateKey.RegKeyRuleBase & templateRequirement.RuleNumber.ToString(), templateRequirement.GetEncodedRule())
                                        Next

                                    End Using
                                Next
                            End If

                            regKey.Close()
                        End If
                    End Using

                Catch ex As Exception
                    Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")

                    AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTDetectionTemplates'." & vbTab & ex.Message)
                End Try

                'Saving col templates if there are any
                Try
                    ' This marker line is logged in the SelfSnmp section before collection
                    ' templates are saved, even when there are none.
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.NormalActivity, "Save Col Templates:")
                    Try
                        Registry.LocalMachine.DeleteSubKeyTree(RegistryHelpers.DisplayTitle & LTCollectionTemplateKey.RegKeyBase)
                    Catch ex As Exception
                        ' Ignore errors here
                    End Try

                    Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & LTCollectionTemplateKey.RegKeyBase)
                        If regKey IsNot Nothing Then
                            ' If the CollectionTemplates table is Nothing, the key is left empty.
                            If GlobalSettings(GSettings.CollectionTemplates) IsNot Nothing Then
                                Dim rollingCollection As Hashtable = _
                                        CType(GlobalSettings(GSettings.CollectionTemplates), Hashtable)

                                For Each key As Integer In rollingCollection.Keys
                                    Dim thisTemplate As clsCollectionTemplate = CType(rollingCollection(key), clsCollectionTemplate)

                                    ' Collection templates are also stored under their TemplateId
                                    ' text, each with eight flat values followed by one value per
                                    ' rule.
                                    Using regTemplateKey As RegistryKey = regKey.CreateSubKey(thisTemplate.TemplateId.ToString())
                                        regTemplateKey.SetValue(LTCollectionTemplateKey.RegKeyName, thisTemplate.TemplateName)
                                        regTemplateKey.SetValue(LTCollectionTemplateKey.IsLevelStop, thisTemplate.IsLevelStop)
                                        regTemplateKey.SetValue(LTCollectionTemplateKey.IsSubLevel, thisTemplate.IsSubLevel)
                                        regTemplateKey.SetValue(LTCollectionTemplateKey.RetrieveMethod, thisTemplate.RetrieveMethod)
                                        regTemplateKey.SetValue(LTCollectionTemplateKey.CustomTableName, thisTemplate.CustomTableName)
                                        regTemplateKey.SetValue(LTCollectionTemplateKey.Indexes, thisTemplate.Indexes)
                                        regTemplateKey.SetValue(LTCollectionTemplateKey.RegKeyGUID, thisTemplate.CollectionGuid)
                                        regTemplateKey.SetValue(LTCollectionTemplateKey.RegKeyDeviceGUID, thisTemplate.DeviceGuid)

                                        ' Each rule is stored as RegKeyRuleBase plus its RuleNum,
                                        ' so RuleNum 2 writes RegKeyRuleBase & "2". Rules with
                                        ' equal numbers overwrite each other.
                                        Dim clonedList As List(Of clsCollectionTemplateRule) = thisTemplate.CreateCloneRuleList()
                                        For Each collectionRule As clsCollectionTemplateRule In clonedList
                                            regTemplateKey.SetValue(LTCollectionTemplateKey.RegKeyRuleBase & collectionRule.RuleNum.ToString(), collectionRule.GetEncodedRule())
                                        Next

                                    End Using
                                Next
                            End If

                            regKey.Close()
                        End If
                    End Using

                Catch ex As Exception
                    Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")

                    AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving 'LTCollectionTemplates'." & vbTab & ex.Message)
                End Try

                Try
                    ' The INI write runs under Diagnostics2.IniLock, so it cannot interleave with
                    ' other code that takes the same lock. The path is BasePath plus
                    ' LTSettingsFilePath, expanded by ExpandEvvaLinPath.
                    SyncLock Diagnostics2.IniLock
                        Diagnostics2.IniSettings.StoreToIniFile(SystemTasks.ExpandEvvaLinPath(BasePath & Settings.LTSettingsFilePath))
                    End SyncLock
                Catch ex As Exception
                    ' An INI failure is logged only as a one-line error, without a trace, and the
                    ' server update below still runs.
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured saving settings." & vbTab & ex.Message)
                End Try


                ' The server-side update runs only when the server extension compatibility check
                ' passes and SkipPasswordSave is False. It always runs after every registry and
                ' INI write above. An exception from it is caught by the handler just below.
                If CompatibilityChecker.IsCompat(Compatiblity.LTServerExtensionSupport) AndAlso Not Diagnostics2.SkipPasswordSave Then
                    SettingsUpdater.UpdateSystemSettings()
                End If
            Catch ex As Exception
                Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Exception occured updating the Settings Service Keys." & vbTab & ex.Message)
            End Try
        Catch ex As Exception
            ' The outermost handler only traces, so nothing from SaveSettings reaches the caller.
            Diagnostics2.Log.WriteTraceException(ex, "SaveSettings")
        End Try


    End Sub


End Module
End Namespace
