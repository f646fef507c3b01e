Namespace Utilities
Public Structure FlashWInfo
    ''' <summary>
    ''' cbSize must hold the marshalled size of this structure before the call.
    ''' </summary>
    Public cbSize As Integer
    Public hwnd As IntPtr
    Public dwFlags As Integer
    Public uCount As Integer
    Public dwTimeout As Integer
End Structure
End Namespace
