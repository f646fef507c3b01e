' Auto-property record of strings with no behaviour; each property stays Nothing until assigned,
' and no format is checked.
Namespace QUALAVEX.Classes.Models.SignUp
Public Class BiosData
    Public Property BiosManufacturer As String
    Public Property ChassisUUID As String
    Public Property ChassisSerialNumber As String
    Public Property BiosName As String
    Public Property BiosVersion As String
    Public Property BiosFlash As String
    Public Property SystemBiosVersion As String
End Class
End Namespace
