' Auto-property aggregate that nests a PowerProfileData and a BiosData instance; both stay Nothing
' until assigned, so readers must check them before use.
Namespace QUALAVEX.Classes.Models.SignUp
Public Class MacSignUpData
    Public Property OldComputerId As String
    Public Property OperatingSystem As String
    Public Property OperatingSystemVersion As String
    ''' <summary>
    ''' Memory total is held as a string rather than as a number.
    ''' </summary>
    Public Property TotalMemory As String
    Public Property UserAccounts As String
    Public Property RouterIPAddress As String
    Public Property Name As String
    Public Property User As String
    Public Property DNSInformation As String
    Public Property MacAddress As String
    Public Property PowerProfileData As PowerProfileData
    Public Property BiosData As BiosData
    Public Property LocalIPAddress As String
End Class
End Namespace
