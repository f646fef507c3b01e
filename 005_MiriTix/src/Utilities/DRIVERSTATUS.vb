Namespace Utilities
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure DRIVERSTATUS
    Public bDriverError As Byte
    Public bIDEError As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
    Public bReserved As Byte()
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
    Public dwReserved As Integer()
End Structure
End Namespace
