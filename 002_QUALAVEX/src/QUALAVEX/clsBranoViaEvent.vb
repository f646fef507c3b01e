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
    End Class
End Namespace
