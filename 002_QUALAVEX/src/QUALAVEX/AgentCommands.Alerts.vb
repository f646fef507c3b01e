Imports System.Collections.Specialized

Namespace QUALAVEX
    Partial Public NotInheritable Class AgentCommands
        ''' <summary>
        ''' Sends a monitor's alert to the server with the values an alert carries in the agent's
        ''' alert queue: an the monitor's name, ao the alert text, af its state, afc its fail count,
        ''' ft the time as a FILETIME and sa -1 when it is down, 0 otherwise; then runs the commands
        ''' the server answers with.
        ''' </summary>
        Public Shared Function SendAlert(ByVal monitor As NetMonitor.MonitorDef, ByVal text As String, ByVal down As Boolean) As Boolean
            Return ProcessIncomingCommands(AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdAlert, New NameValueCollection From {
                {"an", monitor.Name}, {"ao", AgentCommunications.FormatString(text)}, {"af", CStr(monitor.State.GetCurrentState())},
                {"afc", CStr(monitor.FailCount)}, {"ft", CStr(Now.ToFileTime())}, {"sa", CStr(CInt(down))}}, ""), Nothing)
        End Function
    End Class
End Namespace
