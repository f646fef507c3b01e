Imports System.Collections.Specialized
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports MiriTix.Remote

Namespace QUALAVEX
    ''' <summary>
    ''' The service's end of the tray link: the trays register their sessions here, and the tray
    ''' plugins call the service's plugins through it.
    ''' </summary>
    Public Class clsRemoteService
        Inherits MarshalByRefObject
        Implements IRemoteService

        ''' <summary>
        ''' Served as long as the channel is open.
        ''' </summary>
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' RegisterTray enters the tray of session consoleNumber, whose user param names, in
        ''' GSettings.UserConsoles and answers True. Any other number goes to the gather plugin of
        ''' that number with param's values and answers what it gathered, or Nothing when there is
        ''' no such plugin.
        ''' </summary>
        Public Function MessageFromTray(consoleNumber As Integer, commandNumber As Integer, param As Object) As Object Implements IRemoteService.MessageFromTray
            If commandNumber = modEnums.RemoteTrayToRemoteAgentCommands.RegisterTray Then
                CType(Settings.GlobalSettings(GSettings.UserConsoles), Hashtable)(consoleNumber) =
                    New clsConsoles() With {.Name = CStr(param), .Console = consoleNumber, .ConsoleNumber = consoleNumber, .Tray = TrayAt(consoleNumber)}
                LogEvent(String.Format("Tray registered: console {0}, user {1}", consoleNumber, param), False, False)
                Return True
            End If
            Dim plugin As IGather = Nothing
            If Main.ObjPlugin.GatherPlugin.TryGetValue(commandNumber, plugin) Then Return plugin.GatherData(CType(param, NameValueCollection))
            Return Nothing
        End Function

        ''' <summary>
        ''' The sessions whose trays, when they listen, are asked to register again as the channel
        ''' opens.
        ''' </summary>
        Private Const TraySessions As Integer = 10

        Private Shared channel As TcpChannel
        Private Shared service As clsRemoteService

        ''' <summary>
        ''' Opens the tray channel: this class at tcp://127.0.0.1:trayPort/LTServiceName.rem, both
        ''' directions through the secure sinks keyed with the service's name, with an empty console
        ''' list; then asks the trays already listening to register again. When the port cannot be had,
        ''' it logs that and the ports of the range that are taken.
        ''' </summary>
        Public Shared Sub StartTrayChannel(ByVal trayPort As Integer)
            Settings.TrayPort = trayPort
            Settings.GlobalSettings(GSettings.UserConsoles) = Hashtable.Synchronized(New Hashtable)
            Try
                Dim crypto As New MiriTix.Security.ClientCrypto() With {.Key = LTServiceName}
                channel = New TcpChannel(New Hashtable From {{"name", LTServiceName & "Tray"}, {"port", trayPort}, {"bindTo", "127.0.0.1"}},
                    New BinaryClientFormatterSinkProvider() With {.Next = New SecureClientSinkProvider(crypto)},
                    New SecureServerSinkProvider(crypto) With {.Next = New BinaryServerFormatterSinkProvider()})
                ChannelServices.RegisterChannel(channel, False)
                service = New clsRemoteService()
                RemotingServices.Marshal(service, LTServiceName & ".rem")
            Catch ex As Exception
                LogEvent("Tray channel not opened: " & ex.Message, True, False)
                CheckPortsInUse(trayPort, TraySessions)
                StopTrayChannel()
                Return
            End Try
            RemotingEnabled = True
            LogEvent(String.Format("Tray channel listening on 127.0.0.1:{0}", trayPort), False, False)
            For Each port As Integer In Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Select(Function(listener) listener.Port).Distinct()
                If port > trayPort AndAlso port <= trayPort + TraySessions Then RegistrTray(port - trayPort - 1)
            Next
        End Sub

        Public Shared Sub StopTrayChannel()
            RemotingEnabled = False
            If service IsNot Nothing Then RemotingServices.Disconnect(service)
            If channel IsNot Nothing AndAlso ChannelServices.GetChannel(channel.ChannelName) Is channel Then ChannelServices.UnregisterChannel(channel)
            service = Nothing
            channel = Nothing
        End Sub
    End Class
End Namespace
