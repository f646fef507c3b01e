Namespace QUALAVEX.RemoteAgent.Service
    ''' <summary>
    ''' Sends through AgentCommunications.SendInfo.
    ''' </summary>
    Public Class AgentCommunicationWrapper
        Implements Interfaces.IAgentCommunicationWrapper

        Public Function SendInfo(code As Integer, values As Specialized.NameValueCollection) As String Implements Interfaces.IAgentCommunicationWrapper.SendInfo
            Return AgentCommunications.SendInfo(code, values, "")
        End Function
    End Class
End Namespace
