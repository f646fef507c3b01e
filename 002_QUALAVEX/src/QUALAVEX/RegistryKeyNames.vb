Namespace QUALAVEX
    ''' <summary>
    ''' The agent's registry key under HKEY_LOCAL_MACHINE, ending in a backslash:
    ''' SOFTWARE\MainRegkey\ and the service name without its first two characters.
    ''' </summary>
    Public NotInheritable Class RegistryHelpers
        Public Shared ReadOnly Property DisplayTitle As String
            Get
                Return "SOFTWARE\" & Settings.MainRegkey & "\" & LTServiceName.Substring(2) & "\"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The settings subkey and the file that keeps a copy of the key-value storage.
    ''' </summary>
    Public NotInheritable Class Defaults
        Public Const SettingsSubKey As String = "Settings"
        Public Const RegistrySafeIni As String = "RegistrySafe.ini"
    End Class

    ''' <summary>
    ''' Value names under the settings subkey.
    ''' </summary>
    Public NotInheritable Class ValueNames
        Public Const qthresh As String = "qthresh"
        Public Const id As String = "ID"
        Public Const encryptedPassword As String = "Password"
        Public Const encryptedServicepass As String = "ServicePassword"
        Public Const serverid As String = "ServerID"
        Public Const uninstall As String = "Uninstall"
        Public Const tempDir As String = "TempDir"
        Public Const inremovalprogress As String = "InRemovalProgress"
        Public Const enabled As String = "Enabled"
        Public Const Version As String = "Version"
        Public Const encryptedServerPassword As String = "ServerPassword"
        Public Const encryptedProxyNTLMPassword As String = "ProxyNTLMPassword"
        Public Const PasswordResetKey As String = "PasswordResetKey"
        Public Const Counters As String = "Counters"
    End Class
End Namespace
