Namespace Interfaces
''' <summary>
''' Gives the key under which a plugin instance is tracked: set Instance, then read Key.
''' </summary>
Public Interface IPluginInterfaceKeyProvider(Of KeyType)
    WriteOnly Property Instance As Object
    ReadOnly Property Key As KeyType
End Interface
End Namespace
