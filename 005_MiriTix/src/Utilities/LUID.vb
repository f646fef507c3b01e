Imports System.Runtime.InteropServices

Namespace Utilities
''' <summary>
''' Pack 1 keeps the eight bytes contiguous inside privilege structures.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure LUID
	Public LowPart As Integer
	Public HighPart As Integer
End Structure
End Namespace
