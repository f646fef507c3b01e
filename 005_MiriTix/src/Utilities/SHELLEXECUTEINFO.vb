Namespace Utilities
''' <summary>
''' A class, so that ShellExecuteEx gets a pointer to it and hProcess comes back filled.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
Public Class SHELLEXECUTEINFO
    Public cbSize As Integer
    Public fMask As Integer
    Public hwnd As IntPtr
    Public lpVerb As String
    Public lpFile As String
    Public lpParameters As String
    Public lpDirectory As String
    Public nShow As Integer
    Public hInstApp As IntPtr
    Public lpIDList As IntPtr
    Public lpClass As String
    Public hkeyClass As IntPtr
    Public dwHotKey As Integer
    ''' <summary>
    ''' Native hIcon shares this place with hMonitor.
    ''' </summary>
    Public hIcon As IntPtr
    Public hProcess As IntPtr
End Class
End Namespace
