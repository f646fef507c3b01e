' Supplies the tracking key for service-command plugins: the loader assigns the plugin through the
' write-only Instance property, then reads Key, which is that command's CommandNumber, so Key must
' only be read after Instance is set.
Imports EvvaLin.Interfaces
Namespace KeyProviders
Public Class PluginInterfaceServiceCommandKeyProvider
    Implements PluginLoadingHelpers.Interfaces.IPluginInterfaceKeyProvider(Of Integer)
    Public WriteOnly Property Instance As Object Implements Interfaces.IPluginInterfaceKeyProvider(Of Integer).Instance
        Set(value As Object)
            ServiceCommand = value
        End Set
    End Property

    Public ReadOnly Property Key As Integer Implements Interfaces.IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            Return ServiceCommand.CommandNumber
        End Get
    End Property

    Public ServiceCommand As EvvaLin.Interfaces.ISvcCommand
End Class
End Namespace
