Imports System.IO
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports EvvaLin.Interfaces
Imports QUALAVEX
Imports Xunit

' The tray channel keeps its console list in the settings tables that the server channel's tests use.
<Collection("Server channel")>
Public Class TrayLinkTests

    <Fact>
    Public Sub TrayRegistersAndEachEndAnswersTheOtherThroughTheSecureSinks()
        Dim port As Integer = StubServerProcess.FreePort()
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Settings.BasePath)
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        clsRemoteService.StartTrayChannel(port)
        Try
            SelmeTo.modMain.ServiceName = LTServiceName
            SelmeTo.modMain.TrayPort = port
            SelmeTo.modMain.ConsoleNumber = 0
            SelmeTo.modMain.UserName = "tester"
            SelmeTo.modMain.ConnectToService()
            Assert.Contains("Tray registered: console 0, user tester", File.ReadAllText(Path.Combine(Settings.BasePath, "LTAgentLog.txt")))

            Dim tray As IRemoteTray = CType(CType(Settings.GlobalSettings(GSettings.UserConsoles), Hashtable)(0), IConsole).Tray
            Assert.Equal(New SelmeTo.clsRemoteTray().GetUserDrives(), tray.GetUserDrives())
            ' -103 sets the default printer through winspool, which Mono does not have; a code with
            ' no tray routine answers "".
            Assert.Throws(Of DllNotFoundException)(Function() tray.MessageFromService(-103, "Office"))
            Assert.Equal("", tray.MessageFromService(-102, ""))
        Finally
            clsRemoteService.StopTrayChannel()
            ChannelServices.UnregisterChannel(ChannelServices.GetChannel("SelmeTo"))
        End Try
    End Sub

    <Fact>
    Public Sub TrayInstallsTheGivenUpdatesThroughTheWindowsUpdateAgent()
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Settings.BasePath)
        Dim list As String = Path.Combine(Settings.BasePath, "WindowsUpdates.txt")
        File.WriteAllLines(list, {"u1|Old fix|1|Security Updates|1", "u2|New fix|2|Critical Updates|0"})
        ' An id the agent does not list is left out.
        Assert.Equal("Old fix is already installed." & vbCrLf & "New fix downloaded and installed successfully." & vbCrLf,
                     New SelmeTo.clsRemoteTray().MessageFromService(-45, "u1,u2,u3"))
        Assert.Equal("u2|New fix|2|Critical Updates|1", File.ReadAllLines(list)(1))
    End Sub

    <Fact>
    Public Sub TheServerSinkRefusesAnotherKeyAndAnOldStamp()
        Dim sink As New MiriTix.Remote.SecureServerSink(Nothing, New MiriTix.Security.ClientCrypto() With {.Key = "LTService"})
        For Each stamp In {(Key:="other", Time:=Date.UtcNow), (Key:="LTService", Time:=Date.UtcNow.AddMinutes(-6))}
            Dim client As New MiriTix.Security.ClientCrypto() With {.Key = stamp.Key}
            Dim headers As New TransportHeaders()
            headers("TimeStamp") = client.Encrypt(stamp.Time.ToString("u"))
            Assert.Throws(Of RemotingException)(Function() sink.ProcessMessage(Nothing, Nothing, headers, New MemoryStream(New Byte() {1}), Nothing, Nothing, Nothing))
        Next
    End Sub

End Class
