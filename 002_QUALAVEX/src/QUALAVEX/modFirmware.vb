' Reads raw system firmware tables through the Windows GetSystemFirmwareTable call, and turns a
' four-character provider signature into the integer that call expects.
Option Strict On

Namespace QUALAVEX
Friend Module ModFirmware

    Function GetFirmProvider(ByVal Name As String) As Integer
        If Name.Length <> 4 Then Return 0

        Dim b1 As String = Hex(Asc(Name.Substring(0, 1)))
        Dim b2 As String = Hex(Asc(Name.Substring(1, 1)))
        Dim b3 As String = Hex(Asc(Name.Substring(2, 1)))
        Dim b4 As String = Hex(Asc(Name.Substring(3, 1)))
        ' For "ABCD", the hex codes 41, 42, 43 and 44 give &H41424344.
        Dim Value As String = "&H" & b1 & b2 & b3 & b4
        Return CInt(Value)
    End Function

    Function GetFirmware(ByVal FirmwareID As Integer, ByVal TableiD As Integer) As Byte()
        ' The first call passes no buffer to learn the required size. If it returns zero, the
        ' array below is empty.
        Dim Bytes2 As Integer = LibWrap.GetSystemFirmwareTable(FirmwareID, TableiD, Nothing, 0)
        Dim Buffer2(Bytes2 - 1) As Byte
        LibWrap.GetSystemFirmwareTable(FirmwareID, TableiD, Buffer2, Bytes2)
        Return Buffer2
    End Function

End Module
End Namespace
