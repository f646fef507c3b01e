' Holds one automation script in memory and converts it to and from its stored forms. The script
' is a DataSet with a single-row Scripts table of script-wide text and a ScriptSteps table with
' one row per step, plus plain metadata fields, a ScriptFlags bit set and license values. For the
' database, the license XML from GetLicenseXmlString and the DataSet XML go through
' StringUtilities.GzipString and, for any license type other than Unlicensed, through
' EvvaLinHash.Encrypt with a key text built from CdKey. LoadFromDataRow reverses that through
' RevertScriptEncodedColumn and then cross-checks three GUID copies, while StoreInXmlNode and
' RetrieveFromXmlNode offer a plain XML path. Set CdKey before any encrypted read or write, and
' call InitializeScriptDataSet or a load before adding steps or using table-backed properties.
Imports MeldeLix.Utilities
Imports System.IO
Imports System.Globalization

Namespace Scripting
''' <summary>
''' Each instance owns its DataSet, and InitializeScriptDataSet, LoadFromDataRow and
''' RetrieveFromXmlNode all replace it. Table references that callers obtained earlier, for example
''' from GetScriptStepTable, then no longer belong to this script. Shared members (DoComparison,
''' LegacyDoComparison, GetIndentationValue and the nested ScriptStep helpers) need no instance.
''' </summary>
Public Class PackedScript
    ''' <summary>
    ''' Represents a fully enhanced packed script.  This class in internal to the UI.
    ''' </summary>
    ''' <remarks></remarks>

    Private Const LicenseRootNode As String = "LicenseData"
    ''' <summary>
    ''' Element names of the license XML written by GetLicenseXmlString and matched by name in
    ''' LoadFromDataRow. Both sides use these constants, so renaming one changes the stored format
    ''' and stops older license data from being read.
    ''' </summary>
    Private Const LicenseNodeType As String = "Type"
    Private Const LicenseNodeRunCounter As String = "RunCounter"
    Private Const LicenseNodeExpireDate As String = "ExpireDate"
    Private Const LicenseNodeScriptVersion As String = "ScriptVersion"
    Private Const LicenseNodeScriptGuid As String = "ScriptGuid"

    ''' <summary>
    ''' Passed unchanged as the passphrase argument of every EvvaLinHash.Encrypt and Decrypt call in
    ''' this class, so the writing side and the reading side use the same value next to the key from
    ''' EncryptKey.
    ''' </summary>
    Private Const HashPassphrase As String = "<hash-passphrase>"

    ''' <summary>
    ''' Holds both the Scripts table and the ScriptSteps table. GetXml of this whole DataSet is what
    ''' goes into the ScriptData column, so any table added to it is persisted as well.
    ''' </summary>
    Friend _sciptDataSet As DataSet = Nothing

    ''' <summary>
    ''' Name of the Scripts table and its columns. The table keeps a single row, and every
    ''' table-backed property reads or writes row 0 only.
    ''' </summary>
    Private Const ScriptTableName As String = "Scripts"
    Private Const ScriptTableExtradDataFields As String = "ExtraDataFields"
    Private Const ScriptTableParameters As String = "Parameters"
    Private Const ScriptTableGlobals As String = "Globals"
    Private Const ScriptTableScriptVersion As String = "ScriptVersion"
    Private Const ScriptTableScriptGuid As String = "ScriptGuid"

    ''' <summary>
    ''' Public names of the steps table and its columns. They are used by AddScriptStep and
    ''' EnsureDataSetsHaveCorrectColumns, and they appear in DataTable.Select filters such as the
    ''' Action=1 filter built in GetScriptStepsForFunctionType.
    ''' </summary>
    Public Const ScriptStepsTableName As String = "ScriptSteps"
    Public Const ScriptStepsTableAction As String = "Action"
    Public Const ScriptStepsTableFunctionId As String = "FunctionId"
    Public Const ScriptStepsTableParamOne As String = "Param1"
    Public Const ScriptStepsTableParamTwo As String = "Param2"
    Public Const ScriptStepsTableParamThree As String = "Param3"
    Public Const ScriptStepsTableParamFour As String = "Param4"
    Public Const ScriptStepsTableParamFive As String = "Param5"
    Public Const ScriptStepsTableParamSort As String = "Sort"
    Public Const ScriptStepsTableParamContinue As String = "Continue"
    Public Const ScriptStepsTableParamOsLimit As String = "OsLimit"
    Public Const ScriptStepsTableIndentation As String = "Indentation"

    ''' <summary>
    ''' Both tables live inside _sciptDataSet and are reassigned whenever that DataSet is rebuilt.
    ''' _scriptTable carries one row of script-wide values, and _scriptStepsTable carries one row
    ''' per step.
    ''' </summary>
    Private _scriptTable As DataTable = Nothing
    Private _scriptStepsTable As DataTable = Nothing
    Public Const CommandOverrideNone As Integer = 0
    Public Const CommandOverrideSuccess As Integer = 1
    Public Const CommandOverrideFailure As Integer = 2

    ''' <summary>
    ''' Stored in the Action column of each step row. GetScriptStepsForFunctionType filters on these
    ''' values, so ThenSection produces the filter Action=2.
    ''' </summary>
    Public Enum FunctionTypes
        InitialCheck = 1
        ThenSection = 2
        ElseSection = 3
    End Enum

    ''' <summary>
    ''' Step logging state of a running instance, kept in ScriptInstance.CurrentScriptLoggingState
    ''' and set through SetLoggingEnum: 0 not decided yet, 1 on, 2 off with the notice logged.
    ''' </summary>
    Public Enum LoggingStates
        DecideOnLogging = 0
        EnableLogging = 1
        DisableLoggingWarningSent = 2
    End Enum

    ''' <summary>
    ''' The state of a running instance whose current step has not started yet; the same number as
    ''' ScriptInstance.ScriptStates.NewStep.
    ''' </summary>
    Public Enum StepStates
        StepNew = 0
    End Enum

    ''' <summary>
    ''' Stored in the FunctionId column of step rows and tested by AddScriptStep, ScriptStep and
    ''' IsFunctionInitialCheck. The numbers are persisted, so existing members must keep their
    ''' values. Some numbers, such as 38, 112, 145 and 232 to 234, have no member.
    ''' </summary>
    Public Enum FunctionIdentifiers
        ''' <summary> Label for breaking the script into sections  </summary>
        InitialIfTrue = 1
        EvvaLinCommand = 2

        ''' <summary> Initial Process Exists - returns TRUE if the process is running  </summary>
        InitialProcessExists = 3

        ''' <summary> Initial Registry Check - returns TRUE if Reg value matches given data  </summary>
        InitialRegistryCheck = 4

        ''' <summary> Compares a variable to a given value  </summary>
        InitialVariableCheck = 5
        InitialServiceIsRunningCheck = 6

        ''' <summary> Initial File Check - returns TRUE if the file exists/does not exists  </summary>
        InitialFileCheck = 7
        InitialConsoleLoggedOn = 8
        ''' <summary>
        ''' The only identifier that AddScriptStep turns into the UserResponse script flag;
        ''' IfUserResponse (116) does not set it.
        ''' </summary>
        InitialUserResponse = 9
        InitialINIFileCheck = 10
        InitialSQLDataCheck = 11

        ''' <summary> End Process command  </summary>
        ProcessKill = 12

        ''' <summary> Delete file on targeted computer  </summary>
        FileDelete = 13
        RegistryDeleteKey = 14
        ProcessExecute = 15
        Shell = 16
        ScriptRun = 17
        FileUpload = 18
        FileDownloadUrlSite = 19

        ''' <summary> Set the value of a script variable  </summary>
        VariableSet = 20
        ScriptSleep = 21
        Reboot = 22
        FileRename = 23
        Email = 24
        ConsoleShowMessage = 25
        ConsoleOpenBrowser = 26

        ''' <summary> Writes a value to the registry  </summary>
        RegistrySetValue = 27
        FileDownload = 28
        ScriptLogMessage = 29
        ConsoleLogoffUser = 30
        EvvaLinFasTalk = 31
        PrinterSetDefault = 32
        PrinterClearQueue = 33
        FileCopy = 34
        ServiceStart = 35
        ServiceStop = 36
        ConsoleScreenCapture = 37
        DiskDefrag = 39
        DiskCheck = 40
        PerformanceCounterGet = 41
        ConsoleExecute = 42
        ShareCreate = 43
        ShareDelete = 44
        ResendErrorLogs = 45
        TicketCreate = 46
        LTServerCreateAlert = 47
        EmailAlerts = 48
        ResendEventLogs = 49
        ResendHardware = 50
        ResendProcessList = 51
        ResendAutostartupList = 52
        ResendDriveInfo = 53
        ResendSoftware = 54
        ResendConfig = 55
        ResendServiceList = 56
        ResendPrinters = 57
        NetWakeOnLan = 58
        InitialPerformanceCounter = 59
        InitialSmartAttributes = 60
        InitialDriveStatus = 61
        InitialSoftwareInstalled = 62
        InitialPatchInstalled = 63
        InitialAutoStartupCheck = 64
        InitialEventLogCheck = 65
        OfflineBackup = 66
        SqlExecute = 67
        InitialToolInstalledCheck = 68
        ToolInstall = 69

        ''' <summary> Checks a variable's value  </summary>
        VariableCheck = 70
        InitialNewUnassignedTicketCheck = 71
        TicketAssign = 72
        LTServerExecute = 73
        DiskCleanup = 74
        LTServerWriteToFile = 75
        LTServerNetSend = 76
        LTServerVoiceMessage = 77
        LTServerPagerMessage = 78
        LTServerSendFax = 79
        ExtraDataSetValue = 80
        NetGetSnmp = 81
        FileZip = 82
        AddUserAccount = 83
        NetTftpSend = 84
        PlaySound = 85
        NetRenewIp = 86
        NetPing = 87
        NetIpConfig = 88
        NetDNSLookup = 89

        ''' <summary> Writes a text file  </summary>
        FileWriteText = 90
        NetGetIPPort = 91
        ScriptForEach = 92
        ReportEmail = 93
        ReportPrint = 94
        InitialExtraDataCheck = 95
        ScriptStateClear = 96
        ScriptStateSave = 97
        ScriptStateGet = 98
        ScriptStatsClear = 99
        ScriptStatsSave = 100

        ''' <summary> 
        ''' Script Math
        ''' </summary>
        ScriptMath = 101

        ''' <summary> 
        ''' Script Regex
        ''' </summary>
        ScriptRegex = 102

        ''' <summary> 
        ''' Extra Data function get
        ''' </summary>
        ExtraDataGetValue = 103

        ''' <summary> 
        ''' Ticket Combine
        ''' </summary>
        TicketCombine = 104
        TicketFinish = 105

        ''' <summary> 
        ''' Stall a ticket 
        ''' </summary>
        TicketStall = 106

        ''' <summary> 
        ''' Create a new ticket 
        ''' </summary>
        TicketOpen = 107

        ''' <summary> 
        ''' Comment on a ticket
        ''' </summary>
        TicketComment = 108

        ''' <summary> 
        ''' Enhanced shell using win api 
        ''' </summary>
        ShellEnhanced = 109

        ''' <summary> 
        ''' If Version of IfProcessExists 
        ''' </summary>
        IfProcessExists = 110

        ''' <summary> 
        ''' If Version of IfRegistryCheck 
        ''' </summary>
        IfRegistryCheck = 111
        IfServiceIsRunning = 113

        ''' <summary> 
        ''' If Version of IfFileCheck
        ''' </summary>
        IfFileCheck = 114
        IfConsoleLoggedOn = 115
        IfUserResponse = 116
        IfSqlDataCheck = 117
        IfSmartAttribute = 118
        IfDriveStatus = 119
        IfSoftwareInstalled = 120
        IfPatchedInstalled = 121
        IfAutoStartupCheck = 122
        IfToolInstalled = 123
        IfNewUnassignedTicket = 124
        ProcessExecuteAsAdmin = 125
        ShellAsAdmin = 126
        ProcessExecuteAsUser = 127
        ShellAsUser = 128

        ''' <summary> 
        ''' Script Go To 
        ''' </summary>
        ScriptGoto = 129

        ''' <summary> 
        ''' Initial Group Check 
        ''' </summary>
        InitialGroupMemberCheck = 130

        ''' <summary> 
        ''' If Group Member 
        ''' </summary>
        IfGroupMember = 131
        PatchInstallAll = 132
        WindowsUpdateSetting = 133
        TicketAddTime = 134
        PowershellCommand = 135
        PatchApprove = 136
        LTServerRecordStat = 137
        EvvaLinSendMessageToComputer = 138
        ScriptNote = 139
        IfTicketStatus = 140
        InitialIfTicketStatus = 141
        TicketReadingView = 142
        TicketUpdate = 143
        TicketElevate = 144
        ScriptForEachSql = 146
        EvvaLinProbeControl = 147
        ResendSystemInformation = 148
        ResendNetworkInformation = 149
        ServiceStartupControl = 150
        NetSetSnmp = 151
        ResendPatchInformation = 152
        PatchInstall = 153
        FolderCreate = 154
        FolderCreateAsAdmin = 155
        FolderCreateAsUser = 156
        FolderMove = 157
        FolderMoveAsAdmin = 158
        FolderMoveAsUser = 159
        FolderDelete = 160
        FolderDeleteAsAdmin = 161
        FolderDeleteAsUser = 162
        FileDeleteAsAdmin = 163
        FileDeleteAsUser = 164
        FileRenameAsAdmin = 165
        FileRenameAsUser = 166
        FileCopyAsAdmin = 167
        FileCopyAsUser = 168
        ConsoleShell = 169
        ConsoleRegistryRead = 170
        ScriptStringFunctions = 171
        SQLGetValue = 172
        TelnetOpenConnection = 173
        TelnetSendRaw = 174
        TelnetSendSecure = 175
        TelnetCloseConnection = 176
        SSHOpenConnection = 177
        SSHSendRaw = 178
        SSHSendSecure = 179
        SSHCloseConnection = 180
        LTServerShellExecute = 181
        LTServerDownloadToServer = 182
        LTServerCallAlertTemplate = 183
        MatchGoto = 184
        FileBITSDownload = 185
        VirusScan = 186
        VirusDefinitionUpdate = 187
        RebootToSafemode = 188
        RebootToCommandPrompt = 189
        Hibernate = 190
        Suspend = 191
        RebootForced = 192
        EvvaLinAgentUninstall = 193
        EvvaLinAgentUpdate = 194
        LTServerAlertDelete = 195
        SQLGetDataSet = 196
        SQLFetchDataSetRow = 197
        ResendEverything = 198
        ScriptStatsGet = 199
        FileDownloadForced = 200
        FileDownloadURLForced = 201
        TicketAttachFile = 202
        PowershellCommandAsAdmin = 203
        MobileDeviceLock = 204
        MobileDeviceWipe = 205
        MobileResetPassword = 206
        MobileSetNewPassword = 207
        MobileRequireNewPassword = 208
        MobileGenericCommand = 209
        MobileSetRoaming = 210
        EvvaLinPluginAlert = 211
        IfFileCompare = 212
        InitialFileCompare = 213
        BulkRegistryWrite = 214
        ScriptExitWithError = 215
        InitialTemplatePropertyCheck = 216
        TemplatePropertyGetValue = 217
        EvvaLinLicenseRetrieve = 218
        EvvaLinLicenseDeactivate = 219
        InitialPluginEnabledCheck = 220
        InitialPluginAgentCommandAvailable = 221
        InitialPluginServerFunctionAvailable = 222
        PluginServerFunction = 223
        PluginAgentCommand = 224
        IfPluginEnabled = 225
        IfPluginAgentCommandAvailable = 226
        IfPluginServerFunctionAvailable = 227
        MaintenanceModeStart = 228
        MaintenanceModeEnd = 229
        EmailLoadAttachment = 230
        GenerateRandomPassword = 231
        ExecuteScript = 235
        InitialRoleDetected = 236
        IfRoleDetected = 237
        ScriptCall = 238
        ScriptReturn = 239
        CheckConnectivity = 240
        NetworkDeviceGetSnmpOID = 241
        NetworkDeviceSetSnmpOID = 242
        NetworkDeviceSshOpen = 243
        NetworkDeviceSshClose = 244
        NetworkDeviceSshSendRaw = 245
        NetworkDeviceSshSendSecure = 246
        NetworkDeviceTelnetOpen = 247
        NetworkDeviceTelnetClose = 248
        NetworkDeviceTelnetSendRaw = 249
        NetworkDeviceTelnetSendSecure = 250
        ScriptForEachComputer = 251
        NetworkDeviceTicketCreate = 252
        IfNetworkDeviceGroupMember = 253
        InitialNetworkDeviceGroupMemberCheck = 254
        IfContactGroupMember = 255
        InitialContactGroupMemberCheck = 256
        SetResumeState = 257
        ScriptLabel = 258
        ScriptExit = 259

        ' Sync any changes in this enum to the LTScriptPlugin too

    End Enum

    ''' <summary>
    ''' Kept as a plain Int32 in _licenseType. Every builder encrypts unless the value equals
    ''' Unlicensed, so Unknown (the field's initial value) is handled there the same way as the
    ''' licensed types.
    ''' </summary>
    Public Enum LicenseTypes
        Unknown = 0
        Unlicensed = 1
        FullyLicensed = 2
        TrialByCounter = 3
        TrialByExpirationDate = 4
    End Enum

    ''' <summary>
    ''' Single-bit values combined with Or into _scriptFlags and saved as the ScriptFlags column.
    ''' For example, Offline plus SystemScript gives 17. A property clears its bit with And Not and
    ''' leaves the other bits as they are.
    ''' </summary>
    Public Enum ScriptFlags
        Offline = 1
        IgnoreForMobile = 2
        PublicShareable = 4
        ''' <summary>
        ''' No property sets this bit. AddScriptStep sets it and ClearScriptSteps clears it.
        ''' </summary>
        UserResponse = 8
        SystemScript = 16
        MobileScript = 32
        NetworkDeviceScript = 64
        ContactBasedScript = 128
    End Enum

    ''' <summary>
    ''' This is Int32.MinValue, the value with only the sign bit set. It cannot collide with any
    ''' ScriptFlags member, since the largest of those is 128.
    ''' </summary>
    Public Const DISABLED_SCRIPT_FLAG As Int32 = -2147483648
    ''' <summary>
    ''' Script variable tokens wrapped in percent signs, the same form the step descriptions below
    ''' use when they mention %shellresult%, %mathresult% or %randompassword%.
    ''' </summary>
    Public Const IV_ALERT_ID As String = "%alertid%"
    Public Const IV_ATTACHMENT_ID As String = "%attachmentid%"
    Public Const IV_AUTOSTARTUP_VALUE As String = "%autostartupvalue%"
    Public Const IV_BACKUP_PASS As String = "%backuppass%"
    Public Const IV_BACKUP_SERVER As String = "%backupserver%"
    Public Const IV_BACKUP_SIZE As String = "%backupsize%"
    Public Const IV_BACKUP_USER As String = "%backupuser%"
    Public Const IV_BITS_RESULT As String = "%bitsresult%"
    Public Const IV_CLIENT_ID As String = "%clientid%"
    Public Const IV_CLIENT_NAME As String = "%clientname%"
    Public Const IV_COMPUTER_CONTACT_ID As String = "%computercontactid%"
    Public Const IV_COMPUTER_ID As String = "%computerid%"
    Public Const IV_COMPUTER_NAME As String = "%computername%"
    Public Const IV_CONSOLE_NUMBER As String = "%consolenumber%"
    Public Const IV_CONSOLE_USER As String = "%consoleuser%"
    Public Const IV_DNS_RESULT As String = "%dnsresult%"
    Public Const IV_DRIVE_LETTER As String = "%driveletter%"
    Public Const IV_ERROR_LEVEL As String = "%errorlevel%"
    Public Const IV_EVENT_LOG_MESSAGE As String = "%eventlogmessage%"
    Public Const IV_EXECUTE_RESULT As String = "%executeresult%"
    Public Const IV_HOTFIX_INSTALL_DATE As String = "%hotfixinstalldate%"
    Public Const IV_HOTFIX_RESULT As String = "%hotfixresult%"
    Public Const IV_INI_RESULT As String = "%iniresult%"
    Public Const IV_INVOKED_SCRIPT As String = "%invokedscript%"
    Public Const IV_IPCONFIG_RESULT As String = "%ipconfigresult%"
    Public Const IV_INSTALL_VERSION As String = "%installversion%"
    Public Const IV_LAST_COMMAND_RESULT As String = "%evvalincommandresult%"
    Public Const IV_LAST_COMMAND_ID As String = "%lastcmdid%"
    Public Const IV_LAST_COMMAND_OUTPUT As String = "%lastcmdoutput%"
    Public Const IV_LAST_COMMAND_STATUS As String = "%lastcmdstatus%"
    Public Const IV_LAST_ERROR_CODE As String = "%lasterrorcode%"
    Public Const IV_LAST_ERROR_MESSAGE As String = "%lasterrormessage%"
    Public Const IV_LAST_FAILED_FUNCTION_ID As String = "%lastfailfunc%"
    Public Const IV_LAST_FAILED_PARAMETERS As String = "%lastfailparam%"
    Public Const IV_LICENSE_SUCCESS As String = "%licensesuccess%"
    Public Const IV_LOCATION_CONTACT_ID As String = "%locationcontactid%"
    Public Const IV_LOCATION_ID As String = "%locationid%"
    Public Const IV_MATH_RESULT As String = "%mathresult%"
    Public Const IV_MSG_RESULT As String = "%msgresult%"
    Public Const IV_OBTAINED_LICENSE As String = "%obtainedlicense%"
    Public Const IV_OBTAINED_LICENSE_ID As String = "%obtainedlicenseid%"
    Public Const IV_OS As String = "%os%"
    Public Const IV_PAGER_RESULT As String = "%pagerresult%"
    Public Const IV_PATCH_RESULT As String = "%patchresult%"
    Public Const IV_PERF_RESULT As String = "%perfresult%"
    Public Const IV_PING_RESULT As String = "%pingresult%"
    Public Const IV_PLUGIN_ALERT_RESULT As String = "%pluginalertresult%"
    Public Const IV_PLUGIN_COMMAND_RESULT As String = "%plugincommandresults%"
    Public Const IV_PLUGIN_RESULT As String = "%pluginresults%"
    Public Const IV_PORT_RESULT As String = "%portresult%"
    Public Const IV_POWERSHELL_RESULT As String = "%powershellresult%"
    Public Const IV_PROCESS_ID As String = "%processid%"
    Public Const IV_RAISE_ALERT_RESULT As String = "%RaiseAlertUsingTemplateResult%"
    Public Const IV_RANDOM_PASSWORD_ERROR As String = "%randompassworderror%"
    Public Const IV_RANDOM_PASSWORD_LENGTH As String = "%randompasswordlength%"
    Public Const IV_RANDOM_PASSWORD As String = "%randompassword%"
    Public Const IV_REGEX_RESULT As String = "%regexresult%"
    Public Const IV_REGEX_CONSOLE_RESULT As String = "%regresult%"
    Public Const IV_REGISTRY_RESULT As String = "%registryresult%"
    Public Const IV_REGISTRY_VALUE As String = "%registryvalue%"
    Public Const IV_SERVICE_NAME As String = "%servicename%"
    Public Const IV_SCAN_RESULT As String = "%scanresult%"
    Public Const IV_SCRIPT_ID As String = "%scriptid%"
    Public Const IV_SCRIPT_DEPTH As String = "%scriptdepth%"
    Public Const IV_SCRIPT_RESULT As String = "%scriptresult%"
    Public Const IV_SCRIPT_RESUME_COUNT As String = "%scriptresumecount%"
    Public Const IV_SCRIPT_RESUME_STATE As String = "%scriptresumestate"
    Public Const IV_SCRIPT_STEP As String = "%scriptstep%"
    Public Const IV_SCRIPT_STEP_COUNTER As String = "%scriptstepcounter%"
    Public Const IV_SCRIPT_TICKET_SUBJECT As String = "%scriptticketsubject%"
    Public Const IV_SCRIPT_TICKET_CATEGORY As String = "%scriptticketcategory%"
    Public Const IV_SCRIPT_TICKET_EMAIL As String = "%scriptticketemail%"
    Public Const IV_SCRIPT_VERBOSITY As String = "%scriptverbosity%"
    Public Const IV_SCRIPT_AUTOMATION_TIME As String = "%scriptautomationtime%"
    Public Const IV_SHELL_RESULT As String = "%shellresult%"
    Public Const IV_SMART_ATTRIBUTE_ID As String = "%smartattributeid%"
    Public Const IV_SMART_RESULT As String = "%smartresult%"
    Public Const IV_SNMP_RESULT As String = "%snmpresult%"
    Public Const IV_SOFTWARE_LOCATION As String = "%softwarelocation%"
    Public Const IV_SQL_DATASET As String = "%sqldataset%"
    Public Const IV_SQL_DATASET_ROWCOUNT As String = "%sqldatasetrowcount%"
    Public Const IV_SQL_RESULT As String = "%sqlresult%"
    Public Const IV_SSH_RESULT As String = "%sshresult%"
    Public Const IV_SSH_SESSION_ID As String = "%sshsessionid%"
    Public Const IV_SSH_SUCCESS As String = "%sshsuccess%"
    Public Const IV_STATUS As String = "%status%"
    Public Const IV_STRING_RESULT As String = "%stringresult%"
    Public Const IV_SOFTWARE_DEFINTIION_GUID As String = "%softwaredefinitionguid%"
    Public Const IV_TELNET_RESULT As String = "%telnetresult%"
    Public Const IV_TELNET_SESSION_ID As String = "%telnetsessionid%"
    Public Const IV_TELNET_SUCCESS As String = "%telnetsuccess%"
    Public Const IV_TEMPLATE_PROPERTY_FOUND As String = "%templatepropertyfound%"
    Public Const IV_THREAD_ID As String = "%threadid%"
    Public Const IV_TICKET_CATEGORY As String = "%ticketcategory%"
    Public Const IV_TFTP_RESULT As String = "%tftpresult%"
    Public Const IV_TICKET_ID As String = "%ticketid%"
    Public Const IV_TICKET_READING_VIEW As String = "%ticketreadingview%"
    Public Const IV_UPLOADED_FILE As String = "%uploadedfile%"
    Public Const IV_UPDATE_RESULT As String = "%updateresult%"
    Public Const IV_USER_RESPONSE As String = "%userresponse%"
    Public Const IV_USER_RESULT As String = "%userresult%"
    Public Const IV_VIRUS_PROGRAM As String = "%virusprogram%"
    Public Const IV_VIRUS_PROGRAM_ARGS As String = "%virusprogramargs%"
    Public Const IV_VIRUS_UPDATE As String = "%virusupdate%"
    Public Const IV_VIRUS_INFECTION_CHECK As String = "%virusinfectioncheck%"
    Public Const IV_VIRUS_INFECTION_MATCH As String = "%virusinfectionmatch%"
    Public Const IV_VOICE_RESULT As String = "%voiceresult%"
    Public Const IV_WHEN As String = "%when%"
    Public Const IV_WINDOWS_UPDATE_RESULT As String = "%wupdateresult%"
    Public Const IV_ZIP_SIZE As String = "%zipsize%"
    Public Const IV_MAINTENANCEMODE_ID As String = "%maintenancemodeid%"

    ' Server Variables
    Public Const SV_COMPUTER_ID As String = "@computerid@"
    Public Const SV_CONTACT_ID As String = "@contactid@"
    Public Const SV_CLIENT_ID As String = "@clientid@"
    Public Const SV_DISABLE_RECURSION_CHECK As String = "@disablerecursioncheck@"
    Public Const SV_FINISHED_STATUS As String = "@finishstatus@"
    Public Const SV_LT_RUN_BY_USER As String = "@ltrunbyuser@"
    Public Const SV_LOCATION_ID As String = "@locationid@"
    Public Const SV_MOBILE_ID As String = "@mobileid@"
    Public Const SV_NETWORK_DEVICE_ID As String = "@networkdeviceid@"
    Public Const SV_TICKET_CREATION_CATEGORY As String = "@ticketcreationcategory@"
    Public Const SV_STATE_SCRIPT_ID As String = "@statescriptid@"
    Public Const SV_SCRIPT_ENGINE_ENABLE_LOGGER As String = "@scriptengineenablelogger@"

    ''' <summary>
    ''' Text that LegacyDoComparison treats as a failed lookup. For Exists and Missing, a trimmed
    ''' Value1 equal to -9999 counts as absent in both blank-check modes.
    ''' </summary>
    Public Const DATABASE_ERROR_STRING As String = "-9999"

    ' These control how to handle the script resuming
    Public Const SCRIPT_GLOBAL_RESUME_UNLESS_DISABLED As Int32 = 0
    Public Const SCRIPT_GLOBAL_RESUME_ONLY_IF_ENABLED As Int32 = 1
    Public Const SCRIPT_GLOBAL_RESUME_STATE_NEVER As Int32 = 2

    ' These control how the pause/resume is handled for individual scripts
    Public Const SCRIPT_RESUME_NEVER As Int32 = 0
    ''' <summary>
    ''' The per-script codes reuse 0 to 2, the same numbers as the global resume constants above. A
    ''' bare value therefore does not show which of the two groups it belongs to.
    ''' </summary>
    Public Const SCRIPT_RESUME_RESUME_AT_STEP As Int32 = 1
    Public Const SCRIPT_RESUME_ANYWHERE As Int32 = 2

    ''' <summary>
    ''' -1 marks a script without a stored id, and BuildLtScriptsInsertStatement writes ScriptId
    ''' only when it is above 0.
    ''' </summary>
    Private _scriptId As Integer = -1, _folderId As Integer = 0
    Private _scriptName As String = "", _scriptNotes As String = "", _editPermissions As String = "", _viewPermissions As String = ""
    ''' <summary>
    ''' Kept as separate Boolean fields rather than ScriptFlags bits. Each one travels as its own
    ''' 1/0 column in the SQL builders and in GetXMLExport, and as True/False text in
    ''' StoreInXmlNode.
    ''' </summary>
    Private _isComputerScript As Boolean = False, _isLocationScript As Boolean = False, _isMainteanceScript As Boolean = False, _isFunctionScript As Boolean = False
    Private _scriptVersion As Integer = 1
    Private _scriptGuid As String
    ''' <summary>
    ''' Bit set of ScriptFlags values. InitializeScriptDataSet resets it to 0, so flag setters
    ''' called before that call lose their effect.
    ''' </summary>
    Private _scriptFlags As Integer = 0

    ''' <summary>
    ''' Starts True. RevertScriptEncodedColumn sets it on each decode, to False when it finds plain
    ''' or only-compressed XML. IsEditable is its negation.
    ''' </summary>
    Private _isEncrypted As Boolean = True

    ''' <summary>
    ''' Held as Int32 so that any stored number fits. It starts at Unknown and becomes Unlicensed in
    ''' InitializeScriptDataSet.
    ''' </summary>
    Private _licenseType As Int32 = LicenseTypes.Unknown

#Region "License Data"
    ''' <summary>
    ''' Values written into the license XML by GetLicenseXmlString. LoadFromDataRow overwrites them
    ''' from the LicenseData column.
    ''' </summary>
    Private _licenseRunCounter As Int64 = 0
    ''' <summary>
    ''' Starts at the local time of construction. GetLicenseXmlString converts it to UTC before
    ''' formatting it.
    ''' </summary>
    Private _licenseExpirationDate As DateTime = Now
    Private _licenseScriptVersion As Int64 = 0
    Private _licenseScriptGuid As String = ""
#End Region

    ''' <summary>
    ''' Source text for EncryptKey. It is empty by default, which makes every encrypted read or
    ''' write return an empty string instead of data.
    ''' </summary>
    Private _cdKey As String = ""

#Region "Properties"
    ''' <summary>
    ''' Write-only, so the key can be supplied but not read back through this class. Set it before
    ''' loading or saving an encrypted script.
    ''' </summary>
    Public WriteOnly Property CdKey As String
        Set(value As String)
            _cdKey = value

        End Set
    End Property

    Public Property ScriptId() As Integer
        Set(ByVal value As Integer)
            _scriptId = value
        End Set

        Get
            Return _scriptId
        End Get
    End Property

    Public Property FolderId() As Integer
        Set(ByVal value As Integer)
            _folderId = value
        End Set

        Get
            Return _folderId
        End Get
    End Property

    ''' <summary>
    ''' CreatePackedScriptFromOldData strips trailing asterisks from this name and marks the script
    ''' offline. Every other path keeps the name exactly as given.
    ''' </summary>
    Public Property ScriptName() As String
        Set(ByVal value As String)
            _scriptName = value
        End Set

        Get
            Return _scriptName
        End Get
    End Property

    Public Property ScriptNotes() As String
        Set(ByVal value As String)
            _scriptNotes = value
        End Set

        Get
            Return _scriptNotes
        End Get
    End Property

    Public Property EditPermissions() As String
        Set(ByVal value As String)
            _editPermissions = value
        End Set

        Get
            Return _editPermissions
        End Get
    End Property

    Public Property ViewPermissions() As String
        Set(ByVal value As String)
            _viewPermissions = value
        End Set

        Get
            Return _viewPermissions
        End Get
    End Property

    Public Property IsComputerScript() As Boolean
        Set(ByVal value As Boolean)
            _isComputerScript = value
        End Set

        Get
            Return _isComputerScript
        End Get
    End Property

    ''' <summary>
    ''' Backed by the MobileScript bit of _scriptFlags rather than by a field. For example, flags of
    ''' 33 (Offline plus MobileScript) become 1 when this is set to False. Setting True twice leaves
    ''' the value unchanged.
    ''' </summary>
    Public Property IsMobileScript() As Boolean
        Set(ByVal value As Boolean)
            If (value) Then
                _scriptFlags = _scriptFlags Or ScriptFlags.MobileScript
            Else
                _scriptFlags = _scriptFlags And Not ScriptFlags.MobileScript
            End If
        End Set

        Get
            Return (_scriptFlags And ScriptFlags.MobileScript) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as IsMobileScript, applied to the NetworkDeviceScript bit (64) of _scriptFlags.
    ''' </summary>
    Public Property IsNetworkDeviceScript() As Boolean
        Set(ByVal value As Boolean)
            If (value) Then
                _scriptFlags = _scriptFlags Or ScriptFlags.NetworkDeviceScript
            Else
                _scriptFlags = _scriptFlags And Not ScriptFlags.NetworkDeviceScript
            End If
        End Set

        Get
            Return (_scriptFlags And ScriptFlags.NetworkDeviceScript) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Same pattern, applied to the ContactBasedScript bit (128) of _scriptFlags.
    ''' </summary>
    Public Property IsContactBasedScript() As Boolean
        Set(ByVal value As Boolean)
            If (value) Then
                _scriptFlags = _scriptFlags Or ScriptFlags.ContactBasedScript
            Else
                _scriptFlags = _scriptFlags And Not ScriptFlags.ContactBasedScript
            End If
        End Set

        Get
            Return (_scriptFlags And ScriptFlags.ContactBasedScript) <> 0
        End Get
    End Property

    Public Property IsLocationScript() As Boolean
        Set(ByVal value As Boolean)
            _isLocationScript = value
        End Set

        Get
            Return _isLocationScript
        End Get
    End Property

    Public Property IsMainteanceScript() As Boolean
        Set(ByVal value As Boolean)
            _isMainteanceScript = value
        End Set

        Get
            Return _isMainteanceScript
        End Get
    End Property


    Public Property IsFunctionScript() As Boolean
        Set(ByVal value As Boolean)
            _isFunctionScript = value
        End Set

        Get
            Return _isFunctionScript
        End Get
    End Property

    ''' <summary>
    ''' The script's own version field, written to and read from the ScriptVersion column.
    ''' InternalScriptVersion is a separate copy inside the Scripts table row and is not compared
    ''' with this one.
    ''' </summary>
    Public Property ScriptVersion() As Integer
        Set(ByVal value As Integer)
            _scriptVersion = value
        End Set

        Get
            Return _scriptVersion
        End Get
    End Property

    ''' <summary>
    ''' One of three GUID copies, alongside InternalScriptGuid and LicenseScriptGuid.
    ''' LoadFromDataRow returns False unless all three match, so change them together through
    ''' ModifyScriptGuid.
    ''' </summary>
    Public Property ScriptGuid() As String
        Set(ByVal value As String)
            _scriptGuid = value
        End Set

        Get
            Return _scriptGuid
        End Get
    End Property

    ''' <summary>
    ''' Any value other than Unlicensed makes the SQL builders and GetXMLExport encrypt the packed
    ''' license and script columns.
    ''' </summary>
    Public Property LicenseType() As Int32
        Set(ByVal value As Int32)
            _licenseType = value
        End Set

        Get
            Return _licenseType
        End Get
    End Property
    ''' <summary>
    ''' Stored as Int64 but read back with CInt in LoadFromDataRow. A stored value above
    ''' Int32.MaxValue therefore raises an OverflowException during that load.
    ''' </summary>
    Public Property LicenseRunCounter() As Int64
        Set(ByVal value As Int64)
            _licenseRunCounter = value
        End Set

        Get
            Return _licenseRunCounter
        End Get
    End Property

    Public Property LicenseExpirationDate() As DateTime
        Set(ByVal value As DateTime)
            _licenseExpirationDate = value
        End Set

        Get
            Return _licenseExpirationDate
        End Get
    End Property

    Public Property LicenseScriptVersion() As Int64
        Set(ByVal value As Int64)
            _licenseScriptVersion = value
        End Set

        Get
            Return _licenseScriptVersion
        End Get
    End Property
    ''' <summary>
    ''' Must equal ScriptGuid for LoadFromDataRow to succeed. CreatePackedScriptFromOldData and
    ''' ModifyScriptGuid both copy ScriptGuid into it.
    ''' </summary>
    Public Property LicenseScriptGuid() As String
        Set(ByVal value As String)
            _licenseScriptGuid = value
        End Set

        Get
            Return _licenseScriptGuid
        End Get
    End Property

    ''' <summary>
    ''' Guard for the table-backed properties below: each one touches row 0 only when the Scripts
    ''' table exists and has at least one row.
    ''' </summary>
    Public ReadOnly Property IsScriptTableValid() As Boolean
        Get
            Return (_scriptTable IsNot Nothing) AndAlso (_scriptTable.Rows.Count > 0)
        End Get
    End Property

    ''' <summary>
    ''' Stored in row 0 of the Scripts table, so it travels inside ScriptData. Before
    ''' InitializeScriptDataSet or a load, the setter does nothing and the getter returns an empty
    ''' string. The same happens when the column is missing.
    ''' </summary>
    Public Property ExtraDataFields() As String
        Set(ByVal value As String)
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableExtradDataFields) Then
                    _scriptTable.Rows(0)(ScriptTableExtradDataFields) = value
                End If
            End If
        End Set

        Get
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableExtradDataFields) Then
                    Return _scriptTable.Rows(0)(ScriptTableExtradDataFields).ToString()
                End If
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Same row-0 storage as ExtraDataFields. The value is also written to its own Parameters
    ''' column by the SQL builders and GetXMLExport, and to the sp element by StoreInXmlNode.
    ''' </summary>
    Public Property ScriptParamters() As String
        Set(ByVal value As String)
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableParameters) Then
                    _scriptTable.Rows(0)(ScriptTableParameters) = value
                End If
            End If
        End Set

        Get
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableParameters) Then
                    Return _scriptTable.Rows(0)(ScriptTableParameters).ToString()
                End If
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Same row-0 storage as ExtraDataFields. It is persisted only inside the packed ScriptData,
    ''' never as a separate column.
    ''' </summary>
    Public Property ScriptGlobals() As String
        Set(ByVal value As String)
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableGlobals) Then
                    _scriptTable.Rows(0)(ScriptTableGlobals) = value
                End If
            End If
        End Set

        Get
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableGlobals) Then
                    Return _scriptTable.Rows(0)(ScriptTableGlobals).ToString()
                End If
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Row-0 copy of the version. The getter casts the cell with CType, so a DBNull cell makes it
    ''' throw instead of returning 0. A DBNull cell is what EnsureDataSetsHaveCorrectColumns leaves
    ''' when it adds this column to an existing row.
    ''' </summary>
    Public Property InternalScriptVersion() As Integer
        Set(ByVal value As Integer)
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableScriptVersion) Then
                    _scriptTable.Rows(0)(ScriptTableScriptVersion) = value
                End If
            End If
        End Set

        Get
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableScriptVersion) Then
                    Return CType(_scriptTable.Rows(0)(ScriptTableScriptVersion), Integer)
                End If
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Row-0 copy of the GUID that LoadFromDataRow compares with ScriptGuid. It returns an empty
    ''' string when the table or column is missing, which fails that comparison for any non-empty
    ''' ScriptGuid.
    ''' </summary>
    Public Property InternalScriptGuid() As String
        Set(ByVal value As String)
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableScriptGuid) Then
                    _scriptTable.Rows(0)(ScriptTableScriptGuid) = value
                End If
            End If
        End Set

        Get
            If IsScriptTableValid Then
                If _scriptTable.Columns.Contains(ScriptTableScriptGuid) Then
                    Return _scriptTable.Rows(0)(ScriptTableScriptGuid).ToString()
                End If
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Setting this does not re-encode anything. It only changes IsEditable, and the next
    ''' RevertScriptEncodedColumn call overwrites it.
    ''' </summary>
    Public Property IsEncrypted() As Boolean
        Set(ByVal value As Boolean)
            _isEncrypted = value
        End Set

        Get
            Return _isEncrypted
        End Get
    End Property

    ''' <summary>
    ''' A script that decoded as plain or only-compressed XML is editable. An encrypted one is not.
    ''' </summary>
    Public ReadOnly Property IsEditable() As Boolean
        Get
            Return Not IsEncrypted
        End Get

    End Property

    ''' <summary>
    ''' Offline bit (1) of _scriptFlags. CreatePackedScriptFromOldData also sets it for imported
    ''' names that end in an asterisk.
    ''' </summary>
    Public Property IsOfflineScript() As Boolean
        Set(ByVal value As Boolean)
            If (value) Then
                _scriptFlags = _scriptFlags Or ScriptFlags.Offline
            Else
                _scriptFlags = _scriptFlags And Not ScriptFlags.Offline
            End If
        End Set

        Get
            Return (_scriptFlags And ScriptFlags.Offline) <> 0
        End Get
    End Property

    ''' <summary>
    ''' IgnoreForMobile bit (2) of _scriptFlags, using the same set and clear pattern as the other
    ''' flag properties.
    ''' </summary>
    Public Property IsIgnoredForMobile() As Boolean
        Set(ByVal value As Boolean)
            If (value) Then
                _scriptFlags = _scriptFlags Or ScriptFlags.IgnoreForMobile
            Else
                _scriptFlags = _scriptFlags And Not ScriptFlags.IgnoreForMobile
            End If
        End Set

        Get
            Return (_scriptFlags And ScriptFlags.IgnoreForMobile) <> 0
        End Get
    End Property

    ''' <summary>
    ''' PublicShareable bit (4). CreatePackedScriptFromOldData sets it from the old Public column as
    ''' its final step.
    ''' </summary>
    Public Property IsPublicScript() As Boolean
        Set(ByVal value As Boolean)
            If (value) Then
                _scriptFlags = _scriptFlags Or ScriptFlags.PublicShareable
            Else
                _scriptFlags = _scriptFlags And Not ScriptFlags.PublicShareable
            End If
        End Set

        Get
            Return (_scriptFlags And ScriptFlags.PublicShareable) <> 0
        End Get
    End Property

    ''' <summary>
    ''' SystemScript bit (16). CreatePackedScriptFromOldData sets it from the old SystemScript
    ''' column after the flags have been reset.
    ''' </summary>
    Public Property IsSystemScript() As Boolean
        Set(ByVal value As Boolean)
            If (value) Then
                _scriptFlags = _scriptFlags Or ScriptFlags.SystemScript
            Else
                _scriptFlags = _scriptFlags And Not ScriptFlags.SystemScript
            End If
        End Set

        Get
            Return (_scriptFlags And ScriptFlags.SystemScript) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Not part of the packed DataSet. The insert and update builders write it as its own column,
    ''' and LoadFromDataRow reads it back. The XML paths do not carry it.
    ''' </summary>
    Private _AutomationTimeMinutes As Integer

    Public Property AutomationTimeMinutes() As Integer
        Set(ByVal value As Integer)
            _AutomationTimeMinutes = value
        End Set

        Get
            Return _AutomationTimeMinutes
        End Get
    End Property



#End Region

    ' Use this to encrypt the packed script columns
    Private ReadOnly Property EncryptKey() As String
        Get
            ' Test if the CD Key has been set by the user
            Dim c As Integer
            ' A CD key shorter than five characters counts as unset. Callers test for the empty
            ' string and treat it as a failure to encrypt or decrypt.
            If _cdKey.Length < 5 Then
                ' No key - so return null
                Return ""
            End If

            ' The key text is the CD key repeated ten times, each copy followed by
            ' Environment.NewLine, so a five-character key gives ten lines of five characters
            ' each. Changing this construction changes the key for every stored encrypted script.
            Dim key = New System.Text.StringBuilder()
            For c = 1 To 10
                key.AppendLine(_cdKey)
            Next

            Return key.ToString()
        End Get
    End Property

    ''Retrieve the license xml
    Public Function GetLicenseXmlString() As String
        ' Builds a LicenseData root with five child elements. LoadFromDataRow matches the children
        ' by name, so their order is not relied on when reading. The XML comes back uncompressed
        ' and unencrypted; callers pack it themselves.
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim node As System.Xml.XmlElement
        Dim licenseNode As System.Xml.XmlElement

        licenseNode = xmlDoc.CreateElement(PackedScript.LicenseRootNode)
        xmlDoc.AppendChild(licenseNode)

        'Import the generic info
        node = xmlDoc.CreateElement(PackedScript.LicenseNodeType)
        ' LicenseType is an Int32, so this writes a number such as 2 rather than an enum name.
        ' LoadFromDataRow converts it back with CType to Int32.
        node.InnerText = Me.LicenseType.ToString()
        licenseNode.AppendChild(node)

        node = xmlDoc.CreateElement(PackedScript.LicenseNodeRunCounter)
        node.InnerText = Me.LicenseRunCounter.ToString()
        licenseNode.AppendChild(node)

        ' A fixed culture keeps the day and month names independent of the machine's settings. The
        ' value is converted to UTC first, and LoadFromDataRow tries several parsers when reading
        ' it back.
        Dim cp As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(1033)
        node = xmlDoc.CreateElement(PackedScript.LicenseNodeExpireDate)
        node.InnerText = Me.LicenseExpirationDate.ToUniversalTime().ToString("dddd, MMMM dd, yyyy h:mm:ss tt", cp)
        licenseNode.AppendChild(node)

        node = xmlDoc.CreateElement(PackedScript.LicenseNodeScriptVersion)
        node.InnerText = Me.LicenseScriptVersion.ToString()
        licenseNode.AppendChild(node)

        node = xmlDoc.CreateElement(PackedScript.LicenseNodeScriptGuid)
        ' Written as-is. LoadFromDataRow requires this value to equal ScriptGuid.
        node.InnerText = Me.LicenseScriptGuid
        licenseNode.AppendChild(node)

        ' The document has no XML declaration node, so OuterXml is just the LicenseData element
        ' and its children.
        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' Adds every missing column, with its type, to both tables so that data packed with fewer
    ''' columns loads into the same layout. Existing columns keep their current types and values.
    ''' Both tables must already be assigned, or the first Columns access throws.
    ''' </summary>
    Private Sub EnsureDataSetsHaveCorrectColumns()
        If Not _scriptTable.Columns.Contains(ScriptTableExtradDataFields) Then
            _scriptTable.Columns.Add(ScriptTableExtradDataFields, GetType(String))
        End If

        If Not _scriptTable.Columns.Contains(ScriptTableParameters) Then
            _scriptTable.Columns.Add(ScriptTableParameters, GetType(String))
        End If

        If Not _scriptTable.Columns.Contains(ScriptTableGlobals) Then
            _scriptTable.Columns.Add(ScriptTableGlobals, GetType(String))
        End If

        If Not _scriptTable.Columns.Contains(ScriptTableScriptVersion) Then
            _scriptTable.Columns.Add(ScriptTableScriptVersion, GetType(Integer))
        End If

        If Not _scriptTable.Columns.Contains(ScriptTableScriptGuid) Then
            _scriptTable.Columns.Add(ScriptTableScriptGuid, GetType(String))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableAction) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableAction, GetType(Integer))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableFunctionId) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableFunctionId, GetType(Integer))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamOne) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamOne, GetType(String))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamTwo) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamTwo, GetType(String))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamThree) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamThree, GetType(String))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamFour) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamFour, GetType(String))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamFive) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamFive, GetType(String))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamSort) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamSort, GetType(Integer))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamContinue) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamContinue, GetType(Integer))
        End If

        ' Added 2/14/2006
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamOsLimit) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamOsLimit, GetType(Integer))
        End If

        ' Added 7/6/2007 for version 4
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableIndentation) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableIndentation, GetType(Integer))
        End If


    End Sub

    ''' <summary>
    ''' Replaces any existing DataSet with an empty one holding both tables. The Scripts table gets
    ''' a single row with empty text fields, version 1 and a fresh GUID. The method also resets
    ''' _scriptFlags to 0 and the license type to Unlicensed, but it leaves ScriptId, the name and
    ''' the other plain fields untouched. Always returns True.
    ''' </summary>
    Public Function InitializeScriptDataSet() As Boolean
        ' The DataSet name becomes the root element of GetXml output, so the packed data of a
        ' newly initialized script starts with a ScriptData element.
        _sciptDataSet = New DataSet("ScriptData")
        _scriptTable = _sciptDataSet.Tables.Add(ScriptTableName)

        'set up script table
        _scriptStepsTable = New DataTable(ScriptStepsTableName)
        _sciptDataSet.Tables.Add(_scriptStepsTable)

        ' The columns must exist before the new row below assigns values to them by name.
        Me.EnsureDataSetsHaveCorrectColumns()
        Dim newRow As DataRow = _scriptTable.NewRow()
        newRow(ScriptTableExtradDataFields) = ""
        newRow(ScriptTableParameters) = ""
        newRow(ScriptTableGlobals) = ""
        newRow(ScriptTableScriptVersion) = 1
        ' This internal GUID is independent of ScriptGuid until ModifyScriptGuid or
        ' CreatePackedScriptFromOldData copies one value into the other.
        newRow(ScriptTableScriptGuid) = System.Guid.NewGuid().ToString()

        _scriptTable.Rows.Add(newRow)

        _scriptFlags = 0
        ' Assigned after the reset, so a caller that wants encryption must set LicenseType only
        ' after calling this.
        _licenseType = LicenseTypes.Unlicensed

        Return True
    End Function

    ''' <summary>
    ''' Builds a packed script from a row and a step set that use the older column names (Name,
    ''' Notes, Version, GUID). When argNewId is True, the id becomes -1 and the insert builder
    ''' leaves ScriptId out. Table-backed values are set after InitializeScriptDataSet because their
    ''' setters do nothing without a Scripts row. Flag setters also come after it because it zeroes
    ''' _scriptFlags. Always returns True; a missing column or a DBNull in a converted field throws.
    ''' </summary>
    Public Function CreatePackedScriptFromOldData(ByVal argScriptDataRow As DataRow, ByVal argScriptSteps As DataSet, ByVal argNewId As Boolean) As Boolean
        LicenseType = LicenseTypes.Unlicensed
        InitializeScriptDataSet()

        ' Store the information in the data table
        If (argNewId) Then
            ScriptId = -1
        Else
            ' Assigned from Object through implicit conversion, so a DBNull id throws here. The
            ' same applies to FolderId and the Boolean conversions below.
            ScriptId = argScriptDataRow("ScriptId")
        End If

        FolderId = argScriptDataRow("FolderId")
        ScriptName = argScriptDataRow("Name").ToString()
        EditPermissions = argScriptDataRow("EditPermission").ToString()
        ViewPermissions = argScriptDataRow("Permission").ToString()
        ScriptNotes = argScriptDataRow("Notes").ToString()
        IsComputerScript() = CType(argScriptDataRow("ComputerScript"), Boolean)
        IsLocationScript() = CType(argScriptDataRow("LocationScript"), Boolean)
        IsMainteanceScript() = CType(argScriptDataRow("MaintenanceScript"), Boolean)
        IsFunctionScript() = CType(argScriptDataRow("FunctionScript"), Boolean)
        IsSystemScript() = CType(argScriptDataRow("SystemScript"), Boolean)

        ExtraDataFields() = argScriptDataRow(ScriptTableExtradDataFields).ToString()
        ScriptParamters() = argScriptDataRow(ScriptTableParameters).ToString()
        ScriptGlobals() = argScriptDataRow(ScriptTableGlobals).ToString()
        ScriptVersion() = CType(argScriptDataRow("Version"), Integer)
        ScriptGuid() = argScriptDataRow("GUID").ToString()

        ' Copies the outer version and GUID into row 0, and the GUID into the license as well. The
        ' three GUID copies then agree, and a later LoadFromDataRow passes its checks.
        InternalScriptVersion() = ScriptVersion()
        InternalScriptGuid() = ScriptGuid()
        LicenseScriptGuid() = ScriptGuid()

        ' Steps are read only from the first table of the step set, in its row order. A missing or
        ' empty step set leaves the script with no steps.
        If (Not argScriptSteps Is Nothing) AndAlso (argScriptSteps.Tables.Count > 0) AndAlso (argScriptSteps.Tables(0).Rows.Count > 0) Then
            Dim stepRow As DataRow
            For Each stepRow In argScriptSteps.Tables(0).Rows
                ' Indentation is not passed, so imported steps get the default of 0. A step with
                ' function 9 also sets the UserResponse flag through AddScriptStep.
                AddScriptStep(CType(stepRow(ScriptStepsTableAction), Integer), _
                              CType(stepRow(ScriptStepsTableFunctionId), Integer), _
                              stepRow(ScriptStepsTableParamOne).ToString(), _
                              stepRow(ScriptStepsTableParamTwo).ToString(), _
                              stepRow(ScriptStepsTableParamThree).ToString(), _
                              stepRow(ScriptStepsTableParamFour).ToString(), _
                              stepRow(ScriptStepsTableParamFive).ToString(), _
                              CType(stepRow(ScriptStepsTableParamSort), Integer), _
                              CType(stepRow(ScriptStepsTableParamContinue), Integer), _
                              CType(stepRow("OSLimit"), Integer))
            Next stepRow
        End If

        ' A trailing asterisk in the old name marks an offline script. TrimEnd removes every
        ' trailing asterisk, so 'Backup**' becomes 'Backup' with the Offline bit set.
        If (ScriptName.EndsWith("*")) Then
            IsOfflineScript = True
            ScriptName = ScriptName.TrimEnd(CType("*", Char()))
        End If

        ' Set last, after the reset in InitializeScriptDataSet, so this bit combines with the
        ' Offline and SystemScript bits set earlier.
        IsPublicScript = CType(argScriptDataRow("Public"), Boolean)

        Return True

    End Function

    ''' <summary>
    ''' Appends one row to the steps table. Row position follows the call order, and Sort is stored
    ''' exactly as given, so ordering is up to the caller. The steps table must already exist, so
    ''' call InitializeScriptDataSet or a load first.
    ''' </summary>
    Public Sub AddScriptStep(ByVal argAction As Integer, _
                             ByVal argFunction As Integer, _
                             ByVal argParamOne As String, _
                             ByVal argParamTwo As String, _
                             ByVal argParamThree As String, _
                             ByVal argParamFour As String, _
                             ByVal argParamFive As String, _
                             ByVal argSort As Integer, _
                             ByVal argContinue As Integer, _
                             ByVal argOsLimit As Integer, _
                             Optional argIndentation As Integer = 0)

        Dim stepRow As DataRow = _scriptStepsTable.NewRow()
        stepRow(ScriptStepsTableAction) = argAction
        stepRow(ScriptStepsTableFunctionId) = argFunction
        stepRow(ScriptStepsTableParamOne) = argParamOne
        stepRow(ScriptStepsTableParamTwo) = argParamTwo
        stepRow(ScriptStepsTableParamThree) = argParamThree
        stepRow(ScriptStepsTableParamFour) = argParamFour
        stepRow(ScriptStepsTableParamFive) = argParamFive
        stepRow(ScriptStepsTableParamSort) = argSort
        stepRow(ScriptStepsTableParamContinue) = argContinue
        stepRow(ScriptStepsTableParamOsLimit) = argOsLimit
        stepRow(ScriptStepsTableIndentation) = argIndentation
        ' The flag check below runs only after the row has been added, so a failing add leaves
        ' _scriptFlags unchanged.
        _scriptStepsTable.Rows.Add(stepRow)

        ' Set the appropriate indicator flag for that special function
        Select Case argFunction
            ' Only InitialUserResponse sets the UserResponse bit. The bit is never cleared here;
            ' only ClearScriptSteps clears it.
            Case FunctionIdentifiers.InitialUserResponse
                _scriptFlags = _scriptFlags Or ScriptFlags.UserResponse
        End Select

    End Sub

    ''' <summary>
    ''' This removes all of the scripts steps from the current script
    ''' </summary>
    ''' <remarks>This is used when a script is to be replaced with a version from the database.</remarks>
    Public Sub ClearScriptSteps()
        ' Removes the rows in place, so references to the table stay valid. Since only function 9
        ' steps set UserResponse, removing every step is what makes dropping that bit consistent.
        _scriptStepsTable.Rows.Clear()
        _scriptFlags = _scriptFlags And Not ScriptFlags.UserResponse
    End Sub

    ''' <summary>
    ''' Builds the sql statement to create this script in the database
    ''' </summary>
    Public Function BuildLtScriptsInsertStatement() As String
        Dim ltScriptsColumn As String = ""
        Dim ltLicenseColumn As String = ""

        ' Build the license note
        ltLicenseColumn = StringUtilities.GzipString(GetLicenseXmlString())
        ' GetXml covers the whole DataSet, both tables, and that text is what the ScriptData
        ' column carries.
        ltScriptsColumn = StringUtilities.GzipString(_sciptDataSet.GetXml())

        ' Every license type except Unlicensed, including Unknown, is encrypted with EncryptKey.
        ' With no usable CD key the method returns an empty string instead of SQL, so callers must
        ' check for that before executing anything.
        If (Me.LicenseType <> PackedScript.LicenseTypes.Unlicensed) Then
            Dim k As String = EncryptKey()

            ' If the key is Nothing then we have a problem, so we need to return a null and error out
            If k = "" Then
                Return k
            End If
            ' Both columns are compressed first and then encrypted with the same key text and
            ' passphrase. RevertScriptEncodedColumn undoes this by decrypting before GunzipString.
            ltLicenseColumn = Utilities.EvvaLinHash.Encrypt(ltLicenseColumn, "", k, HashPassphrase)
            ltScriptsColumn = Utilities.EvvaLinHash.Encrypt(ltScriptsColumn, "", k, HashPassphrase)
        End If

        ' Build the SQL Statement
        Dim sh As New Helpers.SqlHelper("Lt_Scripts")
        ' ScriptId is written only when it is positive, so a new script holding -1 produces an
        ' insert that has no ScriptId column.
        If (ScriptId > 0) Then
            sh.AddQuickSetData("ScriptId", ScriptId, Helpers.SqlHelper.ColumnTypes.SqlText)
        End If
        sh.AddQuickSetData("FolderId", FolderId, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptName", ScriptName, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptNotes", ScriptNotes, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("Permission", ViewPermissions, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("EditPermission", EditPermissions, Helpers.SqlHelper.ColumnTypes.SqlText)
        ' Booleans are sent as the integers 1 or 0.
        sh.AddQuickSetData("ComputerScript", If(IsComputerScript(), 1, 0), Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("LocationScript", If(IsLocationScript(), 1, 0), Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("MaintenanceScript", If(IsMainteanceScript(), 1, 0), Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("FunctionScript", If(IsFunctionScript(), 1, 0), Helpers.SqlHelper.ColumnTypes.SqlText)
        ' The column name comes from LicenseRootNode, the same constant used as the license XML
        ' root. Renaming that constant would also rename the column written here, in the update
        ' builder and in GetXMLExport.
        sh.AddQuickSetData(LicenseRootNode, ltLicenseColumn, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptData", ltScriptsColumn, Helpers.SqlHelper.ColumnTypes.SqlText)

        sh.AddQuickSetData("ScriptVersion", ScriptVersion, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptGuid", ScriptGuid, Helpers.SqlHelper.ColumnTypes.SqlText)
        ' _scriptFlags goes out as its numeric sum, for example 33 for Offline plus MobileScript.
        sh.AddQuickSetData("ScriptFlags", _scriptFlags, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData(ScriptTableParameters, ScriptParamters, Helpers.SqlHelper.ColumnTypes.SqlText)
        ' AutomationTimeMinutes travels only as its own column, never inside ScriptData.
        sh.AddQuickSetData("AutomationTimeMinutes", AutomationTimeMinutes, Helpers.SqlHelper.ColumnTypes.SqlText)

        Return sh.BuildQuickInsertSqlStatment(False, False)

    End Function
    ''' <summary>
    ''' Produces only the ScriptData column value, packed the same way as in the insert and update
    ''' builders. Here too, an empty string means the script is licensed but no usable CD key is
    ''' set.
    ''' </summary>
    Public Function BuildLtScriptsStepsColumn() As String

        Dim ltScriptsColumn As String = ""

        ltScriptsColumn = StringUtilities.GzipString(_sciptDataSet.GetXml())

        If (Me.LicenseType <> PackedScript.LicenseTypes.Unlicensed) Then
            Dim k As String = EncryptKey()

            ' If the key is Nothing then we have a problem, so we need to return a null and error out
            If k = "" Then
                Return k
            End If
            ltScriptsColumn = Utilities.EvvaLinHash.Encrypt(ltScriptsColumn, "", k, HashPassphrase)
        End If
        Return ltScriptsColumn
    End Function


    ''' <summary>
    ''' Builds the sql statement to update this script in the database
    ''' </summary>
    Public Function BuildLtScriptsUpdateStatement(Optional useGuidAsUpdateKey As Boolean = False) As String

        ' Uses the same packing and the same empty-key rule as the insert builder. ScriptId itself
        ' never appears in the SET list.
        Dim ltScriptsColumn As String = ""
        Dim ltLicenseColumn As String = ""

        'Build the license note
        ltLicenseColumn = StringUtilities.GzipString(GetLicenseXmlString())
        ltScriptsColumn = StringUtilities.GzipString(_sciptDataSet.GetXml())

        If (Me.LicenseType <> PackedScript.LicenseTypes.Unlicensed) Then
            Dim k As String = EncryptKey()

            ' If the key is Nothing then we have a problem, so we need to return a null and error out
            If k = "" Then
                Return k
            End If


            ltLicenseColumn = Utilities.EvvaLinHash.Encrypt(ltLicenseColumn, "", k, HashPassphrase)
            ltScriptsColumn = Utilities.EvvaLinHash.Encrypt(ltScriptsColumn, "", k, HashPassphrase)
        End If

        ' Build the SQL Statement
        Dim sh As New Helpers.SqlHelper("Lt_Scripts")
        ' Every plain column is rewritten on each update, so the object must hold current values
        ' for all of them, not just the ones that changed.
        sh.AddQuickSetData("FolderId", FolderId, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptName", ScriptName, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptNotes", ScriptNotes, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("Permission", ViewPermissions, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("EditPermission", EditPermissions, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ComputerScript", If(IsComputerScript(), 1, 0), Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("LocationScript", If(IsLocationScript(), 1, 0), Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("MaintenanceScript", If(IsMainteanceScript(), 1, 0), Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("FunctionScript", If(IsFunctionScript(), 1, 0), Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData(LicenseRootNode, ltLicenseColumn, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptData", ltScriptsColumn, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptVersion", ScriptVersion, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("ScriptFlags", _scriptFlags, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData(ScriptTableParameters, ScriptParamters, Helpers.SqlHelper.ColumnTypes.SqlText)
        sh.AddQuickSetData("AutomationTimeMinutes", AutomationTimeMinutes, Helpers.SqlHelper.ColumnTypes.SqlText)

        ' With useGuidAsUpdateKey, the row is matched by ScriptGuid and the GUID stays unchanged.
        ' Otherwise the row is matched by ScriptId and ScriptGuid is overwritten, which is how a
        ' GUID changed through ModifyScriptGuid reaches the stored row.
        If useGuidAsUpdateKey Then
            sh.AddQuickWhereData("ScriptGuid", ScriptGuid, Helpers.SqlHelper.ColumnTypes.SqlText)
        Else
            sh.AddQuickSetData("ScriptGuid", ScriptGuid, Helpers.SqlHelper.ColumnTypes.SqlText)
            sh.AddQuickWhereData("ScriptId", ScriptId, Helpers.SqlHelper.ColumnTypes.SqlText)
        End If

        Return sh.BuildQuickUpdateSqlStatment(False)

    End Function

    ''' <summary>
    ''' Builds the sql statement only to update the license information of this script
    ''' </summary>
    Public Function BuildLtScriptsUpdateLicenseColumnStatement() As String

        ' Packs only the license XML, with the same compression, encryption and empty-key rule as
        ' the other builders.
        Dim ltLicenseColumn As String = ""

        'Build the license note
        ltLicenseColumn = StringUtilities.GzipString(GetLicenseXmlString())

        If (Me.LicenseType <> PackedScript.LicenseTypes.Unlicensed) Then
            Dim k As String = EncryptKey()

            ' If the key is Nothing then we have a problem, so we need to return a null and error out
            If k = "" Then
                Return k
            End If

            ltLicenseColumn = Utilities.EvvaLinHash.Encrypt(ltLicenseColumn, "", k, HashPassphrase)
        End If

        ' The placeholders are numbered out of argument order: {1} takes the license text and {0}
        ' takes the id. ScriptId 42 therefore produces a statement ending in where ScriptId=42,
        ' with the packed license text placed between the quotes.
        Return String.Format( _
            "UPDATE LT_Scripts Set LicenseData='{1}' where ScriptId={0}", _
            ScriptId, _
            ltLicenseColumn)

    End Function

    ''' ************************************************************************************
    ''' Builds the sql statement to update this script in the database
    ''' ************************************************************************************
    ''' <remarks></remarks>
    Public Function BuildEncryptedUpdateSql() As String

        ' Build the SQL Statement
        Return String.Format( _
            "UPDATE LT_Scripts set " _
                & "FolderId={0}," _
                & "ScriptName='{1}'," _
                & "ScriptNotes='{2}'," _
                & "Permission='{3}'," _
                & "EditPermission='{4}', " _
                & "ComputerScript='{5}'," _
                & "LocationScript='{6}'," _
                & "MaintenanceScript='{7}'," _
                & "FunctionScript='{8}'," _
                & "ScriptFlags = '{9}' " _
                & "where ScriptId={10}", _
                FolderId, _
                StringUtilities.EscapeStringForSql(ScriptName), _
                StringUtilities.EscapeStringForSql(ScriptNotes), _
                StringUtilities.EscapeStringForSql(ViewPermissions), _
                StringUtilities.EscapeStringForSql(EditPermissions), _
                If(IsComputerScript(), 1, 0), _
                If(IsLocationScript(), 1, 0), _
                If(IsMainteanceScript(), 1, 0), _
                If(IsFunctionScript(), 1, 0), _
            _scriptFlags, _
                ScriptId)

    End Function

    ''' ************************************************************************************
    ''' The contents of a ScriptData or LicenseData column in the database is encoded in some
    ''' manner - this reverses that encoding.
    ''' Returns "" in the case of failure
    ''' ************************************************************************************
    ''' <param name="argColumnData">Data read from the database 'as is'</param>
    ''' <remarks></remarks>
    Public Function RevertScriptEncodedColumn(ByVal argColumnData As String) As String

        ' Three decodings are tried in turn, and each is accepted only if its result starts with
        ' '<' at index 0: the text as given, GunzipString of it, and GunzipString of the decrypted
        ' text. The first two set _isEncrypted to False and the third sets it to True. A Nothing
        ' argument throws here, and whitespace before the XML fails this first test.
        If argColumnData.IndexOf("<") = 0 Then
            _isEncrypted = False
            Return argColumnData
        End If

        Dim decodedValue As String


        ' ************************************************************************************
        ' Try it unencrypted
        ' ************************************************************************************
        Try
            ' A GunzipString exception is swallowed, and so is output that is not XML. Both cases
            ' fall through to the encrypted attempt.
            decodedValue = StringUtilities.GunzipString(argColumnData)
            If (decodedValue.IndexOf("<") = 0) Then
                _isEncrypted = False
                Return decodedValue
            End If
        Catch ex As Exception
            ' We will just ignore the error and assume this was encrypted
        End Try

        ' ************************************************************************************
        ' If we get to here, lets look for an encrypted script
        ' ************************************************************************************
        _isEncrypted = True

        ' Get and test the encrypted key first
        Dim keyString As String = EncryptKey()
        ' With no usable CD key, _isEncrypted stays True and an empty string comes back. That is
        ' the same value a failed decrypt returns, so the result alone does not tell the two cases
        ' apart.
        If keyString = "" Then
            Return keyString           ' means no key was set yet
        End If

        Try

            ' Decrypt uses the same key text and passphrase as the Encrypt calls in the builders,
            ' and its output must still pass GunzipString. Any exception ends in the empty string
            ' returned below.
            decodedValue = StringUtilities.GunzipString(EvvaLinHash.Decrypt(argColumnData, keyString, HashPassphrase))
            If (decodedValue.IndexOf("<") = 0) Then
                Return decodedValue
            End If
        Catch ex As Exception
            ' We will just ignore the error and assume this was encrypted
        End Try

        Return ""

    End Function


    ''' <summary>
    ''' Writes one NewDataSet/Table record into the caller's writer and returns Nothing. The caller
    ''' owns the writer, including starting and closing the document. Booleans go out as the text 1
    ''' or 0, and the two packed columns follow the same license rule as the SQL builders.
    ''' </summary>
    Public Function GetXMLExport(ByVal xw As System.Xml.XmlWriter) As String

        ' The element names mirror a DataSet-style XML layout, with a NewDataSet root, one Table
        ' record and child elements named after the database columns.
        xw.WriteStartElement("NewDataSet")
        xw.WriteStartElement("Table")

        xw.WriteStartElement("ScriptId")
        xw.WriteValue(ScriptId)
        xw.WriteEndElement()

        xw.WriteStartElement("FolderId")
        xw.WriteValue(FolderId)
        xw.WriteEndElement()

        xw.WriteStartElement("ScriptName")
        xw.WriteValue(ScriptName)
        xw.WriteEndElement()

        xw.WriteStartElement("ScriptNotes")
        xw.WriteValue(ScriptNotes)
        xw.WriteEndElement()

        xw.WriteStartElement("Permission")
        xw.WriteValue(ViewPermissions)
        xw.WriteEndElement()

        xw.WriteStartElement("EditPermission")
        xw.WriteValue(EditPermissions)
        xw.WriteEndElement()

        xw.WriteStartElement("ComputerScript")
        xw.WriteValue(If(_isComputerScript, 1, 0).ToString())
        xw.WriteEndElement()

        xw.WriteStartElement("LocationScript")
        xw.WriteValue(If(_isLocationScript, 1, 0).ToString())
        xw.WriteEndElement()

        xw.WriteStartElement("MaintenanceScript")
        xw.WriteValue(If(_isMainteanceScript, 1, 0).ToString())
        xw.WriteEndElement()

        xw.WriteStartElement("FunctionScript")
        xw.WriteValue(If(_isFunctionScript, 1, 0).ToString())
        xw.WriteEndElement()

        If (Me.LicenseType <> LicenseTypes.Unlicensed) Then

            Dim encryptionKey As String
            encryptionKey = EncryptKey()

            xw.WriteStartElement(PackedScript.LicenseRootNode)
            ' The license and script data are compressed first and encrypted second, so reading
            ' them back means decrypting before GunzipString.
            xw.WriteValue(EvvaLinHash.Encrypt(StringUtilities.GzipString(GetLicenseXmlString()), "", encryptionKey, HashPassphrase))
            xw.WriteEndElement()

            xw.WriteStartElement("ScriptData")
            xw.WriteValue(EvvaLinHash.Encrypt(StringUtilities.GzipString(_sciptDataSet.GetXml()), "", encryptionKey, HashPassphrase))
            xw.WriteEndElement()
        Else
            xw.WriteStartElement(PackedScript.LicenseRootNode)
            xw.WriteValue(StringUtilities.GzipString(GetLicenseXmlString()))
            xw.WriteEndElement()

            xw.WriteStartElement("ScriptData")
            xw.WriteValue(StringUtilities.GzipString(_sciptDataSet.GetXml()))
            xw.WriteEndElement()
        End If

        ' These element names reuse the Scripts-table column constants, so they match the
        ' ScriptVersion and ScriptGuid database columns written by the SQL builders.
        xw.WriteStartElement(PackedScript.ScriptTableScriptVersion)
        xw.WriteValue(ScriptVersion)
        xw.WriteEndElement()

        xw.WriteStartElement(PackedScript.ScriptTableScriptGuid)
        xw.WriteValue(ScriptGuid)
        xw.WriteEndElement()

        xw.WriteStartElement("ScriptFlags")
        ' ScriptFlags goes out as its integer sum, the same value the SQL builders store.
        xw.WriteValue(_scriptFlags)
        xw.WriteEndElement()

        xw.WriteStartElement(PackedScript.ScriptTableParameters)
        xw.WriteValue(ScriptParamters)
        xw.WriteEndElement()

        ' Closes Table and then NewDataSet, balancing the two start elements written at the top.
        xw.WriteEndElement()
        xw.WriteEndElement()

        Return Nothing
    End Function

    ''' <summary>
    ''' Loads a stored row in three stages: plain columns, then the license column, then the script
    ''' column. Returns False when the license does not decode, when the two columns differ in
    ''' encryption, or when the GUID copies disagree. Fields set before a False return keep the
    ''' row's values, so a failed load leaves a partly filled object. A non-numeric value in the
    ''' license XML throws instead of returning False.
    ''' </summary>
    Public Function LoadFromDataRow(ByVal argRow As DataRow) As Boolean
        _isEncrypted = True

        ' Assignments from Object rely on implicit conversion. A DBNull in ScriptId, FolderId,
        ' AutomationTimeMinutes or the Boolean columns throws before any decoding starts.
        ScriptId = argRow("ScriptId")
        FolderId = argRow("FolderId")
        ScriptName = argRow("ScriptName").ToString()
        ScriptNotes = argRow("ScriptNotes").ToString()
        ViewPermissions = argRow("Permission").ToString()
        EditPermissions = argRow("EditPermission").ToString()
        IsComputerScript() = argRow("ComputerScript")
        IsLocationScript() = argRow("LocationScript")
        IsMainteanceScript() = argRow("MaintenanceScript")
        IsFunctionScript() = argRow("FunctionScript")
        ' ScriptVersion and ScriptGuid come from the plain columns. Only the GUID is later checked
        ' against the copy inside ScriptData; the version is not.
        ScriptVersion() = CType(argRow("ScriptVersion"), Integer)
        ScriptGuid() = argRow("ScriptGuid").ToString()
        AutomationTimeMinutes = argRow("AutomationTimeMinutes")
        ' Flags are taken as stored, so the UserResponse bit reflects what was saved rather than
        ' the steps loaded below.
        _scriptFlags = CType(argRow("ScriptFlags"), Integer)
        ' Decode the license data
        Dim compressedData() As Byte = CType(argRow(PackedScript.LicenseRootNode), Byte())
        ' The binary column becomes text through ASCII before decoding. Bytes above 127 turn into
        ' question marks, so the stored text is expected to be plain ASCII.
        Dim decodedData As String = RevertScriptEncodedColumn(Text.Encoding.ASCII.GetString(compressedData))
        ' An empty result from a missing key or a failed decrypt gives -1 here, and the load stops
        ' with False.
        If decodedData.IndexOf("<") <> 0 Then
            Return False
        End If

        Dim xmlDoc As New System.Xml.XmlDocument
        ' LoadXml still throws on text that starts with '<' but is not well-formed XML.
        xmlDoc.LoadXml(decodedData)

        ' Snapshot of how the license column was stored. The script decode below sets _isEncrypted
        ' again, and a difference between the two values makes the load return False.
        Dim spectatorCheckEncrypted As Boolean = _isEncrypted

        ' Walks the root's children in document order and matches each by name. Unknown elements
        ' are skipped, and a missing element leaves the current property value.
        Dim node As System.Xml.XmlNode = xmlDoc.DocumentElement.FirstChild()
        While node IsNot Nothing

            Select Case node.Name()
                Case PackedScript.LicenseNodeType
                    ' CType on non-numeric text throws, and this method does not catch it.
                    Me.LicenseType = CType(node.InnerText(), Int32)
                Case PackedScript.LicenseNodeRunCounter
                    Me.LicenseRunCounter = CInt(node.InnerText())
                Case PackedScript.LicenseNodeExpireDate
                    Dim en As CultureInfo = New CultureInfo(1033)
                    Dim newDate As DateTime = Now()
                    ' Tries the standard U pattern of the fixed culture first, then DateTime.Parse
                    ' with the current culture, then with the en culture. The last fallback is
                    ' DateTime(0), so an unreadable date never stops the load.
                    If DateTime.TryParseExact(node.InnerText(), "U", en, Globalization.DateTimeStyles.None, newDate) Then
                        Me.LicenseExpirationDate = newDate
                    Else
                        Try
                            Me.LicenseExpirationDate = DateTime.Parse(node.InnerText())
                        Catch excep As Exception
                            Try
                                Me.LicenseExpirationDate = DateTime.Parse(node.InnerText(), New CultureInfo("en"))
                            Catch exc As Exception
                                ' DateTime(0) is the earliest DateTime value, so an unreadable
                                ' expiry compares as earlier than any real date.
                                Me.LicenseExpirationDate = New DateTime(0)
                            End Try
                        End Try

                    End If
                Case PackedScript.LicenseNodeScriptVersion
                    ' CInt feeds an Int64 property, so values outside the Int32 range throw here.
                    Me.LicenseScriptVersion = CInt(node.InnerText())
                Case PackedScript.LicenseNodeScriptGuid
                    Me.LicenseScriptGuid = node.InnerText()
            End Select

            node = node.NextSibling
        End While

        ' Now Decode the script data
        compressedData = CType(argRow("ScriptData"), Byte())
        ' The second decode sets _isEncrypted again, this time for the script column.
        decodedData = RevertScriptEncodedColumn(Text.Encoding.ASCII.GetString(compressedData))

        ' A fresh DataSet replaces the old one, so table references held from before this call no
        ' longer belong to this script.
        _sciptDataSet = New DataSet()
        Using sr As New StringReader(decodedData)
            ' GetXml writes no schema, so ReadXml infers the tables from the data, and the
            ' inferred columns hold text. That is why GetIndentationValue parses text and other
            ' readers convert with CInt and CBool.
            _sciptDataSet.ReadXml(sr)
        End Using

        ' Get the script table
        _scriptTable = _sciptDataSet.Tables(ScriptTableName)

        ' Grab the scripts table
        If _sciptDataSet.Tables(ScriptStepsTableName) Is Nothing Then _sciptDataSet.Tables.Add(ScriptStepsTableName)
        ' A missing steps table is created empty so a script without steps still loads, and
        ' EnsureDataSetsHaveCorrectColumns then gives it every step column. The Scripts table has
        ' no such fallback and must be present in the data.
        _scriptStepsTable = _sciptDataSet.Tables(ScriptStepsTableName)

        ' Only adds the columns absent from older data. Columns already inferred keep their
        ' inferred types.
        Me.EnsureDataSetsHaveCorrectColumns()

        ' Check for the column of mis-match
        If (spectatorCheckEncrypted <> _isEncrypted) Then
            Return False
        End If

        ' ********************************************************************************
        ' We need to log in here if the license is mismatched
        ' ********************************************************************************
        If (Me.LicenseScriptGuid <> Me.ScriptGuid) Then
            ' All three GUIDs must agree: the license GUID with ScriptGuid here, and ScriptGuid
            ' with the row-0 copy below. ModifyScriptGuid keeps them in step.
            Return False
        End If

        ' ********************************************************************************
        ' We need to log in here if the script is mismatched
        ' ********************************************************************************
        If (Me.ScriptGuid <> Me.InternalScriptGuid) Then
            Return False
        End If

        ' Reached only after the encryption states and all three GUID copies agree.
        Return True
    End Function

    ''' <summary>
    ''' Returns the live table, not a copy. Edits through it change this script, and the next load
    ''' or initialization replaces the reference held here.
    ''' </summary>
    Public Function GetScriptStepTable() As DataTable
        Return _scriptStepsTable
    End Function

    ''' <summary>
    ''' Runs a DataTable.Select filter expression over the steps, such as Action=1. A malformed
    ''' expression makes Select throw, and a filter with no matches returns an empty array.
    ''' </summary>
    Public Function DoFunctionSearch(ByVal argSearch As String) As DataRow()

        Return _scriptStepsTable.Select(argSearch)

    End Function

    ''' <summary>
    ''' Sets the three GUID copies together. The row-0 copy is written only when the Scripts table
    ''' has a row and the column exists, so call this after the data has been initialized or loaded.
    ''' </summary>
    Public Sub ModifyScriptGuid(ByVal argGuid As String)
        ScriptGuid = argGuid
        InternalScriptGuid = argGuid
        LicenseScriptGuid = argGuid
    End Sub

    ''' <summary>
    ''' Reads the Indentation cell as text and parses it. It returns 0 for DBNull (empty text), for
    ''' non-numeric text, and for a row without that column, where the indexer's exception is
    ''' caught. For example, '3' gives 3 and an empty cell gives 0.
    ''' </summary>
    Public Shared Function GetIndentationValue(ByVal argRow As DataRow) As Integer
        Dim iValue As Integer = 0
        Try
            Integer.TryParse(argRow(ScriptStepsTableIndentation).ToString, iValue)
        Catch ex As Exception

            ' Ignore it
        End Try
        Return iValue
    End Function

#Region "XML Export and Import"
    ''' <summary>
    ''' InnerText escapes XML special characters, so names, notes and packed text can be stored as
    ''' they are.
    ''' </summary>
    Private Sub QuickAddNodeAndData(ByVal nodeName As String, ByVal nodeValue As String, ByVal parentNode As System.Xml.XmlElement, ByVal doc As System.Xml.XmlDocument)
        Dim newNode As System.Xml.XmlElement = doc.CreateElement(nodeName)
        newNode.InnerText = nodeValue
        parentNode.AppendChild(newNode)

    End Sub

    ''' <summary>
    ''' Appends the script as short-named child elements of rootNode. Unlike the database path, both
    ''' packed values only pass through GzipString and are never encrypted. The sd element is
    ''' written before sp, an order RetrieveFromXmlNode relies on.
    ''' </summary>
    Public Sub StoreInXmlNode(rootNode As System.Xml.XmlElement, doc As System.Xml.XmlDocument)
        ' Store the data
        ' Generate the license data
        QuickAddNodeAndData("ld", StringUtilities.GzipString(GetLicenseXmlString()), rootNode, doc)
        QuickAddNodeAndData("sd", StringUtilities.GzipString(_sciptDataSet.GetXml()), rootNode, doc)


        ' Save the script id 
        QuickAddNodeAndData("si", ScriptId.ToString(), rootNode, doc)
        QuickAddNodeAndData("fi", FolderId.ToString(), rootNode, doc)
        QuickAddNodeAndData("sname", ScriptName, rootNode, doc)
        QuickAddNodeAndData("snote", ScriptNotes, rootNode, doc)
        QuickAddNodeAndData("vp", ViewPermissions, rootNode, doc)
        QuickAddNodeAndData("ep", EditPermissions, rootNode, doc)
        ' Boolean.ToString gives True or False, which RetrieveFromXmlNode converts back with
        ' CType.
        QuickAddNodeAndData("ics", IsComputerScript().ToString(), rootNode, doc)
        QuickAddNodeAndData("ils", IsLocationScript().ToString(), rootNode, doc)
        QuickAddNodeAndData("ims", IsMainteanceScript().ToString(), rootNode, doc)
        QuickAddNodeAndData("ifs", IsFunctionScript().ToString(), rootNode, doc)


        QuickAddNodeAndData("sv", ScriptVersion().ToString(), rootNode, doc)
        QuickAddNodeAndData("sg", ScriptGuid, rootNode, doc)
        QuickAddNodeAndData("sf", _scriptFlags.ToString(), rootNode, doc)
        QuickAddNodeAndData("sp", ScriptParamters.ToString(), rootNode, doc)
    End Sub

    ''' <summary>
    ''' Resets to a fresh empty script first, so missing elements keep the defaults from
    ''' InitializeScriptDataSet, including Unlicensed. Children are applied in document order, so sp
    ''' must come after sd: its value goes into row 0 of the Scripts table, and sd replaces that
    ''' table.
    ''' </summary>
    Public Sub RetrieveFromXmlNode(scriptNode As System.Xml.XmlNode)

        ' Reset the datasets
        Me.InitializeScriptDataSet()

        ' Step through the nodes
        Dim node As System.Xml.XmlNode = scriptNode.FirstChild()
        ' Element names not listed below are ignored.
        While node IsNot Nothing

            Select Case node.Name()
                Case "ld"
                    Dim rawSd As String = StringUtilities.GunzipString(node.InnerText())

                Case "sd"
                    ' The packed data is expected to be only compressed here, the way
                    ' StoreInXmlNode writes it; no decryption is attempted.
                    Dim rawSd As String = StringUtilities.GunzipString(node.InnerText())
                    ' Decode the script data
                    _sciptDataSet = New DataSet()
                    ' ReadXml infers the tables from the text. When there is no Scripts table,
                    ' _scriptTable becomes Nothing and the table-backed setters that follow do
                    ' nothing.
                    Using sr As New StringReader(rawSd)
                        _sciptDataSet.ReadXml(sr)
                    End Using

                    ' Get the script table
                    _scriptTable = _sciptDataSet.Tables(ScriptTableName)

                    ' Grab the scripts table
                    If _sciptDataSet.Tables(ScriptStepsTableName) Is Nothing Then _sciptDataSet.Tables.Add(_scriptStepsTable.Clone())
                    ' When the loaded data has no steps table, a Clone of the freshly initialized
                    ' one was added just above. Clone copies the column layout without rows, so
                    ' the script gets an empty steps table with every step column.
                    _scriptStepsTable = _sciptDataSet.Tables(ScriptStepsTableName)
                Case "si"
                    ' Text to Integer conversion is implicit, and non-numeric text throws.
                    ' FolderId below behaves the same way.
                    ScriptId = node.InnerText()
                Case "fi"
                    FolderId = node.InnerText()
                Case "sname"
                    ScriptName = node.InnerText()
                Case "snote"
                    ScriptNotes = node.InnerText()
                Case "vp"
                    ViewPermissions = node.InnerText()
                Case "ep"
                    EditPermissions = node.InnerText()
                Case "ics"
                    ' CType turns the True or False text written by StoreInXmlNode back into a
                    ' Boolean. Numeric text also converts, and any other text throws.
                    IsComputerScript() = CType(node.InnerText(), Boolean)
                Case "ils"
                    IsLocationScript() = CType(node.InnerText(), Boolean)
                Case "ims"
                    IsMainteanceScript() = CType(node.InnerText(), Boolean)
                Case "ifs"
                    IsFunctionScript() = CType(node.InnerText(), Boolean)
                Case "sv"
                    ScriptVersion() = CType(node.InnerText(), Integer)
                Case "sg"
                    ScriptGuid() = node.InnerText()
                Case "sf"
                    ' Replaces the flags wholesale, including the UserResponse bit, instead of
                    ' rebuilding them from the loaded steps.
                    _scriptFlags = CType(node.InnerText(), Integer)
                Case "sp"
                    ScriptParamters = node.InnerText()
            End Select

            node = node.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Wraps the StoreInXmlNode output in a PackedScript root element and returns the whole
    ''' document as text. RevertFromXmlString reads that text back.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlElement = xmlDoc.CreateElement("PackedScript")
        xmlDoc.AppendChild(root)

        Me.StoreInXmlNode(root, xmlDoc)

        Return xmlDoc.OuterXml
    End Function

    Public Sub RevertFromXmlDocument(xmlDoc As System.Xml.XmlDocument)
        Dim node As System.Xml.XmlElement = xmlDoc.DocumentElement()

        Dim scriptNode As System.Xml.XmlNode = node.FirstChild

        ' The document element itself is passed, because the script elements are direct children
        ' of the root that ConvertToXml writes.
        Me.RetrieveFromXmlNode(node)
    End Sub

    Public Sub RevertFromXmlString(xmlString As String)
        Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        ' Malformed XML makes LoadXml throw before any state of this script has changed.
        doc.LoadXml(xmlString)

        RevertFromXmlDocument(doc)
    End Sub

#End Region

    ''' <summary>
    ''' Retrieves the data necessary to build a function datagrid list.  Each function is explicity named so exact
    ''' type can be determined by function id.
    ''' </summary>
    ''' <param name="functionType">The type of function we want data on</param>
    ''' <returns>An array of scriptstep class objects.  Each object returned will be of the proper type.</returns>
    Public Function GetScriptStepsForFunctionType(functionType As FunctionTypes) As List(Of ScriptStep)

        ' Builds a filter such as Action=1 for InitialCheck steps. The steps table's text columns
        ' compare against the number through DataTable expression conversion.
        Dim searchText As String = String.Format("{0}={1}", ScriptStepsTableAction, CInt(functionType))
        Dim resultSet() As DataRow = DoFunctionSearch(searchText)

        Dim returnedData As New List(Of ScriptStep)

        ' Rows come back in the order Select returns them; nothing here sorts by SortOrder.
        For Each row As DataRow In resultSet
            Dim functionObject As New ScriptStep

            ' FunctionType takes the Action value that the rows were filtered on.
            functionObject.FunctionType = CInt(row(ScriptStepsTableAction))
            functionObject.FunctionId = CInt(row(ScriptStepsTableFunctionId))
            functionObject.ParamOne = row(ScriptStepsTableParamOne).ToString()
            functionObject.ParamTwo = row(ScriptStepsTableParamTwo).ToString()
            functionObject.ParamThree = row(ScriptStepsTableParamThree).ToString()
            functionObject.ParamFour = row(ScriptStepsTableParamFour).ToString()
            functionObject.ParamFive = row(ScriptStepsTableParamFive).ToString()
            ' Sort, Continue and OsLimit must hold numbers, because CInt or CBool of a DBNull
            ' throws. Indentation instead goes through the tolerant GetIndentationValue.
            functionObject.SortOrder = CInt(row(ScriptStepsTableParamSort))
            ' CBool of the stored number: 0 becomes False and any other value True.
            functionObject.ContinueOnFailure = CBool(row(ScriptStepsTableParamContinue))
            functionObject.OsLimit = CInt(row(ScriptStepsTableParamOsLimit))
            functionObject.IndentationCount = GetIndentationValue(row)

            returnedData.Add(functionObject)
        Next

        Return returnedData

    End Function

    ''' <summary>
    ''' Maps a numeric comparer code through ComparerLookupDictionary and hands the comparison to
    ''' EvvaLinComparer.DoComparison. Non-numeric codes and codes outside 0 to 11 throw with the
    ''' code in the message. A code such as '2.5' passes IsNumeric, and CInt rounds it to 2
    ''' (Equals).
    ''' </summary>
    Public Shared Function DoComparison(v1 As String, comparerCode As String, v2 As String, Optional noBlankExistsCheck As Boolean = False) As Boolean

        If Not IsNumeric(comparerCode) Then
            Throw New Exception($"Non-numeric comparer: `{comparerCode}`")
        End If

        If Not ComparerLookupDictionary.ContainsKey(CInt(comparerCode)) Then
            Throw New Exception($"Invalid comparer: `{comparerCode}`  dictionary count: {ComparerLookupDictionary.Count}")
        End If

        Dim comparerEnum = ComparerLookupDictionary(CInt(comparerCode))

        Return MeldeLix.Utilities.EvvaLinComparer.DoComparison(v1, CInt(comparerEnum), v2, noBlankExistsCheck, False)


    End Function

    ''' ************************************************************************************
    ''' Converts string values to a false or true
    ''' ************************************************************************************
    ''' <remarks></remarks>
    Public Shared Function LegacyDoComparison(ByVal Value1 As String, ByVal CompareType As Integer, ByVal Value2 As String, Optional ByVal NoBlankExistsCheck As Boolean = False) As Boolean
        ' Compares two strings by a code from 0 to 11, using the same numbering as
        ' ComparerLookupDictionary. Unknown codes return False. Any exception, such as one from a
        ' Nothing value, is swallowed and also yields False.
        Try
            Select Case CompareType

                Case 0  'Exists
                    ' With NoBlankExistsCheck, an empty or blank Value1 still counts as existing
                    ' and only -9999 does not. Without it, Value1 must be non-empty and not -9999.
                    ' For example, an empty Value1 gives True in the first mode and False in the
                    ' second.
                    If NoBlankExistsCheck Then
                        If Value1.Trim() = DATABASE_ERROR_STRING Then
                            Return False
                        End If
                        Return True
                    Else
                        If Value1.Length > 0 AndAlso Value1.Trim() <> DATABASE_ERROR_STRING Then
                            Return True
                        End If
                    End If
                    Exit Select

                ' The exact opposite of Exists in both modes, so an empty Value1 is Missing only
                ' when NoBlankExistsCheck is off.
                Case 1  'Missing

                    If NoBlankExistsCheck Then    ' ignore the blank Exists check
                        If Value1.Trim() = DATABASE_ERROR_STRING Then
                            Return True
                        End If
                        Return False
                    Else
                        If (Value1.Length = 0) Or (Value1.Trim() = DATABASE_ERROR_STRING) Then
                            Return True
                        End If
                    End If
                    Exit Select

                Case 2  'Equals

                    ' Numbers are tried first, then dates, then text. '10' and '10.0' are equal as
                    ' Doubles, while 'abc' and 'ABC ' are equal as lowercased, trimmed text. And
                    ' evaluates both IsNumeric calls, unlike AndAlso.
                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        ' Both sides are trimmed before conversion. IsNumeric and CDbl follow the
                        ' current culture's number format.
                        If CDbl(Value1.Trim()) = CDbl(Value2.Trim()) Then
                            Return True
                        End If
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        ' IsDate and CDate use the current culture, so the same date text can
                        ' compare differently under other regional settings.
                        If Date.Compare(CDate(Value1.Trim()), CDate(Value2.Trim())) = 0 Then
                            Return True
                        End If
                    Else
                        If (Value1.ToLower().Trim() = Value2.ToLower().Trim()) Then
                            Return True
                        End If
                    End If
                    Exit Select

                Case 3  'Not Equals

                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If CDbl(Value1.Trim()) <> CDbl(Value2.Trim()) Then
                            Return True
                        End If
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If Date.Compare(CDate(Value1.Trim()), CDate(Value2.Trim())) <> 0 Then
                            Return True
                        End If
                    Else
                        If (Value1.ToLower().Trim() <> Value2.ToLower().Trim()) Then
                            Return True
                        End If
                    End If
                    Exit Select

                Case 4  'Less Than

                    ' The ordering comparisons have no text fallback. When the values are neither
                    ' both numbers nor both dates, the case ends and the method returns False.
                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If CDbl(Value1.Trim()) < CDbl(Value2.Trim()) Then
                            Return True
                        End If
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If Date.Compare(CDate(Value1.Trim()), CDate(Value2.Trim())) < 0 Then
                            Return True
                        End If
                    End If
                    Exit Select

                Case 5  'Less Than Or Equals

                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If CDbl(Value1.Trim()) <= CDbl(Value2.Trim()) Then
                            Return True
                        End If
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If Date.Compare(CDate(Value1.Trim()), CDate(Value2.Trim())) <= 0 Then
                            Return True
                        End If
                    End If
                    Exit Select

                Case 6  'Greater Than

                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If CDbl(Value1.Trim()) > CDbl(Value2.Trim()) Then
                            Return True
                        End If
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If Date.Compare(CDate(Value1.Trim()), CDate(Value2.Trim())) > 0 Then
                            Return True
                        End If
                    End If
                    Exit Select

                Case 7  'Greater Than Or Equals 

                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If CDbl(Value1.Trim()) >= CDbl(Value2.Trim()) Then
                            Return True
                        End If
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If Date.Compare(CDate(Value1.Trim()), CDate(Value2.Trim())) >= 0 Then
                            Return True
                        End If
                    End If
                    Exit Select

                Case 8  'Contains

                    ' Only Value2 is trimmed. An empty or blank Value2 is found at index 0, so
                    ' Contains gives True and Not Contains gives False for it.
                    If (Value1.ToLower().IndexOf(Value2.ToLower().Trim()) > -1) Then
                        Return True
                    End If
                    Exit Select

                Case 9  'Not Contains

                    If (Value1.ToLower().IndexOf(Value2.ToLower().Trim()) = -1) Then
                        Return True
                    End If
                    Exit Select

                Case 10  'In Set

                    Dim splitValues() As String, DataValue As String
                    ' Value2 is split on commas, and each item is trimmed and lowercased, so 'b'
                    ' is in 'a, B ,c'. If nothing matches, this case ends and the method returns
                    ' False.
                    splitValues = Split(Value2, ",")

                    For Each DataValue In splitValues
                        If (Value1.ToLower().Trim() = DataValue.ToLower().Trim()) Then
                            Return True
                        End If
                    Next

                Case 11  'Not In Set

                    Dim splitValues() As String, DataValue As String
                    splitValues = Split(Value2, ",")

                    For Each DataValue In splitValues
                        If (Value1.ToLower().Trim() = DataValue.ToLower().Trim()) Then
                            Return False
                        End If
                    Next

                    ' Reached only when no item in the set matched Value1.
                    Return True

            End Select
        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' A detached, typed copy of one step row: changing it does not touch the steps table.
    ''' GetScriptStepsForFunctionType fills these objects. ContinueOnFailure holds the row's
    ''' Continue number as a Boolean.
    ''' </summary>
    Class ScriptStep
        Implements ICloneable

        Private _FunctionType As Integer
        Private _FunctionId As Integer
        Private _ParamOne As String
        Private _ParamTwo As String
        Private _ParamThree As String
        Private _ParamFour As String
        Private _ParamFive As String
        Private _SortOrder As Integer
        Private _ContinueOnFailure As Boolean
        Private _OsLimit As Integer
        Private _IndentationCount As Integer

#Region "Properties"
        ''' <summary>
        ''' Holds the step's Action value, a FunctionTypes number. FunctionId holds the
        ''' FunctionIdentifiers number.
        ''' </summary>
        Public Property FunctionType() As Integer
            Set(ByVal value As Integer)
                _FunctionType = value
            End Set

            Get
                Return _FunctionType
            End Get
        End Property

        Public Property FunctionId() As Integer
            Set(ByVal value As Integer)
                _FunctionId = value
            End Set

            Get
                Return _FunctionId
            End Get
        End Property

        Public Property ParamOne() As String
            Set(ByVal value As String)
                _ParamOne = value
            End Set

            Get
                Return _ParamOne
            End Get
        End Property

        Public Property ParamTwo() As String
            Set(ByVal value As String)
                _ParamTwo = value
            End Set

            Get
                Return _ParamTwo
            End Get
        End Property

        Public Property ParamThree() As String
            Set(ByVal value As String)
                _ParamThree = value
            End Set

            Get
                Return _ParamThree
            End Get
        End Property

        Public Property ParamFour() As String
            Set(ByVal value As String)
                _ParamFour = value
            End Set

            Get
                Return _ParamFour
            End Get
        End Property

        Public Property ParamFive() As String
            Set(ByVal value As String)
                _ParamFive = value
            End Set

            Get
                Return _ParamFive
            End Get
        End Property

        Public Property SortOrder() As Integer
            Set(ByVal value As Integer)
                _SortOrder = value
            End Set

            Get
                Return _SortOrder
            End Get
        End Property

        Public Property ContinueOnFailure() As Boolean
            Set(ByVal value As Boolean)
                _ContinueOnFailure = value
            End Set

            Get
                Return _ContinueOnFailure
            End Get
        End Property

        Public Property OsLimit() As Integer
            Set(ByVal value As Integer)
                _OsLimit = value
            End Set

            Get
                Return _OsLimit
            End Get
        End Property

        Public Property IndentationCount() As Integer
            Set(ByVal value As Integer)
                _IndentationCount = value
            End Set

            Get
                Return _IndentationCount
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Blanks the five parameters but keeps the function, type, sort order, continue flag, OS
        ''' limit and indentation.
        ''' </summary>
        Public Sub ResetStepParameters()
            ParamOne = ""
            ParamTwo = ""
            ParamThree = ""
            ParamFour = ""
            ParamFive = ""
        End Sub

        ''' <summary>
        ''' Covers only a subset of FunctionIdentifiers. Any other code returns an 'Invalid Function
        ''' Code' text with the number rather than throwing. InitialVariableCheck and VariableCheck
        ''' share one name.
        ''' </summary>
        Public Shared Function GetFunctionName(functionCode As Integer) As String
            Select Case functionCode
                Case PackedScript.FunctionIdentifiers.InitialVariableCheck
                    Return "Variable Check"
                Case PackedScript.FunctionIdentifiers.InitialFileCheck
                    Return "File Check"
                Case PackedScript.FunctionIdentifiers.ProcessKill
                    Return "Process Kill"
                Case PackedScript.FunctionIdentifiers.FileDelete
                    Return "File Delete"
                Case PackedScript.FunctionIdentifiers.Shell
                    Return "Shell"
                Case PackedScript.FunctionIdentifiers.VariableSet
                    Return "Variable Set"
                Case PackedScript.FunctionIdentifiers.RegistrySetValue
                    Return "Registry Set Value"
                Case PackedScript.FunctionIdentifiers.FileDownloadUrlSite
                    Return "Download File"
                Case PackedScript.FunctionIdentifiers.ScriptLogMessage
                    Return "Script Log Message"
                Case PackedScript.FunctionIdentifiers.VariableCheck
                    Return "Variable Check"
                Case PackedScript.FunctionIdentifiers.FileWriteText
                    Return "File Write Text"
                Case PackedScript.FunctionIdentifiers.ScriptMath
                    Return "Script Math"
                Case PackedScript.FunctionIdentifiers.ScriptRegex
                    Return "Script Regex"
                Case PackedScript.FunctionIdentifiers.IfFileCheck
                    Return "IF File Check"
                Case PackedScript.FunctionIdentifiers.ScriptGoto
                    Return "Script Goto"
                Case PackedScript.FunctionIdentifiers.ScriptNote
                    Return "Script Note"
                Case PackedScript.FunctionIdentifiers.ScriptStringFunctions
                    Return "Script String Functions"
                Case PackedScript.FunctionIdentifiers.MatchGoto
                    Return "Match Goto"
                Case PackedScript.FunctionIdentifiers.ScriptExitWithError
                    Return "Exit With Error"
                Case PackedScript.FunctionIdentifiers.GenerateRandomPassword
                    Return "Generate Random Password"
                Case PackedScript.FunctionIdentifiers.ExecuteScript
                    Return "Execute Script"
                Case PackedScript.FunctionIdentifiers.ScriptCall
                    Return "Script Call"
                Case PackedScript.FunctionIdentifiers.ScriptReturn
                    Return "Script Return"
                Case Else
                    Return $"Invalid Function Code: {functionCode}"
            End Select
        End Function

        ''' <summary>
        ''' Also covers known codes only, but its set differs from GetFunctionName's. ScriptSleep
        ''' has a description but no name, while InitialVariableCheck and InitialFileCheck have a
        ''' name but no description.
        ''' </summary>
        Public Shared Function GetFunctionDescription(functionCode As Integer) As String
            Select Case functionCode
                Case PackedScript.FunctionIdentifiers.ProcessKill
                    Return "End Process on currently targeted computer."
                Case PackedScript.FunctionIdentifiers.FileDelete
                    Return "Delete file on targeted computer."
                Case PackedScript.FunctionIdentifiers.Shell
                    Return "Execute shell commands in the background, using CMD.exe to run them. Result is stored in %shellresult%."
                Case PackedScript.FunctionIdentifiers.VariableSet
                    Return "Set a script variable."
                Case PackedScript.FunctionIdentifiers.ScriptSleep
                    Return "Pause the script and wait for a couple of seconds"
                Case PackedScript.FunctionIdentifiers.RegistrySetValue
                    Return "Write a registry value."
                Case PackedScript.FunctionIdentifiers.FileDownloadUrlSite
                    Return "Download file from an external site and save it to a local file."
                Case PackedScript.FunctionIdentifiers.ScriptLogMessage
                    Return "Writes an informational entry to the script log."
                Case PackedScript.FunctionIdentifiers.VariableCheck
                    Return "Compares a variable to the specified data and skips if the result is TRUE."
                Case PackedScript.FunctionIdentifiers.FileWriteText
                    Return "Save text to a file on the target computer."
                Case PackedScript.FunctionIdentifiers.ScriptMath
                    Return "Performs basic Math on the values and stores the result in %mathresult% and the named variable."
                Case PackedScript.FunctionIdentifiers.ScriptRegex
                    Return "Performs regular expression parsing for the given value and stores the result in %regexresult% and the named variable."
                Case PackedScript.FunctionIdentifiers.IfFileCheck
                    Return "Check if the file exists or does not exist."
                Case PackedScript.FunctionIdentifiers.ScriptGoto
                    Return "Skips steps either forward or backward."
                Case PackedScript.FunctionIdentifiers.ScriptNote
                    Return "Adds a remark to the script and will not be executed."
                Case PackedScript.FunctionIdentifiers.ScriptStringFunctions
                    Return "Manipulates string and stores result in %stringresult%"
                Case PackedScript.FunctionIdentifiers.MatchGoto
                    Return "Go to different labels depending on the given value."
                Case PackedScript.FunctionIdentifiers.ScriptExitWithError
                    Return "Exits the script and sets the failure status in the logs. All normal script exits and ends exit with success status."
                Case PackedScript.FunctionIdentifiers.GenerateRandomPassword
                    Return "Generates a random password based on the given parameters. Sets %randompassword% variable."
                Case PackedScript.FunctionIdentifiers.ExecuteScript
                    Return "Executes a script and stores the script in %invokedscript%, stores the script result in the named variable."
                Case PackedScript.FunctionIdentifiers.ScriptCall
                    Return "Jumps to label and returns."
                Case PackedScript.FunctionIdentifiers.ScriptReturn
                    Return "Returns to the last script function call function executed."
                Case Else
                    Return String.Format("Invalid Function Code to describe: {0}", functionCode)
            End Select


        End Function

        ''' <summary>
        ''' Builds a one-line summary from FunctionId and the parameters, and which parameters
        ''' appear depends on the step. Any exception becomes an 'Erroneous Step Code' text, so this
        ''' never throws on bad parameters.
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                Select Case FunctionId
                    Case PackedScript.FunctionIdentifiers.InitialIfTrue
                        Return String.Format( _
                            "If True")

                    Case PackedScript.FunctionIdentifiers.ProcessKill
                        Return String.Format( _
                            "Terminate Process {0}", ParamOne)

                    Case PackedScript.FunctionIdentifiers.FileDelete
                        Return String.Format( _
                            "Delete file {0}", ParamOne)

                    Case PackedScript.FunctionIdentifiers.Shell
                        Return String.Format( _
                            "Command Line Execute: {0}", ParamOne)

                    Case PackedScript.FunctionIdentifiers.VariableSet
                        Return String.Format( _
                            "Get Value and store in @{0}@", ParamThree)
                    Case PackedScript.FunctionIdentifiers.RegistrySetValue
                        Return String.Format( _
                            "Set Registry {0} to {1}", ParamOne, ParamTwo)
                    Case PackedScript.FunctionIdentifiers.FileDownloadUrlSite
                        Return String.Format( _
                            "Download from {0} and store as {1}", ParamOne, ParamTwo)
                    Case PackedScript.FunctionIdentifiers.ScriptLogMessage
                        Return String.Format( _
                            "Add Log Message: {0}", ParamOne)
                    Case PackedScript.FunctionIdentifiers.FileWriteText
                        Return String.Format( _
                            "Write {1} to file {0}", ParamOne, ParamTwo)
                    Case PackedScript.FunctionIdentifiers.VariableCheck
                        ' Shows ParamOne, ParamThree and ParamFour; ParamTwo is not part of the
                        ' summary.
                        Return String.Format( _
                            "Compare {0} against {1} and jump to  {2} if true", ParamOne, ParamThree, ParamFour)
                    Case PackedScript.FunctionIdentifiers.IfFileCheck
                        Return String.Format( _
                            "Check for existence of file {0}", ParamOne)
                    Case PackedScript.FunctionIdentifiers.ScriptGoto
                        Return String.Format( _
                            "Jump to script note label [{0}]", ParamOne)
                    Case PackedScript.FunctionIdentifiers.ScriptNote
                        Return String.Format( _
                            "Script Note: {0}", ParamOne)
                    Case PackedScript.FunctionIdentifiers.ScriptStringFunctions
                        ' ParamOne holds the string operation as a number from 0 to 22.
                        ' Non-numeric text throws inside CInt and ends in the catch below, giving
                        ' 'Erroneous Step Code: 171' followed by the exception message.
                        Select Case CInt(ParamOne)
                            Case 0
                                Return "Left " & ParamTwo
                            Case 1
                                Return "Right " & ParamTwo
                            Case 2
                                Return "Mid " & ParamTwo
                            Case 3
                                Return ParamTwo & " To Upper Case"
                            Case 4
                                Return ParamTwo & " To Lower Case"
                            Case 5
                                Return "Reverse " & ParamTwo
                            Case 6
                                Return "Trim " & ParamTwo
                            Case 7
                                Return "First Index in " & ParamTwo

                            Case 8
                                Return "Last Index in " & ParamTwo

                            Case 9
                                Return "Replace " & ParamTwo

                            Case 10
                                Return "Insert Into " & ParamTwo

                            Case 11
                                Return "URL Encode " & ParamTwo

                            Case 12
                                Return "URL Decode " & ParamTwo

                            Case 13
                                Return "HTML Encode " & ParamTwo

                            Case 14
                                Return "HTML Decode " & ParamTwo

                            Case 15
                                Return "MySQL Encode " & ParamTwo

                            Case 16
                                Return "Encrypt " & ParamTwo

                            Case 17
                                Return "Encrypt " & ParamTwo

                            Case 18
                                Return "Pipe Encode " & ParamTwo

                            Case 19
                                Return "Pipe Decode " & ParamTwo

                            Case 20
                                Return "Encrypt V2 " & ParamTwo

                            Case 21
                                Return "Encrypt V2 " & ParamTwo

                            Case 22
                                Return "Find by Delimeter " & ParamTwo
                            Case Else
                                Return "Invalid step"
                        End Select
                    Case PackedScript.FunctionIdentifiers.MatchGoto
                        Return String.Format( _
                            "Math On {0}", ParamOne)
                    ' Steps without a summary return an empty string rather than a placeholder.
                    Case PackedScript.FunctionIdentifiers.ScriptExitWithError
                        Return ""
                    Case PackedScript.FunctionIdentifiers.GenerateRandomPassword
                        Return String.Format( _
                            "Create random password between {0} and {1} characters", ParamOne, ParamTwo)
                    Case PackedScript.FunctionIdentifiers.ExecuteScript
                        Return String.Format( _
                            "Create Local file {0} and execute", ParamThree)
                    Case PackedScript.FunctionIdentifiers.ScriptCall
                        Return String.Format( _
                            "Briefly jump to label {0} ", ParamOne)
                    Case PackedScript.FunctionIdentifiers.ScriptReturn
                        Return ""

                    Case Else
                        Return String.Format( _
                           "Invalid Step Code: {0}", FunctionId)
                End Select
            Catch ex As Exception
                Return String.Format( _
                           "Erroneous Step Code: {0} {1}", FunctionId, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Built once, on the first call to IsFunctionInitialCheck, and then shared by all callers.
        ''' </summary>
        Private shared _knownInitialCheckIdentifiers As List(Of FunctionIdentifiers) =  Nothing

        ''' <summary>
        ''' True only for InitialIfTrue, InitialVariableCheck and InitialFileCheck. Other Initial
        ''' identifiers, such as InitialProcessExists, return False.
        ''' </summary>
        Public Shared Function IsFunctionInitialCheck(testFunctionId As FunctionIdentifiers) As Boolean
            If _knownInitialCheckIdentifiers Is Nothing Then
                _knownInitialCheckIdentifiers = New List(Of FunctionIdentifiers)
                _knownInitialCheckIdentifiers.Add(FunctionIdentifiers.InitialIfTrue)
                _knownInitialCheckIdentifiers.Add(FunctionIdentifiers.InitialVariableCheck)
                _knownInitialCheckIdentifiers.Add(FunctionIdentifiers.InitialFileCheck)
            End If

            Return _knownInitialCheckIdentifiers.Contains(testFunctionId)
        End Function


#Region "IClonable"
        ''' <summary>
        ''' Copies all eleven fields into a new ScriptStep. Strings are immutable, so sharing their
        ''' references still gives an independent copy.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Dim retVal As New ScriptStep
            retVal.FunctionId = Me.FunctionId
            retVal.ParamOne = Me.ParamOne
            retVal.ParamTwo = Me.ParamTwo
            retVal.ParamThree = Me.ParamThree
            retVal.ParamFour = Me.ParamFour
            retVal.ParamFive = Me.ParamFive
            retVal.ContinueOnFailure = Me.ContinueOnFailure
            retVal.OsLimit = Me.OsLimit
            retVal.IndentationCount = Me.IndentationCount
            retVal.SortOrder = Me.SortOrder
            retVal.FunctionType = Me.FunctionType
            Return retVal
        End Function
#End Region
    End Class

    ''' <summary> Dictionary used to look up comparer names given an integer value </summary>
    Public Shared ComparerLookupDictionary As New Dictionary(Of Integer, Utilities.EvvaLinComparer.Comparers) From {
                                                                                                                        {0, Utilities.EvvaLinComparer.Comparers.Exists},
                                                                                                                        {1, Utilities.EvvaLinComparer.Comparers.Missing},
                                                                                                                        {2, Utilities.EvvaLinComparer.Comparers.Equals},
                                                                                                                        {3, Utilities.EvvaLinComparer.Comparers.NotEquals},
                                                                                                                        {4, Utilities.EvvaLinComparer.Comparers.LessThan},
                                                                                                                        {5, Utilities.EvvaLinComparer.Comparers.LessThanOrEqual},
                                                                                                                        {6, Utilities.EvvaLinComparer.Comparers.GreaterThan},
                                                                                                                        {7, Utilities.EvvaLinComparer.Comparers.GreaterThanOrEqual},
                                                                                                                        {8, Utilities.EvvaLinComparer.Comparers.Contains},
                                                                                                                        {9, Utilities.EvvaLinComparer.Comparers.NotContains},
                                                                                                                        {10, Utilities.EvvaLinComparer.Comparers.InSet},
                                                                                                                        {11, Utilities.EvvaLinComparer.Comparers.NotInSet}
                                                                                                                    }


End Class
End Namespace
