Imports System.IO
Imports MeldeLix.Constants.modEnums
Imports Microsoft.Win32
Imports QUALAVEX
Imports Xunit

' The update cache, BITS downloads, the backup agent's commands and the disk cleanup. They share the
' settings tables and the server address with the server channel's tests.
<Collection("Server channel")>
Public Class CacheTransfersBackupCleanupTests

    Private Shared Function Run(command As RemoteCommandIDs, parameters As String) As String
        Return AgentCommands.Handlers(command)(parameters)
    End Function

    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub CacheLockTakenIsTheOneCheckedAndReleased()
        Dim cache As String = NewFolder()
        Dim work As String = NewFolder()
        ' The state InitCache leaves for a local cache folder without credentials.
        modCache.CachingPath = cache
        modCache.CacheLocks = New ArrayList
        modCache.CachingEnabled = True
        Dim remote As String = "http://127.0.0.1/files/Big File.exe"
        Dim lockFile As String = Path.Combine(cache, "big-file.exe.cache")

        modCache.LockCacheFile(remote, "setup.exe")
        Assert.True(File.Exists(lockFile))
        modCache.UnLockCacheFile(remote, "setup.exe", False)
        Assert.False(File.Exists(lockFile))

        ' A miss takes the lock; storing the download releases it, and the next run gets the copy.
        Dim download As String = Path.Combine(work, "setup.exe")
        Assert.False(modCache.GetFileFromCache(remote, download, True, False, False))
        Assert.True(File.Exists(lockFile))
        File.WriteAllText(download, "payload")
        modCache.LoadCacheFile(remote, download, False)
        Assert.False(File.Exists(lockFile))
        Dim copy As String = Path.Combine(work, "copy.exe")
        Assert.True(modCache.GetFileFromCache(remote, copy, True, True, False))
        Assert.Equal("payload", File.ReadAllText(copy))

        ' Closing the cache removes the locks this run still holds and turns caching off.
        modCache.LockCacheFile("http://127.0.0.1/files/other.msi", "other.msi")
        modCache.CloseCache()
        Assert.Empty(Directory.GetFiles(cache, "*.cache"))
        Assert.False(modCache.CachingEnabled)
    End Sub

    <Fact>
    Public Sub BitsDownloadGivesTheStatusLineAndItsScriptRunsOnceProcessed()
        Settings.MainRegkey = "EvvaLinTest" & Path.GetRandomFileName().Replace(".", "")
        Using server As New StubServerProcess()
            Dim data As String = server.Data
            Directory.CreateDirectory(Path.Combine(data, "files"))
            File.WriteAllText(Path.Combine(data, "files", "hello.txt"), "hello" & vbLf)
            server.PointAgentHere()
            server.WaitUntilAnswered()
            Try
                ' A record of a job that BITS no longer holds, as after a restart, is dropped and
                ' holds up no other record.
                BitsJobHelper.SaveJobRecord(Guid.NewGuid().ToString(), 79)
                Dim files As String = Settings.SystemSettings(16).ToString() & "/files/"
                Dim target As String = Path.Combine(data, "hello.txt")
                Dim line() As String = Run(RemoteCommandIDs.BitsDownload, files & "hello.txt|" & target & "|77").Split("|"c)
                Assert.Equal({"6", "6", "1", "1"}, line.Take(4))
                Assert.Equal("BG_JOB_STATE_TRANSFERRED", line(5))
                Assert.Equal("hello" & vbLf, File.ReadAllText(target))
                Dim failed() As String = Run(RemoteCommandIDs.BitsDownload, files & "none.txt|" & Path.Combine(data, "none.txt") & "|78").Split("|"c)
                Assert.Equal({"0", "0", "0", "1"}, failed.Take(4))
                Assert.Equal("BG_JOB_STATE_ERROR", failed(5))

                ' The transferred job runs its script with the $BITS variables; the failed one none.
                BitsJobHelper.ProcessPendingJobs()
                ' The log encodes the form fields again over the agent's own encoding of the parameters.
                Dim log As String = Uri.UnescapeDataString(Uri.UnescapeDataString(server.Requests()))
                Assert.Contains("ScriptID=77&Parameters=$BITSBYTESTOTAL=6$BITSBYTESTRANSFERRED=6$", log)
                Assert.Contains("$BITSJOBSTATE=BG_JOB_STATE_TRANSFERRED$", log)
                Assert.DoesNotContain("ScriptID=78", log)
                Assert.DoesNotContain("ScriptID=79", log)
                Assert.Equal(0, Registry.LocalMachine.OpenSubKey(RegistryHelpers.DisplayTitle & "\Bits").ValueCount)
            Finally
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & Settings.MainRegkey, False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub BackupJobEditReachesTheBackupAgentByItsProgId()
        ' The runner loads the tests from a shadow copy; the stand-in stays in the build folder.
        Dim agent As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(CacheTransfersBackupCleanupTests).Assembly.CodeBase).LocalPath), "ShadowStor.dll")
        Dim store As String = Path.Combine(Path.GetDirectoryName(agent), "ShadowProtect.xml")
        File.WriteAllText(store, "<ShadowProtect><Jobs><BackupJob><ID>{J1}</ID><Name>C_VOL</Name><Volumes><string>C:\|C_VOL</string></Volumes></BackupJob></Jobs></ShadowProtect>")
        ' Registered as regasm registers a managed server.
        Dim clsid As String = "{AB081EFC-F62E-405A-A15B-7D5A5EF69624}"
        Registry.SetValue("HKEY_CLASSES_ROOT\ShadowStor.ShadowProtect\CLSID", "", clsid)
        Registry.SetValue("HKEY_CLASSES_ROOT\CLSID\" & clsid & "\InprocServer32", "Class", "ShadowStor.ShadowProtect")
        Registry.SetValue("HKEY_CLASSES_ROOT\CLSID\" & clsid & "\InprocServer32", "CodeBase", New Uri(agent).AbsoluteUri)
        Try
            Assert.Equal("Edited Existing Backup Job", Run(RemoteCommandIDs.ShadowProtectEdit, "{J1}|C%3A%5C|D%3A%5C|D_VOL|E%3A%5CBackups|||nightly|-1|50!!!!!!|0|0|"))
            Assert.Equal("Job Disabled", Run(RemoteCommandIDs.ShadowProtectControl, "2|{J1}"))
            Assert.Equal("JobID Missing", Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.ShadowProtectControl, "6|{J2}|3")).Message)
            Dim saved As String = File.ReadAllText(store)
            Assert.Contains("<string>D:\|D_VOL</string>", saved)
            Assert.DoesNotContain("C_VOL", saved)
            Assert.Contains("<Path>E:\Backups</Path>", saved)
            Assert.Contains("<Comment>nightly</Comment>", saved)
            Assert.Contains("<IoThrottle>50</IoThrottle>", saved)
            Assert.Contains("<Enabled>false</Enabled>", saved)
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree("ShadowStor.ShadowProtect", False)
            Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & clsid, False)
        End Try
    End Sub

    <Fact>
    Public Sub CleanDiskRunsTheRulesTheSettingsLoad()
        Settings.MainRegkey = "EvvaLinTest" & Path.GetRandomFileName().Replace(".", "")
        Settings.BasePath = NewFolder()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        Dim old As Date = Now.AddDays(-5)
        For Each item In {New With {.Name = "old.tmp", .Size = 4, .Time = old}, New With {.Name = "new.tmp", .Size = 3, .Time = Now},
                          New With {.Name = "old.log", .Size = 5, .Time = old}, New With {.Name = Path.Combine("sub", "old2.tmp"), .Size = 2, .Time = old}}
            File.WriteAllBytes(Path.Combine(folder, item.Name), New Byte(item.Size - 1) {})
            File.SetLastWriteTime(Path.Combine(folder, item.Name), item.Time)
        Next
        ' A rule as SaveSettings stores it: the folder and its subfolders, files of 2 days and
        ' older whose names end in ".tmp".
        Using rule As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTCleanupRuleSetKeys & "\rule1")
            rule.SetValue(LTCleanupRuleKeys.Id, 1)
            rule.SetValue(LTCleanupRuleKeys.Path, folder)
            rule.SetValue(LTCleanupRuleKeys.Recurse, 1)
            rule.SetValue(LTCleanupRuleKeys.AgeDays, 2)
            rule.SetValue(LTCleanupRuleKeys.NamePattern, "\.tmp$")
        End Using
        Try
            Settings.ReadSettings(String.Empty)
            ' Without deleting, the bytes of the files the rule takes; the command deletes them.
            Assert.Equal("6", modDiskCleanUp.CleanDisk(False))
            Assert.Equal(4, Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Length)
            Assert.Equal("0", Run(RemoteCommandIDs.CleanDisk, ""))
            Assert.Equal({"new.tmp", "old.log"}, Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Select(Function(name) Path.GetFileName(name)).OrderBy(Function(name) name))
            Assert.Contains("---- Deleting File: " & Path.Combine(folder, "old.tmp"), File.ReadAllText(Path.Combine(Settings.BasePath, "DiskCleanup.txt")))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & Settings.MainRegkey, False)
        End Try
    End Sub

End Class
