Namespace Utilities
Public Structure SECURITY_DESCRIPTOR
    Public Revision As Byte
    Public Sbz1 As Byte
    Public Control As Short
    Public Owner As IntPtr
    Public Group As IntPtr
    ''' <summary>
    ''' Both ACLs are referenced through pointers, not embedded by value.
    ''' </summary>
    Public sACL As IntPtr
    Public Dacl As IntPtr
End Structure
End Namespace
