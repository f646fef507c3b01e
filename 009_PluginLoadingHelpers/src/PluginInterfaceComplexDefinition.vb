' Tracks plugin instances that implement the consumed interface, keyed by a value that a
' key-provider type extracts, so at most one instance is kept per key. DoInterfaceCheckAndStore
' needs InstanceTracker assigned first. The constructor looks up Initialize, a decommission method
' under three spellings and a Name property on the consumed type once by reflection; Initialize,
' Decomission and GetName then invoke those cached members, and SkipInitDecom can turn both
' lifecycle calls into no-ops.
Imports EvvaLin.Interfaces
Imports PluginLoadingHelpers.Interfaces

Public Class PluginInterfaceComplexDefinition(Of ConsumedEvvaLinInterface, InitializationInterface, KeyType, KeyProviderType As {Interfaces.IPluginInterfaceKeyProvider(Of KeyType), New})
    Implements Interfaces.IPluginInterfaceDefinition(Of InitializationInterface)
    Public Property InstanceTracker As Hashtable

    Public Property LoadingName As String

    Private _CheckPermission As Boolean
    Public Property ChechPermission As Boolean Implements Interfaces.IPluginInterfaceDefinition(Of InitializationInterface).ChechPermission
        Get
            Return _CheckPermission
        End Get
        Set(value As Boolean)
            _CheckPermission = value
        End Set
    End Property
    Public Property SkipInitDecom As Boolean
    Public Function IsAssignableFrom(objectType As System.Type) As Boolean Implements Interfaces.IPluginInterfaceDefinition(Of InitializationInterface).IsAssignableFrom
        Return GetType(ConsumedEvvaLinInterface).IsAssignableFrom(objectType)
    End Function
    Public Sub New()
        ChechPermission = False
        SkipInitDecom = False
        Dim consumedType As Type = GetType(ConsumedEvvaLinInterface)
        ' Each lookup yields Nothing when the member is absent, which later makes the matching
        ' call do nothing; the spellings are tried in order until one matches.
        _initializeMethod = consumedType.GetMethod("Initialize")
        _decommissionMethod = consumedType.GetMethod("Decommision")
        If _decommissionMethod Is Nothing Then
            _decommissionMethod = consumedType.GetMethod("Decomission")
        End If
        If _decommissionMethod Is Nothing Then
            _decommissionMethod = consumedType.GetMethod("Decommission")
        End If
        _nameProperty = consumedType.GetProperty("Name")
    End Sub
    Public Function DoInterfaceCheckAndStore(instance As Object) As Boolean Implements Interfaces.IPluginInterfaceDefinition(Of InitializationInterface).DoInterfaceCheckAndStore
        If (Not GetType(ConsumedEvvaLinInterface).IsAssignableFrom(instance.GetType())) Then
            Return False
        End If

        ' A fresh provider is built per instance, which the New constraint allows; for example, a
        ' service command with CommandNumber 7 yields key 7.
        Dim keySource As New KeyProviderType()
        keySource.Instance = instance

        Dim key = keySource.Key
        ' A later instance with an already stored key is rejected and the first one stays tracked.
        If InstanceTracker.ContainsKey(key) Then
            Return False
        Else
            InstanceTracker.Add(key, instance)
            Return True
        End If
    End Function

    Public Function GetInstances() As ICollection Implements Interfaces.IPluginInterfaceDefinition(Of InitializationInterface).GetInstances
        ' Without a tracker an empty Visual Basic Collection is returned, so callers can still
        ' enumerate.
        If InstanceTracker Is Nothing Then
            Return New Collection
        Else
            Return InstanceTracker.Values
        End If
    End Function
    Private _decommissionMethod As Reflection.MethodInfo
    Public Sub Decomission(ByVal instance As Object) Implements Interfaces.IPluginInterfaceDefinition(Of InitializationInterface).Decomission
        ' DirectCast throws if the instance does not implement the consumed interface; the found
        ' method is called with no arguments.
        If _decommissionMethod IsNot Nothing AndAlso (Not SkipInitDecom) Then
            Dim plugin = DirectCast(instance, ConsumedEvvaLinInterface)
            _decommissionMethod.Invoke(plugin, Nothing)
        End If
    End Sub

    Private _nameProperty As Reflection.PropertyInfo
    Public ReadOnly Property GetName(instance As Object) As String
        Get
            ' Without a Name property the getter returns Nothing instead of throwing.
            If _nameProperty Is Nothing Then Return Nothing
            Return _nameProperty.GetValue(DirectCast(instance, ConsumedEvvaLinInterface), Nothing)
        End Get
    End Property

    Private _initializeMethod As Reflection.MethodInfo
    Public Sub Initialize(ByVal instance As Object, ByVal pluginHost As InitializationInterface) Implements Interfaces.IPluginInterfaceDefinition(Of InitializationInterface).Initialize
        If _initializeMethod IsNot Nothing AndAlso (Not SkipInitDecom) Then
            Dim plugin = DirectCast(instance, ConsumedEvvaLinInterface)
            ' The host is passed as the only argument, so a found Initialize must take exactly one
            ' parameter compatible with the host type.
            _initializeMethod.Invoke(plugin, New Object() {pluginHost})
        End If
    End Sub

    ''' <summary>
    ''' Reports only whether Initialize exists; it ignores SkipInitDecom.
    ''' </summary>
    Public ReadOnly Property HasInitialize As Boolean
        Get
            Return _initializeMethod IsNot Nothing
        End Get
    End Property
End Class
