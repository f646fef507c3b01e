Namespace QUALAVEX
''' <summary>
''' A probe thread that receives datagrams on one UDP port and hands each to HandleDatagram, which
''' may answer the sender through Reply. It listens on no port until UpdateListeningPort names one;
''' port 0 stops listening.
''' </summary>
Public MustInherit Class clsUdpReceiverThread
    Inherits clsThreadBase

    Private listener As Net.Sockets.UdpClient

    Public ReadOnly Property ListeningPort As Integer

    Protected Sub New(ByVal name As String)
        MyBase.New(name)
        boolAutoRemove = True
        ThreadTask = "Not listening"
        threadRunningThread = New Threading.Thread(AddressOf ReceiveLoop)
        threadRunningThread.IsBackground = True
        threadRunningThread.Start()
    End Sub

    Public Sub UpdateListeningPort(ByVal port As Integer)
        If port = ListeningPort Then Return
        If listener IsNot Nothing Then listener.Close()
        listener = Nothing
        _ListeningPort = port
        Try
            If port > 0 Then listener = New Net.Sockets.UdpClient(port)
        Catch ex As Net.Sockets.SocketException
            ' A port that cannot be opened now is tried again at the next call.
            _ListeningPort = 0
            LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeLogLevel.Errors, ThreadName & ": port " & port & ": " & ex.Message)
        End Try
        ThreadTask = If(listener IsNot Nothing, "Listening on port " & port, "Not listening")
    End Sub

    Private Sub ReceiveLoop()
        Do While KeeepRunning
            Dim client As Net.Sockets.UdpClient = listener
            Try
                If client Is Nothing Then
                    Threading.Thread.Sleep(500)
                Else
                    Dim remote As New Net.IPEndPoint(Net.IPAddress.Any, 0)
                    Dim datagram() As Byte = client.Receive(remote)
                    ThreadSubTask = String.Format("{0} bytes from {1}", datagram.Length, remote.Address)
                    HandleDatagram(datagram, remote)
                End If
            Catch ex As Exception
                ' A socket closed for another port ends its wait here.
                If KeeepRunning AndAlso client Is listener Then
                    LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeLogLevel.Errors, ThreadName & ": " & ex.Message)
                    Threading.Thread.Sleep(500)
                End If
            End Try
        Loop
        OnThreadExit()
    End Sub

    Protected MustOverride Sub HandleDatagram(ByVal datagram() As Byte, ByVal remote As Net.IPEndPoint)

    Protected Sub Reply(ByVal datagram() As Byte, ByVal remote As Net.IPEndPoint)
        listener.Send(datagram, datagram.Length, remote)
    End Sub

    Public Overrides Function IsPaused() As Boolean
        Return True
    End Function

    Public Overrides Sub AttemptToStopThread()
        KeeepRunning = False
        If listener IsNot Nothing Then listener.Close()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If listener IsNot Nothing Then listener.Close()
    End Sub

    ''' <summary>
    ''' A receiver waiting for the next datagram is not stuck.
    ''' </summary>
    Public Overrides Sub JogWatchdog()
        ResetWatchdog()
    End Sub

    ''' <summary>
    ''' Replaces the filters of target with one new filter a node, each element of the node set on
    ''' the filter's field of the same name.
    ''' </summary>
    Friend Shared Sub ReplaceFilters(Of T)(ByVal target As List(Of T), ByVal nodes As Xml.XmlNodeList, ByVal create As Func(Of T))
        Dim filters As New List(Of T)
        For Each node As Xml.XmlNode In nodes
            Dim filter As T = create()
            For Each element As Xml.XmlNode In node.ChildNodes
                Dim field As Reflection.FieldInfo = GetType(T).GetField(element.Name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                If field Is Nothing Then Continue For
                field.SetValue(filter, If(field.FieldType.IsEnum, [Enum].Parse(field.FieldType, element.InnerText), Convert.ChangeType(element.InnerText, field.FieldType, Globalization.CultureInfo.InvariantCulture)))
            Next
            filters.Add(filter)
        Next
        SyncLock target
            target.Clear()
            target.AddRange(filters)
        End SyncLock
    End Sub
End Class

''' <summary>
''' The probe's syslog receiver: each message (RFC 3164 or 5424, "&lt;PRI&gt;" first) from an address
''' the syslog IP filter admits goes through the syslog filters in their evaluation order; the
''' first that finds it alertable sends it to the server (cmdProcessSyslogTrapData).
''' </summary>
Public Class clsSyslogReceiver
    Inherits clsUdpReceiverThread

    Public Sub New()
        MyBase.New("Syslog receiver")
    End Sub

    Protected Overrides Sub HandleDatagram(ByVal datagram() As Byte, ByVal remote As Net.IPEndPoint)
        Dim sender As String = remote.Address.ToString
        Dim allowed As String() = refProbeSystem.GenerationTwoSettings.SyslogServerIpFilter.Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
        If allowed.Length > 0 AndAlso Not allowed.Contains(sender) Then Return
        Dim line As String = Text.Encoding.UTF8.GetString(datagram).TrimEnd(ChrW(0), ChrW(13), ChrW(10))
        Dim pri As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(line, "^<(\d{1,3})>")
        ' A message without a priority is user.notice (13).
        Dim priority As Integer = If(pri.Success, CInt(pri.Groups(1).Value), 13)
        Dim message As String = line.Substring(pri.Length)
        Dim filters As List(Of SyslogTrap)
        SyncLock listSyslogTrapFilters
            filters = listSyslogTrapFilters.OrderBy(Function(f) f.EvaluationOrder).ToList()
        End SyncLock
        Dim match As SyslogTrap = filters.FirstOrDefault(Function(f) f.IsAlertableLogMessage(priority \ 8, priority Mod 8, sender, message))
        If match Is Nothing Then Return
        LogProbeEvent(ProbeConstants.ProbeLogSection.Syslogs, ProbeConstants.ProbeLogLevel.SignificantActivity, String.Format("Syslog from {0} matches filter {1}", sender, match.ID))
        SendToServerViaXml(ProbeConstants.cmdProcessSyslogTrapData, New Specialized.NameValueCollection From {
                           {"FilterId", match.ID.ToString}, {"IPAddress", sender}, {"Facility", (priority \ 8).ToString},
                           {"Severity", (priority Mod 8).ToString}, {"Message", message}})
    End Sub

    ''' <summary>
    ''' The syslog filters of the server's list (cmdGetSyslogTrapFilters): a node each, with
    ''' elements named after SyslogTrap's fields; facility and severity are any (-1) unless given.
    ''' </summary>
    Friend Shared Sub SyncFilters(ByVal nodes As Xml.XmlNodeList)
        ReplaceFilters(listSyslogTrapFilters, nodes, Function() New SyslogTrap(0, "", 0, "", "", -1, -1))
    End Sub
End Class

''' <summary>
''' The probe's SNMP trap receiver: each v1 or v2c trap goes through the trap filters in their
''' evaluation order; the first that finds it alertable sends it with the filter's alert to the
''' server (cmdProcessSnmpTrapData).
''' </summary>
Public Class clsSnmpTrapReceiver
    Inherits clsUdpReceiverThread

    Public Sub New()
        MyBase.New("SNMP trap receiver")
    End Sub

    Protected Overrides Sub HandleDatagram(ByVal datagram() As Byte, ByVal remote As Net.IPEndPoint)
        Dim sender As String = remote.Address.ToString
        Dim trap As SnmpTrapMessage = SnmpTrapMessage.Decode(datagram)
        If trap Is Nothing Then Return
        Dim filters As List(Of modSNMPTrap.SNMPTrap)
        SyncLock listSnmpTrapFilters
            filters = listSnmpTrapFilters.OrderBy(Function(f) f.EvaluationOrder).ToList()
        End SyncLock
        Dim match As modSNMPTrap.SNMPTrap = filters.FirstOrDefault(Function(f) f.IsAlertableTrap(sender, trap.Oid, trap.Generic, trap.Specific, trap.Values))
        If match Is Nothing Then Return
        LogProbeEvent(ProbeConstants.ProbeLogSection.SnmpTraps, ProbeConstants.ProbeLogLevel.SignificantActivity, String.Format("Trap {0} from {1} matches filter {2}", trap.Oid, sender, match.ID))
        SendToServerViaXml(ProbeConstants.cmdProcessSnmpTrapData, New Specialized.NameValueCollection From {
                           {"FilterId", match.ID.ToString}, {"IPAddress", sender}, {"OID", trap.Oid}, {"Generic", trap.Generic.ToString},
                           {"Specific", trap.Specific.ToString}, {"Values", trap.Values}, {"AlertActionId", match.AlertActionId.ToString}, {"AlertMessage", match.AlertMessage}})
    End Sub

    ''' <summary>
    ''' The trap filters of the server's list (cmdGetSnmpTrapFilters): a node each, with elements
    ''' named after SNMPTrap's fields.
    ''' </summary>
    Friend Shared Sub SyncFilters(ByVal nodes As Xml.XmlNodeList)
        ReplaceFilters(listSnmpTrapFilters, nodes, Function() New modSNMPTrap.SNMPTrap(0, "", 0, "", "", ""))
    End Sub
End Class

''' <summary>
''' An SNMP v1 or v2c trap as the filters test it: its OID (v1 the enterprise, v2c snmpTrapOID.0),
''' its generic and specific numbers (for v2c as RFC 3584 maps them) and its variables, an
''' "OID=value" each, joined by "; ".
''' </summary>
Public Class SnmpTrapMessage
    Public Oid As String = ""
    Public Generic As Integer
    Public Specific As Integer
    Public Values As String = ""

    ''' <summary>
    ''' Nothing when the datagram is no v1 or v2c trap.
    ''' </summary>
    Public Shared Function Decode(ByVal datagram() As Byte) As SnmpTrapMessage
        Try
            Dim tag As Integer
            Dim pos As Integer = 0
            Dim message() As Byte = ReadTlv(datagram, pos, tag)
            pos = 0
            ReadTlv(message, pos, tag) ' version
            ReadTlv(message, pos, tag) ' community
            Dim pdu() As Byte = ReadTlv(message, pos, tag)
            Dim pduTag As Integer = tag
            Dim trap As New SnmpTrapMessage
            pos = 0
            If pduTag = &HA4 Then
                trap.Oid = ValueText(6, ReadTlv(pdu, pos, tag))
                ReadTlv(pdu, pos, tag) ' agent address
                trap.Generic = CInt(ValueText(2, ReadTlv(pdu, pos, tag)))
                trap.Specific = CInt(ValueText(2, ReadTlv(pdu, pos, tag)))
                ReadTlv(pdu, pos, tag) ' time stamp
            ElseIf pduTag = &HA7 Then
                For i As Integer = 1 To 3 ' request id, error status and index
                    ReadTlv(pdu, pos, tag)
                Next
            Else
                Return Nothing
            End If
            Dim bindings() As Byte = ReadTlv(pdu, pos, tag)
            Dim lines As New List(Of String)
            pos = 0
            While pos < bindings.Length
                Dim binding() As Byte = ReadTlv(bindings, pos, tag)
                Dim at As Integer = 0
                Dim name As String = ValueText(6, ReadTlv(binding, at, tag))
                Dim raw() As Byte = ReadTlv(binding, at, tag)
                Dim value As String = ValueText(tag, raw)
                If pduTag = &HA7 AndAlso name = "1.3.6.1.6.3.1.1.4.1.0" Then trap.Oid = value
                lines.Add(name & "=" & value)
            End While
            trap.Values = String.Join("; ", lines)
            If pduTag = &HA7 Then
                Dim last As Integer = CInt(trap.Oid.Substring(trap.Oid.LastIndexOf("."c) + 1))
                If trap.Oid.StartsWith("1.3.6.1.6.3.1.1.5.") Then
                    trap.Generic = last - 1
                Else
                    trap.Generic = 6
                    trap.Specific = last
                End If
            End If
            Return trap
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one BER element at pos: its tag and its value's bytes; pos moves past it.
    ''' </summary>
    Private Shared Function ReadTlv(ByVal data() As Byte, ByRef pos As Integer, ByRef tag As Integer) As Byte()
        tag = data(pos)
        Dim length As Integer = data(pos + 1)
        pos += 2
        If length > &H80 Then
            Dim count As Integer = length And &H7F
            length = 0
            For i As Integer = 1 To count
                length = length * 256 + data(pos)
                pos += 1
            Next
        End If
        Dim value(length - 1) As Byte
        Array.Copy(data, pos, value, 0, length)
        pos += length
        Return value
    End Function

    Private Shared Function ValueText(ByVal tag As Integer, ByVal value() As Byte) As String
        Select Case tag
            Case 2, &H41, &H42, &H43, &H46
                ' INTEGER is signed; the counters, gauge and time ticks are not.
                Dim number As Decimal = If(tag = 2 AndAlso value.Length > 0 AndAlso value(0) >= &H80, -1, 0)
                For Each b As Byte In value
                    number = number * 256 + b
                Next
                Return number.ToString(Globalization.CultureInfo.InvariantCulture)
            Case 6
                Dim parts As New List(Of String)
                Dim subId As Long = 0
                For i As Integer = 0 To value.Length - 1
                    subId = subId * 128 + (value(i) And &H7F)
                    If value(i) < &H80 Then
                        If parts.Count = 0 Then
                            parts.Add(Math.Min(subId \ 40, 2).ToString)
                            subId -= CLng(parts(0)) * 40
                        End If
                        parts.Add(subId.ToString)
                        subId = 0
                    End If
                Next
                Return String.Join(".", parts)
            Case &H40
                Return String.Join(".", value)
            Case Else
                Return Text.Encoding.UTF8.GetString(value)
        End Select
    End Function
End Class
End Namespace
