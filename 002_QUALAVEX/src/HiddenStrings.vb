' Stand-ins for the tables of hidden strings that the program reads its texts through and that
' are not in the repo: each lookup gives its id as text (fmf(229930) gives "229930") and decodes
' nothing.

Public NotInheritable Class StringTable
    Public Shared Function fmf(ByVal id As Integer) As String
        Return id.ToString()
    End Function

    Public Shared Function GetString(ByVal id As Integer) As String
        Return id.ToString()
    End Function

    Public Shared Function Lookup(ByVal id As Integer) As String
        Return id.ToString()
    End Function

    Public Shared Function awa(ByVal id As Integer) As String
        Return id.ToString()
    End Function
End Class

Public NotInheritable Class ob
    Public Shared Function fvh(ByVal id As Integer) As String
        Return id.ToString()
    End Function

    Public Shared Function fvm(ByVal id As Integer) As String
        Return id.ToString()
    End Function

    Public Shared Function fui(ByVal id As Integer) As String
        Return id.ToString()
    End Function
End Class

Public NotInheritable Class td
    Public Shared Function ifc(ByVal id As Integer) As String
        Return id.ToString()
    End Function
End Class

Public NotInheritable Class L10N
    Public Shared Function GetString(ByVal id As Integer) As String
        Return id.ToString()
    End Function
End Class
