''' <summary>
''' Runs the programs the agent's commands call for and ends processes by name.
''' </summary>
Public Module Processes
    ''' <summary>
    ''' Runs fileName with arguments through ProcessRunner, under the given account when userName
    ''' is set, writes input to it, and returns what it wrote to standard error and output. A child
    ''' that stops using CPU is killed when killIfHung is set. noWow runs it with the file-system
    ''' redirection of a 32-bit process on 64-bit Windows turned off, so System32 is the real one.
    ''' </summary>
    Public Function RunProcess(ByVal fileName As String, ByVal arguments As String, ByRef exitCode As Integer, ByVal input As String, ByVal killIfHung As Boolean,
                               Optional ByVal userName As String = "", Optional ByVal password As String = "", Optional ByVal domain As String = "",
                               Optional ByVal noWow As Boolean = False) As String
        If noWow Then DisableWOW()
        Try
            Using runner As New ProcessRunner(fileName, arguments, userName, password, domain)
                Return runner.Execute(input, killIfHung, exitCode)
            End Using
        Finally
            If noWow Then EnableWOW()
        End Try
    End Function

    ''' <summary>
    ''' Kills every process whose name, without ".exe", is processName, ignoring case.
    ''' </summary>
    Public Sub KillProcess(ByVal processName As String)
        For Each running As Process In Process.GetProcesses()
            If String.Equals(running.ProcessName, IO.Path.GetFileNameWithoutExtension(processName), StringComparison.OrdinalIgnoreCase) Then
                Try
                    running.Kill()
                Catch ex As Exception
                    LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "KillProcess " & processName & ": " & ex.Message)
                End Try
            End If
        Next
    End Sub
End Module

''' <summary>
''' How ProcessRunner reads a child's output. A child started with the Unicode-output switch
''' (StringTable 81395) among its arguments writes UTF-16; other output is read in the OEM code page,
''' which cannot hold the non-ASCII words of the command line, so those words are put back from
''' the arguments.
''' </summary>
Friend Module ProcessRunner2
    Friend Function UsesUnicodeOutput(ByVal fileName As String, ByVal arguments As String) As Boolean
        Return Array.IndexOf(arguments.Split(" "c), StringTable.fmf(81395)) >= 0
    End Function

    Friend Function HasNonAscii(ByVal text As String) As Boolean
        For Each c As Char In text
            If AscW(c) > 127 Then Return True
        Next
        Return False
    End Function
End Module
