Imports Microsoft.Win32

Namespace QUALAVEX
''' <summary>
''' The agent as host of the patching routines: the command lines and scripts they run, the files
''' they download, the software installed and the operating system.
''' </summary>
Public Class PatchingHost
    Implements IPatchingHost

    ''' <summary>
    ''' Runs the command with its arguments and returns what it wrote to standard error and output.
    ''' </summary>
    Public Function ExecuteCommandLine(ByVal command As String, ByVal arguments As String) As String Implements IPatchingHost.ExecuteCommandLine
        Return Processes.RunProcess(command, arguments, 0, "", True)
    End Function

    Public Sub LogEvent(ByVal message As String) Implements IPatchingHost.LogEvent
        LogPatch(message)
    End Sub

    ''' <summary>
    ''' The programs of the Uninstall keys of the registry, 64-bit and 32-bit, that have a name.
    ''' </summary>
    Public Function GetInstalledSoftware() As List(Of IInstalledSoftware) Implements IPatchingHost.GetInstalledSoftware
        Dim installed As New List(Of IInstalledSoftware)
        For Each parent As String In {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}
            Using uninstall As RegistryKey = Registry.LocalMachine.OpenSubKey(parent)
                If uninstall Is Nothing Then Continue For
                For Each name As String In uninstall.GetSubKeyNames()
                    Using program As RegistryKey = uninstall.OpenSubKey(name)
                        If String.IsNullOrEmpty(CStr(program.GetValue("DisplayName"))) Then Continue For
                        installed.Add(New InstalledSoftware With {
                            .DisplayName = CStr(program.GetValue("DisplayName")),
                            .InstallLocation = CStr(program.GetValue("InstallLocation", "")),
                            .UninstallString = CStr(program.GetValue("UninstallString", "")),
                            .Version = CStr(program.GetValue("DisplayVersion", "")),
                            .ParentKey = parent & "\" & name,
                            .SystemComponent = CStr(program.GetValue("SystemComponent", "0"))})
                    End Using
                Next
            End Using
        Next
        Return installed
    End Function

    Public Function DownloadFile(ByVal url As String, ByVal filename As String) As Boolean Implements IPatchingHost.DownloadFile
        Return AgentCommunications.GetRemoteFile(url, ExpandEnvironment(filename), True).StartsWith("OK")
    End Function

    Public Function ExpandEnvironment(ByVal originalString As String) As String Implements IPatchingHost.ExpandEnvironment
        Return SystemCmds.ExpandEnvironment(originalString)
    End Function

    ''' <summary>
    ''' Saves the script text to a file of its type and runs it as the script engine's host does,
    ''' giving its output, or the reason it failed.
    ''' </summary>
    Public Function ExcuteScriptFile(ByVal scriptType As Integer, ByVal scriptText As String, ByVal scriptParameters As String, ByVal howToRun As Integer) As String Implements IPatchingHost.ExcuteScriptFile
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & If(scriptType = ScriptTypes.VBScript, ".vbs", If(scriptType = ScriptTypes.Batch, ".bat", ".ps1")))
        IO.File.WriteAllText(file, scriptText)
        Try
            Return CStr(New UltimateHost().QueueExcuteScript(scriptType, file, scriptParameters, howToRun, 0).ResultObject)
        Finally
            IO.File.Delete(file)
        End Try
    End Function

    Public Function GetOperatingSystem() As String Implements IPatchingHost.GetOperatingSystem
        Return GetOSName()
    End Function

    Public Function GetOperatingSystemBitSize() As Integer Implements IPatchingHost.GetOperatingSystemBitSize
        Return If(Environment.Is64BitOperatingSystem, 64, 32)
    End Function

    Public Function IsOperatingSystemServer() As Boolean Implements IPatchingHost.IsOperatingSystemServer
        Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso MiriTix.Utilities.LibWrap.IsOS(29UI)
    End Function

    Public Function GetOperatingSystemVersion() As Version Implements IPatchingHost.GetOperatingSystemVersion
        Return Environment.OSVersion.Version
    End Function
End Class

''' <summary>
''' A program as the Uninstall keys list it.
''' </summary>
Public Class InstalledSoftware
    Implements IInstalledSoftware
    Public Property DisplayName As String Implements IInstalledSoftware.DisplayName
    Public Property InstallLocation As String Implements IInstalledSoftware.InstallLocation
    Public Property UninstallString As String Implements IInstalledSoftware.UninstallString
    Public Property Version As String Implements IInstalledSoftware.Version
    Public Property ParentKey As String Implements IInstalledSoftware.ParentKey
    Public Property SystemComponent As String Implements IInstalledSoftware.SystemComponent
End Class
End Namespace
