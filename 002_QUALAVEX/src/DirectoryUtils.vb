' Builds a table from folder name to full folder path by listing the subfolders of several roots.
' The roots are a path read from an environment variable, the text of that path before a marker
' when the marker appears after its first character, and an expanded path when it exists. A name
' is added only once, so the first root holding it wins. A private recursive helper sums file
' sizes over a folder tree.
Imports System.IO

Module DirectoryUtils

    ''' <summary>
    ''' Compiles a hashtable of all of the setup folders
    ''' </summary>
    ''' <returns>Hashtable of ClientName-FolderPath</returns>
    ''' <remarks></remarks>
    Friend Function GetDirectoryIndex() As Hashtable
        Dim folders As New Hashtable

        Try

            CompatibilityChecker.PushBusy()

            Dim envPath As String = Environment.GetEnvironmentVariable(StringTable.GetString(246755))

            ' GetEnvironmentVariable gives Nothing for an unset variable, and VB compares Nothing
            ' as equal to empty text, so an unset or empty variable skips both environment roots.
            If envPath <> "" Then

                ' IndexOf must be greater than 0, so a marker at the very start is ignored; the
                ' text before the marker is scanned before the full path.
                If envPath.IndexOf(StringTable.GetString(246684)) > 0 Then
                    For Each folderPath As String In Directory.GetDirectories(envPath.Substring(0, envPath.IndexOf(StringTable.GetString(246684))))
                        ' LastIndexOf is zero-based and Mid is one-based, so adding 2 starts just
                        ' after the last separator: for a separator at index 4, Mid starts at
                        ' position 6, which is index 5. With no separator, Mid starts at position
                        ' 1 and keeps the whole path.
                        Dim folderName As String = Mid(folderPath, folderPath.LastIndexOf(StringTable.GetString(37746)) + 2)

                        ' Hashtable.Add throws on a duplicate key, so this check keeps the first
                        ' path found for each name.
                        If Not folders.Contains(folderName) Then
                            folders.Add(folderName, folderPath)
                        End If
                    Next

                End If

                ' GetDirectories throws if this path does not exist; the catch then returns the
                ' folders added so far.
                For Each folderPath As String In Directory.GetDirectories(envPath)
                    Dim folderName As String = Mid(folderPath, folderPath.LastIndexOf(StringTable.GetString(37746)) + 2)

                    If Not folders.Contains(folderName) Then
                        folders.Add(folderName, folderPath)
                    End If
                Next

            End If

            If Directory.Exists(SystemTasks.ExpandEvvaLinPath(StringTable.GetString(246679))) Then
                For Each folderPath As String In Directory.GetDirectories(SystemTasks.ExpandEvvaLinPath(StringTable.GetString(246679)))
                    Dim folderName As String = Mid(folderPath, folderPath.LastIndexOf(StringTable.GetString(37746)) + 2)

                    If Not folders.Contains(folderName) Then
                        folders.Add(folderName, folderPath)
                    End If
                Next


            End If

            If Directory.Exists(SystemTasks.ExpandEvvaLinPath(StringTable.GetString(246679))) Then
                For Each folderPath As String In Directory.GetDirectories(SystemTasks.ExpandEvvaLinPath(StringTable.GetString(246679)))
                    Dim folderName As String = Mid(folderPath, folderPath.LastIndexOf(StringTable.GetString(37746)) + 2)

                    If Not folders.Contains(folderName) Then
                        folders.Add(folderName, folderPath)
                    End If
                Next

            End If

            CompatibilityChecker.ReleaseBusy()

        Catch ex As Exception
            ' This second release means the PushBusy above is matched even when scanning throws.
            CompatibilityChecker.ReleaseBusy()
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.GetString(246715) & ex.Source & StringTable.GetString(39996) & ex.Message)
        End Try

        Return folders
    End Function

    ''' <summary>
    ''' Calculates the size of a folder and all its subfolders.
    ''' </summary>
    ''' <param name="folderPath">The folder to measure.</param>
    ''' <param name="includeSubfolders">Whether subfolders are counted too.</param>
    ''' <returns>The size in bytes, at least 1.</returns>
    ''' <remarks></remarks>
    Private Function GetFolderSize(ByVal folderPath As String, ByVal includeSubfolders As Boolean) As Long
        Dim size As Long = 0
        Dim file As System.IO.FileInfo

        Try
            If Directory.Exists(folderPath) Then
                ' GetFiles lists only this folder's own files; subfolders are reached through the
                ' recursion below.
                Dim files() As System.IO.FileInfo = (New System.IO.DirectoryInfo(folderPath)).GetFiles()

                For Each file In files
                    size = (size + file.Length)

                Next

                file = Nothing

                If includeSubfolders Then
                    Dim directories() As String = Directory.GetDirectories(folderPath)
                    Dim index As Integer

                    For index = 0 To directories.Length - 1
                        size += GetFolderSize(directories(index), True)

                        ' Yields the rest of the time slice between subfolders.
                        Threading.Thread.Sleep(0)
                    Next
                End If
            End If

        Catch
        End Try

        file = Nothing

        ' Every call returns at least 1, so empty or failing folders still add 1 each. For
        ' example, a folder with no files and two empty subfolders returns 2, and a missing path
        ' returns 1.
        Return Math.Max(1, size)
    End Function

End Module
