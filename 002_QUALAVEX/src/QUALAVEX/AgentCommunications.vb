Imports System.Collections.Specialized
Imports System.Net

Namespace QUALAVEX
    ''' <summary>
    ''' The agent's main channel to its management server. A request is an HTTP POST of form fields
    ''' to the first address of the server-address setting (SystemSettings(16); several addresses
    ''' are joined by "|"): the caller's fields, CMD with the command code and ID with the computer
    ''' ID. The reply is the server's text, or "" when the server can't be reached.
    ''' </summary>
    Public NotInheritable Class AgentCommunications
        Public Shared Function SendInfo(ByVal code As Integer, ByVal values As NameValueCollection, ByVal extra As String) As String
            Dim form As New NameValueCollection(values)
            form("CMD") = CStr(code)
            form("ID") = CStr(Settings.GlobalSettings(GSettings.ID))
            Try
                Using client As New WebClient()
                    client.Proxy = CommandBuilder.dhh()
                    Return Text.Encoding.UTF8.GetString(client.UploadValues(GetServers(extra).Split("|"c)(0), form))
                End Using
            Catch ex As WebException
                LogAgentEvent(AgentConstants.LogSection.Communication, AgentConstants.LogLevel.Errors, "SendInfo " & code & ": " & ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' The server addresses, joined by "|".
        ''' </summary>
        Public Shared Function GetServers(ByVal extra As String) As String
            Return CStr(Settings.SystemSettings(16))
        End Function

        ''' <summary>
        ''' A value in the form the server reads inside its "|" and "," separated records; the server
        ''' decodes it with EvvaLinStringDecode.
        ''' </summary>
        Public Shared Function FormatString(ByVal value As String) As String
            Return StringUtilities.EvvaLinStringEncode(value)
        End Function
    End Class
End Namespace
