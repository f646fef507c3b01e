Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports QUALAVEX
Imports Xunit

''' <summary>
''' The stand-in server (stubs/server) run for one test: started on a free port of 127.0.0.1 with
''' a fresh data folder, killed on Dispose.
''' </summary>
Public Class StubServerProcess
    Implements IDisposable

    Private ReadOnly server As Process
    ''' <summary>
    ''' The server's data folder: the files it answers from and the requests.log it writes.
    ''' </summary>
    Public ReadOnly Data As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' http://127.0.0.1:port, as the agent's server setting takes it.
    ''' </summary>
    Public ReadOnly Address As String

    Public Sub New()
        Directory.CreateDirectory(Data)
        Dim port As Integer = FreePort()
        Address = "http://127.0.0.1:" & port
        server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", Reflection.Assembly.Load("StubServer").Location, port, Data)) With {.UseShellExecute = False})
    End Sub

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' Fresh global settings of computer 42 that talk to this server.
    ''' </summary>
    Public Sub PointAgentHere()
        AgentCommandsTests.UseServer(Address)
    End Sub

    ''' <summary>
    ''' Polls condition every 100 ms until it holds; fails with what when it does not within
    ''' seconds.
    ''' </summary>
    Public Shared Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 20)
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Not condition()
            Assert.True(Now < deadline, what)
            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Waits up to 20 seconds for answered to hold (by default, for a request in requests.log,
    ''' asking for the file list meanwhile); the server is killed when it does not.
    ''' </summary>
    Public Sub WaitUntilAnswered(Optional answered As Func(Of Boolean) = Nothing)
        If answered Is Nothing Then answered = AddressOf Logged
        Try
            WaitFor(answered, "the stand-in server did not answer")
        Catch ex As Xunit.Sdk.TrueException
            Dispose()
            Throw
        End Try
    End Sub

    Private Function Logged() As Boolean
        If File.Exists(Path.Combine(Data, "requests.log")) Then Return True
        Try
            Using client As New WebClient()
                client.DownloadString(Address & "/files/")
            End Using
        Catch
        End Try
        Return False
    End Function

    Public Function Requests() As String
        Return File.ReadAllText(Path.Combine(Data, "requests.log"))
    End Function

    Public Function RequestLines() As String()
        Return File.ReadAllLines(Path.Combine(Data, "requests.log"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
    End Sub
End Class
