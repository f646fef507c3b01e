Imports System.IO
Imports QUALAVEX
Imports Xunit

' The agent's parts share AgentCommands.Handlers, the settings tables and the registry, so the
' tests of this assembly run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<Collection("Server channel")>
Public Class AgentCommandsTests

    ''' <summary>
    ''' Fresh global settings of computer 42 that talk to the server at address.
    ''' </summary>
    Friend Shared Sub UseServer(address As String)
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
        Using server As New StubServerProcess()
            File.WriteAllText(Path.Combine(server.Data, "queue.txt"), "7,136," & vbLf & "8,999,x" & vbLf)
            UseServer(server.Address)
            server.WaitUntilAnswered(Function() AgentCommands.SendStatus(False, ""))
            Dim log As String = server.Requests()
            Assert.Contains("CMD=1&ID=42", log)
            Assert.Contains("CommandID=7&Status=3", log)
            Assert.Contains("CommandID=8&Status=4", log)
        End Using
    End Sub

End Class
