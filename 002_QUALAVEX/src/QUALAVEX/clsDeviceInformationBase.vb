Namespace QUALAVEX
''' <summary>
''' Base for per-device information, bound to its owning device at construction.
''' </summary>
Friend Class clsDeviceInformationBase
    Private refMonitoredDevice As clsMonitoredDevice = Nothing

    Public Sub New(ByVal parent_device As clsMonitoredDevice)
        ' Keep a back-pointer to the device that contains us
        refMonitoredDevice = parent_device
    End Sub
    Public ReadOnly Property ParentMonitoredDevice() As clsMonitoredDevice
        Get
            Return refMonitoredDevice
        End Get
    End Property

    ''' <summary>
    ''' The base versions do nothing, so a subclass that skips an override adds nothing.
    ''' </summary>
    Public Overridable Sub ProbeDevice()
        ' Override to collect specific information
    End Sub

    Public Overridable Sub AddSpecificInformation(ByRef sb As System.Text.StringBuilder)
        ' OverrideThis is how we get device information

    End Sub

End Class
End Namespace
