Imports PluginLoadingHelpers
Imports PluginLoadingHelpers.Interfaces
Imports Xunit

Public Class PluginLoadingHelpersTests

    Public Interface IFakePlugin
        ReadOnly Property Number As Integer
    End Interface

    Public Class FakePlugin
        Implements IFakePlugin
        Public Property Number As Integer Implements IFakePlugin.Number
    End Class

    Public Class FakeKeyProvider
        Implements IPluginInterfaceKeyProvider(Of Integer)
        Private _plugin As IFakePlugin
        Public WriteOnly Property Instance As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
            Set(value As Object)
                _plugin = DirectCast(value, IFakePlugin)
            End Set
        End Property
        Public ReadOnly Property Key As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
            Get
                Return _plugin.Number
            End Get
        End Property
    End Class

    <Fact>
    Public Sub ComplexDefinitionKeepsTheFirstImplementationPerKey()
        Dim definition As New PluginInterfaceComplexDefinition(Of IFakePlugin, Object, Integer, FakeKeyProvider) With {.InstanceTracker = New Hashtable()}
        Dim first As New FakePlugin With {.Number = 7}
        Assert.True(definition.DoInterfaceCheckAndStore(first))
        Assert.False(definition.DoInterfaceCheckAndStore(New FakePlugin With {.Number = 7}))
        Assert.False(definition.DoInterfaceCheckAndStore("not a plugin"))
        Assert.Equal({first}, definition.GetInstances().Cast(Of Object)())
    End Sub

    <Fact>
    Public Sub SimpleDefinitionKeepsEachImplementationOnce()
        Dim definition As New PluginInterfaceSimpleDefinition(Of IFakePlugin, Object) With {.InstanceTracker = New ArrayList()}
        Dim plugin As New FakePlugin()
        Assert.True(definition.DoInterfaceCheckAndStore(plugin))
        Assert.False(definition.DoInterfaceCheckAndStore(plugin))
        Assert.False(definition.DoInterfaceCheckAndStore(New Object()))
        Assert.Equal({plugin}, definition.GetInstances().Cast(Of Object)())
    End Sub

End Class
