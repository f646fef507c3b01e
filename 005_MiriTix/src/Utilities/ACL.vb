Namespace Utilities
Public Structure ACL
	Public AclRevision As Byte
	Public Sbz1 As Byte
	Public AclSize As Integer
	''' <summary>
	''' AceCount gives how many ACEs follow this header.
	''' </summary>
	Public AceCount As Integer
	Public Sbz2 As Integer
End Structure
End Namespace
