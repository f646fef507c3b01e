Namespace Security.Interfaces
''' <summary>
''' Implementations hold resources released through Dispose, so callers must dispose them.
''' </summary>
Public Interface IClientCrypto
    Inherits IDisposable

    ''' <summary>
    ''' Write-only: callers can set the key but never read it back.
    ''' </summary>
    WriteOnly Property Key As String
    Function Encrypt(data As String) As String
    Function Decrypt(data As String) As String
End Interface
End Namespace
