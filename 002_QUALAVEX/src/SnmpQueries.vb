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

    Private isQueryActive As Boolean = False

    Public FirstRetryDelay As Integer = 0
    Public RetryCount As Integer = 0

End Module
