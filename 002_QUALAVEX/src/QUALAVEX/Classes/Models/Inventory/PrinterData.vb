' Public-field record; Ports and PaperTypes are collection references that stay Nothing until a
' caller assigns them.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class PrinterData
    Public PrinterName As String
    Public Attributes As Integer
    Public Ports As ICollection(Of String)
    Public Resolution As String
    Public ShareName As String
    Public PaperTypes As ICollection(Of String)
    Public User As String
End Class
End Namespace
