' Defines the filter record for incoming SNMP traps and the test that decides whether a trap
' matches it. One of two constructors fills a record, and IsAlertableTrap then checks its address,
' OID and comparison fields against one trap's values, passing numeric and text comparisons to
' modTrackers.CompareResults. The alert action, message and evaluation order are only stored here.
Namespace QUALAVEX
Module modSNMPTrap
    Public Class SNMPTrap
        Public ID As Integer
        Public Address As String
        Public ComparorCode As Integer
        Public Result, Name As String
        Public OID As String
        Public AlertActionId As Integer = 0
        Public AlertMessage As String = ""
        Public GenericCompare As Integer = 0
        Public GenericResult As String = ""
        Public SpecificCompare As Integer = 0
        Public SpecificResult As String = ""
        ''' <summary>
        ''' Defaults to 10, the same as the optional constructor argument, so both constructors give
        ''' a filter the same order when none is specified.
        ''' </summary>
        Public EvaluationOrder As Integer = 10

        ''' <summary>
        ''' Leaves the generic and specific comparors at 0, so IsAlertableTrap skips those two tests
        ''' for filters built this way.
        ''' </summary>
        Public Sub New(ByVal lID As Integer, ByVal lAddress As String, ByVal lComparor As Integer, ByVal lResult As String, ByVal lName As String, ByVal lOID As String)
            ID = lID
            Name = lName
            Address = lAddress
            Result = lResult
            ComparorCode = lComparor
            OID = lOID
        End Sub

        Public Sub New(ByVal lID As Integer, ByVal lAddress As String, ByVal lComparor As Integer, ByVal lResult As String, ByVal lName As String, ByVal lOID As String, argActionId As Integer, argAlertMessage As String, _
                       argGenericCompare As Integer, argGenericResult As String, _
                       argSpecificCompare As Integer, argSpecificResult As String, _
                       Optional argEvaluationOrder As Integer = 10)
            ID = lID
            Name = lName
            Address = lAddress
            Result = lResult
            ComparorCode = lComparor
            OID = lOID
            AlertActionId = argActionId
            AlertMessage = argAlertMessage
            GenericCompare = argGenericCompare
            GenericResult = argGenericResult
            SpecificCompare = argSpecificCompare
            SpecificResult = argSpecificResult
            EvaluationOrder = argEvaluationOrder
        End Sub

        ''' <summary>
        ''' The trap counterpart of SyslogTrap.IsAlertableLogMessage. Filters are checked in the
        ''' order sender address, OID (the trap's OID or one below it; empty takes any), generic
        ''' and specific numbers, then the variables' text; a comparor of zero or less skips its
        ''' test, and the first test that fails returns False.
        ''' </summary>
        Public Function IsAlertableTrap(trapAddress As String, trapOid As String, trapGeneric As Integer, trapSpecific As Integer, trapValues As String) As Boolean
            LogProbeEvent(ProbeConstants.ProbeLogSection.SnmpTraps, LogLevels.ALL_MSG, "Testing incoming trap against filter " & ID.ToString())

            Dim filterStr As String = Address
            If IpAddressRangeRegexConverter.IsIpAddressRange(filterStr) Then filterStr = IpAddressRangeRegexConverter.IpAddressesToRegex(filterStr)
            If filterStr <> "" AndAlso filterStr <> "0\.0\.0\.0" AndAlso Not Text.RegularExpressions.Regex.IsMatch(trapAddress, filterStr) Then Return False

            ' The dot appended to OID keeps prefix matches on whole arcs. With OID 1.3.6.1.4, trap
            ' OIDs 1.3.6.1.4 and 1.3.6.1.4.1.9 pass, but 1.3.6.1.45 fails.
            If OID <> "" AndAlso trapOid <> OID AndAlso Not trapOid.StartsWith(OID & ".") Then Return False
            ' Trap numbers are turned into text first, so CompareResults decides how a value such
            ' as "6" relates to GenericResult.
            If GenericCompare > 0 AndAlso Not modTrackers.CompareResults(GenericCompare, GenericResult, trapGeneric.ToString()) Then Return False
            If SpecificCompare > 0 AndAlso Not modTrackers.CompareResults(SpecificCompare, SpecificResult, trapSpecific.ToString()) Then Return False
            If ComparorCode > 0 AndAlso Not modTrackers.CompareResults(ComparorCode, Result, trapValues) Then Return False

            Return True
        End Function
    End Class
End Module
End Namespace
