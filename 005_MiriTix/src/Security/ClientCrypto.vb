Imports System.Security.Cryptography
Imports MiriTix.Security.Interfaces

Namespace Security
''' <summary>
''' The cipher of the remoting sinks: TripleDES with the MD5 of the key's ASCII bytes and the
''' agent's fixed IV, text as UTF-8 in and Base64 out. Both ends of a channel must set the same
''' key.
''' </summary>
Public Class ClientCrypto
    Implements IClientCrypto

    Private ReadOnly _algorithm As TripleDES = TripleDES.Create()

    Public Sub New()
        _algorithm.IV = New Byte() {240, 3, 45, 29, 0, 76, 173, 59}
    End Sub

    Public WriteOnly Property Key As String Implements IClientCrypto.Key
        Set(value As String)
            Using md5 As MD5 = MD5.Create()
                _algorithm.Key = md5.ComputeHash(Text.Encoding.ASCII.GetBytes(value))
            End Using
        End Set
    End Property

    Public Function Encrypt(data As String) As String Implements IClientCrypto.Encrypt
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(data)
        Return Convert.ToBase64String(_algorithm.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length))
    End Function

    Public Function Decrypt(data As String) As String Implements IClientCrypto.Decrypt
        Dim bytes As Byte() = Convert.FromBase64String(data)
        Return Text.Encoding.UTF8.GetString(_algorithm.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _algorithm.Dispose()
    End Sub
End Class
End Namespace
