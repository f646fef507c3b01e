Namespace Utilities
Public Structure SECURITY_DESCRIPTOR
    Public Revision As Byte
    Public Sbz1 As Byte
    Public Control As Long
    Public Owner As Long
    Public Group As Long
    ''' <summary>
    ''' Both ACL headers are embedded by value, not referenced through pointers.
    ''' </summary>
    Public sACL As ACL
    Public Dacl As ACL
End Structure
End Namespace
