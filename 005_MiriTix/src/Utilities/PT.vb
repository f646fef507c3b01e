Namespace Utilities
''' <summary>
''' These are the point coordinates used by MOUSEHOOKSTRUCT.
''' </summary>
Public Structure PT
	Public x As Long
	Public y As Long
End Structure
End Namespace
