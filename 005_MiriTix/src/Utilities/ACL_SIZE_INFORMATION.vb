Namespace Utilities
Public Structure ACL_SIZE_INFORMATION
	Public AceCount As Integer
	''' <summary>
	''' Bytes in use plus bytes free equal the ACL's total size.
	''' </summary>
	Public AclBytesInUse As Integer
	Public AclBytesFree As Integer
End Structure
End Namespace
