Imports System.Collections.Specialized
Imports System.IO
Imports MeldeLix.Constants
Imports QUALAVEX
Imports QUALAVEX.BranoViaLibrary
Imports Xunit

' The network probe: its channel to the stand-in server, its workers and threads. Detection asks
' Debian's snmpd, which .ci/run starts on 127.0.0.1:19061 (community public).
<Collection("Server channel")>
Public Class ProbeTests

    ''' <summary>
    ''' An agent installer that holds the push until Release is set.
    ''' </summary>
    Private Class HeldInstaller
        Implements IAgentInstaller
        Public ReadOnly Started As New Threading.ManualResetEvent(False)
        Public ReadOnly Release As New Threading.ManualResetEvent(False)
        Public User As String
        Public LocationId As Integer

        Public Function InstallEvvalin(pcName As String, user As String, password As String, ByRef errorLevel As Integer, pushAccounts() As String, locationId As Integer, basePath As String, tempPath As String,
                                       foundDevices As List(Of clsMonitoredDevice), probeSystem As BranoViaSystem) As String Implements IAgentInstaller.InstallEvvalin
            Me.User = user
            Me.LocationId = locationId
            Started.Set()
            Release.WaitOne()
            Return "held"
        End Function
    End Class

    ''' <summary>
    ''' A new base folder, computer 42 at location 1, no cached uploads or commands, and the server
    ''' address: the stand-in server's, once it answers, when one is given, else a closed port.
    ''' </summary>
    Private Shared Sub Prepare(Optional server As StubServerProcess = Nothing)
        modProbeVariables.listCachedUploadData.Clear()
        ServiceState2.ProbeCommands.Clear()
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Settings.BasePath)
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.SvrPass) = "server-secret"
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.LocID) = 1
        Settings.SystemSettings(16) = If(server Is Nothing, "http://127.0.0.1:" & StubServerProcess.FreePort(), server.Address)
        If server IsNot Nothing Then server.WaitUntilAnswered(Function() AgentCommunications.SendInfo(0, New NameValueCollection(), "") <> "")
    End Sub

    <Fact>
    Public Sub TransmissionReachesTheServerAndItsReplyBringsCommandsAndDevices()
        Using server As New StubServerProcess()
            Directory.CreateDirectory(Path.Combine(server.Data, "probe"))
            File.WriteAllText(Path.Combine(server.Data, "probe", "102.xml"), "<Device><12482>7</12482><119603>127.0.0.1:19061</119603><119593>public</119593></Device>")
            File.WriteAllText(Path.Combine(server.Data, "probequeue.txt"), "5,7,127.0.0.9|a%7Cb & <c>" & vbLf)
            Prepare(server)
            Try
                Dim reply As clsXmlTransmissionDocument = ServiceState.SendToServerViaXml(ProbeConstants.cmdGetNetworkDevices, New NameValueCollection From {{"Note", "a & <b>"}}, False)

                Dim sent As String = Assert.Single(server.RequestLines().Where(Function(l) l.Contains("<CommandCode>102</CommandCode>")))
                Assert.Contains("<ComputerId>42</ComputerId>", sent)
                Assert.Contains("<Item Name=""Note"">a &amp; &lt;b&gt;</Item>", sent)
                Dim command As clsProbeCommand = Assert.Single(ServiceState2.ProbeCommands)
                Assert.Equal({5, 7}, {command.CommandId, command.CommandCode})
                Assert.Equal({"127.0.0.9", "a|b & <c>"}, command.Parameters)

                ServiceState.SyncMonitoredDevices(reply.DataNode.ChildNodes)
                Dim device As clsMonitoredDevice = Assert.Single(modProbeVariables.listFoundDevices)
                Assert.Equal({"7", "127.0.0.1:19061", "public"}, {device.UniqueIdentifier.ToString(), device.IPAddress, device.SnmpReadCommunityName})
                Assert.Equal("7,127.0.0.1:19061,", File.ReadAllText(Path.Combine(Settings.BasePath, "NetworkDevices.ltc")).Trim())
            Finally
                ServiceState2.ProbeCommands.Clear()
                modProbeVariables.listFoundDevices.Clear()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnansweredTransmissionsWaitInTheUploadCache()
        Prepare()
        Try
            Assert.Null(ServiceState.SendToServerViaXml(ProbeConstants.cmdSaveCollectedSnmpData, New NameValueCollection From {{"x", "1"}}, False))
            Dim waiting As clsCollectedDataGroup = Assert.Single(modProbeVariables.listCachedUploadData)
            Assert.Equal(ProbeConstants.cmdSaveCollectedSnmpData, waiting.CommandCode)
            Assert.Equal("1", waiting.DataCollection("x"))
            ' While something waits, an upload that may wait joins it unsent.
            Assert.Null(ServiceState.SendToServerViaXml(ProbeConstants.cmdUpdateNetworkDevice, New NameValueCollection From {{"y", "2"}}))
            Assert.Equal({ProbeConstants.cmdSaveCollectedSnmpData, ProbeConstants.cmdUpdateNetworkDevice}, modProbeVariables.listCachedUploadData.Select(Function(g) g.CommandCode))
        Finally
            modProbeVariables.listCachedUploadData.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub IPToolGivesTheNetworksHostRangeAndTheNextAddress()
        Dim tool As New IPTool("127.0.0.5")
        Assert.Equal(29, tool.getNetworkPrefixByMask("255.255.255.248"))
        tool.setNetworkPrefix(29)
        Assert.Equal({"127.0.0.1", "127.0.0.6"}, tool.getNetworkIPRange())
        Assert.Equal(6, tool.getMaxNetworkHosts())
        tool.setNetworkPrefix(32)
        Assert.Equal({"127.0.0.5", "127.0.0.5"}, tool.getNetworkIPRange())
        Assert.Equal(1, tool.getMaxNetworkHosts())
        Assert.Equal("127.0.1.0", IPTool.getNextIP("127.0.0.255").getIp())
        Assert.Equal("0.0.0.0", IPTool.getNextIP("255.255.255.255").getIp())
    End Sub

    <Fact>
    Public Sub AFreeWorkerWhoseFlagsAllowTheTaskTakesItAndABusyOneTakesNoOther()
        Prepare()
        modProbeVariables.refProbeSystem = New BranoViaSystem
        modProbeVariables.refProbeSystem.GenerationTwoSettings.Credentials.Add(New BranoViaSystem.GenerationTwoCredential With {.Username = "probeadmin"})
        Dim installer As New HeldInstaller
        Dim scanner As New clsWorkerThread(1, installer, clsWorkerThread.PermissionFlags.TaskIpScanDiscovery)
        Dim all As New clsWorkerThread(2, installer, clsWorkerThread.PermissionFlags.TaskAll)
        Try
            Assert.Same(scanner, ServiceState.FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskIpScanDiscovery))
            Assert.Same(all, ServiceState.FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskDetection))
            Dim device As New clsMonitoredDevice With {.IPAddress = "127.0.0.9", .TryPushRightNow = True}
            Assert.False(scanner.DoPush(device))
            Assert.True(all.DoPush(device))
            Assert.False(device.TryPushRightNow)
            Assert.True(installer.Started.WaitOne(10000))
            Assert.Equal("probeadmin", installer.User)
            Assert.Null(ServiceState.FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskPush))
            Assert.False(all.DoDetection(device))
            Assert.Equal({1, 1, 2}, {ServiceState.GetBusyWorkerThreadCount(clsWorkerThread.WorkerTask.ctDoPush), ServiceState.GetFreeWorkerThreadCount(),
                                     ServiceState.GetTotalWorkerCount(clsWorkerThread.PermissionFlags.TaskIpScanDiscovery)})
            installer.Release.Set()
            StubServerProcess.WaitFor(Function() Not all.IsBusy, "the push did not end")
            Assert.Same(all, ServiceState.FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskPush))
        Finally
            installer.Release.Set()
            scanner.DoCloseThread()
            all.DoCloseThread()
            StubServerProcess.WaitFor(Function() modProbeVariables.listThreads.Count = 0, "the workers did not end")
        End Try
    End Sub

    <Fact>
    Public Sub TheStoredLocationReachesThePushAndTheSystemInformationPage()
        Settings.MainRegkey = "EvvaLinTest" & Path.GetRandomFileName().Replace(".", "")
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Settings.BasePath)
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & LTSystemKeyNames.Base).SetValue(LTSystemKeyNames.SystemLocationID, "7")
        modProbeVariables.refProbeSystem = New BranoViaSystem
        Dim installer As New HeldInstaller
        installer.Release.Set()
        Dim worker As New clsWorkerThread(1, installer, clsWorkerThread.PermissionFlags.TaskAll)
        Try
            Settings.ReadSettings(String.Empty)
            Assert.True(worker.DoPush(New clsMonitoredDevice With {.IPAddress = "127.0.0.9"}))
            Assert.True(installer.Started.WaitOne(10000))
            Assert.Equal(7, installer.LocationId)
            Dim page As New Text.StringBuilder
            Call New clsSimpleWebServer(True).ShowSystemInformation(page, False)
            Assert.Contains("<th>GSettings.LocID   </th>" & Environment.NewLine & "   <td align=""right"">7", page.ToString())
            Assert.Contains("<th>Global Compiled Sensitive IP Addresses", page.ToString())
        Finally
            worker.DoCloseThread()
            StubServerProcess.WaitFor(Function() modProbeVariables.listThreads.Count = 0, "the worker did not end")
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & Settings.MainRegkey, False)
        End Try
    End Sub

    <Fact>
    Public Sub DetectionSendsTheSystemGroupAndTheTemplateWhoseRequirementsHold()
        Using server As New StubServerProcess()
            Prepare(server)
            modProbeVariables.refProbeSystem = New BranoViaSystem
            Dim template As New clsDetectionTemplate(5) With {.ProtocolType = modProbeVariables.DETECTION_TYPE_SNMP, .AppliesToGuid = modProbeVariables.BASE_DEVICE_LIBRARY_DEVICE_GUID,
                                                              .ResultsInGuid = "netsnmp", .NewManufacturer = "Net-SNMP"}
            template.ListRequirements.Add(New clsDetectionTemplateRequirement(1) With {.RuleCode = ProbeConstants.DRRC_REG_EX, .RuleArg1 = "1.3.6.1.2.1.1.2.0", .RuleArg2 = "^1\.3\.6\.1\.4\.1\.8072\."})
            modProbeVariables.listDetectionTemplates.AddObject(template, 5)
            Dim worker As New clsWorkerThread(1, Nothing, clsWorkerThread.PermissionFlags.TaskDetection)
            Try
                Assert.True(worker.DoDetection(New clsMonitoredDevice With {.UniqueIdentifier = 7, .IPAddress = "127.0.0.1:19061", .SnmpVersionFlags = 2, .SnmpReadCommunityName = "public"}))
                StubServerProcess.WaitFor(Function() server.Requests().Contains("<CommandCode>108</CommandCode>"), "no device update was sent")
                Dim sent As String = server.Requests()
                Assert.Contains("<Item Name=""1.3.6.1.2.1.1.5.0"">" & Environment.MachineName & "</Item>", sent)
                Assert.Contains("<Item Name=""Manufacturer"">Net-SNMP</Item>", sent)
                Assert.Contains("<Item Name=""DeviceGuid"">netsnmp</Item>", sent)
            Finally
                modProbeVariables.listDetectionTemplates.RemoveObject(5)
                worker.DoCloseThread()
                StubServerProcess.WaitFor(Function() modProbeVariables.listThreads.Count = 0, "the worker did not end")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SupervisorReplacesAStuckWorkerAndStoppingTheProbeEndsItsThreads()
        Prepare()
        modProbeVariables.intWatchdogCounterReplace = 4
        Dim installer As New HeldInstaller
        ' The device is due for a push only.
        Dim device As New clsMonitoredDevice With {.IPAddress = "127.0.0.9", .TryPushRightNow = True, .LastDetectionScan = Date.Now, .LastNetworkInformationScan = Date.Now}
        modProbeVariables.listFoundDevices.Add(device)
        Try
            Assert.Equal("True", AgentCommands.Handlers(modEnums.RemoteCommandIDs.ToggleProbe)("1"))
            ServiceState2.ProbeSystem.AgentInstaller = installer
            Assert.True(installer.Started.WaitOne(30000), "no worker took the push")
            Dim stuck As clsWorkerThread = modProbeVariables.listThreads.OfType(Of clsWorkerThread).Single(Function(w) w.State = clsWorkerThread.WorkerTask.ctDoPush)
            StubServerProcess.WaitFor(Function() Not modProbeVariables.listThreads.Contains(stuck), "the stuck worker was not closed")
            StubServerProcess.WaitFor(Function() ServiceState.GetTotalWorkerCount() >= 50, "the worker was not replaced")

            Assert.Equal("True", AgentCommands.Handlers(modEnums.RemoteCommandIDs.ProbeControl)("pause"))
            Assert.True(ServiceState2.IsPaused)
            Assert.Equal("True", AgentCommands.Handlers(modEnums.RemoteCommandIDs.ProbeControl)("continue"))
            Assert.False(ServiceState2.IsPaused)
            Assert.Throws(Of CommandFailedException)(Function() AgentCommands.Handlers(modEnums.RemoteCommandIDs.ProbeControl)("restart"))

            Assert.Equal("True", AgentCommands.Handlers(modEnums.RemoteCommandIDs.ToggleProbe)("0"))
            Assert.Empty(modProbeVariables.listThreads)
        Finally
            installer.Release.Set()
            BranoViaSystem.ToggleProbe("0")
            modProbeVariables.intWatchdogCounterReplace = 5400
            modProbeVariables.listFoundDevices.Remove(device)
        End Try
    End Sub
End Class
