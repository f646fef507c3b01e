' Two interchangeable managers turn event log monitor definitions into subscriptions. The standard
' one only records definitions in a caller-supplied hashtable keyed by event ID. The pilot one
' registers each definition with a local subscription aggregator as two parts: a listener that
' pairs a filter with an alert action, and one XPath selector per channel. It keeps both parts in
' dictionaries so that removal can detach exactly what was added. When an event reaches a
' listener, ShouldSendEventAlert rechecks the definition in code, and SendEventAlert logs the
' event and queues an alert as a registry subkey while holding a shared lock.
Imports System.Diagnostics.Eventing.Reader
Imports System.Text.RegularExpressions
Imports System.Web
Imports GALRIZO.Components.SystemEventing
Imports GALRIZO.Components.SystemEventing.Windows.Enums
Imports GALRIZO.Components.SystemEventing.Windows.Interfaces
Imports Microsoft.Win32

Namespace QUALAVEX
''' <summary>
''' Keeps no state of its own beyond the hashtable, so any other holder of that table sees every
''' change made here.
''' </summary>
Friend Class StandardEventLogMonitorSubscriptionManager
    Implements IEventLogMonitorSubscriptionManager
    ''' <summary>
    ''' Key 0 holds a count of wildcard-ID definitions. Any other key holds the definition name, or
    ''' Nothing once a second definition with that ID has been added.
    ''' </summary>
    Private ReadOnly LegacyHashtable As Hashtable

    Public Sub New(ByVal legacyHashtable As Hashtable)
        Me.LegacyHashtable = legacyHashtable
    End Sub

    Public Sub AddMonitorSubscription(definitions As IEnumerable(Of NetMonitor.EventDef)) Implements IEventLogMonitorSubscriptionManager.AddMonitorSubscription
        For Each definition In definitions
            AddMonitorSubscription(definition)
        Next
    End Sub

    Public Sub AddMonitorSubscription(definition As NetMonitor.EventDef) Implements IEventLogMonitorSubscriptionManager.AddMonitorSubscription
        ' Example: adding two definitions with EventID 0 leaves the entry 0 with the value 2.
        If definition.EventID = 0 Then
            If Me.LegacyHashtable.ContainsKey(0) Then
                Me.LegacyHashtable.Item(0) = CInt(Me.LegacyHashtable.Item(0)) + 1
            Else
                Me.LegacyHashtable.Add(0, 1)
            End If
        ElseIf Me.LegacyHashtable.ContainsKey(definition.EventID) Then
            ' A repeated ID drops the stored name rather than adding a second entry. Later adds of
            ' that ID keep the value as Nothing.
            Me.LegacyHashtable.Item(definition.EventID) = Nothing
        Else
            Me.LegacyHashtable.Add(definition.EventID, definition.Name)
        End If
    End Sub

    Public Sub RemoveMonitorSubscription(definition As NetMonitor.EventDef) Implements IEventLogMonitorSubscriptionManager.RemoveMonitorSubscription
        If definition.EventID = 0 Then
            ' When key 0 is absent, Item returns Nothing and CInt gives 0, so control falls
            ' through to Remove, which does nothing for a missing key.
            If CInt(Me.LegacyHashtable.Item(0)) > 1 Then
                Me.LegacyHashtable.Item(0) = CInt(Me.LegacyHashtable.Item(0)) - 1
            Else
                Me.LegacyHashtable.Remove(0)
            End If
        ElseIf Me.LegacyHashtable.ContainsKey(definition.EventID) Then
            ' An entry already set to Nothing by a duplicate add stays in the table after this
            ' removal.
            If Me.LegacyHashtable.Item(definition.EventID) IsNot Nothing Then
                Me.LegacyHashtable.Remove(definition.EventID)
            End If
        End If
    End Sub
End Class
Friend Class PilotEventLogMonitorSubscriptionManager
    Implements IEventLogMonitorSubscriptionManager
    ''' <summary>
    ''' Each instance creates its own aggregator, so only subscriptions added through this instance
    ''' are enabled, disabled or removed here.
    ''' </summary>
    Private ReadOnly _subscriptionManager As IWindowsEventLogSubscriptionAggregator = SystemEventingManager.WindowsSubscriptionFactory.CreateLocalSubscriptionAggregator()
    Private ReadOnly _eventLogSystemInformation As IWindowsEventLogSystemInformation = SystemEventingManager.WindowsEventLogLocalSystemInfo

    ''' <summary>
    ''' Both maps are keyed by the definition itself, using EventDef's own equality, and are filled
    ''' and emptied together.
    ''' </summary>
    Private ReadOnly _definitionListenerMap As IDictionary(Of NetMonitor.EventDef, IWindowsEventLogSubscriptionListener) = New Dictionary(Of NetMonitor.EventDef, IWindowsEventLogSubscriptionListener)()
    Private ReadOnly _defintitionSelectorMap As IDictionary(Of NetMonitor.EventDef, ICollection(Of IWindowsEventLogSubscriptionSelector)) = New Dictionary(Of NetMonitor.EventDef, ICollection(Of IWindowsEventLogSubscriptionSelector))()

    Public Sub AddMonitorSubscription(definitions As IEnumerable(Of NetMonitor.EventDef)) Implements IEventLogMonitorSubscriptionManager.AddMonitorSubscription
        ' Subscriptions stay off while the batch is added and are enabled once at the end, also
        ' when a definition throws.
        Me._subscriptionManager.SubscriptionsEnabled = False
        Try
            For Each definition In definitions
                Me.AddMonitorSubscription(definition)
            Next
        Finally
            Me._subscriptionManager.SubscriptionsEnabled = True
        End Try
    End Sub

    Public Sub AddMonitorSubscription(definition As NetMonitor.EventDef) Implements IEventLogMonitorSubscriptionManager.AddMonitorSubscription
        ' Adding to the selector map first makes a duplicate definition throw before any listener
        ' or selector reaches the aggregator.
        Me._defintitionSelectorMap.Add(definition, New List(Of IWindowsEventLogSubscriptionSelector)())
        ' The lambdas capture this definition, so each listener filters and alerts only against
        ' its own settings.
        Me._definitionListenerMap.Add(definition, Me._subscriptionManager.AddListener(Function(windowsEvent) ShouldSendEventAlert(definition, windowsEvent), Sub(windowsEvent) SendEventAlert(definition, windowsEvent)))
        Dim eventIdXpath = Me.GenerateXPathSelectorFromEventDef(definition)
        Dim eventChannels As IEnumerable(Of String) = Nothing
        ' A LogFile of "*" expands to every channel the local system reports, and each channel
        ' gets the same XPath selector.
        If definition.LogFile.Equals("*") Then
            eventChannels = Me._eventLogSystemInformation.GetEventLogChannels()
        Else
            eventChannels = New List(Of String)() From {definition.LogFile}
        End If

        For Each channel In eventChannels
            ' Each returned selector is stored so that RemoveMonitorSubscription can hand it back
            ' to the aggregator.
            Me._defintitionSelectorMap(definition).Add(Me._subscriptionManager.AddSelector(channel, eventIdXpath))
        Next

    End Sub


    Public Sub RemoveMonitorSubscription(definition As NetMonitor.EventDef) Implements IEventLogMonitorSubscriptionManager.RemoveMonitorSubscription
        ' The dictionary indexer throws KeyNotFoundException for a definition that was never
        ' added, before anything is removed.
        Me._subscriptionManager.RemoveListener(Me._definitionListenerMap(definition))
        Me._definitionListenerMap.Remove(definition)
        For Each selector In Me._defintitionSelectorMap(definition)
            Me._subscriptionManager.RemoveSelector(selector)
        Next
        Me._defintitionSelectorMap.Remove(definition)
    End Sub

    ''' <summary>
    ''' Joins the System conditions with "and". Example: EventID 4625, Source "*" and EventType
    ''' Unsuccessful give "*[System[(EventID=4625) and (band(Keywords,K))]]", where K is the
    ''' AuditFailure keyword as a decimal number.
    ''' </summary>
    Friend Function GenerateXPathSelectorFromEventDef(definition As NetMonitor.EventDef) As String
        Dim selectors As List(Of String) = New List(Of String)()
        If definition.EventID <> 0 Then
            selectors.Add($"(EventID={definition.EventID})")
        End If
        If Not definition.Source.Equals("*") Then
            ' Matches the event's provider Name attribute against the definition's Source.
            selectors.Add($"Provider[@Name='{definition.Source}']")
        End If

        Select Case definition.EventType
            Case NetMonitor.EventLogType.Error
                selectors.Add("(Level=1 or Level=2)")
                Exit Select
            Case NetMonitor.EventLogType.Warning
                selectors.Add("(Level=3)")
                Exit Select
            Case NetMonitor.EventLogType.Information
                selectors.Add("(Level=4 or Level=0)")
                Exit Select
            Case NetMonitor.EventLogType.Successful
                selectors.Add($"(band(Keywords,{Convert.ToUInt64(StandardEventKeywords.AuditSuccess)}))")
                Exit Select
            Case NetMonitor.EventLogType.Unsuccessful
                selectors.Add($"(band(Keywords,{Convert.ToUInt64(StandardEventKeywords.AuditFailure)}))")
                Exit Select
            ' All adds no level or keyword condition.
            Case NetMonitor.EventLogType.All
        End Select

        ' With no conditions left, for example EventID 0, Source "*" and type All, the selector
        ' "*" takes every event on the channel.
        If selectors.Count = 0 Then
            Return "*"
        End If

        Return $"*[System[{String.Join(" and ", selectors.ToArray())}]]"
    End Function

    Private Sub SendEventAlert(definition As NetMonitor.EventDef, windowsEvent As IWindowsEvent)
        Try
            Dim isEventQ3Full As Boolean = False
            ' The raw text goes into the registry, while the log line below carries a URL-encoded
            ' copy.
            Dim eventText = $"{windowsEvent.EventId}: {windowsEvent.GenerationDate}  {windowsEvent.Source}-{windowsEvent.Message}"

            LogError.LogEvent($"Event Log Monitor {definition.Name} Triggered by Event - Channel:'{windowsEvent.LogName}', Source:'{windowsEvent.Source}', EventId:{ windowsEvent.EventId}, Level: {windowsEvent.WindowsLevel}, Keywords: {windowsEvent.Keywords}, Time Generated: {windowsEvent.GenerationDate }", True, False)
            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, $"Queue Event Log Monitor Alert for {definition.Name}: {HttpUtility.UrlEncode(eventText)}")
            ' The lock is shared through Main.SyncLockAlertObject, so the timestamp update and the
            ' registry queue writes don't interleave with other holders of that lock.
            SyncLock (Main.SyncLockAlertObject)
                definition.LastAlertTimestamp = DateTime.Now
                Using Monitors As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Alerts\")
                    ' The queue is capped at 500 pending alert subkeys. If the Alerts key can't be
                    ' opened or the cap is reached, the alert is dropped and only flagged here.
                    If Monitors IsNot Nothing AndAlso Monitors.SubKeyCount < 500 Then
                        ' A new GUID names each subkey, so every alert gets its own queue entry.
                        Using key As RegistryKey = Monitors.CreateSubKey(System.Guid.NewGuid().ToString())

                            If key IsNot Nothing Then
                                'Key 'an'- Alert Name/Monitor Name
                                key.SetValue("an", definition.Name)
                                'Key 'ao'- Alert Text
                                key.SetValue("ao", eventText)
                                'Key 'af'-Alert ID
                                key.SetValue("af", "1")
                                'Key 'afc'- Alert Fail Count
                                key.SetValue("afc", "1")
                                'key ft- File Time
                                key.SetValue("ft", Now.ToFileTime)
                                'key 'sa'- Send Alert (0=Not Down | -1=Down)
                                key.SetValue("sa", "0")
                                key.Flush()
                                key.Close()
                            End If
                        End Using
                        Monitors.Close()
                    Else
                        isEventQ3Full = True
                    End If
                End Using
            End SyncLock
            ' The limit error is logged after the lock is released.
            If isEventQ3Full Then
                LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, $"Unable to Queue Event Log Monitor Alert due to Alerting Limits")
            End If
        Catch ex As Exception
            LogError.LogEvent($"Pilot Event Log Engine: Failed to handle event: {ex.Message}", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each check compares the definition with the event in code, and the first mismatch returns
    ''' False. Channel and source comparisons ignore case.
    ''' </summary>
    Private Function ShouldSendEventAlert(definition As NetMonitor.EventDef, windowsEvent As IWindowsEvent) As Boolean
        Try
            If Not definition.LogFile = "*" AndAlso Not definition.LogFile.Equals(windowsEvent.LogName, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            If definition.EventID <> 0 AndAlso definition.EventID <> windowsEvent.EventId Then
                Return False
            End If

            If Not definition.Source = "*" AndAlso Not definition.Source.Equals(windowsEvent.Source, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            ' When the event has no level, every EventType check below is skipped, including the
            ' audit keyword checks, and the event passes on to the message test.
            If windowsEvent.WindowsLevel IsNot Nothing Then
                Dim result As Byte
                Select Case definition.EventType
                    Case NetMonitor.EventLogType.All
                        'Nothing needs to be handled for this case at this point, but
                        'Added for Reference
                    Case NetMonitor.EventLogType.Information
                        result = windowsEvent.WindowsLevel
                        If result <> 4 AndAlso result <> 0 Then
                            Return False
                        End If

                    Case NetMonitor.EventLogType.Error
                        result = windowsEvent.WindowsLevel
                        If result <> 1 AndAlso result <> 2 Then
                            Return False
                        End If

                    Case NetMonitor.EventLogType.Warning
                        result = windowsEvent.WindowsLevel
                        If result <> 3 Then
                            Return False
                        End If

                    Case NetMonitor.EventLogType.Successful
                        Dim auditSuccessConversion = Convert.ToUInt64(StandardEventKeywords.AuditSuccess)
                        ' Keywords is nullable, so And yields Nothing when it is absent, and
                        ' HasValue then rejects the event. A masked value equal to the mask means
                        ' the audit bit is set.
                        Dim maskedKeywordValue = windowsEvent.Keywords And auditSuccessConversion
                        If Not maskedKeywordValue.HasValue OrElse maskedKeywordValue.Value <> auditSuccessConversion Then
                            Return False
                        End If

                    Case NetMonitor.EventLogType.Unsuccessful
                        Dim auditFailureConversion = Convert.ToUInt64(StandardEventKeywords.AuditFailure)
                        Dim maskedKeywordValue = windowsEvent.Keywords And auditFailureConversion
                        If Not maskedKeywordValue.HasValue OrElse maskedKeywordValue.Value <> auditFailureConversion Then
                            Return False
                        End If

                End Select
            End If

            ' The pattern is matched anywhere in the message. An invalid pattern throws, which the
            ' Catch turns into False.
            If definition.MsgPattern <> "*" AndAlso Not Regex.IsMatch(windowsEvent.Message, definition.MsgPattern) Then
                Return False
            End If

            Return True
        Catch ex As Exception
            LogError.LogEvent($"Pilot Event Log Engine: Failed to determine if Event should be handled: {ex.Message}", True, False)
            Return False
        End Try
    End Function
End Class
End Namespace
