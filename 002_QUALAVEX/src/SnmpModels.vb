''' <summary>
''' Holds SnmpVarBind, a data holder for one SNMP variable binding and the settings used to query
''' it. Either constructor copies its arguments into the public fields as given, with no checks.
''' </summary>
Module SnmpModels
    Public Class SnmpVarBind
        Public ID As Integer
        Public Oid As String
        Public ValueType As Integer
        Public Result As String
        Public Name As String
        Public Value As String
        Public Index As Integer = 0

        Public Community As String = ""

        Public Retries As Integer = 0

        Public Context As String = ""

        Public Offset As Integer = 0

        Public Tag As String = ""

        ''' <summary>
        ''' The long constructor's optional timeout also defaults to 10, so both constructors leave
        ''' this at 10 unless a caller passes another value.
        ''' </summary>
        Public TimeoutSeconds As Integer = 10


        ''' <summary>
        ''' Sets only the six core fields; index, community, retries, context, offset and tag keep
        ''' their declared defaults of 0 or empty text.
        ''' </summary>
        Public Sub New(ByVal idValue As Integer, ByVal oidValue As String, ByVal typeValue As Integer, ByVal resultValue As String, ByVal nameValue As String, ByVal valueText As String)
            ID = idValue
            Name = nameValue
            Oid = oidValue
            Result = resultValue
            ValueType = typeValue
            Value = valueText
        End Sub

        Public Sub New(ByVal idValue As Integer, ByVal oidValue As String, ByVal typeValue As Integer, ByVal resultValue As String, ByVal nameValue As String, ByVal valueText As String, ByVal indexValue As Integer, ByVal communityValue As String, ByVal retriesValue As Integer, ByVal contextValue As String, ByVal offsetValue As Integer, ByVal tagValue As String, Optional ByVal timeoutValue As Integer = 10)
            ID = idValue
            Name = nameValue
            Oid = oidValue
            Result = resultValue
            ValueType = typeValue
            Value = valueText
            Index = indexValue
            Community = communityValue
            Retries = retriesValue
            Context = contextValue
            Offset = offsetValue
            Tag = tagValue
            TimeoutSeconds = timeoutValue

        End Sub


    End Class

End Module
