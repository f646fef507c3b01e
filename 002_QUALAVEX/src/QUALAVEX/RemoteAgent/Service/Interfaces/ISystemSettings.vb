Namespace QUALAVEX.RemoteAgent.Service.Interfaces
    ''' <summary>
    ''' The agent's settings as the agent template reads and sets them.
    ''' </summary>
    Public Interface ISystemSettings
        ''' <summary>
        ''' The server password, which the template's saved data is encrypted with.
        ''' </summary>
        ReadOnly Property ServerPassword As String

        ''' <summary>
        ''' Takes the template's system settings and schedules, each into the slot of its index, and
        ''' saves the settings.
        ''' </summary>
        Sub ApplyTemplateSettings(systemSettings As String(), systemSchedules As String())
    End Interface
End Namespace
