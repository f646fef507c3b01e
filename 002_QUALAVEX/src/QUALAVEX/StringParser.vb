Namespace QUALAVEX
''' <summary>
''' Text helpers for XML the agent reads from outside.
''' </summary>
Public NotInheritable Class StringParser
    ''' <summary>
    ''' Drops the characters XML 1.0 does not allow, such as a NUL or \x01 in an event's data, so
    ''' the text loads as XML; surrogate pairs stay.
    ''' </summary>
    Public Shared Function SanitizeXmlString(ByVal text As String) As String
        Dim sb As New Text.StringBuilder(text.Length)
        For i As Integer = 0 To text.Length - 1
            If Xml.XmlConvert.IsXmlChar(text(i)) Then
                sb.Append(text(i))
            ElseIf i + 1 < text.Length AndAlso Xml.XmlConvert.IsXmlSurrogatePair(text(i + 1), text(i)) Then
                sb.Append(text(i)).Append(text(i + 1))
                i += 1
            End If
        Next
        Return sb.ToString()
    End Function
End Class
End Namespace
