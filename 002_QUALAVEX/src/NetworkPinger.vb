''' <summary>
''' Pings an address up to a given number of times, each attempt with a fresh Ping, and returns the
''' first successful round-trip time in milliseconds, or -1.
''' </summary>
Friend Module NetworkPinger
    Public Function PingHostWithRetries(ByVal address As System.Net.IPAddress, Optional ByVal maxAttempts As Integer = 10, Optional ByRef status As Integer = 0) As Integer
        ' -1 is returned for a null address, when every attempt fails, or when an exception
        ' occurs.
        Dim result As Integer = -1
        If address Is Nothing Then
            Return result
        End If
        Try
            Dim attempts As Integer
            Dim reply As System.Net.NetworkInformation.PingReply
            ' The loop runs at least once, so a maxAttempts of zero or less still sends one ping.
            ' With maxAttempts 3, two timeouts and then a success stop after the third send.
            Do
                Using pinger As New System.Net.NetworkInformation.Ping()
                    ' Each attempt waits up to 8000 ms for a reply.
                    reply = pinger.Send(address, 8000)
                    attempts += 1
                End Using
            Loop While reply.Status <> System.Net.NetworkInformation.IPStatus.Success AndAlso attempts < maxAttempts
            If reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                result = System.Convert.ToInt32(reply.RoundtripTime)
            End If
            ' status becomes 0 whenever no exception occurs, even if no reply succeeded. After an
            ' exception it keeps the caller's value.
            status = 0
        Catch exception1 As System.Exception
            Dim ex As System.Exception = exception1
            Diagnostics2.Tracer.WriteTraceException(ex, "BwU9J8FULKD7JmZ7aG", New System.Object() {address, maxAttempts})
            AgentMaintenance.WriteLog("IP scan hostname: " & ex.Message, False, False)
            result = -1
        End Try
        Return result
    End Function
End Module
