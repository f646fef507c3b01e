Namespace Utilities
''' <summary>
''' The ANSI layout that Process32First and Process32Next fill.
''' </summary>
Public Structure PROCESSENTRY32
    Public dwSize As Integer
    Public cntUsage As Integer
    Public th32ProcessID As Integer
    Public th32DefaultHeapID As IntPtr
    Public th32ModuleID As Integer
    Public cntThreads As Integer
    Public th32ParentProcessID As Integer
    Public pcPriClassBase As Integer
    Public dwFlags As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
    Public szExeFile As String
End Structure
End Namespace
