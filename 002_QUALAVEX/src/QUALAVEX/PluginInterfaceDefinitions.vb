' Two generic definitions wrap a plugin interface given as the type parameter
' ConsumedEvvaLinInterface and track the plugin instances accepted for it. The constructor looks
' up, by reflection, an initialize method, a decommission method and a name property on that
' interface and caches them. DoInterfaceCheckAndStore accepts an object only if it implements the
' interface and is not already tracked. The complex variant keys instances in a Hashtable by a key
' from KeyProviderType, while the simple variant keeps them in an ArrayList. Neither constructor
' creates the tracker, so InstanceTracker must be assigned before any instance is stored.
#Region "Imports"
Imports EvvaLin.Interfaces
Imports EvvaLin.Interfaces.Plugin
#End Region ' Imports

Namespace QUALAVEX
Public Class PluginInterfaceComplexDefinition(Of ConsumedEvvaLinInterface,
                                                  InitializationInterface,
                                                  KeyType,
                                                  KeyProviderType As {IPluginInterfaceKeyProvider(Of KeyType), New})
    Implements IPluginInterfaceDefinition(Of InitializationInterface)

    ''' <summary>
    ''' Maps KeyProviderType.Key to the instance. It may be Nothing until assigned; GetInstances
    ''' copes with that, but DoInterfaceCheckAndStore does not.
    ''' </summary>
    Private m_InstanceTracker As Hashtable
    Public Property InstanceTracker() As Hashtable
        Get
            Return Me.m_InstanceTracker
        End Get
        Set
            Me.m_InstanceTracker = value
        End Set
    End Property

    Private m_LoadingName As String
    Public Property LoadingName() As String
        Get
            Return Me.m_LoadingName
        End Get
        Set
            Me.m_LoadingName = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored and exposed here; nothing in this class reads it.
    ''' </summary>
    Private m_ChechPermission As Boolean = False
    Public Property ChechPermission() As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).ChechPermission
        Get
            Return Me.m_ChechPermission
        End Get
        Set
            Me.m_ChechPermission = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Initialize and Decomission do nothing even if the methods were found.
    ''' </summary>
    Private m_SkipInitDecom As Boolean = False
    Public Property SkipInitDecom() As Boolean
        Get
            Return Me.m_SkipInitDecom
        End Get
        Set
            Me.m_SkipInitDecom = value
        End Set
    End Property

    Public Function IsAssignableFrom(ByVal objectType As Type) As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).IsAssignableFrom

        Return GetType(ConsumedEvvaLinInterface).IsAssignableFrom(objectType)

    End Function

    Private m_NameProperty As System.Reflection.PropertyInfo
    Private m_InitializeMethod As System.Reflection.MethodInfo
    Private m_DecomissionMethod As System.Reflection.MethodInfo

    ''' <summary>
    ''' GetMethod is called by name only, so an overloaded method name throws
    ''' AmbiguousMatchException here. Missing members leave their fields Nothing, which later calls
    ''' treat as "skip". The decommission method is tried under three names and the first one found
    ''' wins.
    ''' </summary>
    Public Sub New()
        Dim interfaceType = GetType(ConsumedEvvaLinInterface)

        Me.m_InitializeMethod = interfaceType.GetMethod(td.ifc(50983))
        Me.m_DecomissionMethod = interfaceType.GetMethod(td.ifc(50898))
        If Me.m_DecomissionMethod Is Nothing Then
            Me.m_DecomissionMethod = interfaceType.GetMethod(td.ifc(50894))
        End If
        If Me.m_DecomissionMethod Is Nothing Then
            Me.m_DecomissionMethod = interfaceType.GetMethod(td.ifc(50938))
        End If

        Me.m_NameProperty = interfaceType.GetProperty(td.ifc(32365))
    End Sub

    ''' <summary>
    ''' instance must not be Nothing, because GetType is called on it. The result is True only for
    ''' an assignable instance whose key is new. A second instance with an equal key returns False
    ''' and does not replace the stored one.
    ''' </summary>
    Public Function DoInterfaceCheckAndStore(ByVal instance As Object) As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).DoInterfaceCheckAndStore

        Dim isAssignable = GetType(ConsumedEvvaLinInterface).IsAssignableFrom(instance.GetType())

        If isAssignable Then

            ' The New constraint on KeyProviderType allows a fresh provider for each call, and its
            ' Key is derived from the instance it is given.
            Dim keyProvider = New KeyProviderType With {.Instance = instance}

            If (InstanceTracker.ContainsKey(keyProvider.Key)) Then

                Return False

            Else

                InstanceTracker.Add(keyProvider.Key, instance)
                Return True

            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the Hashtable's live Values collection, so later additions show through it. When no
    ''' tracker is set, it returns an empty Collection.
    ''' </summary>
    Public Function GetInstances() As ICollection Implements IPluginInterfaceDefinition(Of InitializationInterface).GetInstances

        If InstanceTracker Is Nothing Then
            Return New Collection
        Else
            Return InstanceTracker.Values
        End If
    End Function

    ''' <summary>
    ''' DirectCast throws InvalidCastException if instance does not implement the interface. The
    ''' cached method is invoked with no arguments, so it must take no parameters.
    ''' </summary>
    Public Sub Decomission(ByVal instance As Object) Implements IPluginInterfaceDefinition(Of InitializationInterface).Decomission

        If Me.m_DecomissionMethod IsNot Nothing AndAlso
           Not Me.SkipInitDecom Then

            Me.m_DecomissionMethod.Invoke(DirectCast(instance, ConsumedEvvaLinInterface), Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the interface has no such property. A Nothing property value also stays
    ''' Nothing through CStr.
    ''' </summary>
    Public ReadOnly Property GetName(ByVal instance As Object) As String
        Get

            If Me.m_NameProperty IsNot Nothing Then

                Return CStr(Me.m_NameProperty.GetValue(DirectCast(instance, ConsumedEvvaLinInterface), Nothing))

            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' pluginHost is passed as the only argument, so the cached method must take exactly one
    ''' parameter that accepts it.
    ''' </summary>
    Public Sub Initialize(ByVal instance As Object, ByVal pluginHost As InitializationInterface) Implements IPluginInterfaceDefinition(Of InitializationInterface).Initialize

        If Me.m_InitializeMethod IsNot Nothing AndAlso
           Not Me.SkipInitDecom Then

            Me.m_InitializeMethod.Invoke(DirectCast(instance, ConsumedEvvaLinInterface), {pluginHost})

        End If
    End Sub

    ''' <summary>
    ''' Reports only whether the lookup succeeded; it ignores SkipInitDecom.
    ''' </summary>
    Public ReadOnly Property HasInitialize() As Boolean
        Get
            Return Me.m_InitializeMethod IsNot Nothing
        End Get
    End Property
End Class

Public Class PluginInterfaceSimpleDefinition(Of ConsumedEvvaLinInterface,
                                                  InitializationInterface)
    Implements IPluginInterfaceDefinition(Of InitializationInterface)

    ''' <summary>
    ''' Duplicate detection relies on ArrayList.Contains, which uses Equals, so distinct objects
    ''' that compare equal count as already tracked.
    ''' </summary>
    Private m_InstanceTracker As ArrayList
    Public Property InstanceTracker() As ArrayList
        Get
            Return Me.m_InstanceTracker
        End Get
        Set
            Me.m_InstanceTracker = value
        End Set
    End Property

    Private m_LoadingName As String
    Public Property LoadingName() As String
        Get
            Return Me.m_LoadingName
        End Get
        Set
            Me.m_LoadingName = value
        End Set
    End Property

    Private m_ChechPermission As Boolean = False
    Public Property ChechPermission() As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).ChechPermission
        Get
            Return Me.m_ChechPermission
        End Get
        Set
            Me.m_ChechPermission = value
        End Set
    End Property

    Private m_SkipInitDecom As Boolean = False
    Public Property SkipInitDecom() As Boolean
        Get
            Return Me.m_SkipInitDecom
        End Get
        Set
            Me.m_SkipInitDecom = value
        End Set
    End Property

    Private m_NameProperty As System.Reflection.PropertyInfo
    Private m_InitializeMethod As System.Reflection.MethodInfo
    Private m_DecomissionMethod As System.Reflection.MethodInfo

    Public Sub New()
        Dim interfaceType = GetType(ConsumedEvvaLinInterface)

        Me.m_InitializeMethod = interfaceType.GetMethod(td.ifc(50983))
        Me.m_DecomissionMethod = interfaceType.GetMethod(td.ifc(50898))
        If Me.m_DecomissionMethod Is Nothing Then
            ' The last two decommission names are tried in the opposite order from the complex
            ' definition. This only matters when the interface declares both.
            Me.m_DecomissionMethod = interfaceType.GetMethod(td.ifc(50938))
        End If
        If Me.m_DecomissionMethod Is Nothing Then
            Me.m_DecomissionMethod = interfaceType.GetMethod(td.ifc(50894))
        End If

        Me.m_NameProperty = interfaceType.GetProperty(td.ifc(32365))
    End Sub

    Public Function IsAssignableFrom(ByVal objectType As Type) As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).IsAssignableFrom

        Return GetType(ConsumedEvvaLinInterface).IsAssignableFrom(objectType)
    End Function

    ''' <summary>
    ''' Same precondition as the keyed variant: instance must not be Nothing, and InstanceTracker
    ''' must be set, or the Contains call throws.
    ''' </summary>
    Public Function DoInterfaceCheckAndStore(ByVal instance As Object) As Boolean Implements IPluginInterfaceDefinition(Of InitializationInterface).DoInterfaceCheckAndStore

        Dim isAssignable = GetType(ConsumedEvvaLinInterface).IsAssignableFrom(instance.GetType())

        If isAssignable Then

            Dim isTracked = InstanceTracker.Contains(instance)

            If Not isTracked Then
                InstanceTracker.Add(instance)

                Return True
            End If

            Return False
        End If

        Return False
    End Function

    Public Function GetInstances() As ICollection Implements IPluginInterfaceDefinition(Of InitializationInterface).GetInstances
        ' Returns the list itself, or Nothing when no tracker is set, unlike the keyed variant,
        ' which returns an empty collection.
        Return InstanceTracker
    End Function

    Public Sub Decomission(ByVal instance As Object) Implements IPluginInterfaceDefinition(Of InitializationInterface).Decomission

        If Me.m_DecomissionMethod IsNot Nothing AndAlso
           Not Me.SkipInitDecom Then

            Me.m_DecomissionMethod.Invoke(DirectCast(instance, ConsumedEvvaLinInterface), Nothing)

        End If
    End Sub

    Public ReadOnly Property GetName(ByVal instance As Object) As String
        Get

            If Me.m_NameProperty IsNot Nothing Then

                Return CStr(Me.m_NameProperty.GetValue(DirectCast(instance, ConsumedEvvaLinInterface), Nothing))
            End If

            Return Nothing
        End Get
    End Property

    Public Sub Initialize(ByVal instance As Object, ByVal pluginHost As InitializationInterface) Implements IPluginInterfaceDefinition(Of InitializationInterface).Initialize

        If Me.m_InitializeMethod IsNot Nothing AndAlso Not Me.SkipInitDecom Then

            Me.m_InitializeMethod.Invoke(DirectCast(instance, ConsumedEvvaLinInterface), {pluginHost})
        End If
    End Sub

    Public ReadOnly Property HasInitialize() As Boolean
        Get
            Return Me.m_InitializeMethod IsNot Nothing
        End Get
    End Property
End Class
End Namespace
