Namespace Utilities
Public Structure ACE_HEADER
	Public AceType As Byte
	Public AceFlags As Byte
	''' <summary>
	''' AceSize counts the whole ACE in bytes, header included.
	''' </summary>
	Public AceSize As Short
End Structure
End Namespace
