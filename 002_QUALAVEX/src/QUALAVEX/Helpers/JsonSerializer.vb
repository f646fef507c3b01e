Imports System.Web.Script.Serialization

Imports QUALAVEX.Interfaces

Namespace QUALAVEX.Helpers
    ''' <summary>
    ''' Converts objects to JSON text and back for callers of IJsonSerializer by passing each call
    ''' to one shared JavaScriptSerializer.
    ''' </summary>
    Public Class JsonSerializer
        Implements IJsonSerializer

        ''' <summary>
        ''' One shared instance is used by every JsonSerializer object and every call.
        ''' </summary>
        Private Shared _javaScriptSerializer As New JavaScriptSerializer

        ''' <summary>
        ''' The JSON text comes from the object's public properties and fields, so the shared
        ''' serializer's settings apply to every call.
        ''' </summary>
        Public Function GetJson(objectToSerialize As Object) As String Implements IJsonSerializer.GetJson
            Return _javaScriptSerializer.Serialize(objectToSerialize)
        End Function

        ''' <summary>
        ''' The caller chooses the result type T, and the JSON text is read into a new instance of
        ''' that type.
        ''' </summary>
        Public Function GetObjectFromJson(Of T)(data As String) As T Implements IJsonSerializer.GetObjectFromJson
            Return _javaScriptSerializer.Deserialize(Of T)(data)
        End Function

    End Class
End Namespace
