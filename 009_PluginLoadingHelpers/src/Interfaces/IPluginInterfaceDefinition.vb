' Contract for checking whether a plugin type fits one consumed interface, recording accepted
' instances, and running their initialize and decommission steps with a host object.
Namespace Interfaces
Public Interface IPluginInterfaceDefinition(Of InitializationPluginHostType)
    Property ChechPermission As Boolean
    Function IsAssignableFrom(objectType As Type) As Boolean
    Function DoInterfaceCheckAndStore(instance As Object) As Boolean
    Function GetInstances() As ICollection
    Sub Initialize(instance As Object, pluginHost As InitializationPluginHostType)
    Sub Decomission(instance As Object)
End Interface
End Namespace
