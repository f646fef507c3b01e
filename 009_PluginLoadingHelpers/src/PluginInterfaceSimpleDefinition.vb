' Same role as the keyed definition, but keeps accepted plugin instances in a plain list, treating
' an instance as a duplicate only when the list already contains an equal object. Reflection
' lookups of Initialize, a decommission method and Name happen once in the constructor, and the
' lifecycle calls and GetName reuse them. InstanceTracker must be assigned before instances are
' stored.
Imports EvvaLin.Interfaces
Imports PluginLoadingHelpers.Interfaces

Public Class PluginInterfaceSimpleDefinition(Of ConsumedEvvaLinInterface, InitializationInterface)
    Implements Interfaces.IPluginInterfaceDefinition(Of InitializationInterface)
    Public Property InstanceTracker As ArrayList

    Public Property LoadingName As String

    Private _CheckPermission As Boolean
    Public Property ChechPermission As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).ChechPermission
        Get
            Return _CheckPermission
        End Get
        Set(value As Boolean)
            _CheckPermission = value
        End Set
    End Property

    ''' <summary>
    ''' Not set in the constructor, so it starts False and lifecycle calls run unless a caller sets
    ''' it.
    ''' </summary>
    Public Property SkipInitDecom As Boolean

    Public Function IsAssignableFrom(objectType As System.Type) As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).IsAssignableFrom
        Return GetType(ConsumedEvvaLinInterface).IsAssignableFrom(objectType)
    End Function
    Public Sub New()
        ChechPermission = False
        Dim consumedType As Type = GetType(ConsumedEvvaLinInterface)
        _initializeMethod = consumedType.GetMethod("Initialize")
        ' Spellings are tried in a different order than in the keyed definition; the first method
        ' present wins.
        _decommissionMethod = consumedType.GetMethod("Decommision")
        If _decommissionMethod Is Nothing Then
            _decommissionMethod = consumedType.GetMethod("Decommission")
        End If
        If _decommissionMethod Is Nothing Then
            _decommissionMethod = consumedType.GetMethod("Decomission")
        End If
        _nameProperty = consumedType.GetProperty("Name")
    End Sub
    Public Function DoInterfaceCheckAndStore(instance As Object) As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).DoInterfaceCheckAndStore
        If Not GetType(ConsumedEvvaLinInterface).IsAssignableFrom(instance.GetType()) Then
            Return False
        End If

        ' Contains compares with Equals, so with default reference equality the same object added
        ' twice is rejected while distinct instances of one plugin class are all kept.
        If InstanceTracker.Contains(instance) Then
            Return False
        Else
            InstanceTracker.Add(instance)
            Return True
        End If
    End Function
    Public Function GetInstances() As System.Collections.ICollection Implements IPluginInterfaceDefinition(Of InitializationInterface).GetInstances
        ' Returns the live list itself, which is Nothing if never assigned.
        Return InstanceTracker
    End Function
    Private _decommissionMethod As System.Reflection.MethodInfo
    Public Sub Decomission(instance As Object) Implements IPluginInterfaceDefinition(Of InitializationInterface).Decomission
        If _decommissionMethod IsNot Nothing AndAlso (Not SkipInitDecom) Then
            Dim plugin = DirectCast(instance, ConsumedEvvaLinInterface)
            _decommissionMethod.Invoke(plugin, Nothing)
        End If
    End Sub

    Private _nameProperty As System.Reflection.PropertyInfo
    Public ReadOnly Property GetName(instance As Object) As String
        Get
            If _nameProperty Is Nothing Then Return Nothing
            ' Returns Nothing when the consumed type has no Name property.
            Return _nameProperty.GetValue(DirectCast(instance, ConsumedEvvaLinInterface), Nothing)
        End Get
    End Property
    Private _initializeMethod As System.Reflection.MethodInfo
    Public Sub Initialize(instance As Object, pluginHost As InitializationInterface) Implements IPluginInterfaceDefinition(Of InitializationInterface).Initialize
        ' Skipped when no Initialize was found or SkipInitDecom is set; otherwise the host is
        ' passed as the single argument.
        If _initializeMethod IsNot Nothing AndAlso (Not SkipInitDecom) Then
            Dim plugin = DirectCast(instance, ConsumedEvvaLinInterface)
            _initializeMethod.Invoke(plugin, New Object() {pluginHost})
        End If
    End Sub
    Public ReadOnly Property HasInitialize As Boolean
        Get
            Return _initializeMethod IsNot Nothing
        End Get
    End Property
End Class
