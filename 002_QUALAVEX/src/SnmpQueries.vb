Imports MeldeLix

Module SnmpQueries
    ''' <summary>
    ''' Runs an SNMP query for the given OID, using version 2 when the version text asks for it.
    ''' </summary>
    ''' <param name="strOID">The OID to query.</param>
    ''' <param name="commString">The community string.</param>
    ''' <param name="ver">The version prefix, then the host to query; leading dashes are trimmed
    ''' off the host.</param>
    ''' <returns>The value returned by the SNMP service.</returns>
    Public Function RunSnmpQuery(ByVal strOID As String, ByVal commString As String, ByVal ver As String) As String

        Dim idx As Integer = 0

        Dim verSnmp = 1

        ' Version 2 is chosen only when the version text starts with the looked-up prefix; any
        ' other text, including empty, keeps version 1.
        If ver.StartsWith(StringTable.GetString(48089)) Then

            verSnmp = 2

        End If

        ' The prefix check sees the raw text, while the service gets the host with leading dashes
        ' trimmed.
        Return SnmpService.GetHostValue(New SnmpAccess(verSnmp, commString), ver.TrimStart("-"c), strOID, idx)

    End Function

#Region " Server commands "
    ' The SNMP commands the server sends take "|"-separated parameters; access is an access
    ' string as SnmpAccess.GetEncodedAccessString gives it.

    ''' <summary>
    ''' SNMPString: "OID|community|host" (the host after the version prefix), through RunSnmpQuery.
    ''' </summary>
    Public Function StringCommand(ByVal parameters As String) As String
        Dim p() As String = parameters.Split("|"c)
        Return RunSnmpQuery(p(0), p(1), p(2))
    End Function

    ''' <summary>
    ''' SNMPWalk: "host|access|base OID". Each object walked is one "OID,value|" record.
    ''' </summary>
    Public Function WalkCommand(ByVal parameters As String) As String
        Dim p() As String = parameters.Split("|"c)
        Dim values As New List(Of clsCollectedDataSnmp)
        SnmpService.WalkHostOids(p(0), SnmpAccess.DecodeAccessString(p(1)), values, p(2))
        Return String.Concat(values.Select(Function(v) CheckString(v.OidValue, ",") & CheckString(v.ToString(), "|")))
    End Function

    ''' <summary>
    ''' NetGetSNMPOID: "host|access|OID", through GetHostValue.
    ''' </summary>
    Public Function GetCommand(ByVal parameters As String, ByRef errorLevel As Integer) As String
        Dim p() As String = parameters.Split("|"c)
        Return SnmpService.GetHostValue(SnmpAccess.DecodeAccessString(p(1)), p(0), p(2), errorLevel)
    End Function

    ''' <summary>
    ''' NetSetSNMPOID: "host|access|OID|value", through SetOidValue; the result is its error code.
    ''' </summary>
    Public Function SetCommand(ByVal parameters As String, ByRef errorLevel As Integer) As String
        Dim p() As String = parameters.Split({"|"c}, 4)
        Dim device As New clsMonitoredDevice With {.IPAddress = p(0)}
        device.SetSnmpAccess(SnmpAccess.DecodeAccessString(p(1)))
        SnmpService.SetOidValue(device, p(2), p(3), errorLevel)
        Return CStr(errorLevel)
    End Function
#End Region

    Private isQueryActive As Boolean = False

    Public FirstRetryDelay As Integer = 0
    Public RetryCount As Integer = 0

End Module
