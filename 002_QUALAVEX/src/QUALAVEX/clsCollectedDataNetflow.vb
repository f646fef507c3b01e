' Holds one NetFlow flow record, along with the export header values of the packet it came in, and
' turns it into an aggregation key. CreateVersionFiveKeyString rounds the inherited collection
' time to the middle of the device's tracking period and stores that as TrackingTime. It then
' joins the device identifier, that time and both interface indexes, plus whichever fields the
' device's tracking flags select. AddAggregateData merges a second record into this one. It sums
' the counters, widens the uptime span, and replaces any field on which the two records disagree
' with a marker value.
Namespace QUALAVEX
Friend Class clsCollectedDataNetflow
    ' Updates require that the NetFlowTable be kept in sync
    '- Alter the properties here
    '- Alter the StoreCollectedDataNetflow to match

    Inherits clsCollectedData

#Region "Class Variables"
    Private intDeviceId As Integer = 0
    Private intProtocolVersion As Integer = 0
    Private longSysUpTime As Long = 0
    Private longEpochSeconds As Long = 0
    ''' <summary>
    ''' The parser fills this with the header's 4-byte field at offset 12, the nanosecond part of
    ''' the export time, so it does not hold whole seconds.
    ''' </summary>
    Private longResidualSeconds As Long = 0
    ''' <summary>
    ''' Declared Long despite its prefix; the parser stores the header's flow sequence number here,
    ''' not the count of flows in the packet.
    ''' </summary>
    Private intNumberFlows As Long = 0
    Private intEngineType As Integer = 0
    Private intEngineId As Integer = 0
    Private intSamplingInfo As Integer = 0

    '- First flow
    Private strSourceIp As String = ""
    Private strDestinationIp As String = ""
    ''' <summary>
    ''' Two-byte interface indexes from each record; both are always part of the aggregation key,
    ''' whatever the tracking flags say.
    ''' </summary>
    Private intInboundSnmpIndex As Integer = 0
    Private intOutboundSnmpIndex As Integer = 0
    Private longPacketCount As Long = 0
    Private longByteCount As Long = 0

    Private longStartUpTime As Long = 0
    Private longEndUpTime As Long = 0
    ''' <summary>
    ''' Ports are Long so that AddAggregateData can mark them -1 when merged records differ; parsed
    ''' ports are 0 to 65535.
    ''' </summary>
    Private longSourcePort As Long = 0
    Private longDestinationPort As Long = 0
    Private intProtocolState As Integer = 0
    ''' <summary>
    ''' Merging combines protocols with a bitwise Or, so merging 6 with 17 leaves 23 here.
    ''' </summary>
    Private intLayerFourProtocol As Integer = 0
    Private intTypeOfService As Integer = 0
    ''' <summary>
    ''' Stays at tick zero until CreateVersionFiveKeyString computes the period midpoint for this
    ''' record.
    ''' </summary>
    Private dateTrackingTime As New DateTime(0)
#End Region

#Region "Object Properties"
    Public Property DeviceId() As Integer
        Get
            Return intDeviceId
        End Get
        Set(ByVal Value As Integer)
            intDeviceId = Value
        End Set
    End Property
    Public Property ProtocolVersion() As Integer
        Get
            Return intProtocolVersion
        End Get
        Set(ByVal Value As Integer)
            intProtocolVersion = Value
        End Set
    End Property
    Public Property SysUpTime() As Long
        Get
            Return longSysUpTime
        End Get
        Set(ByVal Value As Long)
            longSysUpTime = Value
        End Set
    End Property
    Public Property EpochSeconds() As Long
        Get
            Return longEpochSeconds
        End Get
        Set(ByVal Value As Long)
            longEpochSeconds = Value
        End Set
    End Property

    Public Property ResidualSeconds() As Long
        Get
            Return longResidualSeconds
        End Get
        Set(ByVal Value As Long)
            longResidualSeconds = Value
        End Set
    End Property

    Public Property NumberFlows() As Long
        Get
            Return intNumberFlows
        End Get
        Set(ByVal Value As Long)
            intNumberFlows = Value
        End Set
    End Property
    Public Property EngineType() As Integer
        Get
            Return intEngineType
        End Get
        Set(ByVal Value As Integer)
            intEngineType = Value
        End Set
    End Property
    Public Property EngineId() As Integer
        Get
            Return intEngineId
        End Get
        Set(ByVal Value As Integer)
            intEngineId = Value
        End Set
    End Property
    Public Property SamplingInfo() As Integer
        Get
            Return intSamplingInfo
        End Get
        Set(ByVal Value As Integer)
            intSamplingInfo = Value
        End Set
    End Property

    Public Property SourceIp() As String
        Get
            Return strSourceIp
        End Get
        Set(ByVal Value As String)
            strSourceIp = Value
        End Set
    End Property
    Public Property DestinationIp() As String
        Get
            Return strDestinationIp
        End Get
        Set(ByVal Value As String)
            strDestinationIp = Value
        End Set
    End Property
    Public Property InboundSnmpIndex() As Integer
        Get
            Return intInboundSnmpIndex
        End Get
        Set(ByVal Value As Integer)
            intInboundSnmpIndex = Value
        End Set
    End Property
    Public Property OutboundSnmpIndex() As Integer
        Get
            Return intOutboundSnmpIndex
        End Get
        Set(ByVal Value As Integer)
            intOutboundSnmpIndex = Value
        End Set
    End Property
    Public Property PacketCount() As Long
        Get
            Return longPacketCount
        End Get
        Set(ByVal Value As Long)
            longPacketCount = Value
        End Set
    End Property
    Public Property ByteCount() As Long
        Get
            Return longByteCount
        End Get
        Set(ByVal Value As Long)
            longByteCount = Value
        End Set
    End Property
    Public Property StartUpTime() As Long
        Get
            Return longStartUpTime
        End Get
        Set(ByVal Value As Long)
            longStartUpTime = Value
        End Set
    End Property
    Public Property EndUpTime() As Long
        Get
            Return longEndUpTime
        End Get
        Set(ByVal Value As Long)
            longEndUpTime = Value
        End Set
    End Property
    Public Property SourcePort() As Long
        Get
            Return longSourcePort
        End Get
        Set(ByVal Value As Long)
            longSourcePort = Value
        End Set
    End Property
    Public Property DestinationPort() As Long
        Get
            Return longDestinationPort
        End Get
        Set(ByVal Value As Long)
            longDestinationPort = Value
        End Set
    End Property
    Public Property ProtocolState() As Integer
        Get
            Return intProtocolState
        End Get
        Set(ByVal Value As Integer)
            intProtocolState = Value
        End Set
    End Property
    Public Property LayerFourProtocol() As Integer
        Get
            Return intLayerFourProtocol
        End Get
        Set(ByVal Value As Integer)
            intLayerFourProtocol = Value
        End Set
    End Property
    Public Property TypeOfService() As Integer
        Get
            Return intTypeOfService
        End Get
        Set(ByVal Value As Integer)
            intTypeOfService = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only; only CreateVersionFiveKeyString assigns it, so it is meaningful only after a key
    ''' has been built.
    ''' </summary>
    Public ReadOnly Property TrackingTime() As DateTime
        Get
            Return dateTrackingTime
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Builds the string the collector uses to group records: records from one device, in one
    ''' tracking period, with the same interfaces and the same flag-selected fields, get equal keys
    ''' and share one running total.
    ''' </summary>
    Public Function CreateVersionFiveKeyString(ByVal md As clsMonitoredDevice) As String
        Dim str As String = "InvalidKey"

        ' The period is used as a number of minutes when the collection time is rounded below.
        Dim period As Integer = md.NetFlowTrackingPeriod

        ' Returns "ERROR" before TrackingTime is touched, so TrackingTime keeps its previous
        ' value.
        If period = 0 Then ' Shouldn't happen, as we'll never get here with tracking disabled
            str = "ERROR"
            Return str
        End If

        Try
            ' Floors the minute to the period start, then adds half the period: period 10 at 14:37
            ' gives 14:35:00; period 5 at 14:37 gives 35 + 2 minutes and 30 seconds, so 14:37:30,
            ' the middle of 14:35-14:40.
            Dim dateEvent As Object = New DateTime(dateCollectionDateTime.Year, dateCollectionDateTime.Month, dateCollectionDateTime.Day, _
                                              dateCollectionDateTime.Hour, ((dateCollectionDateTime.Minute \ period) * period) + (period \ 2), (period Mod 2) * 30)
            ' TrackingTime is updated before the key text is assembled.
            dateTrackingTime = dateEvent
            ' dateEvent is declared Object, so its ToString runs DateTime's formatting under the
            ' current culture, and that text becomes part of the key.
            str = md.UniqueIdentifier.ToString & "|" & dateEvent.ToString & "|" & InboundSnmpIndex.ToString & "|" & OutboundSnmpIndex.ToString

            If (md.NetFlowTrackingFlags And 4) Then str &= "|" & LayerFourProtocol.ToString
            If (md.NetFlowTrackingFlags And 1) Then str &= "|S" & SourceIp
            If (md.NetFlowTrackingFlags And 2) Then str &= "|S" & SourcePort.ToString
            If (md.NetFlowTrackingFlags And 8) Then str &= "|D" & DestinationIp
            If (md.NetFlowTrackingFlags And 16) Then str &= "|D" & DestinationPort.ToString

        Catch ex As Exception
            ' After logging, the function returns whatever str held, which is "InvalidKey" if the
            ' failure came before the key line was built.
            LogProbeEvent(ProbeConstants.ProbeLogSection.NetFlow, ProbeConstants.ProbeLogLevel.Errors, "Error creating key")
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Folds another record's counters and fields into this one, which acts as the running total.
    ''' </summary>
    Public Sub AddAggregateData(ByVal addition As clsCollectedDataNetflow)
        Me.PacketCount += addition.PacketCount
        Try
            ' VB integer arithmetic is overflow-checked, so an overflowing sum throws here; the
            ' error is logged and ByteCount keeps its value from before the add.
            Me.ByteCount += addition.ByteCount
        Catch ex As Exception
            LogProbeEvent(ProbeConstants.ProbeLogSection.NetFlow, ProbeConstants.ProbeLogLevel.Errors, "Error aggregating data:" & ex.Message)
        End Try
        ' Don't let us go over a max long
        If (Me.ByteCount < 0 OrElse Me.ByteCount > Long.MaxValue) Then Me.ByteCount = Long.MaxValue
        ' Keeps the earliest start and the latest end: a span of 1000-2000 merged with 500-1500
        ' becomes 500-2000.
        If (Me.StartUpTime > addition.StartUpTime) Then Me.StartUpTime = addition.StartUpTime
        If (Me.EndUpTime < addition.EndUpTime) Then Me.EndUpTime = addition.EndUpTime


        ' Once set to "Multiple", the address stays that way, because any real address compares
        ' unequal to it.
        If (String.Compare(Me.SourceIp, addition.SourceIp) <> 0) Then Me.SourceIp = "Multiple"
        If (String.Compare(Me.DestinationIp, addition.DestinationIp) <> 0) Then Me.DestinationIp = "Multiple"

        ' -1 marks ports that differ between merged records; later merges keep -1 unless the
        ' addition also carries -1.
        If (Me.SourcePort <> addition.SourcePort) Then Me.SourcePort = -1
        If (Me.DestinationPort <> addition.DestinationPort) Then Me.DestinationPort = -1
        Me.LayerFourProtocol = Me.LayerFourProtocol Or addition.LayerFourProtocol

        ' Protocol states are not combined like protocols; any mismatch gives -1.
        If (Me.ProtocolState <> addition.ProtocolState) Then Me.ProtocolState = -1

    End Sub
End Class
End Namespace
