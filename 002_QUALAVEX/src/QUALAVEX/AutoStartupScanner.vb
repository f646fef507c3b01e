Namespace QUALAVEX
    ''' <summary>
    ''' Holds the startup definitions the settings load and save.
    ''' </summary>
    Public Class AutoStartupScanner
        ''' <summary>
        ''' One startup item, stored as one registry subkey.
        ''' </summary>
        Public Class StartupDefinition
            Public Property Id As Integer
            Public Property Kind As Integer
            Public Property Path As String
            Public Property Flags As Integer

            Public Sub New(ByVal itemId As Integer, ByVal itemKind As Integer, ByVal itemPath As String, ByVal itemFlags As Integer)
                Id = itemId
                Kind = itemKind
                Path = itemPath
                Flags = itemFlags
            End Sub
        End Class
    End Class
End Namespace
