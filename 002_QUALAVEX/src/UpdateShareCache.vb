' Manages a shared staging directory where files and update payloads are published once and then
' retrieved by later callers, with lock files coordinating the handover. InitializeCache reads the
' stage path and optional credentials from settings. It chooses between a local path with
' impersonation and a UNC path reached through a NetworkConnection, creates the directory, and
' sets IsShareReady, which gates the file-level methods; CleanupFiles reverses this. Each public
' file operation after initialization impersonates again when IsImpersonated is set, does its file
' work inside an OpenShareConnection block, and undoes impersonation afterwards. Lock and marker
' files are tracked in FilesToDelete for removal at cleanup. Diagnostic text is buffered in
' MessageQueue until FlushMessages writes it to the log.
Imports System.IO
Imports QUALAVEX

Module UpdateShareCache

#Region " Variables "
    Public PendingFileName As String
    ''' <summary>
    ''' Share user copied from setting 61 by InitializeCache; reused by every later impersonation
    ''' and by OpenShareConnection, which needs it non-empty.
    ''' </summary>
    Public ShareUser As String
    ''' <summary>
    ''' Share password copied from setting 62 by InitializeCache; like ShareUser,
    ''' OpenShareConnection opens nothing when it is empty.
    ''' </summary>
    Public SharePassword As String
    Public CachePath As String
    ''' <summary>
    ''' Drive that CleanupFiles unmaps; it is cleared only when NetLogon.UnMapDrive reports success.
    ''' </summary>
    Public MappedDrive As String

    ''' <summary>
    ''' Lock and marker files written through WriteLockFile; CleanupFiles deletes whatever is still
    ''' listed. InitializeCache creates the list, so it is Nothing until that runs.
    ''' </summary>
    Public FilesToDelete As ArrayList

    ''' <summary>
    ''' True when the share account was impersonated during InitializeCache, which happens only in
    ''' the local-path branch; later operations then impersonate again with the same credentials
    ''' before touching the stage.
    ''' </summary>
    Public IsImpersonated As Boolean

    ''' <summary>
    ''' Buffer for diagnostic lines, filled by QueueMessage and drained into the log by
    ''' FlushMessages; both lock on the queue itself, so a producer never interleaves with a flush.
    ''' </summary>
    Private MessageQueue As New Queue(Of String)()
    ''' <summary>
    ''' Set from the prefix of the stage-path setting; it selects the network-connection branch in
    ''' InitializeCache and is the only case in which OpenShareConnection opens a connection.
    ''' </summary>
    Public IsUncPath As Boolean = False
    ''' <summary>
    ''' Gate for TryRetrieveFile, PublishFile, CreateMarkerFile, DeleteCachedFile and
    ''' RemoveFileEntry: they do nothing unless InitializeCache confirmed the directory exists.
    ''' CleanupFiles sets it back to False.
    ''' </summary>
    Public IsShareReady As Boolean
#End Region

#Region " Initialize / Shutdown "
    ' Sets up our staging area if it hasn't been setup yet
    Public Sub InitializeCache()
        Try
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(181568))
            ' Returns before any state is touched when the compatibility check fails, so
            ' IsShareReady and the other fields keep their previous values.
            If Not CompatibilityChecker.IsCompatible(CType(7, MeldeLix.Constants.modEnums.Compatiblity)) Then Return

            ' Order matters: CleanupFiles runs while the previous session's credentials, lock list
            ' and mapped drive are still set, and only afterwards are the fields reset for the new
            ' configuration.
            CleanupFiles()

            ' Every field is reset first, so a failure further down leaves the module not ready
            ' rather than holding old paths; FilesToDelete gets a fresh list, dropping the entries
            ' CleanupFiles just processed.
            ShareUser = String.Empty
            SharePassword = String.Empty
            PendingFileName = String.Empty
            IsShareReady = False
            IsImpersonated = False
            CachePath = String.Empty
            MappedDrive = String.Empty
            FilesToDelete = New ArrayList()

            ' Strips everything from the last occurrence of string-table entry 40801 to the end of
            ' the stage-path setting and stores the result back in the settings, so every later
            ' read sees the shortened value.
            If Settings.SystemSettings(5).ToString.Contains(StringTable.GetString(40801)) Then
                Settings.SystemSettings(5) = Settings.SystemSettings(5).ToString.Remove(Settings.SystemSettings(5).ToString.LastIndexOf(StringTable.GetString(40801)))
            End If
            ' The UNC decision uses the trimmed value; it picks the branch below and later
            ' controls whether OpenShareConnection opens anything.
            IsUncPath = Settings.SystemSettings(5).ToString.StartsWith(StringTable.GetString(34777))
            Dim hasFailureReason As String = ""
            ' Credentials are used only when setting 61 has non-blank text and setting 62 is
            ' non-empty; otherwise the final Else branch reaches the stage with the process's own
            ' identity.
            If Not String.IsNullOrEmpty(Settings.SystemSettings(61).ToString().Trim()) AndAlso Not String.IsNullOrEmpty(Settings.SystemSettings(62).ToString()) Then
                ShareUser = Settings.SystemSettings(61).ToString().Trim()
                SharePassword = Settings.SystemSettings(62).ToString().Trim()
                ' Local or mapped path with credentials: the share user is impersonated for the
                ' existence check and the creation, then reverted in Finally.
                If IsUncPath = False Then
                    Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing

                    Try
                        Dim impersonationDomain As String = ShareUser
                        ' The returned flag is kept so later operations impersonate the same way;
                        ' a failed impersonation does not stop the directory attempt, which then
                        ' runs as the process identity.
                        IsImpersonated = ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)

                        ' Creates the directory when it is missing, then checks existence again
                        ' rather than relying on CreateDirectory, so the ready flag reflects what
                        ' is actually present.
                        If Not System.IO.Directory.Exists(SystemTasks.ExpandEvvaLinPath(Settings.SystemSettings(5))) Then
                            System.IO.Directory.CreateDirectory(SystemTasks.ExpandEvvaLinPath(Settings.SystemSettings(5)))
                        End If

                        If System.IO.Directory.Exists(SystemTasks.ExpandEvvaLinPath(Settings.SystemSettings(5))) Then
                            ' Stored expanded and without trailing backslashes, e.g. a setting
                            ' that expands to D:\Stage\ becomes D:\Stage.
                            CachePath = SystemTasks.ExpandEvvaLinPath(Settings.SystemSettings(5)).TrimEnd("\"c)
                            IsShareReady = True
                        Else
                            ' The reason text is carried to the error log written after the
                            ' branches.
                            hasFailureReason = StringTable.GetString(181623)
                            IsShareReady = False
                        End If
                    Catch eStaging As Exception
                        ' Any failure here, including one during impersonation, marks the stage
                        ' not ready and clears IsImpersonated, so no later call tries to
                        ' impersonate.
                        hasFailureReason = String.Format(StringTable.GetString(181708), eStaging.Message)
                        IsShareReady = False
                        IsImpersonated = False
                    Finally
                        NetLogon.UndoImpersonation(impersonationContext)
                    End Try
                ElseIf IsUncPath = True Then
                    ' Percent-escapes are decoded before use, e.g. a%20b becomes a b, and trailing
                    ' backslashes are dropped; in this branch the path is not passed through
                    ' ExpandEvvaLinPath.
                    CachePath = System.Uri.UnescapeDataString(Settings.SystemSettings(5).ToString).TrimEnd("\"c)
                    ' Set before the connection so the creation check below runs; it is cleared
                    ' again if the directory still does not exist afterwards.
                    IsShareReady = True
                    ' CachePath, ShareUser and SharePassword are all assigned just above, so
                    ' OpenShareConnection actually opens a connection here.
                    Using StageConnection As NetworkConnection = OpenShareConnection()
                        If (IsShareReady AndAlso Not System.IO.Directory.Exists(CachePath)) Then
                            System.IO.Directory.CreateDirectory(CachePath)
                        End If
                        If Not System.IO.Directory.Exists(CachePath) Then IsShareReady = False
                    End Using
                Else
                    hasFailureReason = String.Format(StringTable.GetString(181638), CachePath)
                End If
            Else
                ' No credentials: ShareUser and SharePassword remain empty, so OpenShareConnection
                ' returns Nothing and the Using block only scopes the check, with the directory
                ' created as the process identity. Unlike the UNC branch, the unescaped path is
                ' also expanded.
                CachePath = SystemTasks.ExpandEvvaLinPath(System.Uri.UnescapeDataString(Settings.SystemSettings(5).ToString).TrimEnd("\"c))
                IsShareReady = True
                Using StageConnection As NetworkConnection = OpenShareConnection()
                    If (IsShareReady AndAlso Not System.IO.Directory.Exists(CachePath)) Then
                        System.IO.Directory.CreateDirectory(CachePath)
                    End If
                    If Not System.IO.Directory.Exists(CachePath) Then IsShareReady = False
                End Using
            End If

            ' The outcome is written to both the traced log and the rotating log; setting 7 only
            ' chooses which success text goes to the rotating log.
            If IsShareReady Then
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, String.Format(StringTable.GetString(181824), IsImpersonated, CachePath))
                If Not CBool(Settings.SystemSettings(7)) Then
                    AgentMaintenance.AppendRotatingLog(StringTable.GetString(181776))
                Else
                    AgentMaintenance.AppendRotatingLog(String.Format(StringTable.GetString(181954), IsImpersonated, CachePath))
                End If
            Else
                ' The not-ready path reports the collected reason. That reason stays empty when a
                ' branch failed without assigning one, e.g. when the directory still did not exist
                ' after the UNC creation attempt.
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, String.Format(StringTable.GetString(181898), hasFailureReason))
                AgentMaintenance.AppendRotatingLog(StringTable.GetString(181936) & hasFailureReason)
            End If
        Catch eNetDrvIO As System.ComponentModel.Win32Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(182099) + eNetDrvIO.Message)
        Catch eStage As Exception
            Diagnostics2.TraceLog.WriteTraceException(eStage, StringTable.GetString(182143))
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(182033) + eStage.Message)
            IsShareReady = False
        End Try
    End Sub

    ''' <summary>
    ''' Undoes InitializeCache: deletes the lock and marker files still listed in FilesToDelete,
    ''' unmaps MappedDrive when the registry value is found, and ends with IsShareReady False, so
    ''' gated operations stop until the next InitializeCache.
    ''' </summary>
    Public Sub CleanupFiles()
        Try
            Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
            Try
                ' Impersonates only if the session did so at initialization, so deletion runs with
                ' the same rights that created the files.
                If IsImpersonated Then
                    Dim impersonationDomain As String = ShareUser
                    ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)
                End If

                Using StageConnection As NetworkConnection = OpenShareConnection()
                    ' FilesToDelete is Nothing on the first InitializeCache call, so the loop is
                    ' skipped then.
                    If Not FilesToDelete Is Nothing Then
                        For Each scriptFilePath As String In FilesToDelete
                            ' Each deletion has its own empty Catch, so one locked or vanished
                            ' file does not stop the rest; failed entries stay in the list until
                            ' InitializeCache replaces it.
                            Try
                                If System.IO.File.Exists(scriptFilePath) Then
                                    System.IO.File.Delete(scriptFilePath)
                                End If
                            Catch

                            End Try
                        Next
                    End If
                End Using
            Catch enetDriveIO As System.ComponentModel.Win32Exception
                NetLogon.UndoImpersonation(impersonationContext)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(182077) & enetDriveIO.Message)
            Catch ex As Exception
                NetLogon.UndoImpersonation(impersonationContext)
                Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(182238))
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(182251) & ex.Message)
            Finally
                NetLogon.UndoImpersonation(impersonationContext)
            End Try
        Catch eStage As Exception
            Diagnostics2.TraceLog.WriteTraceException(eStage, StringTable.GetString(182163))
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(182186) & eStage.Message)
        End Try

        ' The registry check runs outside the Try blocks, after impersonation has been undone. The
        ' key path joins string-table text, Settings.MainRegkey and Diagnostics2.LogName without
        ' its first two characters; e.g. a log name ab-xyz contributes -xyz.
        Dim regpath As String = StringTable.GetString(194642) & Settings.MainRegkey & StringTable.GetString(37746) & Diagnostics2.LogName.Substring(2) & StringTable.GetString(194637)
        Dim regvalue As Integer = 0
        Dim domount As Boolean = False
        Dim regout As String() = CommandRunner.ReadRegistryKey(regpath, regvalue, domount)
        ' The drive is unmapped only when ReadRegistryKey returns exactly two strings, and
        ' MappedDrive is cleared only on a successful unmap, so a failed unmap is tried again at
        ' the next cleanup.
        If regout.Length = 2 Then
            If NetLogon.UnMapDrive(MappedDrive) = True Then
                MappedDrive = ""
            End If
        End If
        ' Set unconditionally, even when deletion or unmapping failed.
        IsShareReady = False
    End Sub
#End Region

#Region " Staging "
    ''' <summary>
    ''' Copies a staged file into destFilePath and returns True only after the copy succeeds. It
    ''' returns False when the stage is not ready, when any error occurs, or when the file is not
    ''' staged. In that last case, with leaveFileOnStage, it writes a lock file that PublishFile
    ''' removes after copying the file in.
    ''' </summary>
    Public Function TryRetrieveFile(ByVal scriptFileName As String, ByVal destFilePath As String, Optional ByVal leaveFileOnStage As Boolean = True, Optional ByVal stageCanUpdate As Boolean = True, Optional ByVal decompress As Boolean = False) As Boolean
        Dim result As Boolean = IsShareReady

        If result Then
            result = False

            ' The stage name comes from the script name plus the destination's extension, the same
            ' mapping PublishFile applies to its source path, so both refer to one file when the
            ' extensions match.
            Dim filePath As String = GetStageFileName(scriptFileName, destFilePath)
            Dim stageFilePath As String = Path.Combine(SystemTasks.ExpandEvvaLinPath(CachePath), filePath)
            ' The lock path is formed from the stage file path through string-table entry 194681,
            ' the same format PublishFile and TryCacheUpdate use.
            Dim lockFilePath As String = String.Format(StringTable.GetString(194681), stageFilePath)
            Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
            Try
                If IsImpersonated Then
                    Dim impersonationDomain As String = ShareUser
                    ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)
                End If

                Using StageConnection As NetworkConnection = OpenShareConnection()
                    If stageCanUpdate Then
                        ' Polls once per second while a lock exists. A lock last written more than
                        ' 120 minutes ago is deleted, e.g. one written 130 minutes ago is removed
                        ' on the first pass and the loop exits; a fresh lock can block this call
                        ' for about two hours unless its write time keeps moving.
                        While File.Exists(lockFilePath)
                            Threading.Thread.Sleep(1000)
                            If Now.Subtract(File.GetLastWriteTime(lockFilePath)).TotalMinutes > 120 Then File.Delete(lockFilePath)
                        End While
                    End If

                    If File.Exists(stageFilePath) Then
                        ' File.Copy does not overwrite, so an existing destination file makes the
                        ' copy throw and the call return False.
                        File.Copy(stageFilePath, SystemTasks.ExpandEvvaLinPath(destFilePath)) ' Copied through the UNC, local to the local
                        result = True
                    Else
                        ' With leaveFileOnStage False no lock is written, so other callers do not
                        ' wait for this file.
                        If (leaveFileOnStage) Then
                            WriteLockFile(lockFilePath, scriptFileName)
                        End If

                        result = False
                    End If
                End Using
            Catch eNetDrvIO As System.ComponentModel.Win32Exception
                NetLogon.UndoImpersonation(impersonationContext)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(194679) & eNetDrvIO.Message)
                result = False
            Catch e As Exception
                NetLogon.UndoImpersonation(impersonationContext)
                FlushMessages()
                Diagnostics2.TraceLog.WriteTraceException(e, StringTable.GetString(194568), scriptFileName, destFilePath, leaveFileOnStage, stageCanUpdate)
                ' Command() is the Visual Basic Interaction.Command, so the process command-line
                ' arguments are appended to the error line.
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(194699) + Command())
                result = False
            Finally
                NetLogon.UndoImpersonation(impersonationContext)
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Copies sourceFilePath into the stage under the name from GetStageFileName, replacing any
    ''' older copy, then removes the lock so callers waiting in TryRetrieveFile continue. The lock
    ''' is removed even when the source is missing or the copy fails; those waiters then find no
    ''' file and return False.
    ''' </summary>
    Public Sub PublishFile(ByVal scriptFileName As String, ByVal sourceFilePath As String, Optional ByVal deletePrevious As Boolean = False)
        Dim result As Boolean = IsShareReady

        If result Then
            Dim filePath As String = GetStageFileName(scriptFileName, sourceFilePath)
            Dim stageFilePath As String = Path.Combine(SystemTasks.ExpandEvvaLinPath(CachePath), filePath)
            Dim lockFilePath As String = String.Format(StringTable.GetString(194681), stageFilePath)
            Dim sourcePath As String = SystemTasks.ExpandEvvaLinPath(sourceFilePath)
            Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing

            Try
                If IsImpersonated Then
                    Dim impersonationDomain As String = ShareUser
                    ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)
                End If

                Using StageConnection As NetworkConnection = OpenShareConnection()
                    If System.IO.File.Exists(sourcePath) Then
                        ' The old staged copy is deleted first because File.Copy below does not
                        ' overwrite.
                        If System.IO.File.Exists(stageFilePath) Then File.Delete(stageFilePath)
                        ' Copy failures are swallowed without logging; the lock is still removed
                        ' on the next line.
                        Try
                            File.Copy(sourcePath, stageFilePath)
                        Catch
                        End Try
                    End If
                    If System.IO.File.Exists(lockFilePath) Then File.Delete(lockFilePath)
                End Using
            Catch enetDriveIO As System.ComponentModel.Win32Exception
                NetLogon.UndoImpersonation(impersonationContext)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(194740) & enetDriveIO.Message)
            Catch ex As Exception
                NetLogon.UndoImpersonation(impersonationContext)
                Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(194901), scriptFileName, sourceFilePath)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(194820) & scriptFileName & StringTable.GetString(40955) & sourceFilePath & StringTable.GetString(40955) & filePath & StringTable.GetString(194859) & ex.Message)
            Finally
                NetLogon.UndoImpersonation(impersonationContext)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes a marker beside the staged file, named with the stage name plus entry 194854 and
    ''' containing scriptFileName. Because it goes through WriteLockFile, the marker is listed in
    ''' FilesToDelete and CleanupFiles removes it unless DeleteCachedFile does so first; an existing
    ''' marker is left unchanged.
    ''' </summary>
    Public Sub CreateMarkerFile(ByVal scriptFileName As String, ByVal destFilePath As String)
        Dim result As Boolean = IsShareReady

        If result Then
            Dim filePath As String = GetStageFileName(scriptFileName, destFilePath)
            Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing

            Try
                If IsImpersonated Then
                    Dim impersonationDomain As String = ShareUser
                    ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)
                End If

                Using StageConnection As NetworkConnection = OpenShareConnection()
                    WriteLockFile(Path.Combine(SystemTasks.ExpandEvvaLinPath(CachePath), filePath & StringTable.GetString(194854)), scriptFileName)
                End Using

                ' There is no Finally here, so this line reverts impersonation on the normal path;
                ' the handlers revert it on errors. Messages queued by WriteLockFile are logged
                ' right after.
                NetLogon.UndoImpersonation(impersonationContext)

                FlushMessages()
            Catch eNetDrvIO As System.ComponentModel.Win32Exception
                NetLogon.UndoImpersonation(impersonationContext)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(195033) & eNetDrvIO.Message)
            Catch ex As Exception
                NetLogon.UndoImpersonation(impersonationContext)
                FlushMessages()
                Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(195070), scriptFileName, destFilePath)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(194985) & scriptFileName & StringTable.GetString(40955) & destFilePath & StringTable.GetString(40955) & filePath & StringTable.GetString(40955) & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removes the marker that CreateMarkerFile wrote for the same script and destination
    ''' extension, and drops it from FilesToDelete so CleanupFiles does not try again. Only the
    ''' marker path is deleted; the staged file from PublishFile stays.
    ''' </summary>
    Public Sub DeleteCachedFile(ByVal scriptFileName As String, ByVal destFilePath As String, Optional ByVal stageCanUpdate As Boolean = False)
        Dim result As Boolean = IsShareReady

        If result Then
            Dim filePath As String = GetStageFileName(scriptFileName, destFilePath)
            Dim stageFilePath As String = Path.Combine(SystemTasks.ExpandEvvaLinPath(CachePath), filePath & StringTable.GetString(194854))
            Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing

            Try
                If IsImpersonated Then
                    Dim impersonationDomain As String = ShareUser
                    ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)
                End If
                ' The list is updated before the connection opens, so the entry is dropped even if
                ' the delete below fails.
                If FilesToDelete.Contains(stageFilePath) Then FilesToDelete.Remove(stageFilePath)
                Using StageConnection As NetworkConnection = OpenShareConnection()
                    If File.Exists(stageFilePath) Then
                        File.Delete(stageFilePath)
                    End If
                End Using
            Catch eNetDrvIO As System.ComponentModel.Win32Exception
                NetLogon.UndoImpersonation(impersonationContext)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(195145) & eNetDrvIO.Message)
            Catch ex As Exception
                NetLogon.UndoImpersonation(impersonationContext)
                Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(195180), scriptFileName, destFilePath)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(195293) & scriptFileName & StringTable.GetString(40955) & destFilePath & StringTable.GetString(40955) & filePath & StringTable.GetString(194859) & ex.Message)
            Finally
                NetLogon.UndoImpersonation(impersonationContext)
            End Try
        End If
    End Sub
#End Region

#Region " Patching "
    ''' <summary>
    ''' Gets a patch from the local stage.
    ''' </summary>
    ''' <param name="stageDirectoryName">Name of the directory containing the scripts.</param>
    ''' <param name="iUpdate">IUpdate object corresponding to the patch.  This object can be manipulated and passed back from the script, if required.</param>
    ''' <param name="leaveFileOnStage">if set to <c>true</c> [leave file on stage].</param>
    ''' <param name="stageCanUpdate">if set to <c>true</c> [stage can update].</param>
    Public Function TryCacheUpdate(ByVal stageDirectoryName As String, ByRef iUpdate As WUApiLib.IUpdate2, Optional ByVal leaveFileOnStage As Boolean = True, Optional ByVal stageCanUpdate As Boolean = True) As Boolean
        ' Unlike the gated file methods above, this does not check IsShareReady before working
        ' with CachePath.
        AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(195270) & stageDirectoryName & StringTable.GetString(40955) & CType(leaveFileOnStage, String) & StringTable.GetString(40955) & CType(stageCanUpdate, String))
        Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
        ' Three locations are used: the staged directory on the share, its lock file, and a local
        ' working directory under setting 6 formatted through entry 53653.
        Dim stagingDirectoryPath As String = Path.Combine(SystemTasks.ExpandEvvaLinPath(CachePath), stageDirectoryName)
        Dim lockFilePath As String = String.Format(StringTable.GetString(194681), stagingDirectoryPath)
        Dim cacheDirectoryPath As String = SystemTasks.ExpandEvvaLinPath(String.Format(StringTable.GetString(53653), Settings.SystemSettings(6), stageDirectoryName))
        Try
            If IsImpersonated Then
                Dim impersonationDomain As [String] = ShareUser
                ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)
            End If
            Using StageConnection As NetworkConnection = OpenShareConnection()
                If stageCanUpdate Then
                    ' Same lock wait as TryRetrieveFile: one-second polls, with locks older than
                    ' 120 minutes deleted.
                    While File.Exists(lockFilePath)
                        Threading.Thread.Sleep(1000)
                        If Now.Subtract(File.GetLastWriteTime(lockFilePath)).TotalMinutes > 120 Then File.Delete(lockFilePath)
                    End While
                End If

                ' When the staging directory exists, a clean local copy is built, every file in it
                ' is handed to the update, and the copy is deleted. Only top-level files count for
                ' the emptiness test, so a directory whose files all sit in subfolders returns
                ' False.
                If Directory.Exists(stagingDirectoryPath) Then
                    If Directory.GetFiles(stagingDirectoryPath).Length > 0 Then
                        Try
                            If Directory.Exists(cacheDirectoryPath) Then
                                Directory.Delete(cacheDirectoryPath, True)
                            End If
                            ' The local directory is deleted and recreated first because
                            ' CopyDirectory uses non-overwriting copies.
                            Directory.CreateDirectory(cacheDirectoryPath)
                            CopyDirectory(stagingDirectoryPath, cacheDirectoryPath, True)
                            Dim stringcoll As New WUApiLib.StringCollection()
                            ' CopyToCache receives the full paths of files at every depth,
                            ' collected from the local copy rather than from the share.
                            CollectFiles(cacheDirectoryPath, stringcoll, True)
                            iUpdate.CopyToCache(stringcoll)

                            If Directory.Exists(cacheDirectoryPath) Then
                                Directory.Delete(cacheDirectoryPath, True)
                            End If

                            ' The result is the update's own IsDownloaded after the copy; Finally
                            ' still reverts impersonation and flushes messages after these
                            ' Returns.
                            If iUpdate.IsDownloaded Then
                                Return True
                            Else
                                Return False
                            End If
                        Catch ex As Exception
                            NetLogon.UndoImpersonation(impersonationContext)
                            FlushMessages()
                            Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(195297), stageDirectoryName, leaveFileOnStage, stageCanUpdate)
                            ' Errors whose message contains entry 195438 get extra text appended;
                            ' every error here is also passed to LogException.
                            If ex.Message.Contains(StringTable.GetString(195438)) Then
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(195353) & ex.Message & StringTable.GetString(195388))
                            Else
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(195353) & ex.Message)
                            End If
                            AgentMaintenance.LogException(StringTable.GetString(195548), ex)
                            Return False
                        End Try
                    Else
                        Return False
                    End If
                Else
                    ' Staging directory missing: with leaveFileOnStage, a lock holding the update
                    ' title is written, so later callers with stageCanUpdate wait.
                    ' ExportUpdateFiles only fills the directory when this lock exists, and
                    ' deletes it afterwards.
                    QueueMessage(StringTable.GetString(195581))
                    If (leaveFileOnStage) Then WriteLockFile(lockFilePath, iUpdate.Title)
                    Return False
                End If
            End Using
        Catch ex As Exception
            NetLogon.UndoImpersonation(impersonationContext)
            FlushMessages()
            Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(195456), stageDirectoryName, leaveFileOnStage, stageCanUpdate)
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(195610) & ex.Message)
            AgentMaintenance.LogException(StringTable.GetString(195641), ex)
            Return False
        Finally
            NetLogon.UndoImpersonation(impersonationContext)
            FlushMessages()
        End Try
    End Function

    ''' <summary>
    ''' Puts a patch onto the local stage.
    ''' </summary>
    ''' <param name="scriptFileName">Name of the script file.</param>
    ''' <param name="iUpdate">IUpdate object corresponding to the patch.</param>
    Public Sub ExportUpdateFiles(ByVal scriptFileName As String, ByRef iUpdate As WUApiLib.IUpdate2)
        ' Publishes a downloaded update's files to the staging directory named by scriptFileName.
        ' The work runs only if the update reports IsDownloaded and a lock for that directory
        ' exists, such as the one TryCacheUpdate leaves; the lock is then deleted whether the
        ' export succeeded or not.
        Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
        Dim stagingDirectoryPath As String = System.IO.Path.Combine(SystemTasks.ExpandEvvaLinPath(CachePath), scriptFileName)
        Dim lockFilePath As String = String.Format(StringTable.GetString(194681), stagingDirectoryPath)
        Dim cacheDirectoryPath As String = SystemTasks.ExpandEvvaLinPath(CStr(Settings.SystemSettings(6)) & StringTable.GetString(37746) & scriptFileName)
        Try
            ' Here the connection opens before impersonation, the reverse of the other methods.
            Using StageConnection As NetworkConnection = OpenShareConnection()
                Try
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(195789) & scriptFileName & StringTable.GetString(195829))
                    AgentMaintenance.AppendRotatingLog(StringTable.GetString(195789) & scriptFileName & StringTable.GetString(195829))

                    If IsImpersonated Then
                        Dim impersonationDomain As [String] = ShareUser
                        ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)
                    End If

                    Dim isDownloaded As Boolean = iUpdate.IsDownloaded
                    Dim lockExists As Boolean = File.Exists(lockFilePath)
                    Try
                        If isDownloaded AndAlso lockExists Then
                            If Directory.Exists(cacheDirectoryPath) Then
                                Directory.Delete(cacheDirectoryPath, True)
                            End If
                            Directory.CreateDirectory(cacheDirectoryPath)
                            ' The update's cached files are first exported into a fresh local
                            ' directory under setting 6.
                            iUpdate.CopyFromCache(cacheDirectoryPath, False)
                            If iUpdate.DownloadContents.Count > 0 Then
                                '' Get downloaded file name from URL
                                Dim dlFile As String = Path.GetFileNameWithoutExtension(iUpdate.DownloadContents(0).DownloadUrl)
                                ' When the name contains entry 48150 it is cut at the first
                                ' underscore, e.g. abc_def keeps abc; the URL's extension is added
                                ' back in the check below.
                                If dlFile.Contains(StringTable.GetString(48150)) Then
                                    dlFile = dlFile.Substring(0, dlFile.IndexOf("_"c))
                                End If

                                ' Only the first download content is considered; it is fetched
                                ' into the local directory when the export did not already produce
                                ' a file of that name.
                                If Not File.Exists(SystemTasks.ExpandEvvaLinPath(CStr(Settings.SystemSettings(6)) & StringTable.GetString(37746) & scriptFileName) & StringTable.GetString(37746) & dlFile & Path.GetExtension(iUpdate.DownloadContents(0).DownloadUrl)) Then
                                    CommandBuilder.DownloadFile(iUpdate.DownloadContents(0).DownloadUrl, Path.Combine(cacheDirectoryPath, dlFile & Path.GetExtension(iUpdate.DownloadContents(0).DownloadUrl)), True, True)
                                End If
                            End If
                            ' The staged directory is replaced as a whole: deleted, recreated and
                            ' refilled from the local copy, which is then removed.
                            If Directory.Exists(stagingDirectoryPath) Then
                                Directory.Delete(stagingDirectoryPath, True)
                            End If
                            Directory.CreateDirectory(stagingDirectoryPath)
                            CopyDirectory(cacheDirectoryPath, stagingDirectoryPath, True)
                            If Directory.Exists(cacheDirectoryPath) Then
                                Directory.Delete(cacheDirectoryPath, True)
                            End If
                        Else
                            ' Missing preconditions are only queued as messages; nothing is
                            ' thrown.
                            If Not isDownloaded Then QueueMessage(StringTable.GetString(195811))

                            If Not lockExists Then QueueMessage(StringTable.GetString(195921))
                        End If
                    Catch ex As Exception
                        ' On failure any partly written staging directory is removed, so
                        ' TryCacheUpdate does not find an incomplete set and takes its
                        ' missing-directory path instead.
                        If Directory.Exists(stagingDirectoryPath) Then
                            Directory.Delete(stagingDirectoryPath, True)
                        End If
                        Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(195840), scriptFileName)
                        If ex.Message.Contains(StringTable.GetString(195438)) Then
                            QueueMessage(StringTable.GetString(196088) & ex.Message & StringTable.GetString(195388))
                        Else
                            QueueMessage(StringTable.GetString(196088) & ex.Message)
                        End If
                    End Try

                    ' Removing the lock releases callers waiting in TryCacheUpdate, whether the
                    ' export succeeded or not.
                    If File.Exists(lockFilePath) Then
                        File.Delete(lockFilePath)
                    End If
                Catch ex As Exception
                    NetLogon.UndoImpersonation(impersonationContext)
                    FlushMessages()
                    Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(195998), scriptFileName)
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(196006) & ex.Message)
                    AgentMaintenance.LogException(StringTable.GetString(196167), ex)
                Finally
                    NetLogon.UndoImpersonation(impersonationContext)
                    FlushMessages()
                End Try

                ' The method returns nothing, so the final log line, which reports whether the
                ' staging directory exists after the attempt, is the only record of the outcome.
                If Not Directory.Exists(stagingDirectoryPath) Then
                    Diagnostics2.TraceLog.WriteTrace(StringTable.GetString(196199), scriptFileName, SystemTasks.ExpandEvvaLinPath(CachePath))
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(196145) & scriptFileName & StringTable.GetString(196308) & SystemTasks.ExpandEvvaLinPath(CachePath))
                Else
                    Diagnostics2.TraceLog.WriteTrace(StringTable.GetString(196336), scriptFileName, SystemTasks.ExpandEvvaLinPath(CachePath))
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(196145) & scriptFileName & StringTable.GetString(196238) & SystemTasks.ExpandEvvaLinPath(CachePath))
                End If
            End Using
        Catch eNetDrvIO As System.ComponentModel.Win32Exception
            NetLogon.UndoImpersonation(impersonationContext)
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(196278) & eNetDrvIO.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Recursively copies files and subdirectories from sourcePath into destPath, creating destPath
    ''' if needed. Copies do not overwrite, so an existing target file throws; the exception is
    ''' caught at that level, skipping that directory's remaining files and subfolders while the
    ''' parent's other subfolders continue. Failures are only logged, not reported to callers.
    ''' </summary>
    Private Sub CopyDirectory(ByVal sourcePath As String, ByVal destPath As String, Optional ByVal isRecurse As Boolean = False)
        Try
            ' Each recursion level opens its own connection, nested inside the caller's.
            Using StageConnection As NetworkConnection = OpenShareConnection()
                If Not Directory.Exists(destPath) Then
                    Directory.CreateDirectory(destPath)
                End If
                For Each sourceFilePath As String In Directory.GetFiles(sourcePath)
                    ' Target names are built by concatenating destPath, entry 37746 and the leaf
                    ' name, not with Path.Combine.
                    File.Copy(sourceFilePath, destPath & StringTable.GetString(37746) & Path.GetFileName(sourceFilePath))
                Next
                For Each sourceDirPath As String In Directory.GetDirectories(sourcePath)
                    CopyDirectory(sourceDirPath, destPath & StringTable.GetString(37746) & Path.GetFileName(sourceDirPath), True)
                Next
            End Using
        Catch enetDriveIO As System.ComponentModel.Win32Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(196425) & enetDriveIO.Message)
        Catch ex As Exception
            Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(196458), sourcePath, destPath)
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(196393) & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the full path of every file under sourcePath to OutResult, depth first, with a
    ''' directory's files before those of its subdirectories. An error is logged or queued and ends
    ''' only that level, so OutResult can be partial.
    ''' </summary>
    Private Sub CollectFiles(ByVal sourcePath As String, ByRef OutResult As WUApiLib.StringCollection, Optional ByVal isRecurse As Boolean = False)
        Try
            Dim fles As String() = Directory.GetFiles(sourcePath)
            For Each fle As String In fles
                OutResult.Add(fle)
            Next
            Dim sdfles As String() = Directory.GetDirectories(sourcePath)
            For Each sfle As String In sdfles
                CollectFiles(sfle, OutResult, True)
            Next
        Catch enetDriveIO As System.ComponentModel.Win32Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(196565) & enetDriveIO.Message)
        Catch ex As Exception
            Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(196587), sourcePath)
            QueueMessage(StringTable.GetString(196532) & ex.Message)
        End Try
    End Sub
#End Region

#Region " Misc "
    ''' <summary>
    ''' Deletes the stage file named scriptFileName plus entry 194854, using the name as given
    ''' rather than through GetStageFileName, and drops it from FilesToDelete. It does nothing
    ''' unless the stage is ready and setting 7 is true.
    ''' </summary>
    Public Sub RemoveFileEntry(ByVal scriptFileName As String)
        AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(192598))
        If IsShareReady Then
            Dim filePath As String = scriptFileName & StringTable.GetString(194854)
            Dim stageFilePath As String = Path.Combine(SystemTasks.ExpandEvvaLinPath(CachePath), filePath)

            Try
                ' Returning here, inside Try, skips impersonation entirely.
                If Not CBool(Settings.SystemSettings(7)) Then Return

                Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
                Try
                    If IsImpersonated Then
                        Dim impersonationDomain As [String] = ShareUser
                        ImpersonationHelper.TryImpersonateUser(impersonationDomain, SharePassword, impersonationContext, Nothing)
                    End If

                    If FilesToDelete.Contains(stageFilePath) Then FilesToDelete.Remove(stageFilePath)
                    Using StageConnection As NetworkConnection = OpenShareConnection()
                        If File.Exists(stageFilePath) Then
                            File.Delete(stageFilePath)
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(192634) & SystemTasks.ExpandEvvaLinPath(CachePath) & scriptFileName & StringTable.GetString(194854))
                        End If
                    End Using
                Catch enetDriveIO As System.ComponentModel.Win32Exception
                    NetLogon.UndoImpersonation(impersonationContext)
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(192542) & enetDriveIO.Message)
                Catch ex As Exception
                    NetLogon.UndoImpersonation(impersonationContext)
                    Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(192573), scriptFileName)
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(192745) & ex.Message)
                Finally
                    NetLogon.UndoImpersonation(impersonationContext)
                End Try
            Catch ex As Exception
                Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(192651), scriptFileName)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(192745) & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates a lock or marker file containing scriptFileName and registers its path for
    ''' CleanupFiles. The path is registered before the write, even if the write then fails. An
    ''' existing file is neither overwritten nor touched, so its write time, which the 120-minute
    ''' staleness check reads, stays as it was.
    ''' </summary>
    Private Sub WriteLockFile(ByVal lockFilePath As String, ByVal scriptFileName As String)
        Try
            '' Add to list so we can delete it later
            If Not FilesToDelete.Contains(lockFilePath) Then
                FilesToDelete.Add(lockFilePath)
            End If
            If File.Exists(lockFilePath) Then
                '' File already there, don't overwrite
                Return
            End If

            ' False means create or truncate; this is only reached when the file did not exist.
            Using writeLockFile As New StreamWriter(lockFilePath, False)
                writeLockFile.Write(scriptFileName)
            End Using
        Catch ex As Exception
            Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(192850), lockFilePath)
            QueueMessage(StringTable.GetString(192787) & ex.Message)
        Finally
            ' Finally queues a message stating whether the file now exists, including after the
            ' early return for an existing file; nothing reaches the log until FlushMessages.
            If File.Exists(lockFilePath) Then
                QueueMessage(StringTable.GetString(192830) & lockFilePath & StringTable.GetString(192985))
            Else
                QueueMessage(StringTable.GetString(192983) & lockFilePath & StringTable.GetString(193009))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Derives the stage file name: the script name without directory or extension, lower-cased and
    ''' filtered by string-table patterns, clipped to its last 74 characters, trimmed of leading and
    ''' trailing hyphens and dots, then given the extension of outputFilePath. On an error the
    ''' partly transformed name is returned.
    ''' </summary>
    Private Function GetStageFileName(ByVal scriptName As String, ByVal outputFilePath As String) As String
        ' Trim runs before GetFileNameWithoutExtension, so surrounding spaces do not reach the
        ' name logic.
        Dim filePath As String = Path.GetFileNameWithoutExtension(scriptName.Trim())
        Try
            '===========================
            '= RFC1738 Legal Character Filenames  = 
            '===========================
            'Alphanumerics     [0-9a-zA-Z]
            'The special characters $-_.+!*'()
            'Reserved characters used for their reserved purposes may be used unencoded within a URL: /;:@&=
            'All other characters need to be encoded
            'Let's remove all characters and then only re-introduce ones that are allowed by both standards

            filePath = filePath.Replace(StringTable.GetString(40955), StringTable.GetString(48089)).ToLower()

            'Collapse multiple - into one
            If filePath.IndexOf(StringTable.GetString(192995)) > 1 Then
                ' The loop repeats until IndexOf finds no occurrence, because one Replace pass can
                ' leave new ones; it only runs when the first occurrence lies beyond index 1.
                While filePath.IndexOf(StringTable.GetString(192995)) > -1
                    filePath = filePath.Replace(StringTable.GetString(192995), StringTable.GetString(48089))
                End While
            End If

            'RFCless - conforming
            filePath = System.Text.RegularExpressions.Regex.Replace(filePath, StringTable.GetString(192998), "")

            'Clip big files - total length can not be greater than 75 characters with the extension
            If filePath.Length > 75 Then
                ' Keeps the last 74 characters, e.g. a 100-character name loses its first 26.
                filePath = filePath.Substring(filePath.Length - 74)
            End If

            Dim charsToTrim() As Char = {"-", "."}

            ' Trimming after clipping removes a hyphen or dot that the cut may have left at the
            ' front.
            filePath = filePath.Trim(charsToTrim)

            ' The extension comes from outputFilePath, not the script name, so one script can map
            ' to different stage files for different output types.
            filePath &= Path.GetExtension(outputFilePath)
        Catch ex As Exception
            Diagnostics2.TraceLog.WriteTraceException(ex, StringTable.GetString(192925), scriptName, outputFilePath)
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, StringTable.GetString(193101) & ex.Message)
        End Try

        Return filePath
    End Function

    ''' <summary>
    ''' Buffers one log line; it appears only when FlushMessages next runs.
    ''' </summary>
    Private Sub QueueMessage(ByVal MessageString As String)
        SyncLock MessageQueue
            MessageQueue.Enqueue(MessageString)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a NetworkConnection only when the path is UNC and CachePath, ShareUser and
    ''' SharePassword are all non-empty; otherwise it returns Nothing, and a Using block over
    ''' Nothing disposes nothing. The declared type is Object, so each Using relies on implicit
    ''' conversion to NetworkConnection.
    ''' </summary>
    Private Function OpenShareConnection() As Object
        If IsUncPath Then
            If String.IsNullOrEmpty(CachePath) Then
                Return Nothing
            ElseIf String.IsNullOrEmpty(ShareUser) Then
                Return Nothing
            ElseIf String.IsNullOrEmpty(SharePassword) Then
                Return Nothing
            Else
                Return New NetworkConnection(CachePath, New System.Net.NetworkCredential(ShareUser, SharePassword))
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Drains the queue in arrival order into the traced log at the significant-activity level. The
    ''' lock is held for the whole drain, so lines queued meanwhile wait until it ends.
    ''' </summary>
    Private Sub FlushMessages()
        SyncLock MessageQueue
            While MessageQueue.Count > 0
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, MessageQueue.Dequeue())
            End While
        End SyncLock
    End Sub
#End Region

End Module
