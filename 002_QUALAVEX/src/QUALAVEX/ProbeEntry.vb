Namespace QUALAVEX
    ''' <summary>
    ''' A probe transmission kept for sending again: ServiceState's name for the upload cache's
    ''' clsCollectedDataGroup, whose DataCollection its Parameters are.
    ''' </summary>
    Friend Class ProbeEntry
        Inherits clsCollectedDataGroup

        Public Property Parameters As Specialized.NameValueCollection
            Get
                Return DataCollection
            End Get
            Set(ByVal value As Specialized.NameValueCollection)
                DataCollection = value
            End Set
        End Property
    End Class
End Namespace
