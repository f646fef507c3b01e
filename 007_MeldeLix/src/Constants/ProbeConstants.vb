' Groups the integer constants and enumerations that probe code shares. These include bit flags
' for template targets and probe features, status and command codes, log levels and sections,
' numbered request codes, and code sets for detection rules, collection steps, storage types and
' parsing. Nothing here runs on its own, so changing any value changes the meaning of every number
' already stored in the probe tables or compared against it. Each flag group uses distinct powers
' of two, so flags can be combined with Or and tested with And.
Namespace Constants
    Public Class ProbeConstants
        ' These have to do with the column template targets field in our probe tables.
        Public Const TemplateTargetNetworkDevice As Integer = 1 ' 0000 0001 in binary - now only exists for migration purposes.
        ''' <summary>
        ''' This flag has the value 2. A targets field holding both flags reads 3, and (targets And
        ''' TemplateTargetComputer) &lt;&gt; 0 isolates the computer bit whatever the other bits
        ''' hold.
        ''' </summary>
        Public Const TemplateTargetComputer As Integer = 1 << 1 ' 0000 0010 in binary.
        ' Note: We can add up to 31 more types of templates (target types), though not sure any more will come...

        Public Const MaxIpScan As Integer = 100

        ''' <summary>
        ''' Members start at 1, so a variable left at its default of 0 matches no named status.
        ''' Values 7 through 14 follow straight on from the general states 1 to 6 in one numeric
        ''' range.
        ''' </summary>
        Public Enum AgentReadinessCheckStatus
            NotApplicable = 1
            NotTested = 2
            NotReady = 3
            Ready = 4
            Attempted = 5
            Failed = 6

            'ltsilent.exe return codes
            NoValidCredentials = 7
            AgentInstalled = 8
            CantInstallService = 9
            RunningAsLocalSystem = 10
            NoValidDotNet = 11
            CaExecMissing = 12
            PsExecMissing = 13
            LtSilentMissing = 14
        End Enum

        ''' <summary>
        ''' Unknown is -1, so a freshly declared variable of this type defaults to 0 and reads as
        ''' WaitingForRetrieval, not Unknown. The values rise along the listed order, from 0 to 5.
        ''' </summary>
        Public Enum ProbeCommandStatus
            Unknown = -1
            WaitingForRetrieval = 0
            BeingRetrieved = 1
            Retrieved = 2
            Running = 3
            Complete = 4
            Failed = 5
        End Enum

        ''' <summary>
        ''' Here 0 is Unknown, so the default value names no real command. The number 13 is not
        ''' used: TftpSend is 12 and UpdateEvvaLin is 14.
        ''' </summary>
        Public Enum ProbeCommands
            Unknown = 0
            RefreshConfig = 1
            GetOid = 2
            SetOid = 3
            Walk = 4
            PushEvvaLin = 5
            StopService = 6
            InitiateNetworkScan = 7
            FastTalk = 8
            CollectAsap = 9
            ToggleDebugging = 10
            ForceDetection = 11
            TftpSend = 12
            UpdateEvvaLin = 14
            RefreshLtSilent = 15
            TraceDump = 16
            EnableCollection = 17
            DisableCollection = 18
            PurgeDevices = 19
            UnignoreDevices = 20
            RemoveSubnet = 21
            AgentReadinessCheck = 22
        End Enum

        ' Probe and Template Constants
        Public Enum ProbeDeviceStorageTypes
            ''' <summary>
            ''' The named storage kinds run from 1 to 10, and Unknown sits apart at 99. A default of
            ''' 0 matches no member.
            ''' </summary>
            Other = 1
            RAM = 2
            VirtualMemory = 3
            FixedDisk = 4
            RemovableDisk = 5
            FloppyDisk = 6
            CompactDisc = 7
            RAMDisk = 8
            FlashMemory = 9
            NetworkDisk = 10
            Unknown = 99
        End Enum

        ''' <summary>
        ''' Levels rise from None (0) to NormalActivity (3), so comparing two levels as numbers
        ''' follows this order.
        ''' </summary>
        Public Enum ProbeLogLevel
            None = 0
            Errors = 1
            SignificantActivity = 2
            NormalActivity = 3
        End Enum

        ''' <summary>
        ''' The probe log levels of the web server's entries.
        ''' </summary>
        Public Const ProbeEventTypeNormalActivity As Integer = ProbeLogLevel.NormalActivity
        ''' <summary>
        ''' Like the constant above, this takes its value, here 1, from a ProbeLogLevel member
        ''' rather than a literal, so it follows any renumbering of that enum.
        ''' </summary>
        Public Const ProbeEventTypeError As Integer = ProbeLogLevel.Errors

        ''' <summary>
        ''' Count is 9, which equals the number of sections 0 through 8 before it. This lets it size
        ''' an array indexed by section.
        ''' </summary>
        Public Enum ProbeLogSection
            Generic = 0
            Supervisor = 1
            SnmpTraps = 2
            Syslogs = 3
            NetFlow = 4
            Discovery = 5
            Detection = 6
            Collection = 7
            Push = 8
            Count = 9
        End Enum

        ''' <summary>
        ''' These request codes form one unbroken run from 100 to 126, with one code per request.
        ''' </summary>
        Public Const cmdGetHelloMessage As Integer = 100
        Public Const cmdGetProbeConfigurationData As Integer = 101
        Public Const cmdGetNetworkDevices As Integer = 102
        Public Const cmdGetKnownDevices As Integer = 103
        Public Const cmdGetDetectionTemplates As Integer = 104
        Public Const cmdGetCollectionTemplates As Integer = 105
        Public Const cmdSaveCollectedSnmpData As Integer = 106
        Public Const cmdAddNewNetworkDevice As Integer = 107
        Public Const cmdUpdateNetworkDevice As Integer = 108
        Public Const cmdSaveToCustomTable As Integer = 109
        Public Const cmdGetTableChecksums As Integer = 110
        Public Const cmdProbeHeartbeat As Integer = 111
        Public Const cmdUpdateCommandStatus As Integer = 112
        Public Const cmdStoreWalkInformation As Integer = 113
        Public Const cmdGetSnmpTrapFilters As Integer = 114
        Public Const cmdGetSyslogTrapFilters As Integer = 115
        Public Const cmdProcessSnmpTrapData As Integer = 116
        Public Const cmdProcessSyslogTrapData As Integer = 117
        Public Const cmdUpdateNetworkDeviceStatus As Integer = 118
        Public Const cmdBatchUpdateNetworkDeviceStatus As Integer = 119
        Public Const cmdProcessCollectionTemplateMonitorAlert As Integer = 120
        Public Const cmdProcessNetworkMapConnectivity As Integer = 121
        Public Const cmdUpdateDiscoveryScanStatus As Integer = 122
        Public Const cmdUpdateAgentReadinessCheck As Integer = 123
        Public Const cmdUpdateDeploymentCount As Integer = 124
        Public Const cmdGetDeploymentCount As Integer = 125
        Public Const cmdUpdateAssociatedIPs As Integer = 126

        ' Probe and Template Constants
        Public Const DRRC_INTERNAL_TEST As Integer = 1
        ''' <summary>
        ''' These rule kinds run from 1 to 5 and start at 1, unlike the SSDP field codes below,
        ''' which start at 0.
        ''' </summary>
        Public Const DRRC_VERIFY_EXISTS As Integer = 2
        Public Const DRRC_REG_EX As Integer = 3
        Public Const DRRC_VERIFY_NON_EXISTANCE As Integer = 4
        Public Const DRRC_VERIFY_SSDP_REGEX_MATCH As Integer = 5

        ''' <summary>
        ''' The SSDP field selectors take the values 0 through 7 with no gaps.
        ''' </summary>
        Public Const DRRC_SSDP_FIELD_MANUFACTURER As Integer = 0
        Public Const DRRC_SSDP_FIELD_MODEL As Integer = 1
        Public Const DRRC_SSDP_FIELD_MODEL_NUMBER As Integer = 2
        Public Const DRRC_SSDP_FIELD_SERIAL As Integer = 3
        Public Const DRRC_SSDP_FIELD_DESCRIPTION As Integer = 4
        Public Const DRRC_SSDP_FIELD_DATA As Integer = 5
        Public Const DRRC_SSDP_FIELD_LOCATION_URI As Integer = 6
        Public Const DRRC_SSDP_FIELD_LOCATION_URI_DATA As Integer = 7

        Public Const ITC_QUERY_SNMP_INFORMATION As Integer = 1

        ''' <summary>
        ''' Sequential retrieval is 0, so a setting left at zero selects it.
        ''' </summary>
        Public Const RETRIEVE_METHOD_SEQUENTIAL As Integer = 0
        Public Const RETRIEVE_METHOD_QUICK_GET As Integer = 1

        ''' <summary>
        ''' These collection step codes run from 1 to 5.
        ''' </summary>
        Public Const CTGC_INTERNAL_QUERY As Integer = 1
        Public Const CTGC_OID_QUERY As Integer = 2
        Public Const CTGC_SUB_COLLECTION As Integer = 3
        Public Const CTGC_PERFORM_WALK As Integer = 4
        Public Const CTGC_PERFORM_TABLE_WALK As Integer = 5

        ''' <summary>
        ''' These query codes form a single series from 1 to 11, even though the entries from 7
        ''' onward use the ICQ prefix instead of IQC.
        ''' </summary>
        Public Const IQC_QUERY_SNMP_SYSTEM_INFORMATION As Integer = 1
        Public Const IQC_QUERY_INTERFACE_TABLE As Integer = 2
        Public Const IQC_QUERY_HOSTED_RESOURCES_TABLE As Integer = 3
        Public Const IQC_QUERY_PRINTER_MARKERS_TABLE As Integer = 4
        Public Const IQC_QUERY_PRINTER_MARKER_SUPPLY_TABLE As Integer = 5
        Public Const IQC_QUERY_HOSTED_STORAGE_AREAS_TABLE As Integer = 6
        Public Const ICQ_QUERY_IF_MIB_TABLE As Integer = 7
        Public Const ICQ_QUERY_PRINTER_ERRORS As Integer = 8
        Public Const ICQ_QUERY_PING_LATENCY As Integer = 9
        Public Const ICQ_QUERY_INTERFACE_SAMPLE_I As Integer = 10
        Public Const ICQ_QUERY_INTERFACE_SAMPLE_II As Integer = 11


        ''' <summary>
        ''' The two storage destinations are 1 and 2, so 0 names neither.
        ''' </summary>
        Public Const CDM_STORE_TO_DATA_TABLE As Integer = 1
        Public Const CDM_STORE_TO_CUSTOM_TABLE As Integer = 2

        ''' <summary>
        ''' The parse modes run from 1 to 6, and 0 is not assigned.
        ''' </summary>
        Public Const PARSE_AS_INTEGER As Integer = 1
        Public Const PARSE_AS_READABLE_STRING As Integer = 2
        Public Const PARSE_AS_STANDARD_TIME As Integer = 3
        Public Const PARSE_AS_MAC_ADDRESS As Integer = 4
        Public Const PARSE_AS_BIT_STRING As Integer = 5
        Public Const PARSE_AS_UNSIGNED_INTEGER As Integer = 6

        ' Constants dealing with the probe features:
        Public Const PROBE_FEATURE_DISCOVERY As Integer = 1
        ''' <summary>
        ''' Each feature is its own power of two. Discovery, Detection and Collection together give
        ''' 1 + 2 + 4 = 7, and a feature is enabled when features And its flag is nonzero.
        ''' </summary>
        Public Const PROBE_FEATURE_DETECTION As Integer = 2
        Public Const PROBE_FEATURE_COLLECTION As Integer = 4
        Public Const PROBE_FEATURE_SSDP_SEARCH As Integer = 8
        Public Const PROBE_FEATURE_SNMP_TRAP_PROCESSING As Integer = 16
        Public Const PROBE_FEATURE_SYSLOG_TRAP_PROCESSING As Integer = 32
        Public Const PROBE_FEATURE_TFTP As Integer = 64
        Public Const PROBE_FEATURE_NETFLOW As Integer = 128
        ''' <summary>
        ''' &amp;H100 is 256, the next power of two after NetFlow's 128. The feature series
        ''' therefore stays one bit per feature, spanning bits 0 through 8.
        ''' </summary>
        Public Const PROBE_FEATURE_CHECK_ONLINE_STATUS As Integer = &H100

    End Class

End Namespace
