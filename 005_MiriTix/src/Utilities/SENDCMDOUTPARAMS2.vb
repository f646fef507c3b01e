Namespace Utilities
''' <summary>
''' The reply to a SMART read: the driver status followed by the raw 512-byte data sector.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Class SENDCMDOUTPARAMS2
    Public cBufferSize As Integer
    Public DriverStatus As DRIVERSTATUS
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
    Public buffer As Byte()
End Class
End Namespace
