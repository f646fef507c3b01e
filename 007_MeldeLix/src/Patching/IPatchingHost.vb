Option Strict On
Option Explicit On

Namespace Patching
    ''' <summary>
    ''' Declares what a host must supply to patching code: event logging, a list of installed
    ''' software, running command lines and script files that hand back their output as a String,
    ''' file downloads, environment-string expansion, and the operating system's name, bit size,
    ''' server flag and version.
    ''' </summary>
    Public Interface IPatchingHost
        Sub LogEvent(ByVal message As String)

        Function GetInstalledSoftware() As List(Of IInstalledSoftware)

        Function ExecuteCommandLine(ByVal command As String, ByVal arguments As String) As String

        Function DownloadFile(ByVal url As String, ByVal filename As String) As Boolean

        Function ExpandEnvironment(ByVal originalString As String) As String

        ''' <summary>
        ''' Takes the same parameters as QueueExcuteScript but returns a String instead of a queue
        ''' result.
        ''' </summary>
        Function ExcuteScriptFile(ByVal scriptType As Int32, ByVal scriptText As String, ByVal scriptParameters As String, ByVal howToRun As Int32) As String

        Function GetOperatingSystem() As String

        Function GetOperatingSystemBitSize() As Int32

        Function IsOperatingSystemServer() As Boolean

        ''' <summary>
        ''' Returning System.Version lets callers compare versions with its comparison operators
        ''' instead of parsing the text from GetOperatingSystem.
        ''' </summary>
        Function GetOperatingSystemVersion() As Version
    End Interface
End Namespace
