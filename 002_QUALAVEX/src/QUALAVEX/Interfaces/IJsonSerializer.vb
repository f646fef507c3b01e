Namespace QUALAVEX.Interfaces
    ''' <summary>
    ''' Turns objects into JSON and back.
    ''' </summary>
    Public Interface IJsonSerializer
        Function GetJson(objectToSerialize As Object) As String
        Function GetObjectFromJson(Of T)(data As String) As T
    End Interface
End Namespace
