Namespace QUALAVEX.Interfaces.Security
    ''' <summary>
    ''' Encrypts and decrypts the agent's stored secrets and holds its two passwords.
    ''' </summary>
    Public Interface IRemoteAgentSettingsCryptor
        Property ComputerPassword As String
        Property SystemPassword As String
        ReadOnly Property KeyEncrypted As String
        ReadOnly Property ComputerPasswordEncrypted As String
        ReadOnly Property SystemPasswordEncrypted As String
        Function Encrypt(value As String) As String
        Function Decrypt(value As String) As String
        Function TryDecrypt(value As String, ByRef result As String) As Boolean
        Sub Dispose()
    End Interface
End Namespace
