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
        ''' <summary>
        ''' Request codes named by what they send.
        ''' </summary>
        Public Enum InfoType
            GETDETECTEDROLES = modEnums.AgentCommandIDs.cmdGetServerDetectedRoles
        End Enum

        Public Shared Function SendInfo(ByVal code As Integer, ByVal values As NameValueCollection, ByVal extra As String) As String
            Dim form As New NameValueCollection(values)
            form("CMD") = CStr(code)
            form("ID") = CStr(Settings.GlobalSettings(GSettings.ID))
            Return CommandBuilder.SendRequest(form, "")
        End Function

        ''' <summary>
        ''' The address the agent's requests go to: the first of the server addresses.
        ''' </summary>
        Public Shared Function FirstServer() As String
            Return GetServers("").Split("|"c)(0)
        End Function

        ''' <summary>
        ''' The server addresses, joined by "|".
        ''' </summary>
        Public Shared Function GetServers(ByVal extra As String) As String
            Return CStr(Settings.SystemSettings(16))
        End Function

        ''' <summary>
        ''' Uploads a file to the server under the request code, with CMD and ID in the query; the
        ''' reply is the server's text, or "" when the server can't be reached.
        ''' </summary>
        Public Shared Function SendFile(ByVal path As String, ByVal code As Integer) As String
            Try
                Using client As New WebClient()
                    client.Proxy = CommandBuilder.GetWebProxy()
                    Dim address As String = String.Format("{0}?CMD={1}&ID={2}", FirstServer(), code, Settings.GlobalSettings(GSettings.ID))
                    Return Text.Encoding.UTF8.GetString(client.UploadFile(address, path))
                End Using
            Catch ex As WebException
                LogAgentEvent(AgentConstants.LogSection.Communication, AgentConstants.LogLevel.Errors, "SendFile " & path & ": " & ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Downloads url to target, replacing it, through the agent's proxy when useProxy is set.
        ''' Gives "OK", or "ERR" and the reason when the download fails.
        ''' </summary>
        Public Shared Function GetRemoteFile(ByVal url As String, ByVal target As String, ByVal useProxy As Boolean) As String
            Try
                Using client As New WebClient()
                    If useProxy Then client.Proxy = CommandBuilder.GetWebProxy()
                    client.DownloadFile(url, target)
                End Using
                Return "OK"
            Catch ex As WebException
                LogAgentEvent(AgentConstants.LogSection.Communication, AgentConstants.LogLevel.Errors, "GetRemoteFile " & url & ": " & ex.Message)
                Return "ERR " & ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Downloads a dependency file the server serves under its id in its files folder.
        ''' </summary>
        Public Shared Function GetDependancyFile(ByVal dependencyId As String, ByVal target As String) As Boolean
            Return GetRemoteFile(FirstServer() & "/files/" & Uri.EscapeDataString(dependencyId), target, True).StartsWith("OK")
        End Function

        ''' <summary>
        ''' A value followed by the record's terminator, in the form FormatString gives.
        ''' </summary>
        Public Shared Function CheckString(ByVal value As String, ByVal terminator As String) As String
            Return FormatString(value) & terminator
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
