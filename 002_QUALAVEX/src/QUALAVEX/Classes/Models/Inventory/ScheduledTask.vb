' Public-field record; RunRepeatedly, DaysOfWeek and Interactive are plain Integers, so callers
' decide what their values mean.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class ScheduledTask
    Public TaskId As Integer
    Public JobId As Integer
    Public Command As String
    Public StartTime As String
    Public RunRepeatedly As Integer
    Public DaysOfWeek As Integer
    Public Interactive As Integer
    Public TaskName As String
End Class
End Namespace
