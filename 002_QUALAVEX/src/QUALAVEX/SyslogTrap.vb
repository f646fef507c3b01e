' Holds one syslog filter rule and decides whether an incoming message matches it.
' IsAlertableLogMessage applies its checks in sequence (facility, severity, source address, then
' message text), returning False at the first failure and logging which check rejected it; a
' message passing all of them is alertable.
Namespace QUALAVEX
Class SyslogTrap
    Public ID As Integer
    Public Name As String
    Public Address As String
    Public Facility As Integer
    Public Severity As Integer
    Public Comparor As MeldeLix.Constants.modEnums.Comparors
    Public Result As String
    Public EvaluationOrder As Integer

    ''' <summary>
    ''' The comparor arrives as a plain integer and is stored as the enum value; evaluation order
    ''' defaults to 10 when omitted.
    ''' </summary>
    Public Sub New(ByVal lID As Integer, ByVal lAddress As String, ByVal lComparor As Integer, _
                   ByVal lResult As String, ByVal lName As String, ByVal lFacility As Integer, _
                   ByVal lSeverity As Integer, Optional evalOrder As Integer = 10)
        ID = lID
        Name = lName
        Address = lAddress
        Result = lResult
        Comparor = lComparor
        Facility = lFacility
        Severity = lSeverity
        EvaluationOrder = evalOrder
    End Sub

    Public Function IsAlertableLogMessage(logFacility As Integer, logServerity As Integer, logAddress As String, logMessage As String) As Boolean
        LogProbeEvent(LogProbeEvents.ALERTABLE, LogLevels.ALL_MSG, "Testing incoming syslog against filter " & ID.ToString())

        ' A facility or severity of -1 acts as a wildcard and skips that check.
        If (Facility <> -1) AndAlso (Facility <> logFacility) Then
            LogProbeEvent(LogProbeEvents.ALERTABLE, LogLevels.ALL_MSG, String.Format("Trap did not pass facility filter: {0} vs. {1}", Facility, logFacility))
            Return False
        End If
        If (Severity <> -1) AndAlso (Severity <> logServerity) Then
            LogProbeEvent(LogProbeEvents.ALERTABLE, LogLevels.ALL_MSG, String.Format("Trap did not pass severity filter: {0} vs. {1}", Severity, logServerity))
            Return False
        End If

        Dim filterStr As String = Address

        ' An address range is turned into a regular expression so the single Regex test below
        ' handles both ranges and patterns.
        If IpAddressRangeRegexConverter.IsIpAddressRange(filterStr) Then filterStr = IpAddressRangeRegexConverter.IpAddressesToRegex(filterStr)

        ' An empty filter or the escaped literal 0\.0\.0\.0 matches any address.
        If filterStr <> "" AndAlso filterStr <> "0\.0\.0\.0" AndAlso Not Text.RegularExpressions.Regex.IsMatch(logAddress, filterStr) Then
            LogProbeEvent(LogProbeEvents.ALERTABLE, LogLevels.ALL_MSG, String.Format("Trap did not pass address filter: {0} vs. {1}", logAddress, filterStr))
            Return False
        End If

        If Comparor > 0 Then
            ' If the comparor is set, but true comparison is false, return false
            If Not QUALAVEX.modTrackers.CompareResults(Comparor, Result, logMessage) Then
                LogProbeEvent(LogProbeEvents.ALERTABLE, LogLevels.ALL_MSG, "Trap did not pass comparor")
                Return False
            End If
        End If

        Return True
    End Function

End Class
End Namespace
