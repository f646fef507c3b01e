Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports MeldeLix.Constants
Imports QUALAVEX
Imports QUALAVEX.BranoViaLibrary
Imports Xunit

' The probe's listeners: its web pages, TFTP server, NetFlow collector and syslog and trap
' receivers, on ports of 127.0.0.1 from 19850 on.
<Collection("Server channel")>
Public Class ProbeListenersTests

    ' A v2c linkDown trap (ifIndex 2) and a v1 enterprise trap (specific 17, sysName "disk"), as
    ' Debian's snmptrap sends them.
    Private Const LinkDownV2 As String = "305502010104067075626c6963a7480204509df21f020100020100303a300e06082b06010201010300430204d23017060a2b06010603010104010006092b0601060301010503300f060a2b060102010202010102020102"
    Private Const EnterpriseV1 As String = "303902010004067075626c6963a42c06072b06010401bf0840047f0000010201060201114301373012301006082b0601020101050004046469736b"

    Private Shared Sub Prepare()
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Settings.BasePath)
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.SvrPass) = "server-secret"
        modProbeVariables.refProbeSystem = New BranoViaSystem
        modProbeVariables.listCachedUploadData.Clear()
    End Sub

    Private Shared Function Bytes(hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    Private Shared Sub SendUdp(port As Integer, data() As Byte)
        Using client As New UdpClient()
            client.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, port))
        End Using
    End Sub

    Private Shared Function Page(url As String, Optional password As String = Nothing) As String
        Using client As New WebClient()
            If password Is Nothing Then Return client.DownloadString(url)
            Return Text.Encoding.UTF8.GetString(client.UploadValues(url, New NameValueCollection From {{"password", password}}))
        End Using
    End Function

    ''' <summary>
    ''' Reads a file from the TFTP server (RRQ, octet), acknowledging each block; errorCode is the
    ''' server's error code when it answers with one.
    ''' </summary>
    Private Shared Function TftpRead(port As Integer, name As String, ByRef errorCode As Integer) As Byte()
        Using client As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            client.Client.ReceiveTimeout = 5000
            Dim request() As Byte = Text.Encoding.ASCII.GetBytes(ChrW(0) & ChrW(1) & name & ChrW(0) & "octet" & ChrW(0))
            client.Send(request, request.Length, New IPEndPoint(IPAddress.Loopback, port))
            Dim data As New List(Of Byte)
            Dim expected As Integer = 1
            Do
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim packet() As Byte = client.Receive(from)
                If packet(1) = 5 Then
                    errorCode = packet(3)
                    Return Nothing
                End If
                Dim block As Integer = packet(2) * 256 + packet(3)
                client.Send({0, 4, packet(2), packet(3)}, 4, from)
                If block = expected Then
                    data.AddRange(packet.Skip(4))
                    expected += 1
                    If packet.Length < 516 Then Return data.ToArray()
                End If
            Loop
        End Using
    End Function

    <Fact>
    Public Sub WebServerAsksThePasswordThenServesItsPagesAndMovesToANewPort()
        Prepare()
        Dim server As New clsSimpleWebServer()
        Try
            server.PendingPort = 19850
            StubServerProcess.WaitFor(Function()
                        Try
                            Return Page("http://127.0.0.1:19850/showthreads.abc").Contains("name=""password""")
                        Catch ex As WebException
                            Return False
                        End Try
                    End Function, "the web server did not answer")
            Assert.Contains("name=""password""", Page("http://127.0.0.1:19850/login.abc", "wrong"))
            Assert.Contains("name=""password""", Page("http://127.0.0.1:19850/main.abc"))
            Assert.Contains("<p>Main Menu</p>", Page("http://127.0.0.1:19850/login.abc", "server-secret"))
            Dim threads As String = Page("http://127.0.0.1:19850/showthreads.abc")
            Assert.Contains("<th>Information</th>" & Environment.NewLine & "   </tr>", threads)
            Assert.Contains("<td>Simple Http Listening Thread</td>", threads)
            Assert.Contains("Current Port:19850", threads)
            Assert.DoesNotContain("<th>Events</th>", threads)
            Assert.Contains("<th>Events</th>", Page("http://127.0.0.1:19850/showthreadsandlogs.abc"))

            server.PendingPort = 19851
            StubServerProcess.WaitFor(Function()
                        Try
                            Return Page("http://127.0.0.1:19851/main.abc").Contains("<p>Main Menu</p>")
                        Catch ex As WebException
                            Return False
                        End Try
                    End Function, "the web server did not move to the new port")
            Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 19850))
            Assert.Contains("name=""password""", Page("http://127.0.0.1:19851/logout.abc"))
            Assert.Contains("name=""password""", Page("http://127.0.0.1:19851/main.abc"))
        Finally
            server.AttemptToStopThread()
        End Try
    End Sub

    <Fact>
    Public Sub TftpServerTakesAnUploadAndServesItBackWithinItsSettings()
        Prepare()
        Dim probeSettings As BranoViaSystem.GenerationTwoConfiguration = modProbeVariables.refProbeSystem.GenerationTwoSettings
        probeSettings.GenerationTwoEnabled = True
        probeSettings.AllowTftpUploads = True
        probeSettings.TftpServerIpFilter = "127.0.0.1"
        Dim random As New Random(7)
        Dim content(1299) As Byte, exact(1023) As Byte
        random.NextBytes(content)
        random.NextBytes(exact)
        File.WriteAllBytes(Path.Combine(Settings.BasePath, "up.bin"), content)
        File.WriteAllBytes(Path.Combine(Settings.BasePath, "exact.bin"), exact)
        Dim server As New clsTFTPServer("tftp", 19870)
        Try
            Dim send As Func(Of String, String) = AgentCommands.Handlers(modEnums.RemoteCommandIDs.TFTPSend_Obsolete)
            ' A client has one transfer at a time: the next waits until the server ended the last.
            Dim ended As Action = Sub() StubServerProcess.WaitFor(Function() clsTFTPServer.TFTPconnections.Count = 0, "the transfer did not end")
            Assert.Equal("True", send("up.bin|127.0.0.1:19870"))
            ended()
            Assert.Equal("True", send("exact.bin|127.0.0.1:19870"))
            ended()
            Assert.Equal(content, File.ReadAllBytes(Path.Combine(Settings.BasePath, "TFTP", "up.bin")))
            Dim errorCode As Integer = 0
            Assert.Equal(content, TftpRead(19870, "up.bin", errorCode))
            ended()
            Assert.Equal(exact, TftpRead(19870, "exact.bin", errorCode))
            ended()

            ' A file that is there already, a missing one, uploads turned off, another address.
            Assert.Throws(Of CommandFailedException)(Function() send("up.bin|127.0.0.1:19870"))
            Assert.Null(TftpRead(19870, "missing.bin", errorCode))
            Assert.Equal(1, errorCode)
            probeSettings.AllowTftpUploads = False
            File.Delete(Path.Combine(Settings.BasePath, "TFTP", "exact.bin"))
            Assert.Throws(Of CommandFailedException)(Function() send("exact.bin|127.0.0.1:19870"))
            Assert.False(File.Exists(Path.Combine(Settings.BasePath, "TFTP", "exact.bin")))
            probeSettings.TftpServerIpFilter = "127.0.0.2"
            Assert.Null(TftpRead(19870, "up.bin", errorCode))
            Assert.Equal(2, errorCode)

            ' A late duplicate ACK of the block before is followed by a resend of the block.
            probeSettings.TftpServerIpFilter = "127.0.0.1"
            Using client As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                client.Client.ReceiveTimeout = 6000
                Dim request() As Byte = Text.Encoding.ASCII.GetBytes(ChrW(0) & ChrW(1) & "up.bin" & ChrW(0) & "octet" & ChrW(0))
                client.Send(request, request.Length, New IPEndPoint(IPAddress.Loopback, 19870))
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                client.Receive(from)
                Threading.Thread.Sleep(1500)
                While client.Available > 0
                    client.Receive(from)
                End While
                client.Send({0, 4, 0, 0}, 4, from)
                Assert.Equal(New Byte() {0, 3, 0, 1}, client.Receive(from).Take(4))
            End Using
        Finally
            server.AttemptToStopThread()
        End Try
    End Sub

    <Fact>
    Public Sub NetFlowCollectorSumsVersionFiveFlowsOfATrackedDevice()
        Prepare()
        ' The device list as the probe channel's reply gives it (element names that are numbers).
        Dim devices As New Xml.XmlDocument()
        Dim node As Xml.XmlNode = devices.AppendChild(devices.CreateElement("Data")).AppendChild(devices.CreateElement("Device"))
        For Each field As String() In {New String() {"12482", "9"}, New String() {"119603", "127.0.0.1"}, New String() {"NetFlowTrackingPeriod", "5"}, New String() {"NetFlowTrackingFlags", "4"}}
            node.AppendChild(devices.CreateElement(field(0))).InnerText = field(1)
        Next
        Dim collector As New clsNetFlowCollector()
        Try
            ServiceState.SyncMonitoredDevices(devices.DocumentElement.ChildNodes)
            Dim device As clsMonitoredDevice = Assert.Single(modProbeVariables.listFoundDevices)
            ' A port that another program holds is tried again once it is free.
            Using taken As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp) With {.ExclusiveAddressUse = True}
                taken.Bind(New IPEndPoint(IPAddress.Loopback, 19852))
                collector.UpdateNetFlowListeningPort(19852)
            End Using
            collector.UpdateNetFlowListeningPort(19852)
            ' Header: version 5, 3 flows; each flow: addresses, interfaces 1 and 2, packets, bytes,
            ' ports and protocol at byte 38 of its 48.
            Dim flow As Func(Of Integer, Integer, Byte, Byte()) =
                Function(packets, octets, protocol)
                    Dim record(47) As Byte
                    record(0) = 127 : record(4) = 127 : record(13) = 1 : record(15) = 2
                    BitConverter.GetBytes(IPAddress.HostToNetworkOrder(packets)).CopyTo(record, 16)
                    BitConverter.GetBytes(IPAddress.HostToNetworkOrder(octets)).CopyTo(record, 20)
                    record(38) = protocol
                    Return record
                End Function
            Dim datagram As New List(Of Byte) From {0, 5, 0, 3}
            datagram.AddRange(New Byte(19) {})
            datagram.AddRange(flow(10, 4000, 6))
            datagram.AddRange(flow(5, 1000, 6))
            datagram.AddRange(flow(2, 300, 17))
            SendUdp(19852, datagram.ToArray())
            StubServerProcess.WaitFor(Function() collector.ToString().Contains("|6: 15 packets, 5000 bytes"), "the TCP flows were not summed")
            Assert.Matches("^Port:19852, 9\|[^,]+\|1\|2\|6: 15 packets, 5000 bytes, 9\|[^,]+\|1\|2\|17: 2 packets, 300 bytes$", collector.ToString())

            ' A device that tracks nothing is counted in and dropped.
            device.NetFlowTrackingPeriod = 0
            SendUdp(19852, datagram.ToArray())
            StubServerProcess.WaitFor(Function() collector.ThreadTask = "UDP In Packet Count:2", "the second report did not arrive")
            Assert.Contains("|6: 15 packets, 5000 bytes", collector.ToString())

            ' A router up 30 days sends an uptime and a flow sequence above 2^31.
            device.NetFlowTrackingPeriod = 5
            Dim longUp() As Byte = datagram.ToArray()
            longUp(4) = &H9A : longUp(5) = &H7E : longUp(6) = &HC8 : longUp(16) = &H80
            SendUdp(19852, longUp)
            StubServerProcess.WaitFor(Function() collector.ThreadTask = "UDP In Packet Count:3", "the third report did not arrive")
            StubServerProcess.WaitFor(Function() collector.ToString().Contains("|6: 30 packets, 10000 bytes"), "the long-running router's flows were dropped")
        Finally
            collector.AttemptToStopThread()
            modProbeVariables.listFoundDevices.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub SyslogAndTrapFiltersTestEachPartTheyName()
        Dim any As New SyslogTrap(1, "", 0, "", "any", -1, -1)
        Assert.True(any.IsAlertableLogMessage(4, 2, "127.0.0.9", "text"))
        Dim disk As New SyslogTrap(2, "^127\.0\.0\.1$", modEnums.Comparors.Contains, "Disk Failure", "disk", 1, 3)
        Assert.True(disk.IsAlertableLogMessage(1, 3, "127.0.0.1", "sda: disk failure"))
        Assert.False(disk.IsAlertableLogMessage(2, 3, "127.0.0.1", "sda: disk failure"))
        Assert.False(disk.IsAlertableLogMessage(1, 4, "127.0.0.1", "sda: disk failure"))
        Assert.False(disk.IsAlertableLogMessage(1, 3, "127.0.0.11", "sda: disk failure"))
        Assert.False(disk.IsAlertableLogMessage(1, 3, "127.0.0.1", "all fine"))

        Dim linkDown As SnmpTrapMessage = SnmpTrapMessage.Decode(Bytes(LinkDownV2))
        Assert.Equal({"1.3.6.1.6.3.1.1.5.3", "2", "0"}, {linkDown.Oid, linkDown.Generic.ToString(), linkDown.Specific.ToString()})
        Assert.Equal("1.3.6.1.2.1.1.3.0=1234; 1.3.6.1.6.3.1.1.4.1.0=1.3.6.1.6.3.1.1.5.3; 1.3.6.1.2.1.2.2.1.1.2=2", linkDown.Values)
        Dim enterprise As SnmpTrapMessage = SnmpTrapMessage.Decode(Bytes(EnterpriseV1))
        Assert.Equal({"1.3.6.1.4.1.8072", "6", "17", "1.3.6.1.2.1.1.5.0=disk"}, {enterprise.Oid, enterprise.Generic.ToString(), enterprise.Specific.ToString(), enterprise.Values})
        Assert.Null(SnmpTrapMessage.Decode({1, 2, 3}))

        Dim below As New modSNMPTrap.SNMPTrap(3, "", 0, "", "enterprise", "1.3.6.1.4.1", 0, "", modEnums.Comparors.Equals, "6", modEnums.Comparors.GreaterThan, "10")
        Assert.True(below.IsAlertableTrap("127.0.0.1", enterprise.Oid, enterprise.Generic, enterprise.Specific, enterprise.Values))
        Assert.False(below.IsAlertableTrap("127.0.0.1", "1.3.6.1.4.10", 6, 17, ""))
        Assert.False(below.IsAlertableTrap("127.0.0.1", enterprise.Oid, 5, 17, ""))
        Assert.False(below.IsAlertableTrap("127.0.0.1", enterprise.Oid, 6, 9, ""))
        Dim values As New modSNMPTrap.SNMPTrap(4, "127\.0\.0\.2", modEnums.Comparors.Contains, "=disk", "sysName", "")
        Assert.True(values.IsAlertableTrap("127.0.0.2", enterprise.Oid, 6, 17, enterprise.Values))
        Assert.False(values.IsAlertableTrap("127.0.0.1", enterprise.Oid, 6, 17, enterprise.Values))
        Assert.False(values.IsAlertableTrap("127.0.0.2", linkDown.Oid, 2, 0, linkDown.Values))
    End Sub

    <Fact>
    Public Sub ReceiversSendAnAlertForWhatTheSyncedFiltersMatchOnly()
        Prepare()
        Dim server As New StubServerProcess()
        Dim data As String = server.Data
        Directory.CreateDirectory(Path.Combine(data, "probe"))
        File.WriteAllText(Path.Combine(data, "probe", "101.xml"), "<SyslogServerListeningPort>19853</SyslogServerListeningPort><SnmpTrapServerListeningPort>19854</SnmpTrapServerListeningPort><SyslogServerIpFilter>127.0.0.1</SyslogServerIpFilter>")
        File.WriteAllText(Path.Combine(data, "probe", "115.xml"), "<Filter><ID>1</ID><Comparor>Contains</Comparor><Result>disk failure</Result></Filter>")
        File.WriteAllText(Path.Combine(data, "probe", "114.xml"), "<Filter><ID>2</ID><OID>1.3.6.1.6.3.1.1.5.3</OID><AlertMessage>link down</AlertMessage></Filter>")
        Settings.SystemSettings(16) = server.Address
        Dim syslog As New clsSyslogReceiver()
        Dim traps As New clsSnmpTrapReceiver()
        Try
            server.WaitUntilAnswered(Function() AgentCommunications.SendInfo(0, New NameValueCollection(), "") <> "")
            ' The sync goes on past a port that another program holds, and opens it at the next sync.
            Using taken As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp) With {.ExclusiveAddressUse = True}
                taken.Bind(New IPEndPoint(IPAddress.Loopback, 19853))
                modProbeVariables.refProbeSystem.PeformSynchonization(syslog)
                Assert.Equal({0, 19854}, {syslog.ListeningPort, traps.ListeningPort})
            End Using
            modProbeVariables.refProbeSystem.PeformSynchonization(syslog)
            Assert.Equal({19853, 19854}, {syslog.ListeningPort, traps.ListeningPort})

            ' Each receiver takes its datagrams in order, so the matching one's alert comes last.
            SendUdp(19853, Text.Encoding.UTF8.GetBytes("<11>all fine"))
            SendUdp(19853, Text.Encoding.UTF8.GetBytes("<11>kernel: disk failure on sda"))
            SendUdp(19854, Bytes(EnterpriseV1))
            SendUdp(19854, Bytes(LinkDownV2))
            StubServerProcess.WaitFor(Function() server.Requests().Contains("<CommandCode>116</CommandCode>") AndAlso server.Requests().Contains("<CommandCode>117</CommandCode>"), "no alerts came")
            Dim lines() As String = server.RequestLines()
            Dim syslogAlert As String = Assert.Single(lines.Where(Function(l) l.Contains("<CommandCode>117</CommandCode>")))
            Assert.Contains("<Item Name=""FilterId"">1</Item><Item Name=""IPAddress"">127.0.0.1</Item><Item Name=""Facility"">1</Item><Item Name=""Severity"">3</Item><Item Name=""Message"">kernel: disk failure on sda</Item>", syslogAlert)
            Dim trapAlert As String = Assert.Single(lines.Where(Function(l) l.Contains("<CommandCode>116</CommandCode>")))
            Assert.Contains("<Item Name=""FilterId"">2</Item><Item Name=""IPAddress"">127.0.0.1</Item><Item Name=""OID"">1.3.6.1.6.3.1.1.5.3</Item>", trapAlert)
            Assert.Contains("<Item Name=""AlertMessage"">link down</Item>", trapAlert)
        Finally
            syslog.AttemptToStopThread()
            traps.AttemptToStopThread()
            server.Dispose()
            modProbeVariables.listSyslogTrapFilters.Clear()
            modProbeVariables.listSnmpTrapFilters.Clear()
        End Try
    End Sub
End Class
