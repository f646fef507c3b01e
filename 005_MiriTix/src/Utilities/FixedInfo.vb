Namespace Utilities
''' <summary>
''' The native FIXED_INFO that GetNetworkParams writes. DnsServerList holds the first server and
''' links to the rest.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Class FixedInfo
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)>
    Public HostName As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)>
    Public DomainName As String
    Public CurrentDnsServer As IntPtr
    Public DnsServerList As IPAddrString
    Public NodeType As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
    Public ScopeId As String
    Public EnableRouting As Integer
    Public EnableProxy As Integer
    Public EnableDns As Integer
End Class
End Namespace
