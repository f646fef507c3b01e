' Logs active TCP listeners whose ports fall inside a range, and asks the tray process, through a
' remoting proxy, to re-register its client. Both routines only report or log and return no
' status.
Imports System.Net
Imports System.Net.NetworkInformation
Imports EvvaLin.Interfaces

Module PortReporter
    Public Sub ReportListenersInRange(ByVal minPort As Integer, ByVal portSpan As Integer)
        Dim tcpListeners As IPEndPoint() = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners()
        ' Both ends are inclusive: minPort 5000 with portSpan 10 keeps ports 5000 through 5010.
        Dim listenersInRange As IPEndPoint() = Array.FindAll(tcpListeners, Function(tcpInterface As IPEndPoint) tcpInterface.Port >= minPort AndAlso Not tcpInterface.Port > minPort + portSpan)
        For Each listener As IPEndPoint In listenersInRange
            AgentMaintenance.WriteLog(String.Format(StringTable.GetString(260878), listener.Port), False, False)
        Next
    End Sub

    Public Sub ReRegisterTrayClient(ByVal sessionOffset As Integer)
        Try
            ' The port is TrayPort + 1 + sessionOffset, so TrayPort 9000 with offset 2 targets
            ' 9003. Failures are traced with the offset and logged, not rethrown.
            CType(Activator.GetObject(GetType(IRemoteTray), String.Format(StringTable.GetString(261118), QUALAVEX.Settings.TrayPort + 1 + sessionOffset, Diagnostics2.TrayAddress)), IRemoteTray).ReRegisterClient()
        Catch ex As Exception
            Diagnostics2.TraceWriter.WriteTraceException(ex, StringTable.GetString(261020), New Object() {sessionOffset})
            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.SignificantActivity, StringTable.GetString(261039) & ex.Message)
        End Try
    End Sub
End Module
