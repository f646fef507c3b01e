Namespace QUALAVEX
    ''' <summary>
    ''' Installs the agent on another computer of the network, as the probe's pushes ask: the
    ''' computer, the account to install with, the push accounts and location of the settings, the
    ''' agent's folders and the probe's devices. Gives its result text and sets errorLevel.
    ''' </summary>
    Public Interface IAgentInstaller
        Function InstallEvvalin(ByVal pcName As String, ByVal user As String, ByVal password As String, ByRef errorLevel As Integer,
                                ByVal pushAccounts As String(), ByVal locationId As Integer, ByVal basePath As String, ByVal tempPath As String,
                                ByVal foundDevices As List(Of clsMonitoredDevice), ByVal probeSystem As BranoViaLibrary.BranoViaSystem) As String
    End Interface
End Namespace
