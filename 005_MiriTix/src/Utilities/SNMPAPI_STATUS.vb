Namespace Utilities
''' <summary>
''' WinSNMP calls return one of these; after a failure SnmpGetLastError gives the reason.
''' </summary>
Public Enum SNMPAPI_STATUS As Integer
    SNMPAPI_FAILURE = 0
    SNMPAPI_SUCCESS = 1
End Enum
End Namespace
