Imports System.Security.Principal

Namespace QUALAVEX
    ''' <summary>
    ''' Logs on as another Windows account and impersonates it on the calling thread.
    ''' </summary>
    Public NotInheritable Class NetLogon
        Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal userName As String, ByVal domain As String, ByVal password As String,
                                                                    ByVal logonType As Integer, ByVal logonProvider As Integer, ByRef token As IntPtr) As Boolean

        ''' <summary>
        ''' An interactive logon (type 2) with the default provider; on success the thread
        ''' impersonates the account through context until UndoImpersonation. False, with the reason
        ''' in errorMessage, when the logon fails.
        ''' </summary>
        Public Shared Function ImpersonateValidUser(ByVal userName As String, ByVal domain As String, ByVal password As String,
                                                    ByRef context As WindowsImpersonationContext, Optional ByRef errorMessage As String = Nothing) As Boolean
            Dim token As IntPtr
            If Not LogonUser(userName, domain, password, 2, 0, token) Then
                errorMessage = New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error()).Message
                Return False
            End If
            Try
                context = WindowsIdentity.Impersonate(token)
                Return True
            Finally
                LibWrap.CloseHandle(token)
            End Try
        End Function

        Public Shared Sub UndoImpersonation(ByVal context As WindowsImpersonationContext)
            If context IsNot Nothing Then context.Undo()
        End Sub
    End Class
End Namespace
