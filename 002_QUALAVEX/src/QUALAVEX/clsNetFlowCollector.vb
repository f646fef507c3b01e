' Listens for NetFlow export packets on a configurable UDP port, on a background thread, and keeps
' running packet and byte totals per aggregation key. UpdateNetFlowListeningPort starts, replaces
' or stops the listener. GetUDPData receives each datagram and matches the sender's address to a
' monitored device. For devices with a non-zero tracking period it passes the bytes to
' ParseNetflowResponse, which decodes version 5 records into clsCollectedDataNetflow objects. Each
' record's CreateVersionFiveKeyString picks its total in aggregation_dictionary. The receive
' thread writes that dictionary and ToString reads it, both under a lock on the dictionary.
Imports System.Threading

Namespace QUALAVEX
Friend Class clsNetFlowCollector
    Inherits clsThreadBase

    ''' <summary>
    ''' Starts at -1 so that the first port update, even to 0, counts as a change and runs the setup
    ''' path.
    ''' </summary>
    Private intUdpPort As Integer = -1
    ''' <summary>
    ''' Replaced on each port change and closed by AttemptToStopThread; GetUDPData receives on
    ''' whichever client is current.
    ''' </summary>
    Private refUdpServer As Net.Sockets.UdpClient = Nothing
    ''' <summary>
    ''' The first record stored under a key becomes its running total.
    ''' </summary>
    Private ReadOnly aggregation_dictionary As New Dictionary(Of String, clsCollectedDataNetflow)

    ''' <summary>
    ''' Only names the thread and sets its status; no socket or thread exists until
    ''' UpdateNetFlowListeningPort is called with a port.
    ''' </summary>
    Public Sub New()
        MyBase.New("Netflow listener thread")
        Me.boolAutoRemove = True
        Me.ThreadTask = "Constructed"
    End Sub

    ''' <summary>
    ''' Reads count bytes as a big-endian unsigned number: bytes 0x01 0x02 give 1*256 + 2 = 258.
    ''' </summary>
    Private Function ConvertPortionsToLong(ByVal buffer() As Byte, ByVal start_index As Integer, ByVal count As Integer) As Long
        Dim lngResult As Long = 0
        While count > 0
            ' Bytes beyond the buffer are skipped without shifting, so a 4-byte read with only two
            ' bytes left returns just those two bytes' value, and reading wholly past the end
            ' returns 0.
            If start_index < buffer.Length Then
                lngResult = (lngResult * 256&) + buffer(start_index)
            End If
            count -= 1
            start_index += 1
        End While
        Return lngResult
    End Function

    Private Function ConvertPortionToIpAddress(ByVal buffer() As Byte, ByVal start_index As Integer) As String
        Dim strIpAddress As String = ""
        Dim count As Integer = 4
        While count > 0
            If start_index < buffer.Length Then
                If strIpAddress.Length > 0 Then strIpAddress &= "."
                strIpAddress &= buffer(start_index).ToString
            End If
            count -= 1
            start_index += 1
        End While
        Return strIpAddress
    End Function

    ''' <summary>
    ''' Decodes a 24-byte header, then 48-byte version 5 records, into collection_list. Any
    ''' exception ends parsing silently, and records already added stay in the list.
    ''' </summary>
    Private Sub ParseNetflowResponse(ByVal md As clsMonitoredDevice, ByVal buffer() As Byte, ByVal collection_list As List(Of clsCollectedDataNetflow))
        ' We'll parse the response from a netflow report
        If buffer.Length < 10 Then
            Exit Sub
        End If

        ' Will handle collection version 5 for now
        ' Version 5... Some knowledge from http://www.juniper.net/techpubs/en_US/junos11.1/topics/reference/general/flow-monitoring-cflowd-version-5-export-format.html
        ' RFC3954 - Version 9 
        ' https://supportforums.cisco.com/docs/DOC-9055

        Try

            '
            ' Get shortcuts - makes for easier reading
            '
            Dim intVersion As Long = ConvertPortionsToLong(buffer, 0, 2)
            ' The loop trusts this header count even if the buffer is shorter; records past the
            ' end are read through the skipping conversions above and come out partly or wholly
            ' zero.
            Dim intFlowCount As Integer = ConvertPortionsToLong(buffer, 2, 2)
            Dim longSysUpTime As Long = ConvertPortionsToLong(buffer, 4, 4)
            Dim longEpochSeconds As Long = ConvertPortionsToLong(buffer, 8, 4)
            Dim longEpochNanoSeconds As Long = ConvertPortionsToLong(buffer, 12, 4)
            Dim intFlowSequence As Long = ConvertPortionsToLong(buffer, 16, 4)

            ' Versions 7 and 9 are accepted here but produce no records in the loop below.
            Select Case intVersion
                Case 5
                    ' Router Info
                    Dim srcId As Integer = ConvertPortionsToLong(buffer, 20, 1)
                    Dim typeService As Integer = ConvertPortionsToLong(buffer, 21, 1)
                    Dim SampleMode As Integer = ConvertPortionsToLong(buffer, 22, 2)
                Case 7
                Case 9
            End Select

            ' Start reading data for each flow
            For i = 0 To intFlowCount - 1
                Select Case intVersion
                    Case 5
                        Dim response As New clsCollectedDataNetflow
                        response.ProtocolVersion = intVersion
                        response.SysUpTime = longSysUpTime
                        response.EpochSeconds = longEpochSeconds
                        response.ResidualSeconds = longEpochNanoSeconds
                        response.NumberFlows = intFlowSequence
                        ' Record i starts at 24 + 48i: the second record is at 72, so a two-record
                        ' packet needs 120 bytes.
                        Dim int_offset As Integer = 24 + (i * 48)

                        ' Addresses come from record offsets 0 and 4; bytes 8 to 11 of each record
                        ' are not read.
                        response.SourceIp = ConvertPortionToIpAddress(buffer, int_offset + 0)
                        response.DestinationIp = ConvertPortionToIpAddress(buffer, int_offset + 4)
                        response.InboundSnmpIndex = ConvertPortionsToLong(buffer, int_offset + 12, 2)
                        response.OutboundSnmpIndex = ConvertPortionsToLong(buffer, int_offset + 14, 2)
                        response.PacketCount = ConvertPortionsToLong(buffer, int_offset + 16, 4)
                        response.ByteCount = ConvertPortionsToLong(buffer, int_offset + 20, 4)
                        response.StartUpTime = ConvertPortionsToLong(buffer, int_offset + 24, 4)
                        response.EndUpTime = ConvertPortionsToLong(buffer, int_offset + 28, 4)
                        response.SourcePort = ConvertPortionsToLong(buffer, int_offset + 32, 2)
                        response.DestinationPort = ConvertPortionsToLong(buffer, int_offset + 34, 2)
                        ' Record byte 36 is skipped; bytes 37, 38 and 39 give protocol state,
                        ' protocol and service type.
                        response.ProtocolState = ConvertPortionsToLong(buffer, int_offset + 37, 1)
                        response.LayerFourProtocol = ConvertPortionsToLong(buffer, int_offset + 38, 1)
                        response.TypeOfService = ConvertPortionsToLong(buffer, int_offset + 39, 1)
                        ' Stamps the collection time that CreateVersionFiveKeyString later rounds
                        ' into a tracking period.
                        response.MarkCollectionTime()
                        collection_list.Add(response)

                    Case 7
                    Case 9
                    ' An unknown version logs once for each flow the header claims, and a header
                    ' count of 0 logs nothing.
                    Case Else
                        LogProbeEvent(ProbeConstants.ProbeLogSection.NetFlow, ProbeConstants.ProbeLogLevel.NormalActivity, "Got unexpected netflow version:" & intVersion.ToString)
                End Select
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Receive loop for the listener thread; it runs until KeeepRunning turns false.
    ''' </summary>
    Private Sub GetUDPData()
        Dim collection_list As New List(Of clsCollectedDataNetflow)

        Dim str_unique_key As String
        Dim md As clsMonitoredDevice
        Dim cnt As Integer = 0

        Me.ThreadTask = "Getting UDP Data"

        ' Receive blocks until a datagram arrives, and fills remote_endpoint with the sender's
        ' address and port.
        While Me.KeeepRunning

            Try
                ' Listen on all interfaces
                Dim remote_endpoint As New Net.IPEndPoint(Net.IPAddress.Any, 0)

                ' Receive bytes
                Dim recvBytes() As Byte = refUdpServer.Receive(remote_endpoint)

                cnt += 1
                Me.ThreadTask = String.Format("UDP In Packet Count:{0}", cnt)
                Me.ThreadSubTask = String.Format("UDP Data from {0} - {1} bytes", remote_endpoint.Address, recvBytes.Length)
                LogProbeEvent(ProbeConstants.ProbeLogSection.NetFlow, ProbeConstants.ProbeLogLevel.NormalActivity, Me.ThreadSubTask)

                ' The device is found by the sender's address. Packets from unknown devices, or
                ' from devices whose tracking period is 0, are logged and then dropped.
                md = FindDeviceByIp(remote_endpoint.Address.ToString())
                If (md IsNot Nothing AndAlso md.NetFlowTrackingPeriod > 0) Then
                    ' One list is reused for every packet, so it is cleared before each parse.
                    collection_list.Clear()
                    ParseNetflowResponse(md, recvBytes, collection_list)
                    ' We now have a list of parsed netflow entries
                    SyncLock aggregation_dictionary
                    ' A later record with a matching key adds only its packet and byte counts. The
                    ' stored total keeps the other field values of the first record under that
                    ' key.
                    For Each collected_item As clsCollectedDataNetflow In collection_list
                        str_unique_key = collected_item.CreateVersionFiveKeyString(md)
                        If aggregation_dictionary.ContainsKey(str_unique_key) Then
                            With aggregation_dictionary(str_unique_key)
                                .PacketCount += collected_item.PacketCount
                                ' An overflowing sum throws. The outer handler catches it, and the
                                ' rest of this packet's records are not aggregated.
                                .ByteCount += collected_item.ByteCount
                            End With
                        Else
                            aggregation_dictionary.Add(str_unique_key, collected_item)
                        End If
                    Next
                    End SyncLock
                End If

                ' Yields the rest of the time slice before the next blocking receive.
                Thread.Sleep(0)
            Catch ex As Exception
                ' Any failure, including Receive failing after the socket is closed, waits 500 ms
                ' and then loops again while KeeepRunning holds.
                Thread.Sleep(500)
            End Try

        End While
        ' Called only once the loop has ended normally.
        OnThreadExit()
    End Sub

    ''' <summary>
    ''' Switches the listener to a new port; calling it again with the current port does nothing.
    ''' </summary>
    Public Sub UpdateNetFlowListeningPort(ByVal listening_port As Integer)
        ' When feature 128 is disabled, the port is forced to 0, which stops any running listener
        ' and starts none.
        If refProbeSystem.IsFeatureDisabled(128) Then listening_port = 0
        If listening_port <> Me.intUdpPort Then
            ' Send a system message that something happened
            Me.ThreadName = "Netflow Listener - Port" & listening_port.ToString
            Me.ThreadTask = String.Format("Recognized need for new port {0} - old was {1}", listening_port, Me.intUdpPort)

            AddSystemEvent("Changing Netflow port from " & Me.intUdpPort.ToString & " to " & listening_port.ToString, clsBranoViaEvent.ProbeEventLevel.EventLevelSignificant)
            Thread.Sleep(1000) ' Pause for a second, so the message gets in the queue

            ' Kill the existing handler thread if there is one
            If threadRunningThread IsNot Nothing Then
                Try
                    Me.ThreadSubTask = "Killing old thread"
                    ' The old thread is aborted before a new socket is bound, so two receive loops
                    ' never run at once.
                    threadRunningThread.Abort()
                    threadRunningThread = Nothing
                Catch ex As Exception

                End Try
            End If


            ' Start a new thread
            Me.intUdpPort = listening_port
            ' A port of 0 or less leaves the listener stopped after the old thread has been
            ' aborted.
            If Me.intUdpPort > 0 Then
                ' Start a new thread
                Try
                    ' Closes the previous client so its port is released before the new client
                    ' binds.
                    If refUdpServer IsNot Nothing Then
                        Try
                            refUdpServer.Close()
                            refUdpServer = Nothing
                        Catch ex As Exception

                        End Try
                    End If

                    Me.ThreadSubTask = "Starting New thread"
                    ' If binding fails, no thread runs and intUdpPort goes back to 0, so the next
                    ' call with the same port tries again.
                    refUdpServer = New System.Net.Sockets.UdpClient(Me.intUdpPort)
                    ' The thread is a background, below-normal-priority thread, so it never keeps
                    ' the process alive on exit.
                    threadRunningThread = New Threading.Thread(AddressOf GetUDPData)
                    threadRunningThread.Priority = Threading.ThreadPriority.BelowNormal
                    threadRunningThread.IsBackground = True
                    threadRunningThread.Start()

                Catch ex As Exception
                    Me.intUdpPort = 0
                    AddSystemEvent("Netflow port " & listening_port.ToString & " could not be opened: " & ex.Message, clsBranoViaEvent.ProbeEventLevel.EventLevelWarning)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The port and each key's packet and byte totals, as the thread list shows them.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Produces text like "Port:2055, key: 10 packets, 1500 bytes" for each key.
        Dim sb As New Text.StringBuilder("Port:" & intUdpPort.ToString)
        ' The lock is needed because the receive thread can add keys, and enumerating a Dictionary
        ' while it changes throws.
        SyncLock aggregation_dictionary
            For Each total As KeyValuePair(Of String, clsCollectedDataNetflow) In aggregation_dictionary
                sb.AppendFormat(", {0}: {1} packets, {2} bytes", total.Key, total.Value.PacketCount, total.Value.ByteCount)
            Next
        End SyncLock
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Closes the client before aborting, so a thread blocked in Receive is released by the close.
    ''' </summary>
    Public Overrides Sub AttemptToStopThread()
        ' Kill the receiving client
        Try
            If refUdpServer IsNot Nothing Then
                refUdpServer.Close()
            End If
        Catch ex As Exception

        End Try

        ' Kill the thread itself
        Try
            ' Errors from closing or aborting are ignored, so stopping always runs both steps.
            Me.AbortThread()
        Catch ex As Exception

        End Try

    End Sub

End Class
End Namespace
