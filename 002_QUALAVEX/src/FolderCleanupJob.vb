Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports EvvaLin.Interfaces

''' <summary>
''' Every function here shares ProcessedPaths, so one call to RunCleanup covers the whole pass: it
''' clears the list, then each rule adds the folders it visits.
''' </summary>
Friend Module FolderCleanupJob
    ''' <summary>
    ''' Holds the lower-cased paths already cleaned in the current pass, so a folder reached by two
    ''' rules, by a wildcard, or by recursion is processed once; it is cleared only at the start of
    ''' RunCleanup.
    ''' </summary>
    Private ProcessedPaths As New List(Of String)

    ''' <summary>
    ''' Applies each configured rule and returns, as a string, the summed byte size of matching
    ''' files still present: every match when doDelete is False, otherwise only files whose deletion
    ''' failed.
    ''' </summary>
    Friend Function RunCleanup(doDelete As Boolean) As String
        Dim totalSize As Double
        ' Redirection is reverted after the outer Try, and that Try catches every Exception, so
        ' the revert runs even when a rule throws.
        CompatibilityChecker.DisableWowRedirection()
        Try
            ' Polls every 200 ms until the settings are no longer flagged as updating, so the rule
            ' list is not read mid-change.
            Do While QUALAVEX.Settings.UpdatingConfig
                Thread.Sleep(200)
            Loop
            ' With no rules configured nothing is written and "0" is returned.
            If QUALAVEX.Settings.GlobalSettings(GSettings.FolderCleanup) IsNot Nothing Then
                Dim rules As ArrayList = CType(QUALAVEX.Settings.GlobalSettings(GSettings.FolderCleanup), ArrayList)
                ProcessedPaths.Clear()
                ' The log is opened with append False, so each run replaces the previous log;
                ' AutoFlush keeps written lines on disk if the run stops early.
                Using writer As New StreamWriter(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.fmf(194096)), False) With {.AutoFlush = True}
                    For Each rule As CleanupRule In rules
                        ' A rule whose lower-cased path equals this table string is skipped
                        ' without a log line.
                        If rule.Path.ToLower() <> StringTable.fmf(194081) Then
                            Dim path As String = SystemTasks.ExpandEvvaLinPath(rule.Path).Replace(StringTable.fmf(34777), StringTable.fmf(37746))
                            ' Two exact paths, and any path whose lower-cased form ends with the
                            ' given suffix after trailing '*' and '\' are stripped, are refused
                            ' and only logged in the Else branch.
                            If path <> StringTable.fmf(34036) AndAlso path <> StringTable.fmf(118990) AndAlso Not path.ToLower().TrimEnd("*"c).TrimEnd("\"c).EndsWith(StringTable.fmf(194270)) Then
                                If path.IndexOf("*"c) = -1 Then
                                    writer.WriteLine(String.Format(StringTable.fmf(194263), path, rule.AgeDays, rule.Recurse, rule.NamePattern))
                                    Try
                                        ' Duplicate checks use ToLowerInvariant, so paths
                                        ' differing only in case count as the same; Continue For
                                        ' still runs the Finally.
                                        If ProcessedPaths.Contains(path.ToLowerInvariant()) Then
                                            writer.WriteLine(String.Format(StringTable.fmf(194176), path))
                                            Continue For
                                        End If
                                        ProcessedPaths.Add(path.ToLowerInvariant())
                                        totalSize += CleanPath(path, rule, doDelete, writer)
                                    Catch ex As UnauthorizedAccessException
                                        writer.WriteLine(StringTable.fmf(194395) & path)
                                    Finally
                                        Thread.Sleep(0)
                                    End Try
                                Else
                                    writer.WriteLine(String.Format(StringTable.fmf(194431), path, rule.AgeDays, rule.Recurse, rule.NamePattern))
                                    Dim subPath As String = String.Empty
                                    Dim originalPath As String = path
                                    ' Only the first '*' is expanded, and only over immediate
                                    ' subdirectories. For "C:\Data\*\Logs", suffix is "\Logs" and
                                    ' path becomes "C:\Data\"; the extra 1 removes the '*' itself,
                                    ' and each subdirectory is joined to "Logs" after the suffix's
                                    ' leading backslashes are trimmed.
                                    Dim suffix As String = path.Substring(path.IndexOf("*"c) + 1)
                                    path = path.Substring(0, path.Length - suffix.Length - 1)
                                    Try
                                        ' If the base folder is missing, the rule only logs and
                                        ' cleans nothing.
                                        If Directory.Exists(path) Then
                                            For Each subDir As String In Directory.GetDirectories(path)
                                                subPath = subDir & StringTable.fmf(37746) & suffix.TrimStart("\"c)
                                                If ProcessedPaths.Contains(subPath.ToLowerInvariant()) Then
                                                    writer.WriteLine(String.Format(StringTable.fmf(194343), subPath))
                                                Else
                                                    ProcessedPaths.Add(subPath.ToLowerInvariant())
                                                    totalSize += CleanPath(subPath, rule, doDelete, writer)
                                                End If
                                            Next
                                        Else
                                            writer.WriteLine(StringTable.fmf(194501) & path & StringTable.fmf(194549))
                                        End If
                                    Catch ex As UnauthorizedAccessException
                                        writer.WriteLine(StringTable.fmf(194448) & originalPath)
                                    Finally
                                        Thread.Sleep(0)
                                    End Try
                                End If
                                Thread.Sleep(1)
                            Else
                                writer.WriteLine(String.Format(StringTable.fmf(194486), path))
                            End If
                        End If
                    Next
                    writer.Close()
                End Using
                rules = Nothing
            End If
        Catch ex As Exception
            Diagnostics2.Tracer.WriteTraceException(ex, StringTable.fmf(190545), New Object() {doDelete})
            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, StringTable.fmf(190495) & ex.Message)
        End Try
        CompatibilityChecker.RevertWowRedirection()
        Return CStr(totalSize)
    End Function

    ''' <summary>
    ''' Returns the size of matching files left under path. Files directly in path are always
    ''' processed, and subdirectories only when Recurse &gt; 0; Recurse is never decremented, so any
    ''' positive value walks the full depth. Every exception is logged and swallowed, and because
    ''' size is passed ByRef, bytes counted before a failure are still returned.
    ''' </summary>
    Public Function CleanPath(path As String, rule As CleanupRule, doDelete As Boolean, writer As StreamWriter) As Double
        Dim size As Double = 0
        Try
            If Directory.Exists(path) Then
                CleanFiles(path, rule, doDelete, size, writer)
                If rule.Recurse > 0 Then
                    CleanSubdirectories(path, rule, doDelete, size, writer)
                End If
            Else
                writer.WriteLine(StringTable.fmf(194501) & path & StringTable.fmf(194549))
            End If
        Catch ex As Exception
            Diagnostics2.Tracer.WriteTraceException(ex, StringTable.fmf(190473), New Object() {path, doDelete})
            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, StringTable.fmf(190661) & ex.Message)
        End Try
        Return size
    End Function

    ''' <summary>
    ''' Any exception from GetDirectories or a later step stops the remaining siblings and is
    ''' handled by the calling CleanPath.
    ''' </summary>
    Public Sub CleanSubdirectories(path As String, rule As CleanupRule, doDelete As Boolean, ByRef size As Double, writer As StreamWriter)
        For Each subDir As String In Directory.GetDirectories(path)
            Dim dirWrapper As GALRIZO.System.Wrappers.IO.IDirectoryWrapper = New GALRIZO.System.Wrappers.IO.DirectoryWrapper()
            writer.WriteLine(String.Format(StringTable.fmf(190700), subDir))
            If ProcessedPaths.Contains(subDir.ToLowerInvariant()) Then
                writer.WriteLine(String.Format(StringTable.fmf(190600), subDir))
            Else
                ProcessedPaths.Add(subDir.ToLowerInvariant())
                size = size + CleanPath(subDir, rule, doDelete, writer)
                ' Emptiness is tested only after the recursive clean, so a folder emptied in this
                ' pass is removed in the same pass, children before parents; the pattern is
                ' matched against the full path, not the folder name.
                If doDelete AndAlso IsEmptyDirectory(subDir, dirWrapper) AndAlso MatchesDirectoryPattern(rule, subDir) Then
                    TryDeleteDirectory(subDir, writer)
                End If
                Thread.Sleep(0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only files directly in path. For a 100-byte match, size rises by 100, then drops back by 100
    ''' if the delete succeeds; a failed delete leaves the 100 counted.
    ''' </summary>
    Public Sub CleanFiles(path As String, rule As CleanupRule, doDelete As Boolean, ByRef size As Double, writer As StreamWriter)
        For Each fileItem As FileInfo In New DirectoryInfo(path).GetFiles()
            Dim wrapper As New GALRIZO.System.Wrappers.IO.FileInfoWrapper(fileItem)
            If IsOlderThanAgeLimit(rule, wrapper) AndAlso MatchesNamePattern(rule, wrapper) Then
                size = size + fileItem.Length
                If doDelete AndAlso TryDeleteFile(fileItem, writer) Then
                    size = size - fileItem.Length
                End If
            End If
            Thread.Sleep(0)
        Next
    End Sub

    ''' <summary>
    ''' Returns True when the file is considered gone; after an exception it falls back to Exists,
    ''' so a file removed by other means still counts as deleted.
    ''' </summary>
    Public Function TryDeleteFile(fileItem As FileInfo, writer As StreamWriter) As Boolean
        Dim result As Boolean
        Try
            ' Logs the file's age in days and its length before attempting the delete.
            writer.WriteLine(StringTable.fmf(190626) & fileItem.FullName & StringTable.fmf(190807) & CStr(Now.Subtract(fileItem.LastWriteTime).TotalDays) & StringTable.fmf(190787) & CStr(fileItem.Length))
            fileItem.Delete()
            result = True
        Catch ex As Exception
            writer.WriteLine(StringTable.fmf(190843) & fileItem.FullName & StringTable.fmf(190807) & CStr(Now.Subtract(fileItem.LastWriteTime).TotalDays) & StringTable.fmf(190787) & CStr(fileItem.Length) & StringTable.fmf(190749) & ex.Message)
            result = Not fileItem.Exists
        End Try
        Return result
    End Function

    Public Sub TryDeleteDirectory(path As String, writer As StreamWriter)
        Try
            writer.WriteLine(String.Format(StringTable.fmf(190734), path))
            ' Without the recursive flag this succeeds only on an empty directory; failures are
            ' logged and not rethrown.
            Directory.Delete(path)
        Catch ex As Exception
            writer.WriteLine(StringTable.fmf(190762) & path & StringTable.fmf(190749) & ex.Message)
        End Try
    End Sub

    Public Function MatchesNamePattern(rule As CleanupRule, file As GALRIZO.System.Wrappers.IO.IFileInfoWrapper) As Boolean
        ' The pattern is a regex that may match anywhere in the name, case-insensitively; "\.tmp$"
        ' matches "A.TMP". A null pattern throws, and CleanPath catches it.
        Return Regex.IsMatch(file.Name, rule.NamePattern, RegexOptions.IgnoreCase)
    End Function

    Public Function IsOlderThanAgeLimit(rule As CleanupRule, file As GALRIZO.System.Wrappers.IO.IFileInfoWrapper) As Boolean
        ' AgeDays 0 disables the age test.
        If rule.AgeDays = 0 Then
            Return True
        End If
        Dim current As DateTime = Now
        Dim age As TimeSpan = current.Subtract(file.LastWriteTime)
        ' A file last written 2.5 days ago passes with AgeDays 2 and fails with AgeDays 3.
        Return age.TotalDays >= rule.AgeDays
    End Function

    Public Function IsEmptyDirectory(path As String, dirWrapper As GALRIZO.System.Wrappers.IO.IDirectoryWrapper) As Boolean
        ' Any file or subdirectory inside makes the folder non-empty.
        Return Not dirWrapper.GetFileSystemEntries(path).Any()
    End Function

    Public Function MatchesDirectoryPattern(rule As CleanupRule, path As String) As Boolean
        Return Regex.IsMatch(path, rule.NamePattern, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Recurse is used only as a flag (&gt; 0), AgeDays as the minimum age in days, and Id is not
    ''' read in this module.
    ''' </summary>
    Public Structure CleanupRule
        Public Id As Integer
        Public Path As String
        Public Recurse As Integer
        Public AgeDays As Integer
        Public NamePattern As String

        Public Sub New(ruleId As Integer, rulePath As String, recurseLevel As Integer, ageLimit As Integer, pattern As String)
            Id = ruleId
            Path = rulePath
            Recurse = recurseLevel
            AgeDays = ageLimit
            NamePattern = pattern
        End Sub
    End Structure
End Module
