Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports QUALAVEX
Imports Xunit

' The agent's parts share AgentCommands.Handlers, the settings tables and the registry, so the
' tests of this assembly run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<Collection("Server channel")>
Public Class AgentCommandsTests

    Private Shared Sub UseServer(address As String)
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
        Settings.SystemSettings(16) = address
    End Sub

    <Fact>
    Public Sub RepliesAreParsedAndEachCommandGoesToItsHandler()
        UseServer("http://127.0.0.1:9")
        Dim received As New List(Of String)
        AgentCommands.Handlers(9001) = Function(parameters)
                                           received.Add(parameters)
                                           Return "done " & parameters
                                       End Function
        Try
            Dim responses As New List(Of String)
            Assert.True(AgentCommands.ProcessIncomingCommands("plugin data|||1|5,9001,a%7Cb%2Cc|6,9002,x", responses))
            Assert.Equal({"a|b,c"}, received)
            Assert.Equal("done a|b,c", responses(0))
            Assert.Contains("9002", responses(1))
            Assert.False(AgentCommands.ProcessIncomingCommands("0|7,9001,y", Nothing))
            Assert.False(AgentCommands.ProcessIncomingCommands("", Nothing))
        Finally
            AgentCommands.Handlers.Remove(9001)
        End Try
    End Sub

    <Fact>
    Public Sub CheckInRunsTheQueuedCommandsAndReportsEach()
        Dim data As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(data)
        File.WriteAllText(Path.Combine(data, "queue.txt"), "7,136," & vbLf & "8,999,x" & vbLf)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim server As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", Reflection.Assembly.Load("StubServer").Location, port, data)) With {.UseShellExecute = False})
        Try
            UseServer("http://127.0.0.1:" & port)
            Dim deadline As Date = Now.AddSeconds(20)
            While Not AgentCommands.SendStatus(False, "")
                Assert.True(Now < deadline, "the stand-in server did not answer")
                Threading.Thread.Sleep(200)
            End While
            Dim log As String = File.ReadAllText(Path.Combine(data, "requests.log"))
            Assert.Contains("CMD=1&ID=42", log)
            Assert.Contains("CommandID=7&Status=3", log)
            Assert.Contains("CommandID=8&Status=4", log)
        Finally
            server.Kill()
        End Try
    End Sub

End Class
