Namespace QUALAVEX
    ''' <summary>
    ''' A command the server sent the probe.
    ''' </summary>
    Public Class clsProbeCommand
    End Class
End Namespace
