Namespace Utilities
Public Structure PROCESS_INFORMATION
	''' <summary>
	''' The caller owns the handles returned here and must close them.
	''' </summary>
	Public hProcess As Integer
	Public hThread As Integer
	Public dwProcessId As Integer
	Public dwThreadId As Integer
End Structure
End Namespace
