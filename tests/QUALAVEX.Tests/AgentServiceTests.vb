Imports System.IO
Imports System.Reflection
Imports MeldeLix.Constants
Imports QUALAVEX
Imports Xunit

' OnStart replaces the settings tables that the server channel's tests use.
<Collection("Server channel")>
Public Class AgentServiceTests

    Private Shared Function NewBasePath() As String
        Dim basePath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Settings.BasePath = basePath
        Return basePath
    End Function

    Private Shared Sub CallService(service As AgentService, name As String, ParamArray args() As Object)
        GetType(AgentService).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(service, args)
    End Sub

    <Fact>
    Public Sub ServiceStartsAndStopsAndLogsBoth()
        Dim basePath As String = NewBasePath()
        Dim service As New AgentService()
        CallService(service, "OnStart", New Object() {New String() {}})
        Dim log As String = Path.Combine(basePath, "LTAgentLog.txt")
        Assert.Contains("LTService started", File.ReadAllText(log))
        Assert.NotNull(Settings.GlobalSettings)

        CallService(service, "OnStop")
        Assert.Contains("LTService stopped", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub AgentEventsAndTracesFollowTheSectionsLevel()
        Dim log As String = Path.Combine(NewBasePath(), "LTAgentLog.txt")
        Directory.CreateDirectory(Settings.BasePath)
        Dim section As Integer = AgentConstants.LogSection.Inventory
        Settings.TracingOptions(section) = AgentConstants.LogLevel.SignificantActivity
        Try
            LogAgentEvent(section, AgentConstants.LogLevel.SignificantActivity, "kept event")
            LogAgentEvent(section, AgentConstants.LogLevel.NormalActivity, "dropped event")
            LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "unset section event")
            Dim trace As New ServiceTrace(section)
            trace.WriteTrace("dropped trace {0}", 1)
            trace.WriteTraceException(New InvalidOperationException("boom"), "kept error {0}", 2)
        Finally
            Settings.TracingOptions.Remove(section)
        End Try
        Dim text As String = File.ReadAllText(log)
        Assert.Contains("kept event", text)
        Assert.Contains("kept error 2", text)
        Assert.DoesNotContain("dropped", text)
        Assert.DoesNotContain("unset section event", text)
    End Sub

End Class
