Namespace QUALAVEX
    ''' <summary>
    ''' The steps of a long probe task, in order, for the probe log.
    ''' </summary>
    Public Class clsProgressTracker
        Public progress_list As New List(Of String)

        Public Sub AddProgressText(ByVal text As String)
            progress_list.Add(text)
        End Sub

        ''' <summary>
        ''' The steps, one a line.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Join(Environment.NewLine, progress_list)
        End Function
    End Class
End Namespace
