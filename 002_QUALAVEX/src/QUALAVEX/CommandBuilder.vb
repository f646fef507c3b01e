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

        ''' <summary>
        ''' The proxy the agent's requests go through: the configured one when UsingProxy is set,
        ''' otherwise none.
        ''' </summary>
        Public Shared Function dhh() As Net.IWebProxy
            If Not CBool(If(Settings.GlobalSettings(GSettings.UsingProxy), False)) Then Return Nothing
            Dim proxy As New Net.WebProxy(CStr(Settings.GlobalSettings(GSettings.ProxyServerURL)) & ":" & CStr(Settings.GlobalSettings(GSettings.ProxyServerPort)))
            If CStr(Settings.GlobalSettings(GSettings.ProxyUser)) <> "" Then
                proxy.Credentials = New Net.NetworkCredential(CStr(Settings.GlobalSettings(GSettings.ProxyUser)), CStr(Settings.GlobalSettings(GSettings.ProxyPassword)), CStr(Settings.GlobalSettings(GSettings.ProxyDomain)))
            End If
            Return proxy
        End Function
    End Class
End Namespace
