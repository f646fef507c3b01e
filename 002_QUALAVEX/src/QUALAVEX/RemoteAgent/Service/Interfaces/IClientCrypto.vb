' Declares disposable string-to-string Encrypt and Decrypt operations for client data.
Namespace QUALAVEX.RemoteAgent.Service.Interfaces
    Public Interface IClientCrypto
        Inherits IDisposable

        Function Encrypt(data As String) As String
        Function Decrypt(data As String) As String
    End Interface
End Namespace
