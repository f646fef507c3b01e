Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace Utilities
''' <summary>
''' Text helpers for the stored and sent forms: gzip packed as base64 text, MySQL string literals and
''' the encoding that keeps a value whole inside "|", ",", "=" and line separated records.
''' </summary>
Public Class StringUtilities

    ''' <summary>
    ''' Characters EvvaLinStringEncode writes as "%" and two hex digits: the escape character itself,
    ''' the record separators and the line breaks. Everything else is kept as it is.
    ''' </summary>
    Private Const EncodedCharacters As String = "%|,=;&" & vbCr & vbLf & vbTab

    ''' <summary>
    ''' UTF-8 text, gzipped and written as base64, so the result is plain ASCII and fits a text column
    ''' or an XML node. GunzipString reverses it.
    ''' </summary>
    Public Shared Function GzipString(ByVal text As String) As String
        Dim raw() As Byte = Encoding.UTF8.GetBytes(If(text, ""))
        Using packed As New MemoryStream()
            Using zipper As New GZipStream(packed, CompressionMode.Compress, True)
                zipper.Write(raw, 0, raw.Length)
            End Using
            Return Convert.ToBase64String(packed.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Throws when the text is not base64 of gzip data; PackedScript.RevertScriptEncodedColumn relies
    ''' on that to tell encrypted columns from packed ones.
    ''' </summary>
    Public Shared Function GunzipString(ByVal packedText As String) As String
        Dim packed() As Byte = Convert.FromBase64String(packedText)
        Using source As New MemoryStream(packed)
            Using unzipper As New GZipStream(source, CompressionMode.Decompress)
                Using unpacked As New MemoryStream()
                    unzipper.CopyTo(unpacked)
                    Return Encoding.UTF8.GetString(unpacked.ToArray())
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted MySQL string literal: backslash, both quotes, NUL, CR, LF and
    ''' Ctrl-Z get a backslash escape, so the literal reads back as the original text.
    ''' </summary>
    Public Shared Function EscapeStringForSql(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""

        Dim sb As New StringBuilder(text.Length + 8)
        For Each c As Char In text
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                Case ChrW(0)
                    sb.Append("\0")
                Case ChrW(13)
                    sb.Append("\r")
                Case ChrW(10)
                    sb.Append("\n")
                Case ChrW(26)
                    sb.Append("\Z")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes each character of EncodedCharacters as "%" and two uppercase hex digits, for example
    ''' "a|b" becomes "a%7Cb". Nothing is written as "". EvvaLinStringDecode gives back the original
    ''' text exactly.
    ''' </summary>
    Public Shared Function EvvaLinStringEncode(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""

        Dim sb As New StringBuilder(text.Length + 8)
        For Each c As Char In text
            If EncodedCharacters.IndexOf(c) > -1 Then
                sb.Append("%"c)
                sb.Append(AscW(c).ToString("X2"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Turns every "%" followed by two hex digits back into its character. A "%" without two hex
    ''' digits after it is kept as it is.
    ''' </summary>
    Public Shared Function EvvaLinStringDecode(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""

        Dim sb As New StringBuilder(text.Length)
        Dim i As Integer = 0
        While i < text.Length
            Dim code As Integer
            If text(i) = "%"c AndAlso i + 2 < text.Length AndAlso
               Integer.TryParse(text.Substring(i + 1, 2), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, code) Then
                sb.Append(ChrW(code))
                i += 3
            Else
                sb.Append(text(i))
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The text without its control characters (line breaks, tabs, NUL ...), so "a" CR LF "b"
    ''' becomes "ab"; Nothing gives "".
    ''' </summary>
    Public Shared Function RemoveSpecialCharactersFromString(ByVal text As String) As String
        If text Is Nothing Then Return ""
        Return New String(text.Where(Function(c) Not Char.IsControl(c)).ToArray())
    End Function

End Class
End Namespace
