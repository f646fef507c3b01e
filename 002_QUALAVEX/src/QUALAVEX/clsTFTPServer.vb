Namespace QUALAVEX
''' <summary>
''' The probe's TFTP server, which the supervisor starts on the configured port: it reads and
''' writes files in the TFTP folder of the base folder (the folder the inventory lists). Each read
''' (RRQ) or write (WRQ) request runs as one clsTFTPConnection on its own thread, from the next free
''' port above the listening port; a client has one transfer at a time. Writes need the uploads
''' setting, and with the second generation only the addresses of its IP filter are served.
''' </summary>
Public Class clsTFTPServer
    Inherits clsUdpReceiverThread

    ''' <summary>
    ''' The transfers that run, keyed by the client's address.
    ''' </summary>
    Public Shared TFTPconnections As New Hashtable
    ''' <summary>
    ''' The addresses the IP filter admits, as the last request read it; empty admits every address.
    ''' </summary>
    Public Shared IPAdd As New List(Of String)

    Public ReadOnly Property TftpListeningPort As Integer
        Get
            Return ListeningPort
        End Get
    End Property

    Public Sub New(ByVal name As String, ByVal port As Integer)
        MyBase.New(name)
        UpdateListeningPort(port)
    End Sub

    ''' <summary>
    ''' Starts the transfer a request asks for, or answers with a TFTP error. A request from a
    ''' client whose transfer still runs is a retransmission and is dropped, and so is any packet
    ''' that is no request.
    ''' </summary>
    Protected Overrides Sub HandleDatagram(ByVal request() As Byte, ByVal remote As Net.IPEndPoint)
        Dim opcode As Integer = If(request.Length > 1, request(1), 0)
        If request.Length < 4 OrElse request(0) <> 0 OrElse (opcode <> 1 AndAlso opcode <> 2) Then Return
        Dim fields() As String = Text.Encoding.ASCII.GetString(request, 2, request.Length - 2).Split(ChrW(0))
        Dim fileName As String = IO.Path.GetFileName(fields(0).Replace("\", "/"))
        Dim client As String = remote.Address.ToString
        Dim generationTwo As BranoViaLibrary.BranoViaSystem.GenerationTwoConfiguration = refProbeSystem.GenerationTwoSettings
        IPAdd = New List(Of String)(If(generationTwo.GenerationTwoEnabled, generationTwo.TftpServerIpFilter, "").Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries))
        Dim uploadsAllowed As Boolean = If(generationTwo.GenerationTwoEnabled, generationTwo.AllowTftpUploads, refProbeSystem.TftpAllowUpload)
        Dim path As String = SystemCmds.ExpandEnvironment(Settings.BasePath & "\TFTP\" & fileName)
        LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeLogLevel.NormalActivity, String.Format("TFTP {0} of {1} from {2}", If(opcode = 1, "read", "write"), fileName, remote))

        If IPAdd.Count > 0 AndAlso Not IPAdd.Contains(client) Then
            SendError(remote, 2, "Address not allowed")
        ElseIf TFTPconnections.ContainsKey(client) Then
            Return
        ElseIf fileName = "" Then
            SendError(remote, 1, "File not found")
        ElseIf opcode = 1 AndAlso Not IO.File.Exists(path) Then
            SendError(remote, 1, "File not found")
        ElseIf opcode = 2 AndAlso Not uploadsAllowed Then
            SendError(remote, 2, "Uploads are not allowed")
        ElseIf opcode = 2 AndAlso IO.File.Exists(path) Then
            SendError(remote, 6, "File already exists")
        Else
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            Dim format As Integer = If(fields.Length > 1 AndAlso fields(1).ToLowerInvariant() = "netascii", 1, 0)
            Dim connection As New clsTFTPConnection(TftpListeningPort + 1, remote, path, format, opcode = 1)
            SyncLock TFTPconnections.SyncRoot
                TFTPconnections(client) = connection
            End SyncLock
            Dim transfer As New Threading.Thread(AddressOf connection.RunConnection)
            transfer.IsBackground = True
            transfer.Start()
        End If
    End Sub

    Private Sub SendError(ByVal remote As Net.IPEndPoint, ByVal code As Integer, ByVal message As String)
        LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeLogLevel.SignificantActivity, String.Format("TFTP refused {0}: {1}", remote, message))
        Dim packet As New List(Of Byte) From {0, 5, 0, CByte(code)}
        packet.AddRange(Text.Encoding.ASCII.GetBytes(message))
        packet.Add(0)
        Reply(packet.ToArray(), remote)
    End Sub
End Class

''' <summary>
''' The UDP socket of one TFTP transfer, bound to a local port. Receive waits as long as the
''' socket's receive timeout and gives an empty packet when nothing came.
''' </summary>
Public Class clsUDPClient
    Private ReadOnly client As Net.Sockets.UdpClient

    Public Sub New(ByVal port As Integer)
        client = New Net.Sockets.UdpClient(port)
    End Sub

    Public ReadOnly Property GenSocket As Net.Sockets.Socket
        Get
            Return client.Client
        End Get
    End Property

    Public ReadOnly Property Connected As Boolean
        Get
            Return client.Client.Connected
        End Get
    End Property

    Public Sub Send(ByVal data() As Byte, ByVal length As Integer, ByVal destination As Net.IPEndPoint)
        client.Send(data, length, destination)
    End Sub

    Public Function Receive(ByRef remote As Net.IPEndPoint) As Byte()
        Try
            Return client.Receive(remote)
        Catch ex As Net.Sockets.SocketException When ex.SocketErrorCode = Net.Sockets.SocketError.TimedOut
            Return New Byte() {}
        End Try
    End Function

    Public Sub Close()
        client.Close()
    End Sub
End Class
End Namespace
