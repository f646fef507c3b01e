Namespace QUALAVEX
    ''' <summary>
    ''' An event of the network probe.
    ''' </summary>
    Public Class clsBranoViaEvent
        Public ReadOnly Property EventText As String

        Public Sub New(ByVal text As String)
            EventText = text
        End Sub
    End Class
End Namespace
