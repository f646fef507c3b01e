Namespace QUALAVEX
    ''' <summary>
    ''' The agent's IScriptProcessorHost: the script steps' requests are carried out at once on this
    ''' computer, whatever computer id they name, and answer Succeeded with their text or Failed with
    ''' the reason. File names and commands go through SystemCmds.ExpandEnvironment first.
    ''' </summary>
    Partial Public Class UltimateHost
        Implements IScriptProcessorHost

        Function IsDatabaseAgent() As Boolean Implements IScriptProcessorHost.IsDatabaseAgent
            Return False
        End Function

        Function IsRunLocally() As Boolean Implements IScriptProcessorHost.IsRunLocally
            Return True
        End Function

        Function DownloadFile(url As String, filename As String) As Boolean Implements IScriptProcessorHost.DownloadFile
            Return CommandBuilder.DownloadFile(url, ExpandEnvironment(filename), True, True)
        End Function

        Function ExecuteCommandLine(command As String, arguments As String) As String Implements IScriptProcessorHost.ExecuteCommandLine
            Return Processes.RunProcess(ExpandEnvironment(command), ExpandEnvironment(arguments), 0, "", True)
        End Function

        Function QueueProcessKillRequest(processName As String, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueProcessKillRequest
            Return Run(Function()
                           Processes.KillProcess(processName)
                           Return ""
                       End Function)
        End Function

        Function QueueFileDeleteRequest(processName As String, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueFileDeleteRequest
            Return Run(Function()
                           IO.File.Delete(ExpandEnvironment(processName))
                           Return ""
                       End Function)
        End Function

        Function QueueShellCommand(command As String, parameters As String, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueShellCommand
            Return Run(Function() Shell(ExpandEnvironment((command & " " & parameters).Trim())))
        End Function

        ''' <summary>
        ''' Runs the script file scriptText with the interpreter of its ScriptTypes number and gives its
        ''' output; howToRun is not used, the agent runs every script as itself and waits for it.
        ''' </summary>
        Function QueueExcuteScript(scriptType As Integer, scriptText As String, scriptParameters As String, howToRun As Integer, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueExcuteScript
            Return Run(Function()
                           Dim file As String = """" & ExpandEnvironment(scriptText) & """ " & ExpandEnvironment(scriptParameters)
                           Select Case CType(scriptType, ScriptTypes)
                               Case ScriptTypes.VBScript
                                   Return Processes.RunProcess("cscript.exe", "//nologo " & file, 0, "", True)
                               Case ScriptTypes.Batch
                                   Return Shell(file)
                               Case ScriptTypes.Powershell
                                   Return Processes.RunProcess("powershell.exe", "-File " & file, 0, "", True)
                               Case ScriptTypes.PowershellBypass
                                   Return Processes.RunProcess("powershell.exe", "-ExecutionPolicy Bypass -File " & file, 0, "", True)
                           End Select
                           Throw New ArgumentException("Unknown script type " & scriptType)
                       End Function)
        End Function

        Function QueueDownloadFile(fileUrl As String, localFile As String, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueDownloadFile
            Return Run(Function()
                           Dim answer As String = AgentCommunications.GetRemoteFile(fileUrl, ExpandEnvironment(localFile), True)
                           If Not answer.StartsWith("OK") Then Throw New Net.WebException(answer)
                           Return answer
                       End Function)
        End Function

        ''' <summary>
        ''' registryKey is in ScriptUtilities' "key:value" form, e.g. "HKLM\Software\Key:Value";
        ''' dataType is a RegistryValueKind number, 0 for a string.
        ''' </summary>
        Function QueueSetRegistry(registryKey As String, dataValue As String, dataType As Integer, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueSetRegistry
            Return Run(Function()
                           Dim valueName As String = Nothing
                           Using key As Microsoft.Win32.RegistryKey = OpenRegistryKey(registryKey, True, valueName)
                               key.SetValue(valueName, dataValue, If(dataType = 0, Microsoft.Win32.RegistryValueKind.String, CType(dataType, Microsoft.Win32.RegistryValueKind)))
                           End Using
                           Return ""
                       End Function)
        End Function

        Function QueueGetRegistry(registryKey As String, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueGetRegistry
            Return Run(Function()
                           Dim valueName As String = Nothing
                           Using key As Microsoft.Win32.RegistryKey = OpenRegistryKey(registryKey, False, valueName)
                               Dim value As Object = If(key Is Nothing, Nothing, key.GetValue(valueName))
                               If value Is Nothing Then Throw New ArgumentException("No registry value " & registryKey)
                               Return Convert.ToString(value)
                           End Using
                       End Function)
        End Function

        Function QueueFileWriteData(fileName As String, fileData As String, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueFileWriteData
            Return Run(Function()
                           IO.File.WriteAllText(ExpandEnvironment(fileName), fileData)
                           Return ""
                       End Function)
        End Function

        Function QueueFileExistsCheck(fileName As String, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueFileExistsCheck
            If IO.File.Exists(ExpandEnvironment(fileName)) Then Return ScriptQueueRequestResult.CreateSucceededBoolean()
            Return ScriptQueueRequestResult.CreateFailedBoolean()
        End Function

        Function QueueFileGetContents(fileName As String, computerId As Integer) As ScriptQueueRequestResult Implements IScriptProcessorHost.QueueFileGetContents
            Return Run(Function() IO.File.ReadAllText(ExpandEnvironment(fileName)))
        End Function

        Private Shared Function Run(ByVal request As Func(Of String)) As ScriptQueueRequestResult
            Try
                Return ScriptQueueRequestResult.CreateSucceededResult(request())
            Catch ex As Exception
                Return ScriptQueueRequestResult.CreateFailedResult(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Runs a command line through the computer's command interpreter, %ComSpec% /c; where no
        ''' ComSpec is set (not Windows) the system shell reads it. "program!!! arguments", as
        ''' ScriptUtilities.CreatePowershellCommand writes it, runs the program directly.
        ''' </summary>
        Private Shared Function Shell(ByVal commandLine As String) As String
            Dim direct As Integer = commandLine.IndexOf("!!!")
            If direct > -1 Then Return Processes.RunProcess(commandLine.Substring(0, direct), commandLine.Substring(direct + 3).Trim(), 0, "", True)
            Dim interpreter As String = Environment.GetEnvironmentVariable("ComSpec")
            If String.IsNullOrEmpty(interpreter) Then Return Processes.RunProcess("/bin/sh", "", 0, commandLine, True)
            Return Processes.RunProcess(interpreter, "/c " & commandLine, 0, "", True)
        End Function

        ''' <summary>
        ''' Opens the key of a "key:value" path (created when writable; a hive as RegWrite takes it,
        ''' or ScriptUtilities' HKUU) and gives the value's name.
        ''' </summary>
        Private Shared Function OpenRegistryKey(ByVal path As String, ByVal writable As Boolean, ByRef valueName As String) As Microsoft.Win32.RegistryKey
            Dim colon As Integer = path.LastIndexOf(":"c)
            valueName = path.Substring(colon + 1)
            Dim key As Microsoft.Win32.RegistryKey = OpenRegistryPath(path.Substring(0, colon).TrimEnd("\"c), writable)
            If key Is Nothing AndAlso writable Then Throw New ArgumentException("Unknown registry hive in " & path)
            Return key
        End Function
    End Class
End Namespace
