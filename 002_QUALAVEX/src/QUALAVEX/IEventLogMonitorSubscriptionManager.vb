Namespace QUALAVEX
''' <summary>
''' Keeps the event-log monitors that incoming events are matched against: the standard manager in
''' the id table the classic matcher reads, the pilot manager as listeners of the event log
''' subscription library.
''' </summary>
Public Interface IEventLogMonitorSubscriptionManager
    Sub AddMonitorSubscription(definitions As IEnumerable(Of NetMonitor.EventDef))
    Sub AddMonitorSubscription(definition As NetMonitor.EventDef)
    Sub RemoveMonitorSubscription(definition As NetMonitor.EventDef)
End Interface

Partial Public Module NetMonitor
    ''' <summary>
    ''' The entry types an event-log monitor's EventType selects, with the numbers of
    ''' EventLogEntryType; All (0) selects any.
    ''' </summary>
    Public Enum EventLogType
        All = 0
        [Error] = 1
        Warning = 2
        Information = 4
        Successful = 8
        Unsuccessful = 16
    End Enum
End Module
End Namespace
