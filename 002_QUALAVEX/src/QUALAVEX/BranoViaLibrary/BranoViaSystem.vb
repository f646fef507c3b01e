Imports System.Collections.Specialized

Namespace QUALAVEX.BranoViaLibrary
    Public Enum ProbeState
        Running
        Pausing
        Paused
        Continuing
        Stopping
        Stopped
    End Enum

    Public Enum ProbeGenerations
        GenerationOne
        GenerationTwo
    End Enum

    ''' <summary>
    ''' The network probe's state. Item holds the log level of each ProbeLogSection; a section with
    ''' no level set logs errors only. StartProbe makes the probe (ServiceState2.ProbeSystem, also
    ''' refProbeSystem) and its threads; the sync-and-scan thread calls PeformSynchonization, which
    ''' fetches the configuration, the devices, the known devices, the templates and the syslog and
    ''' trap filters over the probe channel and runs the commands that came with them.
    ''' </summary>
    Public Class BranoViaSystem
        ' One level per section and one for Count, which the pages list with the sections.
        Private ReadOnly logLevels(ProbeConstants.ProbeLogSection.Count) As Integer
        Private ReadOnly temporaryPushAddresses As New Queue(Of String)

        Public Sub New()
            For i As Integer = 0 To logLevels.Length - 1
                logLevels(i) = AgentConstants.LogLevel.Errors
            Next
        End Sub

        ''' <summary>
        ''' Seconds an SNMP request to a device waits for its answer.
        ''' </summary>
        Public Property SnmpTimeout As Integer = 15
        ''' <summary>
        ''' Milliseconds an IP scan waits for a ping's answer.
        ''' </summary>
        Public Property PingTimeout As Integer = 1000
        ''' <summary>
        ''' The PROBE_FEATURE_ bits the configuration turns off.
        ''' </summary>
        Public Property DisabledFeatures As Integer
        Public Property CollectionOn As Boolean = True
        Public Property TftpListeningPort As Integer
        ''' <summary>
        ''' Seconds between the starts of two IP scans; 0 does not wait.
        ''' </summary>
        Public Property IpScanWaitTime As Integer
        Public Property MaxIpScans As Integer = ProbeConstants.MaxIpScan
        ''' <summary>
        ''' Workers kept beyond the 50 the sync-and-scan thread keeps.
        ''' </summary>
        Public Property AdditionalResources As Integer
        Public Property ProbeState As ProbeState = ProbeState.Running
        Public Property AgentInstaller As IAgentInstaller = New AgentInstaller()
        ''' <summary>
        ''' The UDP port the NetFlow collector listens on; 0 listens on none.
        ''' </summary>
        Public Property NetflowInPort As Integer
        Public Property TftpAllowUpload As Boolean
        Public Property PortScanTimeout As Integer = 1000
        Public Property SnmpWalkLimit As Integer = 100000
        Public Property SSDPPort As Integer = 1900
        ''' <summary>
        ''' While False the probe log takes nothing, whatever the sections' levels.
        ''' </summary>
        Public Property DoErrorLogging As Boolean = True
        Public ReadOnly Property GenerationTwoSettings As New GenerationTwoConfiguration

        ''' <summary>
        ''' While set, every transmission and reply is kept in transmissionList.
        ''' </summary>
        Public Shared transmissionTracking As Boolean = False
        Public Shared transmissionList As New LinkedList(Of clsTransmissionTracker)

        Public Class GenerationTwoCredential
            Public Property CredentialTitle As String = ""
            Public Property Username As String = ""
            Public Property Password As String = ""
        End Class

        Public Class GenerationTwoSubnet
            Public Property Network As String = ""
            Public Property Subnet As String = ""
        End Class

        ''' <summary>
        ''' The settings of the second probe generation, whose discovery the LTNet library does. The
        ''' credentials are also the accounts agent pushes use.
        ''' </summary>
        Public Class GenerationTwoConfiguration
            Public Property GenerationTwoEnabled As Boolean
            Public Property IsDataCollectionEnabled As Boolean = True
            Public Property TftpServerListeningPort As Integer
            Public Property LimitDiscoveryToScanWindow As Boolean
            Public Property DiscoveryWindowStart As Date = New Date(2000, 1, 1)
            Public Property DiscoveryWindowEnd As Date = New Date(2000, 1, 1)
            Public Property DiscoveryScanFrequencyMinutes As Integer = 150
            ''' <summary>
            ''' Minutes between two background (online status) scans of a device; 0 scans none.
            ''' </summary>
            Public Property StatusScanFrequencyMinutes As Integer = 15
            Public ReadOnly Property Credentials As New List(Of GenerationTwoCredential)
            Public ReadOnly Property Subnets As New List(Of GenerationTwoSubnet)
            Public ReadOnly Property ExlusionIPAddresses As New List(Of String)
            Public Property EnableComputerArpTableUsage As Boolean
            Public Property ConcurrentThreadCount As Integer
            ''' <summary>
            ''' The UDP ports of the trap and syslog receivers; 0 receives nothing.
            ''' </summary>
            Public Property SnmpTrapServerListeningPort As Integer
            Public Property SyslogServerListeningPort As Integer
            ''' <summary>
            ''' The addresses (comma-separated) the syslog receiver and the TFTP server take
            ''' messages and requests from; empty takes them from every address.
            ''' </summary>
            Public Property SyslogServerIpFilter As String = ""
            Public Property TftpServerIpFilter As String = ""
            Public Property AllowTftpUploads As Boolean
            Public Property CommunityStringGetList As String = ""
            Public Property SnmpTimeoutInSeconds As Integer
            Public Property SnmpV3Username As String = ""
            Public Property AuthenticationSecret As String = ""
            Public Property AuthenticationHashMethod As Integer
            Public Property EncryptionMethodId As Integer
            Public Property EncryptionPassword As String = ""
        End Class

        Default Public Property Item(ByVal section As Integer) As Integer
            Get
                Return logLevels(section)
            End Get
            Set(ByVal value As Integer)
                logLevels(section) = value
            End Set
        End Property

        ''' <summary>
        ''' True when level is within the level set for the section.
        ''' </summary>
        Public Function ShouldLog(ByVal section As Integer, ByVal level As Integer) As Boolean
            Return DoErrorLogging AndAlso level <= Item(section)
        End Function

        ''' <summary>
        ''' The addresses discovery treats as sensitive: the second generation's exclusions.
        ''' </summary>
        Public Function CloneGlobalSensitiveIPAddresses() As List(Of String)
            Return New List(Of String)(GenerationTwoSettings.ExlusionIPAddresses)
        End Function

        ''' <summary>
        ''' Makes the sync-and-scan thread sync at its next pass.
        ''' </summary>
        Public Sub RequestImmediateSync()
            boolSyncImmediately = True
        End Sub

        ''' <summary>
        ''' Writes every probe thread's state, its own information and its last events to
        ''' ProbeTraceDump.txt in the base folder.
        ''' </summary>
        Public Sub PerformTraceDump()
            Dim sb As New Text.StringBuilder
            sb.AppendLine("Trace dump " & Date.Now.ToString())
            SyncLock listThreads
                For Each thread As clsThreadBase In listThreads
                    sb.AppendLine(String.Format("{0} | {1} | {2} | {3}", thread.ThreadName, thread.ThreadTask, thread.ThreadSubTask, thread.ToString()))
                    thread.DumpCustomInformationToStringBuilder(sb)
                    thread.DumpEventsToStringBuilder(sb)
                Next
            End SyncLock
            IO.File.WriteAllText(SystemCmds.ExpandEnvironment(Settings.BasePath & "\ProbeTraceDump.txt"), sb.ToString())
        End Sub

        Public Function IsFeatureDisabled(ByVal feature As Integer) As Boolean
            Return (DisabledFeatures And feature) <> 0
        End Function

        Public Function GetProbeGeneration() As ProbeGenerations
            Return If(GenerationTwoSettings.GenerationTwoEnabled, ProbeGenerations.GenerationTwo, ProbeGenerations.GenerationOne)
        End Function

        ''' <summary>
        ''' The next address a push command named that is no known device, as a device to push to,
        ''' or Nothing.
        ''' </summary>
        Public Function GetTemporaryPushIPAddress() As clsMonitoredDevice
            SyncLock temporaryPushAddresses
                If temporaryPushAddresses.Count = 0 Then Return Nothing
                Return New clsMonitoredDevice With {.IPAddress = temporaryPushAddresses.Dequeue(), .TryPushRightNow = True}
            End SyncLock
        End Function

        ''' <summary>
        ''' The daily refresh: every device is detected again.
        ''' </summary>
        Public Sub SignalUpdateNetworkDevices()
            SyncLock listFoundDevices
                For Each device As clsMonitoredDevice In listFoundDevices
                    device.LastDetectionScan = dtOldTimeIndicator
                Next
            End SyncLock
        End Sub

#Region "Synchronization"

        ''' <summary>
        ''' Fetches the configuration, then the network devices, known devices, detection and
        ''' collection templates and syslog and trap filters, each as the Data of the server's reply,
        ''' moves the listeners to the configured ports and runs the commands the replies brought. When the server does not answer the configuration request, everything
        ''' stays as it was.
        ''' </summary>
        Public Sub PeformSynchonization(ByVal thread As clsThreadBase)
            boolNetworkDeviceAdded = False
            Try
                thread.ThreadSubTask = "Fetching configuration"
                Dim reply As clsXmlTransmissionDocument = SendToServerViaXml(ProbeConstants.cmdGetProbeConfigurationData, New NameValueCollection, False)
                If reply Is Nothing OrElse reply.DataNode Is Nothing Then
                    AddSystemEvent("Synchronization failed: no configuration from the server", clsBranoViaEvent.ProbeEventLevel.EventLevelWarning)
                    Return
                End If
                ApplyConfiguration(reply.DataNode)
                thread.ThreadSubTask = "Fetching devices and templates"
                reply = SendToServerViaXml(ProbeConstants.cmdGetNetworkDevices, New NameValueCollection, False)
                If reply?.DataNode IsNot Nothing Then SyncMonitoredDevices(reply.DataNode.ChildNodes)
                reply = SendToServerViaXml(ProbeConstants.cmdGetKnownDevices, New NameValueCollection, False)
                If reply?.DataNode IsNot Nothing Then SyncKnownDevices(reply.DataNode.ChildNodes)
                reply = SendToServerViaXml(ProbeConstants.cmdGetDetectionTemplates, New NameValueCollection, False)
                If reply?.DataNode IsNot Nothing Then SyncDetectionTemplates(reply.DataNode.ChildNodes)
                reply = SendToServerViaXml(ProbeConstants.cmdGetCollectionTemplates, New NameValueCollection, False)
                If reply?.DataNode IsNot Nothing Then SyncCollectionTemplates(reply.DataNode.ChildNodes)
                reply = SendToServerViaXml(ProbeConstants.cmdGetSyslogTrapFilters, New NameValueCollection, False)
                If reply?.DataNode IsNot Nothing Then clsSyslogReceiver.SyncFilters(reply.DataNode.ChildNodes)
                reply = SendToServerViaXml(ProbeConstants.cmdGetSnmpTrapFilters, New NameValueCollection, False)
                If reply?.DataNode IsNot Nothing Then clsSnmpTrapReceiver.SyncFilters(reply.DataNode.ChildNodes)
                UpdateListeningPorts()
                AddSystemEvent(String.Format("Synchronized: {0} devices, {1} known devices, {2} detection and {3} collection templates",
                                             listFoundDevices.Count, listKnownDevices.Count, listDetectionTemplates.Count, listCollectionTemplates.Count), clsBranoViaEvent.ProbeEventLevel.EventLevelNormal)
                RunCommands()
            Catch ex As Exception
                AddSystemEvent("Synchronization failed: " & ex.Message, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning)
            End Try
        End Sub

        ''' <summary>
        ''' The configuration's elements: SubNets ("ip,count|ip,count"), CommunityStrings (","-
        ''' separated), CentralSyncPeriod and NetworkScanPeriod (seconds), WatchdogJogRequirement and
        ''' WatchdogReplace (supervisor passes), LogLevel (every section), a Credential (CredentialTitle,
        ''' Username, Password) or Subnet (Network, Subnet) each, an ExclusionIp each, and any property
        ''' of this class or of GenerationTwoSettings by its name.
        ''' </summary>
        Private Sub ApplyConfiguration(ByVal configuration As Xml.XmlNode)
            GenerationTwoSettings.Credentials.Clear()
            GenerationTwoSettings.Subnets.Clear()
            GenerationTwoSettings.ExlusionIPAddresses.Clear()
            For Each node As Xml.XmlNode In configuration.ChildNodes
                Dim text As String = node.InnerText
                Select Case node.Name
                    Case "SubNets"
                        strConfigurationSubNets = text
                    Case "CommunityStrings"
                        strConfigurationCommunityStrings = text
                    Case "CentralSyncPeriod"
                        intConfiurationCentralSyncPeriod = CLng(text)
                    Case "NetworkScanPeriod"
                        intConfiurationNetworkScanPeriod = CLng(text)
                    Case "WatchdogJogRequirement"
                        intWatchdogCounterJogRequirement = CInt(text)
                    Case "WatchdogReplace"
                        intWatchdogCounterReplace = CInt(text)
                    Case "LogLevel"
                        For i As Integer = 0 To logLevels.Length - 1
                            logLevels(i) = CInt(text)
                        Next
                    Case "Credential"
                        GenerationTwoSettings.Credentials.Add(New GenerationTwoCredential With {
                            .CredentialTitle = node("CredentialTitle")?.InnerText, .Username = node("Username")?.InnerText, .Password = node("Password")?.InnerText})
                    Case "Subnet"
                        GenerationTwoSettings.Subnets.Add(New GenerationTwoSubnet With {.Network = node("Network")?.InnerText, .Subnet = node("Subnet")?.InnerText})
                    Case "ExclusionIp"
                        GenerationTwoSettings.ExlusionIPAddresses.Add(text)
                    Case Else
                        If Not SetProperty(Me, node.Name, text) AndAlso Not SetProperty(GenerationTwoSettings, node.Name, text) Then
                            LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeLogLevel.SignificantActivity, "Unknown configuration element " & node.Name)
                        End If
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Moves the NetFlow collector and the syslog and trap receivers to the ports the
        ''' configuration names.
        ''' </summary>
        Private Sub UpdateListeningPorts()
            Dim threads As List(Of clsThreadBase)
            SyncLock listThreads
                threads = New List(Of clsThreadBase)(listThreads)
            End SyncLock
            For Each thread As clsThreadBase In threads
                If TypeOf thread Is clsNetFlowCollector Then DirectCast(thread, clsNetFlowCollector).UpdateNetFlowListeningPort(NetflowInPort)
                If TypeOf thread Is clsSyslogReceiver Then DirectCast(thread, clsSyslogReceiver).UpdateListeningPort(GenerationTwoSettings.SyslogServerListeningPort)
                If TypeOf thread Is clsSnmpTrapReceiver Then DirectCast(thread, clsSnmpTrapReceiver).UpdateListeningPort(GenerationTwoSettings.SnmpTrapServerListeningPort)
            Next
        End Sub

        Private Shared Function SetProperty(ByVal target As Object, ByVal name As String, ByVal text As String) As Boolean
            Dim member As Reflection.PropertyInfo = target.GetType().GetProperty(name)
            If member Is Nothing OrElse Not member.CanWrite Then Return False
            member.SetValue(target, Convert.ChangeType(text, member.PropertyType, Globalization.CultureInfo.InvariantCulture), Nothing)
            Return True
        End Function

        ''' <summary>
        ''' Runs the commands the server sent and reports each one's status (cmdUpdateCommandStatus):
        ''' RefreshConfig syncs again, InitiateNetworkScan scans at once, PushEvvaLin pushes an agent
        ''' to its address or, without one, to every device, ToggleDebugging turns the probe log to
        ''' every activity and back; any other command fails.
        ''' </summary>
        Private Sub RunCommands()
            Dim commands As List(Of clsProbeCommand)
            SyncLock listPendingCommands
                commands = New List(Of clsProbeCommand)(listPendingCommands)
                listPendingCommands.Clear()
            End SyncLock
            For Each command As clsProbeCommand In commands
                Dim status As ProbeConstants.ProbeCommandStatus = ProbeConstants.ProbeCommandStatus.Complete
                Dim parameter As String = If(command.Parameters.Length > 0, command.Parameters(0), "")
                Select Case command.CommandCode
                    Case ProbeConstants.ProbeCommands.RefreshConfig
                        boolSyncImmediately = True
                    Case ProbeConstants.ProbeCommands.InitiateNetworkScan
                        boolScanImmediately = True
                    Case ProbeConstants.ProbeCommands.PushEvvaLin
                        If parameter = "" Then
                            EnableImmediatePush()
                        ElseIf FindDeviceByIp(parameter) IsNot Nothing Then
                            FindDeviceByIp(parameter).TryPushRightNow = True
                        Else
                            SyncLock temporaryPushAddresses
                                temporaryPushAddresses.Enqueue(parameter)
                            End SyncLock
                        End If
                    Case ProbeConstants.ProbeCommands.ToggleDebugging
                        Dim level As Integer = If(logLevels(0) = ProbeConstants.ProbeLogLevel.NormalActivity, ProbeConstants.ProbeLogLevel.Errors, ProbeConstants.ProbeLogLevel.NormalActivity)
                        For i As Integer = 0 To logLevels.Length - 1
                            logLevels(i) = level
                        Next
                    Case Else
                        status = ProbeConstants.ProbeCommandStatus.Failed
                End Select
                AddSystemEvent(String.Format("Command {0} ({1}): {2}", command.CommandId, command.CommandCode, status), clsBranoViaEvent.ProbeEventLevel.EventLevelSignificant)
                SendToServerViaXml(ProbeConstants.cmdUpdateCommandStatus, New NameValueCollection From {
                                   {"CommandID", command.CommandId.ToString()}, {"Status", CInt(status).ToString()}}, False)
            Next
        End Sub

#End Region

#Region "Start and stop"

        ''' <summary>
        ''' Starts the probe when none runs: the probe system, then its web server (before the
        ''' supervisor, which gives it its port), supervisor, sync-and-scan and LTNet threads, and
        ''' the NetFlow collector and syslog and trap receivers, which each sync moves to their ports.
        ''' </summary>
        Public Shared Sub StartProbe()
            If ServiceState2.ProbeSystem IsNot Nothing AndAlso ServiceState2.ProbeSystem.ProbeState <> ProbeState.Stopped Then Return
            Dim probe As New BranoViaSystem
            ServiceState2.ProbeSystem = probe
            refProbeSystem = probe
            Dim webServer As New clsSimpleWebServer()
            Dim supervisor As New clsSupervisorThread()
            Dim syncAndScan As New clsSyncAndScanThread()
            Dim discovery As New LTNetActivationThread()
            Dim netFlow As New clsNetFlowCollector()
            Dim syslog As New clsSyslogReceiver()
            Dim traps As New clsSnmpTrapReceiver()
            AddSystemEvent("Probe started", clsBranoViaEvent.ProbeEventLevel.EventLevelSignificant)
            LogService.WriteLogEntry("Network probe started")
        End Sub

        ''' <summary>
        ''' Stops every probe thread through clsThreadBase and waits up to 30 s for them to end.
        ''' </summary>
        Public Shared Sub StopProbe()
            Dim probe As BranoViaSystem = ServiceState2.ProbeSystem
            If probe Is Nothing OrElse probe.ProbeState = ProbeState.Stopped Then Return
            probe.ProbeState = ProbeState.Stopping
            StopAllThreads()
            Dim deadline As Date = Date.UtcNow.AddSeconds(30)
            While Date.UtcNow < deadline AndAlso listThreads.Count > 0
                Threading.Thread.Sleep(100)
            End While
            probe.ProbeState = ProbeState.Stopped
            LogService.WriteLogEntry(String.Format("Network probe stopped, {0} threads left", listThreads.Count))
        End Sub

        ''' <summary>
        ''' ToggleProbe: "1" makes this agent a probe and starts it, "0" stops it; the choice is kept
        ''' in the settings (ProbeInstalled), where the next start reads it.
        ''' </summary>
        Public Shared Function ToggleProbe(ByVal parameters As String) As Boolean
            Dim install As Boolean
            Select Case parameters.Trim()
                Case "1"
                    install = True
                Case "0"
                    install = False
                Case Else
                    Return False
            End Select
            Settings.GlobalSettings(GSettings.ProbeInstalled) = If(install, 1, 0)
            Settings.SaveSettings()
            If install Then StartProbe() Else StopProbe()
            Return True
        End Function

        ''' <summary>
        ''' ProbeControl: "pause" or "continue" the running probe.
        ''' </summary>
        Public Shared Function ControlProbe(ByVal parameters As String) As Boolean
            Dim probe As BranoViaSystem = ServiceState2.ProbeSystem
            If probe Is Nothing OrElse probe.ProbeState = ProbeState.Stopped Then Return False
            Select Case parameters.Trim().ToLowerInvariant()
                Case "pause"
                    probe.ProbeState = ProbeState.Paused
                    SetServiceFlags(True)
                Case "continue"
                    probe.ProbeState = ProbeState.Running
                    SetServiceFlags(False)
                Case Else
                    Return False
            End Select
            Return True
        End Function

#End Region
    End Class
End Namespace
