Namespace QUALAVEX
''' <summary>
''' One plugin interface the platform handles. InitializationPluginHostType is the host type passed
''' to Initialize.
''' </summary>
Public Interface IPluginInterfaceDefinition(Of InitializationPluginHostType)

    Property ChechPermission() As Boolean

    Function IsAssignableFrom(objectType As System.Type) As Boolean

    ''' <summary>
    ''' Instances kept by this call are the ones GetInstances returns.
    ''' </summary>
    Function DoInterfaceCheckAndStore(instance As Object) As Boolean

    Function GetInstances() As System.Collections.ICollection

    Sub Initialize(instance As Object, pluginHost As InitializationPluginHostType)


    ''' <summary>
    ''' Indicates the plugin should be decommissioned 
    ''' </summary>
    ''' <param name="instance">The actual plugin instance to decommission</param>
    ''' <remarks>The platform is offloading the plugin; the specific interface definition is indicated; the plugin can/should decomission
    ''' the specified interface as far as the host platform is concerned.  Interfaces other than the one indicated will be removed 
    ''' through subsequent calls to this function</remarks>
    Sub Decomission(instance As Object)

End Interface
End Namespace
