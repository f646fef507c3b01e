Imports MeldeLix.Utilities

Namespace QUALAVEX.Classes.Security
    ''' <summary>
    ''' EvvaLinSecurity based crypto substitute for Janus.Cryptography.RemoteAgentSettingsCrypto
    ''' </summary>
    ''' <remarks>
    ''' This is essentially backwards crypto compatibility, previously on older windows
    ''' operating systems the templates were encrypted with EvvaLinSecurity.
    ''' 
    ''' The equivalent of the server password acted as the key.
    ''' 
    ''' Notably, this allows integration of Vista+ crypto (Janus) with pre-Vista crypto (EvvaLinSecurity)
    ''' when EvvaLinSecurity crypto calls must be made.
    ''' </remarks>
    Public Class LegacyRemoteAgentSettingsCryptor
        Implements QUALAVEX.Interfaces.Security.IRemoteAgentSettingsCryptor

        ''' <summary>
        ''' Encrypted with the crypto built in the constructor, not with the key passed in.
        ''' </summary>
        Private _computerPasswordEncrypted As String
        ''' <summary>
        ''' Decrypting this gives the key that ComputerPassword uses, so changing it changes how the
        ''' computer password decrypts.
        ''' </summary>
        Private _systemPasswordEncrypted As String
        ''' <summary>
        ''' Only stored and handed back by KeyEncrypted; no crypto call here uses it. Nothing
        ''' becomes an empty string.
        ''' </summary>
        Private _keyEncrypted As String

        Private crypto As EvvaLinSecurity

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="encryptedSystemPassword">The server password, encrypted with some key.</param>
        ''' <param name="encryptedComputerPassword">The computer password, encrypted with the server password (which serves as the key).</param>
        ''' <param name="key">The key.</param>
        Public Sub New(encryptedSystemPassword As String, encryptedComputerPassword As String, key As String)
            _computerPasswordEncrypted = encryptedComputerPassword
            _systemPasswordEncrypted = encryptedSystemPassword
            _keyEncrypted = If(key, String.Empty)

            ' One instance serves SystemPassword, Encrypt, Decrypt and TryDecrypt, so all four
            ' share the same fixed setup.
            crypto = New EvvaLinSecurity("30700")
        End Sub

        ''' <summary>
        ''' Decrypted computer password.
        ''' </summary>
        Public Property ComputerPassword() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.ComputerPassword
            Get
                ' Decrypts the system password on every read and uses the result as the key, so a
                ' wrong system password breaks this too.
                Return New EvvaLinSecurity(SystemPassword).Decrypt(_computerPasswordEncrypted)
            End Get
            Set(value As String)
                ' Uses the current SystemPassword as the key, so set SystemPassword first; setting
                ' it afterwards leaves this value under the old key.
                Dim computerPass As New EvvaLinSecurity(SystemPassword)
                _computerPasswordEncrypted = computerPass.Encrypt(value)
            End Set
        End Property

        ''' <summary>
        ''' Decrypted server password.
        ''' </summary>
        Public Property SystemPassword() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.SystemPassword
            Get
                ' Decrypts on every read; nothing is cached.
                Return crypto.Decrypt(_systemPasswordEncrypted)
            End Get
            Set(value As String)
                _systemPasswordEncrypted = crypto.Encrypt(value)
            End Set
        End Property

        ''' <summary>
        ''' Encrypted key, as passed to the constructor.
        ''' Conforms to the interface of Janus.Cryptography.RemoteAgentSettingsCrypto.
        ''' </summary>
        Public ReadOnly Property KeyEncrypted() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.KeyEncrypted
            Get
                Return _keyEncrypted
            End Get
        End Property

        ''' <summary>
        ''' Encrypted computer password.
        ''' </summary>
        Public ReadOnly Property ComputerPasswordEncrypted() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.ComputerPasswordEncrypted
            Get
                Return _computerPasswordEncrypted
            End Get
        End Property

        ''' <summary>
        ''' Encrypted system password.
        ''' </summary>
        Public ReadOnly Property SystemPasswordEncrypted() As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.SystemPasswordEncrypted
            Get
                Return _systemPasswordEncrypted
            End Get
        End Property

        ''' <summary>
        ''' Encrypts using the legacy crypto.
        ''' </summary>
        ''' <param name="value">Value to be encrypted.</param>
        ''' <returns>Encrypted value.</returns>
        Public Function Encrypt(value As String) As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.Encrypt
            Return crypto.Encrypt(value)
        End Function

        ''' <summary>
        ''' Decrypts using the legacy crypto.
        ''' </summary>
        ''' <param name="value">Value to be decrypted.</param>
        ''' <returns>Decrypted value.</returns>
        Public Function Decrypt(value As String) As String Implements Interfaces.Security.IRemoteAgentSettingsCryptor.Decrypt
            Return crypto.Decrypt(value)
        End Function

        ''' <summary>
        ''' Tries to decrypt, catching any errors.
        ''' </summary>
        ''' <param name="value">Value to be decrypted.</param>
        ''' <param name="result">Decrypted value.</param>
        ''' <returns>True if success, false otherwise.</returns>
        Public Function TryDecrypt(value As String, ByRef result As String) As Boolean Implements Interfaces.Security.IRemoteAgentSettingsCryptor.TryDecrypt
            ' On failure result keeps whatever the caller passed in, so callers must check the
            ' return value.
            Try
                result = crypto.Decrypt(value)
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' No operation.
        ''' </summary>
        Public Sub Dispose() Implements Interfaces.Security.IRemoteAgentSettingsCryptor.Dispose
            'No operation
        End Sub
    End Class
End Namespace
