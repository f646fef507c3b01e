Namespace QUALAVEX
    ''' <summary>
    ''' The agent's plugin tables, keyed by plugin name.
    ''' </summary>
    Public Class clsPlugin
        ''' <summary>
        ''' The loaded plugins by the parts of the agent they serve: gather plugins by their
        ''' configuration number, inventory plugins and inventory overrides in load order.
        ''' </summary>
        Public ReadOnly GatherPlugin As New Dictionary(Of Integer, EvvaLin.Interfaces.IGather)
        Public ReadOnly InventoryPlugin As New List(Of EvvaLin.Interfaces.IInventory)
        Public ReadOnly InvOveridePlugin As New List(Of EvvaLin.Interfaces.IInvOverride)

        ''' <summary>
        ''' Last run time of each plugin, as loaded from the registry.
        ''' </summary>
        Public Shared PluginLastRunTimes As Hashtable
        ''' <summary>
        ''' Next update time of each plugin, as loaded from the registry.
        ''' </summary>
        Public Shared PluginNextUpdateTimes As Hashtable
        ''' <summary>
        ''' The name SaveSettings saves PluginLastRunTimes under.
        ''' </summary>
        Public Shared ReadOnly Property PluginVersions As Hashtable
            Get
                Return PluginLastRunTimes
            End Get
        End Property
        ''' <summary>
        ''' The name SaveSettings saves PluginNextUpdateTimes under.
        ''' </summary>
        Public Shared ReadOnly Property PluginUpdateTimes As Hashtable
            Get
                Return PluginNextUpdateTimes
            End Get
        End Property
    End Class
End Namespace
