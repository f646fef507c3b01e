Namespace QUALAVEX
    ''' <summary>
    ''' A check channel the agent keeps.
    ''' </summary>
    Public Class ChannelRecord
        Public Property Name As String
        Public Property ID As Integer
        Public Property Address As String
        Public Property Port As Integer
        Public Property Result As String
        Public Property ChannelType As Integer
        Public Property Options As String
    End Class
End Namespace
