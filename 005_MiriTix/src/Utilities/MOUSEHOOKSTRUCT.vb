Namespace Utilities
''' <summary>
''' This layout is received through a mouse hook's lParam.
''' </summary>
Public Structure MOUSEHOOKSTRUCT
	Public pt As PT
	Public HWND As IntPtr
	Public wHitTestCode As Integer
	Public dwExtraInfo As IntPtr
End Structure
End Namespace
