Namespace Utilities
''' <summary>
''' These are the point coordinates used by MOUSEHOOKSTRUCT.
''' </summary>
Public Structure PT
	Public x As Integer
	Public y As Integer
End Structure
End Namespace
