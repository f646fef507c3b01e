' Handles the loopback remoting link to per-session tray clients. TrayAt builds a proxy for
' session x, RegistrTray uses that proxy to ask the tray to re-register, and CheckPortsInUse logs
' ports in the tray range that other listeners already hold.
Option Strict On
Imports System.Net

Namespace QUALAVEX
Module modTray
    Public Sub CheckPortsInUse(ByVal trayPort As Integer, ByVal portCount As Integer)
        Dim ipGlobalProperties As NetworkInformation.IPGlobalProperties = NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
        Dim tcpConnInfoArray() As IPEndPoint = ipGlobalProperties.GetActiveTcpListeners()

        ' The range is inclusive at both ends, so trayPort 42000 with portCount 3 checks 42000 to
        ' 42003; a port listened on by several addresses is logged once per address.
        For Each tcpi As IPEndPoint In Array.FindAll(tcpConnInfoArray, Function(tcpInterface) tcpInterface.Port >= trayPort AndAlso tcpInterface.Port <= trayPort + portCount)
            LogEvent(String.Format("Failed to Secure Listening Port {0}. It is currently in use by another process.", tcpi.Port), False, False)
        Next
    End Sub

    Public Sub RegistrTray(ByVal x As Integer)
        Try
            Dim ContextTray As EvvaLin.Interfaces.IRemoteTray = TrayAt(x)
            ' GetObject only builds a proxy, so this call is where an unreachable tray fails; the
            ' error is logged, not rethrown.
            ContextTray.ReRegisterClient()
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modTray - RegistrTray(x: {0})", New Object() {x})
            LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.SignificantActivity, "Error in RegistrTray: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The tray of session x, at tcp://127.0.0.1:TrayPort+1+x/LTServiceNameSelmeTo.rem.
    ''' </summary>
    Public Function TrayAt(ByVal x As Integer) As EvvaLin.Interfaces.IRemoteTray
        ' With TrayPort 42000, session 2 connects to port 42003.
        Return CType(Activator.GetObject(GetType(EvvaLin.Interfaces.IRemoteTray), String.Format("tcp://127.0.0.1:{0}/{1}SelmeTo.rem", Settings.TrayPort + 1 + x, LTServiceName)), EvvaLin.Interfaces.IRemoteTray)
    End Function

End Module
End Namespace
