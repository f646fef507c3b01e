Namespace QUALAVEX.RemoteAgent.Service.Interfaces
    ''' <summary>
    ''' The agent's requests to its server as an object that can be handed on: the request code and
    ''' the form fields go in, the server's reply comes back.
    ''' </summary>
    Public Interface IAgentCommunicationWrapper
        Function SendInfo(code As Integer, values As Specialized.NameValueCollection) As String
    End Interface
End Namespace
