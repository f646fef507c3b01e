Namespace Utilities
Public Structure ACL
	Public AclRevision As Byte
	Public Sbz1 As Byte
	Public AclSize As UShort
	''' <summary>
	''' AceCount gives how many ACEs follow this header.
	''' </summary>
	Public AceCount As UShort
	Public Sbz2 As UShort
End Structure
End Namespace
