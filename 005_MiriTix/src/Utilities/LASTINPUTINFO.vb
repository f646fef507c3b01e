Namespace Utilities
Public Structure LASTINPUTINFO
	''' <summary>
	''' cbSize must be set to this structure's size, 8 bytes, before GetLastInputInfo.
	''' </summary>
	Public cbSize As UInteger
	Public dwTime As UInteger
End Structure
End Namespace
