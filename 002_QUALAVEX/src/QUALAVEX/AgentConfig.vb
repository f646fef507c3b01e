Namespace QUALAVEX
    ''' <summary>
    ''' How the agent was deployed; SaveSettings keeps it under the agent's key and ReadSettings
    ''' reads it back.
    ''' </summary>
    Public NotInheritable Class AgentConfig
        Public Shared Property Deployment As String = String.Empty
    End Class
End Namespace
