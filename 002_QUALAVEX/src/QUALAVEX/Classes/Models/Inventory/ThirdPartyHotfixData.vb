' Two-property record that pairs an identifier with an installed version string.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class ThirdPartyHotFixData
    Public Property HotFixId As String
    Public Property InstalledVersion As String
End Class
End Namespace
