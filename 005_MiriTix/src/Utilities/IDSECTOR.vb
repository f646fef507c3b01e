Namespace Utilities
''' <summary>
''' The 512 bytes of ATA IDENTIFY DEVICE data. The text fields hold two characters per word in
''' swapped order, padded with spaces.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure IDSECTOR
    Public wGenConfig As Short
    Public wNumCyls As Short
    Public wReserved As Short
    Public wNumHeads As Short
    Public wBytesPerTrack As Short
    Public wBytesPerSector As Short
    Public wSectorsPerTrack As Short
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
    Public wVendorUnique As Short()
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
    Public sSerialNumber As Char()
    Public wBufferType As Short
    Public wBufferSize As Short
    Public wECCSize As Short
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
    Public sFirmwareRev As Char()
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=40)>
    Public sModelNumber As Char()
    Public wMoreVendorUnique As Short
    Public wDoubleWordIO As Short
    Public wCapabilities As Short
    Public wReserved1 As Short
    Public wPIOTiming As Short
    Public wDMATiming As Short
    Public wBS As Short
    Public wNumCurrentCyls As Short
    Public wNumCurrentHeads As Short
    Public wNumCurrentSectorsPerTrack As Short
    Public ulCurrentSectorCapacity As Integer
    Public wMultSectorStuff As Short
    Public ulTotalAddressableSectors As Integer
    Public wSingleWordDMA As Short
    Public wMultiWordDMA As Short
    ''' <summary>
    ''' Words 64 to 255, so that the whole sector fits.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=384)>
    Public bReserved As Byte()
End Structure
End Namespace
