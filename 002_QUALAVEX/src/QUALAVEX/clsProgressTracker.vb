Namespace QUALAVEX
    ''' <summary>
    ''' The steps of a long probe task, in order, for the probe log.
    ''' </summary>
    Public Class clsProgressTracker
        Public progress_list As New List(Of String)
    End Class
End Namespace
