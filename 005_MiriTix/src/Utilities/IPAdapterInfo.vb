Imports System.Runtime.InteropServices

Namespace Utilities
Public Structure IPAdapterInfo
    ''' <summary>
    ''' NextPointer links to the next adapter; IntPtr.Zero ends the list.
    ''' </summary>
    Public NextPointer As IntPtr
    Public ComboIndex As Integer
    ''' <summary>
    ''' These are fixed-size inline buffers, so SizeConst must match the native layout or later
    ''' fields shift.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
    Public AdapterName As [String]
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)>
    Public Description As [String]
    ''' <summary>
    ''' Only the first AddressLength bytes of Address are meaningful.
    ''' </summary>
    Public AddressLength As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
    Public Address As Byte()
    Public Index As Integer
    Public Type As Integer
    Public DhcpEnabled As Integer
    Public CurrentIPAddress As IntPtr
    Public IPAddressList As IPAddrString
    Public GatewayList As IPAddrString
    Public DhcpServer As IPAddrString
    Public HaveWins As Boolean
    Public PrimaryWinsServer As IPAddrString
    Public SecondaryWinsServer As IPAddrString
    Public LeaseObtained As Integer
    Public LeaseExpires As Integer
End Structure
End Namespace
