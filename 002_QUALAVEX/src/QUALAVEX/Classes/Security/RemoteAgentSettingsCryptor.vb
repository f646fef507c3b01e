Namespace QUALAVEX.Classes.Security
    ''' <summary>
    ''' Janus.Cryptography.RemoteAgentSettingsCrypto based implementation.
    ''' </summary>
    Public Class RemoteAgentSettingsCryptor
        Implements QUALAVEX.Interfaces.Security.IRemoteAgentSettingsCryptor

        ''' <summary>
        ''' Every member delegates here; after Dispose it is Nothing and any call other than
        ''' TryDecrypt throws NullReferenceException.
        ''' </summary>
        Private crypto As Janus.Cryptography.RemoteAgentSettingsCrypto

        Private isDisposed As Boolean

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="encryptedSystemPassword">The server password, encrypted with some key.</param>
        ''' <param name="encryptedComputerPassword">The computer password, encrypted with the server password (which serves as the key).</param>
        ''' <param name="key">The key.</param>
        Public Sub New(encryptedSystemPassword As String, encryptedComputerPassword As String, key As String)
            ' All three values go to the wrapped crypto unchanged; this class does no checks of
            ' its own.
            crypto = New Janus.Cryptography.RemoteAgentSettingsCrypto(encryptedSystemPassword, encryptedComputerPassword, key)
        End Sub

        ''' <summary>
        ''' Decrypted computer password.
        ''' </summary>
        Public Property ComputerPassword() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.ComputerPassword
            Get
                Return crypto.ComputerPassword
            End Get
            Set(value As String)
                ' The wrapped crypto decides which key encrypts the value, so call order rules
                ' come from it, not from this class.
                crypto.ComputerPassword = value
            End Set
        End Property

        ''' <summary>
        ''' Decrypted server password.
        ''' </summary>
        Public Property SystemPassword() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.SystemPassword
            Get
                Return crypto.SystemPassword
            End Get
            Set(value As String)
                crypto.SystemPassword = value
            End Set
        End Property

        ''' <summary>
        ''' Encrypted key.
        ''' </summary>
        Public ReadOnly Property KeyEncrypted() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.KeyEncrypted
            Get
                Return crypto.KeyEncrypted
            End Get
        End Property

        ''' <summary>
        ''' Encrypted computer password.
        ''' </summary>
        Public ReadOnly Property ComputerPasswordEncrypted() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.ComputerPasswordEncrypted
            Get
                Return crypto.ComputerPasswordEncrypted
            End Get
        End Property

        ''' <summary>
        ''' Encrypted system password.
        ''' </summary>
        Public ReadOnly Property SystemPasswordEncrypted() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.SystemPasswordEncrypted
            Get
                Return crypto.SystemPasswordEncrypted
            End Get
        End Property

        ''' <summary>
        ''' Encrypts using key as SystemPassword.
        ''' </summary>
        Public Function Encrypt(value As String) As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.Encrypt
            Return crypto.Encrypt(value)
        End Function

        ''' <summary>
        ''' Decrypts using key as SystemPassword.
        ''' </summary>
        Public Function Decrypt(value As String) As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.Decrypt
            Return crypto.Decrypt(value)
        End Function

        ''' <summary>
        ''' Tries to decrypt by calling Decrypt(), catching any errors.
        ''' </summary>
        Public Function TryDecrypt(value As String, ByRef result As String) As Boolean Implements Interfaces.Security.IRemoteAgentSettingsCryptor.TryDecrypt
            Try
                ' Any exception counts as failure, including the NullReferenceException thrown
                ' after Dispose, so a disposed instance just returns False.
                result = crypto.Decrypt(value)
            Catch ex As Exception
                ' result is not assigned on this path; it keeps the caller's value.
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Disposes crypto.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Calling Dispose again does nothing because the wrapped crypto is disposed only once.
            If Not isDisposed Then
                If disposing Then
                    If crypto IsNot Nothing Then
                        crypto.Dispose()
                        crypto = Nothing
                    End If
                End If
            End If

            ' Set even when disposing is False, so a later Dispose(True) will not release the
            ' wrapped crypto.
            isDisposed = True
        End Sub

        ''' <summary>
        ''' Disposes crypto.
        ''' </summary>
        Public Sub Dispose() Implements Interfaces.Security.IRemoteAgentSettingsCryptor.Dispose
            Dispose(True)
        End Sub
    End Class
End Namespace
