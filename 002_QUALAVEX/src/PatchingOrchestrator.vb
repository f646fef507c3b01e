' Runs the agent's third-party software patching cycle, computes the schedule windows for install,
' software and reboot policies, and reports patch state to the server. TryRunPatchingCycle asks
' the server which definitions to remove or update and fills the shared pending lists on
' PatchingSystem. It then calls PromptForReboot, which either prompts through a root console's
' tray or starts a countdown thread; RunPendingThirdPartyPatches later works through those lists.
' ScheduleNextInstallWindow resolves up to three cached policies and computes each next window
' start with the monthly, custom-day, days-after and weekday helpers. The remaining routines read
' registry state, run policy scripts and wait for their results, or wrap a single server exchange:
' CommandBuilder.SendInfo followed by AgentCommands.ProcessIncomingCommands. State lives in
' PatchingSystem and is saved through modRepositories.PatchingRepo, so PatchStats must be set, as
' SyncPatchingStats does, before the Set… flag methods run.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Microsoft.Win32
Imports EvvaLin.Interfaces
Imports MeldeLix.Constants
Imports MeldeLix.Patching
Imports QUALAVEX

Friend Module PatchingOrchestrator
    ''' <summary>
    ''' Compares the stored patch stats with two values read fresh from this machine and sends only
    ''' the fields that differ. The stored copy comes from the repository, or from the server
    ''' through FetchPatchingStats when the repository has none.
    ''' </summary>
    Public Sub SyncPatchingStats()
        Dim Current As PatchingStats = modRepositories.PatchingRepo.GetPatchingStats()
        If Current Is Nothing Then
            Current = FetchPatchingStats()
        End If

        PatchingSystem.PatchStats = Current
        Dim Current2 As New PatchingStats()
        ' The new instance carries only these two live readings; WSUSEnabled becomes 1 or 0 from
        ' IsRebootSuppressed.
        Current2.WSUSEnabled = Convert.ToInt32(IsRebootSuppressed())
        Current2.WUAVersion = modWindowsUpdate.GetWindowsUpdateAgentVersion()

        Dim Differences As NameValueCollection = Current2.GetDifferences(Current)

        ' With no difference nothing is sent or saved, and PatchStats keeps the stored copy
        ' assigned above.
        If Differences IsNot Nothing AndAlso Differences.Count <> 0 Then
            Dim Parsed As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdSendPatchInfo, Differences, "")
            Dim responses As List(Of String) = Nothing
            AgentCommands.ProcessIncomingCommands(Parsed, responses)
            ' A first pipe-separated field equal to this table string is the reply
            ' SendPatchingCommand treats as a rejection; in that case the new stats are not
            ' persisted, yet the in-memory copy below is still replaced.
            If Parsed.Split(New Char() {"|"c})(0) <> StringTable.GetString(37704) Then
                modRepositories.PatchingRepo.UpdatePatchingStats(Current2)
            End If
            PatchingSystem.PatchStats = Current2
        End If
    End Sub

    ''' <summary>
    ''' With no root console to show a tray prompt, the reboot deadline is enforced by a background
    ''' countdown; otherwise that console's tray gets the prompt with the policy's full deadline.
    ''' </summary>
    Public Function PromptForReboot() As Boolean
        Dim userSid As String = ""
        Dim rootConsole As clsConsoles = Main.FindRootConsole(userSid, True)
        If rootConsole Is Nothing Then
            AgentMaintenance.AppendRotatingLog(StringTable.GetString(68093))
            ' IsBackground lets the process exit without waiting for this thread, which can
            ' otherwise sleep through the whole deadline.
            Dim countdownThread As New Thread(Sub() RebootCountdownWorker()) With {.IsBackground = True}
            countdownThread.Start()
        Else
            ShowRebootPrompt(rootConsole.Tray, PatchingSystem.SoftwarePolicy.RebootDeadline)
        End If
    End Function

    ''' <summary>
    ''' Matches installed software against a definition's search tree with one child node left out.
    ''' The new root gets a copy of the child list, so RemoveAt changes only the copy and the
    ''' definition's own tree, which RunPendingThirdPartyPatches searches again, stays whole; no
    ''' other setting of the original root is carried over.
    ''' </summary>
    Public Function FindMatchingInstalledSoftware(installedSoftwareList As List(Of IInstalledSoftware), softwareDefinition As SoftwareDefinition, patchingHost As IPatchingHost) As IInstalledSoftware
        Dim cpy As New InstallSearch()
        cpy.RootNode = New InstallSearch.AbstractSearchNode() With {
               .ChildrenNodes = New List(Of InstallSearch.AbstractSearchNode)(softwareDefinition.InstallSearchCheck.RootNode.ChildrenNodes)
        }
        ' Only the first child whose key equals the table string is removed; Exit For also stops
        ' the loop before the shrunken list can push the index out of range.
        For nodeIndex As Integer = 0 To cpy.RootNode.ChildrenNodes.Count - 1
            If cpy.RootNode.ChildrenNodes(nodeIndex).EvvaLinObjectKey = StringTable.GetString(68170) Then
                cpy.RootNode.ChildrenNodes.RemoveAt(nodeIndex)
                Exit For
            End If
        Next

        Return PatchUtilities.FindSoftwareThatMatchesSearch(installedSoftwareList, cpy, patchingHost)
    End Function

    ''' <summary>
    ''' Applies the pending lists filled by TryRunPatchingCycle: removals first, then installs or
    ''' upgrades, then a notice to the user. RebootCountdownWorker calls it when its deadline passes
    ''' with no console. JobsRunning is reported as set on the server while both loops run.
    ''' </summary>
    Public Sub RunPendingThirdPartyPatches()
        Try
            SetJobsRunning(True)

            ' One transcript and one pair of hosts serve every patch, so each failure log line
            ' carries all transcript text written so far, not only that patch's.
            Dim transcript As New StringBuilder()
            Dim patchingHost As New PatchingHost()
            Dim ultimateHost As New UltimateHost()
            Dim softwareDefinitionKey As Guid

            For Each patch As SoftwareDefinition In PatchingSystem.PendingRemoveThirdPartyPatches
                Dim properties As New Dictionary(Of String, String)()
                Dim installedSoftware As IInstalledSoftware = PatchUtilities.FindSoftwareThatMatchesSearch(patchingHost.GetInstalledSoftware(), patch.InstallSearchCheck, patchingHost)
                ' Software no longer installed has nothing to remove.
                If installedSoftware Is Nothing Then Continue For
                ' The removal steps receive the installed location under this key; no other
                ' properties are supplied.
                properties.Add(StringTable.GetString(68219), installedSoftware.InstallLocation)
                If PatchUtilities.RunSoftwareDefinitionBasics(patch.RemovalBasics, patchingHost, ultimateHost, transcript, properties, Nothing) Then
                    softwareDefinitionKey = patch.EvvaLinProductKey
                    ' Success is recorded by the product key, not by the definition's own GUID.
                    modHotfix.RecordUninstalledPatch(softwareDefinitionKey.ToString())
                    AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68199), patch.DefinitionName))
                Else
                    AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68155), patch.DefinitionName, transcript.ToString()))
                End If
            Next

            For Each patch As SoftwareDefinition In PatchingSystem.PendingUpdateThirdPartyPatches
                Dim basics As SoftwareDefinition.DefinitionBasics
                ' Upgrade steps are used only when the software is already present and the
                ' definition has them; otherwise, including a present product with no upgrade
                ' steps, the install steps run.
                If PatchUtilities.FindSoftwareThatMatchesSearch(patchingHost.GetInstalledSoftware(), patch.InstallSearchCheck, patchingHost) IsNot Nothing AndAlso patch.UpgradeBasics IsNot Nothing Then
                    basics = patch.UpgradeBasics
                Else
                    basics = patch.InstallBasics
                End If
                ' Unlike removals, install steps get the shared modHotfix.ScriptVarList and the
                ' definition's search check.
                If PatchUtilities.RunSoftwareDefinitionBasics(basics, patchingHost, ultimateHost, transcript, modHotfix.ScriptVarList, patch.InstallSearchCheck) Then
                    softwareDefinitionKey = patch.EvvaLinProductKey
                    modHotfix.RecordSuccessPatch(softwareDefinitionKey.ToString(), True, False)
                    AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68296), patch.DefinitionName))
                Else
                    AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68332), patch.DefinitionName, transcript.ToString()))
                End If
            Next

            ' JobsRunning is cleared before the user notice, so the server sees the work as
            ' finished even while the notice waits for a console.
            SetJobsRunning(False)

            Dim userSid As String = ""
            Dim rootConsole As clsConsoles = Main.FindRootConsole(userSid, True)
            ' The lists go into locals so the notice thread keeps them after the shared fields are
            ' set to Nothing below.
            Dim removed As List(Of SoftwareDefinition) = PatchingSystem.PendingRemoveThirdPartyPatches
            Dim updated As List(Of SoftwareDefinition) = PatchingSystem.PendingUpdateThirdPartyPatches
            If rootConsole IsNot Nothing Then
                ShowUpdateNotice(rootConsole.Tray, removed, updated)
            Else
                AgentMaintenance.AppendRotatingLog(StringTable.GetString(68285))
                ' Without a console the notice waits on a background thread for up to two hours.
                Dim notifyThread As New Thread(Sub() TrayNotifyWorker(removed, updated)) With {.IsBackground = True}
                notifyThread.Start()
            End If

            ' The notice, now or from the worker, reads the lists taken above, so they are cleared
            ' here. An exception before this point leaves them in place.
            PatchingSystem.PendingUpdateThirdPartyPatches = Nothing
            PatchingSystem.PendingRemoveThirdPartyPatches = Nothing
        Catch e As Exception
            ' Any exception ends the run with a log line; patches later in the lists are not
            ' attempted.
            AgentMaintenance.AppendRotatingLog(StringTable.GetString(68478) & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Decides from two server queries which third-party definitions to remove and which to install
    ''' or upgrade, and starts the reboot prompt when any are pending. It returns True after a full
    ''' pass and reschedules the software policy window. It returns False when there is no software
    ''' policy, when the uptime rule blocks it or when a reply is empty; a caught exception is
    ''' logged and leaves the default False.
    ''' </summary>
    Public Function TryRunPatchingCycle() As Boolean
        Try
            Dim policy As InstallSoftwarePolicy = PatchingSystem.SoftwarePolicy
            If policy Is Nothing Then
                AgentMaintenance.AppendRotatingLog(StringTable.GetString(68381))
                Return False
            End If

            ' Options bit 4 makes uptime a precondition. Uptime() is cut to whole hours: 10800
            ' seconds gives 3, and with a policy Uptime of 3 the test 3 > 3 fails and the cycle
            ' stops; 3 hours 59 minutes also counts as 3.
            Dim promptUserToRunOutsideOfWindow As Boolean = modEnums.CheckBit(4, PatchingSystem.SoftwarePolicy.Options)
            Dim currentUptimeHours As Long = InventorySupport.Uptime() \ 3600
            Dim uptimeMet As Boolean = currentUptimeHours > PatchingSystem.SoftwarePolicy.Uptime
            If promptUserToRunOutsideOfWindow AndAlso Not uptimeMet Then
                AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68411), currentUptimeHours, PatchingSystem.SoftwarePolicy.Uptime))
                Return False
            End If
            AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68483), PatchingSystem.SoftwarePolicy.Uptime))

            ' Daytime patching is flagged both on the policy and to the server; each normal return
            ' below clears both again.
            PatchingSystem.SoftwarePolicy.InDaytimePatching = True
            SetDaytimePatching(True)

            ' Fresh lists replace any left from an earlier cycle, so pending work is rebuilt, not
            ' appended to.
            PatchingSystem.PendingRemoveThirdPartyPatches = New List(Of SoftwareDefinition)()
            PatchingSystem.PendingUpdateThirdPartyPatches = New List(Of SoftwareDefinition)()

            Dim parameters As New NameValueCollection()
            parameters.Clear()
            parameters.Add(StringTable.GetString(68720), StringTable.GetString(34978))

            Dim serverResponse As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdSendPatchInfo, parameters, "")
            Dim responses As List(Of String) = Nothing
            ' The reply is handed to ProcessIncomingCommands before it is checked for emptiness.
            AgentCommands.ProcessIncomingCommands(serverResponse, responses)
            If String.IsNullOrEmpty(serverResponse) Then
                AgentMaintenance.AppendRotatingLog(StringTable.GetString(68724))
                PatchingSystem.SoftwarePolicy.InDaytimePatching = False
                SetDaytimePatching(False)
                Return False
            End If

            Dim responseParts() As String = serverResponse.Split(New Char() {"|"c})
            If Not String.IsNullOrEmpty(responseParts(0)) Then
                ' The first field is a gzipped, comma-separated list of definition GUIDs; each is
                ' looked up in PatchingSystem.SoftwareDefinitions, and a GUID with no matching
                ' definition is ignored. An empty first field means nothing is removed.
                Dim removalIds() As String = StringUtilities.GunzipString(responseParts(0)).Split(New Char() {","c})
                For Each removalId As String In removalIds
                    For Each parsedSoftwareDefinition As SoftwareDefinition In PatchingSystem.SoftwareDefinitions
                        If removalId = parsedSoftwareDefinition.DefinitionGuid.ToString() Then
                            PatchingSystem.PendingRemoveThirdPartyPatches.Add(parsedSoftwareDefinition)
                            Exit For
                        End If
                    Next
                Next
            End If

            If parameters Is Nothing Then
                parameters = New NameValueCollection()
            End If
            parameters.Clear()
            parameters.Add(StringTable.GetString(68656), StringTable.GetString(34978))
            ' The second query reuses the collection with a different key; its first field lists
            ' the definitions to consider for install or upgrade.
            serverResponse = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdSendPatchInfo, parameters, "")
            responses = Nothing
            AgentCommands.ProcessIncomingCommands(serverResponse, responses)
            If String.IsNullOrEmpty(serverResponse) Then
                AgentMaintenance.AppendRotatingLog(StringTable.GetString(68724))
                PatchingSystem.SoftwarePolicy.InDaytimePatching = False
                SetDaytimePatching(False)
                Return False
            End If

            responseParts = serverResponse.Split(New Char() {"|"c})
            If Not String.IsNullOrEmpty(responseParts(0)) Then
                Dim patchingHost As New PatchingHost()
                Dim installedSoftwareList As List(Of IInstalledSoftware) = patchingHost.GetInstalledSoftware()
                Dim installedSoftware As IInstalledSoftware
                ' Each comma-separated entry is split on '~' into product key, a flag and a
                ' version, so an entry needs at least three fields; a shorter entry raises an
                ' exception that the outer Catch turns into a logged failure.
                Dim availableSoftwareDefinitions() As String = StringUtilities.GunzipString(responseParts(0)).Split(New Char() {","c})
                For Each availableSoftwareDefinition As String In availableSoftwareDefinitions
                    Dim available() As String = availableSoftwareDefinition.Split(New Char() {"~"c})

                    Dim definitionToInstall As SoftwareDefinition = Nothing
                    For Each parsedSoftwareDefinition As SoftwareDefinition In PatchingSystem.SoftwareDefinitions
                        ' With a version given, the first definition with that exact key and
                        ' version wins. With an empty version every definition with the key is
                        ' compared and the highest SoftwareVersion is kept: definitions 2.0, 3.1
                        ' and 2.5 for one key leave 3.1.
                        If Not String.IsNullOrEmpty(available(2)) Then
                            If parsedSoftwareDefinition.EvvaLinProductKey.ToString() = available(0) _
                                And parsedSoftwareDefinition.SoftwareVersion.ToString() = available(2) Then
                                definitionToInstall = parsedSoftwareDefinition
                                Exit For
                            End If
                        Else
                            If parsedSoftwareDefinition.EvvaLinProductKey.ToString() = available(0) Then
                                If definitionToInstall Is Nothing Then
                                    definitionToInstall = parsedSoftwareDefinition
                                ElseIf definitionToInstall.SoftwareVersion.CompareTo(parsedSoftwareDefinition.SoftwareVersion) < 0 Then
                                    definitionToInstall = parsedSoftwareDefinition
                                End If
                            End If
                        End If
                    Next

                    If definitionToInstall Is Nothing Then
                        AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68660), available(0), available(2)))
                        Continue For
                    End If

                    ' The search leaves out one child node of the definition's tree; see
                    ' FindMatchingInstalledSoftware.
                    installedSoftware = FindMatchingInstalledSoftware(installedSoftwareList, definitionToInstall, patchingHost)

                    ' Software that is not on the machine is installed only when the second field
                    ' is non-zero, and CInt throws on a non-numeric field. An installed copy at
                    ' the same or a newer version is skipped: installed 3.1 against definition 3.1
                    ' compares to 0.
                    If installedSoftware Is Nothing Then
                        If CInt(available(1)) = 0 Then
                            AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68841), definitionToInstall.DefinitionName))
                            Continue For
                        End If
                    ElseIf New MeldeLix.Utilities.SuperVersion(installedSoftware.Version).CompareTo(definitionToInstall.SoftwareVersion) >= 0 Then
                        AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(68929), definitionToInstall.DefinitionName))
                        Continue For
                    End If

                    ' Policy filters run last: bit 5 blocks installs of absent software, and bit 6
                    ' blocks definitions whose CVSS is below the policy threshold, so a score of
                    ' 6.5 is skipped under a threshold of 7. Only what passes both checks reaches
                    ' the pending list.
                    If modEnums.CheckBit(5, PatchingSystem.SoftwarePolicy.Options) AndAlso installedSoftware Is Nothing Then
                        AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(69081), definitionToInstall.DefinitionName))
                    ElseIf modEnums.CheckBit(6, PatchingSystem.SoftwarePolicy.Options) AndAlso definitionToInstall.CVSS < PatchingSystem.SoftwarePolicy.CVSS Then
                        AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(69194), definitionToInstall.DefinitionName, PatchingSystem.SoftwarePolicy.CVSS, definitionToInstall.CVSS))
                    Else
                        PatchingSystem.PendingUpdateThirdPartyPatches.Add(definitionToInstall)
                    End If
                Next
            End If

            ' Pending work goes through PromptForReboot, which either prompts at a console or
            ' starts the countdown that can end in RunPendingThirdPartyPatches.
            If PatchingSystem.PendingRemoveThirdPartyPatches.Count > 0 OrElse PatchingSystem.PendingUpdateThirdPartyPatches.Count > 0 Then
                PromptForReboot()
            Else
                AgentMaintenance.AppendRotatingLog(StringTable.GetString(69373))
            End If

            PatchingSystem.SoftwarePolicy.InDaytimePatching = False
            SetDaytimePatching(False)
            AgentMaintenance.AppendRotatingLog(StringTable.GetString(69269))
            ' Index 1 is the software policy, the same index ScheduleNextInstallWindow gives it;
            ' only that policy is rescheduled, from the current time.
            modRepositories.PatchingRepo.UpdateInstallWindowStartTime(PatchingSystem.SoftwarePolicy.NextWindowStartTime, False, 1)
            ScheduleNextInstallWindow(Now, False, True, False, False)
            Return True
        Catch ex As Exception
            AgentMaintenance.AppendRotatingLog(StringTable.GetString(69303) & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends the tray one message that lists each pending definition name, with the prompt interval
    ''' and a deadline in hours. The -1 default stands for the policy deadline;
    ''' RebootCountdownWorker passes the hours still left instead.
    ''' </summary>
    Private Sub ShowRebootPrompt(Tray As IRemoteTray, Optional RebootDeadline As Integer = -1)
        If RebootDeadline = -1 Then
            RebootDeadline = PatchingSystem.SoftwarePolicy.RebootDeadline
        End If
        ' Dim messageArgs(3) declares four slots, indexes 0 to 3, and all four are filled below.
        Dim messageArgs(3) As Object
        Dim msg As String = PatchingSystem.SoftwarePolicy.SoftwareUpdateMessage & StringTable.GetString(69454)
        For Each item As SoftwareDefinition In PatchingSystem.PendingRemoveThirdPartyPatches
            msg &= String.Format(StringTable.GetString(69494), item.DefinitionName)
        Next
        For Each item As SoftwareDefinition In PatchingSystem.PendingUpdateThirdPartyPatches
            msg &= String.Format(StringTable.GetString(69494), item.DefinitionName)
        Next
        ' TrimEnd drops every comma at the very end of the built text; any other character after
        ' the last comma, such as a space, stops the trim.
        messageArgs(0) = msg.TrimEnd(New Char() {","c})
        messageArgs(1) = PatchingSystem.SoftwarePolicy.PromptInterval
        messageArgs(2) = RebootDeadline
        messageArgs(3) = StringTable.GetString(69486)
        Tray.MessageFromService(-106, messageArgs)
    End Sub

    ''' <summary>
    ''' Builds the list like ShowRebootPrompt but from the lists passed in, because the shared
    ''' pending lists may already be Nothing when the worker thread gets here; slots 2 and 3 of the
    ''' four-slot array stay Nothing.
    ''' </summary>
    Private Sub ShowUpdateNotice(Tray As IRemoteTray, removed As List(Of SoftwareDefinition), updated As List(Of SoftwareDefinition))
        Dim messageArgs(3) As Object
        Dim msg As String = StringTable.GetString(69404)
        For Each item As SoftwareDefinition In removed
            msg &= String.Format(StringTable.GetString(69494), item.DefinitionName)
        Next
        For Each item As SoftwareDefinition In updated
            msg &= String.Format(StringTable.GetString(69494), item.DefinitionName)
        Next
        messageArgs(0) = msg.TrimEnd(New Char() {","c})
        messageArgs(1) = StringTable.GetString(37896)
        Tray.MessageFromService(-107, messageArgs)
    End Sub

    ''' <summary>
    ''' Waits up to RebootDeadline hours for a console, polling every 10 seconds. If one appears it
    ''' gets the prompt with the hours still left and this thread ends without patching; if none
    ''' appears by the deadline, the pending patches run directly. The deadline is read once, so a
    ''' later policy change does not alter a countdown already running.
    ''' </summary>
    Private Sub RebootCountdownWorker()
        Dim deadline As New TimeSpan(PatchingSystem.SoftwarePolicy.RebootDeadline, 0, 0)
        Dim startTime As Date = Now
        While Now - startTime < deadline
            Dim userSid As String = ""
            Dim rootConsole As clsConsoles = Main.FindRootConsole(userSid, True)
            If rootConsole IsNot Nothing Then
                ' This is whole hours left. With a 4-hour deadline and 1 h 30 min elapsed, the
                ' result is 4 − 1 = 3; with 48 hours and 25 elapsed, 23.
                Dim remainingHours As Integer = CInt(deadline.TotalHours) - CInt(Math.Floor((Now - startTime).TotalHours))
                ShowRebootPrompt(rootConsole.Tray, remainingHours)
                Return
            End If
            Thread.Sleep(10000)
        End While
        RunPendingThirdPartyPatches()
    End Sub

    ''' <summary>
    ''' Polls for a console every 10 seconds for at most two hours; if none appears the notice is
    ''' dropped with no further log.
    ''' </summary>
    Private Sub TrayNotifyWorker(removed As List(Of SoftwareDefinition), updated As List(Of SoftwareDefinition))
        Dim timeout As New TimeSpan(2, 0, 0)
        Dim startTime As Date = Now
        Dim userSid As String = ""
        Dim rootConsole As clsConsoles = Main.FindRootConsole(userSid, True)
        ' The condition is tested before each sleep, so a console found by the first lookup above
        ' means no wait at all.
        While rootConsole Is Nothing AndAlso Now - startTime < timeout
            Thread.Sleep(10000)
            userSid = ""
            rootConsole = Main.FindRootConsole(userSid, True)
        End While
        If rootConsole IsNot Nothing Then
            ShowUpdateNotice(rootConsole.Tray, removed, updated)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the next window start for each requested policy (index 0 install, 1 software, 2
    ''' reboot), stores it under its index and logs it. Index 0 runs before index 2, so a reboot
    ''' window that follows the install window reads an install window already recomputed in this
    ''' same call. An exception stops the remaining indexes and is only written to the log.
    ''' </summary>
    Friend Sub ScheduleNextInstallWindow(CurrentDate As Date, Optional includeInstallPolicy As Boolean = False, Optional includeSoftwarePolicy As Boolean = False, Optional includeRebootPolicy As Boolean = False, Optional FromWindowDialog As Boolean = False)
        Try
            For policyIndex As Integer = 0 To 2
                Dim CurrentPolicy As SchedulePolicyBase = ResolveSchedulePolicy(policyIndex, includeInstallPolicy, includeSoftwarePolicy, includeRebootPolicy)
                ' Nothing means the caller did not request this policy, none could be loaded, or
                ' the reboot policy was already handled inside ResolveSchedulePolicy.
                If CurrentPolicy Is Nothing Then
                    Continue For
                End If

                Select Case CurrentPolicy.Day
                    Case modEnums.DayOptions.None
                        ' Date.MinValue marks no window; the log test below treats it that way,
                        ' and GetScheduleWindowResult never reports a window for it.
                        CurrentPolicy.NextWindowStartTime = Date.MinValue
                    Case modEnums.DayOptions.Custom
                        If CurrentPolicy.CustomAction = 0 Then
                            ComputeMonthlyWindow(CurrentPolicy, CurrentDate, FromWindowDialog)
                        ElseIf CurrentPolicy.CustomAction = 1 Then
                            ComputeCustomDayWindow(CurrentPolicy, CurrentDate, FromWindowDialog)
                        ElseIf CurrentPolicy.CustomAction = 2 Then
                            ' From the window dialog the search starts at the next midnight, so
                            ' the current day is no longer the reference.
                            If FromWindowDialog Then
                                Dim nextDay As Date = CurrentDate.AddDays(1)
                                CurrentDate = New Date(nextDay.Year, nextDay.Month, nextDay.Day)
                            End If
                            ComputeDaysAfterWindow(CurrentPolicy, CurrentDate)
                        End If
                    Case Else
                        ' Other Day values are weekdays stored one above .NET DayOfWeek, hence the
                        ' −1: a Day of 2 asks for DayOfWeek 1, Monday.
                        CurrentPolicy.NextWindowStartTime = GetNextWeekdayWindow(CurrentPolicy.Day - 1, CurrentPolicy.StartTime, CurrentDate)
                End Select

                ' The value is stored even when it is Date.MinValue.
                modRepositories.PatchingRepo.UpdateInstallWindowStartTime(CurrentPolicy.NextWindowStartTime, True, policyIndex)
                If Date.Compare(CurrentPolicy.NextWindowStartTime, Date.MinValue) <> 0 Then
                    AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(69380),
                        CurrentPolicy.NextWindowStartTime.ToString(StringTable.GetString(35401), CultureInfo.CurrentCulture),
                        CurrentPolicy.NextWindowStartTime.ToString(StringTable.GetString(69421)),
                        CurrentPolicy.NextWindowEndTime.ToString(StringTable.GetString(69421))))
                ElseIf policyIndex = 1 AndAlso modEnums.CheckBit(7, PatchingSystem.SoftwarePolicy.Options) Then
                    ' Only a software policy with no window and Options bit 7 set gets this line;
                    ' other empty windows go unlogged.
                    AgentMaintenance.AppendRotatingLog(StringTable.GetString(69409))
                End If
            Next
        Catch ex As Exception
            AgentMaintenance.WriteLog(StringTable.GetString(69523) & ex.Message, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached policy for a position and loads it from the repository on first use; it
    ''' returns Nothing when the position was not requested or nothing is stored. The reboot
    ''' position returns its policy only for RebootAction 2, where the policy has its own schedule.
    ''' For RebootAction 1 it derives and stores the reboot window from the install window, then
    ''' returns Nothing so the caller's loop skips it; any other action also gives Nothing.
    ''' </summary>
    Public Function ResolveSchedulePolicy(position As Integer, Optional includeInstallPolicy As Boolean = False, Optional includeSoftwarePolicy As Boolean = False, Optional includeRebootPolicy As Boolean = False) As SchedulePolicyBase
        Dim CurrentPolicy As SchedulePolicyBase = Nothing
        Select Case position
            Case 0 'Patching Policy
                If Not includeInstallPolicy Then
                    Return CurrentPolicy
                End If
                ' The loaded policy is kept in PatchingSystem; a Nothing result leaves the field
                ' Nothing, so the load is tried again on the next call.
                If PatchingSystem.InstallPolicy Is Nothing Then
                    PatchingSystem.InstallPolicy = modRepositories.PatchingRepo.GetInstallPolicy(0)
                End If
                CurrentPolicy = PatchingSystem.InstallPolicy
                If CurrentPolicy Is Nothing Then
                    Return CurrentPolicy
                End If
                AgentMaintenance.AppendRotatingLog(StringTable.GetString(69559))
            Case 1 'Software Policy
                If Not includeSoftwarePolicy Then
                    Return CurrentPolicy
                End If
                If PatchingSystem.SoftwarePolicy Is Nothing Then
                    PatchingSystem.SoftwarePolicy = modRepositories.PatchingRepo.GetInstallPolicy(1)
                End If
                CurrentPolicy = PatchingSystem.SoftwarePolicy
                If CurrentPolicy Is Nothing Then
                    Return CurrentPolicy
                End If
                AgentMaintenance.AppendRotatingLog(StringTable.GetString(65648))
            Case 2 'Reboot Policy
                If Not includeRebootPolicy Then
                    Return Nothing
                End If

                If PatchingSystem.RebootPolicy Is Nothing Then
                    Dim loadedRebootPolicy As RebootPolicy = modRepositories.PatchingRepo.GetRebootPolicy()
                    If loadedRebootPolicy Is Nothing Then Return Nothing

                    PatchingSystem.RebootPolicy = loadedRebootPolicy
                End If
                If PatchingSystem.RebootPolicy.RebootAction = 2 Then
                    AgentMaintenance.AppendRotatingLog(StringTable.GetString(65587))
                    Return PatchingSystem.RebootPolicy
                End If
                If PatchingSystem.RebootPolicy.RebootAction <> 1 Then
                    Return Nothing
                End If

                AgentMaintenance.AppendRotatingLog(StringTable.GetString(65789))
                ' A missing install policy, or one whose end is Date.MinValue, gives no window to
                ' follow, so no reboot window is set.
                If PatchingSystem.InstallPolicy Is Nothing OrElse Date.Compare(PatchingSystem.InstallPolicy.NextWindowEndTime, Date.MinValue) = 0 Then
                    AgentMaintenance.AppendRotatingLog(StringTable.GetString(65707))
                    Return Nothing
                End If

                ' Minutes added after the install window ends: ExtendReboot 0 gives 10,
                ' ExtendReboot 2 gives 30. DescribeRebootPolicy uses the same formula to label the
                ' extension.
                Dim ExtendedRebootTime As Integer = (PatchingSystem.RebootPolicy.ExtendReboot + 1) * 10

                ' The reboot window opens with the install window and closes later by that
                ' extension.
                PatchingSystem.RebootPolicy.NextWindowStartTime = PatchingSystem.InstallPolicy.NextWindowStartTime
                PatchingSystem.RebootPolicy.NextWindowEndTime = PatchingSystem.InstallPolicy.NextWindowEndTime.AddMinutes(ExtendedRebootTime)

                modRepositories.PatchingRepo.UpdateInstallWindowStartTime(PatchingSystem.RebootPolicy.NextWindowStartTime, True, 2)
                Return Nothing
        End Select

        Return CurrentPolicy
    End Function

    ''' <summary>
    ''' Screens monthly rules by fixed bit masks; ComputeMonthlyWindow clears the window whenever
    ''' this returns False. A value x satisfies (x Or mask) = mask only when x has no bit outside
    ''' mask, so zero always does.
    ''' </summary>
    Public Function HasComplexMonthlyRule(ByVal Policy As SchedulePolicyBase) As Boolean
        If Policy Is Nothing Then Return False
        ' lastDayMask equals OptionBit29 Or OptionBit30 of PatchOperationFlags, and dateMask
        ' equals OptionBit30; monthMask is the sum 2048 + 512 + 64 + 16 + 4.
        Dim lastDayMask As Integer = 1610612736
        Dim dateMask As Integer = 1073741824
        Dim monthMask As Integer = 2644
        ' With LastDay off, MonthlyOccurrence exactly 4 and Dates inside lastDayMask, the rule is
        ' rejected.
        If Not Policy.LastDay AndAlso Policy.MonthlyOccurrence = 4 AndAlso (Policy.Dates Or lastDayMask) = lastDayMask Then
            Return False
        End If
        ' With LastDay off and the months inside monthMask, only Dates with some bit outside
        ' dateMask pass; Dates equal to 1073741824 alone returns False. Every rule with LastDay
        ' set returns True.
        If Not Policy.LastDay AndAlso (Policy.MonthlyOccurrence Or monthMask) = monthMask Then
            Return Not ((Policy.Dates Or dateMask) = dateMask)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Finds the next start for a rule of selected months and days of the month, at
    ''' Policy.StartTime hours. It tries the reference day itself, then the remaining days of the
    ''' next day's month, then the first selected day of each later selected month.
    ''' </summary>
    Public Sub ComputeMonthlyWindow(ByVal Policy As SchedulePolicyBase, ByVal SaveRecord As Date, Optional ByVal FromWindowDialog As Boolean = False)
        ' An empty month set, no days while LastDay is off, or a rule HasComplexMonthlyRule
        ' rejects all leave no window.
        If Policy.MonthlyOccurrence = 0 OrElse (Policy.Dates = 0 AndAlso Not Policy.LastDay) OrElse Not HasComplexMonthlyRule(Policy) Then
            AgentMaintenance.AppendRotatingLog(StringTable.GetString(66010))
            Policy.NextWindowStartTime = Date.MinValue
            Exit Sub
        End If

        ' Months are tested by their number and days by day − 1, the same indexing as the 1 <<
        ' (DaysInMonth − 1) bit that BuildSelectedDates adds.
        Dim SpecificMonth As Boolean = modEnums.CheckBit(SaveRecord.Month, Policy.MonthlyOccurrence)
        Dim DaysInMonth As Integer = Date.DaysInMonth(SaveRecord.Year, SaveRecord.Month)
        Dim SelectedDayOptions As Integer = BuildSelectedDates(Policy, DaysInMonth)
        Dim IsSpecificDay As Boolean = modEnums.CheckBit(SaveRecord.Day - 1, SelectedDayOptions)
        If SpecificMonth Then
            ' The reference day is used only when CanUseWindow accepts it: its start still ahead,
            ' or its window already running when the call is not from the window dialog.
            If IsSpecificDay AndAlso CanUseWindow(New Date(SaveRecord.Year, SaveRecord.Month, SaveRecord.Day, Policy.StartTime, 0, 0), SaveRecord, Policy.Duration, FromWindowDialog) Then
                Policy.NextWindowStartTime = New Date(SaveRecord.Year, SaveRecord.Month, SaveRecord.Day, Policy.StartTime, 0, 0)
                Exit Sub
            End If
        End If

        'This day would fall on the next month, so we will reset the day to the 1st of the next month
        Dim nextDay As Date = SaveRecord.AddDays(1)
        ' The next day at midnight becomes the reference; SaveRecord is ByVal, so the caller's
        ' date is unchanged.
        SaveRecord = New Date(nextDay.Year, nextDay.Month, nextDay.Day)
        Dim NextMonthSpecificMonth As Boolean = modEnums.CheckBit(SaveRecord.Month, Policy.MonthlyOccurrence)
        DaysInMonth = Date.DaysInMonth(SaveRecord.Year, SaveRecord.Month)
        SelectedDayOptions = BuildSelectedDates(Policy, DaysInMonth)

        ' Any selected day from the new reference day to the month's end is taken: with the
        ' reference on the 11th and days 5 and 20 selected, the result is the 20th.
        If NextMonthSpecificMonth AndAlso HasSelectedDayRemaining(SelectedDayOptions, SaveRecord) Then
            Dim SelectedDay As Integer = FindSelectedDay(SaveRecord.Day, DaysInMonth, SelectedDayOptions)
            Policy.NextWindowStartTime = New Date(SaveRecord.Year, SaveRecord.Month, SelectedDay, Policy.StartTime, 0, 0)
            Exit Sub
        End If

        'Find next available day
        Dim SpecificDay As Integer = 0, MonthForDay As Integer = 0, YearForDay As Integer = 0
        Dim CurrentMonth As Integer = SaveRecord.Month, CurrentYear As Integer = SaveRecord.Year
        ' Each pass moves to the next selected month after CurrentMonth, wrapping past December,
        ' and takes its first selected day. A month in which no selected day exists, such as only
        ' day 31 in a 30-day month, yields 0 and the loop goes on to the following selected month.
        While SpecificDay = 0
            MonthForDay = FindNextAvailableMonth(CurrentMonth, Policy.MonthlyOccurrence)
            ' When the current month is the only one selected, FindNextAvailableMonth returns that
            ' same month and the year advances: month 6 of year Y with only month 6 selected gives
            ' month 6 of Y + 1.
            YearForDay = If(MonthForDay > CurrentMonth, CurrentYear, CurrentYear + 1) 'In the event of a rollover
            DaysInMonth = Date.DaysInMonth(YearForDay, MonthForDay)
            SelectedDayOptions = BuildSelectedDates(Policy, DaysInMonth) 'Make sure to also get the "last day" value
            SpecificDay = FindSelectedDay(1, DaysInMonth, SelectedDayOptions)
            CurrentMonth = MonthForDay
            CurrentYear = YearForDay
        End While
        Policy.NextWindowStartTime = New Date(YearForDay, MonthForDay, SpecificDay, Policy.StartTime, 0, 0)
    End Sub

    ''' <summary>
    ''' Returns Policy.Dates with the bit for the month's last day added when LastDay is set, so a
    ''' last-day rule follows month length: bit 29 for a 30-day month, bit 28 for a 29-day February.
    ''' When that bit is already in Dates nothing is added, because adding it again would carry into
    ''' the next bit.
    ''' </summary>
    Private Function BuildSelectedDates(ByVal Policy As SchedulePolicyBase, ByVal DaysInMonth As Integer) As Integer
        'Check to see if the last day should be included
        Dim BuildLastDay As Boolean = Policy.LastDay And Not modEnums.CheckBit(DaysInMonth - 1, Policy.Dates)
        If BuildLastDay Then
            Return Policy.Dates + (1 << (DaysInMonth - 1))
        Else
            Return Policy.Dates
        End If
    End Function

    ''' <summary>
    ''' Handles rules that combine selected weekdays, week-of-month positions and months. The
    ''' reference day is used when all three match and CanUseWindow accepts its start; otherwise
    ''' FindNextCustomWindow searches from the following day. An empty weekday, occurrence or month
    ''' set means no window.
    ''' </summary>
    Public Sub ComputeCustomDayWindow(ByVal Policy As SchedulePolicyBase, ByVal SaveRecord As Date, Optional ByVal FromWindowDialog As Boolean = False)
        If Policy.CustomDays = 0 OrElse Policy.Occurrence = 0 OrElse Policy.MonthlyOccurrence = 0 Then
            Policy.NextWindowStartTime = Date.MinValue
            Exit Sub
        End If

        ' Weekday bits are indexed by .NET DayOfWeek with 0 for Sunday, the same order as
        ' WeekdayFlags.
        Dim SpecificWeekday As Boolean = modEnums.CheckBit(SaveRecord.DayOfWeek, Policy.CustomDays)
        Dim SpecificMonth As Boolean = modEnums.CheckBit(SaveRecord.Month, Policy.MonthlyOccurrence)
        Dim SpecificWeek As Boolean = IsWeekOccurrenceSelected(SaveRecord, Policy.Occurrence)
        Dim WindowStart As New Date(SaveRecord.Year, SaveRecord.Month, SaveRecord.Day, Policy.StartTime, 0, 0)
        Dim WindowAvailable As Boolean = CanUseWindow(WindowStart, SaveRecord, Policy.Duration, FromWindowDialog)
        If SpecificWeekday AndAlso SpecificMonth AndAlso SpecificWeek AndAlso WindowAvailable Then
            Policy.NextWindowStartTime = WindowStart
            Exit Sub
        End If

        Policy.NextWindowStartTime = FindNextCustomWindow(Policy, SaveRecord)
    End Sub

    ''' <summary>
    ''' Places the window a number of days after the month's second Tuesday, at StartTime hours:
    ''' with the second Tuesday on the 12th and DaysAfter 2, the window day is 12 + 3 = 15. When the
    ''' reference time is already past that window's end, the same offset is applied in the next
    ''' month. An exception clears the window and is logged.
    ''' </summary>
    Public Sub ComputeDaysAfterWindow(ByVal Policy As SchedulePolicyBase, ByVal SaveRecord As Date)
        Try
            Dim patchTuesday As Date = GetPatchTuesday(SaveRecord)
            Dim windowDay As Date = patchTuesday.AddDays(Policy.DaysAfter + 1)
            Dim windowStart As Date = windowDay.AddHours(Policy.StartTime)
            ' DurationOptions maps the Policy.Duration index to a number of hours.
            Dim windowEnd As Date = windowStart.AddHours(SchedulePolicyBase.DurationOptions(Policy.Duration))
            If Date.Compare(SaveRecord, windowEnd) > 0 Then
                Dim nextMonth As Date = SaveRecord.AddMonths(1)
                patchTuesday = GetPatchTuesday(New Date(nextMonth.Year, nextMonth.Month, 1))
                windowDay = patchTuesday.AddDays(Policy.DaysAfter + 1)
                windowStart = windowDay.AddHours(Policy.StartTime)
            End If
            Policy.NextWindowStartTime = windowStart
        Catch ex As Exception
            Policy.NextWindowStartTime = Date.MinValue
            AgentMaintenance.WriteLog(StringTable.GetString(69523) & ex.Message, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the second Tuesday of the month. Days 8 to 14 are seven consecutive days, so they
    ''' always contain exactly one Tuesday, and it is the second.
    ''' </summary>
    Public Function GetPatchTuesday(ByVal MonthDate As Date) As Date
        For dayOfMonth As Integer = 8 To 14
            Dim candidate As New Date(MonthDate.Year, MonthDate.Month, dayOfMonth)
            If candidate.DayOfWeek = DayOfWeek.Tuesday Then
                Return candidate
            End If
        Next
        Throw New Exception(StringTable.GetString(66018))
    End Function

    ''' <summary>
    ''' True for the month's final seven days, whose date one week later falls in another month:
    ''' days 24 to 30 of a 30-day month.
    ''' </summary>
    Private Function IsLastWeekOfMonth(SaveRecord As Date) As Boolean
        Return Not (SaveRecord.Month = SaveRecord.AddDays(7).Month)
    End Function

    ''' <summary>
    ''' Maps a day to its week of the month, (Day − 1) \ 7: days 1–7 give 0, 8–14 give 1, up to
    ''' 29–31 giving 4. It then tests that bit of the occurrence mask. Bit 4 instead selects the
    ''' final seven days, which can overlap week 3: the 25th of a 31-day month has index 3 and is
    ''' also in the last week. Days with index 4 are selected only through the last-week rule.
    ''' </summary>
    Private Function IsWeekOccurrenceSelected(SaveRecord As Date, Policy As Integer) As Boolean
        Dim saveRecordIsLastWeek As Boolean = IsLastWeekOfMonth(SaveRecord)
        Dim blnSpecificDay As Boolean
        Dim intScheduledDay As Integer = (SaveRecord.Day - 1) \ 7
        Dim isLastMonthOption As Boolean = modEnums.CheckBit(4, Policy) '4 For Last Month Option
        If saveRecordIsLastWeek And isLastMonthOption Then
            blnSpecificDay = True
        ElseIf intScheduledDay = 4 Then
            blnSpecificDay = False
        Else
            blnSpecificDay = modEnums.CheckBit(intScheduledDay, Policy)
        End If

        Return blnSpecificDay
    End Function

    ''' <summary>
    ''' Decides whether a window starting at UpgradeWindowStart can still be used from SaveRecord. A
    ''' start still ahead is always usable. A running window is usable unless AllowNegative is True,
    ''' which callers pass as FromWindowDialog, and a finished window is not. For a 2-hour window
    ''' from 22:00: 21:00 gives True, 23:00 gives True only outside the dialog, and 00:30 gives
    ''' False.
    ''' </summary>
    Private Function CanUseWindow(UpgradeWindowStart As Date, SaveRecord As Date, Optional Duration As Integer = 0, Optional ByVal AllowNegative As Boolean = False) As Boolean
        If Date.Compare(SaveRecord, UpgradeWindowStart) < 0 Then
            Return True
        End If
        If Date.Compare(SaveRecord, UpgradeWindowStart.AddHours(SchedulePolicyBase.DurationOptions(Duration))) < 0 Then
            Return Not AllowNegative
        End If
        Return False
    End Function

    ''' <summary>
    ''' Scans day by day from the day after SaveRecord, 367 days at most, for the first day whose
    ''' weekday, month and week of the month all match, and returns it at StartTime hours. No match
    ''' in that span, or an empty set, gives Date.MinValue.
    ''' </summary>
    Private Function FindNextCustomWindow(Policy As SchedulePolicyBase, SaveRecord As Date) As Date
        If Policy Is Nothing OrElse Policy.CustomDays = 0 OrElse Policy.Occurrence = 0 OrElse Policy.MonthlyOccurrence = 0 Then
            Return Date.MinValue
        End If
        Dim CurrentDate As Date = SaveRecord

        For attempted As Integer = 0 To 366
            CurrentDate = CurrentDate.AddDays(1)
            If modEnums.CheckBit(CurrentDate.DayOfWeek, Policy.CustomDays) AndAlso modEnums.CheckBit(CurrentDate.Month, Policy.MonthlyOccurrence) AndAlso IsWeekOccurrenceSelected(CurrentDate, Policy.Occurrence) Then
                Return New Date(CurrentDate.Year, CurrentDate.Month, CurrentDate.Day, Policy.StartTime, 0, 0)
            End If
        Next

        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Returns the 1-based day of the lowest selected bit below DayCount, or 0 when there is none:
    ''' bits 4 and 9 give 5.
    ''' </summary>
    Private Function FindFirstSelectedDay(ByVal DayCount As Integer, ByVal SelectedDays As Integer) As Integer
        For dayIndex As Integer = 0 To DayCount - 1
            If modEnums.CheckBit(dayIndex, SelectedDays) Then
                Return dayIndex + 1
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Checks months starting with the one after CurrentMonth and wrapping, with CurrentMonth
    ''' itself checked last: from 11 the order is 12, 1, 2, …, 11. It returns 0 when none of bits 1
    ''' to 12 is set.
    ''' </summary>
    Private Function FindNextAvailableMonth(ByVal CurrentMonth As Integer, ByVal PolicyMonthlyOccurrence As Integer) As Integer
        Dim MonthValue As Integer = 0
        For MonthCount As Integer = CurrentMonth To CurrentMonth + 12
            MonthValue = (MonthCount Mod 12) + 1
            If modEnums.CheckBit(MonthValue, PolicyMonthlyOccurrence) Then
                Return MonthValue
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns the first selected day from CurrentMonthDay through DaysInMonth, or 0. Bits beyond
    ''' the month's length are never reached, so day 31 is never returned for a 30-day month.
    ''' </summary>
    Private Function FindSelectedDay(ByVal CurrentMonthDay As Integer, ByVal DaysInMonth As Integer, ByVal SelectedDays As Integer) As Integer
        For Day As Integer = CurrentMonthDay To DaysInMonth
            If modEnums.CheckBit(Day - 1, SelectedDays) Then
                Return Day
            End If
        Next
        Return 0
    End Function

    Private Function HasSelectedDayRemaining(ByVal SelectedDays As Integer, ByVal SaveRecord As Date) As Boolean
        Dim DaysInMonth As Integer = Date.DaysInMonth(SaveRecord.Year, SaveRecord.Month)
        Return FindSelectedDay(SaveRecord.Day, DaysInMonth, SelectedDays) > 0
    End Function

    ''' <summary>
    ''' Returns the first selected weekday index after CurrentDay, or else the earliest selected
    ''' one: with bits 1 and 3 set and CurrentDay 3 it returns 1. With no bit set it returns 0.
    ''' </summary>
    Private Function FindNextSelectedWeekday(ByVal CurrentDay As Integer, ByVal SelectedDays As Integer) As Integer
        Dim firstMatch As Integer
        Dim nextMatch As Integer
        Dim foundNext As Boolean
        Dim foundFirst As Boolean
        For dayIndex As Integer = 0 To 6
            If modEnums.CheckBit(dayIndex, SelectedDays) Then
                If Not foundFirst Then
                    firstMatch = dayIndex
                    foundFirst = True
                End If
                If dayIndex > CurrentDay AndAlso Not foundNext Then
                    nextMatch = dayIndex
                    foundNext = True
                End If
            End If
        Next
        If Not foundNext Then
            nextMatch = firstMatch
        End If
        Return nextMatch
    End Function

    ''' <summary>
    ''' Returns the next start on a given weekday at StartHour. The current day counts only before
    ''' StartHour; otherwise the date moves ahead by the weekday difference, plus 7 when the target
    ''' is the current weekday or earlier in the week. From a Wednesday that is day 100 of the year,
    ''' a Monday target gives 100 + (1 − 3) + 7 = 105, the next Monday. DateSerial rolls a day of
    ''' the year past the year's end into the next year.
    ''' </summary>
    Private Function GetNextWeekdayWindow(ByVal TargetDayOfWeek As Integer, ByVal StartHour As Integer, ByVal CurrentDate As Date) As Date
        If CInt(CurrentDate.DayOfWeek) = TargetDayOfWeek AndAlso CurrentDate.Hour < StartHour Then
            Return New Date(CurrentDate.Year, CurrentDate.Month, CurrentDate.Day, StartHour, 0, 0)
        End If
        Dim dayOfYear As Integer = CurrentDate.DayOfYear
        dayOfYear += TargetDayOfWeek - CInt(CurrentDate.DayOfWeek)
        If CInt(CurrentDate.DayOfWeek) >= TargetDayOfWeek Then
            dayOfYear += 7
        End If
        Dim targetDate As Date = DateSerial(CurrentDate.Year, 1, dayOfYear)
        Return New Date(targetDate.Year, targetDate.Month, targetDate.Day, StartHour, 0, 0)
    End Function

    ''' <summary>
    ''' Reports whether the current time is inside the policy's window or after it. A start not
    ''' later than the fixed cutoff date in the code, which includes Date.MinValue, or a start still
    ''' ahead falls through with no assignment. A Nothing policy also returns Nothing, which for an
    ''' enum result is its zero value.
    ''' </summary>
    Public Function GetScheduleWindowResult(ByVal Policy As SchedulePolicyBase) As modEnums.ScheduleWindowResult
        If Policy Is Nothing Then Return Nothing
        If Date.Compare(Policy.NextWindowStartTime, New Date(2000, 1, 1)) > 0 AndAlso Now >= Policy.NextWindowStartTime Then
            If Now >= Policy.NextWindowEndTime Then
                Return modEnums.ScheduleWindowResult.AfterWindow
            End If
            Return modEnums.ScheduleWindowResult.InWindow
        End If
    End Function

    ''' <summary>
    ''' Builds a readable summary of an install policy from table strings: a heading that differs
    ''' for third-party policies, the days and hours of its window, and the options that are set.
    ''' Windows and third-party policies read different meanings from the same Options bits, so each
    ''' branch lists its own.
    ''' </summary>
    Public Function DescribeInstallPolicy(ByVal Policy As InstallSoftwarePolicy) As String
        Dim ConstructedString As String, DaySelections As New List(Of String), OptionsList As New List(Of String)

        If Policy.IsThirdParty Then
            ConstructedString = StringTable.GetString(65935)
        Else
            ConstructedString = StringTable.GetString(65963)
        End If

        Select Case Policy.Day
            Case modEnums.DayOptions.None
                If Not Policy.IsThirdParty Then
                    ConstructedString = String.Format(StringTable.GetString(66131), ConstructedString)
                    Return ConstructedString
                End If
            Case modEnums.DayOptions.Custom
                ' In WeekdayFlags terms, 127 is all seven days, 65 is Sunday and Saturday, and 62
                ' is Monday through Friday; any other mask lists each set day in order from bit 0.
                If Policy.CustomDays = 127 Then
                    DaySelections.Add(StringTable.GetString(66105))
                ElseIf Policy.CustomDays = 65 Then
                    DaySelections.Add(StringTable.GetString(66102))
                ElseIf Policy.CustomDays = 62 Then
                    DaySelections.Add(StringTable.GetString(66095))
                Else
                    If modEnums.CheckBit(0, Policy.CustomDays) Then
                        DaySelections.Add(StringTable.GetString(66084))
                    End If
                    If modEnums.CheckBit(1, Policy.CustomDays) Then
                        DaySelections.Add(StringTable.GetString(66267))
                    End If
                    If modEnums.CheckBit(2, Policy.CustomDays) Then
                        DaySelections.Add(StringTable.GetString(67756))
                    End If
                    If modEnums.CheckBit(3, Policy.CustomDays) Then
                        DaySelections.Add(StringTable.GetString(66265))
                    End If
                    If modEnums.CheckBit(4, Policy.CustomDays) Then
                        DaySelections.Add(StringTable.GetString(66271))
                    End If
                    If modEnums.CheckBit(5, Policy.CustomDays) Then
                        DaySelections.Add(StringTable.GetString(66258))
                    End If
                    If modEnums.CheckBit(6, Policy.CustomDays) Then
                        DaySelections.Add(StringTable.GetString(66256))
                    End If
                End If
            Case Else
                DaySelections.Add([Enum].GetName(GetType(modEnums.DayOptions), Policy.Day))
        End Select

        If Policy.Day <> 0 Then
            ConstructedString = String.Format(StringTable.GetString(66263), ConstructedString, String.Join(StringTable.GetString(46683), DaySelections.ToArray()))
            ' A default DateTime is midnight of year 1; hours are added only to format start and
            ' end as times of day, so a window running past midnight wraps the end time.
            Dim DefaultTime As New DateTime()
            Dim StartTime As Date = DefaultTime.AddHours(Policy.StartTime)
            Dim EndTime As Date = StartTime.AddHours(modEnums.DurationOptions(Policy.Duration))
            ConstructedString = String.Format(StringTable.GetString(66299), ConstructedString, StartTime.ToString(StringTable.GetString(69421)), EndTime.ToString(StringTable.GetString(69421)))
        End If

        If Not Policy.IsThirdParty Then
            If modEnums.CheckBit(6, Policy.Options) Then
                OptionsList.Add(StringTable.GetString(66282))
            End If
            If modEnums.CheckBit(0, Policy.Options) Then
                OptionsList.Add(StringTable.GetString(66179))
            End If
            If modEnums.CheckBit(1, Policy.Options) Then
                OptionsList.Add(StringTable.GetString(66239))
            End If
            If modEnums.CheckBit(2, Policy.Options) Then
                If modEnums.CheckBit(4, Policy.Options) Then
                    OptionsList.Add(String.Format(StringTable.GetString(66392), Policy.Uptime))
                Else
                    OptionsList.Add(StringTable.GetString(66411))
                End If
            End If
            If modEnums.CheckBit(7, Policy.Options) Then
                OptionsList.Add(StringTable.GetString(66320))
            End If
            ' These three entries depend on the OS the agent runs on, not on the policy;
            ' ServiceBranch indexes the description list of PatchServiceBranches.
            If Environment.OSVersion.Version.Major >= 10 Then
                OptionsList.Add(String.Format(StringTable.GetString(66311), modEnums.GetDescriptionList(GetType(modEnums.PatchServiceBranches)).Item(Policy.ServiceBranch)))
                OptionsList.Add(String.Format(StringTable.GetString(66347), Policy.FeatureUpdatesDelay))
                OptionsList.Add(String.Format(StringTable.GetString(66507), Policy.QualityUpdatesDelay))
            End If
            ' BeforeScript and AfterScript must not be Nothing here, because .Length is read
            ' directly.
            If Policy.BeforeScript.Length > 0 Then
                OptionsList.Add(String.Format(StringTable.GetString(66539), Policy.BeforeScript))
                If modEnums.CheckBit(5, Policy.Options) Then OptionsList.Add(StringTable.GetString(66462))
            End If
            If Policy.AfterScript.Length > 0 Then
                OptionsList.Add(String.Format(StringTable.GetString(66482), Policy.AfterScript))
            End If
        Else
            If modEnums.CheckBit(7, Policy.Options) Then
                OptionsList.Add(StringTable.GetString(66464))
            End If
            If modEnums.CheckBit(0, Policy.Options) Then
                OptionsList.Add(StringTable.GetString(66682))
            End If
            If modEnums.CheckBit(1, Policy.Options) Then
                OptionsList.Add(StringTable.GetString(66239))
            End If
            ' In the third-party branch, bits 5 and 6 and the prompt interval are listed only when
            ' bit 2 is set.
            If modEnums.CheckBit(2, Policy.Options) Then
                If modEnums.CheckBit(4, Policy.Options) Then
                    OptionsList.Add(String.Format(StringTable.GetString(66667), Policy.Uptime))
                Else
                    OptionsList.Add(StringTable.GetString(66411))
                End If
                If modEnums.CheckBit(5, Policy.Options) Then
                    OptionsList.Add(StringTable.GetString(66617))
                End If
                If modEnums.CheckBit(6, Policy.Options) Then
                    OptionsList.Add(String.Format(StringTable.GetString(66596), Policy.CVSS))
                End If
                If Policy.PromptInterval > 0 Then
                    OptionsList.Add(String.Format(StringTable.GetString(66762), Policy.PromptInterval))
                End If
            End If
        End If

        ConstructedString = String.Format(StringTable.GetString(66815), ConstructedString, String.Join(StringTable.GetString(46683), OptionsList.ToArray()))

        Return ConstructedString
    End Function

    ''' <summary>
    ''' Builds a readable summary of a reboot policy. RebootAction 0 returns early with its own
    ''' option set, chosen by an OS check. Actions 1 to 3 add one entry, then the RebootMode,
    ''' options and scripts follow. RebootMode 0 discards everything built so far and returns a
    ''' fixed string.
    ''' </summary>
    Public Function DescribeRebootPolicy(ByVal Policy As RebootPolicy) As String
        Dim ConstructedString As String = StringTable.GetString(66786)
        Dim OptionsList As New List(Of String)

        Select Case Policy.RebootAction
            Case 0
                OptionsList.Add(String.Format(StringTable.GetString(66716), StringTable.GetString(66689)))

                If MiriTix.Utilities.LibWrap.IsOS(29UI) Then
                    OptionsList.Add(String.Format(StringTable.GetString(66735), Policy.RebootAlert))
                    OptionsList.Add(String.Format(StringTable.GetString(66899), Policy.RebootTicketCategory))
                    OptionsList.Add(String.Format(StringTable.GetString(66884), Policy.RebootReportCategory))
                Else
                    OptionsList.Add(String.Format(StringTable.GetString(66921), Policy.RebootDeadline))
                    If modEnums.CheckBit(0, Policy.WorkstationSuppressedOptions) Then
                        OptionsList.Add(StringTable.GetString(66179))
                    End If
                    If modEnums.CheckBit(1, Policy.WorkstationSuppressedOptions) Then
                        OptionsList.Add(StringTable.GetString(66834))
                    End If
                End If

                ConstructedString = String.Format(StringTable.GetString(66878), ConstructedString, String.Join(StringTable.GetString(46683), OptionsList.ToArray()))
                Return ConstructedString
            Case 1
                ' The extension shown uses the same (ExtendReboot + 1) × 10 as
                ' ResolveSchedulePolicy: ExtendReboot 1 shows 20.
                Dim ExtendString As String = String.Format(StringTable.GetString(66868), (Policy.ExtendReboot + 1) * 10)
                OptionsList.Add(String.Format(StringTable.GetString(66716), ExtendString))
            Case 2
                Dim BuildString As New List(Of String)

                Select Case Policy.Day
                    Case modEnums.DayOptions.None
                        ' A Day of None returns a fixed string for the whole policy and skips the
                        ' mode and options.
                        ConstructedString = StringTable.GetString(67027)
                        Return ConstructedString
                    Case modEnums.DayOptions.Custom
                        If Policy.CustomDays = 127 Then
                            BuildString.Add(StringTable.GetString(66105))
                        ElseIf Policy.CustomDays = 65 Then
                            BuildString.Add(StringTable.GetString(66102))
                        ElseIf Policy.CustomDays = 62 Then
                            BuildString.Add(StringTable.GetString(66095))
                        Else
                            If modEnums.CheckBit(0, Policy.CustomDays) Then
                                BuildString.Add(StringTable.GetString(66084))
                            End If
                            If modEnums.CheckBit(1, Policy.CustomDays) Then
                                BuildString.Add(StringTable.GetString(66267))
                            End If
                            If modEnums.CheckBit(2, Policy.CustomDays) Then
                                BuildString.Add(StringTable.GetString(67756))
                            End If
                            If modEnums.CheckBit(3, Policy.CustomDays) Then
                                BuildString.Add(StringTable.GetString(66265))
                            End If
                            If modEnums.CheckBit(4, Policy.CustomDays) Then
                                BuildString.Add(StringTable.GetString(66271))
                            End If
                            If modEnums.CheckBit(5, Policy.CustomDays) Then
                                BuildString.Add(StringTable.GetString(66258))
                            End If
                            If modEnums.CheckBit(6, Policy.CustomDays) Then
                                BuildString.Add(StringTable.GetString(66256))
                            End If
                        End If
                    Case Else
                        BuildString.Add([Enum].GetName(GetType(modEnums.DayOptions), Policy.Day))
                End Select

                ' The day list and then the start and end times are merged into one entry.
                Dim CleanupTimeString As String = String.Format(StringTable.GetString(66996), String.Join(StringTable.GetString(46683), BuildString.ToArray()))
                Dim DefaultTime As New DateTime()
                Dim StartTime As Date = DefaultTime.AddHours(Policy.StartTime)
                Dim EndTime As Date = StartTime.AddHours(modEnums.DurationOptions(Policy.Duration))
                CleanupTimeString = String.Format(StringTable.GetString(66299), CleanupTimeString, StartTime.ToString(StringTable.GetString(69421)), EndTime.ToString(StringTable.GetString(69421)))

                OptionsList.Add(String.Format(StringTable.GetString(66716), CleanupTimeString))
            Case 3
                OptionsList.Add(String.Format(StringTable.GetString(66716), StringTable.GetString(66983)))
        End Select

        Select Case Policy.RebootMode
            Case 0
                ConstructedString = StringTable.GetString(67145)
                Return ConstructedString
            Case 1
                OptionsList.Add(String.Format(StringTable.GetString(67105), StringTable.GetString(67286)))
            Case 2
                OptionsList.Add(String.Format(StringTable.GetString(67105), StringTable.GetString(67274)))
            Case 3
                OptionsList.Add(String.Format(StringTable.GetString(67105), StringTable.GetString(67278)))
            Case 4
                OptionsList.Add(String.Format(StringTable.GetString(67105), StringTable.GetString(67321)))
        End Select

        If modEnums.CheckBit(0, Policy.Options) Then
            OptionsList.Add(StringTable.GetString(67307))
        End If
        ' Bits 2 and 3 are listed only under bit 1. With neither of them set, the joined list is
        ' empty, but the entry is still added with IgnoreTime.
        If modEnums.CheckBit(1, Policy.Options) Then
            Dim IgnoreOptionList As New List(Of String)
            If modEnums.CheckBit(2, Policy.Options) Then
                IgnoreOptionList.Add(StringTable.GetString(67216))
            End If
            If modEnums.CheckBit(3, Policy.Options) Then
                IgnoreOptionList.Add(StringTable.GetString(67211))
            End If
            OptionsList.Add(String.Format(StringTable.GetString(67203), String.Join(StringTable.GetString(67400), IgnoreOptionList.ToArray()), Policy.IgnoreTime))
        End If
        ' BeforeScript and AfterScript must not be Nothing here, for the same .Length reason as in
        ' DescribeInstallPolicy.
        If Policy.BeforeScript.Length > 0 Then
            OptionsList.Add(String.Format(StringTable.GetString(66539), Policy.BeforeScript))
            If modEnums.CheckBit(4, Policy.Options) Then OptionsList.Add(StringTable.GetString(67404))
        End If
        If Policy.AfterScript.Length > 0 Then
            OptionsList.Add(String.Format(StringTable.GetString(66482), Policy.AfterScript))
        End If

        ConstructedString = String.Format(StringTable.GetString(66878), ConstructedString, String.Join(StringTable.GetString(46683), OptionsList.ToArray()))

        Return ConstructedString
    End Function

    ''' <summary>
    ''' Maps a mode number to its label; any value outside 0 to 3 gets the same fallback text.
    ''' </summary>
    Public Function GetRebootModeName(ByVal mode As Integer) As String
        Select Case mode
            Case 0
                Return StringTable.GetString(66689)
            Case 1
                Return StringTable.GetString(67425)
            Case 2
                Return StringTable.GetString(67339)
            Case 3
                Return StringTable.GetString(66983)
            Case Else
                Return StringTable.GetString(67329)
        End Select
    End Function

    ''' <summary>
    ''' Logs the text and hands it back, so a caller can log and keep a value in one expression, as
    ''' RunRebootScripts does.
    ''' </summary>
    Public Function LogMessage(message As String) As String
        AgentMaintenance.AppendRotatingLog(message)
        Return message
    End Function

    Public Sub LogScriptFailure(ByVal JobScriptType As PatchJob.PatchJobScriptType, ByVal Script As String)
        AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(67385), PatchJob.GetPatchJobScriptTypeDisplayText(JobScriptType), Script))
    End Sub

    ''' <summary>
    ''' Polls the server about a script run for up to 15 minutes. An empty first field means the run
    ''' is still pending and leads to a 30-second wait. The first non-empty field ends the wait,
    ''' with True only when it equals the table string. A timeout gives False, so a slow script
    ''' reads the same as a failed one.
    ''' </summary>
    Public Function WaitForScriptCompletion(ByVal ServerCommand As Integer) As Boolean
        Dim StartTime As Date = Now

        While (Now - StartTime).TotalMinutes < 15
            Dim NameValueParameters As New NameValueCollection()
            NameValueParameters.Add(StringTable.GetString(67534), CStr(ServerCommand))
            Dim serverResponse As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdCheckPendingScript, NameValueParameters, "")
            Dim responses As List(Of String) = Nothing
            AgentCommands.ProcessIncomingCommands(serverResponse, responses)
            Dim commandResult() As String = serverResponse.Split(New Char() {"|"c})

            If String.IsNullOrEmpty(commandResult(0)) Then
                Thread.Sleep(30000)
            Else
                Return commandResult(0) = StringTable.GetString(34978)
            End If
        End While

        Return False
    End Function

    Public Function RunAndLogScript(ByVal PatchJobGUID As Guid, ByVal Script As String) As Boolean
        ' The server command number identifies the run for both the wait and the result report.
        ' The result is sent whether or not the script completed, and it is always reported as a
        ' PrePatch script.
        Dim ServerCommand As Integer = AgentCommands.RunScriptOnMe(Script, String.Empty, 15)
        Dim Completed As Boolean = WaitForScriptCompletion(ServerCommand)
        If Not Completed Then LogScriptFailure(PatchJob.PatchJobScriptType.PrePatch, Script)
        SendScriptResult(PatchJobGUID, PatchJob.PatchJobScriptType.PrePatch, ServerCommand)
        Return Completed
    End Function

    ''' <summary>
    ''' Runs the reboot policy's before-script and returns empty text, or a logged message when
    ''' Options bit 4 is set and the before-script fails. In that case the after-script runs right
    ''' away and its result is sent, while the before-script's own result is not. On every other
    ''' path the before-script result is sent and the after-script is not run here.
    ''' </summary>
    Public Function RunRebootScripts(ByVal PatchJobGUID As Guid) As String
        Dim ConstructedString As String = String.Empty
        Dim BeforeScript As String = PatchingSystem.RebootPolicy.BeforeScript
        Dim AfterScript As String = PatchingSystem.RebootPolicy.AfterScript

        If Not String.IsNullOrEmpty(BeforeScript) Then
            Dim ServerCommand As Integer = AgentCommands.RunScriptOnMe(BeforeScript, String.Empty, 15)

            If Not WaitForScriptCompletion(ServerCommand) Then
                LogScriptFailure(PatchJob.PatchJobScriptType.PreReboot, BeforeScript)
                ' A failure also sends the command number and script text through
                ' ReportScriptExitCode.
                ReportScriptExitCode(ServerCommand, BeforeScript)
                If modEnums.CheckBit(4, PatchingSystem.RebootPolicy.Options) Then
                    ConstructedString = LogMessage(StringTable.GetString(67522))

                    If Not String.IsNullOrEmpty(AfterScript) Then
                        Dim afterScriptServerCommand As Integer = AgentCommands.RunScriptOnMe(AfterScript, String.Empty, 15)
                        If Not WaitForScriptCompletion(afterScriptServerCommand) Then
                            LogScriptFailure(PatchJob.PatchJobScriptType.PostReboot, AfterScript)
                            ReportScriptExitCode(afterScriptServerCommand, AfterScript)
                        End If
                        SendScriptResult(PatchJobGUID, PatchJob.PatchJobScriptType.PostReboot, afterScriptServerCommand)
                    End If

                    Return ConstructedString
                End If
            End If

            SendScriptResult(PatchJobGUID, PatchJob.PatchJobScriptType.PreReboot, ServerCommand)
        End If

        Return ConstructedString
    End Function

    ''' <summary>
    ''' Sends the command number and script text on the pending-script channel; the reply is
    ''' processed but not checked.
    ''' </summary>
    Public Sub ReportScriptExitCode(ByVal ServerCommand As Integer, ByVal Script As String)
        Dim NameValueParameters As New NameValueCollection()
        NameValueParameters.Add(StringTable.GetString(67513), CStr(ServerCommand))
        NameValueParameters.Add(StringTable.GetString(67517), Script)
        Dim serverResponse As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdCheckPendingScript, NameValueParameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(serverResponse, responses)
    End Sub

    ''' <summary>
    ''' Runs the reboot policy's after-script once. It sends that one command number as the
    ''' post-reboot result of each stored reboot record that names a post-reboot script; a record
    ''' naming a different script is logged but still receives this result. Records are not removed
    ''' here.
    ''' </summary>
    Public Function RunPostRebootScripts() As Boolean
        Dim Script As String = PatchingSystem.RebootPolicy.AfterScript

        If String.IsNullOrEmpty(Script) Then Return False

        AgentMaintenance.AppendRotatingLog(StringTable.GetString(67511))
        Dim ServerCommand As Integer = AgentCommands.RunScriptOnMe(Script, String.Empty, 5)

        If Not WaitForScriptCompletion(ServerCommand) Then
            LogScriptFailure(PatchJob.PatchJobScriptType.PostReboot, Script)
        End If

        For Each reboot As PatchJobReboot In modRepositories.PatchingRepo.GetAllPatchJobReboots()
            If Not String.IsNullOrEmpty(reboot.PostRebootScript) Then
                If reboot.PostRebootScript <> Script Then
                    AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(79939), reboot.PatchJobGUID, reboot.PostRebootScript, Script))
                End If
                SendScriptResult(reboot.PatchJobGUID, PatchJob.PatchJobScriptType.PostReboot, ServerCommand)
            End If
        Next
    End Function

    ''' <summary>
    ''' True when the first registry key exists; otherwise the setting RegRead returns must equal
    ''' the table string and the second key must also exist. A SecurityException is logged and gives
    ''' False; other exceptions reach the caller.
    ''' </summary>
    Public Function IsPatchingInstalled() As Boolean
        Try
            Using firstKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.GetString(80109))
                If firstKey IsNot Nothing Then
                    Return True
                End If
            End Using

            Dim currentKeyPath As String = String.Format(StringTable.GetString(80208), RegistryHelpers.DisplayTitle)
            Dim valueType As Integer = 0
            Dim ownerShip As Boolean = False
            If RegRead(currentKeyPath, valueType) <> StringTable.GetString(34978) Then
                Return False
            End If

            Using secondKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.GetString(80245))
                If secondKey IsNot Nothing Then
                    Return True
                End If
            End Using
        Catch ex As SecurityException
            ' The user does not have the permissions required to read from the registry key.
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(80347) & ex.Message)
        End Try
        Return False
    End Function

    Public Function IsRebootSuppressed() As Boolean
        Try
            ' CreateSubKey opens the key or creates it, so it needs write access. A missing value
            ' defaults to 0 and is compared as the text "0". Any exception is traced and logged,
            ' and gives False.
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(StringTable.GetString(80353))
                If key Is Nothing Then
                    Return False
                End If
                If key.GetValue(StringTable.GetString(80298), 0).ToString() = StringTable.GetString(34978) Then
                    Return True
                End If
            End Using
        Catch ex As Exception
            Diagnostics2.Tracer.WriteTraceException(ex, StringTable.GetString(80294), New Object() {})
            AgentMaintenance.WriteLog(StringTable.GetString(80454), False, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets a flag in PatchStats, saves it locally and sends it to the server as 1 or 0. The local
    ''' save happens even when the send fails, and the result reflects only the send. PatchStats
    ''' must already be set, as SyncPatchingStats does.
    ''' </summary>
    Public Function SetPendingReboot(Optional ByVal blnFlag As Boolean = True) As Boolean
        PatchingSystem.PatchStats.PendingReboot = Convert.ToInt32(blnFlag)
        modRepositories.PatchingRepo.UpdatePendingReboot(PatchingSystem.PatchStats.PendingReboot)
        Return SendPatchingCommand(New NameValueCollection() From {
            {StringTable.GetString(80487), CStr(PatchingSystem.PatchStats.PendingReboot)}
        })
    End Function

    ''' <summary>
    ''' Same pattern as SetPendingReboot, for JobsRunning.
    ''' </summary>
    Public Function SetJobsRunning(blnFlag As Boolean) As Boolean
        PatchingSystem.PatchStats.JobsRunning = Convert.ToInt32(blnFlag)
        modRepositories.PatchingRepo.UpdateJobsRunning(PatchingSystem.PatchStats.JobsRunning)
        Return SendPatchingCommand(New NameValueCollection() From {
            {StringTable.GetString(80410), CStr(PatchingSystem.PatchStats.JobsRunning)}
        })
    End Function

    ''' <summary>
    ''' Same pattern as SetPendingReboot, for DaytimePatching.
    ''' </summary>
    Public Function SetDaytimePatching(blnFlag As Boolean) As Boolean
        PatchingSystem.PatchStats.DaytimePatching = Convert.ToInt32(blnFlag)
        modRepositories.PatchingRepo.UpdateDaytimePatching(PatchingSystem.PatchStats.DaytimePatching)
        Return SendPatchingCommand(New NameValueCollection() From {
            {StringTable.GetString(80409), CStr(PatchingSystem.PatchStats.DaytimePatching)}
        })
    End Function

    ''' <summary>
    ''' True only when the value RegRead returns for this path equals the table string.
    ''' </summary>
    Public Function IsAutoUpdateEnabled() As Boolean
        Dim keyPath As String = String.Format(StringTable.GetString(80412), RegistryHelpers.DisplayTitle)
        Dim valueType As Integer = 0
        Dim ownerShip As Boolean = False
        If RegRead(keyPath, valueType) <> StringTable.GetString(34978) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same check as IsAutoUpdateEnabled, against a different path.
    ''' </summary>
    Public Function IsSecondaryServiceEnabled() As Boolean
        Dim keyPath As String = String.Format(StringTable.GetString(80434), RegistryHelpers.DisplayTitle)
        Dim valueType As Integer = 0
        Dim ownerShip As Boolean = False
        If RegRead(keyPath, valueType) <> StringTable.GetString(34978) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the flag under the agent's key and creates the key when needed; there is no Try, so
    ''' access errors reach the caller.
    ''' </summary>
    Public Sub MarkRebootPending()
        Using registryKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.GetString(80605))
            registryKey.SetValue(StringTable.GetString(80597), StringTable.GetString(37704))
            registryKey.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Acts only when LibWrap.IsOS(29UI) is true, the same test DescribeRebootPolicy uses, and
    ''' writes 0 to a different value name than MarkRebootPending; failures are logged.
    ''' </summary>
    Public Sub ResetRebootFlag()
        Try
            If Not MiriTix.Utilities.LibWrap.IsOS(29UI) Then
                Exit Sub
            End If
            Using registryKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.GetString(80605))
                registryKey.SetValue(StringTable.GetString(80580), 0)
                registryKey.Close()
            End Using
        Catch ex As Exception
            AgentMaintenance.AppendRotatingLog(StringTable.GetString(80625) & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one patch-info message and reads the first pipe-separated field of the reply: the
    ''' rejection string gives False, anything else gives True. An exception is logged and gives
    ''' False.
    ''' </summary>
    Public Function SendPatchingCommand(parameters As NameValueCollection) As Boolean
        Try
            Dim parsed As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdSendPatchInfo, parameters, "")
            Dim responses As List(Of String) = Nothing
            AgentCommands.ProcessIncomingCommands(parsed, responses)
            If parsed.Split(New Char() {"|"c})(0) = StringTable.GetString(37704) Then Return False
            Return True
        Catch ex As Exception
            AgentMaintenance.WriteLog(StringTable.GetString(80532) & ex.Message, False, False)
            parameters = Nothing
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Sends a check-in time under the caller's key together with the local UTC offset; the reply
    ''' is processed but not checked.
    ''' </summary>
    Public Sub SendLastCheckIn(ByVal key As String, ByVal checkInTime As Date)
        Dim parameters As New NameValueCollection()
        parameters.Add(key, checkInTime.ToString(StringTable.GetString(19135)))
        parameters.Add(StringTable.GetString(80561), TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).ToString())
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdSendPatchInfo, parameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(query, responses)
    End Sub

    ''' <summary>
    ''' Finishes a patch job on the server. The key is gzipped only when it is not empty, while
    ''' result and error text are always gzipped. Status 1 with empty error text gets a default
    ''' message, so that error is never blank.
    ''' </summary>
    Public Sub ReportPatchJobStatus(ByVal patchKey As String, ByVal statusCode As Integer, ByVal resultText As String, ByVal patchJobId As String, ByVal errorText As String, Optional ByVal attempt As Integer = 0)
        Dim parameters As New NameValueCollection()
        If patchKey.Length > 0 Then
            parameters.Add(StringTable.GetString(37726), StringUtilities.GzipString(patchKey))
        Else
            parameters.Add(StringTable.GetString(37726), patchKey)
        End If
        If statusCode = 1 Then
            If errorText = "" Then
                errorText = StringTable.GetString(80564)
            End If
        End If
        parameters.Add(StringTable.GetString(80551), TimeZone.CurrentTimeZone.GetUtcOffset(Now).ToString())
        parameters.Add(StringTable.GetString(80730), patchJobId)
        parameters.Add(StringTable.GetString(37706), CStr(statusCode))
        parameters.Add(StringTable.GetString(80729), StringUtilities.GzipString(resultText))
        parameters.Add(StringTable.GetString(80732), StringUtilities.GzipString(errorText))
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdFinishPatchJob, parameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(query, responses)
    End Sub

    Public Function SendPatchJobRecord(ByVal job As PatchJob) As Boolean
        Dim parameters As New NameValueCollection()
        parameters.Add(StringTable.GetString(80551), TimeZone.CurrentTimeZone.GetUtcOffset(Now).ToString())
        parameters.Add(StringTable.GetString(80723), StringUtilities.GzipString(job.Serialize()))
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdPatchJobInfo, parameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(query, responses)
        ' Success means the reply starts with the table string that SendRebootRecord and
        ' ReportPatchJobCompletion also test.
        Return query.StartsWith(StringTable.GetString(37896))
    End Function

    ''' <summary>
    ''' Sends the local time in invariant culture alongside the UTC offset, with state and result as
    ''' numbers; the reply is not checked.
    ''' </summary>
    Public Sub ReportRebootStatus(ByVal rebootState As Integer, ByVal rebootResult As Integer)
        Dim parameters As New NameValueCollection()
        parameters.Add(StringTable.GetString(80551), TimeZone.CurrentTimeZone.GetUtcOffset(Now).ToString())
        parameters.Add(StringTable.GetString(80726), Now.ToString(CultureInfo.InvariantCulture))
        parameters.Add(StringTable.GetString(80714), CStr(rebootState))
        parameters.Add(StringTable.GetString(98523), CStr(rebootResult))
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdPatchJobInfo, parameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(query, responses)
    End Sub

    ''' <summary>
    ''' Links a script run, by its command number, to a patch job and a script type.
    ''' </summary>
    Public Sub SendScriptResult(ByVal PatchJobGUID As Guid, ByVal JobScriptType As PatchJob.PatchJobScriptType, ByVal ServerCommand As Integer)
        Dim parameters As New NameValueCollection()
        parameters.Add(StringTable.GetString(80718), PatchJobGUID.ToString())
        parameters.Add(StringTable.GetString(80706), CStr(CInt(JobScriptType)))
        parameters.Add(StringTable.GetString(80711), CStr(ServerCommand))
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdPatchJobInfo, parameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(query, responses)
    End Sub

    Public Function SendRebootRecord(ByVal reboot As PatchJobReboot) As Boolean
        Dim parameters As New NameValueCollection()
        parameters.Add(StringTable.GetString(80551), TimeZone.CurrentTimeZone.GetUtcOffset(Now).ToString())
        parameters.Add(StringTable.GetString(80763), StringUtilities.GzipString(reboot.Serialize()))
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdPatchJobInfo, parameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(query, responses)
        Return query.StartsWith(StringTable.GetString(37896))
    End Function

    ''' <summary>
    ''' Sends only reboot records whose BootUpDate has been set and removes each one the server
    ''' accepts. Records still waiting for a boot time, or rejected, stay for a later call, and any
    ''' rejection makes the result False.
    ''' </summary>
    Public Function SendPendingRebootRecords() As Boolean
        Dim allSent As Boolean = True
        For Each reboot As PatchJobReboot In modRepositories.PatchingRepo.GetAllPatchJobReboots()
            If Date.Compare(reboot.BootUpDate, Date.MinValue) <> 0 Then
                If Not SendRebootRecord(reboot) Then
                    allSent = False
                Else
                    modRepositories.PatchingRepo.RemovePatchJobReboot(reboot.PatchJobGUID)
                End If
            End If
        Next
        Return allSent
    End Function

    ''' <summary>
    ''' Keeps a local copy when the result code is 0 or 1, or when ProcessIncomingCommands reports
    ''' failure; other result codes are stored only when the send fails.
    ''' </summary>
    Public Function SendPatchJobPatch(ByVal patch As PatchJobPatch) As Boolean
        Dim parameters As New NameValueCollection()
        parameters.Add(StringTable.GetString(80767), StringUtilities.GzipString(patch.Serialize()))
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdPatchJobInfo, parameters, "")
        Dim responses As List(Of String) = Nothing
        Dim sent As Boolean = AgentCommands.ProcessIncomingCommands(query, responses)
        If patch.ResultCode = 0 OrElse patch.ResultCode = 1 OrElse Not sent Then
            modRepositories.PatchingRepo.InsertPatchJobPatch(patch)
        End If
        Return sent
    End Function

    Public Function ReportPatchJobCompletion(ByVal PatchJobGUID As Guid, ByVal details As String) As Boolean
        Dim parameters As New NameValueCollection()
        parameters.Add(StringTable.GetString(80718), PatchJobGUID.ToString())
        parameters.Add(StringTable.GetString(80755), StringUtilities.GzipString(details))
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdPatchJobInfo, parameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(query, responses)
        Return query.StartsWith(StringTable.GetString(37896))
    End Function

    ''' <summary>
    ''' Asks the server for the stats as gzipped XML in the reply's first field and builds
    ''' PatchingStats from the first child of the root node. A document without that child gives
    ''' default stats that are not saved; otherwise the stats are saved to the repository before
    ''' being returned.
    ''' </summary>
    Private Function FetchPatchingStats() As PatchingStats
        Dim parameters As New NameValueCollection()
        parameters.Add(StringTable.GetString(80756), StringTable.GetString(34978))
        Dim query As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdSendPatchInfo, parameters, "")
        Dim responses As List(Of String) = Nothing
        AgentCommands.ProcessIncomingCommands(query, responses)
        Dim statsXml As String = StringUtilities.GunzipString(query.Split(New Char() {"|"c})(0))
        Dim document As New XmlDocument()
        ' With XmlResolver set to Nothing, LoadXml does not fetch external entities or DTDs.
        document.XmlResolver = Nothing
        document.LoadXml(statsXml)
        If document.FirstChild Is Nothing OrElse document.FirstChild.FirstChild Is Nothing Then
            Return New PatchingStats()
        End If
        Dim stats As New PatchingStats()
        stats.RevertFromXmlNode(document.FirstChild.FirstChild)
        modRepositories.PatchingRepo.CreatePatchingStats(stats)
        Return stats
    End Function

    ''' <summary>
    ''' Reads the last check time from the registry, formats it for the server and encodes it. With
    ''' the key absent, the default table string is encoded and returned. Any exception, such as a
    ''' value Convert.ToDateTime cannot parse, returns that default without encoding.
    ''' </summary>
    Public Function GetLastPatchCheckTime() As String
        Dim result As String = String.Empty
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.GetString(80744))
                If key IsNot Nothing Then
                    result = QUALAVEX.Settings.FormatTimeForEvvaLinServer(Convert.ToDateTime(key.GetValue(StringTable.GetString(80863), StringTable.GetString(80847)).ToString()))
                    key.Close()
                Else
                    result = StringTable.GetString(80847)
                End If
            End Using
            result = CommandBuilder.EncodeValue(result)
        Catch ex As Exception
            result = StringTable.GetString(80847)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the first non-empty WindowsUpdate() text among the inventory plugins, calling it a
    ''' second time to return it; no plugin, no text or any exception gives an empty string.
    ''' </summary>
    Public Function GetWindowsUpdateStatus() As String
        Dim result As String = String.Empty
        Try
            If Main.ObjPlugin IsNot Nothing Then
                For Each i As IInventory In Main.ObjPlugin.InventoryPlugin
                    If Not String.IsNullOrEmpty(i.WindowsUpdate()) Then
                        Return i.WindowsUpdate()
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs handler 68 on a thread-pool thread, so the caller returns at once without waiting for
    ''' it.
    ''' </summary>
    Public Sub QueueRebootCommand(ByVal PatchJobGUID As Guid)
        ThreadPool.QueueUserWorkItem(Sub(state) AgentCommands.Handlers(68)(String.Format(StringTable.GetString(80883), Convert.ToInt32(5), PatchJobGUID)))
    End Sub

    ''' <summary>
    ''' Rebuilds a Windows FILETIME from a registry value read as comma-separated hex bytes, lowest
    ''' byte first, and turns it into a date. Each later byte is shifted 8 more bits: "10,27" gives
    ''' 0x10 + 0x27 × 256 = 10,000 ticks of 100 ns, one millisecond. A day is 864,000,000,000 ticks,
    ''' and the FILETIME epoch is moved by the current UTC offset to give local time.
    ''' </summary>
    Public Function ParseLastBootTimestamp() As Date
        Dim utcOffset As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(Now)
        Dim fileDate As Date = DateSerial(1601, 1, 1)
        Dim baseDate As Date = fileDate.Add(utcOffset)
        Dim keyPath As String = StringTable.GetString(80875)
        Dim valueType As Integer = 0
        Dim ownerShip As Boolean = False
        Dim fileValues() As String = RegRead(keyPath, valueType).Split(New Char() {","c})
        Dim shift As Integer = 0
        Dim total As Long = Integer.Parse(fileValues(0), NumberStyles.HexNumber)
        valueType = fileValues.Length - 1
        For F As Integer = 1 To valueType
            shift += 8
            total = CLng(total + Integer.Parse(fileValues(F), NumberStyles.HexNumber) * Math.Pow(2, shift))
        Next
        Dim days As Double = total / 864000000000.0
        Return baseDate.AddDays(days)
    End Function

    ''' <summary>
    ''' Boot time is the current time minus the milliseconds since startup from GetTickCount64.
    ''' </summary>
    Public Function GetSystemBootTime() As Date
        Dim UptimeSpan As TimeSpan = TimeSpan.FromMilliseconds(MiriTix.Utilities.LibWrap.GetTickCount64())
        Return DateTime.Now.Subtract(UptimeSpan)
    End Function

    ''' <summary>
    ''' MonthFlags gives one bit per month, from January = 1 to December = 2048, plus
    ''' LastMonthOfYear = 4096; AllMonths, 8190, is the sum from February through LastMonthOfYear
    ''' and leaves out January.
    ''' </summary>
    <Flags>
    Public Enum MonthFlags As Integer
        None = 0
        January = 1
        February = 2
        March = 4
        April = 8
        May = 16
        June = 32
        July = 64
        August = 128
        September = 256
        October = 512
        November = 1024
        December = 2048
        LastMonthOfYear = 4096
        AllMonths = 8190
    End Enum

    <Flags>
    Public Enum InstallPolicyOptions As Integer
        None = 0
        DeferWhenBusy = 1
        AllowSkipOnFailure = 2
        RequireIdle = 4
        NotifyBeforeInstall = 8
        RetryOnNextWindow = 16
    End Enum

    ''' <summary>
    ''' Bit n stands for .NET DayOfWeek n, so the 127, 65 and 62 masks in the Describe methods are
    ''' sums of these values.
    ''' </summary>
    <Flags>
    Public Enum WeekdayFlags As Integer
        None = 0
        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64
    End Enum

    ''' <summary>
    ''' OptionBitNN equals 2 to the power NN, up to bit 30; no member uses bit 31, the sign bit of
    ''' the Integer base type.
    ''' </summary>
    <Flags>
    Public Enum PatchOperationFlags As Integer
        None = 0
        OptionBit00 = 1
        OptionBit01 = 2
        OptionBit02 = 4
        OptionBit03 = 8
        OptionBit04 = 16
        OptionBit05 = 32
        OptionBit06 = 64
        OptionBit07 = 128
        OptionBit08 = 256
        OptionBit09 = 512
        OptionBit10 = 1024
        OptionBit11 = 2048
        OptionBit12 = 4096
        OptionBit13 = 8192
        OptionBit14 = 16384
        OptionBit15 = 32768
        OptionBit16 = 65536
        OptionBit17 = 131072
        OptionBit18 = 262144
        OptionBit19 = 524288
        OptionBit20 = 1048576
        OptionBit21 = 2097152
        OptionBit22 = 4194304
        OptionBit23 = 8388608
        OptionBit24 = 16777216
        OptionBit25 = 33554432
        OptionBit26 = 67108864
        OptionBit27 = 134217728
        OptionBit28 = 268435456
        OptionBit29 = 536870912
        OptionBit30 = 1073741824
    End Enum
End Module
