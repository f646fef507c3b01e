Namespace QUALAVEX
''' <summary>
''' Brings a monitor's expected value into the form of the result it is compared with.
''' </summary>
Public NotInheritable Class NormalizeMonitorValues
    ''' <summary>
    ''' For the comparers that read numbers (equals, not equals and the four orderings), an
    ''' expected number written in the invariant culture is rewritten in the current culture when
    ''' the result reads as a number there. Under a comma-decimal culture, result "2,5" and expected
    ''' "1.5" give "1,5"; an expected "1,5" is no invariant number and stays. Otherwise CompareValue
    ''' comes back unchanged.
    ''' </summary>
    Public Shared Function CheckCompareTypes(ByVal InPutValue As String, ByVal CompareType As Integer, ByVal CompareValue As String) As String
        Select Case CType(CompareType, EvvaLinComparer.Comparers)
            Case EvvaLinComparer.Comparers.Equals, EvvaLinComparer.Comparers.NotEquals,
                 EvvaLinComparer.Comparers.GreaterThan, EvvaLinComparer.Comparers.LessThan,
                 EvvaLinComparer.Comparers.GreaterThanOrEqual, EvvaLinComparer.Comparers.LessThanOrEqual
                Dim number As Double
                If Double.TryParse(InPutValue, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, number) AndAlso
                   Double.TryParse(CompareValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                    Return number.ToString(Globalization.CultureInfo.CurrentCulture)
                End If
        End Select
        Return CompareValue
    End Function
End Class
End Namespace
