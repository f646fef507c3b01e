Namespace QUALAVEX.Interfaces
    ''' <summary>
    ''' A record that tells which of its fields differ from the same record as stored: each one
    ''' that differs, under its field name, with this record's value.
    ''' </summary>
    Public Interface IDifferences
        Function GetDifferences(ByVal databaseObject As Object) As System.Collections.Specialized.NameValueCollection
    End Interface
End Namespace
