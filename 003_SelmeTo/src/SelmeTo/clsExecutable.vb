Option Strict On

Imports System.Diagnostics
Imports System.Threading

Namespace SelmeTo
    ''' <summary>
    ''' Runs one external program with redirected streams and feeds it optional input. It waits
    ''' under an optional stall guard and returns the collected stderr text followed by the stdout
    ''' text. Run disposes the process, so each instance runs once.
    ''' </summary>
    Friend Class clsExecutable
        Dim mProcess As Process
        Dim mProcessStartInfo As ProcessStartInfo
        ''' <summary>
        ''' Errors and OutPut are filled by the reader threads and read by Run after it joins them.
        ''' </summary>
        Private Errors As String = ""
        Private OutPut As String = ""

        Public Sub New(ByVal ProcessName As String, ByVal ProcessArgs As String)
            mProcess = New System.Diagnostics.Process
            mProcessStartInfo = New ProcessStartInfo(ProcessName, ProcessArgs)
            mProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            mProcessStartInfo.CreateNoWindow = True
            ' Redirecting the standard streams requires UseShellExecute to be False.
            mProcessStartInfo.UseShellExecute = False
            mProcessStartInfo.RedirectStandardOutput = True
            mProcessStartInfo.RedirectStandardError = True
            mProcessStartInfo.RedirectStandardInput = True
            ' When the path contains a backslash, the program runs in its own folder, so
            ' "C:\tools\x.exe" runs in "C:\tools"; a bare name keeps the caller's directory.
            If ProcessName.IndexOf("\") > -1 Then
                mProcessStartInfo.WorkingDirectory = ProcessName.Substring(0, ProcessName.LastIndexOf("\"))
            End If
            mProcessStartInfo.CreateNoWindow = True
            mProcess.StartInfo = mProcessStartInfo
        End Sub

        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If mProcess IsNot Nothing Then mProcess.Dispose()
                mProcessStartInfo = Nothing
            End If
        End Sub

        Public Function Run(Optional ByVal DataIN As String = "", Optional ByVal guard As Boolean = True) As String

            Dim ReadThreadOUT As Thread = New System.Threading.Thread(AddressOf Me.ReadOUT)
            Dim ReadThreadERR As Thread = New System.Threading.Thread(AddressOf Me.ReadERR)
            Try
                mProcess.Start()
                If DataIN <> "" Then
                    mProcess.StandardInput.WriteLine(DataIN)
                    mProcess.StandardInput.Flush()
                End If
                ' Closing stdin tells the child that input has ended, so a child reading to the
                ' end does not wait forever.
                mProcess.StandardInput.Close()
                ' Both streams are drained on separate threads, so a full pipe buffer cannot block
                ' the child while Run waits.
                ReadThreadOUT.Start()
                ReadThreadERR.Start()
                ' The process can exit between the check and the assignment; the empty Catch
                ' ignores the resulting error.
                Try
                    If Not mProcess.HasExited Then
                        mProcess.PriorityClass = ProcessPriorityClass.Idle
                        mProcess.PriorityBoostEnabled = False
                    End If
                Catch
                End Try
                Thread.Sleep(10)
                Try
                    Dim LastCPU As Integer = 0
                    ' Each pass waits up to 300000 ms, which is five minutes. With guard on,
                    ' unchanged CPU time after a wait counts as a stall and kills the process: for
                    ' example, 1200 ms before and after. The first pass compares against 0, so a
                    ' process that used no measurable CPU in five minutes is killed too.
                    Do Until mProcess.HasExited
                        mProcess.WaitForExit(5 * 60 * 1000)
                        If guard Then
                            If CInt(mProcess.TotalProcessorTime.TotalMilliseconds) = LastCPU Then
                                LogError.LogEvent("Killing Process " & mProcess.MainModule.FileName & " " & mProcess.TotalProcessorTime.TotalMilliseconds & " " & LastCPU, False)
                                mProcess.Kill()
                                Exit Do
                            End If
                        End If
                        LastCPU = CType(mProcess.TotalProcessorTime.TotalMilliseconds, Integer)
                    Loop
                Catch
                End Try

            Catch ex As Exception    'Errors at the beginning of the execution (not compile type errors)
                Run = ""
            End Try
            ' Each reader gets up to five seconds to finish after the wait ends.
            If ReadThreadOUT.IsAlive Then ReadThreadOUT.Join(5000)
            If ReadThreadERR.IsAlive Then ReadThreadERR.Join(5000)
            Try
                ' Errors starts as "", so the Else branch is the usual path, with stderr text
                ' placed before stdout.
                If Errors Is Nothing Then
                    Run = OutPut
                Else
                    Run = Errors & OutPut
                End If
            Catch
                Run = Errors
            End Try
            ReadThreadERR = Nothing
            ReadThreadOUT = Nothing
            mProcessStartInfo = Nothing
            ' The process is disposed and cleared here, so this instance cannot run again.
            mProcess.Dispose()
            mProcess = Nothing
        End Function

        ''' <summary>
        ''' ReadToEnd blocks until the child closes its stdout; if it throws, OutPut keeps its
        ''' previous value.
        ''' </summary>
        Private Sub ReadOUT()
            Try
                Dim ReadStreamOUT As System.IO.StreamReader = mProcess.StandardOutput
                OutPut = ReadStreamOUT.ReadToEnd
                ReadStreamOUT.Close()
                ReadStreamOUT = Nothing
            Catch
            End Try
        End Sub
        Private Sub ReadERR()
            Try
                Dim ReadStreamERR As System.IO.StreamReader = mProcess.StandardError
                Errors = ReadStreamERR.ReadToEnd
                ReadStreamERR.Close()
                ReadStreamERR = Nothing
            Catch
            End Try

        End Sub

    End Class
End Namespace
