Namespace Utilities
''' <summary>
''' The ANSI layout of GetVersionExA, 156 bytes; dwOSVersionInfoSize must hold that size.
''' </summary>
Public Structure OSVERSIONINFOEX
    Public dwOSVersionInfoSize As Integer
    Public dwMajorVersion As Integer
    Public dwMinorVersion As Integer
    Public dwBuildNumber As Integer
    Public dwPlatformId As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
    Public szCSDVersion As String
    Public wServicePackMajor As Short
    Public wServicePackMinor As Short
    Public wSuiteMask As Short
    ''' <summary>
    ''' 1 is a workstation, 2 a domain controller and 3 a server.
    ''' </summary>
    Public bProductType As Byte
    Public wReserved As Byte
End Structure
End Namespace
