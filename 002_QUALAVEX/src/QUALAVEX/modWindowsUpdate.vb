' Manages the Windows Update agent through HKLM and per-user policy registry values and through
' the wuauserv service. SetWindowsUpdate is the command entry point. It picks an action by number,
' rewrites policy values, usually stops the service first so the change is read, and at the end
' tries to start the service again. ApplyWindows10Options writes branch and deferral settings from
' the install policy. On non-server systems it then makes the service read policy by switching its
' start type, scanning, stopping it, and restoring it on a separate thread. The stop, start and
' start-type helpers serve these paths and the post feature update restore, and every service wait
' uses the same 30 second limit.
Imports EvvaLin.CommunicationLibrary
Imports EvvaLin.ComWrappers
Imports EvvaLin.Controls
Imports EvvaLin.Interfaces
Imports WUApiLib
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports System.Threading

Namespace QUALAVEX
''' <summary>
''' Module members are shared across threads. ServiceStateWaitTime is only read, both by the command
''' thread and by the restart thread.
''' </summary>
Module modWindowsUpdate
#Region "Constants for registry keys and services names"


    ''' <summary>
    ''' Used for ServiceController lookups and, through DoesServiceExists, for an exact,
    ''' case-sensitive match against the installed services.
    ''' </summary>
    Const WIN_UPDATE_SERVICE_NAME As String = "wuauserv"
    'This value lives in this key: "SYSTEM\CurrentControlSet\Services\wuauserv"
    Private Const WIN_UPDATE_SERVICE_HKLM_REG_KEY As String = "SYSTEM\CurrentControlSet\Services\wuauserv"

    ''' <summary>
    ''' Machine-wide, this key holds HideSCAHealth and SettingsPageVisibility. The same relative
    ''' path is also opened under each user hive for NoWindowsUpdate.
    ''' </summary>
    Private Const MICROSOFT_WINDOWS_CURRENTVERSION_POLICIES_EXPLORER_REGISTRY_KEY As String =
                      "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\Explorer"

    ''' <summary>
    ''' Holds UpdatesDisableNotify, which is set to 1 to turn notifications off and deleted to turn
    ''' them back on.
    ''' </summary>
    Private Const MICROSOFT_SECURITYCENTER_REGISTRY_KEY As String = "SOFTWARE\Microsoft\Security Center"

    ''' <summary>
    ''' Cases 5 and 6 use this path directly. Cases 1, 2 and 8 reach the same subkey as AU under the
    ''' WindowsUpdate policy key.
    ''' </summary>
    Private Const POLICIES_MICROSOFT_WINDOWS_WINDOWSUPDATE_AU As String =
                      "SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU"

    ''' <summary>
    ''' Upper bound for every WaitForStatus call. When it runs out, WaitForStatus throws
    ''' System.ServiceProcess.TimeoutException, which neither StartWindowsUpdateService nor
    ''' StopWindowsUpdateService catches.
    ''' </summary>
    Private ServiceStateWaitTime As New TimeSpan(0, 0, 30)

    ''' <summary>
    ''' The kinds of Windows that shlwapi's IsOS tells apart.
    ''' </summary>
    Private Enum OSTYPE As UInteger
        ''' <summary>
        ''' Passed to IsOS in ApplyWindows10Options so that the service step is skipped on servers.
        ''' </summary>
        WIN_ALL_VER_SERVER = 29
    End Enum

#End Region
    ''' <summary>
    ''' Returns a message for the caller and sets ErrorLevel: 0 on success, 1 for an unknown
    ''' FunctionID or an exception, and for case 9 the CInt of a Boolean. FunctionID 4 has no case
    ''' and falls to Case Else. Only cases 2, 5 and 7 read Parameter.
    ''' </summary>
    Public Function SetWindowsUpdate(ByVal FunctionID As Integer, ByVal Parameter As String, ByRef ErrorLevel As Integer) As String
        traceSvc.WriteTrace("Entering modWindowsUpdate - SetWindowsUpdate(FunctionID: {0}, Parameter: {1})", FunctionID, Parameter)
        Dim R As String = ""
        ' ErrorLevel is ByRef, so it is reset up front. Only case 9, Case Else and the outer Catch
        ' change it afterwards.
        ErrorLevel = 0
        Try
            Select Case FunctionID
                Case 1 'Enable Windows Update
                    ' Case 1 lifts the per-user UI block, drops the whole AU policy subkey that
                    ' cases 2, 5, 6 and 8 write into, and restores notifications and Action
                    ' Center. WUServer and WUStatusServer are left in place.
                    EnableWindowsUpdateUIAccess()
                    Using Policies = Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate")
                        If Policies IsNot Nothing Then
                            ' A missing value reads as the default 1, whose text "1" is not empty.
                            ' So this condition holds whenever the key opens, and the service is
                            ' stopped.
                            If (Policies.GetValue("WUServer", 1).ToString.Length > 0) OrElse _
                                (Policies.GetValue("WUStatusServer", 1).ToString.Length > 0) Then
                                ' Runs NET1.exe with STOP wuauserv. The service is started again
                                ' after the Select.
                                RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                            End If

                            'Remove the AU subkey if it exists
                            Try
                                ' DeleteSubKey throws when AU is absent or still has subkeys of
                                ' its own. The empty Catch lets case 1 continue either way.
                                Policies.DeleteSubKey("AU")
                            Catch
                            End Try

                            Policies.Close()
                        End If
                    End Using

                    EnableSecurityCenterUpdateNotifications()
                    EnableActionCenter()

                    R = "Windows Update Agent setting restored to Defaults."
                ' The text "disable", in any case and with surrounding spaces, removes the WSUS
                ' values. Any other text is taken as a server address.
                Case 2 'WSUS Server
                    'https://technet.microsoft.com/en-us/library/dd939844(v=ws.10).aspx
                    Dim CheatChecker As String = Parameter.ToLower.Trim
                    If (CheatChecker = "disable") Then
                        DisableWSUS()
                        R = "WSUS Disabled"
                    Else
                        Using Policies = Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate")
                            If Not CheatChecker.StartsWith("https://") AndAlso Not CheatChecker.StartsWith("http://") Then
                                Parameter = "http://" & Parameter
                            End If
                            If Policies IsNot Nothing Then
                                ' Stops the service when either stored address differs from the
                                ' new one. A missing value reads as "1" and so always differs.
                                If (Policies.GetValue("WUServer", 1).ToString <> Parameter) OrElse _
                                    (Policies.GetValue("WUStatusServer", 1).ToString <> Parameter) Then
                                    RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                                End If

                                'Remove extraneous unneeded keys and replace with required changes
                                Try
                                    ' With throwOnMissingValue False, a missing value is not an
                                    ' error. The Catch covers other failures such as denied
                                    ' access. The same holds for the three removals below.
                                    Policies.DeleteValue("ElevateNonAdmins", False)
                                Catch : End Try

                                Try
                                    Policies.DeleteValue("TargetGroup", False)
                                Catch : End Try

                                Try
                                    Policies.DeleteValue("TargetGroupEnabled", False)
                                Catch : End Try

                                Try
                                    Policies.DeleteValue("DisableWindowsUpdateAccess", False)
                                Catch : End Try

                                ' Both addresses get the same text, so scans and status reports go
                                ' to one server.
                                Policies.SetValue("WUServer", Parameter)
                                Policies.SetValue("WUStatusServer", Parameter)
                                Using AU As RegistryKey = Policies.CreateSubKey("AU")
                                    If AU IsNot Nothing Then
                                        ' This stop runs only when the client is not yet set to a
                                        ' WSUS server and AUOptions is not already 4. The earlier
                                        ' stop may already have run.
                                        If Not (AU.GetValue("UseWUServer", 0).ToString = "1") AndAlso (AU.GetValue("AUOptions", 0) <> 4) Then
                                            RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                                        End If
                                        ' UseWUServer 1 points the client at WUServer above, and
                                        ' NoAutoUpdate 0 keeps automatic updating turned on.
                                        AU.SetValue("UseWUServer", 1)
                                        AU.SetValue("NoAutoUpdate", 0)
                                        AU.SetValue("AUOptions", 4)
                                        AU.Close()
                                    End If
                                End Using
                                Policies.Close()
                            End If
                        End Using
                        R = "Told Windows Update Agent to use a WSUS Server at " & Parameter
                    End If
                Case 3  'Force check for updates
                    ' Case 3 writes under the agent's own Auto Update key, not the policy key. It
                    ' stops the service unconditionally so that the new values are read when the
                    ' service starts after the Select.
                    Using AU = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update")
                        If AU IsNot Nothing Then
                            RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                            ' Both values get the same fixed timestamp. It is already in the past,
                            ' so neither the next detection nor the install time lies in the
                            ' future when the service starts.
                            AU.SetValue("NextDetectionTime", "2007-01-02 10:44:04")
                            AU.SetValue("ScheduledInstallDate", "2007-01-02 10:44:04")
                            AU.Close()
                        End If
                    End Using
                    R = "Told Windows Update Agent to check for updates."
                Case 5 'GP Update Interval
                    ' Without a colon, the input cannot be split into day and hour, so the usage
                    ' message is returned.
                    If Parameter.IndexOf(":") > -1 Then
                        Dim tArr() As String = Parameter.Split(":")
                        ' Splitting on the colon always gives at least two parts here, and
                        ' anything after a second colon is ignored. Only the numeric form is
                        ' checked, not the ranges in the message; for "0:3", day 0 and hour 3 are
                        ' written as DWORD values.
                        If IsNumeric(tArr(0).Trim) And IsNumeric(tArr(1).Trim) Then
                            ' The service is stopped only after both parts pass IsNumeric, so bad
                            ' input leaves the policy untouched. The final start after the Select
                            ' still runs.
                            RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                            Using AU = Registry.LocalMachine.CreateSubKey(POLICIES_MICROSOFT_WINDOWS_WINDOWSUPDATE_AU)
                                If AU IsNot Nothing Then
                                    ' CInt rounds any decimal that IsNumeric accepts, so "1.6:3"
                                    ' writes day 2.
                                    AU.SetValue("ScheduledInstallDay", CInt(tArr(0).Trim))
                                    AU.SetValue("ScheduledInstallTime", CInt(tArr(1).Trim))
                                    AU.SetValue("AUOptions", 4)
                                    AU.SetValue("NoAutoUpdate", 0)
                                    AU.Close()
                                End If
                            End Using
                            R = "Changed Windows Update Agent time it checks for updates."
                        Else
                            R = "Incorrect Parameters use 0-7 for everyday to Saturday:Time as 0-23 (0:3 for everyday at 3am)."
                        End If
                    Else
                        R = "Incorrect Parameters use 0-7 for everyday to Saturday:Time as 0-23 (0:3 for everyday at 3am)."
                    End If
                ' Case 6 turns automatic updating off through policy. The service is stopped when
                ' either value differs from 1, and a missing value reads as 0, so it counts as
                ' different.
                Case 6
                    Using AU = Registry.LocalMachine.CreateSubKey(POLICIES_MICROSOFT_WINDOWS_WINDOWSUPDATE_AU)
                        If AU IsNot Nothing Then
                            If AU.GetValue("NoAutoUpdate", 0) <> 1 OrElse AU.GetValue("AUOptions", 0) <> 1 Then
                                RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                            End If
                            AU.SetValue("NoAutoUpdate", 1)
                            AU.SetValue("AUOptions", 1)
                            AU.Close()
                        End If
                    End Using
                    R = "Windows Update Agent Disabled"
                Case 7 'Disable/Enable System Tray Notifications
                    'Note that this does not suppress critical notifications such as license expirations
                    'or warnings about low disk space.
                    Dim DisableUI As Integer = 0
                    ' Parameter must parse as an integer. 1 disables access, and every other
                    ' integer, not only 0, enables it.
                    If Not (Integer.TryParse(Parameter.Trim, DisableUI)) Then
                        R = "Incorrect Parameter use 1 for disable and 0 for enable."
                    Else
                        If DisableUI = 1 Then 'Disable UI
                            DisableWindowsUpdateUIAccess()
                        Else 'Enable UI
                            EnableWindowsUpdateUIAccess()
                        End If

                        ' Each console's tray gets Parameter exactly as given. If one console
                        ' fails, it is traced and the loop moves on. An error reading the console
                        ' collection itself lands in the outer Catch.
                        Try 'Set Global users. 
                            If RemotingEnabled Then
                                Dim uConsoles As Collections.Hashtable = GlobalSettings(GSettings.UserConsoles)
                                ' The keys are converted to Integer console IDs by the For Each
                                ' and used to look up each console.
                                For Each ConsoleID As Integer In uConsoles.Keys
                                    Dim cChannel As clsConsoles = uConsoles(ConsoleID)
                                    Try
                                        cChannel.TrayObject.MessageFromService(-8, Parameter)
                                    Catch ex As Exception
                                        traceSvc.WriteTraceException(ex, "Error in modWindowsUpdate - SetWindowsUpdate(FunctionID: {0}, Parameter: {1})", FunctionID, Parameter)
                                    End Try
                                    cChannel = Nothing
                                Next
                            End If
                        Catch ex As Exception
                            traceSvc.WriteTraceException(ex, "Error in modWindowsUpdate - SetWindowsUpdate(FunctionID: {0}, Parameter: {1})", FunctionID, Parameter)
                        End Try

                        'if we disable the Windows Update access then we should also disable the update notifications
                        If DisableUI = 1 Then
                            ' Notifications and Action Center follow the same switch as the
                            ' per-user UI block.
                            DisableSecurityCenterUpdateNotifications()
                            DisableActionCenter()
                        Else
                            EnableSecurityCenterUpdateNotifications()
                            EnableActionCenter()
                        End If

                        ' The Settings page toggle gets "1" to disable and the text of any other
                        ' integer otherwise. Windows10ToggleUX treats that other text as a request
                        ' to show the page.
                        If CompatOS(Compatiblity.Windows10) Then
                            Windows10ToggleUX(DisableUI.ToString())
                        End If

                        R = String.Format("{0} Access to the Windows Update Agent", If(DisableUI = 1, "Disabled", "Enabled"))
                    End If
                Case 8 'Disable All
                    ' Case 8 clears the WSUS addresses and other leftover policy values. It then
                    ' sets AU to no automatic update and writes the reboot timing values.
                    Using Policies = Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate")
                        If Policies IsNot Nothing Then
                            If (Policies.GetValue("WUServer", 1).ToString.Length > 0) OrElse _
                                (Policies.GetValue("WUStatusServer", 1).ToString.Length > 0) Then
                                RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                            End If

                            'Remove extraneous unneeded keys and replace with required changes
                            Try
                                Policies.DeleteValue("ElevateNonAdmins", False)
                            Catch : End Try

                            Try
                                Policies.DeleteValue("TargetGroup", False)
                            Catch : End Try

                            Try
                                Policies.DeleteValue("TargetGroupEnabled", False)
                            Catch : End Try

                            Try
                                Policies.DeleteValue("WUServer", False)
                            Catch : End Try

                            Try
                                Policies.DeleteValue("WUStatusServer", False)
                            Catch : End Try

                            Try
                                Policies.DeleteValue("DisableWindowsUpdateAccess", False)
                            Catch : End Try

                            Using AU As RegistryKey = Policies.CreateSubKey("AU")
                                If AU IsNot Nothing Then
                                    ' A missing NoAutoUpdate or UseWUServer reads as 1, and a
                                    ' missing AUOptions reads as 0, so either one triggers the
                                    ' stop.
                                    If AU.GetValue("NoAutoUpdate", 1) <> 0 _
                                        OrElse AU.GetValue("UseWUServer", 1) <> 0 _
                                        OrElse AU.GetValue("AUOptions", 0) <> 1 _
                                        OrElse AU.GetValue("NoAutoRebootWithLoggedOnUsers", 0).ToString <> "1" Then
                                        RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                                    End If

                                    AU.SetValue("NoAutoUpdate", 1)
                                    AU.SetValue("UseWUServer", 0)
                                    AU.SetValue("AUOptions", 2)
                                    AU.SetValue("NoAutoRebootWithLoggedOnUsers", 1)
                                    AU.SetValue("RebootRelaunchTimeoutEnabled", 1)
                                    AU.SetValue("RebootRelaunchTimeout", 440)
                                    AU.SetValue("RebootWarningTimeoutEnabled", 1)
                                    AU.SetValue("RebootWarningTimeout", 30)
                                    AU.SetValue("AutoInstallMinorUpdates", 0)
                                    AU.Close()
                                End If
                            End Using
                            Policies.Close()
                        End If
                    End Using

                    DisableSecurityCenterUpdateNotifications()
                    DisableActionCenter()

                    R = "Disabled Automatic Updates, Turned OFF WSUS, and Disabled Reboot with Logged On Users."
                Case 9 'Install minimum Windows Update Agent
                    ' Case 9 only checks the installed agent version against the minimum. Nothing
                    ' is installed.
                    Dim WUAsys As New MinimumWUAInstaller
                    R = WUAsys.InstallMinimumWUA
                    ' In Visual Basic, CInt(True) is -1. So ErrorLevel is -1 when the text starts
                    ' with "Error" and 0 otherwise, never 1 here.
                    ErrorLevel = CInt(R.StartsWith("Error"))
                Case Else
                    ' Reached by 4, by 0 and by any other number that has no case.
                    R = "Failed to update Windows Update Settings - Invalid Parameters."
                    ErrorLevel = 1
            End Select
            ' Runs after every case, Case Else included. It is skipped when the Select throws,
            ' which jumps to the outer Catch. Start on a running service throws
            ' InvalidOperationException, which is only traced. No wait follows, so the service may
            ' still be starting when the method returns.
            Try
                'restart the service
                Using WindowsUpdateService As New ServiceController(WIN_UPDATE_SERVICE_NAME)
                    WindowsUpdateService.Start()
                End Using
            Catch ex As Exception
                traceSvc.WriteTraceException(ex, "Service start error in modWindowsUpdate - SetWindowsUpdate: {0}", ex.Message)
            End Try
        Catch ex As Exception
            ' Any exception from the cases ends here. The restart above is skipped, and the
            ' returned message carries ex.Message.
            LogError.LogAgentEvent(0, EventLogEntryType.Error, "Set Windows Update Error: " & ex.Message)
            traceSvc.WriteTraceException(ex, "General error in modWindowsUpdate - SetWindowsUpdate: {0}", ex.Message)
            R = "Windows Update Error: " & ex.Message
            ErrorLevel = 1
        End Try
        traceSvc.WriteTrace("Exiting modWindowsUpdate - SetWindowsUpdate(); Return value: {0}", R)
        Return R
    End Function

    ''' <summary>
    ''' Edits the machine-wide SettingsPageVisibility string, written as "hide:" or "showonly:"
    ''' followed by pages separated by semicolons. The goal is that the windowsupdate page is hidden
    ''' for "1" and shown for anything else. Matching is done on a lowered copy with trailing
    ''' semicolons removed, and any exception is traced without rethrowing.
    ''' </summary>
    Private Sub Windows10ToggleUX(ByVal Parameter As String)
        Try
            Using ExplorerPolicies As RegistryKey = Registry.LocalMachine.CreateSubKey(MICROSOFT_WINDOWS_CURRENTVERSION_POLICIES_EXPLORER_REGISTRY_KEY)
                ' CStr of a missing value gives Nothing, which the IsNullOrEmpty check sends to
                ' the no-settings branch.
                Dim origPageSettings As String = CStr(ExplorerPolicies.GetValue("SettingsPageVisibility"))

                If Not String.IsNullOrEmpty(origPageSettings) Then
                    ' Lowering makes "hide", "showonly" and "windowsupdate" match in any case, and
                    ' trimming avoids an empty last page. For example, "Hide:Bluetooth;" becomes
                    ' "hide:bluetooth".
                    Dim currentPageSettings As String = origPageSettings.ToLower.TrimEnd(";"c)

                    'Get all of the options for the settings page visibility
                    Dim settingsVisibilityOptions() As String = currentPageSettings.Split(":")
                    ' A value without a colon splits into one part only. Reading index 1 below
                    ' then throws, and the outer Catch traces it without writing anything.
                    Dim visibilityOptionsType As String = settingsVisibilityOptions(0)

                    'Get the pages affected by the option
                    Dim affectedPages As IList(Of String)
                    ' "hide:" or "showonly:" with nothing after the colon gives an empty second
                    ' part.
                    If Not String.IsNullOrEmpty(settingsVisibilityOptions(1)) Then
                        affectedPages = New List(Of String)(settingsVisibilityOptions(1).Split(";"c))
                    Else 'showonly: or hide: with no pages listed
                        affectedPages = Nothing
                    End If

                    Select Case Parameter
                        Case "1" 'hide the windows update
                            If visibilityOptionsType = "hide" Then
                                'add windowsupdate to the currently hidden pages if affectedPages is not nothing
                                If affectedPages IsNot Nothing Then
                                    ' For example, "hide:bluetooth" becomes
                                    ' "hide:bluetooth;windowsupdate". If the page is already
                                    ' listed, the value is written back only lowered and trimmed.
                                    If Not affectedPages.Contains("windowsupdate") Then 'make sure windowsupdate isn't already hidden
                                        currentPageSettings = String.Format("{0};windowsupdate", currentPageSettings)
                                    End If
                                Else
                                    ' An empty hide list is replaced outright.
                                    currentPageSettings = "hide:windowsupdate"
                                End If
                            ElseIf visibilityOptionsType = "showonly" Then
                                'remove windowsupdate from the currently shown pages if affectedPages is not nothing
                                If affectedPages IsNot Nothing Then
                                    ' For example, "showonly:display;windowsupdate" is rebuilt as
                                    ' "showonly:display;", and the write trims it to
                                    ' "showonly:display". An empty showonly list, or any other
                                    ' prefix, is written back unchanged apart from lowering and
                                    ' trimming.
                                    If affectedPages.Contains("windowsupdate") Then
                                        affectedPages.Remove("windowsupdate")
                                        currentPageSettings = String.Format("{0}:", visibilityOptionsType)

                                        For Each visiblePage As String In affectedPages
                                            currentPageSettings = String.Format("{0}{1};", currentPageSettings, visiblePage)
                                        Next
                                    End If
                                End If

                            End If

                            'set settings
                            ExplorerPolicies.SetValue("SettingsPageVisibility", currentPageSettings.TrimEnd(";"c))
                        Case Else 'Anything that's not hide
                            'turn off hide or showonly

                            If visibilityOptionsType = "showonly" Then
                                ' For example, "showonly:display" becomes
                                ' "showonly:display;windowsupdate". An empty showonly list becomes
                                ' "showonly:windowsupdate".
                                If affectedPages IsNot Nothing Then
                                    If Not affectedPages.Contains("windowsupdate") Then 'make sure windowsupdate isn't already listed
                                        currentPageSettings = String.Format("{0};windowsupdate", currentPageSettings)
                                    End If
                                Else
                                    currentPageSettings = "showonly:windowsupdate"
                                End If

                                ExplorerPolicies.SetValue("SettingsPageVisibility", currentPageSettings)
                            ElseIf visibilityOptionsType = "hide" Then
                                If affectedPages IsNot Nothing Then
                                    ' For example, "hide:windowsupdate" leaves an empty list. The
                                    ' loop adds nothing, and the value is written back as "hide:".
                                    ' When the page is not listed, nothing is written.
                                    If affectedPages.Contains("windowsupdate") Then 'remove windowsupdate from hide options
                                        affectedPages.Remove("windowsupdate")
                                        currentPageSettings = String.Format("{0}:", visibilityOptionsType)

                                        For Each visiblePage As String In affectedPages
                                            currentPageSettings = String.Format("{0}{1};", currentPageSettings, visiblePage)
                                        Next

                                        ExplorerPolicies.SetValue("SettingsPageVisibility", currentPageSettings.TrimEnd(";"c))
                                    End If
                                Else
                                    'hide: with no pages listed, remove the setting
                                    ExplorerPolicies.DeleteValue("SettingsPageVisibility", False)
                                End If
                            End If
                    End Select
                Else 'No current settings
                    ' With no existing value, only a hide request writes, because the page is
                    ' already shown.
                    If Parameter = "1" Then
                        ExplorerPolicies.SetValue("SettingsPageVisibility", "hide:windowsupdate")
                    End If
                End If
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "Error in modWindowsUpdate - Windows10ToggleUX")
        End Try
    End Sub

    ''' <summary>
    ''' Runs only on major version 10 and later. On earlier versions it does nothing.
    ''' </summary>
    Public Sub ApplyWindows10Options()
        If Environment.OSVersion.Version.Major >= 10 Then
            'Set Service Branch and Deferments based on the install policy
            Dim currentWindowsBuild As Integer
            Using currentWindowsVersionKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                If currentWindowsVersionKey IsNot Nothing Then
                    ' A missing key or ReleaseId leaves 0, which skips the branch and deferral
                    ' steps. A ReleaseId of "1809" converts to 1809 and passes the check below.
                    currentWindowsBuild = Convert.ToInt32(currentWindowsVersionKey.GetValue("ReleaseId", 0))
                End If
            End Using

            'Make sure the feature is supported. These settings are only applied from the 1703 build on.
            If currentWindowsBuild >= 1703 Then
                ConfigureServiceBranch()
                ConfigurePatchDeferments()
            End If

            'Only apply these Windows 10 settings
            'if not running on a Windows Server
            If Not IsOS(OSTYPE.WIN_ALL_VER_SERVER) Then
                ' Whatever the build number, this step depends only on the server check.
                ApplyWindows10UpdateServiceSettings()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes BranchReadinessLevel only for the two branches matched below. NotConfigured and any
    ''' other branch leave the value as it is, and write failures are swallowed.
    ''' </summary>
    Private Sub ConfigureServiceBranch()
        'Feature Flag: https://technet.microsoft.com/en-us/windows-server-docs/get-started/windows-10-release-information#windows-feature-update-lifecycle-and-branching
        If PatchingSystem.InstallPolicy.ServiceBranch <> PatchingSystem.ReleaseBranch.NotConfigured Then
            Using WindowsUpdateKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\WindowsUpdate\UX\Settings")
                If WindowsUpdateKey IsNot Nothing Then
                    Select Case PatchingSystem.InstallPolicy.ServiceBranch
                        Case PatchingSystem.ReleaseBranch.CurrentBranch
                            Try
                                WindowsUpdateKey.SetValue("BranchReadinessLevel", 16)
                            Catch
                            End Try
                        Case PatchingSystem.ReleaseBranch.SlowRing
                            Try
                                WindowsUpdateKey.SetValue("BranchReadinessLevel", 32)
                            Catch
                            End Try
                    End Select
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Each delay is written only when it is zero or more, so a negative delay leaves the existing
    ''' value alone, while 0 is written as a real value. Write failures are swallowed one by one.
    ''' </summary>
    Private Sub ConfigurePatchDeferments()
        Using WindowsUpdateKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\WindowsUpdate\UX\Settings")
            If WindowsUpdateKey IsNot Nothing Then
                'Flag: https://technet.microsoft.com/en-us/windows-server-docs/get-started/waas-configure-feature-updates-wufb#configure-feature-updates

                'Only configure a defer value if it is valid
                If PatchingSystem.InstallPolicy.FeatureUpdatesDelay >= 0 Then
                    Try
                        WindowsUpdateKey.SetValue("DeferFeatureUpdatesPeriodInDays", PatchingSystem.InstallPolicy.FeatureUpdatesDelay)
                    Catch
                    End Try
                End If

                'Only configure a defer value if it is valid
                If PatchingSystem.InstallPolicy.QualityUpdatesDelay >= 0 Then
                    Try
                        WindowsUpdateKey.SetValue("DeferQualityUpdatesPeriodInDays", PatchingSystem.InstallPolicy.QualityUpdatesDelay)
                    Catch
                    End Try
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Order matters here. The start type must allow a start before the start is tried, and must be
    ''' Disabled before the stop. Both failure exits put the original type back at once; on success,
    ''' a separate thread restores it.
    ''' </summary>
    Private Sub ApplyWindows10UpdateServiceSettings()
        'Windows 10 reads its update policy from the HKLM. To have the policy applied we start the
        'Windows Update service (wuauserv), have it check for updates using the PowerShell command
        'below (or UsoClient.exe if PowerShell isn't available), and then stop the service again
        'so updates aren't downloaded by the policy.

        LogEvent("Setting Windows 10 Update service Auto-Update policy.", False, False)

        'Make sure the service to start is set to Manual so its service state is respected.
        Dim currentStartType As WindowsServiceStartType = GetWindowsUpdateServiceStartType()
        ' Any type other than Manual, Disabled included, is switched, and the original is kept in
        ' currentStartType for later restoring.
        If currentStartType <> WindowsServiceStartType.MANUAL Then
            LogEvent("Setting Windows Update Service startup type to 'Manual' so we can start the service to apply policy.", True, False)
            SetWindowsUpdateServiceStartType(WindowsServiceStartType.MANUAL)
        End If

        Dim serviceStarted As Boolean = TryStartWindowsUpdateService("ApplyWindows10UpdateServiceSettings")
        If Not (serviceStarted) Then
            LogAgentEvent(0, EventLogEntryType.Error, "Unable to start windows update service to set auto-update policy. Some settings may not apply until the service starts and checks for updates.")
            ' When the start fails, the original type is restored and nothing else runs.
            SetWindowsUpdateServiceStartType(currentStartType)
            Return
        Else
            'Disable the startup type so after we stop the service it stops and doesn't restart to download updates.
            LogEvent("Setting Windows Update startup type to 'Disabled' so we can stop the service after applying the policy. This stops the service from downloading updates.", False, False)
            SetWindowsUpdateServiceStartType(WindowsServiceStartType.DISABLED)
        End If

        Dim serviceStopped As Boolean = False
        Try
            'We want the service to set the registry keys by scanning for updates.
            'We verify powershell is available before we call / shell it.
            Using PowerShellKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\PowerShell")
                ' If the PowerShell key exists, the COM DetectNow call is used. Without it,
                ' UsoClient.exe startscan runs from system32.
                If PowerShellKey IsNot Nothing Then
                    LogEvent("Running PowerShell command to have Windows Update service check for updates which will apply registry settings.", False, False)
                    RunProcess("powershell.exe", "-Command ""(New-Object -ComObject Microsoft.Update.AutoUpdate).DetectNow()""", 0, "", True, "", "", "", False)
                Else 'Use the old style
                    LogEvent("Running UsoClient command to have Windows Update service check for updates which will apply registry settings.", False, False)
                    RunProcess("CMD.exe", "/C ""CD /D ""%windir%\system32"" && UsoClient.exe startscan""", 0, "", True, "", "", "", False)
                End If
            End Using

            LogEvent("Stopping Windows Update service to block the download of updates after applying policy from registry settings.", False, False)

            'Stop the service again to stop it from downloading the updates per policy which was set.
            'This assumes the service wasn't started before the process kicked off.
            serviceStopped = StopWindowsUpdateService()
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "Error in modWindowsUpdate - ApplyWindows10UpdateServiceSettings")
        End Try
        ' serviceStopped also stays False when StopWindowsUpdateService throws, for example when
        ' its wait times out. So that case restores the start type here as well.
        If Not (serviceStopped) Then
            LogAgentEvent(0, EventLogEntryType.Error, "Unable to force windows update service to stop checking for updates while setting the auto-update policy.")
            SetWindowsUpdateServiceStartType(currentStartType)
            Return
        End If

        LogEvent("Creating background worker to accomplish the post windows update setting restart action.", False, False)

        'We create a background worker to restart the service.
        'Within the background worker we then restart the service.
        Dim postWindowsUpdateThread As New Thread(AddressOf AccomplishPostWindowsUpdateSettingRestart)
        ' currentStartType is passed as the thread's argument. A new Thread is a foreground thread
        ' unless IsBackground is set, so it keeps the process alive through its 10 second wait.
        postWindowsUpdateThread.Start(currentStartType)
    End Sub

    ''' <summary>
    ''' Runs on its own thread. In .NET an unhandled exception on any thread ends the process,
    ''' and StartWindowsUpdateService can throw when its 30 second wait runs out, so that call is
    ''' wrapped and a throw counts as a failed start.
    ''' </summary>
    Private Sub AccomplishPostWindowsUpdateSettingRestart(windowsStartType As WindowsServiceStartType)
        LogEvent("Background Worker: AccomplishPostWindowsUpdateSettingRestart: Waiting 10 seconds to restart service.", False, False)

        Thread.Sleep(10000) 'Wait 10 seconds for everything to sort with the service to make sure it gets the new settings from the registry.

        LogEvent("Background Worker: AccomplishPostWindowsUpdateSettingRestart: Resetting registry value for Windows Update service start type.", False, False)
        ' Restores the type saved before the switches to Manual and Disabled.
        SetWindowsUpdateServiceStartType(windowsStartType)

        ' Only an original type other than Manual draws the warning, because Manual is the type
        ' this code needs in order to start the service.
        If windowsStartType <> WindowsServiceStartType.MANUAL Then
            LogAgentEvent(0, EventLogEntryType.Warning, $"The Windows Update service had a startup type set to '{[Enum].GetName(GetType(WindowsServiceStartType), windowsStartType)}' prior to setting auto-update policy. The patching system requires this service to be running to manage and install patches. Please inform your administrator that this setting should be changed back to 'MANUAL' and the service may need started.")
        End If

        LogEvent("Background Worker: AccomplishPostWindowsUpdateSettingRestart: Trying to start the Windows Update service if it is not already running.", False, False)

        ' If the original type was Disabled, Start fails and is logged, and the wait then times
        ' out. TryStartWindowsUpdateService turns that into False, so the error below is logged.
        Dim serviceStarted As Boolean = TryStartWindowsUpdateService("AccomplishPostWindowsUpdateSettingRestart")
        If Not (serviceStarted) Then
            LogAgentEvent(0, EventLogEntryType.Error, "Unable to start the Windows Update service. This will cause patching to fail.")
            Return
        End If

        LogEvent("Background Worker: AccomplishPostWindowsUpdateSettingRestart: Windows Update service verified running. End of background worker.", False, False)
    End Sub

    ''' <summary>
    ''' Checks every installed service with an ordinal, case-sensitive comparison, so "WUAUSERV"
    ''' would not match "wuauserv".
    ''' </summary>
    Public Function DoesServiceExists(ByVal serviceName As String) As Boolean
        For Each serviceController As ServiceController In ServiceController.GetServices()
            If serviceController.ServiceName.Equals(serviceName) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' True means stopped or absent, since a missing service counts as stopped. A service whose
    ''' CanStop is False returns False. A start in progress is waited out before Stop is sent. If a
    ''' wait runs out, the caller gets an exception rather than False.
    ''' </summary>
    Public Function StopWindowsUpdateService() As Boolean

        If Not (DoesServiceExists(WIN_UPDATE_SERVICE_NAME)) Then
            Return True
        End If

        Using windowsUpdateService As New ServiceController(WIN_UPDATE_SERVICE_NAME)
            If (windowsUpdateService Is Nothing) OrElse (windowsUpdateService.Status) = ServiceControllerStatus.Stopped Then
                Return True
            End If

            If Not (windowsUpdateService.CanStop) Then
                Return False
            End If

            If windowsUpdateService.Status = ServiceControllerStatus.StartPending Then
                windowsUpdateService.WaitForStatus(ServiceControllerStatus.Running, ServiceStateWaitTime)
            End If

            'Only call Stop if the service is not already stopped or stopping.
            If (windowsUpdateService.Status <> ServiceControllerStatus.Stopped) AndAlso (windowsUpdateService.Status <> ServiceControllerStatus.StopPending) Then
                Try
                    windowsUpdateService.Stop()
                Catch ex As Exception
                    ' A failed Stop is only logged. The wait below still decides the result.
                    LogAgentEvent(0, EventLogEntryType.Error, "Unable to stop the Windows Update service via ServiceController.Stop().")
                End Try
            End If

            'Wait for the service to stop.
            windowsUpdateService.WaitForStatus(ServiceControllerStatus.Stopped, ServiceStateWaitTime)

            ' WaitForStatus refreshes Status, so this reads the state after the wait.
            Return (windowsUpdateService.Status = ServiceControllerStatus.Stopped)
        End Using
    End Function

    ''' <summary>
    ''' StartWindowsUpdateService for callers that must go on: a throw (its wait running out) is
    ''' traced under caller and counts as a failed start.
    ''' </summary>
    Private Function TryStartWindowsUpdateService(ByVal caller As String) As Boolean
        Try
            Return StartWindowsUpdateService()
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "Error in modWindowsUpdate - " & caller)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False for a missing service. A stop in progress is waited out before Start. A failed
    ''' Start is logged, and the wait then decides the result, throwing on timeout instead of
    ''' returning False.
    ''' </summary>
    Public Function StartWindowsUpdateService() As Boolean

        If Not (DoesServiceExists(WIN_UPDATE_SERVICE_NAME)) Then
            Return False
        End If

        Using windowsUpdateService As New ServiceController(WIN_UPDATE_SERVICE_NAME)
            If windowsUpdateService Is Nothing Then
                Return False
            End If

            If windowsUpdateService.Status = ServiceControllerStatus.StopPending Then
                windowsUpdateService.WaitForStatus(ServiceControllerStatus.Stopped, ServiceStateWaitTime)
            End If

            'Only call Start if the service is not already starting or running.
            If (windowsUpdateService.Status <> ServiceControllerStatus.StartPending) AndAlso (windowsUpdateService.Status <> ServiceControllerStatus.Running) Then
                Try
                    windowsUpdateService.Start()
                Catch ex As Exception
                    LogAgentEvent(0, EventLogEntryType.Error, "Unable to start the Windows Update service via ServiceController.Start().")
                End Try
            End If

            'Wait for the service to start.
            windowsUpdateService.WaitForStatus(ServiceControllerStatus.Running, ServiceStateWaitTime)

            Return (windowsUpdateService.Status = ServiceControllerStatus.Running)
        End Using
    End Function

    Public Enum WindowsServiceStartType
        'These values match the service's Start registry value.
        BOOT = 0
        SYSTEM = 1
        AUTOMATIC = 2
        MANUAL = 3
        DISABLED = 4
    End Enum

    ''' <summary>
    ''' Reads Start as text and maps "0" through "4" onto the enum. A missing key, a missing value
    ''' (default 3) or any other value, such as 5, gives MANUAL.
    ''' </summary>
    Public Function GetWindowsUpdateServiceStartType() As WindowsServiceStartType
        Using WinUpdateKey As RegistryKey = Registry.LocalMachine.OpenSubKey(WIN_UPDATE_SERVICE_HKLM_REG_KEY)
            'If the value is missing, then this is same as having a manual start.
            If WinUpdateKey Is Nothing Then
                Return WindowsServiceStartType.MANUAL
            End If

            'Get the registry value
            Dim Start As String = WinUpdateKey.GetValue("Start", 3).ToString

            Select Case Start
                Case "0"
                    Return WindowsServiceStartType.BOOT
                Case "1"
                    Return WindowsServiceStartType.SYSTEM
                Case "2"
                    Return WindowsServiceStartType.AUTOMATIC
                Case "3"
                    Return WindowsServiceStartType.MANUAL
                Case "4"
                    Return WindowsServiceStartType.DISABLED
                Case Else
                    Return WindowsServiceStartType.MANUAL
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Writes the enum's number as the Start DWORD, opening the key for writing and creating it if
    ''' needed. Only access-denied and security exceptions are logged. Other exceptions reach the
    ''' caller, and when that happens the key is not closed.
    ''' </summary>
    Private Sub SetWindowsUpdateServiceStartType(startTypeValue As WindowsServiceStartType)
        Dim WinUpdateKey As RegistryKey = Registry.LocalMachine.OpenSubKey(WIN_UPDATE_SERVICE_HKLM_REG_KEY, True)

        'Was not able to open the service's registry key so we try to create it
        If WinUpdateKey Is Nothing Then
            WinUpdateKey = Registry.LocalMachine.CreateSubKey(WIN_UPDATE_SERVICE_HKLM_REG_KEY)
        End If

        Try
            WinUpdateKey.SetValue("Start", startTypeValue, RegistryValueKind.DWord)
        Catch ex As UnauthorizedAccessException
            LogAgentEvent(0, EventLogEntryType.Error, $"Unable to set 'HKLM\{WIN_UPDATE_SERVICE_HKLM_REG_KEY}\Start' registry key to value {startTypeValue} due to unauthorization from the system.")
        Catch ex As Security.SecurityException
            LogAgentEvent(0, EventLogEntryType.Error, $"Unable to set 'HKLM\{WIN_UPDATE_SERVICE_HKLM_REG_KEY}\Start' registry key to value {startTypeValue} due to invalid security for the application.")
        End Try
        WinUpdateKey.Close()
    End Sub

    ''' <summary>
    ''' Returns version 0.0 when the agent info cannot be created or read, or when the text is
    ''' empty. Otherwise the text is parsed by Version, which throws for text that is not a version.
    ''' </summary>
    Public Function GetWindowsUpdateAgentVersion() As Version
        Dim rawVersion As String = String.Empty
        Try
            'use the Windows API to get the Windows Update Agent version
            Dim windowsUpdateAgentInfo As New WUApiLib.WindowsUpdateAgentInfo
            rawVersion = CStr(windowsUpdateAgentInfo.GetInfo("ProductVersionString"))
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "Error with Windows Update Agent missing or too old.")
            LogEvent("Windows Update Version Agent missing or too old.", False, False)
        End Try

        If String.IsNullOrEmpty(rawVersion) Then
            Return New Version()
        End If

        Return New Version(rawVersion)
    End Function

    ''' <summary>
    ''' Returns True only when every stored feature-update registry setting applies. Each applied
    ''' setting is deleted from the repository. A failed one is logged and kept for a later call. If
    ''' anything changed, the service is stopped and started; an exception, including a wait timeout
    ''' there, returns False.
    ''' </summary>
    Public Function TryApplyingFeatureUpdateRegistrySettings() As Boolean
        Try
            ' Assigning to the function name sets the return value without leaving. The loop can
            ' lower it to False but never raises it back.
            TryApplyingFeatureUpdateRegistrySettings = True
            Dim HasChanged As Boolean = False

            For Each l As RegistrySetting In PatchingRepo.GetRegistrySettings(RegistrySetting.RegistrySettingCategoryType.FeatureUpdate)
                If TryApplyingPatchRegistrySettings(l) Then
                    HasChanged = True

                    'Remove it from the database since we just applied it.
                    PatchingRepo.DeleteRegistrySetting(l)
                Else
                    LogAgentEvent(AgentConstants.LogSection.Commands, EventLogEntryType.Error, $"Unable to set registry setting back after Feature Update. Update Config should set these values back. Manual update may be required. FullRegistryPath:'{l.FullRegistryPath}', ValueName: '{l.ValueName}', DataToSet:'{l.DataToSet}'")
                    TryApplyingFeatureUpdateRegistrySettings = False
                End If
            Next

            If HasChanged Then
                ' Both return values are ignored. Only an exception from either call changes the
                ' result.
                StopWindowsUpdateService()
                StartWindowsUpdateService()
            End If
        Catch ex As Exception
            LogAgentEvent(AgentConstants.LogSection.Commands, EventLogEntryType.Error, $"Setting Post-Feature Update Registry Settings {ex.Message}")
            Return False
        End Try
    End Function

    Private Sub EnableSecurityCenterUpdateNotifications()
        Try
            Using SecurityCenterKey As RegistryKey = Registry.LocalMachine.CreateSubKey(MICROSOFT_SECURITYCENTER_REGISTRY_KEY)
                ' The False argument makes a missing value no error, and ?. skips a key that came
                ' back as Nothing.
                SecurityCenterKey?.DeleteValue("UpdatesDisableNotify", False)
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, $"Error in modWindowsUpdate - SetWindowsUpdate - {NameOf(EnableSecurityCenterUpdateNotifications)}")
        End Try
    End Sub

    Private Sub DisableSecurityCenterUpdateNotifications()
        Try
            Using SecurityCenterKey As RegistryKey = Registry.LocalMachine.CreateSubKey(MICROSOFT_SECURITYCENTER_REGISTRY_KEY)
                ' Writes 1 to the same value that EnableSecurityCenterUpdateNotifications deletes.
                SecurityCenterKey?.SetValue("UpdatesDisableNotify", 1)
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, $"Error in modWindowsUpdate - SetWindowsUpdate - {NameOf(DisableSecurityCenterUpdateNotifications)}")
        End Try
    End Sub

    ''' <summary>
    ''' Removes NoWindowsUpdate from the Explorer policies of each loaded user hive. Names ending in
    ''' Classes, and names of 10 characters or fewer such as .DEFAULT or S-1-5-18, are skipped. A
    ''' hive that fails is traced and the loop goes on, but a Nothing key ends the loop for all
    ''' remaining hives.
    ''' </summary>
    Private Sub EnableWindowsUpdateUIAccess()
        Dim SubKeys As String() = Registry.Users.GetSubKeyNames()
        For Each userHive As String In SubKeys
            Try
                If userHive.EndsWith("Classes") OrElse userHive.Length <= 10 Then Continue For
                Using WindowsOrganisation As RegistryKey = Registry.Users.CreateSubKey($"{userHive}\{MICROSOFT_WINDOWS_CURRENTVERSION_POLICIES_EXPLORER_REGISTRY_KEY}")
                    If WindowsOrganisation Is Nothing Then Exit For
                    Try
                        WindowsOrganisation.DeleteValue("NoWindowsUpdate", False)
                    Catch ex As Exception
                        traceSvc.WriteTraceException(ex, $"Error in modWindowsUpdate - SetWindowsUpdate - {NameOf(EnableWindowsUpdateUIAccess)} - Delete NoWindowsUpdate key")
                    End Try
                End Using
            Catch ex As Exception
                traceSvc.WriteTraceException(ex, $"Error in modWindowsUpdate - SetWindowsUpdate - {NameOf(EnableWindowsUpdateUIAccess)}")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Works like EnableWindowsUpdateUIAccess, with the same hive filter. It sets NoWindowsUpdate
    ''' to 1 in each kept hive, creating the policy key if needed.
    ''' </summary>
    Private Sub DisableWindowsUpdateUIAccess()
        Dim SubKeys As String() = Registry.Users.GetSubKeyNames()
        For Each userHive As String In SubKeys
            Try
                If userHive.EndsWith("Classes") OrElse userHive.Length <= 10 Then Continue For
                Using WindowsOrganisation As RegistryKey = Registry.Users.CreateSubKey($"{userHive}\{MICROSOFT_WINDOWS_CURRENTVERSION_POLICIES_EXPLORER_REGISTRY_KEY}")
                    If WindowsOrganisation Is Nothing Then Exit For
                    WindowsOrganisation.SetValue("NoWindowsUpdate", 1)
                End Using
            Catch ex As Exception
                traceSvc.WriteTraceException(ex, $"Error in modWindowsUpdate - SetWindowsUpdate - {NameOf(DisableWindowsUpdateUIAccess)}")
            End Try
        Next
    End Sub

    Private Sub EnableActionCenter()
        Try
            Using ExplorerPolicies As RegistryKey = Registry.LocalMachine.CreateSubKey(MICROSOFT_WINDOWS_CURRENTVERSION_POLICIES_EXPLORER_REGISTRY_KEY)
                ' Deletes the machine-wide HideSCAHealth that DisableActionCenter sets. Failures
                ' are only traced.
                ExplorerPolicies?.DeleteValue("HideSCAHealth", False)
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, $"Error in modWindowsUpdate - SetWindowsUpdate - {NameOf(EnableActionCenter)}")
        End Try
    End Sub

    Private Sub DisableActionCenter()
        Try
            Using ExplorerPolicies As RegistryKey = Registry.LocalMachine.CreateSubKey(MICROSOFT_WINDOWS_CURRENTVERSION_POLICIES_EXPLORER_REGISTRY_KEY)
                ' Sets HideSCAHealth to 1 machine-wide. EnableActionCenter deletes it again.
                ExplorerPolicies?.SetValue("HideSCAHealth", 1)
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, $"Error in modWindowsUpdate - SetWindowsUpdate - {NameOf(DisableActionCenter)}")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the policy key without creating it, so nothing happens when the key is absent. The
    ''' service is stopped when either address exists, and again from the AU check only if that
    ''' first stop did not report success. The service is not started here; SetWindowsUpdate starts
    ''' it afterwards.
    ''' </summary>
    Private Sub DisableWSUS()
        Using Policies = Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate", True)
            If Policies Is Nothing Then Return

            ' The sentinel default tells a missing value apart from an empty one, and an empty
            ' value counts as present.
            Dim wuServerValue As String = Policies.GetValue("WUServer", "DOES_NOT_EXIST").ToString()
            Dim wuStatusServerValue As String = Policies.GetValue("WUStatusServer", "DOES_NOT_EXIST").ToString()

            Dim serviceStopped As Boolean = False
            If (Not (wuServerValue = "DOES_NOT_EXIST")) OrElse
                (Not (wuStatusServerValue = "DOES_NOT_EXIST")) Then
                serviceStopped = StopWindowsUpdateService()
            End If

            Try
                Policies.DeleteValue("WUServer", False)
            Catch
            End Try

            Try
                Policies.DeleteValue("WUStatusServer", False)
            Catch
            End Try

            Using AU As RegistryKey = Policies.OpenSubKey("AU", True)
                If AU IsNot Nothing Then

                    'If the WindowsUpdate Service is not already stopped, then stop it.
                    If Not (serviceStopped) AndAlso (Convert.ToInt32(AU.GetValue("UseWUServer", 0)) <> 0) Then
                        StopWindowsUpdateService()
                    End If

                    Try
                        AU.DeleteValue("UseWUServer", False)
                    Catch
                    End Try
                End If
            End Using
        End Using
    End Sub

End Module

''' <summary>
''' Checks that the Windows Update Agent is at least the version the patching code needs for full
''' functionality.
''' </summary>
Public Class MinimumWUAInstaller
    ''' <summary>
    ''' Versions are compared part by part, so 7.2.6001.787 counts as older and 7.2.6002.0 as newer.
    ''' </summary>
    Public Shared ReadOnly MinimumVersion As New Version("7.2.6001.788")

    ''' <summary>
    ''' The agent's version when it is the minimum or newer; text starting "Error" when it is older
    ''' or missing, as the agent has no installer of its own to run.
    ''' </summary>
    Public Function InstallMinimumWUA() As String
        ' A missing or unreadable agent comes back as 0.0, which is below the minimum and returns
        ' the error text.
        Dim installed As Version = GetWindowsUpdateAgentVersion()
        If installed >= MinimumVersion Then Return String.Format("Windows Update Agent {0} is installed.", installed)
        Return String.Format("Error: Windows Update Agent {0} is older than {1}.", installed, MinimumVersion)
    End Function
End Class
End Namespace
