Namespace QUALAVEX
    ''' <summary>
    ''' An event of the network probe: its text, level and time. The levels are those of the probe
    ''' log (ProbeConstants.ProbeLogLevel) and the sources its sections, so either can go to
    ''' LogProbeEvent as it stands.
    ''' </summary>
    Public Class clsBranoViaEvent
        Public Enum ProbeEventLevel
            EventLevelWarning = ProbeConstants.ProbeLogLevel.Errors
            EventLevelSignificant = ProbeConstants.ProbeLogLevel.SignificantActivity
            EventLevelNormal = ProbeConstants.ProbeLogLevel.NormalActivity
        End Enum

        Public Enum ProbeEventSources
            BaseSystem = ProbeConstants.ProbeLogSection.Generic
            CoreThreads = ProbeConstants.ProbeLogSection.Supervisor
            NetworkScan = ProbeConstants.ProbeLogSection.Discovery
            DataCollection = ProbeConstants.ProbeLogSection.Collection
        End Enum

        Public ReadOnly Property EventText As String
        Public ReadOnly Property EventLevel As ProbeEventLevel
        Public ReadOnly Property EventDate As Date = Date.Now

        Public Sub New(ByVal text As String)
            Me.New(text, ProbeEventLevel.EventLevelNormal)
        End Sub

        Public Sub New(ByVal text As String, ByVal level As ProbeEventLevel)
            EventText = text
            EventLevel = level
        End Sub

        ''' <summary>
        ''' Adds the event to a thread's or device's list, which keeps the last limit events.
        ''' </summary>
        Public Shared Sub AddToList(ByVal events As List(Of clsBranoViaEvent), ByVal probeEvent As clsBranoViaEvent, ByVal limit As Integer)
            SyncLock events
                events.Add(probeEvent)
                If events.Count > limit Then events.RemoveRange(0, events.Count - limit)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes the list's events, a line each: time and text.
        ''' </summary>
        Public Shared Sub DumpList(ByVal events As List(Of clsBranoViaEvent), ByVal sb As Text.StringBuilder)
            SyncLock events
                For Each e As clsBranoViaEvent In events
                    sb.AppendLine(e.EventDate.ToString() & " " & e.EventText)
                Next
            End SyncLock
        End Sub
    End Class
End Namespace
