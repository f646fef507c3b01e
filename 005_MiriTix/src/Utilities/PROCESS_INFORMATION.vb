Namespace Utilities
Public Structure PROCESS_INFORMATION
	''' <summary>
	''' The caller owns the handles returned here and must close them.
	''' </summary>
	Public hProcess As IntPtr
	Public hThread As IntPtr
	Public dwProcessId As Integer
	Public dwThreadId As Integer
End Structure
End Namespace
