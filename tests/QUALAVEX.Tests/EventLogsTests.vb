Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Win32
Imports QUALAVEX
Imports Xunit

' The event log jobs on Mono's local event log (the classic EventLog here), against the stand-in
' server; they share the settings tables with the server channel's tests.
<Collection("Server channel")>
Public Class EventLogsTests
    Implements IDisposable

    Private Const TestLog As String = "QualavexTests"
    Private server As StubServerProcess
    Private source As String = "Qv" & Path.GetRandomFileName().Replace(".", "")

    Public Sub New()
        If Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE") Is Nothing Then
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Path.GetTempPath(), "qualavex-tests-eventlog"))
        End If
        EventLog.CreateEventSource(source, TestLog)
        server = New StubServerProcess()
        Settings.MainRegkey = "EvvaLinTest" & Path.GetRandomFileName().Replace(".", "")
        Settings.BasePath = server.Data
        Settings.ReadSettings(String.Empty)
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
        Settings.SystemSettings(16) = server.Address
        server.WaitUntilAnswered(Function() AgentCommands.SendStatus(False, ""))
    End Sub

    <Fact>
    Public Sub GetEventsPostsTheEntriesOfEachLogAsCompressedRows()
        EventLog.WriteEntry(source, "bad, block", EventLogEntryType.Error, 1001)
        EventLog.WriteEntry(source, "done", EventLogEntryType.Information, 3000)
        Assert.Equal("True", AgentCommands.Handlers(MeldeLix.Constants.modEnums.RemoteCommandIDs.getEvents)(""))
        Dim fields As String = server.RequestLines().Single(Function(line) line.Contains("LG=" & TestLog & "&"))
        Assert.Contains("&SCMD=6&EventLogV2=1&CMD=3&ID=42", fields)
        Dim packed As String = Uri.UnescapeDataString(fields.Split("&"c).Single(Function(field) field.StartsWith("cevtdata=")).Substring(9))
        Dim rows As String
        Using unzip As New StreamReader(New GZipStream(New MemoryStream(Convert.FromBase64String(packed.Substring(packed.IndexOf("-"c) + 1))), CompressionMode.Decompress))
            rows = unzip.ReadToEnd()
        End Using
        Dim entries = New EventLog(TestLog).Entries.Cast(Of EventLogEntry).Where(Function(entry) entry.Source = source).ToList()
        ' Newest first: severity (1 error, 2 information), source, time, message, id.
        Assert.Contains(String.Format(",(((2,{0},{1},done ,3000),,(((1,{0},{2},bad%2C block ,1001),", source,
                                      Settings.FormatTimeForEvvaLinServer(entries(1).TimeGenerated), Settings.FormatTimeForEvvaLinServer(entries(0).TimeGenerated)), rows)
    End Sub

    <Fact>
    Public Sub AnEventMonitorTheSettingsKeepAlertsOnTheEntryItMatchesOnly()
        ' Both monitors watch id 1001 of the source; only the first's type and pattern fit the entry.
        For Each dataOut In {"disk|" & TestLog & ",1," & source & ",1001,bad\s+BLOCK", "quiet|" & TestLog & ",2," & source & ",1001"}
            Dim monitor = NetMonitor.EventDef.CreateNewEventDef(dataOut.Split("|"c)(0), "", 0, 0, 0, "", dataOut.Split("|"c)(1), 1, 1)
            Diagnostics2.Events(monitor.Name) = monitor
        Next
        Settings.SaveSettings()
        Diagnostics2.Events.Clear()
        modEventLogs.StartEventLogging()
        Try
            ' Entries that arrive empty are passed over and hold no place among those handled.
            For i As Integer = 1 To 3
                modEventLogs.EventLogWatcherHandler(Nothing, New EntryWrittenEventArgs())
            Next
            EventLog.WriteEntry(source, "all is well", EventLogEntryType.Information, 3000)
            EventLog.WriteEntry(source, "Disk 2: bad  block", EventLogEntryType.Error, 1001)
            StubServerProcess.WaitFor(Function() server.Requests().Contains("CMD=5"), "no alert was posted")
            Dim alerts = server.RequestLines().Where(Function(line) line.Contains("CMD=5")).ToList()
            Assert.Single(alerts)
            Assert.Matches("an=disk&ao=1001%3A%20.+%20%20" & source & "-Disk%202%3A%20bad%20%20block&af=1&afc=0&ft=\d+&sa=0&CMD=5&ID=42$", alerts(0))
        Finally
            modEventLogs.StopEventLogging()
            modEventLogs.EventIDs.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub MonitorsMatchByTypeLogSourceAndPatternWithWildcards()
        Dim monitor = NetMonitor.EventDef.CreateNewEventDef("m", "", 0, 0, 0, "", "Application,1,DemoApp,1001,bad\s+block", 1, 1)
        Assert.True(modEventLogs.CheckIfEventLogMatchesMonitor(monitor, 1, " application", "DEMOAPP ", "The BAD  Block"))
        Assert.False(modEventLogs.CheckIfEventLogMatchesMonitor(monitor, 2, "Application", "DemoApp", "bad block"))
        Assert.False(modEventLogs.CheckIfEventLogMatchesMonitor(monitor, 1, "System", "DemoApp", "bad block"))
        Assert.False(modEventLogs.CheckIfEventLogMatchesMonitor(monitor, 1, "Application", "Other", "bad block"))
        Assert.False(modEventLogs.CheckIfEventLogMatchesMonitor(monitor, 1, "Application", "DemoApp", "badblock"))
        Dim any = NetMonitor.EventDef.CreateNewEventDef("any", "", 0, 0, 0, "", "*,0,*,0", 1, 1)
        Assert.True(modEventLogs.CheckIfEventLogMatchesMonitor(any, 16, "Security", "Audit", ""))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & Settings.MainRegkey, False)
    End Sub
End Class
