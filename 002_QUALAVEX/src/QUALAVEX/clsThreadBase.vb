Namespace QUALAVEX
    ''' <summary>
    ''' A thread of the network probe.
    ''' </summary>
    Public Class clsThreadBase
    End Class
End Namespace
