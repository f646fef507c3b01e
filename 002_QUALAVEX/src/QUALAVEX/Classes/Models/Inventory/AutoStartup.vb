' Plain public-field record that pairs a definition identifier with a name, a value and a file
' name.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class AutoStartup
    Public AutoStartupDefinitionId As Integer
    Public Name As String
    Public Value As String
    Public FileName As String
End Class
End Namespace
