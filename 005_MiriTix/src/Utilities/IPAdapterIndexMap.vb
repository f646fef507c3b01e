Namespace Utilities
''' <summary>
''' The native IP_ADAPTER_INDEX_MAP: an adapter index and its UTF-16 name of up to 128 characters.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Public Structure IPAdapterIndexMap
    Public Index As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
    Public Name As String
End Structure
End Namespace
