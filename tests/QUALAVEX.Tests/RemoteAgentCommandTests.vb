Imports System.IO
Imports EvvaLin.Interfaces
Imports GALRIZO.System.Wrappers.Win32
Imports Microsoft.Win32
Imports QUALAVEX
Imports QUALAVEX.Classes.RemoteAgentCommand
Imports QUALAVEX.Classes.RemoteAgentCommand.Template
Imports QUALAVEX.Enums
Imports QUALAVEX.Interfaces.RemoteAgentCommands
Imports Xunit

''' <summary>
''' The plugin the loading tests put in a plugins folder (README uses this DLL too): service command
''' and gather plugin 9100. A command waits the milliseconds its parameters give and answers the
''' plugin's state and the times it started and ended; Initialize and Decommission log through the
''' host.
''' </summary>
Public Class TestPlugin
    Implements ISvcCommand, IGather

    Private host As IRemoteAgentHost
    Private decommissioned As Boolean

    Public ReadOnly Property CommandNumber As Integer Implements ISvcCommand.CommandNumber, IGather.ConfigurationNumber
        Get
            Return 9100
        End Get
    End Property

    Public ReadOnly Property InventorySection As Integer Implements IGather.InventorySection

    Public Function ExecuteCommand(parameters As String, ByRef errorLevel As Integer) As String Implements ISvcCommand.ExecuteCommand
        Dim started As Date = Now
        Threading.Thread.Sleep(CInt(Val(parameters)))
        errorLevel = 0
        Return String.Format("{0}{1} {2:HH:mm:ss.fff}-{3:HH:mm:ss.fff}", If(host Is Nothing, "", "initialised"), If(decommissioned, " decommissioned", ""), started, Now)
    End Function

    Public Sub Initialize(host As IRemoteAgentHost) Implements ISvcCommand.Initialize, IGather.Initialize
        Me.host = host
        host.LogSectionEvent(0, 1, "TestPlugin initialised")
    End Sub

    Public Sub Decommission() Implements ISvcCommand.Decommission, IGather.Decommission
        decommissioned = True
        host.LogSectionEvent(0, 1, "TestPlugin decommissioned")
    End Sub

    Public Function GatherData(data As Specialized.NameValueCollection) As Specialized.NameValueCollection Implements IGather.GatherData
        Return data
    End Function

    Public Sub ProcessReturn(reply As String) Implements IGather.ProcessReturn
    End Sub
End Class

<Collection("Server channel")>
Public Class RemoteAgentCommandTests

    ''' <summary>
    ''' A command that notes its id in started when it runs and then waits for Release.
    ''' </summary>
    Private Class FakeCommand
        Implements IRemoteAgentCommand

        Public ReadOnly Release As New Threading.ManualResetEvent(False)
        Private ReadOnly id, number As Integer
        Private ReadOnly started As List(Of Integer)
        Public Level As RemoteAgentCommandPriority = RemoteAgentCommandPriority.Normal
        Public Unique As Boolean
        Public Conflicts As New List(Of Integer)

        Public Sub New(id As Integer, number As Integer, started As List(Of Integer))
            Me.id = id
            Me.number = number
            Me.started = started
        End Sub

        Public ReadOnly Property Priority As RemoteAgentCommandPriority Implements IRemoteAgentCommand.Priority
            Get
                Return Level
            End Get
        End Property
        Public ReadOnly Property CommandType As RemoteAgentCommandType Implements IRemoteAgentCommand.CommandType
        Public ReadOnly Property CommandNumber As Integer Implements IRemoteAgentCommand.CommandNumber
            Get
                Return number
            End Get
        End Property
        Public ReadOnly Property CommandId As Integer Implements IRemoteAgentCommand.CommandId
            Get
                Return id
            End Get
        End Property
        Public ReadOnly Property Parameters As String Implements IRemoteAgentCommand.Parameters
        Public ReadOnly Property IsUniqueType As Boolean Implements IRemoteAgentCommand.IsUniqueType
            Get
                Return Unique
            End Get
        End Property
        Public ReadOnly Property StartDate As Date Implements IRemoteAgentCommand.StartDate
        Public ReadOnly Property ConflictingCommands As IEnumerable(Of Integer) Implements IRemoteAgentCommand.ConflictingCommands
            Get
                Return Conflicts
            End Get
        End Property

        Public Function ExecuteCommand() As RemoteAgentCommandResult Implements IRemoteAgentCommand.ExecuteCommand
            SyncLock started
                started.Add(id)
            End SyncLock
            Release.WaitOne(10000)
            Return New RemoteAgentCommandResult()
        End Function
    End Class

    Private Shared Function Ids(commands As List(Of IRemoteAgentCommand)) As Integer()
        Return commands.Select(Function(command) command.CommandId).ToArray()
    End Function

    <Fact>
    Public Sub UniqueTypedCommandsRunOneAtATimeHighestPriorityFirst()
        Dim processor As New RemoteAgentCommandProcessor()
        Dim started As New List(Of Integer)
        Dim completed As New Threading.CountdownEvent(3)
        AddHandler processor.CommandCompleted, Sub(sender, e) completed.Signal()
        Dim first As New FakeCommand(1, 500, started) With {.Unique = True}
        Dim normal As New FakeCommand(2, 500, started) With {.Unique = True}
        Dim high As New FakeCommand(3, 500, started) With {.Unique = True, .Level = RemoteAgentCommandPriority.High}
        normal.Release.Set()
        high.Release.Set()
        processor.AddCommand(first)
        processor.AddCommand(normal)
        processor.AddCommand(high)
        Assert.Equal({1}, Ids(processor.GetRunningCommands()))
        Assert.Equal({3, 2}, Ids(processor.GetPendingCommands()))
        first.Release.Set()
        Assert.True(completed.Wait(20000))
        Assert.Equal({1, 3, 2}, started)
        Assert.Empty(processor.GetRunningCommands())
    End Sub

    <Fact>
    Public Sub ConflictingCommandsWaitWhileOthersRun()
        Dim processor As New RemoteAgentCommandProcessor()
        Dim started As New List(Of Integer)
        Dim running As New FakeCommand(10, 600, started) With {.Conflicts = New List(Of Integer) From {603}}
        Dim namesRunning As New FakeCommand(11, 601, started) With {.Conflicts = New List(Of Integer) From {600}}
        Dim free As New FakeCommand(12, 602, started)
        Dim namedByRunning As New FakeCommand(13, 603, started)
        processor.AddCommand(running)
        StubServerProcess.WaitFor(Function() started.Count = 1, "the first command did not start")
        For Each command As FakeCommand In {namesRunning, free, namedByRunning}
            command.Release.Set()
            processor.AddCommand(command)
        Next
        StubServerProcess.WaitFor(Function() processor.GetRunningCommands().Count = 1, "the free command did not end")
        Assert.Equal({11, 13}, Ids(processor.GetPendingCommands()))
        running.Release.Set()
        StubServerProcess.WaitFor(Function() started.Count = 4 AndAlso processor.GetRunningCommands().Count = 0, "the commands did not all run")
        Assert.Equal({10, 12}, started.Take(2))
    End Sub

    Private Class FakeSystemSettings
        Implements RemoteAgent.Service.Interfaces.ISystemSettings

        Public Applied As String(), Schedules As String()

        Public ReadOnly Property ServerPassword As String Implements RemoteAgent.Service.Interfaces.ISystemSettings.ServerPassword
            Get
                Return "server-secret"
            End Get
        End Property

        Public Sub ApplyTemplateSettings(systemSettings() As String, systemSchedules() As String) Implements RemoteAgent.Service.Interfaces.ISystemSettings.ApplyTemplateSettings
            Applied = systemSettings
            Schedules = systemSchedules
        End Sub
    End Class

    <Fact>
    Public Sub TemplateSettingsAreAppliedAndItsTrayMenusSavedEncrypted()
        Dim fields As List(Of String) = Enumerable.Range(0, 101).Select(Function(index) "s" & index).ToList()
        fields.Add("Help^^1^0^Support^http://127.0.0.1/help.png^Help^1^http://127.0.0.1/help")
        fields.Add("Notice^Help^2^0^^^Notice^MESSAGE^Title^Body^200^300^")
        fields.Add("Broken^^x^0")
        fields.Add("Unknown^^3^0^^^Unknown^0")
        fields.Add("end")
        Dim keyName As String = "SOFTWARE\QUALAVEX.Tests\" & Path.GetRandomFileName()
        Dim agentSettings As New FakeSystemSettings()
        Dim command As New UpdateTemplateCommand(New LogErrorModuleWrapper(), New RegistryWrapper(Registry.LocalMachine, keyName), agentSettings, Nothing,
                                                 New RemoteAgent.Service.ClientCryptoFactory(), New Object)
        Try
            Assert.True(command.UpdateTemplateFromData(fields.ToArray()))
            Assert.Equal(Settings.SystemSettings.Length, agentSettings.Applied.Length)
            Assert.Equal("s72", agentSettings.Applied.Last())
            Assert.Equal({"s73", "s88"}, {agentSettings.Schedules.First(), agentSettings.Schedules.Last()})
            Assert.Equal({"Help", "Notice"}, command.TrayMenuRepo.GetMenus().Select(Function(menu) menu.Name))
            Dim crypto As New MeldeLix.Utilities.EvvaLinSecurity("server-secret")
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(keyName & "\TrayMenus\Notice")
                Assert.Equal({"MESSAGE", "Help", "300", "Body"}, {"Action", "Parent", "Width", "Body"}.Select(Function(name) crypto.Decrypt(CStr(key.GetValue(name)))))
            End Using
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(keyName & "\TrayMenus\Help")
                Assert.Equal("http://127.0.0.1/help", crypto.Decrypt(CStr(key.GetValue("URL"))))
            End Using
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(keyName, False)
        End Try
    End Sub

    Private Shared Function NewPluginFolder() As String
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(clsPlugin.PluginFolder)
        File.Copy(GetType(TestPlugin).Assembly.Location, Path.Combine(clsPlugin.PluginFolder, "TestPlugin.dll"))
        Return clsPlugin.PluginFolder
    End Function

    <Fact>
    Public Sub PluginsAreLoadedWhenTheirHashIsApprovedAndDecommissionedOnUnload()
        Dim folder As String = NewPluginFolder()
        File.WriteAllText(Path.Combine(folder, "computer.md5"), "0123456789abcdef0123456789abcdef" & vbLf)
        Dim plugins As New clsPlugin()
        Assert.Equal(0, plugins.LoadPlugins())
        File.AppendAllText(Path.Combine(folder, "computer.md5"), Main.EvvaLinHashFile(Path.Combine(folder, "TestPlugin.dll")) & vbLf)
        Assert.Equal(1, plugins.LoadPlugins())
        Dim plugin As ISvcCommand = plugins.SvcCommandPlugin(9100)
        Assert.Same(plugin, plugins.GatherPlugin(9100))
        plugins.UnloadPlugins()
        Assert.Empty(plugins.SvcCommandPlugin)
        Assert.Empty(plugins.GatherPlugin)
        Assert.StartsWith("initialised decommissioned", plugin.ExecuteCommand("0", 1))
    End Sub

    <Fact>
    Public Sub ServiceStartAndPluginCommandsRunThroughTheProcessorAndAreReported()
        NewPluginFolder()
        Main.ObjPlugin.LoadPlugins()
        Using server As New StubServerProcess()
            File.WriteAllText(Path.Combine(server.Data, "queue.txt"), "7,58,nosuchservice" & vbLf & "8,9100,10" & vbLf)
            Try
                server.PointAgentHere()
                StubServerProcess.WaitFor(Function() AgentCommands.SendStatus(False, ""), "the stand-in server did not answer")
                StubServerProcess.WaitFor(Function() server.Requests().Contains("CommandID=7&") AndAlso server.Requests().Contains("CommandID=8&"), "the commands were not reported")
                Assert.Contains("CommandID=7&Status=4&Result=", server.Requests())
                Assert.Contains("CommandID=8&Status=3&Result=initialised%20", server.Requests())
            Finally
                Main.ObjPlugin.UnloadPlugins()
            End Try
        End Using
    End Sub

End Class
