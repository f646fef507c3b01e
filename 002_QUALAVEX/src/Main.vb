Imports System.ServiceProcess

''' <summary>
''' The agent service's main module: its entry point, its names, and the state that its parts
''' share.
''' </summary>
Public Module Main
    Public LTServiceName As String = "LTService"

    Public LTServiceMonName As String = "EvteNo"

    Public RemotingEnabled As Boolean

    Public SyncLockAlertObject As New Object

    Public ScanNumber As Integer

    ''' <summary>
    ''' The plugins the agent has loaded.
    ''' </summary>
    Public ObjPlugin As New QUALAVEX.clsPlugin

    ''' <summary>
    ''' The tray of the console session: of the registered trays (GSettings.UserConsoles), the one
    ''' with the lowest session number, or Nothing when none is registered. userSid gets its
    ''' user's SID. With connectedOnly, consoles whose tray connection is not set are passed over.
    ''' </summary>
    Friend Function FindRootConsole(ByRef userSid As String, ByVal connectedOnly As Boolean) As QUALAVEX.clsConsoles
        Dim consoles As Hashtable = TryCast(QUALAVEX.Settings.GlobalSettings(GSettings.UserConsoles), Hashtable)
        If consoles Is Nothing Then Return Nothing
        Dim root As QUALAVEX.clsConsoles = Nothing
        SyncLock consoles.SyncRoot
            For Each console As QUALAVEX.clsConsoles In consoles.Values
                If connectedOnly AndAlso console.Tray Is Nothing Then Continue For
                If root Is Nothing OrElse console.Console < root.Console Then root = console
            Next
        End SyncLock
        If root IsNot Nothing Then userSid = root.UserSid
        Return root
    End Function

    ''' <summary>
    ''' Ends the tray program in every session and forgets the registered trays. A tray that a
    ''' runtime runs (mono SelmeTo.exe) carries the runtime's process name, so it is told by the
    ''' command line /proc gives: the first argument after the runtime's options is SelmeTo.exe.
    ''' </summary>
    Public Sub EndAllTrayPrograms()
        Processes.KillProcess("SelmeTo")
        For Each running As Process In Process.GetProcesses()
            Try
                Dim commandLine As String = "/proc/" & running.Id & "/cmdline"
                If IO.File.Exists(commandLine) AndAlso String.Equals(IO.Path.GetFileName(IO.File.ReadAllText(commandLine).Split(ChrW(0)).Skip(1).FirstOrDefault(
                    Function(arg) Not arg.StartsWith("-"))), "SelmeTo.exe", StringComparison.OrdinalIgnoreCase) Then running.Kill()
            Catch ex As Exception
                LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "EndAllTrayPrograms " & running.Id & ": " & ex.Message)
            End Try
        Next
        Dim consoles As Hashtable = TryCast(QUALAVEX.Settings.GlobalSettings(GSettings.UserConsoles), Hashtable)
        If consoles IsNot Nothing Then consoles.Clear()
    End Sub

    ''' <summary>
    ''' The agent's properties, such as lt_noshadow or galrizo_con2: the same store as
    ''' Diagnostics2.KeyValStorage, kept in RegistrySafe.ini.
    ''' </summary>
    Public ReadOnly Property ManagedDictionaryTemplateProperties As QUALAVEX.ManagedDictionary
        Get
            Return Diagnostics2.KeyValStorage
        End Get
    End Property

    Public Sub Main()
        ServiceBase.Run(New QUALAVEX.AgentService())
    End Sub

    ''' <summary>
    ''' The MD5 hash of a file as upper-case hex, the form the server sends in MD5Hash.
    ''' </summary>
    Public Function EvvaLinHashFile(ByVal path As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create(), file As IO.FileStream = IO.File.OpenRead(path)
            Return BitConverter.ToString(md5.ComputeHash(file)).Replace("-", "")
        End Using
    End Function
End Module

''' <summary>
''' Expands the agent's paths.
''' </summary>
Public NotInheritable Class SystemTasks
    Public Shared Function ExpandEvvaLinPath(ByVal path As String) As String
        Return Environment.ExpandEnvironmentVariables(path)
    End Function
End Class

''' <summary>
''' Checks of the agent's properties (Main.ManagedDictionaryTemplateProperties).
''' </summary>
Public NotInheritable Class DebugFunctions
    ''' <summary>
    ''' True when the property is set, and, when value is not empty, set to value (ignoring case).
    ''' </summary>
    Public Shared Function EvvaLinPropertyExists(ByVal name As String, ByVal value As String) As Boolean
        If Not ManagedDictionaryTemplateProperties.SafeCheckKey(name) Then Return False
        Return value = "" OrElse String.Equals(ManagedDictionaryTemplateProperties.SafeGetValue(name), value, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
