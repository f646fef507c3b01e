' Maintains a shared file cache for downloaded files and Windows updates, reached either as a
' local folder (optionally under impersonated credentials) or as a UNC share opened through a
' NetworkConnection. InitCache must run first: it reads the cache location and credentials from
' SystemSettings, sets the module-level Caching* globals that every other method reads, and
' switches CachingEnabled on only when the cache folder exists or could be created. Coordination
' between agents uses lock files named after the cached item plus ".cache": a reader that finds no
' cached copy creates the lock, downloads the item itself, then stores it with LoadCacheFile or
' LoadUpdatesToCache, which also remove the lock. Other readers poll while a lock exists and treat
' a lock more than 120 minutes old as abandoned. Lock files created by this process are recorded
' in CacheLocks so that CloseCache can delete any that remain.
Option Strict Off
Option Explicit On
Imports LTShared.dbQueue
Imports QUALAVEX.SharedMain
Imports QUALAVEX.SharedModCompatiblity
Imports QUALAVEX.SharedSystemCmds
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports System.Threading
Imports LTShared
Imports WUApiLib
Namespace QUALAVEX
Module modCache
    ''' <summary>
    ''' Messages queued by addLog are only written to the agent log when printLogs drains this
    ''' queue, so anything queued stays invisible until a later printLogs call.
    ''' </summary>
    Dim logQueue As New Queue(Of String)

    ''' <summary>
    ''' True when the configured cache path starts with "\\"; every file operation then wraps its
    ''' work in a NetworkConnection built from the caching credentials.
    ''' </summary>
    Public NetworkCache As Boolean = False
    ''' <summary>
    ''' Every public entry point returns at once while this is False, so the cache is inert until
    ''' InitCache succeeds, and CloseCache always leaves it False.
    ''' </summary>
    Public CachingEnabled As Boolean
    Public CachingDomain As String

    Public CachingUsername As String
    Public CachingPassword As String
    Public CachingPath As String
    Public CachingDrive As String
    ''' <summary>
    ''' Full paths of the lock files this process created through CreateLockFile; the unlock methods
    ''' remove entries, and CloseCache deletes those still present on disk.
    ''' </summary>
    Public CacheLocks As ArrayList
    ''' <summary>
    ''' Set only in the local-path branch of InitCache, from the result of Elevate; when True, each
    ''' cache operation impersonates the caching user again before touching files.
    ''' </summary>
    Public CachingImpersonate As Boolean

    ''' <summary>
    ''' Builds the cache configuration from SystemSettings and verifies that the folder exists,
    ''' creating it when needed, before enabling the cache. Calling it again releases the previous
    ''' cache first.
    ''' </summary>
    Public Sub InitCache()
        Try
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Initializing Cache")
            ' Exits without touching any state on non-NT systems; otherwise CloseCache runs before
            ' the globals are reset because it still needs the old credentials, path and
            ' CacheLocks to reach and delete the previous location's lock files.
            If CompatOS(modEnums.Compatiblity.WinNT) = False Then Exit Sub

            'Call closecache which will reset globals and clean up access to previous cache location
            CloseCache()

            'Reset globals
            CachingUsername = String.Empty
            CachingPassword = String.Empty
            CachingDomain = String.Empty
            CachingEnabled = False
            CachingImpersonate = False
            CachingPath = String.Empty
            CachingDrive = String.Empty
            ' Starts a fresh lock list; CloseCache has already tried to delete everything listed
            ' in the old one.
            CacheLocks = New ArrayList

            ' Drops everything from the last "|" onward and writes the shortened value back into
            ' SystemSettings(5), e.g. "C:\Cache|x" becomes "C:\Cache"; a value with several pipes
            ' keeps everything before the last one.
            If (SystemSettings(5).ToString.Contains("|")) Then SystemSettings(5) = SystemSettings(5).ToString.Remove(SystemSettings(5).ToString.LastIndexOf("|"))

            'Check if the cache is on a network drive or within a network share without UNC path mapped locally
            NetworkCache = SystemSettings(5).ToString.StartsWith("\\")

            ' Reason text for the "not Enabled" log entry at the end; it stays empty when a branch
            ' disables caching without setting it.
            Dim errorFailed As String = ""

            ' check that Cache credentials have been set
            If Not String.IsNullOrEmpty(SystemSettings(61).ToString.Trim()) AndAlso Not String.IsNullOrEmpty(SystemSettings(62).ToString()) Then

                ' Cache credentials have been set
                CachingUsername = SystemSettings(61).ToString().Trim()
                ' Both username and password must be non-empty for this branch; the username is
                ' tested after trimming, the password before, and both are stored trimmed.
                CachingPassword = SystemSettings(62).ToString().Trim()

                ' if not network, impersonate user to authenticated cache area unless it is local
                If Not NetworkCache Then
                    ' Local path with credentials: creation and existence checks run as the
                    ' caching user, so the result reflects that user's NTFS rights rather than the
                    ' service account's.
                    Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing

                    Try
                        'impersonate credentials to load from or save to secure cache
                        CachingImpersonate = Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)

                        'Force create new cache area if none exists
                        If Not Directory.Exists(ExpandEnvironment(SystemSettings(5))) Then
                            Directory.CreateDirectory(ExpandEnvironment(SystemSettings(5)))
                        End If

                        'verify that Cache location exists
                        If Directory.Exists(ExpandEnvironment(SystemSettings(5))) Then
                            ' Trailing backslashes are trimmed so later Path.Combine and "\"
                            ' concatenations produce a single separator.
                            CachingPath = ExpandEnvironment(SystemSettings(5)).TrimEnd("\"c)
                            CachingEnabled = True
                        Else
                            errorFailed = "Unable to Create Cache Directory using impersonation. Validate impersonated user can modify directories."
                            CachingEnabled = False
                        End If
                    Catch ex As Exception
                        ' Any failure while impersonating disables caching and clears
                        ' CachingImpersonate, so later calls neither use the cache nor try to
                        ' elevate.
                        errorFailed = $" Cache initialization using impersonation failed - error message: {ex.Message}"
                        CachingEnabled = False
                        CachingImpersonate = False
                    Finally
                        ' Impersonation lasts only for this check; later operations call Elevate
                        ' again themselves whenever CachingImpersonate is True.
                        UndoImpersonation(impersonationContext)
                    End Try
                Else
                    'Verify the Network Cache
                    If NetworkCache Then
                        ' UNC path with credentials: percent-escapes are decoded (e.g. "%20"
                        ' becomes a space), and unlike the local branches the path is not
                        ' environment-expanded.
                        CachingPath = Uri.UnescapeDataString(SystemSettings(5).ToString()).TrimEnd("\"c)
                        CachingEnabled = True

                        ' The share connection only lives for this Using block; it exists so that
                        ' CreateDirectory and Directory.Exists can authenticate with the caching
                        ' credentials.
                        Using remoteCache As New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword))
                            If CachingEnabled AndAlso Not Directory.Exists(CachingPath) Then
                                Directory.CreateDirectory(CachingPath)
                            End If

                            If Not Directory.Exists(CachingPath) Then
                                CachingEnabled = False
                            End If
                        End Using
                    Else
                        errorFailed = $" Error mapping to the cache drive using the caching path: {CachingPath}"
                    End If
                End If
            Else
                ' no impersonated user
                ' setup local or uri decoded path
                CachingPath = ExpandEnvironment(Uri.UnescapeDataString(SystemSettings(5).ToString()).TrimEnd(Chr(92)))
                CachingEnabled = True

                ' No credentials: the path is decoded, then environment-expanded. A UNC path still
                ' opens a NetworkConnection, with the empty username and password set above; for a
                ' local path the Using receives Nothing, which VB accepts without disposing
                ' anything.
                Using remoteCache As NetworkConnection = If(NetworkCache, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                    If CachingEnabled AndAlso Not Directory.Exists(CachingPath) Then
                        Directory.CreateDirectory(CachingPath)
                    End If

                    If Not Directory.Exists(CachingPath) Then
                        CachingEnabled = False
                    End If
                End Using
            End If

            ' The enabled line logs the flag, the impersonation flag and the final path in that
            ' order.
            If CachingEnabled Then
                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, String.Format("Cache is Enabled: {0}   {1}   {2}", CachingEnabled, CachingImpersonate, CachingPath))
            Else
                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, String.Format("Cache is not Enabled: {0}", errorFailed))
            End If
        Catch ex As Win32Exception
            ' Unlike the general handler below, this one leaves CachingEnabled as it was when the
            ' exception was raised.
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Init Cache - NetworkError: " & ex.Message)
        Catch e As Exception
            traceSvc.WriteTraceException(e, "General error in modCache - InitCache")
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Caching Error, Init Cache :" & e.Message)
            CachingEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Releases the current cache: deletes every still-existing lock file this process recorded,
    ''' optionally unmaps a drive, and always ends with CachingEnabled False. InitCache depends on
    ''' it running while the old globals are still set.
    ''' </summary>
    Public Sub CloseCache()
        Try
            Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
            ' Impersonation here means that deleting the lock files succeeds on NTFS locations
            ' where only the caching user has rights to them.
            Try
                'impersonate to the cache credentials (also secures the locks against other users that have NTFS cache locations.)
                If CachingImpersonate Then Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)

                ' When NetworkCache is False the If expression yields Nothing, so no connection is
                ' opened; the same pattern recurs in every method below.
                Using remoteCache As NetworkConnection = If(NetworkCache, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                    'Only try to unlock the files that were locked with the caching credentials
                    If CacheLocks IsNot Nothing Then
                        ' Each deletion has its own empty Catch, so one undeletable lock does not
                        ' stop the others from being removed; the list itself is not cleared here.
                        For Each CacheLock As String In CacheLocks
                            Try
                                If File.Exists(CacheLock) Then
                                    File.Delete(CacheLock)
                                End If
                            Catch
                            End Try
                        Next
                    End If
                End Using
            Catch ex As Win32Exception
                UndoImpersonation(impersonationContext)
                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Close Cache - NetworkError: " & ex.Message)
            Catch e As Exception
                UndoImpersonation(impersonationContext)
                traceSvc.WriteTraceException(e, "Error closing cache in modCache - ClostCache")
                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Close Cache - Error A: " & e.Message)
            Finally
                UndoImpersonation(impersonationContext)
            End Try
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modCache - CloseCache")
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Close Cache - Error B: " & ex.Message)
        End Try

        ' Builds a "key:value" string for RegRead: the key path uses the service name without its
        ' first two characters, and the value name is CacheDrive.
        Dim cacheDrive As String = "HKLM\Software\" & mainRegkey & "\" & LTServiceName.Substring(2) & ":CacheDrive"

        Dim dwType As Integer = 0
        ' The drive is unmapped only when the registry value is exactly two characters long, and
        ' CachingDrive is cleared only if UnMapDrive reports success.
        If RegRead(cacheDrive, dwType).Length = 2 AndAlso UnMapDrive(CachingDrive) Then
            CachingDrive = ""
        End If

        ' Runs even when everything above failed, so the cache always ends up disabled after this
        ' call.
        CachingEnabled = False
    End Sub

    ''' <summary>
    ''' Copies a cached copy of RemoteFile to LocalFile and returns True on a hit. On a miss, with
    ''' AutoLockCacheFile set, it takes the lock, and the caller is expected to download the file
    ''' and then call LoadCacheFile, which stores it and releases the lock. Any error returns False.
    ''' </summary>
    Public Function GetFileFromCache(ByVal RemoteFile As String, ByVal LocalFile As String, Optional ByVal AutoLockCacheFile As Boolean = True, Optional ByVal WaitOnDownload As Boolean = True, Optional ByVal NetworkConnectionOpen As Boolean = False) As Boolean
        If CachingEnabled = False Then Return False

        ' Cache and lock names come from GetCacheFilename, e.g. a RemoteFile "My Driver  v2.1.exe"
        ' with a LocalFile ending in ".exe" gives "my-driver-v21.exe" and lock
        ' "my-driver-v21.exe.cache" inside CachingPath.
        Dim CacheFilename As String = GetCacheFilename(RemoteFile, LocalFile)
        Dim CacheFile As String = Path.Combine(ExpandEnvironment(CachingPath), CacheFilename)
        Dim LockFile As String = String.Format("{0}.cache", CacheFile)

        Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
        Try
            'impersonate credentials to load from or save to secure cache
            If CachingImpersonate Then Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)

            ' NetworkConnectionOpen = True tells the method that the caller already holds a
            ' connection to the share, so it does not open another one.
            Using remoteCache As NetworkConnection = If(NetworkCache AndAlso Not NetworkConnectionOpen, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)

                'wait until file is done downloading
                If WaitOnDownload Then
                    ' Polls once per second for as long as another process holds the lock; with
                    ' WaitOnDownload False the cache is checked immediately, even if it is only
                    ' partly written.
                    While File.Exists(LockFile)
                        Thread.Sleep(1000)

                        'If file is older than 120 minutes, delete it.
                        '  - Handles cases where service locks a file and then gets killed by process monitor.
                        '  - If agent crashes before we unlock the files then this will clean up the locked file when the new service rewrites it
                        If Now().Subtract(File.GetLastWriteTime(LockFile)).TotalMinutes > 120 Then
                            ' The age is measured from the lock's last write time, which
                            ' CreateLockFile sets only when it creates the file, so the 120
                            ' minutes run from when the lock was first taken.
                            File.Delete(LockFile)
                        End If
                    End While
                End If


                'If file exist then load it locally
                If File.Exists(CacheFile) Then
                    ' File.Copy does not overwrite here, so an existing LocalFile throws; the
                    ' general handler then logs it and returns False.
                    File.Copy(CacheFile, ExpandEnvironment(LocalFile))
                    Return True
                End If

                'If file doesn't exist then create lock file
                If AutoLockCacheFile Then
                    ' On a miss the lock is taken, with RemoteFile as its content, so other agents
                    ' wait while this caller downloads.
                    CreateLockFile(LockFile, RemoteFile)
                End If

                ' False means "not served from cache" both when locking and when not; the caller
                ' cannot tell which from the return value.
                Return False
            End Using
        Catch ex As Win32Exception
            UndoImpersonation(impersonationContext)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Get File From Cache - NetworkError: " & ex.Message)
            Return False
        Catch e As Exception
            UndoImpersonation(impersonationContext)
            printLogs()
            traceSvc.WriteTraceException(e, "General error in modCache - GetFileFromCache(RemoteFile: ""{0}""; LocalFile: ""{1}""; AutoLockCacheFile: {2}; WaitOnDownload: {3})", RemoteFile, LocalFile, AutoLockCacheFile, WaitOnDownload)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Get File From Cache - Error " & e.Message)
            Return False
        Finally
            UndoImpersonation(impersonationContext)
        End Try
    End Function

    ''' <summary>
    ''' Stores LocalFile into the cache under the name GetCacheFilename derives, replacing any older
    ''' copy, and then deletes the lock file. Paired with a miss in GetFileFromCache.
    ''' </summary>
    Public Sub LoadCacheFile(ByVal RemoteFile As String, ByVal LocalFile As String, Optional ByVal NetworkConnectionOpen As Boolean = False)
        If CachingEnabled = False Then Exit Sub

        ' generate local cache file name (driver name and patchlevel = crc, cpq, hpq, etc)
        Dim CacheFilename As String = GetCacheFilename(RemoteFile, LocalFile)

        ' generate local cache file based upon cache location and computed cache file name
        Dim CacheFile As String = Path.Combine(ExpandEnvironment(CachingPath), CacheFilename)
        Dim LockFile As String = String.Format("{0}.cache", CacheFile)
        Dim processFilename As String = ExpandEnvironment(LocalFile)

        Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
        Try
            'impersonate credentials to load from or save to secure cache
            if CachingImpersonate then Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)

            Using remoteCache As NetworkConnection = If(NetworkCache AndAlso Not NetworkConnectionOpen, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)

                ' check if the update file to save into the cache exists 
                If File.Exists(processFilename) Then

                    ' if the destination exists, remove it 
                    If File.Exists(CacheFile) Then
                        ' The earlier cached copy is deleted first because File.Copy below does
                        ' not overwrite.
                        File.Delete(CacheFile)
                    End If

                    ' Copy errors are swallowed, so a failed store still continues to remove the
                    ' lock; the next reader then finds no copy and downloads the file again.
                    Try
                        'store the update to the cache
                        File.Copy(processFilename, CacheFile)
                    Catch ex As Exception
                    End Try
                End If

                ' remove the lock file from the cache
                If File.Exists(LockFile) Then
                    ' The lock is removed from disk even when LocalFile did not exist; its path
                    ' stays in CacheLocks, and CloseCache skips entries that no longer exist.
                    File.Delete(LockFile)
                End If
            End Using
        Catch ex As Win32Exception
            UndoImpersonation(impersonationContext)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Load Cache File - NetworkError: " & ex.Message)
        Catch ex As Exception
            UndoImpersonation(impersonationContext)
            traceSvc.WriteTraceException(ex, "General error in modCache - LoadCacheFile(RemoteFile: ""{0}""; LocalFile: ""{1}"")", RemoteFile, LocalFile)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Load Cache File - " & RemoteFile & " " & LocalFile & " " & CacheFilename & " - Error: " & ex.Message)
        Finally
            UndoImpersonation(impersonationContext)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the lock for a file without checking the cache, e.g. before a download that the caller
    ''' will finish with LoadCacheFile or UnLockCacheFile.
    ''' </summary>
    Public Sub LockCacheFile(ByVal RemoteFile As String, ByVal LocalFile As String)
        If CachingEnabled = False Then Exit Sub
        ' generate local cache file name (driver name and patchlevel = crc, cpq, hpq, etc)
        Dim CacheFilename As String = GetCacheFilename(RemoteFile, LocalFile)
        Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
        Try
            'impersonate credentials to load from or save to secure cache
            If CachingImpersonate Then Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)

            ' This method always opens its own share connection; it has no NetworkConnectionOpen
            ' parameter.
            Using remoteCache As NetworkConnection = If(NetworkCache, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                'Must add .cache to the cache file name when it is created
                CreateLockFile(Path.Combine(ExpandEnvironment(CachingPath), CacheFilename & ".cache"), RemoteFile)
            End Using

            ' There is no Finally here, so the success path undoes impersonation and flushes the
            ' queued lock messages explicitly.
            UndoImpersonation(impersonationContext)
            printLogs()
        Catch ex As Win32Exception          'We have to catch exceptions outside of the "using" statments since the using statement will force the dispose of the network connections
            UndoImpersonation(impersonationContext)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Lock Cache File - NetworkError: " & ex.Message)
        Catch e As Exception
            UndoImpersonation(impersonationContext)
            printLogs()
            traceSvc.WriteTraceException(e, "General error in modCache - LockCacheFile(RemoteFile: ""{0}""; LocalFile: ""{1}"")", RemoteFile, LocalFile)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Caching Error, Lock Cache File:" & RemoteFile & " " & LocalFile & " " & CacheFilename & " " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Releases a lock without storing anything, e.g. after a failed download, so waiting readers
    ''' stop polling. The lock path is built the same way as in GetFileFromCache and LockCacheFile.
    ''' </summary>
    Public Sub UnLockCacheFile(ByVal RemoteFile As String, ByVal LocalFile As String, Optional ByVal NetworkConnectionOpen As Boolean = False)
        If CachingEnabled = False Then Exit Sub

        ' generate local cache file name (driver name and patchlevel = crc, cpq, hpq, etc)
        Dim CacheFilename As String = GetCacheFilename(RemoteFile, LocalFile)

        ' generate local cache file based upon cache location and computed cache file name
        Dim LockFile As String = Path.Combine(ExpandEnvironment(CachingPath), CacheFilename & ".cache")

        Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
        Try

            'impersonate credentials to load from or save to secure cache
            If CachingImpersonate Then Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)

            'Remove current file from the locks list
            If CacheLocks.Contains(LockFile) Then CacheLocks.Remove(LockFile)

            Using remoteCache As NetworkConnection = If(NetworkCache AndAlso Not NetworkConnectionOpen, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                ' remove the lock file from the cache
                If File.Exists(LockFile) Then
                    File.Delete(LockFile)
                End If
            End Using
        Catch ex As Win32Exception
            UndoImpersonation(impersonationContext)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Unlock Cache File - NetworkError: " & ex.Message)
        Catch ex As Exception
            UndoImpersonation(impersonationContext)
            traceSvc.WriteTraceException(ex, "General error in modCache - UnLockCacheFile(RemoteFile: ""{0}""; LocalFile: ""{1}"")", RemoteFile, LocalFile)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Unlock Cache File - " & RemoteFile & " " & LocalFile & " " & CacheFilename & " - Error: " & ex.Message)
        Finally
            UndoImpersonation(impersonationContext)
        End Try
    End Sub

    ''' <summary>
    ''' Installs a cached Windows update: the cached folder for ID is copied to a staging folder
    ''' under SystemSettings(6) and all its files are handed to Update.CopyToCache. Returns the
    ''' update's IsDownloaded state on a hit, and False otherwise. On a miss it may take the lock
    ''' for LoadUpdatesToCache.
    ''' </summary>
    Public Function GetUpdatesFromCache(ByVal ID As String, ByRef Update As IUpdate2, Optional ByVal AutoLockCacheFile As Boolean = True, Optional ByVal WaitOnDownload As Boolean = True) As Boolean
        LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Get Updates From Cache - ID = " & ID & " " & AutoLockCacheFile & " " & WaitOnDownload)
        If Not CachingEnabled Then
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Get Updates From Cache - Caching NOT enabled, exiting")
            Return False
        End If

        ' A False value in SystemSettings(7) disables update caching; LoadUpdatesToCache and
        ' UnlockUpdateCache apply the same test.
        If Not CBool(SystemSettings(7)) Then
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Get Updates From Cache - Could not find cache path, exiting")
            Return False
        End If


        Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
        ' generate local cache file based upon cache location and computed cache file name
        Dim CacheDir As String = Path.Combine(ExpandEnvironment(CachingPath), ID)
        ' Updates are cached as a folder named ID, with the lock file "ID.cache" beside that
        ' folder rather than inside it.
        Dim LockFile As String = String.Format("{0}.cache", CacheDir)
        ' Staging folder "SystemSettings(6)\ID"; it is deleted before and after use, so only one
        ' call per ID can use it at a time.
        Dim UpdateDir As String = ExpandEnvironment(String.Format("{0}\{1}", SystemSettings(6), ID))

        Try
            'impersonate credentials to load from or save to secure cache
            If CachingImpersonate Then Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)
            Using remoteCache As NetworkConnection = If(NetworkCache, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                'wait until file is done downloading
                If WaitOnDownload Then
                    While File.Exists(LockFile)
                        Thread.Sleep(1000)

                        'If file is older than 120 minutes, delete it.
                        '  - Handles cases where service locks a file and then gets killed by process monitor.
                        '  - If agent crashes before we unlock the files then this will clean up the locked file when the new service rewrites it
                        If Now().Subtract(File.GetLastWriteTime(LockFile)).TotalMinutes > 120 Then
                            File.Delete(LockFile)
                        End If
                    End While
                End If

                'If the directory exists then load all files to the local directory
                If Directory.Exists(CacheDir) Then
                    ' Only files directly inside the folder count; a cached folder holding only
                    ' subfolders is treated as empty, and the method returns False without taking
                    ' a lock.
                    If Directory.GetFiles(CacheDir).Length > 0 Then
                        Try
                            ' remove last version of the update
                            If Directory.Exists(UpdateDir) Then
                                Directory.Delete(UpdateDir, True)
                            End If

                            Directory.CreateDirectory(UpdateDir)

                            ' Passes True because this method's own Using already holds the share
                            ' connection.
                            CopyFolder(CacheDir, UpdateDir, True)

                            Dim StringCollection As New StringCollection()

                            ' Collects the full path of every staged file, subfolders included,
                            ' for CopyToCache.
                            GetUpdatesStrings(UpdateDir, StringCollection, True)

                            ' CopyToCache hands the collected files to the update object, which
                            ' then reports through IsDownloaded whether it accepted them.
                            Update.CopyToCache(StringCollection)

                            ' remove the update files
                            If Directory.Exists(UpdateDir) Then
                                Directory.Delete(UpdateDir, True)
                            End If

                            ' A hit is only reported when the update object itself considers the
                            ' update downloaded after the copy.
                            If Update.IsDownloaded Then
                                Return True
                            Else
                                Return False
                            End If
                        Catch ex As Exception
                            UndoImpersonation(impersonationContext)
                            printLogs()
                            traceSvc.WriteTraceException(ex, "Error getting updates from cache in modCache - GetUpdatesFromCache(ID: {0}; AutoLockCacheFile: {1}; WaitOnDownload: {2})", ID, AutoLockCacheFile, WaitOnDownload)
                            If ex.Message.Contains("E_ACCESSDENIED") Then
                                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Get Updates From Cache - Error A: " & ex.Message & " - Try mapping the cache drive.")
                            Else
                                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Get Updates From Cache - Error A: " & ex.Message)
                            End If

                            Return False
                        End Try
                    End If
                    ' Reached when the cached folder exists but has no top-level files.
                    Return False
                End If
                ' Queued only; printLogs in the Finally writes it.
                addLog("Get Updates From Cache - Update not found in cache")

                'If directory doesn't exist then create lock file
                If AutoLockCacheFile Then
                    ' The update title is written into the lock so its content names the update
                    ' being downloaded.
                    CreateLockFile(LockFile, Update.Title)
                End If

                Return False
            End Using
        Catch ex As Exception
            UndoImpersonation(impersonationContext)
            printLogs()
            traceSvc.WriteTraceException(ex, "General error in modCache - GetUpdatesFromCache(ID: {0}; AutoLockCacheFile: {1}; WaitOnDownload: {2})", ID, AutoLockCacheFile, WaitOnDownload)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Get Updates From Cache - Error B: " & ex.Message)
            Return False
        Finally
            UndoImpersonation(impersonationContext)
            printLogs()
        End Try
    End Function

    ''' <summary>
    ''' Saves a downloaded update into the cache as folder ID: copies it out of the update object
    ''' into the staging folder, makes sure at least one file from the first download URL is
    ''' present, and replaces the cached folder with the staged copy. Runs only when this update's
    ''' lock file exists, and always removes that lock unless an outer error occurs.
    ''' </summary>
    Public Sub LoadUpdatesToCache(ByVal ID As String, ByRef Update As IUpdate2)
        If CachingEnabled = False Then Return
        If Not CBool(SystemSettings(7)) Then Return

        Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing

        ' generate local cache file based upon cache location and computed cache file name
        Dim CacheDir As String = Path.Combine(ExpandEnvironment(CachingPath), ID)
        Dim LockFile As String = String.Format("{0}.cache", CacheDir)
        Dim UpdateDir As String = ExpandEnvironment(CStr(SystemSettings(6)) & "\" & ID)

        Try
            ' Here the share connection is opened before impersonating, the reverse of the other
            ' methods.
            Using remoteCache As NetworkConnection = If(NetworkCache, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                Try
                    LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Load Updates to Cache - Loading update with id " & ID & " to cache")
                    'impersonate credentials to load from or save to secure cache
                    If CachingImpersonate Then Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)

                    Dim State = Update.IsDownloaded
                    Dim LockExists = File.Exists(LockFile)

                    Try
                        ' Caching requires both a downloaded update and an existing lock file, so
                        ' only an update whose lock was taken (normally by GetUpdatesFromCache on
                        ' a miss) gets stored.
                        If State = True AndAlso LockExists Then
                            ' delete the update dir to make sure
                            If Directory.Exists(UpdateDir) Then
                                Directory.Delete(UpdateDir, True)
                            End If
                            Directory.CreateDirectory(UpdateDir)

                            ' CopyFromCache writes the update's files into UpdateDir; the False
                            ' argument is passed through unchanged.
                            Update.CopyFromCache(UpdateDir, False)

                            'Make sure files exist before saving to cache
                            If Update.DownloadContents.Count > 0 Then
                                ' The expected file name is the first download URL's name without
                                ' its extension, cut at the first underscore, plus the URL's
                                ' extension; e.g. a URL ending in "pkg_01.cab" expects "pkg.cab"
                                ' in UpdateDir.
                                Dim FileName As String = Path.GetFileNameWithoutExtension(Update.DownloadContents(0).DownloadUrl)
                                ' Remove anything after _
                                If FileName.Contains("_") Then
                                    FileName = FileName.Substring(0, FileName.IndexOf("_"c))
                                End If
                                ' When that file is missing, GetRemoteFile downloads the URL
                                ' directly under that name, so the cached folder holds at least
                                ' one file and GetUpdatesFromCache will treat it as a hit.
                                If Not File.Exists(ExpandEnvironment(CStr(SystemSettings(6)) & "\" & ID) & "\" & FileName & Path.GetExtension(Update.DownloadContents(0).DownloadUrl)) Then
                                    ' Push down a single reporting file to show that we got something.
                                    Call GetRemoteFile(Update.DownloadContents(0).DownloadUrl, Path.Combine(UpdateDir, FileName & Path.GetExtension(Update.DownloadContents(0).DownloadUrl)), True)
                                End If
                            End If

                            ' before copying, delete the dir
                            If Directory.Exists(CacheDir) Then
                                ' The old cached folder is removed because CopyFolder does not
                                ' overwrite existing files.
                                Directory.Delete(CacheDir, True)
                            End If
                            Directory.CreateDirectory(CacheDir)

                            CopyFolder(UpdateDir, CacheDir, True)

                            ' delete the update dir
                            If Directory.Exists(UpdateDir) Then
                                Directory.Delete(UpdateDir, True)
                            End If
                        Else
                            If State = False Then
                                addLog("Load Updates to Cache - Error update is not downloaded, update will not be cached")
                            End If
                            If LockExists = False Then
                                addLog("Load Updates to Cache - Error .cache file not found, update will not be cached")
                            End If
                        End If
                    Catch ex As Exception
                        ' remove the update dir
                        If Directory.Exists(CacheDir) Then
                            ' Any failure deletes the cached folder, so GetUpdatesFromCache never
                            ' sees a partial copy as a hit.
                            Directory.Delete(CacheDir, True)
                        End If
                        traceSvc.WriteTraceException(ex, "Error saving updates to cache in modCache - LoadUpdatesToCache(ID: {0})", ID)
                        If ex.Message.Contains("E_ACCESSDENIED") Then
                            addLog("Get Updates From Cache - Error A: " & ex.Message & " - Try mapping the cache drive.")
                        Else
                            addLog("Get Updates From Cache - Error A: " & ex.Message)
                        End If
                    End Try

                    ' remove the lock file from the cache
                    If File.Exists(LockFile) Then
                        ' The lock is deleted whether or not the update was stored, releasing any
                        ' readers waiting in GetUpdatesFromCache.
                        File.Delete(LockFile)
                    End If
                Catch ex As Exception
                    UndoImpersonation(impersonationContext)
                    printLogs()
                    traceSvc.WriteTraceException(ex, "General error in modCache - LoadUpdatesToCache(ID: {0})", ID)
                    LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Load Updates to Cache - Error B:" & ex.Message)
                Finally
                    UndoImpersonation(impersonationContext)
                    printLogs()
                End Try
                ' The final check only tests that the folder exists, not what it contains; the
                ' outcome is logged either way.
                If Not Directory.Exists(CacheDir) Then
                    traceSvc.WriteTrace("Patch ID {0} IS NOT confirmed in cache at {1}", ID, ExpandEnvironment(CachingPath))
                    LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Load Updates to cache - Patch ID: " & ID & " NOT confirmed in cache at " & ExpandEnvironment(CachingPath))
                Else
                    traceSvc.WriteTrace("Patch ID {0} IS confirmed in cache at {1}", ID, ExpandEnvironment(CachingPath))
                    LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Load Updates to cache - Patch ID: " & ID & " confirmed in cache at " & ExpandEnvironment(CachingPath))
                End If
            End Using
        Catch ex As Win32Exception
            ' Only Win32Exception is caught at this level; a failure to open the share raised as
            ' another exception type is not handled here.
            UndoImpersonation(impersonationContext)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Load Updates to Cache - NetworkError: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Recursively copies Source into Dest, creating Dest when it is missing. Errors are logged and
    ''' not rethrown, so the caller carries on with whatever was copied.
    ''' </summary>
    Private Sub CopyFolder(ByVal Source As String, ByVal Dest As String, Optional ByVal NetworkConnectionOpen As Boolean = False)
        Try
            Using remoteCache As NetworkConnection = If(NetworkCache AndAlso Not NetworkConnectionOpen, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                If Not Directory.Exists(Dest) Then
                    Directory.CreateDirectory(Dest)
                End If

                ' copy files
                Dim files As String() = Directory.GetFiles(Source)

                ' File.Copy does not overwrite, so an existing destination file throws and ends
                ' the whole copy; callers therefore delete Dest first.
                For Each s As String In files
                    ' Use static Path methods to extract only the file name from the path.
                    File.Copy(s, Dest & "\" & Path.GetFileName(s))
                Next s

                ' copy directories
                Dim dirs As String() = Directory.GetDirectories(Source)

                For Each s As String In dirs
                    ' Nested calls pass True so that only the outermost call may open a share
                    ' connection.
                    CopyFolder(s, Dest & "\" & Path.GetFileName(s), True)
                Next s
            End Using
        Catch ex As Win32Exception
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Copy Folder - NetworkError: " & ex.Message)
        Catch e As Exception
            traceSvc.WriteTraceException(e, "General error in modCache - CopyFolder(Source: ""{0}""; Dest: ""{1}"")", Source, Dest)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Caching Error, Copy Folder:" & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the full path of every file under Source, in depth-first order, to Updates, which
    ''' the caller owns and may already contain entries.
    ''' </summary>
    Private Sub GetUpdatesStrings(ByVal Source As String, ByRef Updates As StringCollection, Optional ByVal NetworkConnectionOpen As Boolean = False)
        Try
            Using remoteCache As NetworkConnection = If(NetworkCache, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                ' get files
                Dim Files As String() = Directory.GetFiles(Source)

                ' add files to string collection
                For Each File As String In Files
                    ' Paths are taken as Directory.GetFiles returns them, so they point into
                    ' Source itself.
                    Updates.Add(File)
                Next File

                ' recursively load all directories
                Dim Dirs As String() = Directory.GetDirectories(Source)
                For Each Dir As String In Dirs
                    GetUpdatesStrings(Dir, Updates, True)
                Next Dir
            End Using
        Catch ex As Win32Exception
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "GetUpdateStrings - NetworkError: " & ex.Message)
        Catch e As Exception
            traceSvc.WriteTraceException(e, "General error in modCache - GetUpdatesStrings(Source: ""{0}"")", Source)
            addLog("Get Updates Strings - Error: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the "ID.cache" lock for an update without storing anything, e.g. when the update
    ''' could not be downloaded, so waiting readers are released.
    ''' </summary>
    Public Sub UnlockUpdateCache(ByVal ID As String)
        LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Unlock Update Cache")
        If CachingEnabled = False Then Return

        ' generate local cache file based upon cache location and computed cache file name
        Dim LockFile As String = Path.Combine(ExpandEnvironment(CachingPath), ID & ".cache")

        Try
            ' The SystemSettings(7) gate is checked inside the Try, so a value that cannot be
            ' converted to Boolean is logged rather than thrown.
            If Not CBool(SystemSettings(7)) Then Return

            Dim impersonationContext As System.Security.Principal.WindowsImpersonationContext = Nothing
            Try

                'impersonate credentials to load from or save to secure cache
                If CachingImpersonate Then Elevate(CachingUsername, CachingPassword, impersonationContext, Nothing)

                'Remove current file from the locks list
                If CacheLocks.Contains(LockFile) Then CacheLocks.Remove(LockFile)

                Using remoteCache As NetworkConnection = If(NetworkCache, New NetworkConnection(CachingPath, New NetworkCredential(CachingUsername, CachingPassword)), Nothing)
                    ' remove the lock file from the cache
                    If File.Exists(LockFile) Then
                        File.Delete(LockFile)
                        LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, "Unlock Update Cache - Unlock file: " & ExpandEnvironment(CachingPath) & ID & ".cache")
                    End If
                End Using
            Catch ex As Win32Exception
                UndoImpersonation(impersonationContext)
                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "UnlockUpdateCache - NetworkError: " & ex.Message)
            Catch ex As Exception
                UndoImpersonation(impersonationContext)
                traceSvc.WriteTraceException(ex, "Error while unlocking update cache in modCache - UnlockUpdateCache(ID: {0})", ID)
                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Unlock Update Cache - Error: " & ex.Message)
            Finally
                UndoImpersonation(impersonationContext)
            End Try
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modCache - UnlockUpdateCache(ID: {0})", ID)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Unlock Update Cache - Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Records the lock path in CacheLocks, then creates the lock file with CacheData as its text.
    ''' The outcome is queued through addLog, so it appears only when the caller later calls
    ''' printLogs.
    ''' </summary>
    Private Sub CreateLockFile(ByVal CacheFilename As String, ByVal CacheData As String)
        Try
            ' The path is recorded before the write, so CloseCache will still try to delete it
            ' even if creating the file fails.
            If CacheLocks.Contains(CacheFilename) = False Then
                CacheLocks.Add(CacheFilename)
            End If

            ' An existing lock is left untouched, keeping its original content and last write
            ' time, which the 120-minute stale check relies on.
            If File.Exists(CacheFilename) = False Then
                'Set the flag to false which will overwrite any existing contents
                Using outsw As New StreamWriter(CacheFilename, False)
                    outsw.Write(CacheData)
                End Using
            End If
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modCache - CreateLockFile(CacheFilename: ""{0}"")", CacheFilename)
            addLog("Create Lock File - Error: " & ex.Message)
        Finally
            ' Reports whether the file exists afterwards, so a lock created by another process
            ' also counts as "created".
            If File.Exists(CacheFilename) Then
                addLog("Create Lock File - lock file: " & CacheFilename & " created.")
            Else
                addLog("Create Lock File - Lock file " & CacheFilename & " NOT created.")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Turns RemoteFile's base name into a lowercase name made of letters, digits and dashes and
    ''' appends LocalFile's extension; e.g. "My Driver  v2.1.exe" with ".exe" becomes
    ''' "my-driver-v21.exe".
    ''' </summary>
    Private Function GetCacheFilename(ByVal Filename As String, ByVal LocalFile As String) As String
        Dim CacheFilename As String = Path.GetFileNameWithoutExtension(Filename.Trim())
        Try
            ' switch spaces to dashes and make it lowercase
            CacheFilename = CacheFilename.Replace(" ", "-").ToLower()

            'Change all consecutive dashes to single dash
            If CacheFilename.IndexOf("--") > 1 Then
                ' Repeats until no "--" remains, e.g. "my-driver--v2.1" becomes "my-driver-v2.1";
                ' the loop runs only when the first "--" is at index 2 or later.
                Do Until CacheFilename.IndexOf("--") = -1
                    CacheFilename = CacheFilename.Replace("--", "-")
                Loop
            End If

            'Remove all characters except a-z and 0-9
            CacheFilename = Regex.Replace(CacheFilename, "[^a-z0-9-]", "")

            'Make sure the filename is < 75 characters
            If CacheFilename.Length > 75 Then
                ' Names longer than 75 characters keep only their last 74 characters, so any
                ' distinguishing suffix survives.
                CacheFilename = CacheFilename.Substring(CacheFilename.Length - 74)
            End If

            'If the first character is a dot or a - then replace it
            Dim removeChars As Char() = New [Char](1) {"-", "."}

            ' Only dashes can remain to be trimmed here, because the regex has already removed
            ' dots; the names in the example above have none to trim.
            CacheFilename = CacheFilename.Trim(removeChars)

            'Add the extension
            CacheFilename &= Path.GetExtension(LocalFile)
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modCache - GetCacheFilename(Filename: ""{0}""; LocalFile: ""{1}"")", Filename, LocalFile)
            LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "Caching Error, Get Cache Filename:" & ex.Message)
        End Try
        ' On an exception, the name is returned as far as it had been transformed, without the
        ' extension.
        Return CacheFilename
    End Function

    ''' <summary>
    ''' The data of the registry value named "HKLM\key:value" as text; "" when the key is missing.
    ''' dwType is left as it is.
    ''' </summary>
    Private Function RegRead(ByVal keyAndValue As String, ByRef dwType As Integer) As String
        ' Everything before the first colon is the key, with "HKLM\" rewritten to the full hive
        ' name; the text after the first colon, up to any second colon, is the value name.
        Dim parts() As String = keyAndValue.Split(":"c)
        Return CStr(Microsoft.Win32.Registry.GetValue(parts(0).Replace("HKLM\", "HKEY_LOCAL_MACHINE\"), parts(1), ""))
    End Function

    ''' <summary>
    ''' Thread-safe: the queue itself is the lock object shared with printLogs.
    ''' </summary>
    Private Sub addLog(ByVal log As String)
        SyncLock (logQueue)
            logQueue.Enqueue(log)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes every queued message in order at SignificantActivity level; holding the lock while
    ''' writing means addLog calls from other threads wait until the queue is empty.
    ''' </summary>
    Private Sub printLogs()
        SyncLock (logQueue)
            While logQueue.Count > 0
                LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, logQueue.Dequeue)
            End While
        End SyncLock
    End Sub

End Module
End Namespace
