Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Xml.Serialization
Imports EvvaLin.Interfaces.Classes.Metrics
Imports EvvaLin.Interfaces.Consumers.Metrics

Namespace QUALAVEX
''' <summary>
''' The agent's side of the metrics engine. Start, at service start, creates the engine with this
''' host, registers the templates and runs DoMetricEngineProcessing once a second on its own
''' thread; the engine decides by each policy's interval what is due. Policies, the registration
''' of effective metrics and the collected records go over the server channel as
''' cmdMetricEngineRequest requests, told apart by their Request field. Computer instructions run
''' through the agent's helpers (modPing, the drives, the processes), network ones through
''' SnmpService against the probe's device of that id in ServiceState2.MonitoredDevices.
''' </summary>
Public Class MetricsHost
    Implements IMetricsEngineHost

    ''' <summary>
    ''' The engine the agent runs; Nothing until Start.
    ''' </summary>
    Public Shared Property Engine As MetricsEngine

    Private Shared ReadOnly processing As New PeriodicLoop("Metrics", Function() 1000,
        Sub()
            Try
                Engine.DoMetricEngineProcessing()
            Catch ex As Exception
                LogAgentEvent(AgentConstants.LogSection.Communication, AgentConstants.LogLevel.Errors, "Metrics: " & ex.Message)
            End Try
        End Sub)

    ''' <summary>
    ''' Unix time of the last gather: the records collected since are the ones a save uploads.
    ''' </summary>
    Private gatherTime As Long

    Public Shared Sub Start()
        Dim computerId As Integer
        Integer.TryParse(CStr(Settings.GlobalSettings(GSettings.ID)), computerId)
        Engine = New MetricsEngine() With {.EngineHost = New MetricsHost(), .ComputerId = computerId}
        Engine.InitializeMetricsEngine()
        processing.Start()
    End Sub

    Public Shared Sub [Stop]()
        processing.Stop()
    End Sub

#Region " Policies and registration "

    Public Function GetAllComputerDeviceMetricPolicies() As List(Of MetricPolicy) Implements IMetricsEngineHost.GetAllComputerDeviceMetricPolicies
        Return GetPolicies(IMetricTemplate.TemplateTargetTypes.Computer)
    End Function

    Public Function GetAllNetworkDeviceMetricPolicies() As List(Of MetricPolicy) Implements IMetricsEngineHost.GetAllNetworkDeviceMetricPolicies
        Return GetPolicies(IMetricTemplate.TemplateTargetTypes.NetworkDevice)
    End Function

    ''' <summary>
    ''' The server answers its status, "|" and its list of this computer's policies:
    ''' &lt;MetricPolicies&gt; with one &lt;MetricPolicy&gt; each, whose elements are named after
    ''' MetricPolicy's fields. Gives the policies of the target type, or Nothing when the server
    ''' gave no answer or failed the request.
    ''' </summary>
    Private Function GetPolicies(ByVal targetType As IMetricTemplate.TemplateTargetTypes) As List(Of MetricPolicy)
        Dim reply As String = SendInfo(modEnums.AgentCommandIDs.cmdMetricEngineRequest, New NameValueCollection From {{"Request", "Policies"}}, "")
        Dim bar As Integer = reply.IndexOf("|"c)
        If bar < 0 OrElse reply.Substring(0, bar) = AgentCommands.FailureStatus Then Return Nothing
        Dim policies As New List(Of MetricPolicy)
        If reply.Substring(bar + 1).Trim() <> "" Then
            Dim reader As New XmlSerializer(GetType(List(Of MetricPolicy)), New XmlRootAttribute("MetricPolicies"))
            policies = CType(reader.Deserialize(New IO.StringReader(reply.Substring(bar + 1))), List(Of MetricPolicy))
        End If
        Return policies.FindAll(Function(p) p.TargetType = targetType)
    End Function

    ''' <summary>
    ''' Sends the metrics as "template,target type,target id,target key,interval,interval id,
    ''' clock aligned,configuration|" records; the server answers its status and one id per
    ''' metric, in order, and each metric that gets an id is synchronized.
    ''' </summary>
    Public Sub RegisterEffectiveMetricPolicies(policyList As List(Of EffectiveMetricPolicy)) Implements IMetricsEngineHost.RegisterEffectiveMetricPolicies
        Dim metrics As String = String.Concat(policyList.Select(Function(e) String.Join(",", e.TemplateGuid, e.TargetType, e.TargetId, FormatString(e.TargetKey),
            e.SampleIntervalInSeconds, e.SampleIntervalId, e.IsCollectionAlignedWithClock, FormatString(e.ConfigurationMetdata)) & "|"))
        Dim reply() As String = SendInfo(modEnums.AgentCommandIDs.cmdMetricEngineRequest, New NameValueCollection From {{"Request", "Register"}, {"Metrics", metrics}}, "").Split("|"c)
        If reply.Length <> policyList.Count + 1 OrElse reply(0) = AgentCommands.FailureStatus Then Return
        For i As Integer = 0 To policyList.Count - 1
            Dim id As Integer
            If Integer.TryParse(reply(i + 1), id) AndAlso id > 0 Then
                policyList(i).EffectiveMetricId = id
                policyList(i).IsSynchronized = True
            End If
        Next
    End Sub

#End Region

#Region " Gathering "

    ''' <summary>
    ''' Runs the ping checks, storage and process instructions.
    ''' </summary>
    Public Function GetComputerInformation(gatherInstructions As List(Of IDataGatherInstruction)) As Dictionary(Of String, Object) Implements IMetricsEngineHost.GetComputerInformation
        gatherTime = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        Dim values As New Dictionary(Of String, Object)()
        For Each instruction As DataGatherInstruction In gatherInstructions
            Select Case instruction.InstructionType
                Case IDataGatherInstruction.InstructionTypes.ExecutePingCheck
                    AddPings(values, instruction.ResultKey, instruction.CommandText)
                Case IDataGatherInstruction.InstructionTypes.GetStorageData
                    AddDrives(values, instruction.ResultKey)
                Case IDataGatherInstruction.InstructionTypes.GetProcesses
                    AddProcesses(values, instruction.ResultKey)
            End Select
        Next
        Return values
    End Function

    ''' <summary>
    ''' Four pings of the host, each its round trip in ms or -1 when lost, as
    ''' "&lt;key&gt;_PingOneMs" to "_PingFourMs", and the host as "&lt;key&gt;_PingRemoteHost".
    ''' </summary>
    Private Shared Sub AddPings(ByVal values As Dictionary(Of String, Object), ByVal key As String, ByVal host As String)
        Dim address As Net.IPAddress = Nothing
        Try
            address = Net.Dns.GetHostAddresses(host).FirstOrDefault(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
        Catch ex As Exception
        End Try
        values(key & "_PingRemoteHost") = host
        For Each suffix As String In {"_PingOneMs", "_PingTwoMs", "_PingThreeMs", "_PingFourMs"}
            values(key & suffix) = modPing.PingHost(address, 1)
        Next
    End Sub

    ''' <summary>
    ''' The fixed drives that are ready: with no key each as "StorageEnum.&lt;name&gt;", with a key
    ''' that drive's "StorageData.&lt;key&gt;.VolumeName", ".TotalBytes" and ".UsedBytes".
    ''' </summary>
    Private Shared Sub AddDrives(ByVal values As Dictionary(Of String, Object), ByVal key As String)
        For Each drive As IO.DriveInfo In IO.DriveInfo.GetDrives()
            If drive.DriveType <> IO.DriveType.Fixed OrElse Not drive.IsReady Then Continue For
            If String.IsNullOrEmpty(key) Then
                values("StorageEnum." & drive.Name) = drive.Name
            ElseIf drive.Name = key Then
                values("StorageData." & key & ".VolumeName") = drive.VolumeLabel
                values("StorageData." & key & ".TotalBytes") = drive.TotalSize
                values("StorageData." & key & ".UsedBytes") = drive.TotalSize - drive.TotalFreeSpace
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every process's figures as "&lt;key&gt;.&lt;figure&gt;.&lt;pid&gt;", all of a process or none
    ''' when it ends while it is read. The I/O counts come from ProcessInformationGatherer (WMI),
    ''' 0 where it has none.
    ''' </summary>
    Private Shared Sub AddProcesses(ByVal values As Dictionary(Of String, Object), ByVal key As String)
        For Each running As Process In Process.GetProcesses()
            Dim figures As New Dictionary(Of String, Object)()
            Try
                Dim stats As New PluginLoadingHelpers.Contracts.ProcessPerformanceStats()
                Try
                    stats = New PluginLoadingHelpers.ProcessInformationGatherer(running.Id).GatherStats()
                Catch ex As Exception
                End Try
                ' Module, description and thread states are not to be had for every process (nor
                ' on every platform): "" and not suspended then.
                Dim path As String = ""
                Dim description As String = ""
                Dim suspended As Boolean = False
                Try
                    path = running.MainModule.FileName
                    description = running.MainModule.FileVersionInfo.FileDescription
                Catch ex As Exception
                End Try
                Try
                    suspended = running.Threads.Count > 0 AndAlso running.Threads.Cast(Of ProcessThread)().All(Function(t) t.ThreadState = ThreadState.Wait AndAlso t.WaitReason = ThreadWaitReason.Suspended)
                Catch ex As Exception
                End Try
                figures("IsProcessSuspended") = suspended
                figures("ProcessName") = running.ProcessName
                figures("User") = ""
                figures("Path") = path
                figures("CommandArguments") = ""
                figures("Description") = description
                figures("ReadOperationCount") = stats.ReadOperationCount
                figures("WriteOperationCount") = stats.WriteOperationCount
                figures("ReadTransferCount") = stats.ReadTransferCount
                figures("WriteTransferCount") = stats.WriteTransferCount
                figures("TotalProcessorTime") = running.TotalProcessorTime
                figures("HandleCount") = running.HandleCount
                figures("ThreadCount") = running.Threads.Count
                figures("MemoryUsage") = running.WorkingSet64
                figures("PeakMemoryUsage") = running.PeakWorkingSet64
                figures("PrivateMemorySize") = running.PrivateMemorySize64
                figures("VirtualMemoryUsage") = running.VirtualMemorySize64
                figures("PeakVirtualMemoryUsage") = running.PeakVirtualMemorySize64
            Catch ex As Exception
                Continue For
            End Try
            For Each figure As KeyValuePair(Of String, Object) In figures
                values(String.Format("{0}.{1}.{2}", key, figure.Key, running.Id)) = figure.Value
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs the SNMP walks and gets against the device: each object walked or read is keyed by its
    ''' OID. The gets go out as one request; a device the agent doesn't know gives nothing.
    ''' </summary>
    Public Function GetNetworkInformation(deviceId As Integer, gatherInstructions As List(Of IDataGatherInstruction)) As Dictionary(Of String, Object) Implements IMetricsEngineHost.GetNetworkInformation
        gatherTime = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        Dim values As New Dictionary(Of String, Object)()
        Dim device As clsMonitoredDevice
        SyncLock ServiceState2.MonitoredDevices
            device = ServiceState2.MonitoredDevices.Find(Function(d) d.UniqueIdentifier = deviceId)
        End SyncLock
        If device Is Nothing Then Return values
        Dim gets As New List(Of clsCollectedData)
        For Each instruction As DataGatherInstruction In gatherInstructions
            If instruction.InstructionType = IDataGatherInstruction.InstructionTypes.SnmpWalk Then
                Dim walked As New List(Of clsCollectedDataSnmp)
                SnmpService.WalkOidTable(device, walked, instruction.CommandText, Math.Max(instruction.MaxRows, 0))
                For Each value As clsCollectedDataSnmp In walked
                    values(value.OidValue) = value
                Next
            ElseIf instruction.InstructionType = IDataGatherInstruction.InstructionTypes.SnmpGet Then
                gets.Add(New clsCollectedDataSnmp With {.OidValue = instruction.CommandText})
            End If
        Next
        If gets.Count > 0 Then
            Dim timeout As Integer = 0
            SnmpService.CollectSnmpValues(device, gets, timeout)
            For Each value As clsCollectedDataSnmp In gets
                If value.DataValue IsNot Nothing Then values(value.OidValue) = value
            Next
        End If
        Return values
    End Function

#End Region

#Region " Saving "

    Public Sub SaveComputerCollectedData(emp As EffectiveMetricPolicy, ds As IMetricDataStore, mt As IMetricTemplate) Implements IMetricsEngineHost.SaveComputerCollectedData
        Upload(0, emp, ds, mt)
    End Sub

    Public Sub SaveNetworkDeviceCollectedData(deviceId As Integer, emp As EffectiveMetricPolicy, ds As IMetricDataStore, mt As IMetricTemplate) Implements IMetricsEngineHost.SaveNetworkDeviceCollectedData
        Upload(deviceId, emp, ds, mt)
    End Sub

    ''' <summary>
    ''' The records of the metric's target collected since the last gather, which the data store
    ''' keeps, go to the server as "record key,unix time,name=value,...|" records.
    ''' </summary>
    Private Sub Upload(ByVal deviceId As Integer, ByVal emp As EffectiveMetricPolicy, ByVal ds As IMetricDataStore, ByVal mt As IMetricTemplate)
        Dim records As List(Of IMetricVirtualRecord) = ds.GetMostRecentVirtualRecords().FindAll(
            Function(r) r.CollectionUnixTime >= gatherTime AndAlso (r.RecordKey = emp.TargetKey OrElse r.RecordKey.StartsWith(emp.TargetKey & ".")))
        If records.Count = 0 Then Return
        SendInfo(modEnums.AgentCommandIDs.cmdMetricEngineRequest, New NameValueCollection From {
            {"Request", "Data"}, {"EffectiveMetricID", CStr(emp.EffectiveMetricId)}, {"DeviceID", CStr(deviceId)}, {"Table", mt.StorageTableName},
            {"Records", String.Concat(records.Select(Function(r) CheckString(r.RecordKey, ",") & CheckString(CStr(r.CollectionUnixTime), ",") &
                String.Join(",", r.DataValues.Select(Function(v) FormatString(v.Key) & "=" & FormatString(Convert.ToString(v.Value, CultureInfo.InvariantCulture)))) & "|"))}}, "")
    End Sub

#End Region

End Class
End Namespace
