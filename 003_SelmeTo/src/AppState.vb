''' <summary>
''' The tray's state that RegistryTools.ParseArgs sets: aed is the registry location the tray was
''' started with, or its default.
''' </summary>
Friend NotInheritable Class AppState
    Public Shared aed As String
End Class
