Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports MeldeLix.Constants.modEnums
Imports Microsoft.Win32
Imports QUALAVEX
Imports QUALAVEX.NetMonitor
Imports Xunit

' The monitors live in the settings tables and their commands in AgentCommands.Handlers, which
' the server channel's tests share.
<Collection("Server channel")>
Public Class MonitorTests

    Private Shared Function Run(command As RemoteCommandIDs, parameters As String) As String
        Return AgentCommands.Handlers(command)(parameters)
    End Function

    ''' <summary>
    ''' Fresh settings in a base folder of the test's own, read from a registry key of its own
    ''' when fromRegistry is set, talking to the server at address.
    ''' </summary>
    Private Shared Sub UseSettings(address As String, Optional fromRegistry As Boolean = False)
        Settings.MainRegkey = "EvvaLinTest" & Path.GetRandomFileName().Replace(".", "")
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Directory.CreateDirectory(Settings.BasePath)
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        If fromRegistry Then Settings.ReadSettings(String.Empty)
        Settings.SystemSettings(16) = address
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
    End Sub

    Private Shared Function NewMonitor(dataIn As String, Optional alertType As Integer = 1, Optional name As String = "m") As MonitorDef
        Return MonitorDef.CreateNewMonitorDef(name, "127.0.0.1", 0, Actions.TCP, 60, dataIn, "", alertType, False, 1UI)
    End Function

    <Fact>
    Public Sub CompareResultTakesTheComparerCodesMonitorsUse()
        UseSettings("http://127.0.0.1:9")
        Dim compare As Func(Of String, String, Boolean) = Function(dataIn, result) CompareResult(NewMonitor(dataIn), result)
        ' Text compares trimmed and ignoring case; the expected value comes encoded.
        Assert.True(compare("eq,HELLO", "hello" & vbCrLf))
        Assert.True(compare("eq,a%7Cb", "A|B"))
        Assert.False(compare("eq,HELLO", LibStrings.Closed))
        Assert.True(compare("ct,ELL", "HELLO"))
        Assert.True(compare("rl,^HEL+O$", "HELLO"))
        Assert.True(compare("gt,90", "95"))
        Assert.False(compare("gt,90", "85"))
        Assert.True(compare("bt,10 and 20", "15"))
        ' Without a comparer an open port passes; a closed one or no reply does not.
        Assert.True(compare("at,", LibStrings.ActiveOK))
        Assert.False(compare("at,", LibStrings.Closed))
        Assert.False(compare("at,", LibStrings.Loading_AdminPassword))
        ' A trend mode passes nothing before its tracker holds five points, then compares the
        ' smoothed value instead of the sample.
        Dim trend As MonitorDef = NewMonitor("lt,50")
        trend.ValueToUse = MonitorDef.ValueToUseType.SmoothedValue
        Assert.False(CompareResult(trend, "10"))
        For sample As Integer = 1 To 5
            trend.UpdateTrendingData("10")
        Next
        Assert.True(CompareResult(trend, "90"))
        ' An expression is evaluated first; a test monitor takes fixed trend values (%avg% 5).
        Dim expression As MonitorDef = NewMonitor("eq,0")
        expression.DataIn = "%avg% * 2"
        expression.EvaluateExpression = True
        expression.IsTest = True
        Assert.True(CompareResult(expression, "10"))
    End Sub

    <Fact>
    Public Sub StatesSendOnlyOnTheChangesTheirAlertTypeAsksFor()
        UseSettings("http://127.0.0.1:9")
        Dim changes As Func(Of MonitorDef, Integer(), String) =
            Function(monitor, states) String.Join(",", states.Select(Function(state) monitor.State.ChangeState(state).ToString()))
        ' Type 1 alerts on the change only and sends success once when the monitor is back.
        Assert.Equal("SendFail,None,None,SendSuccess,None", changes(NewMonitor("at,", 1), {1, 1, 1, 0, 0}))
        ' Type 3 alerts on the third failure in a row, type 0 on every failure.
        Assert.Equal("SendSuccess,None,None,SendFail,None", changes(NewMonitor("at,", 3), {0, 1, 1, 1, 1}))
        Assert.Equal("SendFail,SendFail,SendFail", changes(NewMonitor("at,", 0), {1, 1, 1}))
        ' A data collector reports once and cannot fail.
        Dim collector As MonitorDef = NewMonitor("at,")
        Assert.Equal("SendSuccess,None", changes(collector, {-2, -2}))
        Assert.Throws(Of ArgumentException)(Function() collector.State.ChangeState(1))
    End Sub

    <Fact>
    Public Sub InstalledMonitorsRunAndAlertTheServerOnChangesOnly()
        Using server As New StubServerProcess()
            Dim port As Integer = StubServerProcess.FreePort()
            Dim listener As New TcpListener(IPAddress.Loopback, port)
            listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            listener.Start()
            Try
                UseSettings(server.Address, True)
                server.WaitUntilAnswered(Function() AgentCommands.SendStatus(False, ""))
                Dim hash As String = Run(RemoteCommandIDs.LocalAgentMon, "7|127.0.0.1|" & port & "|2|60|at,||1|False|0|3")
                Dim monitor As MonitorDef = CType(CType(Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.Monitors), Hashtable)("7"), MonitorDef)
                Assert.Equal(MonitorDefState.Action.SendSuccess, MonitorRunner.RunMonitor(monitor))
                listener.Stop()
                Assert.Equal({MonitorDefState.Action.SendFail, MonitorDefState.Action.None, MonitorDefState.Action.None},
                             {MonitorRunner.RunMonitor(monitor), MonitorRunner.RunMonitor(monitor), MonitorRunner.RunMonitor(monitor)})
                listener.Start()
                Assert.Equal(MonitorDefState.Action.SendSuccess, MonitorRunner.RunMonitor(monitor))
                Dim alerts() As String = server.RequestLines().Where(Function(line) line.Contains("&CMD=5&")).ToArray()
                Assert.Equal(3, alerts.Length)
                Assert.Contains("an=7&ao=Closed&af=1&afc=1", alerts(1))
                Assert.Contains("an=7&ao=", alerts(2))
                Assert.Contains("&af=0&", alerts(2))
                ' The server's hash being the agent's, nothing is asked; another asks for the differences.
                Assert.Equal(hash, Run(RemoteCommandIDs.SynchronizeMonitors, hash))
                Assert.Equal(hash, Run(RemoteCommandIDs.SynchronizeMonitors, ""))
                Assert.Contains("Monitors=7%3A%3A3&CMD=42", server.Requests())
                Assert.NotEqual(hash, Run(RemoteCommandIDs.LocalAgentMonRemove, "7"))
                Assert.Empty(CType(Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.Monitors), Hashtable))
            Finally
                listener.Stop()
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & Settings.MainRegkey, False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SavedMonitorsLoadBackWithTheirStateUnlessTheirDataInDoesNotUnpack()
        UseSettings("http://127.0.0.1:9", True)
        Try
            ' SaveSettings packs DataIn through a hidden format, so here it does not read back.
            Run(RemoteCommandIDs.LocalAgentMon, "5|127.0.0.1|1|2|60|eq,HELLO||1|False|0|1")
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTMonitorSetKeys & "\6")
                For Each value In {("Address", "127.0.0.1"), ("Action", "2"), ("OriginalDataIn", "eq/a|b"), ("Interval", "60"), ("AlertType", "1"),
                                   ("DataCollector", "False"), ("LastCollection", "1"), ("FailCount", "2"), ("Version", "4")}
                    key.SetValue(value.Item1, value.Item2)
                Next
            End Using
            Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Settings.LTMonitorSetKeys & "\event").SetValue("OriginalDataIn", "at/")
            Settings.ReadSettings(String.Empty)
            Dim monitors As Hashtable = CType(Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.Monitors), Hashtable)
            Assert.Equal({"6"}, monitors.Keys.Cast(Of String)())
            Dim monitor As MonitorDef = CType(monitors("6"), MonitorDef)
            Assert.Equal({"a|b", "1", "2", "4"}, {monitor.DataIn, CStr(monitor.State.GetCurrentState()), CStr(monitor.FailCount), CStr(monitor.Version)})
            Assert.Equal(MeldeLix.Utilities.EvvaLinComparer.Comparers.Equals, monitor.Comparer)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & Settings.MainRegkey, False)
        End Try
    End Sub

    <Fact>
    Public Sub TrendingSmoothsEachSampleAndStartsFromItsSave()
        UseSettings("http://127.0.0.1:9")
        Dim own As MonitorDef = NewMonitor("lt,100", name:="trend")
        own.SmoothingConstant = 0.25
        own.UpdateTrendingData("10")
        own.UpdateTrendingData("20")
        Dim tracker As MonitorTendingDataTracker = own.GetTrackingDataTracker(0)
        Assert.Equal({12.5, 20.0, 10.0, 2.0}, {tracker.SmoothedValue, tracker.MaxValue, tracker.MinValue, tracker.GetDataPointCount()})
        ' Above 1 the coefficient is the agent's default, 0.5; below 0 trending is off.
        Dim byDefault As MonitorDef = NewMonitor("lt,100", name:="default")
        byDefault.UpdateTrendingData("10")
        byDefault.UpdateTrendingData("20")
        Assert.Equal(15.0, byDefault.GetTrackingDataTracker(0).SmoothedValue)
        Dim off As MonitorDef = NewMonitor("lt,100", name:="off")
        off.SmoothingConstant = -1
        off.UpdateTrendingData("10")
        Assert.Empty(off.DataTrackingDictionary)
        ' The first sample is saved at once, the next an hour later: a monitor of the same name
        ' starts from the save.
        Dim reloaded As MonitorDef = NewMonitor("lt,100", name:="trend")
        Assert.Equal({10.0, 1.0}, {reloaded.GetTrackingDataTracker(0).SmoothedValue, reloaded.GetTrackingDataTracker(0).GetDataPointCount()})
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.Monitors) = New Hashtable From {{"trend", reloaded}}
        Assert.Equal("", Run(RemoteCommandIDs.ClearMonitorTrendingData, "trend"))
        Assert.Empty(reloaded.DataTrackingDictionary)
        Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.UploadMonitorTrendingData, "none"))
    End Sub

    <Fact>
    Public Sub PingAndPortCommandsAnswerFromLoopback()
        UseSettings("http://127.0.0.1:9")
        Assert.InRange(CInt(Run(RemoteCommandIDs.Ping, "127.0.0.1")), 0, 1000)
        Assert.InRange(CInt(Run(RemoteCommandIDs.qPing, "127.0.0.1")), 0, 1000)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim answering As New Threading.Thread(
            Sub()
                Try
                    Do
                        Using client As TcpClient = listener.AcceptTcpClient()
                            client.GetStream().Write(Text.Encoding.ASCII.GetBytes("HELLO"), 0, 5)
                        End Using
                    Loop
                Catch ex As SocketException
                End Try
            End Sub) With {.IsBackground = True}
        answering.Start()
        Dim closed As Integer = StubServerProcess.FreePort()
        Try
            Assert.Equal("HELLO", Run(RemoteCommandIDs.GetPortString, "127.0.0.1|" & port & "||1"))
            Assert.Equal(LibStrings.Closed, Run(RemoteCommandIDs.GetPortString, "127.0.0.1|" & closed & "||1"))
            Assert.Equal(LibStrings.ActiveOK, Run(RemoteCommandIDs.TestMonitor, "9|127.0.0.1|" & port & "|2|60|at,||1|False"))
            Assert.Equal(LibStrings.Closed, Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.TestMonitor, "9|127.0.0.1|" & closed & "|2|60|at,||1|False")).Message)
        Finally
            listener.Stop()
        End Try
    End Sub

End Class
