' Holds one backup job history record; every field except the integer BackupType, times included,
' is kept as an unparsed string.
Namespace QUALAVEX.Models.Inventory
    Public Class ShadowProtectHistory
        Public Property JobId As String
        Public Property StartTime As String
        Public Property EndTime As String
        Public Property Source As String
        Public Property Destination As String
        Public Property BackupType As Integer
        Public Property Status As String
        Public Property Events As String
    End Class
End Namespace
