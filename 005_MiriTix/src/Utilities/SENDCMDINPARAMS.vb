Namespace Utilities
''' <summary>
''' A class, so that DeviceIoControl gets a pointer to it when it is passed ByVal.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Class SENDCMDINPARAMS
    Public cBufferSize As Integer
    Public irDriveRegs As IDEREGS
    Public bDriveNumber As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
    Public bReserved As Byte()
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
    Public dwReserved As Integer()
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)>
    Public bBuffer As Byte()
End Class
End Namespace
