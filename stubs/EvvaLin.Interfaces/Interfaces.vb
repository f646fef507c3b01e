' Stand-in for the outside interfaces assembly: declarations only, with the members the program uses.
Imports System.Collections.Specialized

Namespace EvvaLin.Interfaces

    Public Interface ILogger
        Property TargetClass As Type
        Sub Debug(message As String)
        Sub Debug(message As String, ParamArray args() As String)
        Sub [Error](message As String)
        Sub [Error](message As String, ParamArray args() As String)
        Sub Fatal(message As String)
        Sub Fatal(message As String, ParamArray args() As String)
        Sub Info(message As String)
        Sub Info(message As String, ParamArray args() As String)
        Sub Trace(message As String)
        Sub Trace(message As String, ParamArray args() As String)
        Sub Warn(message As String)
        Sub Warn(message As String, ParamArray args() As String)
    End Interface

    Public Interface IRemoteTray
        Sub ReRegisterClient()
        Function MessageFromService(command As Integer, parameter As Object) As String
        Function GetUserPrinters() As String
        Function GetUserDrives() As String
    End Interface

    Public Interface IConsole
        Property UserSid As String
        Property Tray As IRemoteTray
    End Interface

    Public Interface IRemoteService
        Function MessageFromTray(consoleNumber As Integer, commandNumber As Integer, param As Object) As Object
    End Interface

    Public Interface ITrayHost
        ReadOnly Property ServiceObject As Object
        ReadOnly Property ConsoleNumber As Integer
        ReadOnly Property DesktopConsole As Integer
        ReadOnly Property UserName As String
    End Interface

    Public Interface ITrayHost2
        Inherits ITrayHost
        Function CallServicePlugin(consoleNumber As Integer, commandNumber As Integer, param As Object) As Object
        Sub DelayInevitable(endAction As Action(Of Boolean), promptMessage As String, deadlineMessage As String, promptIntervalMinutes As Integer,
                            deadlineHours As Integer, deadlinePromptDurationSeconds As Integer, acceptButtonText As String)
    End Interface

    Public Interface IRemoteAgentHost
        Sub LogSectionEvent(section As Integer, level As Integer, message As String)
        Sub WriteTrace(msg As String, ParamArray args() As Object)
    End Interface

    Public Interface IRemoteMonitorConfiguration
        ReadOnly Property MonitorAddress As String
        ReadOnly Property MonitorPort As Integer
        ReadOnly Property MonitorActionCode As Integer
        ReadOnly Property MonitorDataIn As String
        ReadOnly Property MonitorDataOut As String
        ReadOnly Property MonitorComparer As String
        ReadOnly Property MonitorName As String
        ReadOnly Property MonitorInterval As Integer
        ReadOnly Property MonitorLastScan As Date
        ReadOnly Property MonitorCurrentState As Integer
        ReadOnly Property MonitorIsDataCollecting As Boolean
        ReadOnly Property MonitorAlertType As Integer
        ReadOnly Property MonitorFailCount As Integer
        ReadOnly Property MonitorIsRunning As Boolean
        ReadOnly Property MonitorIsTest As Boolean
        Property MonitorLastResult As String
        Property MonitorLastRetrievedData As String
        Property MonitorLastRetrievedDataTime As Date
    End Interface

    Public Interface IParameterizedQuery
    End Interface

    ''' <summary>
    ''' The plugin interfaces the agent loads (IInventory, IInvOverride, IGather, ISvcCommand) start with
    ''' Initialize, which hands the plugin its host, and end with Decommission.
    ''' </summary>
    Public Interface IInventory
        Function NICInformation() As String
        Function DNSInformation() As String
        Function BrowseNetwork() As String
        Function HardwareInventory() As NameValueCollection
        Function DefragStatus(driveLetter As String) As NameValueCollection
        Function DiskInventroy() As NameValueCollection
        Function ServiceInventroy() As NameValueCollection
        Function EventLogInventroy() As NameValueCollection
        Function PrinterInventroy() As NameValueCollection
        Function SmartStatus(driveNumber As String) As String
        Sub Initialize(host As IRemoteAgentHost)
        Sub Decommission()
        Function WindowsUpdate() As String
        Function HotFixInventroy() As NameValueCollection
    End Interface

    Public Interface IInvOverride
        Function SysinfoOverRide(data As NameValueCollection) As NameValueCollection
        Function NetworkOverRide(data As NameValueCollection) As NameValueCollection
        Function HardwareOverRide(data As NameValueCollection) As NameValueCollection
        Function DriveOverRide(data As NameValueCollection) As NameValueCollection
        Function ServiceOverRide(data As NameValueCollection) As NameValueCollection
        Function EventsOverRide(data As NameValueCollection) As NameValueCollection
        Function PrinterOverRide(data As NameValueCollection) As NameValueCollection
        Function HotFixOverRide(data As NameValueCollection) As NameValueCollection
        Sub Initialize(host As IRemoteAgentHost)
        Sub Decommission()
    End Interface

    Public Interface IGather
        ReadOnly Property ConfigurationNumber As Integer
        ReadOnly Property InventorySection As Integer
        Function GatherData(data As NameValueCollection) As NameValueCollection
        Sub ProcessReturn(reply As String)
        Sub Initialize(host As IRemoteAgentHost)
        Sub Decommission()
    End Interface

    Public Interface ISvcCommand
        ReadOnly Property CommandNumber As Integer
        Function ExecuteCommand(parameters As String, ByRef errorLevel As Integer) As String
        Sub Initialize(host As IRemoteAgentHost)
        Sub Decommission()
    End Interface

    Public Interface IAlert
        ReadOnly Property AlertNumber As Integer
    End Interface

    Public Interface IConfig
        ReadOnly Property ConfigurationNumber As Integer
    End Interface

    Public Interface IConfigProcess
        ReadOnly Property ConfigurationNumber As Integer
    End Interface

    Public Interface IGatherProcess
        ReadOnly Property ConfigurationNumber As Integer
    End Interface

    Public Interface IControlCommand
        ReadOnly Property CommandNumber As Integer
    End Interface

    Public Interface IControlMonitor
        ReadOnly Property MonitorNumber As Integer
    End Interface

    Public Interface IMonitor
        ReadOnly Property MonitorNumber As Integer
    End Interface

    Public Interface ICustomMenu
        ReadOnly Property MenuGUID As String
    End Interface

    Public Interface IFunction
        ReadOnly Property FunctionGUID As String
    End Interface

    Public Interface IJobEngine
        ReadOnly Property EngineNumber As Integer
    End Interface

    Public Interface IPlugInUrlHandler
        ReadOnly Property Keyword As String
    End Interface

    Public Interface IRemoteSchedule
        ReadOnly Property ScheduleGuid As String
    End Interface

End Namespace

Namespace EvvaLin.Interfaces.Localization

    Public Interface ILocalizationService
        Function GetString(category As String, key As String, fallBackToKey As Boolean) As String
    End Interface

End Namespace
