Namespace Utilities
Public Structure ACCESS_ALLOWED_ACE
	Public Header As ACE_HEADER
	Public Mask As Integer
	''' <summary>
	''' SidStart covers only the first four bytes of a variable-length SID that follows.
	''' </summary>
	Public SidStart As Integer
End Structure
End Namespace
