Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports GALRIZO.System.Wrappers.IO
Imports System.Text.RegularExpressions

Namespace QUALAVEX
''' <summary>
''' Scans configured folders for files that are old enough and match a regular expression,
''' optionally deletes them, and returns a byte total as a string. CleanDisk waits for the
''' UpdatingConfig flag to clear, then reads the list of DiskCleanUp entries. It writes a progress
''' log to DiskCleanup.txt under BasePath and overwrites it on each run. Each entry goes to
''' CleanDirectory, which handles qualifying files and, when SubDirs is above zero, recurses through
''' TraverseAndCleanAllSubfoldersInDirectory, removing subfolders left empty whose path matches. The
''' shared visitedPaths list, cleared per run, stops a folder being scanned twice when entries
''' overlap or wildcards expand to the same place.
''' </summary>
Module modDiskCleanUp
    ''' <summary>
    ''' Holds the lowercased full paths scanned during the current CleanDisk run; entries, wildcard
    ''' expansion and recursion all share it.
    ''' </summary>
    Private visitedPaths As New List(Of String)

    Friend Function CleanDisk(CleanUp As Boolean) As String
        Dim SizeInBytes As Double
        ' Paired with EnableWOW after the Try, which still runs when a general error is caught
        ' here.
        ModCompatiblity.DisableWOW()
        Try
            ' Polls every 200 ms until UpdatingConfig is false before the cleanup list is read.
            While UpdatingConfig
                Thread.Sleep(200)
            End While

            If GlobalSettings(GSettings.FolderCleanup) IsNot Nothing Then
                Dim TempLocations As ArrayList = CType(GlobalSettings(GSettings.FolderCleanup), ArrayList)

                visitedPaths.Clear()
                Using cln As New StreamWriter(SystemCmds.ExpandEnvironment(BasePath & "\DiskCleanup.txt"), False)
                    cln.AutoFlush = True
                    For Each UtilObj As Object In TempLocations
                        Dim cleanObj As DiskCleanUp = CType(UtilObj, DiskCleanUp)
                        ' Entries whose location is literally %windir%, in any case, are skipped
                        ' before any expansion takes place.
                        If cleanObj.Location.ToLower <> "%windir%" Then
                            Dim path = SystemCmds.ExpandEnvironment(cleanObj.Location).Replace("\\", "\")

                            ' Also rejects "." and "..", and any path ending in system32 even with
                            ' a trailing * or \. For example, "C:\Windows\System32\*" trims to a
                            ' path ending in "system32" and is skipped.
                            If path <> "." AndAlso path <> ".." AndAlso Not path.ToLower.TrimEnd("*"c).TrimEnd("\"c).EndsWith("system32") Then
                                If path.IndexOf("*"c) = -1 Then
                                    cln.WriteLine(String.Format("Starting scan on path: {0}. Days to keep: {1}. Subfolders: {2}. Pattern: {3}", path, cleanObj.Keep, cleanObj.SubDirs, cleanObj.Match))
                                    Try
                                        If visitedPaths.Contains(path.ToLowerInvariant()) Then
                                            cln.WriteLine($"-- Already scanned path {path}. Skipping.")
                                            ' Continue For still runs the Finally block below
                                            ' before moving on to the next entry.
                                            Continue For
                                        End If
                                        visitedPaths.Add(path.ToLowerInvariant())
                                        SizeInBytes += CleanDirectory(path, cleanObj, CleanUp, cln)
                                    Catch ex As UnauthorizedAccessException
                                        cln.WriteLine("---- Error: Unauthorized access to " & path)
                                    Finally
                                        Threading.Thread.Sleep(0)
                                    End Try
                                Else
                                    cln.WriteLine(String.Format("Starting scan on subitems of path {0}. Days to keep: {1}. Subfolders: {2}. Pattern: {3}", path, cleanObj.Keep, cleanObj.SubDirs, cleanObj.Match))
                                    Dim recursivePath = String.Empty

                                    Dim recursiveDirName As String = path
                                    ' The first * stands for every immediate subfolder of the part
                                    ' before it. "C:\Users\*\AppData\Local\Temp" gives subItem
                                    ' "\AppData\Local\Temp", and each user folder, such as
                                    ' "C:\Users\Public", gets that tail appended and scanned.
                                    Dim subItem As String = path.Substring(path.IndexOf("*"c) + 1)
                                    ' Removing subItem plus one character drops the * as well: 29
                                    ' - 19 - 1 = 9 characters leaves "C:\Users\".
                                    path = path.Substring(0, path.Length - subItem.Length - 1)
                                    Try
                                        If Directory.Exists(path) Then
                                            For Each subDirectory As String In Directory.GetDirectories(path)
                                                recursivePath = $"{subDirectory}\{subItem.TrimStart("\"c)}"

                                                If visitedPaths.Contains(recursivePath.ToLowerInvariant()) Then
                                                    cln.WriteLine($"-- Already scanned {recursivePath}. Skipping.")
                                                Else
                                                    visitedPaths.Add(recursivePath.ToLowerInvariant())
                                                    SizeInBytes += CleanDirectory(recursivePath, cleanObj, CleanUp, cln)
                                                End If
                                            Next
                                        Else
                                            cln.WriteLine("-- Error: Path " & path & " does not exist. Skipping.")
                                        End If
                                    Catch ex As UnauthorizedAccessException
                                        ' recursiveDirName keeps the original wildcard path for
                                        ' this message, because path has been shortened by this
                                        ' point.
                                        cln.WriteLine("-- Error: Unauthorized access to " & recursiveDirName)
                                    Finally
                                        Threading.Thread.Sleep(0)
                                    End Try
                                End If
                                Thread.Sleep(1)
                            Else
                                cln.WriteLine(($"Path {path} is invalid. Skipping."))
                            End If
                        End If
                    Next
                    cln.Close()
                End Using
                TempLocations = Nothing
            End If
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modDiskCleanup - CleanDisk(CleanUp: {0})", CleanUp)
            LogError.LogAgentEvent(WTEventType.Information, 1, "Disk CleanUp " & ex.Message)
        End Try
        ModCompatiblity.EnableWOW()
        ' With CleanUp False, this is the size of all qualifying files. With CleanUp True, deleted
        ' files are subtracted, leaving the size of those that could not be removed: files of 100
        ' and 50 bytes where the 50-byte delete fails return "50".
        Return CStr(SizeInBytes)
    End Function


    ''' <summary>
    ''' One cleanup rule. Location may hold environment variables and one *. Keep is the minimum age
    ''' in days, with 0 meaning any age. SubDirs is only tested for being above zero, and Match is a
    ''' case-insensitive regular expression.
    ''' </summary>
    Structure DiskCleanUp
        Public id As Integer
        Public Location As String
        Public SubDirs As Integer
        Public Keep As Integer
        Public Match As String


        Public Sub New(i As Integer, l As String, s As Integer, k As Integer, m As String)
            id = i
            Location = l
            SubDirs = s
            Keep = k
            Match = m
        End Sub
    End Structure

    Public Function CleanDirectory(path As String, diskCleaner As DiskCleanUp, CleanUp As Boolean, sw As StreamWriter) As Double
        Dim sizeOfTempFilesInBytes As Double = 0
        Try
            If Directory.Exists(path) Then
                ' The running total is passed ByRef through both helpers, so bytes counted before
                ' an exception are still returned after the Catch logs it.
                DeleteAllFilesInDirectoryThatMeetRemovalCriteria(path, diskCleaner, CleanUp, sizeOfTempFilesInBytes, sw)

                ' Traverse subfolders
                If diskCleaner.SubDirs > 0 Then
                    ' Recursion depth is unlimited, because each subfolder goes back through
                    ' CleanDirectory, which tests SubDirs again.
                    TraverseAndCleanAllSubfoldersInDirectory(path, diskCleaner, CleanUp, sizeOfTempFilesInBytes, sw)
                End If
            Else
                sw.WriteLine("-- Error: Path " & path & " does not exist. Skipping.")
            End If
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modDiskCleanup - CleanDirectory(Path: ""{0}""; CleanUp: {1})", path, CleanUp)
            LogError.LogAgentEvent(WTEventType.Information, 1, "Disk Clean Dir Error: " & ex.Message)
        End Try
        Return sizeOfTempFilesInBytes
    End Function

    Public Sub TraverseAndCleanAllSubfoldersInDirectory(ByVal path As String, ByVal diskCleaner As DiskCleanUp, ByVal CleanUp As Boolean, ByRef sizeOfTempFilesInBytes As Double, sw As StreamWriter)
        For Each subfolder As String In Directory.GetDirectories(path)
            Dim directory As IDirectoryWrapper = New DirectoryWrapper()

            sw.WriteLine($"---- Scanning subfolder {subfolder}")

            If visitedPaths.Contains(subfolder.ToLowerInvariant()) Then
                sw.WriteLine($"------ Already scanned {subfolder}. Skipping.")
            Else
                visitedPaths.Add(subfolder.ToLowerInvariant())
                sizeOfTempFilesInBytes = CDbl(sizeOfTempFilesInBytes + CleanDirectory(subfolder, diskCleaner, CleanUp, sw))

                ' A subfolder is removed only when cleaning is on, it is empty after its own
                ' cleaning, and its full path, not just its name, matches the pattern.
                If CleanUp AndAlso (SubfolderIsEmpty(subfolder, directory) AndAlso SubfolderIsMatch(diskCleaner, subfolder)) Then
                    DeleteSubfolder(subfolder, sw)
                End If

                Threading.Thread.Sleep(0)
            End If
        Next subfolder
    End Sub

    Public Sub DeleteAllFilesInDirectoryThatMeetRemovalCriteria(ByVal path As String, diskCleaner As DiskCleanUp, ByVal CleanUp As Boolean, ByRef sizeOfTempFilesInBytes As Double, sw As StreamWriter)
        For Each file As FileInfo In New DirectoryInfo(path).GetFiles()
            Dim fileWrapper As IFileInfoWrapper = New FileInfoWrapper(file)

            If FileIsOlderThanKeepLimit(diskCleaner, fileWrapper) AndAlso
               FileIsMatch(diskCleaner, fileWrapper) Then

                ' Each qualifying file is counted first and subtracted again once DeleteFile
                ' reports success. The total thus keeps only files still on disk, or every
                ' qualifying file when CleanUp is False.
                sizeOfTempFilesInBytes = sizeOfTempFilesInBytes + file.Length

                If CleanUp AndAlso DeleteFile(file, sw) Then
                    sizeOfTempFilesInBytes = sizeOfTempFilesInBytes - file.Length
                End If
            End If

            ' Sleep(0) gives up the rest of the time slice to other ready threads during long
            ' scans.
            Threading.Thread.Sleep(0)
        Next
    End Sub

    ''' <summary>
    ''' Deletes a file and writes a description of the error message (if any) that occurs
    ''' </summary>
    ''' <param name="File">The file to delete</param>
    ''' <param name="sw">The log file to write to</param>
    ''' <returns>True if the file was deleted, false if an exception occured</returns>
    Public Function DeleteFile(File As FileInfo, sw As StreamWriter) As Boolean
        Try
            sw.WriteLine("---- Deleting File: " & File.FullName & " Days Old: " & Now.Subtract(File.LastWriteTime).TotalDays & " Size: " & File.Length)
            File.Delete()
            Return True
        Catch ex As Exception
            sw.WriteLine("------ Error: Unable to Delete File: " & File.FullName & " Days Old: " & Now.Subtract(File.LastWriteTime).TotalDays & " Size: " & File.Length & " Exception: " & ex.Message)
            ' A failed delete still counts as success if the file no longer reports as existing.
            Return Not File.Exists
        End Try
    End Function

    Public Sub DeleteSubfolder(ByVal subfolder As String, sw As StreamWriter)
        Try
            sw.WriteLine($"---- Deleting subfolder {subfolder}")
            ' Without the recursive flag, Directory.Delete throws on a non-empty folder; the error
            ' is logged and the scan continues.
            Directory.Delete(subfolder)
        Catch ex As Exception
            sw.WriteLine("------ Error: Unable to Delete Folder: " & subfolder & " Exception: " & ex.Message)
        End Try
    End Sub

    Public Function FileIsMatch(diskCleaner As DiskCleanUp, ByVal file As IFileInfoWrapper) As Boolean
        ' Tests the file name only. Regex.IsMatch finds the pattern anywhere in the name, so "tmp"
        ' matches "a.tmp.bak" unless the pattern is anchored.
        Return Regex.IsMatch(file.Name, diskCleaner.Match, RegexOptions.IgnoreCase)
    End Function

    Public Function FileIsOlderThanKeepLimit(diskCleaner As DiskCleanUp, ByVal file As IFileInfoWrapper) As Boolean
        ' Keep 0 turns the age test off, so every matching file qualifies.
        If diskCleaner.Keep <> 0 Then
            ' Age is measured from the last write time in fractional days. With Keep 7, a file
            ' written 8.5 days ago qualifies and one written 6.9 days ago does not.
            Return Now.Subtract(file.LastWriteTime).TotalDays >= diskCleaner.Keep
        End If

        ' Had to do this to avoid all files > 0 > returning false
        Return True
    End Function

    Public Function SubfolderIsEmpty(ByVal subfolder As String, directory As IDirectoryWrapper) As Boolean
        ' Any file or subfolder entry at all makes the folder count as non-empty.
        Return Not directory.GetFileSystemEntries(subfolder).Any()
    End Function

    Public Function SubfolderIsMatch(diskCleaner As DiskCleanUp, ByVal subfolder As String) As Boolean
        Return Regex.IsMatch(subfolder, diskCleaner.Match, RegexOptions.IgnoreCase)
    End Function
End Module
End Namespace
