Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Management
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports EvvaLin.Interfaces
Imports MeldeLix.Constants
Imports MiriTix
Imports QUALAVEX
Imports QUALAVEX.Classes.Models.Inventory
Imports QUALAVEX.Classes.Models.SignUp
Imports QUALAVEX.Helpers
Imports Microsoft.Win32

''' <summary>
''' The module holds no fields; state between calls lives only in registry keys,
''' Settings.GlobalSettings and Diagnostics2, so each collector can be called on its own in any
''' order.
''' </summary>
Module SysInfoCollector

#Region "Main Inventory Call"

    ''' <summary>
    ''' Returns the result of ProcessIncomingCommands when startScript is True and True when it is
    ''' False; it returns False only when an exception escapes the outer Try. sysInfo receives the
    ''' built collection once the main block finishes, whether or not it was posted.
    ''' </summary>
    Public Function CollectSystemInfo(Optional ByVal startScript As Boolean = True, Optional ByRef sysInfo As NameValueCollection = Nothing) As Boolean
        Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(145150), New Object() {startScript})
        Try
            ' Each section-8 gather plugin gets a fresh collection seeded with the report-kind key
            ' 39642 set to 39597 and its ConfigurationNumber under 39585; a Nothing from
            ' GatherData skips posting. One Try wraps the whole loop, so a throwing plugin stops
            ' the remaining plugins but never the main collection below.
            If Diagnostics2.PluginHost IsNot Nothing Then
                For Each gatherPlugin As IGather In Diagnostics2.PluginHost.GatherPlugins.Values
                    If gatherPlugin.InventorySection = 8 Then
                        Dim gatherInfo As New NameValueCollection
                        gatherInfo.Add(StringTable.Lookup(39642), StringTable.Lookup(39597))
                        gatherInfo.Add(StringTable.Lookup(39585), gatherPlugin.ConfigurationNumber.ToString())
                        gatherInfo = gatherPlugin.GatherData(gatherInfo)
                        If gatherInfo IsNot Nothing Then
                            Dim postCommands As String = ""
                            postCommands = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, gatherInfo, "")
                            ' Only the text before the first 39762 separator goes to the plugin's
                            ' ProcessReturn; the full reply is still processed as commands either
                            ' way, including when no separator is present.
                            If postCommands.Contains(StringTable.Lookup(39762)) Then
                                Dim commands() As String = Split(postCommands, StringTable.Lookup(39762))
                                gatherPlugin.ProcessReturn(commands(0))
                            End If
                            AgentCommands.ProcessIncomingCommands(postCommands, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            Dim postCollection As New NameValueCollection
            postCollection.Clear()

            ' Every probe up to the time zone runs only at the Windows7 compatibility level; below
            ' it, the collection gets only the time-zone offset from the .NET fallback and the
            ' entries added after this If.
            If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.Windows7) Then
                Dim value As String
                Dim powerProfile As PowerProfileData

                Try
                    ' Backup history is collected only when neither the marker file under BasePath
                    ' nor the agent registry key 145074 exists; either one alone turns it off. Any
                    ' exception here is swallowed so the rest of the inventory goes on.
                    If Not File.Exists(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & StringTable.Lookup(145028))) AndAlso Not Diagnostics2.AgentRegistry.SafeCheckKey(StringTable.Lookup(145074)) Then
                        Try
                            ' DisplayStep is re-evaluated only while it is 0. It becomes 1 when
                            ' the COM server is available and otherwise stays 0. Any exception,
                            ' including a CInt failure on a non-numeric setting, forces it to 0.
                            ' CollectBackupHistory runs afterwards in every case.
                            If CInt(Settings.GlobalSettings(GSettings.DisplayStep)) = 0 Then
                                If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.Windows7) AndAlso ShadowProtectAgent.IsComServerAvailable() Then
                                    Settings.GlobalSettings(GSettings.DisplayStep) = 1
                                Else
                                    Settings.GlobalSettings(GSettings.DisplayStep) = 0
                                End If
                            End If
                        Catch ex As Exception
                            Settings.GlobalSettings(GSettings.DisplayStep) = 0
                        End Try
                        ShadowProtectAgent.CollectBackupHistory()
                    End If
                Catch
                End Try

                Try
                    ' The parsed output is encoded before storing; if the helper throws, the raw
                    ' 35341 string is stored instead, so the key is always present.
                    postCollection.Add(StringTable.Lookup(145070), CommandBuilder.EncodeValue(AdminAccountHelper.RunAndParseOutput(0)))
                Catch ex As Exception
                    postCollection.Add(StringTable.Lookup(145070), StringTable.Lookup(35341))
                End Try

                value = String.Empty
                Try
                    Dim minWorkingSetSize As Integer = 0
                    Dim returnCode As Integer = 0
                    Dim maxWorkingSetSize As Integer = 0
                    ' GetProcWorkingSetSizes fills both sizes through ByRef arguments and its own
                    ' return code is reported too. If it throws, all three keys get 37704, so the
                    ' server always receives the three keys together.
                    returnCode = WorkingSetHelper.GetProcWorkingSetSizes(minWorkingSetSize, maxWorkingSetSize)
                    postCollection.Add(StringTable.Lookup(145056), CommandBuilder.EncodeValue(CStr(returnCode)))
                    postCollection.Add(StringTable.Lookup(145060), CommandBuilder.EncodeValue(CStr(minWorkingSetSize)))
                    postCollection.Add(StringTable.Lookup(145241), CommandBuilder.EncodeValue(CStr(maxWorkingSetSize)))
                Catch ex As Exception
                    postCollection.Add(StringTable.Lookup(145056), StringTable.Lookup(37704))
                    postCollection.Add(StringTable.Lookup(145060), StringTable.Lookup(37704))
                    postCollection.Add(StringTable.Lookup(145241), StringTable.Lookup(37704))
                End Try

                Thread.Sleep(2)
                ' If the update status comes back null or empty, Set replaces it with the last
                ' patch check time. Set is used because Add on an existing key would append a
                ' second value, and the indexer would then return both joined by a comma.
                postCollection.Add(StringTable.Lookup(143441), PatchingOrchestrator.GetWindowsUpdateStatus())

                If String.IsNullOrEmpty(postCollection(StringTable.Lookup(143441))) Then postCollection.Set(StringTable.Lookup(143441), PatchingOrchestrator.GetLastPatchCheckTime())

                ' Stored unencoded, unlike most neighbouring values.
                postCollection.Add(StringTable.Lookup(179411), SystemClock.GetTimestamp().ToString())

                Try
                    value = String.Empty
                    ' Only the first WMI instance contributes, through the handled flag, but every
                    ' enumerated instance is still disposed. The value is built as: first property
                    ' with 35341 and 40801 stripped, then 35341, then 145220, then the second
                    ' property and 35341, then the third property and 40801. Each failed property
                    ' read appends its own fallback instead, and 40955 is appended before
                    ' encoding. If the class query itself throws, the key is left out entirely.
                    Using osClass As New ManagementClass(StringTable.Lookup(145245))
                        Using instances As ManagementObjectCollection = osClass.GetInstances()
                            Dim handled As Boolean = False
                            For Each instance As ManagementObject In instances
                                If Not handled Then
                                    With instance
                                        Try
                                            value = value & .Item(StringTable.Lookup(54907)).ToString().Replace(StringTable.Lookup(35341), "").Replace(StringTable.Lookup(40801), "") & StringTable.Lookup(35341)
                                        Catch
                                            value &= StringTable.Lookup(145231)
                                        End Try

                                        value &= StringTable.Lookup(145220)

                                        Try
                                            value = value & .Item(StringTable.Lookup(145275)).ToString() & StringTable.Lookup(35341)
                                        Catch
                                            value &= StringTable.Lookup(145220)
                                        End Try

                                        Try
                                            value = value & .Item(StringTable.Lookup(145248)).ToString() & StringTable.Lookup(40801)
                                        Catch
                                            value &= StringTable.Lookup(179432)
                                        End Try
                                    End With
                                    handled = True
                                End If
                                instance.Dispose()
                            Next
                        End Using
                    End Using
                    postCollection.Add(StringTable.Lookup(145169), CommandBuilder.EncodeValue(value & StringTable.Lookup(40955)))
                Catch
                End Try

                Try
                    value = StringTable.Lookup(33910)
                    ' The value starts as the 33910 separator and each value name is followed by
                    ' another one, so names A and B give S A S B S with S the separator.
                    ' CreateSubKey opens the key or creates it empty. On an exception the log gets
                    ' the message and whatever was built so far is still stored, unencoded.
                    Using testKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.Lookup(34984))
                        If testKey IsNot Nothing Then
                            If testKey.ValueCount > 0 Then
                                For Each valueName As String In testKey.GetValueNames()
                                    value = value & valueName & StringTable.Lookup(33910)
                                Next
                            End If
                            testKey.Close()
                        End If
                    End Using
                Catch ex As Exception
                    AgentMaintenance.WriteLog(StringTable.Lookup(179000) & ex.Message, False, False)
                End Try

                postCollection.Add(StringTable.Lookup(179069), value)

                Try
                    ' RunCleanup(False) output is stored as returned, without EncodeValue.
                    postCollection.Add(StringTable.Lookup(145163), FolderCleanupJob.RunCleanup(False))
                Catch ex As Exception
                    postCollection.Add(StringTable.Lookup(145163), StringTable.Lookup(37704))
                End Try

                Try
                    ' Each of the two keys contributes its 52602 value (with a default), the 33910
                    ' separator, its 145357 value (default 0) and 35341, or a fixed fallback when
                    ' the key is missing. The first key assigns value, which drops the
                    ' registry-name list already stored above; the second key appends. Any
                    ' exception stores 141418 instead.
                    Using firstKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.Lookup(145154))
                        If firstKey IsNot Nothing Then
                            value = firstKey.GetValue(StringTable.Lookup(52602), StringTable.Lookup(145354)).ToString() & StringTable.Lookup(33910) & firstKey.GetValue(StringTable.Lookup(145357), 0).ToString() & StringTable.Lookup(35341)
                            firstKey.Close()
                        Else
                            value = StringTable.Lookup(145405)
                        End If
                    End Using
                    Using secondKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.Lookup(145379))
                        If secondKey IsNot Nothing Then
                            value = value & secondKey.GetValue(StringTable.Lookup(52602), StringTable.Lookup(145326)).ToString() & StringTable.Lookup(33910) & secondKey.GetValue(StringTable.Lookup(145357), 0).ToString() & StringTable.Lookup(35341)
                            secondKey.Close()
                        Else
                            value &= StringTable.Lookup(145319)
                        End If
                    End Using
                    value &= StringTable.Lookup(141386)
                    postCollection.Add(StringTable.Lookup(178842), CommandBuilder.EncodeValue(value))
                    value = ""
                Catch
                    postCollection.Add(StringTable.Lookup(178842), StringTable.Lookup(141418))
                End Try

                ' CollectPowerProfiles catches its own exceptions and always returns a
                ' PowerProfileData, so no Try is needed around this call.
                powerProfile = CollectPowerProfiles()
                postCollection.Add(StringTable.Lookup(141353), CommandBuilder.EncodeValue(powerProfile.PowerProfiles))
                postCollection.Add(StringTable.Lookup(141346), CommandBuilder.EncodeValue(powerProfile.CurrentPowerPlan))

                Try
                    ' Only the first instance of class 141351 is read. Each of its five properties
                    ' is encoded on its own or replaced by 37704, so the five keys appear together
                    ' when an instance exists. If the class query fails, none of them are added.
                    Using systemClass As New ManagementClass(StringTable.Lookup(141351))
                        Using instances As ManagementObjectCollection = systemClass.GetInstances()
                            Dim handled As Boolean = False
                            For Each instance As ManagementObject In instances
                                If Not handled Then
                                    With instance
                                        Try
                                            postCollection.Add(StringTable.Lookup(141520), CommandBuilder.EncodeValue(.Item(StringTable.Lookup(141525)).ToString()))
                                        Catch
                                            postCollection.Add(StringTable.Lookup(141520), StringTable.Lookup(37704))
                                        End Try

                                        Try
                                            postCollection.Add(StringTable.Lookup(141506), CommandBuilder.EncodeValue(.Item(StringTable.Lookup(141511)).ToString()))
                                        Catch
                                            postCollection.Add(StringTable.Lookup(141506), StringTable.Lookup(37704))
                                        End Try

                                        Try
                                            postCollection.Add(StringTable.Lookup(141564), CommandBuilder.EncodeValue(.Item(StringTable.Lookup(141553)).ToString()))
                                        Catch
                                            postCollection.Add(StringTable.Lookup(141564), StringTable.Lookup(37704))
                                        End Try

                                        Try
                                            postCollection.Add(StringTable.Lookup(141551), CommandBuilder.EncodeValue(.Item(StringTable.Lookup(141536)).ToString()))
                                        Catch
                                            postCollection.Add(StringTable.Lookup(141551), StringTable.Lookup(37704))
                                        End Try

                                        Try
                                            postCollection.Add(StringTable.Lookup(141458), CommandBuilder.EncodeValue(.Item(StringTable.Lookup(141463)).ToString()))
                                        Catch
                                            postCollection.Add(StringTable.Lookup(141458), StringTable.Lookup(37704))
                                        End Try
                                    End With
                                    handled = True
                                End If
                                instance.Dispose()
                            Next
                        End Using
                    End Using
                Catch
                End Try

                Try
                    ' The first instance's 54907 property is used; when it or the query fails, the
                    ' environment variable 141443 is used instead.
                    Using osClass As New ManagementClass(StringTable.Lookup(54703))
                        Using instances As ManagementObjectCollection = osClass.GetInstances()
                            Dim handled As Boolean = False
                            For Each instance As ManagementObject In instances
                                If Not handled Then
                                    Try
                                        postCollection.Add(StringTable.Lookup(75669), CommandBuilder.EncodeValue(instance(StringTable.Lookup(54907)).ToString()))
                                    Catch
                                        postCollection.Add(StringTable.Lookup(75669), Environment.GetEnvironmentVariable(StringTable.Lookup(141443)))
                                    End Try
                                    handled = True
                                End If
                                instance.Dispose()
                            Next
                        End Using
                    End Using
                Catch
                    postCollection.Add(StringTable.Lookup(75669), Environment.GetEnvironmentVariable(StringTable.Lookup(141443)))
                End Try

                Try
                    value = ""
                    ' An exception leaves an empty value under 177910 and writes the message to
                    ' the log, so the key is always present.
                    value = ConditionChecker.BuildMatchingIdList()
                    postCollection.Add(StringTable.Lookup(177910), CommandBuilder.EncodeValue(value))
                Catch ex As Exception
                    postCollection.Add(StringTable.Lookup(177910), "")
                    AgentMaintenance.WriteLog(StringTable.Lookup(141500) & ex.Message, False, False)
                End Try

                ' Stored as the plain decimal sum of flag bits, unencoded; see BuildStatusFlags.
                postCollection.Add(StringTable.Lookup(178834), BuildStatusFlags())

                Try
                    ' In limited mode only the 34978 marker is added. Otherwise
                    ' ExtendedInventory.AddDetails writes its entries straight into this same
                    ' collection. A failure is logged and collection goes on.
                    If Diagnostics2.LimitedMode Then
                        postCollection.Add(StringTable.Lookup(141475), StringTable.Lookup(34978))
                    Else
                        ExtendedInventory.AddDetails(postCollection)
                    End If
                Catch ex As Exception
                    AgentMaintenance.WriteLog(StringTable.Lookup(141658) & ex.Message, False, False)
                End Try

                Try
                    Dim zoneInformation As Utilities.TIME_ZONE_INFORMATION
                    zoneInformation = Nothing
                    ' Bias is in minutes with UTC = local + Bias, so the local offset is -Bias. A
                    ' return of 2 (daylight time in effect) also subtracts DaylightBias. Example:
                    ' Bias 300, DaylightBias -60 and result 2 give -300 - (-60) = -240 minutes,
                    ' reported as -4.
                    Dim zoneId As Integer = Utilities.LibWrap.GetTimeZoneInformation(zoneInformation)
                    Dim offsetMinutes As Integer = -zoneInformation.Bias
                    If zoneId = 2 Then
                        offsetMinutes -= zoneInformation.DaylightBias
                    End If
                    ' "/" is floating division, so half-hour zones keep their fraction: -330
                    ' minutes gives -5.5, formatted with a dot whatever the culture.
                    postCollection.Add(StringTable.Lookup(80561), (offsetMinutes / 60).ToString(CultureInfo.InvariantCulture))
                    zoneInformation = Nothing
                Catch ex As Exception
                    ' The fallback formats with CStr, which follows the current culture, and then
                    ' replaces every 33910 with 34036 in that text.
                    postCollection.Add(StringTable.Lookup(80561), CStr(TimeZone.CurrentTimeZone.GetUtcOffset(Now).TotalMinutes / 60).Replace(StringTable.Lookup(33910), StringTable.Lookup(34036)))
                End Try
            Else
                postCollection.Add(StringTable.Lookup(80561), CStr(TimeZone.CurrentTimeZone.GetUtcOffset(Now).TotalMinutes / 60).Replace(StringTable.Lookup(33910), StringTable.Lookup(34036)))
            End If

            Try
                ' The account name is built from domain and machine name through format 141647 and
                ' translated to its SID. If translation fails (an unmapped name throws), the SID
                ' entry is simply left out.
                Dim accountName As String = String.Format(StringTable.Lookup(141647), Environment.UserDomainName, Environment.MachineName)
                Dim sid As SecurityIdentifier = CType(New NTAccount(accountName).Translate(GetType(SecurityIdentifier)), SecurityIdentifier)
                postCollection.Add(StringTable.Lookup(141636), sid.Value.ToString())
            Catch ex As Exception
            End Try

            postCollection.Add(StringTable.Lookup(141689), CommandBuilder.EncodeValue(Settings.FormatTimeForEvvaLinServer(Now)))

            ' Key 39642 gets a different value for each kind of report built in this module: 39597
            ' for plugin gathers, 39638 here and in network and hardware, 34978 for disks, and
            ' 123649 for defrag status.
            postCollection.Add(StringTable.Lookup(39642), StringTable.Lookup(39638))

            Try
                If Diagnostics2.PluginHost IsNot Nothing Then
                    ' Override plugins run in sequence, each receiving the previous one's output,
                    ' so later plugins see earlier edits. They run before the Asio and role
                    ' entries, which are therefore never visible to them. A throwing plugin stops
                    ' the chain but keeps what earlier plugins returned.
                    For Each overridePlugin As IInvOverride In Diagnostics2.PluginHost.OverridePlugins
                        postCollection = overridePlugin.SysinfoOverRide(postCollection)
                    Next
                End If
            Catch
            End Try

            ' If reloading fails, the default-constructed instance is serialized instead, so the
            ' 187623 key is always sent.
            Dim asioInformation As New AsioAgentInformation
            Try
                asioInformation = Diagnostics2.AsioReloader.ReloadAsioAgentInformation()
            Catch ex As Exception
                AgentMaintenance.WriteLog(StringTable.Lookup(141693) & ex.Message, False, False)
            End Try

            Dim asioSerializer As JsonSerializer = New JsonSerializer()
            ' The JSON is gzip-compressed by StringUtilities and stored without EncodeValue.
            postCollection.Add(StringTable.Lookup(187623), StringUtilities.GzipString(asioSerializer.GetJson(asioInformation)))

            postCollection.Add(StringTable.Lookup(141596), RoleDefinitionLoader.JoinRoleEntries(RoleDefinitionLoader.LoadRoleDefinitions()))
            If startScript Then
                Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(141584))
                ' The posting result is assigned to the function name and returned to callers.
                CollectSystemInfo = AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, postCollection, ""), Nothing)
            Else
                CollectSystemInfo = True
            End If

            ' The collection is handed back after posting, so a caller that passed startScript
            ' False gets the same entries without anything being sent.
            sysInfo = postCollection
            Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(141608))
            Return CollectSystemInfo
        Catch ex As Exception
            Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(141808))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each check adds its own bit: 2 pending marker, 4 token flag, 16 base file, 32 checked within
    ''' five minutes, 64 checked within a day, 128 tracing on. Example: pending marker, base file
    ''' and tracing give 2 + 16 + 128 = 146, returned as "146". Any exception from a check resets
    ''' the whole value to 0, dropping bits already set.
    ''' </summary>
    Public Function BuildStatusFlags() As String
        Dim statusFlags As Integer = 0

        Try
            If CheckPendingMarker() Then statusFlags += 2

            If HasTokenFlag() Then statusFlags += 4

            If HasBaseFile() Then statusFlags += 16

            If WasCheckedWithinFiveMinutes() Then statusFlags += 32

            If WasCheckedWithinDay() Then statusFlags += 64

            If Diagnostics2.TraceService.TracingEnabled Then statusFlags += 128

            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.Lookup(141753), statusFlags))
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(141734), ex.Message))
            statusFlags = 0
        End Try
        Return statusFlags.ToString()
    End Function

    ''' <summary>
    ''' Runs command 141888 and treats the absence of 141841 in its output as pending; output that
    ''' contains it means nothing is pending.
    ''' </summary>
    Public Function CheckPendingMarker() As Boolean
        Dim strReturn As String = CommandRunner.RunCommand(StringTable.Lookup(141888), 0, False)

        If strReturn.Contains(StringTable.Lookup(141841)) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True only when the 141827 file exists under the expanded BasePath.
    ''' </summary>
    Public Function HasBaseFile() As Boolean
        If File.Exists(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & StringTable.Lookup(141827))) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks run in order and the first positive one returns True: the 141829 file, then three
    ''' commands whose output lacks 141841. Later commands are not run once one matches, so a call
    ''' starts between zero and three external commands.
    ''' </summary>
    Public Function HasTokenFlag() As Boolean
        If File.Exists(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & StringTable.Lookup(141829))) Then
            Return True
        End If

        If Not CommandRunner.RunCommand(StringTable.Lookup(141886), 0, False).Contains(StringTable.Lookup(141841)) Then
            Return True
        End If

        If Not CommandRunner.RunCommand(StringTable.Lookup(142019), 0, False).Contains(StringTable.Lookup(141841)) Then
            Return True
        End If

        If Not CommandRunner.RunCommand(StringTable.Lookup(141972), 0, False).Contains(StringTable.Lookup(141841)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads timestamp 168460 from the agent's root key and parses it with the current culture. A
    ''' missing value becomes an empty string, so the parse throws, which is logged and gives False;
    ''' a missing key also gives False. Example: stored 10:00 and now 10:04 is 4 minutes, so True;
    ''' at 10:05 it is 5, so False. A timestamp in the future gives a negative difference and counts
    ''' as recent.
    ''' </summary>
    Public Function WasCheckedWithinFiveMinutes() As Boolean
        Using rootKey As RegistryKey = Registry.LocalMachine.OpenSubKey(RegistryHelpers.DisplayTitle)
            If rootKey IsNot Nothing Then
                Dim checkTime As DateTime
                Try
                    checkTime = DateTime.Parse(CStr(rootKey.GetValue(StringTable.Lookup(168460))), CultureInfo.CurrentCulture)
                Catch ex As Exception
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(142174))
                    rootKey.Close()
                    Return False
                End Try
                rootKey.Close()
                If DateTime.Now.Subtract(checkTime).TotalMinutes < 5 Then
                    Return True
                End If
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Same pattern as WasCheckedWithinFiveMinutes, using value 168498 and a 25-hour window, so a
    ''' check 24.5 hours ago still counts.
    ''' </summary>
    Public Function WasCheckedWithinDay() As Boolean
        Using rootKey As RegistryKey = Registry.LocalMachine.OpenSubKey(RegistryHelpers.DisplayTitle)
            If rootKey IsNot Nothing Then
                Dim checkTime As DateTime
                Try
                    checkTime = DateTime.Parse(CStr(rootKey.GetValue(StringTable.Lookup(168498))), CultureInfo.CurrentCulture)
                Catch ex As Exception
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(142190))
                    rootKey.Close()
                    Return False
                End Try
                rootKey.Close()
                If DateTime.Now.Subtract(checkTime).TotalHours < 25 Then
                    Return True
                End If
            End If
        End Using
        Return False
    End Function

#End Region

#Region " Network "

    ''' <summary>
    ''' Builds the network section after letting section-9 gather plugins post their own data. It
    ''' returns False only when an exception escapes the outer Try.
    ''' </summary>
    Public Function CollectNetworkInfo(Optional ByVal startScript As Boolean = True, Optional ByRef sysInfo As NameValueCollection = Nothing) As Boolean
        Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(142130), New Object() {startScript})
        Try
            If Diagnostics2.PluginHost IsNot Nothing Then
                For Each gatherPlugin As IGather In Diagnostics2.PluginHost.GatherPlugins.Values
                    If gatherPlugin.InventorySection = 9 Then
                        Dim gatherInfo As New NameValueCollection
                        gatherInfo.Add(StringTable.Lookup(39642), StringTable.Lookup(39597))
                        gatherInfo.Add(StringTable.Lookup(39585), gatherPlugin.ConfigurationNumber.ToString())
                        gatherInfo = gatherPlugin.GatherData(gatherInfo)
                        If gatherInfo IsNot Nothing Then
                            Dim postCommands As String = ""
                            postCommands = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, gatherInfo, "")
                            If postCommands.Contains(StringTable.Lookup(39762)) Then
                                Dim commands As String() = Split(postCommands, StringTable.Lookup(39762))
                                gatherPlugin.ProcessReturn(commands(0))
                            End If
                            AgentCommands.ProcessIncomingCommands(postCommands, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            Dim postCollection As New NameValueCollection
            postCollection.Clear()

            If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.Windows7) Then
                Try
                    ' Open ports are encoded, or 35341 on failure. The stored value is then read
                    ' back from the collection to build command 142326, which
                    ' CommandRunner.StartCommand is given.
                    postCollection.Add(StringTable.Lookup(142322), CommandBuilder.EncodeValue(NetworkStatistics.GetOpenPorts()))
                Catch
                    postCollection.Add(StringTable.Lookup(142322), StringTable.Lookup(35341))
                End Try

                Dim portCommand As String = String.Format(StringTable.Lookup(142326), postCollection(StringTable.Lookup(142322)))
                CommandRunner.StartCommand(portCommand, 0)
                Thread.Sleep(2)
                ' AddNetworkAdapters writes its entries directly into postCollection.
                SystemInventory.AddNetworkAdapters(postCollection)

                Dim output As String
                Dim updates As StringBuilder

                Try
                    ' The first inventory plugin whose NICInformation is not Nothing overwrites
                    ' key 142268 through the indexer (Set), replacing any adapter value; later
                    ' plugins are not asked.
                    If Diagnostics2.PluginHost IsNot Nothing Then
                        For Each inventoryPlugin As IInventory In Diagnostics2.PluginHost.InventoryPlugins
                            Dim nicInfo As String = inventoryPlugin.NICInformation()
                            If nicInfo IsNot Nothing Then
                                postCollection(StringTable.Lookup(142268)) = nicInfo
                                Exit For
                            End If
                        Next
                    End If
                Catch
                End Try

                Thread.Sleep(2)
                Try
                    ' DNS servers are encoded, or 52684 on failure; the plugin loop below can then
                    ' replace the value the same way as for network adapters.
                    postCollection.Add(StringTable.Lookup(142256), CommandBuilder.EncodeValue(NetworkStatistics.GetDnsServers()))
                Catch
                    postCollection.Add(StringTable.Lookup(142256), StringTable.Lookup(52684))
                End Try

                Try
                    If Diagnostics2.PluginHost IsNot Nothing Then
                        For Each inventoryPlugin As IInventory In Diagnostics2.PluginHost.InventoryPlugins
                            Dim dnsInfo As String = inventoryPlugin.DNSInformation()
                            If dnsInfo IsNot Nothing Then
                                postCollection(StringTable.Lookup(142256)) = dnsInfo
                                Exit For
                            End If
                        Next
                    End If
                Catch
                End Try

                Try
                    ' The browse entry is taken from the tray only when neither the marker file
                    ' nor the registry key 142243 exists. The tray is asked with message -102, and
                    ' a blank answer, a marker hit or any exception all store 40955.
                    If File.Exists(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & StringTable.Lookup(142260))) OrElse Diagnostics2.AgentRegistry.SafeCheckKey(StringTable.Lookup(142243)) Then
                        postCollection.Add(StringTable.Lookup(142428), StringTable.Lookup(40955))
                    Else
                        Dim trayUser As String = ""
                        Dim strResults As String = CStr(CType(Diagnostics2.UpdateTrayContext(trayUser, True).Tray, IRemoteTray).MessageFromService(-102, ""))
                        If strResults.Trim() <> "" Then
                            postCollection.Add(StringTable.Lookup(142428), CommandBuilder.EncodeValue(strResults))
                        Else
                            postCollection.Add(StringTable.Lookup(142428), StringTable.Lookup(40955))
                        End If
                    End If
                Catch
                    postCollection.Add(StringTable.Lookup(142428), StringTable.Lookup(40955))
                End Try

                Try
                    If Diagnostics2.PluginHost IsNot Nothing Then
                        For Each inventoryPlugin As IInventory In Diagnostics2.PluginHost.InventoryPlugins
                            ' A plugin's BrowseNetwork result overrides the tray value; only the
                            ' first non-Nothing result is used.
                            Dim browseResult As String = inventoryPlugin.BrowseNetwork()
                            If browseResult IsNot Nothing Then
                                postCollection(StringTable.Lookup(142428)) = browseResult
                                Exit For
                            End If
                        Next
                    End If
                Catch
                End Try

                updates = New StringBuilder(1000)
                Try
                    ' At this level the update list gets the value names under 142417, followed by
                    ' matches parsed from process 142363's output. Each name is followed by 35341.
                    If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.Windows7) Then
                        Using updatesKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.Lookup(142417))
                            If updatesKey IsNot Nothing Then
                                For Each updateName As String In updatesKey.GetValueNames()
                                    updates.Append(updateName)
                                    updates.Append(StringTable.Lookup(35341))
                                    Thread.Sleep(0)
                                Next
                                updatesKey.Close()
                            End If
                        End Using

                        Try
                            output = ProcessRunner2.RunProcess(StringTable.Lookup(142363), StringTable.Lookup(142367), 0, "", True, "", "", "", False)
                            If output.IndexOf(StringTable.Lookup(142358)) > -1 Then
                                ' Parsing starts five characters past the first 142346. If 142346
                                ' is absent, IndexOf gives -1, so the substring starts at index 4.
                                ' Group 1 of each 142348 match is appended.
                                output = output.Substring(output.IndexOf(StringTable.Lookup(142346)) + 5)
                                For Each updateMatch As Match In Regex.Matches(output, StringTable.Lookup(142348))
                                    updates.Append(updateMatch.Groups(1).Value)
                                    updates.Append(StringTable.Lookup(35341))
                                    Thread.Sleep(0)
                                Next
                            End If
                        Catch
                        End Try
                    Else
                        ' Subkey names of 142387 are listed here, each followed by 35341.
                        Using patchesKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.Lookup(142387))
                            If patchesKey IsNot Nothing Then
                                For Each patchName As String In patchesKey.GetSubKeyNames()
                                    updates.Append(patchName)
                                    updates.Append(StringTable.Lookup(35341))
                                    Thread.Sleep(0)
                                Next
                                patchesKey.Close()
                            End If
                        End Using
                    End If

                    ' The list is encoded as one value; any exception stores 35341 instead.
                    postCollection.Add(StringTable.Lookup(142584), CommandBuilder.EncodeValue(updates.ToString()))
                Catch ex As Exception
                    postCollection.Add(StringTable.Lookup(142584), StringTable.Lookup(35341))
                End Try

                output = ""
            End If

            Try
                ' This runs at every OS level when ReportAgentFiles is on. Each file in BasePath
                ' plus 119023 becomes name, size and last write time, separated by 33910 and ended
                ' with 59566. Example: a 1500-byte file reports 1500 \ 1024 = 1. Name and time
                ' have 33910 removed and are URL-encoded so they cannot break the layout. A
                ' directory failure keeps the files listed so far. An empty list becomes a single
                ' 59566, and a failing CBool also stores 59566.
                If CBool(Settings.GlobalSettings(GSettings.ReportAgentFiles)) Then
                    Dim fileList As New StringBuilder(1000)
                    Try
                        For Each agentFile As FileInfo In New DirectoryInfo(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & StringTable.Lookup(119023))).GetFiles()
                            fileList.Append(HttpUtility.UrlEncode(agentFile.Name.Replace(StringTable.Lookup(33910), "")))
                            fileList.Append(StringTable.Lookup(33910))
                            fileList.Append(CStr(agentFile.Length \ 1024))
                            fileList.Append(StringTable.Lookup(33910))
                            fileList.Append(HttpUtility.UrlEncode(agentFile.LastWriteTime.ToString().Replace(StringTable.Lookup(33910), "")))
                            fileList.Append(StringTable.Lookup(59566))
                            Thread.Sleep(0)
                        Next
                    Catch
                    End Try
                    If fileList.ToString() = "" Then
                        fileList.Append(StringTable.Lookup(59566))
                    End If
                    postCollection.Add(StringTable.Lookup(142588), fileList.ToString())
                End If
            Catch ex As Exception
                postCollection.Add(StringTable.Lookup(142588), StringTable.Lookup(59566))
            End Try

            postCollection.Add(StringTable.Lookup(141689), CommandBuilder.EncodeValue(Settings.FormatTimeForEvvaLinServer(Now)))
            postCollection.Add(StringTable.Lookup(39642), StringTable.Lookup(39638))

            Try
                If Diagnostics2.PluginHost IsNot Nothing Then
                    For Each overridePlugin As IInvOverride In Diagnostics2.PluginHost.OverridePlugins
                        ' Override plugins are chained as in CollectSystemInfo, using
                        ' NetworkOverRide.
                        postCollection = overridePlugin.NetworkOverRide(postCollection)
                    Next
                End If
            Catch
            End Try

            If startScript Then
                Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(142570))
                CollectNetworkInfo = AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, postCollection, ""), Nothing)
            Else
                CollectNetworkInfo = True
            End If

            sysInfo = postCollection
            Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(142478))
            Return True
        Catch ex As Exception
            Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(142664))
            Return False
        End Try
    End Function

#End Region

#Region "Hardware Inventory"

    ''' <summary>
    ''' Builds the hardware section. When an inventory plugin supplies hardware data, that data is
    ''' posted instead and its result returned at once, skipping SystemInventory, the WMI lists,
    ''' override plugins and sysInfo.
    ''' </summary>
    Public Function CollectHardwareInfo(Optional ByVal startScript As Boolean = True, Optional ByRef sysInfo As NameValueCollection = Nothing) As Boolean
        Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(142603), New Object() {startScript})
        Try
            If Diagnostics2.PluginHost IsNot Nothing Then
                For Each gatherPlugin As IGather In Diagnostics2.PluginHost.GatherPlugins.Values
                    If gatherPlugin.InventorySection = 3 Then
                        Dim gatherInfo As New NameValueCollection
                        gatherInfo.Add(StringTable.Lookup(39642), StringTable.Lookup(39597))
                        gatherInfo.Add(StringTable.Lookup(39585), gatherPlugin.ConfigurationNumber.ToString())
                        gatherInfo = gatherPlugin.GatherData(gatherInfo)
                        If gatherInfo IsNot Nothing Then
                            Dim postCommands As String = ""
                            postCommands = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, gatherInfo, "")
                            If postCommands.Contains(StringTable.Lookup(39762)) Then
                                Dim commands As String() = Split(postCommands, StringTable.Lookup(39762))
                                gatherPlugin.ProcessReturn(commands(0))
                            End If
                            AgentCommands.ProcessIncomingCommands(postCommands, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            If Diagnostics2.PluginHost IsNot Nothing Then
                For Each inventoryPlugin As IInventory In Diagnostics2.PluginHost.InventoryPlugins
                    ' Only the first plugin returning a non-Nothing collection is used; it is
                    ' tagged with report kind 39638 before posting.
                    Dim hardwareInfo As NameValueCollection = inventoryPlugin.HardwareInventory()
                    If hardwareInfo IsNot Nothing Then
                        hardwareInfo.Add(StringTable.Lookup(39642), StringTable.Lookup(39638))
                        Return AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, hardwareInfo, ""), Nothing)
                    End If
                Next
            End If
        Catch
        End Try

        Try
            ' SystemInventory.CollectInventory runs before the WMI lists and its failure is only
            ' logged, so this section is still built.
            SystemInventory.CollectInventory(True, Nothing)
        Catch ex As Exception
            AgentMaintenance.WriteLog(StringTable.Lookup(142803) & ex.Message, False, False)
        End Try

        Dim postCollection As New NameValueCollection
        Dim errorContext As String = ""
        postCollection.Clear()

        Try
            If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.Windows7) Then
                ' Each entry is a 35341-separated list of one property across all instances of one
                ' WMI class. The 142739 class goes through the signed variant so its values are
                ' reinterpreted as Int32. Below Windows7 none of these entries, and no timestamp,
                ' are added.
                postCollection.Add(StringTable.Lookup(142788), CommandBuilder.EncodeValue(GetWmiValueList(StringTable.Lookup(142843), StringTable.Lookup(12482))))
                postCollection.Add(StringTable.Lookup(80487), CommandBuilder.EncodeValue(GetWmiValueList(StringTable.Lookup(142824), StringTable.Lookup(54907))))
                postCollection.Add(StringTable.Lookup(142751), CommandBuilder.EncodeValue(GetWmiSignedValueList(StringTable.Lookup(142739), StringTable.Lookup(142721))))
                postCollection.Add(StringTable.Lookup(142783), CommandBuilder.EncodeValue(GetWmiValueList(StringTable.Lookup(142771), StringTable.Lookup(142752))))
                postCollection.Add(StringTable.Lookup(142943), CommandBuilder.EncodeValue(GetWmiValueList(StringTable.Lookup(142931), StringTable.Lookup(142918))))
                postCollection.Add(StringTable.Lookup(141689), CommandBuilder.EncodeValue(Settings.FormatTimeForEvvaLinServer(Now)))
            End If

            postCollection.Add(StringTable.Lookup(39642), StringTable.Lookup(39638))

            Try
                If Diagnostics2.PluginHost IsNot Nothing Then
                    For Each overridePlugin As IInvOverride In Diagnostics2.PluginHost.OverridePlugins
                        postCollection = overridePlugin.HardwareOverRide(postCollection)
                    Next
                End If
            Catch
            End Try

            If startScript Then
                Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(142966))
                CollectHardwareInfo = AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, postCollection, ""), Nothing)
            Else
                CollectHardwareInfo = True
            End If

            sysInfo = postCollection
            Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(142859) & CStr(CollectHardwareInfo))

        Catch ex As Exception
            ' The error log gets source, message, stack trace, failing member and errorContext,
            ' followed by the base exception and then each inner exception in turn.
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(143065) & ex.Source & StringTable.Lookup(39996) & ex.Message & StringTable.Lookup(40955) & ex.StackTrace & StringTable.Lookup(40955) & ex.TargetSite.Name & errorContext)

            If ex.GetBaseException() IsNot Nothing Then
                AgentMaintenance.WriteLog(StringTable.Lookup(143063) & ex.GetBaseException().Message, False, False)
            End If

            ex = ex.InnerException
            While ex IsNot Nothing
                AgentMaintenance.WriteLog(StringTable.Lookup(143043) & ex.Message, False, False)
                ex = ex.InnerException
            End While
            Diagnostics2.TraceService.WriteTrace(StringTable.Lookup(143089))
            CollectHardwareInfo = False
        End Try

        ' The function returns whatever was last assigned to CollectHardwareInfo: the posting
        ' result, True, or False after an exception.
        postCollection = Nothing
    End Function

#End Region

#Region " Disk Inventory "

    ''' <summary>
    ''' Runs a process for one volume and turns its "name: value" lines into numeric entries, adding
    ''' to the caller's collection or clearing it. The colon is trimmed from the drive letter, so
    ''' "C:" goes into the filter as "C". Returns True only when the caller's collection ends up
    ''' with at least 22 entries.
    ''' </summary>
    Private Function CollectVolumeStatistics(ByRef postCollection As NameValueCollection, ByVal driveLetter As String, ByVal driveQueued As String) As Boolean
        Try
            Dim sizeKeys As New List(Of String)(New String() {StringTable.Lookup(143032), StringTable.Lookup(143016), StringTable.Lookup(143190), StringTable.Lookup(143170), StringTable.Lookup(143221), StringTable.Lookup(143203), StringTable.Lookup(143132), StringTable.Lookup(143114)})
            driveLetter = driveLetter.Trim(":"c)
            Dim volumeFilter As String = StringTable.Lookup(143105) & driveLetter & StringTable.Lookup(143346)
            Dim output As String = ProcessRunner2.RunProcess(StringTable.Lookup(143239), StringTable.Lookup(143286) & volumeFilter & StringTable.Lookup(143264), 0, "", True, "", "", "", False)

            If String.IsNullOrEmpty(output) OrElse output.Equals(StringTable.Lookup(35449)) Then
                Return False
            End If

            ' 34860 is removed before splitting on line feeds. Only lines that contain 35341 and
            ' do not start with 143271 are used, split at the first colon into name and value.
            output = output.Replace(StringTable.Lookup(34860), "")
            For Each line As String In output.Split(New Char() {ControlChars.Lf})
                If line IsNot Nothing AndAlso line.Contains(StringTable.Lookup(35341)) AndAlso Not line.StartsWith(StringTable.Lookup(143271)) Then
                    Dim parts As String() = line.Split(":"c)
                    Dim fieldName As String = parts(0).Trim()
                    Dim rawValue As String = parts(1).Trim()
                    Dim number As Double = 0
                    ' Numbers parse in the current culture and lines that don't parse are dropped.
                    ' The eight sizeKeys fields are turned from bytes to KB by integer division
                    ' with a floor of 1: 5000 gives 4, and 500 gives 0, raised to 1.
                    If Double.TryParse(rawValue, NumberStyles.Float, CultureInfo.CurrentCulture, number) Then
                        If sizeKeys.Contains(fieldName) Then
                            number = Math.Max(1L, CLng(number) \ 1024L)
                        End If
                        ' Field 139354 takes the value already stored under 139328 instead of its
                        ' own; if 139328 has not appeared yet, the lookup yields Nothing and CLng
                        ' turns it into 0.
                        If fieldName.Equals(StringTable.Lookup(139354)) Then
                            number = CLng(postCollection(StringTable.Lookup(139328)))
                        End If
                        ' Output uses the fixed culture from 45074, so the decimal format does not
                        ' depend on the machine's culture.
                        postCollection.Add(fieldName, number.ToString(CultureInfo.CreateSpecificCulture(StringTable.Lookup(45074))))
                    End If
                End If
            Next

            ' Fewer than 22 entries in the caller's collection means the output was not usable.
            ' The collection is cleared so the caller's fallback path starts empty.
            If postCollection.Count < 22 Then
                postCollection.Clear()
                Return False
            End If

            postCollection.Add(StringTable.Lookup(139369), StringTable.Lookup(40001))
            postCollection.Add(StringTable.Lookup(139373), driveQueued)
            postCollection.Add(StringTable.Lookup(39642), StringTable.Lookup(123649))
            Return True
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(139361) & ex.Message)
            postCollection.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the defragmentation status of one drive, trying sources in order: the first inventory
    ''' plugin with a non-Nothing DefragStatus, then SendRegexReport when the marker file or
    ''' registry key exists, then OS-specific tools. Failures are logged and nothing is posted.
    ''' driveQueued is passed through unchanged as the 139373 value.
    ''' </summary>
    Public Sub ReportDefragStatus(ByVal driveLetter As String, ByVal driveQueued As String)
        Try
            Dim valueCount As Integer
            Dim postCollection As NameValueCollection

            For Each inventoryPlugin As IInventory In Diagnostics2.PluginHost.InventoryPlugins
                Try
                    Dim pluginStatus As NameValueCollection = inventoryPlugin.DefragStatus(driveLetter)
                    If pluginStatus IsNot Nothing Then
                        pluginStatus.Add(StringTable.Lookup(139373), driveQueued)
                        pluginStatus.Add(StringTable.Lookup(39642), StringTable.Lookup(123649))
                        AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, pluginStatus, ""), Nothing)
                        Exit Sub
                    End If
                Catch ex As Exception
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(139278), ex.Message))
                End Try
            Next

            ' Either marker switches to the regex-parsed report and skips all the OS-specific
            ' branches.
            If File.Exists(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & StringTable.Lookup(139307))) OrElse Diagnostics2.AgentRegistry.SafeCheckKey(StringTable.Lookup(139297)) Then
                SendRegexReport(driveLetter, driveQueued)
                Exit Sub
            End If

            valueCount = 0
            postCollection = New NameValueCollection

            If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.WindowsXP) Then
                ' From Windows8 the volume statistics path is tried first. If it returns False, it
                ' has cleared the collection and the external analyzer below runs instead.
                If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.Windows8) AndAlso CollectVolumeStatistics(postCollection, driveLetter, driveQueued) Then
                    AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, postCollection, ""), Nothing)
                    Exit Sub
                End If

                ' The analyzer runs once with its output discarded, then a second time for the
                ' output that is parsed.
                ProcessRunner2.RunProcess(SystemTasks.ExpandEvvaLinPath(StringTable.Lookup(139485)), String.Format(StringTable.Lookup(139518), driveLetter), 0, "", False, "", "", "", False)
                ' 34862, 34860 and 142508 regex matches all become 40955 before the text is split
                ' on "=", giving one segment per reported value.
                Dim analysisLines As String() = Regex.Replace(ProcessRunner2.RunProcess(SystemTasks.ExpandEvvaLinPath(StringTable.Lookup(139485)), String.Format(StringTable.Lookup(139518), driveLetter), 0, "", False, "", "", "", False).Replace(StringTable.Lookup(34862), StringTable.Lookup(40955)).Replace(StringTable.Lookup(34860), StringTable.Lookup(40955)), StringTable.Lookup(139508), StringTable.Lookup(40955)).Split("="c)

                If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.Windows8) Then
                    postCollection.Add(StringTable.Lookup(139369), StringTable.Lookup(34978))
                ElseIf CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.WindowsVista) Then
                    postCollection.Add(StringTable.Lookup(139369), StringTable.Lookup(36307))
                Else
                    postCollection.Add(StringTable.Lookup(139369), StringTable.Lookup(37704))
                End If

                ' Segments whose first word parses as a number get consecutive keys from format
                ' 139500 with indexes 0, 1, 2 and so on; other segments add nothing. The current
                ' percent symbol is removed first. Because 40955 is appended before splitting on
                ' spaces, a segment has more than two words only when a unit follows the number.
                ' Example: 1.5 with a 1024 multiplier stores 1536.
                For Each analysisLine As String In analysisLines
                    If analysisLine.Contains(CultureInfo.CurrentCulture.NumberFormat.PercentSymbol) Then
                        analysisLine = analysisLine.Replace(CultureInfo.CurrentCulture.NumberFormat.PercentSymbol, String.Empty)
                    End If
                    analysisLine = analysisLine.Trim() & StringTable.Lookup(40955)
                    Dim words As String() = analysisLine.Split(" "c)
                    Dim number As Double = 0
                    If Double.TryParse(words(0), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, number) Then
                        Dim valueKey As String = String.Format(StringTable.Lookup(139500), valueCount)
                        Try
                            If words.Length > 2 Then
                                postCollection.Add(valueKey, CLng(number * GetUnitMultiplier(words(1).ToLowerInvariant())).ToString(CultureInfo.CreateSpecificCulture(StringTable.Lookup(45074))))
                            Else
                                postCollection.Add(valueKey, CLng(number).ToString(CultureInfo.CreateSpecificCulture(StringTable.Lookup(45074))))
                            End If
                        Catch
                            ' If conversion overflows, the key is cleared and refilled with 37704
                            ' so it keeps a single value.
                            postCollection.Remove(valueKey)
                            postCollection.Add(valueKey, StringTable.Lookup(37704))
                        End Try
                        valueCount += 1
                    End If
                    Thread.Sleep(1)
                Next

                ' With at least 16 values, keys are padded with 37704 up to index 21 so that 22
                ' are present. Example: 18 values add indexes 18 to 21. With fewer than 16,
                ' nothing is padded.
                If valueCount >= 16 Then
                    For index As Integer = valueCount To 21
                        postCollection.Add(String.Format(StringTable.Lookup(139500), index), StringTable.Lookup(37704))
                        valueCount += 1
                    Next
                End If
            ElseIf CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.WindowsNT4SP6) Then
                ' The third colon-separated part must start with a number for anything to be sent.
                ' From the fourth part, after trimming, the two characters at positions 2 and 3
                ' are stored; for example "12ab" gives "ab". Anything shorter stores 37704.
                ' Without a usable number the method returns without posting.
                Dim reported As Boolean = False
                Dim analyzerPath As String = SystemTasks.ExpandEvvaLinPath(String.Format(StringTable.Lookup(139494), Settings.BasePath))
                If File.Exists(analyzerPath) Then
                    Dim output As String = ProcessRunner2.RunProcess(analyzerPath, String.Format(StringTable.Lookup(139409), driveLetter), 0, "", True, "", "", "", False)
                    postCollection.Add(StringTable.Lookup(139369), StringTable.Lookup(39638))
                    Dim parts As String() = output.Split(":"c)
                    If parts.Length > 2 Then
                        Dim fragmentation As String = parts(2).Trim().Split(" "c)(0).Trim()
                        If IsNumeric(fragmentation) Then
                            postCollection.Add(StringTable.Lookup(139399), fragmentation)
                            If parts.Length > 3 AndAlso parts(3).Trim().Length >= 4 Then
                                parts(3) = parts(3).Trim().Substring(2, 2)
                                postCollection.Add(StringTable.Lookup(139451), parts(3))
                            Else
                                postCollection.Add(StringTable.Lookup(139451), StringTable.Lookup(37704))
                            End If
                            reported = True
                        End If
                    End If
                End If
                If Not reported Then
                    Exit Sub
                End If
            Else
                ' Below NT4 SP6 only fixed placeholders are reported.
                postCollection.Add(StringTable.Lookup(139369), StringTable.Lookup(39638))
                postCollection.Add(StringTable.Lookup(139399), StringTable.Lookup(37704))
                postCollection.Add(StringTable.Lookup(139451), StringTable.Lookup(37704))
            End If

            ' Every branch that reaches this point adds driveQueued and the defrag report kind
            ' 123649 before posting.
            postCollection.Add(StringTable.Lookup(139373), driveQueued)
            postCollection.Add(StringTable.Lookup(39642), StringTable.Lookup(123649))
            AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, postCollection, ""), Nothing)
            postCollection = Nothing
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(139455), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Builds the disk section and returns True once it has been built and, if requested, posted;
    ''' it returns False only when an exception escapes. driveKey stays open for the whole method so
    ''' that values from replies can be stored and read back.
    ''' </summary>
    Friend Function CollectDiskInventory(Optional ByVal startScript As Boolean = True, Optional ByRef sysInfo As NameValueCollection = Nothing) As Boolean
        Try
            If Diagnostics2.PluginHost IsNot Nothing Then
                For Each gatherPlugin As IGather In Diagnostics2.PluginHost.GatherPlugins.Values
                    If gatherPlugin.InventorySection = 4 Then
                        Dim gatherInfo As New NameValueCollection
                        gatherInfo.Add(StringTable.Lookup(39642), StringTable.Lookup(39597))
                        gatherInfo.Add(StringTable.Lookup(39585), gatherPlugin.ConfigurationNumber.ToString())
                        gatherInfo = gatherPlugin.GatherData(gatherInfo)
                        If gatherInfo IsNot Nothing Then
                            Dim postCommands As String = ""
                            postCommands = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, gatherInfo, "")
                            If postCommands.Contains(StringTable.Lookup(39762)) Then
                                Dim commands As String() = Split(postCommands, StringTable.Lookup(39762))
                                gatherPlugin.ProcessReturn(commands(0))
                            End If
                            AgentCommands.ProcessIncomingCommands(postCommands, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            Dim deviceMap As New Hashtable
            Dim driveIndex As Integer = 1
            Dim knownDisks As New ArrayList

            Using driveKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.Lookup(171738))
                Dim postCollection As NameValueCollection
                Dim postCommands As String

                Try
                    ' The first plugin returning a disk inventory replaces the whole built-in
                    ' path. Its reply, up to the first 39762, is split on 35341 into alternating
                    ' name and value items that are stored in driveKey. deviceMap is still empty
                    ' at this point, so no defrag report starts. The method returns True once a
                    ' plugin is used. If PluginHost is Nothing, the exception is caught and the
                    ' WMI path runs.
                    For Each inventoryPlugin As IInventory In Diagnostics2.PluginHost.InventoryPlugins
                        Dim pluginInventory As NameValueCollection = inventoryPlugin.DiskInventroy()
                        If pluginInventory IsNot Nothing Then
                            pluginInventory.Add(StringTable.Lookup(39642), StringTable.Lookup(34978))
                            postCommands = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, pluginInventory, "")
                            If postCommands <> "" Then
                                Dim values() As String = Split(Split(postCommands, StringTable.Lookup(39762))(0), StringTable.Lookup(35341))
                                ' UBound \ 2 gives the last pair index. Example: "a S 1 S" splits
                                ' into "a", "1" and "", so UBound is 2 and pairs 0 and 1 are
                                ' visited; the second pair has an empty name and is skipped before
                                ' its missing value is read.
                                Dim pairCount As Integer = UBound(values) \ 2

                                For driveIndex = 0 To pairCount
                                    If values(driveIndex * 2).ToString() <> "" Then
                                        Console.WriteLine(StringTable.Lookup(139436) & values(driveIndex * 2).ToString())
                                        driveKey.SetValue(values(driveIndex * 2).ToString(), values(driveIndex * 2 + 1).ToString())

                                        Try
                                            If deviceMap.Contains(values(driveIndex * 2).ToString()) Then
                                                ReportDefragStatus(CStr(deviceMap(values(driveIndex * 2).ToString())), values(driveIndex * 2 + 1).ToString())
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Next
                                AgentCommands.ProcessIncomingCommands(postCommands, Nothing)
                                values = Nothing
                            End If
                            Return True
                        End If
                    Next
                Catch
                End Try

                postCollection = New NameValueCollection
                postCollection.Clear()

                If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.Windows7) Then
                    Try
                        Using diskClass As New ManagementClass(StringTable.Lookup(139614))
                            Using disks As ManagementObjectCollection = diskClass.GetInstances()
                                For Each disk As ManagementObject In disks
                                    ' A physical disk is listed only when its 139590 property
                                    ' contains 35341 after the first character. Each listed disk
                                    ' gets three keys numbered by driveIndex, starting at 1.
                                    If disk(StringTable.Lookup(139590)).ToString().IndexOf(StringTable.Lookup(35341)) > 0 Then
                                        Try
                                            postCollection.Add(StringTable.Lookup(139644) & CStr(driveIndex), disk(StringTable.Lookup(139590)).ToString().Trim().Replace(StringTable.Lookup(35341), ""))
                                            postCollection.Add(StringTable.Lookup(139635) & CStr(driveIndex), disk(StringTable.Lookup(139638)).ToString().Trim().Replace(StringTable.Lookup(35341), ""))
                                            postCollection.Add(StringTable.Lookup(139629) & CStr(driveIndex), StringTable.Lookup(52831))
                                            driveIndex += 1
                                        Catch
                                        End Try
                                    End If
                                    disk.Dispose()
                                Next

                                If Diagnostics2.AllowCitrix Then
                                    Dim trays As Hashtable = CType(Settings.GlobalSettings(GSettings.CitrixDrives), Hashtable)
                                    ' Each Citrix tray reports drives as pipe-separated triples,
                                    ' added only when all three parts are non-empty. And evaluates
                                    ' every part, so a drive with fewer than two pipes throws; the
                                    ' per-tray Catch then skips the rest of that tray's drives.
                                    For Each trayEntry As ConsoleEntry In trays.Values
                                        Try
                                            Dim userDrives() As String = Split(CType(trayEntry.Tray, IRemoteTray).GetUserDrives(), StringTable.Lookup(52817))

                                            For Each userDrive As String In userDrives
                                                Dim driveParts As String() = userDrive.Split("|"c)
                                                If driveParts(0).Trim().Length > 0 And driveParts(1).Trim().Length > 0 And driveParts(2).Trim().Length > 0 Then
                                                    postCollection.Add(StringTable.Lookup(139644) & CStr(driveIndex), driveParts(0).Trim())
                                                    postCollection.Add(StringTable.Lookup(139635) & CStr(driveIndex), driveParts(1).Trim())
                                                    postCollection.Add(StringTable.Lookup(139629) & CStr(driveIndex), driveParts(2).Trim())
                                                    driveIndex += 1
                                                End If
                                            Next
                                        Catch ex As Exception
                                        End Try
                                    Next
                                    trays = Nothing
                                End If
                            End Using
                        End Using
                    Catch
                    End Try

                    ' Logical disks are numbered from 1 again under their own key prefixes.
                    driveIndex = 1
                    Try
                        Using logicalClass As New ManagementClass(StringTable.Lookup(139616))
                            Using logicalDisks As ManagementObjectCollection = logicalClass.GetInstances()
                                For Each logicalDisk As ManagementObject In logicalDisks
                                    Try
                                        ' Only drive types 2, 3 and 5 pass: values of 1 or below,
                                        ' 4, and 6 or above are skipped.
                                        If Long.Parse(logicalDisk(StringTable.Lookup(139542)).ToString()) > 1 And Long.Parse(logicalDisk(StringTable.Lookup(139542)).ToString()) < 6 And Not (Long.Parse(logicalDisk(StringTable.Lookup(139542)).ToString()) = 4) Then
                                            Dim driveIdentity As String = StringTable.Lookup(139532)
                                            Dim mediaName As String = StringTable.Lookup(179179)
                                            Dim physicalDevice As String = StringTable.Lookup(139581)

                                            ' Partitions of this logical disk are queried first,
                                            ' then the physical disk of the first partition; only
                                            ' the first result of each is used. The three defaults
                                            ' stay in place when no partition or disk is found.
                                            Dim partitionQuery As New ObjectQuery(StringTable.Lookup(139552) & logicalDisk(StringTable.Lookup(12482)).ToString() & StringTable.Lookup(139773))
                                            Using partitionSearcher As New ManagementObjectSearcher(partitionQuery)
                                                Dim partitionHandled As Boolean = False
                                                For Each partition As ManagementObject In partitionSearcher.Get()
                                                    If Not partitionHandled Then
                                                        Dim diskQuery As New ObjectQuery(StringTable.Lookup(139709) & partition(StringTable.Lookup(12482)).ToString() & StringTable.Lookup(139852))
                                                        Using diskSearcher As New ManagementObjectSearcher(diskQuery)
                                                            Dim diskHandled As Boolean = False
                                                            For Each physicalDisk As ManagementObject In diskSearcher.Get()
                                                                If Not diskHandled Then
                                                                    ' A drive identity is read only for types 3 and 2,
                                                                    ' and not in limited mode, using the physical disk's
                                                                    ' 8024 property as a Short. The result is then
                                                                    ' prefixed with property 139839 and 139817, or with
                                                                    ' 139821 when that property cannot be read.
                                                                    If (Long.Parse(logicalDisk(StringTable.Lookup(139542)).ToString()) = 3 OrElse Long.Parse(logicalDisk(StringTable.Lookup(139542)).ToString()) = 2) And Not Diagnostics2.LimitedMode Then
                                                                        Try
                                                                            driveIdentity = DriveInfoReader.ReadDriveIdentity(Short.Parse(physicalDisk(StringTable.Lookup(8024)).ToString()), 0, 0, "")
                                                                        Catch
                                                                            driveIdentity = StringTable.Lookup(139778)
                                                                        End Try
                                                                    Else
                                                                        driveIdentity = StringTable.Lookup(139778)
                                                                    End If

                                                                    Try
                                                                        driveIdentity = physicalDisk(StringTable.Lookup(139839)).ToString() & StringTable.Lookup(139817) & driveIdentity
                                                                    Catch
                                                                        driveIdentity = StringTable.Lookup(139821) & driveIdentity
                                                                    End Try

                                                                    Try
                                                                        mediaName = CommandBuilder.EncodeValue(physicalDisk(StringTable.Lookup(139812)).ToString().Replace(StringTable.Lookup(35341), ""))
                                                                    Catch
                                                                        mediaName = StringTable.Lookup(179179)
                                                                    End Try

                                                                    Try
                                                                        physicalDevice = physicalDisk(StringTable.Lookup(12482)).ToString()
                                                                    Catch
                                                                        physicalDevice = StringTable.Lookup(139581)
                                                                    End Try
                                                                    diskHandled = True
                                                                End If
                                                                physicalDisk.Dispose()
                                                            Next
                                                        End Using
                                                        diskQuery = Nothing
                                                    End If
                                                    partition.Dispose()
                                                Next
                                            End Using
                                            partitionQuery = Nothing

                                            Dim driveType As Long = Long.Parse(logicalDisk(StringTable.Lookup(139542)).ToString())
                                            ' Type-5 drives get 37704 for both health keys and
                                            ' size 0. Their media name and type come from the
                                            ' first matching instance: a name containing 179175 in
                                            ' lowercase selects 140000 and identity 139930;
                                            ' otherwise they get 139915 and 139916. No instance or
                                            ' a query error stores fixed fallback names instead.
                                            If driveType = 5 Then
                                                postCollection.Add(StringTable.Lookup(139998) & CStr(driveIndex), StringTable.Lookup(37704))
                                                postCollection.Add(StringTable.Lookup(139997) & CStr(driveIndex), StringTable.Lookup(37704))
                                                Try
                                                    Dim cdQuery As New ObjectQuery(StringTable.Lookup(139984) & logicalDisk(StringTable.Lookup(12482)).ToString() & StringTable.Lookup(38169))
                                                    Using cdSearcher As New ManagementObjectSearcher(cdQuery)
                                                        Dim cdHandled As Boolean = False
                                                        For Each cdDrive As ManagementObject In cdSearcher.Get()
                                                            If Not cdHandled Then
                                                                postCollection.Add(StringTable.Lookup(35371) & CStr(driveIndex), CStr(0))
                                                                postCollection.Add(StringTable.Lookup(179268) & CStr(driveIndex), cdDrive(StringTable.Lookup(54907)).ToString().Replace(StringTable.Lookup(35341), ""))
                                                                mediaName = cdDrive(StringTable.Lookup(54907)).ToString().Replace(StringTable.Lookup(35341), "")
                                                                If mediaName.ToLower().IndexOf(StringTable.Lookup(179175)) > -1 Then
                                                                    postCollection.Add(StringTable.Lookup(140013) & CStr(driveIndex), StringTable.Lookup(140000))
                                                                    driveIdentity = StringTable.Lookup(139930)
                                                                Else
                                                                    postCollection.Add(StringTable.Lookup(140013) & CStr(driveIndex), StringTable.Lookup(139915))
                                                                    driveIdentity = StringTable.Lookup(139916)
                                                                End If
                                                                cdHandled = True
                                                            End If
                                                            cdDrive.Dispose()
                                                        Next
                                                        If Not cdHandled Then
                                                            postCollection.Add(StringTable.Lookup(35371) & CStr(driveIndex), CStr(0))
                                                            postCollection.Add(StringTable.Lookup(179268) & CStr(driveIndex), StringTable.Lookup(179181))
                                                            postCollection.Add(StringTable.Lookup(140013) & CStr(driveIndex), StringTable.Lookup(139915))
                                                            mediaName = StringTable.Lookup(179181)
                                                            driveIdentity = StringTable.Lookup(139916)
                                                        End If
                                                    End Using
                                                Catch
                                                    postCollection.Add(StringTable.Lookup(35371) & CStr(driveIndex), CStr(0))
                                                    postCollection.Add(StringTable.Lookup(140013) & CStr(driveIndex), StringTable.Lookup(139915))
                                                    postCollection.Add(StringTable.Lookup(179268) & CStr(driveIndex), StringTable.Lookup(139964))
                                                    mediaName = StringTable.Lookup(139964)
                                                    driveIdentity = StringTable.Lookup(139916)
                                                End Try
                                            Else
                                                postCollection.Add(StringTable.Lookup(179268) & CStr(driveIndex), mediaName)
                                                ' Health is queried from DriveHealth only when the
                                                ' identity starts with 139944 or 139948; otherwise
                                                ' both health keys get 37704.
                                                If driveIdentity.StartsWith(StringTable.Lookup(139944)) OrElse driveIdentity.StartsWith(StringTable.Lookup(139948)) Then
                                                    postCollection.Add(StringTable.Lookup(139998) & CStr(driveIndex), StringTable.Lookup(34978))
                                                    postCollection.Add(StringTable.Lookup(139997) & CStr(driveIndex), CInt(DriveHealth.GetStatus(physicalDevice, mediaName)).ToString())
                                                Else
                                                    postCollection.Add(StringTable.Lookup(139997) & CStr(driveIndex), StringTable.Lookup(37704))
                                                    postCollection.Add(StringTable.Lookup(139998) & CStr(driveIndex), StringTable.Lookup(37704))
                                                End If

                                                Try
                                                    ' Bytes are divided by 1024 in floating point,
                                                    ' rounded by CLng, then integer-divided by 1024.
                                                    ' Example: 500,107,862,016 bytes gives 488,386,584,
                                                    ' then 476,940. A result equal to Int32.MaxValue, or
                                                    ' a parse error, stores 0.
                                                    If CLng(Long.Parse(logicalDisk(StringTable.Lookup(143221)).ToString()) / 1024) \ 1024 <> 2147483647 Then
                                                        postCollection.Add(StringTable.Lookup(35371) & CStr(driveIndex), CommandBuilder.EncodeValue(CStr(CLng(Long.Parse(logicalDisk(StringTable.Lookup(143221)).ToString()) / 1024) \ 1024)))
                                                    Else
                                                        postCollection.Add(StringTable.Lookup(35371) & CStr(driveIndex), CStr(0))
                                                    End If
                                                Catch
                                                    postCollection.Add(StringTable.Lookup(35371) & CStr(driveIndex), CStr(0))
                                                End Try

                                                Try
                                                    If logicalDisk(StringTable.Lookup(139937)) IsNot Nothing Then
                                                        postCollection.Add(StringTable.Lookup(140013) & CStr(driveIndex), CommandBuilder.EncodeValue(logicalDisk(StringTable.Lookup(139937)).ToString()))
                                                    Else
                                                        postCollection.Add(StringTable.Lookup(140013) & CStr(driveIndex), StringTable.Lookup(140124))
                                                    End If
                                                Catch
                                                    postCollection.Add(StringTable.Lookup(140013) & CStr(driveIndex), StringTable.Lookup(140124))
                                                End Try
                                            End If

                                            Try
                                                If logicalDisk(StringTable.Lookup(12482)) IsNot Nothing Then
                                                    postCollection.Add(StringTable.Lookup(94608) & CStr(driveIndex), CommandBuilder.EncodeValue(logicalDisk(StringTable.Lookup(12482)).ToString().Replace(StringTable.Lookup(35341), "")))
                                                Else
                                                    postCollection.Add(StringTable.Lookup(94608) & CStr(driveIndex), CStr(driveIndex))
                                                End If
                                            Catch
                                                postCollection.Add(StringTable.Lookup(94608) & CStr(driveIndex), CStr(driveIndex))
                                            End Try

                                            Try
                                                If logicalDisk(StringTable.Lookup(54907)) IsNot Nothing Then
                                                    postCollection.Add(StringTable.Lookup(75671) & CStr(driveIndex), CommandBuilder.EncodeValue(logicalDisk(StringTable.Lookup(54907)).ToString().Replace(StringTable.Lookup(35341), "")))
                                                Else
                                                    postCollection.Add(StringTable.Lookup(75671) & CStr(driveIndex), CStr(driveIndex))
                                                End If
                                            Catch
                                                postCollection.Add(StringTable.Lookup(75671) & CStr(driveIndex), CStr(driveIndex))
                                            End Try

                                            Try
                                                If logicalDisk(StringTable.Lookup(140118)) IsNot Nothing Then
                                                    postCollection.Add(StringTable.Lookup(140109) & CStr(driveIndex), CommandBuilder.EncodeValue(logicalDisk(StringTable.Lookup(140118)).ToString()))
                                                Else
                                                    postCollection.Add(StringTable.Lookup(140109) & CStr(driveIndex), StringTable.Lookup(140096))
                                                End If
                                            Catch
                                                postCollection.Add(StringTable.Lookup(140109) & CStr(driveIndex), StringTable.Lookup(140096))
                                            End Try

                                            Try
                                                If logicalDisk(StringTable.Lookup(140100)) IsNot Nothing Then
                                                    ' Same two-step byte conversion as the size above,
                                                    ' applied to property 140100.
                                                    postCollection.Add(StringTable.Lookup(75659) & CStr(driveIndex), CommandBuilder.EncodeValue(CStr(CLng(Long.Parse(logicalDisk(StringTable.Lookup(140100)).ToString()) / 1024) \ 1024)))
                                                Else
                                                    postCollection.Add(StringTable.Lookup(75659) & CStr(driveIndex), CStr(0))
                                                End If
                                            Catch
                                                postCollection.Add(StringTable.Lookup(75659) & CStr(driveIndex), CStr(0))
                                            End Try

                                            Try
                                                If logicalDisk(StringTable.Lookup(12482)) IsNot Nothing Then
                                                    ' Reads back a value that an earlier reply stored in
                                                    ' driveKey. The name is property 12482, the media
                                                    ' name and property 54907 joined, each with 35341
                                                    ' removed, and a missing name reads 0. deviceMap
                                                    ' uses the same composite name, which lets reply
                                                    ' names be matched to this drive.
                                                    postCollection.Add(StringTable.Lookup(62814) & CStr(driveIndex), CStr(driveKey.GetValue(logicalDisk(StringTable.Lookup(12482)).ToString().Replace(StringTable.Lookup(35341), "") & mediaName.Replace(StringTable.Lookup(35341), "") & logicalDisk(StringTable.Lookup(54907)).ToString().Replace(StringTable.Lookup(35341), ""), 0)))
                                                Else
                                                    postCollection.Add(StringTable.Lookup(62814) & CStr(driveIndex), CStr(driveKey.GetValue(StringTable.Lookup(179179) & CStr(driveIndex), 0)))
                                                End If
                                            Catch ex As Exception
                                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(140153), driveIndex, ex.Message))
                                                postCollection.Add(StringTable.Lookup(62814) & CStr(driveIndex), CStr(driveKey.GetValue(StringTable.Lookup(179179) & CStr(driveIndex), 0)))
                                            End Try

                                            Try
                                                ' Only disks whose type text equals 36307 and whose
                                                ' type key is not 139915, 140000 or 140080 are
                                                ' recorded. deviceMap maps the composite name to the
                                                ' disk's 54907 property, which ReportDefragStatus
                                                ' later receives as its drive letter.
                                                If logicalDisk(StringTable.Lookup(139542)).ToString() = StringTable.Lookup(36307) AndAlso postCollection(StringTable.Lookup(140013) & CStr(driveIndex)) <> StringTable.Lookup(139915) AndAlso postCollection(StringTable.Lookup(140013) & CStr(driveIndex)) <> StringTable.Lookup(140000) AndAlso postCollection(StringTable.Lookup(140013) & CStr(driveIndex)) <> StringTable.Lookup(140080) Then
                                                    Dim diskKey As String = logicalDisk(StringTable.Lookup(140074)).ToString() & logicalDisk(StringTable.Lookup(143221)).ToString() & logicalDisk(StringTable.Lookup(140100)).ToString()
                                                    If Not knownDisks.Contains(diskKey) Then
                                                        knownDisks.Add(diskKey)
                                                    End If
                                                    diskKey = logicalDisk(StringTable.Lookup(12482)).ToString().Replace(StringTable.Lookup(35341), "") & mediaName.Replace(StringTable.Lookup(35341), "") & logicalDisk(StringTable.Lookup(54907)).ToString().Replace(StringTable.Lookup(35341), "")
                                                    If Not deviceMap.Contains(diskKey) Then
                                                        deviceMap.Add(diskKey, logicalDisk(StringTable.Lookup(54907)).ToString())
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(140249), StringTable.Lookup(62814) & CStr(driveIndex)))
                                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(140213), StringTable.Lookup(62814) & CStr(driveIndex), ex.Message))
                                            End Try

                                            postCollection.Add(StringTable.Lookup(111386) & CStr(driveIndex), driveIdentity)
                                            ' The index advances only for accepted disks, so
                                            ' logical disk keys stay contiguous from 1.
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

                postCollection.Add(StringTable.Lookup(39642), StringTable.Lookup(34978))

                Try
                    If Diagnostics2.PluginHost IsNot Nothing Then
                        For Each overridePlugin As IInvOverride In Diagnostics2.PluginHost.OverridePlugins
                            postCollection = overridePlugin.DriveOverRide(postCollection)
                        Next
                    End If
                Catch
                End Try

                ' sysInfo is set before posting, so callers get the collection even when posting
                ' is skipped.
                sysInfo = postCollection

                If startScript Then
                    postCommands = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, postCollection, "")
                    ' A reply that is non-empty and does not start with 140385 is parsed into name
                    ' and value pairs like the plugin path above. Each pair is stored in driveKey,
                    ' and a name found in deviceMap starts ReportDefragStatus for that disk. These
                    ' reports run before the reply itself is processed as commands.
                    If postCommands <> "" And Not postCommands.StartsWith(StringTable.Lookup(140385)) Then
                        Dim entries() As String = Split(Split(postCommands, StringTable.Lookup(39762))(0), StringTable.Lookup(35341))
                        Dim entryCount As Integer = UBound(entries) \ 2
                        For driveIndex = 0 To entryCount
                            If entries(driveIndex * 2).ToString() <> "" Then
                                Console.WriteLine(StringTable.Lookup(139436) & entries(driveIndex * 2).ToString())
                                driveKey.SetValue(entries(driveIndex * 2).ToString(), entries(driveIndex * 2 + 1).ToString())
                                Try
                                    If deviceMap.Contains(entries(driveIndex * 2).ToString()) Then
                                        ReportDefragStatus(CStr(deviceMap(entries(driveIndex * 2).ToString())), entries(driveIndex * 2 + 1).ToString())
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                        entries = Nothing
                    End If
                    driveKey.Close()
                    AgentCommands.ProcessIncomingCommands(postCommands, Nothing)
                End If

                postCollection = Nothing
                Return True
            End Using
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(140391) & ex.Source & StringTable.Lookup(39996) & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pairs of unit spellings map to powers of 1024: 2^30, 2^20, 2^10, 1 and 2^-10. Unknown units
    ''' and errors give 1, so the number is kept as is. The caller passes the unit in lowercase.
    ''' </summary>
    Private Function GetUnitMultiplier(ByVal unit As String) As Double
        Try
            Select Case unit
                Case StringTable.Lookup(140318), StringTable.Lookup(22766)
                    Return 1073741824.0
                Case StringTable.Lookup(140317), StringTable.Lookup(140304)
                    Return 1048576.0
                Case StringTable.Lookup(140298), StringTable.Lookup(140311)
                    Return 1024.0
                Case StringTable.Lookup(140300), StringTable.Lookup(140297)
                    Return 1.0
                Case StringTable.Lookup(140293), StringTable.Lookup(140291)
                    Return 0.0009765625
                Case Else
                    Return 1.0
            End Select
        Catch ex As Exception
            Return 1.0
        End Try
    End Function

    ''' <summary>
    ''' Runs tool 140348 on the drive and needs exactly three matches of pattern 140494. The second
    ''' and third matches become the two reported values and the first is not used. Any other count
    ''' only writes the raw output to the log.
    ''' </summary>
    Public Sub SendRegexReport(ByVal driveLetter As String, ByVal driveQueued As String)
        Dim output As String = ProcessRunner2.RunProcess(SystemTasks.ExpandEvvaLinPath(StringTable.Lookup(140348)), StringTable.Lookup(140505) & driveLetter, 0, "", False, "", "", "", False)
        Dim resultMatches As MatchCollection = Regex.Matches(output, StringTable.Lookup(140494))
        If resultMatches.Count = 3 Then
            Dim postCollection As New NameValueCollection
            postCollection.Add(StringTable.Lookup(140482), resultMatches(1).ToString())
            postCollection.Add(StringTable.Lookup(140486), resultMatches(2).ToString())
            postCollection.Add(StringTable.Lookup(139369), StringTable.Lookup(122127))
            postCollection.Add(StringTable.Lookup(139373), driveQueued)
            postCollection.Add(StringTable.Lookup(39642), StringTable.Lookup(123649))
            AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, postCollection, ""), Nothing)
        Else
            AgentMaintenance.WriteLog(StringTable.Lookup(140536) & output, False, False)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns a description for one device id. Its first part is the file name of the first
    ''' matching item's 52582 path (the text after the last 37746) and that file's version cut at
    ''' the first space, so "1.2.3 (x)" becomes "1.2.3". Empty output becomes 140575. Its second
    ''' part is a detail string cached per device id under the agent's 140556 registry subkey.
    ''' </summary>
    Public Function GetCachedQueryValue(ByVal deviceId As String) As String
        CompatibilityChecker.EnterWmiSection()
        Dim result As New StringBuilder(1000)
        Try
            Dim query As New ObjectQuery(StringTable.Lookup(140416) & deviceId & StringTable.Lookup(140639))
            Using searcher As New ManagementObjectSearcher(query)
                Try
                    Dim handled As Boolean = False
                    For Each item As ManagementObject In searcher.Get()
                        If Not handled Then
                            result.Append(StringTable.Lookup(33910))
                            result.Append(item(StringTable.Lookup(52582)).ToString().Substring(item(StringTable.Lookup(52582)).ToString().LastIndexOf(StringTable.Lookup(37746)) + 1))
                            result.Append(StringTable.Lookup(33910))
                            Dim fileVersion As String = FileVersionInfo.GetVersionInfo(SystemTasks.ExpandEvvaLinPath(item(StringTable.Lookup(52582)).ToString())).FileVersion
                            If fileVersion.IndexOf(" "c) > 0 Then
                                fileVersion = fileVersion.Substring(0, fileVersion.IndexOf(" "c)).Trim()
                            End If
                            result.Append(fileVersion)
                            handled = True
                        End If
                        item.Dispose()
                    Next
                Catch
                End Try
            End Using
            query = Nothing
        Catch
        End Try

        If result.Length = 0 Then
            result.Append(StringTable.Lookup(140575))
        End If

        Using cacheKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.Lookup(140556))
            If cacheKey IsNot Nothing Then
                ' The default 62062 marks a device id with no cached entry. Only then is the
                ' detail query run, with 37746 in the id replaced by 34777, and its result stored
                ' in the registry; later calls for the same id read the cached text.
                If cacheKey.GetValue(deviceId, StringTable.Lookup(62062)).ToString() = StringTable.Lookup(62062) Then
                    Try
                        Dim detailQuery As New ObjectQuery(StringTable.Lookup(140594) & deviceId.Replace(StringTable.Lookup(37746), StringTable.Lookup(34777)) & StringTable.Lookup(38169))
                        Using detailSearcher As New ManagementObjectSearcher(detailQuery)
                            Dim details As New StringBuilder(1000)
                            Dim detailHandled As Boolean = False
                            For Each detail As ManagementObject In detailSearcher.Get()
                                If Not detailHandled Then
                                    Try
                                        details.Append(StringTable.Lookup(33910))
                                        details.Append(detail(StringTable.Lookup(140743)).ToString().Replace(StringTable.Lookup(35341), ""))
                                    Catch
                                        details.Append(StringTable.Lookup(33910))
                                    End Try

                                    Try
                                        details.Append(StringTable.Lookup(33910))
                                        ' Lowercased values have 33910 replaced by 40955 and 35341
                                        ' removed so they cannot clash with the separators around
                                        ' them.
                                        details.Append(detail(StringTable.Lookup(140786)).ToString().ToLower().Replace(StringTable.Lookup(33910), StringTable.Lookup(40955)).Replace(StringTable.Lookup(35341), ""))
                                    Catch
                                        details.Append(StringTable.Lookup(140780))
                                    End Try

                                    Try
                                        details.Append(StringTable.Lookup(33910))
                                        details.Append(detail(StringTable.Lookup(140773)).ToString().ToLower().Replace(StringTable.Lookup(33910), StringTable.Lookup(40955)).Replace(StringTable.Lookup(35341), ""))
                                    Catch
                                        details.Append(StringTable.Lookup(140780))
                                    End Try

                                    Try
                                        details.Append(StringTable.Lookup(33910))
                                        details.Append(detail(StringTable.Lookup(140694)).ToString())
                                        details.Append(StringTable.Lookup(35341))
                                    Catch
                                        details.Append(StringTable.Lookup(140685))
                                    End Try
                                    detailHandled = True
                                End If
                                detail.Dispose()
                            Next
                            detailQuery = Nothing
                            ' CObj makes Append use the builder's text, and SetValue stores that
                            ' same text as a string value.
                            result.Append(CObj(details))
                            cacheKey.SetValue(deviceId, details)
                            details = Nothing
                        End Using
                    Catch
                        result.Append(StringTable.Lookup(140731))
                    End Try
                Else
                    result.Append(cacheKey.GetValue(deviceId, "").ToString())
                End If
                cacheKey.Close()
            End If
        End Using

        CompatibilityChecker.ExitWmiSection()
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Each instance adds its property, with 35341 removed and 33910 turned into 40955, followed by
    ''' GetCachedQueryValue for its 12482 id. Output that does not end with 35341, including an
    ''' empty result, is replaced by 35341 alone, and so is a query failure.
    ''' </summary>
    Public Function GetWmiPropertyList(ByVal className As String, ByVal propertyName As String) As String
        Try
            Using wmiClass As New ManagementClass(className)
                Using instances As ManagementObjectCollection = wmiClass.GetInstances()
                    Dim values As New StringBuilder(1000)
                    For Each instance As ManagementObject In instances
                        Try
                            values.Append(instance(propertyName).ToString().Replace(StringTable.Lookup(35341), "").Replace(StringTable.Lookup(33910), StringTable.Lookup(40955)))
                            values.Append(GetCachedQueryValue(instance(StringTable.Lookup(12482)).ToString()))
                        Catch
                        End Try
                        instance.Dispose()
                    Next
                    If Not values.ToString().EndsWith(StringTable.Lookup(35341)) Then
                        Return StringTable.Lookup(35341)
                    End If
                    Return values.ToString()
                End Using
            End Using
        Catch
            Return StringTable.Lookup(35341)
        End Try
    End Function

    ''' <summary>
    ''' Each readable property is followed by 35341 and unreadable ones are skipped. No instances
    ''' gives an empty text whose last character is not 35341, so 35341 alone is returned. A failure
    ''' of the class query returns an empty string instead.
    ''' </summary>
    Private Function GetWmiValueList(ByVal className As String, ByVal propertyName As String) As String
        Dim result As String = ""
        Try
            Using wmiClass As New ManagementClass(className)
                Using instances As ManagementObjectCollection = wmiClass.GetInstances()
                    Dim values As New StringBuilder(1000)
                    For Each instance As ManagementObject In instances
                        Try
                            values.Append(instance(propertyName).ToString())
                            values.Append(StringTable.Lookup(35341))
                        Catch
                        End Try
                        instance.Dispose()
                    Next
                    If Right(values.ToString(), 1) <> StringTable.Lookup(35341) Then
                        result = StringTable.Lookup(35341)
                    Else
                        result = values.ToString()
                    End If
                End Using
            End Using
        Catch
        End Try
        Return result
    End Function

    Private Function GetWmiSignedValueList(ByVal className As String, ByVal propertyName As String) As String
        Dim result As String = ""
        Try
            Using wmiClass As New ManagementClass(className)
                Using instances As ManagementObjectCollection = wmiClass.GetInstances()
                    Dim values As New StringBuilder(1000)
                    For Each instance As ManagementObject In instances
                        Try
                            ' The unsigned value's bits are reread as Int32: 4294967295 becomes -1
                            ' and 3221225472 becomes -1073741824. Values that do not fit in UInt32
                            ' throw in CUInt and are skipped.
                            Dim signedValue As Integer = BitConverter.ToInt32(BitConverter.GetBytes(CUInt(instance(propertyName))), 0)
                            values.Append(signedValue.ToString())
                            values.Append(StringTable.Lookup(35341))
                        Catch
                        End Try
                        instance.Dispose()
                    Next
                    If Right(values.ToString(), 1) <> StringTable.Lookup(35341) Then
                        result = StringTable.Lookup(35341)
                    Else
                        result = values.ToString()
                    End If
                End Using
            End Using
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps the running platform and version to a display string; every unmatched case returns
    ''' 2560. A productType greater than 1 picks the alternate string for NT 4, 5.0 and 6.x.
    ''' </summary>
    Public Function GetOperatingSystemName(ByVal productType As Integer) As String
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                Return StringTable.Lookup(140710)
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0
                        Return StringTable.Lookup(140872)
                    Case 10
                        Return StringTable.Lookup(140925)
                    Case 90
                        Return StringTable.Lookup(140902)
                    Case Else
                        Return StringTable.Lookup(2560)
                End Select
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        Return StringTable.Lookup(140811)
                    Case 4
                        If productType > 1 Then
                            Return StringTable.Lookup(140849)
                        End If
                        Return StringTable.Lookup(141009)
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                If productType > 1 Then
                                    Return StringTable.Lookup(141034)
                                End If
                                Return StringTable.Lookup(140948)
                            Case 1
                                Return StringTable.Lookup(140968)
                            Case 2
                                Return StringTable.Lookup(141149)
                            Case Else
                                Return StringTable.Lookup(2560)
                        End Select
                    Case 6
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                If productType > 1 Then
                                    Return StringTable.Lookup(141183)
                                End If
                                Return StringTable.Lookup(141081)
                            Case 1
                                If productType > 1 Then
                                    Return StringTable.Lookup(141057)
                                End If
                                Return StringTable.Lookup(141089)
                            Case 2
                                If productType > 1 Then
                                    Return StringTable.Lookup(141269)
                                End If
                                Return StringTable.Lookup(141303)
                            Case 3
                                If productType > 1 Then
                                    Return StringTable.Lookup(141211)
                                End If
                                Return StringTable.Lookup(141240)
                            Case Else
                                Return StringTable.Lookup(2560)
                        End Select
                    ' Version 10 requires minor 0. With productType 1 or below, build 22000 or
                    ' later gives 153608 and earlier builds give 153661. Otherwise build 20000 or
                    ' later gives 141218 and 17000 or later gives 153676. Example: build 17763
                    ' with productType 3 gives 153676.
                    Case 10
                        If Environment.OSVersion.Version.Minor <> 0 Then
                            Return StringTable.Lookup(2560)
                        End If
                        If productType <= 1 Then
                            If Environment.OSVersion.Version.Build >= 22000 Then
                                Return StringTable.Lookup(153608)
                            End If
                            Return StringTable.Lookup(153661)
                        End If
                        Dim build As Integer = Environment.OSVersion.Version.Build
                        If build >= 20000 Then
                            Return StringTable.Lookup(141218)
                        End If
                        If build >= 17000 Then
                            Return StringTable.Lookup(153676)
                        End If
                        Return StringTable.Lookup(153710)
                    Case Else
                        Return StringTable.Lookup(2560)
                End Select
            Case PlatformID.WinCE
                Return StringTable.Lookup(153638)
            Case Else
                Return StringTable.Lookup(2560)
        End Select
    End Function

    ''' <summary>
    ''' The release-based value is preferred; the scan of installed versions runs only when it is
    ''' empty.
    ''' </summary>
    Public Function GetFrameworkVersion() As String
        Dim releaseVersion As String = GetFrameworkVersionFromRelease()
        If releaseVersion <> "" Then
            Return releaseVersion
        End If
        Return GetHighestFrameworkVersion()
    End Function

    ''' <summary>
    ''' Returns an empty string when key 153803 or its 153739 value is missing. Otherwise it formats
    ''' the release with the major and minor parts of version text 172016 (default 153731). When
    ''' that text is not a valid Version, format 80883 is used with the raw text.
    ''' </summary>
    Private Function GetFrameworkVersionFromRelease() As String
        Dim result As String = ""
        Dim release As Long = -1
        Dim versionText As String
        Using frameworkKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.Lookup(153803))
            If frameworkKey IsNot Nothing AndAlso frameworkKey.GetValue(StringTable.Lookup(153739)) IsNot Nothing Then
                release = CLng(frameworkKey.GetValue(StringTable.Lookup(153739)))
                versionText = CStr(frameworkKey.GetValue(StringTable.Lookup(172016), StringTable.Lookup(153731)))
                Try
                    Dim frameworkVersion As New Version(versionText)
                    result = String.Format(StringTable.Lookup(153735), release, frameworkVersion.Major, frameworkVersion.Minor)
                Catch ex As Exception
                    result = String.Format(StringTable.Lookup(80883), release, versionText)
                End Try
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Subkeys starting with 60783 count either when they have a non-empty 18925 value or through
    ''' each child key that has one. An empty or malformed 172016 text throws out of this method.
    ''' Version sorting is numeric, so 4.8.9032 ranks above 4.0.30319 and the last entry after Sort
    ''' is the highest.
    ''' </summary>
    Private Function GetHighestFrameworkVersion() As String
        Dim result As String = ""
        Dim versions As New List(Of Version)
        Using ndpKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.Lookup(153779))
            If ndpKey IsNot Nothing Then
                For Each subKeyName As String In ndpKey.GetSubKeyNames()
                    If subKeyName.StartsWith(StringTable.Lookup(60783)) Then
                        Using versionKey As RegistryKey = ndpKey.OpenSubKey(subKeyName)
                            Dim versionText As String
                            If CStr(versionKey.GetValue(StringTable.Lookup(18925), "")) <> "" Then
                                versionText = CStr(versionKey.GetValue(StringTable.Lookup(172016), ""))
                                versions.Add(New Version(versionText))
                            Else
                                For Each childName As String In versionKey.GetSubKeyNames()
                                    Using childKey As RegistryKey = versionKey.OpenSubKey(childName)
                                        If CStr(childKey.GetValue(StringTable.Lookup(18925), "")) <> "" Then
                                            versionText = CStr(childKey.GetValue(StringTable.Lookup(172016), ""))
                                            versions.Add(New Version(versionText))
                                        End If
                                    End Using
                                Next
                            End If
                        End Using
                    End If
                Next
            End If
        End Using
        If versions.Count > 0 Then
            versions.Sort()
            result = versions(versions.Count - 1).ToString()
        End If
        Return result
    End Function

    Public Function CollectPowerProfiles() As PowerProfileData
        Dim profileList As String = ""
        Dim powerProfile As New PowerProfileData
        Try
            ' From Vista, plans come from WMI: 36 characters after the first "{" of each plan's
            ' 153867 id give the bare GUID. If no "{" is present, IndexOf gives -1 and the cut
            ' starts at index 0. Each plan is added through format 153862, and the last plan
            ' flagged 153874 becomes the current plan. Any failure discards the plans found so far
            ' and stores the fallbacks.
            If CompatibilityChecker.CompatiblityLevel(modEnums.Compatiblity.WindowsVista) Then
                Dim currentPlan As String
                Dim profiles As String
                Try
                    currentPlan = ""
                    profiles = ""
                    Dim powerScope As New ManagementScope(StringTable.Lookup(153935))
                    Dim planQuery As New ObjectQuery(StringTable.Lookup(153968))
                    Using searcher As New ManagementObjectSearcher(powerScope, planQuery)
                        Using plans As ManagementObjectCollection = searcher.Get()
                            For Each plan As ManagementObject In plans
                                If CBool(plan(StringTable.Lookup(153874))) Then
                                    currentPlan = plan(StringTable.Lookup(153867)).ToString()
                                    currentPlan = currentPlan.Substring(currentPlan.IndexOf("{"c) + 1, 36)
                                    powerProfile.CurrentPowerPlan = currentPlan
                                End If
                                Dim planId As String = ""
                                planId = plan(StringTable.Lookup(153867)).ToString()
                                planId = planId.Substring(planId.IndexOf("{"c) + 1, 36)
                                profiles &= String.Format(StringTable.Lookup(153862), planId, plan(StringTable.Lookup(153919)).ToString())
                            Next
                        End Using
                    End Using
                    powerProfile.PowerProfiles = profiles
                Catch ex As Exception
                    AgentMaintenance.WriteLog(StringTable.Lookup(153899) & ex.Message, False, False)
                    powerProfile.CurrentPowerPlan = StringTable.Lookup(40955)
                    powerProfile.PowerProfiles = StringTable.Lookup(40801)
                End Try
            Else
                profileList = ""
                Dim planMatches As MatchCollection
                Dim activePlans As List(Of String)
                ' Older systems parse the process output case-insensitively. Group 1 is the id and
                ' group 2 the name with spaces and parentheses trimmed. A group 3 equal to 34589
                ' marks a plan as active, and several active plans are joined with 33910.
                planMatches = Regex.Matches(ProcessRunner2.RunProcess(StringTable.Lookup(154066), StringTable.Lookup(154063), 0, "", True, "", "", "", False), StringTable.Lookup(154050), RegexOptions.IgnoreCase)
                activePlans = New List(Of String)
                For Each planMatch As Match In planMatches
                    profileList = profileList & planMatch.Groups(1).Value & StringTable.Lookup(33910) & planMatch.Groups(2).Value.Trim().Trim("("c).Trim(")"c) & StringTable.Lookup(40801)
                    If planMatch.Groups.Count > 3 AndAlso planMatch.Groups(3).Value = StringTable.Lookup(34589) Then
                        activePlans.Add(planMatch.Groups(1).Value)
                    End If
                Next
                powerProfile.CurrentPowerPlan = String.Join(StringTable.Lookup(33910), activePlans.ToArray())
                planMatches = Nothing
                powerProfile.PowerProfiles = profileList
            End If
        Catch ex As Exception
            ' Any failure outside the inner Try, including the process run, stores the same
            ' fallbacks, so the caller always receives both fields set.
            AgentMaintenance.WriteLog(StringTable.Lookup(154083) & ex.Message, False, False)
            powerProfile.CurrentPowerPlan = StringTable.Lookup(40955)
            powerProfile.PowerProfiles = StringTable.Lookup(40801)
        End Try
        Return powerProfile
    End Function

End Module
