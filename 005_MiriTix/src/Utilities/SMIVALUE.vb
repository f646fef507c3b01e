Imports System.Runtime.InteropServices

Namespace Utilities
<StructLayout(LayoutKind.Explicit)>
Public Structure SMIVALUE
    <FieldOffset(0)>
    Public type As SNMPAPI_SYNTAX
    ''' <summary>
    ''' Offset 4 places the value union right after the four-byte syntax tag.
    ''' </summary>
    <FieldOffset(4)>
    Public val As SMIVUNION
End Structure
End Namespace
