Namespace QUALAVEX
''' <summary>
''' The remote-control tunnels the tunnels page lists, keyed by their target's id: a TunnelSession
''' or a clsTunnel each. No tunnel is opened in this program, so the page says there are none.
''' </summary>
Friend Module TunnelManager
    Public tunneldata As New Hashtable

    ''' <summary>
    ''' A tunnel through a mediator: its ends and the bytes it carried by kind.
    ''' </summary>
    Public Class TunnelSession
        Public Mediator As String = ""
        Public MediatorPort As Integer
        Public PeerAddress As String = ""
        Public RelayPort As Integer
        Public LocalAddress As String = ""
        Public LocalPort As Integer
        Public Traffic As New Dictionary(Of Integer, Long)
        Public Started As Date = Date.Now

        ''' <summary>
        ''' Whole seconds since the session started.
        ''' </summary>
        Public Function GetUptime() As Long
            Return CLng(Math.Floor((Date.Now - Started).TotalSeconds))
        End Function
    End Class
End Module

''' <summary>
''' A tunnel to a peer, direct (UDP or TCP) or through a relay, with its ping figures.
''' </summary>
Public Class clsTunnel
    Public Mediator As String = ""
    Public MediatorPort As Integer
    Public Relay As String = ""
    Public RelayPort As Integer
    Public PeerAddress As String = ""
    Public PeerPort As Integer
    Public UDPPort As Integer
    Public TCPPort As Integer
    Public Version As String = ""
    Public Bandwidth As Long
    Public NumberOfPings As Integer
    Public PingTimeLast As Integer
    Public PingTimeAvg As Integer
    Public TimeStarted As Date = Date.Now
    ''' <summary>
    ''' Seconds since the tunnel opened.
    ''' </summary>
    Public Uptime As Integer
    Public peerRelay As Boolean
    Public PeerTCP As Boolean
End Class
End Namespace
