Imports QUALAVEX

Friend Module ServiceState2
    ''' <summary>
    ''' Declared so that the fields are set at the first use of the module and not before the
    ''' method that uses them starts, so the caller's own Try sees a failing initializer.
    ''' </summary>
    Sub New()
    End Sub

    Public Const ProductGuid As String = "bdb865d9-2d57-11e0-9cb5-ba61b8772d7c"

    Public ProbeSystem As QUALAVEX.BranoViaLibrary.BranoViaSystem = Nothing
    ''' <summary>
    ''' Zero ticks, the same value as Date.MinValue.
    ''' </summary>
    Public StartTime As Date = New Date(0)
    ''' <summary>
    ''' List(Of T) has no locking of its own, so threads that share these lists must synchronize
    ''' outside them. The probe's lists are those of modProbeVariables, which the probe's threads
    ''' use under their other names: threads, devices, known devices, detection and collection
    ''' templates, the upload cache, the commands to run and the events to send.
    ''' </summary>
    Public ThreadList As List(Of clsThreadBase) = modProbeVariables.listThreads
    Public MonitoredDevices As List(Of clsMonitoredDevice) = modProbeVariables.listFoundDevices
    Public KnownDevices As List(Of clsKnownDevice) = modProbeVariables.listKnownDevices

    Public DeviceMap As clsSafeSortedList = modProbeVariables.listDetectionTemplates
    Public SessionMap As clsSafeSortedList = modProbeVariables.listCollectionTemplates

    Public ProbeEntries As List(Of clsCollectedDataGroup) = modProbeVariables.listCachedUploadData
    Public ProbeCommands As List(Of clsProbeCommand) = modProbeVariables.listPendingCommands
    Public PendingCommands As New List(Of clsProbeCommand)
    Public ProbeEvents As List(Of clsBranoViaEvent) = modProbeVariables.listSystemEvents

    Public JobQueue As New List(Of SnmpModels.SnmpVarBind)
    Public CheckRecords As New List(Of ChannelRecord)

    Public BasePath As String = StringTable.GetString(129267)
    Public StatusCode As Integer = -1
    Public ReportIntervalSeconds As Long = 3600
    Public ConnectTimeoutMs As Long = 9000
    Public BufferSize As Integer = 1024

    Public ServerHost As String = ""
    Public ServerUrl As String = ""
    Public ProxyAddress As String = ""

    Public RetentionHours As Integer = 24
    Public PollIntervalMs As Integer = 1000
    ''' <summary>
    ''' 60 * 90 = 5400, which is 90 minutes if counted in seconds.
    ''' </summary>
    Public MaxSessionSeconds As Integer = 60 * 90

    ''' <summary>
    ''' Stays Nothing until something assigns it, so indexing it or running For Each over it before
    ''' then throws NullReferenceException.
    ''' </summary>
    Public RetryCodes() As Integer = Nothing
    Public IsConfigured As Boolean = False

    Public AgentId As String = ""
    Public AccountName As String = ""
    Public FailureCount As Integer = 0
    Public LastError As String = ""

    Public LastMessage As String = ""
    ''' <summary>
    ''' The text is parsed once, when this module is first touched, in the current culture. A text
    ''' that is no date leaves zero ticks (the hidden-string stand-ins give no dates); a failing
    ''' initializer would make every access to this module fail.
    ''' </summary>
    Public NextCheckIn As Date = ParseDate(StringTable.GetString(17469))
    Public LastCheckIn As Date = ParseDate(StringTable.GetString(17469))
    Public VersionText As String = ""

    Public IsUpdating As Boolean = False
    Public IsDebug As Boolean = False
    Public IsOffline As Boolean = False
    Public IsPaused As Boolean = False
    Public IsStopping As Boolean = False
    Public LastUpdate As New Date(0)
    Public IsElevated As Boolean = False

    Public MaxLogBytes As Long = 500000
    Public ServicePath As String = StringTable.GetString(129249)
    Public ConfigFileName As String = StringTable.GetString(129169)
    Public LogFileName As String = StringTable.GetString(129159)
    Public CertificateName As String = StringTable.GetString(129198)

    Public ScriptPath As String = StringTable.GetString(129373)
    Public TempPath As String = StringTable.GetString(129345)
    Public DataPath As String = StringTable.GetString(129396)
    Public InstallPath As String = StringTable.GetString(129382)

    Private Function ParseDate(ByVal text As String) As Date
        Dim value As Date
        Date.TryParse(text, value)
        Return value
    End Function

End Module
