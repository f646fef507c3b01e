Imports System
Imports System.Security.Cryptography
Imports System.Text

Namespace SelmeTo
    ''' <summary>
    ''' Wraps TripleDES in its default mode with a key derived from the constructor string. The
    ''' string overloads use ASCII text and Base64, and the byte overloads work on a slice of an
    ''' array.
    ''' </summary>
    Friend Class cSecurity

        ''' <summary>
        ''' This is an eight-byte initialization vector, the same size as a TripleDES block; every
        ''' call sets this same array, so encrypt and decrypt only pair up while it stays unchanged.
        ''' </summary>
        Private lbtVector() As Byte = {&HF0, &H3, &H2D, &H1D, &H0, &H4C, &HAD, &H3B}
        ''' <summary>
        ''' The passphrase is kept as given, and each call hashes it again rather than caching the
        ''' key.
        ''' </summary>
        Private lscryptoKey As String


        Public Sub New(ByVal key As String)
            lscryptoKey = key
        End Sub

        ''' <summary>
        ''' Reverses the string PSEncrypt: the Base64 text is decoded to ciphertext, decrypted with
        ''' the same derived key and IV, and read back as ASCII. Malformed Base64 raises
        ''' FormatException, and a wrong key or corrupt data usually fails with a
        ''' CryptographicException on padding.
        ''' </summary>
        Public Function PSDecrypt(ByVal sQueryString As String) As String

            Dim lbtBuffer() As Byte
            Dim md5cspProvider As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim tdescspProvider As New System.Security.Cryptography.TripleDESCryptoServiceProvider

            Try
                lbtBuffer = Convert.FromBase64String(sQueryString)
                ' The MD5 digest of the ASCII passphrase is 16 bytes, which TripleDES accepts as a
                ' key. Non-ASCII passphrase characters become '?' before hashing, so passphrases
                ' differing only in those characters give the same key.
                tdescspProvider.Key = md5cspProvider.ComputeHash(System.Text.Encoding.ASCII.GetBytes(lscryptoKey))
                tdescspProvider.IV = lbtVector

                Return System.Text.Encoding.ASCII.GetString(tdescspProvider.CreateDecryptor().TransformFinalBlock(lbtBuffer, 0, lbtBuffer.Length))
            Catch ex As Exception
                Throw ex
            Finally
                ' Clear runs in Finally, so both providers are released whether decryption
                ' succeeds or throws.
                tdescspProvider.Clear()
                md5cspProvider.Clear()
                tdescspProvider = Nothing
                md5cspProvider = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Input is ASCII-encoded first, so characters outside 0-127 become '?' and do not survive
        ''' a round trip. Padding fills the last 8-byte block; for example, 5 input bytes become one
        ''' 8-byte block, which is 12 Base64 characters.
        ''' </summary>
        Public Function PSEncrypt(ByVal sInputVal As String) As String

            Dim lbtBuffer() As Byte
            Dim tdescspProvider As New System.Security.Cryptography.TripleDESCryptoServiceProvider
            Dim md5cspProvider As New System.Security.Cryptography.MD5CryptoServiceProvider
            Try
                lbtBuffer = System.Text.Encoding.ASCII.GetBytes(sInputVal)
                tdescspProvider.Key = md5cspProvider.ComputeHash(System.Text.Encoding.ASCII.GetBytes(lscryptoKey))
                tdescspProvider.IV = lbtVector

                sInputVal = Convert.ToBase64String(tdescspProvider.CreateEncryptor().TransformFinalBlock(lbtBuffer, 0, lbtBuffer.Length))
                Return sInputVal
            Catch ex As CryptographicException
                Throw ex
            Catch ex As FormatException
                Throw ex
            Catch ex As Exception
                Throw ex
            Finally
                tdescspProvider.Clear()
                md5cspProvider.Clear()
                tdescspProvider = Nothing
                md5cspProvider = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Byte counterpart of PSDecrypt: it decrypts Length bytes starting at Offset. That count
        ''' must be a whole number of 8-byte blocks, and the result has the padding stripped.
        ''' </summary>
        Public Function PSDecrypt(ByVal buffer() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As Byte()

            Dim tdescspProvider As New System.Security.Cryptography.TripleDESCryptoServiceProvider
            Dim md5cspProvider As New System.Security.Cryptography.MD5CryptoServiceProvider

            Try
                tdescspProvider.Key = md5cspProvider.ComputeHash(System.Text.Encoding.ASCII.GetBytes(lscryptoKey))
                tdescspProvider.IV = lbtVector

                Return tdescspProvider.CreateDecryptor().TransformFinalBlock(buffer, Offset, Length)

            Catch ex As Exception
                Throw ex
            Finally
                tdescspProvider.Clear()
                md5cspProvider.Clear()
                tdescspProvider = Nothing
                md5cspProvider = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Encrypts Length bytes from Offset; padding adds 1 to 8 bytes, so 16 bytes in give 24
        ''' out.
        ''' </summary>
        Public Function PSEncrypt(ByVal lbtBuffer() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As Byte()

            Dim tdescspProvider As New System.Security.Cryptography.TripleDESCryptoServiceProvider
            Dim md5cspProvider As New System.Security.Cryptography.MD5CryptoServiceProvider

            Try

                tdescspProvider.Key = md5cspProvider.ComputeHash(System.Text.Encoding.ASCII.GetBytes(lscryptoKey))
                tdescspProvider.IV = lbtVector

                Return tdescspProvider.CreateEncryptor().TransformFinalBlock(lbtBuffer, Offset, Length)
            Catch ex As CryptographicException
                Throw ex
            Catch ex As FormatException
                Throw ex
            Catch ex As Exception
                Throw ex
            Finally
                tdescspProvider.Clear()
                md5cspProvider.Clear()
                tdescspProvider = Nothing
                md5cspProvider = Nothing
            End Try

        End Function

    End Class
End Namespace
