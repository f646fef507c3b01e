Namespace QUALAVEX
    ''' <summary>
    ''' The commands the server sends the agent in its replies.
    ''' </summary>
    Public NotInheritable Class AgentCommands
        ''' <summary>
        ''' The status a reply's first field holds when the server failed the request.
        ''' </summary>
        Public Const FailureStatus As String = "0"

        ''' <summary>
        ''' A reply is the plugin's data, "|||", then the commands part, or the commands part alone;
        ''' the commands part is "|"-separated and starts with the status. True when the server
        ''' answered and did not fail the request.
        ''' </summary>
        Public Shared Function ProcessIncomingCommands(ByVal reply As String, ByRef responses As List(Of String)) As Boolean
            If String.IsNullOrEmpty(reply) Then Return False
            Dim parts() As String = Split(reply, "|||")
            Dim fields() As String = parts(parts.Length - 1).Split("|"c)
            Return fields(0) <> FailureStatus
        End Function
    End Class
End Namespace
