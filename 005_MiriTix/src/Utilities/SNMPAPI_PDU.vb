Namespace Utilities
Public Enum SNMPAPI_PDU As Integer
    ''' <summary>
    ''' The values run consecutively from 160 through 167.
    ''' </summary>
    SNMP_PDU_GET = 160
    SNMP_PDU_GETNEXT = 161
    SNMP_PDU_RESPONSE = 162
    SNMP_PDU_SET = 163
    SNMP_PDU_V1TRAP = 164
    SNMP_PDU_GETBULK = 165
    SNMP_PDU_INFORM = 166
    SNMP_PDU_TRAP = 167
End Enum
End Namespace
