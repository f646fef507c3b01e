Imports System.Security.Cryptography

Namespace Utilities
''' <summary>
''' Wraps TripleDES with a key derived from the CryptoKey string and a fixed IV. The string
''' overloads add Base64 and UTF-8 handling around the byte overloads.
''' </summary>
Public Class EvvaLinSecurity
    ''' <summary>
    ''' Eight bytes matches the TripleDES block size. All four methods use it, so equal key and
    ''' input always give equal output.
    ''' </summary>
    Private m_iv As Byte() = New Byte() {240, 3, 45, 29, 0, 76, 173, 59}
    ''' <summary>
    ''' Read on every call, so changing it affects all later calls.
    ''' </summary>
    Public CryptoKey As String
    Public Sub New(ByVal key As String)
        CryptoKey = key
    End Sub
    ''' <summary>
    ''' Nothing throws, and an empty string is returned unchanged. Otherwise Base64 input is
    ''' decrypted and read as UTF-8.
    ''' </summary>
    Public Function Decrypt(ByVal inputString As String) As String
        If inputString Is Nothing Then
            Throw New ArgumentNullException("sInputString")
        End If
        If String.IsNullOrEmpty(inputString) Then
            Return inputString
        End If
        Dim inputBuffer As Byte() = Convert.FromBase64String(inputString)
        Using pdb As TripleDES = TripleDES.Create
            Dim hashedCryptoKey As New EvvaLinHash
            hashedCryptoKey.ComputeHash(System.Text.Encoding.ASCII.GetBytes(CryptoKey))
            ' The 16-byte digest of the key's ASCII bytes becomes a two-key TripleDES key.
            pdb.Key = hashedCryptoKey.GetDigestBytes()
            pdb.IV = m_iv
            Try
                Return System.Text.Encoding.UTF8.GetString(pdb.CreateDecryptor().TransformFinalBlock(inputBuffer, 0, inputBuffer.Length))
            Catch ex As Exception
                ' If the first attempt throws, the same bytes are decrypted again and read as
                ' ASCII.
                Return System.Text.Encoding.ASCII.GetString(pdb.CreateDecryptor().TransformFinalBlock(inputBuffer, 0, inputBuffer.Length))
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Encrypts the UTF-8 bytes of the string and returns Base64, using the same key and IV as
    ''' Decrypt.
    ''' </summary>
    Public Function Encrypt(ByVal inputString As String) As String
        Dim returnString As String
        Dim utfStringBytes As Byte()
        Try
            utfStringBytes = System.Text.Encoding.UTF8.GetBytes(inputString)
        Catch ex As Exception
            utfStringBytes = System.Text.Encoding.ASCII.GetBytes(inputString)
        End Try
        Using pdb As TripleDES = TripleDES.Create
            Dim hashedCryptoKey As New EvvaLinHash
            hashedCryptoKey.ComputeHash(System.Text.Encoding.ASCII.GetBytes(CryptoKey))
            pdb.Key = hashedCryptoKey.GetDigestBytes()
            pdb.IV = m_iv
            returnString = Convert.ToBase64String(pdb.CreateEncryptor().TransformFinalBlock(utfStringBytes, 0, utfStringBytes.Length))
        End Using
        Return returnString
    End Function
    ''' <summary>
    ''' Decrypts length bytes starting at offset, with no Base64 step.
    ''' </summary>
    Public Function Decrypt(ByVal buffer As Byte(), ByVal offset As Integer, ByVal length As Integer) As Byte()
        Using pdb As TripleDES = TripleDES.Create
            Dim hashedCryptoKey As New EvvaLinHash
            hashedCryptoKey.ComputeHash(System.Text.Encoding.ASCII.GetBytes(CryptoKey))
            pdb.Key = hashedCryptoKey.GetDigestBytes()
            pdb.IV = m_iv
            Return pdb.CreateDecryptor().TransformFinalBlock(buffer, offset, length)
        End Using
    End Function

    ''' <summary>
    ''' Encrypts length bytes starting at offset, and returns raw ciphertext rather than Base64.
    ''' </summary>
    Public Function Encrypt(ByVal buffer As Byte(), ByVal offset As Integer, ByVal length As Integer) As Byte()
        Using pdb As TripleDES = TripleDES.Create
            Dim hashedCryptoKey As New EvvaLinHash
            hashedCryptoKey.ComputeHash(System.Text.Encoding.ASCII.GetBytes(CryptoKey))
            pdb.Key = hashedCryptoKey.GetDigestBytes()
            pdb.IV = m_iv
            Return pdb.CreateEncryptor().TransformFinalBlock(buffer, offset, length)
        End Using
    End Function
End Class
End Namespace
