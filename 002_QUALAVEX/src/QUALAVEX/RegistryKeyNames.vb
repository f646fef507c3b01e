Namespace QUALAVEX
    ''' <summary>
    ''' The agent's registry key under HKEY_LOCAL_MACHINE, ending in a backslash:
    ''' SOFTWARE\MainRegkey\ and the service name without its first two characters.
    ''' </summary>
    Public NotInheritable Class RegistryHelpers
        Public Shared ReadOnly Property DisplayTitle As String
            Get
                Return "SOFTWARE\" & Settings.MainRegkey & "\" & LTServiceName.Substring(2) & "\"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The settings subkey and the file that keeps a copy of the key-value storage.
    ''' </summary>
    Public NotInheritable Class Defaults
        Public Const SettingsSubKey As String = "Settings"
        Public Const RegistrySafeIni As String = "RegistrySafe.ini"
    End Class

    ''' <summary>
    ''' Value names under the settings subkey.
    ''' </summary>
    Public NotInheritable Class ValueNames
        Public Const qthresh As String = "qthresh"
        Public Const id As String = "ID"
        Public Const encryptedPassword As String = "Password"
        Public Const encryptedServicepass As String = "ServicePassword"
        Public Const serverid As String = "ServerID"
        Public Const uninstall As String = "Uninstall"
        Public Const tempDir As String = "TempDir"
        Public Const inremovalprogress As String = "InRemovalProgress"
        Public Const enabled As String = "Enabled"
        Public Const Version As String = "Version"
        Public Const encryptedServerPassword As String = "ServerPassword"
        Public Const encryptedProxyNTLMPassword As String = "ProxyNTLMPassword"
        Public Const PasswordResetKey As String = "PasswordResetKey"
        Public Const Counters As String = "Counters"
    End Class

    ''' <summary>
    ''' Value names SaveSettings writes to the DisplayTitle key itself. No loader reads them, so each
    ''' value is its own name.
    ''' </summary>
    Public NotInheritable Class LTServiceKeys
        Public Const CredentialPassword As String = "CredentialPassword"
        Public Const Version As String = "Version"
        Public Const UsingProxy As String = "UsingProxy"
        Public Const ServerPassword As String = "ServerPassword"
        Public Const CheckinControlChannelPort As String = "CheckinControlChannelPort"
        Public Const ProxyPassword As String = "ProxyPassword"
        Public Const ProxyUser As String = "ProxyUser"
        Public Const ProxyServerUrl As String = "ProxyServerUrl"
        Public Const ProxyServerPort As String = "ProxyServerPort"
        Public Const ProxyDomain As String = "ProxyDomain"
        Public Const CommandTimeout As String = "CommandTimeout"
        Public Const Debuging As String = "Debuging"
        Public Const MaxServerCount As String = "MaxServerCount"
        Public Const TrayPassword As String = "TrayPassword"
        Public Const TicketLink As String = "TicketLink"
        Public Const ProxyServerPassword As String = "ProxyServerPassword"
        Public Const SavedMAC As String = "SavedMAC"
        Public Const HeartbeatInterval As String = "HeartbeatInterval"
        Public Const CheckinInterval As String = "CheckinInterval"
        ''' <summary>
        ''' 1 when the agent is a network probe (ToggleProbe).
        ''' </summary>
        Public Const ProbeInstalled As String = "ProbeInstalled"
        Public Const CheckinControlChannel As String = "CheckinControlChannel"
        Public Const EvvaLinDriverChannel As String = "EvvaLinDriverChannel"
        Public Const EvvaLinChannel As String = "EvvaLinChannel"
        ''' <summary>
        ''' Both a value of the DisplayTitle key and the subkey that holds the log locations.
        ''' </summary>
        Public Const LogLocation As String = "LogLocation"
    End Class

    ''' <summary>
    ''' The deployment value of the DisplayTitle key. No loader reads it.
    ''' </summary>
    Public NotInheritable Class LTSettingsKeys
        Public Const Deployment As String = "Deployment"
    End Class

    ''' <summary>
    ''' The system key and its value names. The key is the settings subkey, and each name is the
    ''' one LoadRegistrySettings reads the same SystemSettings slot from; the slot follows each
    ''' name.
    ''' </summary>
    Public NotInheritable Class LTSystemKeyNames
        Public Const Base As String = Defaults.SettingsSubKey
        Public Const LastLogChange As String = ValueNames.qthresh ' 25
        Public Const UninstallString As String = ValueNames.id ' 10
        Public Const SQLLogin As String = ValueNames.encryptedPassword ' 14
        Public Const SQLPassword As String = ValueNames.encryptedServicepass ' 15
        Public Const AutoUpdateScript As String = ValueNames.serverid ' 13
        Public Const curver As String = ValueNames.uninstall ' 3
        Public Const ComputerName As String = ValueNames.tempDir ' 5
        Public Const LocalNameOSID As String = ValueNames.inremovalprogress ' 7
        Public Const PingMask As String = ValueNames.enabled ' 8
        Public Shared ReadOnly ComputerModel As String = StringTable.fmf(93941) ' 9
        Public Shared ReadOnly usrlocsystemno As String = StringTable.fmf(94062) ' 22
        Public Shared ReadOnly SystemLocationID As String = StringTable.fmf(93960) ' 26
        Public Shared ReadOnly SystemNumber As String = StringTable.fmf(94073) ' 20
        Public Shared ReadOnly Logging As String = StringTable.fmf(93729) ' 4
        ''' <summary>
        ''' Slot 0. The loader sets it to 300 and reads no value for it.
        ''' </summary>
        Public Const AllowDLL As String = "AllowDLL"
        Public Shared ReadOnly DriveType As String = StringTable.fmf(93868) ' 16
        Public Shared ReadOnly Prevcontime As String = StringTable.fmf(94052) ' 23
        Public Shared ReadOnly Checkingrpchcmte As String = StringTable.fmf(94065) ' 21
        Public Shared ReadOnly TimeZone As String = StringTable.fmf(94018) ' 19
        Public Shared ReadOnly Checkssps As String = StringTable.fmf(93971) ' 24
        Public Shared ReadOnly InstallPath As String = StringTable.fmf(93753) ' 2
        Public Shared ReadOnly UtcOffset As String = StringTable.fmf(94039) ' 18
        Public Shared ReadOnly SystemLocation As String = StringTable.fmf(93908) ' 6
        Public Shared ReadOnly LastUpdate As String = StringTable.fmf(94046) ' 17
        Public Shared ReadOnly nxtrefchk As String = StringTable.fmf(93698) ' 1
        Public Shared ReadOnly ServerPasswordType As String = StringTable.fmf(93841) ' 11
        Public Shared ReadOnly SysLogAuto As String = StringTable.fmf(94005) ' 27
        Public Shared ReadOnly SysLogAllowPurge As String = StringTable.fmf(93988) ' 28
        Public Shared ReadOnly ShellLogging As String = StringTable.fmf(94167) ' 29
        Public Shared ReadOnly ShellRunAsUser As String = StringTable.fmf(94157) ' 30
        Public Shared ReadOnly SysLogLengthLimit As String = StringTable.fmf(94205) ' 31
        Public Shared ReadOnly SysLogIncludeWTF As String = StringTable.fmf(94189) ' 32
        Public Shared ReadOnly SysLogAutoMon As String = StringTable.fmf(94109) ' 33
        Public Shared ReadOnly SysLogAutoTicket As String = StringTable.fmf(94093) ' 34
        Public Shared ReadOnly SecurityCheck As String = StringTable.fmf(94130) ' 35
        Public Shared ReadOnly SysHist As String = StringTable.fmf(94118) ' 36
        Public Shared ReadOnly SysHistRemote As String = StringTable.fmf(90196) ' 37
        Public Shared ReadOnly SysHistTicket As String = StringTable.fmf(90234) ' 38
        Public Shared ReadOnly SysHistMon As String = StringTable.fmf(90229) ' 39
        Public Shared ReadOnly SysHistMonEmail As String = StringTable.fmf(90139) ' 70
        Public Shared ReadOnly SysHistMonReboot As String = StringTable.fmf(90120) ' 71
        Public Shared ReadOnly SysHistScript As String = StringTable.fmf(90161) ' 40
        Public Shared ReadOnly SysHistScriptscheuid As String = StringTable.fmf(90148) ' 41
        Public Shared ReadOnly SysHistScriptnmt As String = StringTable.fmf(90315) ' 42
        Public Shared ReadOnly SysHistScriptnmtuid As String = StringTable.fmf(90366) ' 43
        Public Shared ReadOnly SysHistScripochm As String = StringTable.fmf(90336) ' 44
        Public Shared ReadOnly SysHistScripoch As String = StringTable.fmf(90263) ' 45
        Public Shared ReadOnly SysHistScripochusechk As String = StringTable.fmf(90253) ' 46
        Public Shared ReadOnly SysHistScripochuid As String = StringTable.fmf(90244) ' 47
        Public Shared ReadOnly SysHistSched As String = StringTable.fmf(90288) ' 48
        Public Shared ReadOnly SysHistSchedteuid As String = StringTable.fmf(90287) ' 49
        Public Shared ReadOnly SysHistCfgCh As String = StringTable.fmf(90462) ' 50
        Public Shared ReadOnly SysHistCfgChEmail As String = StringTable.fmf(90444) ' 51
        Public Shared ReadOnly SysHistCfgChUsrId As String = StringTable.fmf(90481) ' 52
        Public Shared ReadOnly SysHistMsg As String = StringTable.fmf(90465) ' 53
        Public Shared ReadOnly SysHistMsgEmail As String = StringTable.fmf(90384) ' 54
        Public Shared ReadOnly SysHistMsgUsrId As String = StringTable.fmf(90370) ' 55
        Public Shared ReadOnly SysHistEvntMsg As String = StringTable.fmf(90416) ' 56
        Public Shared ReadOnly SysHistEvntMsgUsrId As String = StringTable.fmf(90413) ' 57
        Public Const SysHistEvntMsgEmail As String = ValueNames.Version ' 58
        Public Const NaPass As String = ValueNames.encryptedServerPassword ' 59
        Public Const CheckinControlChannelPassword As String = ValueNames.encryptedProxyNTLMPassword ' 60
        Public Shared ReadOnly Proxy As String = StringTable.fmf(90597) ' 72
    End Class

    ''' <summary>
    ''' More value names of the system key, paired with LoadRegistrySettings as in LTSystemKeyNames,
    ''' and the parent value of a known device, as LoadKnownDevices reads it.
    ''' </summary>
    Public NotInheritable Class LTSystemKeys
        Public Shared ReadOnly InNetLoada As String = StringTable.fmf(76143) ' 12
        Public Const SecondaryServer As String = ValueNames.PasswordResetKey ' 61
        Public Shared ReadOnly DeviceSessionId As String = StringTable.fmf(244480) ' 62
        Public Shared ReadOnly Deployment As String = StringTable.fmf(244735) ' 63
        Public Shared ReadOnly SysHistStateCh As String = StringTable.fmf(244725) ' 64
        Public Shared ReadOnly SysHistStateChEmail As String = StringTable.fmf(244612) ' 65
        Public Shared ReadOnly SysHistStateChUsrId As String = StringTable.fmf(244660) ' 66
        Public Shared ReadOnly SysHistPatchEmail As String = StringTable.fmf(244644) ' 67
        Public Shared ReadOnly SysHistPatchUsrId As String = StringTable.fmf(244822) ' 68
        Public Shared ReadOnly UsrLocSystemNumber As String = StringTable.fmf(244805) ' 69
        Public Const ParentDeviceGUID As String = "ParentGUID"
    End Class

    ''' <summary>
    ''' Values of one startup definition, as LoadRegistryRecords reads them.
    ''' </summary>
    Public NotInheritable Class LTStartupKeys
        Public Const Id As String = "TicketID"
        Public Const Kind As String = "Date"
        Public Shared ReadOnly Path As String = StringTable.fmf(193658)
        Public Const Flags As String = "DateLastModified"
    End Class

    ''' <summary>
    ''' Values of one event record, as LoadExtendedRecords reads them.
    ''' </summary>
    Public NotInheritable Class LTEventKeys
        Public Const Id As String = "TicketID"
        Public Const ClearResults As String = "IDKey"
        Public Const LastModified As String = "Name"
        Public Const ClearDeviceSoftware As String = "MachineEmail"
        Public Const Config As String = "MachineFrom"
        Public Shared ReadOnly DeviceId As String = StringTable.fmf(230197)
        Public Const Parameters As String = "DateLastModified"
        Public Const Result As String = "TicketStatus"
        Public Const RegenSoftware As String = "LocationID"
        Public Const RunAgent As String = "DateLastNotified"
    End Class

    ''' <summary>
    ''' Values of one role definition, as LoadDetailedRecords reads them.
    ''' </summary>
    Public NotInheritable Class LTRoleDefinitionKeys
        Public Const Id As String = "ScriptId"
        Public Const Name As String = "Computer Name"
        Public Const FieldName As String = "ClientName"
        Public Const ComparisonText As String = "ScriptName"
        Public Shared ReadOnly Result As String = StringTable.fmf(56452)
        Public Const ValueTemplate As String = "Comment"
        Public Const AlternateValue As String = "DateModlfied"
        Public Const MatchKey As String = "DateTimeToStart"
        Public Const ParentId As String = "LastStatus"
        Public Shared ReadOnly ElementKind As String = StringTable.fmf(230197)
    End Class

    ''' <summary>
    ''' Values of one folder cleanup rule, as LoadInventoryRecords reads them.
    ''' </summary>
    Public NotInheritable Class LTCleanupRuleKeys
        Public Const Id As String = "TicketID"
        Public Shared ReadOnly Path As String = StringTable.fmf(193658)
        Public Const Recurse As String = "DateRecieved"
        Public Const AgeDays As String = "MachineTicket"
        Public Const NamePattern As String = "MachineTicketID"
    End Class

    ''' <summary>
    ''' Values of one condition check item, as LoadSimpleRecords reads them.
    ''' </summary>
    Public NotInheritable Class LTCheckItemKeys
        Public Const Id As String = "TicketID"
        Public Const FilePath As String = "DateReplied"
        Public Const Definition As String = "ReplyMessage"
        Public Const Comparator As String = "ReplyType"
        Public Shared ReadOnly Result As String = StringTable.fmf(56452)
    End Class

    ''' <summary>
    ''' Values of one monitor or event monitor; LoadMonitors reads the monitors' back.
    ''' </summary>
    Public NotInheritable Class LTMonitorKeys
        Public Const Address As String = "Address"
        Public Const Port As String = "Port"
        Public Const Action As String = "Action"
        Public Const OriginalDataIn As String = "OriginalDataIn"
        Public Const DataOut As String = "DataOut"
        Public Const Interval As String = "Interval"
        Public Const AlertType As String = "AlertType"
        Public Const DataCollector As String = "DataCollector"
        Public Const LastCollection As String = "LastCollection"
        Public Const DeviceId As String = "DeviceId"
        Public Const Version As String = "Version"
        Public Const FailCount As String = "FailCount"
    End Class

    ''' <summary>
    ''' Values shared by one SNMP variable binding and one channel record. No loader reads them.
    ''' </summary>
    Public NotInheritable Class LTServicekeyNames
        Public Const Id As String = "Id"
        Public Const Address As String = "Address"
        Public Const Type As String = "Type"
        Public Const Result As String = "Result"
        Public Const Value As String = "Value"
    End Class

    ''' <summary>
    ''' The values only a channel record has. No loader reads them.
    ''' </summary>
    Public NotInheritable Class LTChannelKeys
        Public Const ChannelType As String = "ChannelType"
        Public Const Options As String = "Options"
    End Class

    ''' <summary>
    ''' The value of one stored credential. No loader reads it.
    ''' </summary>
    Public NotInheritable Class LTCredentialKeys
        Public Const Password As String = "Password"
    End Class

    ''' <summary>
    ''' The subkey under DisplayTitle that holds the SNMP variable bindings. No loader reads it.
    ''' </summary>
    Public NotInheritable Class evteno
        Public Const regBase As String = "regBase"
    End Class

    ''' <summary>
    ''' The known-devices subkey and the values of one device, as LoadKnownDevices reads them.
    ''' RegKeyName holds the device GUID.
    ''' </summary>
    Public NotInheritable Class LTKnownDevicesKey
        Public Const RegKeyBase As String = "\KnownDevices"
        Public Const RegKeyName As String = "GUID"
        Public Const RegKeyDeviceName As String = "Device Name"
        Public Const RegKeyDefaultCollection As String = "DefaultCollection"
    End Class

    ''' <summary>
    ''' The detection-template subkey and the values of one template, as LoadDetectionTemplates
    ''' reads them. A rule value is RegKeyRuleBase and the rule number; the loader drops the first
    ''' four characters of the name, so the base is four characters long.
    ''' </summary>
    Public NotInheritable Class LTDetectionTemplateKey
        Public Const RegKeyBase As String = "\Detections"
        Public Const RegKeyGUID As String = "GUID"
        Public Const RegKeyName As String = "Name"
        Public Const RegKeyAppliesTo As String = "AppliesTo"
        Public Const RegKeyResultsIn As String = "ResultsIn"
        Public Const RegKeyRuleBase As String = "Req_"
    End Class

    ''' <summary>
    ''' The collection-template subkey and the values of one template, as LoadCollectionTemplates
    ''' reads them. Rule values are named as for detection templates.
    ''' </summary>
    Public NotInheritable Class LTCollectionTemplateKey
        Public Const RegKeyBase As String = "\CollectionTemplates"
        Public Const RegKeyName As String = "Name"
        Public Const IsLevelStop As String = "IsLevelStop"
        Public Const IsSubLevel As String = "IsSubLevel"
        Public Const RetrieveMethod As String = "CollectionMethod"
        Public Const CustomTableName As String = "CustomTableName"
        Public Const Indexes As String = "Indexes"
        Public Const RegKeyGUID As String = "GUID"
        Public Const RegKeyDeviceGUID As String = "DeviceGuid"
        Public Const RegKeyRuleBase As String = "Req_"
    End Class
End Namespace

''' <summary>
''' The agent's key under HKEY_LOCAL_MACHINE, ending in a backslash, as the patching and
''' inventory modules name it.
''' </summary>
Public Module modLabReg
    Public ReadOnly Property EvvaLinSvcBaseRegKey As String
        Get
            Return QUALAVEX.RegistryHelpers.DisplayTitle
        End Get
    End Property
End Module
