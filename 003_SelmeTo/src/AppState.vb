''' <summary>
''' The tray's state that RegistryTools.ParseArgs sets: RegistryLocation is the registry location the tray was
''' started with, or its default.
''' </summary>
Friend NotInheritable Class AppState
    Public Shared RegistryLocation As String
End Class
