Namespace QUALAVEX.RemoteAgent.Service.Interfaces
    ''' <summary>
    ''' Makes the crypto that the agent template's tray menus are saved with, under the key given.
    ''' </summary>
    Public Interface IClientCryptoFactory
        Function CreateClientCrypto(key As String) As IClientCrypto
    End Interface
End Namespace
