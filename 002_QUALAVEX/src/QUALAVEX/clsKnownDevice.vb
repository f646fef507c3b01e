Namespace QUALAVEX
    ''' <summary>
    ''' A device the server has told the probe about.
    ''' </summary>
    Public Class clsKnownDevice
        Public Property UniqueId As Integer
        Public Property GUID As String
        Public Property ParentGUID As String
        Public Property DeviceName As String
        Public Property DefaultCollection As Integer
        Public Property KnowledgeCodes As String
    End Class
End Namespace
