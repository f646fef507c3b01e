Namespace Utilities
''' <summary>
''' This layout is received through a low-level keyboard hook's lParam.
''' </summary>
Public Structure KBDLLHOOKSTRUCT
	Public vkCode As Integer
	Public scanCode As Integer
	Public flags As Integer
	Public time As Integer
	Public dwExtraInfo As Integer
End Structure
End Namespace
