' Mirrors Win32 structures, enums and flag values in managed form so they can be passed to and
' read back from native calls through platform invoke. Most structures use sequential layout, so
' fields sit in memory in declaration order with the platform's normal alignment; the two LUID
' types use Pack:=1 to remove padding. SMIVALUE and SMIVUNION use explicit offsets to model a C
' union, with a type tag choosing which overlapping member is meaningful. Pointer fields are
' IntPtr and resolve only through Marshal calls, while strings are either inlined as fixed
' character arrays (ByValTStr) or marshaled as pointers (LPTStr).
Imports System.Runtime.InteropServices

Namespace SelmeTo
''' <summary>
''' The first four bytes are Revision, Sbz1 and Control; the pointers follow, padded to offset 8 on
''' 64-bit processes.
''' </summary>
<StructLayout(LayoutKind.Sequential)> Friend Structure SECURITY_DESCRIPTOR
    Friend Revision As Byte
    Friend Sbz1 As Byte
    Friend Control As Int16
    Friend Owner As IntPtr
    Friend Group As IntPtr
    Friend sACL As IntPtr
    Friend Dacl As IntPtr
End Structure

''' <summary>
''' The eight-byte header that begins an ACL; its ACEs follow directly in the same buffer, and
''' AclSize counts header plus ACEs.
''' </summary>
<StructLayout(LayoutKind.Sequential)> Friend Structure ACL
    Friend AclRevision As Byte
    Friend Sbz1 As Byte
    Friend AclSize As Int16
    Friend AceCount As Int16
    Friend Sbz2 As Int16
End Structure

''' <summary>
''' AclBytesInUse plus AclBytesFree together cover the ACL's allocated size.
''' </summary>
<StructLayout(LayoutKind.Sequential)> Friend Structure ACL_SIZE_INFORMATION
    Friend AceCount As Int32
    Friend AclBytesInUse As Int32
    Friend AclBytesFree As Int32
End Structure

<StructLayout(LayoutKind.Sequential)> Friend Structure ACE_HEADER
    Friend AceType As Byte
    Friend AceFlags As Byte
    Friend AceSize As Int16
End Structure

''' <summary>
''' SidStart holds only the first four bytes of the SID, which runs on past the structure, so the
''' SID begins at offset 8 and Header.AceSize counts the whole SID.
''' </summary>
<StructLayout(LayoutKind.Sequential)> Friend Structure ACCESS_ALLOWED_ACE
    Friend Header As ACE_HEADER
    Friend Mask As Int32
    Friend SidStart As Int32
End Structure

''' <summary>
''' Pack:=1 keeps this at 8 bytes; the 64-bit value is HighPart shifted left 32 and added to
''' LowPart.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)> Friend Structure LUID
    Friend LowPart As Int32
    Friend HighPart As Int32
End Structure

''' <summary>
''' With Pack:=1 this is 12 bytes with no trailing padding, so arrays of it stay contiguous.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)> Friend Structure LUID_AND_ATTRIBUTES
    Friend pLuid As LUID
    Friend Attributes As Int32
End Structure
<StructLayout(LayoutKind.Sequential)> Friend Structure SID_AND_ATTRIBUTES
    Friend Sid As IntPtr
    Friend Attributes As Int32
End Structure

''' <summary>
''' cbSize must hold the structure size, 8 bytes, before the query; dwTime is a tick count, so idle
''' time is current ticks minus dwTime, e.g. 50000 - 47000 = 3000 ms, using unsigned subtraction to
''' survive wraparound.
''' </summary>
<StructLayout(LayoutKind.Sequential)> Friend Structure LASTINPUTINFO
    Friend cbSize As UInt32
    Friend dwTime As UInt32
End Structure
''' <summary>
''' Values are single bits combined with Or, e.g. OWNER plus DACL gives 5.
''' </summary>
Friend Enum SECURITY_INFORMATION
    OWNER_SECURITY_INFORMATION = &H00000001
    GROUP_SECURITY_INFORMATION = &H00000002
    DACL_SECURITY_INFORMATION = &H00000004
    SACL_SECURITY_INFORMATION = &H00000008
    PROTECTED_DACL_SECURITY_INFORMATION = &H80000000
    PROTECTED_SACL_SECURITY_INFORMATION = &H40000000
    UNPROTECTED_DACL_SECURITY_INFORMATION = &H20000000
    UNPROTECTED_SACL_SECURITY_INFORMATION = &H10000000
End Enum
<Flags()> Friend Enum SLGP_FLAGS
    '  Return the short (8.3 format) path
    SLGP_SHORTPATH = &H1
    '  Return the universal naming convention (UNC) path
    SLGP_UNCPRIORITY = &H2
    '  Return the raw path.
    SLGP_RAWPATH = &H4
End Enum
Friend Enum MULTIPLE_TRUSTEE_OPERATION
    NO_MULTIPLE_TRUSTEE = 0
    TRUSTEE_IS_IMPERSONATE = 1
End Enum

'
'	from winspool.h
'

<StructLayout(LayoutKind.Sequential)> Structure DEVMODE
    ' from winspool.h
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Friend dmDeviceName As String
    ''' <summary>
    ''' dmSize should give this structure's byte size, and dmFields bits mark which later members
    ''' hold valid data.
    ''' </summary>
    Friend dmSpecVersion As Int16
    Friend dmDriverVersion As Int16
    Friend dmSize As Int16
    Friend dmDriverExtra As Int16
    Friend dmFields As Int32
    'dev mode
    Friend dmOrientation As Int16
    Friend dmPaperSize As Int16
    Friend dmPaperLength As Int16
    Friend dmPaperWidth As Int16
    Friend dmScale As Int16
    Friend dmCopies As Int16
    Friend dmDefaultSource As Int16
    Friend dmPrintQuality As Int16

    '  printer
    Friend dmColor As Int16
    Friend dmDuplex As Int16
    Friend dmYResolution As Int16
    Friend dmTTOption As Int16
    Friend dmCollate As Int16
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Friend dmFormName As String
    Friend dmUnusedPadding As Int16
    Friend dmBitsPerPel As Int32
    Friend dmPelsWidth As Int32
    Friend dmPelsHeight As Int32

    '  display
    Friend dmDisplayFlags As Int32
    Friend dmDisplayFrequency As Int32
End Structure

<StructLayout(LayoutKind.Sequential)> Structure PRINTER_DEFAULTS
    Friend pDatatype As String
    Friend pDevMode As IntPtr
    ''' <summary>
    ''' Takes PrinterAccessRights values; pDatatype and pDevMode may be left empty to request the
    ''' printer's defaults.
    ''' </summary>
    Friend DesiredAccess As Int32
End Structure

Enum PrinterAccessRights
    PRINTER_ACCESS_ADMINISTER = &H4
    PRINTER_ACCESS_USE = &H8
    STANDARD_RIGHTS_REQUIRED = &HF0000
    ''' <summary>
    ''' Evaluates to &amp;HF0000 Or &amp;H4 Or &amp;H8 = &amp;HF000C.
    ''' </summary>
    PRINTER_ALL_ACCESS = STANDARD_RIGHTS_REQUIRED Or PRINTER_ACCESS_ADMINISTER Or PRINTER_ACCESS_USE
End Enum

Enum Printer_Control_Commands
    PRINTER_SET_DEFAULT = 0
    PRINTER_CONTROL_PAUSE = 1
    PRINTER_CONTROL_RESUME = 2
    PRINTER_CONTROL_PURGE = 3
    PRINTER_CONTROL_SET_STATUS = 4
    PRINTER_CONTROL_TESTPAGE = 5
End Enum

Structure PRINTER_INFO_2
    <MarshalAs(UnmanagedType.LPTStr)> Public pServerName As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pPrinterName As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pShareName As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pPortName As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pDriverName As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pComment As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pLocation As String
    ''' <summary>
    ''' Points at a native DEVMODE and has to be read with Marshal.PtrToStructure rather than used
    ''' directly.
    ''' </summary>
    Public pDevMode As IntPtr
    <MarshalAs(UnmanagedType.LPTStr)> Public pSepFile As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pPrintProcessor As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pDatatype As String
    <MarshalAs(UnmanagedType.LPTStr)> Public pParameters As String
    Public pSecurityDescriptor As IntPtr
    Public Attributes As Integer
    Public Priority As Integer
    Public DefaultPriority As Integer
    Public StartTime As Integer
    Public UntilTime As Integer
    Public Status As Integer
    Public cJobs As Integer
    Public AveragePPM As Integer
End Structure

'
'	from kernel32.h - CreateProcess
'

Structure PROCESS_INFORMATION
    ''' <summary>
    ''' Both handles belong to the caller and stay open until closed explicitly.
    ''' </summary>
    Dim hProcess As IntPtr
    Dim hThread As IntPtr
    Dim dwProcessId As Int32
    Dim dwThreadId As Int32
End Structure

Structure FILETIME
    ''' <summary>
    ''' The two halves form one 64-bit count of 100-nanosecond intervals, high half shifted left 32.
    ''' </summary>
    Public dwLowDateTime As UInt32
    Public dwHighDateTime As UInt32
End Structure

'
'	Some kernel(?) stuff 
'

Friend Enum ServiceType As UInt32
    SERVICE_KERNEL_DRIVER = &H1
    SERVICE_FILE_SYSTEM_DRIVER = &H2
    ''' <summary>
    ''' Values combine with Or, e.g. own process with interactive gives &amp;H110.
    ''' </summary>
    SERVICE_WIN32_OWN_PROCESS = &H10
    SERVICE_WIN32_SHARE_PROCESS = &H20
    SERVICE_INTERACTIVE_PROCESS = &H100

End Enum

Friend Structure SERVICE_STATUS
    Public ServiceType As ServiceType
    Public CurrentState As CurrentState
    Public ControlsAccepted As UInt32
    Public Win32ExitCode As UInt32
    Public ServiceSpecificExitCode As UInt32
    ''' <summary>
    ''' CheckPoint grows during a pending operation, and WaitHint gives the milliseconds expected
    ''' before the next change.
    ''' </summary>
    Public CheckPoint As UInt32
    Public WaitHint As UInt32
End Structure 'SERVICE_STATUS

'
'	From [winnetwk.h] and [Winwlx.h]
'
Structure NETRESOURCE
    Dim dwScope As Int32
    Dim dwType As Int32
    Dim dwDisplayType As Int32
    Dim dwUsage As Int32
    <MarshalAs(UnmanagedType.LPTStr)> Dim lpLocalName As String
    <MarshalAs(UnmanagedType.LPTStr)> Dim lpRemoteName As String
    <MarshalAs(UnmanagedType.LPTStr)> Dim lpComment As String
    <MarshalAs(UnmanagedType.LPTStr)> Dim lpProvider As String
End Structure

Structure SECURITY_ATTRIBUTES
    ''' <summary>
    ''' nLength must be set to this structure's size; bInheritHandle is a 4-byte Win32 BOOL where
    ''' nonzero means true.
    ''' </summary>
    Dim nLength As Int32
    Dim lpSecurityDescriptor As IntPtr
    Dim bInheritHandle As Int32
End Structure

Structure HOSTENT
    Dim hName As Int32
    Dim hAliases As Int32
    Dim hAddrType As Int16
    Dim hLength As Int16
    Dim hAddrList As Int32
End Structure

Structure IPAddrString
    ''' <summary>
    ''' Links to the next entry of a native list, with zero ending it.
    ''' </summary>
    Friend NextPointer As IntPtr
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Friend IPAddressString As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Friend IPMaskString As String
    Friend Context As Int32
End Structure

'
'Flash window
'
Structure FlashWInfo
    ''' <summary>
    ''' cbSize must be the structure size; uCount is how many flashes and dwTimeout the milliseconds
    ''' between them, 0 meaning the cursor blink rate.
    ''' </summary>
    Friend cbSize As Integer
    Friend hwnd As IntPtr
    Friend dwFlags As Integer
    Friend uCount As Integer
    Friend dwTimeout As Integer
End Structure

'
'Hooks
'

Structure MOUSEHOOKSTRUCT
    Dim pt As PT
    Dim HWND As IntPtr
    Dim wHitTestCode As Integer
    Dim dwExtraInfo As IntPtr
End Structure

Structure RECT
    ''' <summary>
    ''' Right and bottom are exclusive, so width is right minus left, e.g. 110 - 10 = 100.
    ''' </summary>
    Friend left As Integer
    Friend top As Integer
    Friend right As Integer
    Friend bottom As Integer
End Structure


Structure KBDLLHOOKSTRUCT
    Public vkCode As Integer
    Public scanCode As Integer
    Public flags As Integer
    Public time As Integer
    Public dwExtraInfo As Integer
End Structure

Structure SMIOCTETS

    ''' <summary>
    ''' Byte count of the buffer at octets, which is not null terminated.
    ''' </summary>
    Friend size As UInt32
    Friend octets As IntPtr
End Structure

Structure SMIOID

    Friend size As UInt32
    Friend dwords As IntPtr

End Structure
<StructLayout(LayoutKind.Explicit)> _
Structure SMIVALUE
    <FieldOffset(0)> _
    Friend type As SNMPAPI_SYNTAX
    <FieldOffset(4)> _
    Friend val As SMIVUNION

End Structure

<StructLayout(LayoutKind.Explicit)> _
Structure SMIVUNION

    ''' <summary>
    ''' Every member starts at offset 0, so reading one that type does not select reinterprets the
    ''' other's bytes.
    ''' </summary>
    <FieldOffset(0)> _
    Friend sNumber As Int32

    <FieldOffset(0)> _
    Friend uNumber As UInt32
    
    <FieldOffset(0)> _
    Friend hNumber As Int64
    
    <FieldOffset(0)> _
    Friend str As SMIOCTETS
    
    <FieldOffset(0)> _
    Friend oid As SMIOID
    
    <FieldOffset(0)> _
    Friend empty As Byte
End Structure
Enum SNMPAPI_TRANSLATE As Integer
    ''' <summary>
    ''' Members take implicit values 0, 1 and 2.
    ''' </summary>
    SNMPAPI_TRANSLATED
    SNMPAPI_UNTRANSLATED_V1
    SNMPAPI_UNTRANSLATED_V2
End Enum
Enum SNMPAPI_PDU As Integer
    SNMP_PDU_GET = &HA0
    SNMP_PDU_GETNEXT = &HA1
    SNMP_PDU_RESPONSE = &HA2
    SNMP_PDU_SET = &HA3
    SNMP_PDU_V1TRAP = &HA4
    SNMP_PDU_GETBULK = &HA5
    SNMP_PDU_INFORM = &HA6
    SNMP_PDU_TRAP = &HA7
End Enum
Enum SNMPAPI_SYNTAX As Integer
    SNMP_SYNTAX_SEQUENCE = &H30
    SNMP_SYNTAX_INT = &H2
    ''' <summary>
    ''' Shares &amp;H2 with SNMP_SYNTAX_INT, so converting 2 back to a name may give either one.
    ''' </summary>
    SNMP_SYNTAX_INT32 = &H2
    SNMP_SYNTAX_BITS = &H3
    SNMP_SYNTAX_OCTETS = &H4
    SNMP_SYNTAX_NULL = &H5
    SNMP_SYNTAX_OID = &H6
    SNMP_SYNTAX_IPADDR = &H40
    SNMP_SYNTAX_CNTR32 = &H41
    SNMP_SYNTAX_GAUGE32 = &H42
    SNMP_SYNTAX_TIMETICKS = &H43
    SNMP_SYNTAX_OPAQUE = &H44
    SNMP_SYNTAX_NSAPADDR = &H45
    SNMP_SYNTAX_CNTR64 = &H46
    SNMP_SYNTAX_UINT32 = &H47
    SNMP_SYNTAX_NOSUCHOBJECT = &H80
    SNMP_SYNTAX_NOSUCHINSTANCE = &H81
    SNMP_SYNTAX_ENDOFMIBVIEW = &H82
End Enum

Enum SNMPAPI_RETRANSMIT As Integer
    SNMPAPI_OFF
    SNMPAPI_ON
End Enum
End Namespace
