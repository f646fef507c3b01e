#Region "Imports"
Imports EvvaLin.Interfaces
Imports EvvaLin.Interfaces.Plugin
#End Region ' Imports

Namespace QUALAVEX
''' <summary>
''' Adapts an IAlert to a registry key. Instance must be set before Key is read, or Key throws
''' NullReferenceException.
''' </summary>
Public Class PluginInterfaceAlertKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    ''' <summary>
    ''' Public field that Instance writes. Other code can also assign it directly, which skips the
    ''' DirectCast check. Key dereferences it on each read and keeps no cached copy.
    ''' </summary>
    Public Alert As IAlert


    ''' <summary>
    ''' Key is recomputed from the current Alert on every read. If AlertNumber changes after a first
    ''' read, later reads return the new number. Zero and negative numbers pass through unchecked.
    ''' </summary>
    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            Return Alert.AlertNumber
        End Get
    End Property

    ''' <summary>
    ''' Write-only, because the definition sets it only through an object initializer and then reads
    ''' Key.
    ''' </summary>
    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            ' DirectCast throws InvalidCastException for an object that does not implement IAlert.
            Alert = DirectCast(value, IAlert)
        End Set
    End Property
End Class

''' <summary>
''' Same pattern as the alert provider, but for IConfig. Passing Nothing to Instance stores Nothing
''' without error, because DirectCast of Nothing yields Nothing. The failure only appears later, as
''' a NullReferenceException when Key reads ConfigurationNumber.
''' </summary>
Public Class PluginInterfaceConfigKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    Public Config As IConfig


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' Keyed by ConfigurationNumber; IConfigProcess, IGather and IGatherProcess use the
            ' same number, so keys are unique only within one tracker.
            Return Config.ConfigurationNumber
        End Get
    End Property

    ''' <summary>
    ''' Setting Instance a second time replaces Config, so the next Key read reflects the newer
    ''' object.
    ''' </summary>
    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            Config = DirectCast(value, IConfig)
        End Set
    End Property
End Class

''' <summary>
''' Holds an IConfigProcess and keys it by the same ConfigurationNumber member that the config
''' provider reads.
''' </summary>
Public Class PluginInterfaceConfigProcessKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    Public ConfigProcess As IConfigProcess


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' An IConfigProcess and an IConfig that both report ConfigurationNumber 7 each yield
            ' key 7. Mixing them in one keyed collection would therefore make them collide.
            Return ConfigProcess.ConfigurationNumber
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            ConfigProcess = DirectCast(value, IConfigProcess)
        End Set
    End Property
End Class

Public Class PluginInterfaceControlCommandKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    ''' <summary>
    ''' Cast target is IControlCommand. An object implementing only ISvcCommand fails the cast in
    ''' Instance, even though it carries the same kind of number.
    ''' </summary>
    Public ControlCommand As IControlCommand


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' Keyed by CommandNumber, the same number that ISvcCommand uses.
            Return ControlCommand.CommandNumber
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            ControlCommand = DirectCast(value, IControlCommand)
        End Set
    End Property
End Class

Public Class PluginInterfaceControlMonitorKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    ''' <summary>
    ''' Public field that Instance sets. Left as Nothing, Key throws NullReferenceException.
    ''' </summary>
    Public ControlMonitor As IControlMonitor


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' Reads the same MonitorNumber member that PluginInterfaceMonitorKeyProvider reads
            ' from IMonitor. A control monitor numbered 3 and a monitor numbered 3 both produce
            ' key 3.
            Return ControlMonitor.MonitorNumber
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            ControlMonitor = DirectCast(value, IControlMonitor)
        End Set
    End Property
End Class

''' <summary>
''' The key is MenuGUID exactly as returned, with no case normalization, unlike the URL handler key.
''' </summary>
Public Class PluginInterfaceCustomMenuKeyProvider
    Implements IPluginInterfaceKeyProvider(Of String)

    Public CustomMenu As ICustomMenu


    Public ReadOnly Property Key() As String Implements IPluginInterfaceKeyProvider(Of String).Key
        Get
            ' A Nothing MenuGUID is returned as Nothing here rather than throwing. The URL handler
            ' provider differs, because it calls ToLower on its keyword.
            Return CustomMenu.MenuGUID
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of String).Instance
        Set
            CustomMenu = DirectCast(value, ICustomMenu)
        End Set
    End Property
End Class

''' <summary>
''' String-keyed provider for IFunction. The key comes straight from FunctionGUID with no trimming
''' or case change.
''' </summary>
Public Class PluginInterfaceFunctionKeyProvider
    Implements IPluginInterfaceKeyProvider(Of String)

    ''' <summary>
    ''' Brackets are needed because Function is a reserved word in Visual Basic.
    ''' </summary>
    Public [Function] As IFunction


    Public ReadOnly Property Key() As String Implements IPluginInterfaceKeyProvider(Of String).Key
        Get
            ' Returned as is, so "{ABC}" and "{abc}" would be two distinct keys, and a Nothing
            ' FunctionGUID comes back as Nothing.
            Return [Function].FunctionGUID
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of String).Instance
        Set
            [Function] = DirectCast(value, IFunction)
        End Set
    End Property
End Class

''' <summary>
''' Keys an IGather by ConfigurationNumber, the same member used by the config, config process and
''' gather process providers.
''' </summary>
Public Class PluginInterfaceGatherKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    Public Gather As IGather


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' Gather numbered 5 gives key 5, the same as an IGatherProcess numbered 5 from the
            ' next provider.
            Return Gather.ConfigurationNumber
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            Gather = DirectCast(value, IGather)
        End Set
    End Property
End Class

Public Class PluginInterfaceGatherProcessKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    Public GatherProcess As IGatherProcess


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' ConfigurationNumber again. The integer alone does not distinguish a gather process
            ' from a gather or a config.
            Return GatherProcess.ConfigurationNumber
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            GatherProcess = DirectCast(value, IGatherProcess)
        End Set
    End Property
End Class

''' <summary>
''' Keys an IJobEngine by EngineNumber, the only member of the engine that this provider reads.
''' </summary>
Public Class PluginInterfaceJobEngineKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    Public JobEngine As IJobEngine


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' No validation of EngineNumber, so duplicate or zero numbers pass straight through to
            ' whatever collects the keys.
            Return JobEngine.EngineNumber
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            JobEngine = DirectCast(value, IJobEngine)
        End Set
    End Property
End Class

Public Class PluginInterfaceMonitorKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    Public Monitor As IMonitor


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' MonitorNumber is the same member the control monitor provider uses, so keys from the
            ' two providers share one number space.
            Return Monitor.MonitorNumber
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            Monitor = DirectCast(value, IMonitor)
        End Set
    End Property
End Class

Public Class PluginInterfacePluginUrlHandlerKeyProvider
    Implements IPluginInterfaceKeyProvider(Of String)

    ''' <summary>
    ''' The stored handler keeps its Keyword in original case. Lowercasing happens only when Key is
    ''' read.
    ''' </summary>
    Public PluginUrlHandler As IPlugInUrlHandler


    Public ReadOnly Property Key() As String Implements IPluginInterfaceKeyProvider(Of String).Key
        Get
            ' Lowercased so keywords that differ only in case collide, and a duplicate is
            ' rejected. ToLower uses the current culture. A Nothing Keyword throws.
            Return PluginUrlHandler.Keyword.ToLower()
        End Get
    End Property

    ''' <summary>
    ''' A later Set replaces the handler, and the next Key read lowercases the new Keyword.
    ''' </summary>
    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of String).Instance
        Set
            PluginUrlHandler = DirectCast(value, IPlugInUrlHandler)
        End Set
    End Property
End Class

Public Class PluginInterfaceRemoteScheduleKeyProvider
    Implements IPluginInterfaceKeyProvider(Of String)

    Public RemoteSchedule As IRemoteSchedule


    Public ReadOnly Property Key() As String Implements IPluginInterfaceKeyProvider(Of String).Key
        Get
            ' ScheduleGuid is used exactly as returned, so GUID strings that differ in case give
            ' different keys.
            Return RemoteSchedule.ScheduleGuid
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of String).Instance
        Set
            ' Cast to IRemoteSchedule. Any other type throws InvalidCastException here, before Key
            ' is ever read.
            RemoteSchedule = DirectCast(value, IRemoteSchedule)
        End Set
    End Property
End Class

''' <summary>
''' Keys an ISvcCommand by CommandNumber. This provider and the control command provider each return
''' that integer unchanged.
''' </summary>
Public Class PluginInterfaceServiceCommandKeyProvider
    Implements IPluginInterfaceKeyProvider(Of Integer)

    Public ServiceCommand As ISvcCommand


    Public ReadOnly Property Key() As Integer Implements IPluginInterfaceKeyProvider(Of Integer).Key
        Get
            ' A service command and a control command that both report CommandNumber 12 both yield
            ' key 12.
            Return ServiceCommand.CommandNumber
        End Get
    End Property

    Public WriteOnly Property Instance() As Object Implements IPluginInterfaceKeyProvider(Of Integer).Instance
        Set
            ' Assigning Nothing leaves ServiceCommand as Nothing, so the next Key read throws
            ' NullReferenceException.
            ServiceCommand = DirectCast(value, ISvcCommand)
        End Set
    End Property
End Class
End Namespace
