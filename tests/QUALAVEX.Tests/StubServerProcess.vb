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
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
        Settings.SystemSettings(16) = Address
    End Sub

    ''' <summary>
    ''' Waits up to 20 seconds for answered to hold (by default, for a request in requests.log,
    ''' asking for the file list meanwhile); the server is killed when it does not.
    ''' </summary>
    Public Sub WaitUntilAnswered(Optional answered As Func(Of Boolean) = Nothing)
        If answered Is Nothing Then answered = AddressOf Logged
        Dim deadline As Date = Now.AddSeconds(20)
        While Not answered()
            If Now > deadline Then
                Dispose()
                Assert.Fail("the stand-in server did not answer")
            End If
            Threading.Thread.Sleep(200)
        End While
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
