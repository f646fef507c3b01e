Namespace QUALAVEX
Friend Class clsCollectedDataGroup
    Inherits clsCollectedData

    ' For collecting a group of related data - like Windows Update items, system events, command shells, etc
    Private nvcDataCollection As Specialized.NameValueCollection = Nothing
    Private intCommandCode As Integer = 0
#Region "Object Properties"
    Public Property CommandCode() As Integer
        Get
            Return intCommandCode
        End Get
        Set(ByVal Value As Integer)
            intCommandCode = Value
        End Set
    End Property
    Public Property DataCollection() As Specialized.NameValueCollection
        Get
            Return nvcDataCollection
        End Get
        Set(ByVal value As Specialized.NameValueCollection)
            nvcDataCollection = value
            ' Assigning a collection restamps the collection time, so TDELTA counts from the
            ' latest assignment.
            Me.MarkCollectionTime()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Does nothing until DataCollection is set. Repeated calls replace TDELTA rather than adding a
    ''' second value.
    ''' </summary>
    Public Sub UpdateDeltaTime()
        ' Update the time difference between when it was collected and when it was actualy sent
        If nvcDataCollection IsNot Nothing Then
            Dim ts As TimeSpan = DateTime.Now - Me.dateCollectionDateTime
            nvcDataCollection.Set("TDELTA", ts.TotalSeconds.ToString)
        End If
    End Sub

End Class
End Namespace
