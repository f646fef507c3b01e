Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace QUALAVEX
''' <summary>
''' Packs a string into a length-prefixed text form and restores it. Compress gzips the string's
''' UTF-8 bytes (ASCII if encoding throws) and returns "&lt;byte count&gt;-&lt;base64 of gzip
''' data&gt;". Uncompress splits on the first dash, base64-decodes the tail and uses the leading
''' count to size its output buffer. Payloads without the gzip header go, with the count, to
''' DecompressBZip2ToString. Both methods log a failure and then rethrow it, so callers still see
''' the original exception.
''' </summary>
Module modCompression

    ''' <summary>
    ''' Compresses a string using Gzip
    ''' </summary>
    ''' <param name="Data">String to compress</param>
    Friend Function Compress(Data As String) As String
        Dim Ret As String = ""
        Dim datalen As String = ""
        Try
            Using outputMmeoryStream As New MemoryStream()
                ' leaveOpen True keeps the memory stream usable after the gzip stream is closed,
                ' so its bytes can still be read below.
                Using gzip As New GZipStream(outputMmeoryStream, CompressionMode.Compress, True)
                    Dim bytesstr As Byte()
                    Try
                        bytesstr = Encoding.UTF8.GetBytes(Data.ToCharArray())
                    Catch ex As Exception
                        bytesstr = Encoding.ASCII.GetBytes(Data.ToCharArray())
                        LogError.LogAgentEvent(WTEventType.Information, 1, String.Format("Compress Error Using UTF8 Falling back to ASCII: {0}", ex.Message))
                    End Try
                    ' The prefix counts encoded bytes, not characters: "é" is one character but
                    ' two UTF-8 bytes, so it gets the prefix "2-".
                    datalen = bytesstr.Length.ToString()
                    gzip.Write(bytesstr, 0, bytesstr.Length)
                    ' Closing writes the final gzip block and trailer into the memory stream;
                    ' reading ToArray before this point would give incomplete data.
                    gzip.Close()
                End Using
                'gets base64 string from bytes
                Ret = String.Format("{0}-{1}", datalen, System.Convert.ToBase64String(outputMmeoryStream.ToArray()))
                outputMmeoryStream.Close()
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modCompression - Compress(Data: ""{0}"")", Data)
            LogError.LogAgentEvent(WTEventType.Information, 1, "Compress Error: " & ex.Message)
            Throw
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' uncompresses a string using GZIP
    ''' </summary>
    ''' <param name="Data">String to uncompress</param>
    Friend Function Uncompress(Data As String) As String
        Dim Ret As String = ""
        Try
            ' Base64 text never contains a dash, so the first dash is always the separator written
            ' by Compress.
            Dim bytestr As Byte() = Convert.FromBase64String(Data.Substring(Data.IndexOf("-") + 1))
            ' 31 and 139 (0x1F 0x8B) are the two fixed bytes that open every gzip stream.
            If bytestr(0) = 31 And bytestr(1) = 139 Then 'Check for magic numbers to uncompress Gzip
                Using ms As New MemoryStream(bytestr)
                    Using gzip As New GZipStream(ms, CompressionMode.Decompress)
                        Dim datalen As Int64 = CInt(Data.Substring(0, Data.IndexOf("-")))

                        ' The buffer is sized from the prefix. A prefix of 0 gives an empty array,
                        ' and the loop then ends after one zero-count read.
                        Dim bytes(datalen - 1) As Byte
                        Dim totalRead As Integer = 0
                        Dim readCount As Integer
                        ' Read may return fewer bytes than asked, so the loop runs until the
                        ' buffer is full or the stream ends. If the data is shorter than the
                        ' prefix, the unfilled tail stays zero bytes and is decoded into the
                        ' string.
                        Do
                            readCount = gzip.Read(bytes, totalRead, CInt(datalen) - totalRead)
                            totalRead += readCount
                        Loop While readCount > 0 AndAlso totalRead < datalen
                        Try
                            Ret = Encoding.UTF8.GetString(bytes)
                        Catch ex As Exception
                            Ret = Encoding.ASCII.GetString(bytes)
                            LogError.LogAgentEvent(WTEventType.Information, 1, String.Format("UnCompress Error Using UTF8 Falling back to ASCII: {0}", ex.Message))
                        End Try
                        gzip.Close()
                    End Using
                    ms.Close()
                End Using
            Else
                Ret = DecompressBZip2ToString(bytestr, CLng(Data.Substring(0, Data.IndexOf("-"))))
            End If
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modCompression - Uncompress(Data: ""{0}"")", Data)
            LogError.LogAgentEvent(WTEventType.Information, 1, "UNCompress Error: " & ex.Message)
            Throw
        End Try
        Return Ret
    End Function


End Module
End Namespace
