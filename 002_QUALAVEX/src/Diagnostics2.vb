Imports MeldeLix.Constants

''' <summary>
''' The agent's shared diagnostics: its product name, its event-log logger and its trace writers.
''' </summary>
Public Module Diagnostics2
    Public EventLogger As New MiriTix.Logging.clsLogger(LTServiceName)

    Public Tracer As New ServiceTrace(AgentConstants.LogSection.MainThread)
    Public Log As ServiceTrace = Tracer
    Public Debug As ServiceTrace = Tracer
    Public TraceLog As ServiceTrace = Tracer
    Public TraceService As ServiceTrace = Tracer
    Public TraceWriter As ServiceTrace = Tracer

    ''' <summary>
    ''' The agent's key-value settings, kept in RegistrySafe.ini under the base path; CustomSettings
    ''' and RegistryAccess are the same store.
    ''' </summary>
    Public KeyValStorage As New QUALAVEX.ManagedDictionary
    Public KeyValStorageLock As New Object
    Public CustomSettings As QUALAVEX.ManagedDictionary = KeyValStorage
    Public RegistryAccess As QUALAVEX.ManagedDictionary = KeyValStorage
    ''' <summary>
    ''' SaveSettings stores IniSettings in the RegistrySafe.ini that ReadSettings loads into
    ''' KeyValStorage, so they are the same store under the same lock.
    ''' </summary>
    Public IniSettings As QUALAVEX.ManagedDictionary = KeyValStorage
    Public IniLock As Object = KeyValStorageLock

    ''' <summary>
    ''' The tray's password and ticket link and the proxy server's password, as the server set them.
    ''' </summary>
    Public TrayPassword As String = ""
    Public TicketLink As String = ""
    Public ProxyServerPassword As String = ""

    ''' <summary>
    ''' Whether the check-in control channel, the driver channel and the agent channel are up.
    ''' </summary>
    Public CheckinControlChannelUp As Boolean
    Public DriverChannelUp As Boolean
    Public ChannelUp As Boolean

    ''' <summary>
    ''' The event-log monitors, by name.
    ''' </summary>
    Public Events As New Hashtable

    ''' <summary>
    ''' Set while SaveSettings must not refresh the settings files.
    ''' </summary>
    Public SkipPasswordSave As Boolean

    ''' <summary>
    ''' The global settings the server last queued (SettingsHelper.LoadQueueFromText), Nothing until
    ''' it queues some; serverOnline is set while the list is replaced.
    ''' </summary>
    Public aryGlobalSettings As ArrayList
    Public serverOnline As Boolean

    ''' <summary>
    ''' The thread that refreshes the settings files after the server queued its settings.
    ''' </summary>
    Public thdSettingsUpdater As Threading.Thread

    Public Sub threadSettingsUpdater()
        SettingsUpdater.UpdateSystemSettings()
    End Sub

    ''' <summary>
    ''' When the next full refresh is due.
    ''' </summary>
    Public NextDeferredFullRefresh As New DueTime

    ''' <summary>
    ''' The name the trays' remoting addresses are built on: the service's name.
    ''' </summary>
    Public TrayAddress As String = LTServiceName

    ''' <summary>
    ''' The tray of the console session, as Main.FindRootConsole finds it.
    ''' </summary>
    Friend Function UpdateTrayContext(ByRef userSid As String, ByVal connectedOnly As Boolean) As QUALAVEX.clsConsoles
        Return Main.FindRootConsole(userSid, connectedOnly)
    End Function

    ''' <summary>
    ''' The service that Service_Start's self-test ("remcheck") names: the agent's monitor service.
    ''' </summary>
    Public RemChkSvc As String = LTServiceMonName

    Public EvvaLinBase As ServiceTrace = Tracer

    ''' <summary>
    ''' Set by the SMBIOS inventory when the product type is one of Windows 8's editions.
    ''' </summary>
    Public IsWin8x As Boolean

    ''' <summary>
    ''' The container the program's components (the TFTP client) are made in.
    ''' </summary>
    Public NotInheritable Class ComponentHost
        Public Shared ReadOnly Property Container As New System.ComponentModel.Container
    End Class
End Module

''' <summary>
''' A time that several threads set and read.
''' </summary>
Public Class DueTime
    Private time As Date

    Public Sub SetValue(ByVal value As Date)
        SyncLock Me
            time = value
        End SyncLock
    End Sub
End Class
