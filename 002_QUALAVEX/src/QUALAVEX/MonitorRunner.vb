Imports System.Collections.Specialized

Namespace QUALAVEX
    ''' <summary>
    ''' Runs the monitors the settings hold in GlobalSettings(GSettings.Monitors), each again once
    ''' its Interval in seconds has passed since its LastScan and it is not Running, on a pool
    ''' thread: the check its Action names, CompareResult, UpdateTrendingData and the state change,
    ''' whose Action goes to the server through AgentCommands.SendAlert. Also the routines of the
    ''' monitor and network commands.
    ''' </summary>
    Public NotInheritable Class MonitorRunner
        Private Shared ReadOnly runner As New PeriodicLoop("Monitors", Function() 1000,
            Sub()
                For Each monitor As NetMonitor.MonitorDef In Monitors()
                    If Not monitor.Running AndAlso Now >= monitor.LastScan.AddSeconds(monitor.Interval) Then
                        monitor.Running = True
                        Threading.ThreadPool.QueueUserWorkItem(Sub(state) RunMonitor(monitor))
                    End If
                Next
            End Sub)

        ''' <summary>
        ''' Looks for due monitors every second until StopMonitors.
        ''' </summary>
        Public Shared Sub StartMonitors()
            runner.Start()
        End Sub

        Public Shared Sub StopMonitors()
            runner.Stop()
        End Sub

        ''' <summary>
        ''' One run of a monitor: its answer is compared and tracked, and it moves to the state the
        ''' comparison gives, data-collection-only for a data collector. A SendSuccess or SendFail
        ''' of that change sends the answer as the monitor's alert; a change of state or fail count
        ''' saves the settings, where the monitors keep theirs. Gives the change's Action.
        ''' </summary>
        Public Shared Function RunMonitor(ByVal monitor As NetMonitor.MonitorDef) As NetMonitor.MonitorDefState.Action
            Dim action As NetMonitor.MonitorDefState.Action = NetMonitor.MonitorDefState.Action.None
            Try
                monitor.LastScan = Now
                Dim result As String = Probe(monitor)
                If result Is Nothing Then Return action
                monitor.LastResult = result
                monitor.SetLastRetrievedData(result)
                Dim passed As Boolean = NetMonitor.CompareResult(monitor, result)
                monitor.UpdateTrendingData(result)
                action = monitor.State.ChangeState(If(monitor.DataCollector, -2, If(passed, 0, 1)))
                If action <> NetMonitor.MonitorDefState.Action.None Then AgentCommands.SendAlert(monitor, result, False)
                If monitor.NeedRegistrySave Then
                    monitor.NeedRegistrySave = False
                    SaveMonitors()
                End If
            Catch ex As Exception
                LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "Monitor " & monitor.Name & ": " & ex.Message)
            Finally
                monitor.Running = False
            End Try
            Return action
        End Function

        ''' <summary>
        ''' The answer of the monitor's check by its Action: a ping's round-trip time in ms (-1
        ''' without a reply), or what its TCP or UDP port answers to DataOut. A monitor that compares
        ''' the answer waits for one; Anything only wants the port open. Nothing for the checks that
        ''' are not network checks.
        ''' </summary>
        Private Shared Function Probe(ByVal monitor As NetMonitor.MonitorDef) As String
            Dim address As Net.IPAddress = ResolveAddress(monitor.Address)
            Dim replyLength As Integer = If(monitor.Comparer = EvvaLinComparer.Comparers.Anything, 0, 1)
            Select Case monitor.Action
                Case modEnums.Actions.Ping, modEnums.Actions.NetworkPing
                    Return CStr(modPing.PingHost(address))
                Case modEnums.Actions.TCP, modEnums.Actions.NetworkTcp
                    Return NetMonitor.GetTCPString(monitor.Port, address, monitor.DataOut, replyLength)
                Case modEnums.Actions.UDP, modEnums.Actions.NetworkUdp
                    Return NetMonitor.GetUDPString(monitor.Port, address, monitor.DataOut, replyLength)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' The address written in host, else the first one the name resolves to; Nothing when it
        ''' resolves to none.
        ''' </summary>
        Private Shared Function ResolveAddress(ByVal host As String) As Net.IPAddress
            Dim address As Net.IPAddress = Nothing
            If Net.IPAddress.TryParse(host.Trim(), address) Then Return address
            Try
                Return Net.Dns.GetHostAddresses(host.Trim()).FirstOrDefault()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The settings' monitor table, a new one when the settings hold none.
        ''' </summary>
        Private Shared Function MonitorTable() As Hashtable
            Dim table As Hashtable = TryCast(Settings.GlobalSettings(GSettings.Monitors), Hashtable)
            If table Is Nothing Then
                table = Hashtable.Synchronized(New Hashtable)
                Settings.GlobalSettings(GSettings.Monitors) = table
            End If
            Return table
        End Function

        Private Shared Function Monitors() As List(Of NetMonitor.MonitorDef)
            Dim table As Hashtable = MonitorTable()
            SyncLock table.SyncRoot
                Return table.Values.OfType(Of NetMonitor.MonitorDef)().ToList()
            End SyncLock
        End Function

        ''' <summary>
        ''' Saves the settings while the monitor table takes no changes: SaveSettings enumerates it.
        ''' </summary>
        Private Shared Sub SaveMonitors()
            Dim table As Hashtable = MonitorTable()
            SyncLock table.SyncRoot
                Settings.SaveSettings()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The monitor of an install string, "id|address|port|action|interval|comparer
        ''' code,encoded DataIn|DataOut|alert type|data collector[|device id|version]", new and
        ''' installing.
        ''' </summary>
        Private Shared Function NewMonitor(ByVal installString As String) As NetMonitor.MonitorDef
            Dim id As String = Nothing, address As String = Nothing, comparerData As String = Nothing, dataOut As String = Nothing
            Dim port, action, interval, alertType, deviceId As Integer
            Dim dataCollector As Boolean
            Dim version As UInteger
            NetMonitor.MonitorDef.ParseMonitorInstallStringUnsafe(installString, id, address, port, action, interval, comparerData, dataOut, alertType, dataCollector, deviceId, version)
            Return NetMonitor.MonitorDef.CreateNewMonitorDef(id, address, port, action, interval, comparerData, dataOut, alertType, dataCollector, version, deviceId)
        End Function

        Private Shared Function FindMonitor(ByVal id As String) As NetMonitor.MonitorDef
            Dim monitor As NetMonitor.MonitorDef = TryCast(MonitorTable()(id.Trim()), NetMonitor.MonitorDef)
            If monitor Is Nothing Then Throw New CommandFailedException("No monitor " & id)
            Return monitor
        End Function

        ''' <summary>
        ''' The version-state hash of the monitors whose Name is their numeric id.
        ''' </summary>
        Private Shared Function VersionStateHash() As String
            Return NetMonitor.MonitorDef.GenerateMonitorVersionStateHashUnsafe(Versions())
        End Function

        Private Shared Function Versions() As SortedDictionary(Of Integer, UInteger)
            Dim result As New SortedDictionary(Of Integer, UInteger)
            For Each monitor As NetMonitor.MonitorDef In Monitors()
                Dim id As Integer
                If Integer.TryParse(monitor.Name, id) Then result(id) = monitor.Version
            Next
            Return result
        End Function

        ''' <summary>
        ''' LocalAgentMon: installs the monitor of the install string in place of one with the same
        ''' id and saves the settings. Gives the monitors' version-state hash.
        ''' </summary>
        Public Shared Function InstallMonitor(ByVal installString As String) As String
            Dim monitor As NetMonitor.MonitorDef = NewMonitor(installString)
            MonitorTable()(monitor.Name) = monitor
            SaveMonitors()
            Return VersionStateHash()
        End Function

        ''' <summary>
        ''' LocalAgentMonRemove: removes the monitor of the id and saves the settings. Gives the
        ''' monitors' version-state hash.
        ''' </summary>
        Public Shared Function RemoveMonitor(ByVal id As String) As String
            MonitorTable().Remove(id.Trim())
            SaveMonitors()
            Return VersionStateHash()
        End Function

        ''' <summary>
        ''' SynchronizeMonitors: when the server's version-state hash, the parameters, is not the
        ''' agent's, sends the monitors' versions ("id::version,...") as cmdGetMonitorDifferences;
        ''' the server answers with the LocalAgentMon and LocalAgentMonRemove commands that make up
        ''' the difference, which run as a check-in's do. Gives the version-state hash after.
        ''' </summary>
        Public Shared Function SynchronizeMonitors(ByVal serverHash As String) As String
            If serverHash.Trim() <> VersionStateHash() Then
                Dim reply As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdGetMonitorDifferences, New NameValueCollection From {
                    {"Monitors", NetMonitor.MonitorDef.GenerateMonitorVersionStateStringUnsafe(Versions())}}, "")
                If Not AgentCommands.ProcessIncomingCommands(reply, Nothing) Then Throw New CommandFailedException(reply)
            End If
            Return VersionStateHash()
        End Function

        ''' <summary>
        ''' TestMonitor: runs the check of the install string's monitor once as a test monitor,
        ''' without installing it. Gives the answer, and fails with it when it does not pass.
        ''' </summary>
        Public Shared Function TestMonitor(ByVal installString As String) As String
            Dim monitor As NetMonitor.MonitorDef = NewMonitor(installString)
            monitor.IsTest = True
            Dim result As String = Probe(monitor)
            If result Is Nothing OrElse Not NetMonitor.CompareResult(monitor, result) Then Throw New CommandFailedException(result)
            Return result
        End Function

        ''' <summary>
        ''' UploadMonitorTrendingData: sends the trending data of the monitor of the id.
        ''' </summary>
        Public Shared Function UploadTrendingData(ByVal id As String) As String
            Return NetMonitor.UploadTrendingData(FindMonitor(id))
        End Function

        ''' <summary>
        ''' ClearMonitorTrendingData: empties the trending data of the monitor of the id.
        ''' </summary>
        Public Shared Function ClearTrendingData(ByVal id As String) As String
            FindMonitor(id).ClearTrackingData()
            Return ""
        End Function

        ''' <summary>
        ''' Ping and qPing: the round-trip time in ms to the host of the parameters, -1 when none of
        ''' the tries is answered.
        ''' </summary>
        Public Shared Function PingCommand(ByVal tries As Integer) As AgentCommands.ErrorLevelRoutine
            Return Function(host As String, ByRef errorLevel As Integer) CStr(modPing.PingHost(ResolveAddress(host), tries, errorLevel))
        End Function

        ''' <summary>
        ''' GetPortString: "address|port|data|reply length|UDP", what the TCP port answers to the
        ''' data, or the UDP port when the fifth field is UDP; %CRLF% in the data is a line break,
        ''' as in a monitor's DataOut.
        ''' </summary>
        Public Shared Function GetPortString(ByVal parameters As String) As String
            Dim fields() As String = (parameters & "|||").Split("|"c)
            Dim data As String = fields(2).Replace(EvvaLinStrings.UDPCRLFReplace, StringConstants.UDPCRLF)
            If fields(4).Trim().ToUpper() = "UDP" Then Return NetMonitor.GetUDPString(CInt(Val(fields(1))), ResolveAddress(fields(0)), data, CInt(Val(fields(3))))
            Return NetMonitor.GetTCPString(CInt(Val(fields(1))), ResolveAddress(fields(0)), data, CInt(Val(fields(3))))
        End Function
    End Class
End Namespace
