Namespace Utilities
''' <summary>
''' The reply to SMART_GET_VERSION. bIDEDeviceMap has one bit per IDE device found.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Class GETVERSIONINPARAMS
    Public bVersion As Byte
    Public bRevision As Byte
    Public bReserved As Byte
    Public bIDEDeviceMap As Byte
    Public fCapabilities As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
    Public dwReserved As Integer()
End Class
End Namespace
