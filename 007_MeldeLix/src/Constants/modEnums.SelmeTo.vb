' Holds the program's shared enumerations and a few helpers that turn their values into text. Many
' members carry a DescriptionAttribute. GetDescription reads it for one value and
' GetDescriptionList reads it for a whole enum type, and GetDescription falls back to the member
' name where there is none. CheckBit and ToggleOption treat an Integer as a set of bit positions.
' GenerateSelectedMonths, GenerateSelectedDates and GenerateSelectedDays walk such masks with
' CheckBit and join the labels of the set bits. The ImageIs functions fill their index lists on
' their first call and reuse them after that, and TimeZones maps hour offsets to place names.
Imports System.ComponentModel
Imports System.Reflection

Namespace Constants
''' <summary>
''' Every member of a Module is shared, and code that imports Constants can use names such as
''' Actions or CheckBit without the module prefix.
''' </summary>
Public Module modEnums

#Region "Declarations"
    ''' <summary>
    ''' NetworkPing, NetworkTcp, NetworkUdp and NetworkSnmp reuse the descriptions of Ping, TCP, UDP
    ''' and SNMP. So GetDescriptionList(GetType(Actions)) holds "Ping Check" twice, and a
    ''' description alone cannot be mapped back to one value.
    ''' </summary>
    Public Enum Actions
        ''' <summary>
        ''' As an unsigned number, -1 is the largest value here, so Enum.GetNames and
        ''' GetDescriptionList list Invalid last, after NetworkSnmp.
        ''' </summary>
        <Description("Invalid")> Invalid = -1
        <Description("Database Check")> DatabaseCheck = 0
        <Description("Ping Check")> Ping = 1
        <Description("TCP Network Check")> TCP = 2
        <Description("UDP Network Check")> UDP = 3
        <Description("SNMP OID Check")> SNMP = 4
        <Description("Performance Counter Check")> Perf = 5
        <Description("Service Check")> System = 6
        <Description("Bandwidth Monitor Check")> BandwidthMonitor = 7
        <Description("Sensor Check")> SensorCheck = 8
        <Description("Ping Check")> NetworkPing = 9
        <Description("TCP Network Check")> NetworkTcp = 10
        <Description("UDP Network Check")> NetworkUdp = 11
        <Description("Web-Based Enterprise Management Check")> NetworkWbem = 12
        <Description("SNMP OID Check")> NetworkSnmp = 13
    End Enum

    ''' <summary>
    ''' Each value is a different power of two, from 1 up to 524288 (bit 19), so several actions fit
    ''' in one Integer joined with Or. Email Or Pager is 6, and CheckBit(1, 6) finds Email at bit 1.
    ''' The enum has no Flags attribute, so ToString of a combination prints the number rather than
    ''' names, and GetDescription then returns that number.
    ''' </summary>
    Public Enum AlertAction
        RaiseAlert = 1
        Email = 2
        Pager = 4
        Voice = 8
        Fax = 16
        Print = 32
        File = 64
        Messenger = 128
        InstantMsg = 256
        Script = 512
        Ticket = 1024
        RaiseWarning = 2048
        RaiseInformation = 4096
        CustomAlert1 = 8192
        CustomAlert2 = 16384
        CustomAlert3 = 32768
        TicketComment = 65536
        TicketResponse = 131072
        CustomAlert4 = 262144
        CustomAlert5 = 524288
    End Enum

    ''' <summary>
    ''' Apart from Continuous (0), each member's value is the count its name spells: Once is 1,
    ''' Second is 2 and Tenth is 10.
    ''' </summary>
    Public Enum AlertStyles
        Continuous = 0
        Once = 1
        Second = 2
        Third = 3
        Fourth = 4
        Fifth = 5
        Sixth = 6
        Seventh = 7
        Eighth = 8
        Ninth = 9
        Tenth = 10
    End Enum

    ''' <summary>
    ''' No values are written, so Computer is 0, Location 1 and Client 2, and a field that was never
    ''' set reads as Computer.
    ''' </summary>
    Public Enum AlertType
        Computer
        Location
        Client
    End Enum

    Public Enum ApprovalPolicyCategory
        CriticalUpdates = 0
        SecurityUpdates = 1
        DefinitionUpdates = 2
    End Enum

    ''' <summary>
    ''' These numbers differ from PatchApprovalSettings, where Ignore is 1, Approve 2 and Deny 4, so
    ''' a plain cast between the two enums changes the meaning.
    ''' </summary>
    Public Enum ApprovalPolicyCategoryType
        Approve = 0
        Ignore = 1
        Deny = 2
    End Enum

    Public Enum ApprovalPolicyCriteria
        Category = 0
        Severity = 1
        Title = 2
        CVSS = 3
    End Enum

    ''' <summary>
    ''' Runs from Unspecified 0 up to Critical 4, the opposite direction to Severities, where High
    ''' is 0 and Unspecified 4. ComplianceSeverities keeps these same five numbers.
    ''' </summary>
    Public Enum ApprovalPolicySeverity
        Unspecified = 0
        Low = 1
        Moderate = 2
        Important = 3
        Critical = 4
    End Enum

    ''' <summary>
    ''' The numbers have gaps: 29, 33, 34 and 36 belong to no member. CType of such a number still
    ''' gives an AgentCommandIDs value, but its ToString is the bare number.
    ''' </summary>
    Public Enum AgentCommandIDs
        cmdStatus = 1
        cmdFinishCommand = 2
        cmdInventory = 3
        cmdGetSchedule = 4
        cmdAlert = 5
        cmdGetConfig = 6
        cmdSmart = 7
        cmdConfig = 8
        cmdSaveLogs = 9
        cmdReport = 10
        cmdProbeConfig = 11
        cmdProbeDeviceStatus = 12
        cmdProbeDeviceInventory = 13
        cmdProbeDeviceConfig = 14
        cmdProbeAlert = 15
        cmdGetTemplate = 16
        cmdSendTemplate = 17
        cmdSendChat = 18
        cmdSendMessage = 19
        cmdRunScriptonMe = 20
        cmdSendTicketStatus = 21
        cmdSendCollectedData = 22
        cmdGetBackupJobs = 23
        cmdBackupJobStatus = 24
        cmdGetDestinationImages = 25
        cmdGetPlugins = 26
        cmdGetSelfProbeTemplates = 27
        cmdSendCollectedSnmpData = 28
        cmdGetAvailbleLanguages = 30
        cmdGetCondensedTemplateInformation = 31
        cmdSendTrendingData = 32
        cmdGetServerDetectedRoles = 35
        cmdSendPatchInfo = 37  'Deprecated
        cmdCheckPendingScript = 38
        cmdFinishPatchJob = 39
        cmdSetMaintenanceMode = 40
        cmdGetMonitorVersionStateHash = 41
        cmdGetMonitorDifferences = 42
        cmdPatchJobInfo = 43
        cmdMetricEngineRequest = 44
    End Enum

    ''' <summary>
    ''' Numbered from 1 up to 263 with gaps; 25, 28, 69, 190 and 191 are among the numbers with no
    ''' member. A value must match a member here for ToString or GetDescription to return a name
    ''' rather than digits.
    ''' </summary>
    Public Enum AuditActionIDs
        Login = 1
        Logout = 2
        SendCommand = 3
        TicketOpened = 4
        TicketFinished = 5
        TicketUpdated = 6
        TimerStarted = 7
        TimeslipCreated = 8
        CommandAttempt = 9
        TicketDeleted = 10
        TunnelConnect = 11
        SaveData = 12
        SaveConfig = 13
        CreateItem = 14
        ClearAlerts = 15
        DeleteItem = 16
        OpenItem = 17
        DeleteCommand = 18
        ClosedTicketWizard = 19
        MonitorAdd = 20
        MonitorDelete = 21
        MonitorModify = 22
        InternalMonitorAdd = 23
        InternalMonitorModify = 24
        RetiredAssetAdd = 26
        RetiredAssetDelete = 27
        ClientAdd = 29
        ClientDelete = 30
        ClientModify = 31
        ContactAdd = 32
        ContactDelete = 33
        ContactModify = 34
        ToolAdd = 35
        ToolDelete = 36
        ToolModify = 37
        GroupAdd = 38
        GroupDelete = 39
        GroupModify = 40
        LicenseAdd = 41
        LicenseDelete = 42
        LicenseModify = 43
        LocationAdd = 44
        LocationDelete = 45
        LocationModify = 46
        DeviceDelete = 47
        DeviceModify = 48
        PasswordAdd = 49
        PasswordDelete = 50
        PasswordModify = 51
        ProductKeyAdd = 52
        ProductKeyDelete = 53
        ProductKeyModify = 54
        QuotesAdd = 55
        QuotesDelete = 56
        QuotesModify = 57
        ReportRun = 58
        ReportAdd = 59
        ReportDelete = 60
        ScheduleAdd = 61
        ScheduleDelete = 62
        ScheduleModify = 63
        ScriptAdd = 64
        ScriptDelete = 65
        ScriptModify = 66
        SearchAdd = 67
        SearchDelete = 68
        TemplateAdd = 70
        TemplateDelete = 71
        TemplateModify = 72
        UserAdd = 73
        UserDelete = 74
        UserModify = 75
        SystemConfigAltered = 76
        ControlCenterConfigAltered = 77
        BackupConfigAltered = 78
        TimeCategoryConfigAltered = 79
        ExtraFieldConfigAltered = 80
        CustomCommandConfigAltered = 81
        SmartConfigAltered = 82
        ProcessConfigAltered = 83
        DiskCleanupConfigAltered = 84
        StartupConfigAltered = 85
        VirusConfigAltered = 86
        RedirectedAppConfigAltered = 87
        BlacklistConfigAltered = 88
        WhitelistConfigAltered = 89
        MenuConfigAltered = 90
        RegionConfigAltered = 91
        ScriptingConfigAltered = 92
        PropertyConfigAltered = 93
        InformationCategoryConfigAltered = 94
        TicketStalled = 95
        EventBlacklistConfigAltered = 96
        CustomReportConfigAltered = 97
        ClientPermissionChanged = 98
        UserClassPermissionChanged = 99
        GroupPermissionChanged = 100
        DocumentModified = 101
        DocumentAdded = 102
        DocumentDeleted = 103
        AdditionalFieldDataModify = 104
        TimeslipModify = 105
        ScheduleScript = 106
        RunReport = 107
        SetMaintenanceMode = 108
        ClearMaintenanceMode = 109
        ModifyMaintenanceWindow = 110
        MobileCommand = 111
        EditMobileConfigurationClass = 112
        NewMobileConfigurationClass = 113
        DeleteMobileConfigurationClass = 114
        EditMobileGroup = 115
        NewMobileGroup = 116
        DeleteMobileGroup = 117
        EditMobileTemplate = 118
        NewMobileTemplate = 119
        EditMobileConfigurationClass2 = 120
        EditMobileSingleDeviceConfigClass = 121
        EditMobileSystemInfo = 122
        UploadMDMCertificate = 123
        EditMobileGroupPermissions = 124
        EditMobileSchedule = 125
        SetMobileDeviceStatus = 126
        ChangeMobileDeviceLocation = 127
        ChangeMobileDeviceContact = 128
        ChangeMobileDeviceClient = 129
        DeleteMobileDevice = 130
        SendMobileDeviceScript = 131
        EditGroupScript = 132
        EditGroupInternalMonitors = 133
        EditGroupRemoteMonitors = 134
        EditGroupPatchSettings = 135
        TimeslipDelete = 136
        AdditionalFieldDataDelete = 137
        AdditionalFieldModify = 138
        AdditionalFieldDelete = 139
        ModifyAlertTemplate = 140
        MobileChangedDataPlan = 141
        MobileDeleteMobileGroup = 142
        QuickConnect = 143
        BackupRunJobNow = 144
        BackupCancelRunningJob = 145
        BackupPauseRunningJob = 146
        BackupDatabaseAction = 147
        CreateManagedServiceDefinition = 148
        EditManagedServiceDefinition = 149
        DeleteManagedServiceDefinition = 150
        ApplyManagedService = 151
        UpdateManagedService = 152
        RemoveManagedService = 153
        TicketAdd = 154
        PatchManagerMicrosoftUpdatePolicyAdd = 155
        PatchManagerThirdPartyPolicyAdd = 156
        PatchManagerRebootPolicyAdd = 157
        PatchManagerMicrosoftUpdatePolicyEdit = 158
        PatchManagerThirdPartyPolicyEdit = 159
        PatchManagerRebootPolicyEdit = 160
        PatchManagerMicrosoftUpdatePolicyRemove = 161
        PatchManagerThirdPartyPolicyRemove = 162
        PatchManagerRebootPolicyRemove = 163
        PatchManagerApprovalPolicyAdd = 164
        PatchManagerApprovalPolicyEdit = 165
        PatchManagerApprovalPolicyRemove = 166
        PatchManagerNewPatchingGroupCreated = 167
        PatchManagerPatchingGroupSwitchedtoManualPopulation = 168
        PatchManagerPatchingGroupSwitchedtoAutoJoinPopulation = 169
        PatchManagerRebootCommandSent = 170
        PatchManagerPatchApprovalSettingEdit = 171
        PatchManagerPatchActionEdit = 172
        PatchManagerPatchVersionEdit = 173
        PatchManagerPatchStageEdit = 174
        PatchManagerApprovalPolicyApplied = 175
        PatchManagerMicrosoftUpdatePolicyLocalOverrideApplied = 176
        PatchManagerThirdPartyPolicyLocalOverrideApplied = 177
        PatchManagerRebootPolicyLocalOverrideApplied = 178
        PatchManagerApprovalPoliciesLocalOverrideApplied = 179
        PatchManagerApprovalPoliciesLocalOverrideRemoved = 180
        OpenComputerManagementWindow = 181
        OpenItemLegacy = 182
        PatchManagerInstallPatchCommandSent = 183
        UserPreferences = 184
        ShellToolbarNew = 185
        GlobalSearch = 186
        NetworkProbeEnableNewProbe = 187
        NetworkProbeRemovedFromAgent = 188
        RouterWebGuiOpened = 189
        ThickClientOpenedFromNetworkMap = 192
        DownloadControlCenterInstaller = 193
        DownloadDefaultAgentInstaller = 194
        DownloadCustomAgentInstaller = 195
        LoginSso = 196
        SsoEnable = 197
        SsoDisable = 198
        SsoEnableFolders = 199
        SsoDisableFolders = 200
        SsoEnableUsers = 201
        SsoDisableUsers = 202
        PatchingDashboardTileClicked = 206
        PasswordCopy = 207
        SaveControlConfiguration = 209
        ContactWebAccessPasswordModified = 210
        LocationPassphraseModified = 211
        LocationShareDrivePasswordModified = 212
        LocationSnmpCredentialModified = 213
        LocationSnmpCredentialViewed = 214
        NetworkDeviceSNMPCredentialsModified = 215
        InAppPurchase = 216
        MonitoringDashboardPodClicked = 217
        ExtensionEnabled = 218
        ExtensionDisabled = 219
        ExtensionAdded = 220
        ExtensionRemoved = 221
        ExtensionOverwritten = 222
        CMSDataCollectionGraphToggled = 223
        CMSTileMaximized = 224
        UserAdminUnlockedAccount = 251
        UserFolderAdd = 253
        UserFolderModify = 254
        UserFolderDelete = 255
        NetworkDeviceSNMPCredentialsViewedOrCopied = 256
        AdditionalFieldMaskedDataViewedOrCopied = 257
        RemoveFromGroup = 259
        LocalLoginOptions = 260
        AuthenticationConfigAltered = 263
    End Enum

    ''' <summary>
    ''' Low, Medium and High are 0, 1 and 2. Adding 5 gives the matching ComplianceSeverities values
    ''' CVSSLow, CVSSMedium and CVSSHigh.
    ''' </summary>
    Public Enum CVSS
        Low
        Medium
        High
    End Enum

    ''' <summary>
    ''' Values 0 to 8 carry the same numbers as the Actions members DatabaseCheck through
    ''' SensorCheck, so CType between the two enums keeps the kind of check for these nine.
    ''' Bandwidth pairs with BandwidthMonitor and Sensor with SensorCheck.
    ''' </summary>
    Public Enum CheckAction
        DatabaseCheck = 0
        Ping = 1
        TCP = 2
        UDP = 3
        SNMP = 4
        Perf = 5
        System = 6
        Bandwidth = 7
        Sensor = 8
    End Enum

    ''' <summary>
    ''' The numbers follow the order Pending, Issued, Executing, then the two outcomes, so any value
    ''' of 3 or more is Success or Failed.
    ''' </summary>
    Public Enum CmdStatus
        Pending = 0
        Issued = 1
        Executing = 2
        Success = 3
        Failed = 4
    End Enum

    ''' <summary>
    ''' Starts at 1, so 0 is not a member and a field that was never set holds an unnamed value.
    ''' </summary>
    Public Enum Comparors
        Equals = 1
        NotEquals = 2
        GreaterThan = 3
        LessThan = 4
        Contains = 5
        AnyThing = 6
        InSet = 7
        Between = 8
        NotContains = 9
        RegexLike = 10
        NotRegexLike = 11
        LessThanOrEqual = 12
        GreaterThanOrEqual = 13
        Missing = 14
        Exists = 15
        StartsWith = 16
        NotStartsWith = 17
        EndsWith = 18
        NotEndsWith = 19
        IsEmpty = 20
        IsNotEmpty = 21
        ''' <summary>
        ''' From here on, each member is an alias that shares a number with an earlier one, so
        ''' Comparors.EqualTo = Comparors.Equals is True. Because several names share a value,
        ''' ToString of 1 may return Equals, Equal or EqualTo, so compare values rather than names.
        ''' </summary>
        Equal = Equals
        EqualTo = Equals
        NotEqual = NotEquals
        NotEqualTo = NotEquals
        ''' <summary>
        ''' LessThanEqualTo is another name for LessThanOrEqual (12); GreaterThanOrEqual (13) has no
        ''' alias.
        ''' </summary>
        LessThanEqualTo = LessThanOrEqual
        RegexMatch = RegexLike
        MatchesRegex = RegexLike
        NotRegexMatch = NotRegexLike
    End Enum

    ''' <summary>
    ''' No values are written, so Windows10 is 0 and each older Windows level is one higher, up to
    ''' Win98 at 9. MAC is 10 and SmartMonitor is 16. ISWindows shares 9 with Win98, so ToString of
    ''' 9 may give either name.
    ''' </summary>
    Public Enum Compatiblity
        Windows10
        Windows2012
        Windows7
        VISTA
        Win2003
        WinXP
        Win2000
        WinNT
        WinME
        Win98
        MAC
        LINUX
        BASIC
        StandardDNS
        ATI
        LTServerExtensionSupport
        SmartMonitor
        ''' <summary>
        ''' Met by every Windows level and by no other system.
        ''' </summary>
        ISWindows = Win98
    End Enum

    ''' <summary>
    ''' The state of a row of Iphlpapi's TCP table that NetworkStatistics lists.
    ''' </summary>
    Public Enum MIB_TCP_STATE
        ''' <summary>
        ''' 2 is the listening state in the Windows MIB_TCP_STATE numbering, and it is the only
        ''' state declared here.
        ''' </summary>
        MIB_TCP_STATE_LISTEN = 2
    End Enum

    ''' <summary>
    ''' 0 to 4 repeat ApprovalPolicySeverity, and 5 to 7 are the CVSS values plus 5. For example,
    ''' CVSS.High (2) plus 5 is 7, which is CVSSHigh.
    ''' </summary>
    Public Enum ComplianceSeverities
        Unspecified = 0
        Low = 1
        Moderate = 2
        Important = 3
        Critical = 4
        CVSSLow = 5
        CVSSMedium = 6
        CVSSHigh = 7
    End Enum

    ''' <summary>
    ''' The full name System.Flags is written because this module also declares an enum called
    ''' Flags, which the short attribute name would find first. Alerts Or Scripts is 3, and with the
    ''' attribute its ToString gives "Alerts, Scripts".
    ''' </summary>
    <System.Flags()>
    Public Enum ComputerMaintenanceDisabledType
        Alerts = 1
        Scripts = 2
    End Enum

    ''' <summary>
    ''' All values are negative powers of two. In two's complement -1 has every bit set, so these
    ''' values do not combine with Or the way positive flags do: GroupBased Or LocationBased is -2,
    ''' the same as GroupBased alone.
    ''' </summary>
    Public Enum ComputerMaintenanceUser
        Overlap = -1
        GroupBased = -2
        LocationBased = -4
        PatchManager = -8
        Script = -16
    End Enum

    Public Enum ConfigOutlookItems
        SystemBox = 0
        AppSystem = 1
        AppInterface = 2
        TaskOpen = 3
        TaskOpenHigh = 4
        TaskOpenDue = 5
        TaskFinish = 6
        TaskFinishHigh = 7
        TaskFinishDue = 8
        TaskSystem = 9
        CRMURL = 10
    End Enum

    ''' <summary>
    ''' None is 0, so a field that was never set reads as None. Client, Location and Computer use
    ''' the same numbers as in LTItemType (1, 2, 3).
    ''' </summary>
    Public Enum ContactLoadModeType
        None = 0
        Client = 1
        Location = 2
        Computer = 3
    End Enum

    Public Enum CustomScheduleActions
        Dates = 0
        Days = 1
        DaysAfter = 2
    End Enum

    ''' <summary>
    ''' 15 belongs to no member: the numbers run 1 to 14 and then 16 to 32.
    ''' </summary>
    Public Enum DBAgentCommands
        Restart = 1
        RestartIIS = 2
        RegenerateProperties = 3
        ClearBadMonitors = 4
        GetLicense = 5
        DoDailyMaintenace = 6
        ApplyGroupPatching = 7
        RemoveOrphanedRecords = 8
        DoExternalSync = 9
        BackupDatabase = 10
        ChangePassword = 11
        WriteSQLDebugLog = 12
        RefreshEDFs = 13
        UpdateAllAgentPlugins = 14
        RebuildSubgroups = 16
        RunSearches = 17
        RunGroupAutoJoins = 18
        FullGroupRebuild = 19
        DebugScriptInit = 20
        DebugScriptRun = 21
        DoPatchSync = 22
        IISServerSignup = 23
        LTShareSync = 24
        FixGroups = 25
        RunPatchReportCalculations = 26
        ExecuteTest = 27
        ReloadOutOfProcessPlugin = 28
        UnloadOutOfProcessPlugin = 29
        LoadNotReloadOutOfProcessPlugin = 30
        ActivateWindowsUpdateETLProcessor = 31
        RestartWebService = 32
    End Enum

    Public Enum DateRangeOptions
        MonthToDate = 0
        SincePatchTuesday = 1
        Past30Days = 2
        Past60Days = 3
        Past90Days = 4
        Current = 5
    End Enum

    ''' <summary>
    ''' Sunday is 1 here, while PatchDays and .NET's DayOfWeek both put Sunday at 0. A DayOfWeek
    ''' value converts by adding 1, so DayOfWeek.Wednesday (3) becomes DayOptions.Wednesday (4).
    ''' None (0) and Custom (8) lie outside the weekday range.
    ''' </summary>
    Public Enum DayOptions
        None = 0
        Sunday = 1
        Monday = 2
        Tuesday = 3
        Wednesday = 4
        Thursday = 5
        Friday = 6
        Saturday = 7
        Custom = 8
    End Enum

    ''' <summary>
    ''' Bit 0 separates Microsoft (even values) from third party (odd values). Bit 1 separates
    ''' managed (0, 1) from unmanaged (2, 3). So CheckBit(0, value) is True only for the two
    ''' third-party members.
    ''' </summary>
    Public Enum DeviceManagement
        ManagedMicrosoft = 0
        ManagedThirdParty = 1
        UnManagedMicrosoft = 2
        UnManagedThirdParty = 3
    End Enum

    ''' <summary>
    ''' Values are 1 to 7, then 13 and 17. GetDescriptionList returns the descriptions in numeric
    ''' order, ending with "Contacts" and "Services".
    ''' </summary>
    Public Enum EDFForm
        <Description("Computers")> Computers = 1
        <Description("Locations")> Locations = 2
        <Description("Clients")> Clients = 3
        <Description("Probes")> Probes = 4
        <Description("Network Devices")> NetworkDevices = 5
        <Description("Tickets")> Tickets = 6
        <Description("Groups")> Groups = 7
        <Description("Contacts")> Contacts = 13
        <Description("Services")> Services = 17
    End Enum

    Public Enum EDFType
        Textbox = 0
        Checkbox = 1
        Dropdown = 2
    End Enum

    ''' <summary>
    ''' Only PatchStage and ApprovalStatus have descriptions. GetDescriptionList for this type
    ''' therefore returns just those two strings, and GetDescription of any other member returns its
    ''' name, such as "Manufacturer".
    ''' </summary>
    Public Enum FilterOptionCategories
        Management
        <Description("Patch Stage")> PatchStage
        Workstations
        Servers
        <Description("Approval Status")> ApprovalStatus
        Category
        Manufacturer
        Severity
        CVSS
    End Enum

    ''' <summary>
    ''' Powers of two from 1 to 256, without the Flags attribute. They combine with Or: FastTalk Or
    ''' LockDown is 5, and CheckBit(2, 5) finds LockDown because 4 is 1 &lt;&lt; 2.
    ''' </summary>
    Public Enum Flags
        FastTalk = 1
        ProcessFilter = 2
        LockDown = 4
        EventFilter = 8
        Master = 16
        MonitorEnabled = 32
        LocalAccount = 64
        ProbeEnabled = 128
        ShadowProtect = 256
    End Enum

    ''' <summary>
    ''' ToLowerUpperFirst is declared last but holds 0. It is therefore the value of a field that
    ''' was never set, and it comes first in Enum.GetNames.
    ''' </summary>
    Public Enum FormatStringType
        URLEncode = 1
        RemoveBadChar = 2
        RemoveFormatingChar = 3
        ToLowerUpperFirst = 0
    End Enum

    ''' <summary>
    ''' Original is 0, so a group type that was never set reads as Original.
    ''' </summary>
    Public Enum GroupTypes 'Correspons & information_categories.id
        Original = 0
        Permissions = 1
        Exclusions = 2
        Patching = 3
        Organizational = 4
        Monitoring = 5
        Automation = 6
        Template = 7
    End Enum

    Public Enum ImportType
        SqlFile = 0
        XmlExpansion = 1
        Contacts = 2
        Clients = 3
        Links = 4
    End Enum

    Public Enum IncidentType
        Normal
    End Enum

    ''' <summary>
    ''' Values run 0 to 6 in declaration order. Only the first three have descriptions, so
    ''' GetDescriptionList returns three strings. The first five names and descriptions match
    ''' SoftwarePolicyOptions member for member; ScriptFail and InstallBaseline are 5 and 6 only
    ''' here.
    ''' </summary>
    Public Enum InstallPolicyOptions
        <Description("Wake system using WOL or vPro")> Wake
        <Description("Create Windows Restore Point")> CreateWindowsRestorePoint
        <Description("Daytime patching enabled")> EnableDaytimePatching
        DoNotPatchPresentation
        DoNotPatchUptime
        ScriptFail
        InstallBaseline
    End Enum

    ''' <summary>
    ''' Each value is the port number itself, such as 443 for HTTPS or 3389 for TermSvcs, so
    ''' CInt(KnownPorts.SSH) gives 22 directly.
    ''' </summary>
    Public Enum KnownPorts
        FTP = 21
        SSH = 22
        Telnet = 23
        SMTP = 25
        WHOIS = 43
        DNS = 53
        Gopher = 70
        Finger = 79
        HTTP = 80
        POP3 = 110
        ident = 113
        NNTP = 119
        NetBIOSNS = 137
        NetBIOSS = 139
        IMAP4 = 143
        SNMP = 161
        LDAP = 389
        HTTPS = 443
        exec = 512
        Login = 513
        rsh = 514
        email = 587
        SOCKS = 1080
        MSSQL = 1433
        HP = 2381
        Xbox = 3074
        MySQL = 3306
        TermSvcs = 3389
        Ventrilo = 3784
        Radmin = 4899
        Universal = 5000
        Slingbox = 5001
        VNCJAVA = 5800
        Hewlett = 5814
        VNC = 5900
        X11 = 6000
        IRC = 6667
        BitTorrent = 6969
        HTTPP = 8080
        GoToMyPC = 8200
    End Enum

    ''' <summary>
    ''' Values are positions in an image list, and they have gaps. Alerts and Notification both hold
    ''' 26, and Search and Binoculars both hold 109, so ToString of those numbers may give either
    ''' name. The ImageIs functions below test raw numbers, some of which, such as 61 and 177, have
    ''' no member here.
    ''' </summary>
    Public Enum LTImgIndex
        EvvaLin = 0
        Help = 1
        LinkFolder = 2
        Link = 3
        Options = 4
        NetDevice = 5
        Folder = 7
        DashBoard = 8
        TechCenter = 9
        Parts = 11
        Tickets = 12
        TimeSheet = 13
        Admin = 14
        User = 15
        ToolFolder = 16
        Tool = 17
        ScheduleFolder = 18
        Schedule = 19
        Report = 20
        CustomCommand = 21
        TemplateFolder = 24
        Template = 25
        Alerts = 26
        Notification = 26
        Contacts = 27
        ContactCard = 28
        ClientsRoot = 29
        ClientNode = 30
        LocationNode = 31
        Network = 32
        ComputerHistory = 33
        ScheduledScripts = 34
        Monitors = 35
        Monitor = 36
        Groups = 37
        VOIP = 43
        WebCam = 47
        ''' <summary>
        ''' ComputerOnlineDefault through ComputerServerOffline fill 49 to 60, the first range
        ''' ImageIsComputer accepts.
        ''' </summary>
        ComputerOnlineDefault = 49
        ComputerHasAlerts = 50
        ComputerOfflineLongTerm = 51
        ComputerWithTrayRunning = 52
        ComputerMasterWorkstation = 53
        ComputerWorkstationOffline = 54
        ComputerServer = 55
        ComputerServerHasAlerts = 56
        ComputerServerOfflineLongTerm = 57
        ComputerServerWithTrayRunning = 58
        ComputerServerMaster = 59
        ComputerServerOffline = 60
        FolderEmpty = 62
        Script = 63
        RetiredAssets = 65
        MobileDevice = 80
        ComputerLinux = 81
        ComputerMacintosh = 83
        Project = 85
        ProjectNew = 86
        TicketComplete = 87
        TicketCreate = 88
        TicketStatusNew = 89
        TicketStatusOpen = 90
        TicketStatusStalled = 91
        UserFolder = 93
        Users = 94
        ScriptFolder = 95
        Scripts = 96
        ReportFolder = 97
        Reports = 98
        SearchesRoot = 99
        SearchFolder = 100
        CustomCommandsFolder = 101
        Quotes = 102
        Operations = 103
        ReportsAlt = 104
        DataViews = 105
        DataViewsFolder = 106
        DataViewItem1 = 107
        DataViewItem2 = 108
        Search = 109
        Binoculars = 109
        MonitorGrey = 110
        Job = 111
        Software = 112
        Key = 113
        Page = 114
        PageExcel = 115
        PageWord = 116
        Drive = 117
        Links = 118
        GreenError = 119
        BlueInformation = 120
        OrangeMajor = 121
        RedCritical = 122
        Command = 123
        CommandExecuting = 124
        CommandFail = 125
        CommandSuccess = 126
        ViewSortAsc = 130
        ViewSortDesc = 131
        ''' <summary>
        ''' Printer (133) and PrinterOffline (134) open the 133 to 148 range that
        ''' ImageIsNetworkDevice accepts, which also holds UnknownDevice (142).
        ''' </summary>
        Printer = 133
        PrinterOffline = 134
        UnknownDevice = 142
        Bookmarks = 144
        ''' <summary>
        ''' GroupPerms, GroupPermsExclude and GroupsSearch (166 to 168), together with Groups (37),
        ''' are the four indices ImageIsGroup accepts.
        ''' </summary>
        GroupPerms = 166
        GroupPermsExclude = 167
        GroupsSearch = 168
        LinkedClient = 169
        LinkedLocation = 170
        ComputerSearch = 191
        NetDeviceSearch = 192
        ContactSearch = 193
        UserSearch = 194
        MobileSearch = 195
    End Enum

    ''' <summary>
    ''' Group is 0, so a field that was never set reads as Group. Client, Location and Computer are
    ''' 1, 2 and 3, as in ContactLoadModeType.
    ''' </summary>
    Public Enum LTItemType
        Group = 0
        Client = 1
        Location = 2
        Computer = 3
        Device = 4
    End Enum

    ''' <summary>
    ''' Names shared with QualaVexCommandIDs carry the same numbers. That enum also has 140 to 142.
    ''' </summary>
    Public Enum LTServiceCommands
        UpdateSchedule = 128
        SendInventory = 129
        SendDrives = 130
        SendProcesses = 131
        SendSpyware = 132
        SendApps = 133
        SendEvents = 134
        SendPrinters = 135
        SendStatus = 136
        SendScreen = 137
        SendServices = 138
        AnalyzeNetwork = 139
        SendPatchReboot = 143
        RunAppCareUpdate = 144
        StartAppCareDaytimePatching = 145
    End Enum

    ''' <summary>
    ''' Runs from 128 to 145 with no gaps, so any number in that range casts to a named member.
    ''' </summary>
    Public Enum QualaVexCommandIDs
        UpdateSchedule = 128
        SendInventory = 129
        SendDrives = 130
        SendProcesses = 131
        SendSpyware = 132
        SendApps = 133
        SendEvents = 134
        SendPrinters = 135
        SendStatus = 136
        SendScreen = 137
        SendServices = 138
        AnalyzeNetwork = 139
        WriteLastContactDate = 140
        KillVNC = 141
        KillTrays = 142
        SendPatchReboot = 143
        RunAppCareUpdate = 144
        StartAppCareDaytimePatching = 145
    End Enum

    Public Enum LabelTypes
        DeploymentStatNumber = 0
        DeploymentStatLabel = 1
        OverallDeploymentNumber = 2
        OverallDeploymentPercentLabel = 3
    End Enum

    ''' <summary>
    ''' Starts at 1 and runs to 23 with no gaps. Computer is 1 here but 3 in LTItemType and
    ''' ContactLoadModeType, so values do not carry over between these enums by cast.
    ''' </summary>
    Public Enum LoadVariableTypes
        Computer = 1
        Client = 2
        Location = 3
        Agent = 4
        AgentHistory = 5
        ContactInfo = 6
        ConfigInfo = 7
        ComputerConfig = 8
        Devices = 9
        ExtraDataFieldComputer = 10
        ExtraDataFieldClient = 11
        ExtraDataFieldLocation = 12
        ExtraDataFieldNetworkDevice = 13
        ExtraDataFieldProbe = 14
        TicketData = 15
        Ticket = 16
        UserInformation = 17
        SyslogTrap = 18
        SNMPTrap = 19
        MobileDevices = 20
        AgentWithHistory = 21
        ComputerWithClientConfigLocation = 22
        LocationWithClient = 23
    End Enum

    ''' <summary>
    ''' Values run 0 to 5 in declaration order, and each has a readable description. For example,
    ''' GetDescription(CType(3, MicrosoftOperationResultCode)) returns "Succeeded With Errors".
    ''' </summary>
    Public Enum MicrosoftOperationResultCode
        <Description("Not Started")> orcNotStarted = 0
        <Description("In Progress")> orcInProgress = 1
        <Description("Succeeded")> orcSucceeded = 2
        <Description("Succeeded With Errors")> orcSucceededWithErrors = 3
        <Description("Failed")> orcFailed = 4
        <Description("Aborted")> orcAborted = 5
    End Enum

    ''' <summary>
    ''' Starts at 1, so GetDescription of 0 finds no member and returns "0".
    ''' </summary>
    Public Enum MicrosoftUpdateOperationCode
        <Description("Installation")> uoInstallation = 1
        <Description("Uninstallation")> uoUninstallation = 2
    End Enum

    ''' <summary>
    ''' January is 1, matching Date.Month, so CType(someDate.Month, Months) names the month. The
    ''' descriptions are the three-letter forms that GenerateSelectedMonths joins.
    ''' </summary>
    Public Enum Months
        <Description("Jan")> January = 1
        <Description("Feb")> February = 2
        <Description("Mar")> March = 3
        <Description("Apr")> April = 4
        <Description("May")> May = 5
        <Description("Jun")> June = 6
        <Description("Jul")> July = 7
        <Description("Aug")> August = 8
        <Description("Sep")> September = 9
        <Description("Oct")> October = 10
        <Description("Nov")> November = 11
        <Description("Dec")> December = 12
    End Enum

    Public Enum NavigationLevels
        TopLevel = 0
        DashboardLevel = 1
        ConfigurationLevel = 2
    End Enum

    Public Enum PasswordPanelChangeButtonModalType
        Unknown = 0
        PasswordModal = 1
        SecretModal = 2
    End Enum

    ''' <summary>
    ''' Only NotSet has a description, so GetDescription returns "Not Set" for 0 and the bare member
    ''' name for 1 to 4. There are five members, 0 to 4, the same count as
    ''' PatchApprovalSettingTitles.
    ''' </summary>
    Public Enum PatchApprovalSettings
        <Description("Not Set")> NotSet = 0
        Ignore
        Approve
        Remove
        Deny
    End Enum

    Public Enum PatchConfigurationItem
        Catalog
        BaselinePatch
        WUAVersion
    End Enum

    ''' <summary>
    ''' Sunday is 0, as in DayOfWeek, so CType(someDate.DayOfWeek, PatchDays) keeps the day.
    ''' GenerateSelectedDays reads bit x of the days mask as this value x.
    ''' </summary>
    Public Enum PatchDays
        <Description("Sunday")> Sunday = 0
        <Description("Monday")> Monday = 1
        <Description("Tuesday")> Tuesday = 2
        <Description("Wednesday")> Wednesday = 3
        <Description("Thursday")> Thursday = 4
        <Description("Friday")> Friday = 5
        <Description("Saturday")> Saturday = 6
    End Enum

    ''' <summary>
    ''' Last is 4, right after Fourth, so bit 4 of the occurrence mask in GenerateSelectedDays
    ''' prints "Last".
    ''' </summary>
    Public Enum PatchOccurrence
        <Description("First")> First = 0
        <Description("Second")> Second = 1
        <Description("Third")> Third = 2
        <Description("Fourth")> Fourth = 3
        <Description("Last")> Last = 4
    End Enum

    Public Enum PatchOptionType
        Category
        OS
        Manufacturer
    End Enum

    Public Enum PatchServiceBranches
        <Description("Do Nothing")> DoNothing = 0
        <Description("Semi-Annual Channel (Targeted)")> SemiAnnualChannelTargeted = 1
        <Description("Semi-Annual Channel")> SemiAnnualChannel = 2
    End Enum

    Public Enum PatchSortOptions
        Compliance = 0
        Name = 1
    End Enum

    ''' <summary>
    ''' Pushed is described as "Installing", so for value 1 the shown text and the member name
    ''' differ.
    ''' </summary>
    Public Enum PatchStates
        <Description("Not Attempted")> NotAttempted = 0
        <Description("Installing")> Pushed
        <Description("Installed")> Installed
        <Description("Failed")> Failed
    End Enum

    ''' <summary>
    ''' Three stages, 0 to 2, the same count as PatchStageTitles.
    ''' </summary>
    Public Enum PatchingStages
        Test = 0
        Pilot = 1
        Production = 2
    End Enum

    ''' <summary>
    ''' Each right is one bit. Read Or Delete is 9, and CheckBit(3, rights) tests Delete, since 8 is
    ''' 1 &lt;&lt; 3.
    ''' </summary>
    Public Enum Permission
        Read = 1
        Change = 2
        Insert = 4
        Delete = 8
    End Enum

    ''' <summary>
    ''' Numbered 1 to 93 with no gaps. Unlike Permission, these are not single bits: 3 equals 1 Or
    ''' 2, so values joined with Or cannot be separated again.
    ''' </summary>
    Public Enum Permissions
        allelse = 1
        appshistory = 2
        commandshistory = 3
        computershistory = 4
        driveshistory = 5
        processeshistory = 6
        spywarehistory = 7
        agentshistory = 8
        agents = 9
        agentalerts = 10
        alerts = 11
        clients = 12
        commands = 13
        computers = 14
        config = 15
        contacts = 16
        defragmentation = 17
        drives = 18
        locations = 19
        users = 20
        errmsgs = 21
        ipcountry = 22
        ipprotocol = 23
        ipservices = 24
        logs = 25
        network = 26
        printers = 27
        processes = 28
        schedule = 29
        scheduledcommands = 30
        smartattributes = 31
        software = 32
        services = 33
        availableapps = 34
        errorlogs = 35
        groups = 36
        smartattributenames = 37
        reports = 38
        autostartup = 39
        autostartupdefs = 40
        datacache = 41
        dynamicclients = 42
        virusScanners = 43
        routers = 44
        links = 45
        timeslips = 46
        tickets = 47
        ticketdata = 48
        documents = 49
        passwords = 50
        projects = 51
        usershistory = 52
        remotecommands = 53
        agentgroups = 54
        autofixignore = 55
        agentignore = 56
        orderparts = 57
        quotes = 58
        networkdevices = 59
        extrafield = 60
        extrafielddata = 61
        agentcommands = 62
        agentcomputerdata = 63

        auditactions = 64
        commandactions = 65
        configbackup = 66
        configoutlook = 67
        customcommands = 68
        custommenus = 69
        customtabs = 70
        diskcleanup = 71
        hotfixes = 72
        hotfixmaster = 73
        networkdrives = 74
        processlist = 75
        sensorchecks = 76
        ticketdatatypes = 77
        ticketstatus = 78
        timecategory = 79
        timers = 80
        tweaks = 81
        users_extend = 82
        applicationblacklist = 83
        applicationwhitelist = 84
        failedemails = 85
        informationbase = 86
        licensemanagement = 87
        productkeys = 88
        probealerts = 89
        snmptraps = 90
        syslogtraps = 91
        mactable = 92
        regions = 93
    End Enum

    ''' <summary>
    ''' Values run 0 to 20 in declaration order, starting with Other at 0.
    ''' </summary>
    Public Enum PrinterCapablities
        Other
        Color
        Duplex
        Copies
        Collation
        Stapling
        Transparency
        Punch
        Cover
        Bind
        Black_and_White
        One_Sided
        Two_Sided_Long
        Two_Sided_Short
        Portrait
        Landscape
        Reverse_Portrait
        Reverse_Landscape
        Quality_High
        Quality_Normal
        Quality_Low
    End Enum

    Public Enum QuestionType
        Textbox
        RadioButton
        CheckBox
        DropDownList
        DateAndTime
    End Enum

    Public Enum RebootActions
        Supress
        AfterPatch
        Scheduled
        DisableRebootWindow
    End Enum

    Public Enum RebootFlag
        NeverReboots
        AlwaysReboots
        CanRequestReboot
    End Enum

    ''' <summary>
    ''' NotSet is 0, so Now through AskThenDeny are 1 to 4. That is one higher than the same names
    ''' in TemplateAccessMode, where Now is 0, so a value moves between the two enums only by adding
    ''' or subtracting 1.
    ''' </summary>
    Public Enum RebootModes
        <Description("Not set")> NotSet
        <Description("Now")> Now
        <Description("Ask")> Ask
        <Description("Ask then Allow")> AskThenAllow
        <Description("Ask then Deny")> AskThenDeny
    End Enum

    Public Enum RebootPolicyOptions
        <Description("Reboot system prior to first patch install")> RebootPrior
        <Description("Set maintenance window for instance of reboot")> SetMaintenance
        IgnoreAlerts
        IgnoreScripts
        ScriptFail
    End Enum

    ''' <summary>
    ''' rNone is 0 and the rest follow as 1 to 5, ending with rQWord at 5.
    ''' </summary>
    Public Enum RegistryTypes
        rNone = 0
        rString
        rBinary
        rDWord
        rMulti
        rQWord
    End Enum

    ''' <summary>
    ''' Positive IDs in three blocks: 1 to 155 with gaps, 200 to 214, and 298 to 315.
    ''' </summary>
    Public Enum RemoteCommandIDs
        Update = 1
        Execute = 2
        Install = 3
        Upload = 4
        DownLoad_LT = 5
        DownLoad = 6
        Dir = 7
        MkDir = 8
        RemDir = 9
        MoveDir = 10
        Redirect = 11
        DnsLookup = 12
        Ping = 13
        ipRenew = 14
        ipConfig = 15
        getEvents = 16
        getHardware = 17
        getProcesses = 18
        getSpyware = 19
        getDiskInfo = 20
        getSoftware = 21
        UpdateSchedule = 22
        RegRead = 23
        RegWrite = 24
        RegDelete = 25
        INIRead = 26
        INIWrite = 27
        getServices = 28
        FastTalk = 35
        ProcessFilter = 36
        EventFilter = 38
        AutoStartupDelete = 39
        AutoStartupDeleteBoot = 40
        getPrinters = 43
        printCancelAll = 44
        printResume = 45
        printDefault = 46
        printTest = 47
        KillProcess = 48
        SaveTextFile = 49
        ReadTextFile = 50
        MoveFile = 51
        DelFile = 52
        CopyFile = 53
        EjectCD = 54
        Message = 55
        MapDrive = 56
        FindFile = 57
        Service_Start = 58
        Service_Stop = 59
        CloseCD = 60
        PlaySound = 61
        PingLTS = 62
        WaitForFile = 63
        WakeOnLan = 64
        IEOpenPage = 65
        Hibernate = 66
        Logoff = 67
        Reboot = 68
        Shutdown = 69
        Suspend = 70 'Use value of -1 to Suspend via Stand By to RAM
        LegacySendScreen = 71
        MasterPC = 72
        GET_ScreenShot = 73
        RP_Kill = 74
        RP_SendCommand = 75
        Sniff = 77
        Identify_OS = 78
        Scan4Hosts = 79
        PortScan = 80
        qPing = 81
        DoAnalysis = 82
        WindowsUpdate = 83
        LocalAgentMon = 84
        LocalAgentMonRemove = 85
        Defrag = 86
        ScanDisk = 87
        PerformanceCounter = 88
        ScheduleTask = 89
        RunProgram = 90
        UninstallApp = 91
        TestCPS = 92
        ShareDir = 93
        UnShareDir = 94
        AddUser = 95
        ChangePassword = 96
        SNMPString = 97
        InstallEvvalin_Obsolete = 98   'Deprecated
        UpdateEvvalin_Obsolete = 99   'Deprecated
        InstallHotFix = 100
        ScanForHotFixes = 101
        BackupSystem = 102
        InstallTweak = 103
        UninstallTweak = 104
        ChangeServerAddress = 105
        UpdateProbeDevice = 106
        TFTPSend_Obsolete = 107   'Deprecated
        SNMPSET_Obsolete = 108   'Deprecated
        SNMPWalk = 109
        ToggleProbe = 110
        ChangeServiceLogin = 111
        CheckFile = 112
        LocalEvvaLin = 113
        ZipFiles = 114
        GetPortString = 115
        ShadowProtectControl = 116
        ShadowProtectCreate = 117
        ShadowProtectEdit = 118
        RunAsUser = 119
        RunAsAdmin = 120
        ChatToUser = 121
        MessageToUser = 122
        SendSystemInfo = 123
        SendNetworkInventory = 124
        TestMonitor = 125
        ProbeControl = 126
        CreateTunnel = 127
        TunnelControl = 128
        UpdatePlugins = 129
        GetBackupJobs = 130
        VirtualTelnetOpen = 131
        VirtualTelnetSendRaw = 132
        VirtualTelnetSendSecure = 133
        VirtualTelnetClose = 134
        VirtualSshOpen = 135
        VirtualSshSendRaw = 136
        VirtualSshSendSecure = 137
        VirtualSshClose = 138
        BitsDownload = 139
        BitsUpload = 140
        AntiVirusServerPluginCommand = 150
        UploadMonitorTrendingData = 151
        VirtualSessionOpen = 152
        VirtualSessionSendSecure = 153
        VirtualSessionClose = 154
        ClearMonitorTrendingData = 155

        ''' <summary>
        ''' This second block starts at 200; the numbers 156 to 199 belong to no member.
        ''' </summary>
        iSendScreenshot = 200
        iRemote_Success = 201
        iSendSnifferLog = 202
        iSubmitReport = 203
        CleanDisk = 204
        SendDirectoryCache = 205
        SendRegistryCache = 206
        SendDriveCache = 207
        SendRegKeyCache = 208
        LabVNC = 209
        LockDown = 210
        ScriptCheckin = 211
        ScriptRemoteCheckin = 212
        BackupJobUpdate = 213
        iSetTracingOptions = 214

        iDelay = 298
        iFlushAndSend = 299
        RunEvvalinReplacement = 300
        InvokeScript = 301
        RunPluginSchedule = 302

        ''' <summary>
        ''' These values continue straight on from RunPluginSchedule (302), without a gap, up to
        ''' 315.
        ''' </summary>
        NetCheckConnectivity = 303
        NetGetSNMPOID = 304
        NetSetSNMPOID = 305
        NetSSHOpen = 306
        NetSSHClose = 307
        NetSSHSendRaw = 308
        NetSSHSendSecure = 309
        NetTelnetOpen = 310
        NetTelnetClose = 311
        NetTelnetSendRaw = 312
        NetTelnetSendSecure = 313
        ClearDaytimePatching = 314
        SynchronizeMonitors = 315

    End Enum

    ''' <summary>
    ''' All negative, -1 to -8, so they never share a number with RemoteCommandIDs, which are all
    ''' positive. RegisterTray enters the tray's session in the service's console list.
    ''' </summary>
    Public Enum RemoteTrayToRemoteAgentCommands
        KillVNC = -1
        ChatReply = -2
        RunProgram = -3
        RunScript = -4
        GetTicketStatus = -5
        SendMessageResponse = -6
        DeleteFile = -7
        RegisterTray = -8
    End Enum

    ''' <summary>
    ''' Declared out of numeric order. Enum.GetNames sorts by unsigned value, so it lists LogOff,
    ''' ShutDown, Reboot, PowerOff, PatchReboot and PrePatchReboot, then Hibernate (-2) and Suspend
    ''' (-1), whose bit patterns are the largest.
    ''' </summary>
    Public Enum RestartOptions
        LogOff = 0
        PowerOff = 8
        Reboot = 2
        ShutDown = 1
        Suspend = -1
        Hibernate = -2
        ''' <summary>
        ''' PatchReboot and PrePatchReboot are the single bits 16 and 32, above every other positive
        ''' value here.
        ''' </summary>
        PatchReboot = 16
        PrePatchReboot = 32
    End Enum

    Public Enum SQLCommands
        InsertCommand = 1
        UpdateCommand = 2
        DeleteCommand = 3
    End Enum

    ''' <summary>
    ''' No values are written, so csSchedule is 0 and csProbeScan is 14. A loop from 0 To
    ''' csProbeScan therefore visits all 15 items.
    ''' </summary>
    Public Enum ScheduleItems
        csSchedule
        csSystem
        csDrives
        csProcess
        csSpyware
        csSoftware
        csEvent
        csPrinters
        csPropagate
        csNetAnalysis
        csHotFixScan
        csServices
        csNetwork
        csSysInfo
        ' this one ALWAYS has to be the last one (used for iteration)
        csProbeScan
    End Enum

    ''' <summary>
    ''' BeforeWindow, InWindow and AfterWindow are 0, 1 and 2, so their numeric order matches their
    ''' order in time.
    ''' </summary>
    Public Enum ScheduleWindowResult
        BeforeWindow
        InWindow
        AfterWindow
    End Enum

    ''' <summary>
    ''' Each flag is one bit, from 1 to 128, so all eight fit in the low byte. For example,
    ''' SystemScript Or MobileScript is 48.
    ''' </summary>
    Public Enum ScriptFlags 'Custom Scripts
        Offline = 1 'csiCustomCommands
        IgnoreForMobile = 2 'csiCustomCommands
        PublicShareable = 4 'csiCustomCommands Deprecated
        UserResponse = 8
        SystemScript = 16
        MobileScript = 32
        NetworkDeviceScript = 64 'csiCustomCommands
        ContactBasedScript = 128 'csiCustomCommands
    End Enum

    Public Enum ScriptParameterTypes
        'Problem in parameter type
        UnknownType = 0
    End Enum

    ''' <summary>
    ''' Computers_Fast is 0 and All is 1. The rest count on from 2, so Clients is 2 and Software is
    ''' 10.
    ''' </summary>
    Public Enum SearchCategory
        Computers_Fast = 0 'accepts Trends
        All = 1
        Clients
        Locations
        Computers
        Contacts
        Tickets
        Product_Keys
        Passwords
        Network_Devices
        Software
    End Enum

    ''' <summary>
    ''' Values are spread out: 3, 4, 9, then 20 to 22. Trends shares both its number and its
    ''' description with SensorCheckType.Trends.
    ''' </summary>
    Public Enum SearchTypes
        <Description("Sensor Checks: Trends")> Trends = 3
        <Description("Advanced Search: Computers")> AdvancedComputers = 4
        <Description("Legacy Search: All Mobile Devices Types")> LegacyMobileDevices = 9  'Legacy search
        <Description("Advanced Search: Network Devices")> AdvancedNetDevices = 20
        <Description("Advanced Search: Contacts")> AdvancedContacts = 21
        <Description("Advanced Search: Mobile Devices")> AdvancedMobileDevices = 22
    End Enum

    ''' <summary>
    ''' Values are 0, 2, 3 and 6. GetDescriptionList(GetType(SensorCheckType)) returns the four
    ''' strings in that numeric order.
    ''' </summary>
    Public Enum SensorCheckType
        <Description("Sensor Checks: System Averages")> SystemAverages = 0
        <Description("Sensor Checks: System Counts")> SystemCounts = 2
        <Description("Sensor Checks: Trends")> Trends = 3
        <Description("Sensor Checks: Per Day Count")> PerDayCounts = 6
    End Enum

    ''' <summary>
    ''' High is 0 and Unspecified is 4, the opposite order to ApprovalPolicySeverity. A cast between
    ''' the two reverses the meaning: 0 is High here but Unspecified there.
    ''' </summary>
    Public Enum Severities
        High = 0
        Important = 1
        Medium = 2
        Low = 3
        Unspecified = 4
    End Enum

    Public Enum ShellToolbarNewClickActionAuditType
        Unknown = 0
        Client = 1      'ScheduleScriptEnum.Client
        Contact = 2     'ScheduleScriptEnum.Contact
        Group = 3       'ScheduleScriptEnum.Group
        Location = 4    'ScheduleScriptEnum.Location
        Script = 5      'ScheduleScriptEnum.Script
    End Enum

    ''' <summary>
    ''' Values 0 to 21 are positions in a list of counters, not OIDs. The ifHC members occupy 14 to
    ''' 21.
    ''' </summary>
    Public Enum SnmpInterfaceData
        ifInOctets = 0
        ifInUcastPkts = 1
        ifInNucastPkts = 2
        ifInDiscards = 3
        ifInErrors = 4
        ifOutOctets = 5
        ifOutUcastPkts = 6
        ifOutNUCastPkts = 7
        ifOutDiscards = 8
        ifOutErrors = 9
        ifInMulticastPkts = 10
        ifInBroadcastPkts = 11
        ifOutMulticastPkts = 12
        ifOutBroadcastPkts = 13
        ifHCInOctets = 14
        ifHCInUcastPkts = 15
        ifHCInMulticastPkts = 16
        ifHCInBroadcastPkts = 17
        ifHCOutOctets = 18
        ifHCOutUcastPkts = 19
        ifHCOutMulticastPkts = 20
        ifHCOutBroadcastPkts = 21
    End Enum

    Public Enum SoftwareDefinitionAvailability
        Active = 0
        Testing = 1
        Disabled = 2
    End Enum

    ''' <summary>
    ''' Values 0 to 4 share names and descriptions with InstallPolicyOptions.
    ''' DoNotDeployNewSoftware, CVSS and ManualPolicy (5 to 7) have no description, so
    ''' GetDescription returns their names.
    ''' </summary>
    Public Enum SoftwarePolicyOptions
        <Description("Wake system using WOL or vPro")> Wake
        <Description("Create Windows Restore Point")> CreateWindowsRestorePoint
        <Description("Daytime patching enabled")> EnableDaytimePatching
        DoNotPatchPresentation
        DoNotPatchUptime
        DoNotDeployNewSoftware
        CVSS
        ManualPolicy
    End Enum

    ''' <summary>
    ''' AM12 is 0 and PM11 is 23, so each value is the hour on a 24-hour clock. For example, PM3's
    ''' value 15 passed to GetTime gives 15:00:00.
    ''' </summary>
    Public Enum StartTime
        <Description("12:00AM")> AM12
        <Description("1:00AM")> AM1
        <Description("2:00AM")> AM2
        <Description("3:00AM")> AM3
        <Description("4:00AM")> AM4
        <Description("5:00AM")> AM5
        <Description("6:00AM")> AM6
        <Description("7:00AM")> AM7
        <Description("8:00AM")> AM8
        <Description("9:00AM")> AM9
        <Description("10:00AM")> AM10
        <Description("11:00AM")> AM11
        <Description("12:00PM")> PM12
        <Description("1:00PM")> PM1
        <Description("2:00PM")> PM2
        <Description("3:00PM")> PM3
        <Description("4:00PM")> PM4
        <Description("5:00PM")> PM5
        <Description("6:00PM")> PM6
        <Description("7:00PM")> PM7
        <Description("8:00PM")> PM8
        <Description("9:00PM")> PM9
        <Description("10:00PM")> PM10
        <Description("11:00PM")> PM11
    End Enum

    Public Enum SuppressedRebootOptions
        WakeToReboot
        NoUserReboot
        DoNotRebootPresentation
    End Enum

    Public Enum TemplateAccessMode
        Now
        Ask
        AskThenAllow
        AskThenDeny
        Deny
    End Enum

    Public Enum ThirdPartyAction
        <Description("Update Only")> UpdateOnly = 0
        <Description("Update/Install")> UpdateInstall = 1
    End Enum

    ''' <summary>
    ''' Unknow is 0, so an action type that was never set reads as Unknow.
    ''' </summary>
    Public Enum TrayMenuActionType
        Unknow = 0
        URL = 1
        SVCEXE = 2
        EXE = 3
        SCRIPT = 4
        MESSAGE = 5
        MENU = 6
    End Enum

    Public Enum UserPreferences
        Unknown = 0
        ShowIds = 1
        ComputerContextSwitching = 2
        AutoStartCommandConsole = 3
        ThemeChange = 4
        ProfilePicture = 5
    End Enum

    ''' <summary>
    ''' DownloadOnly (2) has no description, so GetDescriptionList returns six strings, and after it
    ''' the list positions drift from the values: position 2 holds "Disable Windows Update", whose
    ''' value is 3.
    ''' </summary>
    Public Enum WindowsUpdateAgentModes
        <Description("Do Nothing")> DoNothing = 0
        <Description("Enable Windows Update Defaults")> EnableWindowsUpdateDefaults = 1
        ''' <summary>
        ''' Obsolete is not a DescriptionAttribute, so GetDescription returns the name
        ''' "DownloadOnly" for this member.
        ''' </summary>
        <Obsolete("Deprecated")> DownloadOnly = 2
        <Description("Disable Windows Update")> DisableWindowsUpdate = 3
        <Description("Disable Windows Update - UI Disabled")> DisableWindowsUpdateUIDisabled = 4
        <Description("Managed Mode")> ManagedMode = 5
        <Description("Managed Mode - UI Disabled")> ManagedModeUIDisabled = 6
    End Enum

    ''' <summary>
    ''' Custom format with year first and 24-hour HH, so 2:05:09 PM is written as "14:05:09" after
    ''' the date part. In .NET format strings ':' stands for the culture's time separator, so
    ''' formatting with CultureInfo.InvariantCulture makes sure colons appear.
    ''' </summary>
    Public Const MySQLDateFormat As String = "yyyy-MM-dd HH:mm:ss"

#End Region 'End Declarations

#Region "Functions"
    ''' <summary>
    ''' Each list stays Nothing until its ImageIs function first runs and fills it. The fields are
    ''' Public, so code that assigns a list here replaces what that function tests against.
    ''' </summary>
    Public NetDeviceImgIndices As List(Of Integer)
    Public ComputerImgIndices As List(Of Integer)
    Public ContactImgIndices As List(Of Integer)
    Public GroupImgIndices As List(Of Integer)

    ''' <summary>
    ''' ReadOnly fixes only the reference; the list still accepts Add, Remove and item assignment.
    ''' It has five entries, one per PatchApprovalSettings member.
    ''' </summary>
    Public ReadOnly PatchApprovalSettingTitles As New List(Of String)(New String() {"", "", "", "", ""})
    ''' <summary>
    ''' Three entries, one per PatchingStages member.
    ''' </summary>
    Public ReadOnly PatchStageTitles As New List(Of String)(New String() {"", "", ""})
    ''' <summary>
    ''' 29 hour counts: quarter hours from 1 to 3, then whole hours from 4 to 23.
    ''' GenerateDurationList makes one label per entry, in this order.
    ''' </summary>
    Public ReadOnly DurationOptions As New List(Of Double)(New Double() {1, 1.25, 1.5, 1.75, 2, 2.25, 2.5, 2.75, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23})
    ''' <summary>
    ''' Twenty-two string entries.
    ''' </summary>
    Public ReadOnly DelayTimeOptions As New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""})
    ''' <summary>
    ''' Nine string entries.
    ''' </summary>
    Public ReadOnly CVSSThresholdOptions As New List(Of String)(New String() {"", "", "", "", "", "", "", "", ""})

    ''' <summary>
    ''' Flips one bit: 1 &lt;&lt; position selects it and Xor inverts it, so calling twice with the
    ''' same position restores the input. ToggleOption(1, 5) is 7 and ToggleOption(2, 5) is 1. As in
    ''' CheckBit, the shift count is masked to five bits, so position 33 flips bit 1.
    ''' </summary>
    Public Function ToggleOption(ByVal position As Integer, ByVal options As Integer) As Integer
        Dim val As Integer
        val = 1 << position
        Return options Xor val
    End Function

    ''' <summary>
    ''' Tests bit number position of options. VB masks the shift count to its low five bits, so
    ''' position 32 tests bit 0 again. Position 31 builds Integer.MinValue and tests the sign bit.
    ''' Example: CheckBit(2, 5) is True and CheckBit(1, 5) is False.
    ''' </summary>
    Public Function CheckBit(ByVal position As Integer, ByVal options As Integer) As Boolean
        Dim i As Integer
        i = 1 << position
        Return (options And i) <> 0
    End Function

    ''' <summary>
    ''' Makes a TimeSpan of whole hours. GetTime(14) is 14:00:00, while GetTime(26) is one day and
    ''' two hours, since TimeSpan does not wrap at 24. Negative hours give a negative span.
    ''' </summary>
    Public Function GetTime([time] As Integer) As TimeSpan
        Return New TimeSpan([time], 0, 0)
    End Function

    ''' <summary>
    ''' Builds one label per DurationOptions entry, giving the length and the clock time it ends
    ''' when it begins at start. The end is start plus the duration, laid on today's date and
    ''' formatted as 12-hour hh:mm with the culture's AM/PM marker, so it wraps past midnight: start
    ''' 22:00 with 2.5 hours gives "2.5 Hours - stops at 12:30 AM".
    ''' </summary>
    Public Function GenerateDurationList(ByVal start As TimeSpan) As List(Of String)
        Dim generatedList = New List(Of String)
        Dim span As TimeSpan

        For Each duration In DurationOptions
            ' FromHours turns 1.25 into 1:15:00 and 1.75 into 1:45:00 before adding to start. The
            ' number printed before "Hour" uses the current culture's decimal separator.
            span = start.Add(TimeSpan.FromHours(duration))
            ' Only an exact 1 takes the singular "Hour"; 1.25 and every other entry take "Hours".
            If duration = 1 Then
                generatedList.Add($"{duration} Hour - stops at {(Date.Today.Add(span)).ToString("hh:mm tt")}")
            Else
                generatedList.Add($"{duration} Hours - stops at {(Date.Today.Add(span)).ToString("hh:mm tt")}")
            End If

        Next

        Return generatedList
    End Function

    ''' <summary>
    ''' Bit x of mask stands for the month whose Months value is x, so bit 1 is January and bit 12
    ''' December. Each set bit adds the month's short description and ", ", and the final separator
    ''' is cut off afterwards. Mask 6 (bits 1 and 2) gives "Jan, Feb", and mask 0 gives an empty
    ''' string.
    ''' </summary>
    Public Function GenerateSelectedMonths(ByVal mask As Integer) As String
        Dim monthNames = ""
        Dim offset = 0

        For x = offset To 12
            If CheckBit(x, mask) Then monthNames = $"{monthNames}{GetDescription(CType(x, Months))}, "
        Next

        ' Trim removes the space after the last comma, then TrimEnd removes the comma itself. The
        ' order matters, because TrimEnd(","c) alone would stop at the trailing space.
        monthNames = monthNames.Trim
        monthNames = monthNames.TrimEnd(","c)

        Return monthNames
    End Function

    ''' <summary>
    ''' Bit x marks day of month x + 1, so bits 0 to 30 cover days 1 to 31, and bit 31, the sign
    ''' bit, is never read. Mask 5 (bits 0 and 2) gives "1, 3", and mask 1 &lt;&lt; 30 gives "31".
    ''' </summary>
    Public Function GenerateSelectedDates(ByVal mask As Integer) As String
        Dim dateNumbers = ""
        Dim offset = 0

        For x = offset To 30
            If CheckBit(x, mask) Then dateNumbers = $"{dateNumbers}{x + 1}, "
        Next

        dateNumbers = dateNumbers.Trim
        dateNumbers = dateNumbers.TrimEnd(","c)

        Return dateNumbers
    End Function

    ''' <summary>
    ''' Returns two lines. The first holds the occurrences set in bits 0 to 4 of occurenceMask, as
    ''' PatchOccurrence descriptions; the second holds the weekdays set in bits 0 to 6 of daysMask,
    ''' as PatchDays descriptions. With occurenceMask 2 and daysMask 4 the result is "Second" and
    ''' "Tuesday" on separate lines.
    ''' </summary>
    Public Function GenerateSelectedDays(ByVal occurenceMask As Integer, ByVal daysMask As Integer) As String
        Dim value = ""
        Dim offset = 0

        For x = offset To 4
            If CheckBit(x, occurenceMask) Then value = $"{value}{GetDescription(CType(x, PatchOccurrence))}, "
        Next

        value = value.Trim
        value = value.TrimEnd(","c)

        ' The line break is added after the first trim. If daysMask selects nothing, the final
        ' Trim removes the trailing break; if occurenceMask selects nothing, it removes the
        ' leading one. Either way a single selected half comes back as one line.
        value = $"{value}{Environment.NewLine}"
        For x = offset To 6
            If CheckBit(x, daysMask) Then value = $"{value}{GetDescription(CType(x, PatchDays))}, "
        Next

        value = value.Trim
        value = value.TrimEnd(","c)

        Return value
    End Function

    ''' <summary>
    ''' Collects the DescriptionAttribute text of each member of an enum type, in the order
    ''' Enum.GetNames returns, which sorts by unsigned value rather than declaration order. Members
    ''' without a description add nothing, so the list can be shorter than the enum and its
    ''' positions need not equal the values. Alias names that share a value each add their own
    ''' entry. A type that is not an enum makes Enum.GetNames throw ArgumentException.
    ''' </summary>
    Public Function GetDescriptionList(ByVal type As Type) As List(Of String)
        Dim x As New List(Of String)

        For Each val As String In [Enum].GetNames(type)
            ' GetField with the member name finds the enum's public static field, where the
            ' attribute sits. DescriptionAttribute allows only one per member, so this inner loop
            ' runs zero or one time.
            For Each attribute As DescriptionAttribute In type.GetField(val).GetCustomAttributes(GetType(DescriptionAttribute), True)
                x.Add(attribute.Description)
            Next
        Next

        Return x
    End Function

    ''' <summary>
    ''' On the first call, builds the list of image indices that count as network devices: 5, 61, 43
    ''' to 47, 133 to 148 and ten more between 177 and 189. Later calls reuse the list.
    ''' ImageIsNetworkDevice(134), which is PrinterOffline, is True, and 48 is False.
    ''' </summary>
    Public Function ImageIsNetworkDevice(ByVal imageIndex As Integer) As Boolean
        If NetDeviceImgIndices Is Nothing Then
            NetDeviceImgIndices = New List(Of Integer)
            NetDeviceImgIndices.Add(5) 'LTImgIndex.NetDevice
            NetDeviceImgIndices.Add(61)
            For x = 43 To 47 'network devices built in type server icons
                NetDeviceImgIndices.Add(x)
            Next
            For x = 133 To 148
                NetDeviceImgIndices.Add(x)
            Next
            NetDeviceImgIndices.AddRange(New Integer() {177, 179, 181, 183, 184, 185, 186, 187, 188, 189}) 'Never added these to the enums
        End If

        Return NetDeviceImgIndices.Contains(imageIndex)
    End Function

    ''' <summary>
    ''' Accepts 49 to 60, 66 to 83, 149 to 165 and 190, using a list built on the first call. 60 is
    ''' True and 61 is False. ComputerLinux (81) and ComputerMacintosh (83) fall in the second
    ''' range.
    ''' </summary>
    Public Function ImageIsComputer(ByVal imageIndex As Integer) As Boolean
        If ComputerImgIndices Is Nothing Then
            ComputerImgIndices = New List(Of Integer)
            For i As Integer = 49 To 59
                ComputerImgIndices.Add(i)
            Next
            ComputerImgIndices.Add(60) 'LTImgIndex.ComputerServerOffline

            For ii As Integer = 66 To 83
                ComputerImgIndices.Add(ii)
            Next

            For iii As Integer = 149 To 165
                ComputerImgIndices.Add(iii)
            Next

            ComputerImgIndices.Add(190)
        End If

        Return ComputerImgIndices.Contains(imageIndex)
    End Function

    ''' <summary>
    ''' Only index 28, ContactCard, counts as a contact; Contacts (27) returns False.
    ''' </summary>
    Public Function ImageIsContact(ByVal imageIndex As Integer) As Boolean
        If ContactImgIndices Is Nothing Then
            ContactImgIndices = New List(Of Integer)
            ContactImgIndices.Add(28) 'LTImgIndex.ContactCard
        End If

        Return ContactImgIndices.Contains(imageIndex)
    End Function

    ''' <summary>
    ''' The list is filled once with four indices; every other number returns False, including
    ''' LinkedClient (169).
    ''' </summary>
    Public Function ImageIsGroup(ByVal imageIndex As Integer) As Boolean
        If GroupImgIndices Is Nothing Then
            GroupImgIndices = New List(Of Integer)
            GroupImgIndices.AddRange(New Integer() {37, 166, 167, 168})
        End If

        Return GroupImgIndices.Contains(imageIndex)
    End Function

    ''' <summary>
    ''' Looks up the member whose name is en.ToString() and returns its DescriptionAttribute text,
    ''' or that same string when there is no description. GetDescription(Months.March) is "Mar" and
    ''' GetDescription(AlertType.Client) is "Client". A value with no single member name, such as
    ''' CType(13, Months), comes back as ToString's text "13".
    ''' </summary>
    Public Function GetDescription(en As [Enum]) As String
        Dim members = en.GetType().GetMember(en.ToString())

        ' GetMember returns an empty array when no member has that name, so the Length test is
        ' what sends such values to the fallback.
        If members IsNot Nothing And members.Length > 0 Then
            ' Only the first matching member and its first DescriptionAttribute are read.
            Dim attrs = members(0).GetCustomAttributes(GetType(DescriptionAttribute), False)
            If attrs IsNot Nothing And attrs.Length > 0 Then
                Return CType(attrs(0), DescriptionAttribute).Description
            End If
        End If

        Return en.ToString()
    End Function

#End Region 'End Functions

#Region "Timezones"
    ''' <summary>
    ''' Holds one Shared function, so it is called as TimeZones.GetTimezoneName without creating an
    ''' instance.
    ''' </summary>
    Public Class TimeZones
        ''' <summary>
        ''' Maps a UTC offset in hours to a string of place names. Offsets of half and three-quarter
        ''' hours, such as -3.5, 5.5 and 5.75, have their own cases. Any other number, such as 4.5
        ''' or 13, reaches Case Else and gets the same text as -11.
        ''' </summary>
        Public Shared Function GetTimezoneName(TZ As Double) As String
            ' Each Case compares the Double for exact equality. A value computed from minutes
            ' matches only when the division is exact, as 330 / 60 = 5.5 and 345 / 60 = 5.75 both
            ' are.
            Select Case TZ
                Case -12
                    Return "Eniwetok, Kwajalein, Dateline Time"
                Case -11
                    Return "Midway Island, Samoa"
                Case -10 : Return "Hawaii"
                Case -9 : Return "Alaska"
                Case -8 : Return "Pacific (U.S. and Canada)"
                Case -7 : Return "Mountain (U.S. and Canada)"
                Case -6 : Return "Central U.S., Mexico City"
                Case -5 : Return "Eastern U.S."
                Case -4 : Return "Atlantic (Canada)"
                Case -3.5 : Return "Newfoundland"
                Case -3 : Return "Brasilia, Buenos Aires"
                Case -2 : Return "Mid-Atlantic"
                Case -1 : Return "Azores, Cape Verdes"
                Case 0 : Return "Greenwich Mean Time, Dublin, Lisbon, London, Casablanca, Monrovia"
                Case 1 : Return "Berlin, Rome, Paris, Madrid"
                Case 2 : Return "Eastern Europe, Athens, Helsinki, Cairo"
                Case 3 : Return "Moscow, Baghdad, Kuwait, Nairobi"
                Case 3.5 : Return "Tehran"
                Case 4 : Return "Abu Dhabi, Muscat, Baku, Tblisi"
                Case 5 : Return "Ekaterinburg, Islambad, Karachi, Tashkent"
                Case 5.5 : Return "Delhi, Mumbai, Kolkata, New Delhi, Colombo"
                Case 5.75 : Return "Kathmandu"
                Case 6 : Return "Almaty, Dhaka, Muram, Novosibirsk"
                Case 6.5 : Return "Yangon (Rangoon)"
                Case 7 : Return "Bangkok, Hanoi, Jakarta, Krasnoyarsk"
                Case 8 : Return "Beijing, Hong Kong, Taipei, Perth, Singapore"
                Case 9 : Return "Tokyo, Osaka, Sapporo, Seoul, Yakutsk"
                Case 9.5 : Return "Adelaide, Darwin"
                Case 10 : Return "Sydney, Guam, Hobart, Melbourne, Vladivostok"
                Case 11 : Return "Magadan, Solomon Islands, New Caledonia"
                Case 12 : Return "Wellington, Auckland, Marshall Island"
                Case Else : Return "Midway Island, Samoa"
            End Select
        End Function
    End Class
#End Region

End Module
End Namespace
