' Pings a host up to a set number of times, stopping at the first successful reply, and returns
' its round-trip time in milliseconds or -1 on failure.
Imports System.Net.NetworkInformation

Namespace QUALAVEX
    Module modPing

        ''' <summary>
        ''' Tries counts every send, and because the loop test runs after the send, a zero or
        ''' negative value still pings once. ErrorLevel is set to 0 whenever the loop finishes, even
        ''' if every ping failed.
        ''' </summary>
        Public Function PingHost(ByVal IP As System.Net.IPAddress, Optional ByVal Tries As Integer = 10, Optional ByRef ErrorLevel As Integer = 0) As Integer
            Dim i As Integer
            Dim lRet As Integer = -1

            ' initialize the ping function
            ' ping the desired host
            If IP Is Nothing Then
                Return lRet
            End If

            Try
                Const timeout As Integer = 8000
                Dim reply As System.Net.NetworkInformation.PingReply

                Do
                    ' A new Ping is created and disposed on each try, and each Send waits up to
                    ' the 8000 ms timeout.
                    Using pingSender As New System.Net.NetworkInformation.Ping()
                        reply = pingSender.Send(IP, timeout)
                        i = i + 1
                    End Using
                Loop While reply.Status <> IPStatus.Success AndAlso i < Tries

                ' if we were successful in our ping, set the pingtime, otherwise set it as failure
                If reply.Status = IPStatus.Success Then lRet = Convert.ToInt32(reply.RoundtripTime)

                ErrorLevel = 0

            Catch e As Exception
                ' Any exception is traced and logged, and the function returns -1 with ErrorLevel
                ' unchanged.
                traceSvc.WriteTraceException(e, "General error in modPing - PingHost(IP: {0}, Tries: {1})", IP, Tries)
                Call LogEvent("PingHost Exception " & e.Message, False, False)
                lRet = -1
            End Try

            PingHost = lRet

        End Function


    End Module
End Namespace
