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
        ''' The name SaveSettings saves cuu under.
        ''' </summary>
        Public Shared ReadOnly Property PluginVersions As Hashtable
            Get
                Return cuu
            End Get
        End Property
        ''' <summary>
        ''' The name SaveSettings saves cuv under.
        ''' </summary>
        Public Shared ReadOnly Property PluginUpdateTimes As Hashtable
            Get
                Return cuv
            End Get
        End Property
    End Class
End Namespace
