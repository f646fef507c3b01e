Imports System.IO
Imports MeldeLix.Constants.modEnums
Imports MeldeLix.Metrics
Imports MeldeLix.Utilities
Imports QUALAVEX
Imports Xunit

' The SNMP commands and the metrics engine against Debian's snmpd, which .ci/run starts on
' 127.0.0.1:19061 (community public read-only, private read-write), and the stand-in server.
<Collection("Server channel")>
Public Class MetricsTests

    Private Const Snmpd As String = "127.0.0.1:19061"
    Private Shared ReadOnly SystemInformationGuid As New Guid("7c43390a-6b07-4ae2-87c8-715f4870b63a")

    Private Shared Function Run(command As RemoteCommandIDs, parameters As String) As String
        Return AgentCommands.Handlers(command)(parameters)
    End Function

    Private Shared Function Access(version As Integer, community As String) As String
        Return New SnmpAccess(version, community).GetEncodedAccessString()
    End Function

    ''' <summary>
    ''' Starts the stand-in server with the policy list and points the agent at it.
    ''' </summary>
    Private Shared Function StartServer(policies As String) As StubServerProcess
        Dim server As New StubServerProcess()
        File.WriteAllText(Path.Combine(server.Data, "metricpolicies.xml"), "<MetricPolicies>" & policies & "</MetricPolicies>")
        server.PointAgentHere()
        server.WaitUntilAnswered(Function() AgentCommunications.SendInfo(0, New Specialized.NameValueCollection(), "") <> "")
        Return server
    End Function

    Private Shared Function Policy(template As Guid, targetType As Integer, targetId As Integer, targetKey As String, seconds As Integer, Optional configuration As String = "") As String
        Return String.Format("<MetricPolicy><TargetType>{0}</TargetType><TargetId>{1}</TargetId><TemplateGuid>{2}</TemplateGuid><TargetKey>{3}</TargetKey>" &
                             "<SampleIntervalInSeconds>{4}</SampleIntervalInSeconds><ConfigurationMetdata>{5}</ConfigurationMetdata></MetricPolicy>", targetType, targetId, template, targetKey, seconds, configuration)
    End Function

    Private Shared Function Uploads(server As StubServerProcess, table As String) As String()
        Return server.RequestLines().Where(Function(l) l.Contains("Request=Data") AndAlso l.Contains("Table=" & table & "&")).ToArray()
    End Function

    <Fact>
    Public Sub SnmpCommandsWalkGetAndSetOnSnmpd()
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim walked As Dictionary(Of String, String) = Run(RemoteCommandIDs.SNMPWalk, Snmpd & "|" & Access(2, "public") & "|1.3.6.1.2.1.1").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).
            ToDictionary(Function(r) r.Split(","c)(0), Function(r) StringUtilities.EvvaLinStringDecode(r.Split(","c)(1)))
        Assert.All(walked.Keys, Sub(oid) Assert.StartsWith("1.3.6.1.2.1.1.", oid))
        Assert.StartsWith("Linux " & Environment.MachineName & " ", walked("1.3.6.1.2.1.1.1.0"))
        Assert.Equal(Environment.MachineName, walked("1.3.6.1.2.1.1.5.0"))
        Assert.True(CLng(walked("1.3.6.1.2.1.1.3.0")) > 0)

        Assert.Equal(Environment.MachineName, Run(RemoteCommandIDs.NetGetSNMPOID, Snmpd & "|" & Access(2, "public") & "|1.3.6.1.2.1.1.5.0"))
        Assert.Equal(Environment.MachineName, Run(RemoteCommandIDs.SNMPString, "1.3.6.1.2.1.1.5.0|public|" & Snmpd))
        ' A missing object fails the get in v1 (noSuchName) and v2c (noSuchObject); a community
        ' the agent doesn't know gets no answer at all.
        Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.NetGetSNMPOID, Snmpd & "|" & Access(1, "public") & "|1.3.6.1.2.1.1.99.0"))
        Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.NetGetSNMPOID, Snmpd & "|" & Access(2, "public") & "|1.3.6.1.2.1.1.99.0"))
        Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.NetGetSNMPOID, Snmpd & "|" & Access(2, "wrong") & "|1.3.6.1.2.1.1.5.0"))

        Dim contact As String = "ops " & Guid.NewGuid().ToString()
        Assert.Equal("0", Run(RemoteCommandIDs.NetSetSNMPOID, Snmpd & "|" & Access(2, "private") & "|1.3.6.1.2.1.1.4.0|" & contact))
        Assert.Equal(contact, Run(RemoteCommandIDs.NetGetSNMPOID, Snmpd & "|" & Access(2, "public") & "|1.3.6.1.2.1.1.4.0"))
        ' The read-only community may not set: the agent's noAccess (6).
        Assert.Equal("6", Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.NetSetSNMPOID, Snmpd & "|" & Access(2, "public") & "|1.3.6.1.2.1.1.4.0|x")).Message)

        ' Version 3 credentials read back whole.
        Dim v3 As SnmpAccess = SnmpAccess.DecodeAccessString(New SnmpAccess("ops", 2, "auth key", 1, "priv key").GetEncodedAccessString())
        Assert.Equal({"3", "ops", "2", "auth key", "1", "priv key"}, {CStr(v3.SnmpVersion), v3.UserName, CStr(v3.AuthMethod), v3.AuthKey, CStr(v3.EncryptMethod), v3.EncryptKey})
    End Sub

    <Fact>
    Public Sub EngineCollectsTheComputerAndDevicePoliciesAndUploadsThem()
        Using server As StubServerProcess = StartServer(
            Policy(Common.Metrics.Templates.ComputerTemplates.ProcessMetricTemplate.MyGuid, 1, 42, "Process", 60) &
            Policy(Common.Metrics.Templates.ComputerTemplates.PingMetricTemplate.MyGuid, 1, 42, "loopback", 60, "Remote Destination|127.0.0.1") &
            Policy(SystemInformationGuid, 5, 7, "", 60))
            Dim devices As List(Of clsMonitoredDevice) = ServiceState2.MonitoredDevices
            Dim device As New clsMonitoredDevice With {.UniqueIdentifier = 7, .IPAddress = Snmpd, .SnmpVersionFlags = 2, .SnmpReadCommunityName = "public"}
            devices.Add(device)
            Try
                Dim engine As New MetricsEngine With {.EngineHost = New MetricsHost()}
                engine.InitializeMetricsEngine()
                engine.DoMetricEngineProcessing()

                Dim self As Process = Process.GetCurrentProcess()
                Dim processes As String = Assert.Single(Uploads(server, "Process"))
                Assert.Contains("Process.PID." & self.Id, processes)
                Assert.Contains(self.ProcessName, processes)
                Assert.Contains("PingOneMilliseconds", Assert.Single(Uploads(server, "Ping")))
                Assert.Single(Uploads(server, "StandardSystem"))

                Dim model As Dictionary(Of String, Object) = engine.GetNetworkDataStore(7, SystemInformationGuid).GetAllObjectModels().ToDictionary(Function(m) m.ObjectModelKey, Function(m) m.Value)
                Assert.Equal(Environment.MachineName, model("SystemInformation.Name"))
                Assert.True(CLng(model("SystemInformation.Uptime")) > 0)
            Finally
                devices.Remove(device)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PoliciesOfOneMetricMergeAndCollectAtTheirInterval()
        Dim ping As Guid = Common.Metrics.Templates.ComputerTemplates.PingMetricTemplate.MyGuid
        Using server As StubServerProcess = StartServer(Policy(ping, 1, 42, "loopback", 60, "Remote Destination|127.0.0.1") & Policy(ping, 1, 42, "loopback", 2, "Remote Destination|127.0.0.1"))
            Dim engine As New MetricsEngine With {.EngineHost = New MetricsHost()}
            engine.InitializeMetricsEngine()
            engine.DoMetricEngineProcessing()
            Dim merged As EffectiveMetricPolicy = Assert.Single(engine.GetComputerEffectiveMetricClone())
            Assert.Equal(2, merged.SampleIntervalInSeconds)
            Assert.True(merged.IsSynchronized)

            ' Collected when queued, then not again until the interval has passed.
            engine.DoMetricEngineProcessing()
            Assert.Single(Uploads(server, "Ping"))
            Threading.Thread.Sleep(2100)
            engine.DoMetricEngineProcessing()
            Assert.Equal(2, Uploads(server, "Ping").Length)

            ' A changed policy keeps the metric and its id; it is registered again.
            File.WriteAllText(Path.Combine(server.Data, "metricpolicies.xml"), "<MetricPolicies>" & Policy(ping, 1, 42, "loopback", 5, "Remote Destination|127.0.0.1") & "</MetricPolicies>")
            Dim id As Integer = merged.EffectiveMetricId
            engine.CalculateComputerMetricPolicies()
            Assert.Same(merged, Assert.Single(engine.GetComputerEffectiveMetricClone()))
            Assert.Equal(5, merged.SampleIntervalInSeconds)
            Assert.Equal(id, merged.EffectiveMetricId)
            Assert.True(merged.IsSynchronized)
            Assert.Equal(2, server.RequestLines().Count(Function(l) l.Contains("Request=Register")))
        End Using
    End Sub

End Class
