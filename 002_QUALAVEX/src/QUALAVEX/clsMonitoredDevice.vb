Namespace QUALAVEX
    ''' <summary>
    ''' A network device that the probe watches.
    ''' </summary>
    Public Class clsMonitoredDevice
    End Class
End Namespace
