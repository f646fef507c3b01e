' Stand-in for the remote agent installer, a program that installs the agent on other computers of
' the network over their admin shares. Compiled into QUALAVEX.exe as the probe's IAgentInstaller:
' it reports what it was asked in the probe log and installs nothing.
Namespace QUALAVEX
    Public Class AgentInstaller
        Implements IAgentInstaller

        Public Function InstallEvvalin(ByVal pcName As String, ByVal user As String, ByVal password As String, ByRef errorLevel As Integer,
                                       ByVal pushAccounts As String(), ByVal locationId As Integer, ByVal basePath As String, ByVal tempPath As String,
                                       ByVal foundDevices As List(Of clsMonitoredDevice), ByVal probeSystem As BranoViaLibrary.BranoViaSystem) As String Implements IAgentInstaller.InstallEvvalin
            Dim asked As String = String.Format("Agent installer stand-in asked to install on {0} as '{1}', location {2}, push accounts {3}: nothing installed",
                                                pcName, user, locationId, If(pushAccounts Is Nothing, 0, pushAccounts.Length))
            LogProbeEvent(ProbeConstants.ProbeLogSection.Push, ProbeConstants.ProbeLogLevel.Errors, asked)
            errorLevel = ProbeConstants.AgentReadinessCheckStatus.LtSilentMissing
            Return asked
        End Function
    End Class
End Namespace
