' Collects shared constants, helper functions and enumerations in one module, so its members can
' be used without naming the module. CheckBit tests one bit of an integer mask, and
' GetDescriptionList reads DescriptionAttribute text from an enum's fields through reflection,
' yielding entries only for members that carry that attribute. TimeZones maps a numeric hour
' offset to a fixed zone-name string. Most enums rely on implicit numbering, so their values
' depend on declaration order, and inserting or moving a member renumbers every member after it.
Imports System.ComponentModel
Imports System.Reflection

Namespace Constants

    Public Module modEnums

#Region "Properties"

        ''' <summary>
        ''' Custom DateTime format: HH gives a 24-hour clock and the fields run from largest to
        ''' smallest unit, so the strings sort as text in time order; a time of 2:05:09 PM renders
        ''' its time part as 14:05:09.
        ''' </summary>
        Public Const MySQLDateFormat = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>
        ''' ReadOnly only stops the field from being reassigned; the List still accepts Add, Remove
        ''' and Clear, and any change is seen by every caller. Values step by 0.25 from 1 to 3, then
        ''' by 1 from 4 to 23, 29 entries in all, so code indexing into the list depends on this
        ''' order.
        ''' </summary>
        Public ReadOnly DurationOptions As New List(Of Double)(New Double() {1, 1.25, 1.5, 1.75, 2, 2.25, 2.5, 2.75, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23})

#End Region

#Region "Functions"

        ''' <summary>
        ''' Returns whether bit number position (0 is the lowest) is set in options. Example:
        ''' position 2 with options 6 (binary 110) builds mask 4, and 6 And 4 = 4, so True; position
        ''' 0 with the same options builds mask 1, and 6 And 1 = 0, so False.
        ''' </summary>
        Public Function CheckBit(ByVal position As Integer, ByVal options As Integer) As Boolean
            Dim result As Boolean

            ' VB masks an Integer shift count to its low five bits, so position 32 tests bit 0
            ' again, position 31 tests the sign bit, and -1 becomes 31.
            Dim v As Integer = 1 << position
            If (options And v) <> 0 Then
                result = True
            Else
                result = False
            End If

            Return result
        End Function

        ''' <summary>
        ''' Return the descriptions of the items in the passed enum
        ''' </summary>
        ''' <param name="type">The variable type of the enum to be passed in</param>
        ''' <returns>List(of String) of the Description values from the enum items</returns>
        ''' <remarks>Use TypeOf() Enum.</remarks>
        Public Function GetDescriptionList(ByVal type As System.Type) As List(Of String)
            ' Assigning to the function name sets the implicit return value, so the list built
            ' below is what the caller receives when the loop ends; there is no Return statement.
            GetDescriptionList = New List(Of String)
            ' Enum.GetNames throws ArgumentException when type is not an enum, and it orders names
            ' by each member's value taken as unsigned rather than by declaration order; in
            ' Actions, Invalid = -1 therefore comes last.
            Dim names() As String = System.Enum.GetNames(type)

            For Each name As String In names
                'Retrieve attributes 
                Dim attributes As Object() = type.GetField(name).GetCustomAttributes(GetType(DescriptionAttribute), True)

                ' Members without a DescriptionAttribute add nothing, so list positions do not
                ' match enum values: InstallPolicyOptions has eight members but yields three
                ' strings. Duplicate descriptions are kept, so Actions yields "Ping Check" twice.
                ' The typed loop variable casts each returned Object, which holds because
                ' GetCustomAttributes was filtered to DescriptionAttribute.
                For Each attr As DescriptionAttribute In attributes
                    GetDescriptionList.Add(attr.Description)
                Next
            Next
        End Function

#End Region

#Region "Classes"

        Public Class TimeZones

            ''' <summary>
            ''' Select Case compares the Double for exact equality, so only the listed whole and
            ''' fractional offsets match: 5.5 returns "India_Standard_Time", while 5.25, 4.5 or 13
            ''' return "ERR"; no input throws. The returned names do not share one format: most use
            ''' underscores, but -3.5 and -3 use spaces and -2 uses a hyphen, so each must be
            ''' matched as an exact literal.
            ''' </summary>
            Public Shared Function GetTimezoneName(ByVal TZ As Double) As String
                Select Case TZ
                    Case -12
                        'US Minor Outlying Islands              Dateline Standard Time
                        Return "Dateline Standard Time"
                    Case -11
                        'American Samoa                         Samoa Standard Time
                        Return "Samoa Standard Time"
                    Case -10
                        'United States Pacific/Hawaii           Hawaiian Standard Time
                        Return "Hawaiian Standard Time"
                    Case -9
                        'United States Pacific/Alaska           Alaskan Standard Time
                        Return "Alaskan Standard Time"
                    Case -8
                        'Canada Pacific/Vancouver       
                        'United States Pacific/Pacific          Pacific_Standard_Time
                        Return "Pacific_Standard_Time"
                    Case -7
                        'Canada Mountain/Edmonton       
                        'United States Mountain/Mountain        Mountain_Standard_Time
                        Return "Mountain_Standard_Time"
                    Case -6
                        'Canada Central/Regina                                         Canada_Central_Standard_Time
                        'United States Central/Central                                 Central_Standard_Time
                        'Mexico Central/Mexico_City                                    Mexico_Standard_Time
                        Return "Central_Standard_Time"
                    Case -5
                        'Canada Eastern/Eastern                             Eastern_Standard_Time
                        'Mexico Eastern/Cancun                              Mexico_Standard_Time_2
                        'United States Eastern/Indiana                      US_Eastern_Standard_Time
                        Return "Eastern_Standard_Time"
                    Case -4
                        'Canada Atlantic/Atlantic          Atlantic_Standard_Time
                        Return "Atlantic_Standard_Time"
                    Case -3.5
                        'Canada Newfoundland/Newfoundland                              Newfoundland_and_Labrador_Standard_Time
                        Return "Newfoundland and Labrador Standard Time"
                    Case -3
                        'Argentina                                                      SA_Eastern_Standard_Time
                        'Brazil Brasilia                                                E__South_America_Standard_Time
                        'Greenland Danmarkshavn                                         Greenland_Standard_Time
                        Return "East South America Standard Time"
                    Case -2
                        'Mid Atlantic
                        Return "Mid-Atlantic_Standard_Time"

                    Case -1
                        'Portugal Atlantic/Azores           Azores_Standard_Time
                        Return "Azores_Standard_Time"
                    Case 0
                        'United Kingdom Europe/London       GMT_Standard_Time
                        Return "GMT_Standard_Time"
                    Case 1
                        'Germany Europe/Berlin      Central_Europe_Standard_Time
                        'Italy Europe/Rome          W__Europe_Standard_Time
                        Return "Central_European_Time"
                    Case 2
                        'South Africa                                                  South_Africa_Standard_Time
                        'Egypt                                                         E__Europe_Standard_Time
                        'Finland                                                       FLE_Standard_Time
                        Return "Eastern_European_Time"
                    Case 3
                        'Russia Europe/Moscow          Russian_Standard_Time
                        Return "Russian_Standard_Time"
                    Case 3.5
                        'Iran Asia/Tehran          Iran_Standard_Time
                        Return "Iran_Standard_Time"
                    Case 4
                        'United Arab Emirates                              Arabian_Standard_Time
                        'Armenia Asia/Yerevan                              Caucasus_Standard_Time
                        'Oman                                              Arab_Standard_Time
                        'Azerbaijan                                        Azerbaijan_Standard_Time
                        Return "Arabian_Standard_Time"
                    Case 5
                        'Pakistan Asia/Karachi Pakistan_Standard_Time
                        'Uzbekistan Asia/Tashkent Ekaterinburg_Standard_Time
                        Return "West_Asia_Standard_Time"
                    Case 5.5
                        'India Asia/Kolkata India_Standard_Time
                        Return "India_Standard_Time"
                    Case 5.75
                        'Nepal Asia/Katmandu Nepal_Standard_Time
                        Return "Nepal_Standard_Time"
                    Case 6
                        'Bangladesh Asia/Dhaka                      Central_Asia_Standard_Time
                        'Kazakhstan                                 Central_Asia_Standard_Time
                        Return "Central_Asia_Standard_Time"
                    Case 6.5
                        'Myanmar Asia/Rangoon Myanmar_Standard_Time
                        Return "Myanmar_Standard_Time"
                    Case 7
                        'Thailand Asia/Bangkok North_Asia_Standard_Time
                        'Indoneasia Asia/Jakarta SE_Asia_Standard_Time
                        Return "North_Asia_Standard_Time"
                    Case 8
                        'Australia Asia/Perth Singapore_Standard_Time
                        Return "China_Standard_Time"
                    Case 9
                        'Japan Asia/Tokyo Tokyo_Standard_Time
                        'Korea Asia/Seoul Korea_Standard_Time
                        Return "Korea_Standard_Time"
                    Case 9.5
                        Return "Central_Australia_Standard_Time"
                    Case 10
                        'Australia Australia/Melbourne
                        Return "Australian_Eastern_Standard_Time"
                    Case 11
                        'New Caledonia Pacific/Noumea
                        Return "Central_Pacific_Standard_Time"
                    Case 12
                        'Fiji Pacific/Fiji
                        Return "New_Zealand_Standard_Time"
                    ' Every offset not listed above reaches this branch, including anything above
                    ' 12 or below -12.
                    Case Else
                        Return "ERR"
                End Select
            End Function


        End Class

#End Region

#Region "Enums"

        ''' <summary>
        ''' Invalid = -1 leaves DatabaseCheck at 0, and the rest count upward from there, ending
        ''' with PowerShell at 14. Descriptions are not unique: Ping and NetworkPing share "Ping
        ''' Check", as do the TCP, UDP and SNMP pairs, so a description cannot be mapped back to a
        ''' single member.
        ''' </summary>
        Public Enum Actions
            <Description("Invalid")> Invalid = -1
            <Description("Database Check")> DatabaseCheck
            <Description("Ping Check")> Ping
            <Description("TCP Network Check")> TCP
            <Description("UDP Network Check")> UDP
            <Description("SNMP OID Check")> SNMP
            <Description("Performance Counter Check")> Perf
            <Description("Service Check")> System
            <Description("Bandwidth Monitor Check")> BandwidthMonitor
            <Description("Sensor Check")> SensorCheck
            <Description("Ping Check")> NetworkPing
            <Description("TCP Network Check")> NetworkTcp
            <Description("UDP Network Check")> NetworkUdp
            <Description("Web-Based Enterprise Management Check")> NetworkWbem
            <Description("SNMP OID Check")> NetworkSnmp
            ''' <summary>
            ''' ActionType PowerShell is a CL only ActionType, not to be confused with ActionPowerShell
            ''' </summary>  
            <Description("PowerShell Check")> PowerShell
        End Enum

        ''' <summary>
        ''' Continuous is 0, so from Once onward each value equals its ordinal word: Once = 1, Third
        ''' = 3, Tenth = 10.
        ''' </summary>
        Public Enum AlertStyles
            Continuous = 0
            Once
            Second
            Third
            Fourth
            Fifth
            Sixth
            Seventh
            Eighth
            Ninth
            Tenth
        End Enum

        ''' <summary>
        ''' Numbering starts at 1, so no member has value 0, and a default Comparors variable
        ''' matches none of them; Missing ends the list at 14.
        ''' </summary>
        Public Enum Comparors
            Equals = 1
            NotEquals
            GreaterThan
            LessThan
            Contains
            AnyThing
            InSet
            Between
            NotContains
            RegexLike
            NotRegexLike
            LessThanOrEqual
            GreaterThanOrEqual
            Missing
        End Enum

        ''' <summary>
        ''' Values follow declaration order, from Windows10 = 0 to BASIC = 12, so inserting a member
        ''' shifts every later value.
        ''' </summary>
        Public Enum Compatiblity
            Windows10 = 0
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
        End Enum

        Public Enum CustomScheduleActions
            Dates = 0
            Days = 1
            DaysAfter = 2
        End Enum

        ''' <summary>
        ''' Values run 0 to 7 in declaration order; used as a CheckBit position, Wake tests mask 1
        ''' and AllowWSUS tests mask 128. Only the first three members carry a Description, so
        ''' GetDescriptionList returns three strings for this enum.
        ''' </summary>
        Public Enum InstallPolicyOptions
            <Description("Wake system using WOL or vPro")> Wake = 0
            <Description("Create Windows Restore Point")> CreateWindowsRestorePoint
            <Description("Daytime patching enabled")> EnableDaytimePatching
            DoNotPatchPresentation
            DoNotPatchUptime
            ScriptFail
            InstallBaseline
            AllowWSUS
        End Enum

        ''' <summary>
        ''' Values are port numbers, not ordinals, so they are sparse; any integer converts to this
        ''' type, but only listed ports have a name: 8080 shows as HTTPP, while 8081 shows as
        ''' "8081".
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
        ''' Every value is explicit, so members can be reordered or inserted without renumbering the
        ''' others, unlike the implicitly numbered enums in this module.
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

        ''' <summary>
        ''' Implicit numbering runs from 128 to 139. SendPatchReboot resets to 143 to skip 140 to
        ''' 142, which keeps RunAppCareUpdate at 144 and StartAppCareDaytimePatching at 145, as in
        ''' QualaVexCommandIDs.
        ''' </summary>
        Public Enum LTServiceCommands
            UpdateSchedule = 128
            SendInventory
            SendDrives
            SendProcesses
            SendSpyware
            SendApps
            SendEvents
            SendPrinters
            SendStatus
            SendScreen
            SendServices
            AnalyzeNetwork
            SendPatchReboot = 143
            RunAppCareUpdate
            StartAppCareDaytimePatching
        End Enum

        ''' <summary>
        ''' Implicit values follow declaration order, from orcNotStarted = 0 to orcAborted = 5, so a
        ''' raw numeric result code maps to the right member only while this order is kept.
        ''' </summary>
        Public Enum MicrosoftOperationResultCode
            <Description("Not Started")> orcNotStarted
            <Description("In Progress")> orcInProgress
            <Description("Succeeded")> orcSucceeded
            <Description("Succeeded With Errors")> orcSucceededWithErrors
            <Description("Failed")> orcFailed
            <Description("Aborted")> orcAborted
        End Enum


        ''' <summary>
        ''' Sunday = 0 through Saturday = 6 matches System.DayOfWeek numbering, so a DayOfWeek value
        ''' converts directly; DayOptions below is one higher, so Wednesday is 3 here and 4 there.
        ''' </summary>
        Public Enum PatchDays
            <Description("Sunday")> Sunday
            <Description("Monday")> Monday
            <Description("Tuesday")> Tuesday
            <Description("Wednesday")> Wednesday
            <Description("Thursday")> Thursday
            <Description("Friday")> Friday
            <Description("Saturday")> Saturday
        End Enum

        ''' <summary>
        ''' Last takes value 4, directly after Fourth; there is no Fifth member.
        ''' </summary>
        Public Enum PatchOccurrence
            <Description("First")> First
            <Description("Second")> Second
            <Description("Third")> Third
            <Description("Fourth")> Fourth
            <Description("Last")> Last
        End Enum

        Public Enum PatchServiceBranches
            <Description("Do Nothing")> DoNothing = 0
            <Description("Semi-Annual Channel (Targeted)")> SemiAnnualChannelTargeted = 1
            <Description("Semi-Annual Channel")> SemiAnnualChannel = 2
        End Enum

        Public Enum QuestionType
            Textbox = 0
            RadioButton = 1
            CheckBox = 2
            DropDownList = 3
            DateAndTime = 4
        End Enum

        Public Enum RebootActions
            Supress = 0
            AfterPatch = 1
            Scheduled = 2
            DisableRebootWindow = 3
        End Enum

        ''' <summary>
        ''' Values 0 to 4 follow declaration order; only the first two members carry a Description,
        ''' so GetDescriptionList returns two strings.
        ''' </summary>
        Public Enum RebootPolicyOptions
            <Description("Reboot system prior to first patch install")> RebootPrior = 0
            <Description("Set maintenance window for instance of reboot")> SetMaintenance
            IgnoreAlerts
            IgnoreScripts
            ScriptFail
        End Enum

        Public Enum RebootModes
            <Description("Not set")> NotSet = 0
            <Description("Now")> Now
            <Description("Ask")> Ask
            <Description("Ask then Allow")> AskThenAllow
            <Description("Ask then Deny")> AskThenDeny
        End Enum

        Public Enum RegistryTypes
            rNone = 0
            rString = 1
            rBinary = 2
            rDWord = 3
            rMulti = 4
            rQWord = 5
        End Enum

        ''' <summary>
        ''' All values are negative, from -1 to -7, so they never coincide with the positive ids in
        ''' AgentCommandIDs, QualaVexCommandIDs or LTServiceCommands.
        ''' </summary>
        Public Enum RemoteTrayToRemoteAgentCommands
            KillVNC = -1
            ChatReply = -2
            RunProgram = -3
            RunScript = -4
            GetTicketStatus = -5
            SendMessageResponse = -6
            DeleteFile = -7
        End Enum

        ''' <summary>
        ''' Members are not declared in value order: ShutDown = 1 and Reboot = 2 come after PowerOff
        ''' = 8. The positive values are single bits (1, 2, 8, 16, 32), but the enum has no Flags
        ''' attribute, so Reboot Or PatchReboot = 18 has no name and ToString returns "18".
        ''' </summary>
        Public Enum RestartOptions
            LogOff = 0
            PowerOff = 8
            Reboot = 2
            ShutDown = 1
            Suspend = -1
            Hibernate = -2
            PatchReboot = 16
            PrePatchReboot = 32
        End Enum

        ''' <summary>
        ''' Values are explicit and contiguous from 0 to 14, so the declaration order and the value
        ''' order are the same.
        ''' </summary>
        Public Enum ScheduleItems
            csSchedule = 0
            csSystem = 1
            csDrives = 2
            csProcess = 3
            csSpyware = 4
            csSoftware = 5
            csEvent = 6
            csPrinters = 7
            csPropagate = 8
            csNetAnalysis = 9
            csHotFixScan = 10
            csServices = 11
            csNetwork = 12
            csSysInfo = 13
            csProbeScan = 14
        End Enum

        Public Enum ScheduleWindowResult
            BeforeWindow = 0
            InWindow = 1
            AfterWindow = 2
        End Enum

        Public Enum ScriptParameterTypes
            UnknownType = 0
        End Enum

        ''' <summary>
        ''' Implicit numbering gives 22 members, from ifInOctets = 0 to ifHCOutBroadcastPkts = 21;
        ''' each value is the member's position in this list, so inserting a member shifts every
        ''' later one.
        ''' </summary>
        Public Enum SnmpInterfaceData
            ifInOctets = 0
            ifInUcastPkts
            ifInNucastPkts
            ifInDiscards
            ifInErrors
            ifOutOctets
            ifOutUcastPkts
            ifOutNUCastPkts
            ifOutDiscards
            ifOutErrors
            ifInMulticastPkts
            ifInBroadcastPkts
            ifOutMulticastPkts
            ifOutBroadcastPkts
            ifHCInOctets
            ifHCInUcastPkts
            ifHCInMulticastPkts
            ifHCInBroadcastPkts
            ifHCOutOctets
            ifHCOutUcastPkts
            ifHCOutMulticastPkts
            ifHCOutBroadcastPkts
        End Enum


        ''' <summary>
        ''' Shares names, descriptions and values 0 to 4 with InstallPolicyOptions, then diverges:
        ''' value 5 is DoNotDeployNewSoftware here but ScriptFail there, so a stored value must be
        ''' read with the enum it came from.
        ''' </summary>
        Public Enum SoftwarePolicyOptions
            <Description("Wake system using WOL or vPro")> Wake = 0
            <Description("Create Windows Restore Point")> CreateWindowsRestorePoint
            <Description("Daytime patching enabled")> EnableDaytimePatching
            DoNotPatchPresentation
            DoNotPatchUptime
            DoNotDeployNewSoftware
            CVSS
            ManualPolicy
        End Enum

        Public Enum SuppressedRebootOptions
            WakeToReboot
            NoUserReboot
            DoNotRebootPresentation
        End Enum

        Public Enum ThirdPartyAction
            <Description("Update Only")> UpdateOnly
            <Description("Update/Install")> UpdateInstall
        End Enum

        Public Enum TrayMenuActionType
            Unknow = 0
            URL = 1
            SVCEXE = 2
            EXE = 3
            SCRIPT = 4
            MESSAGE = 5
            MENU = 6
        End Enum

        Public Enum WindowsUpdateAgentModes
            <Description("Do Nothing")> DoNothing
            <Description("Enable Windows Update Defaults")> EnableWindowsUpdateDefaults
            ''' <summary>
            ''' Keeping this member holds value 2, so the later members stay at 3 to 6. It has no
            ''' Description, so GetDescriptionList returns six strings, and index 2 of that list is
            ''' "Disable Windows Update", while enum value 2 is DownloadOnly.
            ''' </summary>
            <Obsolete("Deprecated")> DownloadOnly
            <Description("Disable Windows Update")> DisableWindowsUpdate
            <Description("Disable Windows Update - UI Disabled")> DisableWindowsUpdateUIDisabled
            <Description("Managed Mode")> ManagedMode
            <Description("Managed Mode - UI Disabled")> ManagedModeUIDisabled
        End Enum

        ''' <summary>
        ''' With Flags, Alerts Or Scripts = 3 and ToString returns "Alerts, Scripts"; there is no
        ''' zero member, so 0 renders as "0".
        ''' </summary>
        <Flags()>
        Public Enum ComputerMaintenanceDisabledType
            Alerts = 1
            Scripts = 2
        End Enum

        ''' <summary>
        ''' Values are negated powers of two, but they do not combine: in two's complement,
        ''' GroupBased Or LocationBased = -2 Or -4 = -2, which is GroupBased again.
        ''' </summary>
        Public Enum ComputerMaintenanceUser
            Overlap = -1
            GroupBased = -2
            LocationBased = -4
            PatchManager = -8
            Script = -16
        End Enum

        ''' <summary>
        ''' None = 0 pushes Sunday to 1 and Saturday to 7, one above System.DayOfWeek and PatchDays;
        ''' Custom = 8 follows the seven days.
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
        '''     All Command ids below are Server->PC. The only exception is cmdReport which is a
        '''     Notification Monitoring alert from the Agent without command id
        ''' </summary>
        Public Enum AgentCommandIDs
            ''' <summary>
            ''' Numbering is explicit and has gaps: 29, 33, 34 and 36 have no member, so
            ''' Enum.IsDefined returns False for them and ToString gives the bare number.
            ''' </summary>
            cmdStatus = 1
            cmdFinishCommand = 2
            cmdInventory = 3
            cmdGetSchedule = 4
            cmdAlert = 5
            cmdGetConfig = 6
            cmdSmart = 7
            cmdConfig = 8
            cmdSaveLogs = 9
            cmdReport = 10 'Notification Monitoring (Not a server initiated command).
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
            cmdSendPatchInfo = 37
            cmdCheckPendingScript = 38
            cmdFinishPatchJob = 39
            cmdSetMaintenanceMode = 40
            cmdGetMonitorVersionStateHash = 41
            cmdGetMonitorDifferences = 42
            cmdPatchJobInfo = 43
            cmdMetricEngineRequest = 44
            cmdGetExtraData = 45
        End Enum

#End Region

    End Module

End Namespace
