Imports System.Collections.Specialized

Namespace QUALAVEX
    ''' <summary>
    ''' Builds and sends the agent's requests to its server through AgentCommunications.
    ''' </summary>
    Public NotInheritable Class CommandBuilder
        ''' <summary>
        ''' Sends the fields under the command code and returns the server's reply.
        ''' </summary>
        Public Shared Function SendInfo(ByVal code As Integer, ByVal values As NameValueCollection, ByVal extra As String) As String
            Return AgentCommunications.SendInfo(code, values, extra)
        End Function

        ''' <summary>
        ''' Posts the fields to the path under the first server address and returns the reply, or
        ''' "" when the server can't be reached. A path that does not start with "/" (the probe
        ''' channel's, made of hidden texts) is joined to the address with one.
        ''' </summary>
        Public Shared Function SendRequest(ByVal values As NameValueCollection, ByVal path As String) As String
            Try
                Using client As New Net.WebClient()
                    client.Proxy = GetWebProxy()
                    Return Text.Encoding.UTF8.GetString(client.UploadValues(AgentCommunications.FirstServer() & If(path = "" OrElse path.StartsWith("/"), "", "/") & path, values))
                End Using
            Catch ex As Net.WebException
                LogAgentEvent(AgentConstants.LogSection.Communication, AgentConstants.LogLevel.Errors, "SendRequest " & path & ": " & ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Downloads url to path through GetRemoteFile, creating its folder when createFolder is set.
        ''' </summary>
        Public Shared Function DownloadFile(ByVal url As String, ByVal path As String, ByVal useProxy As Boolean, ByVal createFolder As Boolean) As Boolean
            If createFolder Then IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            Return AgentCommunications.GetRemoteFile(url, path, useProxy).StartsWith("OK")
        End Function

        ''' <summary>
        ''' A text read from a device with its control characters taken out and its ends trimmed.
        ''' </summary>
        Public Shared Function Sanitize(ByVal value As String) As String
            Return StringUtilities.RemoveSpecialCharactersFromString(value).Trim()
        End Function

        Public Shared Function EncodeValue(ByVal value As String) As String
            Return AgentCommunications.FormatString(value)
        End Function

        ''' <summary>
        ''' The proxy the agent's requests go through: the configured one when UsingProxy is set,
        ''' otherwise none.
        ''' </summary>
        Public Shared Function GetWebProxy() As Net.IWebProxy
            If Not CBool(If(Settings.GlobalSettings(GSettings.UsingProxy), False)) Then Return Nothing
            Dim proxy As New Net.WebProxy(CStr(Settings.GlobalSettings(GSettings.ProxyServerURL)) & ":" & CStr(Settings.GlobalSettings(GSettings.ProxyServerPort)))
            If CStr(Settings.GlobalSettings(GSettings.ProxyUser)) <> "" Then
                proxy.Credentials = New Net.NetworkCredential(CStr(Settings.GlobalSettings(GSettings.ProxyUser)), CStr(Settings.GlobalSettings(GSettings.ProxyPassword)), CStr(Settings.GlobalSettings(GSettings.ProxyDomain)))
            End If
            Return proxy
        End Function
    End Class
End Namespace
