' Lists the actions a script processor can ask its host to perform. Two calls tell whether the
' agent is a database agent and whether it runs locally. Two act directly: a file download that
' reports success as a Boolean, and a command line run that returns a string. Each Queue method
' names a target computer by Int32 id and returns a ScriptQueueRequestResult rather than the
' action's outcome. These queue requests cover killing processes, deleting files, shell commands,
' scripts, downloads, registry reads and writes, and file writes, checks and reads.
Namespace Scripting
    Public Interface IScriptProcessorHost

        Function IsDatabaseAgent() As Boolean

        Function IsRunLocally() As Boolean

        Function DownloadFile(ByVal url As String, ByVal filename As String) As Boolean

        Function ExecuteCommandLine(ByVal command As String, ByVal arguments As String) As String

        ''' <summary>
        ''' Both this and QueueFileDeleteRequest take a parameter named processName.
        ''' </summary>
        Function QueueProcessKillRequest(ByVal processName As String, ByVal computerId As Int32) As ScriptQueueRequestResult

        Function QueueFileDeleteRequest(ByVal processName As String, ByVal computerId As Int32) As ScriptQueueRequestResult

        Function QueueShellCommand(ByVal command As String, ByVal parameters As String, ByVal computerId As Int32) As ScriptQueueRequestResult

        ''' <summary>
        ''' Script type and run mode are passed as plain Int32 codes.
        ''' </summary>
        Function QueueExcuteScript(ByVal scriptType As Int32, ByVal scriptText As String, ByVal scriptParameters As String, ByVal howToRun As Int32, ByVal computerId As Int32) As ScriptQueueRequestResult

        Function QueueDownloadFile(ByVal fileUrl As String, ByVal localFile As String, ByVal computerId As Int32) As ScriptQueueRequestResult

        Function QueueSetRegistry(ByVal registryKey As String, ByVal dataValue As String, ByVal dataType As Int32, ByVal computerId As Int32) As ScriptQueueRequestResult

        Function QueueGetRegistry(ByVal registryKey As String, ByVal computerId As Int32) As ScriptQueueRequestResult

        Function QueueFileWriteData(ByVal fileName As String, ByVal fileData As String, ByVal computerId As Int32) As ScriptQueueRequestResult

        Function QueueFileExistsCheck(ByVal fileName As String, ByVal computerId As Int32) As ScriptQueueRequestResult

        Function QueueFileGetContents(ByVal fileName As String, ByVal computerId As Int32) As ScriptQueueRequestResult
    End Interface
End Namespace
