Imports MeldeLix.Utilities

Namespace QUALAVEX.RemoteAgent.Service
    ''' <summary>
    ''' Gives the legacy cipher (EvvaLinSecurity) under the key.
    ''' </summary>
    Public Class ClientCryptoFactory
        Implements Interfaces.IClientCryptoFactory

        Public Function CreateClientCrypto(key As String) As Interfaces.IClientCrypto Implements Interfaces.IClientCryptoFactory.CreateClientCrypto
            Return New ClientCrypto(New EvvaLinSecurity(key))
        End Function

        Private Class ClientCrypto
            Implements Interfaces.IClientCrypto

            Private ReadOnly crypto As EvvaLinSecurity

            Public Sub New(crypto As EvvaLinSecurity)
                Me.crypto = crypto
            End Sub

            Public Function Encrypt(data As String) As String Implements Interfaces.IClientCrypto.Encrypt
                Return crypto.Encrypt(data)
            End Function

            Public Function Decrypt(data As String) As String Implements Interfaces.IClientCrypto.Decrypt
                Return crypto.Decrypt(data)
            End Function

            ''' <summary>
            ''' No operation: the cipher holds nothing to release.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class
End Namespace
