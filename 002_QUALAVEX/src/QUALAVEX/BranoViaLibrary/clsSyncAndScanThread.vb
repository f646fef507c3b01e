' Runs a background state loop, about once per second, that switches between syncing configuration
' with the server and a waiting state. In the waiting state it hands push, collection, detection,
' background and IP discovery scans to free worker threads. Network scans queue IP address strings
' into a quick list and an advanced list. RunRequiredDetectionCollectionScans drains these lists,
' limited by free workers and a minimum gap between IP scans. HandleWaitingState decides when to
' queue a new network scan, using a time-of-day window and a scan period. Shared lists are guarded
' by SyncLock, and a pause saves the current state and restores it when the probe runs again.
Namespace QUALAVEX.BranoViaLibrary
    Class clsSyncAndScanThread

        Inherits clsThreadBase

        Private Const STATE_MACHINE_WAIT_TIME = 1000 'Sleep time in milliseconds to induce between state change loop
        Private Const UPLOAD_CACHE_CHECK_COUNTER = 15 'We will only check to upload cached data every X state change loop iterations

        ''' <summary>
        ''' States used by SyncAndScanLoop. Startup moves to Waiting once no worker is active,
        ''' Waiting moves to SyncConfiguration when the sync countdown expires or a sync is forced,
        ''' and SyncConfiguration returns to Waiting. Paused is entered and left only by following
        ''' the probe state at the top of each loop pass.
        ''' </summary>
        Enum enumSyncScanState
            StateStartup
            StateWaiting
            StateSyncConfiguration
            StateScanNetworks
            StatePaused
        End Enum

        ''' <summary>
        ''' Written only by the loop thread but read through ScanState, IsPaused and the progress
        ''' timer handler on other threads.
        ''' </summary>
        Private enumCurrentState As enumSyncScanState = enumSyncScanState.StateStartup
        ''' <summary>
        ''' Counts waiting-state ticks until the next server sync. Starting at 0 means the first
        ''' waiting tick decrements it to -1, and since -1 &lt;= 0 a sync happens right after
        ''' startup.
        ''' </summary>
        Private intSyncCountdownTimer As Integer = 0
        ''' <summary>
        ''' Starts at 0, so the first waiting tick drops it below zero and tries the upload cache at
        ''' once.
        ''' </summary>
        Private intUploadCacheCheckTimer As Integer = 0

        ''' <summary>
        ''' FIFO queue of addresses for a quick discovery scan, with no duplicates by address text.
        ''' While it is non-empty the advanced queue is not drained, and no new network scan is
        ''' scheduled.
        ''' </summary>
        Private listPendingQuickScans As New List(Of IpAddressToScan)
        ''' <summary>
        ''' FIFO queue of addresses for an advanced scan, filled only through
        ''' AddIpToLongScanPendingList. It is drained only on calls where the quick queue is empty.
        ''' </summary>
        Private listPendingAdvancedScans As New List(Of IpAddressToScan)
        ''' <summary>
        ''' Interval of 300000 ms, so ReportScanProgress fires every five minutes on a timer thread,
        ''' separate from the loop thread.
        ''' </summary>
        Private reportPendingChangesTimer As New Timers.Timer(300000)

        Private dtLastNetworkScan As DateTime = New DateTime(0)'Last time we did a network scan
        ''' <summary>
        ''' Tick value 0 puts its date far in the past, so the first 22:00 hour after start always
        ''' triggers a device update.
        ''' </summary>
        Private lastAutomaticSyncDateTime As DateTime = New DateTime(0)
        Private boolInNetworkScan As Boolean = False 'Indicates that we are waiting for a network scan to finish
        Private boolInLongNetworkScan As Boolean = False 'Indicates that we are waiting for a long network scan to finish
        ''' <summary>
        ''' Holds the minute of the last scan-window log line. The value -1 never matches a real
        ''' minute, so the first check always logs.
        ''' </summary>
        Private _lastNetworkScanWindowLog As Integer = -1
        ''' <summary>
        ''' UTC time of the last IP scan handed to a worker. It is compared against IpScanWaitTime
        ''' to space out scan starts.
        ''' </summary>
        Private LastIpScanTime As New DateTime(0)

        ''' <summary>
        ''' Starts the loop thread before the timer handler is attached, so the first loop passes
        ''' can run before progress reporting exists. The timer only reads state, so this order does
        ''' not affect the loop.
        ''' </summary>
        Sub New()
            MyBase.New("Sync and scan thread")
            boolAutoRemove = True
            threadRunningThread = New System.Threading.Thread(AddressOf Me.SyncAndScanLoop)
            ' BelowNormal priority lets scan scheduling yield to other work. IsBackground means
            ' this thread does not keep the process alive on shutdown.
            threadRunningThread.Priority = Threading.ThreadPriority.BelowNormal
            threadRunningThread.IsBackground = True
            threadRunningThread.Start()

            reportPendingChangesTimer.Enabled = True
            ' AutoReset makes the timer fire repeatedly rather than once.
            reportPendingChangesTimer.AutoReset = True

            AddHandler reportPendingChangesTimer.Elapsed, Sub() ReportScanProgress()
            reportPendingChangesTimer.Start()

        End Sub

        ''' <summary>
        ''' Exposes the state without locking, so a caller may see a value that changes right after
        ''' reading.
        ''' </summary>
        Public ReadOnly Property ScanState As enumSyncScanState
            Get
                Return enumCurrentState
            End Get
        End Property

        ''' <summary>
        ''' Keeps starting pushes until the finder returns Nothing or a push cannot start. Unlike
        ''' the scan types in RunRequiredDetectionCollectionScans, there is no per-call count limit.
        ''' </summary>
        Private Sub RunRequiredDoPushScans()
            Dim findDoPushScan As clsMonitoredDevice
            Dim workerThread As clsWorkerThread
            Dim boolOutOfWorkerThreads As Boolean = False

            findDoPushScan = FindMostPressingDoPushScan()
            While (findDoPushScan IsNot Nothing)
                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.CoreThreads, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, "Recognzied needed probe push for " & findDoPushScan.IPAddress)
                ' Holding listThreads makes finding a free worker and assigning it one step, so no
                ' other code that locks listThreads can take the same worker in between.
                SyncLock listThreads
                    workerThread = FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskPush)
                    If (workerThread Is Nothing) Then
                        boolOutOfWorkerThreads = True
                    Else
                        If workerThread.DoPush(findDoPushScan) Then
                            ThreadSubTask = "Started push for " & findDoPushScan.UniqueIdentifier
                        Else
                            LogProbeEvent(clsBranoViaEvent.ProbeEventSources.CoreThreads, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Unable to spawn push thread for " & findDoPushScan.IPAddress)
                            boolOutOfWorkerThreads = True
                        End If
                    End If
                End SyncLock

                If boolOutOfWorkerThreads Then
                    Exit While
                End If
                findDoPushScan = FindMostPressingDoPushScan()
            End While

        End Sub

        ''' <summary>
        ''' Called every waiting tick. It starts up to five collection scans (only when collection
        ''' is on), then up to five detection scans, then up to five background scans. Last it
        ''' starts queued IP scans, quick ones before advanced ones. A wait-time check in the IP
        ''' part leaves the whole method early, so it must stay last.
        ''' </summary>
        Private Sub RunRequiredDetectionCollectionScans()
            Dim findCollectionScan As clsMonitoredDevice
            Dim findDetectionScan As clsMonitoredDevice
            Dim workerThread As clsWorkerThread
            Dim boolOutOfWorkerThreads As Boolean = False
            Dim intWorkerLoopCount As Integer
            Dim boolCollectionOn As Boolean = False

            intWorkerLoopCount = 0
            ' Generation two probes take the collection switch from GenerationTwoSettings, others
            ' from CollectionOn. With no probe system, collection stays off.
            If (refProbeSystem IsNot Nothing) Then
                If (refProbeSystem.GenerationTwoSettings.GenerationTwoEnabled = True) Then
                    boolCollectionOn = refProbeSystem.GenerationTwoSettings.IsDataCollectionEnabled
                Else
                    boolCollectionOn = refProbeSystem.CollectionOn
                End If
            End If

            If (boolCollectionOn) Then
                findCollectionScan = FindMostPressingCollectionScan()
                While (findCollectionScan IsNot Nothing)
                    SyncLock listThreads
                        workerThread = FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskCollection)
                        If (workerThread Is Nothing) Then
                            boolOutOfWorkerThreads = True
                        Else
                            If workerThread.DoCollection(findCollectionScan) Then
                                ThreadSubTask = "Started collection for " & findCollectionScan.UniqueIdentifier
                            Else
                                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.DataCollection, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Unable to spawn detection thread for " & findCollectionScan.IPAddress)
                                boolOutOfWorkerThreads = True
                            End If
                        End If
                    End SyncLock

                    If boolOutOfWorkerThreads Then
                        Exit While
                    End If
                    intWorkerLoopCount = intWorkerLoopCount + 1
                    ' The counter is raised after each successful dispatch, so the loop stops once
                    ' it reaches 5, that is after the fifth scan.
                    If intWorkerLoopCount > 4 Then
                        Exit While
                    End If

                    findCollectionScan = FindMostPressingCollectionScan()
                End While
            End If
            'At most we queue up 5 detection scans on each loop
            intWorkerLoopCount = 0
            ' Reset so that a shortage found during collection does not stop detection from trying
            ' its own worker with a different permission.
            boolOutOfWorkerThreads = False
            findDetectionScan = FindMostPressingDetectionScan()
            While (findDetectionScan IsNot Nothing)
                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.CoreThreads, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, "Recognzied needed detection for " & findDetectionScan.IPAddress)
                SyncLock listThreads
                    workerThread = FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskDetection)
                    If (workerThread Is Nothing) Then
                        boolOutOfWorkerThreads = True
                    Else
                        If workerThread.DoDetection(findDetectionScan) Then
                            ThreadSubTask = "Started detection for " & findDetectionScan.UniqueIdentifier
                        Else
                            LogProbeEvent(clsBranoViaEvent.ProbeEventSources.CoreThreads, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Unable to spawn detection thread for " & findDetectionScan.IPAddress)
                            boolOutOfWorkerThreads = True
                        End If
                    End If
                End SyncLock

                If boolOutOfWorkerThreads Then
                    Exit While
                End If
                intWorkerLoopCount = intWorkerLoopCount + 1
                If intWorkerLoopCount > 4 Then
                    Exit While
                End If

                findDetectionScan = FindMostPressingDetectionScan()
            End While

            intWorkerLoopCount = 0
            boolOutOfWorkerThreads = False
            Dim findBackgroundScan As clsMonitoredDevice = FindMostPressingBackgroundScan()
            While (findBackgroundScan IsNot Nothing)
                SyncLock listThreads
                    workerThread = FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskBackgroundScan)
                    If (workerThread Is Nothing) Then
                        boolOutOfWorkerThreads = True
                    Else
                        If workerThread.DoBackgroundScan(findBackgroundScan) Then
                            ' Only the background path tells the device that its scan started, and
                            ' only after the worker accepted it.
                            findBackgroundScan.OnBackgroundScanStarted()
                            ThreadSubTask = "Started background for " & findBackgroundScan.UniqueIdentifier
                        Else
                            LogProbeEvent(clsBranoViaEvent.ProbeEventSources.BaseSystem, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Unable to spawn detection thread for " & findBackgroundScan.IPAddress)
                            boolOutOfWorkerThreads = True
                        End If
                    End If
                End SyncLock
                If boolOutOfWorkerThreads Then
                    Exit While
                End If
                intWorkerLoopCount = intWorkerLoopCount + 1
                If intWorkerLoopCount > 4 Then
                    Exit While
                End If

                findBackgroundScan = FindMostPressingBackgroundScan()
            End While

            ' The quick queue has priority. The advanced branch runs only on a call where the
            ' quick queue is already empty.
            If (listPendingQuickScans.Count > 0) Then
                While (listPendingQuickScans.Count > 0) AndAlso (GetFreeWorkerThreadCount() > 0)
                    Dim ts As TimeSpan
                    ' IpScanWaitTime is in seconds. Each dispatch stamps LastIpScanTime, so with a
                    ' positive wait the next pass finds about 0 s elapsed and leaves. At most one
                    ' IP scan starts per call: with a wait of 5 and the last scan 3 s ago, 3 <= 5
                    ' and nothing starts.
                    If refProbeSystem.IpScanWaitTime > 0 Then
                        ts = DateTime.UtcNow - LastIpScanTime
                        If ts.TotalSeconds <= refProbeSystem.IpScanWaitTime Then
                            LogProbeEvent(clsBranoViaEvent.ProbeEventSources.NetworkScan, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Discovery IP Scan wait time has not expired - aborting scan start")
                            Exit Sub
                        End If
                    End If
                    SyncLock listThreads
                        workerThread = FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskIpScanDiscovery)
                        If workerThread IsNot Nothing Then
                            Dim ipToScan As IpAddressToScan
                            ' The lock order is listThreads, then the pending list. Other code
                            ' that takes both locks should use the same order.
                            SyncLock listPendingQuickScans
                                ipToScan = listPendingQuickScans(0)
                                listPendingQuickScans.RemoveAt(0)
                                ' Counts quick scans handed out since QueueIpAddressesToScan reset
                                ' it to 0. Advanced scans do not change it.
                                Main.ScanNumber += 1
                            End SyncLock
                            workerThread.DoIpScan(ipToScan)
                            LastIpScanTime = DateTime.UtcNow
                        End If
                    End SyncLock
                End While
            ElseIf (listPendingAdvancedScans.Count > 0) Then
                ' Advanced scans start only while more than 5 workers are free, leaving room for
                ' other tasks. The busy-count test includes the limit: with MaxIpScans 3 no scan
                ' starts at 3 busy, so up to 3 run at once.
                While (listPendingAdvancedScans.Count > 0) AndAlso (GetFreeWorkerThreadCount() > 5)
                    If GetBusyWorkerThreadCount(clsWorkerThread.WorkerTask.ctDoIpScan) >= refProbeSystem.MaxIpScans Then
                        Exit While
                    End If
                    Dim ts As TimeSpan
                    If refProbeSystem.IpScanWaitTime > 0 Then
                        ts = DateTime.UtcNow - LastIpScanTime
                        If ts.TotalSeconds <= refProbeSystem.IpScanWaitTime Then
                            LogProbeEvent(clsBranoViaEvent.ProbeEventSources.NetworkScan, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Discovery IP Scan wait time has not expired - aborting scan start")
                            Exit Sub
                        End If
                    End If

                    SyncLock listThreads
                        workerThread = FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskIpScanDiscovery)
                        If workerThread IsNot Nothing Then
                            Dim ipToScan As IpAddressToScan
                            SyncLock listPendingAdvancedScans
                                ipToScan = listPendingAdvancedScans(0)
                                listPendingAdvancedScans.RemoveAt(0)
                            End SyncLock
                            workerThread.DoIpScan(ipToScan)
                            LastIpScanTime = DateTime.UtcNow
                        End If
                    End SyncLock
                End While
            Else
                ' Set to -1 on any call where both queues are empty.
                Main.ScanNumber = -1
            End If

        End Sub


        ''' <summary>
        ''' The only check on the address is that it contains a dot. The duplicate check compares
        ''' against each entry's ToString text by linear search, so queuing n addresses costs about
        ''' n squared comparisons.
        ''' </summary>
        Private Sub AddIpToQuickScanPendingList(ByVal ipAddress As String)
            Dim boolAlreadyPresent As Boolean = False

            If ipAddress.IndexOf(".") < 0 Then
                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.BaseSystem, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Invalid IP aaddress for scan list:" & ipAddress)
                Exit Sub
            End If

            SyncLock listPendingQuickScans
                For Each value As IpAddressToScan In listPendingQuickScans
                    If value.ToString = ipAddress Then
                        boolAlreadyPresent = True
                        Exit For
                    End If
                Next
                If (boolAlreadyPresent = False) Then
                    ' The second argument is True for quick entries and False for advanced
                    ' entries.
                    listPendingQuickScans.Add(New IpAddressToScan(ipAddress, True))
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Same validation and duplicate check as the quick queue. It also sets
        ''' boolInLongNetworkScan, but only when a new entry is added. HandleWaitingState clears
        ''' that flag once the advanced queue is empty.
        ''' </summary>
        Public Sub AddIpToLongScanPendingList(ByVal ipAddress As String)
            Dim boolAlreadyPresent As Boolean = False

            If ipAddress.IndexOf(".") < 0 Then
                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.BaseSystem, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Invalid IP aaddress for scan list:" & ipAddress)
                Exit Sub
            End If

            SyncLock listPendingAdvancedScans
                For Each value As IpAddressToScan In listPendingAdvancedScans
                    If value.ToString = ipAddress Then
                        boolAlreadyPresent = True
                        Exit For
                    End If
                Next
                If (boolAlreadyPresent = False) Then
                    listPendingAdvancedScans.Add(New IpAddressToScan(ipAddress, False))
                    boolInLongNetworkScan = True
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Appends only the quick queue to the diagnostic dump, one line per pending address.
        ''' </summary>
        Public Overrides Sub DumpCustomInformationToStringBuilder(ByVal sb As System.Text.StringBuilder)

            SyncLock listPendingQuickScans
                If listPendingQuickScans.Count > 0 Then
                    For Each currentScan As IpAddressToScan In listPendingQuickScans
                        sb.AppendLine("Pending IP address:" & currentScan.ToString)
                    Next
                End If
            End SyncLock

        End Sub

        ''' <summary>
        ''' Target worker count is 50 + AdditionalResources. With AdditionalResources 10 and 55
        ''' workers, agentsManaged is 5, and the loop runs from max+1 to max+5 inclusive and creates
        ''' 5 threads. Scan-only threads are created first until the desired discovery count is met;
        ''' the rest get permission 255. When over target, at most one free worker is closed per
        ''' call.
        ''' </summary>
        Private Sub CheckWorkerThreadStatus()
            ' This runs every waiting tick that does not sync, so a gap to the target closes over
            ' several calls when shrinking.
            Dim intCurrentWorkerCount As Integer
            intCurrentWorkerCount = GetTotalWorkerCount()
            If (intCurrentWorkerCount <> (50 + refProbeSystem.AdditionalResources)) Then
                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.BaseSystem, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, String.Format("Thread Control: Previous WorkerThread count: {0} | Current WorkerThread count: {1}", intCurrentWorkerCount, (50 + refProbeSystem.AdditionalResources)))
                Dim agentsManaged As Integer = 50 + refProbeSystem.AdditionalResources - intCurrentWorkerCount

                If (agentsManaged > 0) Then
                    ' If the resource count has gone up, add another work unit thread.
                    Dim desiredScanThreads As Integer = GetDesiredNumberScanOnlyThreads() - GetTotalWorkerCount(clsWorkerThread.PermissionFlags.TaskIpScanDiscovery)
                    Dim currentMaxId As Integer = FindHighestWorkerThreadNumber()
                    LogProbeEvent(clsBranoViaEvent.ProbeEventSources.BaseSystem, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, String.Format("Thread Control: Current Max ID: {0} | Delta: {1}", currentMaxId, agentsManaged))
                    ' The first number logged is the ID of the last thread to be created, not how
                    ' many threads are added.
                    LogProbeEvent(clsBranoViaEvent.ProbeEventSources.BaseSystem, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, String.Format("Thread Control: Adding threads : {0}   Discovery Count: {1}", currentMaxId + agentsManaged, desiredScanThreads))
                    For threadIndex As Integer = currentMaxId + 1 To currentMaxId + agentsManaged
                        If desiredScanThreads > 0 Then
                            Dim newThreadInstance As New clsWorkerThread(threadIndex, refProbeSystem.AgentInstaller, clsWorkerThread.PermissionFlags.TaskIpScanDiscovery)
                            desiredScanThreads -= 1
                        Else
                            Dim newThreadInstance As New clsWorkerThread(threadIndex, refProbeSystem.AgentInstaller, 255)
                        End If
                    Next
                Else
                    ' Close a thread.
                    Dim currentMaxId As Integer = FindHighestWorkerThreadNumber()
                    ' TaskAll matches a free worker of any kind. If none is free, nothing closes
                    ' this tick and the check repeats on the next one.
                    Dim closeWorker As clsWorkerThread = FindFreeWorkerThread(clsWorkerThread.PermissionFlags.TaskAll)
                    If closeWorker IsNot Nothing Then
                        closeWorker.DoCloseThread()
                    End If
                    LogProbeEvent(clsBranoViaEvent.ProbeEventSources.BaseSystem, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, String.Format("Thread Control: Removed thread: {0}", currentMaxId))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each pass follows the probe state into or out of Paused, runs the handler for the
        ''' current state, sleeps, resets the watchdog, and ends the loop once the probe is stopping
        ''' or stopped.
        ''' </summary>
        Private Sub SyncAndScanLoop()
            Dim breturnState As enumSyncScanState = enumCurrentState

            While KeeepRunning
                Select Case refProbeSystem.ProbeState
                    Case ProbeState.Pausing, ProbeState.Paused
                        ' The return state is saved only when entering Paused. Repeated pausing
                        ' passes therefore do not overwrite it with Paused itself.
                        If enumCurrentState <> enumSyncScanState.StatePaused Then
                            breturnState = enumCurrentState
                            enumCurrentState = enumSyncScanState.StatePaused
                        End If
                    Case ProbeState.Running, ProbeState.Continuing
                        If enumCurrentState = enumSyncScanState.StatePaused Then
                            enumCurrentState = breturnState
                        End If
                End Select
                Select Case enumCurrentState
                    Case enumSyncScanState.StateStartup
                        OnNewSection("Startup", "Performing Startup")
                        ' Startup stays in this state, checking once per pass, until every worker
                        ' thread is idle.
                        If AnyWorkerThreadsActive() Then
                            ThreadSubTask = "Waiting for working threads to complete"
                        Else
                            PerformStartup()
                        End If
                    Case enumSyncScanState.StateSyncConfiguration
                        OnNewSection("Sync Config", "Syncing Configuration")
                        PeformSynchonization()
                        ' HandleWaitingState sets this flag before switching to the sync state, so
                        ' it stays True for the whole sync.
                        boolWaitingToSyncConfiguration = False
                    Case enumSyncScanState.StateWaiting
                        Dim secondsLeftUntilScan As Long
                        Dim dtCurrentTime As TimeSpan = DateTime.UtcNow - dtLastNetworkScan
                        ' A period of -1 turns off periodic scans. secondsLeftUntilScan is used
                        ' only in the section text below.
                        If intConfiurationNetworkScanPeriod = -1 Then
                            secondsLeftUntilScan = -1
                        Else
                            secondsLeftUntilScan = If(dtCurrentTime.TotalSeconds > 24 * 3600, intConfiurationNetworkScanPeriod - 24 * 3600, intConfiurationNetworkScanPeriod - dtCurrentTime.TotalSeconds)
                        End If

                        Dim now As Date = DateTime.Now
                        ' Uses local time. During the 22:00 hour, a device update is signalled at
                        ' most once per calendar day. For example, after an update at 22:05 on one
                        ' day, the dates differ by 0 for the rest of that hour and by 1 on the
                        ' next day, so it fires again then.
                        If now.Hour = 22 Then
                            now = DateTime.Now
                            now = now.Date
                            Dim dif As TimeSpan = now.Subtract(lastAutomaticSyncDateTime.Date) 'Get the difference between today and the last automatic sync.
                            If dif.TotalDays >= 1 Then 'If the difference is at least 1 day.
                                lastAutomaticSyncDateTime = DateTime.Now
                                refProbeSystem.SignalUpdateNetworkDevices()
                            End If
                        End If

                        OnNewSection("Waiting to initiate task", String.Format("Checking Timers - CheckIn:{0}  Scan:{1}", intSyncCountdownTimer, secondsLeftUntilScan))
                        HandleWaitingState()
                    Case enumSyncScanState.StatePaused
                        OnNewSection("Paused", "Waiting for continuation")
                End Select
                ' Each pass takes the handler's run time plus 1000 ms. Tick-based counters such as
                ' the sync countdown therefore run at least as long as their tick count in
                ' seconds.
                System.Threading.Thread.Sleep(STATE_MACHINE_WAIT_TIME)
                ResetWatchdog()

                ' Checked after the sleep, so the loop ends at the next While test and then runs
                ' OnThreadExit.
                If (refProbeSystem.ProbeState = ProbeState.Stopping) Or (refProbeSystem.ProbeState = ProbeState.Stopped) Then
                    boolKeepRunnnig = False
                End If
            End While

            OnThreadExit()
        End Sub

        ''' <summary>
        ''' Only moves to the waiting state. The sync countdown starts at 0, so the first waiting
        ''' tick syncs at once.
        ''' </summary>
        Private Sub PerformStartup()
            enumCurrentState = enumSyncScanState.StateWaiting
        End Sub

#Region "Finding Group Scan Functions"

        ''' <summary>
        ''' Picks the first device in list order that wants a push, not the oldest. If none wants
        ''' one, it returns whatever GetTemporaryPushIPAddress gives, and the push loop stops when
        ''' that is Nothing.
        ''' </summary>
        Public Function FindMostPressingDoPushScan() As clsMonitoredDevice

            SyncLock listFoundDevices
                For Each currentDevice As clsMonitoredDevice In listFoundDevices
                    If (currentDevice.TryPushRightNow) Then
                        Return currentDevice
                    End If
                Next
            End SyncLock

            ' Called after the listFoundDevices lock is released.
            Return refProbeSystem.GetTemporaryPushIPAddress()

        End Function

        ''' <summary>
        ''' Returns the warranted device with the oldest LastDetectionScan, or Nothing if the
        ''' feature is disabled or no device qualifies. The strict &lt; keeps the earlier device
        ''' when times are equal.
        ''' </summary>
        Public Function FindMostPressingDetectionScan() As clsMonitoredDevice
            Dim returnDevice As clsMonitoredDevice = Nothing
            Dim currentDevice As clsMonitoredDevice

            If refProbeSystem.IsFeatureDisabled( _
            (clsBranoViaCapabilities.CapabilityFlags.FeatureDiscoveryScan)) Then
                Return Nothing
            End If
            SyncLock listFoundDevices
                For Each currentDevice In listFoundDevices
                    If currentDevice.IsDetectionScanWarranted Then
                        If returnDevice Is Nothing Then
                            returnDevice = currentDevice
                        Else
                            If currentDevice.LastDetectionScan < returnDevice.LastDetectionScan Then
                                'The scan is more pressing
                                returnDevice = currentDevice
                            End If
                        End If
                    End If
                Next
            End SyncLock
            Return returnDevice
        End Function

        ''' <summary>
        ''' Same selection as detection, using LastCollectionScan to find the oldest warranted
        ''' device.
        ''' </summary>
        Public Function FindMostPressingCollectionScan() As clsMonitoredDevice
            Dim returnDevice As clsMonitoredDevice = Nothing
            Dim currentDevice As clsMonitoredDevice

            If refProbeSystem.IsFeatureDisabled( _
            (clsBranoViaCapabilities.CapabilityFlags.FeatureCollectionScan)) Then
                Return Nothing
            End If
            SyncLock listFoundDevices
                For Each currentDevice In listFoundDevices
                    If currentDevice.IsCollectionScanWarranted Then
                        If returnDevice Is Nothing Then
                            returnDevice = currentDevice
                        Else
                            If currentDevice.LastCollectionScan < returnDevice.LastCollectionScan Then
                                'The scan is more pressing
                                returnDevice = currentDevice
                            End If
                        End If
                    End If
                Next
            End SyncLock
            Return returnDevice
        End Function

        ''' <summary>
        ''' Same selection as detection, using LastNetworkInformationScan to find the oldest
        ''' warranted device.
        ''' </summary>
        Public Function FindMostPressingBackgroundScan() As clsMonitoredDevice
            Dim returnDevice As clsMonitoredDevice = Nothing
            Dim currentDevice As clsMonitoredDevice

            If refProbeSystem.IsFeatureDisabled( _
            (clsBranoViaCapabilities.CapabilityFlags.FeatureBackgroundScan)) Then
                Return Nothing
            End If
            SyncLock listFoundDevices
                For Each currentDevice In listFoundDevices
                    If currentDevice.IsBackgroundScanWarranted Then
                        If returnDevice Is Nothing Then
                            returnDevice = currentDevice
                        Else
                            If currentDevice.LastNetworkInformationScan < returnDevice.LastNetworkInformationScan Then
                                'The scan is more pressing
                                returnDevice = currentDevice
                            End If
                        End If
                    End If
                Next
            End SyncLock
            Return returnDevice
        End Function

#End Region
        ''' <summary>
        ''' Holds the cache lock for the whole send loop. Stopping at the first failed send keeps
        ''' the remaining entries in their original order for the next try.
        ''' </summary>
        Private Sub CheckUploadCache()
            'This code attempts to upload the top element in the cache.
            'If it is successful, it removes it and tries the next
            SyncLock listCachedUploadData
                While listCachedUploadData.Count > 0
                    Dim collectedGroup As clsCollectedDataGroup
                    collectedGroup = listCachedUploadData(0)
                    ' Refreshed before every attempt, including retries on later checks.
                    collectedGroup.UpdateDeltaTime()
                    ' A result of Nothing from the send counts as a failure, so the entry stays at
                    ' the front.
                    If Not (SendToServerViaXml(collectedGroup.CommandCode, collectedGroup.DataCollection, False) Is Nothing) Then
                        listCachedUploadData.RemoveAt(0)
                    Else
                        Exit While
                    End If
                End While
            End SyncLock

        End Sub

        ''' <summary>
        ''' Clears the immediate-scan request first. boolInNetworkScan is set for both generations.
        ''' A generation two scan queues nothing into the quick list, so the next waiting tick finds
        ''' that list empty and records the scan as finished.
        ''' </summary>
        Private Sub InitiateNetworkScan()
            'We need to do a network scan. Only queue the Ip addresses if we are going to use the
            'standard autoprovisioning network list collector instead of listening for passive
            ' MDNS, UPNP and SSDP announcements
            boolScanImmediately = False
            Select Case refProbeSystem.GetProbeGeneration
                Case ProbeGenerations.GenerationOne
                    ' Queues synchronously on the loop thread, which can take a while for up to
                    ' 1025 local addresses.
                    QueueIpAddressesToScan()
                Case ProbeGenerations.GenerationTwo
                    LTNetActivationThread.DoNetworkScan = True
            End Select
            boolInNetworkScan = True
        End Sub


        Private Sub HandleWaitingState()
            'We want to check to see if any machines need our BACKGROUND attention.
            'This includes:
            '   Doing an immediate push scan (Our immediate IP address)
            intSyncCountdownTimer -= 1
            ' The sync branch only switches state. The long-scan flag, the upload cache and the
            ' scan dispatch at the end of this method still run on this tick.
            ' boolNetworkDeviceAdded is not cleared here.
            If ((intSyncCountdownTimer <= 0) OrElse (boolNetworkDeviceAdded)) Or (boolSyncImmediately) Then
                'need to Syncronize with the server - give up our activities
                boolSyncImmediately = False
                boolWaitingToSyncConfiguration = True
                enumCurrentState = enumSyncScanState.StateSyncConfiguration
            Else
                'Let's check to see if any of our threads have timed out
                CheckWorkerThreadStatus()
                RunRequiredDoPushScans()

                ' Scheduling only happens once the quick queue is empty. A scan is marked finished
                ' when its last address has been handed out, not when the workers finish. A new
                ' scan therefore never starts while a quick scan is still queued.
                If (listPendingQuickScans.Count = 0) AndAlso Not refProbeSystem.IsFeatureDisabled( _
                        (clsBranoViaCapabilities.CapabilityFlags.FeatureNetworkScan)) Then
                    If boolInNetworkScan Then
                        boolInNetworkScan = False
                        dtLastNetworkScan = DateTime.UtcNow
                        If Not refProbeSystem.GenerationTwoSettings.GenerationTwoEnabled Then
                            AddSystemEvent("Quick Network scan completed", clsBranoViaEvent.ProbeEventLevel.EventLevelNormal)
                        End If
                    End If
                    'We are not currently doing a network scan.
                    'Now that we got rid of our constantly running long scan, we should check to see if we need to initiate a network scan        
                    Dim dtCurrentTime As TimeSpan = DateTime.UtcNow - dtLastNetworkScan

                    Dim scanWindowStartTime As DateTime
                    Dim scanWindowStopTime As DateTime
                    Dim scanPeriodIntervalSeconds As Integer

                    If refProbeSystem.GenerationTwoSettings.GenerationTwoEnabled Then
                        ' When there is no window, start and stop are set to the same value, and
                        ' equal values later mean the whole day is allowed.
                        If refProbeSystem.GenerationTwoSettings.LimitDiscoveryToScanWindow Then
                            scanWindowStartTime = refProbeSystem.GenerationTwoSettings.DiscoveryWindowStart
                            scanWindowStopTime = refProbeSystem.GenerationTwoSettings.DiscoveryWindowEnd
                        Else
                            scanWindowStartTime = Now
                            scanWindowStopTime = scanWindowStartTime
                        End If
                        ' Minutes become seconds, so 30 gives 1800. A value of zero or less gives
                        ' -1, which turns off periodic scans.
                        If refProbeSystem.GenerationTwoSettings.DiscoveryScanFrequencyMinutes > 0 Then
                            scanPeriodIntervalSeconds = refProbeSystem.GenerationTwoSettings.DiscoveryScanFrequencyMinutes * 60
                        Else
                            scanPeriodIntervalSeconds = -1
                        End If
                    Else
                        ' Generation one takes the window and period from configuration fields,
                        ' and the period can already be -1.
                        scanWindowStartTime = dateScanWindowStartTime
                        scanWindowStopTime = dateScanWindowStopTime
                        scanPeriodIntervalSeconds = intConfiurationNetworkScanPeriod
                    End If

                    Dim currentMinute As Integer = DateTime.Now.Minute
                    ' Logs at most once per clock minute, although the test runs every tick.
                    If currentMinute <> _lastNetworkScanWindowLog Then
                        AddEvent(New clsBranoViaEvent(String.Format("Testing Scan Window against start: {0} stop: {1}   Scan Period Interval (seconds): {2}   Seconds Since Last Scan: {3}", scanWindowStartTime.ToLongTimeString, scanWindowStopTime.ToLongTimeString, scanPeriodIntervalSeconds, dtCurrentTime.TotalSeconds), clsBranoViaEvent.ProbeEventLevel.EventLevelNormal))
                        _lastNetworkScanWindowLog = currentMinute
                    End If

                    Dim boolWithinScanWindow As Boolean = False
                    ' Current local time is rebuilt as HH:mm on 2000-01-01, dropping seconds
                    ' and the real date. Window start and stop are compared against it directly,
                    ' so they need the same 2000-01-01 date for a time-of-day test to hold.
                    Dim dtCurrentUserTime = DateTime.Parse("2000-01-01 " & Now.ToString("HH:mm")) 'Don't care about the date here
                    ' Equal start and stop are treated as a window that is open all day.
                    If scanWindowStopTime = scanWindowStartTime Then
                        boolWithinScanWindow = True
                    ElseIf scanWindowStopTime > scanWindowStartTime Then
                        ' Same-day window. For 08:00 to 18:00, a current time of 12:30 is inside
                        ' and 19:00 is outside. Both ends count as inside.
                        boolWithinScanWindow = (dtCurrentUserTime >= scanWindowStartTime) AndAlso (dtCurrentUserTime <= scanWindowStopTime)
                    ElseIf scanWindowStopTime < scanWindowStartTime Then
                        'the scan window wraps overnight
                        Dim scanWindowStopTomorrow As DateTime = scanWindowStopTime.AddDays(1)
                        ' Overnight window, for example 22:00 to 06:00. At 02:00 the time is
                        ' before the start, so it moves to the next day and 02:00 <= 06:00 means
                        ' inside. At 23:00 it is past the start and inside. At 12:00 it becomes
                        ' the next day's 12:00, which is after 06:00, so outside.
                        If dtCurrentUserTime < scanWindowStartTime Then
                            dtCurrentUserTime = dtCurrentUserTime.AddDays(1)
                        End If
                        boolWithinScanWindow = (dtCurrentUserTime >= scanWindowStartTime) AndAlso (dtCurrentUserTime <= scanWindowStopTomorrow)
                    End If

                    ' A periodic scan needs the window open, the period not -1, and elapsed time
                    ' at least the period. boolScanImmediately skips the window and period, but is
                    ' only checked when the quick queue is empty and network scanning is enabled.
                    If (boolWithinScanWindow _
                            AndAlso dtCurrentTime.TotalSeconds >= scanPeriodIntervalSeconds AndAlso scanPeriodIntervalSeconds <> -1) OrElse boolScanImmediately Then
                        InitiateNetworkScan()
                    End If
                End If
            End If
            ' Clears the long-scan flag once the advanced queue has drained, whether or not this
            ' tick started a sync.
            If ((boolInLongNetworkScan) AndAlso (listPendingAdvancedScans.Count = 0)) Then
                boolInLongNetworkScan = False
            End If

            ' Reloaded to 15 after each check, so checks happen every 16th waiting tick: it counts
            ' 15 down to 0 and fires at -1.
            intUploadCacheCheckTimer -= 1
            If intUploadCacheCheckTimer < 0 Then
                CheckUploadCache()
                intUploadCacheCheckTimer = UPLOAD_CACHE_CHECK_COUNTER
            End If
            ' Runs on every waiting tick, including the tick that just switched to sync.
            RunRequiredDetectionCollectionScans()
        End Sub


        ''' <summary>
        ''' Calls the probe system's sync, then restarts the countdown and returns to waiting.
        ''' </summary>
        Private Sub PeformSynchonization()
            'Time to synchronize with the server
            ThreadSubTask = "Performing Synchronization"
            refProbeSystem.PeformSynchonization(Me)

            ' Converts the sync period in seconds into loop ticks. For example, 300 s × 1000 \
            ' 1000 gives 300 ticks. Integer division drops any remainder.
            intSyncCountdownTimer = intConfiurationCentralSyncPeriod * 1000 \ STATE_MACHINE_WAIT_TIME
            enumCurrentState = enumSyncScanState.StateWaiting
        End Sub

        ''' <summary>
        ''' ScanNumber is reset here and counts quick scans dispatched afterwards. Any exception is
        ''' logged, which leaves whatever was queued so far and skips the summary event.
        ''' </summary>
        Private Sub QueueIpAddressesToScan()
            Dim strCurrentIpAddress As String

            Try
                Main.ScanNumber = 0
                Dim intNumberThreadsScheduled As Integer = 0
                Dim intNumberOfAdditionalIPAddressesToScan As Integer = 0
                ' The subnet string is used only when it is longer than 4 characters. Otherwise
                ' the local network range is scanned.
                If strConfigurationSubNets.Length > 4 Then
                    'We must build our scanning list using the formatting provided in the subnets.
                    'Subnets are separated by |
                    'a subnet is in the format:
                    '      IP , NumberOfAdditionalAddressesToScan
                    Dim arrayStrSubsets As String() = strConfigurationSubNets.Split("|")
                    For Each strIpRange As String In arrayStrSubsets
                        ' Entries of 2 characters or fewer are skipped.
                        If strIpRange.Length > 2 Then
                            Dim subnet As String() = strIpRange.Split(",")
                            If subnet.Length > 1 Then
                                Dim ipTool As IPTool
                                ' Reset for each subnet, so intConfigurationMaxScanCount limits
                                ' the extra addresses of each subnet on its own.
                                intNumberThreadsScheduled = 0
                                strCurrentIpAddress = subnet(0)
                                Integer.TryParse(subnet(1), intNumberOfAdditionalIPAddressesToScan)
                                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.NetworkScan, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, "Queueing first ip address for custom scan:" & strCurrentIpAddress)
                                AddIpToQuickScanPendingList(strCurrentIpAddress)

                                ipTool = New IPTool(strCurrentIpAddress)
                                Do While (intNumberThreadsScheduled < intConfigurationMaxScanCount) And (intNumberOfAdditionalIPAddressesToScan > 0)
                                    intNumberThreadsScheduled = intNumberThreadsScheduled + 1
                                    ipTool = IPTool.getNextIP(ipTool.getIp)
                                    LogProbeEvent(clsBranoViaEvent.ProbeEventSources.NetworkScan, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, "Queueing additional ip address for custom scan:" & ipTool.getIp)
                                    AddIpToQuickScanPendingList(ipTool.getIp)
                                    intNumberOfAdditionalIPAddressesToScan -= 1
                                Loop
                            ElseIf subnet.Length > 0 AndAlso subnet(0).Length > 0 Then
                                'We only have a single top line Ip address for this subnet (No additional addresses)
                                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.NetworkScan, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, "Queueing single ip address for custom scan:" & subnet(0))
                                AddIpToQuickScanPendingList(subnet(0))
                            End If
                        End If
                    Next
                Else
                    'Something wrong happens if we use the first subnet
                    'Therefore, we are going to get the local machine's Ip.
                    Dim netmask As String = NetworkStatistics.GetGatewaySubnetMask() 'gets the first valid netmask
                    Dim strScanIPAddress As String
                    ' Falls back to the loopback address when no local IP setting is present. The
                    ' range then comes from that address and the gateway netmask.
                    If Settings.GlobalSettings IsNot Nothing AndAlso Settings.GlobalSettings(GSettings.LocalIP) IsNot Nothing Then
                        strScanIPAddress = Settings.GlobalSettings(GSettings.LocalIP).ToString
                    Else
                        strScanIPAddress = "127.0.0.1"
                    End If


                    Dim ipTool As New IPTool(strScanIPAddress)
                    LogError.LogEvent("Scan Network Start Default", False, False)

                    '// network prefix for a given netmask
                    ipTool.setNetworkPrefix(ipTool.getNetworkPrefixByMask(netmask))
                    Dim NetRange() As String = ipTool.getNetworkIPRange()
                    Dim maxhosts As Integer = ipTool.getMaxNetworkHosts()
                    ipTool.setIp(NetRange(0))
                    ' The prefix is set again after setIp, before the range loop starts.
                    ipTool.setNetworkPrefix(ipTool.getNetworkPrefixByMask(netmask))

                    ' The inclusive bound queues up to Math.Min(maxhosts, 1025) addresses. For
                    ' example, maxhosts 254 queues 254 addresses, and a large network stops at
                    ' 1025. With maxhosts 0 the bound is -1 and nothing is queued.
                    For i As Integer = 0 To Math.Min(maxhosts - 1, 1024)
                        LogProbeEvent(clsBranoViaEvent.ProbeEventSources.NetworkScan, clsBranoViaEvent.ProbeEventLevel.EventLevelNormal, "Queueing local ip address for scan:" & ipTool.getIp)
                        AddIpToQuickScanPendingList(ipTool.getIp())
                        ipTool = IPTool.getNextIP(ipTool.getIp)
                    Next

                End If
                ' The count is the whole queue, including entries still pending from earlier
                ' scans, because the list is not cleared first.
                AddSystemEvent("Network scan queued " & listPendingQuickScans.Count.ToString & " ip addresses", clsBranoViaEvent.ProbeEventLevel.EventLevelNormal)
                'We now know what Ip addresses we need to ping. Let's use worker threads to probe them.
            Catch ex As Exception
                LogProbeEvent(clsBranoViaEvent.ProbeEventSources.NetworkScan, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning, "Unable to queue ip addresses for scan: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Stops only the progress timer. The loop itself ends when the probe state becomes
        ''' Stopping or Stopped.
        ''' </summary>
        Public Overrides Sub AttemptToStopThread()
            reportPendingChangesTimer.Stop()
        End Sub

        ''' <summary>
        ''' Stops the timer before disposing it, so its handler is not started again during
        ''' disposal.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            reportPendingChangesTimer.Stop()
            reportPendingChangesTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Logs only while waiting and only when at least one queue holds addresses, so idle
        ''' periods and syncs produce no progress lines.
        ''' </summary>
        Private Sub ReportScanProgress()
            If (enumCurrentState.Equals(enumSyncScanState.StateWaiting) = True) Then
                If ((listPendingQuickScans.Count > 0) OrElse (listPendingAdvancedScans.Count > 0)) Then
                    AddSystemEvent(String.Format("Network scan progress...{0} addresses awaiting scan: {1} Basic, {2} Advanced", listPendingQuickScans.Count + listPendingAdvancedScans.Count, listPendingQuickScans.Count, listPendingAdvancedScans.Count), clsBranoViaEvent.ProbeEventLevel.EventLevelNormal)
                End If
            End If
        End Sub

        ''' <summary>
        ''' True only while the loop is following a Pausing or Paused probe state.
        ''' </summary>
        Public Overrides Function IsPaused() As Boolean
            Return enumCurrentState = enumSyncScanState.StatePaused
        End Function

    End Class

End Namespace
