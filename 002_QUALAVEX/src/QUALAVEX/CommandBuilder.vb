Imports System.Collections.Specialized

Namespace QUALAVEX
    ''' <summary>
    ''' Builds and sends the agent's requests to its server through AgentCommunications.
    ''' </summary>
    Public NotInheritable Class CommandBuilder
        ''' <summary>
        ''' Sends the fields under the command code and returns the server's reply.
        ''' </summary>
        Public Shared Function dha(ByVal code As Integer, ByVal values As NameValueCollection, ByVal extra As String) As String
            Return AgentCommunications.SendInfo(code, values, extra)
        End Function

        Public Shared Function dgx(ByVal value As String) As String
            Return AgentCommunications.FormatString(value)
        End Function
    End Class
End Namespace
