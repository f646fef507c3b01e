' Public-field record of process details with no behaviour.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class ProcessData
    Public Name As String
    Public ProcessId As Integer
    Public Priority As Integer
    Public CreationDate As String
    Public ProcessPath As String
    ''' <summary>
    ''' CPUTime is a Double and MemorySize is a Long, unlike the Integer fields above.
    ''' </summary>
    Public CPUTime As Double
    Public MemorySize As Long
    Public Arguments As String
    Public Modules As String
End Class
End Namespace
