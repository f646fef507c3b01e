' Holds one string identifier, which the constructor sets so that a new instance never starts out
' as Nothing.
Namespace QUALAVEX.Classes.Models.Inventory
Public Class AsioAgentInformation
    Public Sub New()
        AsioId = String.Empty
    End Sub

    Public Property AsioId As String
End Class
End Namespace
