' Drives Windows Update Agent and software-definition patching for the agent. It installs and
' uninstalls requested patches, reports each outcome to the server, and sends hotfix inventory and
' update history. Requests arrive as ArrayLists that mix definition identifiers and Windows Update
' IDs, and each entry point handles matching software definitions before searching the update
' agent for the rest. Per-patch state lives under the agent's Patches\Saved and Patches\Errored
' registry keys. Each Record* method updates that state or posts a status form through SendInfo,
' then feeds the reply to ProcessIncomingCommands. The uninstall path shares
' _uninstallErrorOccurred, which UninstallHotfixes resets first and turns into errorLevel last.
Imports System.Management.Automation
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Microsoft.Win32

Namespace QUALAVEX
Friend Module modHotfix

    ''' <summary>
    ''' Built on first read and cached for the life of the process, so later changes to
    ''' Settings.EvvaLinReplacements are not seen. The keys are the template tokens passed to
    ''' third-party install steps. Each is added once, so Add never meets a duplicate.
    ''' </summary>
    Private _scriptVarList As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Maps each template token to its replacement from Settings.EvvaLinReplacements.
    ''' InstallHotFixes passes the whole dictionary to RunSoftwareDefinitionBasics when it runs a
    ''' definition's install or upgrade steps.
    ''' </summary>
    Public ReadOnly Property ScriptVarList As Dictionary(Of String, String)
        Get
            ' The Nothing test is the only guard. The first reader builds the dictionary and every
            ' later reader gets the same instance, including any entries a caller adds or changes
            ' through the returned reference.
            If _scriptVarList Is Nothing Then
                _scriptVarList = New Dictionary(Of String, String)
                _scriptVarList.Add("%domain%", Settings.EvvaLinReplacements("%domain%"))
                _scriptVarList.Add("%ltsvcdir%", Settings.EvvaLinReplacements("%ltsvcdir%"))
                _scriptVarList.Add("%startpath%", Settings.EvvaLinReplacements("%startpath%"))
                _scriptVarList.Add("%ltsvcinstallname%", Settings.EvvaLinReplacements("%ltsvcinstallname%"))
                _scriptVarList.Add("%cmdstatus%", Settings.EvvaLinReplacements("%cmdstatus%"))
                _scriptVarList.Add("%threadstatus%", Settings.EvvaLinReplacements("%threadstatus%"))
                _scriptVarList.Add("%internalstatus%", Settings.EvvaLinReplacements("%internalstatus%"))
                _scriptVarList.Add("%ID%", Settings.EvvaLinReplacements("%ID%"))
                _scriptVarList.Add("%computerid%", Settings.EvvaLinReplacements("%computerid%"))
                _scriptVarList.Add("%IP%", Settings.EvvaLinReplacements("%IP%"))
                _scriptVarList.Add("%MAC%", Settings.EvvaLinReplacements("%MAC%"))
                _scriptVarList.Add("%Server%", Settings.EvvaLinReplacements("%Server%"))
                _scriptVarList.Add("%Locationid%", Settings.EvvaLinReplacements("%Locationid%"))
                _scriptVarList.Add("%snmpcommunity%", Settings.EvvaLinReplacements("%snmpcommunity%"))
                _scriptVarList.Add("%backupserver%", Settings.EvvaLinReplacements("%backupserver%"))
                _scriptVarList.Add("%backupuser%", Settings.EvvaLinReplacements("%backupuser%"))
                _scriptVarList.Add("%backuppass%", Settings.EvvaLinReplacements("%backuppass%"))
                _scriptVarList.Add("%backuptime%", Settings.EvvaLinReplacements("%backuptime%"))
                _scriptVarList.Add("%cachedir%", Settings.EvvaLinReplacements("%cachedir%"))
                _scriptVarList.Add("%tempdir%", Settings.EvvaLinReplacements("%tempdir%"))
                _scriptVarList.Add("%rssfeed1%", Settings.EvvaLinReplacements("%rssfeed1%"))
                _scriptVarList.Add("%rssfeed2%", Settings.EvvaLinReplacements("%rssfeed2%"))
                _scriptVarList.Add("%rssfeed3%", Settings.EvvaLinReplacements("%rssfeed3%"))
                _scriptVarList.Add("%rssfeed4%", Settings.EvvaLinReplacements("%rssfeed4%"))
                _scriptVarList.Add("%supporturl%", Settings.EvvaLinReplacements("%supporturl%"))
                _scriptVarList.Add("%helpurl%", Settings.EvvaLinReplacements("%helpurl%"))
                _scriptVarList.Add("%traytext%", Settings.EvvaLinReplacements("%traytext%"))
                _scriptVarList.Add("%servicetext%", Settings.EvvaLinReplacements("%servicetext%"))
            End If
            Return _scriptVarList
        End Get
    End Property

    ''' <summary>
    ''' Applies the configured proxy to a Windows Update session before the session searches,
    ''' downloads or queries history. Every session created in this module passes through here.
    ''' Settings slot 58 holds the proxy address, slot 59 the user name and slot 60 the password.
    ''' </summary>
    Public Sub SetProxy(ByRef updateSession As WUApiLib.UpdateSession)
        Try
            ' A value of one character or less counts as unset, so a blank or single-character
            ' entry leaves the session on its default connection. Only slot 58 is checked for
            ' Nothing.
            If Settings.SystemSettings(58) IsNot Nothing AndAlso Settings.SystemSettings(58).ToString.Length > 1 Then
                Dim objProxy As New WUApiLib.WebProxy
                ' AutoDetect is switched off so the session uses exactly the configured address
                ' rather than a discovered proxy. Local addresses are sent through the proxy as
                ' well.
                objProxy.AutoDetect = False
                objProxy.Address = Settings.SystemSettings(58).ToString
                objProxy.BypassProxyOnLocal = False
                ' Credentials are attached only when the user-name slot has more than one
                ' character. The password slot is then read without a length check of its own.
                If Settings.SystemSettings(59).ToString().Length > 1 Then
                    objProxy.UserName = Settings.SystemSettings(59).ToString
                    objProxy.SetPassword(Settings.SystemSettings(60).ToString)
                End If

                ' The new proxy object replaces any proxy already on the session. When slot 58 is
                ' unset, the session is left untouched.
                updateSession.WebProxy = objProxy
            End If
        Catch ex As Exception
            ' Any failure is logged and swallowed, so the caller carries on with the session as it
            ' was.
            traceSvc.WriteTraceException(ex, "General error in modHotfix - SetProxy")
            LogAgentEvent(0, LogLevel.Errors, "Set HotFix Proxy Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes leftover top-level folders that hold nothing but one empty Sandbox subfolder, on
    ''' each drive listed in the agent's disk inventory. With value names "C" and "D", it looks at
    ''' C:\ and D:\. D:\x1 is deleted when it has no files and its only child is an empty
    ''' D:\x1\Sandbox. D:\x2 holding a readme file is kept. InstallHotFixes runs this at the end of
    ''' every install, and SendHotFixes3 runs it during inventory.
    ''' </summary>
    Public Sub CleanFolders()
        Try
            ' CreateSubKey opens the key and creates it if missing, so a fresh install yields an
            ' empty name list and the loop does nothing.
            Using RTest As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Inventory\Disks")
                If RTest Is Nothing Then
                    Return
                Else
                    For Each Drive As String In RTest.GetValueNames
                        ' Only the first character of each value name is used as the drive letter,
                        ' lowered for the floppy test. A zero-length value name throws here,
                        ' outside the per-drive Try, and ends the whole scan through the outer
                        ' handler.
                        Dim FileName As String = Drive.Substring(0, 1).ToLower
                        ' Drives A and B are skipped, so a name such as "B:" or "a" never triggers
                        ' a directory listing.
                        If Not FileName.Equals("a") AndAlso Not FileName.Equals("b") Then
                            Try
                                ' Only the root's immediate subfolders are examined, so nothing
                                ' below one Sandbox level is ever inspected or deleted.
                                Dim Folders As String() = System.IO.Directory.GetDirectories(Drive.Substring(0, 1) & ":\")
                                For Each Fol As String In Folders
                                    Try
                                        'If we cannot access the file exception thrown here
                                        Dim RootFiles As String() = System.IO.Directory.GetFiles(Fol)

                                        ' Each test narrows the candidate in turn. The folder must
                                        ' hold no files directly and exactly one subfolder. That
                                        ' subfolder's path must end in \Sandbox, matched
                                        ' case-sensitively, and the Sandbox must hold no folders
                                        ' or files. Failing any test leaves the folder alone.
                                        If RootFiles.Length = 0 Then
                                            Dim SandboxFolder As String() = System.IO.Directory.GetDirectories(Fol)

                                            If SandboxFolder.Length = 1 Then
                                                Dim FullPath As String = SandboxFolder(0)

                                                If FullPath.EndsWith("\Sandbox") Then
                                                    'If we cannot access the file exception thrown here
                                                    Dim Folder As String() = System.IO.Directory.GetDirectories(FullPath)

                                                    If Folder.Length = 0 Then
                                                        'If we cannot access the file exception thrown here
                                                        Dim DelFiles As String() = System.IO.Directory.GetFiles(FullPath)

                                                        If DelFiles.Length = 0 Then
                                                            Try
                                                                ' The parent folder is deleted recursively. By this
                                                                ' point it contains only the empty Sandbox. A
                                                                ' failure is logged for this folder and the scan
                                                                ' moves on to the next one.
                                                                System.IO.Directory.Delete(Fol, True)
                                                                LogGenericAgentEvent(String.Format("Clean Folders - Cleaned {0}", Fol))
                                                            Catch ex As Exception
                                                                traceSvc.WriteTraceException(ex, "Error deleting file in modHotfix - CleanFolders")
                                                                LogGenericAgentEvent(String.Format("Clean Folders - File delete access denied. {0}", ex.Message))
                                                            End Try
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        'Folder access exception
                                        traceSvc.WriteTraceException(ex, "Error accessing folder in modHotfix - CleanFolders")
                                        ' An unreadable folder is logged and skipped without
                                        ' stopping the other folders on the same drive.
                                        LogGenericAgentEvent(String.Format("Clean Folders - Access to folder denied. {0}", ex.Message))
                                    End Try
                                Next
                            Catch ex As Exception
                                'Disk Access Exception 
                                traceSvc.WriteTraceException(ex, "Error accessing drive in modHotfix - CleanFolders")
                                ' An unreadable or missing drive root is logged and the next
                                ' inventory entry is tried.
                                LogGenericAgentEvent(String.Format("Clean Folders - Access to drive denied. {0}", ex.Message))
                            End Try
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            ' Only registry failures and the empty-name case reach here. They are traced but not
            ' written to the agent event log.
            traceSvc.WriteTraceException(ex, "General error in modHotfix - CleanFolders")
        End Try
    End Sub
#Region "Uninstall HotFixes"
    ''' <summary>
    ''' Logs an agent event under source 0 with a default SignificantActivity level.
    ''' LogCommandAgentEvent below differs only in logging under LogSource.Commands.
    ''' </summary>
    Private Sub LogGenericAgentEvent(ByVal msg As String, Optional ByVal level As LogLevel = LogLevel.SignificantActivity)
        LogAgentEvent(0, level, msg)
    End Sub
    Private Sub LogCommandAgentEvent(ByVal msg As String, Optional ByVal level As LogLevel = LogLevel.SignificantActivity)
        LogAgentEvent(LogSource.Commands, level, msg)
    End Sub
    ''' <summary>
    ''' Uninstalls the software definitions whose EvvalinProductKey appears in uninstallList.
    ''' Returns an empty string when no definitions are loaded. Any exception stops the remaining
    ''' definitions and sets the module-wide uninstall error flag. The progress gathered so far is
    ''' still returned.
    ''' </summary>
    Private Function DoThirdPartyUninstalls(patchJobGuid As Guid, uninstallList As ArrayList) As String
        Dim logDetails As New StringBuilder
        Try
            If PatchingSystem.SoftwareDefinitions Is Nothing OrElse PatchingSystem.SoftwareDefinitions.Count = 0 Then
                Return String.Empty
            End If

            ' The hosts and the installed-software list are created only when the first requested
            ' definition is met. A request with no third-party items therefore costs no software
            ' enumeration, and later definitions reuse the same objects.
            Dim localHost As PatchingHost = Nothing
            Dim ultHost As UltimateHost = Nothing
            'Get the Installed software
            Dim installedSoftwareList As List(Of IInstalledSoftware) = Nothing
            Dim remTemplates As New Dictionary(Of String, String)
            Dim seenDefinitions As New List(Of String)

            For Each sd In PatchingSystem.SoftwareDefinitions
                Dim definitionId As String = sd.EvvalinProductKey.ToString
                ' uninstallList holds strings, so the product key is compared in its ToString
                ' form. seenDefinitions stops a second definition with the same key from being
                ' verified, run or reported again.
                If uninstallList.Contains(definitionId) AndAlso Not seenDefinitions.Contains(definitionId) Then
                    seenDefinitions.Add(definitionId)
                    'Verify the software is installed
                    If localHost Is Nothing Then localHost = New PatchingHost
                    If ultHost Is Nothing Then ultHost = New UltimateHost
                    If installedSoftwareList Is Nothing Then installedSoftwareList = localHost.GetInstalledSoftware

                    ' Each definition gets a fresh patch-job record that starts with zero result
                    ' and HResult. It is sent once at the bottom of this block.
                    Dim jobPatch As New PatchJobPatch(patchJobGuid, definitionId, PatchJob.PatchJobOperationType.Uninstallation, 0, 0, 2)

                    ' A definition not applicable to this OS is reported NotApplicable without
                    ' searching installed software. ValidateApplicableOperatingSystems may add its
                    ' own lines to logDetails.
                    If PatchUtilities.ValidateApplicableOperatingSystems(sd, localHost, logDetails) Then
                        Dim installedSoftware As IInstalledSoftware = PatchUtilities.FindSoftwareThatMatchesSearch(installedSoftwareList, sd.InstallSearchCheck, localHost)
                        ' Software that cannot be found is treated as already gone:
                        ' RecordUninstalledPatch reports it to the server, while PatchingRepo is
                        ' not touched in this case.
                        If installedSoftware Is Nothing Then
                            RecordUninstalledPatch(definitionId)
                            LogError.LogEvent(String.Format("Software '{0}' not found, cannot uninstall.", sd.DefinitionName), False, False)
                        Else
                            ' remTemplates carries only the install location for the removal
                            ' steps. It is cleared after each run because Dictionary.Add would
                            ' throw on the same key for the next definition, ending the loop
                            ' through the handler below.
                            remTemplates.Add("%installedsoftwarelocation%", installedSoftware.InstallLocation)
                            ' Only a True result from the removal steps records the uninstall with
                            ' both the server and PatchingRepo and adds a success line. A False
                            ' result adds nothing here beyond what RunSoftwareDefinitionBasics
                            ' logs itself.
                            If PatchUtilities.RunSoftwareDefinitionBasics(sd.RemovalBasics, localHost, ultHost, logDetails, remTemplates, Nothing) Then
                                RecordUninstalledPatch(definitionId)
                                PatchingRepo.RecordUninstalledPatch(definitionId)
                                logDetails.AppendLine(sd.DefinitionName & " uninstalled successfully.")
                                LogError.LogEvent(String.Format("Software '{0}' uninstalled successfully.", sd.DefinitionName), False, False)
                            End If
                            remTemplates.Clear()
                        End If
                        jobPatch.ResultCode = PatchJobPatch.ResultCodeTypes.Success
                    Else
                        LogError.LogEvent(String.Format("Definition '{0}' not valid for OS, cannot uninstall.", sd.DefinitionName), False, False)
                        jobPatch.ResultCode = PatchJobPatch.ResultCodeTypes.NotApplicable
                    End If
                    SendPatchJobPatch(jobPatch)
                End If
            Next
        Catch ex As Exception
            ' An exception stops the remaining definitions. The progress text so far is written to
            ' the patch log and still returned below.
            _uninstallErrorOccurred = True
            LogError.LogPatch(String.Format("Error uninstalling Third Party Patch: {0} :: Progress: {1}", ex.Message, logDetails))
        End Try
        Return logDetails.ToString
    End Function

    ''' <summary>
    ''' Uninstalls the given updates in one Windows Update installer call, then reports each
    ''' update's result by index. Any update that did not plainly succeed, or whose result cannot be
    ''' read, is retried through wusa.exe. The returned text gathers per-update lines from both
    ''' routes. rebootRequired is only ever set to True here, never cleared.
    ''' </summary>
    Private Function DoMicrosoftUninstalls(patchJobGuid As Guid, ByRef updateSession As WUApiLib.IUpdateSession2, ByRef updatesToUninstall As WUApiLib.IUpdateCollection, ByRef rebootRequired As Boolean) As String

        Dim logDetails As New StringBuilder

        'Explicitly create the UpdateInstaller as a property on UpdateSession doesn't seem to stick
        Dim updateInstaller As WUApiLib.IUpdateInstaller2 = updateSession.CreateUpdateInstaller()
        ' The same name is stored with the operation in update history, where FormatPatchHistory
        ' later reads ClientApplicationID back.
        updateInstaller.ClientApplicationID = "RMM Agent"

        ' ForceQuiet suppresses installer UI and IsForced forces the removal, so no prompt is
        ' shown during the run.
        updateInstaller.ForceQuiet = True
        updateInstaller.IsForced = True
        updateInstaller.Updates = updatesToUninstall
        ' When Windows Update reports a pending reboot, nothing is attempted and no patch-job
        ' records are sent. Only an explanatory line is returned.
        If Not updateInstaller.RebootRequiredBeforeInstallation Then
            Try
                Dim uninstallationResult As WUApiLib.IInstallationResult = updateInstaller.Uninstall()

                ' Output result of uninstallation to the user
                Try
                    ' Index i walks updateInstaller.Updates and GetUpdateResult(i) in the same
                    ' order, so result i belongs to update i.
                    For i = 0 To updateInstaller.Updates.Count - 1
                        ' useWUSA starts True and only orcSucceeded clears it. Every other outcome
                        ' leads to a wusa.exe attempt after the report: succeeded with errors,
                        ' failed, aborted, in progress, any unlisted code, or a failure to read
                        ' the result.
                        Dim useWUSA As Boolean = True

                        Try
                            Dim updateResult As WUApiLib.IUpdateInstallationResult = uninstallationResult.GetUpdateResult(i)

                            If updateResult.ResultCode = WUApiLib.OperationResultCode.orcSucceeded Then
                                useWUSA = False
                                logDetails.AppendLine(updateInstaller.Updates.Item(i).Title & " uninstalled successfully.")
                                LogError.LogEvent("Uninstall Hotfix - " & updateInstaller.Updates.Item(i).Title & " uninstalled successfully.", True, False)
                            ElseIf updateResult.ResultCode = WUApiLib.OperationResultCode.orcSucceededWithErrors Then
                                logDetails.AppendLine(updateInstaller.Updates.Item(i).Title & " uninstalled with errors.")
                                LogError.LogEvent("Uninstall Hotfix - " & updateInstaller.Updates.Item(i).Title & " uninstalled with errors.", True, False)
                            ElseIf updateResult.ResultCode = WUApiLib.OperationResultCode.orcFailed Then
                                logDetails.AppendLine(updateInstaller.Updates.Item(i).Title & " could not be uninstalled.")
                                LogError.LogEvent("Uninstall Hotfix - " & updateInstaller.Updates.Item(i).Title & " could not be uninstalled.", True, False)
                            ElseIf updateResult.ResultCode = WUApiLib.OperationResultCode.orcAborted Then
                                logDetails.AppendLine(updateInstaller.Updates.Item(i).Title & " was aborted before uninstallation.")
                                LogError.LogEvent("Uninstall Hotfix - " & updateInstaller.Updates.Item(i).Title & " was aborted before uninstallation.", True, False)
                            ElseIf updateResult.ResultCode = WUApiLib.OperationResultCode.orcInProgress Then
                                logDetails.AppendLine(updateInstaller.Updates.Item(i).Title & " uninstallation is still in progress.")
                                LogError.LogEvent("Uninstall Hotfix - " & updateInstaller.Updates.Item(i).Title & " uninstallation is still in progress.", True, False)
                            End If

                            ' The server record carries the raw Windows Update result code and
                            ' HResult rather than a mapped value, and is typed as a Microsoft
                            ' patch.
                            SendPatchJobPatch(New PatchJobPatch(patchJobGuid, updateInstaller.Updates.Item(i).Identity.UpdateID, PatchJob.PatchJobOperationType.Uninstallation, updateResult.ResultCode, updateResult.HResult, PatchJobPatch.PatchType.Microsoft))

                            updateResult = Nothing
                        Catch ex As Exception
                            Try
                                traceSvc.WriteTraceException(ex, "Error reading uninstall status in modHotfix - UninstallHotFixes")
                                LogError.LogEvent("Uninstall Hotfixes - Error reading status: " & ex.Message, True, False)
                                ' The inner Try keeps a logging failure from escaping to the
                                ' loop's handler, which would stop reporting the remaining
                                ' updates.
                                logDetails.AppendLine(updateInstaller.Updates.Item(i).Title & " errored reading status.")
                            Catch
                            End Try
                        End Try
                        If useWUSA Then
                            ' UninstallWithWUSA sends its own patch-job record. An update that
                            ' falls back can therefore be reported twice: once from the installer
                            ' result and once from wusa.exe.
                            Dim wusaResult As String = UninstallWithWUSA(patchJobGuid, updateInstaller.Updates.Item(i))
                            logDetails.Append(wusaResult)
                        End If
                    Next
                Catch
                    'Leave Out the individual results
                End Try


                ' This is read after the per-update loop, whose own failures are swallowed. A
                ' reboot demanded by a partly reported uninstall therefore still reaches the
                ' caller.
                If uninstallationResult.RebootRequired Then
                    rebootRequired = True
                End If

                uninstallationResult = Nothing
            Catch ex As Exception
                ' If Uninstall itself throws, every update in the batch is handed to wusa.exe in
                ' turn, and each reports and logs its own result.
                For Each update As WUApiLib.IUpdate2 In updateInstaller.Updates
                    Dim wuaResult As String = UninstallWithWUSA(patchJobGuid, update)
                    logDetails.Append(wuaResult)
                Next
            End Try
        Else

            LogCommandAgentEvent("Uninstall Hotfixes - Reboot required before uninstalling updates.")

            logDetails.AppendLine("Reboot required before uninstalling Updates.")
        End If


        Return logDetails.ToString()
    End Function

    ''' <summary>
    ''' Turns the requested IDs into one Windows Update search and returns only updates that are
    ''' both installed and uninstallable, with their EULAs accepted. Requested updates that cannot
    ''' be removed, or are already absent, are reported to the server here and never reach the
    ''' uninstall step. A search ending in anything but success or success with errors returns an
    ''' empty collection, which UninstallHotfixes treats as nothing to do.
    ''' </summary>
    Private Function GetMicrosoftUninstalls(patchJobGuid As Guid, ByRef uninstallList As ArrayList, ByRef updateSession As WUApiLib.IUpdateSession2, ByRef logDetails As StringBuilder) As WUApiLib.IUpdateCollection

        Dim updatesToUninstall As WUApiLib.IUpdateCollection = New WUApiLib.UpdateCollectionClass()

        'Set up search criteria
        Dim updateSearcher As WUApiLib.IUpdateSearcher2 = updateSession.CreateUpdateSearcher()
        updateSearcher.ClientApplicationID = "RMM Agent"

        ' Online = True makes the searcher query the update service rather than only locally
        ' cached data.
        updateSearcher.Online = True

        'Search updates that CAN be uninstalled
        Dim criteria As String = String.Format("UpdateID='{0}'", String.Join("' or UpdateID='", uninstallList.ToArray(GetType(String))))
        If String.IsNullOrEmpty(criteria) Then
            LogCommandAgentEvent("Uninstall Hotfixes - No updates to uninstall")
            logDetails.AppendLine("No Updates to uninstall.")
            Return updatesToUninstall
        Else
            LogError.LogEvent("Uninstall Hotfixes - Search String: " & criteria, True, False)
        End If

        Dim searchResult As WUApiLib.ISearchResult = updateSearcher.Search(criteria)

        ' Perform search if process was successful.
        If searchResult.ResultCode = WUApiLib.OperationResultCode.orcSucceeded OrElse searchResult.ResultCode = WUApiLib.OperationResultCode.orcSucceededWithErrors Then
            For Each update As WUApiLib.IUpdate In searchResult.Updates
                ' The search results are checked against the request again, so only updates whose
                ' ID was actually asked for are reported or queued.
                If uninstallList.Contains(update.Identity.UpdateID) Then
                    Dim jobPatch As New PatchJobPatch(patchJobGuid, update.Identity.UpdateID, PatchJob.PatchJobOperationType.Uninstallation, 0, 0, PatchJobPatch.PatchType.Microsoft)

                    If Not update.IsUninstallable Then
                        logDetails.AppendLine(update.Title & " cannot be uninstalled.")
                        jobPatch.ResultCode = PatchJobPatch.ResultCodeTypes.NotUninstallable
                        ' This fixed HResult goes with the NotUninstallable result, so the server
                        ' record carries an error code rather than zero.
                        jobPatch.HResult = &H80240028
                        SendPatchJobPatch(jobPatch)
                    ElseIf Not update.IsInstalled Then
                        ' An update that is already absent counts as a successful uninstall.
                        logDetails.AppendLine(update.Title & " is not installed.")
                        jobPatch.ResultCode = PatchJobPatch.ResultCodeTypes.Success
                        SendPatchJobPatch(jobPatch)
                    Else
                        ' EULA acceptance failures are ignored. The update is queued regardless
                        ' and the installer call decides its fate.
                        Try
                            update.AcceptEula()
                        Catch
                        End Try
                        updatesToUninstall.Add(update)
                    End If
                End If
            Next
        End If

        searchResult = Nothing
        updateSearcher = Nothing

        Return updatesToUninstall
    End Function

    ''' <summary>
    ''' Failure flag for the uninstall path. UninstallHotfixes resets it at the start, and
    ''' DoThirdPartyUninstalls, UninstallWithWUSA and the general handlers set it. Its final value
    ''' becomes the caller's errorLevel: False gives 0, True gives 1.
    ''' </summary>
    Private Property _uninstallErrorOccurred As Boolean = False

    ''' <summary>
    ''' Entry point for uninstall requests. HFixGUID mixes software-definition keys and Windows
    ''' Update IDs. The steps run in order: third-party pass, optional WSUS redirection, session
    ''' setup, search, uninstall. Early returns inside the Try still run the Finally, so WSUS
    ''' cleanup, the closing log lines and errorLevel always happen. On non-NT systems it returns
    ''' "Incorrect OS Platform" without touching errorLevel.
    ''' </summary>
    Friend Function UninstallHotfixes(ByVal HFixGUID As ArrayList, ByRef rebootRequired As Boolean, ByRef errorLevel As Integer, ByVal patchJobGUID As Guid) As String
        If Not ModCompatiblity.CompatOS(Compatiblity.WinNT) Then
            Return "Incorrect OS Platform"
        End If
        LogCommandAgentEvent("Uninstall Hotfixes - Start")
        _uninstallErrorOccurred = False
        Dim logDetails As New StringBuilder
        Dim wsusSetup As Boolean = False
        Dim updateSession As WUApiLib.IUpdateSession2 = Nothing
        Dim searchResults As WUApiLib.IUpdateCollection = Nothing
        Try
            Dim thirdPartyResults As String = DoThirdPartyUninstalls(patchJobGUID, HFixGUID)
            If Not String.IsNullOrEmpty(thirdPartyResults) Then
                logDetails.Append(thirdPartyResults)
            End If

            ' wsusSetup is set only after DoWSUSSetup returns, so the Finally undoes the
            ' redirection only when setup was reached. DoWSUSSetup swallows its own errors, so
            ' reaching the next line is the normal case.
            DoWSUSSetup()
            wsusSetup = True

            updateSession = New WUApiLib.UpdateSessionClass()
            updateSession.ClientApplicationID = "RMM Agent"

            SetProxy(updateSession)

            If updateSession Is Nothing Then
                logDetails.AppendLine("Could not connect to the Windows Update Server or WSUS Server.")
                LogCommandAgentEvent("Uninstall Updates - Count not connect to the Windows Update Server or WSUS Server.")
                _uninstallErrorOccurred = True
                Return logDetails.ToString
            End If

            'Get list of what can be uninstalled
            searchResults = GetMicrosoftUninstalls(patchJobGUID, HFixGUID, updateSession, logDetails)
            ' An empty result ends the request here. The not-uninstallable and not-installed cases
            ' were already reported during the search.
            If searchResults.Count = 0 Then
                LogCommandAgentEvent("Uninstall Hotfixes - No updates to uninstall.")
                logDetails.AppendLine("No Updates to uninstall.")
                Return logDetails.ToString
            End If

            'Carry out uninstallations
            Dim microsoftResults As String = DoMicrosoftUninstalls(patchJobGUID, updateSession, searchResults, rebootRequired)
            If Not String.IsNullOrEmpty(microsoftResults) Then
                logDetails.Append(microsoftResults)
            End If
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - UninstallHotFixes")
            LogError.LogPatch("Uninstall Hotfixes - Error" & ex.Message)
            logDetails.AppendLine(String.Format("Error Occurred: {0}", ex.Message))
            _uninstallErrorOccurred = True
        Finally
            If wsusSetup Then
                DoWSUSCleanup()
            End If
            LogCommandAgentEvent(String.Format("Uninstall Hotfixes - {0}", logDetails))
            LogCommandAgentEvent("Uninstall Hotfixes - End", LogLevel.SignificantActivity)
            searchResults = Nothing
            updateSession = Nothing
            ' Convert.ToInt32 maps the flag to 0 or 1, so errorLevel is 1 whenever any step of
            ' this call flagged a failure.
            errorLevel = Convert.ToInt32(_uninstallErrorOccurred)
        End Try
        Return logDetails.ToString
    End Function

    ''' <summary>
    ''' Falls back to wusa.exe for one update, identified by its first KB article number; KB 5001234
    ''' would run "/uninstall /kb:5001234 /quiet /norestart". The exit code picks the result: 0
    ''' gives Success, 3010 gives SuccessRebootRequired, anything else gives Fail. The raw exit code
    ''' is sent as the HResult. Returns one "Title - output" line, or an empty string when anything
    ''' throws.
    ''' </summary>
    Private Function UninstallWithWUSA(patchJobGuid As Guid, update As WUApiLib.IUpdate2) As String

        Dim logDetails As New StringBuilder

        Try
            ' ExpandEnvironment resolves %windir%, so the tool is taken from the Windows system
            ' directory rather than the search path.
            Dim WUSA As String = ExpandEnvironment("%windir%\System32\wusa.exe")
            Dim ExitCode As Integer = 0
            ' Item(0) throws for an update with no KB articles. That lands in the handler below,
            ' which flags the uninstall error and sends no patch-job record.
            Dim Parameters As String = String.Format("/uninstall /kb:{0} /quiet /norestart", update.KBArticleIDs.Item(0))

            LogError.LogPatch(String.Format("Hotfix uninstall with WUSA.exe {0}", Parameters))

            ' ExitCode starts at 0 and is read only after RunProcess returns, so its value then
            ' decides the result below.
            Dim WUSAResuts As String = RunProcess(WUSA, Parameters, ExitCode, "", False, "", "", "", True)
            ' Empty output is replaced with N/A so the log line and the returned line always carry
            ' some result text.
            WUSAResuts = If(String.IsNullOrEmpty(WUSAResuts), "N/A", WUSAResuts)

            LogError.LogPatch(String.Format("Hotfix Uninstall results: {0}", WUSAResuts))

            Dim resultCode As Integer
            Select Case ExitCode
                Case 0
                    resultCode = PatchJobPatch.ResultCodeTypes.Success
                Case 3010
                    resultCode = PatchJobPatch.ResultCodeTypes.SuccessRebootRequired
                Case Else
                    resultCode = PatchJobPatch.ResultCodeTypes.Fail
            End Select

            Dim jobPatch As New PatchJobPatch(patchJobGuid) With {
                .PatchId = update.Identity.UpdateID,
                .Operation = PatchJob.PatchJobOperationType.Uninstallation,
                .ResultCode = resultCode,
                .HResult = ExitCode,
                .Type = PatchJobPatch.PatchType.Microsoft
            }
            SendPatchJobPatch(jobPatch)

            logDetails.AppendLine(String.Format("{0} - {1}", update.Title, WUSAResuts))
        Catch ex As Exception
            _uninstallErrorOccurred = True
            traceSvc.WriteTraceException(ex, "Error uninstalling hotfixes via WUSA.exe in modHotfix - UninstallHotFixes")
            LogError.LogPatch(String.Format("Hotfix Uninstall WUSA Failed Error: {0}", ex.Message))
        End Try

        Return logDetails.ToString
    End Function

    ''' <summary>
    ''' Acts only when the WUWSUSRemove marker file exists under BasePath, and then points Windows
    ''' Update policy at a fixed WSUS server before an uninstall. It writes WUServer and
    ''' WUStatusServer and sets AU\UseWUServer to 1. It then stops and starts wuauserv so the
    ''' service rereads the policy. DoWSUSCleanup reverses the same values.
    ''' </summary>
    Private Sub DoWSUSSetup()
        Try
            Dim wusaRemoveFilePath As String = ExpandEnvironment(BasePath & "\WUWSUSRemove")
            If System.IO.File.Exists(wusaRemoveFilePath) Then
                LogError.LogEvent("Doing Special WSUS Setup", True, False)
                Using wuaukey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate")
                    Dim wsusServer As String = "http://wsus.patching.example"
                    If wuaukey IsNot Nothing Then
                        wuaukey.SetValue("WUServer", wsusServer)
                        wuaukey.SetValue("WUStatusServer", wsusServer)
                        'C:\WINDOWS\system32>regadd.exe "HKLM\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU" /v UseWUServer /d 1 /t REG_DWORD
                        Using au As RegistryKey = wuaukey.CreateSubKey("AU")
                            If au IsNot Nothing Then
                                ' UseWUServer is written as an Integer, which RegistryKey.SetValue
                                ' stores as a DWORD.
                                au.SetValue("UseWUServer", 1)
                                au.Close()
                            End If
                        End Using
                    End If
                End Using
                ' The stop comes before the start so the service picks up the new policy values
                ' before the search begins.
                RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                RunProcess("NET1.exe", " START wuauserv", 0, "", True, "", "", "", False)
            End If
        Catch ex As Exception
            ' Any error is logged under the Commands source and swallowed, so the uninstall
            ' proceeds against whatever update source is configured.
            traceSvc.WriteTraceException(ex, "Error performing special WSUS setup in modHotfix - UninstallHotFixes")
            LogAgentEvent(LogSource.Commands, LogLevel.Errors, "Uninstall Hotfixes - Test Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors DoWSUSSetup and is gated on the same marker file. It removes WUServer and
    ''' WUStatusServer, sets UseWUServer to 0 and restarts wuauserv. The marker is checked again
    ''' rather than relying on the setup call, so cleanup acts only if the file is present at this
    ''' moment.
    ''' </summary>
    Private Sub DoWSUSCleanup()
        Try
            Dim wusaRemoveFilePath As String = ExpandEnvironment(BasePath & "\WUWSUSRemove")
            If System.IO.File.Exists(wusaRemoveFilePath) Then
                LogError.LogEvent("Doing Special WSUS Cleanup", True, False)
                Using wuaukey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate")
                    If wuaukey IsNot Nothing Then
                        Try
                            ' DeleteValue with False does not throw for a missing value. The empty
                            ' Catch also absorbs access errors, so the second value and the AU
                            ' flag are still handled.
                            wuaukey.DeleteValue("WUServer", False)
                        Catch
                        End Try
                        Try
                            wuaukey.DeleteValue("WUStatusServer", False)
                        Catch
                        End Try
                        Using au As RegistryKey = wuaukey.CreateSubKey("AU")
                            If au IsNot Nothing Then
                                ' UseWUServer is set to 0 rather than deleted, so an explicit
                                ' policy value is left behind.
                                au.SetValue("UseWUServer", 0)
                                au.Close()
                            End If
                        End Using
                    End If
                End Using
                RunProcess("NET1.exe", " STOP wuauserv", 0, "", True, "", "", "", False)
                RunProcess("NET1.exe", " START wuauserv", 0, "", True, "", "", "", False)
            End If
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "Error performing special WSUS cleanup in modHotfix - UninstallHotFixes")
            LogError.LogAgentEvent(LogSource.Commands, LogLevel.Errors, "Uninstall Hotfixes - HFixUninstall Test: " & ex.Message)
        End Try
    End Sub


#End Region
    ''' <summary>
    ''' Clear Patch Cache from the registry
    ''' </summary>
    ''' <returns>Result</returns>
    Friend Function ClearPatchesCache() As String
        LogCommandAgentEvent("Install Hotfixes - Clearing Cache")
        Try
            ' Deletes the whole Patches subtree, which holds the Saved and Errored keys used by
            ' RecordSavedPatch, RecordErroredPatch and GetErroredPatches. Afterwards every update
            ' counts as never attempted. Errors such as a missing key are swallowed, and the same
            ' message is returned either way.
            Registry.LocalMachine.DeleteSubKeyTree(EvvaLinSvcBaseRegKey & "Patches\")
        Catch
        End Try
        Return "Cleared all Saved and Errored Patch installs"
    End Function


    ''' <summary>
    ''' Entry point for install requests. patchArrayList mixes software-definition GUIDs and Windows
    ''' Update IDs. Matching definitions are installed first. Anything left goes to the update
    ''' agent, which searches, filters, takes from cache or downloads, and installs. Updates with
    ''' "Language" in the title, and failures needing a user, go to InstallUserPatches. Each outcome
    ''' is reported to the server and tracked under the Saved and Errored keys.
    ''' </summary>
    Friend Function InstallHotFixes(ByVal patchArrayList As ArrayList, ByRef rebootRequired As Boolean, ByRef errorLevel As Integer, ByVal patchJobGUID As Guid) As String
        If Not ModCompatiblity.CompatOS(Compatiblity.WinNT) Then
            Return "Incorrect OS Platform"
        End If

        LogCommandAgentEvent("Install Hotfixes - Start")
        Dim hadError As Boolean = False
        Dim startedInstall As Boolean = False
        Dim logDetails As New StringBuilder(1000)
        ' A snapshot of updates already marked Errored by an earlier run, which drives a
        ' two-strike rule below. An update that fails now and is in this list is finalized: its
        ' Saved and Errored marks are cleared and the failure is reported. A first failure is only
        ' marked Errored, so the next run retries it.
        Dim erroredUpdates As List(Of String) = GetErroredPatches()
        Dim thirdPartySuccesses As New List(Of String)
        Try
            Dim thirdPartyUpdates As Boolean = False
            Try
                If PatchingSystem.SoftwareDefinitions IsNot Nothing AndAlso PatchingSystem.SoftwareDefinitions.Count > 0 Then
                    Dim hasThirdPartyPatches As Boolean = False
                    ' This first pass only decides whether any definition's DefinitionGuid was
                    ' requested. The policy check and host setup then happen only when needed.
                    For Each sd In PatchingSystem.SoftwareDefinitions
                        ' Third-party items are matched on DefinitionGuid here, but recorded and
                        ' reported under EvvalinProductKey.
                        If patchArrayList.Contains(sd.DefinitionGuid.ToString) Then
                            hasThirdPartyPatches = True
                            Exit For
                        End If
                    Next

                    If hasThirdPartyPatches Then
                        ' A missing software policy skips every third-party item, but the Windows
                        ' Update part below still runs.
                        If PatchingSystem.SoftwarePolicy Is Nothing Then
                            logDetails.AppendLine(PatchingOrchestrator.LogMessage("Third Party Policy not found. Cannot Install Third Party Patches"))
                            errorLevel = 1
                        Else
                            Dim localHost As PatchingHost = Nothing
                            Dim ultHost As UltimateHost = Nothing
                            Dim installedSoftwareList As List(Of IInstalledSoftware) = Nothing
                            For Each sd In PatchingSystem.SoftwareDefinitions

                                If patchArrayList.Contains(sd.DefinitionGuid.ToString) Then
                                    ' Every matched definition is added here before its outcome is
                                    ' known. The list is later used as the set of request entries
                                    ' handled as third-party, whatever their result.
                                    thirdPartySuccesses.Add(sd.DefinitionGuid.ToString)

                                    If localHost Is Nothing Then localHost = New PatchingHost
                                    If ultHost Is Nothing Then ultHost = New UltimateHost
                                    If installedSoftwareList Is Nothing Then installedSoftwareList = localHost.GetInstalledSoftware

                                    Dim resultCode As Integer
                                    If PatchUtilities.ValidateApplicableOperatingSystems(sd, localHost, logDetails) Then
                                        ' SetJobsRunning(True) is called once: on the first
                                        ' applicable definition, or otherwise on the first Windows
                                        ' Update install. startedInstall is shared by both paths.
                                        If Not startedInstall Then
                                            PatchingOrchestrator.SetJobsRunning(True)
                                        End If
                                        startedInstall = True
                                        Dim installedSoftware As IInstalledSoftware = PatchUtilities.FindSoftwareThatMatchesSearch(installedSoftwareList, sd.InstallSearchCheck, localHost)
                                        'Is the software installed already
                                        If installedSoftware IsNot Nothing AndAlso New SuperVersion(installedSoftware.Version) >= sd.SoftwareVersion Then
                                            RecordSuccessPatch(sd.EvvalinProductKey.ToString, True)
                                            SendPatchJobPatch(New PatchJobPatch(patchJobGUID, sd.EvvalinProductKey.ToString, PatchJob.PatchJobOperationType.Installation, PatchJobPatch.ResultCodeTypes.Success, 0, PatchJobPatch.PatchType.ThirdParty))
                                            Continue For
                                        End If
                                        ' thirdPartyUpdates records that a definition's steps were
                                        ' run, which later keeps the "No Updates to Install"
                                        ' report from being sent.
                                        thirdPartyUpdates = True
                                        Dim defBasics As SoftwareDefinition.DefinitionBasics = Nothing
                                        ' UpgradeBasics apply only when some version is already
                                        ' installed and the definition supplies them. Otherwise,
                                        ' including every fresh install, InstallBasics run.
                                        If installedSoftware IsNot Nothing AndAlso sd.UpgradeBasics IsNot Nothing Then
                                            defBasics = sd.UpgradeBasics
                                        Else
                                            defBasics = sd.InstallBasics
                                        End If
                                        ' ScriptVarList supplies the template replacements.
                                        ' Success records the patch with the server and
                                        ' PatchingRepo, and False marks the run as errored.
                                        If PatchUtilities.RunSoftwareDefinitionBasics(defBasics, localHost, ultHost, logDetails, ScriptVarList, sd.InstallSearchCheck) Then
                                            RecordSuccessPatch(sd.EvvalinProductKey.ToString, True)
                                            PatchingRepo.RecordSuccessPatch(sd.EvvalinProductKey.ToString)
                                            logDetails.AppendLine(sd.DefinitionName & " downloaded and installed successfully." & vbCrLf)
                                            resultCode = PatchJobPatch.ResultCodeTypes.Success
                                        Else
                                            hadError = True
                                            resultCode = PatchJobPatch.ResultCodeTypes.Fail
                                        End If
                                    Else
                                        logDetails.AppendLine(String.Format("Software '{0}' not valid for OS, cannot install.", sd.DefinitionName))
                                        LogError.LogPatch(String.Format("Definition '{0}' not valid for OS, cannot install.", sd.DefinitionName))
                                        hadError = True
                                        resultCode = PatchJobPatch.ResultCodeTypes.Fail
                                    End If
                                    SendPatchJobPatch(New PatchJobPatch(patchJobGUID, sd.EvvalinProductKey.ToString, PatchJob.PatchJobOperationType.Installation, resultCode, 0, PatchJobPatch.PatchType.ThirdParty))
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A third-party exception is logged with the progress so far, and the Windows
                ' Update part still runs.
                hadError = True
                LogError.LogEvent("Error install third-party software: " & ex.Message & "::Progress: " & logDetails.ToString(), False, False)
            End Try

            ' Windows Update is consulted only when some requested entries were not matched as
            ' definitions. With three entries of which one is a definition GUID, 1 differs from 3
            ' and the search runs. When every entry matched a definition, the whole block is
            ' skipped.
            If thirdPartySuccesses.Count <> patchArrayList.Count Then
                Dim oUpdInfo As Object
                Dim ver As Version
                Try
                    ' The update agent's version is read through late-bound COM. A version older
                    ' than 7.2.6001.788 only adds a warning line, while failure to read it marks
                    ' the run as errored and carries on.
                    oUpdInfo = CreateObject("Microsoft.Update.AgentInfo")
                    ver = New Version(CStr(oUpdInfo.GetInfo("ProductVersionString")))
                    logDetails.Append("Windows Update Version " & ver.ToString() & vbCrLf)
                    If ver.CompareTo(New Version("7.2.6001.788")) < 0 Then
                        logDetails.AppendLine("Windows Update Version 7.2.6001.788+ needed for full functionality")
                    End If
                    oUpdInfo = Nothing
                    ver = Nothing
                Catch ex As Exception
                    traceSvc.WriteTraceException(ex, "Error with Windows Update Agent missing or too old in modHotfix - UninstallHotFixes")
                    logDetails.AppendLine("Windows Update Version Agent Missing or very old.")
                    hadError = True
                End Try

                Dim notDownloadable As New ArrayList
                Dim userPatches As String = String.Empty
                Dim windowsOSUpgradeGUID As String = String.Empty

                Dim updates As WUApiLib.UpdateCollection = CreateObject("Microsoft.Update.UpdateColl")

                Dim oSession As WUApiLib.IUpdateSession2 = CreateObject("Microsoft.Update.Session")
                SetProxy(oSession)
                oSession.ClientApplicationID = "RMM Agent"
                If oSession Is Nothing Then
                    logDetails.AppendLine("Could not connect to the Windows Update Server or WSUS Server.")
                    LogError.LogEvent("Install Hotfixes - Could not connect to the Windows Update Server or WSUS Server.", False, False)
                Else
                    Dim updateSearcher As WUApiLib.IUpdateSearcher2 = oSession.CreateUpdateSearcher
                    updateSearcher.ClientApplicationID = "RMM Agent"
                    updateSearcher.Online = True
                    ' Searching both installed and not-installed updates lets every requested ID
                    ' be found either way, so already-installed ones can still be reported and
                    ' cleared.
                    Dim searchResult As WUApiLib.ISearchResult = updateSearcher.Search("IsInstalled=0 or IsInstalled=1")
                    If searchResult.ResultCode = WUApiLib.OperationResultCode.orcSucceeded OrElse searchResult.ResultCode = WUApiLib.OperationResultCode.orcSucceededWithErrors Then
                        For Each u As WUApiLib.IUpdate2 In searchResult.Updates
                            If patchArrayList.Contains(u.Identity.UpdateID) Then
                                ' An update whose first category is named "upgrades", in any case,
                                ' is treated as a feature upgrade. If several match, the last one
                                ' found wins.
                                If u.Categories IsNot Nothing AndAlso u.Categories.Count > 0 AndAlso u.Categories.Item(0).Name.ToLower = "upgrades" Then
                                    windowsOSUpgradeGUID = u.Identity.UpdateID
                                End If

                                ' StringBuilder.Replace rewrites every earlier mention of the ID
                                ' in the log, such as lines from the definition pass, with the
                                ' update's title.
                                logDetails = logDetails.Replace(u.Identity.UpdateID, u.Title)

                                If Not u.IsInstalled Then
                                    ' Passing False marks the update Saved and notifies the
                                    ' server, but only the first time the mark is written.
                                    RecordSavedPatch(u.Identity.UpdateID, False)
                                    ' Titles containing "Language" (case-sensitive match) are held
                                    ' back for InstallUserPatches and are not downloaded here.
                                    If u.Title.IndexOf("Language") > -1 Then
                                        userPatches &= u.Identity.UpdateID & ","
                                    Else
                                        'Accept Eula
                                        Try
                                            ' EULA acceptance on the update and on each bundled
                                            ' update ignores failures. The update is queued for
                                            ' caching or download either way, and notDownloadable
                                            ' keeps it for the no-download report.
                                            u.AcceptEula()
                                        Catch
                                        End Try

                                        For Each uu As WUApiLib.IUpdate2 In u.BundledUpdates
                                            Try
                                                uu.AcceptEula()
                                            Catch
                                            End Try
                                        Next
                                        notDownloadable.Add(u)
                                        updates.Add(u)
                                    End If
                                Else
                                    ' An already installed update clears its Saved and Errored
                                    ' marks and is reported as a success.
                                    logDetails.AppendLine(u.Title & " is already installed.")
                                    RecordSavedPatch(u.Identity.UpdateID, True)
                                    RecordErroredPatch(u.Identity.UpdateID, True)
                                    RecordSuccessPatch(u.Identity.UpdateID)
                                End If
                            End If
                        Next
                    End If
                    searchResult = Nothing

                    ' A feature upgrade replaces the normal flow. InitializeFeatureUpgrade is
                    ' started, the upgrade is recorded with the Upgrade flag, and Exit Try skips
                    ' downloads, installs and user patches. The Finally still runs, and so do the
                    ' closing log lines after it.
                    If Not String.IsNullOrEmpty(windowsOSUpgradeGUID) Then
                        LogError.LogEvent("OS Upgrade Found: initiating Upgrade", False, False)
                        InitializeFeatureUpgrade()
                        logDetails.Append(String.Format(" OS Update: {0} has begun computer will be restarted during non-active hours.", windowsOSUpgradeGUID))
                        RecordSuccessPatch(windowsOSUpgradeGUID, False, True)
                        Exit Try
                    End If

                    If updates.Count > 0 Then
                        Dim downloadableUpdates As WUApiLib.UpdateCollection = CreateObject("Microsoft.Update.UpdateColl")
                        Dim nonCachedDownloads As WUApiLib.UpdateCollection = CreateObject("Microsoft.Update.UpdateColl")
                        LogError.LogEvent("Hotfixes to Install " & updates.Count, True, False)

                        ' An update counts as cached only if every one of its bundled updates is,
                        ' and the first miss stops the check. An update with no bundled updates
                        ' leaves cached False and is downloaded.
                        For Each u As WUApiLib.IUpdate2 In updates
                            Dim cached As Boolean = False
                            For Each uu As WUApiLib.IUpdate2 In u.BundledUpdates
                                cached = modCache.GetUpdatesFromCache(uu.Identity.UpdateID, uu, True, True)
                                LogCommandAgentEvent(String.Format("Install Hotfixes - Update {0} is cached = {1}", uu.Identity.UpdateID, cached))
                                If cached = False Then
                                    Exit For
                                End If
                            Next
                            If cached = False Then
                                nonCachedDownloads.Add(u)
                            Else
                                downloadableUpdates.Add(u)
                            End If
                        Next

                        Try
                            If nonCachedDownloads.Count > 0 Then
                                Dim updateDownloader As WUApiLib.IUpdateDownloader = oSession.CreateUpdateDownloader()
                                updateDownloader.ClientApplicationID = "RMM Agent"
                                updateDownloader.Priority = WUApiLib.DownloadPriority.dpNormal
                                updateDownloader.Updates = nonCachedDownloads
                                ' Only non-cached updates are downloaded, since cached ones are
                                ' already in downloadableUpdates.
                                Dim downloadResult As WUApiLib.IDownloadResult = updateDownloader.Download()

                                If downloadResult.ResultCode = WUApiLib.OperationResultCode.orcSucceeded OrElse downloadResult.ResultCode = WUApiLib.OperationResultCode.orcSucceededWithErrors Then
                                    LogCommandAgentEvent(String.Format("Install Hotfixes - Download updates result code = {0}", downloadResult.ResultCode))
                                    Dim index As Integer = 0
                                    ' index follows nonCachedDownloads in the order the downloader
                                    ' used, so GetUpdateResult(index) belongs to u. It advances
                                    ' for downloaded and failed updates alike.
                                    For Each u As WUApiLib.IUpdate2 In nonCachedDownloads
                                        If u.IsDownloaded Then
                                            LogCommandAgentEvent(String.Format("Install Hotfixes - Update {0} downloaded successfully.", u.Identity.UpdateID), LogLevel.SignificantActivity)
                                            ' A downloaded update's bundled parts are loaded into
                                            ' the cache, and the update joins the install batch.
                                            For Each du As WUApiLib.IUpdate2 In u.BundledUpdates
                                                modCache.LoadUpdatesToCache(du.Identity.UpdateID, du)
                                            Next
                                            downloadableUpdates.Add(u)
                                        Else
                                            For Each du As WUApiLib.IUpdate2 In u.BundledUpdates
                                                ' A failed download first releases the cache entry
                                                ' of each bundled part. It then follows the
                                                ' two-strike rule and reports the downloader's own
                                                ' result code.
                                                UnlockUpdateCache(du.Identity.UpdateID)
                                            Next
                                            If erroredUpdates.Contains(u.Identity.UpdateID) Then
                                                logDetails.AppendLine(u.Title & " download failed.")
                                                RecordSavedPatch(u.Identity.UpdateID, True)
                                                RecordErroredPatch(u.Identity.UpdateID, True)
                                                RecordFailedPatch(u.Identity.UpdateID)
                                            Else
                                                logDetails.AppendLine(u.Title & " download failed, will attempt again.")
                                                RecordErroredPatch(u.Identity.UpdateID, False)
                                            End If
                                            Dim uResult As WUApiLib.IUpdateDownloadResult = downloadResult.GetUpdateResult(index)
                                            SendPatchJobPatch(New PatchJobPatch(patchJobGUID, u.Identity.UpdateID, PatchJob.PatchJobOperationType.Installation, uResult.ResultCode, uResult.HResult, PatchJobPatch.PatchType.Microsoft))
                                        End If
                                        index = index + 1
                                    Next
                                Else
                                    ' When the whole download fails, each update is released and
                                    ' reported with its own result. None is marked Errored or
                                    ' added to the install batch.
                                    Dim updateIndex As Integer = 0
                                    For Each u As WUApiLib.IUpdate2 In nonCachedDownloads
                                        For Each du As WUApiLib.IUpdate2 In u.BundledUpdates
                                            UnlockUpdateCache(du.Identity.UpdateID)
                                        Next
                                        Dim uResult As WUApiLib.IUpdateDownloadResult = downloadResult.GetUpdateResult(updateIndex)
                                        SendPatchJobPatch(New PatchJobPatch(patchJobGUID, u.Identity.UpdateID, PatchJob.PatchJobOperationType.Installation, uResult.ResultCode, uResult.HResult, PatchJobPatch.PatchType.Microsoft))
                                        updateIndex = updateIndex + 1
                                    Next
                                    LogError.LogEvent("Install Hotfixes - Windows Update Downloader Failed: " & downloadResult.ResultCode, True, False)
                                End If
                            End If
                        Catch ex As Exception
                            ' On an exception, the same release happens for every non-cached
                            ' update, and they are left unrecorded for the next run.
                            For Each u As WUApiLib.IUpdate2 In nonCachedDownloads
                                For Each du As WUApiLib.IUpdate2 In u.BundledUpdates
                                    UnlockUpdateCache(du.Identity.UpdateID)
                                Next
                            Next
                            traceSvc.WriteTraceException(ex, "Error with Windows Update downloader in modHotfix - InstallHotFixes")
                            LogError.LogEvent("Windows Update Downloader Failed: " & ex.Message & " updates will be reattempted", True, False)
                        End Try

                        If downloadableUpdates.Count > 0 Then

                            'Write to the registry the last time the system checked was successful
                            'HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\results\Download

                            Dim regLastUpdateTimeKey As String = "HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\results\Download:LastSuccessTime"
                            Try
                                ' The timestamp is URL-encoded so that the colons in its time
                                ' become %3A and its space becomes +, and they are not read as
                                ' separators in RegWrite's colon-delimited path string.
                                RegWrite(regLastUpdateTimeKey & ":" & HttpUtility.UrlEncode(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")), 0)
                            Catch ex As Exception
                                traceSvc.WriteTraceException(ex, "Error writing LastSuccessTime to registry in modHotfix - InstallHotFixes")
                                LogCommandAgentEvent(String.Format("Install Hotfixes - Error writing to registry {0}", regLastUpdateTimeKey))
                            End Try

                            If Not startedInstall Then
                                startedInstall = True
                                PatchingOrchestrator.SetJobsRunning(True)
                            End If
                            Dim instal As WUApiLib.UpdateInstaller
                            instal = oSession.CreateUpdateInstaller()
                            instal.ClientApplicationID = "RMM Agent"
                            instal.ForceQuiet = True
                            instal.Updates = downloadableUpdates
                            ' A pending reboot skips the install but still sets rebootRequired so
                            ' the caller can arrange one. The updates keep their Saved marks from
                            ' the search step.
                            If Not instal.RebootRequiredBeforeInstallation Then
                                Dim iResult As WUApiLib.IInstallationResult = instal.Install
                                Try
                                    ' Results are read by the same index as instal.Updates. Plain
                                    ' success clears Saved and Errored and reports success, and in
                                    ' progress clears only Saved. Every other branch follows the
                                    ' two-strike rule, except the user-based HResult, which is
                                    ' never retried.
                                    For i = 0 To instal.Updates.Count - 1
                                        Try
                                            Dim uRes As WUApiLib.IUpdateInstallationResult = iResult.GetUpdateResult(i)
                                            If uRes.ResultCode = WUApiLib.OperationResultCode.orcSucceeded Then
                                                logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded and installed successfully.")
                                                LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " installed successfully.", True, False)
                                                RecordSavedPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                RecordSuccessPatch(instal.Updates.Item(i).Identity.UpdateID)
                                            ElseIf uRes.ResultCode = WUApiLib.OperationResultCode.orcSucceededWithErrors Then
                                                If erroredUpdates.Contains(instal.Updates.Item(i).Identity.UpdateID) Then
                                                    logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded and installed with errors.")
                                                    LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " installed with errors.", True, False)
                                                    RecordSavedPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                    RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                    RecordFailedPatch(instal.Updates.Item(i).Identity.UpdateID)
                                                Else
                                                    logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded and installed with errors, will attempt again.")
                                                    LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " installed with errors, will attempt again.", True, False)
                                                    RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, False)
                                                End If
                                            ElseIf uRes.ResultCode = WUApiLib.OperationResultCode.orcFailed Then
                                                ' This HResult is the one handled as a user-based
                                                ' patch. If user patching is enabled by the marker
                                                ' file or the template key, the ID is appended to
                                                ' userPatches for InstallUserPatches. Otherwise it
                                                ' is finalized as failed at once, with no second
                                                ' try.
                                                If uRes.HResult = -2145116156 Then
                                                    'User Based Patch
                                                    If System.IO.File.Exists(ExpandEnvironment(BasePath & "\enableuserpatching")) OrElse Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_enableuserpatching") Then
                                                        'Install as user
                                                        userPatches &= instal.Updates.Item(i).Identity.UpdateID & ","
                                                    Else
                                                        logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded but could not be installed silently.")
                                                        LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " could not be installed silently.", True, False)
                                                        RecordSavedPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                        RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                        RecordFailedPatch(instal.Updates.Item(i).Identity.UpdateID)
                                                    End If
                                                Else
                                                    If erroredUpdates.Contains(instal.Updates.Item(i).Identity.UpdateID) Then
                                                        logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded but could not be installed.")
                                                        LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " could not be installed.", True, False)
                                                        RecordSavedPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                        RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                        RecordFailedPatch(instal.Updates.Item(i).Identity.UpdateID)
                                                    Else
                                                        logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded but could not be installed, will attempt again.")
                                                        LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " could not be installed, will attempt again.", True, False)
                                                        RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, False)
                                                    End If
                                                End If
                                            ElseIf uRes.ResultCode = WUApiLib.OperationResultCode.orcAborted Then
                                                If erroredUpdates.Contains(instal.Updates.Item(i).Identity.UpdateID) Then
                                                    logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded but was aborted before installation.")
                                                    LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " was aborted before installation.", True, False)
                                                    RecordSavedPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                    RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                    RecordFailedPatch(instal.Updates.Item(i).Identity.UpdateID)
                                                Else
                                                    logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded but was aborted before installation, will attempt again.")
                                                    LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " was aborted before installation, will attempt again.", True, False)
                                                    RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, False)
                                                End If
                                            ElseIf uRes.ResultCode = WUApiLib.OperationResultCode.orcInProgress Then
                                                logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded and installation is still in progress.")
                                                LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " installation is still in progress.", True, False)
                                                RecordSavedPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                            End If

                                            ' Every readable result is also reported with the raw
                                            ' Windows Update code and HResult, after the registry
                                            ' bookkeeping above.
                                            SendPatchJobPatch(New PatchJobPatch(patchJobGUID, instal.Updates.Item(i).Identity.UpdateID, PatchJob.PatchJobOperationType.Installation, uRes.ResultCode, uRes.HResult, PatchJobPatch.PatchType.Microsoft))

                                            uRes = Nothing
                                        Catch ex As Exception
                                            ' A result that cannot be read follows the same
                                            ' two-strike rule. The inner Try stops a failure here
                                            ' from ending the loop.
                                            Try
                                                If erroredUpdates.Contains(instal.Updates.Item(i).Identity.UpdateID) Then
                                                    logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded and errored reading status.")
                                                    LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " errored reading status.", True, False)
                                                    'Even though this update errored don't issue a reboot on it we'll just finish the cycle without it
                                                    RecordSavedPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                    RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, True)
                                                    RecordFailedPatch(instal.Updates.Item(i).Identity.UpdateID)
                                                Else
                                                    logDetails.AppendLine(instal.Updates.Item(i).Title & " downloaded and errored reading status, will attempt again.")
                                                    LogError.LogEvent("Install Hotfixes - " & instal.Updates.Item(i).Title & " errored reading status, will attempt again.", True, False)
                                                    RecordErroredPatch(instal.Updates.Item(i).Identity.UpdateID, False)
                                                End If
                                            Catch
                                            End Try

                                        End Try
                                    Next
                                Catch
                                End Try

                                ' This is read after the result loop, whose own failures are
                                ' swallowed. A reboot demanded by the batch therefore reaches the
                                ' caller even if some results went unreported.
                                If iResult.RebootRequired Then
                                    rebootRequired = True
                                End If

                                iResult = Nothing
                            Else
                                logDetails.AppendLine("Reboot required before Installing Updates, but will reattempt.")
                                rebootRequired = True
                            End If
                        Else

                            ' Reached when no update was cached or downloaded. Every queued update
                            ' is logged and marked Errored for retry.
                            For Each npatch As WUApiLib.IUpdate2 In notDownloadable
                                logDetails.AppendLine(npatch.Title & " could not be downloaded, but will be reattempted.")
                                RecordErroredPatch(npatch.Identity.UpdateID, False)
                                LogCommandAgentEvent(String.Format("Install Hotfixes - {0} could not be downloaded, but will be reattempted.", npatch.Title))
                            Next
                        End If

                        downloadableUpdates = Nothing
                    Else
                        ' This is reached when Windows Update queued nothing, no user patches were
                        ' collected and no definition steps ran. Every requested entry is then
                        ' reported Success so the job can close. tpSoftwareFound records whether
                        ' any entries were matched as third-party.
                        If String.IsNullOrEmpty(userPatches) AndAlso Not thirdPartyUpdates Then
                            logDetails.AppendLine("No Updates to Install.")
                            Dim patchJobPercompleteStatus As Integer
                            Dim tpSoftwareFound As Boolean = thirdPartySuccesses.Count > 0
                            For Each patch As String In patchArrayList
                                patchJobPercompleteStatus = PatchJobPatch.ResultCodeTypes.InProgress
                                If tpSoftwareFound Then
                                    If thirdPartySuccesses.Contains(patch) Then
                                        patchJobPercompleteStatus = PatchJobPatch.ResultCodeTypes.Success
                                    End If
                                End If
                                SendPatchJobPatch(New PatchJobPatch(patchJobGUID, patch, PatchJob.PatchJobOperationType.Installation, PatchJobPatch.ResultCodeTypes.Success, 0, patchJobPercompleteStatus))
                            Next
                        End If

                        LogCommandAgentEvent("Install Hotfixes - No updates to install.")
                    End If

                    updates = Nothing
                End If

                oSession = Nothing
                notDownloadable = Nothing

                ' User patches run last, after the update session is released, and their text is
                ' appended to the log.
                If userPatches.Length > 0 Then
                    logDetails.AppendLine(InstallUserPatches(userPatches, erroredUpdates))
                End If

            End If
        Catch ex As Exception
            ' On an unexpected error, every requested entry is written to Patches\Saved. The
            ' method then returns early, so the closing log lines below are skipped, but the
            ' Finally still runs.
            SaveAllPatches(patchArrayList)
            traceSvc.WriteTraceException(ex, "General error in modHotfix - InstallHotFixes")
            LogError.LogEvent("Install Hotfixes - Error: " & ex.Message, True, False)
            logDetails.AppendLine(String.Format("Error Occurred During Install: {0}", ex.Message))
            hadError = True
            Return logDetails.ToString
        Finally
            ' Daytime patching is switched off when it was on, and leftover sandbox folders are
            ' swept. errorLevel becomes 1 when hadError was set anywhere above.
            If PatchingSystem.PatchStats.DaytimePatching = 1 Then
                PatchingOrchestrator.SetDaytimePatching(False)
            End If
            CleanFolders()
            errorLevel = Convert.ToInt32(hadError)
        End Try

        LogCommandAgentEvent(String.Format("Install Hotfixes - {0}", logDetails))
        LogCommandAgentEvent("Install Hotfixes - End.", LogLevel.SignificantActivity)

        Return logDetails.ToString
    End Function

    ''' <summary>
    ''' Installs the comma-separated updates through the logged-in user's tray. "id1,id2," splits
    ''' into "id1", "id2" and a trailing empty entry, which the send loop skips. Each ID goes to
    ''' MessageFromService with a trailing comma. A reply containing "successfully", in any case,
    ''' counts as installed. Only the last reply is returned.
    ''' </summary>
    Private Function InstallUserPatches(userPatches As String, ByRef erroredPatches As List(Of String)) As String
        Dim logDetails As String = String.Empty
        Try
            Dim UpList As New ArrayList(userPatches.Split(","c))
            If System.IO.File.Exists(ExpandEnvironment(BasePath & "\enableuserpatching")) OrElse Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_enableuserpatching") Then
                LogError.LogEvent("UserPatching1 " & userPatches, False, False)
                Dim rSID As String = "0"
                ' When FindRootConsole returns Nothing there is no tray to send to, and every
                ' listed ID is finalized as failed.
                Dim rootConsole As clsConsoles = Main.FindRootConsole(rSID, True)
                If rootConsole IsNot Nothing Then
                    For Each UP As String In UpList
                        If Not String.IsNullOrEmpty(UP.Trim) Then
                            Try
                                Dim MsgBack As String = rootConsole.TrayObject.MessageFromService(-45, UP & ",")
                                LogError.LogEvent("UserPatching " & MsgBack, False, False)
                                If MsgBack.ToLower().Contains("successfully") Then
                                    RecordSavedPatch(UP, True)
                                    RecordErroredPatch(UP, True)
                                    RecordSuccessPatch(UP)
                                Else
                                    ' Failures follow the same two-strike rule as InstallHotFixes,
                                    ' using the erroredPatches snapshot passed in.
                                    If erroredPatches.Contains(UP) Then
                                        RecordSavedPatch(UP, True)
                                        RecordErroredPatch(UP, True)
                                        RecordFailedPatch(UP)
                                    Else
                                        RecordErroredPatch(UP, False)
                                    End If
                                End If
                                logDetails = MsgBack
                            Catch ex As Exception
                                If erroredPatches.Contains(UP) Then
                                    RecordSavedPatch(UP, True)
                                    RecordErroredPatch(UP, True)
                                    RecordFailedPatch(UP)
                                Else
                                    RecordErroredPatch(UP, False)
                                End If
                            End Try
                        End If
                    Next
                Else
                    LogCommandAgentEvent("Install Hotfixes - User patching tray missing.")
                    logDetails = "User Patches not installed as user is not logged in."
                    For Each UP As String In UpList
                        RecordSavedPatch(UP, True)
                        RecordErroredPatch(UP, True)
                        RecordFailedPatch(UP)
                    Next
                End If
                rootConsole = Nothing
            Else
                ' With user patching off, every listed ID is finalized as failed rather than
                ' retried.
                logDetails = "User Patches not installed as user Patching is turned off."
                LogCommandAgentEvent("Install Hotfixes - User patches not installed, user patching is turned off.")
                For Each UP As String In UpList
                    RecordSavedPatch(UP, True)
                    RecordErroredPatch(UP, True)
                    RecordFailedPatch(UP)
                Next
            End If
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "Error installing user patches in modHotfix - InstallHotFixes")
            LogError.LogEvent("Install Hotfixes - Error installing user patches: " & ex.Message, True, False)
        End Try
        Return logDetails
    End Function

    ''' <summary>
    ''' Returns the GUID-shaped value names under Patches\Errored, which are the updates that
    ''' already failed once. The key is opened writable so that any value name that is not a GUID is
    ''' deleted as it is met. Blank names are skipped. A missing or empty key, or any error, yields
    ''' an empty list.
    ''' </summary>
    Private Function GetErroredPatches() As List(Of String)
        Dim errorPatches As New List(Of String)
        Try
            Using regs As RegistryKey = Registry.LocalMachine.OpenSubKey(EvvaLinSvcBaseRegKey & "Patches\Errored\", True)
                If regs Is Nothing OrElse regs.ValueCount = 0 Then
                    Return errorPatches
                Else
                    For Each action As String In regs.GetValueNames
                        If Not String.IsNullOrEmpty(action.Trim) Then
                            ' Guid.TryParse serves only as a shape test, and the parsed value is
                            ' thrown away.
                            If Not Guid.TryParse(action, New Guid()) Then
                                regs.DeleteValue(action)
                            Else
                                errorPatches.Add(action)
                                LogCommandAgentEvent("Install Hotfixes - Including Errored Patch " & action)
                            End If
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "Error loading errored patches in modHotfix - UninstallHotFixes")
            LogError.LogEvent("Install Hotfixes - Error loading Errored Patches" & ex.Message, False, False)
        End Try
        Return errorPatches
    End Function

    ''' <summary>
    ''' Marks every non-blank requested entry as Saved with the string "1". That is the value
    ''' RecordSavedPatch checks before deleting, so a later success clears these marks. Unlike
    ''' RecordSavedPatch, this does not notify the server.
    ''' </summary>
    Private Sub SaveAllPatches(patchList As ArrayList)
        Try
            Using regs As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Patches\Saved")
                If regs Is Nothing Then
                    Return
                Else
                    For Each action As String In patchList
                        If Not String.IsNullOrEmpty(action.Trim) Then
                            regs.SetValue(action, 1, RegistryValueKind.String)
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            LogPatch(String.Format("Error in SaveAllPatches - {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Reports one patch as failed with hf=1 and hs=0. Like the other Record* senders, it puts the
    ''' patch ID under hf1 and passes the reply to ProcessIncomingCommands. Failures are traced and
    ''' logged, never thrown.
    ''' </summary>
    Public Sub RecordFailedPatch(ByVal PatchGuid As String)
        Try
            Dim postData As New Specialized.NameValueCollection
            Dim i As Integer = 1
            'If we've made it this far it either failed or Reboot is required
            postData.Add("hf", "1")
            postData.Add("hs", "0")

            ' i only ever yields hf1, so one patch is sent per call. A blank ID still sends the
            ' flags without hf1.
            If Not PatchGuid.Trim = "" Then
                postData.Add("hf" & i, FormatString(PatchGuid))
                i = i + 1
            End If

            Dim data As String = SendInfo(29, postData, "")
            ProcessIncomingCommands(data, Nothing)
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - RecordFailedPatch(PatchGuid: {0})", PatchGuid)
            LogError.LogEvent("Sending Failed Patch Records" & ex.Message, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Reports a success with hf=0 and hs=1, or with hs=0 and hp=1 for a feature upgrade. hi=1 is
    ''' added when installed is True, which the third-party install path passes.
    ''' </summary>
    Public Sub RecordSuccessPatch(ByVal PatchGuid As String, Optional installed As Boolean = False, Optional Upgrade As Boolean = False)
        Try
            Dim postData As New Specialized.NameValueCollection
            Dim i As Integer = 1
            postData.Add("hf", "0")
            postData.Add("hs", If(Upgrade, "0", "1"))
            If Upgrade Then
                postData.Add("hp", "1")
            End If
            If installed Then
                postData.Add("hi", "1")
            End If

            If Not PatchGuid.Trim = "" Then
                postData.Add("hf" & i, FormatString(PatchGuid))
                i = i + 1
            End If

            Dim data As String = SendInfo(29, postData, "")
            ProcessIncomingCommands(data, Nothing)
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - RecordSuccessPatch(PatchGuid: {0})", PatchGuid)
            LogError.LogEvent("Sending Succes Patch Records" & ex.Message, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Adds or clears the Saved mark for one patch. Absence is detected through the "-9999"
    ''' default, so a new mark is written as "1" and announced to the server with hs=-1 only the
    ''' first time; repeat calls send nothing. Remove deletes the value only when it is exactly "1".
    ''' </summary>
    Public Sub RecordSavedPatch(ByVal PatchGuid As String, Remove As Boolean)
        Try
            Using regs As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Patches\Saved\")
                If regs IsNot Nothing Then
                    If Remove Then
                        ' GetValue returns an Object, and comparing it with a string uses
                        ' late-bound comparison. A stored value other than "1" is left in place.
                        If regs.GetValue(PatchGuid, "-9999") = "1" Then
                            regs.DeleteValue(PatchGuid)
                        End If
                    Else
                        If regs.GetValue(PatchGuid, "-9999") = "-9999" Then
                            regs.SetValue(PatchGuid, "1")
                            Dim postData As New Specialized.NameValueCollection
                            Dim i As Integer = 1
                            postData.Add("hf", "0")
                            postData.Add("hs", "-1")

                            If Not PatchGuid.Trim = "" Then
                                postData.Add("hf" & i, FormatString(PatchGuid))
                                i = i + 1
                            End If

                            Dim data As String = SendInfo(29, postData, "")
                            ProcessIncomingCommands(data, Nothing)
                        End If
                    End If
                    regs.Close()
                End If
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - RecordSavedPatch(PatchGuid: {0}, Remove: {1})", PatchGuid, Remove)
            LogError.LogEvent("Saving Patch Records" & ex.Message, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same pattern as RecordSavedPatch for the Errored key, but announces a new mark
    ''' with hf=-1. GetErroredPatches reads these marks back at the start of each install run.
    ''' </summary>
    Public Sub RecordErroredPatch(ByVal PatchGuid As String, Remove As Boolean)
        Try
            Using regs As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Patches\Errored\")
                If regs IsNot Nothing Then

                    If Remove Then
                        If regs.GetValue(PatchGuid, "-9999") = "1" Then
                            regs.DeleteValue(PatchGuid)
                        End If
                    Else
                        If regs.GetValue(PatchGuid, "-9999") = "-9999" Then
                            regs.SetValue(PatchGuid, "1")
                            Dim postData As New Specialized.NameValueCollection
                            Dim i As Integer = 1
                            postData.Add("hf", "-1")
                            postData.Add("hs", "0")

                            If Not PatchGuid.Trim = "" Then
                                postData.Add("hf" & i, FormatString(PatchGuid))
                                i = i + 1
                            End If

                            Dim data As String = SendInfo(29, postData, "")
                            ProcessIncomingCommands(data, Nothing)
                        End If
                    End If
                    regs.Close()
                End If
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - RecordErroredPatch(PatchGuid: {0})", PatchGuid)
            LogError.LogEvent("Saving Patch Records" & ex.Message, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports an uninstall with hf, hs and hi all set to 0. DoThirdPartyUninstalls calls this both
    ''' when removal succeeds and when the software is not found.
    ''' </summary>
    Public Sub RecordUninstalledPatch(ByVal PatchGuid As String)
        Try
            Dim postData As New Specialized.NameValueCollection
            Dim i As Integer = 1
            postData.Add("hf", "0")
            postData.Add("hs", "0")
            postData.Add("hi", "0")

            If Not PatchGuid.Trim = "" Then
                postData.Add("hf" & i, FormatString(PatchGuid))
                i = i + 1
            End If

            Dim data As String = SendInfo(29, postData, "")
            ProcessIncomingCommands(data, Nothing)
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - RecordSuccessPatch(PatchGuid: {0})", PatchGuid)
            LogError.LogEvent("Sending Succes Patch Records" & ex.Message, False, False)
        End Try
    End Sub

#Region "WUA and Hotfix Inventory Sender"

    ''' <summary>
    ''' Sends hotfix inventory in stages. Gather plugins for section 11 send their own data first.
    ''' Next, the first inventory plugin that returns data replaces the built-in scan, and its reply
    ''' decides the result. Otherwise the agent scans Windows Update, adds third-party definition
    ''' status and patch history, and posts one inventory form. Returns True after that post or on
    ''' non-NT systems, and False when the scan throws.
    ''' </summary>
    Friend Function SendHotFixes3(Optional resendAll As Boolean = False) As Boolean
        LogError.LogAgentEvent(LogSource.Commands, LogLevel.Progress, "SendHotFixes3")
        Try
            If ObjPlugin IsNot Nothing Then
                For Each gatherPlugin As EvvaLin.Interfaces.IGather In ObjPlugin.GatherPlugin.Values
                    '11 is a HotFix/WUA/Patch type
                    If gatherPlugin.InventorySection = 11 Then
                        Dim postData As New Specialized.NameValueCollection
                        postData.Add("SCMD", "255")
                        postData.Add("PluginNumber", gatherPlugin.ConfigurationNumber.ToString)
                        postData = gatherPlugin.GatherData(postData)
                        If postData IsNot Nothing Then
                            Dim data As String = ""
                            data = SendInfo(modEnums.AgentCommandIDs.cmdInventory, postData, "")
                            ' A reply containing "|||" is split, and its first part is handed back
                            ' to the plugin. The full reply is always passed to
                            ' ProcessIncomingCommands.
                            If data.Contains("|||") Then
                                Dim Outparts() As String = Split(data, "|||")

                                gatherPlugin.ProcessReturn(Outparts(0))
                            End If
                            ProcessIncomingCommands(data, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            Try
                ' If ObjPlugin is Nothing, this throws and the empty Catch moves on to the
                ' built-in scan. The first plugin with data sends it with SCMD 13 and returns at
                ' once, skipping everything below.
                For Each InvPlug As EvvaLin.Interfaces.IInventory In ObjPlugin.InventoryPlugin
                    Dim postData As Specialized.NameValueCollection = InvPlug.HotFixInventroy()
                    If postData IsNot Nothing Then
                        postData.Add("SCMD", "13")
                        Dim data As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, postData, "")
                        Return ProcessIncomingCommands(data, Nothing)
                    End If
                Next
            Catch
            End Try

            ' On non-NT systems the method reports True without any scan.
            If Not ModCompatiblity.CompatOS(Compatiblity.WinNT) Then
                Return True
            End If

            Try
                Dim ts As String = System.Web.HttpUtility.UrlEncode(Now.ToString("yyyy-MM-dd HH:mm:ss"))
                ' Records the scan time as the detection LastSuccessTime, URL-encoded as in
                ' InstallHotFixes so RegWrite's separators stay intact.
                RegWrite("HKLM\SOFTWARE\Microsoft\Windows\Currentversion\WindowsUpdate\Auto Update\results\Detect:LastSuccessTime:" & ts, 0)
            Catch
            End Try
            Try
                ' Registers an update service through late-bound COM. Any failure is ignored, and
                ' the scan uses whatever services are already registered.
                Dim oSMgr As Object = CreateObject("Microsoft.Update.ServiceManager")
                oSMgr.ClientApplicationID = "RMM Agent"
                oSMgr.AddService2("7971f918-a847-4430-9279-4a52d1efe18d", 7, "")
                oSMgr = Nothing
            Catch
            End Try
            Dim oSession As WUApiLib.UpdateSession = CreateObject("Microsoft.Update.Session")
            oSession.UserLocale = 1033
            SetProxy(oSession)
            Dim collectInventory As New Specialized.NameValueCollection
            Dim collectHotFixList As New Text.StringBuilder(5000)
            Dim collectHotFixDataList As New Text.StringBuilder(5000)
            If oSession IsNot Nothing Then
                Dim hadHotfixes As Boolean = False

                ' Inventory\HotFixes remembers which update IDs have already been sent in full. A
                ' missing or "0" value sends the full record and sets the value to "1". resendAll
                ' sends every record again.
                Using regs As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Inventory\HotFixes")
                    ' The scan runs under PatchingSystem.UpdateConfigLock, so it does not overlap
                    ' other code that holds that lock.
                    SyncLock PatchingSystem.UpdateConfigLock
                        Dim oSearcher As WUApiLib.UpdateSearcher = oSession.CreateUpdateSearcher
                        oSearcher.ClientApplicationID = "RMM Agent"
                        oSearcher.Online = True
                        Dim oResults As WUApiLib.ISearchResult = oSearcher.Search("IsInstalled=1 or IsInstalled=0")
                        LogError.LogEvent("Scan for Hotfixes Resultcode:" & oResults.ResultCode, False, False)

                        If oResults.ResultCode = WUApiLib.OperationResultCode.orcSucceeded OrElse oResults.ResultCode = WUApiLib.OperationResultCode.orcSucceededWithErrors Then
                            For Each Update As WUApiLib.IUpdate In oResults.Updates
                                If Not Update.IsBeta Then
                                    hadHotfixes = True
                                    ' Every non-beta update goes into the short list as its
                                    ' install flag followed by its ID. An installed update abc
                                    ' gives "1abc," and a missing one gives "0abc,". The short
                                    ' list is sent on every scan, while detailed records go only
                                    ' for new IDs.
                                    collectHotFixList.Append(String.Format("{0}{1},", Convert.ToInt16(Update.IsInstalled), Update.Identity.UpdateID))
                                    If regs.GetValue(Update.Identity.UpdateID, "0") = "0" OrElse resendAll Then
                                        regs.SetValue(Update.Identity.UpdateID, "1")
                                        ' Each detail record is a parenthesized tuple. Its fields,
                                        ' in order: ID, first KB or 0, title, the %OS% token, 1
                                        ' for Critical Updates else 9, download URL, file name,
                                        ' reboot behaviour, description, support URL, MSRC
                                        ' severity, first category, type, uninstallable flag, an
                                        ' empty quoted field, last deployment change time, first
                                        ' bulletin ID, and the %OS_Build% token.
                                        collectHotFixDataList.Append("(")
                                        collectHotFixDataList.Append(CheckString(Update.Identity.UpdateID, ","))
                                        'Title sometimes does not include a kb
                                        If Update.KBArticleIDs.Count > 0 Then
                                            collectHotFixDataList.Append(CheckString(Update.KBArticleIDs.Item(0), ","))
                                        Else
                                            collectHotFixDataList.Append(CheckString("0", ","))
                                        End If
                                        collectHotFixDataList.Append(CheckString(Update.Title, ","))
                                        collectHotFixDataList.Append("%OS%,")
                                        Select Case Update.Categories.Item(0).Name
                                            Case "Critical Updates"
                                                collectHotFixDataList.Append(CheckString("1", ","))
                                            Case Else
                                                collectHotFixDataList.Append(CheckString("9", ","))
                                        End Select
                                        'Download Information from Update for Patch Caching
                                        Dim contentUrl As String = String.Empty
                                        Dim contentFileName As String = String.Empty
                                        ' The download URL comes from the update's own first
                                        ' content item, or else from the first bundled update that
                                        ' has any content. With neither, both fields stay empty.
                                        If Update.DownloadContents.Count > 0 Then
                                            contentUrl = Update.DownloadContents.Item(0).DownloadUrl
                                            contentFileName = System.IO.Path.GetFileName(contentUrl)

                                        ElseIf Update.BundledUpdates.Count > 0 Then
                                            For Each dC As WUApiLib.IUpdate2 In Update.BundledUpdates
                                                If dC.DownloadContents.Count > 0 Then
                                                    contentUrl = dC.DownloadContents.Item(0).DownloadUrl
                                                    contentFileName = System.IO.Path.GetFileName(contentUrl)
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        collectHotFixDataList.Append(CheckString(contentUrl, ","))
                                        collectHotFixDataList.Append(CheckString(contentFileName, ","))
                                        collectHotFixDataList.Append(CheckString("" & Update.InstallationBehavior.RebootBehavior, ","))
                                        collectHotFixDataList.Append(CheckString(Update.Description, ","))
                                        collectHotFixDataList.Append(CheckString(Update.SupportUrl, ","))
                                        collectHotFixDataList.Append(CheckString(Update.MsrcSeverity, ","))
                                        collectHotFixDataList.Append(CheckString(Update.Categories.Item(0).Name, ","))
                                        collectHotFixDataList.Append(CheckString("" & Update.Type, ","))
                                        collectHotFixDataList.Append(CheckString("" & Convert.ToInt16(Update.IsUninstallable), ","))
                                        collectHotFixDataList.Append("'',")
                                        collectHotFixDataList.Append(CheckString(Update.LastDeploymentChangeTime.ToString("yyyy-MM-dd HH:mm:ss"), ","))
                                        If Update.SecurityBulletinIDs IsNot Nothing AndAlso Update.SecurityBulletinIDs.Count > 0 Then
                                            collectHotFixDataList.Append(CheckString(Update.SecurityBulletinIDs.Item(0), ","))
                                        Else
                                            collectHotFixDataList.Append(CheckString("", ","))
                                        End If
                                        collectHotFixDataList.Append("%OS_Build%),")
                                    End If
                                End If
                            Next
                        Else
                            LogError.LogEvent("HOTFIX updateSession Blank", False, False)
                        End If

                        oResults = Nothing
                    End SyncLock

                    regs.Close()
                End Using


                collectInventory.Add("SCMD", "13")
                collectInventory.Add("chfx", "1")
                ' Detail data is attached only when some record was new. noinv is 1 when the scan
                ' found no non-beta updates.
                If collectHotFixDataList.Length > 0 Then
                    collectInventory.Add("chfxdata", Compress(collectHotFixDataList.ToString))
                End If
                collectInventory.Add("noinv", If(hadHotfixes, "0", "1"))
                collectInventory.Add("hfn", "1")
                collectInventory.Add("wuav", PatchingSystem.PatchStats.WUAVersion.ToString)

                Try
                    If ObjPlugin IsNot Nothing Then
                        ' Inventory override plugins run in order. Each receives the previous
                        ' result and can replace the whole form, and their failures are ignored.
                        For Each invOverride As EvvaLin.Interfaces.IInvOverride In ObjPlugin.InvOveridePlugin
                            collectInventory = invOverride.HotFixOverRide(collectInventory)
                        Next
                    End If
                Catch
                End Try
            End If
            oSession = Nothing

            Try
                CleanFolders()
            Catch
            End Try

            ' The OS name is added even when no session could be created, so the form is always
            ' completed and sent.
            collectInventory.Add("chfxos", GetOSName())

            '''''' Collect and send Third Party software

            If PatchingSystem.SoftwareDefinitions IsNot Nothing AndAlso PatchingSystem.SoftwareDefinitions.Count > 0 Then

                Try
                    Dim dataOut As New Text.StringBuilder
                    Dim localHost As New PatchingHost
                    Dim installedSoftwareList As List(Of IInstalledSoftware) = localHost.GetInstalledSoftware
                    Dim remTemplates As New List(Of String)
                    Dim lid As String = Settings.GlobalSettings(GSettings.ID).ToString

                    For Each sd In PatchingSystem.SoftwareDefinitions
                        If Not remTemplates.Contains(sd.EvvalinProductKey.ToString) Then
                            ' On a 32-bit OS, only definitions with the lowest bit of
                            ' ApplicableOperatingSystemBits set are checked; on other OS sizes
                            ' every definition is checked. remTemplates here only records product
                            ' keys already handled, so duplicates are skipped.
                            If localHost.GetOperatingSystemBitSize <> 32 OrElse (sd.ApplicableOperatingSystemBits And 1) <> 0 Then
                                remTemplates.Add(sd.EvvalinProductKey.ToString)
                                'Verify the software is installed
                                Dim installedSoftware As IInstalledSoftware = PatchingOrchestrator.FindMatchingInstalledSoftware(installedSoftwareList, sd, localHost)
                                If installedSoftware IsNot Nothing Then
                                    Dim cv As New SuperVersion(installedSoftware.Version)
                                    ' Installed software adds a (lid, product key, standardized
                                    ' version) record and "1<key>," to the same short list as the
                                    ' Windows updates. Missing software adds "0<key>," only.
                                    dataOut.Append(String.Format("({0},{1},{2}),", lid, CheckString(sd.EvvalinProductKey.ToString, ""), CheckString(cv.ToStandardizedString, "")))
                                    collectHotFixList.Append(String.Format("1{0},", sd.EvvalinProductKey.ToString))
                                Else
                                    collectHotFixList.Append(String.Format("0{0},", sd.EvvalinProductKey.ToString))
                                End If
                            End If
                        End If
                    Next
                    collectInventory.Add("tphfxlist", Compress(dataOut.ToString.TrimEnd(","c)))
                Catch ex As Exception
                    LogPatch(String.Format("Error checking for Third Party Patches: {0}", ex.Message))
                End Try

            End If
            '''''' Third Party End

            collectInventory.Add("chfxlist", Compress(collectHotFixList.ToString.TrimEnd(","c)))
            ' Patch history is attached only when GatherPatchHistory returns something. wupd falls
            ' back to the registry when the plugin gives an empty value.
            Dim updateHistoryData As String = GatherPatchHistory()
            If Not String.IsNullOrEmpty(updateHistoryData) Then collectInventory.Add("phlist", updateHistoryData)
            collectInventory.Add("wupd", GetWindowsUpdateDateFromPlugin)
            If String.IsNullOrEmpty(collectInventory("wupd")) Then collectInventory.Set("wupd", GetWindowsUpdateDateFromRegistry())
            Dim sendData As String = SendInfo(modEnums.AgentCommandIDs.cmdInventory, collectInventory, "")
            ProcessIncomingCommands(sendData, Nothing)
            Return True
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - SendHotFixes3")
            LogError.LogAgentEvent(1, LogLevel.Errors, "Scan for HotFixes " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Collects every "0x" followed by exactly eight hex digits, each with a trailing comma.
    ''' "failed 0x80070005 then 0x8024402C" gives "0x80070005,0x8024402C,", and text with no match
    ''' gives an empty string. A longer hex run yields only its first eight digits.
    ''' </summary>
    Public Function GetHResultsFromMessage(ByVal message As String) As String
        Dim pattern = "0x[0-9A-Fa-f]{8}"
        Dim m As MatchCollection = Regex.Matches(message, pattern)
        Dim output = ""
        For Each match As Match In m
            output &= match.ToString() & ","
        Next
        Return output
    End Function
    ''' <summary>
    ''' Returns only history entries added since the last call, compressed as ";"-joined
    ''' FormatPatchHistory records. The count already sent is kept in Inventory\PatchHistoryCount.
    ''' With 40 stored and 45 on the client, it queries 5 entries from index 0 and stores 45. If the
    ''' client count falls below the stored one, nothing is queried and the lower total is stored.
    ''' </summary>
    Public Function GatherPatchHistory(Optional userLocal As Integer = 1033) As String
        Dim oSession As WUApiLib.UpdateSession = Nothing
        Dim oSearch As WUApiLib.UpdateSearcher = Nothing
        Dim strHistory As New System.Text.StringBuilder(5000)
        Try
            oSession = CreateObject("Microsoft.Update.Session")
            oSession.UserLocale = userLocal
            SetProxy(oSession)

            Dim historyEntries As WUApiLib.IUpdateHistoryEntryCollection = Nothing
            oSearch = oSession.CreateUpdateSearcher()
            oSearch.ClientApplicationID = "RMM Agent"
            oSearch.Online = True


            Using regs As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Inventory")
                ' A missing value gives Nothing, which If turns into 0, so the first run fetches
                ' the whole history.
                Dim historyCount As Integer = If(regs.GetValue("PatchHistoryCount"), 0)
                Dim totalCountOnClient As Integer = oSearch.GetTotalHistoryCount()
                Dim currentCount As Integer = totalCountOnClient - historyCount
                If currentCount > 0 Then
                    historyEntries = oSearch.QueryHistory(0, currentCount)
                End If
                regs.SetValue("PatchHistoryCount", totalCountOnClient, RegistryValueKind.DWord)
                regs.Close()
            End Using

            If historyEntries Is Nothing Then Return String.Empty


            For Each entry As WUApiLib.IUpdateHistoryEntry In historyEntries
                Dim rc As Integer = entry.ResultCode
                ' Any in-progress or not-started entry resets the stored count to 0. The next call
                ' then resends the full history and picks up the final result.
                If rc = WUApiLib.OperationResultCode.orcInProgress OrElse rc = WUApiLib.OperationResultCode.orcNotStarted Then
                    Using regs As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Inventory")
                        regs.SetValue("PatchHistoryCount", 0, RegistryValueKind.DWord)
                        regs.Close()
                    End Using
                End If
                strHistory.Append(FormatPatchHistory(entry))
            Next

            ' The trailing ";" of the last record is trimmed before compression. Any error returns
            ' an empty string, which SendHotFixes3 then leaves out.
            Return Compress(strHistory.ToString().TrimEnd(";"c))

        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - GatherPatchHistory")
            LogAgentEvent(1, LogLevel.Errors, String.Format("GatherPatchHistory {0}{2}{1}", ex.Message, ex.StackTrace, Environment.NewLine))
            Return String.Empty
        Finally
            oSearch = Nothing
            oSession = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Free-text fields have %, | and ; percent-encoded, with % done first so the escapes added
    ''' afterwards are not encoded again. A title "A|B;C" becomes "A%7CB%3BC", which keeps | and ;
    ''' free to separate fields and records.
    ''' </summary>
    Public Function FormatPatchHistory(historyEntry As WUApiLib.IUpdateHistoryEntry) As String
        Return String.Format("{0}|{1}|{2}|{3}|{4}|{5};",
                             historyEntry.ClientApplicationID.Replace("%", "%25").Replace("|", "%7C").Replace(";", "%3B"),
                             historyEntry.Date.ToString("yyyy-MM-dd HH:mm:ss"),
                             Convert.ToInt32(historyEntry.Operation),
                             Convert.ToInt32(historyEntry.ResultCode),
                             historyEntry.UpdateIdentity.UpdateID,
                             historyEntry.Title.Replace("%", "%25").Replace("|", "%7C").Replace(";", "%3B"))
    End Function
    ''' <summary>
    ''' Returns the whole update history in one query, or Nothing on any error. GatherPatchHistory,
    ''' by contrast, sends only new entries.
    ''' </summary>
    Public Function GetPatchHistoryEntries(Optional userLocal As Integer = 1033) As WUApiLib.IUpdateHistoryEntryCollection
        Dim oSearch As WUApiLib.IUpdateSearcher2 = Nothing
        Try
            Dim updateSession As New WUApiLib.UpdateSessionClass()
            updateSession.UserLocale = userLocal
            SetProxy(updateSession)
            oSearch = updateSession.CreateUpdateSearcher()
            oSearch.ClientApplicationID = "RMM Agent"
            oSearch.Online = True
            Return oSearch.QueryHistory(0, oSearch.GetTotalHistoryCount())
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - GetPatchHistoryEntries")
            LogAgentEvent(1, LogLevel.Errors, String.Format("GetPatchHistoryEntries {0}{2}{1}", ex.Message, ex.StackTrace, Environment.NewLine))
            Return Nothing
        Finally
            oSearch = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Prepares Windows 10 and later for a feature upgrade. Nonzero AUOptions and NoAutoUpdate
    ''' policy values are saved to PatchingRepo and overwritten with 0. wuauserv is restarted if
    ''' anything changed, and a PowerShell script asks the update agent to detect now. Returns True
    ''' once that runs. Earlier versions return False at once, and an error returns False after
    ''' TryApplyingFeatureUpdateRegistrySettings.
    ''' </summary>
    Public Function InitializeFeatureUpgrade() As Boolean

        If Environment.OSVersion.Version.Major < 10 Then
            Return False
        End If

        Dim valueSet As Boolean = False

        Dim AUOptions As Integer = -1
        Dim NoAutoUpdate As Integer = -1
        Try
            ' RegRead returns text, and only a value that parses and is nonzero is saved and
            ' replaced, so an absent or zero setting is left alone. The saved data keeps the prior
            ' number in the same "-lt-i" form that RegWrite is given.
            If Integer.TryParse(RegRead("HKLM\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU:AUOptions", 0), AUOptions) AndAlso AUOptions <> 0 Then
                valueSet = True
                Dim def As RegistrySetting = New RegistrySetting(RegistrySetting.RegistrySettingCategoryType.FeatureUpdate,
                                                    "HKLM\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU",
                                                    "AUOptions",
                                                    String.Format("-lt-i{0}", AUOptions),
                                                    True)
                PatchingRepo.AddRegistrySetting(def)
                RegWrite("HKLM\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU:AUOptions:-lt-i0", 0)
            End If

            If Integer.TryParse(RegRead("HKLM\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU:NoAutoUpdate", 0), NoAutoUpdate) AndAlso NoAutoUpdate <> 0 Then
                valueSet = True
                Dim def As RegistrySetting = New RegistrySetting(RegistrySetting.RegistrySettingCategoryType.FeatureUpdate,
                                                    "HKLM\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU",
                                                    "NoAutoUpdate",
                                                    String.Format("-lt-i{0}", NoAutoUpdate),
                                                    True)
                PatchingRepo.AddRegistrySetting(def)
                RegWrite("HKLM\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU:NoAutoUpdate:-lt-i0", 0)
            End If

            ' The service is restarted only when at least one policy value was overwritten.
            If valueSet Then
                StopWindowsUpdateService()
                StartWindowsUpdateService()
            End If

            Using ps As PowerShell = PowerShell.Create()
                ' The script creates the AutoUpdate COM object and calls DetectNow on it, with the
                ' two statements joined by a newline.
                Dim bCommand As String = String.Format("{0}{2}{1}", "$AutoUpdates = New-Object -ComObject ""Microsoft.Update.AutoUpdate""", "$AutoUpdates.DetectNow()", Environment.NewLine)
                ps.AddScript(bCommand)
                ps.Invoke()
                ps.Commands.Clear()
            End Using
            'OS Reboot required
            Return True
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modHotfix - InitializeFeatureUpgrade")
            LogAgentEvent(LogSource.Commands, LogLevel.Errors, String.Format("InitializeFeatureUpgrade {0}{2}{1}", ex.Message, ex.StackTrace, Environment.NewLine))
        End Try
        TryApplyingFeatureUpdateRegistrySettings()
        Return False
    End Function


    ''' <summary>
    ''' Writes one saved registry setting through RegWrite's "path:value:data" string, and returns
    ''' True only when RegWrite answers "OK". When the setting asks for its path to be created and
    ''' the key cannot be created, it returns False without writing.
    ''' </summary>
    Public Function TryApplyingPatchRegistrySettings(setting As RegistrySetting) As Boolean
        If setting.CreateIfPathNotFound AndAlso Not TryCreatingRegistryKey(setting.FullRegistryPath) Then
            Return False
        End If
        Dim retVal As Integer
        Return RegWrite(String.Format("{0}:{1}:{2}", setting.FullRegistryPath, setting.ValueName, setting.DataToSet), retVal) = "OK"
    End Function

    ''' <summary>
    ''' Creates the key of a "HIVE\key" path when it is missing; False when that fails or the hive
    ''' is none RegWrite knows.
    ''' </summary>
    Public Function TryCreatingRegistryKey(ByVal fullRegistryPath As String) As Boolean
        Try
            ' OpenRegistryPath with True is relied on to open or create the key. A Nothing key or
            ' any exception gives False.
            Using key As RegistryKey = OpenRegistryPath(fullRegistryPath, True)
                Return key IsNot Nothing
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "Error creating registry key in modHotfix - TryCreatingRegistryKey")
            Return False
        End Try
    End Function

#End Region

End Module
End Namespace
