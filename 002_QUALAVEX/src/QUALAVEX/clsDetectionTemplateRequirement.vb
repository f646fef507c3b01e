Namespace QUALAVEX
    ''' <summary>
    ''' One requirement of a detection template.
    ''' </summary>
    Public Class clsDetectionTemplateRequirement
        Public Property UniqueId As Integer
        Public Property RuleNumber As Integer
        Public Property RequirementName As String
        Public Property RuleCode As Integer
        Public Property RuleArg1 As String
        Public Property RuleArg2 As String
        Public Property RuleArg3 As String
        Public Property RuleArg4 As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal uniqueIdValue As Integer)
            UniqueId = uniqueIdValue
        End Sub

        ''' <summary>
        ''' The stored form: every field in declaration order, joined by "|". Text fields go
        ''' through EvvaLinStringEncode, so a "|" inside them cannot split the record; numbers
        ''' are written invariant. Text that is Nothing comes back as "".
        ''' </summary>
        Public Function GetEncodedRule() As String
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Return String.Join("|", New String() {
                UniqueId.ToString(inv),
                RuleNumber.ToString(inv),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RequirementName),
                RuleCode.ToString(inv),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RuleArg1),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RuleArg2),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RuleArg3),
                MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(RuleArg4)})
        End Function

        ''' <summary>
        ''' Sets every field from the form GetEncodedRule writes, UniqueId included. A record with
        ''' fewer fields or a field that does not convert throws.
        ''' </summary>
        Public Sub ParseEncodedRule(ByVal encodedRule As String)
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim fields() As String = encodedRule.Split("|"c)
            UniqueId = Integer.Parse(fields(0), inv)
            RuleNumber = Integer.Parse(fields(1), inv)
            RequirementName = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(2))
            RuleCode = Integer.Parse(fields(3), inv)
            RuleArg1 = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(4))
            RuleArg2 = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(5))
            RuleArg3 = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(6))
            RuleArg4 = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(fields(7))
        End Sub
    End Class
End Namespace
