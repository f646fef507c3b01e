Namespace Utilities
Public Enum SNMPAPI_RETRANSMIT As Integer
    ''' <summary>
    ''' Zero is the default, so an unset value means retransmission is off.
    ''' </summary>
    SNMPAPI_OFF = 0
    SNMPAPI_ON = 1
End Enum
End Namespace
