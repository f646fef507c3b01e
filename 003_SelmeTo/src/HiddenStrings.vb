' Stand-in for the table of hidden strings that the tray reads its texts through and that is not
' in the repo: each lookup gives its id as text (awa(16639) gives "16639") and decodes nothing.

Friend NotInheritable Class StringTable
    Public Shared Function awa(ByVal id As Integer) As String
        Return id.ToString()
    End Function
End Class
