Imports System.Runtime.InteropServices

Namespace Utilities
Public Structure NETRESOURCE
	Public dwScope As Integer
	Public dwType As Integer
	Public dwDisplayType As Integer
	Public dwUsage As Integer
	''' <summary>
	''' LPTStr marshals each string as a pointer, and Nothing passes a null pointer.
	''' </summary>
	<MarshalAs(UnmanagedType.LPTStr)>
	Public lpLocalName As String
	<MarshalAs(UnmanagedType.LPTStr)>
	Public lpRemoteName As String
	<MarshalAs(UnmanagedType.LPTStr)>
	Public lpComment As String
	<MarshalAs(UnmanagedType.LPTStr)>
	Public lpProvider As String
End Structure
End Namespace
