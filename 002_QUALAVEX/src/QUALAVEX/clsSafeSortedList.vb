Namespace QUALAVEX
    ''' <summary>
    ''' A sorted list of the probe's devices and sessions.
    ''' </summary>
    Public Class clsSafeSortedList
    End Class
End Namespace
