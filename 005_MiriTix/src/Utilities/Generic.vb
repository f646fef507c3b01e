' Declares managed shapes for Windows native data: TCP and UDP connection rows, SNMP vendor
' details, token elevation, groups and user records, trustees, service-control flags and time-zone
' information. There are no methods. Marshaling attributes fix each layout so it can be copied to
' or from native memory: fixed-size inline strings, and one-byte packing where the native layout
' has no padding. Enums supply the numeric codes these records and related calls use.
Imports System.Runtime.InteropServices 'Uses CharSet, StructLayout, MarshalAs
Namespace Utilities
Public Structure tagPoint
    Dim x As Integer
    Dim y As Integer
End Structure

'The MIB_TCPROW structure contains information that describes a
'Transmission Control Protocol (TCP) connection.
Public Structure _MIB_TCPROW
    Public dwState As Integer
    Public dwLocalAddr As Integer
    Public dwLocalPort As Integer
    Public dwRemoteAddr As Integer
    Public dwRemotePort As Integer
End Structure

'The MIB_TCPTABLE structure contains a table of TCP connections on
'the local computer.
Public Structure _MIB_TCPTABLE
    Public dwNumEntries As Integer

    ''' <summary>
    ''' The structure does not tie this array's length to dwNumEntries, so whoever fills it must
    ''' keep the two in agreement.
    ''' </summary>
    <MarshalAs(UnmanagedType.LPArray)> Public table() As _MIB_TCPROW
End Structure

'The MIB_UDPROW structure contains information that describes a
'User Datagram Protocol (UDP) connection.
Public Structure _MIB_UDPROW
    Public dwLocalAddr As Integer
    Public dwLocalPort As Integer
End Structure

Public Structure VENDORINFO
    ''' <summary>
    ''' ByValTStr embeds a fixed buffer in the structure. With the default Ansi character set this
    ''' is 64 bytes, and longer text is truncated to fit its terminator.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public vendorName As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public vendorContact As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public vendorVersionId As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public vendorVersionDate As String
    Public vendorEnterprise As Integer
End Structure

Public Enum SNMPAPI_TRANSLATE
    SNMPAPI_TRANSLATED = &H0
    SNMPAPI_UNTRANSLATED_V1 = &H1
    SNMPAPI_UNTRANSLATED_V2 = &H2
End Enum

Public Structure TOKEN_ELEVATION
    ''' <summary>
    ''' Nonzero means the token is elevated and zero means it is not, so test for nonzero rather
    ''' than for 1.
    ''' </summary>
    Public TokenIsElevated As Integer
End Structure

Public Enum TOKEN_ELEVATION_TYPE
    TokenElevationNone = 0
    TokenElevationTypeDefault = 1
    TokenElevationTypeFull = 2
    TokenElevationTypeLimited = 3
End Enum

<StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure TOKEN_GROUPS
    ''' <summary>
    ''' Pack:=1 puts Groups directly at byte offset 4 with no padding.
    ''' </summary>
    Dim GroupCount As Integer 'nr of groups

    ''' <summary>
    ''' Only one entry is declared, so just the first group can be read through this field.
    ''' </summary>
    Dim Groups As SID_AND_ATTRIBUTES 'description of groups
End Structure

<StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure TOKEN_USER
    Dim User As SID_AND_ATTRIBUTES
End Structure

Public Structure TOKEN_USER2
    Dim User As SID_AND_ATTRIBUTES
    Dim SID As Byte()
End Structure

<StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure TRUSTEE
    Dim pMultipleTrustee As IntPtr ' (PTRUSTEE)

    Dim MultipleTrusteeOperation As MULTIPLE_TRUSTEE_OPERATION

    Dim TrusteeForm As TRUSTEE_FORM

    Dim TrusteeType As TRUSTEE_TYPE

    Dim ptstrName As IntPtr '(LPTSTR)
End Structure

Public Enum TRUSTEE_FORM
    TRUSTEE_IS_SID = 0
    TRUSTEE_IS_NAME = 1
    TRUSTEE_BAD_FORM = 2
    TRUSTEE_IS_OBJECTS_AND_SID = 3
    TRUSTEE_IS_OBJECTS_AND_NAME = 4
End Enum

''' <summary>
''' These are bit flags and combine with Or. For example, STOP Or SHUTDOWN gives &amp;H5.
''' </summary>
Public Enum ServiceControlAccepted
    SERVICE_ACCEPT_STOP = &H1
    SERVICE_ACCEPT_PAUSE_CONTINUE = &H2
    SERVICE_ACCEPT_SHUTDOWN = &H4
    SERVICE_ACCEPT_PARAMCHANGE = &H8
    SERVICE_ACCEPT_NETBINDCHANGE = &H10
    SERVICE_ACCEPT_HARDWAREPROFILECHANGE = &H20
    SERVICE_ACCEPT_POWEREVENT = &H40
    SERVICE_ACCEPT_SESSIONCHANGE = &H80
End Enum

Public Enum ServiceErrorControl
    SERVICE_ERROR_IGNORE = &H0
    SERVICE_ERROR_NORMAL = &H1
    SERVICE_ERROR_SEVERE = &H2
    SERVICE_ERROR_CRITICAL = &H3
    ''' <summary>
    ''' -1 has the same bit pattern as &amp;HFFFFFFFF and marks that the setting is left unchanged.
    ''' </summary>
    SERVICEERRORCONTROL_NO_CHANGE = -1
End Enum

Public Enum ServiceStartType
    SERVICE_BOOT_START = &H0
    SERVICE_SYSTEM_START = &H1
    SERVICE_AUTO_START = &H2
    SERVICE_DEMAND_START = &H3
    SERVICE_DISABLED = &H4
    SERVICESTARTTYPE_NO_CHANGE = -1
End Enum

Public Enum ServiceStateRequest
    SERVICE_ACTIVE = &H1
    SERVICE_INACTIVE = &H2
    SERVICE_STATE_ALL = &H3
End Enum

''' <summary>
''' With UInteger as the base type, flags combine without sign issues. For example,
''' SERVICE_WIN32_OWN_PROCESS Or SERVICE_INTERACTIVE_PROCESS gives &amp;H110.
''' </summary>
Public Enum ServiceType As UInteger
    SERVICE_KERNEL_DRIVER = &H1
    SERVICE_FILE_SYSTEM_DRIVER = &H2
    SERVICE_WIN32_OWN_PROCESS = &H10
    SERVICE_WIN32_SHARE_PROCESS = &H20
    SERVICE_INTERACTIVE_PROCESS = &H100
End Enum

''' <summary>
''' CharSet.Unicode makes each 32-character name field take 64 bytes inline as UTF-16.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure TIME_ZONE_INFORMATION
    ''' <summary>
    ''' Bias is in minutes, and UTC equals local time plus Bias.
    ''' </summary>
    <MarshalAs(UnmanagedType.I4)> Public Bias As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public StandardName As String
    Public StandardDate As SYSTEMTIME
    <MarshalAs(UnmanagedType.I4)> Public StandardBias As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public DaylightName As String
    Public DaylightDate As SYSTEMTIME
    <MarshalAs(UnmanagedType.I4)> Public DaylightBias As Integer
End Structure


End Namespace
