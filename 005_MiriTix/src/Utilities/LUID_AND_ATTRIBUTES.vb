Imports System.Runtime.InteropServices

Namespace Utilities
''' <summary>
''' Pack 1 gives 12 bytes, eight for the LUID plus four for attributes, with no padding.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure LUID_AND_ATTRIBUTES
	Public pLuid As LUID
	Public Attributes As Integer
End Structure
End Namespace
