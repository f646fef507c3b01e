Namespace QUALAVEX
    ''' <summary>
    ''' An event of the network probe.
    ''' </summary>
    Public Class clsBranoViaEvent
    End Class
End Namespace
