' Host services that patching code calls on: event logging, listing installed software, running
' command lines and scripts, downloading files, expanding environment text, and reporting
' operating system name, bit size, server status and version.
Namespace QUALAVEX
Public Interface IPatchingHost

    Sub LogEvent(message As String)
    Function GetInstalledSoftware() As List(Of IInstalledSoftware)

    Function ExecuteCommandLine(command As String, arguments As String) As String

    Function DownloadFile(url As String, filename As String) As Boolean


    Function ExpandEnvironment(originalString As String) As String

    ''' <summary>
    ''' Script type and run mode are passed as plain integers, and the script's result comes back as
    ''' a string.
    ''' </summary>
    Function ExcuteScriptFile(ByVal scriptType As Integer, ByVal scriptText As String, _
                                             ByVal scriptParameters As String, ByVal howToRun As Integer) As String

    Function GetOperatingSystem() As String

    Function GetOperatingSystemBitSize() As Integer

    Function IsOperatingSystemServer() As Boolean

    ''' <summary>
    ''' Unlike GetOperatingSystem, which returns text, this returns a Version object whose parts can
    ''' be compared separately.
    ''' </summary>
    Function GetOperatingSystemVersion() As Version
End Interface
End Namespace
