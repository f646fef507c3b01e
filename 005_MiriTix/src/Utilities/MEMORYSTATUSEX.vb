Namespace Utilities
Public Structure MEMORYSTATUSEX
    ''' <summary>
    ''' dwLength must hold the structure size, 64 bytes. The sizes below are in bytes.
    ''' </summary>
    Public dwLength As Integer
    Public dwMemoryLoad As Integer
    Public ullTotalPhys As ULong
    Public ullAvailPhys As ULong
    Public ullTotalPageFile As ULong
    Public ullAvailPageFile As ULong
    Public ullTotalVirtual As ULong
    Public ullAvailVirtual As ULong
    Public ullAvailExtendedVirtual As ULong
End Structure
End Namespace
