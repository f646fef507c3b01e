Namespace Utilities
Public Structure HOSTENT
	Public hName As Integer
	Public hAliases As Integer
	Public hAddrType As Short
	''' <summary>
	''' hLength gives the byte length of each address listed through hAddrList.
	''' </summary>
	Public hLength As Short
	Public hAddrList As Integer
End Structure
End Namespace
