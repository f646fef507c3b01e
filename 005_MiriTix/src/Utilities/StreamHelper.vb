Namespace Utilities
''' <summary>
''' Turns the remoting sinks' message bodies into text and back: Base64 chunks joined by a
''' separator, or plain ASCII.
''' </summary>
Public Class StreamHelper
    ''' <summary>
    ''' Reads the stream to its end, chunkSize bytes at a time, and joins the chunks' Base64 texts
    ''' with separator.
    ''' </summary>
    Public Shared Function GetBase64StringFromStream(stream As IO.Stream, chunkSize As Integer, separator As Char) As String
        Dim chunks As New List(Of String)
        Dim buffer(chunkSize - 1) As Byte
        Dim count = stream.Read(buffer, 0, chunkSize)
        While count > 0
            chunks.Add(Convert.ToBase64String(buffer, 0, count))
            count = stream.Read(buffer, 0, chunkSize)
        End While
        Return String.Join(separator, chunks)
    End Function

    Public Shared Function GetStreamFromBase64MultipleString(data As String, separator As Char) As IO.Stream
        Dim result As New IO.MemoryStream()
        For Each chunk In data.Split(New Char() {separator}, StringSplitOptions.RemoveEmptyEntries)
            Dim bytes = Convert.FromBase64String(chunk)
            result.Write(bytes, 0, bytes.Length)
        Next
        result.Position = 0
        Return result
    End Function

    ''' <summary>
    ''' Mono's TCP channel calls GetBuffer on the stream it sends, so the buffer is left visible.
    ''' </summary>
    Public Shared Function GetStreamFromASCIIString(data As String) As IO.Stream
        Dim bytes = Text.Encoding.ASCII.GetBytes(data)
        Return New IO.MemoryStream(bytes, 0, bytes.Length, False, True)
    End Function

    Public Shared Function GetASCIIStringFromStream(stream As IO.Stream, chunkSize As Integer) As String
        Dim result As New Text.StringBuilder()
        Dim buffer(chunkSize - 1) As Byte
        Dim count = stream.Read(buffer, 0, chunkSize)
        While count > 0
            result.Append(Text.Encoding.ASCII.GetString(buffer, 0, count))
            count = stream.Read(buffer, 0, chunkSize)
        End While
        Return result.ToString()
    End Function
End Class
End Namespace
