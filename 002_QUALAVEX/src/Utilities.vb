' Unpacks compressed data and archives, and collects a drive's identity and health figures into
' one delimited string. ArchiveUtils turns a BZip2 byte array into UTF-8 text and extracts a zip
' file entry by entry, using IsInsideFolder to drop any entry whose resolved path leaves the
' target folder. DriveInfoReader first asks each inventory plugin for a ready answer, then falls
' back to raw device commands sent through Utilities.LibWrap. If those yield no attribute rows, it
' runs an external tool and parses the tool's output with regular expressions. Separators and all
' fixed text come from StringTable, so the output layout is set by that table's entries.
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions, System.Text
Imports ICSharpCode
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports MiriTix

''' <summary>
''' Stateless helpers: each method works only on its arguments and the file system.
''' </summary>
Module ArchiveUtils

    ''' <summary>
    ''' Decodes a whole BZip2 payload as UTF-8; length must be the uncompressed byte count, since
    ''' the buffer is sized from it and a single Read fills it.
    ''' </summary>
    Function DecompressBZip2ToString(ByVal data As Byte(), ByVal length As Long) As String
        Using input As New MemoryStream(data)

            Using bzip As New SharpZipLib.BZip2.BZip2InputStream(input)
                ' VB array bounds are inclusive, so length - 1 gives exactly length bytes; length
                ' 0 gives an empty array.
                Dim buffer(length - 1) As Byte
                bzip.Read(buffer, 0, length)
                bzip.Close()
                input.Close()
                DecompressBZip2ToString = Encoding.UTF8.GetString(buffer)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Errors from opening or reading the archive are caught and logged, and the return value is 0
    ''' on every path; entries written before a failure stay on disk.
    ''' </summary>
    Public Function ExtractZipArchive(ByVal zipPath As String, ByVal targetFolder As String) As Integer
        Dim result As Integer = 0

        Try
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.GetString(250395), zipPath, targetFolder))
            ' ZipInputStream reads entries one after another, so each entry's data is copied out
            ' fully before GetNextEntry moves on.
            Using zipStream As ZipInputStream = New ZipInputStream(File.OpenRead(zipPath))
                Dim entry As ZipEntry = zipStream.GetNextEntry()

                Do While entry IsNot Nothing
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.NormalActivity, StringTable.GetString(250426) & entry.Name)

                    ' Plain concatenation, so targetFolder needs a trailing separator: "C:\out\" &
                    ' "a\b.txt" gives "C:\out\a\b.txt", while "C:\out" would give "C:\outa\b.txt".
                    Dim destination As String = targetFolder & entry.Name

                    ' Entries whose full path falls outside the target are skipped without a log
                    ' line, and extraction goes on with the next entry.
                    If IsInsideFolder(targetFolder, destination) Then
                        ' Runs for directory entries too, so folders listed in the archive are
                        ' created even when empty; CreateDirectory does nothing if the folder
                        ' exists.
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destination)))
                        If Not entry.IsDirectory Then
                        Using output = File.Create(destination)
                            Dim count As Long = entry.Size
                            ' Size is negative when the entry header does not record it, so a
                            ' fixed chunk size is used instead.
                            If count < 0 Then
                                count = 4095
                            End If
                            ' The bound is entry.Size, or 4095 when the size is unknown, so the
                            ' buffer holds one byte more. The loop below keeps reading until Read
                            ' returns 0, so one read need not fill it.
                            Dim buffer(count) As Byte
                            count = zipStream.Read(buffer, 0, buffer.Length)

                            ' Read returns 0 at the end of the current entry, which ends the copy;
                            ' the inner If repeats the loop condition.
                            Do While count > 0
                                If count > 0 Then
                                    output.Write(buffer, 0, count)
                                End If

                                count = zipStream.Read(buffer, 0, buffer.Length)
                            Loop

                            output.Close()
                        End Using
                        End If
                    End If

                    entry = zipStream.GetNextEntry()
                Loop
            End Using

        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, StringTable.GetString(250400) & zipPath & StringTable.GetString(15233) & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Tests by prefix on fully resolved paths, so ".." segments are collapsed first: with root
    ''' "C:\out\", "C:\out\..\x" resolves to "C:\x" and returns False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal folder As String, ByVal filePath As String) As Boolean
        Dim root As String
        ' With no folder the current directory is used, and a trailing separator is added so a
        ' sibling such as "C:\outer" cannot match a root of "C:\out".
        If String.IsNullOrEmpty(folder) Then
            root = Directory.GetCurrentDirectory()
            If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                root &= Path.DirectorySeparatorChar
            End If
        Else
            ' Here the folder keeps whatever trailing separator the caller gave, and a relative
            ' folder is resolved against the current directory.
            root = Path.GetFullPath(folder)
        End If

        ' The comparison is ordinal but ignores case, so paths that differ only in letter case
        ' still count as inside.
        Return Path.GetFullPath(filePath).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
End Module

''' <summary>
''' Builds a text record of one drive's identity fields and attribute values, chosen by drive
''' number.
''' </summary>
Module DriveInfoReader

    '''-------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the smart stats.
    ''' </summary>
    ''' <param name="DriveNumber">The drive number.</param>
    ''' <param name="Platform">The platform.</param>
    ''' <param name="LoopCount">The loop count.</param>
    ''' <param name="ModelNo">The model no.</param>
    '''-------------------------------------------------------------------------
    Public Function ReadDriveIdentity(ByVal DriveNumber As Integer, ByVal Platform As Integer, ByVal LoopCount As Integer, ByVal ModelNo As String) As String
        ' The first plugin to return a non-null status ends the search; an exception from any
        ' plugin ends the loop and falls through to the device path below.
        Try
            For Each _Inventory As EvvaLin.Interfaces.IInventory In Main.ObjPlugin.InventoryPlugin
                Dim _DriveSmartStats As String = _Inventory.SmartStatus(DriveNumber.ToString())

                If _DriveSmartStats IsNot Nothing Then
                    Return _DriveSmartStats
                End If
            Next
        Catch
            ' Error getting the inventory stats. Just move along...
        End Try

        ' Stays empty when the compatibility check fails, so the method then returns an empty
        ' string.
        Dim _sb As New StringBuilder(1000)
        Dim _NewModelName As String = ""

        If CompatibilityChecker.CheckCompatibility(MeldeLix.Constants.modEnums.Compatiblity.SmartMonitor) Then
            Dim Connected As Boolean = False
            Dim returnBytes As Integer

            Try
                Dim sci As New Utilities.SENDCMDINPARAMS()
                Dim sco As New Utilities.SENDCMDOUTPARAMS()

                Dim DriverHandle As Integer

                ' On NT platforms the device name carries the drive number and is opened for read
                ' and write with shared access; other platforms open one fixed name.
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    DriverHandle = Utilities.LibWrap.CreateFile(StringTable.GetString(250570) & DriveNumber, &HC0000000, 3, 0, 3, 0, 0)
                Else
                    DriverHandle = Utilities.LibWrap.CreateFile(StringTable.GetString(250616), 0, 0, 0, 1, 0, 0)
                End If

                ' CreateFile returns -1 on failure; each error branch below replaces the builder's
                ' content with the same error text.
                If DriverHandle <> -1 Then
                    sci.bDriveNumber = CByte(DriveNumber)
                    ' cBufferSize tells the driver the size of the output structure, so it is
                    ' taken from the marshalled size of sco.
                    sci.cBufferSize = SizeOf(sco)
                    ' The shift binds tighter than Or, so DriveNumber 0 gives &HA0 and 1 gives
                    ' &HB0; larger numbers set higher bits too.
                    sci.irDriveRegs.bDriveHeadReg = &HA0 Or DriveNumber << 4 ' Hop into the proper drive (Master,Slave)
                    sci.irDriveRegs.bCommandReg = &HEC

                    sci.irDriveRegs.bSectorCountReg = 1
                    sci.irDriveRegs.bSectorNumberReg = 1

                    ' A nonzero result means sco.ids was filled; serial, model and firmware are
                    ' each byte-swapped, sanitized and followed by the same separator.
                    If Utilities.LibWrap.DeviceIoControl(DriverHandle, &H7C088, sci, SizeOf(sci), sco, SizeOf(sco), returnBytes, 0) <> 0 Then
                        _sb.Append(CommandBuilder.Sanitize(SwapBytes(sco.ids.sSerialNumber)))
                        _sb.Append(StringTable.GetString(35341))
                        _sb.Append(CommandBuilder.Sanitize(SwapBytes(sco.ids.sModelNumber)))
                        _sb.Append(StringTable.GetString(35341))
                        _sb.Append(CommandBuilder.Sanitize(SwapBytes(sco.ids.sFirmwareRev)))
                        _sb.Append(StringTable.GetString(35341))

                        ' Fresh structures are built for each command, so register values and
                        ' output from the previous call do not carry into the next.
                        sco = Nothing
                        sci = Nothing

                        ' retrieve attributes.
                        sci = New Utilities.SENDCMDINPARAMS()
                        sco = New Utilities.SENDCMDOUTPARAMS()

                        sci.bDriveNumber = CByte(DriveNumber)
                        sci.cBufferSize = SizeOf(sco)

                        ' This command differs from the two that follow mainly in the features
                        ' register, and its success gates both of them.
                        sci.irDriveRegs.bFeaturesReg = &HD8
                        sci.irDriveRegs.bDriveHeadReg = &HA0 Or DriveNumber << 4 ' Hop into the proper drive (Master,Slave)
                        sci.irDriveRegs.bCommandReg = &HB0
                        sci.irDriveRegs.bSectorCountReg = 1
                        sci.irDriveRegs.bSectorNumberReg = 1
                        sci.irDriveRegs.bCylLowReg = &H4F
                        sci.irDriveRegs.bCylHighReg = &HC2

                        Try
                            If Utilities.LibWrap.DeviceIoControl(DriverHandle, &H7C084, sci, SizeOf(sci), sco, SizeOf(sco), returnBytes, 0) <> 0 Then
                                sco = Nothing
                                sci = Nothing

                                sci = New Utilities.SENDCMDINPARAMS()
                                sco = New Utilities.SENDCMDOUTPARAMS()

                                ' sco2 and sco3 take the outputs of the next two commands, which
                                ' the attribute loop reads side by side.
                                Dim sco2 As New Utilities.SENDCMDOUTPARAMS2()
                                returnBytes = 0

                                sci.bDriveNumber = CByte(DriveNumber)
                                sci.cBufferSize = 531

                                sci.irDriveRegs.bFeaturesReg = &HD0
                                sci.irDriveRegs.bDriveHeadReg = &HA0 Or DriveNumber << 4 ' Hop into the proper drive (Master,Slave)
                                sci.irDriveRegs.bCommandReg = &HB0

                                sci.irDriveRegs.bSectorCountReg = 1
                                sci.irDriveRegs.bSectorNumberReg = 1
                                sci.irDriveRegs.bCylLowReg = &H4F
                                sci.irDriveRegs.bCylHighReg = &HC2

                                ' An exception from this read is swallowed and the sequence goes
                                ' on to the second read.
                                Try
                                    Utilities.LibWrap.DeviceIoControl5(DriverHandle, &H7C088, sci, SizeOf(sci), sco2, SizeOf(sco2), returnBytes, 0)
                                Catch threshold As Exception
                                End Try

                                sco = Nothing
                                sci = Nothing

                                sci = New Utilities.SENDCMDINPARAMS()
                                sco = New Utilities.SENDCMDOUTPARAMS()
                                Dim sco3 As New Utilities.SENDCMDOUTPARAMS2()
                                returnBytes = 0

                                sci.bDriveNumber = CByte(DriveNumber)
                                sci.cBufferSize = 532

                                sci.irDriveRegs.bFeaturesReg = &HD1
                                sci.irDriveRegs.bDriveHeadReg = &HA0 Or DriveNumber << 4 ' Hop into the proper drive (Master,Slave)
                                sci.irDriveRegs.bCommandReg = &HB0
                                sci.irDriveRegs.bSectorCountReg = 1
                                sci.irDriveRegs.bSectorNumberReg = 1
                                sci.irDriveRegs.bCylLowReg = &H4F
                                sci.irDriveRegs.bCylHighReg = &HC2

                                Utilities.LibWrap.DeviceIoControl5(DriverHandle, &H7C088, sci, SizeOf(sci), sco3, SizeOf(sco3), returnBytes, 0)

                                ' Collect the values of the raw SMART data
                                For i As Integer = 0 To 29
                                    If sco2.buffer(2 + i * 12) > 0 Then
                                        ' A single nonzero slot marks the drive as read, which
                                        ' turns off the external-tool fallback below.
                                        Connected = True
                                        _sb.Append(sco2.buffer(2 + i * 12))
                                        _sb.Append(StringTable.GetString(33910))
                                        _sb.Append(sco2.buffer(5 + i * 12))
                                        _sb.Append(StringTable.GetString(33910))
                                        _sb.Append(sco2.buffer(6 + i * 12))
                                        _sb.Append(StringTable.GetString(33910))
                                        _sb.Append(sco3.buffer(3 + i * 12))
                                        _sb.Append(StringTable.GetString(33910))
                                        ' BitConverter reads the four bytes in the machine's byte
                                        ' order.
                                        _sb.Append(BitConverter.ToInt32(sco2.buffer, 7 + i * 12))
                                        _sb.Append(StringTable.GetString(59566))
                                    End If
                                Next
                            Else
                                ' The failure text follows the identity fields already gathered
                                ' rather than replacing them.
                                _sb.Append(StringTable.GetString(250613))
                            End If

                        Catch ex As Exception
                            _sb.Append(StringTable.GetString(250613))
                        End Try

                    Else
                        _sb = New StringBuilder(StringTable.GetString(139778))
                    End If

                Else
                    _sb = New StringBuilder(StringTable.GetString(139778))
                End If

                sco = Nothing
                sci = Nothing

                Utilities.LibWrap.CloseHandle(DriverHandle)
            Catch ex As Exception
                _sb = New StringBuilder(StringTable.GetString(139778))
            End Try

            Try

                'only do smartctl if no smart attributes could be read
                If (Connected = False) Then
                    ' Choose is one-based, so DriveNumber 0 picks the first string; outside 0 to
                    ' 25 it returns Nothing, which CStr turns into an empty string, leaving only
                    ' the prefix.
                    _NewModelName = StringTable.GetString(250595) & CStr(Choose(DriveNumber + 1, StringTable.GetString(179191), StringTable.GetString(179189), StringTable.GetString(187626), StringTable.GetString(35401), StringTable.GetString(235978), StringTable.GetString(35371), StringTable.GetString(179270), StringTable.GetString(62842), StringTable.GetString(62814), StringTable.GetString(250523), StringTable.GetString(250521), StringTable.GetString(75671), StringTable.GetString(179268), StringTable.GetString(75669), StringTable.GetString(250527), StringTable.GetString(62798), StringTable.GetString(235988), StringTable.GetString(250525), StringTable.GetString(75659), StringTable.GetString(179264), StringTable.GetString(39859), StringTable.GetString(60783), StringTable.GetString(250515), StringTable.GetString(62747), StringTable.GetString(171722), StringTable.GetString(250513)))

                    ' The external tool is started only when its executable exists under the base
                    ' path.
                    If _NewModelName <> "" AndAlso File.Exists(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.GetString(250519))) Then

                        AgentMaintenance.WriteLog(StringTable.GetString(250497) & _NewModelName, True, False)

                        Dim ExitCode As Integer = 0
                        ' Up to four runs with different argument suffixes are tried in turn,
                        ' stopping once the output holds both marker strings; the fourth run also
                        ' replaces the prefix in the name.
                        Dim ReturnData As String = Processes.RunProcess(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.GetString(250519)), StringTable.GetString(250548) & _NewModelName & StringTable.GetString(250537), ExitCode, "", True, "", "", "", False)
                        If ReturnData.IndexOf(StringTable.GetString(250713)) = -1 OrElse ReturnData.IndexOf(StringTable.GetString(250738)) = -1 Then
                            ExitCode = 0
                            ReturnData = Processes.RunProcess(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.GetString(250519)), StringTable.GetString(250548) & _NewModelName & StringTable.GetString(250653), ExitCode, "", True, "", "", "", False)

                            If ReturnData.IndexOf(StringTable.GetString(250713)) = -1 OrElse ReturnData.IndexOf(StringTable.GetString(250738)) = -1 Then
                                ExitCode = 0
                                ReturnData = Processes.RunProcess(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.GetString(250519)), StringTable.GetString(250548) & _NewModelName & StringTable.GetString(250637), ExitCode, "", True, "", "", "", False)

                                If ReturnData.IndexOf(StringTable.GetString(250713)) = -1 OrElse ReturnData.IndexOf(StringTable.GetString(250738)) = -1 Then
                                    ExitCode = 0
                                    ReturnData = Processes.RunProcess(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.GetString(250519)), StringTable.GetString(250548) & _NewModelName.Replace(StringTable.GetString(250595), StringTable.GetString(250682)) & StringTable.GetString(40955), ExitCode, "", True, "", "", "", False)
                                End If
                            End If
                        End If

                        ' Only the first marker is needed to use the output; the attribute table
                        ' below also needs the second.
                        If ReturnData.IndexOf(StringTable.GetString(250713)) <> -1 Then
                            ' Tool output replaces everything gathered from the device calls.
                            _sb = New StringBuilder(1000)
                            Try
                                ' A failed match yields an empty Groups(1), so the field is left
                                ' blank; the Catch still writes the separator if matching throws.
                                _sb.Append(Regex.Match(ReturnData, StringTable.GetString(250674)).Groups(1).ToString & StringTable.GetString(35341))
                            Catch
                                _sb.Append(StringTable.GetString(35341))
                            End Try

                            Try
                                _sb.Append(Regex.Match(ReturnData, StringTable.GetString(250845)).Groups(1).ToString & StringTable.GetString(35341))
                            Catch
                                _sb.Append(StringTable.GetString(35341))
                            End Try

                            Try
                                _sb.Append(Regex.Match(ReturnData, StringTable.GetString(250879)).Groups(1).ToString & StringTable.GetString(35341))
                            Catch
                                _sb.Append(StringTable.GetString(35341))
                            End Try

                            Dim iOffset As Integer = ReturnData.IndexOf(StringTable.GetString(250738))
                            If iOffset > 0 Then
                                Try
                                    ' Skips a fixed 30 characters from the start of the marker
                                    ' before matching rows; a shorter remainder throws and lands
                                    ' in the Catch.
                                    ReturnData = ReturnData.Substring(iOffset + 30)
                                    For Each regexm As Match In Regex.Matches(ReturnData, StringTable.GetString(250781))
                                        ' Each matched row adds five captured groups in the same
                                        ' separator layout the device loop uses.
                                        _sb.Append(regexm.Groups(1).ToString & StringTable.GetString(33910) & regexm.Groups(2).ToString & StringTable.GetString(33910) & regexm.Groups(3).ToString & StringTable.GetString(33910) & regexm.Groups(4).ToString & StringTable.GetString(33910) & regexm.Groups(5).ToString & StringTable.GetString(59566))
                                    Next
                                Catch
                                    _sb.Append(StringTable.GetString(250960))
                                End Try
                            Else
                                _sb.Append(StringTable.GetString(250960))
                            End If
                        Else
                            ' Appended to the existing builder, so identity text already there
                            ' stays ahead of the error text.
                            _sb.Append(StringTable.GetString(139778))
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Traces the exception with the call's arguments, then drops any partial result.
                Diagnostics2.Tracer.WriteTraceException(ex, StringTable.GetString(250959), New Object() {DriveNumber, Platform, LoopCount, ModelNo})
                AgentMaintenance.WriteLog(StringTable.GetString(251097) & ex.Message, True, False)
                _sb = New StringBuilder(StringTable.GetString(139778))
            End Try
        End If

        Return _sb.ToString()
    End Function

    ''' <summary>
    ''' Swaps each pair of characters in place, so the caller's array changes; "BADC" becomes
    ''' "ABCD", and an odd last character stays put before the result is trimmed.
    ''' </summary>
    Private Function SwapBytes(ByVal chars As Char()) As String
        'change it around
        For index As Integer = 0 To chars.Length - 2 Step 2
            Array.Reverse(chars, index, 2)
        Next

        Return New String(chars).Trim
    End Function
End Module
