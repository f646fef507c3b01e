Namespace QUALAVEX
    ''' <summary>
    ''' A network device that the probe watches: its address and the SNMP settings SnmpService
    ''' reaches it with. SnmpVersionFlags bit 2 selects v2c, bit 4 v3 (with a user name), neither v1.
    ''' </summary>
    Public Class clsMonitoredDevice
        Public Property UniqueIdentifier As Integer
        Public Property IPAddress As String = ""
        Public Property SnmpVersionFlags As Integer
        Public Property SnmpReadCommunityName As String = ""
        Public Property SnmpWriteCommunityName As String = ""
        Public Property SnmpV3UserName As String = ""
        Public Property SnmpV3AuthorizationMethod As Integer
        Public Property SnmpV3AuthorizationPassword As String = ""
        Public Property SnmpV3EncryptionMethod As Integer
        Public Property SnmpV3EncryptionPassword As String = ""

        ''' <summary>
        ''' Takes the credentials of access: its community for reads and writes, or its v3 user.
        ''' </summary>
        Public Sub SetSnmpAccess(ByVal access As SnmpAccess)
            SnmpVersionFlags = If(access.SnmpVersion = 3, 4, If(access.SnmpVersion = 2, 2, 0))
            SnmpReadCommunityName = access.CommunityName
            SnmpWriteCommunityName = access.CommunityName
            SnmpV3UserName = access.UserName
            SnmpV3AuthorizationMethod = access.AuthMethod
            SnmpV3AuthorizationPassword = access.AuthKey
            SnmpV3EncryptionMethod = access.EncryptMethod
            SnmpV3EncryptionPassword = access.EncryptKey
        End Sub

        ''' <summary>
        ''' What the server's device list says of the device beyond its address and SNMP settings;
        ''' DoesExist marks the devices the last list named.
        ''' </summary>
        Public Property MacAddress As String = ""
        Public Property MacAddressMethod As Integer
        Public Property DisplayName As String = ""
        Public Property SystemDescription As String = ""
        Public Property SnmpDetectionTree As String = ""
        Public Property Alert As Integer
        Public Property CollectionTemplate As Integer
        Public Property AccessName As String = ""
        Public Property AccessPasswordEncrypted As String = ""
        Public Property AssociatedIPAddresses As String()
        Public Property DoesExist As Boolean

        ''' <summary>
        ''' Set to have a worker push an agent to the device; the push clears it.
        ''' </summary>
        Public Property TryPushRightNow As Boolean
        ''' <summary>
        ''' When the last detection, collection and background (online status) scan started.
        ''' </summary>
        Public Property LastDetectionScan As Date = modProbeVariables.dtOldTimeIndicator
        Public Property LastCollectionScan As Date = modProbeVariables.dtOldTimeIndicator
        Public Property LastNetworkInformationScan As Date = modProbeVariables.dtOldTimeIndicator

        ''' <summary>
        ''' Detection is due when the last one is intMaxHoursBeforeResync hours old.
        ''' </summary>
        Public ReadOnly Property IsDetectionScanWarranted As Boolean
            Get
                Return (Date.Now - LastDetectionScan).TotalHours >= modProbeVariables.intMaxHoursBeforeResync
            End Get
        End Property

        ''' <summary>
        ''' Collection is due when the device has a collection template and the shortest check
        ''' interval (seconds) of its active rules has passed.
        ''' </summary>
        Public ReadOnly Property IsCollectionScanWarranted As Boolean
            Get
                Dim template As clsCollectionTemplate = ServiceState.FindCollectionTemplateById(True, CollectionTemplate)
                If template Is Nothing Then Return False
                Dim intervals = template.CreateCloneRuleList().Where(Function(r) r.IsActive AndAlso r.CheckInterval > 0).Select(Function(r) r.CheckInterval)
                Return intervals.Any() AndAlso (Date.Now - LastCollectionScan).TotalSeconds >= intervals.Min()
            End Get
        End Property

        ''' <summary>
        ''' A background scan is due every StatusScanFrequencyMinutes of the probe's settings.
        ''' </summary>
        Public ReadOnly Property IsBackgroundScanWarranted As Boolean
            Get
                Dim minutes As Integer = modProbeVariables.refProbeSystem.GenerationTwoSettings.StatusScanFrequencyMinutes
                Return minutes > 0 AndAlso (Date.Now - LastNetworkInformationScan).TotalMinutes >= minutes
            End Get
        End Property

        Public Sub OnBackgroundScanStarted()
            LastNetworkInformationScan = Date.Now
        End Sub

        ''' <summary>
        ''' The NetFlow collector sums the device's flows over windows of this many minutes (0
        ''' tracks none), keyed also by the fields of the flag bits: 1 source address, 2 source port,
        ''' 4 protocol, 8 destination address, 16 destination port.
        ''' </summary>
        Public Property NetFlowTrackingPeriod As Integer
        Public Property NetFlowTrackingFlags As Integer

        ''' <summary>
        ''' What happened with the device, oldest first; the device queue keeps the last QueueSize.
        ''' </summary>
        Public ReadOnly Property Events As New List(Of clsBranoViaEvent)
        Public Property QueueSize As Integer = 50

        Public Sub AddEvent(ByVal probeEvent As clsBranoViaEvent)
            clsBranoViaEvent.AddToList(Events, probeEvent, QueueSize)
        End Sub

        Public Sub DumpEventsToStringBuilder(ByVal sb As Text.StringBuilder)
            clsBranoViaEvent.DumpList(Events, sb)
        End Sub

        ''' <summary>
        ''' Every setting of the device, one "name: value" a line.
        ''' </summary>
        Public Sub DumpInternalsToStringBuilder(ByVal sb As Text.StringBuilder)
            For Each member As Reflection.PropertyInfo In Me.GetType().GetProperties()
                If member.CanWrite Then sb.AppendLine(member.Name & ": " & Convert.ToString(member.GetValue(Me, Nothing)))
            Next
        End Sub

        ''' <summary>
        ''' Detection runs again as soon as a worker is free.
        ''' </summary>
        Public Sub ResetDetection()
            SnmpDetectionTree = ""
            LastDetectionScan = modProbeVariables.dtOldTimeIndicator
        End Sub

        Public Sub ResetCollectionTracking()
            LastCollectionScan = modProbeVariables.dtOldTimeIndicator
        End Sub

        ''' <summary>
        ''' Runs the detection a worker runs (the SNMP system group, then the detection templates)
        ''' and gives what it found; each step goes to progress.
        ''' </summary>
        Public Function RunDetectionAlgorithms(ByVal progress As clsProgressTracker) As Specialized.NameValueCollection
            Return BranoViaLibrary.clsWorkerThread.DetectDevice(Me, progress)
        End Function
    End Class
End Namespace
