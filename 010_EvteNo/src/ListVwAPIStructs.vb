' Declares fixed layouts for Windows TCP and UDP connection rows, a TCP table and a point, for
' native calls; every field is a 32-bit Integer to match the native sizes.
Option Strict Off
Option Explicit On

Friend Structure _MIB_TCPROW
    Friend dwState As Integer
    Friend dwLocalAddr As Integer
    Friend dwLocalPort As Integer
    Friend dwRemoteAddr As Integer
    Friend dwRemotePort As Integer
End Structure
''' <summary>
''' dwNumEntries comes before the rows, as in the native table header that counts them.
''' </summary>
Friend Structure _MIB_TCPTABLE
    Friend dwNumEntries As Integer
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray)> Friend table() As _MIB_TCPROW
End Structure

Friend Structure _MIB_UDPROW
    Friend dwLocalAddr As Integer
    Friend dwLocalPort As Integer
End Structure
Friend Structure tagPoint
    Friend x As Integer
    Friend y As Integer
End Structure
