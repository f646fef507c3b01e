Imports System.Collections.Specialized

Namespace QUALAVEX.BranoViaLibrary
    ''' <summary>
    ''' A worker of the probe (ServiceState calls it ManagedThread): the sync-and-scan thread hands
    ''' it one task at a time, which its Do function takes only while the worker is free and its
    ''' permission flags allow the task. While it works at a task, or is closing, the worker counts
    ''' as paused (it takes no task); at a task it lets its watchdog run on, so the supervisor
    ''' closes a worker stuck past intWatchdogCounterReplace passes and the sync-and-scan thread
    ''' makes a new one.
    ''' </summary>
    Friend Class clsWorkerThread
        Inherits clsThreadBase

        <Flags>
        Public Enum PermissionFlags
            TaskPush = 1
            TaskCollection = 2
            TaskDetection = 4
            TaskBackgroundScan = 8
            TaskIpScanDiscovery = 16
            TaskAll = 255
        End Enum

        Public Enum WorkerTask
            ctIdle
            ctDoPush
            ctDoCollection
            ctDoDetection
            ctDoBackgroundScan
            ctDoIpScan
        End Enum

        ''' <summary>
        ''' The system group's sysDescr, sysObjectID, sysContact, sysName and sysLocation.
        ''' </summary>
        Private Shared ReadOnly SystemGroupOids As String() = {"1.3.6.1.2.1.1.1.0", "1.3.6.1.2.1.1.2.0", "1.3.6.1.2.1.1.4.0", "1.3.6.1.2.1.1.5.0", "1.3.6.1.2.1.1.6.0"}

        Private ReadOnly permissions As PermissionFlags
        Private ReadOnly agentInstaller As IAgentInstaller
        Private ReadOnly taskReady As New Threading.AutoResetEvent(False)
        Private currentTask As WorkerTask = WorkerTask.ctIdle
        Private taskDevice As clsMonitoredDevice
        Private taskAddress As IpAddressToScan

        Public ReadOnly Property ThreadID As Integer

        Public Sub New(ByVal index As Integer, ByVal installer As IAgentInstaller, ByVal permissionFlags As PermissionFlags)
            MyBase.New("Worker thread " & index.ToString())
            ThreadID = index
            permissions = permissionFlags
            agentInstaller = installer
            boolAutoRemove = True
            ThreadTask = "Idle"
            threadRunningThread = New Threading.Thread(AddressOf WorkerLoop)
            threadRunningThread.Priority = Threading.ThreadPriority.BelowNormal
            threadRunningThread.IsBackground = True
            threadRunningThread.Start()
        End Sub

        ''' <summary>
        ''' The task the worker is at, ctIdle when free.
        ''' </summary>
        Public ReadOnly Property State As WorkerTask
            Get
                Return currentTask
            End Get
        End Property

        Public ReadOnly Property IsBusy As Boolean
            Get
                Return currentTask <> WorkerTask.ctIdle
            End Get
        End Property

        ''' <summary>
        ''' True when the worker may do one of the tasks of filter.
        ''' </summary>
        Public Function Accepts(ByVal filter As PermissionFlags) As Boolean
            Return (permissions And filter) <> 0
        End Function

        Public Overrides Function IsPaused() As Boolean
            Return IsBusy OrElse Not KeeepRunning
        End Function

        Public Overrides Sub JogWatchdog()
            If Not IsBusy Then MyBase.JogWatchdog()
        End Sub

        Public Function DoPush(ByVal device As clsMonitoredDevice) As Boolean
            If Not StartTask(WorkerTask.ctDoPush, PermissionFlags.TaskPush, device, Nothing) Then Return False
            device.TryPushRightNow = False
            Return True
        End Function

        Public Function DoCollection(ByVal device As clsMonitoredDevice) As Boolean
            If Not StartTask(WorkerTask.ctDoCollection, PermissionFlags.TaskCollection, device, Nothing) Then Return False
            device.LastCollectionScan = Date.Now
            Return True
        End Function

        Public Function DoDetection(ByVal device As clsMonitoredDevice) As Boolean
            If Not StartTask(WorkerTask.ctDoDetection, PermissionFlags.TaskDetection, device, Nothing) Then Return False
            device.LastDetectionScan = Date.Now
            Return True
        End Function

        Public Function DoBackgroundScan(ByVal device As clsMonitoredDevice) As Boolean
            Return StartTask(WorkerTask.ctDoBackgroundScan, PermissionFlags.TaskBackgroundScan, device, Nothing)
        End Function

        Public Function DoIpScan(ByVal address As IpAddressToScan) As Boolean
            Return StartTask(WorkerTask.ctDoIpScan, PermissionFlags.TaskIpScanDiscovery, Nothing, address)
        End Function

        ''' <summary>
        ''' Ends the worker; one stuck at a task is aborted.
        ''' </summary>
        Public Sub DoCloseThread()
            KeeepRunning = False
            If IsBusy Then
                AbortThread()
            Else
                taskReady.Set()
            End If
        End Sub

        Private Function StartTask(ByVal task As WorkerTask, ByVal permission As PermissionFlags, ByVal device As clsMonitoredDevice, ByVal address As IpAddressToScan) As Boolean
            SyncLock taskReady
                If IsBusy OrElse Not KeeepRunning OrElse Not Accepts(permission) Then Return False
                taskDevice = device
                taskAddress = address
                currentTask = task
            End SyncLock
            ThreadTask = task.ToString()
            ThreadSubTask = If(device IsNot Nothing, device.IPAddress, address.ToString())
            taskReady.Set()
            Return True
        End Function

        Private Sub WorkerLoop()
            Try
                While KeeepRunning
                    If Not IsBusy Then ResetWatchdog()
                    If taskReady.WaitOne(500) AndAlso IsBusy AndAlso KeeepRunning Then RunTask()
                End While
            Finally
                OnThreadExit()
            End Try
        End Sub

        Private Sub RunTask()
            Try
                Select Case currentTask
                    Case WorkerTask.ctDoPush
                        Push(taskDevice)
                    Case WorkerTask.ctDoDetection
                        Detect(taskDevice)
                    Case WorkerTask.ctDoCollection
                        Collect(taskDevice)
                    Case WorkerTask.ctDoBackgroundScan
                        CheckOnlineStatus(taskDevice)
                    Case WorkerTask.ctDoIpScan
                        ScanAddress(taskAddress)
                End Select
            Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
                AddEvent(New clsBranoViaEvent(currentTask.ToString() & " failed: " & ex.Message, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning))
            End Try
            ThreadTask = "Idle"
            ThreadSubTask = ""
            currentTask = WorkerTask.ctIdle
        End Sub

#Region "Tasks"

        ''' <summary>
        ''' Pushes an agent through the probe's installer with the first credential of the settings.
        ''' </summary>
        Private Sub Push(ByVal device As clsMonitoredDevice)
            Dim push As New clsProbePushWrapper With {.pcname = device.IPAddress, .agentInstaller = agentInstaller}
            Dim credential As BranoViaSystem.GenerationTwoCredential = refProbeSystem.GenerationTwoSettings.Credentials.FirstOrDefault()
            If credential IsNot Nothing Then
                push.user = credential.Username
                push.password = credential.Password
            End If
            push.DoPush()
            AddSystemEvent(String.Format("Push to {0}: {1} ({2})", device.IPAddress, push.result_string, push.result), clsBranoViaEvent.ProbeEventLevel.EventLevelSignificant)
        End Sub

        ''' <summary>
        ''' Reads the device's system group over SNMP, follows the detection templates from the base
        ''' device type while one's requirements hold, and sends what it found (cmdUpdateNetworkDevice).
        ''' </summary>
        Private Sub Detect(ByVal device As clsMonitoredDevice)
            SendToServerViaXml(ProbeConstants.cmdUpdateNetworkDevice, device.RunDetectionAlgorithms(New clsProgressTracker))
        End Sub

        ''' <summary>
        ''' The detection of Detect, for the device's RunDetectionAlgorithms; each step goes to
        ''' progress.
        ''' </summary>
        Friend Shared Function DetectDevice(ByVal device As clsMonitoredDevice, ByVal progress As clsProgressTracker) As NameValueCollection
            Dim values As New List(Of clsCollectedData)(SystemGroupOids.Select(Function(oid) New clsCollectedDataSnmp With {.OidValue = oid}))
            Dim report As New NameValueCollection From {{"DeviceId", device.UniqueIdentifier.ToString()}, {"IPAddress", device.IPAddress}}
            If Not SnmpService.CollectSnmpValues(device, values, 0) Then
                report.Add("Status", "No SNMP answer")
                progress.AddProgressText("No SNMP answer")
            Else
                For Each value As clsCollectedDataSnmp In values
                    report.Add(value.OidValue, value.ToString())
                Next
                device.SystemDescription = values(0).ToString()
                progress.AddProgressText("System description: " & device.SystemDescription)
                Dim deviceGuid As String = BASE_DEVICE_LIBRARY_DEVICE_GUID
                For depth As Integer = 1 To 10
                    Dim template As clsDetectionTemplate = GetDetectionTemplates(True, DETECTION_TYPE_SNMP, deviceGuid).FirstOrDefault(Function(t) t.CreateCloneTemplateList().All(Function(r) MeetsRequirement(device, r)))
                    If template Is Nothing OrElse template.ResultsInGuid = deviceGuid Then Exit For
                    deviceGuid = template.ResultsInGuid
                    report("Template") = template.TemplateName
                    report("Manufacturer") = template.NewManufacturer
                    report("Model") = template.NewModel
                    progress.AddProgressText("Template matched: " & template.TemplateName)
                Next
                report.Add("DeviceGuid", deviceGuid)
            End If
            Return report
        End Function

        Private Shared Function MeetsRequirement(ByVal device As clsMonitoredDevice, ByVal requirement As clsDetectionTemplateRequirement) As Boolean
            Dim value As String = ""
            Dim answered As Boolean = SnmpService.TryGetOidValue(device, requirement.RuleArg1, value)
            Select Case requirement.RuleCode
                Case ProbeConstants.DRRC_VERIFY_EXISTS
                    Return answered
                Case ProbeConstants.DRRC_VERIFY_NON_EXISTANCE
                    Return Not answered
                Case ProbeConstants.DRRC_REG_EX
                    Return answered AndAlso Text.RegularExpressions.Regex.IsMatch(value, requirement.RuleArg2)
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Gets the OID of each active OID-query rule of the device's collection template and walks
        ''' the OID of each walk rule, and sends the values (cmdSaveCollectedSnmpData).
        ''' </summary>
        Private Sub Collect(ByVal device As clsMonitoredDevice)
            Dim template As clsCollectionTemplate = FindCollectionTemplateById(True, device.CollectionTemplate)
            If template Is Nothing Then Return
            Dim data As New NameValueCollection From {{"DeviceId", device.UniqueIdentifier.ToString()}, {"TemplateId", template.TemplateId.ToString()}}
            For Each rule As clsCollectionTemplateRule In template.CreateCloneRuleList().Where(Function(r) r.IsActive)
                Select Case rule.GetCode
                    Case ProbeConstants.CTGC_OID_QUERY
                        Dim value As String = ""
                        If SnmpService.TryGetOidValue(device, rule.RuleArg1, value) Then data.Add(rule.GetName, value)
                    Case ProbeConstants.CTGC_PERFORM_WALK
                        Dim walked As New List(Of clsCollectedDataSnmp)
                        SnmpService.WalkOidTable(device, walked, rule.RuleArg1)
                        For Each value As clsCollectedDataSnmp In walked
                            data.Add(value.OidValue, value.ToString())
                        Next
                End Select
            Next
            SendToServerViaXml(ProbeConstants.cmdSaveCollectedSnmpData, data)
        End Sub

        ''' <summary>
        ''' Pings the device's host and sends whether it answered (cmdUpdateNetworkDeviceStatus).
        ''' </summary>
        Private Sub CheckOnlineStatus(ByVal device As clsMonitoredDevice)
            Dim online As Boolean = Ping(device.IPAddress.Split(":"c)(0))
            SendToServerViaXml(ProbeConstants.cmdUpdateNetworkDeviceStatus, New NameValueCollection From {
                               {"DeviceId", device.UniqueIdentifier.ToString()}, {"Online", If(online, "1", "0")}})
        End Sub

        ''' <summary>
        ''' A quick scan pings the address and queues an address that answers and is no known device
        ''' for the advanced scan; that one asks the address's sysDescr with each configured community
        ''' and reports it as a new device (cmdAddNewNetworkDevice), which makes the probe sync.
        ''' </summary>
        Private Sub ScanAddress(ByVal address As IpAddressToScan)
            Dim ip As String = address.ToString()
            If Not Ping(ip) Then Return
            If address.IsQuickScan Then
                If FindDeviceByIp(ip) Is Nothing Then FindFirstMonitorThread()?.AddIpToLongScanPendingList(ip)
                Return
            End If
            Dim report As New NameValueCollection From {{"IPAddress", ip}, {"MacAddress", ResolveMacAddress(ip)}}
            For Each community As String In strConfigurationCommunityStrings.Split(","c).Where(Function(c) c <> "")
                Dim description As String = ""
                If SnmpService.TryGetOidValue(New clsMonitoredDevice With {.IPAddress = ip, .SnmpReadCommunityName = community}, SystemGroupOids(0), description) Then
                    report.Add("Community", community)
                    report.Add("SystemDescription", description)
                    Exit For
                End If
            Next
            SendToServerViaXml(ProbeConstants.cmdAddNewNetworkDevice, report)
            boolNetworkDeviceAdded = True
        End Sub

        Private Shared Function Ping(ByVal host As String) As Boolean
            Using sender As New Net.NetworkInformation.Ping()
                Return sender.Send(host, refProbeSystem.PingTimeout).Status = Net.NetworkInformation.IPStatus.Success
            End Using
        End Function

#End Region
    End Class
End Namespace
