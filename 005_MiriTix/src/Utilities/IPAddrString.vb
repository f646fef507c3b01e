Imports System.Runtime.InteropServices

Namespace Utilities
Public Structure IPAddrString
    ''' <summary>
    ''' Address of a following entry in unmanaged memory, which must be marshalled separately.
    ''' </summary>
    Public NextPointer As IntPtr
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>
    Public IPAddressString As [String]
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>
    Public IPMaskString As [String]
    Public Context As Integer
End Structure
End Namespace
