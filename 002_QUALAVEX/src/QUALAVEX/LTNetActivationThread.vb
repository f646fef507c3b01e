Namespace QUALAVEX
    ''' <summary>
    ''' The second probe generation's discovery: when the sync-and-scan thread sets DoNetworkScan,
    ''' this thread loads the discovery library (LTNet.dll in the base folder) through LTNetLoader,
    ''' gives it the subnets, excluded addresses and SNMP communities of the probe's settings and
    ''' has it scan. What the library reports goes to the probe log.
    ''' </summary>
    Public Class LTNetActivationThread
        Inherits clsThreadBase

        Public Shared DoNetworkScan As Boolean = False

        Public Sub New()
            MyBase.New("LTNet activation thread")
            boolAutoRemove = True
            threadRunningThread = New Threading.Thread(AddressOf ActivationLoop)
            threadRunningThread.Priority = Threading.ThreadPriority.BelowNormal
            threadRunningThread.IsBackground = True
            threadRunningThread.Start()
        End Sub

        Public Shared Sub WriteLTNetAccessLog(ByVal text As String)
            LogProbeEvent(ProbeConstants.ProbeLogSection.Discovery, ProbeConstants.ProbeLogLevel.NormalActivity, "LTNet: " & text)
        End Sub

        Private Sub ActivationLoop()
            While KeeepRunning
                ResetWatchdog()
                If DoNetworkScan Then
                    DoNetworkScan = False
                    ScanNetwork()
                End If
                Threading.Thread.Sleep(1000)
                If refProbeSystem.ProbeState = BranoViaLibrary.ProbeState.Stopping OrElse refProbeSystem.ProbeState = BranoViaLibrary.ProbeState.Stopped Then boolKeepRunnnig = False
            End While
            OnThreadExit()
        End Sub

        Private Sub ScanNetwork()
            ThreadTask = "Network scan"
            Try
                Dim network As LTNetLoader.LTNetNetwork = New LTNetLoader(IO.Path.Combine(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath), "LTNet.dll")).Network
                AddHandler network.NetworkEvent, Sub(e) WriteLTNetAccessLog(e.EventName & " " & e.DebugValue)
                Dim probeSettings As BranoViaLibrary.BranoViaSystem.GenerationTwoConfiguration = refProbeSystem.GenerationTwoSettings
                network.LoadSubnets(String.Join("|", probeSettings.Subnets.Select(Function(s) s.Network & "/" & s.Subnet)))
                For Each ip As String In probeSettings.ExlusionIPAddresses
                    network.AddExclusionIp(ip)
                Next
                network.ClearSNMPAuthorizations()
                For Each community As String In strConfigurationCommunityStrings.Split(","c).Where(Function(c) c <> "")
                    network.AddSNMPAuthentication(1, community, "", 0, 0, "")
                Next
                network.ScanNetwork()
            Catch ex As Exception
                WriteLTNetAccessLog("Network scan failed: " & ex.Message)
            End Try
            ThreadTask = "Waiting"
        End Sub
    End Class
End Namespace
