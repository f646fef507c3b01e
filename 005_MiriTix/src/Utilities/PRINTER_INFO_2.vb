Imports System.Runtime.InteropServices

Namespace Utilities
''' <summary>
''' Field order must match the native PRINTER_INFO_2 layout, and the strings are pointers rather
''' than inline text.
''' </summary>
Public Structure PRINTER_INFO_2
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pServerName As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pPrinterName As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pShareName As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pPortName As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pDriverName As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pComment As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pLocation As String
    Public pDevMode As IntPtr
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pSepFile As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pPrintProcessor As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pDatatype As String
    <MarshalAs(UnmanagedType.LPTStr)>
    Public pParameters As String
    ''' <summary>
    ''' The security descriptor is held as IntPtr because it is variable length.
    ''' </summary>
    Public pSecurityDescriptor As IntPtr
    Public Attributes As Integer
    Public Priority As Integer
    Public DefaultPriority As Integer
    Public StartTime As Integer
    Public UntilTime As Integer
    ''' <summary>
    ''' Status is a bit field, and zero means no status bits are set.
    ''' </summary>
    Public Status As Integer
    Public cJobs As Integer
    Public AveragePPM As Integer
End Structure
End Namespace
