Option Explicit On

Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.Diagnostics.Eventing.Reader
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports QUALAVEX.Data
Imports QUALAVEX.Data.GenericTask
Imports QUALAVEX.LTShared
Imports QUALAVEX.qualavex.Classes
Imports QUALAVEX.Patching

Namespace QUALAVEX
Module modEventLogs
    ''' <summary>
    ''' Missed-only scans compare against this time: entries timed at or before it, and at or after
    ''' the stored LastEventLogWatcher time, form the gap the live path did not cover.
    ''' </summary>
    Public EventWatcherStart As DateTime
    ''' <summary>
    ''' Time the full registry buffer last lowered the send level; ProcessIncomingEvent lowers it
    ''' again only when more than 15 minutes have passed since then.
    ''' </summary>
    Public EventLoweringTime As DateTime
    
    ''' <summary>
    ''' Number of live events being processed at this moment, shared by EventLogWatcherHandler and
    ''' CrimsonEventProcessor; once it exceeds cMaxEventProcess, newly arriving events are dropped
    ''' rather than queued.
    ''' </summary>
    Private CurrentEventProcess As Integer

    ''' <summary>
    ''' Upper bound for CurrentEventProcess: when 2 events are already in flight, a third one that
    ''' arrives is discarded.
    ''' </summary>
    Private Const cMaxEventProcess As Integer = 2

    ''' <summary>
    ''' Values 1 to 4 carry the same numbers as the send levels that DoWeSendResults and the scans
    ''' test in Settings.SystemSettings(56). The throttle in ProcessIncomingEvent can lower that
    ''' level to 0, and at 0 DoWeSendResults passes nothing.
    ''' </summary>
    Public Enum SendResultConfigurations
        Unknown
        SendErrors
        SendErrorsAndWarnings
        SendAllButSecurity
        SendAll
    End Enum

    ''' <summary>
    ''' Build number from which SendEventLogs runs PowerShell's Get-WindowsUpdateLog to write
    ''' WindowsUpdate.log under %WINDIR%. The build is taken as the third dotted field of the OS
    ''' version string.
    ''' </summary>
    Const ETLUpdateBuildNumber As Integer = 16299
    ''' <summary>
    ''' Inventory repository whose EventsRepository holds the history of Windows Update ETL files;
    ''' SendEventLogs reads that history, prunes it and adds to it.
    ''' </summary>
    Friend InvRepo As Repositories.InventoryRepo.Interfaces.IInventoryRepository

    ''' <summary>
    ''' The legacy monitor table the classic matcher reads: an event id maps to the name of its one
    ''' monitor, or to Nothing when several share it; key 0 counts the id-0 monitors.
    ''' </summary>
    Public EventIDs As New Hashtable
    ''' <summary>
    ''' Set, the event-log monitors go to the pilot engine over the event log subscription library
    ''' instead of the legacy table.
    ''' </summary>
    Public IsUsingPilotEventLogMonitorEngine As Boolean
    ''' <summary>
    ''' Created by StartEventLogging: either the pilot manager or the standard manager built over
    ''' EventIDs, depending on IsUsingPilotEventLogMonitorEngine. It receives the loaded monitor
    ''' definitions.
    ''' </summary>
    Public EventLogMonitorSubscriptionManager As IEventLogMonitorSubscriptionManager
    ''' <summary>
    ''' Serializes the registry buffer writes in ProcessIncomingEvent, which can run on several
    ''' event threads at once.
    ''' </summary>
    Private SyncLockEventLogObject As New Object
    ''' <summary>
    ''' Classic logs that StartEventLogging hooked, kept so that StopEventLogging can remove each
    ''' handler and dispose each log.
    ''' </summary>
    Private ClassicEventLogs As New List(Of EventLog)
    
    ''' <summary>
    ''' Entry point for classic EntryWritten events. The counter is raised before processing and
    ''' lowered after it, whether or not the event was handled, so it returns to its earlier value.
    ''' With two events already in flight the new one is skipped. Any exception from processing is
    ''' swallowed here and does not reach the thread that raised the event.
    ''' </summary>
    Public Sub EventLogWatcherHandler(ByVal Sender As Object,
                                      ByVal e As System.Diagnostics.EntryWrittenEventArgs)
        CurrentEventProcess += 1
        If CurrentEventProcess <= cMaxEventProcess Then
            Try
                If e.Entry IsNot Nothing Then EventLogWatcher(Sender, e)
            Catch ex As Exception
            End Try
        End If
        CurrentEventProcess -= 1
    End Sub

    ''' <summary>
    ''' Handles one live event from either capture path in two independent stages. First, when the
    ''' pilot engine is off, the legacy EventIDs table picks candidate monitors and the first full
    ''' match fires an alert. Then, whatever the match result, the event is written to the registry
    ''' buffer under EventLogs if its channel, entry type and age qualify. argEntryType uses
    ''' EventLogEntryType numbering: 1 error, 2 warning, 4 information, 8 success audit, 16 failure
    ''' audit.
    ''' </summary>
    Public Sub ProcessIncomingEvent(ByVal argEventId As Long,
                                    ByVal argEventLog As String,
                                    ByVal argEventInstanceId As Long,
                                    ByVal argTimeGenerated As Date,
                                    ByVal argSource As String,
                                    ByVal argMessage As String,
                                    ByVal argEntryType As Integer)

        Try
            Dim FoundMonitor As Boolean = False
            Dim ED As NetMonitor.EventDef = Nothing

            Dim EventId As Long = argEventId

            'needed because all Info/Error/Warn messages will be logged for syslog collection

            If argEventLog = "RMM System" Then
                ' Events from the agent's own RMM System log are neither matched nor buffered.
                Exit Sub
            End If
            ' Special characters are removed once here, so the monitor regexes, the alert text and
            ' the buffered message all work on the same cleaned text.
            argMessage = StringUtilities.RemoveSpecialCharactersFromString(argMessage)

            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Incomming Event: " & argEventId & " " & argSource & " " & argEventLog)

            ' With the pilot engine on, this method skips the legacy table entirely and goes
            ' straight to the buffering stage.
            If Not IsUsingPilotEventLogMonitorEngine Then
                'Test against monitors
                If EventIDs IsNot Nothing AndAlso
                    Diagnostics2.Events IsNot Nothing Then
                    ' EventIDs is keyed by Integer, so the Long id is narrowed with CInt for each
                    ' lookup. An event with id 0, or with an id that has no entry in the table,
                    ' falls through to the key-0 wildcard branch below.
                    If EventId <> 0 AndAlso EventIDs.ContainsKey(CInt(EventId)) Then
                        'id found in at least one monitor
                        If EventIDs.Item(CInt(EventId)) Is Nothing Then
                            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Nothing EventID")
                            ' Several monitors share this id, so every definition is scanned,
                            ' including id-0 monitors because they accept any id. The loop stops
                            ' at the first definition whose type, log, source and pattern also
                            ' match, and ED is left pointing at it for the alert below.
                            For Each ED In Diagnostics2.Events.Values

                                LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Event Log Pattern " & EventId & " " & ED.EventType.ToString & " " & ED.LogFile.ToLower.Trim & " " & _
                                    ED.Source.ToLower.Trim & " " & ED.MsgPattern & " ")
                                'id matches specific monitor (the one that was found by the id above)
                                If ED.EventID = EventId OrElse ED.EventID = 0 Then
                                    LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Matched EventID1")
                                    If CheckIfEventLogMatchesMonitor(ED, argEntryType, argEventLog, argSource, argMessage) = True Then
                                        FoundMonitor = True
                                        Exit For
                                    End If
                                End If
                            Next
                        Else
                            ' Only one monitor is registered for this id, so its definition is
                            ' read straight from Diagnostics2.Events using the key stored in EventIDs.
                            ED = DirectCast(Diagnostics2.Events.Item(EventIDs.Item(CInt(EventId)).ToString), NetMonitor.EventDef)
                            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Event Log Pattern " & EventId & " " & ED.EventType.ToString & " " & ED.LogFile.ToLower.Trim & " " & _
                                ED.Source.ToLower.Trim & " " & ED.MsgPattern & " ")
                            'id matches specific monitor (the one that was found by the id above
                            If ED.EventID = EventId Then
                                LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Matched EventID")
                                ' In this branch only the one named monitor is tried; id-0
                                ' monitors are not consulted for the event.
                                FoundMonitor = CheckIfEventLogMatchesMonitor(ED, argEntryType, argEventLog, argSource, argMessage)
                            End If
                        End If

                    ElseIf EventIDs.ContainsKey(0) Then
                        'needed because event parameter of 0 is regular expression checked for every event...
                        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Matched EventID 0")

                        ' Reached for ids without a dedicated entry when at least one id-0 monitor
                        ' exists. Definitions with id 0 or with the event's own id are tried, and
                        ' the first full match wins.
                        For Each ED In Diagnostics2.Events.Values

                            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Event Log Pattern " & EventId & " " & ED.EventType.ToString & " " & ED.LogFile.ToLower.Trim & " " & _
                                ED.Source.ToLower.Trim & " " & ED.MsgPattern & " ")
                            'id matches specific monitor (the one that was found by the id above)
                            If ED.EventID = 0 OrElse ED.EventID = EventId Then
                                LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Matched EventID2")
                                If CheckIfEventLogMatchesMonitor(ED, argEntryType, argEventLog, argSource, argMessage) = True Then FoundMonitor = True : Exit For
                            End If
                        Next

                    End If

                    ' When nothing matched, ED still holds the last definition scanned, which is
                    ' why the alert is guarded by FoundMonitor and not by ED.
                    If FoundMonitor = True Then

                        LogError.LogEvent("FOUND EventID and Alert " & EventId & ": " & argTimeGenerated.ToString & "  " & argSource.Trim, True, False)
                        ' The EventDef is used through its MonitorDef view, which carries the
                        ' state and fail count that SendAlert works from.
                        Dim m As NetMonitor.MonitorDef = ED
                        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "Incoming event matched monitor " & m.Name)

                        ' The state is set to 1 with a zero fail count only around SendAlert and
                        ' is put back to 0 just below, so the monitor does not stay in that state
                        ' once the alert is out.
                        m.CurrentState = 1
                        m.FailCount = 0

                        ' The alert text is the id, the generation time, the trimmed source and
                        ' the cleaned message, joined as "id: time  source-message".
                        Dim alertText As String = EventId & ": " & argTimeGenerated.ToString & "  " & argSource.Trim & "-" & argMessage

                        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "   Sending in fail message:" & alertText)
                        AgentCommands.SendAlert(m, alertText, False)
                        m.CurrentState = 0
                    End If
                    ED = Nothing
                End If
            End If

            'if vista check if the channel is a vista standard channel
            If ModCompatiblity.CompatOS(modEnums.Compatiblity.Vista) AndAlso Not Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_eventlogautoerrorsalways") AndAlso Not VistaInventoryChannels.Contains(argEventLog.Trim) Then
                Exit Sub
            End If

            'inventory the event value
            If DoWeSendResults(CInt(Settings.SystemSettings(56)), argEntryType) = False Then
                Exit Sub
            End If

            'check if event fits inventory parameters
            Dim TimeDiff As Double = Now.Subtract(argTimeGenerated).TotalHours
            If TimeDiff > 0 And TimeDiff < 24 Then
                'add event to buffer
                Dim RegBuf As Microsoft.Win32.RegistryKey
                'Lets not use a defined key type this becomes subjective to any change in LTShared.
                RegBuf = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "EventLogs\")

                ' CreateSubKey opens the buffer key or creates it if absent. Each buffered event
                ' becomes one subkey under this key.
                If RegBuf IsNot Nothing Then

                    ' The buffer holds at most 300 events (subkeys). Once it is full, new events
                    ' are discarded and the send level may be lowered instead.
                    If RegBuf.SubKeyCount < 300 Then

                        'spawns an unknown number of threads, thus need to sync them
                        SyncLock SyncLockEventLogObject
                            ' Each subkey gets a fresh GUID name, so entries never overwrite each
                            ' other. Its single-letter values form one record: l is the log, m the
                            ' message, s the severity code, t the source, g the time and i the id.
                            Dim RSub As Microsoft.Win32.RegistryKey = RegBuf.CreateSubKey(Guid.NewGuid.ToString)
                            If RSub IsNot Nothing Then
                                Dim EventCheckLimit As Boolean = True

                                RSub.SetValue("l", argEventLog.Trim)
                                ' The message length caps are lifted when a NOEventLimit file
                                ' exists in BasePath or when the lt_noeventlimit property is
                                ' present.
                                If IO.File.Exists(ExpandEnvironment(BasePath & "\NOEventLimit")) OrElse Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_noeventlimit") Then EventCheckLimit = False

                                ' The severity codes written to s are "1" for error and failure
                                ' audit, "2" for information and success audit, and "3" for
                                ' warning. Any other type gets no m or s value.
                                Select Case argEntryType
                                    Case 1, 16
                                        RSub.SetValue("m", argMessage)
                                        RSub.SetValue("s", "1")

                                    Case 4, 8
                                        ' Information and success-audit messages longer than 100
                                        ' characters are cut to 100, unless the id is one of
                                        ' SecEventMatch's ids or the limits are off. For a
                                        ' 250-character message, Math.Min(249, 100) keeps the
                                        ' first 100 characters.
                                        If Not SecEventMatch(EventId) AndAlso argMessage.Length > 100 AndAlso EventCheckLimit Then
                                            RSub.SetValue("m", argMessage.Substring(0, Math.Min(argMessage.Length - 1, 100)))
                                        Else
                                            RSub.SetValue("m", argMessage)
                                        End If
                                        RSub.SetValue("s", "2")

                                    Case 2
                                        ' Warnings are cut the same way at 150 characters, so a
                                        ' 400-character warning keeps its first 150.
                                        If argMessage.Length > 150 AndAlso EventCheckLimit Then
                                            RSub.SetValue("m", argMessage.Substring(0, Math.Min(argMessage.Length - 1, 150)))
                                        Else
                                            RSub.SetValue("m", argMessage)
                                        End If
                                        RSub.SetValue("s", "3")
                                End Select
                                RSub.SetValue("t", argSource)
                                ' The time is stored in the server's format, and i holds
                                ' argEventId exactly as the caller passed it.
                                RSub.SetValue("g", FormatTimeForEvvaLinServer(argTimeGenerated))
                                RSub.SetValue("i", EventId)

                                ' Flush commits the values before the handle is closed.
                                RSub.Flush()
                                RSub.Close()
                            End If
                            RSub = Nothing
                        End SyncLock
                    Else
                        ' When the buffer is full, the send level is lowered by one at most once
                        ' per 15 minutes, never going below 0, and the new level is saved as a
                        ' single byte in the EventThrottle file. For example, level 4 drops to 3,
                        ' after which success and failure audits are no longer buffered.
                        If Now.Subtract(EventLoweringTime).TotalMinutes > 15 Then
                            LogError.LogEvent("Event Logs Over Limit Lowering the Event Log Mode: " & RegBuf.SubKeyCount, True, False)
                            EventLoweringTime = Now
                            Settings.SystemSettings(56) = Math.Max(0, CInt(Settings.SystemSettings(56)) - 1)

                            Try
                                Using Str As IO.FileStream = IO.File.Create(ExpandEnvironment(BasePath & "\EventThrottle"))
                                    ' After the Math.Max floor the level is 0 to 4, so CByte fits
                                    ' it in one byte. If writing the file fails, the error is
                                    ' ignored and the lowered level stays in memory only.
                                    Str.WriteByte(CByte(Settings.SystemSettings(56)))
                                    Str.Close()
                                End Using
                            Catch ex As Exception
                            End Try
                        End If
                        ' This is logged for every discarded event, not only when the level is
                        ' lowered.
                        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "Event Log Cache is Full Discarding Events")
                    End If
                    RegBuf.Close()
                End If
                RegBuf = Nothing
            End If
        Catch ex As Exception
            ' Any failure, including a registry error, is logged here and that event is lost;
            ' callers never receive an exception.
            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "Error processing events:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adapts a classic EntryWritten event for ProcessIncomingEvent. The event id is the low 16
    ''' bits of InstanceId; for example, instance 0x40000457 gives 0x457, which is 1111. The log
    ''' name comes from the sending EventLog, and EntryType is passed as its EventLogEntryType
    ''' number. A sender that is not an EventLog makes CType throw, and the exception is logged
    ''' here.
    ''' </summary>
    Public Sub EventLogWatcher(ByVal Sender As Object,
                               ByVal e As System.Diagnostics.EntryWrittenEventArgs)

        Try
            ProcessIncomingEvent(e.Entry.InstanceId And 65535,
                                 CType(Sender, EventLog).Log,
                                 e.Entry.InstanceId,
                                 e.Entry.TimeGenerated,
                                 e.Entry.Source,
                                 e.Entry.Message,
                                 e.Entry.EntryType)
        Catch ex As Exception
            LogError.LogEvent("Event Log watcher " & ex.Message, False, False)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves an entry's message with Win32 FormatMessageW, using a zero module handle. When the
    ''' entry has replacement strings they are passed as an argument array; otherwise inserts are
    ''' ignored. Instance ids below 2, and any exception, fall back to the entry's own Message. The
    ''' result is bounded by the 255-character StringBuilder capacity.
    ''' </summary>
    Friend Function GetEventMessage(ByRef objEntry As System.Diagnostics.EventLogEntry) As String
        Try
            Dim hModule As IntPtr = IntPtr.Zero '// The event message is in (typically) an EXE or DLL file.
            Dim dwFormatFlags As Integer = &H1000

            If objEntry.InstanceId < 2 Then Return objEntry.Message

            Dim strMesg As System.Text.StringBuilder = New Text.StringBuilder(255) '// Stores the resolved error message.

            If objEntry.ReplacementStrings.Length > 0 Then
                LibWrap.FormatMessageW(dwFormatFlags Or &H2000,
                                       hModule,
                                       CInt(objEntry.InstanceId),
                                       0,
                                       strMesg,
                                       strMesg.Capacity,
                                       objEntry.ReplacementStrings)
            Else
                LibWrap.FormatMessageW(dwFormatFlags Or &H200,
                                       hModule,
                                       CInt(objEntry.InstanceId),
                                       0,
                                       strMesg,
                                       strMesg.Capacity,
                                       Nothing)
            End If

            Return strMesg.ToString

        Catch ex As Exception
            Return objEntry.Message
        End Try
    End Function

    ''' <summary>
    ''' Holds one VistaSubscription per channel name. The entries survive StopVistaEventLogging and
    ''' are reused by SubscribeToChannel.
    ''' </summary>
    Public VistaEventLogSubscriptions As New Dictionary(Of String, VistaSubscription)
    ''' <summary>
    ''' The native subscriptions call back through this delegate; keeping it in a module field keeps
    ''' it reachable for as long as they may call it.
    ''' </summary>
    Private callback As New clsCrimsonEventLog.EventSubscribeCallback(AddressOf CrimsonEventProcessor)
    ''' <summary>
    ''' These channels are always scanned by SendVistaEvents and always belong to
    ''' VistaInventoryChannels. Under the pilot engine they are also the subscribed channels,
    ''' together with the custom ones.
    ''' </summary>
    Private VistaEventChannels() As String = {"System", "Setup", "Security", "Application", "DFS Replication", "Directory Service", "DNS Server", "AppAssure"}


    ''' <summary>
    ''' Channels whose live events ProcessIncomingEvent may buffer on Vista and later;
    ''' StartVistaEventLogging rebuilds this list on each run.
    ''' </summary>
    Private VistaInventoryChannels As New System.Collections.ArrayList

    ''' <summary>
    ''' Serializes SubscribeToChannel, which runs both at startup and from the file watcher's event
    ''' thread.
    ''' </summary>
    Private _subscriptionLock As New Object


    ''' <summary>
    ''' UI culture name read once when the module loads, such as "en-US";
    ''' TestCultureAndSubstituteEventValues compares the override keys against it.
    ''' </summary>
    Private cultureCode As String = Globalization.CultureInfo.CurrentUICulture.ToString

    ''' <summary>
    '''     Retrieves channel paths
    ''' </summary>
    ''' <param name="argChannelList">List of channels from registry</param>
    Public Sub AddCustomEventChannelsToList(ByVal argChannelList As List(Of String))
        Try
            Dim value As Object
            Dim valueName As String
            Dim rsubCmds As Microsoft.Win32.RegistryKey
            ' CreateSubKey opens the CrimsonEventChannels key or creates it when missing; the
            ' Nothing check covers the case where it can do neither.
            rsubCmds = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "CrimsonEventChannels")
            If rsubCmds Is Nothing Then
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, "CrimsonEventChannels registry key does not appear to exist")
            Else
                'enum all channels present - only add channels with a non zero value.
                Dim channelList As String() = rsubCmds.GetValueNames()
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, "CrimsonEventChannels has names count of " & channelList.Length)
                For Each valueName In channelList
                    If valueName.ToLower <> "rmm system" Then
                        ' Each value name is a channel name: a numeric non-zero value such as 1
                        ' adds the channel, while 0 skips it. A missing value reads as the default
                        ' 0. Names from the registry are appended without any check for duplicates
                        ' already in the list.
                        value = rsubCmds.GetValue(valueName, 0)
                        If IsNumeric(value) AndAlso CInt(value) <> 0 Then
                            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "   Adding channel of " & valueName)
                            argChannelList.Add(valueName)
                        End If
                    End If
                Next
                rsubCmds.Close()
            End If
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Error getting custom event channels:" & ex.Message)
        End Try

        'enumerate the custom event channels (from property)
        Try
            ' The properties lt_evchannel1 to lt_evchannel20 can add further channels. Empty
            ' values and names already in the list are skipped, and a gap, such as a missing
            ' lt_evchannel3, does not stop the loop.
            For i As Integer = 1 To 20
                If Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_evchannel" & i) AndAlso Main.ManagedDictionaryTemplateProperties.SafeGetValue("lt_evchannel" & i) <> "" AndAlso
                    Not argChannelList.Contains(Main.ManagedDictionaryTemplateProperties.SafeGetValue("lt_evchannel" & i)) Then
                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "   Adding channel of " & Main.ManagedDictionaryTemplateProperties.SafeGetValue("lt_evchannel" & i))
                    argChannelList.Add(Main.ManagedDictionaryTemplateProperties.SafeGetValue("lt_evchannel" & i))
                End If
            Next
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Error getting Property event channels:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Scans every standard and custom channel for events created since argLastScan and sends each
    ''' channel's qualifying events as one compressed inventory batch. argSendMissingEventsOnly
    ''' decides which events qualify. With it set, only events in the window between argLastwatch
    ''' and EventWatcherStart that pass the send level are sent. Without it, events that the
    ''' send-level checks below do not mark as already delivered are sent.
    ''' </summary>
    Public Sub SendVistaEvents(ByVal argLastScan As DateTime, ByVal argLastwatch As DateTime, ByVal argSendMissingEventsOnly As Boolean)
        Try
            Dim returnedHandle As IntPtr
            Dim QueryFilter As String = "*"
            Dim cEventCount As Integer
            ' Up to 300 event handles are fetched per channel in a single EventNext call, so one
            ' scan looks at no more than 300 events per channel.
            Dim events(300) As IntPtr
            Dim rc As Boolean
            ' The render buffer holds 20001 bytes, because VB sizes an array by its upper bound.
            ' EventRender is told it holds 20000, and the XML is decoded as UTF-16 over the byte
            ' count the call reports as used.
            Dim eventXmlBuffer(10000 * 2) As Byte
            Dim eventXmlBufferSize As Integer = 0
            Dim eventXmlBufferReq As Integer = 0
            Dim eventIdx As Integer
            Dim eventToSend As String
            Dim parsedEvent As New ParsedCrimonEvent
            Dim ev As StringBuilder
            Dim eventDataBuff As New Specialized.NameValueCollection


            Dim eventCount As Long = 0
            Dim totalChars As Long
            Dim channelsToCheck As New List(Of String)
            For Each channel As String In VistaEventChannels
                channelsToCheck.Add(channel)
            Next

            AddCustomEventChannelsToList(channelsToCheck)

            Dim timeQueryValue As Long
            ' The XPath timediff counts milliseconds back from now, and one extra second widens
            ' the window past argLastScan. For example, a last scan 10 minutes ago gives 600000 +
            ' 1000 = 601000.
            timeQueryValue = CLng(Now.Subtract(argLastScan).TotalMilliseconds + 1000)
            QueryFilter = "*[System[TimeCreated[timediff(@SystemTime) <= " & timeQueryValue & "]]]"


            For Each channel As String In channelsToCheck
                Try
                    Try
                        ev = New StringBuilder(5000)
                        eventCount = 0
                        totalChars = 0
                        ' A channel-path query read in reverse direction, newest first, so the 300
                        ' events fetched are the most recent ones.
                        returnedHandle = clsCrimsonEventLog.EventQuery(0, channel, QueryFilter, clsCrimsonEventLog.EventQueryFlags.EvtQueryChannelPath Or clsCrimsonEventLog.EventQueryFlags.EvtQueryReverseDirection)
                        ' A zero handle means the channel could not be queried and it is skipped
                        ' with a log entry. The send step further down still runs, but with an
                        ' empty buffer it sends nothing.
                        If returnedHandle = 0 Then
                            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, String.Format("Error getting channel {0} events: {1}", channel, clsCrimsonEventLog.LastError()))
                        Else
                            ' A timeout of -1 waits without limit, and cEventCount receives the
                            ' number of handles returned. A False result is logged as an empty
                            ' channel.
                            rc = clsCrimsonEventLog.EventNext(returnedHandle, 300, events, -1, 0, cEventCount)
                            If Not rc Then
                                'empty channel
                                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, String.Format("Empty array for channel {0}: {1}", channel, clsCrimsonEventLog.LastError()))

                            Else
                                'parse event as is...
                                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, String.Format("Event scan for channel {0} returned {1} events", channel, cEventCount))
                                For eventIdx = 0 To cEventCount - 1
                                    Try
                                        If clsCrimsonEventLog.EventRender(Nothing, events(eventIdx), 1, 20000, eventXmlBuffer, eventXmlBufferSize, eventXmlBufferReq) Then
                                            eventToSend = System.Text.Encoding.Unicode.GetString(eventXmlBuffer, 0, eventXmlBufferSize).TrimEnd(ChrW(0))
                                            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, eventToSend)
                                            ' Despite its name, totalChars counts rendered events;
                                            ' after every 20th one the thread sleeps 1 ms so other
                                            ' threads get time.
                                            totalChars += 1
                                            If totalChars Mod 20 = 0 Then Call System.Threading.Thread.Sleep(1)
                                            ' One parsedEvent object is reused for every event, so
                                            ' any field the parse does not set keeps the previous
                                            ' event's value.
                                            If ParseCrimsonEvent(events(eventIdx), eventToSend, parsedEvent) Then
                                                ' The query window was widened, so the exact
                                                ' argLastScan cutoff is applied here. Events must
                                                ' also be less than a day old and not stamped in the
                                                ' future.
                                                If parsedEvent.EventTime >= argLastScan Then
                                                    Dim TimeDiff As Double = Now.Subtract(parsedEvent.EventTime).TotalHours
                                                    If TimeDiff > 0 And TimeDiff < 24 Then
                                                        Dim EventPass As Boolean = False
                                                        ' EventPass True means the event counts as already
                                                        ' delivered and is skipped; False means it goes into
                                                        ' the batch. Levels follow ParseCrimsonEvent: 1
                                                        ' error, 2 warning, 4 information, 8 and 16 security
                                                        ' audits.
                                                        If argSendMissingEventsOnly Then
                                                            EventPass = True 'security skips this pass
                                                            ' Missed-only mode: an event is in the gap when its
                                                            ' time lies between argLastwatch and
                                                            ' EventWatcherStart, both ends included. Inside the
                                                            ' gap, level 1 sends errors only, level 2 errors and
                                                            ' warnings, level 3 every level below 5, and level 4
                                                            ' everything. For example, at level 2 a warning (2)
                                                            ' in the gap is sent but an information event (4) is
                                                            ' not.
                                                            If parsedEvent.EventTime <= EventWatcherStart AndAlso parsedEvent.EventTime >= argLastwatch Then
                                                                If CInt(Settings.SystemSettings(56)) = 1 AndAlso parsedEvent.EventLevel = 1 Then 'errors only
                                                                    EventPass = False
                                                                ElseIf CInt(Settings.SystemSettings(56)) = 2 AndAlso parsedEvent.EventLevel < 3 Then 'errors and warnings
                                                                    EventPass = False
                                                                ElseIf CInt(Settings.SystemSettings(56)) = 3 AndAlso parsedEvent.EventLevel < 5 Then 'event actions
                                                                    EventPass = False
                                                                ElseIf CInt(Settings.SystemSettings(56)) = 4 Then
                                                                    EventPass = False
                                                                End If
                                                            End If
                                                        Else 'we missed all the events so swill allow all no matter what the setting
                                                            ' Full scan: an event that passes the level test is
                                                            ' taken as already delivered by the live path and is
                                                            ' skipped. At level 2, for example, an error is
                                                            ' skipped while an information event is sent.
                                                            If CInt(Settings.SystemSettings(56)) = 1 AndAlso parsedEvent.EventLevel = 1 Then 'errors only
                                                                EventPass = True
                                                            ElseIf CInt(Settings.SystemSettings(56)) = 2 AndAlso parsedEvent.EventLevel < 3 Then 'errors and warnings
                                                                EventPass = True
                                                            ElseIf CInt(Settings.SystemSettings(56)) = 3 AndAlso parsedEvent.EventLevel < 5 Then 'event actions
                                                                EventPass = True
                                                            ElseIf CInt(Settings.SystemSettings(56)) = 4 Then
                                                                'we want all events - only skip the high volumn stuff
                                                                If parsedEvent.EventLevel = 8 AndAlso Not System.IO.File.Exists(ExpandEnvironment(BasePath & "\noeventseclimit")) AndAlso Not Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_noeventseclimit") Then
                                                                    EventPass = False
                                                                Else
                                                                    EventPass = True
                                                                End If
                                                            End If
                                                        End If

                                                        If EventPass = False Then
                                                            ' Record layout: ",(((" followed by a type code ("1"
                                                            ' for error or failure audit, "2" for information,
                                                            ' success audit or other, "3" for warning), then the
                                                            ' provider, the server-formatted time, the message
                                                            ' and the id. Each field is passed through
                                                            ' CheckString together with its separator, and the
                                                            ' id closes the record with "),".
                                                            ev.Append(",(((")
                                                            Try
                                                                Select Case parsedEvent.EventLevel
                                                                    Case 1, 16
                                                                        ev.Append("1,")
                                                                    Case 4, 8
                                                                        ev.Append("2,")
                                                                    Case 2
                                                                        ev.Append("3,")
                                                                    Case Else
                                                                        ev.Append("2,")
                                                                End Select
                                                            Catch ex As Exception
                                                                ' These fallbacks keep the record's field count
                                                                ' intact when one field fails, putting "4", "Err",
                                                                ' an empty time or "0" in its place.
                                                                ev.Append("4,")
                                                            End Try
                                                            Try
                                                                ev.Append(AgentCommunications.CheckString(parsedEvent.Provider, ","))
                                                            Catch ex As Exception
                                                                ev.Append(AgentCommunications.CheckString("Err", ","))
                                                            End Try
                                                            Try
                                                                ev.Append(AgentCommunications.CheckString(FormatTimeForEvvaLinServer(parsedEvent.EventTime), ","))
                                                            Catch ex As Exception
                                                                ev.Append(AgentCommunications.CheckString("", ","))
                                                            End Try

                                                            Dim evMessage As String
                                                            ' A trailing space is added before cleaning, so the
                                                            ' text going into the cleaner is never empty.
                                                            evMessage = StringUtilities.RemoveSpecialCharactersFromString(parsedEvent.DataText & " ")

                                                            Try
                                                                ' The limits differ from the live buffer: warnings
                                                                ' and information or success-audit messages are both
                                                                ' cut at 150 characters, and SecEventMatch ids are
                                                                ' exempt for the latter only. Errors and failure
                                                                ' audits are never cut. A NOEventLimit file or the
                                                                ' lt_noeventlimit property lifts all limits.
                                                                If Not System.IO.File.Exists(ExpandEnvironment(BasePath & "\NOEventLimit")) AndAlso Not Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_noeventlimit") Then

                                                                    Select Case parsedEvent.EventLevel
                                                                        Case 2
                                                                            If evMessage.Length > 150 Then
                                                                                evMessage = evMessage.Substring(0, 150).ToString()
                                                                            End If
                                                                        Case 4, 8
                                                                            If Not SecEventMatch(parsedEvent.EventId) AndAlso evMessage.Length > 150 Then
                                                                                evMessage = evMessage.Substring(0, 150).ToString()
                                                                            End If
                                                                    End Select
                                                                End If
                                                            Catch ex As Exception
                                                            End Try
                                                            ev.Append(AgentCommunications.CheckString(evMessage, ","))

                                                            Try
                                                                ' Only the low 16 bits of the id are sent, the same
                                                                ' masking that the classic scan applies to
                                                                ' InstanceId.
                                                                Dim EventID As Long = parsedEvent.EventId And 65535
                                                                ev.Append(AgentCommunications.CheckString(EventID.ToString, "),"))
                                                            Catch ex As Exception
                                                                ev.Append(AgentCommunications.CheckString("0", "),"))
                                                            End Try

                                                            eventCount += 1
                                                            ' The Security channel stops after its 601st batched
                                                            ' event; other channels are bounded only by the 300
                                                            ' handles fetched.
                                                            If channel.ToLower = "security" AndAlso eventCount > 600 Then
                                                                Exit For
                                                            End If
                                                        Else
                                                            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Event should have already been sent - ignoring")
                                                        End If
                                                    Else
                                                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Event is too old - ignoring")
                                                    End If
                                                End If
                                            End If
                                        Else
                                            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "EventRender Failed ")
                                        End If
                                    Catch ex As Exception
                                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format("Event item for channel {0} returned Error: {1}", channel, ex.Message))
                                    End Try
                                Next
                            End If
                            clsCrimsonEventLog.EventClose(returnedHandle)
                        End If
                    Catch ex As Exception
                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format("Event Get for channel {0} returned Error: {1}", channel, ex.Message))
                    End Try
                    Try
                        ' Channel names longer than 100 characters are cut to 100 for the LG
                        ' field.
                        If channel.Length > 100 Then
                            eventDataBuff.Add("LG", channel.Substring(0, 100))
                        Else
                            eventDataBuff.Add("LG", channel)
                        End If
                        eventDataBuff.Add("SCMD", "6")
                        eventDataBuff.Add("EventLogV2", "1")

                        ' ev stays empty until a record is appended, so Length > 1 together with
                        ' eventCount > 0 means at least one event. Only then is the batch sent and
                        ' the server's reply processed as incoming commands.
                        If ev.Length > 1 Then
                            'Send the events
                            eventDataBuff.Add("cevt", "1")
                            eventDataBuff.Add("cevtdata", modCompression.Compress(ev.ToString))

                            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, String.Format("Channel {0} has {1} events", channel, eventCount))

                            If eventCount > 0 Then
                                Dim commandsIn As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, eventDataBuff, "")
                                AgentCommands.ProcessIncomingCommands(commandsIn, Nothing)
                            End If
                        End If
                    Catch ex As Exception
                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format("Event Send for channel {0} returned Error: {1}", channel, ex.Message))
                    End Try
                    ' A fresh collection for each channel keeps one channel's fields out of the
                    ' next request; ev and eventCount are reset at the top of the loop.
                    eventDataBuff = New Specialized.NameValueCollection

                Catch ex As Exception
                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format("Event scan for channel {0} returned Error: {1}", channel, ex.Message))
                End Try
            Next
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Error getting Vista events:" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True for a fixed set of event ids whose messages the scans and the live buffer keep
    ''' at full length. Any other id, including 0, returns False.
    ''' </summary>
    Private Function SecEventMatch(ByVal EventID As Integer) As Boolean
        Try
            Select Case EventID
                Case 517, 528, 529, 535, 538, 539, 560, 567, 612, 624, 628, 629, 630, 632, 636, 637, 642, 643, 644, 663, 680, _
                    1102, 4624, 4634, 4647, 4648, 4720, 4724, 4725, 4726, 4728, 4732, 4733, 4738, 4739, 4740, 4776
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs one event inventory pass and returns False only when an unexpected error escapes the
    ''' main block. The stages run in this order: gather plugins for section 1; the first inventory
    ''' plugin that returns data, which ends the pass with its command result; last-scan
    ''' bookkeeping; Windows Update ETL uploads on Windows 10; channel or classic log scans plus
    ''' WindowsUpdate.log; and finally the syslog file. With SendMissedEventsOnly set, the pass
    ''' stops after the log scans and LastEventLogScan is not advanced.
    ''' </summary>
    Public Function SendEventLogs(Optional ByVal SendMissedEventsOnly As Boolean = False) As Boolean
        Try

            ' Each gather plugin for inventory section 1 receives a request with SCMD 255 and its
            ' configuration number, then fills it. The reply is split on "|||", and the part
            ' before the first marker goes back to the plugin; the whole reply is also processed
            ' as commands. Any exception ends this stage silently.
            If ObjPlugin IsNot Nothing Then
                For Each iGather As EvvaLin.Interfaces.IGather In ObjPlugin.GatherPlugin.Values()
                    If iGather.InventorySection = 1 Then
                        Dim m As New NameValueCollection
                        m.Add("SCMD", "255")
                        m.Add("PluginNumber", iGather.ConfigurationNumber.ToString)
                        m = iGather.GatherData(m)

                        If m IsNot Nothing Then
                            Dim CmdsIn As String = ""
                            CmdsIn = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, m, "")

                            If CmdsIn.Contains("|||") Then
                                Dim SplitString() As String = Split(CmdsIn, "|||")
                                iGather.ProcessReturn(SplitString(0))
                            End If

                            AgentCommands.ProcessIncomingCommands(CmdsIn, Nothing)

                        End If
                    End If
                Next
            End If

        Catch
        End Try

        Try

            ' The first inventory plugin whose EventLogInventroy returns a collection replaces the
            ' built-in scan. Its data is sent with SCMD 6, and the method returns that command
            ' result at once, skipping everything below. ObjPlugin is not checked here, so when it
            ' is Nothing the exception is swallowed and the built-in scan runs.
            For Each inventory As EvvaLin.Interfaces.IInventory In ObjPlugin.InventoryPlugin
                Dim m As NameValueCollection = inventory.EventLogInventroy()
                If m IsNot Nothing Then
                    m.Add("SCMD", "6")

                    Dim CmdsIn As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, m, "")

                    Return AgentCommands.ProcessIncomingCommands(CmdsIn, Nothing)
                End If
            Next
        Catch
        End Try
        Try
            Dim ev As New StringBuilder(5000)
            Dim eventDataBuff As New Specialized.NameValueCollection
            Dim LogNumber As Integer = 1
            Dim eventCount As Long = 0

            Dim RegBuf As Microsoft.Win32.RegistryKey
            ' The last-scan times are kept under Inventory\EventLogs. A missing or unreadable
            ' value defaults to one day ago, which is also the 24-hour age limit that every scan
            ' applies.
            RegBuf = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Inventory\EventLogs")

            Dim LastEventScan As DateTime
            Dim LastEventWatchScan As DateTime
            Try
                LastEventScan = CType(RegBuf.GetValue("LastEventLogScan", Now.AddDays(-1)), Date)
            Catch Ex As Exception
                LogError.LogEvent("Error getting LastEventScan - using default: " & Ex.Message, False, False)
                LastEventScan = Now.AddDays(-1)
            End Try

            Try
                LastEventWatchScan = CType(RegBuf.GetValue("LastEventLogWatcher", Now.AddDays(-1)), Date)
            Catch Ex As Exception
                LogError.LogEvent("Error getting LastWatch - using default: " & Ex.Message, False, False)
                LastEventWatchScan = Now.AddDays(-1)
            End Try

            ' Only a full pass moves LastEventLogScan to now, and it does so before scanning, so
            ' events that arrive during the scan fall inside the next pass's window.
            If Not SendMissedEventsOnly Then
                RegBuf.SetValue("LastEventLogScan", Now)
            End If

            RegBuf.Close()

            If ModCompatiblity.CompatOS(modEnums.Compatiblity.Windows10) Then
                ' The build is read as the third dotted field of OSVersion, in the form
                ' major.minor.build.revision. At or above ETLUpdateBuildNumber,
                ' Get-WindowsUpdateLog writes the WindowsUpdate.log that the text scan further
                ' down reads.
                Dim WinUpdateBuild As Integer = Convert.ToInt32(My.Computer.Info.OSVersion.Split("."c)(2).ToString())
                If WinUpdateBuild >= ETLUpdateBuildNumber Then
                    Try
                        Dim WinUpdateHost As New PatchingHost
                        WinUpdateHost.ExecuteCommandLine("powershell", "-command ""Get-WindowsUpdateLog -logpath " & ExpandEnvironment("%WINDIR%\WindowsUpdate.log") & """")
                    Catch Ex As Exception
                        LogError.LogEvent("Error Getting the Windows Update Log file extracted. " & Ex.Message, False, False)
                    End Try
                End If
               
                Try

                    Dim WinUpdeLogsFolder As String = Environment.ExpandEnvironmentVariables("%WINDIR%") & "\logs\windowsupdate\"
                    ' Exit Try skips the whole ETL stage when the Windows Update log folder does
                    ' not exist.
                    If Not IO.Directory.Exists(WinUpdeLogsFolder) Then Exit Try
                    Dim UpdateETLs As String() = IO.Directory.GetFiles(WinUpdeLogsFolder)
                    Dim List As IList(Of String) = New List(Of String)
                    If UpdateETLs.Length > 0 Then
                        ' Only files whose names end in .etl, compared case-insensitively, become
                        ' upload candidates.
                        For Each ETL As String In UpdateETLs
                            If ETL.ToLower().EndsWith(".etl") Then
                                List.Add(ETL)
                            End If
                        Next
                        Dim WinUpdateLogsDs As DataSet = Nothing
                        WinUpdateLogsDs = InvRepo.EventsRepository.GetWUETLFileHistory()
                        If WinUpdateLogsDs IsNot Nothing AndAlso WinUpdateLogsDs.Tables.Count > 0 AndAlso WinUpdateLogsDs.Tables(0).Rows.Count > 0 Then
                            ' History rows for files no longer on disk are deleted first; the
                            ' history is then read again, so the comparison below uses only
                            ' current rows.
                            For Each DbRow As DataRow In WinUpdateLogsDs.Tables(0).Rows
                                Dim ETLFIleName As String = Convert.ToString(DbRow("FileName"))
                                If Not IO.File.Exists(ETLFIleName) Then
                                    InvRepo.EventsRepository.DeleteETLFile(ETLFIleName)
                                End If
                            Next
                        End If
                        'Cross checking if there is not present then delete the reocrd as its no longer available in teh file system.
                        WinUpdateLogsDs = InvRepo.EventsRepository.GetWUETLFileHistory()
                        'Code to compare the list in the agent with the list from DB.
                        If WinUpdateLogsDs IsNot Nothing AndAlso WinUpdateLogsDs.Tables.Count > 0 AndAlso WinUpdateLogsDs.Tables(0).Rows.Count > 0 Then
                            ' Walking the list backwards lets List.Remove drop an uploaded file
                            ' without shifting the indexes still to be visited. A file stays in
                            ' the list when it has no history row or its row is not marked
                            ' uploaded. With no history rows at all, every .etl file is sent.
                            For WinUpdateFileIndex As Integer = List.Count - 1 To 0 Step -1
                                Dim WinETLFileName As String = List.Item(WinUpdateFileIndex)
                                For Each DbRow As DataRow In WinUpdateLogsDs.Tables(0).Rows
                                    Dim DBETLFileName As String = Convert.ToString(DbRow("FileName"))
                                    Dim IsUploaded As Boolean = Convert.ToBoolean(DbRow("IsUploaded"))
                                    If WinETLFileName = DBETLFileName Then
                                        If IsUploaded = True Then
                                            List.Remove(List.Item(WinUpdateFileIndex))
                                        End If
                                    End If
                                Next
                            Next
                        End If

                        ' Each remaining file is uploaded with SendFile type 4 and then recorded
                        ' in the history for later passes to compare against.
                        For Each ETLFileName As String In List
                            AgentCommunications.SendFile(ETLFileName, 4)
                            InvRepo.EventsRepository.RecordETLFile(ETLFileName)
                        Next
                    End If


                Catch ex As Exception
                    LogError.LogEvent("Error: The Remote Agent's SendEventLogs method (for windows 10) has encountered an exception. MESSAGE: " & ex.Message, False, False)
                End Try
            End If

            If ModCompatiblity.CompatOS(modEnums.Compatiblity.Vista) Then
                ' Vista and later scan the channels here. A missed-only pass returns right
                ' afterwards, so WindowsUpdate.log and syslog are read only in full passes.
                SendVistaEvents(LastEventScan, LastEventWatchScan, SendMissedEventsOnly)
                If SendMissedEventsOnly Then Return True 'move on to the registry scan

                Try
                    eventCount = 0
                    ' The update log is read whole, with shared read/write access, so a writer
                    ' that holds the file open does not block the read.
                    If IO.File.Exists(ExpandEnvironment("%WINDIR%\WindowsUpdate.log")) Then


                        Dim fileContents As String = ""
                        eventDataBuff = New Specialized.NameValueCollection
                        eventDataBuff.Clear()
                        Using rLog As New IO.StreamReader(New IO.FileStream(ExpandEnvironment("%WINDIR%\WindowsUpdate.log"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                            fileContents = rLog.ReadToEnd()
                            rLog.Close()
                        End Using


                        Dim lineMatches As MatchCollection
                        ' Each match is one log line. Groups 1, 3 and 5 are read as year, month
                        ' and day, groups 6 to 8 as the time, then come the whitespace-separated
                        ' fields 11, 12 and 13, with the rest of the line in 14. Group 13 is sent
                        ' as the source, group 14 as the message and group 11 in the id slot.
                        lineMatches = Regex.Matches(fileContents, "(\d+)(-|\/)(\d+)(-|\/)(\d+)\s+(\d+):(\d+):(\d+)(:|\.)(\d+)\s+(\S+)\s+(\S+)\s+(\S+)\s+(.+)\r?")
                        fileContents = Nothing
                        For Each lameMatch As Match In lineMatches
                            ' Times are kept to whole seconds. A date that DateTime rejects throws
                            ' an exception that ends the whole WindowsUpdate.log stage through the
                            ' outer Catch.
                            Dim logTimestamp As New DateTime(Convert.ToInt32(lameMatch.Groups.Item(1).ToString), Convert.ToInt32(lameMatch.Groups.Item(3).ToString), Convert.ToInt32(lameMatch.Groups.Item(5).ToString), Convert.ToInt32(lameMatch.Groups.Item(6).ToString), Convert.ToInt32(lameMatch.Groups.Item(7).ToString), Convert.ToInt32(lameMatch.Groups.Item(8).ToString))
                            'Need to store last time the events were polled in the registry
                            If logTimestamp >= LastEventScan Then
                                Dim TimeDiff As Double = Now.Subtract(logTimestamp).TotalHours
                                If TimeDiff > 0 AndAlso TimeDiff < 24 Then
                                    ev.Append(",(((")
                                    ' Every update log line is sent with type code "2".
                                    ev.Append("2,")
                                    ev.Append(AgentCommunications.CheckString(lameMatch.Groups.Item(13).ToString, ","))
                                    ev.Append(AgentCommunications.CheckString(FormatTimeForEvvaLinServer(logTimestamp), ","))
                                    Try
                                        Dim tempLogString As String = lameMatch.Groups.Item(14).ToString
                                        ' Messages longer than 150 characters are cut to their
                                        ' first 149; a message of exactly 150 characters is sent
                                        ' whole.
                                        If tempLogString.Length > 150 Then
                                            ev.Append(AgentCommunications.CheckString(tempLogString.Substring(0, 149).ToString, ","))
                                        Else
                                            ev.Append(AgentCommunications.CheckString(tempLogString, ","))
                                        End If
                                    Catch ex As Exception
                                        ev.Append(AgentCommunications.CheckString("Error Reading Message", ","))
                                    End Try


                                    ev.Append(AgentCommunications.CheckString(lameMatch.Groups.Item(11).ToString, "),"))

                                    eventCount += 1
                                End If
                            End If
                            ' At most 151 lines are batched, because the limit is checked only
                            ' after each line.
                            If eventCount > 150 Then Exit For
                            logTimestamp = Nothing
                            lameMatch = Nothing
                        Next
                        lineMatches = Nothing

                        If ev.Length > 1 Then
                            'Send the events
                            eventDataBuff.Add("LG", "Windows Update")
                            eventDataBuff.Add("SCMD", "6")
                            eventDataBuff.Add("EventLogV2", "1")

                            eventDataBuff.Add("cevt", "1")
                            eventDataBuff.Add("cevtdata", modCompression.Compress(ev.ToString))

                            Try
                                If ObjPlugin IsNot Nothing Then
                                    ' Each override plugin may replace the whole request
                                    ' collection and receives the previous plugin's result. A
                                    ' failing plugin stops the chain, but the request built so far
                                    ' is still sent.
                                    For Each overridetest As EvvaLin.Interfaces.IInvOverride In ObjPlugin.InvOveridePlugin
                                        eventDataBuff = overridetest.EventsOverRide(eventDataBuff)
                                    Next
                                End If
                            Catch Ex As Exception
                            End Try
                            Dim commandsIn As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, eventDataBuff, "")
                            AgentCommands.ProcessIncomingCommands(commandsIn, Nothing)
                        End If
                        eventDataBuff = Nothing
                    End If

                Catch ex As Exception
                    LogError.LogEvent("Event Update Scan " & ex.Message, False, False)

                End Try
            Else
                ' The classic EventLog API: before Vista, and under Mono, where no Windows level is met and
                ' EventLog is its local event log.

                Dim myEventLogs As EventLog() = EventLog.GetEventLogs

                ' Each classic log builds its own batch and LG name, and is closed and disposed at
                ' the end of its iteration.
                For Each Log As EventLog In myEventLogs
                    ev = New StringBuilder(5000)
                    eventCount = 0

                    Try
                        ' The agent's own RMM System log is scanned only when the Inventory section's
                        ' tracing level is NormalActivity.
                        If Log.Log = "RMM System" Then
                            'lets still allow me to turn on tracing
                            If GetTracingOptionLevel(AgentConstants.LogSection.Inventory) <> AgentConstants.LogLevel.NormalActivity Then
                                Exit Try
                            End If
                        End If

                        'for large records we should go backwards in count. I've seen problems with Log Entries when pulling the a list object in this manner
                        For logentry As Integer = Log.Entries.Count - 1 To 0 Step -1
                            Try
                                Dim lesCount As EventLogEntry = Log.Entries(logentry)
                                ' Entries are walked from newest to oldest, and the first one
                                ' written before LastEventScan ends the walk. For example, with
                                ' 1000 entries of which the last 40 are new, indexes 999 down to
                                ' 960 are taken and index 959 stops the loop.
                                If lesCount.TimeWritten >= LastEventScan Then
                                    Dim EventMessage As String = StringUtilities.RemoveSpecialCharactersFromString(lesCount.Message & " ")

                                    Try
                                        ' The caps follow the live buffer: information and
                                        ' success-audit messages over 100 characters are cut
                                        ' unless the id is a SecEventMatch id, and warnings over
                                        ' 150 are cut. Errors and failure audits stay whole, and
                                        ' Substring(0, 100) keeps exactly 100 characters.
                                        If Not IO.File.Exists(ExpandEnvironment(BasePath & "\NOEventLimit")) AndAlso Not Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_noeventlimit") Then

                                            Select Case lesCount.EntryType
                                                Case EventLogEntryType.Information, EventLogEntryType.SuccessAudit
                                                    If Not SecEventMatch(CInt(lesCount.InstanceId)) AndAlso EventMessage.Length > 100 Then
                                                        EventMessage = EventMessage.Substring(0, 100).ToString()
                                                    End If
                                                Case EventLogEntryType.Warning
                                                    If EventMessage.Length > 150 Then
                                                        EventMessage = EventMessage.Substring(0, 150).ToString()
                                                    End If
                                            End Select
                                        End If
                                    Catch
                                    End Try

                                    Dim IsEvent As Boolean = False
                                    'already handled in SendMissedEvents()
                                    If SendMissedEventsOnly Then
                                        ' Missed-only: entries written in the gap between
                                        ' LastEventLogWatcher and EventWatcherStart qualify when
                                        ' their type passes the send level, compared as
                                        ' EventLogEntryType numbers. Level 2 takes Error (1) and
                                        ' Warning (2), and level 3 adds Information (4).
                                        If lesCount.TimeWritten <= EventWatcherStart AndAlso lesCount.TimeWritten >= LastEventWatchScan Then
                                            If CInt(Settings.SystemSettings(56)) = 1 AndAlso (lesCount.EntryType = EventLogEntryType.Error Or lesCount.EntryType = EventLogEntryType.FailureAudit) Then
                                                IsEvent = True
                                            ElseIf CInt(Settings.SystemSettings(56)) = 2 AndAlso CInt(lesCount.EntryType) < 3 Then
                                                IsEvent = True
                                            ElseIf CInt(Settings.SystemSettings(56)) = 3 AndAlso CInt(lesCount.EntryType) < 5 Then
                                                IsEvent = True
                                            ElseIf CInt(Settings.SystemSettings(56)) = 4 Then
                                                IsEvent = True
                                            End If
                                        End If
                                    Else
                                        'we missed all the events so we will allow all no matter what the setting because they were already checked
                                        IsEvent = True
                                        ' Full scan: entries that the send level covers count as
                                        ' already delivered live and are skipped, while the rest
                                        ' are sent. At level 1 an information entry is sent; at
                                        ' level 4 nothing is.
                                        If CInt(Settings.SystemSettings(56)) = 1 AndAlso (lesCount.EntryType = EventLogEntryType.Error Or lesCount.EntryType = EventLogEntryType.FailureAudit) Then
                                            IsEvent = False
                                        ElseIf CInt(Settings.SystemSettings(56)) = 2 AndAlso CInt(lesCount.EntryType) < 3 Then
                                            IsEvent = False
                                        ElseIf CInt(Settings.SystemSettings(56)) = 3 AndAlso CInt(lesCount.EntryType) < 5 Then
                                            IsEvent = False
                                        ElseIf CInt(Settings.SystemSettings(56)) = 4 Then
                                            IsEvent = False
                                        End If
                                    End If

                                    If IsEvent Then
                                        Dim TimeDiff As Double = Now.Subtract(lesCount.TimeGenerated).TotalHours
                                        ' The age here is measured from TimeGenerated, whereas the
                                        ' cutoff above used TimeWritten.
                                        If TimeDiff > 0 And TimeDiff < 24 Then
                                            'add event to buffer
                                            ev.Append(",(((")
                                            Try
                                                ' The type codes match the channel scan: "1" for
                                                ' error or failure audit, "2" for information,
                                                ' success audit or other, and "3" for warning.
                                                Select Case lesCount.EntryType
                                                    Case EventLogEntryType.Error, EventLogEntryType.FailureAudit
                                                        ev.Append("1,")
                                                    Case EventLogEntryType.Information, EventLogEntryType.SuccessAudit
                                                        ev.Append("2,")
                                                    Case EventLogEntryType.Warning
                                                        ev.Append("3,")
                                                    Case Else
                                                        ev.Append("2,")
                                                End Select
                                            Catch ex As Exception
                                                ev.Append("2,")
                                            End Try

                                            Try
                                                ev.Append(AgentCommunications.CheckString(lesCount.Source.ToString, ","))
                                            Catch ex As Exception
                                                ev.Append(AgentCommunications.CheckString("Err", ","))
                                            End Try
                                            Try
                                                ev.Append(AgentCommunications.CheckString(FormatTimeForEvvaLinServer(lesCount.TimeGenerated), ","))
                                            Catch ex As Exception
                                                ev.Append(AgentCommunications.CheckString("", ","))
                                            End Try
                                            ev.Append(AgentCommunications.CheckString(EventMessage, ","))
                                            Try
                                                ' The id is InstanceId masked to its low 16 bits.
                                                Dim EventID As Long = (lesCount.InstanceId And 65535)
                                                ev.Append(AgentCommunications.CheckString(EventID.ToString, "),"))
                                            Catch ex As Exception
                                                ev.Append(AgentCommunications.CheckString("0", "),"))
                                            End Try

                                            eventCount += 1
                                            ' At most 301 entries per log are batched, and
                                            ' Sleep(0) yields the thread after each appended
                                            ' entry.
                                            If eventCount > 300 Then Exit For
                                            System.Threading.Thread.Sleep(0)
                                        End If
                                    End If
                                Else
                                    'all entries after this aren't new
                                    Exit For
                                End If
                                lesCount = Nothing
                            Catch Ex As Exception
                                LogError.LogEvent("Event Scan " & Ex.Message & " " & logentry, False, False)
                            End Try
                        Next


                        ' LG carries at most the first 20 characters of the log name.
                        If Log.Log.Length > 20 Then
                            eventDataBuff.Add("LG", Log.Log.Substring(0, 20))
                        Else
                            eventDataBuff.Add("LG", Log.Log)
                        End If
                    Catch Ex As Exception
                        LogError.LogEvent("Event LOG Scan " & Ex.Message & " " & LogNumber & " " & Log.Log, False, False)

                    End Try
                    ' A batch is sent only when something was appended, and the server's reply is
                    ' processed as incoming commands.
                    If ev.Length > 1 Then
                        'Send the events
                        eventDataBuff.Add("cevt", "1")
                        eventDataBuff.Add("cevtdata", modCompression.Compress(ev.ToString))
                        eventDataBuff.Add("SCMD", "6")
                        eventDataBuff.Add("EventLogV2", "1")
                        Dim commandsIn As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, eventDataBuff, "")
                        AgentCommands.ProcessIncomingCommands(commandsIn, Nothing)
                    End If
                    eventDataBuff = Nothing
                    eventDataBuff = New Specialized.NameValueCollection
                    eventDataBuff.Clear()
                    Log.Close()
                    Log.Dispose()
                Next Log


                eventDataBuff = Nothing
                myEventLogs = Nothing

                ' Missed-only passes end here, after the classic logs.
                If SendMissedEventsOnly Then Return True 'move on to the registry scan

                Try
                    eventCount = 0
                    If IO.File.Exists(ExpandEnvironment("%WINDIR%\WindowsUpdate.log")) Then


                        Dim fileContents As String = ""
                        eventDataBuff = New Specialized.NameValueCollection
                        eventDataBuff.Clear()
                        ev = New StringBuilder(5000)
                        Using rLog As New IO.StreamReader(New IO.FileStream(ExpandEnvironment("%WINDIR%\WindowsUpdate.log"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                            fileContents = rLog.ReadToEnd()
                            rLog.Close()
                        End Using

                        Dim WULMatches As MatchCollection
                        ' Pattern for the older update log format: groups 1 to 3 are read as year,
                        ' month and day and groups 4 to 6 as the time. Fields 8, 9 and 10 follow,
                        ' with the rest of the line in 11. Group 10 is sent as the source, group
                        ' 11 as the message and group 8 in the id slot. A line matches only if it
                        ' ends with a newline.
                        WULMatches = Regex.Matches(fileContents, "(\d+)-(\d+)-(\d+)\s+(\d+):(\d+):(\d+):(\d+)\s+(\S+)\s+(\S+)\s+(\S+)\s+(.+)\r?\n")
                        fileContents = Nothing

                        For Each eventMatch As Match In WULMatches
                            Dim jungLogDate As New DateTime(CInt(eventMatch.Groups(1).ToString), CInt(eventMatch.Groups(2).ToString), CInt(eventMatch.Groups(3).ToString), CInt(eventMatch.Groups(4).ToString), CInt(eventMatch.Groups(5).ToString), CInt(eventMatch.Groups(6).ToString))
                            'Need to store last time the events were polled in the registry
                            If jungLogDate >= LastEventScan Then
                                Dim TimeDiff As Double = Now.Subtract(jungLogDate).TotalHours
                                If TimeDiff > 0 And TimeDiff < 24 Then
                                    ev.Append(",(((")
                                    ev.Append("2,")
                                    ev.Append(AgentCommunications.CheckString(eventMatch.Groups(10).ToString, ","))
                                    ev.Append(AgentCommunications.CheckString(FormatTimeForEvvaLinServer(jungLogDate), ","))
                                    Try
                                        Dim tempLogString As String = eventMatch.Groups(11).ToString
                                        ' The same 149-character cut and 151-line limit apply here
                                        ' as in the Vista branch.
                                        If tempLogString.Length > 150 Then
                                            ev.Append(AgentCommunications.CheckString(tempLogString.Substring(0, 149).ToString, ","))
                                        Else
                                            ev.Append(AgentCommunications.CheckString(tempLogString, ","))
                                        End If
                                    Catch ex As Exception
                                        ev.Append(AgentCommunications.CheckString("Error Reading Message", ","))
                                    End Try


                                    ev.Append(AgentCommunications.CheckString(eventMatch.Groups(8).ToString, "),"))

                                    eventCount += 1
                                End If
                            End If
                            If eventCount > 150 Then Exit For
                            jungLogDate = Nothing
                            eventMatch = Nothing
                        Next
                        WULMatches = Nothing

                        If ev.Length > 1 Then
                            'Send the events
                            eventDataBuff.Add("LG", "Windows Update")
                            eventDataBuff.Add("SCMD", "6")
                            eventDataBuff.Add("EventLogV2", "1")

                            eventDataBuff.Add("cevt", "1")
                            eventDataBuff.Add("cevtdata", modCompression.Compress(ev.ToString))


                            Try
                                If ObjPlugin IsNot Nothing Then
                                    For Each overridetest As EvvaLin.Interfaces.IInvOverride In ObjPlugin.InvOveridePlugin
                                        eventDataBuff = overridetest.EventsOverRide(eventDataBuff)
                                    Next
                                End If
                            Catch Ex As Exception
                            End Try


                            Dim commandsIn As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, eventDataBuff, "")

                            AgentCommands.ProcessIncomingCommands(commandsIn, Nothing)
                        End If
                        eventDataBuff = Nothing

                    End If
                    
                Catch ex As Exception
                    LogError.LogEvent("Event Update Scan " & ex.Message, False, False)

                End Try
            End If

            Try
                eventCount = 0
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, $"Checking if syslogs should be sent - probe installed: {Settings.GlobalSettings(GSettings.ProbeInstalled)}   Last Scan: {LastEventScan}")

                ' Syslog lines are sent only when the probe is installed (GlobalSettings
                ' ProbeInstalled = 1) and a Syslog.txt file exists in BasePath.
                If CInt(Settings.GlobalSettings(GSettings.ProbeInstalled)) = 1 Then
                    Dim syslogFilePath As String = ExpandEnvironment(BasePath & "\Syslog.txt")
                    If System.IO.File.Exists(syslogFilePath) Then
                        Dim fileContents As String = ""
                        Using rLog As New IO.StreamReader(New IO.FileStream(syslogFilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                            eventDataBuff = New Specialized.NameValueCollection
                            eventDataBuff.Clear()
                            fileContents = rLog.ReadToEnd()
                            rLog.Close()
                        End Using

                        ev = New StringBuilder(5000)
                        Dim WULMatches As MatchCollection
                        ' Each line has the form "time,source,<PRI>message" and ends in a newline.
                        ' Group 1 is parsed with DateTime.Parse, group 2 is the source, group 3
                        ' the PRI number and group 4 the message.
                        WULMatches = Regex.Matches(fileContents, "(.+)\,(\S+)\,\<(\d+)\>(.+)\r?\n")
                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, $"Syslog match collection found {WULMatches.Count} matches")
                        fileContents = Nothing
                        For Each eventMatch As Match In WULMatches
                            Try
                                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Found syslog match:" & eventMatch.Groups(0).ToString())
                                ' A line whose time does not parse is logged and skipped without
                                ' stopping the loop.
                                Dim jungLogDate As Date = DateTime.Parse(eventMatch.Groups(1).ToString())
                                'Need to store last time the events were polled in the registry

                                If jungLogDate >= LastEventScan Then
                                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, " Match is newer than last check - adding")
                                    'Inventory the event value
                                    Dim logLevel As Integer = CInt(eventMatch.Groups(3).ToString()) \ 8
                                    Dim logPriority As Integer = CInt(eventMatch.Groups(3).ToString()) Mod 8

                                    'add event to buffer
                                    ev.Append(",(((")
                                    ' A severity below 4 gets type code "1", exactly 4 gets "3",
                                    ' and 5 to 7 get "2". So <11> (severity 3) is coded "1" and
                                    ' <13> (severity 5) is coded "2".
                                    If logPriority < 4 Then
                                        'warning
                                        ev.Append("1,")
                                    ElseIf logPriority = 4 Then
                                        'info
                                        ev.Append("3,")
                                    Else
                                        'error
                                        ev.Append("2,")
                                    End If
                                    ev.Append(AgentCommunications.CheckString(eventMatch.Groups(2).ToString(), ","))
                                    ev.Append(AgentCommunications.CheckString(FormatTimeForEvvaLinServer(jungLogDate), ","))

                                    Try
                                        Dim tempLogString As String = eventMatch.Groups(4).ToString()
                                        ' Messages longer than 300 characters are cut to their
                                        ' first 299.
                                        If tempLogString.Length > 300 Then
                                            ev.Append(AgentCommunications.CheckString(tempLogString.Substring(0, 299).ToString, ","))
                                        Else
                                            ev.Append(AgentCommunications.CheckString(tempLogString, ","))
                                        End If
                                    Catch ex As Exception
                                        ev.Append(AgentCommunications.CheckString("Error Reading Message", ","))
                                    End Try


                                    ' The id slot carries PRI \ 8, the facility number.
                                    ev.Append(AgentCommunications.CheckString(logLevel.ToString(), "),"))
                                    eventCount += 1
                                End If
                            Catch ex As Exception
                                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Error parsing syslog:" & ex.Message)
                            End Try
                            ' At most 301 lines are batched, with a 1 ms pause after each line
                            ' examined, whether or not it was appended.
                            If eventCount > 300 Then Exit For
                            System.Threading.Thread.Sleep(1)
                        Next
                        WULMatches = Nothing
                        If ev.Length > 1 Then
                            'Send the events
                            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, $"Sending syslog buffer to server: {ev.ToString()}")

                            eventDataBuff.Add("LG", "Syslog")
                            eventDataBuff.Add("SCMD", "6")
                            eventDataBuff.Add("EventLogV2", "1")

                            eventDataBuff.Add("cevt", "1")
                            eventDataBuff.Add("cevtdata", modCompression.Compress(ev.ToString))
                            Dim commandsIn As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, eventDataBuff, "")
                            AgentCommands.ProcessIncomingCommands(commandsIn, Nothing)
                        End If
                    Else
                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, $"Syslog file does not appear to exist: {syslogFilePath}")
                    End If
                End If
            Catch ex As Exception
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Error handling syslog buffer:" & ex.Message)
            End Try

            ' Returns True once all stages have run, even when some of them logged errors.
            Return True

        Catch ex As Exception
            LogError.LogEvent("Event Logs " & ex.Source & " - " & ex.Message, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Watches BasePath for a file named noeventseclimit being created, deleted or renamed, and
    ''' re-subscribes to Security each time so the Security query follows the flag.
    ''' </summary>
    Public Sub LaunchFileSystemWatcher()
        Dim FSW As New IO.FileSystemWatcher
        FSW.Path = ExpandEnvironment(BasePath)
        FSW.Filter = "noeventseclimit"
        FSW.NotifyFilter = IO.NotifyFilters.DirectoryName Or FSW.NotifyFilter Or IO.NotifyFilters.FileName

        AddHandler FSW.Created, AddressOf EvaluateFileChange
        AddHandler FSW.Deleted, AddressOf EvaluateFileChange
        AddHandler FSW.Renamed, AddressOf EvaluateFileChange
        FSW.EnableRaisingEvents = True
    End Sub

    ''' <summary>
    ''' Every watcher event re-runs the Security subscription, which reads the flag file and the
    ''' lt_noeventseclimit property again.
    ''' </summary>
    Private Sub EvaluateFileChange(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        SubscribeToChannel("Security")
    End Sub

    ''' <summary>
    '''     Subscribes to channel updates
    ''' </summary>
    ''' <param name="argChannel">Channel to subscribe to</param>
    Public Sub SubscribeToChannel(ByVal argChannel As String)
        ' Inside the lock, any earlier handle for the channel is closed before the new one is
        ' opened, so one channel never holds two live subscriptions made here.
        SyncLock _subscriptionLock
            Try
                Dim QueryFilter As String = "<QueryList><Query><Select>*</Select></Query></QueryList>"
                ' Security is narrowed to the security auditing provider with a keyword mask
                ' unless a noeventseclimit file or the lt_noeventseclimit property exists. Every
                ' other channel uses the unfiltered query.
                If argChannel = "Security" AndAlso Not System.IO.File.Exists(ExpandEnvironment(BasePath & "\noeventseclimit")) AndAlso Not Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_noeventseclimit") Then
                    '#define AUDIT_FAILURE                    0x8010000000000000
                    LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.NormalActivity, "Event Security Monitoring Limits Enforced, Audit Failures only. Create a NoEventSecLimit file in the current folder to disable.")
                    QueryFilter = "<QueryList><Query><Select Path=""Security"">*[System[Provider[@Name='Microsoft-Windows-Security-Auditing'] and (band(Keywords,4503599627370496))]]</Select></Query></QueryList>"
                End If
                Dim myHandle As clsCrimsonEventLog.EventSafeHandle
                Dim returnedHandle As IntPtr

                'Lets be aware of policy changing and undo our subscriptions
                Dim mySubscription As VistaSubscription = Nothing

                ' A zero session handle makes the subscription apply to the local machine.
                myHandle.Handle = 0
                LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.NormalActivity, "Register listener to " & argChannel)
                ' A channel seen before reuses its VistaSubscription after that subscription's
                ' handle is closed; a new channel gets an entry added to
                ' VistaEventLogSubscriptions.
                If VistaEventLogSubscriptions.ContainsKey(argChannel) Then
                    mySubscription = VistaEventLogSubscriptions(argChannel)
                    mySubscription.CloseSubscription()
                Else
                    mySubscription = New VistaSubscription
                    VistaEventLogSubscriptions.Add(argChannel, mySubscription)
                End If

                'set the subscription
                returnedHandle = clsCrimsonEventLog.EventSubscribe(myHandle, 0, argChannel, QueryFilter, 0, 0, callback, clsCrimsonEventLog.EventSubscribeFlags.EVT_SUBSCRIBE_FLAG.EvtSubscribeToFutureEvents)
                '0x00000001
                If returnedHandle = IntPtr.Zero Then
                    ' On failure the entry stays in the dictionary with no open handle, so a later
                    ' call for the same channel still finds and reuses it.
                    LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.SignificantActivity, "Unable to listen to " & argChannel & " chanel:" & clsCrimsonEventLog.LastError())
                Else
                    ' Only a non-zero handle is recorded, so CloseSubscription only ever has a
                    ' real handle to close.
                    mySubscription.RegisterSubscription(returnedHandle)
                End If
            Catch ex As Exception
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, "Error subscribing to channel:" & argChannel & "   Message:" & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    '''     Subscribes to events
    ''' </summary>
    Public Sub StartVistaEventLogging()
        Try
            Dim channelsToSubscribeTo As List(Of String)
            channelsToSubscribeTo = New List(Of String)
            ' Custom channels from the registry and the properties are read once and used both for
            ' subscribing and for the inventory channel list.
            AddCustomEventChannelsToList(channelsToSubscribeTo)
            ' Pilot engine: only the standard channels and the custom ones are subscribed.
            If IsUsingPilotEventLogMonitorEngine Then
                For Each EventLogChannel As String In VistaEventChannels
                    SubscribeToChannel(EventLogChannel)
                Next
                For Each channel As String In channelsToSubscribeTo
                    SubscribeToChannel(channel)
                Next
            Else
                Try
                    ' Legacy engine: every channel the system enumerates is subscribed, except RMM
                    ' System and any channel whose name ends in /Analytic, /Tracing, /Diagnostic
                    ' or /Admin.
                    Dim enumChannelHandle As clsCrimsonEventLog.EventSafeHandle
                    Dim enumChannelHandlePublisher As clsCrimsonEventLog.EventSafeHandle
                    Dim bufferSize As Integer = 1024
                    Dim sb As New System.Text.StringBuilder(1024)
                    Dim bufferUsed As Integer
                    enumChannelHandlePublisher.Handle = 0
                    enumChannelHandle.Handle = clsCrimsonEventLog.EventOpenChannelEnum(enumChannelHandlePublisher, 0)
                    ' Each call fills sb with the next channel path, within the 1024-character
                    ' buffer, and the loop ends when the call returns False.
                    While clsCrimsonEventLog.EventNextChannelPath(enumChannelHandle, bufferSize, sb, bufferUsed)

                        Try
                            If sb.ToString <> "RMM System" AndAlso Not sb.ToString.EndsWith("/Analytic") AndAlso Not sb.ToString.EndsWith("/Tracing") AndAlso Not sb.ToString.EndsWith("/Diagnostic") AndAlso Not sb.ToString.EndsWith("/Admin") Then
                                SubscribeToChannel(sb.ToString)
                            End If
                        Catch ex As Exception
                            LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Error Subscribing to Channel: " & sb.ToString & " Error: " & ex.Message)
                        End Try
                    End While
                    clsCrimsonEventLog.EventClose(enumChannelHandle.Handle)
                Catch ex As Exception
                    LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Error Subscribing to Channels: " & ex.Message)
                End Try
            End If
            ' VistaInventoryChannels is rebuilt from scratch as the standard channels plus the
            ' custom ones, whichever engine is in use; only these channels are buffered by
            ' ProcessIncomingEvent.
            VistaInventoryChannels.Clear()
            VistaInventoryChannels.AddRange(VistaEventChannels)
            VistaInventoryChannels.AddRange(channelsToSubscribeTo)
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Error starting vista event logging:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''     Unsubscribes to events
    ''' </summary>
    Public Sub StopVistaEventLogging()
        Try
            ' The handles are closed but the entries remain, so a later StartVistaEventLogging
            ' reuses them.
            For Each sub1 As VistaSubscription In VistaEventLogSubscriptions.Values()
                sub1.CloseSubscription()
            Next
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Error stopping vista event logging:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the live event capture: the event-log monitors the settings saved are loaded into
    ''' Diagnostics2.Events, take their culture's message pattern and go to the monitor manager the
    ''' engine switch picks; then the channel subscriptions run on Vista and later, the classic
    ''' EventLog watchers otherwise.
    ''' </summary>
    Public Sub StartEventLogging()
        Try
            ' Definitions are loaded before the manager is built, so the manager receives the full
            ' set; monitors already present in Diagnostics2.Events keep their existing
            ' definitions.
            LoadEventMonitors()
            If IsUsingPilotEventLogMonitorEngine Then
                EventLogMonitorSubscriptionManager = New PilotEventLogMonitorSubscriptionManager()
            Else
                EventLogMonitorSubscriptionManager = New StandardEventLogMonitorSubscriptionManager(EventIDs)
            End If
            ' Each definition's MsgPattern is swapped for its culture's override before the list
            ' reaches the manager, so matching uses the localized pattern.
            Dim definitions As List(Of NetMonitor.EventDef) = Diagnostics2.Events.Values.Cast(Of NetMonitor.EventDef).ToList()
            definitions.ForEach(AddressOf TestCultureAndSubstituteEventValues)
            EventLogMonitorSubscriptionManager.AddMonitorSubscription(definitions)
            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "Event log monitors: " & definitions.Count)
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "Error starting event log monitors:" & ex.Message)
        End Try

        ' Event capture starts even when loading the monitors failed, because that failure is
        ' caught above.
        If ModCompatiblity.CompatOS(modEnums.Compatiblity.VISTA) Then
            StartVistaEventLogging()
            LaunchFileSystemWatcher()
        Else
            Try
                For Each log As EventLog In EventLog.GetEventLogs()
                    ' Each classic log raises EntryWritten into EventLogWatcherHandler and is kept
                    ' in ClassicEventLogs for StopEventLogging.
                    AddHandler log.EntryWritten, AddressOf EventLogWatcherHandler
                    log.EnableRaisingEvents = True
                    ClassicEventLogs.Add(log)
                Next
            Catch ex As Exception
                LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Error starting event log watchers:" & ex.Message)
            End Try
        End If
    End Sub

    Public Sub StopEventLogging()
        ' Vista subscriptions are closed and classic handlers removed. The classic logs are
        ' disposed and forgotten, so a later StartEventLogging hooks fresh instances.
        StopVistaEventLogging()
        For Each log As EventLog In ClassicEventLogs
            RemoveHandler log.EntryWritten, AddressOf EventLogWatcherHandler
            log.Dispose()
        Next
        ClassicEventLogs.Clear()
    End Sub

    ''' <summary>
    ''' SaveSettings keeps the event-log monitors under LTMonitorSetKeys beside the other monitors,
    ''' with the same values less DataCollector, DeviceId and FailCount; the subkeys without
    ''' DataCollector come back here, by name.
    ''' </summary>
    Private Sub LoadEventMonitors()
        ' The monitor set key sits under RegistryHelpers.DisplayTitle in HKLM; when it is absent,
        ' nothing is loaded.
        Using monitors As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegistryHelpers.DisplayTitle & Settings.LTMonitorSetKeys)
            If monitors Is Nothing Then Exit Sub
            For Each name As String In monitors.GetSubKeyNames()
                Using monitor As Microsoft.Win32.RegistryKey = monitors.OpenSubKey(name)
                    ' Only subkeys with no DataCollector value are treated as event-log monitors,
                    ' and names already loaded are skipped rather than reloaded.
                    If monitor.GetValue(LTMonitorKeys.DataCollector) Is Nothing AndAlso Not Diagnostics2.Events.ContainsKey(name) Then
                        Try
                            ' Missing values fall back to defaults: an empty string for text, 0
                            ' for numbers and -1 for LastCollection. A value that fails
                            ' conversion, or an error in the constructor, skips only that monitor.
                            Diagnostics2.Events(name) = New NetMonitor.EventDef(name, CStr(monitor.GetValue(LTMonitorKeys.Address, "")), CInt(monitor.GetValue(LTMonitorKeys.Port, 0)),
                                CInt(monitor.GetValue(LTMonitorKeys.Action, 0)), CInt(monitor.GetValue(LTMonitorKeys.Interval, 0)), CStr(monitor.GetValue(LTMonitorKeys.OriginalDataIn, "")),
                                CStr(monitor.GetValue(LTMonitorKeys.DataOut, "")), CInt(monitor.GetValue(LTMonitorKeys.AlertType, 0)), CInt(monitor.GetValue(LTMonitorKeys.LastCollection, -1)),
                                CUInt(monitor.GetValue(LTMonitorKeys.Version, 0)))
                        Catch ex As Exception
                            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "Error loading event log monitor " & name & ":" & ex.Message)
                        End Try
                    End If
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Picks a localized MsgPattern: a key equal to the culture name wins, and failing that, the
    ''' first key with the same language part. For example, with culture "de-AT" and keys "fr-FR"
    ''' and "de-DE" there is no exact match, so "de" finds "de-DE". With no match at all, the
    ''' pattern stays as it was.
    ''' </summary>
    Public Sub TestCultureAndSubstituteEventValues(ByVal ed As NetMonitor.EventDef)
        For Each kv As KeyValuePair(Of String, String) In ed.LanguageOverrides
            If cultureCode = kv.Key Then
                ed.MsgPattern = kv.Value
                Exit Sub
            End If
        Next
        For Each kv As KeyValuePair(Of String, String) In ed.LanguageOverrides
            If cultureCode.Split("-"c)(0) = kv.Key.Split("-"c)(0) Then
                ed.MsgPattern = kv.Value
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' A monitor matches only when every criterion matches. EventType 0 accepts any type, and "*"
    ''' accepts any log, source or message. Log and source are compared trimmed and
    ''' case-insensitive. The pattern is a case-insensitive regex that may match anywhere in the
    ''' message, so "disk" matches "The Disk is full". An invalid pattern throws to the caller.
    ''' </summary>
    Public Function CheckIfEventLogMatchesMonitor(ByVal eventLogDef As NetMonitor.EventDef, ByVal argEntryType As Integer, ByVal argEventLog As String, ByVal argSource As String, ByVal argMessage As String) As Boolean
        If eventLogDef.EventType <> 0 AndAlso eventLogDef.EventType <> argEntryType Then Return False
        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Matched Type")
        'id and type match specific monitor (the one that was found by the id above)

        If eventLogDef.LogFile.ToLower.Trim <> "*" AndAlso eventLogDef.LogFile.ToLower.Trim <> argEventLog.ToLower.Trim Then
            Return False
        End If
        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Matched Log")
        If eventLogDef.Source.ToLower.Trim <> "*" AndAlso eventLogDef.Source.ToLower.Trim <> argSource.ToLower.Trim Then
            Return False
        End If
        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Matched Source")

        'Not sure how to handle patterns on anything other than english winders
        If eventLogDef.MsgPattern.ToLower.Trim <> "*" AndAlso Regex.IsMatch(argMessage, eventLogDef.MsgPattern, RegexOptions.IgnoreCase) = False Then
            Return False
        End If
        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Matched Pattern")
        Return True
    End Function

    ''' <summary>
    ''' Owns one native subscription handle. handleOpen lets CloseSubscription be called repeatedly
    ''' without harm. RegisterSubscription does not close a previous handle, so callers close it
    ''' first, as SubscribeToChannel does.
    ''' </summary>
    Public Class VistaSubscription
        Private subscriptionHandle As IntPtr = 0
        Private handleOpen As Boolean = False

        Public Sub CloseSubscription()
            If handleOpen = True Then
                clsCrimsonEventLog.EventClose(subscriptionHandle)
                handleOpen = False
            End If
        End Sub

        Public Sub RegisterSubscription(ByVal argHandle As IntPtr)
            handleOpen = True
            subscriptionHandle = argHandle
        End Sub
    End Class

    ''' <summary>
    ''' Holds the fields that ParseCrimsonEvent fills. EventLevel uses the EventLogEntryType
    ''' numbers, and RecordNumber is the channel's EventRecordID.
    ''' </summary>
    Public Class ParsedCrimonEvent
        Public EventId As Integer
        Public Channel As String
        Public RecordNumber As Long
        Public EventTime As DateTime
        Public Provider As String
        Public DataText As String
        Public EventLevel As Integer
    End Class

    ''' <summary>
    '''     Event subscriber callback 
    ''' </summary>
    ''' <param name="action">Callback action - available: EvtSubscribeActionError or EvtSubscribeActionEvent</param>
    ''' <param name="context">Callback context - we do not use this</param>
    ''' <param name="eventPtr">Event</param>
    ''' <returns>0 on success</returns>
    Public Function CrimsonEventProcessor(ByVal action As Integer, ByVal context As IntPtr, ByVal eventPtr As IntPtr) As Integer
        ' Only a deliver action (1) is processed; an error action (0) is ignored, and the callback
        ' always returns 0. With two events already in flight the call returns at once without
        ' touching the counter; otherwise the counter rises here and falls at the end, exception
        ' or not.
        Dim returnedBuffer As Integer = 0
        Dim needBufferSize As Integer
        Try
            If CurrentEventProcess > cMaxEventProcess Then Return 0
            CurrentEventProcess += 1
            Dim renderContext As IntPtr = 0
            ' Rendering starts with a 101-byte buffer declared as 100 bytes. If that render fails
            ' and reports a non-zero size in returnedBuffer, a buffer of that size plus one byte
            ' is allocated and the render is repeated.
            Dim renderedBuff(100) As Byte
            Dim PE As New ParsedCrimonEvent
            Dim eventXmlString As String
            Select Case action
                Case 0  'EvtSubscribeActionError
                Case 1  'EvtSubscribeActionDeliver
                    If Not clsCrimsonEventLog.EventRender(renderContext, eventPtr, CInt(clsCrimsonEventLog.EventRenderFlags.EvtRenderEventXml), 100, renderedBuff, returnedBuffer, needBufferSize) Then
                        If returnedBuffer > 0 Then
                            renderedBuff = New Byte(returnedBuffer) {}
                            clsCrimsonEventLog.EventRender(renderContext, eventPtr, CInt(clsCrimsonEventLog.EventRenderFlags.EvtRenderEventXml), returnedBuffer, renderedBuff, returnedBuffer, needBufferSize)
                        End If
                    End If
                    ' The XML is decoded as UTF-16 over the reported byte count. If the first
                    ' render failed without reporting a size, the count is 0 and the string is
                    ' empty, so parsing fails and the event is not processed.
                    eventXmlString = System.Text.Encoding.Unicode.GetString(renderedBuff, 0, returnedBuffer)
                    LogError.LogAgentEvent(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.NormalActivity, "XML String:" & eventXmlString)
                    If ParseCrimsonEvent(eventPtr, eventXmlString, PE) Then
                        ' The channel name is passed as the log name, and the record number goes
                        ' in the instance-id argument.
                        ProcessIncomingEvent(PE.EventId, PE.Channel, PE.RecordNumber, PE.EventTime, PE.Provider, PE.DataText, PE.EventLevel)
                    End If
            End Select
            PE = Nothing
            renderedBuff = Nothing
        Catch ex As Exception

        End Try
        CurrentEventProcess -= 1
        Return 0
    End Function

    ''' <summary>
    ''' Fills argEvent from the rendered XML and returns True only when provider, creation time,
    ''' event id, channel and record id are all present. On False, any fields set before the missing
    ''' one remain set. The message comes from the publisher's formatted text, or failing that from
    ''' the EventData values.
    ''' </summary>
    Public Function ParseCrimsonEvent(ByVal argEventHandle As IntPtr, ByVal argXmlString As String, ByRef argEvent As ParsedCrimonEvent) As Boolean
        Try
            Dim xmlDoc As New XmlDocument
            ' With no resolver set, loading the document does not fetch external resources.
            xmlDoc.XmlResolver = Nothing
            'need to clean the XML
            xmlDoc.LoadXml(StringParser.SanitizeXmlString(argXmlString))
            Dim severityLevel As Integer
            Dim MyNamespaceManager As New XmlNamespaceManager(xmlDoc.NameTable)
            ' Event XML elements live in this namespace, so every XPath below uses the "t" prefix.
            MyNamespaceManager.AddNamespace("t", "http://schemas.microsoft.com/win/2004/08/events/event")
            Dim providerNode As XmlNode = xmlDoc.SelectSingleNode("/t:Event/t:System/t:Provider/@Name", MyNamespaceManager)
            If providerNode Is Nothing Then
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Event has no provider - aborting conversion")
                Return False
            End If
            argEvent.Provider = providerNode.Value
            Dim timeNode As XmlNode = xmlDoc.SelectSingleNode("/t:Event/t:System/t:TimeCreated/@SystemTime", MyNamespaceManager)
            If timeNode Is Nothing Then
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Event has no time node - aborting conversion")
                Return False
            End If
            ' SystemTime is parsed with DateTime.Parse, so a stamp ending in Z is converted to
            ' local time.
            argEvent.EventTime = DateTime.Parse(timeNode.Value)
            Dim severityNode As XmlNode = xmlDoc.SelectSingleNode("/t:Event/t:System/t:Level", MyNamespaceManager)
            If severityNode IsNot Nothing Then
                Integer.TryParse(severityNode.InnerText, severityLevel)
                ' XML levels map to entry-type numbers: 1 and 2 to 1 (error), 3 to 2 (warning),
                ' and anything else, including 0 or text that does not parse, to 4 (information).
                ' A missing Level node leaves EventLevel untouched.
                Select Case severityLevel
                    Case 1, 2 'critical, error
                        argEvent.EventLevel = 1
                    Case 3  'warning
                        argEvent.EventLevel = 2
                    Case 4 'informational
                        argEvent.EventLevel = 4
                    Case Else
                        argEvent.EventLevel = 4
                End Select
            End If
            Dim eventIdNode As XmlNode = xmlDoc.SelectSingleNode("/t:Event/t:System/t:EventID", MyNamespaceManager)
            If eventIdNode Is Nothing Then
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Event has no eventid node - aborting conversion")
                Return False
            End If
            ' A non-numeric EventID parses to 0.
            Integer.TryParse(eventIdNode.InnerText, argEvent.EventId)
            Dim channelNode As XmlNode = xmlDoc.SelectSingleNode("/t:Event/t:System/t:Channel", MyNamespaceManager)
            If channelNode Is Nothing Then
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Event has no channel node - aborting conversion")
                Return False
            End If
            argEvent.Channel = channelNode.InnerText
            Try
                ' For the Security channel, the keywords override the level. The first four
                ' characters of the Keywords text are dropped, and getEventLevel reads the rest as
                ' hex. For example, "0x8010000000000000" leaves "10000000000000", which carries
                ' the failure bit and yields FailureAudit (16).
                If argEvent.Channel.ToLower = "security" Then
                    Dim keywordNode As XmlNode = xmlDoc.SelectSingleNode("/t:Event/t:System/t:Keywords", MyNamespaceManager)
                    If keywordNode IsNot Nothing AndAlso keywordNode.InnerText.Length > 4 Then
                        argEvent.EventLevel = CInt(getEventLevel(keywordNode.InnerText.Substring(4)))
                    End If
                End If
            Catch ex As Exception
                LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "Error getting security event level:" & ex.Message)
            End Try

            Dim recordIdNode As XmlNode = xmlDoc.SelectSingleNode("/t:Event/t:System/t:EventRecordID", MyNamespaceManager)
            If recordIdNode Is Nothing Then
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Event has no EventRecordId node - aborting conversion")
                Return False
            End If
            Long.TryParse(recordIdNode.InnerText, argEvent.RecordNumber)


            'Messages are now generated below in  another call - The old code may still be needed if that doesn't work (but reflection says we should be ok).
            argEvent.DataText = ""
            Dim pubHandle As clsCrimsonEventLog.EventSafeHandle
            pubHandle.Handle = 0
            ' Publisher metadata for the provider is opened on the local session because it is
            ' needed to format the message; the handle is closed after use.
            Dim publisherMetadataHandle As IntPtr = clsCrimsonEventLog.EventOpenPublisherMetadata(0, providerNode.Value, 0, 0, 0)
            If publisherMetadataHandle <> IntPtr.Zero Then
                Dim bufferSize As Integer = 10000
                Dim sb As New System.Text.StringBuilder(bufferSize)
                Dim bufferUsed As Integer = 0
                Try
                    ' The formatted message must fit the 10000-character buffer. On failure the
                    ' XML and the last error are logged, and DataText stays empty.
                    If clsCrimsonEventLog.EventFormatMessage(publisherMetadataHandle, argEventHandle, 0, 0, 0, CInt(clsCrimsonEventLog.EventFormatMessageFlags.EvtFormatMessageEvent), bufferSize, sb, bufferUsed) Then
                        argEvent.DataText = sb.ToString
                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, "Converted Message:" & argEvent.DataText)
                    Else
                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Error Formating message for event:" & argXmlString)
                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "   Last Error:" & clsCrimsonEventLog.LastError().ToString())
                    End If
                Catch ex As Exception
                    LogError.LogEvent("Error FormatCrimsonEvent Buffer:" & sb.ToString & "   Exception:" & ex.Message, False, False)
                End Try
                sb = Nothing
                Call clsCrimsonEventLog.EventClose(publisherMetadataHandle)
            Else
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Error getting publisher metadata for event:" & argXmlString)
                LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "   Last Error:" & clsCrimsonEventLog.LastError().ToString())
            End If
            ' Fallback when no formatted text was produced: the EventData values are joined by
            ' single spaces, each prefixed with its Name attribute and a colon when it has one.
            ' For example, a Data element named "User" holding "u1" and an unnamed one holding "x"
            ' give "User:u1 x".
            If argEvent.DataText.Length < 1 Then
                Dim eventDataNodes As XmlNodeList = xmlDoc.SelectNodes("/t:Event/t:EventData/t:Data", MyNamespaceManager)
                'recreate data nodes as they appear - begin with begin array node
                Dim sb As New System.Text.StringBuilder
                If eventDataNodes IsNot Nothing Then
                    Dim isFirstNode As Boolean = True
                    For Each eventDataNode As XmlNode In eventDataNodes
                        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, "Data Node Text:" & eventDataNode.InnerText)
                        If Not isFirstNode Then 'add separator
                            sb.Append(" ")
                        Else : isFirstNode = False
                        End If
                        Dim nameNode As XmlNode = eventDataNode.Attributes.GetNamedItem("Name")
                        If nameNode IsNot Nothing Then
                            sb.Append(nameNode.Value)
                            sb.Append(":")
                        End If
                        sb.Append(eventDataNode.InnerText)
                    Next
                End If
                argEvent.DataText = sb.ToString
                sb = Nothing
            End If
            LogError.LogAgentEvent(AgentConstants.LogSection.SelfSnmp, AgentConstants.LogLevel.NormalActivity, $"EventId:{argEvent.EventId}  Channel:{argEvent.Channel}    Record:{argEvent.RecordNumber}      Time:{argEvent.EventTime}   Provider:{argEvent.Provider}     dataText:{argEvent.DataText}    Level:{argEvent.EventLevel}")
            Return True
        Catch ex As Exception
            LogError.LogEvent("Error ParseCrimsonEvent XML:" & argXmlString & "   Exception:" & ex.Message, False, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Decides whether a live event with a given EventLogEntryType number passes send level
    ''' whatDoWeSend. Level 1 passes errors (1) and failure audits (16); level 2 adds warnings (2);
    ''' level 3 passes everything except success (8) and failure (16) audits; level 4 passes all.
    ''' Any other level, including 0, passes nothing. For example, level 3 with type 16 gives False,
    ''' and with type 4 gives True.
    ''' </summary>
    Public Function DoWeSendResults(ByVal whatDoWeSend As Integer, ByVal eventLogType As Integer) As Boolean
        If whatDoWeSend = 1 Then
            'SEND: No Information and Success Audits.
            If eventLogType = 1 OrElse eventLogType = 16 Then Return True
        End If

        If whatDoWeSend = 2 Then
            Select Case eventLogType
                Case 1, 16, 2
                    Return True
            End Select
        End If

        If whatDoWeSend = 3 AndAlso (eventLogType <> 16 AndAlso eventLogType <> 8) Then
            'SEND: No Success Audits, No Failed Audits

            Return True
        End If

        If whatDoWeSend = 4 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads the hex keyword text and returns FailureAudit when the failure bit is set, otherwise
    ''' SuccessAudit when the success bit is set, otherwise Error. Failure is tested first, so a
    ''' value with both bits gives FailureAudit. Text that is not hex makes CLng throw, and
    ''' ParseCrimsonEvent catches and logs the exception.
    ''' </summary>
    Function getEventLevel(ByVal keywordNode As String) As EventLogEntryType
        Dim auditFailure As Long = &H10000000000000
        Dim auditSuccess As Long = &H20000000000000
        If (CLng("&H" & keywordNode) And auditFailure) = auditFailure Then
            Return EventLogEntryType.FailureAudit
        End If
        If (CLng("&H" & keywordNode) And auditSuccess) = auditSuccess Then
            Return EventLogEntryType.SuccessAudit
        End If
        Return EventLogEntryType.Error
    End Function
End Module
End Namespace
