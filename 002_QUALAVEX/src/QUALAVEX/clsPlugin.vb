Namespace QUALAVEX
    ''' <summary>
    ''' The agent's plugin tables, keyed by plugin name.
    ''' </summary>
    Public Class clsPlugin
        ''' <summary>
        ''' Last run time of each plugin, as loaded from the registry.
        ''' </summary>
        Public Shared cuu As Hashtable
        ''' <summary>
        ''' Next update time of each plugin, as loaded from the registry.
        ''' </summary>
        Public Shared cuv As Hashtable
        ''' <summary>
        ''' Version of each plugin, as saved to the registry.
        ''' </summary>
        Public Shared PluginVersions As Hashtable
        ''' <summary>
        ''' Update time of each plugin, as saved to the registry.
        ''' </summary>
        Public Shared PluginUpdateTimes As Hashtable
    End Class
End Namespace
