' Public-field record with no logic; Timestamp is stored as a string, so any date handling is left
' to callers.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class EventLogData
    Public EventId As Long
    Public LogName As String
    Public Message As String
    Public Source As String
    Public Timestamp As String
    Public Type As Integer
End Class
End Namespace
