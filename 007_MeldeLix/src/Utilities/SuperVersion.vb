Namespace Utilities
''' <summary>
''' A software version as a definition states it ("1.0.0"); it keeps the text it was given.
''' </summary>
Public Class SuperVersion
    Private ReadOnly _versionText As String

    Public Sub New(ByVal versionText As String)
        _versionText = versionText
    End Sub

    Public Overrides Function ToString() As String
        Return _versionText
    End Function
End Class
End Namespace
