' Declares an empty handler class with only a parameterless constructor.
Namespace QUALAVEX
Public Class clsTFTPHandler

    Public Sub New()
    End Sub

End Class
End Namespace
