Namespace QUALAVEX.BranoViaLibrary
    ''' <summary>
    ''' An IPv4 address and the prefix length of its network, for walking the addresses of a
    ''' network: its range of host addresses (network and broadcast address left out, except in a
    ''' /31 or /32), their number, and the address after another.
    ''' </summary>
    Public Class IPTool
        Private address As Long
        Private prefix As Integer = 32

        Public Sub New(ByVal ip As String)
            setIp(ip)
        End Sub

        Public Function getIp() As String
            Return ToText(address)
        End Function

        Public Sub setIp(ByVal ip As String)
            address = ToNumber(ip)
        End Sub

        Public Sub setNetworkPrefix(ByVal networkPrefix As Integer)
            prefix = networkPrefix
        End Sub

        ''' <summary>
        ''' The number of leading one bits of a dotted mask: 255.255.255.248 gives 29.
        ''' </summary>
        Public Function getNetworkPrefixByMask(ByVal mask As String) As Integer
            Dim bits As Long = ToNumber(mask)
            Dim ones As Integer = 0
            While ones < 32 AndAlso (bits And (1L << (31 - ones))) <> 0
                ones += 1
            End While
            Return ones
        End Function

        ''' <summary>
        ''' The first and the last host address of the network.
        ''' </summary>
        Public Function getNetworkIPRange() As String()
            Dim size As Long = 1L << (32 - prefix)
            Dim network As Long = address - address Mod size
            If prefix >= 31 Then Return {ToText(network), ToText(network + size - 1)}
            Return {ToText(network + 1), ToText(network + size - 2)}
        End Function

        Public Function getMaxNetworkHosts() As Integer
            Dim size As Long = 1L << (32 - prefix)
            Return CInt(If(prefix >= 31, size, size - 2))
        End Function

        ''' <summary>
        ''' The address after ip; after 255.255.255.255 comes 0.0.0.0.
        ''' </summary>
        Public Shared Function getNextIP(ByVal ip As String) As IPTool
            Return New IPTool(ToText((ToNumber(ip) + 1) Mod (1L << 32)))
        End Function

        Private Shared Function ToNumber(ByVal ip As String) As Long
            Dim number As Long = 0
            For Each part As Byte In Net.IPAddress.Parse(ip).GetAddressBytes()
                number = number * 256 + part
            Next
            Return number
        End Function

        Private Shared Function ToText(ByVal number As Long) As String
            Return String.Join(".", New Long() {number >> 24, (number >> 16) And 255, (number >> 8) And 255, number And 255})
        End Function
    End Class
End Namespace
