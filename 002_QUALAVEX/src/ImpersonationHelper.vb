Imports System.Security.Principal
Imports System.Web
Imports EvvaLin.Interfaces

Friend Module ImpersonationHelper
    ''' <summary>
    ''' Takes the user from cArgs(i) and a URL-encoded encrypted password from cArgs(i + 1),
    ''' decrypts the password, impersonates, and returns the context through pic. With length 3 it
    ''' proceeds for i = 1 and exits silently for i = 2.
    ''' </summary>
    Public Sub ImpersonateFromCommand(cArgs() As String, i As Integer, ByRef pic As WindowsImpersonationContext)
        If cArgs.Length < (i + 2) Then
            Exit Sub
        End If
        Try
            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.SignificantActivity, "Got impersonation command: " & Command())
            Dim proxypass As String = HttpUtility.UrlDecode(cArgs(i + 1))

            proxypass = (New MeldeLix.Utilities.EvvaLinSecurity(StringTable.fmf(37420))).Decrypt(proxypass)
            ' Exactly one backslash gives domain then user; with none or several, the whole
            ' decoded argument is used as the user, with the table's default domain string.
            Dim userdomain() As String = HttpUtility.UrlDecode(cArgs(i)).Split("\")
            If userdomain.Length = 2 Then
                QUALAVEX.NetLogon.ImpersonateValidUser(userdomain(1), userdomain(0), proxypass, pic)
            Else
                QUALAVEX.NetLogon.ImpersonateValidUser(HttpUtility.UrlDecode(cArgs(i)), StringTable.fmf(34036), proxypass, pic)
            End If
            proxypass = Nothing
        Catch ex2 As Exception
            ' Failures are logged, not rethrown; pic keeps whatever the failed call left in it.
            Diagnostics2.Tracer.WriteTraceException(ex2, "Unable to get proxy information from command line for argument", New Object() {ArgumentReader.JoinArray(cArgs, False, StringTable.fmf(46683)), i})
            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Unable to get proxy information from command line: " & Command())
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when ImpersonateValidUser succeeds; a blank or whitespace user or password
    ''' skips everything and returns False. user is ByVal, so splitting it does not change the
    ''' caller's value.
    ''' </summary>
    Public Function TryImpersonateUser(user As String, pass As String, ByRef pic As WindowsImpersonationContext, Optional ByRef impersonatingUserToken As String = Nothing) As Boolean
        Dim success As Boolean = False
        Dim ProxyUsername As String = StringTable.fmf(34036)
        If (user.Trim <> "") AndAlso (pass.Trim <> "") Then
            Try
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.SignificantActivity, "Got impersonation command: " & Command())

                Dim userdomain() As String = user.Split("\")
                If userdomain.Length = 2 Then
                    ProxyUsername = userdomain(0)
                    user = userdomain(1)
                End If
                success = QUALAVEX.NetLogon.ImpersonateValidUser(user, ProxyUsername, pass, pic, impersonatingUserToken)

                If Not success Then
                    ' This only clears the flag on failure; it is never set to True here.
                    UpdateShareCache.IsImpersonated = False
                End If

            Catch ex2 As Exception
                ' Undoes any impersonation begun before the exception, so a thrown error does not
                ' leave the thread impersonating.
                QUALAVEX.NetLogon.UndoImpersonation(pic)
                success = False
                Diagnostics2.Tracer.WriteTraceException(ex2, "Unable to impersonate user", New Object() {ProxyUsername, user})
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Unable to get proxy information from command line: " & Command())
            End Try
        End If
        Return success
    End Function


End Module
