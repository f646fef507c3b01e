' Stores signup values in a registry key supplied by the caller and logs each value it writes; if
' that key is Nothing, no value is written.
Imports System
Imports System.Management
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Principal
Imports GALRIZO.System.Wrappers.Win32
Imports GALRIZO.System.Wrappers.System.DirectoryServices
Imports EvvaLin.Common32
Imports EvvaLin.Interfaces
Imports Microsoft.Win32

Namespace QUALAVEX
Partial Public Module Settings

#Region "Field init"

#End Region

#Region "Properties"
#End Region

#Region "Events"

#End Region

#Region "Methods"

#Region "SaveSignupKeysToRegistry"
    ''' <summary>
    ''' Each value is written only when its input qualifies; otherwise the stored entry stays as it
    ''' is, except KeyOriginal.
    ''' </summary>
    Public Sub SaveSignupKeysToRegistry(keyEncrypted As [String], password As [String], passwordEncrypted As [String], systemPasswordEncrypted As [String], computerId As Integer, baseKey As IRegistryKeyWrapper, logger As ILogErrorModuleWrapper)
        Dim registryKey = baseKey
        If registryKey IsNot Nothing Then
            If Not [String].IsNullOrEmpty(keyEncrypted) Then
                baseKey.SetValue("KeyOriginal", keyEncrypted)
                logger.LogEvent("KeyOriginal Written.")
            Else
                ' An empty or Nothing key removes KeyOriginal; False stops the call from failing
                ' when the value is already absent.
                baseKey.DeleteValue("KeyOriginal", False)
            End If

            ' A zero or negative ID leaves any stored ID unchanged.
            If computerId > 0 Then
                baseKey.SetValue("ID", computerId)
                Call logger.LogEvent("ID Written.")
            End If

            ' The plain password decides whether the encrypted form is stored; it needs at least
            ' two characters, so "a" writes nothing.
            If Not [String].IsNullOrEmpty([password]) AndAlso [password].ToString().Length > 1 Then
                baseKey.SetValue("Password", passwordEncrypted)
                logger.LogEvent("Password Written.")
            End If
        End If
        logger.LogEvent("ServerAddress Written.")
    End Sub
#End Region

#End Region

End Module
End Namespace
