Namespace QUALAVEX.Interfaces.Security
    ''' <summary>
    ''' Chooses the cryptor for the agent's stored secrets and formats passwords for it.
    ''' </summary>
    Public Interface IRemoteAgentSettingsCryptorFactory
        Function CreateRemoteAgentSettingsCryptor(encryptedSystemPassword As String, encryptedComputerPassword As String, key As String) As IRemoteAgentSettingsCryptor
        Function FormatServerPasswordForCryptoUse(serverPassword As String) As String
        Function FormatComputerPasswordForCryptoUse(computerPassword As String, serverPassword As String) As String
        Function IsValueInJanusFormat(value As String) As Boolean
    End Interface
End Namespace
