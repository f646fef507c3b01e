Imports System.Runtime.InteropServices

Namespace Utilities
<StructLayout(LayoutKind.Explicit)>
Public Structure SMIVUNION
    ''' <summary>
    ''' All fields overlay offset zero, and the type field in SMIVALUE selects which one is valid.
    ''' </summary>
    <FieldOffset(0)>
    Public sNumber As Integer
    <FieldOffset(0)>
    Public uNumber As UInteger
    <FieldOffset(0)>
    Public hNumber As Long
    <FieldOffset(0)>
    Public str As SMIOCTETS
    <FieldOffset(0)>
    Public oid As SMIOID
    <FieldOffset(0)>
    Public empty As Byte
End Structure
End Namespace
