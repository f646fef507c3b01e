Namespace Utilities
''' <summary>
''' The reply to IDENTIFY DEVICE: the driver status followed by the identify sector.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Class SENDCMDOUTPARAMS
    Public cBufferSize As Integer
    Public DriverStatus As DRIVERSTATUS
    Public ids As IDSECTOR
End Class
End Namespace
