' Runs a background supervisor thread that watches every thread in listThreads and runs a
' once-a-minute set of server checks. Every half second it increments each thread's watchdog
' counter and jogs any thread that reaches the jog threshold. It also closes busy worker threads
' that reach the replace threshold. The minute checks read a port number from a file and pass it
' to the web servers as PendingPort. They also start, restart or stop the TFTP server so it
' matches the configured port. The loop ends once the probe reports Stopping or Stopped.
Imports System.Threading

Namespace QUALAVEX.BranoViaLibrary
    Friend Class clsSupervisorThread : Inherits clsThreadBase

        Private Sub CheckHttpServerStatus()
            ' Stays 0 if the file is missing, unreadable or its first line is not an integer, and
            ' that 0 is still passed to the web servers below.
            Dim tcpPortToListenOn As Integer = 0

            Try
                Dim fileSpec As String =
                    SystemCmds.ExpandEnvironment(Settings.BasePath & "\ProbeInteraction.txt")

                If IO.File.Exists(fileSpec) Then
                    Dim reader As IO.StreamReader
                    reader = IO.File.OpenText(fileSpec)
                    ' Only the first line is read, so anything after the port number is ignored.
                    Integer.TryParse(reader.ReadLine, tcpPortToListenOn)
                    reader.Close()
                    reader.Dispose()

                    LogProbeEvent(ProbeEventId.InitiationWarning, 3, "ProbeInteraction port:" & tcpPortToListenOn.ToString)
                Else
                    LogProbeEvent(ProbeEventId.InitiationWarning, 3, "ProbeInteraction does not exist at " & fileSpec)
                End If
            Catch e As Exception
                LogProbeEvent(ProbeEventId.InitiationWarning, 3, "Error getting probe interaction:" & e.Message)
            End Try

            ' Every clsSimpleWebServer in the list gets the same port, not just the first one
            ' found.
            SyncLock listThreads
                For Each th As clsThreadBase In listThreads
                    Dim objWebServer As clsSimpleWebServer = TryCast(th, clsSimpleWebServer)

                    If objWebServer IsNot Nothing Then
                        objWebServer.PendingPort = tcpPortToListenOn
                    End If
                Next
            End SyncLock
        End Sub
        Private Sub CreateTftpServer(tftpPort As Integer)
            AddSystemEvent("Starting TFTP server on port " & tftpPort, clsBranoViaEvent.ProbeEventLevel.EventLevelSignificant)
            ' The new server object is not kept in a field here; CheckTftpServerStatus finds TFTP
            ' servers by searching listThreads.
            Dim objThread As New clsTFTPServer("Tftp Listening Server - port:" & tftpPort, tftpPort)
        End Sub
        Private Sub CheckTftpServerStatus()
            Try
                ' GetTFTPPort reads refProbeSystem, so nothing is checked until the probe system
                ' is set.
                If refProbeSystem Is Nothing Then Exit Sub

                Dim objTftpServer As clsTFTPServer = Nothing

                'Get existing Tftp thread if it's running
                SyncLock listThreads
                    ' Only the first TFTP server found is compared with the configured port.
                    For Each th As clsThreadBase In listThreads
                        objTftpServer = TryCast(th, clsTFTPServer)
                        If objTftpServer IsNot Nothing Then Exit For
                    Next
                End SyncLock

                Dim tftpPort As Integer = GetTFTPPort()

                ' A port of 0 means disabled. For example, a server running on 69 with a
                ' configured port of 6969 is aborted and replaced on 6969, but with a configured
                ' port of 0 it is only aborted.
                If objTftpServer Is Nothing Then
                    If tftpPort > 0 Then CreateTftpServer(tftpPort)
                Else
                    'If it's port does not match the current one, reset it
                    If objTftpServer.TftpListeningPort <> tftpPort Then
                        objTftpServer.AbortThread()

                        If tftpPort > 0 Then CreateTftpServer(tftpPort)
                    End If
                End If
            Catch e As Exception
                LogProbeEvent(ProbeEventId.TftpFailure, 1, "Error checking TFTP server:" & e.Message)
            End Try
        End Sub

        Private Sub PerformMinuteChecks()
            CheckHttpServerStatus()
            CheckTftpServerStatus()
        End Sub

        ''' <summary>
        ''' Checked in order of precedence: the disable flag wins, then the generation-two port if
        ''' that mode is enabled, otherwise the older port setting.
        ''' </summary>
        Private Function GetTFTPPort() As Integer
            'tftp disabled
            If refProbeSystem.IsFeatureDisabled(RemoteControl.ServiceStatus.LT_SettingsItemType.CYGNUS_DISABLE_TFTP_SERVER) Then Return 0

            'gen2
            If refProbeSystem.GenerationTwoSettings.GenerationTwoEnabled Then Return refProbeSystem.GenerationTwoSettings.TftpServerListeningPort

            'gen1
            Return refProbeSystem.TftpListeningPort
        End Function

        Friend Sub New()
            MyBase.New("Supervisor")
            boolAutoRemove = True

            ' The thread starts as soon as the object is built. As a background thread, it does
            ' not keep the process alive at shutdown.
            threadRunningThread = New Thread(AddressOf SupervisorThreadLoop)
            threadRunningThread.Priority = ThreadPriority.BelowNormal
            threadRunningThread.IsBackground = True
            threadRunningThread.Start()
        End Sub

        Private Sub SupervisorThreadLoop()
            Dim counter As Integer = 1
            ' A zero date makes the first difference far larger than 60 seconds, so the minute
            ' checks run on the first pass. After that the variable holds the time of the last
            ' run, not the next one.
            Dim dtmNextMinute As Date = New Date(0)

            While KeeepRunning
                Try
                    If listThreads IsNot Nothing Then
                        SyncLock listThreads
                            ' Any exception while walking the list is swallowed, so the sleep and
                            ' minute checks still run on that pass.
                            Try
                                For Each th As clsThreadBase In listThreads
                                    th.IncrementWatchdog()

                                    If th.WatchdogCounter >= intWatchdogCounterJogRequirement Then th.JogWatchdog()

                                    If TypeOf th Is clsWorkerThread Then
                                        With DirectCast(th, clsWorkerThread)
                                            ' Busy worker threads are closed, while idle ones only
                                            ' get jogged at the lower threshold.
                                            If .WatchdogCounter >= intWatchdogCounterReplace Then
                                                If .IsBusy Then
                                                    'Close this existing thread, and a new one will replace it
                                                    LogProbeEvent(ProbeEventId.AutomationLoopStuck, 3,
                                                                  String.Format(
                                                                      "Force killing thread {0} - it has been alive for longer than {1} and is being treated as hung",
                                                                      .ThreadID, intWatchdogCounterReplace))
                                                    .DoCloseThread()
                                                End If
                                            End If
                                        End With
                                    End If
                                Next
                            Catch ex As Exception
                            End Try
                        End SyncLock
                    End If

                    ThreadSubTask = "Supervisor relaxing - counter:" & counter.ToString
                    Thread.Sleep(500)

                    counter += 1

                    ' Resets the supervisor's own watchdog counter, since it also sleeps and works
                    ' like any other watched thread.
                    ResetWatchdog()

                    Dim tsDiff As TimeSpan = Date.UtcNow - dtmNextMinute
                    ' Runs at most once per 60 seconds, checked after each half-second sleep.
                    ' Checks can therefore drift later by up to one loop pass.
                    If tsDiff.TotalSeconds >= 60 Then
                        PerformMinuteChecks()
                        dtmNextMinute = Date.UtcNow()
                    End If

                    'Stop the supervisor when the probe is shutdown
                    If refProbeSystem.ProbeState = ProbeState.Stopping Or
                       refProbeSystem.ProbeState = ProbeState.Stopped Then boolKeepRunnnig = False

                Catch ex As Exception
                End Try
            End While

            OnThreadExit()
        End Sub

        ''' <summary>
        ''' Always reports paused for this thread type.
        ''' </summary>
        Public Overrides Function IsPaused() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Empty, so stop requests sent through this method have no effect on the supervisor loop.
        ''' </summary>
        Public Overrides Sub AttemptToStopThread()
        End Sub
    End Class
End Namespace
