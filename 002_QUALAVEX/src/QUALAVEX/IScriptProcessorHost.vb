' Host operations that a script processor calls on. Two queries report where the processor runs,
' and DownloadFile and ExecuteCommandLine act directly. Every Queue function instead takes the
' target computer id as an Integer and returns a ScriptQueueRequestResult rather than the finished
' value.
Namespace QUALAVEX
Public Interface IScriptProcessorHost
    Function IsDatabaseAgent() As Boolean
    Function IsRunLocally() As Boolean
    Function DownloadFile(ByVal url As String, ByVal filename As String) As Boolean
    Function ExecuteCommandLine(command As String, arguments As String) As String
    Function QueueProcessKillRequest(ByVal processName As String, ByVal computerId As Integer) As ScriptQueueRequestResult
    Function QueueFileDeleteRequest(ByVal processName As String, ByVal computerId As Integer) As ScriptQueueRequestResult
    Function QueueShellCommand(ByVal command As String, ByVal parameters As String, ByVal computerId As Integer) As ScriptQueueRequestResult
    Function QueueExcuteScript(ByVal scriptType As Integer, ByVal scriptText As String, ByVal scriptParameters As String, ByVal howToRun As Integer, ByVal computerId As Integer) As ScriptQueueRequestResult
    ''' <summary>
    ''' Unlike DownloadFile, which returns a Boolean at once, this names a target computer and
    ''' returns a queued request result.
    ''' </summary>
    Function QueueDownloadFile(ByVal fileUrl As String, ByVal localFile As String, ByVal computerId As Integer) As ScriptQueueRequestResult
    ''' <summary>
    ''' The registry value travels as a string, with its type given by a separate integer code.
    ''' </summary>
    Function QueueSetRegistry(ByVal registryKey As String, ByVal dataValue As String, ByVal dataType As Integer, ByVal computerId As Integer) As ScriptQueueRequestResult
    Function QueueGetRegistry(ByVal registryKey As String, ByVal computerId As Integer) As ScriptQueueRequestResult
    Function QueueFileWriteData(ByVal fileName As String, ByVal fileData As String, ByVal computerId As Integer) As ScriptQueueRequestResult
    Function QueueFileExistsCheck(ByVal fileName As String, ByVal computerId As Integer) As ScriptQueueRequestResult
    Function QueueFileGetContents(ByVal fileName As String, ByVal computerId As Integer) As ScriptQueueRequestResult
End Interface
End Namespace
