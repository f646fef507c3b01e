Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.IO
Namespace QUALAVEX
''' <summary>
''' Process-wide state shared by every scan thread. List(Of T) does no locking of its own, so code
''' that touches these lists from more than one thread has to coordinate access itself.
''' </summary>
Module modProbeVariables
    Public Const DEFAULT_MONITOR_TRY_TIME As Integer = 2500

    Public Const MAD_METHOD_NOT_FOUND As Integer = 0 'BranoViaSuite does not care / reocord a device that could not be found on the network.
    Public Const MAD_METHOD_ARP As Integer = 1 ' BranoViaSuite only pings the device and does not do a port scan prior to the ping
    Public Const MAD_METHOD_SNMP As Integer = 1000 ' BranoViaSuite pings the device and does an SNMP query if ping is successful
    Public Const MAD_METHOD_THIRD_PARTY As Integer = 1001 '3rd party specifies command line to run when the DEVICE is not found (specified in the 'collection template' program)

    Public Const DETECTION_TYPE_SNMP As Integer = 1
    Public Const DETECTION_TYPE_SSDP As Integer = 2

    Public Const BASE_DEVICE_LIBRARY_DEVICE_GUID As String = "bdb865d9-2d57-11e0-9cb5-ba61b8772d7c" 'Device guid for the first device (automatically created upon crate of database

    Public Const OVERRIDE_QUICKSCAN_TIMEOUT As Integer = 3 'If the device is pingable, it assumes the device is physically present wihout running a detection template. The device is scanned for services after this many days.

    'FLAGS
    Public Const COLLECTION_TEMPLATE_FLAG_NONE As Integer = &H0             '0
    ''' <summary>
    ''' Flags are single bits, meant to be combined with Or and tested with And; for example CURRENT
    ''' Or MONITOR is 5.
    ''' </summary>
    Public Const COLLECTION_TEMPLATE_FLAG_CURRENT As Integer = &H1          '1
    Public Const COLLECTION_TEMPLATE_FLAG_HISTORICAL As Integer = &H2       '2
    Public Const COLLECTION_TEMPLATE_FLAG_MONITOR As Integer = &H4          '4


    ''' <summary>
    ''' ALL sets only the low eight bits, so a new flag is covered by ALL only while its value stays
    ''' at or below &amp;H80.
    ''' </summary>
    Public Const COLLECTION_TEMPLATE_FLAG_ALL As Integer = &HFF             '255

    ''' <summary>
    ''' Date(0) is zero ticks, which is midnight on 1 January of year 1, the same value as
    ''' Date.MinValue.
    ''' </summary>
    Public dtOldTimeIndicator As New Date(0)

    Public listThreads As New List(Of clsThreadBase)
    Public listFoundDevices As New List(Of clsMonitoredDevice)
    Public listKnownDevices As New List(Of clsKnownDevice)
    Public refProbeSystem As BranoViaLibrary.BranoViaSystem = Nothing
    Public listDetectionTemplates As New clsSafeSortedList
    Public listCollectionTemplates As New clsSafeSortedList
    Public listCachedUploadData As New List(Of clsCollectedDataGroup)
    Public listPendingCommands As New List(Of clsProbeCommand)
    Public listCompletedCommands As New List(Of clsProbeCommand)

    Public listSystemEvents As New List(Of clsBranoViaEvent)

    Public listSnmpTrapFilters As New List(Of modSNMPTrap.SNMPTrap)
    Public listSyslogTrapFilters As New List(Of SyslogTrap)
    Public strWebInterfaceURL As String = "http://localhost/"
    Public intProbeIdentifier As Integer = -1
    ''' <summary>
    ''' Both periods are in seconds: 3600 is one hour and 9000 is 2.5 hours.
    ''' </summary>
    Public intConfiurationCentralSyncPeriod As Long = 3600 '1 Hour
    Public intConfiurationNetworkScanPeriod As Long = 9000 '2.5 hours
    Public intConfigurationMaxScanCount As Integer = 1024
    Public strConfigurationSubNets As String = ""
    Public strConfigurationCommunityStrings As String = ""
    Public strConfigurationCommunitySetStrings As String = ""
    Public intMaxHoursBeforeResync As Integer = 24

    Public intWatchdogCounterJogRequirement As Integer = 1000
    Public intWatchdogCounterReplace As Integer = 5400

    ''' <summary>
    ''' This stays Nothing until ports are assigned, so readers must check it before indexing.
    ''' </summary>
    Public intScanPorts As Integer() = Nothing
    Public boolNetworkDeviceAdded As Boolean = False
    Public strSnmpV3DefauktUserName As String = ""
    Public strSnmpV3AuthPassword As String = ""
    Public intSnmpV3AuthMethod As Integer = 0
    Public intSnmpV3EncryptPassword As String = ""
    Public intSnmpV3EcncryptMethod As String = ""

    Public dateScanWindowStartTime As DateTime = DateTime.Parse("2000-01-01 12:00 AM")
    Public dateScanWindowStopTime As DateTime = DateTime.Parse("2000-01-01 12:00 AM")
    Public ipPorts As String = ""

    Public boolSyncImmediately As Boolean = False
    Public boolScanImmediately As Boolean = False
    Public boolForceHeartbeat As Boolean = False

    Public boolFastTalkActive As Boolean = False 'Is fast talk active.
    Public boolWaitingToSyncConfiguration As Boolean = False
    Public dateFastTalkActivationTime As New Date(0)
    Public boolDisableFastTalk As Boolean = False

    ''' <summary>
    ''' Turns FasTalk on (noting when) or off.
    ''' </summary>
    Public Sub SetFastTalkState(ByVal active As Boolean)
        boolFastTalkActive = active
        If active Then dateFastTalkActivationTime = Date.Now
    End Sub

    ''' <summary>
    ''' Initializing from a constant declared further down is allowed, because constants are
    ''' resolved at compile time rather than in declaration order.
    ''' </summary>
    Public longProbeLogFileSize As Long = PROBE_DEFAULT_LOG_FILE_SIZE
    Public Const PROBE_DEFAULT_LOG_FILE_SIZE As Long = 500000

    Public strCurrentScanStatus As String = "Initializing..."

    'Hard file location vars
    Public strCacheFileDeviceLibrary As String = "DeviceLibrary.ltc"
    Public strCacheFileProbeConfiguration As String = "ProbeConfiguration.ltc"
    Public strCacheFileDetection As String = "ProbeDetection.ltc"
    Public strCacheFileCollection As String = "ProbeCollection.ltc"
    Public strCacheFileNetworkDevices As String = "NetworkDevices.ltc"
    Public strCacheFileSnmpTraps As String = "SnmpTraps.ltc"
    Public strCacheFileSysLogTraps As String = "SysLogTraps.ltc"

End Module

''' <summary>
''' Supplies assemblies that are packed as manifest resources of this assembly when normal probing
''' fails.
''' </summary>
Module EmbeddedDllHelper

    Public Resources As ArrayList
    Public LogMethod As Action(Of String) = Nothing

    ''' <summary>
    ''' Each call adds another AssemblyResolve subscription, so call this once, before the first
    ''' type from an embedded library is used.
    ''' </summary>
    Public Sub InitEmbeddedDllHandler(Optional ByVal loggingMethod As Action(Of String) = Nothing)
        'Get a list of library resources
        Resources = New ArrayList(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames())
        'Hook into the assembly resolution
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
        ' LogMethod is set after the handler is attached, so a resolve raised in between is not
        ' logged.
        LogMethod = loggingMethod
    End Sub

    Public Function CurrentDomain_AssemblyResolve(sender As Object, e As System.ResolveEventArgs) As System.Reflection.Assembly
        Try
            If LogMethod IsNot Nothing Then
                LogMethod("Attempting to resolve: " + e.Name)
            End If

            Dim eAssembly() As String = e.Name.Split(New Char() {","c})
            ' For an executing assembly named "A-B", a request for "C" looks for the resource
            ' "A.B.C.dll".
            Dim resourceName As String = String.Format("{0}.{1}.dll", System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.Replace("-", "."), eAssembly(0))

            ' A name that is not embedded falls through to Return Nothing, which leaves the load
            ' to other handlers or to normal failure.
            If Resources.Contains(resourceName) Then
                Using stream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)

                    Dim assemblyData As Byte() = New [Byte](CInt(stream.Length)) {}
                    stream.Read(assemblyData, 0, CInt(stream.Length))
                    Return System.Reflection.Assembly.Load(assemblyData)

                End Using
            End If
        Catch ex As Exception
            If LogMethod IsNot Nothing Then
                LogMethod("Dynamic DLL Load error: " + ex.Message)
            End If
        End Try
        Return Nothing
    End Function
End Module
End Namespace
