Namespace Utilities
''' <summary>
''' The ATA task-file registers sent with a drive command, one byte each.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure IDEREGS
    Public bFeaturesReg As Byte
    Public bSectorCountReg As Byte
    Public bSectorNumberReg As Byte
    Public bCylLowReg As Byte
    Public bCylHighReg As Byte
    Public bDriveHeadReg As Byte
    Public bCommandReg As Byte
    Public bReserved As Byte
End Structure
End Namespace
