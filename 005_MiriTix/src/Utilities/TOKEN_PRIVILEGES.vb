Namespace Utilities
''' <summary>
''' Holds one privilege, so the buffer length passed with it is 4 + 12 = 16 bytes.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure TOKEN_PRIVILEGES
    Public PrivilegeCount As Integer
    Public Privileges As LUID_AND_ATTRIBUTES
End Structure
End Namespace
