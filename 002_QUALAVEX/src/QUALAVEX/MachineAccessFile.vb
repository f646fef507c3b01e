' Answers file and folder queries for a remote agent host as strings. CheckFile dispatches on a
' CheckType name to report one path's existence, timestamps, size, version, text, hash or a
' multi-line detail block, and passes "&"-joined path pairs to CompareFiles. CompareFiles reads
' the same property from two existing files and answers "Y" or "N". Both use EvvaLinHashFile,
' which turns a whole file's digest into uppercase hex. Problems come back as message text rather
' than exceptions, and the ByRef ErrorLevel is only ever written as 0.
Imports System.IO
Imports System.Text
Imports MeldeLix.Utilities

Namespace QUALAVEX
Public Class MachineAccessFile
    ''' <summary>
    ''' Returns "Y" when the chosen property matches on both files and "N" when it differs, but only
    ''' when both paths exist as files; a CheckType that matches no case leaves the result as an
    ''' empty string.
    ''' </summary>
    Public Shared Function CompareFiles(ByVal rah As IRemoteAgentHost, ByVal CheckType As String, ByVal FileName1 As String, ByVal FileName2 As String, Optional ByRef ErrorLevel As Integer = 0) As String
        CompareFiles = ""
        Try
            If (File.Exists(FileName1) AndAlso File.Exists(FileName2)) Then
                Select Case CheckType
                    Case "Created"
                        ' Timestamps are compared as local DateTime values at full tick precision,
                        ' so two files created a fraction of a second apart answer "N".
                        If (File.GetCreationTime(FileName1) = File.GetCreationTime(FileName2)) Then
                            CompareFiles = "Y"
                        Else
                            CompareFiles = "N"
                        End If
                    Case "Modified"
                        If (File.GetLastWriteTime(FileName1) = File.GetLastWriteTime(FileName2)) Then
                            CompareFiles = "Y"
                        Else
                            CompareFiles = "N"
                        End If
                    Case "Accessed"
                        If (File.GetLastAccessTime(FileName1) = File.GetLastAccessTime(FileName2)) Then
                            CompareFiles = "Y"
                        Else
                            CompareFiles = "N"
                        End If
                    Case "Version"
                        Dim FileVerInfo1 As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileName1)
                        Dim FileVerInfo2 As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileName2)
                        ' FileVersion is the version string from the file's version resource; when
                        ' neither file has one, both give Nothing, which VB string equality treats
                        ' as equal.
                        If (FileVerInfo1.FileVersion = FileVerInfo2.FileVersion) Then
                            CompareFiles = "Y"
                        Else
                            CompareFiles = "N"
                        End If
                    Case "Text"
                        ' Both files are read whole into memory and decoded, so files whose bytes
                        ' differ only in a byte order mark can still compare equal as text.
                        Dim File1Text As String = File.ReadAllText(FileName1)
                        Dim File2Text As String = File.ReadAllText(FileName2)
                        If (File1Text = File2Text) Then
                            CompareFiles = "Y"
                        Else
                            CompareFiles = "N"
                        End If
                        File2Text = ""
                    Case "Size"
                        Dim File1Info As FileInfo = New FileInfo(FileName1)
                        Dim File2Info As FileInfo = New FileInfo(FileName2)
                        ' Length is a byte count, so equal sizes say nothing about equal content.
                        If (File1Info.Length = File2Info.Length) Then
                            CompareFiles = "Y"
                        Else
                            CompareFiles = "N"
                        End If
                        File2Info = Nothing
                    Case "Hash"
                        ' Compares the hex digest strings from EvvaLinHashFile, which gives an
                        ' empty string for a file that does not exist.
                        If (MachineAccessFile.EvvaLinHashFile(rah, FileName1) = MachineAccessFile.EvvaLinHashFile(rah, FileName2)) Then
                            CompareFiles = "Y"
                        Else
                            CompareFiles = "N"
                        End If
                End Select
                ErrorLevel = 0
            ElseIf File.Exists(FileName1) Then
                CompareFiles = "File doesn't exist: "
            ElseIf File.Exists(FileName2) Then
                CompareFiles = "File doesn't exist: "
            Else
                CompareFiles = "Both files don't exist"
            End If
        Catch ex As Exception
            ' Any exception from the file APIs, such as denied access, becomes message text, and
            ' ErrorLevel keeps the value it had on entry.
            CompareFiles = "An error has occured: " + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Named CheckTypes are tested before the numeric branch, and only a numeric CheckType reaches
    ''' CInt; the other names go on to the file and folder checks.
    ''' </summary>
    Public Shared Function CheckFile(ByVal rah As IRemoteAgentHost, ByVal CheckType As String, ByVal FileName As String, Optional ByRef ErrorLevel As Integer = 0) As String
        CheckFile = ""
        Try
            If (CheckType = "Exists") AndAlso (File.Exists(FileName) OrElse Directory.Exists(FileName)) Then
                ' Echoes the name of a file or folder that exists; a missing one is reported below.
                CheckFile = FileName
                ErrorLevel = 0
            ElseIf (CheckType = "Hash") Then
                ' An empty result means the file was not found, and ErrorLevel is then left
                ' unchanged.
                CheckFile = MachineAccessFile.EvvaLinHashFile(rah, FileName)
                If (Not String.IsNullOrEmpty(CheckFile)) Then
                    ErrorLevel = 0
                End If
            ElseIf (CheckType = "Details") Then
                ' Each line ends in CrLf; for a path that is not a file, such as a folder, the
                ' block stays empty.
                Dim FileAttributes As String = ""
                If (File.Exists(FileName)) Then
                    FileAttributes += "File name: " + Path.GetFileName(FileName) + ControlChars.CrLf
                    FileAttributes += "File last modified: " + File.GetLastWriteTime(FileName).ToString + ControlChars.CrLf
                    FileAttributes += "File created: " + File.GetCreationTime(FileName).ToString + ControlChars.CrLf
                    ' Size and version each sit in their own Try, so a failure drops only that
                    ' line and keeps the lines already built. For example, a file with no version
                    ' string has a FileVersion of Nothing, and calling ToString on it throws.
                    Try
                        Dim FileInfo As FileInfo = New FileInfo(FileName)
                        FileAttributes += "File size: " + FileInfo.Length.ToString + ControlChars.CrLf
                        FileInfo = Nothing
                    Catch
                    End Try
                    Try
                        Dim FileVerInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileName)
                        FileAttributes += "File version: " + FileVerInfo.FileVersion.ToString + ControlChars.CrLf
                        FileVerInfo = Nothing
                    Catch
                    End Try
                End If
                CheckFile = FileAttributes
                If (Not String.IsNullOrEmpty(CheckFile)) Then
                    ErrorLevel = 0
                End If
            ElseIf (IsNumeric(CheckType) AndAlso CInt(CheckType) > 6) Then
                ' Expects two paths joined by "&", so "a.txt&b.txt" gives "a.txt" and "b.txt";
                ' parts after the second are ignored, and a single path gives the invalid-criteria
                ' message.
                Dim Files As String() = FileName.Split("&"c)
                If (Files.Length > 1) Then
                    ' The numeric CheckType is handed on unchanged as CompareFiles' CheckType,
                    ' together with this method's ErrorLevel.
                    CheckFile = MachineAccessFile.CompareFiles(rah, CheckType, SystemTasks.ExpandEvvaLinPath(Files(0)), SystemTasks.ExpandEvvaLinPath(Files(1)), ErrorLevel)
                Else
                    CheckFile = "Invalid compare criteria."
                End If
            ElseIf File.Exists(FileName) Then
                Select Case CheckType
                    Case "Accessed"
                        CheckFile = File.GetLastWriteTime(FileName).ToString
                    Case "Version"
                        CheckFile = FileVersionInfo.GetVersionInfo(FileName).FileVersion
                    Case "Size"
                        Dim FileInfo As FileInfo = New FileInfo(FileName)
                        CheckFile = FileInfo.Length.ToString
                    Case "Created"
                        CheckFile = File.GetCreationTime(FileName).ToString
                    Case "Text"
                        CheckFile = File.ReadAllText(FileName)
                    Case Else
                        CheckFile = "Invalid CheckType parameter."
                End Select
                ErrorLevel = 0
            ElseIf Directory.Exists(FileName) Then
                Select Case CheckType
                    Case "Accessed"
                        CheckFile = Directory.GetLastWriteTime(FileName).ToString
                    Case "Size"
                        Dim directoryInfo As DirectoryInfo = New DirectoryInfo(FileName)
                        ' For a folder, Size is the number of files directly inside it, not a byte
                        ' total; subfolders and the files within them are not counted.
                        CheckFile = directoryInfo.GetFiles.Length.ToString
                    Case "Created"
                        CheckFile = Directory.GetCreationTime(FileName).ToString
                    Case Else
                        CheckFile = "Invalid CheckType parameter."
                End Select
                ErrorLevel = 0
            Else
                ' A missing path is treated as a normal answer, so ErrorLevel is still set to 0.
                CheckFile = "File/Folder doesn't exist."
                ErrorLevel = 0
            End If
        Catch ex As Exception
            CheckFile = "An error has occured: " + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the file's digest as uppercase hex with two digits per byte, or an empty string if
    ''' the file does not exist; the whole file is first loaded into one byte array.
    ''' </summary>
    Public Shared Function EvvaLinHashFile(ByVal mah As IRemoteAgentHost, ByVal FileName As String) As String
        EvvaLinHashFile = "" ' Initialize the returned value.
        If (File.Exists(FileName)) Then
            Using streamLocal As FileStream = File.OpenRead(FileName) ' Use and wrap the filestream.
                ' CInt on Length throws OverflowException for a file longer than Integer.MaxValue
                ' bytes; CheckFile and CompareFiles turn that exception into their error message.
                Dim BytesFromFile As Byte() = New Byte(CInt(streamLocal.Length) - 1) {}
                streamLocal.Read(BytesFromFile, 0, BytesFromFile.Length)
                streamLocal.Close()
                Try
                    Dim Hash As EvvaLinHash = New EvvaLinHash()
                    Hash.ComputeHash(BytesFromFile)
                    Dim HashBuilder As StringBuilder = New StringBuilder() ' String Builder
                    Dim HashBytes As Byte() = Hash.GetDigestBytes
                    Dim IteratorMax As Integer = HashBytes.Length - 1
                    For Iterator As Integer = 0 To IteratorMax
                        ' X2 pads each byte to two uppercase hex digits, so byte 10 becomes "0A"
                        ' and the string is twice as long as the digest.
                        HashBuilder.Append(HashBytes(Iterator).ToString("X2"))
                    Next
                    EvvaLinHashFile = HashBuilder.ToString
                Finally
                End Try
            End Using
        End If
    End Function
End Class
End Namespace
