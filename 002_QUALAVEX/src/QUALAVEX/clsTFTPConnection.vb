' Carries out one TFTP-style file transfer over UDP, either sending a local file in 512-byte data
' blocks or writing received blocks into a new file. The constructor binds a socket and stores the
' peer, file name and direction, and RunConnection then runs the whole transfer synchronously.
' Both directions work in lockstep, sending one packet and waiting for the matching reply, and the
' receive timeout doubles after each empty or failed receive. When the transfer ends or fails, the
' socket is closed and the peer's address is removed from clsTFTPServer.TFTPconnections.
Namespace QUALAVEX
Public Class clsTFTPConnection
    Dim Sock As clsUDPClient
    Dim Destination As Net.IPEndPoint
    Dim Filename As String
    Dim PFormat As Integer
    Dim PSend As Boolean
    Dim CurrentPacket As Integer = 1
    ''' <summary>
    ''' Receive timeout in milliseconds, starting at 1 and doubled on each empty or failed receive;
    ''' it is never reset, so after five timeouts it is 32 ms for the rest of the transfer.
    ''' </summary>
    Dim NoDataCount As Integer = 1
    ''' <summary>
    ''' Port actually bound, or -1 until the constructor has finished.
    ''' </summary>
    Public SourcePort As Integer = -1
    Public Sub New(SrcPort As Integer, Dest As Net.IPEndPoint, FileName As String, Format As Integer, Send As Boolean)
        Dim retry As Boolean = False
        Dim attempts As Integer = 20
        ' At most 20 tries; each exception while binding moves to the next port, so if 69 is
        ' taken, 70 is tried next.
        Do
            Try
                LogService.LogIfEnabled(0, 3, "Binding to: " & SrcPort)
                Sock = New clsUDPClient(SrcPort)
                retry = Sock.Connected
            Catch ex As Exception
                LogService.LogIfEnabled(0, 2, "Port taken, incrementing: " & SrcPort)
                SrcPort += 1
                retry = True
                attempts -= 1
            End Try
        Loop While retry AndAlso attempts > 0
        SourcePort = SrcPort

        Sock.GenSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveTimeout, NoDataCount)
        Destination = Dest
        Me.Filename = FileName
        Me.PFormat = Format
        Me.PSend = Send
        Exit Sub
    End Sub
    Public Sub RunConnection()
        Try
            If PSend = True Then
                Using fs As New IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    ' Holds 517 bytes, but only read + 4 are sent: the opcode is in bytes 0-1
                    ' (byte 1 = 3 for DATA), the big-endian block number is in bytes 2-3, and file
                    ' data starts at offset 4.
                    Dim packet(516) As Byte
                    Dim continueSending As Boolean = True
                    Dim read As Integer
                    Dim hastimedout As Boolean = False
                    Dim retransmit As Boolean = False
                    Dim retransmittime As Integer = 1000
                    Do
                        Array.Clear(packet, 0, packet.Length)
                        read = fs.Read(packet, 4, 512)
                        ' A short read, including 0 bytes, marks the last block, so a 1024-byte
                        ' file goes out as two full blocks followed by an empty block 3.
                        If read < 512 Then
                            'WE'RE DONE AFTER THIS ONE
                            continueSending = False
                        End If
                        packet(1) = 3
                        ' Splits the block number, wrapped at 65536, into its high and low bytes;
                        ' block 300 becomes 1 and 44.
                        packet(2) = Int((CurrentPacket Mod 65536) / 256)
                        packet(3) = Int(CurrentPacket Mod 256)
                        ' Resends the same block until a receive completes without a timeout.
                        Do
                            Sock.Send(packet, read + 4, Destination)
                            Do
                                Try
                                    'RECEIVE SERVER RESPONSE
                                    retransmit = False
                                    Dim TempRemote As New Net.IPEndPoint(Destination.Address, 0)
                                    Dim Receiveme() As Byte = Sock.Receive(TempRemote)

                                    ' A reply of one byte or less counts as no data and doubles
                                    ' the timeout.
                                    If Receiveme.Length > 1 Then
                                        If Receiveme(1) = 4 Then
                                            ' A wrong block number in an ACK keeps this loop
                                            ' waiting for another reply; a timeout resends.
                                            If Receiveme.Length >= 4 AndAlso ((Receiveme(2) * 256) + Receiveme(3)) = (CurrentPacket Mod 65536) Then
                                                ' The matching ACK moves on to the next block and
                                                ' resets the sleep back-off.
                                                CurrentPacket += 1
                                                retransmit = False
                                                retransmittime = 1000
                                            Else
                                                retransmit = True
                                            End If
                                        ElseIf Receiveme(1) = 5 Then
                                            'ERROR -- QUIT AFTER THIS ONE
                                            continueSending = False
                                        End If
                                        hastimedout = False
                                    Else
                                        'WE HAVEN'T RECEIVED ANY DATA
                                        NoDataCount *= 2
                                        Sock.GenSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveTimeout, NoDataCount)
                                        hastimedout = True
                                        LogService.LogIfEnabled(0, 1, "UDP receive timed out after " & NoDataCount & " milliseconds.  blockno=" & CurrentPacket)
                                    End If
                                    'RETRANSMIT PACKET IF WE DIDN'T GET THE ACK OR HAD A TIMEOUT
                                Catch ex As Exception
                                    ' On an exception, waits retransmittime (1000 ms, then 2000,
                                    ' 4000...) before the block is resent; the wait resets only on
                                    ' a matching ACK.
                                    Threading.Thread.Sleep(retransmittime)
                                    retransmittime *= 2
                                    NoDataCount *= 2
                                    Sock.GenSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveTimeout, NoDataCount)
                                    hastimedout = True
                                End Try
                            Loop While retransmit
                            If Not hastimedout Then
                                Exit Do
                            End If
                        Loop
                    Loop While continueSending
                    fs.Close()
                End Using
                Sock.Close()
                Sock = Nothing
            Else
                ' CreateNew throws if the file already exists, and the outer handler catches it.
                Using fs As New IO.FileStream(Filename, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                    ' Five-byte ACK buffer with opcode 4; the block number starts at 0 so the
                    ' first ACK answers the write request, and later ACKs carry the last block
                    ' accepted.
                    Dim packet(4) As Byte
                    Dim TrailingAck As Boolean = True
                    Dim CloseAfterThis As Boolean = False
                    packet(1) = 4
                    CurrentPacket = 0
                    Do
                        packet(2) = Int((CurrentPacket Mod 65536) / 256)
                        packet(3) = Int(CurrentPacket Mod 256)
                        ' The ACK for CurrentPacket is sent again on every pass, so a lost or
                        ' unexpected block makes the peer hear the same ACK again.
                        Sock.Send(packet, 4, Destination)
                        Dim TempRemote As New Net.IPEndPoint(Destination.Address, 0)
                        Try
                            Dim data() As Byte = Sock.Receive(TempRemote)
                            LogService.LogIfEnabled(0, 3, "Receiving TFTP Datablock size " + data.Length.ToString)
                            If data.Length > 1 Then
                                If data(1) = 3 Then
                                    ' Only block CurrentPacket + 1 is accepted; duplicates and
                                    ' out-of-order blocks are dropped, and the previous ACK is
                                    ' repeated.
                                    If data.Length >= 4 AndAlso ((data(2) * 256) + data(3)) = ((CurrentPacket + 1) Mod 65536) Then
                                        CurrentPacket += 1
                                        If data.Length > 4 Then
                                            fs.Write(data, 4, data.Length - 4)
                                            'IF DATA LENGTH IS 511 OR LESS, THEN THIS IS THE LAST ONE, ACK AND CLOSE
                                            If data.Length < 516 Then
                                                TrailingAck = False
                                                CloseAfterThis = True
                                            End If
                                        Else
                                            ' A header-only DATA block also ends the transfer.
                                            TrailingAck = False
                                            CloseAfterThis = True
                                        End If
                                    End If
                                Else
                                    ' Any opcode other than DATA ends the loop without a trailing
                                    ' ACK.
                                    TrailingAck = False
                                End If
                            Else
                                NoDataCount *= 2
                                Sock.GenSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveTimeout, NoDataCount)
                            End If
                        Catch ex As IO.IOException
                            Throw
                        Catch
                            NoDataCount *= 2
                            Sock.GenSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveTimeout, NoDataCount)
                        End Try
                    Loop While TrailingAck
                    ' Acknowledges the final block, which the loop accepted but did not ACK.
                    If CloseAfterThis = True Then
                        'SEND TRAILING ACK
                        packet(2) = Int((CurrentPacket Mod 65536) / 256)
                        packet(3) = Int(CurrentPacket Mod 256)
                        Sock.Send(packet, 4, Destination)
                    End If
                    fs.Close()
                End Using
                Sock.Close()
                Sock = Nothing
            End If
        Catch ex2 As Exception
            ' Any failure in either direction is logged and the socket is released.
            LogService.LogIfEnabled(0, 1, "Error in TFTP Transfer: " & ex2.Message)
            If Sock IsNot Nothing Then
                Sock.Close()
                Sock = Nothing
            End If
        End Try
        Try
            ' Runs after both success and failure, removing the entry keyed by the peer's address
            ' string.
            clsTFTPServer.TFTPconnections.Remove(Destination.Address.ToString)
        Catch ex As Exception
            LogService.LogIfEnabled(0, 1, "Failed to remove " & Destination.Address.ToString & " from TFTPconnections: " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
