Imports LTServiceHelpers
Namespace QUALAVEX
Module modElevate

    Sub ElevateCommand(ByVal Params() As String, ByVal ExpectedParameterCount As Integer, ByRef ImpersonationContext As System.Security.Principal.WindowsImpersonationContext)
       
        ' Runs only when both extra slots exist: with ExpectedParameterCount 3, Params needs at
        ' least 5 items, the account at index 3 and the password at index 4.
        If Params.Length >= ExpectedParameterCount + 2 Then
            Try
                LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.SignificantActivity, "Elevate Command Session to " & Command())
                Dim Password As String = System.Web.HttpUtility.UrlDecode(Params(ExpectedParameterCount + 1))
                Dim Security As New EvvaLinSecurity("<encryption-passphrase>")
                Password = Security.Decrypt(Password)
                Dim sParts As String() = System.Web.HttpUtility.UrlDecode(Params(ExpectedParameterCount)).Split("\"c)
                Dim tmpErrorMessage As String
                ' "CORP\alice" gives domain CORP and user alice; any other shape, including two
                ' backslashes, is used whole against the local machine.
                If sParts.Length = 2 Then
                    tmpErrorMessage = Nothing
                    NetLogon.ImpersonateValidUser(sParts(1), sParts(0), Password, ImpersonationContext, tmpErrorMessage)
                Else
                    tmpErrorMessage = Nothing
                    NetLogon.ImpersonateValidUser(System.Web.HttpUtility.UrlDecode(Params(ExpectedParameterCount)), ".", Password, ImpersonationContext, tmpErrorMessage)
                End If
                Password = Nothing
            Catch ex As Exception
                traceSvc.WriteTraceException(ex, "General error in modElevate - ElevateCommand(Params: ""{0}""; ExpectedParameterCount: {1})", ArgumentReader.JoinArray(Params, False, ", "), ExpectedParameterCount)
                LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Elevate Session error " & Command())
            End Try
        End If
    End Sub

    Function Elevate(ByVal UserName As String, ByVal Password As String, ByRef ImpersonationContext As System.Security.Principal.WindowsImpersonationContext, Optional ByRef errorMessage As String = Nothing) As Boolean
        Elevate = False

        Dim EleVatedSuccess As Boolean = False
        Dim EleVatedDomain As String = "."
        ' A blank or whitespace-only user name or password skips the attempt, so the function
        ' returns False.
        If UserName.Trim() <> "" AndAlso Password.Trim() <> "" Then
            Try
                LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.SignificantActivity, "Elevate Session to " & Command())

                Dim sParts() As String = UserName.Split("\"c)
                If sParts.Length = 2 Then
                    EleVatedDomain = sParts(0)
                    UserName = sParts(1)
                End If
                EleVatedSuccess = NetLogon.ImpersonateValidUser(UserName, EleVatedDomain, Password, ImpersonationContext, errorMessage)
                If Not EleVatedSuccess Then
                    ' A failed logon also clears the shared CachingImpersonate flag.
                    CachingImpersonate = False
                End If
            Catch ex As Exception
                ' On an exception, the context is passed to NetLogon.UndoImpersonation before
                ' failure is reported.
                NetLogon.UndoImpersonation(ImpersonationContext)
                EleVatedSuccess = False
                traceSvc.WriteTraceException(ex, "General error in modElevate - Elevate(UserName: {0}\{1})", EleVatedDomain, UserName)
                LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Elevate Session error " & Command())
            End Try
            Elevate = EleVatedSuccess
        End If

    End Function

End Module
End Namespace
