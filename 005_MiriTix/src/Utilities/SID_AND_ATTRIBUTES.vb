Imports System.Runtime.InteropServices

Namespace Utilities
<StructLayout(LayoutKind.Sequential)>
Public Structure SID_AND_ATTRIBUTES
	''' <summary>
	''' Sid is a pointer, and the SID bytes live in separate unmanaged memory.
	''' </summary>
	Public Sid As IntPtr
	Public Attributes As Integer
End Structure
End Namespace
