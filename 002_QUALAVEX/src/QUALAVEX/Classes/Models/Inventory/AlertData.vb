' Mutable record of public fields with no logic, grouping an agent identifier, two counters, a
' text payload and a flag.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class AlertData
    Public AgentId As Integer
    Public Failed As Integer
    Public FailCount As Integer
    Public Data As String
    Public IsSyncAlert As Boolean
End Class
End Namespace
