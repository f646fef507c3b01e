' Gathers Windows machine inventory in four sections: system info, network, hardware and disks.
' Each section is sent to the server as a NameValueCollection through SendInfo, and the reply goes
' to ProcessIncomingCommands. Each Send function first lets IGather plugins registered for its
' section send their own payloads. It then builds the built-in collection from WMI, the registry,
' command-line tools and marker files, and lets IInvOverride plugins rewrite that collection
' before it is sent. The disk section works in both directions: the server's reply maps drive keys
' to ids, which are cached in the registry and used to send per-drive defragmentation or
' free-space data. The helpers build colon- and comma-delimited strings, cache driver details, and
' report the OS and .NET Framework versions.
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports EvvaLin.Interfaces
Imports EvvaLin.NetInventory
Imports Microsoft.Win32
Imports System.IO
Imports System.Management
Imports EvvaLin.Extensions

Namespace QUALAVEX
''' <summary>
''' The module has no fields of its own. All shared state comes from outside globals: ObjPlugin for
''' plugins, GlobalSettings, BasePath for marker files, and registry keys under
''' EvvaLinSvcBaseRegKey, which this module reads and also writes (Tools, Inventory\Disks,
''' Inventory\Drivers).
''' </summary>
Module Inventory
    ''' <summary>
    ''' Returns True when the main block finishes, even if many fields fell back to default values.
    ''' It returns False only when an exception escapes that block. If transmitData is False, the
    ''' built-in payload is not sent but returnData still receives it, so callers can inspect what
    ''' would have been sent. Section 8 gather plugins transmit their own data whatever transmitData
    ''' is.
    ''' </summary>
    Public Function SendSystemInfo(Optional ByVal transmitData As Boolean = True, Optional ByRef returnData As System.Collections.Specialized.NameValueCollection = Nothing) As Boolean
        traceSvc.WriteTrace("Entering modInventory - SendSystemInfo(transmitData: {0})", transmitData)

        Try
            ' Each IGather plugin whose InventorySection is 8 gets a fresh collection seeded with
            ' SCMD 255 and its ConfigurationNumber. A plugin returns Nothing to opt out of
            ' sending. If any plugin throws, the remaining plugins are skipped silently, but the
            ' built-in inventory below still runs because it is in a separate Try.
            If (ObjPlugin IsNot Nothing) Then
                For Each Plugin As IGather In ObjPlugin.GatherPlugin.Values
                    If Plugin.InventorySection = 8 Then
                        Dim gatherData = New Specialized.NameValueCollection()
                        gatherData.Add("SCMD", "255")
                        gatherData.Add("PluginNumber", Plugin.ConfigurationNumber.ToString())

                        gatherData = Plugin.GatherData(gatherData)
                        If gatherData IsNot Nothing Then
                            Dim szReply As String = ""
                            szReply = SendInfo(modEnums.AgentCommandIDs.cmdInventory, gatherData, "")
                            ' Only the text before the first "|||" goes back to the plugin. A
                            ' reply of "OK|||rest" gives ProcessReturn the value "OK", and a reply
                            ' with no "|||" never reaches the plugin. The whole reply, separators
                            ' included, is still handed to ProcessIncomingCommands.
                            If szReply.Contains("|||") Then
                                Dim results() As String = Split(szReply, "|||")
                                Plugin.ProcessReturn(results(0))
                            End If
                            ProcessIncomingCommands(szReply, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            ' NameValueCollection.Add on a key that already exists appends the new value after a
            ' comma instead of replacing it. Set and the indexer replace. So each key below should
            ' be added once per path, and a fallback Add in a Catch can combine with a value added
            ' before the exception.
            Dim Parameters As New Specialized.NameValueCollection
            Parameters.Clear()

            ' Nearly every field is gathered only on NT-family systems. Otherwise the payload
            ' holds just tz, csid, pcd, SCMD and frd, plus whatever override plugins add.
            If CompatOS(Compatiblity.WinNT) Then
                Try
                    ' A "noshadow" marker file under BasePath or the lt_noshadow template key
                    ' turns this block off entirely. The ShadowPro setting is probed only while it
                    ' is 0, so after TestShadowProtect succeeds once the setting stays 1 and is
                    ' not tested again. A conversion failure resets it to 0. SendShadowProtect
                    ' runs whenever the block is not turned off, whatever the probe result.
                    If Not File.Exists(ExpandEnvironment(BasePath & "\noshadow")) AndAlso Not ManagedDictionaryTemplateProperties.SafeCheckKey("lt_noshadow") Then
                        Try
                            If CInt(GlobalSettings(GSettings.ShadowPro)) = 0 Then
                                If CompatOS(Compatiblity.WinNT) AndAlso TestShadowProtect() Then
                                    GlobalSettings(GSettings.ShadowPro) = 1
                                Else
                                    GlobalSettings(GSettings.ShadowPro) = 0
                                End If
                            End If
                        Catch ex As Exception
                            GlobalSettings(GSettings.ShadowPro) = 0
                        End Try
                        SendShadowProtect()
                    End If
                Catch
                End Try

                Try
                    ' Uses only the first entry returned by ScanUsers. If the call or the indexing
                    ' throws, ":" is sent as the value, so the key is always present.
                    Parameters.Add("email", FormatString(ScanUsers(0)))
                Catch ex As Exception
                    Parameters.Add("email", ":")
                End Try

                Dim mcafeeversion As String = String.Empty

                Try
                    Dim pid As Integer = 0
                    Dim mtype As Integer = 0
                    ' LookForScanners returns one value and fills pid and mtype by reference. All
                    ' three are sent as strings. If the call fails, all three keys are sent as
                    ' "0", so the server gets the keys whether or not detection worked.
                    Dim scan As Integer = LookForScanners(pid, mtype)
                    Parameters.Add("vis", FormatString(CStr(scan)))
                    Parameters.Add("vidt", FormatString(CStr(pid)))
                    Parameters.Add("vrn", FormatString(CStr(mtype)))
                Catch ex As Exception
                    Parameters.Add("vis", "0")
                    Parameters.Add("vidt", "0")
                    Parameters.Add("vrn", "0")
                End Try

                Thread.Sleep(2)

                ' The plugin-supplied update date is tried first. Set then replaces the empty
                ' entry that Add created. Calling Add again would have joined the two values with
                ' a comma.
                Parameters.Add("wupd", PatchingModule.GetWindowsUpdateDateFromPlugin)
                If String.IsNullOrEmpty(Parameters("wupd")) Then
                    Parameters.Set("wupd", PatchingModule.GetWindowsUpdateDateFromRegistry)
                End If

                Parameters.Add("pcupt", Uptime().ToString())

                Try
                    mcafeeversion = String.Empty
                    ' Only the first Win32_Battery instance is formatted, as
                    ' "Name:0:Charge:RunTime|". Colons and pipes are removed from the name because
                    ' they are the field and record separators. For example, a battery named
                    ' "Main|Pack" at 85% with 120 minutes left gives "MainPack:0:85:120|". The
                    ' variable mcafeeversion is reused as a scratch buffer throughout this method,
                    ' so each block resets it before use.
                    Using mgt As ManagementClass = New ManagementClass("Win32_Battery")
                        Using objMOC As ManagementObjectCollection = mgt.GetInstances()
                            Dim needsBattery As Boolean = False
                            For Each objMO As ManagementObject In objMOC

                                If Not needsBattery Then
                                    With objMO
                                        Try
                                            mcafeeversion &= .Item("Name").ToString.Replace(":", "").Replace("|", "") & ":"
                                        Catch
                                            mcafeeversion &= "Unknown:"
                                        End Try
                                        mcafeeversion &= "0:"
                                        Try
                                            mcafeeversion &= .Item("EstimatedChargeRemaining").ToString() & ":"
                                        Catch
                                            mcafeeversion &= "0:"
                                        End Try
                                        Try
                                            mcafeeversion &= .Item("EstimatedRunTime").ToString() & "|"
                                        Catch
                                            mcafeeversion &= "0|"
                                        End Try

                                    End With
                                    ' Setting the flag after the first instance stops later
                                    ' batteries from being appended. The loop still runs to the
                                    ' end so that every instance is disposed.
                                    needsBattery = True
                                End If
                                objMO.Dispose()
                            Next
                        End Using
                    End Using
                    ' The trailing space means a machine with no battery sends " " rather than an
                    ' empty value. If the WMI class cannot be queried, the PCUPS key is not added
                    ' at all.
                    Parameters.Add("PCUPS", FormatString(mcafeeversion & " "))
                Catch
                End Try

                Try
                    mcafeeversion = ","
                    ' CreateSubKey opens the Tools key, creating it if it is missing. The value
                    ' names are joined with commas after a leading comma, so values A and B give
                    ' ",A,B," and an empty key gives ",". An error is logged, and "tools" is still
                    ' added with whatever was built, at minimum ",".
                    Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Tools")
                        If regKey IsNot Nothing Then
                            If regKey.ValueCount > 0 Then
                                Dim valNames() As String = regKey.GetValueNames()
                                For keyCountr As Integer = 0 To valNames.Length - 1
                                    mcafeeversion += valNames(keyCountr) & ","
                                Next
                            End If
                            regKey.Close()
                        End If
                    End Using
                Catch ex As Exception
                    LogError.LogEvent("installed apps" & ex.Message, False, False)
                End Try
                Parameters.Add("tools", mcafeeversion)

                Try
                    Parameters.Add("pctemp", CleanDisk(False))
                Catch ex As Exception
                    Parameters.Add("pctemp", "0")
                End Try

                'This licensing only gathers the server type licensing counts
                ' not the desktop editions, this is a secondary program or
                ' option for those servers that offer it.
                Try
                    'Key "SYSTEM\CurrentControlSet\Services\LicenseInfo\FilePrint"
                    Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\LicenseInfo\FilePrint")
                        If regKey IsNot Nothing Then
                            ' Each license entry has the form "name,count:". DisplayName and
                            ' ConcurrentLimit default to "Server" and 0 when the values are
                            ' missing, and a missing key gives "Windows Server,0:". The fixed SQL
                            ' and Terminal entries always close the list, as in "Windows
                            ' Server,5:Exchange Server,0:SQL Server,0:Terminal Server,0:".
                            mcafeeversion = regKey.GetValue("DisplayName", "Server").ToString & "," & regKey.GetValue("ConcurrentLimit", 0).ToString & ":"
                            regKey.Close()
                        Else
                            mcafeeversion = "Windows Server,0:"
                        End If
                    End Using
                    'Key "SYSTEM\CurrentControlSet\Services\LicenseInfo\MSExchangeIS" 
                    Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\LicenseInfo\MSExchangeIS")
                        If regKey IsNot Nothing Then
                            mcafeeversion &= regKey.GetValue("DisplayName", "Exchange").ToString & "," & regKey.GetValue("ConcurrentLimit", 0).ToString & ":"
                            regKey.Close()
                        Else
                            mcafeeversion &= "Exchange Server,0:"
                        End If
                    End Using
                    mcafeeversion &= "SQL Server,0:Terminal Server,0:"
                    Parameters.Add("lic", FormatString(mcafeeversion))
                    mcafeeversion = ""
                Catch
                    Parameters.Add("lic", "Windows Server,0:Exchange Server,0:SQL Server,0:Terminal Server,0:")
                End Try

                mcafeeversion = ""
                Try
                    ' Windows 7 and later read plan data from the WMI power namespace. Earlier
                    ' systems parse the text output of powercfg. Both paths produce the same
                    ' shapes: pwrp is a list of "guid,name|" entries, and cpwr is the GUID of the
                    ' active plan.
                    If CompatOS(Compatiblity.Windows7) Then
                        Try
                            Dim planGuid As String = ""
                            Dim planName As String = ""

                            Dim scope As New System.Management.ManagementScope("\\.\ROOT\CIMV2\power")
                            Dim query As New System.Management.ObjectQuery("SELECT * FROM Win32_PowerPlan")
                            Using searcher As New System.Management.ManagementObjectSearcher(scope, query)
                                Using collection As ManagementObjectCollection = searcher.Get()
                                    For Each plan As ManagementObject In collection
                                        Dim isActiveBy As Boolean = plan.Item("IsActive")
                                        If isActiveBy Then
                                            planGuid = plan.Item("InstanceID").ToString
                                            ' InstanceID holds the plan GUID in braces after a
                                            ' prefix. Taking 36 characters after the "{" extracts
                                            ' the bare GUID. For example,
                                            ' "X:Y\{11111111-2222-3333-4444-555555555555}" becomes
                                            ' "11111111-2222-3333-4444-555555555555".
                                            planGuid = planGuid.Substring(planGuid.IndexOf("{"c) + 1, 36)
                                            Parameters.Add("cpwr", FormatString(planGuid))
                                        End If
                                        Dim planID As String = ""
                                        planID = plan.Item("InstanceID").ToString
                                        planID = planID.Substring(planID.IndexOf("{"c) + 1, 36)
                                        ' Every plan is listed, active or not, so the server sees
                                        ' both the choices and, through cpwr, the one in use. The
                                        ' GUID is re-extracted here because planGuid is set only
                                        ' for the active plan.
                                        planName &= String.Format("{0},{1}|", planID, plan.Item("ElementName").ToString)
                                    Next
                                End Using
                            End Using

                            Parameters.Add("pwrp", FormatString(planName))

                        Catch ex As Exception
                            LogError.LogEvent("WMI Power Parse Error:" & ex.Message, False, False)
                            Parameters.Add("pwrp", FormatString("|"))
                            Parameters.Add("cpwr", FormatString("  "))
                        End Try
                    Else
                        mcafeeversion = ""
                        Dim m As MatchCollection

                        ' Group 1 captures the token after "GUID...: ", group 2 captures the rest
                        ' of the line up to a "*" or line break, and group 3 captures an optional
                        ' "*". For the line "Power Scheme GUID: 1111-...  (Balanced) *", group 2
                        ' is "  (Balanced) ", which the trims reduce to "Balanced", and group 3
                        ' marks the active plan.
                        m = Regex.Matches(RunProcess("Powercfg.exe", "-L", 0, "", True, "", "", "", False), "GUID.*: ([^ ]*)([^\*\n\r]*)(\*)?", RegexOptions.IgnoreCase)
                        For Each powerMatch As Match In m
                            mcafeeversion &= powerMatch.Groups(1).Value & "," & powerMatch.Groups(2).Value.Trim.Trim("(").Trim(")") & "|"
                            ' The pattern always has three groups, so Groups.Count is always 4.
                            ' What decides here is whether group 3 actually matched "*".
                            If powerMatch.Groups.Count > 3 AndAlso powerMatch.Groups(3).Value = "*" Then Parameters.Add("cpwr", FormatString(powerMatch.Groups(1).Value))
                        Next
                        m = Nothing

                        Parameters.Add("pwrp", FormatString(mcafeeversion))
                    End If
                Catch ex As Exception
                    LogError.LogEvent("Power Parse Error:" & ex.Message, False, False)
                    Parameters.Add("pwrp", FormatString("|"))
                    Parameters.Add("cpwr", FormatString("  "))
                End Try

                Try
                    ' Only the first Win32_WinSAT instance is read. Each of the five scores falls
                    ' back to "0" on its own. If the class returns no instances, none of the score
                    ' keys are added.
                    Using mgt As ManagementClass = New ManagementClass("Win32_WinSAT")
                        Using objMOC As ManagementObjectCollection = mgt.GetInstances()
                            Dim needsData As Boolean = False
                            For Each objMO As ManagementObject In objMOC

                                If Not needsData Then
                                    With objMO
                                        Try
                                            Parameters.Add("scpu", FormatString(.Item("CPUScore").ToString()))
                                        Catch
                                            Parameters.Add("scpu", "0")
                                        End Try
                                        Try
                                            Parameters.Add("sd3d", FormatString(.Item("D3DScore").ToString()))
                                        Catch
                                            Parameters.Add("sd3d", "0")
                                        End Try
                                        Try
                                            Parameters.Add("sdsk", FormatString(.Item("DiskScore").ToString()))
                                        Catch
                                            Parameters.Add("sdsk", "0")
                                        End Try
                                        Try
                                            Parameters.Add("sgfx", FormatString(.Item("GraphicsScore").ToString()))
                                        Catch
                                            Parameters.Add("sgfx", "0")
                                        End Try
                                        Try
                                            Parameters.Add("smem", FormatString(.Item("MemoryScore").ToString()))
                                        Catch
                                            Parameters.Add("smem", "0")
                                        End Try
                                    End With
                                    needsData = True
                                End If
                                objMO.Dispose()
                            Next
                        End Using
                    End Using
                Catch
                End Try

                Try
                    ' The computer name comes from the first Win32_ComputerSystem instance. If
                    ' reading that property fails, or the whole query fails, the DNS host name is
                    ' used instead. When the property read fails, only the inner Catch runs, so
                    ' "n" is added once.
                    Using mgt As ManagementClass = New ManagementClass("Win32_ComputerSystem")
                        Using objMOC As ManagementObjectCollection = mgt.GetInstances()
                            Dim needsData As Boolean = False
                            For Each objMO As ManagementObject In objMOC
                                If Not needsData Then
                                    Try
                                        Parameters.Add("n", FormatString(objMO.Item("Name").ToString()))
                                    Catch
                                        Parameters.Add("n", System.Net.Dns.GetHostName)
                                    End Try

                                    needsData = True
                                End If
                                objMO.Dispose()
                            Next
                        End Using
                    End Using
                Catch
                    Parameters.Add("n", System.Net.Dns.GetHostName)
                End Try

                Try
                    mcafeeversion = ""
                    ' RunTrackers produces the tracker text. If it throws, an empty "trk" is sent
                    ' and the error is logged.
                    mcafeeversion = RunTrackers()
                    Parameters.Add("trk", FormatString(mcafeeversion))
                Catch ex As Exception
                    Parameters.Add("trk", "")
                    LogError.LogEvent("Get Tracker Stats:" & ex.Message, False, False)
                End Try

                Parameters.Add("ffs", GetFeatureFlags())

                Try
                    ' On a virtual machine the sensor scan is skipped and only "siddel" is sent.
                    ' Otherwise GetSensors adds its own keys straight into Parameters.
                    If VirtualMachine Then
                        Parameters.Add("siddel", "1")
                    Else
                        GetSensors(Parameters)
                    End If
                Catch ex As Exception
                    LogError.LogEvent("Get SensorInventory:" & ex.Message, False, False)
                End Try

                'Get timezone information
                Try
                    Dim tZone As New TIME_ZONE_INFORMATION
                    Dim tmpOffset As Integer = LibWrap.GetTimeZoneInformation(tZone)
                    Dim utcOff As Integer = -tZone.Bias
                    ' The Bias field is in minutes, with UTC equal to local time plus bias, so the
                    ' offset is its negation. A return of 2 is treated as daylight time, as in the
                    ' Win32 GetTimeZoneInformation convention, and DaylightBias is then applied.
                    ' Example: Bias 300 and DaylightBias -60 in daylight time give -300 - (-60) =
                    ' -240 minutes, which is sent as "-4".
                    If (tmpOffset = 2) Then utcOff -= tZone.DaylightBias
                    Parameters.Add("tz", (utcOff / 60.0).ToString(CultureInfo.InvariantCulture))
                    tZone = Nothing
                Catch ex As Exception
                    ' The fallback converts the current UTC offset to hours and replaces any
                    ' decimal comma with a dot. A culture that writes 5,5 still sends "5.5",
                    ' matching the invariant-culture format of the primary path.
                    Parameters.Add("tz", CStr(TimeZone.CurrentTimeZone.GetUtcOffset(Now).TotalMinutes / 60.0).Replace(",", "."))
                End Try

            Else
                Parameters.Add("tz", CStr(TimeZone.CurrentTimeZone.GetUtcOffset(Now).TotalMinutes / 60.0).Replace(",", "."))
            End If

            Try
                'Find the latest Non-User Domain SID and return it, this will change with a domain move though.
                Dim nAccount As New System.Security.Principal.NTAccount(String.Format("{0}\{1}$", Environment.UserDomainName, Environment.MachineName))
                ' The machine account name "DOMAIN\MACHINE$" is translated to its
                ' SecurityIdentifier, and the SID string is sent as csid. If the translation
                ' throws, csid is simply left out.
                Dim s As System.Security.Principal.SecurityIdentifier = DirectCast(nAccount.Translate(GetType(System.Security.Principal.SecurityIdentifier)), System.Security.Principal.SecurityIdentifier)
                Parameters.Add("csid", s.Value.ToString)

            Catch ex As Exception

            End Try

            ' pcd stamps the payload with the collection time in the server's expected format
            ' through FormatTimeForEvvaLinServer.
            Parameters.Add("pcd", FormatString(FormatTimeForEvvaLinServer(Now)))

            ' SCMD is added before the overrides run, so plugins see a complete payload. Each
            ' SysinfoOverRide receives the current collection and may return a different instance,
            ' which then replaces Parameters. If one override throws, the rest are skipped, and
            ' the last collection returned is kept.
            Parameters.Add("SCMD", "2")
            Try
                If (ObjPlugin IsNot Nothing) Then
                    For Each Plugin As IInvOverride In ObjPlugin.InvOveridePlugin
                        Parameters = Plugin.SysinfoOverRide(Parameters)
                    Next
                End If
            Catch

            End Try

            ' frd is added after the overrides, so override plugins can neither see nor change the
            ' detected roles.
            Parameters.Add("frd", DetectedRolesToString(DetectRoles()))

            If transmitData Then
                traceSvc.WriteTrace("Sending system info inventory to server")
                Dim returnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, Parameters, "")
                ProcessIncomingCommands(returnInfo, Nothing)
            End If

            ' returnData is assigned whether or not data was transmitted. It holds the final
            ' collection, including any instance swapped in by an override plugin.
            returnData = Parameters
            traceSvc.WriteTrace("Exiting modInventory - SendSystemInfo(); Returning TRUE")
            Return True
        Catch ex As Exception
            traceSvc.WriteTrace("Exiting modInventory - SendSystemInfo(); Returning FALSE")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a bit mask: 2 for AMT, 4 for ILO, 16 for VPRO, 32 for a heartbeat sent within 5
    ''' minutes, 64 for one received within 25 hours, and 128 for tracing. For example, AMT plus a
    ''' running heartbeat plus tracing gives 2+32+128 = 162, sent as "162". If any check throws, the
    ''' whole value becomes "0", discarding bits already set.
    ''' </summary>
    Public Function GetFeatureFlags() As String
        Dim FFs As Integer = 0
        Try
            If (AMTCheck()) Then FFs += 2
            If (ILOCheck()) Then FFs += 4
            If (VProCheck()) Then FFs += 16

            If (HeartbeatRunningCheck()) Then FFs += 32
            If (HeartbeatResponseCheck()) Then FFs += 64

            If (traceSvc.TracingEnabled) Then FFs += 128
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, $"Feature flags value: {FFs}")
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, $"Error getting Feature Flags: {ex.Message}")
            FFs = 0
        End Try
        Return FFs.ToString()
    End Function

    ''' <summary>
    ''' Checks for the LMS service's Start value through RegRead's "key:value" path form. The value
    ''' itself is never examined. The check passes whenever RegRead's result text does not contain
    ''' "Key Not Found", whatever the service's start mode.
    ''' </summary>
    Public Function AMTCheck() As Boolean
        Dim regPath As String = "HKLM\SYSTEM\CurrentControlSet\Services\LMS:Start"
        Dim asmStart As Integer = 0
        If Not RegRead(regPath, asmStart).Contains("Key Not Found") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A VPRO marker file under BasePath is the only test, so creating or deleting that file turns
    ''' the 16 bit of the feature flags on or off.
    ''' </summary>
    Public Function VProCheck() As Boolean
        If File.Exists(ExpandEnvironment(BasePath & "\VPRO")) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' An ILO marker file under BasePath wins first. After that the cpqasm2, hpqilo2 and cpqcidrv
    ''' service Start values are tried in that order, and the first one RegRead does not report as
    ''' "Key Not Found" returns True.
    ''' </summary>
    Public Function ILOCheck() As Boolean
        If File.Exists(ExpandEnvironment(BasePath & "\ILO")) Then
            Return True
        Else
            Dim regPath As String = "HKLM\SYSTEM\CurrentControlSet\Services\cpqasm2:Start"
            Dim asmStart As Integer = 0
            If Not RegRead(regPath, asmStart).Contains("Key Not Found") Then
                Return True
            Else
                regPath = "HKLM\SYSTEM\CurrentControlSet\Services\hpqilo2:Start"
                asmStart = 0
                If Not RegRead(regPath, asmStart).Contains("Key Not Found") Then
                    Return True
                Else
                    regPath = "HKLM\SYSTEM\CurrentControlSet\Services\cpqcidrv:Start"
                    asmStart = 0
                    If Not RegRead(regPath, asmStart).Contains("Key Not Found") Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads HeartbeatLastSent from the service's base registry key. A missing key returns False
    ''' without logging. A missing value becomes an empty string through CStr, which DateTime.Parse
    ''' rejects, so that case logs an error and also returns False.
    ''' </summary>
    Public Function HeartbeatRunningCheck() As Boolean
        Using regKey = Registry.LocalMachine.OpenSubKey(EvvaLinSvcBaseRegKey)
            If (regKey IsNot Nothing) Then
                Dim sentDatetime As DateTime
                Try
                    ' The stored text is parsed with the current culture. It must be in a format
                    ' that culture accepts, otherwise the heartbeat is reported as not running.
                    sentDatetime = DateTime.Parse(CStr(regKey.GetValue(("HeartbeatLastSent"))), CultureInfo.CurrentCulture)
                Catch ex As Exception
                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Unable to read HeartbeatLastSent registry value")
                    regKey.Close()
                    Return False
                End Try
                regKey.Close()
                ' Date.Now minus a timestamp in the future gives negative minutes, which also
                ' count as running.
                If (Date.Now.Subtract(sentDatetime).TotalMinutes < 5) Then Return True  'If it was last sent within the past 5 minutes consider that it's running
            End If
        End Using
        'Otherwise return false
        Return False
    End Function

    ''' <summary>
    ''' Same pattern as HeartbeatRunningCheck, but for HeartbeatLastReceived with a 25-hour window.
    ''' A missing or unparsable value returns False and logs an error.
    ''' </summary>
    Public Function HeartbeatResponseCheck() As Boolean
        Using regKey = Registry.LocalMachine.OpenSubKey(EvvaLinSvcBaseRegKey)
            If (regKey IsNot Nothing) Then
                Dim recvDatetime As DateTime
                Try
                    recvDatetime = DateTime.Parse(CStr(regKey.GetValue(("HeartbeatLastReceived"))), CultureInfo.CurrentCulture)
                Catch ex As Exception
                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Unable to read HeartbeatLastReceived registry value")
                    regKey.Close()
                    Return False
                End Try
                regKey.Close()
                If (Date.Now.Subtract(recvDatetime).TotalHours < 25) Then Return True  'If it was last received within the past 25 hours consider that it's good
            End If
        End Using
        'Otherwise return false
        Return False
    End Function

    ''' <summary>
    ''' Follows the SendSystemInfo contract: True unless an exception escapes the main block, and
    ''' returnData always receives the final collection. Gather plugins for section 9 send first. On
    ''' NT systems the payload then carries ports, adapters, DNS, browse list and shares, with a
    ''' TFTP file list added when a probe is installed.
    ''' </summary>
    Public Function SendNetworkInventroy(Optional ByVal transmitData As Boolean = True, Optional ByRef returnData As System.Collections.Specialized.NameValueCollection = Nothing) As Boolean
        traceSvc.WriteTrace("Entering modInventory - SendNetworkInventroy(transmitData: {0})", transmitData)

        Try
            If (ObjPlugin IsNot Nothing) Then
                For Each Plugin As IGather In ObjPlugin.GatherPlugin.Values
                    If Plugin.InventorySection = 9 Then
                        Dim gatherData = New Specialized.NameValueCollection()
                        gatherData.Add("SCMD", "255")
                        gatherData.Add("PluginNumber", Plugin.ConfigurationNumber.ToString())

                        gatherData = Plugin.GatherData(gatherData)
                        If gatherData IsNot Nothing Then
                            Dim szReply As String = ""
                            szReply = SendInfo(modEnums.AgentCommandIDs.cmdInventory, gatherData, "")
                            If szReply.Contains("|||") Then
                                Dim results() As String = Split(szReply, "|||")
                                Plugin.ProcessReturn(results(0))
                            End If
                            ProcessIncomingCommands(szReply, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            Dim Parameters As New Specialized.NameValueCollection
            Parameters.Clear()

            If CompatOS(Compatiblity.WinNT) Then


                Try
                    ' NetworkStatistics.GetOpenPorts supplies the listening ports. If it fails,
                    ' ":" is sent instead.
                    Parameters.Add("prt", FormatString(NetworkStatistics.GetOpenPorts()))
                Catch
                    Parameters.Add("prt", ":")
                End Try
                ' The port string sent to the server, or the ":" fallback, is also passed to
                ' RegWrite under the Service\Ports key after the literal "%3a" text, in RegWrite's
                ' "path:value" form.
                RegWrite("HKLM\SOFTWARE\EvvaLin\Service\Ports:ListeningPorts:%3a" & Parameters("prt"), 0)
                Thread.Sleep(2)

                ' SystemInventory.AddNetworkAdapters writes its adapter keys straight into
                ' Parameters before the plugins get a chance to replace "nic".
                SystemInventory.AddNetworkAdapters(Parameters)

                Dim lookupResult As String = ""
                Dim netShareOutput As String = ""
                Dim output As StringBuilder
                'Gather Network Lookup data from Plugin if available
                Try
                    ' The first IInventory plugin that returns a non-Nothing NIC string wins, and
                    ' the loop stops. The indexer replaces any existing "nic" value instead of
                    ' appending to it.
                    If ObjPlugin IsNot Nothing Then
                        For Each Plugin As IInventory In ObjPlugin.InventoryPlugin
                            lookupResult = Plugin.NICInformation()
                            If lookupResult IsNot Nothing Then
                                Parameters("nic") = lookupResult
                                Exit For
                            End If
                        Next
                    End If
                Catch
                End Try

                Thread.Sleep(2)

                Try
                    ' If the DNS server list cannot be read, "err" is sent. A DNSInformation
                    ' plugin result below replaces either value.
                    Parameters.Add("dns", FormatString(NetworkStatistics.GetDnsServers()))
                Catch
                    Parameters.Add("dns", "err")
                End Try

                'Gather DNS lookup data from Plugin if available
                Try
                    If ObjPlugin IsNot Nothing Then
                        For Each Plugin As IInventory In ObjPlugin.InventoryPlugin
                            lookupResult = Plugin.DNSInformation()
                            If lookupResult IsNot Nothing Then
                                Parameters("dns") = lookupResult
                                Exit For
                            End If
                        Next
                    End If
                Catch
                End Try

                Try
                    ' A NoNetScan marker file or the lt_nonetscan key sends a blank browse list.
                    ' Otherwise the root console's tray object is asked with message -102, and its
                    ' answer is sent if not blank. A blank answer or any exception sends " ", so
                    ' the key always has a non-empty value.
                    If File.Exists(ExpandEnvironment(BasePath & "\NoNetScan")) OrElse ManagedDictionaryTemplateProperties.SafeCheckKey("lt_nonetscan") Then
                        Parameters.Add("blst", " ")
                    Else
                        Dim userSid As String = "" 'Gets the SID of the root console's user, which is not used here
                        Dim ret As String = Main.FindRootConsole(userSid, True).TrayObject.MessageFromService(-102, "")
                        If ret.Trim <> "" Then
                            Parameters.Add("blst", FormatString(ret))
                        Else
                            Parameters.Add("blst", " ")
                        End If
                    End If
                Catch
                    Parameters.Add("blst", " ")
                End Try

                'Gather Domain Browser data from Plugin if available, overrides default
                ' information provided by the client if the plugin reports information.
                Try
                    ' Same first-wins pattern as the NIC and DNS plugins. A BrowseNetwork result
                    ' replaces the "blst" value built above, including the blank placeholder.
                    If ObjPlugin IsNot Nothing Then
                        For Each Plugin As IInventory In ObjPlugin.InventoryPlugin
                            lookupResult = Plugin.BrowseNetwork()
                            If lookupResult IsNot Nothing Then
                                Parameters("blst") = lookupResult
                                Exit For
                            End If
                        Next
                    End If
                Catch
                End Try

                output = New StringBuilder(1000)

                Try
                    If CompatOS(Compatiblity.WinNT) Then
                        Dim x As Integer = 0
                        ' Share names are the value names under the LanmanServer Shares key, each
                        ' followed by ":". Hidden administrative shares are not stored there, so
                        ' they are added from "net share" output below.
                        Using regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\LanmanServer\Shares")
                            If regkey IsNot Nothing Then
                                Dim valNames() As String = regkey.GetValueNames()
                                For Each vn As String In valNames
                                    output.Append(vn)
                                    output.Append(":")
                                    Thread.Sleep(0)
                                Next
                                regkey.Close()
                            End If
                        End Using
                        Try
                            ' "net share" prints a header, a dashed separator line, then one share
                            ' per line. Adding 5 to the index of "---" followed by CRLF skips the
                            ' three dashes and the line break, so parsing starts at the first
                            ' share line.
                            netShareOutput = RunProcess("Net", " Share", x, "", True, "", "", "", False)
                            If (netShareOutput.IndexOf("---") <> -1) Then
                                netShareOutput = netShareOutput.Substring(netShareOutput.IndexOf("---" & vbCrLf) + 5)
                                ' The pattern takes a line start and captures the text up to the
                                ' first "$". For the line "C$   C:\   Default share" it captures
                                ' "C$". Names without a "$" do not match, so registry-listed
                                ' shares are not repeated.
                                For Each shareMatch As Match In Regex.Matches(netShareOutput, "\r\n([^\$\r\n]+\$)")
                                    output.Append(shareMatch.Groups(1).Value)
                                    output.Append(":")
                                    Thread.Sleep(0)
                                Next
                            End If
                        Catch

                        End Try
                    Else
                        Using regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Network\LanMan")
                            If regkey IsNot Nothing Then
                                Dim keyNames() As String = regkey.GetSubKeyNames()
                                For Each keyName As String In keyNames
                                    output.Append(keyName)
                                    output.Append(":")
                                    Thread.Sleep(0)
                                Next
                                regkey.Close()
                            End If
                        End Using
                    End If

                    ' The result is a colon-terminated list such as "Public:ADMIN$:C$:". On any
                    ' error ":" is sent instead.
                    Parameters.Add("shr", FormatString(output.ToString()))
                Catch ex As Exception
                    Parameters.Add("shr", ":")
                End Try

                netShareOutput = ""

            End If

            ' Runs only when the ProbeInstalled setting is true. Each file in BasePath\TFTP
            ' becomes "name,sizeKB,lastWrite;". Commas are removed from the name and date before
            ' URL-encoding because the comma separates fields. For example, a 5000-byte file
            ' "boot.bin" gives "boot.bin,4,<date>;", since 5000 \ 1024 = 4.
            Try
                If CBool(GlobalSettings(GSettings.ProbeInstalled)) Then
                    Dim tftp As New StringBuilder(1000)
                    Try
                        Dim dir As New IO.DirectoryInfo(ExpandEnvironment(BasePath & "\TFTP\"))
                        For Each f As IO.FileInfo In dir.GetFiles()
                            tftp.Append(HttpUtility.UrlEncode(f.Name.Replace(",", "")))
                            tftp.Append(",")
                            tftp.Append(CStr(f.Length \ 1024))
                            tftp.Append(",")
                            tftp.Append(HttpUtility.UrlEncode(f.LastWriteTime.ToString().Replace(",", "")))
                            tftp.Append(";")
                            Thread.Sleep(0)
                        Next
                    Catch
                    End Try
                    ' An empty or unreadable folder still sends ";", so the server can tell "probe
                    ' present, no files" from "no probe".
                    If tftp.ToString() = "" Then
                        tftp.Append(";")
                    End If
                    Parameters.Add("TFTPFiles", tftp.ToString())
                End If
            Catch ex As Exception
                Parameters.Add("TFTPFiles", ";")
            End Try

            Parameters.Add("pcd", FormatString(FormatTimeForEvvaLinServer(Now)))

            Parameters.Add("SCMD", "2")
            Try
                If ObjPlugin IsNot Nothing Then
                    For Each Plugin As IInvOverride In ObjPlugin.InvOveridePlugin
                        ' NetworkOverRide plugins run in order, each receiving the collection the
                        ' previous one returned. A throwing plugin ends the chain but keeps the
                        ' collection returned before it.
                        Parameters = Plugin.NetworkOverRide(Parameters)
                    Next
                End If
            Catch

            End Try

            If transmitData Then
                traceSvc.WriteTrace("Sending network inventory to server")
                Dim returnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, Parameters, "")
                ProcessIncomingCommands(returnInfo, Nothing)
            End If

            returnData = Parameters
            traceSvc.WriteTrace("Exiting modInventory - SendNetworkInventroy(); Returning TRUE")
            Return True
        Catch ex As Exception
            traceSvc.WriteTrace("Exiting modInventory - SendNetworkInventroy(); Returning FALSE")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Hardware inventory has three stages. Section 3 gather plugins send first. If any IInventory
    ''' plugin returns hardware data, that data is sent and the function returns at once, skipping
    ''' everything else. Otherwise the built-in serial, parallel, IRQ, DMA and port data is
    ''' collected. The Boolean result is whatever ProcessIncomingCommands returns after sending, or
    ''' True when nothing is transmitted.
    ''' </summary>
    Public Function SendHardware(Optional ByVal transmitData As Boolean = True, Optional ByRef returnData As System.Collections.Specialized.NameValueCollection = Nothing) As Boolean
        traceSvc.WriteTrace("Entering modInventory - SendHardware(transmitData: {0})", transmitData)
        Try
            If (ObjPlugin IsNot Nothing) Then
                For Each Plugin As IGather In ObjPlugin.GatherPlugin.Values
                    If Plugin.InventorySection = 3 Then
                        Dim gatherData = New Specialized.NameValueCollection()
                        gatherData.Add("SCMD", "255")
                        gatherData.Add("PluginNumber", Plugin.ConfigurationNumber.ToString())

                        gatherData = Plugin.GatherData(gatherData)
                        If gatherData IsNot Nothing Then
                            Dim szReply As String = ""
                            szReply = SendInfo(modEnums.AgentCommandIDs.cmdInventory, gatherData, "")
                            If szReply.Contains("|||") Then
                                Dim results() As String = Split(szReply, "|||")
                                Plugin.ProcessReturn(results(0))
                            End If
                            ProcessIncomingCommands(szReply, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            If (ObjPlugin IsNot Nothing) Then
                For Each Plugin As IInventory In ObjPlugin.InventoryPlugin
                    Dim ret = Plugin.HardwareInventory()
                    If (ret IsNot Nothing) Then
                        ' The plugin's collection gets SCMD 2 and is sent as the whole hardware
                        ' section. No overrides run, and returnData is not assigned on this path.
                        ret.Add("SCMD", "2")
                        Dim returnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, ret, "")
                        Return ProcessIncomingCommands(returnInfo, Nothing)
                    End If
                Next
            End If
        Catch
        End Try

        Try
            ' SystemInventory.CollectInventory runs before the WMI port data is collected. Its
            ' failures are logged but do not stop the rest of this function.
            SystemInventory.CollectInventory(True, Nothing)
        Catch ex As Exception
            LogError.LogEvent("NEW INVENTORY ERROR:" & ex.Message, False, False)
        End Try

        Dim Parameters As New Specialized.NameValueCollection
        Dim modDone As String = ""
        Dim result As Boolean

        Parameters.Clear()

        Try

            If CompatOS(Compatiblity.WinNT) Then

                ' Each value is a colon-terminated list of one property across all instances of
                ' the WMI class, e.g. "COM1:COM2:" for serial ports. CollectData returns ":" when
                ' there are no instances and an empty string when the class query fails.
                Parameters.Add("sr", FormatString(CollectData("Win32_SerialPort", "DeviceID")))
                Parameters.Add("pr", FormatString(CollectData("Win32_ParallelPort", "Name")))
                Parameters.Add("irq", FormatString(CollectIRQData("Win32_IRQResource", "IRQNumber")))
                Parameters.Add("dma", FormatString(CollectData("Win32_DMAChannel", "dmachannel")))
                Parameters.Add("add", FormatString(CollectData("Win32_PortResource", "StartingAddress")))
                ' On non-NT systems the hardware payload carries only SCMD and whatever override
                ' plugins add, with no pcd timestamp.
                Parameters.Add("pcd", FormatString(FormatTimeForEvvaLinServer(Now)))
            End If


            Parameters.Add("SCMD", "2")
            Try
                If ObjPlugin IsNot Nothing Then
                    For Each Plugin As IInvOverride In ObjPlugin.InvOveridePlugin
                        Parameters = Plugin.HardwareOverRide(Parameters)
                    Next
                End If
            Catch

            End Try

            If transmitData Then
                traceSvc.WriteTrace("Sending hardware inventory to server")
                Dim returnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, Parameters, "")
                ' The result reflects how the server reply was processed, not just whether
                ' collection worked. A failed command run makes the function return False even
                ' though the data was sent.
                result = ProcessIncomingCommands(returnInfo, Nothing)
            Else
                result = True
            End If

            returnData = Parameters
            traceSvc.WriteTrace("Exiting modInventory - SendHardware(); Returning " & CStr(result))


        Catch ex As Exception
            ' modDone is never changed from its empty start, so this log line ends with the target
            ' site name.
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Hardware " & ex.Source & " - " & ex.Message & " " & ex.StackTrace & " " & ex.TargetSite.Name & modDone)

            If ex.GetBaseException IsNot Nothing Then
                LogError.LogEvent("HardwareBE " & ex.GetBaseException.Message, False, False)
            End If
            ' Each level of the InnerException chain is logged separately, in addition to the base
            ' exception logged above, so nested causes in WMI or plugin calls are kept.
            Dim inner As Exception
            inner = ex.InnerException
            Do While Not inner Is Nothing
                LogError.LogEvent("HardwareInnerEx: " & inner.Message, False, False)
                inner = inner.InnerException
            Loop
            traceSvc.WriteTrace("Exiting modInventory - SendHardware(); Returning FALSE")
            result = False
        End Try

        Parameters = Nothing
        Return result

    End Function

#Region "Disks"

    ''' <summary>
    ''' Runs the WMI Win32_Volume DefragAnalysis method through PowerShell and parses its "Name :
    ''' Value" output lines into status. Returns True only if at least 22 numeric entries were
    ''' parsed. On False, status is cleared, so the caller can reuse the same collection for its
    ''' defrag.exe fallback without stale keys.
    ''' </summary>
    Private Function FillWMIDefragInfo(ByRef status As System.Collections.Specialized.NameValueCollection, ByVal DriveLetter As String, ByVal DriveID As String) As Boolean
        Try
            Dim retVal As String = ""

            Dim taskLabels As New List(Of String)(New String() {
                                                      "AverageFileSize",
                                                      "AverageFreeSpacePerExtent",
                                                      "ClusterSize",
                                                      "LargestFreeSpaceExtent",
                                                      "FreeSpace",
                                                      "TotalMFTSize",
                                                      "UsedSpace",
                                                      "VolumeSize"
                                                  })
            ' "C:" becomes "C", so the filter matches name 'C:\\'. The doubled backslash is the
            ' escaping that the WQL filter needs, and the \" sequences keep the quotes intact
            ' inside the PowerShell command line.
            DriveLetter = DriveLetter.Trim(":"c)

            Dim defragStatusQuery As String = "(invoke-wmimethod -path ((get-wmiobject -class win32_volume -filter \""name='" & DriveLetter & ":\\'\"").__PATH) -name defraganalysis).defraganalysis"
            retVal = RunProcess("powershell.exe", "-command ""& {" & defragStatusQuery & "}""", 0, "", True, "", "", "", False)

            ' An empty output or the literal "ERR" from RunProcess counts as failure before any
            ' parsing happens.
            If (String.IsNullOrEmpty(retVal) OrElse retVal.Equals("ERR")) Then
                Return False
            End If

            retVal = retVal.Replace(vbCr, "")
            Dim mgmtLines() As String = retVal.Split(vbLf)

            For Each mgmtLine In mgmtLines
                ' Lines starting with "__" are WMI system properties such as __PATH and are
                ' skipped. Only the text between the first and second colon is used as the value,
                ' so a value containing its own colon is cut at that colon.
                If (mgmtLine IsNot Nothing AndAlso mgmtLine.Contains(":") AndAlso (Not mgmtLine.StartsWith("__"))) Then
                    Dim splitLine As String() = mgmtLine.Split(New Char() {":"c})

                    Dim newKey As String = splitLine(0).Trim()
                    Dim newVal As String = splitLine(1).Trim()
                    Dim tmpVal As Double = 0D

                    ' Values are parsed with the current culture, so localized decimal separators
                    ' are accepted. Non-numeric lines, such as a volume name, are dropped and do
                    ' not count toward the 22-entry minimum.
                    If Double.TryParse(newVal, NumberStyles.Float, CultureInfo.CurrentCulture, tmpVal) Then
                        If taskLabels.Contains(newKey) Then
                            ' The listed size fields are turned from bytes into KB with a floor of
                            ' 1. ClusterSize 4096 becomes 4, 1536 becomes 1, and an
                            ' AverageFileSize of 300 becomes 0, which the Max lifts to 1.
                            tmpVal = Math.Max(1, (tmpVal \ 1024))
                        End If
                        If newKey.Equals("TotalPercentFragmentation") Then
                            ' TotalPercentFragmentation is replaced by the
                            ' FilePercentFragmentation value already added from an earlier output
                            ' line. This depends on that line coming first in the PowerShell
                            ' output.
                            tmpVal = CLng(status("FilePercentFragmentation"))
                        End If
                        ' Values are written with the en-US culture so the server always receives
                        ' a dot decimal separator, whatever the machine's locale.
                        status.Add(newKey, tmpVal.ToString(CultureInfo.CreateSpecificCulture("en-US")))
                    End If
                End If
            Next
            If (status.Count < 22) Then
                status.Clear()
                Return False
            End If

            ' dfV 4 labels this payload as the WMI format. dID and SCMD 10 are added here because
            ' the caller sends this collection directly, unlike the defrag.exe path, which adds
            ' them at the end.
            status.Add("dfV", "4")
            status.Add("dID", DriveID)
            status.Add("SCMD", "10")

            Return True
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, $"Defrag Error using WMI: {ex.Message}")
            status.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends defragmentation data for one drive. Methods are tried in this order: an inventory
    ''' plugin, then fsutil free-space data when defrag is turned off, then WMI DefragAnalysis on
    ''' Vista and later, then defrag.exe text parsing on XP and later, then Contig.exe on Windows
    ''' 2000, and finally a zeroed payload. Every path that sends ends with SCMD 10 and the server's
    ''' drive id in dID. Errors are logged, never thrown.
    ''' </summary>
    Public Sub SendDefragInfo(ByVal DriveLetter As String, ByVal DriveID As String)
        Try

            ' The first plugin that returns a status collection has it sent, and the method ends.
            ' A plugin that throws is logged, and the next plugin is tried.
            For Each inventoryPlugin As IInventory In ObjPlugin.InventoryPlugin
                Try

                    Dim status As Specialized.NameValueCollection = inventoryPlugin.DefragStatus(DriveLetter)
                    If Not status Is Nothing Then
                        status.Add("dID", DriveID)
                        status.Add("SCMD", "10")
                        Dim returnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, status, "")
                        ProcessIncomingCommands(returnInfo, Nothing)
                        Exit Sub
                    End If

                Catch ex As Exception
                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, $"Plugin Defrag Error. Ex: {ex.Message}")
                End Try

            Next

            ' A NoDefrag marker file or the lt_nodefrag key swaps defragmentation analysis for the
            ' lighter fsutil free-space report.
            If IO.File.Exists(ExpandEnvironment(BasePath & "\NoDefrag")) OrElse ManagedDictionaryTemplateProperties.SafeCheckKey("lt_nodefrag") Then
                SendDiskInfoWithoutDefrag(DriveLetter, DriveID)
                Exit Sub
            End If

            Dim df As Integer = 0
            Dim sendData As New Specialized.NameValueCollection
            If CompatOS(Compatiblity.WinXP) Then

                If CompatOS(Compatiblity.VISTA) Then
                    ' If the WMI path fails, FillWMIDefragInfo has already cleared sendData, so
                    ' the defrag.exe parsing below starts from an empty collection.
                    If FillWMIDefragInfo(sendData, DriveLetter, DriveID) Then
                        Dim returnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, sendData, "")
                        ProcessIncomingCommands(returnInfo, Nothing)
                        Exit Sub
                    End If
                End If

                RunProcess(ExpandEnvironment("%windir%\system32\defrag.exe"), $"{DriveLetter} -v -a", 0, "", False, "", "", "", False)

                ' The defrag.exe report is flattened into one line: line breaks become spaces and
                ' runs of spaces are collapsed. It is then split on "=", so each piece starts with
                ' the value belonging to the label before it. For example, "Volume size = 100 GB
                ' Free space = 40 GB" gives pieces whose leading tokens are "100 GB" and "40 GB".
                Dim results() As String = Regex.Replace(
      RunProcess(ExpandEnvironment("%windir%\system32\defrag.exe"),
                 $"{DriveLetter} -v -a", 0, "", False, "", "", "", False
                 ).Replace(vbLf, " ").Replace(vbCr, " "), "[ ]{2,}", " "
      ).Split("=")

                ' dfV tells the server which defrag.exe report layout was parsed: 3 for Windows 7
                ' and later, 1 for Vista, and 0 for XP.
                If CompatOS(Compatiblity.Windows7) Then
                    sendData.Add("dfV", "3")
                ElseIf CompatOS(Compatiblity.VISTA) Then
                    sendData.Add("dfV", "1")
                Else
                    sendData.Add("dfV", "0")
                End If


                For Each line In results
                    If line.Contains(CultureInfo.CurrentCulture.NumberFormat.PercentSymbol) Then
                        line = line.Replace(CultureInfo.CurrentCulture.NumberFormat.PercentSymbol, String.Empty)
                    End If
                    ' The appended space guarantees the split yields at least two items. A length
                    ' above 2 therefore means a unit token follows the number. "7 " splits to
                    ' ["7",""] and is sent as 7. "12.5 GB Free " splits to five items, and 12.5 is
                    ' scaled by getmultiplier("gb") to 13107200.
                    line = line.Trim & " "
                    Dim Data() As String = line.Split(" "c)

                    Dim ConversionValue As Double = 0D

                    ' Only pieces whose first token is numeric get a slot. Slots are numbered df0,
                    ' df1, ... in the order they appear, so the server identifies each figure by
                    ' its position.
                    If Double.TryParse(Data(0), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, ConversionValue) Then
                        Dim labelName As String = $"df{df}"
                        Try
                            If Data.Length > 2 Then
                                sendData.Add(labelName, CLng(ConversionValue * getmultiplier(Data(1).ToLowerInvariant)).ToString(CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                sendData.Add(labelName, CLng(ConversionValue).ToString(CultureInfo.CreateSpecificCulture("en-US")))
                            End If
                        Catch
                            sendData.Remove(labelName)
                            sendData.Add(labelName, "0")
                        End Try
                        df += 1
                    End If
                    Thread.Sleep(1)
                Next
                ' When at least 16 figures were parsed, the list is padded with "0" up to df21
                ' inclusive. Parsing 18 figures adds df18 to df21, so 22 slots are sent. Fewer
                ' than 16 figures are sent as they are, without padding.
                If df >= 16 Then
                    Dim x As Integer
                    For x = df To 21
                        sendData.Add($"df{x}", "0")
                        df += 1
                    Next
                End If

            ElseIf CompatOS(Compatiblity.Win2000) Then
                Dim cfile As String = ExpandEnvironment($"{BasePath}\Contig.exe")
                If IO.File.Exists(cfile) Then

                    Dim contigResult As String = RunProcess(cfile, $" -q -a -s {DriveLetter}\*.*", 0, "", True, "", "", "", False)


                    sendData.Add("dfV", "2")
                    ' The Contig output is split on colons. The first word of the third field must
                    ' be numeric, and it becomes df1. Two characters starting at position 2 of the
                    ' trimmed fourth field become df0. If Contig is missing or its output does not
                    ' fit, nothing is sent for the drive.
                    Dim tsplit() As String = contigResult.Split(":")
                    If (tsplit.Length > 2) Then
                        Dim f As String = tsplit(2).Trim().Split(New Char() {" "})(0).Trim()
                        If IsNumeric(f) Then
                            sendData.Add("df1", f)
                            tsplit(3) = tsplit(3).Trim().Substring(2, 2)
                            sendData.Add("df0", tsplit(3))
                        Else
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            Else
                ' Systems older than Windows 2000 send a fixed zero payload labeled dfV 2, so the
                ' server still receives a record for the drive.
                sendData.Add("dfV", "2")
                sendData.Add("df1", "0")
                sendData.Add("df0", "0")
            End If
            sendData.Add("dID", DriveID)
            sendData.Add("SCMD", "10")

            Dim defragReturnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, sendData, "")
            ProcessIncomingCommands(defragReturnInfo, Nothing)

            sendData = Nothing

        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, $"Defrag Error {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Disk inventory. Section 4 gather plugins send first. A DiskInventroy plugin can then replace
    ''' the whole section. Otherwise network drives and logical disks are listed from WMI. The
    ''' server reply pairs each drive key with an id, which is stored in the Inventory\Disks
    ''' registry key, and each drive the reply names that was collected in this pass then gets
    ''' SendDefragInfo. Returns False only when an exception escapes.
    ''' </summary>
    Friend Function SendDisks(Optional ByVal transmitData As Boolean = True, Optional ByRef returnData As System.Collections.Specialized.NameValueCollection = Nothing) As Boolean
        Try
            If (ObjPlugin IsNot Nothing) Then
                For Each Plugin As IGather In ObjPlugin.GatherPlugin.Values
                    If Plugin.InventorySection = 4 Then
                        Dim gatherData = New Specialized.NameValueCollection()
                        gatherData.Add("SCMD", "255")
                        gatherData.Add("PluginNumber", Plugin.ConfigurationNumber.ToString())

                        gatherData = Plugin.GatherData(gatherData)
                        If gatherData IsNot Nothing Then
                            Dim szReply As String = ""
                            szReply = SendInfo(modEnums.AgentCommandIDs.cmdInventory, gatherData, "")
                            If szReply.Contains("|||") Then
                                Dim results() As String = Split(szReply, "|||")
                                Plugin.ProcessReturn(results(0))
                            End If
                            ProcessIncomingCommands(szReply, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            ' driveLetters maps a drive key (DeviceID, model and Name with colons removed) to the
            ' drive name used by SendDefragInfo. It is filled only during the logical-disk pass.
            ' driveIndex numbers the keys in the outgoing payload.
            Dim driveLetters As New Hashtable
            Dim driveIndex As Integer = 1
            Dim volumeList As New ArrayList
            ' The Disks key is created if missing and kept open for the whole function. It is read
            ' for cached ids when building "i" values and written when the server replies with new
            ' ids.
            Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Inventory\Disks")
                Try
                    ' The first plugin that returns disk data ends the function with True, even if
                    ' the reply was empty. The built-in WMI collection below then never runs. If
                    ' ObjPlugin or a plugin throws, the error is swallowed and the built-in path
                    ' continues.
                    For Each Plugin As IInventory In ObjPlugin.InventoryPlugin
                        Dim pluginData As Specialized.NameValueCollection = Plugin.DiskInventroy()
                        If pluginData IsNot Nothing Then
                            pluginData.Add("SCMD", "1")
                            Dim pluginReply As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, pluginData, "")
                            If pluginReply <> "" Then
                                ' The reply before "|||" is a colon list of key and id pairs.
                                ' "CDriveC:17:DDriveD:18" gives four items, UBound 3, and 3 \ 2 =
                                ' 1, so pairs (0,1) and (2,3) are written. A trailing colon adds
                                ' an empty item, which the empty-key check skips.
                                Dim driveIds() As String = Split(Split(pluginReply, "|||")(0), ":")
                                For driveIndex = 0 To UBound(driveIds) \ 2
                                    If driveIds(driveIndex * 2).ToString() <> "" Then
                                        Console.WriteLine("Write Drive: " & driveIds(driveIndex * 2).ToString())
                                        regKey.SetValue(driveIds(driveIndex * 2).ToString(), driveIds(driveIndex * 2 + 1).ToString())
                                        Try
                                            If driveLetters.Contains(driveIds(driveIndex * 2).ToString()) Then
                                                SendDefragInfo(CStr(driveLetters(driveIds(driveIndex * 2).ToString())), driveIds(driveIndex * 2 + 1).ToString())
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Next
                                ProcessIncomingCommands(pluginReply, Nothing)
                                driveIds = Nothing
                            End If
                            Return True
                        End If
                    Next
                Catch
                End Try

                Dim Parameters As New Specialized.NameValueCollection
                Parameters.Clear()
                With Parameters
                    If CompatOS(Compatiblity.WinNT) Then
                        Try
                            ' Mapped drives with a colon in LocalName become nl, nm and nu entries
                            ' with the user "local". Colons are removed, so "Z:" and "\\srv\share"
                            ' give nlN "Z" and nmN "\\srv\share".
                            Using mgt As ManagementClass = New ManagementClass("Win32_NetworkConnection")
                                Using objMOC As ManagementObjectCollection = mgt.GetInstances()
                                    For Each objMO As ManagementObject In objMOC
                                        If objMO.Item("LocalName").ToString().IndexOf(":") > 0 Then
                                            Try
                                                .Add("nl" & CStr(driveIndex), objMO.Item("LocalName").ToString().Trim().Replace(":", ""))
                                                .Add("nm" & CStr(driveIndex), objMO.Item("RemotePath").ToString().Trim().Replace(":", ""))
                                                .Add("nu" & CStr(driveIndex), "local")
                                                driveIndex += 1
                                            Catch
                                            End Try
                                        End If
                                        objMO.Dispose()
                                    Next

                                    ' When remoting is enabled, each user console's tray object
                                    ' reports drives as "letter|path|user" records separated by
                                    ' "||". Records with any blank part are skipped. The plain And
                                    ' evaluates all three checks, so a record with fewer than
                                    ' three parts throws and ends that console's list.
                                    If RemotingEnabled Then
                                        Dim consoles As Hashtable = CType(GlobalSettings(GSettings.UserConsoles), Hashtable)
                                        For Each userConsole As clsConsoles In consoles.Values
                                            Try
                                                Dim userDrives() As String = Split(userConsole.TrayObject.GetUserDrives(), "||")
                                                For Each userDrive As String In userDrives
                                                    Dim driveParts() As String = userDrive.Split("|"c)
                                                    If driveParts(0).Trim().Length > 0 And driveParts(1).Trim().Length > 0 And driveParts(2).Trim().Length > 0 Then
                                                        .Add("nl" & CStr(driveIndex), driveParts(0).Trim())
                                                        .Add("nm" & CStr(driveIndex), driveParts(1).Trim())
                                                        .Add("nu" & CStr(driveIndex), driveParts(2).Trim())
                                                        driveIndex += 1
                                                    End If
                                                Next
                                            Catch ex As Exception
                                            End Try
                                        Next
                                        consoles = Nothing
                                    End If
                                End Using
                            End Using
                        Catch
                        End Try

                        ' Logical disks use their own key families (m, f, fs, in, l and so on), so
                        ' numbering starts again at 1 even though the network-drive keys used the
                        ' same counter.
                        driveIndex = 1
                        Try
                            Using mgt As ManagementClass = New ManagementClass("Win32_LogicalDisk")
                                Using objMOC As ManagementObjectCollection = mgt.GetInstances()
                                    For Each logicalDisk As ManagementObject In objMOC
                                        Try
                                            ' Only WMI drive types 2, 3 and 5 are reported. Type 4
                                            ' is excluded explicitly, and types outside 2 to 5
                                            ' fail the range test. Any error while handling one
                                            ' disk skips it without touching driveIndex, so the
                                            ' remaining disks stay numbered without gaps.
                                            If Long.Parse(logicalDisk.Item("DriveType").ToString()) > 1 And Long.Parse(logicalDisk.Item("DriveType").ToString()) < 6 And Not (Long.Parse(logicalDisk.Item("DriveType").ToString()) = 4) Then
                                                ' These defaults survive when no partition or
                                                ' physical drive can be associated. Such a disk is
                                                ' still reported with an unknown interface and model
                                                ' "Drive".
                                                Dim diskInfo As String = "UNK:0::::0,0,0,0"
                                                Dim model As String = "Drive"
                                                Dim physicalDrive As String = "\\.\PHYSICALDRIVE0"
                                                ' The WMI associator chain goes logical disk, then
                                                ' partition, then physical drive. Only the first
                                                ' partition, and the first drive of that partition,
                                                ' are used. Later matches are only disposed.
                                                Dim partitionQuery As New ObjectQuery("ASSOCIATORS OF {Win32_LogicalDisk.DeviceID='" & logicalDisk.Item("DeviceID").ToString() & "'} WHERE AssocClass=Win32_LogicalDiskToPartition Role=Dependent")
                                                Using partitionSearcher As New ManagementObjectSearcher(partitionQuery)
                                                    Dim partitionDone As Boolean = False
                                                    For Each partition As ManagementObject In partitionSearcher.Get()
                                                        If Not partitionDone Then
                                                            Dim driveQuery As New ObjectQuery("ASSOCIATORS OF {Win32_DiskPartition.DeviceID='" & partition.Item("DeviceID").ToString() & "'} WHERE AssocClass=Win32_DiskDriveToDiskPartition Role=Dependent")
                                                            Using driveSearcher As New ManagementObjectSearcher(driveQuery)
                                                                Dim driveDone As Boolean = False
                                                                For Each diskDrive As ManagementObject In driveSearcher.Get()
                                                                    If Not driveDone Then
                                                                        ' Drive identity is read only for types 3 and 2 on
                                                                        ' physical machines. The WMI Index property of the
                                                                        ' drive selects which disk DriveInfoReader queries.
                                                                        ' Virtual machines and other types get the blank
                                                                        ' identity.
                                                                        If (Long.Parse(logicalDisk.Item("DriveType").ToString()) = 3 OrElse Long.Parse(logicalDisk.Item("DriveType").ToString()) = 2) And Not VirtualMachine Then
                                                                            Try
                                                                                diskInfo = DriveInfoReader.ReadDriveIdentity(Short.Parse(diskDrive.Item("Index").ToString()), 0, 0, "")
                                                                            Catch
                                                                                diskInfo = ":::0,0,0,0,0"
                                                                            End Try
                                                                        Else
                                                                            diskInfo = ":::0,0,0,0,0"
                                                                        End If

                                                                        Try
                                                                            ' The interface type becomes the prefix, as in
                                                                            ' "IDE:0:" followed by the identity string. The
                                                                            ' IDE/SCSI test below relies on this prefix.
                                                                            diskInfo = diskDrive.Item("InterfaceType").ToString() & ":0:" & diskInfo
                                                                        Catch
                                                                            diskInfo = "UNK:0:" & diskInfo
                                                                        End Try
                                                                        Try
                                                                            model = FormatString(diskDrive.Item("Model").ToString().Replace(":", ""))
                                                                        Catch
                                                                            model = "Drive"
                                                                        End Try
                                                                        Try
                                                                            physicalDrive = diskDrive.Item("DeviceID").ToString()
                                                                        Catch
                                                                            physicalDrive = "\\.\PHYSICALDRIVE0"
                                                                        End Try
                                                                        driveDone = True
                                                                    End If
                                                                    diskDrive.Dispose()
                                                                Next
                                                            End Using
                                                            driveQuery = Nothing
                                                        End If
                                                        partition.Dispose()
                                                    Next
                                                End Using
                                                partitionQuery = Nothing

                                                Dim driveType As Long = Long.Parse(logicalDisk.Item("DriveType").ToString())
                                                ' Type 5 is handled as optical. Win32_CDROMDrive
                                                ' supplies the model name. A name containing "dvd"
                                                ' is labeled DVDFS, anything else CDFS, and free
                                                ' space is always reported as 0.
                                                If driveType = 5 Then
                                                    .Add("it" & CStr(driveIndex), "0")
                                                    .Add("sd" & CStr(driveIndex), "0")
                                                    Try
                                                        Dim cdQuery As New ObjectQuery("Select * From Win32_CDROMDrive WHERE Drive=""" & logicalDisk.Item("DeviceID").ToString() & """")
                                                        Using cdSearcher As New ManagementObjectSearcher(cdQuery)
                                                            Dim cdDone As Boolean = False
                                                            For Each cdDrive As ManagementObject In cdSearcher.Get()
                                                                If Not cdDone Then
                                                                    .Add("f" & CStr(driveIndex), CStr(0))
                                                                    .Add("m" & CStr(driveIndex), cdDrive.Item("Name").ToString().Replace(":", ""))
                                                                    model = cdDrive.Item("Name").ToString().Replace(":", "")
                                                                    If model.ToLower().IndexOf("dvd") > -1 Then
                                                                        .Add("fs" & CStr(driveIndex), "DVDFS")
                                                                        diskInfo = "DVD:0::::0,0,0,0"
                                                                    Else
                                                                        .Add("fs" & CStr(driveIndex), "CDFS")
                                                                        diskInfo = "CD:0::::0,0,0,0"
                                                                    End If
                                                                    cdDone = True
                                                                End If
                                                                cdDrive.Dispose()
                                                            Next
                                                            ' If no CDROM instance matches the drive letter, a
                                                            ' generic "cdrom" entry is still sent, so the slot
                                                            ' keeps all its keys.
                                                            If Not cdDone Then
                                                                .Add("f" & CStr(driveIndex), CStr(0))
                                                                .Add("m" & CStr(driveIndex), "cdrom")
                                                                .Add("fs" & CStr(driveIndex), "CDFS")
                                                                model = "cdrom"
                                                                diskInfo = "CD:0::::0,0,0,0"
                                                            End If
                                                        End Using
                                                    Catch
                                                        .Add("f" & CStr(driveIndex), CStr(0))
                                                        .Add("fs" & CStr(driveIndex), "CDFS")
                                                        .Add("m" & CStr(driveIndex), "CDROM Drive")
                                                        model = "CDROM Drive"
                                                        diskInfo = "CD:0::::0,0,0,0"
                                                    End Try
                                                Else
                                                    .Add("m" & CStr(driveIndex), model)
                                                    ' The "it" flag and DriveTechModule.Detect apply
                                                    ' only when the interface prefix is IDE or SCSI.
                                                    ' Other interfaces send 0 for both.
                                                    If diskInfo.StartsWith("IDE") OrElse diskInfo.StartsWith("SCSI") Then
                                                        .Add("it" & CStr(driveIndex), "1")
                                                        .Add("sd" & CStr(driveIndex), DriveTechModule.Detect(physicalDrive, model).ToString())
                                                    Else
                                                        .Add("sd" & CStr(driveIndex), "0")
                                                        .Add("it" & CStr(driveIndex), "0")
                                                    End If

                                                    Try
                                                        ' Bytes are divided by 1024 twice to get MB. For
                                                        ' example, 5368709120 bytes gives 5120. A result
                                                        ' equal to 2147483647 is sent as 0.
                                                        If Long.Parse(logicalDisk.Item("FreeSpace").ToString()) / 1024 \ 1024 <> 2147483647 Then
                                                            Parameters.Add("f" & CStr(driveIndex), FormatString(CStr(Long.Parse(logicalDisk.Item("FreeSpace").ToString()) / 1024 \ 1024)))
                                                        Else
                                                            Parameters.Add("f" & CStr(driveIndex), CStr(0))
                                                        End If
                                                    Catch
                                                        Parameters.Add("f" & CStr(driveIndex), CStr(0))
                                                    End Try

                                                    Try
                                                        If logicalDisk.Item("FileSystem") IsNot Nothing Then
                                                            Parameters.Add("fs" & CStr(driveIndex), FormatString(logicalDisk.Item("FileSystem").ToString()))
                                                        Else
                                                            Parameters.Add("fs" & CStr(driveIndex), "UKNFS")
                                                        End If
                                                    Catch
                                                        Parameters.Add("fs" & CStr(driveIndex), "UKNFS")
                                                    End Try
                                                End If

                                                Try
                                                    If logicalDisk.Item("DeviceID") IsNot Nothing Then
                                                        Parameters.Add("in" & CStr(driveIndex), FormatString(logicalDisk.Item("DeviceID").ToString().Replace(":", "")))
                                                    Else
                                                        Parameters.Add("in" & CStr(driveIndex), CStr(driveIndex))
                                                    End If
                                                Catch
                                                    Parameters.Add("in" & CStr(driveIndex), CStr(driveIndex))
                                                End Try

                                                Try
                                                    If logicalDisk.Item("Name") IsNot Nothing Then
                                                        Parameters.Add("l" & CStr(driveIndex), FormatString(logicalDisk.Item("Name").ToString().Replace(":", "")))
                                                    Else
                                                        Parameters.Add("l" & CStr(driveIndex), CStr(driveIndex))
                                                    End If
                                                Catch
                                                    Parameters.Add("l" & CStr(driveIndex), CStr(driveIndex))
                                                End Try

                                                Try
                                                    If logicalDisk.Item("VolumeName") IsNot Nothing Then
                                                        Parameters.Add("vn" & CStr(driveIndex), FormatString(logicalDisk.Item("VolumeName").ToString()))
                                                    Else
                                                        Parameters.Add("vn" & CStr(driveIndex), "UNK")
                                                    End If
                                                Catch
                                                    Parameters.Add("vn" & CStr(driveIndex), "UNK")
                                                End Try

                                                Try
                                                    If logicalDisk.Item("Size") IsNot Nothing Then
                                                        Parameters.Add("s" & CStr(driveIndex), FormatString(CStr(Long.Parse(logicalDisk.Item("Size").ToString()) / 1024 \ 1024)))
                                                    Else
                                                        Parameters.Add("s" & CStr(driveIndex), CStr(0))
                                                    End If
                                                Catch
                                                    Parameters.Add("s" & CStr(driveIndex), CStr(0))
                                                End Try

                                                Try
                                                    If logicalDisk.Item("DeviceID") IsNot Nothing Then
                                                        ' The "i" value is the server id cached under the
                                                        ' drive key, or 0 until the server assigns one. A
                                                        ' disk C: with model "Drive" and name "C:" looks up
                                                        ' the value named "CDriveC".
                                                        Parameters.Add("i" & CStr(driveIndex), CStr(regKey.GetValue(logicalDisk.Item("DeviceID").ToString().Replace(":", "") & model.Replace(":", "") & logicalDisk.Item("Name").ToString().Replace(":", ""), 0)))
                                                    Else
                                                        Parameters.Add("i" & CStr(driveIndex), CStr(regKey.GetValue("Drive" & CStr(driveIndex), 0)))
                                                    End If
                                                Catch ex As Exception
                                                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format("Error Setting drive information for {0} - {1} - using registry default", driveIndex, ex.Message))
                                                    Parameters.Add("i" & CStr(driveIndex), CStr(regKey.GetValue("Drive" & CStr(driveIndex), 0)))
                                                End Try

                                                Try
                                                    ' Only fixed (type 3) disks are added to
                                                    ' driveLetters, so only they can receive
                                                    ' defragmentation data after the server replies.
                                                    If logicalDisk.Item("DriveType").ToString() = "3" AndAlso Parameters("fs" & CStr(driveIndex)) <> "CDFS" AndAlso Parameters("fs" & CStr(driveIndex)) <> "DVDFS" AndAlso Parameters("fs" & CStr(driveIndex)) <> "UNKFS" Then
                                                        Dim volumeKey As String = logicalDisk.Item("VolumeSerialNumber").ToString() & logicalDisk.Item("FreeSpace").ToString() & logicalDisk.Item("Size").ToString()
                                                        If Not volumeList.Contains(volumeKey) Then
                                                            volumeList.Add(volumeKey)
                                                        End If
                                                        volumeKey = logicalDisk.Item("DeviceID").ToString().Replace(":", "") & model.Replace(":", "") & logicalDisk.Item("Name").ToString().Replace(":", "")
                                                        If Not driveLetters.Contains(volumeKey) Then
                                                            driveLetters.Add(volumeKey, logicalDisk.Item("Name").ToString())
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format("Error adding Volume Information for drive {0}, this may display incorrect drive data in the Control Center.", "i" & CStr(driveIndex)))
                                                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format("An exception was thrown while adding Volume information for drive: {0}, {1}", "i" & CStr(driveIndex), ex.Message))
                                                End Try

                                                ' "di" carries the interface-and-identity string
                                                ' assembled above, or the optical or unknown
                                                ' default.
                                                Parameters.Add("di" & CStr(driveIndex), diskInfo)
                                                driveIndex += 1
                                            End If
                                        Catch
                                        End Try
                                        logicalDisk.Dispose()
                                        Thread.Sleep(5)
                                    Next
                                End Using
                            End Using
                        Catch
                        End Try
                    End If

                    ' SCMD 1 is added before DriveOverRide plugins run. Each override may return a
                    ' new collection, which replaces Parameters.
                    .Add("SCMD", "1")
                    Try
                        If ObjPlugin IsNot Nothing Then
                            For Each Plugin As IInvOverride In ObjPlugin.InvOveridePlugin
                                Parameters = Plugin.DriveOverRide(Parameters)
                            Next
                        End If
                    Catch
                    End Try

                    ' returnData is set before transmitting, so it holds the final payload whether
                    ' or not data is sent.
                    returnData = Parameters
                    If transmitData Then
                        Dim returnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, Parameters, "")
                        ' A reply that is empty, or that starts with "<", is not parsed as drive
                        ' pairs but is still passed to ProcessIncomingCommands. Every pair is
                        ' saved to the registry first, then SendDefragInfo runs for keys found in
                        ' driveLetters, one drive at a time, before this function returns.
                        If returnInfo <> "" And Not returnInfo.StartsWith("<") Then
                            Dim driveIds() As String = Split(Split(returnInfo, "|||")(0), ":")
                            For driveIndex = 0 To UBound(driveIds) \ 2
                                If driveIds(driveIndex * 2).ToString() <> "" Then
                                    Console.WriteLine("Write Drive: " & driveIds(driveIndex * 2).ToString())
                                    regKey.SetValue(driveIds(driveIndex * 2).ToString(), driveIds(driveIndex * 2 + 1).ToString())
                                    Try
                                        If driveLetters.Contains(driveIds(driveIndex * 2).ToString()) Then
                                            SendDefragInfo(CStr(driveLetters(driveIds(driveIndex * 2).ToString())), driveIds(driveIndex * 2 + 1).ToString())
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                            driveIds = Nothing
                        End If
                        ' The registry key is closed before the reply's commands are processed.
                        ' The Using block's dispose afterwards has no further effect on it.
                        regKey.Close()
                        ProcessIncomingCommands(returnInfo, Nothing)
                    End If
                End With
                Parameters = Nothing
                Return True
            End Using
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Disks " & ex.Source & " - " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts a lowercase unit token from defrag.exe output into a factor that gives KB. Both
    ''' English and French abbreviations are accepted. "gb"/"go" gives 1048576, so "12.5 GB" becomes
    ''' 13107200 KB. "bytes"/"octets" gives 1/1024, so 2048 bytes becomes 2. Unknown units give 1,
    ''' leaving the number as it is.
    ''' </summary>
    Private Function getmultiplier(ByVal Value As String) As Double
        Try
            Select Case Value
                Case "tb", "to"
                    Return 1073741824
                Case "gb", "go"
                    Return 1048576
                Case "mb", "mo"
                    Return 1024
                Case "kb", "ko"
                    Return 1
                Case "bytes", "octets"
                    Return 0.0009765625
                Case Else
                    Return 1
            End Select
        Catch
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Runs "fsutil volume diskfree" and requires exactly three digit runs in its output. The
    ''' second is sent as TNB and the third as TNAFB, with dfV 5. Numbers printed with digit
    ''' grouping, or extra numeric text, change the match count, and the output is then only logged.
    ''' </summary>
    Public Sub SendDiskInfoWithoutDefrag(ByVal DriveLetter As String, ByVal DriveID As String)


        Dim returnData = RunProcess(ExpandEnvironment("%windir%\system32\fsutil.exe"), "volume diskfree " & DriveLetter, 0, "", False, "", "", "", False)

        Dim diskMatches As MatchCollection = System.Text.RegularExpressions.Regex.Matches(returnData, "\d+")

        If diskMatches.Count = 3 Then
            Dim sendData As New Specialized.NameValueCollection
            sendData.Add("TNB", diskMatches(1).ToString())
            sendData.Add("TNAFB", diskMatches(2).ToString())
            sendData.Add("dfV", "5")
            sendData.Add("dID", DriveID)
            sendData.Add("SCMD", "10")
            Dim returnInfo As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, sendData, "")
            ProcessIncomingCommands(returnInfo, Nothing)
        Else
            LogError.LogEvent("Error occured while grabbing disk info, returned data: " & returnData, False, False)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Builds ",driverFile,fileVersion" from the PnP entity's associated system driver, or
    ''' ",Unknown,Unknown" when none is found. It then appends signed-driver details, read from WMI
    ''' the first time and cached per DeviceID under Inventory\Drivers afterwards. DisableWOW and
    ''' EnableWOW bracket all the lookups.
    ''' </summary>
    Public Function GetDriver(ByVal DeviceID As String) As String

        DisableWOW()
        Dim ReturnBuf As New StringBuilder(1000)
        Try
            ' WQL needs backslashes in DeviceID doubled inside the quoted key, e.g. "PCI\VEN_1"
            ' becomes "PCI\\VEN_1".
            Dim query As New ObjectQuery("ASSOCIATORS OF {Win32_PnPEntity.DeviceID='" & DeviceID.Replace("\", "\\") & "'} WHERE AssocClass=Win32_SystemDriverPNPEntity Role=Antecedent")
            Using searcher As New ManagementObjectSearcher(query)
                Try
                    Dim driverAppended As Boolean = False
                    For Each mo As ManagementObject In searcher.Get()
                        If Not driverAppended Then

                            ReturnBuf.Append(",")
                            ' Only the file name after the last backslash is reported. The full
                            ' path, with environment variables expanded, is used for reading the
                            ' file version.
                            ReturnBuf.Append(mo.Item("PathName").ToString().Substring(mo.Item("PathName").ToString().LastIndexOf("\") + 1))
                            ReturnBuf.Append(",")
                            Dim driverVersion As String = FileVersionInfo.GetVersionInfo(ExpandEnvironment(mo.Item("PathName").ToString())).FileVersion
                            ' The file version is cut at its first space, so "10.0.1 (build-info)"
                            ' becomes "10.0.1".
                            If driverVersion.IndexOf(" "c) > 0 Then driverVersion = driverVersion.Substring(0, driverVersion.IndexOf(" "c)).Trim()
                            ReturnBuf.Append(driverVersion)
                            driverAppended = True
                        End If
                        mo.Dispose()
                    Next

                Catch
                End Try
            End Using
            query = Nothing
        Catch
        End Try

        If ReturnBuf.Length = 0 Then ReturnBuf.Append(",Unknown,Unknown")

        'Check registry for previous data
        Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Inventory\Drivers")
            If regKey IsNot Nothing Then

                ' "-9999" marks a missing cache entry. Any stored value, even an empty string, is
                ' reused as it stands. A device with no signed-driver match is therefore never
                ' queried again.
                If regKey.GetValue(DeviceID, "-9999").ToString = "-9999" Then

                    'No registry data, get new info..

                    Try

                        Dim query As New ObjectQuery("Select * From Win32_PnPSignedDriver WHERE DeviceID=""" & DeviceID.Replace("\", "\\") & """")
                        Using searcher As New ManagementObjectSearcher(query)
                            Dim ReturnBuf2 As New StringBuilder(1000)
                            Dim needsData As Boolean = False
                            For Each mo As ManagementObject In searcher.Get()

                                If Not needsData Then
                                    With mo
                                        Try
                                            ' The cached part has the form
                                            ' ",date,version,manufacturer,hardwareId:". Version
                                            ' and manufacturer are lowercased, commas become
                                            ' spaces and colons are removed, because commas
                                            ' separate fields and the final colon ends the device
                                            ' record.
                                            ReturnBuf2.Append(",")
                                            ReturnBuf2.Append(.Item("DriverDate").ToString.Replace(":", ""))
                                        Catch
                                            ReturnBuf2.Append(",")
                                        End Try

                                        Try
                                            ReturnBuf2.Append(",")
                                            ReturnBuf2.Append(.Item("DriverVersion").ToString.ToLower.Replace(",", " ").Replace(":", ""))
                                        Catch
                                            ReturnBuf2.Append(",Unknown")
                                        End Try

                                        Try
                                            ReturnBuf2.Append(",")
                                            ReturnBuf2.Append(.Item("Manufacturer").ToString.ToLower.Replace(",", " ").Replace(":", ""))
                                        Catch
                                            ReturnBuf2.Append(",Unknown")
                                        End Try

                                        Try
                                            ReturnBuf2.Append(",")
                                            ReturnBuf2.Append(.Item("HardWareID").ToString)
                                            ReturnBuf2.Append(":")
                                        Catch
                                            ReturnBuf2.Append(",Unknown:")
                                        End Try
                                    End With
                                    needsData = True
                                End If
                                mo.Dispose()
                            Next
                            query = Nothing
                            ' Only the signed-driver part is cached. The driver file name and
                            ' version at the front are read fresh on every call.
                            ReturnBuf.Append(ReturnBuf2)

                            'Write the registry value
                            regKey.SetValue(DeviceID, ReturnBuf2)

                            ReturnBuf2 = Nothing
                        End Using
                    Catch
                        ' If the query fails, placeholder fields are appended but nothing is
                        ' cached, so the next call tries WMI again.
                        ReturnBuf.Append(",,Unknown,Unknown,Unknown:")
                    End Try

                Else

                    'Load the registry values
                    ReturnBuf.Append(regKey.GetValue(DeviceID, "").ToString)

                End If
                regKey.Close()
            End If
        End Using

        EnableWOW()

        Return ReturnBuf.ToString

    End Function

    ''' <summary>
    ''' Each instance contributes its What property (colons removed, commas turned to spaces)
    ''' followed by GetDriver's fields, e.g. "Adapter,net.sys,1.2,date,ver,mfr,hwid:". Instances
    ''' whose property or DeviceID cannot be read are skipped. The result is ":" unless the text
    ''' ends with a colon.
    ''' </summary>
    Public Function CollectDriver(ByVal Where As String, ByVal What As String) As String

        Try
            Using mgt As ManagementClass = New ManagementClass(Where)
                Using objMOC As ManagementObjectCollection = mgt.GetInstances()
                    Dim ReturnBuf As New StringBuilder(1000)
                    For Each objMO As ManagementObject In objMOC
                        Try
                            ReturnBuf.Append(objMO.Item(What).ToString.Replace(":", "").Replace(",", " "))
                            ReturnBuf.Append(GetDriver(objMO.Item("DeviceID").ToString()))
                        Catch
                        End Try

                        objMO.Dispose()
                    Next
                    If Not ReturnBuf.ToString().EndsWith(":") Then
                        Return ":"
                    Else
                        Return ReturnBuf.ToString()
                    End If

                End Using
            End Using
        Catch
        End Try

        Return ":"

    End Function

    ''' <summary>
    ''' Joins one property of every instance of a WMI class as "a:b:". Instances whose property is
    ''' null or missing are skipped. Returns ":" when nothing was appended, and an empty string when
    ''' the class cannot be queried.
    ''' </summary>
    Private Function CollectData(ByVal Where As String, ByVal What As String) As String

        Dim ReturnVal As String = ""

        Try
            Using mgt As ManagementClass = New ManagementClass(Where)
                Using objMOC As ManagementObjectCollection = mgt.GetInstances()
                    Dim ReturnBuf As New StringBuilder(1000)
                    For Each objMO As ManagementObject In objMOC
                        Try
                            ReturnBuf.Append(objMO.Item(What).ToString)
                            ReturnBuf.Append(":")
                        Catch
                        End Try

                        objMO.Dispose()
                    Next
                    If Right(ReturnBuf.ToString(), 1) <> ":" Then
                        Return ":"
                    Else
                        Return ReturnBuf.ToString()
                    End If

                End Using
            End Using
        Catch
        End Try

        Return ReturnVal

    End Function 'CollectData

    Private Function CollectIRQData(ByVal Where As String, ByVal What As String) As String

        Dim DWVal As Int32
        Dim ReturnVal As String = ""

        Try
            Using mgt As ManagementClass = New ManagementClass(Where)
                Using objMOC As ManagementObjectCollection = mgt.GetInstances()
                    Dim ReturnBuf As New StringBuilder(1000)
                    For Each objMO As ManagementObject In objMOC
                        Try
                            ' The unsigned IRQ number is reinterpreted as a signed 32-bit value
                            ' through its bytes, so values above Int32.MaxValue come out negative,
                            ' e.g. 4294967295 becomes "-1".
                            DWVal = BitConverter.ToInt32(BitConverter.GetBytes(CType(objMO.Item(What), UInt32)), 0)
                            ReturnBuf.Append(DWVal.ToString)
                            ReturnBuf.Append(":")
                        Catch
                        End Try

                        objMO.Dispose()
                    Next
                    If Right(ReturnBuf.ToString(), 1) <> ":" Then
                        Return ":"
                    Else
                        Return ReturnBuf.ToString()
                    End If

                End Using
            End Using
        Catch
        End Try

        Return ReturnVal

    End Function 'CollectIRQData

    ''' <summary>
    ''' Maps Environment.OSVersion platform, major and minor numbers to a display name. Server
    ''' values above 1 pick the server edition name where one exists. Any combination not listed,
    ''' such as major 5 minor 3, drops out of its Select and reaches the final "Unknown".
    ''' </summary>
    Public Function GetOSVersion(ByVal Server As Integer) As String

        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                Return ("Microsoft Windows 3.1")
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0
                        Return ("Microsoft Windows 95")
                    Case 10
                        Return ("Microsoft Windows 98")
                    Case 90
                        Return ("Microsoft Windows ME")
                    Case Else
                        Return ("Unknown")
                End Select
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        Return ("Microsoft Windows NT 3.51")
                    Case 4
                        If (Server > 1) Then
                            Return ("Microsoft Windows NT Server 4.0")
                        Else
                            Return ("Microsoft Windows NT Workstation 4.0")
                        End If
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                If (Server > 1) Then
                                    Return ("Microsoft Windows 2000 Server")
                                Else
                                    Return ("Microsoft Windows 2000 Professional")
                                End If
                            Case 1
                                Return ("Microsoft Windows XP")
                            Case 2
                                Return ("Microsoft Windows Server 2003")
                        End Select
                    Case 6
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                If (Server > 1) Then
                                    Return ("Microsoft Windows Server 2008")
                                Else
                                    Return ("Microsoft Windows Vista")
                                End If
                            Case 1
                                If (Server > 1) Then
                                    Return ("Microsoft Windows Server 2008r2")
                                Else
                                    Return ("Microsoft Windows 7")
                                End If
                            Case 2
                                If (Server > 1) Then
                                    Return ("Microsoft Windows Server 2012")
                                Else
                                    Return ("Microsoft Windows 8")
                                End If
                            Case 3
                                Return ("Microsoft Windows 8.1")
                        End Select
                    Case 10
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                If (Server > 1) Then
                                    Return ("Microsoft Windows Server 2016")
                                Else
                                    Return ("Microsoft Windows 10")
                                End If
                        End Select
                    Case Else
                        Return ("Unknown")
                End Select
            Case PlatformID.WinCE
                Return ("Microsoft Windows CE")
            Case Else
                Return ("Unknown")
        End Select

        Return ("Unknown")

    End Function

    ''' <summary>
    ''' The registry Release value is tried first, giving "release|major.minor". The highest version
    ''' found in the legacy per-version keys is used only when that returns an empty string.
    ''' </summary>
    Public Function GetLatestDotNetVersion() As String
        ' First try the newer method
        Dim retVal As String = GetNewDotNetCode()
        If retVal = "" Then
            ' Fall back to the older method
            retVal = GetOlderDotNetVersion()
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Only the Wow6432Node view of the v4 Full key is read. An absent key or absent Release value
    ''' returns an empty string, which sends the caller to the legacy scan.
    ''' </summary>
    Private Function GetNewDotNetCode() As String
        Dim retVal As String = ""
        Dim release As Long = -1 'This value will be -1 if we can't find .NET 4.5 or greater
        Dim versionText As String

        Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\NET Framework Setup\NDP\v4\Full\")
            If regKey IsNot Nothing AndAlso regKey.GetValue("Release") IsNot Nothing Then
                release = CLng(regKey.GetValue("Release"))
                versionText = CStr(regKey.GetValue("Version", "4.5"))

                'Return the version number as Major.Minor to provide a ".NET 4.5" result
                Try
                    Dim DotNetVer As New Version(versionText)

                    ' For Release 461808 and Version "4.7.03190", the result is "461808|4.7". If
                    ' Version cannot be parsed, the raw text follows the bar instead.
                    Return String.Format("{0}|{1}.{2}", release, DotNetVer.Major, DotNetVer.Minor)
                Catch
                    Return String.Format("{0}|{1}", release, versionText)
                End Try
            End If
        End Using
        Return retVal
    End Function

    Private Function GetOlderDotNetVersion() As String
        ' This function checks legacy versions of .NET Framework that do not have the new Registry method of release checking
        Dim retVal As String = ""
        Dim discoveredVersions As New List(Of Version)
        ' Now try to detect the legacy way
        Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\")
            If regKey Is Nothing Then Return retVal
            Dim versionedKeys As String() = regKey.GetSubKeyNames


            For Each keyName As String In versionedKeys
                If keyName.StartsWith("v") Then ' This should make sure we are working with only SOFTWARE\Microsoft\NET Framework Setup\NDP\vX.X and not SOFTWARE\Microsoft\NET Framework Setup\NDP\<some other junk we don't want>
                    Using subKey As RegistryKey = regKey.OpenSubKey(keyName)
                        ' A non-empty Install value marks a direct install of that version.
                        ' Otherwise the version key's child keys are searched, because versions
                        ' installed per profile record Install and Version there.
                        If CStr(subKey.GetValue("Install", "")) <> "" Then
                            ' This SOFTWARE\Microsoft\NET Framework Setup\NDP\vX.X contains an install
                            Dim versionNumber As String = CStr(subKey.GetValue("Version", ""))
                            discoveredVersions.Add(New Version(versionNumber))
                        Else
                            ' Look for version information in a profile key
                            ' The profile keys are either "Full" or profile names
                            ' The previously version scanned was likely installed by Net Client Deploy (NCD) at some point in time
                            ' http://msdn.microsoft.com/en-us/library/dd233374.aspx
                            ' To get the proper version number we need to scan these subkeys too.
                            Dim possibleProfileKeys As String() = subKey.GetSubKeyNames
                            For Each profileKey As String In possibleProfileKeys
                                Using profileSubKey As RegistryKey = subKey.OpenSubKey(profileKey)
                                    If CStr(profileSubKey.GetValue("Install", "")) <> "" Then
                                        Dim versionNumber As String = CStr(profileSubKey.GetValue("Version", ""))
                                        discoveredVersions.Add(New Version(versionNumber))
                                    End If
                                End Using
                            Next
                        End If
                    End Using
                End If
            Next
        End Using

        If discoveredVersions.Count > 0 Then
            ' Version objects sort numerically, so the last item is the highest. From
            ' 2.0.50727.4927 and 3.5.30729.4926 the result is "3.5.30729.4926". When nothing is
            ' found, an empty string is returned.
            discoveredVersions.Sort()
            retVal = discoveredVersions.Item(discoveredVersions.Count - 1).ToString
        End If

        Return retVal
    End Function

End Module
End Namespace
