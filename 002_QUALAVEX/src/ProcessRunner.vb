' Runs an external program with a hidden window and redirected standard streams, optionally under
' other credentials, and returns its error text followed by its standard output. The constructor
' fully prepares a ProcessStartInfo. Execute starts the process, writes optional input, and starts
' two background threads that drain output and error through ReadStream into fields. It then polls
' the process, killing it when its CPU time stops advancing, joins the readers, joins their
' results and disposes the process, so each instance serves a single Execute call.
Imports System.Collections.Generic
Imports System.Security
Imports System.Threading

Friend Class ProcessRunner
    Implements IDisposable

    Private process As Process
    ''' <summary>
    ''' Kept after construction because ReadStream inspects its Arguments; Execute clears it once
    ''' the readers are joined.
    ''' </summary>
    Private startInfo As ProcessStartInfo
    ''' <summary>
    ''' Written by the error reader thread and read by Execute only after the join; ReadStream can
    ''' leave it Nothing when reading fails.
    ''' </summary>
    Private errorOutput As String = ""
    Private standardOutput As String = ""

    Public Sub New(ByVal fileName As String, ByVal arguments As String, Optional ByVal userName As String = "", Optional ByVal password As String = "", Optional ByVal domain As String = "")
        process = New Process
        startInfo = New ProcessStartInfo(fileName, arguments)
        startInfo.WindowStyle = ProcessWindowStyle.Hidden
        startInfo.CreateNoWindow = True
        ' Shell execution must be off both for stream redirection and for starting under another
        ' user name.
        startInfo.UseShellExecute = False
        startInfo.RedirectStandardOutput = True
        startInfo.RedirectStandardError = True
        startInfo.RedirectStandardInput = True
        If userName <> "" Then
            startInfo.LoadUserProfile = True
            startInfo.UserName = userName
            ' ProcessStartInfo accepts the password only as a SecureString, so the string is
            ' copied into one character by character.
            Dim lsPassword As SecureString = New SecureString
            Dim arrChars As Char() = password.ToCharArray()
            For Each Ch As Char In arrChars
                lsPassword.AppendChar(Ch)
            Next
            startInfo.Password = lsPassword
            startInfo.Domain = domain
        End If
        Try
            ' UsesUnicodeOutput picks UTF-16 or the code page 437 console encoding; if this choice
            ' throws, the streams keep their default encodings.
            If ProcessRunner2.UsesUnicodeOutput(fileName, arguments) Then
                startInfo.StandardErrorEncoding = System.Text.Encoding.Unicode
                startInfo.StandardOutputEncoding = System.Text.Encoding.Unicode
            Else
                startInfo.StandardErrorEncoding = System.Text.Encoding.GetEncoding(437)
                startInfo.StandardOutputEncoding = System.Text.Encoding.GetEncoding(437)
            End If
        Catch ex As Exception
        End Try
        ' When the path contains that string, the working directory becomes everything before its
        ' last occurrence.
        If fileName.IndexOf(StringTable.fmf(37746)) > -1 Then
            startInfo.WorkingDirectory = fileName.Substring(0, fileName.LastIndexOf(StringTable.fmf(37746)))
        End If
        startInfo.CreateNoWindow = True
        process.StartInfo = startInfo
    End Sub

    ' Implement IDisposable
    ' Do not make this method Overridable.
    ' A derived class should not be able to override this method.
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not (process Is Nothing) Then
            process.Dispose()
        End If
    End Sub

    Public Function Execute(Optional ByVal input As String = "", Optional ByVal killIfHung As Boolean = True, Optional ByRef exitCode As Integer = 0) As String
        Dim d As String
        Dim outputThread As Thread
        Dim errorThread As Thread
        ' Each stream is drained on its own thread so that a full pipe on one cannot stall the
        ' child while the other is read; background threads do not keep the application alive.
        outputThread = New Thread(AddressOf ReadOutput)
        errorThread = New Thread(AddressOf ReadError)
        outputThread.IsBackground = True
        errorThread.IsBackground = True
        Try
            process.Start()
            If input <> "" Then
                process.StandardInput.WriteLine(input)
                process.StandardInput.Flush()
            End If
            outputThread.Start()
            errorThread.Start()
            ' Setting priority can throw if the child exits between the check and the assignment,
            ' so failures are ignored.
            Try
                If Not process.HasExited Then
                    process.PriorityClass = ProcessPriorityClass.Idle
                    process.PriorityBoostEnabled = False
                End If
            Catch ex As Exception
            End Try
            Thread.Sleep(10)
            Try
                Dim lastProcessTime As Double = 0
                ' Each pass waits up to five minutes. With killIfHung, a running child is killed
                ' when its CPU time equals the previous sample: 1200 ms after one wait and still
                ' 1200 ms after the next means a kill, and a child using no CPU in the first wait
                ' is killed at once because the sample starts at 0. Without killIfHung the loop
                ' keeps waiting until exit.
                While Not process.HasExited
                    process.StandardInput.Close()
                    If Not process.HasExited Then process.WaitForExit(300000)
                    If killIfHung Then
                        If process.HasExited Then
                            Exit While
                        Else
                            If process.TotalProcessorTime.TotalMilliseconds = lastProcessTime Then
                                If process.HasExited Then
                                    Exit While
                                Else
                                    process.Kill()
                                    AgentMaintenance.WriteLog(StringTable.fmf(81362) + startInfo.FileName + StringTable.fmf(40955) + CStr(process.TotalProcessorTime.TotalMilliseconds) + StringTable.fmf(40955) + CStr(lastProcessTime), False, False)
                                End If
                                Exit While
                            End If
                        End If
                    End If
                    lastProcessTime = process.TotalProcessorTime.TotalMilliseconds
                End While
            Catch ex As Exception
            End Try
        Catch ex As Exception
            d = StringTable.fmf(21060) + ex.Message
        End Try
        ' The reader threads are joined for up to 5 s each, so Execute returns everything they
        ' have read unless a process the child left running still holds its pipes.
        If outputThread.IsAlive Then outputThread.Join(5000)
        If errorThread.IsAlive Then errorThread.Join(5000)
        Try
            ' When the error reader left Nothing, only standard output is returned.
            If errorOutput Is Nothing Then
                d = standardOutput
            Else
                d = errorOutput + standardOutput
            End If
        Catch ex As Exception
            d = errorOutput
        End Try
        ' Execute can run only once, because it disposes and clears process below. After that, Dispose has
        ' nothing to release.
        exitCode = process.ExitCode
        errorThread = Nothing
        outputThread = Nothing
        startInfo = Nothing
        process.Dispose()
        process = Nothing
        Return d
    End Function

    Private Sub ReadOutput()
        standardOutput = ReadStream(process.StandardOutput, StringTable.fmf(81347))
    End Sub

    Private Sub ReadError()
        errorOutput = ReadStream(process.StandardError, StringTable.fmf(81403))
    End Sub

    ''' <summary>
    ''' When HasNonAscii accepts the arguments, each output word it accepts is replaced with the matching
    ''' accepted argument word, in order. With argument words A and B and output words x, y and z, x
    ''' becomes A and y becomes B. Once the last argument word is used, the rest are left alone.
    ''' </summary>
    Private Function ReadStream(ByVal stream As System.IO.StreamReader, ByVal streamName As String) As String
        Dim content As String = Nothing
        Dim EmptyData As List(Of String) = New List(Of String)
        Try
            ' If the argument text holds non-ASCII characters, the stream is reread as UTF-8 and
            ' restored word by word; otherwise it is read with the encoding the constructor chose.
            Dim sLine As String = startInfo.Arguments.ToString
            If ProcessRunner2.HasNonAscii(sLine) Then
                For Each sWord As String In sLine.Split(" ")
                    ' Meeting this word reads the stream with the configured encoding and returns
                    ' it unchanged, skipping the substitution.
                    If sWord = StringTable.fmf(81395) Then
                        content = stream.ReadToEnd()
                        Return content
                    End If
                    If ProcessRunner2.HasNonAscii(sWord) Then
                        EmptyData.Add(sWord)
                    End If
                Next

                ' Decodes the underlying bytes as UTF-8 regardless of the configured encoding;
                ' disposing this reader also closes the process stream.
                Using SR As New System.IO.StreamReader(stream.BaseStream, System.Text.Encoding.UTF8)
                    content = SR.ReadToEnd
                End Using
                Dim Position As Integer = 0
                For Each s As String In content.Split(" ")
                    If ProcessRunner2.HasNonAscii(s) Then
                        ' Replace swaps every occurrence of the output word in the whole content,
                        ' not only the current one.
                        content = content.Replace(s, EmptyData(Position))
                        If EmptyData.Count - 1 > Position Then
                            Position += 1
                        Else
                            Exit For
                        End If
                    End If
                Next
            Else
                content = stream.ReadToEnd()
            End If
        Catch ex As Exception
            ' After logging, the method returns whatever content held, which can be Nothing.
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Communication, AgentConstants.LogLevel.Errors, StringTable.fmf(81396) + streamName + StringTable.fmf(81383) + ex.ToString)
        End Try
        Return content
    End Function
End Class
