Namespace QUALAVEX
''' <summary>
''' Text helpers of the port probes: the data sent is made safe to show as markup, and the bytes
''' received are made readable.
''' </summary>
Public NotInheritable Class StringUtilities2
    ''' <summary>
    ''' Replaces the markup characters &amp;, &lt;, &gt;, " and ' by their XML entities, so "&lt;b&gt;"
    ''' becomes "&amp;lt;b&amp;gt;".
    ''' </summary>
    Public Shared Function SanitizeMarkup(ByVal text As String) As String
        Return System.Security.SecurityElement.Escape(text)
    End Function

    ''' <summary>
    ''' Writes each control character except tab, CR and LF as \x and two hex digits, so a NUL
    ''' becomes "\x00"; all other characters stay.
    ''' </summary>
    Public Shared Function EscapeUnprintable(ByVal text As String) As String
        Dim sb As New Text.StringBuilder(text.Length)
        For Each c As Char In text
            If Char.IsControl(c) AndAlso c <> vbTab AndAlso c <> vbCr AndAlso c <> vbLf Then
                sb.Append("\x")
                sb.Append(AscW(c).ToString("X2"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes each character outside printable ASCII (space to '~') as \u and four hex digits, so
    ''' a CR becomes "\u000D" and "é" becomes "\u00E9".
    ''' </summary>
    Public Shared Function EncodeUnicodeEscapes(ByVal text As String) As String
        Dim sb As New Text.StringBuilder(text.Length)
        For Each c As Char In text
            If c < " "c OrElse c > "~"c Then
                sb.Append("\u")
                sb.Append(AscW(c).ToString("X4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
End Class
End Namespace
