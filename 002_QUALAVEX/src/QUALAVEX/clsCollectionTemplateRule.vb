Namespace QUALAVEX
    ''' <summary>
    ''' One rule of a collection template: what to get from the device, how to read it, and what
    ''' to raise when it compares true.
    ''' </summary>
    Public Class clsCollectionTemplateRule
        Public Property CollectionTemplateId As Integer
        Public Property RuleNum As Integer
        Public Property GetName As String
        Public Property GetCode As Integer
        Public Property RuleArg1 As String
        Public Property RuleArg2 As String
        Public Property RuleArg3 As String
        Public Property RuleArg4 As String
        Public Property CheckInterval As Integer
        Public Property HistoryInterval As Integer
        Public Property IsActive As Boolean
        Public Property ParseAs As Integer
        Public Property ParseSupport As String
        Public Property RequiredSnmpVersion As Integer
        Public Property MonitorInterval As Integer
        Public Property comparisonOperator As Integer
        Public Property comparisonValue As String
        Public Property useExpression As Integer
        Public Property alertID As Integer
        Public Property alertStyleID As Integer
        Public Property ticketCategoryID As Integer
        Public Property reportCategoryID As Integer
        Public Property scriptToRunID As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal collectionTemplateIdValue As Integer)
            CollectionTemplateId = collectionTemplateIdValue
        End Sub

        ''' <summary>
        ''' The stored form: every field in declaration order, joined by "|". Text fields go
        ''' through EvvaLinStringEncode, so a "|" inside them cannot split the record; numbers
        ''' are written invariant and IsActive as True or False. Text that is Nothing comes back
        ''' as "".
        ''' </summary>
        Public Function GetEncodedRule() As String
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Return String.Join("|", New String() {
                CollectionTemplateId.ToString(inv),
                RuleNum.ToString(inv),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(GetName),
                GetCode.ToString(inv),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RuleArg1),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RuleArg2),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RuleArg3),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RuleArg4),
                CheckInterval.ToString(inv),
                HistoryInterval.ToString(inv),
                IsActive.ToString(inv),
                ParseAs.ToString(inv),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(ParseSupport),
                RequiredSnmpVersion.ToString(inv),
                MonitorInterval.ToString(inv),
                comparisonOperator.ToString(inv),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(comparisonValue),
                useExpression.ToString(inv),
                alertID.ToString(inv),
                alertStyleID.ToString(inv),
                ticketCategoryID.ToString(inv),
                reportCategoryID.ToString(inv),
                scriptToRunID.ToString(inv)})
        End Function

        ''' <summary>
        ''' Sets every field from the form GetEncodedRule writes, CollectionTemplateId included. A
        ''' record with fewer fields or a field that does not convert throws.
        ''' </summary>
        Public Sub ParseEncodedRule(ByVal encodedRule As String)
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim fields() As String = encodedRule.Split("|"c)
            CollectionTemplateId = Integer.Parse(fields(0), inv)
            RuleNum = Integer.Parse(fields(1), inv)
            GetName = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(2))
            GetCode = Integer.Parse(fields(3), inv)
            RuleArg1 = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(4))
            RuleArg2 = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(5))
            RuleArg3 = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(6))
            RuleArg4 = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(7))
            CheckInterval = Integer.Parse(fields(8), inv)
            HistoryInterval = Integer.Parse(fields(9), inv)
            IsActive = Boolean.Parse(fields(10))
            ParseAs = Integer.Parse(fields(11), inv)
            ParseSupport = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(12))
            RequiredSnmpVersion = Integer.Parse(fields(13), inv)
            MonitorInterval = Integer.Parse(fields(14), inv)
            comparisonOperator = Integer.Parse(fields(15), inv)
            comparisonValue = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(16))
            useExpression = Integer.Parse(fields(17), inv)
            alertID = Integer.Parse(fields(18), inv)
            alertStyleID = Integer.Parse(fields(19), inv)
            ticketCategoryID = Integer.Parse(fields(20), inv)
            reportCategoryID = Integer.Parse(fields(21), inv)
            scriptToRunID = Integer.Parse(fields(22), inv)
        End Sub
    End Class
End Namespace
