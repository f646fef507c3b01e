Namespace QUALAVEX
    ''' <summary>
    ''' A probe transmission kept for sending again.
    ''' </summary>
    Public Class ProbeEntry
    End Class
End Namespace
