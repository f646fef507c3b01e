Imports QUALAVEX.CommandShell
Imports QUALAVEX.CommunicationWithServer

Namespace QUALAVEX
Module CommunicationLibraryModule

#Region "CommunicationLibrary"

    Private _communicationConfiguration As CommunicationLibrary.CommunicationConfiguration = Nothing
    Private _communicationHandler As CommunicationLibrary.CommunicationHandler = Nothing

    ''' <summary>
    ''' Builds a fresh configuration and handler from settings, replacing any running connection.
    ''' </summary>
    Public Sub InitCommunicationLibarary()
        ' When the galrizo_con2 flag is off or missing, this returns without stopping a connection
        ' that is already running.
        If Main.ManagedDictionaryTemplateProperties.SafeGetValueAsBooleanOrDefault("galrizo_con2", False) = False Then
            Return
        End If

        StopCommunicationLibrary("Starting again.")

        ' This is still set only when StopCommunicationLibrary returned early, such as when
        ' Enabled was False. Errors here are swallowed so a failed stop never blocks the restart.
        If _communicationHandler IsNot Nothing Then
            Try
                _communicationHandler.Stop("Starting again.")
                RemoveHandler _communicationConfiguration.CheckInCommandReceived, AddressOf OnCheckInCommandReceived
            Catch
                ' Ignores all exceptions
            End Try
            _communicationHandler = Nothing
        End If

        _communicationConfiguration = New CommunicationLibrary.CommunicationConfiguration()

        With _communicationConfiguration
            .ComputerID = CInt(Settings.GlobalSettings(GSettings.ID))
            .ComputerPassword = Settings.GlobalSettings(GSettings.Pass).ToString()
            .ServerPassword = Settings.GlobalSettings(GSettings.SvrPass).ToString()
            .Enabled = True

            .GetServers = Function() AgentCommunications.GetServers("")
            .LogError = Sub(msg)
                            LogError.LogEvent(msg, True, False)
                        End Sub
            .LogMessage = Sub(msg)
                              LogError.LogEvent(msg, False, False)
                          End Sub
            .LogTrace = Sub(msg)
                            Settings.traceSvc.WriteTrace(msg)
                        End Sub
            ' The setting is in seconds, so 30 becomes 30000. Values above 2147483 overflow
            ' Integer and throw.
            .PokeMilliseconds = CInt(Settings.SystemSettings(Settings.SSettings.PokeSeconds)) * 1000
        End With

        ' Subscribed before Run, and removed on every stop so a replaced configuration no longer
        ' sends status.
        AddHandler _communicationConfiguration.CheckInCommandReceived, AddressOf OnCheckInCommandReceived

        _communicationConfiguration.ConnectErrorReconnectSleepMin = Main.ManagedDictionaryTemplateProperties.SafeGetvalueAsIntegerOrDefault("galrizo_con2_rcsmin", 1000)
        _communicationConfiguration.ConnectErrorReconnectSleepMax = Main.ManagedDictionaryTemplateProperties.SafeGetvalueAsIntegerOrDefault("galrizo_con2_rcsmax", 5000)
        Dim rcsAbsoluteMin As Integer = 50
        Dim rcsAbsoluteMax As Integer = 60000
        ' Ensures no crazy bad values for testing
        If _communicationConfiguration.ConnectErrorReconnectSleepMin < rcsAbsoluteMin Then _communicationConfiguration.ConnectErrorReconnectSleepMin = rcsAbsoluteMin
        If _communicationConfiguration.ConnectErrorReconnectSleepMin > rcsAbsoluteMax Then _communicationConfiguration.ConnectErrorReconnectSleepMin = rcsAbsoluteMax
        If _communicationConfiguration.ConnectErrorReconnectSleepMax < rcsAbsoluteMin Then _communicationConfiguration.ConnectErrorReconnectSleepMax = rcsAbsoluteMin
        If _communicationConfiguration.ConnectErrorReconnectSleepMax > rcsAbsoluteMax Then _communicationConfiguration.ConnectErrorReconnectSleepMax = rcsAbsoluteMax
        ' Max must stay above Min. After clamping, Min 5000 and Max 3000 give Max 5010, so Max can
        ' reach 60010.
        If _communicationConfiguration.ConnectErrorReconnectSleepMax <= _communicationConfiguration.ConnectErrorReconnectSleepMin Then _communicationConfiguration.ConnectErrorReconnectSleepMax = _communicationConfiguration.ConnectErrorReconnectSleepMin + 10

        _communicationHandler = New CommunicationLibrary.CommunicationHandler(_communicationConfiguration)
        _communicationHandler.Run()
    End Sub

    Public Sub StopCommunicationLibrary(reason As String)
        If _communicationConfiguration Is Nothing Then Return
        If _communicationHandler Is Nothing Then Return
        If _communicationConfiguration.Enabled = False Then Return

        _communicationHandler.Stop(reason)

        RemoveHandler _communicationConfiguration.CheckInCommandReceived, AddressOf OnCheckInCommandReceived

        ' Clearing both makes a repeated stop call return at the first check.
        _communicationHandler = Nothing
        _communicationConfiguration = Nothing
    End Sub

    Private Sub OnCheckInCommandReceived(state As Object, e As EventArgs)
        AgentCommands.SendStatus(False, "")
    End Sub

#End Region

End Module
End Namespace
