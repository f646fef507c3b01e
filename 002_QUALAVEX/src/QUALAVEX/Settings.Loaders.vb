' Loads the agent's settings from the local machine registry, under the key named by
' RegistryHelpers.DisplayTitle, and from a safe ini file into shared module state. Scalar values
' go into SystemSettings by index and sixteen counters into SystemSchedule, while device,
' detection template, collection template and monitor tables go into GlobalSettings under
' GSettings keys. The registry loaders each open their key with CreateSubKey, so a missing key is
' created empty and every value falls back to its default, and each disposes the key with Using.
' Most failures are logged through AgentMaintenance rather than rethrown. SettingsCrypter must be
' set before LoadRegistrySettings runs, and GlobalSettings before the table loaders run.
Imports System.IO
Imports EvvaLin.Interfaces
Namespace QUALAVEX
    Partial Public Module Settings
#Region "State"


#Region "Members"
        ''' <summary>
        ''' GlobalSettings holds whole tables under GSettings keys, and each loader replaces its
        ''' entry in a single assignment. SettingsCrypter is used only by LoadRegistrySettings. If
        ''' it is Nothing there, the first TryDecrypt call throws, and loading stops after indexes
        ''' 25 and 10 are filled.
        ''' </summary>
        Public GlobalSettings As Hashtable,
               SettingsCrypter As QUALAVEX.Interfaces.Security.IRemoteAgentSettingsCryptor

#End Region
#End Region
#Region "Registry"
        ''' <summary>
        ''' Copies each registry value into a fixed SystemSettings slot, using the given default
        ''' when the value name is absent. The opened key is assigned to the caller's variable, but
        ''' the Using block disposes it before the method returns.
        ''' </summary>
        Private Sub LoadRegistrySettings(ByRef RegKey As Microsoft.Win32.RegistryKey, ByVal ServerAddress As String)
            Try
                ' CreateSubKey needs write access to HKLM. If the key cannot be opened, control
                ' goes straight to the outer catch and no slot is filled.
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Path.Combine(RegistryHelpers.DisplayTitle, Defaults.SettingsSubKey))
                Using RegKey
                    ' GetValue keeps the stored registry type, so a slot may hold a String, an
                    ' Integer or, when a DateTime default is used, a DateTime. Readers of
                    ' SystemSettings must convert these values themselves.
                    SystemSettings(25) = RegKey.GetValue(ValueNames.qthresh, "30000")
                    SystemSettings(10) = RegKey.GetValue(ValueNames.id, "0")
                    Dim EncryptedPassword As String = String.Empty
                    ' The decrypted text comes back through the ByRef variable, which starts as
                    ' String.Empty. The returned flag is not consulted here.
                    SettingsCrypter.TryDecrypt(RegKey.GetValue(ValueNames.encryptedPassword, "").ToString, EncryptedPassword)
                    SystemSettings(14) = EncryptedPassword
                    Dim EncryptedServicePassword As String = String.Empty
                    SettingsCrypter.TryDecrypt(RegKey.GetValue(ValueNames.encryptedServicepass, "").ToString, EncryptedServicePassword)
                    SystemSettings(15) = EncryptedServicePassword
                    SystemSettings(13) = RegKey.GetValue(ValueNames.serverid, "")
                    ' When the value is absent, this slot gets a DateTime object rather than a
                    ' string. Slots 4, 2 and 1 below work the same way.
                    SystemSettings(3) = RegKey.GetValue(ValueNames.uninstall, New DateTime(2007, 1, 4, 3, 0, 0))
                    SystemSettings(5) = RegKey.GetValue(ValueNames.tempDir, DefaultTempPath & "\Temp")
                    SystemSettings(7) = RegKey.GetValue(ValueNames.inremovalprogress, "0")
                    SystemSettings(8) = RegKey.GetValue(ValueNames.enabled, "0")
                    ' From here on, value names and some defaults come from StringTable.fmf
                    ' lookups, and the numbers are only the keys passed to it.
                    SystemSettings(9) = RegKey.GetValue(StringTable.fmf(93941), "0")
                    SystemSettings(22) = RegKey.GetValue(StringTable.fmf(94062), "")
                    SystemSettings(26) = RegKey.GetValue(StringTable.fmf(93960), "0")
                    SystemSettings(20) = RegKey.GetValue(StringTable.fmf(94073), "")
                    SystemSettings(4) = RegKey.GetValue(StringTable.fmf(93729), New DateTime(2007, 1, 4, 4, 0, 0))
                    SystemSettings(12) = RegKey.GetValue(StringTable.fmf(76143), StringTable.fmf(37704))
                    ' PokeSeconds is fixed at 300 and is never read from the registry.
                    SystemSettings(SSettings.PokeSeconds) = 300
                    ' A saved address replaces the one passed in only when it is non-blank. For
                    ' example, "   " keeps ServerAddress, while "host" replaces it. The parameter
                    ' is ByVal, so the replacement stays local.
                    Try
                        Dim savedAddress As String = CStr(RegKey.GetValue(StringTable.fmf(93868), ServerAddress))
                        If savedAddress.Trim() <> "" Then
                            ServerAddress = savedAddress
                        End If
                    Catch ex As Exception
                        ' If reading or converting the stored value throws, the passed-in address
                        ' is written back over it. Slot 16 then gets that address.
                        RegKey.SetValue(StringTable.fmf(93868), ServerAddress)
                    End Try
                    SystemSettings(16) = ServerAddress
                    SystemSettings(23) = RegKey.GetValue(StringTable.fmf(94052), StringTable.fmf(37704))
                    SystemSettings(21) = RegKey.GetValue(StringTable.fmf(94065), "0")
                    SystemSettings(19) = RegKey.GetValue(StringTable.fmf(94018), "0")
                    SystemSettings(24) = RegKey.GetValue(StringTable.fmf(93971), "0")
                    SystemSettings(2) = RegKey.GetValue(StringTable.fmf(93753), New DateTime(2007, 9, 1, 1, 0, 0))
                    SystemSettings(18) = RegKey.GetValue(StringTable.fmf(94039), "")
                    SystemSettings(6) = RegKey.GetValue(StringTable.fmf(93908), DefaultTempPath)
                    SystemSettings(17) = RegKey.GetValue(StringTable.fmf(94046), StringTable.fmf(175598))
                    SystemSettings(1) = RegKey.GetValue(StringTable.fmf(93698), New DateTime(2007, 1, 17, 1, 0, 0))
                    SystemSettings(11) = RegKey.GetValue(StringTable.fmf(93841), StringTable.fmf(37704))
                    SystemSettings(27) = RegKey.GetValue(StringTable.fmf(94005), StringTable.fmf(175551))
                    SystemSettings(28) = RegKey.GetValue(StringTable.fmf(93988), StringTable.fmf(175520))
                    SystemSettings(29) = RegKey.GetValue(StringTable.fmf(94167), StringTable.fmf(37704))
                    SystemSettings(30) = RegKey.GetValue(StringTable.fmf(94157), "")
                    SystemSettings(31) = RegKey.GetValue(StringTable.fmf(94205), "")
                    SystemSettings(32) = RegKey.GetValue(StringTable.fmf(94189), "")
                    SystemSettings(33) = RegKey.GetValue(StringTable.fmf(94109), "")
                    SystemSettings(34) = RegKey.GetValue(StringTable.fmf(94093), "")
                    SystemSettings(35) = RegKey.GetValue(StringTable.fmf(94130), StringTable.fmf(175697))
                    SystemSettings(36) = RegKey.GetValue(StringTable.fmf(94118), StringTable.fmf(244292))
                    SystemSettings(37) = RegKey.GetValue(StringTable.fmf(90196), "0")
                    SystemSettings(38) = RegKey.GetValue(StringTable.fmf(90234), StringTable.fmf(175663))
                    SystemSettings(39) = RegKey.GetValue(StringTable.fmf(90229), StringTable.fmf(175649))
                    SystemSettings(70) = RegKey.GetValue(StringTable.fmf(90139), "0")
                    SystemSettings(71) = RegKey.GetValue(StringTable.fmf(90120), StringTable.fmf(37704))
                    SystemSettings(40) = RegKey.GetValue(StringTable.fmf(90161), StringTable.fmf(175838))
                    SystemSettings(41) = RegKey.GetValue(StringTable.fmf(90148), StringTable.fmf(175812))
                    SystemSettings(42) = RegKey.GetValue(StringTable.fmf(90315), StringTable.fmf(175768))
                    SystemSettings(43) = RegKey.GetValue(StringTable.fmf(90366), "0")
                    SystemSettings(44) = RegKey.GetValue(StringTable.fmf(90336), StringTable.fmf(175746))
                    SystemSettings(45) = RegKey.GetValue(StringTable.fmf(90263), StringTable.fmf(175783))
                    SystemSettings(46) = RegKey.GetValue(StringTable.fmf(90253), StringTable.fmf(37704))
                    SystemSettings(47) = RegKey.GetValue(StringTable.fmf(90244), StringTable.fmf(37704))
                    SystemSettings(48) = RegKey.GetValue(StringTable.fmf(90288), StringTable.fmf(37704))
                    SystemSettings(49) = RegKey.GetValue(StringTable.fmf(90287), StringTable.fmf(37704))
                    SystemSettings(50) = RegKey.GetValue(StringTable.fmf(90462), StringTable.fmf(37704))
                    SystemSettings(51) = RegKey.GetValue(StringTable.fmf(90444), StringTable.fmf(175960))
                    SystemSettings(52) = RegKey.GetValue(StringTable.fmf(90481), StringTable.fmf(175873))
                    SystemSettings(53) = RegKey.GetValue(StringTable.fmf(90465), StringTable.fmf(176114))
                    SystemSettings(54) = RegKey.GetValue(StringTable.fmf(90384), StringTable.fmf(176039))
                    SystemSettings(55) = RegKey.GetValue(StringTable.fmf(90370), StringTable.fmf(172046))
                    SystemSettings(56) = RegKey.GetValue(StringTable.fmf(90416), StringTable.fmf(37704))
                    SystemSettings(57) = RegKey.GetValue(StringTable.fmf(90413), StringTable.fmf(37704))

                    Diagnostics2.Debug.WriteTrace("Reading crypted values")
                    SystemSettings(58) = RegKey.GetValue(ValueNames.Version, "")
                    Try
                        ' If(..., String.Empty) turns a Nothing result from Decrypt into an empty
                        ' string. If Decrypt throws, the catch stores the raw registry text, so
                        ' this slot can hold undecrypted text. Slots 60 to 62 follow the same
                        ' pattern.
                        SystemSettings(59) = If(SettingsCrypter.Decrypt(RegKey.GetValue(ValueNames.encryptedServerPassword, "").ToString()), String.Empty)
                    Catch ex As Exception
                        Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(244431))
                        SystemSettings(59) = RegKey.GetValue(ValueNames.encryptedServerPassword, "")
                    End Try
                    Try
                        SystemSettings(60) = If(SettingsCrypter.Decrypt(RegKey.GetValue(ValueNames.encryptedProxyNTLMPassword, "").ToString()), String.Empty)
                    Catch ex As Exception
                        Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(244360))
                        SystemSettings(60) = RegKey.GetValue(ValueNames.encryptedProxyNTLMPassword, "")
                    End Try
                    Try
                        SystemSettings(61) = If(SettingsCrypter.Decrypt(RegKey.GetValue(ValueNames.PasswordResetKey, "").ToString()), String.Empty)
                    Catch ex As Exception
                        Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(244551))
                        SystemSettings(61) = RegKey.GetValue(ValueNames.PasswordResetKey, "")
                    End Try
                    Try
                        SystemSettings(62) = If(SettingsCrypter.Decrypt(RegKey.GetValue(StringTable.fmf(244480), "").ToString()), String.Empty)
                    Catch ex As Exception
                        Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(244530))
                        SystemSettings(62) = RegKey.GetValue(StringTable.fmf(244480), "")
                    End Try
                    SystemSettings(63) = RegKey.GetValue(StringTable.fmf(244735), StringTable.fmf(92691))
                    SystemSettings(64) = RegKey.GetValue(StringTable.fmf(244725), StringTable.fmf(45074))

                    Diagnostics2.Debug.WriteTrace(StringTable.fmf(244632))
                    SystemSettings(65) = RegKey.GetValue(StringTable.fmf(244612), StringTable.fmf(37704))
                    SystemSettings(66) = RegKey.GetValue(StringTable.fmf(244660), StringTable.fmf(33846))
                    SystemSettings(67) = RegKey.GetValue(StringTable.fmf(244644), StringTable.fmf(37704))
                    SystemSettings(68) = RegKey.GetValue(StringTable.fmf(244822), StringTable.fmf(122127))
                    SystemSettings(69) = RegKey.GetValue(StringTable.fmf(244805), StringTable.fmf(37704))

                    Diagnostics2.Debug.WriteTrace(StringTable.fmf(244853))
                    ' Slot 72 is filled out of index order, after slot 69. The index, not the
                    ' position, decides where the value lands.
                    SystemSettings(72) = RegKey.GetValue(StringTable.fmf(90597), "")

                    Diagnostics2.Debug.WriteTrace("Reading Counters")
                    'Counters
                    Using regCounters As Microsoft.Win32.RegistryKey = RegKey.CreateSubKey(ValueNames.Counters)
                    ' The post-test loop runs for cntr 0 through 15, which fills SystemSchedule(0)
                    ' to SystemSchedule(15), 16 entries. Each value is named by its index under
                    ' the Counters subkey, and that subkey is created if absent.
                    Dim cntr As Integer = 0
                    Do
                        SystemSchedule(cntr) = regCounters.GetValue(CStr(cntr), New DateTime(2007, 1, 1, 5, 0, 0))
                        cntr += 1
                    Loop While cntr <= 15
                    End Using
                End Using
                ' This check runs after the registry key is closed. If either XML file exists
                ' under BasePath, it overrides slot 26 with the Integer 1 whatever the registry
                ' held. Or evaluates both File.Exists calls.
                If File.Exists(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & "\LTSML.XML")) = True Or File.Exists(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & "\LTSC.XML")) = True Then
                    SystemSettings(26) = 1
                End If
            Catch ex As Exception
                ' An exception stops loading at the failing slot. Slots already assigned keep
                ' their new values, and later slots keep whatever they held before.
                Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(244773))
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Error loading the registry: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a Hashtable of clsKnownDevice keyed by the integer form of each KnownDevices
        ''' subkey name. The table is published to GlobalSettings only after every subkey has
        ''' loaded.
        ''' </summary>
        Private Sub LoadKnownDevices(ByRef RegKey As Microsoft.Win32.RegistryKey)
            Try
                Dim Devices As New Hashtable
                Dim obj As clsKnownDevice
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & "\KnownDevices")
                Using RegKey
                    For Each devId As String In RegKey.GetSubKeyNames()
                        Using curDev As Microsoft.Win32.RegistryKey = RegKey.OpenSubKey(devId)
                            obj = New clsKnownDevice
                            ' CInt throws on a non-numeric subkey name, which aborts the whole
                            ' load. Names such as "1" and "01" both give 1, and the second Add
                            ' then throws on the duplicate key.
                            obj.UniqueId = CInt(devId)
                            obj.GUID = curDev.GetValue("GUID", "").ToString
                            obj.ParentGUID = curDev.GetValue("ParentGUID", "").ToString
                            obj.DeviceName = curDev.GetValue("Device Name", "").ToString
                            ' A missing DefaultCollection defaults to 0. Missing string values
                            ' default to empty.
                            obj.DefaultCollection = CInt(curDev.GetValue("DefaultCollection", 0))

                            Devices.Add(obj.UniqueId, obj)

                            curDev.Close()
                        End Using
                    Next
                End Using
                AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.NormalActivity, String.Format("Loaded {0} Known Devices", Devices.Count))
                ' This line is reached only on full success. On any exception the previous
                ' KnownDevices table stays in place.
                Settings.GlobalSettings(GSettings.KnownDevices) = Devices
            Catch ex As Exception
                Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(244915))
                AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.Errors, "Process Devices: Error loading the registry. Error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Loads one clsDetectionTemplate per numeric subkey under Detections, with its requirement
        ''' rules. The result is published to GlobalSettings only if every template loads.
        ''' </summary>
        Private Sub LoadDetectionTemplates(ByRef RegKey As Microsoft.Win32.RegistryKey)
            Try
                Dim Templates As New Hashtable
                Dim obj As clsDetectionTemplate
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & "\Detections")
                Using RegKey
                    For Each devId As String In RegKey.GetSubKeyNames()
                        Using curDev As Microsoft.Win32.RegistryKey = RegKey.OpenSubKey(devId)
                            obj = New clsDetectionTemplate(CInt(devId))
                            obj.TemplateGuid = curDev.GetValue("GUID", "").ToString
                            obj.TemplateName = curDev.GetValue("Name", "").ToString
                            obj.AppliesToGuid = curDev.GetValue("AppliesTo", "").ToString
                            obj.ResultsInGuid = curDev.GetValue("ResultsIn", "").ToString

                            For Each devRule As String In curDev.GetValueNames
                                ' Any value name containing "Req" anywhere counts as a
                                ' requirement. LoadCollectionTemplates requires the name to start
                                ' with it.
                                If devRule.IndexOf("Req") > -1 Then
                                    Dim detr As New clsDetectionTemplateRequirement
                                    ' The id is read from the fifth character on, so "Req_12"
                                    ' gives 12. A remainder that is not numeric throws and ends
                                    ' the whole load through the outer catch.
                                    detr.UniqueId = CInt(devRule.Substring(4))

                                    detr.ParseEncodedRule(curDev.GetValue(devRule, "").ToString)

                                    obj.ListRequirements.Add(detr)
                                End If
                            Next

                            ' Templates are keyed by TemplateId, not by the subkey name. A
                            ' repeated id makes Add throw.
                            Templates.Add(obj.TemplateId, obj)

                            curDev.Close()
                        End Using
                    Next
                End Using
                AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.NormalActivity, String.Format("Loaded {0} Templates", Templates.Count))
                Settings.GlobalSettings(GSettings.DetectionTemplates) = Templates
            Catch ex As Exception
                Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(245052))
                AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.Errors, "Process Detection Templates: Error loading the registry. Error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Loads one clsCollectionTemplate per numeric subkey under CollectionTemplates, together
        ''' with its rules. RegKey is ByVal here, so the key opened below is not handed back to the
        ''' caller.
        ''' </summary>
        Private Sub LoadCollectionTemplates(ByVal RegKey As Microsoft.Win32.RegistryKey)
            Try
                Dim Templates As New Hashtable
                Dim obj As clsCollectionTemplate
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & "\CollectionTemplates")
                Using RegKey
                    For Each devId As String In RegKey.GetSubKeyNames()
                        Using curDev As Microsoft.Win32.RegistryKey = RegKey.OpenSubKey(devId)
                            obj = New clsCollectionTemplate(CInt(devId))
                            obj.TemplateName = curDev.GetValue("Name", "").ToString
                            obj.IsLevelStop = CBool(curDev.GetValue("IsLevelStop", False))
                            obj.IsSubLevel = CBool(curDev.GetValue("IsSubLevel", False))
                            ' A missing CollectionMethod defaults to 1, and a missing IsLevelStop
                            ' or IsSubLevel defaults to False.
                            obj.RetrieveMethod = CInt(curDev.GetValue("CollectionMethod", 1))
                            obj.CustomTableName = curDev.GetValue("CustomTableName", "").ToString
                            obj.Indexes = curDev.GetValue("Indexes", "").ToString
                            obj.CollectionGuid = curDev.GetValue("GUID", "").ToString
                            obj.DeviceGuid = curDev.GetValue("DeviceGuid", "").ToString

                            ' The subkey count is only logged. devNames is then reused for the
                            ' value names, which are the ones scanned for rules.
                            Dim devNames As String() = curDev.GetSubKeyNames()
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.SignificantActivity, "Running Device " & devNames.Length.ToString)
                            devNames = curDev.GetValueNames()
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.SignificantActivity, StringTable.fmf(245366) & devNames.Length.ToString)
                            For Each devRule As String In devNames
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.SignificantActivity, "Running Rule " & devRule)
                                ' Only value names that begin with "Req" are rules. The rule id is
                                ' read from the fifth character on, so "Req_3" gives 3.
                                If devRule.IndexOf("Req") = 0 Then
                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.SignificantActivity, "Adding Rule " & devRule)
                                    Dim detr As New clsCollectionTemplateRule
                                    detr.CollectionTemplateId = CInt(devRule.Substring(4))

                                    detr.ParseEncodedRule(curDev.GetValue(devRule, "").ToString)

                                    obj.ListRules.Add(detr)
                                End If
                            Next

                            AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.SignificantActivity, String.Format("Completed Loading Template [{0}] with {1} rules", obj.TemplateName, obj.ListRules.Count))

                            ' A TemplateId that repeats an earlier one makes Add throw. The outer
                            ' catch then leaves the previous CollectionTemplates table
                            ' unpublished-over.
                            Templates.Add(obj.TemplateId, obj)

                            curDev.Close()
                        End Using
                    Next
                End Using
                AgentMaintenance.LogTraced(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.NormalActivity, String.Format("Loaded {0} Collection Templates", Templates.Count))
                ' Publishing happens only after every template has loaded. On any failure
                ' GlobalSettings keeps its earlier CollectionTemplates entry.
                Settings.GlobalSettings(GSettings.CollectionTemplates) = Templates
            Catch ex As Exception
                Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(245396))
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Process Collections Read: Error loading the registry. Error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The monitors SaveSettings writes under LTMonitorSetKeys, one subkey each named by the
        ''' monitor's Name, go into GlobalSettings(GSettings.Monitors) under that name, with the
        ''' state and fail count they were saved with. The stored OriginalDataIn is the comparer
        ''' code, a slash and the packed DataIn; MonitorDef takes it in the install form, the code, a
        ''' comma and the encoded value. Subkeys without DataCollector are the event monitors, which
        ''' SaveSettings writes without it. A monitor that does not read is logged and skipped, and so
        ''' is one whose packed DataIn does not unpack, which would otherwise compare against the
        ''' packed text.
        ''' </summary>
        Private Sub LoadMonitors(ByRef RegKey As Microsoft.Win32.RegistryKey)
            ' The table is synchronized because other code may read it once published. It is
            ' created before the Try, so it exists even if opening the key fails.
            Dim Monitors As Hashtable = Hashtable.Synchronized(New Hashtable)
            Try
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & LTMonitorSetKeys)
                Using RegKey
                    For Each name As String In RegKey.GetSubKeyNames()
                        Using curMon As Microsoft.Win32.RegistryKey = RegKey.OpenSubKey(name)
                            If curMon.GetValue(LTMonitorKeys.DataCollector) Is Nothing Then Continue For
                            Try
                                ' Split with a limit of 2 breaks only at the first slash, so
                                ' "3/a/b" gives "3" and "a/b". A value with no slash leaves
                                ' stored(1) out of range, and that monitor is logged and skipped.
                                Dim stored() As String = Split(CStr(curMon.GetValue(LTMonitorKeys.OriginalDataIn, "")), "/", 2)
                                ' CBool is applied to the DataCollector value, which is known to
                                ' be present at this point. A value that cannot convert throws
                                ' into the per-monitor catch.
                                Dim monitor As New NetMonitor.MonitorDef(name, CStr(curMon.GetValue(LTMonitorKeys.Address, "")), CInt(curMon.GetValue(LTMonitorKeys.Port, 0)),
                                    CInt(curMon.GetValue(LTMonitorKeys.Action, 0)), CInt(curMon.GetValue(LTMonitorKeys.Interval, 0)), stored(0) & "," & StringUtilities.EvvaLinStringEncode(stored(1)),
                                    CStr(curMon.GetValue(LTMonitorKeys.DataOut, "")), CInt(curMon.GetValue(LTMonitorKeys.AlertType, 0)), CInt(curMon.GetValue(LTMonitorKeys.LastCollection, -1)),
                                    CBool(curMon.GetValue(LTMonitorKeys.DataCollector)), CUInt(curMon.GetValue(LTMonitorKeys.Version, 0)), CInt(curMon.GetValue(LTMonitorKeys.DeviceId, 0)),
                                    CInt(curMon.GetValue(LTMonitorKeys.FailCount, 0)))
                                If monitor.DataIn.StartsWith(StringConstants.NetMon_BASE64_Indicator) Then Throw New FormatException("its packed DataIn does not unpack")
                                ' Indexer assignment, unlike Add, replaces an entry of the same
                                ' name instead of throwing.
                                Monitors(name) = monitor
                            Catch ex As Exception
                                ' The per-monitor catch lets the remaining subkeys keep loading
                                ' after one monitor fails.
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Monitor " & name & " not loaded: " & ex.Message)
                            End Try
                        End Using
                    Next
                End Using
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("Loaded {0} Monitors", Monitors.Count))
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Monitors Read: Error loading the registry. Error: " & ex.Message)
            End Try
            ' This assignment sits outside the Try. The table is published even when the outer
            ' catch fired, holding whatever monitors loaded before the failure, possibly none. If
            ' GlobalSettings is Nothing, the exception reaches the caller.
            Settings.GlobalSettings(GSettings.Monitors) = Monitors
        End Sub

#End Region
#Region "Files and Rules"
        ''' <summary>
        ''' Reads the safe ini file under BasePath into Diagnostics2.KeyValStorage. The path is
        ''' passed through ExpandEvvaLinPath first.
        ''' </summary>
        Private Sub LoadIniSettings()
            Try
                ' Holding KeyValStorageLock keeps the read from overlapping other code that uses
                ' KeyValStorage under the same lock. A failed read is logged, and the storage is
                ' left as the reader leaves it.
                SyncLock Diagnostics2.KeyValStorageLock
                    Diagnostics2.KeyValStorage.ReadFromIniFile(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & "\" & Defaults.RegistrySafeIni))
                End SyncLock
            Catch ex As Exception
                Diagnostics2.Debug.WriteTraceException(ex, StringTable.fmf(245521))
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Error reading registry settings from safe ini: " & ex.Message)
            End Try
        End Sub

#End Region
    End Module
End Namespace
