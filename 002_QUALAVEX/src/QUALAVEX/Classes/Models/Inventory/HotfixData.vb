' Auto-property container with no behaviour; every value is stored exactly as assigned, with no
' validation or defaults.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class HotFixData
    Public Property HotFixID As String
    Public Property KBID As String
    Public Property Title As String
    ''' <summary>
    ''' Category is numeric while CategoryName holds text, and nothing here keeps the two
    ''' consistent.
    ''' </summary>
    Public Property Category As Integer
    Public Property Restart As Integer
    Public Property Uninstall As Boolean
    ''' <summary>
    ''' The date is kept as a string, so nothing parses it or checks its format.
    ''' </summary>
    Public Property DateAdded As String
    Public Property DownloadURL As String
    Public Property FileName As String
    Public Property Description As String
    Public Property SupportURL As String
    Public Property Severity As String
    Public Property CategoryName As String
    Public Property PatchType As String
    Public Property Switches As String
    Public Property Bulletin As String
End Class
End Namespace
