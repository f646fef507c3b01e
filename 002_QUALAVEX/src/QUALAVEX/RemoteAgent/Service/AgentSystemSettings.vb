Namespace QUALAVEX.RemoteAgent.Service
    ''' <summary>
    ''' The agent's settings (Settings.SystemSettings, SystemSchedule and the server password of
    ''' GlobalSettings).
    ''' </summary>
    Public Class AgentSystemSettings
        Implements Interfaces.ISystemSettings

        Public ReadOnly Property ServerPassword As String Implements Interfaces.ISystemSettings.ServerPassword
            Get
                Return CStr(Settings.GlobalSettings(GSettings.SvrPass))
            End Get
        End Property

        ''' <summary>
        ''' An empty setting and a schedule that is no date leave their slot as it is.
        ''' </summary>
        Public Sub ApplyTemplateSettings(systemSettings As String(), systemSchedules As String()) Implements Interfaces.ISystemSettings.ApplyTemplateSettings
            For index As Integer = 0 To Math.Min(systemSettings.Length, Settings.SystemSettings.Length) - 1
                If systemSettings(index) <> "" Then Settings.SystemSettings(index) = systemSettings(index)
            Next
            For index As Integer = 0 To Math.Min(systemSchedules.Length, Settings.SystemSchedule.Length) - 1
                Dim due As Date
                If Date.TryParse(systemSchedules(index), due) Then Settings.SystemSchedule(index) = due
            Next
            Settings.SaveSettings()
        End Sub
    End Class
End Namespace
