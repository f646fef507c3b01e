' Probes TCP and UDP endpoints, judges the replies against monitor definitions, and keeps
' per-monitor trending statistics that feed those judgements. MonitorDef unpacks its configuration
' string into a comparer, a DataIn value and optional packed settings, and reloads its saved
' trackers from an XML file once construction ends. UpdateTrendingData pushes each sample into
' three trackers: index 0 for all samples, 1 to 24 for the hour of the day and 25 to 192 for the
' hour of the week. CompareResult reads the same trackers when a monitor compares against a
' smoothed value, and GetDataInText reads them when DataIn is an expression. The MonitorDefState
' subclasses form a state machine over the integer codes -2 to 2; each transition swaps
' Monitor.State, adjusts FailCount and tells the caller whether to send a success or a failure.
' UploadTrendingData and SaveTrackingDataToDisk flatten the trackers under TrackingDataLockObject
' for the server and for disk.
Imports System.Globalization
Imports MeldeLix
Imports MeldeLix.Utilities
Imports Microsoft.Win32

Namespace QUALAVEX
Public Module NetMonitor
    '/// This function queries a Network Monitoring port for information.
    Public Function GetTCPString(port As Integer, IP As Net.IPAddress, Data As String, l As Integer, Optional ByVal Timeout As Integer = 60, Optional ByVal FastScannerMode As Boolean = False) As String
        Dim EndPoint As Net.IPEndPoint
        Dim TimeoutCounter As Integer

        Try
            EndPoint = New Net.IPEndPoint(IP, port)
            Using Socket As New Net.Sockets.Socket(EndPoint.AddressFamily, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                ' These short 1000 ms timeouts cover the connect phase; once connected they are
                ' raised to 4102 ms for the send and the receive.
                Socket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveTimeout, 1000)
                Socket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.SendTimeout, 1000)
                Dim result As IAsyncResult = Socket.BeginConnect(EndPoint, Nothing, Nothing)

                ' BeginConnect is never waited on again after this point. If the handle does not
                ' signal within 10 seconds, the monitor reports Loading_AdminPassword rather than
                ' Closed.
                Dim success As Boolean = result.AsyncWaitHandle.WaitOne(10000, True)
                If success Then
                    Socket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveTimeout, 4102)
                    Socket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.SendTimeout, 4102)
                    'if we connected
                    System.Threading.Thread.Sleep(0)
                    ' The wait handle also signals when the connect attempt fails, so Connected is
                    ' what separates a refused port (Closed) from an open one.
                    If Socket.Connected Then
                        'And we still have something to send
                        If Data <> "" Then
                            ' Data is sanitized and then sent as code page 1252 bytes. An empty
                            ' Data skips the send, so a monitor can test only whether the port
                            ' accepts connections.
                            Data = StringUtilities2.SanitizeMarkup(Data)
                            Socket.Send(System.Text.Encoding.GetEncoding(1252).GetBytes(Data))
                        End If

                        If l > 0 Then
                            ' Outside FastScannerMode, two 2-second pauses bracket the polling
                            ' loop to give slow services time to answer.
                            If Not FastScannerMode Then
                                System.Threading.Thread.Sleep(2000)
                            End If

                            ' The loop needs strictly more than l bytes queued before it leaves.
                            ' Each pass counts one 100 ms tick, so the default Timeout of 60 gives
                            ' up after 61 ticks, about 6.1 seconds. In normal mode the full wait
                            ' is about 10.1 seconds once both 2-second pauses are added.
                            While Socket.Available <= l
                                System.Threading.Thread.Sleep(100)
                                TimeoutCounter += 1

                                If TimeoutCounter > Timeout Then
                                    Exit While
                                End If
                            End While

                            If Not FastScannerMode Then
                                System.Threading.Thread.Sleep(2000)
                            End If
                            ' Reads whatever is queued at this moment with a single Receive. If
                            ' the loop timed out, this can be fewer than l bytes but still be
                            ' returned as data.
                            If Socket.Available > 0 Then
                                Dim buffer() As Byte = New Byte(Socket.Available - 1) {}
                                Socket.Receive(buffer)
                                ' The bytes are decoded as code page 1252 and then passed through
                                ' EscapeUnprintable, so control bytes from binary protocols do not
                                ' reach the comparison as raw characters.
                                GetTCPString = StringUtilities2.EscapeUnprintable(System.Text.Encoding.GetEncoding(1252).GetString(buffer))
                            Else
                                GetTCPString = LibStrings.Loading_AdminPassword
                            End If
                        Else
                            GetTCPString = LibStrings.ActiveOK
                        End If
                    Else
                        GetTCPString = LibStrings.Closed
                    End If
                Else
                    GetTCPString = LibStrings.Loading_AdminPassword
                End If
                Socket.Close()
            End Using
        Catch ex As Exception
            ' The trace records every argument. The log entry goes to the Monitors section at
            ' Errors level. The caller always receives Closed, so a socket error looks the same as
            ' a closed port.
            Diagnostics2.Tracer.WriteTraceException(ex, "", port, IP, Data, l, Timeout, FastScannerMode)
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, LogStrings.GetTCPString & ex.Message)
            Return LibStrings.Closed
        Finally
            ' The Finally block runs on both the normal path and the exception-return path. It
            ' only clears locals and has no effect on the result.
            EndPoint = Nothing
            TimeoutCounter = Nothing
        End Try
    End Function


    '/// This function queries a Network Monitoring port for information.
    Public Function GetUDPString(port As Integer, IP As Net.IPAddress, Data As String, l As Integer) As String
        Dim RemoteEP As Net.EndPoint
        Dim TimeoutCounter As Double = Timer

        Try
            RemoteEP = New Net.IPEndPoint(IP, port)
            Using s As New Net.Sockets.Socket(RemoteEP.AddressFamily, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
                Data = StringUtilities2.SanitizeMarkup(Data)
                Dim bytesSent As Integer = s.SendTo(Text.Encoding.GetEncoding(1252).GetBytes(Data), RemoteEP)

                If l > 0 Then
                    ' Fixed 5-second pauses come before and after the polling loop. A reply check
                    ' with l above zero therefore takes at least 10 seconds.
                    System.Threading.Thread.Sleep(5000)
                    ' The loop ends once more than l bytes are queued or once TimeoutCounter
                    ' passes 60. The counter goes up by one for each 100 ms sleep.
                    While s.Available <= l
                        System.Threading.Thread.Sleep(100)
                        TimeoutCounter += 1
                        If TimeoutCounter > 60 Then
                            Exit While
                        End If
                    End While

                    System.Threading.Thread.Sleep(5000)
                    If s.Available > 0 Then
                        Dim buffer() As Byte = New Byte(s.Available - 1) {}
                        s.ReceiveFrom(buffer, RemoteEP)
                        ' ReceiveFrom fills the buffer from the next datagram and overwrites
                        ' RemoteEP with the sender's endpoint. The text is then passed through
                        ' EncodeUnicodeEscapes rather than the TCP probe's EscapeUnprintable.
                        GetUDPString = StringUtilities2.EncodeUnicodeEscapes(System.Text.Encoding.GetEncoding(1252).GetString(buffer))
                        buffer = Nothing
                    Else
                        GetUDPString = LibStrings.Closed
                    End If
                Else
                    GetUDPString = LibStrings.ActiveOK
                End If

                If s IsNot Nothing Then
                    s.Close()
                End If
            End Using
        Catch ex As Exception
            Diagnostics2.Tracer.WriteTraceException(ex, "", port, IP, Data, l)
            ' UDP failures are logged at SignificantActivity rather than Errors, and they return
            ' Closed just as the TCP probe does.
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, LogStrings.GetUDPString & ex.Message)
            Return LibStrings.Closed
        Finally
            RemoteEP = Nothing
            TimeoutCounter = 0
        End Try

        Return GetUDPString
    End Function

    '/// This function compares two network monitoring return values.
    Public Function CompareResult(ByRef nm As MonitorDef, ByVal Result As String, Optional ByVal ResultCulture As System.Globalization.CultureInfo = Nothing) As Boolean
        Dim dataInRead As Boolean = True
        Dim UseMonitorValue As Boolean = False

        ' Seeding the function result with False means that Exit Try, the result texts Closed and
        ' Loading_AdminPassword, and the outer Catch all return False unless a later branch sets
        ' the result.
        CompareResult = UseMonitorValue
        Try
            Dim DataInValue As String = nm.DataIn
            Try
                DataInValue = nm.GetDataInText(Result)
            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "")
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "** CompareResult failed at GetDataInText: " & ex.Message)
                dataInRead = False
                ' When the DataIn expression cannot be evaluated, the check counts as passed.
                ' dataInRead then skips the whole comparison below.
                CompareResult = True
            End Try

            If dataInRead Then
                Dim tracker As MonitorTendingDataTracker = Nothing
                ' SampleValue leaves tracker as Nothing, so the raw Result is compared. The other
                ' choices use a tracker: DailyValue takes the current hour's tracker,
                ' DayOfWeekValue takes the current weekday-hour tracker, and SmoothedValue takes
                ' the overall tracker 0.
                Select Case nm.ValueToUse
                    Case MonitorDef.ValueToUseType.DailyValue
                        tracker = nm.GetTrackingDataTracker(nm.GetDailyTrackingIndex())
                    Case MonitorDef.ValueToUseType.DayOfWeekValue
                        tracker = nm.GetTrackingDataTracker(nm.GetWeeklyTrackingIndex())
                    Case MonitorDef.ValueToUseType.SmoothedValue
                        tracker = nm.GetTrackingDataTracker(0)
                    Case MonitorDef.ValueToUseType.SampleValue
                        'Nothing to do
                End Select
                If (tracker IsNot Nothing) Then
                    ' A tracker with fewer than 5 points gives no judgement, and Exit Try returns
                    ' False. For example, DailyValue at 14:20 reads tracker 15; if that tracker
                    ' holds 3 points, no comparison is made. GetTrackingDataTracker also creates
                    ' an empty tracker when the index is missing.
                    If (tracker.GetDataPointCount() >= 5) Then
                        Result = tracker.SmoothedValue.ToString()
                    Else
                        Exit Try
                    End If
                End If

                ' Both None and NoComparer treat a probe result of Closed or Loading_AdminPassword
                ' as a failed check. Any other result jumps to the shared Evaluate label; Case
                ' Else arrives there directly.
                Select Case nm.Comparer
                    Case EvvaLinComparer.Comparers.None
                        If Not (Result.Trim() = StringConstants.Closed OrElse Result.Trim() = StringConstants.Loading_AdminPassword) Then
                            GoTo Evaluate
                        End If
                        CompareResult = False
                    Case EvvaLinComparer.Comparers.NoComparer
                        If (Result.Trim() = StringConstants.Closed OrElse Result.Trim() = StringConstants.Loading_AdminPassword) Then
                            CompareResult = False
                        Else
                            GoTo Evaluate
                        End If
                    Case Else
Evaluate:
                        ' For string results, CheckCompareTypes receives the comparer as an
                        ' integer and can rewrite DataInValue to suit that comparison. Numeric and
                        ' date results keep DataInValue as produced by GetDataInText.
                        If nm.ResultType = EvvaLinComparer.ValueType.StringValue Then
                            DataInValue = NormalizeMonitorValues.CheckCompareTypes( _
                                InPutValue:=Result, CompareType:=CInt(nm.Comparer), _
                                CompareValue:=DataInValue)
                        End If

                        ' Each side is parsed in its own culture. The probe result uses
                        ' ResultCulture, or the current culture when ResultCulture is Nothing.
                        ' DataIn uses nm.DataInCulture, which a field initializer sets to the
                        ' culture that was current when the monitor was created.
                        CompareResult = EvvaLinComparer.DoComparison( _
                            New EvvaLinComparer.TypedComparisonValue(Result, nm.ResultType, If(ResultCulture Is Nothing, System.Globalization.CultureInfo.CurrentCulture, ResultCulture)), CInt(nm.Comparer), _
                            New EvvaLinComparer.TypedComparisonValue(DataInValue, nm.ResultType, nm.DataInCulture), False, True)
                End Select
            End If
        Catch ex As Exception
            Diagnostics2.Tracer.WriteTraceException(ex, "")
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "** CompareResult failed: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Flattens every tracker into name/value pairs, sends them to the server as cmdSendTrendingData and
    ''' runs the server's reply through AgentCommands.ProcessIncomingCommands. Returns a summary
    ''' with tracker and point counts when the reply is accepted, or an error text; exceptions are
    ''' logged and returned as text, never thrown.
    ''' </summary>
    Friend Function UploadTrendingData(ByVal monitor As MonitorDef) As String
        ' The collection is created empty, so Clear changes nothing. The monitor name is added
        ' first under its own key, ahead of all tracker entries.
        Dim payload As New System.Collections.Specialized.NameValueCollection()
        payload.Clear()

        Dim result As String
        Try
            Dim trackerCount As Integer = 0
            Dim dataPointCount As Integer = 0
            payload.Add(StringTable.GetString(58987), monitor.Name)

            Dim indexText As String
            Dim queueData As List(Of TrendingDataPoint)
            Dim pointIndex As Integer
            Dim key As String
            Dim tracker As MonitorTendingDataTracker

            ' Holding the lock stops GetTrackingDataTracker from adding entries and
            ' ClearTrackingData from emptying the dictionary while it is read. Each tracker's
            ' points are copied through GetListOfQueuedData, which takes the tracker's own lock.
            SyncLock monitor.TrackingDataLockObject
                ' Scanning indices 0 to 193 covers the overall tracker 0, the hourly trackers 1 to
                ' 24 and the weekly trackers 25 to 192. Missing indices are skipped, so only
                ' trackers that exist are sent.
                For trackIndex As Integer = 0 To 193
                    If monitor.DataTrackingDictionary.ContainsKey(trackIndex) Then
                        tracker = monitor.DataTrackingDictionary(trackIndex)
                        trackerCount += 1
                        indexText = trackIndex.ToString()
                        ' Each tracker adds four keys, each suffixed with its index: the index
                        ' itself, max, min and smoothed. For example, tracker 15 holding 3 points
                        ' contributes those 4 entries plus 6 point entries, a value key and a date
                        ' key for each point.
                        payload.Add(StringTable.GetString(58977) & indexText, indexText.ToString())
                        payload.Add(StringTable.GetString(58981) & indexText, tracker.MaxValue.ToString())
                        payload.Add(StringTable.GetString(58908) & indexText, tracker.MinValue.ToString())
                        payload.Add(StringTable.GetString(58903) & indexText, tracker.SmoothedValue.ToString())

                        queueData = tracker.GetListOfQueuedData()
                        pointIndex = 0
                        For Each dataPoint As TrendingDataPoint In queueData
                            ' Point keys are built from a string-table pattern filled with the
                            ' tracker index and the point's position in the queue, oldest first.
                            ' Dates go through Settings.FormatTimeForEvvaLinServer rather than a
                            ' plain ToString.
                            key = String.Format(StringTable.GetString(58889), indexText, pointIndex.ToString())
                            payload.Add(key, dataPoint.Value.ToString())
                            key = String.Format(StringTable.GetString(58885), indexText, pointIndex.ToString())
                            payload.Add(key, Settings.FormatTimeForEvvaLinServer(dataPoint.SampleDate))
                            dataPointCount += 1
                            pointIndex += 1
                        Next
                    End If
                Next
            End SyncLock

            ' The send happens after the lock is released, so a slow server round trip does not
            ' block trending updates.
            result = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdSendTrendingData, payload, "")

            Dim responses As List(Of String) = Nothing
            ' The reply is run as incoming commands. Only when they are accepted does the result
            ' become the summary with the tracker count and the point count; any other reply
            ' yields a fixed error text.
            If AgentCommands.ProcessIncomingCommands(result, responses) Then
                result = String.Format(StringTable.GetString(58929), trackerCount, dataPointCount)
            Else
                result = StringTable.GetString(59087)
            End If
        Catch ex As Exception
            ' Exceptions are turned into the returned text with the exception message appended,
            ' and they are also traced and logged. The caller never sees a throw.
            result = StringTable.GetString(59112) & ex.Message
            Diagnostics2.Tracer.WriteTraceException(ex, StringTable.GetString(59031))
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, StringTable.GetString(59228) & ex.Message)
        End Try

        payload = Nothing
        Return result
    End Function

    ''' <summary>
    ''' These element and attribute names are shared by SaveTrackingDataToDisk and
    ''' LoadTrackingDataFromSave, so changing any of them leaves existing saved files unreadable.
    ''' Point attributes get a numeric suffix, for example DataPoint0 and SampleDate0.
    ''' </summary>
    Private Const MonitorTrendingDataNodeName As String = "MonitorTrending"

    Private Const SmoothedValueAttributeName As String = "Smoothed"
    Private Const MaxValueAttributeName As String = "Max"
    Private Const MinValueAttributeName As String = "Min"

    Private Const DataPointAttributeName As String = "DataPoint"
    Private Const SampleDateAttributeName As String = "SampleDate"

    ''' <summary>
    ''' Event-log monitor: the base MonitorDef handles the shared fields, and DataOut carries the
    ''' event filter as comma-separated fields.
    ''' </summary>
    Public Class EventDef
        Inherits MonitorDef

        Public EventID As Integer
        Public LogFile As String
        Public EventType As Integer
        Public Source As String
        Public MsgPattern As String

        ''' <summary>
        ''' The base constructor runs first, so DataOut already has its CRLF marker replaced before
        ''' it is split. At least four fields are required (log file, event type, source, event ID).
        ''' Fewer fields, or a non-numeric type or ID, throws out of the constructor. The base call
        ''' always passes False for data collection.
        ''' </summary>
        Public Sub New(n As String, h As String, p As Integer, a As Integer, i As Integer, din As String, dout As String, at As Integer, f As Integer, v As UInt32)
            MyBase.New(n, h, p, a, i, din, dout, at, f, False, v)

            Dim data() As String = Split(DataOut, ",")
            LogFile = data(0)
            EventType = CInt(data(1))
            Source = data(2)
            EventID = CInt(data(3))
            If data.Length > 4 Then
                MsgPattern = data(4)
            Else
                ' When no fifth field is present, the message pattern defaults to ".*".
                MsgPattern = ".*"
            End If
            data = Nothing
        End Sub

        Public Shared Function CreateNewEventDef(ByVal name As String, ByVal address As String, ByVal port As Integer, _
                                            ByVal action As Integer, ByVal interval As Integer, ByVal dataIn As String, _
                                            ByVal dataOut As String, ByVal alertType As Integer, ByVal version As UInt32) As EventDef
            ' The state code -1 creates the monitor in the installing state.
            Return New EventDef(name, address, port, action, interval, dataIn, dataOut, alertType, -1, version)
        End Function
    End Class

    ''' <summary>
    ''' One monitor's configuration, current state object, last results and trending trackers.
    ''' Tracker access goes through TrackingDataLockObject, and State is replaced by the state
    ''' objects themselves during ChangeState.
    ''' </summary>
    Public Class MonitorDef
        Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration


        Private _state As MonitorDefState
        ''' <summary>
        ''' A smoothing constant above 1 makes UpdateTrendingData fall back to the registry default
        ''' or 0.5 (see IsTrendingUsingTemplateSettings). A constant of 2.0 therefore means that no
        ''' per-monitor coefficient was supplied.
        ''' </summary>
        Private _SMOOTHING_CONSTANT As Double = 2.0

        ''' <summary>
        ''' Selects what CompareResult compares: the raw sample or the smoothed value of the
        ''' overall, hourly or weekday-hour tracker.
        ''' </summary>
        Public Enum ValueToUseType
            SampleValue = 0
            SmoothedValue = 1
            DailyValue = 2
            DayOfWeekValue = 3
        End Enum

        Public Property State As MonitorDefState
            Get
                Return _state
            End Get
            Set(value As MonitorDefState)
                _state = value
            End Set
        End Property
        <Obsolete("Use the State property to read and modify the monitors current state")> _
        Public Property CurrentState As Integer
            Get
                ' Reads 0, the success code, when no state object exists. State stays Nothing when
                ' the constructor received an unknown state code.
                Return If(State Is Nothing, 0, State.GetCurrentState())
            End Get
            Set(value As Integer)
                SetState(Me, value)
            End Set
        End Property

        ''' <summary>
        ''' Set only in the constructor from the supplied version, and exposed read-only.
        ''' GenerateMonitorVersionState* hash these numbers for a set of monitors.
        ''' </summary>
        Private _originalVersion As UInt32 = 0
        Public ReadOnly Property Version As UInt32
            Get
                Return _originalVersion
            End Get
        End Property

        ''' <summary>
        ''' Stores the basic fields, sets the initial state, then parses the incoming data string. A
        ''' first form is a two-character comparer code, a comma and the encoded DataIn. A packed
        ''' form is the base64 block produced by PackMonitorInformation, which can carry a smoothing
        ''' constant, an expression flag, the value to use, language overrides and a result type.
        ''' Every parse step catches its own errors, so a bad field only loses that setting. Saved
        ''' tracking data is loaded last.
        ''' </summary>
        Public Sub New(n As String, h As String, p As Integer, a As Integer, i As Integer, din As String, dout As String, at As Integer, cs As Integer, dc As Boolean, v As UInt32, Optional ByVal deviceId As Integer = 0, Optional ByVal fc As Integer = 0)

            Me.Name = n
            Me.Address = h
            Me.Port = p
            Me.Action = CType(a, MeldeLix.Constants.modEnums.Actions)
            ' This reverses the marker replacement done in CreateMonitorInstallParameterString,
            ' restoring real line breaks in DataOut.
            Me.DataOut = dout.Replace(EvvaLinStrings.UDPCRLFReplace, StringConstants.UDPCRLF)
            Me.Interval = i
            ' Backdating LastScan by one interval means a full interval has already passed when
            ' the monitor is created. For example, an interval of 300 sets LastScan to five
            ' minutes ago.
            Me.LastScan = DateAdd(DateInterval.Second, -i, Now)
            Me.AlertType = at

            Try
                ' An unknown state code makes MonitorDefState.Create throw ArgumentException. The
                ' exception is only logged, and State stays Nothing.
                SetState(Me, cs)
            Catch ex As ArgumentException
                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, StringTable.GetString(59375) & ex.Message)
            End Try

            Me.FailCount = fc
            Me.Running = False
            Me.DataCollector = dc
            Me.ValueToUse = MonitorDef.ValueToUseType.SampleValue
            _originalVersion = v

            Me.DeviceId = deviceId

            Try
                ' With "xx,payload" the first two characters become the comparer and the payload
                ' after the comma becomes DataIn. Without a comma at position 2 the comparer is
                ' None, but the first three characters are still dropped.
                If din.Substring(2, 1) = "," Then
                    Me.Comparer = EvvaLinComparer.ConvertTextComparerToEnum(din.Substring(0, 2))
                    Me.DataIn = StringUtilities.EvvaLinStringDecode(din.Substring(3))
                Else
                    Me.Comparer = EvvaLinComparer.Comparers.None
                    Me.DataIn = StringUtilities.EvvaLinStringDecode(din.Substring(3))
                End If
            Catch
                ' Any failure, such as din shorter than three characters or a comparer code that
                ' cannot be converted, leaves NoComparer with an empty DataIn.
                Me.Comparer = EvvaLinComparer.Comparers.NoComparer
                Me.DataIn = ""
            End Try
            ' OriginalDataIn is ReadOnly and can be assigned only here. It keeps DataIn before
            ' unpacking and normalization; the version-1 branch later replaces it with the
            ' unpacked value.
            Me.OriginalDataIn = Me.DataIn

            Try
                Me.SmoothingConstant = _SMOOTHING_CONSTANT
                Me.EvaluateExpression = False

                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.GetString(59275), Me.OriginalDataIn))
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "DataIn = '" & Me.DataIn)
                Me.LanguageOverrides.Clear()

                If Me.DataIn.StartsWith(StringConstants.NetMon_BASE64_Indicator) Then

                    ' Substring(4) skips the indicator, so the indicator must be four characters
                    ' long. The payload is UTF-16, matching the encoding used by
                    ' PackMonitorInformation.
                    Dim dataInStr As String = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(Me.DataIn.Substring(4)))
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "dataInStr = '" & dataInStr)

                    ' Try and parse any custom information
                    Dim data() As String = dataInStr.Split("|"c)
                    ' Fields are, by position: format version, smoothing constant, expression
                    ' flag, encoded DataIn, value to use, then optionally language overrides and
                    ' result type. With fewer than five fields the packed text is kept as DataIn
                    ' unchanged.
                    If data.Length >= 5 Then
                        ' Field 0 is a format version: 1 adds the basic settings, 2 adds language
                        ' overrides and 3 adds the result type. A non-numeric version throws to
                        ' the outer Catch, skipping everything below but not the tracking load.
                        If (CInt(data(0)) >= 1) Then
                            Try
                                Me.DataIn = StringUtilities.EvvaLinStringDecode(data(3))
                                Me.OriginalDataIn = Me.DataIn
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("DataIn = '{0}'", OriginalDataIn))
                            Catch ex As Exception
                                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "**CheckDataIn: " & ex.Message)
                            End Try
                        End If
                        If (CInt(data(0)) >= 1) Then
                            Try
                                ' The coefficient is read in the invariant culture, matching how
                                ' PackMonitorInformation writes it. A value that cannot be parsed
                                ' falls back to 2.0, the marker for template settings.
                                If Not Double.TryParse(data(1).ToString(), NumberStyles.Number, CultureInfo.CreateSpecificCulture(StringConstants.Invariant_Culture), Me.SmoothingConstant) Then
                                    Me.SmoothingConstant = _SMOOTHING_CONSTANT
                                End If
                                Me.EvaluateExpression = CBool(data(2))
                                ' The value-to-use number is cast without range checks.
                                ' CompareResult treats an undefined value like SampleValue,
                                ' because no tracker is chosen.
                                Me.ValueToUse = CType(CInt(data(4)), MonitorDef.ValueToUseType)
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "SmoothingConstant = '" & Me.SmoothingConstant.ToString() & "', EvaluateExpression = '" & CStr(Me.EvaluateExpression) & "', DataIn = '" & Me.DataIn)
                            Catch ex As Exception
                                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "**CheckDataIn: " & ex.Message)
                            End Try
                        End If
                        If (CInt(data(0)) >= 2) Then
                            Try
                                If data.Length > 5 Then
                                    Dim langOverridesBase64 As String = data(5)
                                    If langOverridesBase64 <> StringConstants.EmptyString Then
                                        Dim langOverridesString As String = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(langOverridesBase64))
                                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "langOverridesString = '" & langOverridesString)
                                        ' Overrides are separated by "|!*|", and each pair is
                                        ' key|encoded value. Pairs without a value part are
                                        ' skipped, and when a key repeats, the first occurrence is
                                        ' kept.
                                        Dim combinedPairs() As String = Split(langOverridesString, "|!*|")
                                        For index As Integer = 0 To combinedPairs.Length - 1
                                            Dim pair() As String = combinedPairs(index).Split("|"c)
                                            If pair.Length > 1 Then
                                                If Not Me.LanguageOverrides.ContainsKey(pair(0)) Then
                                                    Me.LanguageOverrides.Add(pair(0), StringUtilities.EvvaLinStringDecode(pair(1)))
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Catch ex As Exception
                                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "**CheckDataIn: " & ex.Message)
                            End Try
                        End If
                        If (CInt(data(0)) >= 3) Then
                            Try
                                Dim tmpResultType As Integer = EvvaLinComparer.ValueType.StringValue
                                ' ResultType changes only when field 6 exists, parses as an
                                ' integer and is a defined ValueType. In every other case the
                                ' string default stays.
                                If ((data.Length > 6) AndAlso Integer.TryParse(data(6), tmpResultType) AndAlso [Enum].IsDefined(GetType(EvvaLinComparer.ValueType), tmpResultType)) Then
                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "Overriding ResultType to '" & CStr(tmpResultType))
                                    Me.ResultType = CType(tmpResultType, EvvaLinComparer.ValueType)
                                End If
                            Catch ex As Exception
                                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, StringTable.GetString(6878) & ex.Message)
                            End Try
                            Try
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.GetString(6901), Me.Name, Me.DataIn, Me.ResultType, Me.Comparer, System.Globalization.CultureInfo.CurrentCulture, MeldeLix.Utilities.EvvaLinComparer.ValueType.StringValue))
                                ' DataIn is rewritten into the form of its result type for
                                ' comparison, for example a parsed number reformatted.
                                ' OriginalDataIn keeps the form it had before normalization.
                                Me.DataIn = NormalizeValue(Me.DataIn, Me.ResultType, Me.Comparer)
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("Monitor Definition: {0} - After normalization: '{1}'", Me.Name, Me.DataIn))
                            Catch ex As Exception
                                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, StringTable.GetString(7162) & ex.Message)
                            End Try
                        End If

                    End If
                End If
            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "**CheckDataIn: " & ex.Message)
            End Try
            ' Runs after Name is set, because the save path is built from Name. A missing or
            ' damaged file only logs and leaves the trackers empty.
            LoadTrackingDataFromSave()
        End Sub


        Public Shared Function CreateNewMonitorDef(ByVal name As String, ByVal address As String, ByVal port As Integer, _
                                            ByVal action As Integer, ByVal interval As Integer, ByVal dataIn As String, _
                                            ByVal dataOut As String, ByVal alertType As Integer, ByVal dataCollection As Boolean, _
                                            ByVal version As UInt32, Optional ByVal deviceId As Integer = 0) As MonitorDef
            ' Factory for new monitors: the state code -1 (installing) and a fail count of 0.
            Return New MonitorDef(name, address, port, action, interval, dataIn, dataOut, alertType, -1, dataCollection, version, deviceId, 0)
        End Function


        Public Address As String
        Public Port As Integer
        Public Action As MeldeLix.Constants.modEnums.Actions
        Public DataIn As String
        Public DataOut As String
        Public Comparer As EvvaLinComparer.Comparers
        Public Name As String
        Public Interval As Integer
        Public LastScan As Date
        Public DataCollector As Boolean
        Public AlertType As Integer
        ''' <summary>
        ''' Counts repeated failures or warnings for alert thresholds. The state classes set it, and
        ''' the installing transitions set it to -1.
        ''' </summary>
        Public FailCount As Integer
        Public Running As Boolean
        Public LastResult As String
        Public LastRetrievedData As String = ""
        Public LastRetrievedDataTime As Date
        Public IsTest As Boolean = False
        Public SmoothingConstant As Double = _SMOOTHING_CONSTANT
        Public EvaluateExpression As Boolean = False

        ''' <summary>
        ''' Guards DataTrackingDictionary. Each tracker's point queue also locks itself inside
        ''' MonitorTendingDataTracker.
        ''' </summary>
        Public TrackingDataLockObject As Object = New Object()
        ''' <summary>
        ''' Starting at the year 2000 makes the first CheckTimeSaveTracking after construction write
        ''' the file at once. Later saves compare this value with UtcNow.
        ''' </summary>
        Public LastTrackingDataSave As Date = New Date(2000, 1, 1)
        Public DeviceId As Integer = 0

        ''' <summary>
        ''' Keys: 0 for the overall tracker, 1 to 24 for the hour of day (GetDailyTrackingIndex) and
        ''' 25 to 192 for the hour of week (GetWeeklyTrackingIndex). Entries are created on demand
        ''' by GetTrackingDataTracker.
        ''' </summary>
        Public DataTrackingDictionary As New System.Collections.Generic.Dictionary(Of Integer, MonitorTendingDataTracker)
        Public ValueToUse As MonitorDef.ValueToUseType
        Public LanguageOverrides As New System.Collections.Generic.Dictionary(Of String, String)
        Public ResultType As EvvaLinComparer.ValueType = MeldeLix.Utilities.EvvaLinComparer.ValueType.StringValue
        Public DataInCulture As System.Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ''' <summary>
        ''' Set by ChangeState whenever the state code or FailCount changes.
        ''' </summary>
        Public NeedRegistrySave As Boolean = False
        Public Property LastAlertTimestamp As Date = Date.Now

        Public ReadOnly OriginalDataIn As String

        ''' <summary>
        ''' Display names for the same integer codes that MonitorDefState.Create accepts. Codes
        ''' outside this table are shown through NetMon_UnknownState.
        ''' </summary>
        Private Shared _monitorStateNames As Generic.Dictionary(Of Integer, String) = New Generic.Dictionary(Of Integer, String) From { _
            {-2, StringConstants.NetMon_DataCollectionOnly_State}, _
            {-1, StringConstants.Installing}, _
            {0, StringConstants.NetMon_Success_State}, _
            {2, StringConstants.NetMon_Warning_State}, _
            {1, StringConstants.Failed}, _
            {-3, StringConstants.NetMon_NA_State}}


        Public Sub SetLastRetrievedData(argValue As String)
            LastRetrievedData = argValue
            ' The timestamp is UTC, unlike the local Date.Now used for trending sample dates.
            LastRetrievedDataTime = Date.UtcNow
        End Sub


        ''' <summary>
        ''' Records one sample in the overall, current-hour and current-weekday-hour trackers, then
        ''' saves to disk if an hour has passed since the last save. The smoothing coefficient is
        ''' chosen as follows: a negative SmoothingConstant disables trending; one above 1 uses the
        ''' registry default when present and within 0 to 1, and otherwise 0.5; any other value is
        ''' used as given. For example, 0.3 is used directly, while the default of 2.0 leads to the
        ''' registry default or 0.5.
        ''' </summary>
        Public Sub UpdateTrendingData(argDataValue As String)
            Try
                Dim smoothConstant As Double = 0.5
                ' When the string-table-named registry key exists, the method returns before
                ' recording anything.
                If Diagnostics2.RegistryAccess.SafeCheckKey(StringTable.GetString(7239)) Then
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "UpdateTrendingData - Registry default smoothing coefficient detected.")
                    Exit Sub
                End If

                Dim dataValue As Double
                ' A failed parse is only logged. dataValue keeps 0, and that 0 goes on to be
                ' recorded below.
                If Not Double.TryParse(argDataValue, dataValue) Then
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "UpdateTrendingData - Monitor, " & Me.Name & ", data value, " & argDataValue)
                End If

                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "UpdateTrendingData - Monitor, " & Me.Name & ", data value: " & dataValue)

                If SmoothingConstant < 0 Then
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "UpdateTrendingData - Trending is disabled on Monitor, " & Me.Name)
                    Exit Sub
                End If

                If SmoothingConstant > 1 Then
                    If Diagnostics2.RegistryAccess.SafeCheckKey(StringConstants.Reg_NM_DefaultSmoothingCoeff) Then
                        Try
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "UpdateTrendingData - Registry default smoothing coefficient value(" & Diagnostics2.RegistryAccess.SafeGetValue(StringConstants.Reg_NM_DefaultSmoothingCoeff))
                            ' TryParse sets smoothConstant to 0 when the registry text does not
                            ' parse. 0 lies within range, so such a sample leaves the smoothed
                            ' value unchanged.
                            Double.TryParse(Diagnostics2.RegistryAccess.SafeGetValue(StringConstants.Reg_NM_DefaultSmoothingCoeff), smoothConstant)
                            ' A registry value outside 0 to 1 falls back to 0.5.
                            If ((smoothConstant < 0) OrElse (smoothConstant > 1)) Then
                                smoothConstant = 0.5
                            End If
                        Catch ex As Exception
                            Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "**UpdateTrendingData: " & ex.Message)
                        End Try
                    Else
                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "UpdateTrendingData - No Registry override for smoothing coefficient, using internal default")
                        smoothConstant = 0.5
                    End If
                Else
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "UpdateTrendingData - Using instance defined smoothing coeffieient ")
                    smoothConstant = Me.SmoothingConstant
                End If

                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "UpdateTrendingData - Monitor, " & Me.Name & ", smoothing coefficient: " & smoothConstant)

                ' Tuesday at 14:05, for example, feeds tracker 0, hourly tracker 15 (14 + 1) and
                ' weekly tracker 87 (72 + 14 + 1).
                AddDataPoint(0, dataValue, smoothConstant)
                AddDataPoint(GetDailyTrackingIndex(), dataValue, smoothConstant)
                AddDataPoint(GetWeeklyTrackingIndex(), dataValue, smoothConstant)

                CheckTimeSaveTracking()

            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "**UpdateTrendingData: " & ex.Message)
            End Try

        End Sub


        Private Sub CheckTimeSaveTracking()
            ' 3600 seconds, so the file is rewritten at most once an hour while samples keep
            ' arriving.
            If (DateTime.UtcNow - LastTrackingDataSave).TotalSeconds > 3600 Then
                SaveTrackingDataToDisk()
            End If
        End Sub

        Private Function GetTrackingSavePath() As String
            ' One XML file per monitor, named after Name, under a string-table folder within
            ' Settings.BasePath. Two monitors with the same Name share a file.
            Return SystemTasks.ExpandEvvaLinPath(Settings.BasePath & StringTable.GetString(7866) & Name & ".xml")
        End Function

        ''' <summary>
        ''' Writes one element per existing tracker. Each element has attributes for the index,
        ''' smoothed, max and min values, plus a SampleDateN and DataPointN pair for each queued
        ''' point. The document is built under the lock and written to disk after the lock is
        ''' released.
        ''' </summary>
        Private Sub SaveTrackingDataToDisk()
            Try
                Dim xmlDoc As New System.Xml.XmlDocument()
                Dim root As System.Xml.XmlElement

                root = xmlDoc.CreateElement(MonitorTrendingDataNodeName)
                xmlDoc.AppendChild(root)

                Dim currentAttribute As System.Xml.XmlAttribute
                Dim queueData As List(Of TrendingDataPoint)
                Dim dataTracker As MonitorTendingDataTracker
                Dim dataTrackerElement As System.Xml.XmlElement
                Dim index As Integer

                SyncLock TrackingDataLockObject
                    For trackIndex = 0 To 193
                        If DataTrackingDictionary.ContainsKey(trackIndex) Then
                            dataTracker = DataTrackingDictionary(trackIndex)

                            dataTrackerElement = xmlDoc.CreateElement(Constants.MonitorTrackingIndexNodeName)
                            root.AppendChild(dataTrackerElement)

                            currentAttribute = xmlDoc.CreateAttribute(Constants.MonitorTrackingIndexString)
                            currentAttribute.Value = trackIndex.ToString()
                            dataTrackerElement.Attributes.Append(currentAttribute)


                            currentAttribute = xmlDoc.CreateAttribute(SmoothedValueAttributeName)
                            currentAttribute.Value = dataTracker.SmoothedValue.ToString()
                            dataTrackerElement.Attributes.Append(currentAttribute)

                            currentAttribute = xmlDoc.CreateAttribute(MaxValueAttributeName)
                            currentAttribute.Value = dataTracker.MaxValue.ToString()
                            dataTrackerElement.Attributes.Append(currentAttribute)

                            currentAttribute = xmlDoc.CreateAttribute(MinValueAttributeName)
                            currentAttribute.Value = dataTracker.MinValue.ToString()
                            dataTrackerElement.Attributes.Append(currentAttribute)

                            queueData = dataTracker.GetListOfQueuedData()
                            index = 0
                            For Each dataPoint In queueData
                                currentAttribute = xmlDoc.CreateAttribute(SampleDateAttributeName & index.ToString())
                                ' Dates and numbers are written with current-culture ToString.
                                ' LoadTrackingDataFromSave reads them back with CDate and CDbl,
                                ' which also use the current culture.
                                currentAttribute.Value = dataPoint.SampleDate.ToString()
                                dataTrackerElement.Attributes.Append(currentAttribute)

                                currentAttribute = xmlDoc.CreateAttribute(DataPointAttributeName & index.ToString())
                                currentAttribute.Value = dataPoint.Value.ToString()
                                dataTrackerElement.Attributes.Append(currentAttribute)

                                index += 1
                            Next
                        End If
                    Next
                End SyncLock

                xmlDoc.Save(GetTrackingSavePath())
            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                AgentMaintenance.WriteLog(LogStrings.FailedToSaveTracking & ex.Message, True, False)
            End Try

            ' The timestamp is updated even when the save failed, so a failing disk is retried at
            ' most once an hour rather than on every sample.
            LastTrackingDataSave = Date.UtcNow
        End Sub


        ''' <summary>
        ''' Rebuilds the trackers from the file written by SaveTrackingDataToDisk. Each element is
        ''' read in its own Try, so one bad element is skipped and the rest still load.
        ''' </summary>
        Private Sub LoadTrackingDataFromSave()
            Try
                Dim xmlDoc As New System.Xml.XmlDocument
                Dim trackingPath = GetTrackingSavePath()

                If IO.File.Exists(trackingPath) Then
                    ' With no resolver set, the document loads without fetching external DTDs or
                    ' entities.
                    xmlDoc.XmlResolver = Nothing
                    xmlDoc.Load(trackingPath)
                Else
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "No saved Monitor Tracking data found. Expected at '" & trackingPath & "'")
                    Return
                End If

                Dim root As System.Xml.XmlElement = xmlDoc.DocumentElement
                Dim currentAttribute As System.Xml.XmlAttribute
                Dim dataTrackIndex As Integer
                Dim dataTracker As MonitorTendingDataTracker
                Dim sampleDate As Date
                Dim sampleValue As Double


                SyncLock TrackingDataLockObject
                    For Each dataTrackerElement As System.Xml.XmlNode In root
                        Try
                            currentAttribute = dataTrackerElement.Attributes(Constants.MonitorTrackingIndexString)
                            If currentAttribute IsNot Nothing Then
                                dataTrackIndex = CInt(currentAttribute.Value)
                                ' Indices outside 0 to 193 are ignored. The tracker is created if
                                ' it does not exist yet.
                                If (dataTrackIndex >= 0) AndAlso (dataTrackIndex <= 193) Then
                                    dataTracker = GetTrackingDataTracker(dataTrackIndex)

                                    ' Load the 10 data points
                                    For index = 0 To 9
                                        currentAttribute = dataTrackerElement.Attributes(SampleDateAttributeName & index.ToString())
                                        If currentAttribute IsNot Nothing Then
                                            sampleDate = CDate(currentAttribute.Value)

                                            currentAttribute = dataTrackerElement.Attributes(DataPointAttributeName & index.ToString())
                                            If currentAttribute IsNot Nothing Then
                                                sampleValue = CDbl(currentAttribute.Value)
                                                ' Replaying with a smoothing constant of 0 rebuilds
                                                ' the queue and the max and min, and leaves the
                                                ' smoothed value at the first point. The saved
                                                ' Smoothed, Max and Min attributes then overwrite
                                                ' all three.
                                                dataTracker.AddDataPoint(sampleValue, 0, sampleDate)
                                            End If
                                        End If
                                    Next

                                    currentAttribute = dataTrackerElement.Attributes(SmoothedValueAttributeName)
                                    If currentAttribute IsNot Nothing Then
                                        dataTracker.SmoothedValue = CDbl(currentAttribute.Value)
                                    End If

                                    currentAttribute = dataTrackerElement.Attributes(MaxValueAttributeName)
                                    If currentAttribute IsNot Nothing Then
                                        dataTracker.MaxValue = CDbl(currentAttribute.Value)
                                    End If
                                    currentAttribute = dataTrackerElement.Attributes(MinValueAttributeName)
                                    If currentAttribute IsNot Nothing Then
                                        dataTracker.MinValue = CDbl(currentAttribute.Value)
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name, trackingPath)
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "No saved Monitor Tracking data found. Expected at '" & trackingPath & "', ")
                        End Try
                    Next
                End SyncLock
            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                AgentMaintenance.WriteLog(LogStrings.FailedToLoadTracking & ex.Message, True, False)
            End Try
        End Sub


        ''' <summary>
        ''' Returns the tracker for the index, creating and storing an empty one when absent.
        ''' Read-only callers such as CompareResult and GetDataInText therefore also add trackers,
        ''' and those trackers are later saved and uploaded.
        ''' </summary>
        Public Function GetTrackingDataTracker(argIndex As Integer) As MonitorTendingDataTracker
            SyncLock TrackingDataLockObject
                Dim trackingData As MonitorTendingDataTracker
                If DataTrackingDictionary.ContainsKey(argIndex) Then
                    trackingData = DataTrackingDictionary(argIndex)
                Else
                    trackingData = New MonitorTendingDataTracker()
                    DataTrackingDictionary.Add(argIndex, trackingData)
                End If

                Return trackingData
            End SyncLock
        End Function


        ''' <summary>
        ''' Clears only the in-memory trackers. The saved XML file remains until the next save
        ''' overwrites it.
        ''' </summary>
        Public Sub ClearTrackingData()
            SyncLock TrackingDataLockObject
                DataTrackingDictionary.Clear()
            End SyncLock
        End Sub


        ''' <summary>
        ''' Errors are logged instead of thrown, so UpdateTrendingData still feeds the remaining
        ''' trackers when one fails.
        ''' </summary>
        Private Sub AddDataPoint(ByVal argDataIndex As Integer, ByVal argValue As Double, ByVal argSmoothingConstant As Double)
            Try
                GetTrackingDataTracker(argDataIndex).AddDataPoint(argValue, argSmoothingConstant, Date.Now)
            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "AddDataPoint Error: " & ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Stores one tracker under HKLM, below the storage key, in subkeys for the monitor Name
        ''' and the tracker index. All numbers and dates are written as strings. Value names are
        ''' built from Reg_NetMonData with a value or date tag and the point position, the same
        ''' names ReadTrackingDataFromRegistry looks up.
        ''' </summary>
        Private Sub SaveTrackingIndexData(ByVal argTrackingIndex As Integer, argData As MonitorTendingDataTracker)
            Try
                Dim regValue As String
                Dim sysReg As RegistryKey

                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, StringTable.GetString(4451) & Name & StringTable.GetString(4353) & argTrackingIndex.ToString())
                sysReg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Constants.Reg_NetMonStorage)
                sysReg = sysReg.CreateSubKey(Name)
                sysReg = sysReg.CreateSubKey(argTrackingIndex.ToString())

                sysReg.SetValue(Constants.Reg_NetMonSmoothed, argData.SmoothedValue.ToString(), Microsoft.Win32.RegistryValueKind.String)
                sysReg.SetValue(Constants.Reg_NetMonMax, argData.MaxValue.ToString(), Microsoft.Win32.RegistryValueKind.String)
                sysReg.SetValue(Constants.Reg_NetMonMin, argData.MinValue.ToString(), Microsoft.Win32.RegistryValueKind.String)

                Dim index As Integer = 0
                For Each dataPoint In argData.GetListOfQueuedData()
                    regValue = String.Format(Constants.Reg_NetMonData, Constants.Reg_NetMonValue, index)
                    sysReg.SetValue(regValue, dataPoint.Value, Microsoft.Win32.RegistryValueKind.String)

                    regValue = String.Format(Constants.Reg_NetMonData, Constants.Reg_NetMonDate, index)
                    sysReg.SetValue(regValue, dataPoint.SampleDate, Microsoft.Win32.RegistryValueKind.String)

                    index += 1
                Next

                sysReg.Close()
                sysReg = Nothing
            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, "** SavetrackingIndexData failed: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Loads every tracker stored in the registry for this monitor. Each subkey name is parsed
        ''' as the tracker index, so a non-numeric subkey name throws and ends the whole read at the
        ''' outer Catch. Points are replayed first, and the stored smoothed, max and min values then
        ''' overwrite what the replay computed.
        ''' </summary>
        Public Sub ReadTrackingDataFromRegistry()
            Try
                Dim index As Integer = 0
                Dim valueName As String
                Dim DateValue As Date
                Dim DataValue As Double
                Dim trackingSubKey As RegistryKey
                Dim defaultDate As Date = New Date(2000, 1, 1)
                ' This text is the default for a missing date value. It parses back to the year
                ' 2000 and fails the Year > 2010 test, so empty slots are skipped.
                Dim defaultDateText As String = defaultDate.ToString()

                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, StringTable.GetString(4679) & Name)
                Dim sysReg As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & Constants.Reg_NetMonStorage)
                sysReg = sysReg.CreateSubKey(Name)

                For Each currentTrackinfIndex In sysReg.GetSubKeyNames()
                    Dim trackingData As MonitorTendingDataTracker = GetTrackingDataTracker(CInt(currentTrackinfIndex))

                    trackingSubKey = sysReg.CreateSubKey(currentTrackinfIndex)
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, StringTable.GetString(4634) & trackingSubKey.ToString())

                    For index = 0 To 9 ' We only save the last 10 data points
                        valueName = String.Format(Constants.Reg_NetMonData, Constants.Reg_NetMonDate, index)
                        DateValue = Convert.ToDateTime(trackingSubKey.GetValue(valueName, defaultDateText))

                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, StringTable.GetString(4622) & DateValue.ToString())
                        If (DateValue.Year > 2010) Then
                            valueName = String.Format(Constants.Reg_NetMonData, Constants.Reg_NetMonValue, index)

                            DataValue = Convert.ToDouble(trackingSubKey.GetValue(valueName, 0.0))

                            trackingData.AddDataPoint(DataValue, 0, DateValue)
                        End If
                    Next
                    trackingData.SmoothedValue = CDbl(trackingSubKey.GetValue(Constants.Reg_NetMonSmoothed, 0.0))
                    trackingData.MaxValue = CDbl(trackingSubKey.GetValue(Constants.Reg_NetMonMax, 0.0))
                    trackingData.MinValue = CDbl(trackingSubKey.GetValue(Constants.Reg_NetMonMin, 0.0))

                    trackingSubKey.Close()
                    trackingSubKey = Nothing
                Next

                sysReg.Close()
                sysReg = Nothing
            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "", Me.Name)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.Errors, StringTable.GetString(4845) & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Hours 0 to 23 map to 1 to 24, leaving 0 for the overall tracker. For example, 00:30
        ''' gives 1 and 23:59 gives 24.
        ''' </summary>
        Public Function GetDailyTrackingIndex() As Integer
            Return DateTime.Now.Hour + 1
        End Function


        ''' <summary>
        ''' Weekday blocks of 24 start at 25. Sunday 00:xx gives 25 and Saturday 23:xx gives 192, so
        ''' the weekly trackers never overlap the hourly ones. The Else branch would return the
        ''' overall index 0.
        ''' </summary>
        Public Function GetWeeklyTrackingIndex() As Integer
            Select Case DateTime.Now.DayOfWeek()
                Case DayOfWeek.Sunday
                    Return 24 + Now.Hour + 1
                Case DayOfWeek.Monday
                    Return 48 + Now.Hour + 1
                Case DayOfWeek.Tuesday
                    Return 72 + Now.Hour + 1
                Case DayOfWeek.Wednesday
                    Return 96 + Now.Hour + 1
                Case DayOfWeek.Thursday
                    Return 120 + Now.Hour + 1
                Case DayOfWeek.Friday
                    Return 144 + Now.Hour + 1
                Case DayOfWeek.Saturday
                    Return 168 + Now.Hour + 1
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Builds the packed DataIn form that the MonitorDef constructor unpacks. Packing happens
        ''' only for an expression, a supplied overrides dictionary or a non-string result type.
        ''' Otherwise argDataIn is returned unchanged, and a non-default coefficient or value to use
        ''' on its own is then not stored.
        ''' </summary>
        Public Shared Function PackMonitorInformation(argDataIn As String, argCoefficient As Double, argIsExpression As Boolean, _
                                                      Optional ByVal argValueToUse As Integer = 0, _
                                                      Optional ByVal argLanguageOverrides As Dictionary(Of String, String) = Nothing, _
                                                      Optional ByVal resultType As EvvaLinComparer.ValueType = EvvaLinComparer.ValueType.StringValue) As String
            If argIsExpression OrElse argLanguageOverrides IsNot Nothing OrElse resultType <> EvvaLinComparer.ValueType.StringValue Then
                Dim langOverridesString As String

                If argLanguageOverrides Is Nothing Then
                    langOverridesString = StringConstants.EmptyString
                Else
                    Dim langOverrides As New Text.StringBuilder
                    ' The flag turns True after the first entry is written, so "|!*|" goes between
                    ' entries and never in front of the first.
                    Dim first As Boolean = False
                    For Each langKey In argLanguageOverrides.Keys
                        If first Then
                            langOverrides.Append("|!*|")
                        End If
                        langOverrides.Append(langKey)
                        ' The constructor splits each override pair on "|", so this separator must
                        ' produce that character for the overrides to be read back.
                        langOverrides.Append(CStr(NetMonDatainSeparatorChar))
                        langOverrides.Append(StringUtilities.EvvaLinStringEncode(argLanguageOverrides.Item(langKey)))
                        first = True
                    Next
                    langOverridesString = Convert.ToBase64String(Text.Encoding.Unicode.GetBytes(langOverrides.ToString))
                End If
                ' Six arguments fill a string-table format: the coefficient in the invariant
                ' culture, the flag, the encoded DataIn, the value to use, the base64 overrides
                ' and the numeric result type. The constructor reads these back by position from a
                ' "|" split.
                Dim dataInText As String = String.Format(StringTable.GetString(4740), _
                             argCoefficient.ToString(CultureInfo.CreateSpecificCulture(StringConstants.Invariant_Culture)), _
                             argIsExpression.ToString(), _
                             StringUtilities.EvvaLinStringEncode(argDataIn), _
                             argValueToUse, langOverridesString, CInt(resultType))
                ' UTF-16 bytes, then base64, with the indicator in front. This mirrors the check
                ' and decode at the start of the constructor's parse.
                PackMonitorInformation = StringConstants.NetMon_BASE64_Indicator & Convert.ToBase64String(Text.Encoding.Unicode.GetBytes(dataInText))
            Else
                PackMonitorInformation = argDataIn
            End If

        End Function
        ''' <summary>
        ''' A negative coefficient is also the test UpdateTrendingData uses to skip trending.
        ''' </summary>
        Public Shared Function IsTrendingDisabled(argCoefficient As Double) As Boolean
            Return argCoefficient < 0
        End Function
        ''' <summary>
        ''' A coefficient above 1 is also what makes UpdateTrendingData use the registry default or
        ''' 0.5.
        ''' </summary>
        Public Shared Function IsTrendingUsingTemplateSettings(argCoefficient As Double) As Boolean
            Return argCoefficient > 1
        End Function

        Public Function GetStateText() As String
            Return GetStateName(CurrentState)
        End Function

        Public Shared Function GetStateName(ByVal state As Integer) As String
            Dim retVal As String = String.Empty
            ' Codes outside the table produce the NetMon_UnknownState text with the code filled
            ' in, rather than an exception.
            If Not _monitorStateNames.TryGetValue(state, retVal) Then
                retVal = String.Format(StringConstants.NetMon_UnknownState, state)
            End If
            Return retVal
        End Function

        ''' <summary>
        ''' The first call creates the state object through Create. Later calls go through
        ''' ChangeState on the existing object, which can replace Monitor.State itself. Both paths
        ''' throw ArgumentException for codes they do not handle.
        ''' </summary>
        Public Shared Sub SetState(ByRef monitor As MonitorDef, ByVal state As Integer)
            If monitor.State Is Nothing Then
                monitor.State = MonitorDefState.Create(monitor, state)
            Else
                monitor.State.ChangeState(state)
            End If
        End Sub

        Public Shared Function IsNormalState(state As Integer) As Boolean
            ' Success (0) and data-collection-only (-2) count as normal. The typed overload below
            ' checks the matching classes.
            Return (state = 0) OrElse (state = -2)
        End Function

        Public Shared Function IsNormalState(state As MonitorDefState) As Boolean
            Return TypeOf (state) Is SuccessState OrElse TypeOf (state) Is DataCollectionOnlyState
        End Function

        Public Shared Function IsErrorState(state As Integer) As Boolean
            ' Failure (1) and warning (2) are the error codes. They correspond to FailureState and
            ' WarningState in the overload below.
            Return (state = 1) OrElse (state = 2)
        End Function

        Public Shared Function IsErrorState(state As MonitorDefState) As Boolean
            Return TypeOf state Is FailureState OrElse TypeOf state Is WarningState
        End Function

        Public Shared Function IsInstallingState(state As Integer) As Boolean
            Return state = -1
        End Function

        Public Shared Function IsInstallingState(state As MonitorDefState) As Boolean
            Return TypeOf state Is InstallingState
        End Function

        Public Shared Function IsNormalOrInstalling(state As Integer) As Boolean
            ' Normal codes plus installing (-1), which is every code except failure and warning
            ' among the known ones.
            Return IsNormalState(state) OrElse IsInstallingState(state)
        End Function

        Public Shared Function IsNormalOrInstalling(state As MonitorDefState) As Boolean
            Return IsNormalState(state) OrElse IsInstallingState(state)
        End Function

#Region "Retrieval of values from the various sources"
        ' Functions called from the results in the value comparision

        Private Shared Function NormalizeValue(ByVal value As String, ByVal valueType As EvvaLinComparer.ValueType, ByVal valueComparer As EvvaLinComparer.Comparers) As String
            ' String values and value type 2 pass through untouched. For the other types the
            ' result depends on the comparer: Is_Between converts the low and high limits;
            ' BigString_Is decodes, converts and re-encodes three constraint values; the
            ' One_Is_Between pair converts every delimited part; any other comparer converts the
            ' whole value through ConvertTypeToString.
            Select Case valueType
                Case EvvaLinComparer.ValueType.StringValue, CType(2, EvvaLinComparer.ValueType)
                    Return value
                Case Else
                Select Case valueComparer
                    Case EvvaLinComparer.Comparers.Is_Between
                        ' Without the delimiter the value is returned unconverted. Only the parts
                        ' before and after the first delimiter are rebuilt through the
                        ' string-table format.
                        If value.IndexOf(EvvaLinComparer.BetweenDelimiter) > -1 Then
                            Dim values As String() = Split(value, EvvaLinComparer.BetweenDelimiter)
                            Dim normLowLimit As String = ConvertTypeToString(values(0), valueType)
                            Dim normHighLimit As String = ConvertTypeToString(values(1), valueType)
                            Return String.Format(StringTable.GetString(4939), normLowLimit, normHighLimit)
                        End If
                        Return value
                    Case EvvaLinComparer.Comparers.BigString_Is
                        Dim values As String() = value.Split("|"c)
                        ' A BigString value needs six "|" fields: three pairs of a comparer number
                        ' and an encoded value. With fewer fields the value is returned as is.
                        If values.Length < 6 Then
                            Return value
                        End If
                        Dim inputConstrainRelationShip As EvvaLinComparer.Comparers = CInt(values(0))
                        Dim criticalConstrainRelationShip As EvvaLinComparer.Comparers = CInt(values(2))
                        Dim failConstrainRelationShip As EvvaLinComparer.Comparers = CInt(values(4))
                        Dim inputConstrainValue As String = StringUtilities.EvvaLinStringDecode(values(1))
                        Dim criticalConstrainValue As String = StringUtilities.EvvaLinStringDecode(values(3))
                        Dim failConstrainValue As String = StringUtilities.EvvaLinStringDecode(values(5))
                        inputConstrainValue = ConvertTypeToString(inputConstrainValue, valueType)
                        criticalConstrainValue = ConvertTypeToString(criticalConstrainValue, valueType)
                        failConstrainValue = ConvertTypeToString(failConstrainValue, valueType)
                        Return String.Format(StringConstants.BigString_Evaluate_Pattern, _
                                             CInt(inputConstrainRelationShip), StringUtilities.EvvaLinStringEncode(inputConstrainValue), _
                                             CInt(criticalConstrainRelationShip), StringUtilities.EvvaLinStringEncode(criticalConstrainValue), _
                                             CInt(failConstrainRelationShip), StringUtilities.EvvaLinStringEncode(failConstrainValue))
                    Case EvvaLinComparer.Comparers.One_Is_Between_The_Other, EvvaLinComparer.Comparers.One_Is_Not_Between_The_Other
                        Dim values As String() = Split(value, EvvaLinComparer.BetweenDelimiter)
                        Dim sb As New Text.StringBuilder()
                        For counter As Integer = 0 To (values.Length - 1)
                            values(counter) = ConvertTypeToString(values(counter), valueType)
                        Next
                        Return String.Join(EvvaLinComparer.BetweenDelimiter, values)

                End Select

            End Select

            Return ConvertTypeToString(value, valueType)
        End Function

        ''' <summary>
        ''' Parses the value in the invariant culture and writes it back in the current culture, so
        ''' the comparison side receives text in the current culture's format. For example, "1234.5"
        ''' becomes "1234,5" under a culture that uses a decimal comma. Text that cannot be parsed,
        ''' and other types, are returned unchanged.
        ''' </summary>
        Private Shared Function ConvertTypeToString(ByVal Value As String, ByVal valueType As EvvaLinComparer.ValueType) As String
            Select Case valueType
                Case EvvaLinComparer.ValueType.NumericValue
                    Dim result As Double = 0.0
                    ' NumberStyles.Any accepts thousands separators, currency symbols and
                    ' exponents in the invariant format before the number is reformatted.
                    If Double.TryParse(Value, NumberStyles.Any, CultureInfo.CreateSpecificCulture(StringConstants.Invariant_Culture), result) Then
                        Return result.ToString()
                    End If
                Case EvvaLinComparer.ValueType.DateValue
                    Dim Convertedvalue As DateTime
                    If DateTime.TryParse(Value, CultureInfo.CreateSpecificCulture(StringConstants.Invariant_Culture).DateTimeFormat, System.Globalization.DateTimeStyles.None, Convertedvalue) Then
                        Return Convertedvalue.ToString()
                    End If
                Case Else
                Return Value
            End Select
            Return Value
        End Function

#End Region

        Public Shared Sub ParseMonitorInstallStringUnsafe(ByVal installString As String, ByRef monitorId As String, ByRef monitorWhere As String, _
                                          ByRef monitorWhat As Integer, ByRef monitorCheckAction As Integer, _
                                          ByRef monitorInterval As Integer, ByRef monitorComparorData As String, _
                                          ByRef monitorDataOut As String, ByRef monitorAlertStyle As Integer, _
                                          ByRef monitorDataCollector As Boolean, ByRef monitorDeviceId As Integer, _
                                          ByRef monitorVersion As UInt32)
            ' Appending "||" adds two empty trailing fields. When the nine required fields (0 to
            ' 8) are present, fields 9 and 10 therefore always exist, and the Length checks below
            ' pass. An empty device ID or version makes TryParse leave 0.
            Dim dataParts As String() = (installString & "||").Split("|"c)

            monitorId = dataParts(0)
            monitorWhere = dataParts(1)
            ' A non-numeric field 2 becomes 0. Fields 3, 4 and 7 are converted implicitly and
            ' throw on non-numeric text, and field 8 must be Boolean text.
            monitorWhat = CInt(IIf(IsNumeric(dataParts(2)), dataParts(2), 0))
            monitorCheckAction = dataParts(3)
            monitorInterval = dataParts(4)
            monitorComparorData = dataParts(5)
            monitorDataOut = dataParts(6)
            monitorAlertStyle = dataParts(7)
            monitorDataCollector = CBool(dataParts(8))
            monitorDeviceId = 0
            monitorVersion = 0

            If (dataParts.Length >= 10) Then
                Integer.TryParse(dataParts(9), monitorDeviceId)
            End If
            If (dataParts.Length >= 11) Then
                UInt32.TryParse(dataParts(10), monitorVersion)
            End If
        End Sub

        Public Shared Function CreateMonitorInstallParameterString(ByVal monitorId As String, ByVal monitorWhere As String, _
                                          ByVal monitorWhat As String, ByVal monitorCheckAction As Integer, _
                                          ByVal monitorInterval As Integer, ByVal monitorComparor As String, _
                                          ByVal monitorDataIn As String, ByVal monitorDataOut As String, _
                                          ByVal monitorAlertStyle As Integer, ByVal monitorDataCollector As Boolean, _
                                          ByVal monitorDeviceId As Integer, ByVal monitorVersion As UInt32) As String
            ' DataIn is encoded, and line breaks in DataOut are replaced with the marker that the
            ' MonitorDef constructor turns back into line breaks.
            Return String.Format(StringTable.GetString(4966), _
                                     monitorId, monitorWhere, monitorWhat, monitorCheckAction,
                                     monitorInterval, monitorComparor, StringUtilities.EvvaLinStringEncode(monitorDataIn),
                                     monitorDataOut.Replace(StringConstants.UDPCRLF, EvvaLinStrings.UDPCRLFReplace),
                                     monitorAlertStyle, monitorDataCollector, monitorDeviceId, monitorVersion)
        End Function

        ''' <summary>
        ''' Joins each key and version as "key::version" with commas. For example, {3: 7, 10: 2}
        ''' becomes "3::7,10::2". The sorted dictionary keeps the order stable, so equal sets always
        ''' give the same text. A Nothing dictionary returns Nothing.
        ''' </summary>
        Public Shared Function GenerateMonitorVersionStateStringUnsafe(ByVal sortedMonitorVersionDict As SortedDictionary(Of Integer, UInt32)) As String
            If (sortedMonitorVersionDict Is Nothing) Then
                Return Nothing
            End If
            Dim monitorHashString As Text.StringBuilder = New Text.StringBuilder()

            For Each kvp As KeyValuePair(Of Integer, UInt32) In sortedMonitorVersionDict
                monitorHashString.Append(String.Format("{0}::{1},", kvp.Key, kvp.Value))
            Next
            Return monitorHashString.ToString().TrimEnd(","c)
        End Function

        Public Shared Function GenerateMonitorVersionStateHashUnsafe(ByVal sortedMonitorVersionDict As SortedDictionary(Of Integer, UInt32)) As String
            Return GenerateMonitorVersionStateHashUnsafe(GenerateMonitorVersionStateStringUnsafe(sortedMonitorVersionDict))
        End Function

        Public Shared Function GenerateMonitorVersionStateHashUnsafe(ByVal monitorVersionStateString As String) As String
            Dim labHash As New MeldeLix.Utilities.EvvaLinHash()
            ' The text is hashed as ASCII bytes. Each digest byte is then formatted with
            ' BytesToHashSubstringFormat and appended in order.
            labHash.ComputeHash(Text.Encoding.ASCII.GetBytes(monitorVersionStateString))
            Dim monitorHash As New Text.StringBuilder(32)

            For Each b As Byte In labHash.GetDigestBytes()
                monitorHash.Append(b.ToString(StringConstants.BytesToHashSubstringFormat))
            Next
            Return monitorHash.ToString()
        End Function

        ''' <summary>
        ''' Without EvaluateExpression, DataIn is returned as is. Otherwise DataIn is evaluated as
        ''' an equation over a variable table, and the numeric result is returned as text.
        ''' Exceptions are not caught here; CompareResult treats them as a passed check.
        ''' </summary>
        Function GetDataInText(ByVal argSampleValue As String) As String
            Dim retval As String = Me.DataIn
            If EvaluateExpression Then
                Dim variables As New Hashtable
                ' Test monitors get fixed variable values, so an expression can be tried without
                ' any trending history.
                If Me.IsTest Then
                    With variables
                        .Add(StringConstants.NM_Max, 10)
                        .Add(StringConstants.NM_Min, 1)
                        .Add(StringConstants.NM_Coeff, 7)
                        .Add(StringConstants.NM_Avg, 5)
                        .Add(StringConstants.NM_Max_Daily, 110)
                        .Add(StringConstants.NM_Min_Daily, 101)
                        .Add(StringConstants.NM_Coeff_Daily, 107)
                        .Add(StringConstants.NM_Max_Weekly, 210)
                        .Add(StringConstants.NM_Min_Weekly, 201)
                        .Add(StringConstants.NM_Coeff_Weekly, 207)
                        .Add(StringConstants.NM_Value_Size, 8)
                        .Add(StringConstants.NM_Value, 75)
                    End With
                Else
                    ' The sample is added as the raw string. Tracker statistics are added only for
                    ' trackers that hold at least 5 points, so early on an expression that refers
                    ' to them has those names undefined.
                    variables.Add(StringConstants.NM_Value, argSampleValue)

                    Dim trackerData As MonitorTendingDataTracker = GetTrackingDataTracker(0)
                    If (trackerData.GetDataPointCount() >= 5) Then
                        variables.Add(StringConstants.NM_Max, trackerData.MaxValue)
                        variables.Add(StringConstants.NM_Min, trackerData.MinValue)
                        variables.Add(StringConstants.NM_Coeff, trackerData.SmoothedValue)
                        ' GetAverage(-1) averages every queued point, up to the last 10, while
                        ' GetAverage(5) averages only the newest five.
                        variables.Add(StringConstants.NM_Avg, trackerData.GetAverage(-1))
                        variables.Add(StringConstants.NM_Avg5, trackerData.GetAverage(5))
                    End If

                    trackerData = GetTrackingDataTracker(GetDailyTrackingIndex())
                    If (trackerData.GetDataPointCount() >= 5) Then
                        variables.Add(StringConstants.NM_Max_Daily, trackerData.MaxValue)
                        variables.Add(StringConstants.NM_Min_Daily, trackerData.MinValue)
                        variables.Add(StringConstants.NM_Coeff_Daily, trackerData.SmoothedValue)
                    End If

                    trackerData = GetTrackingDataTracker(GetWeeklyTrackingIndex())
                    If (trackerData.GetDataPointCount() >= 5) Then
                        variables.Add(StringConstants.NM_Max_Weekly, trackerData.MaxValue)
                        variables.Add(StringConstants.NM_Min_Weekly, trackerData.MinValue)
                        variables.Add(StringConstants.NM_Coeff_Weekly, trackerData.SmoothedValue)
                    End If
                End If

                Dim evaluator As New MeldeLix.Utilities.EquationEvaluator()

                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "About to evaluate '" & retval)
                Dim tempValue As Double = evaluator.Evaluate(Me.DataIn, variables)
                retval = tempValue.ToString()
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.SignificantActivity, "Evaluated value: '" & retval)
            End If

            Return retval
        End Function

#Region "IRemoteMonitorConfiguration implementation"
        ''' <summary>
        ''' The interface members below read or write the matching public fields directly.
        ''' MonitorComparer converts the enum to its text code, and MonitorCurrentState reads
        ''' CurrentState, which gives 0 when State is Nothing.
        ''' </summary>
        Public ReadOnly Property MonitorAddress As String Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorAddress
            Get
                Return Me.Address
            End Get
        End Property

        Public ReadOnly Property MonitorPort As Integer Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorPort
            Get
                Return Me.Port
            End Get
        End Property

        Public ReadOnly Property MonitorActionCode As Integer Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorActionCode
            Get
                Return CInt(Me.Action)
            End Get
        End Property

        Public ReadOnly Property MonitorDataIn As String Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorDataIn
            Get
                Return Me.DataIn
            End Get
        End Property

        Public ReadOnly Property MonitorDataOut As String Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorDataOut
            Get
                Return Me.DataOut
            End Get
        End Property

        Public ReadOnly Property MonitorComparer As String Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorComparer
            Get
                Return MeldeLix.Utilities.EvvaLinComparer.GetTextComparorFromEnum(CInt(Me.Comparer))
            End Get
        End Property

        Public ReadOnly Property MonitorName As String Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorName
            Get
                Return Me.Name
            End Get
        End Property

        Public ReadOnly Property MonitorInterval As Integer Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorInterval
            Get
                Return Me.Interval
            End Get
        End Property

        Public ReadOnly Property MonitorLastScan As Date Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorLastScan
            Get
                Return Me.LastScan
            End Get
        End Property

        Public ReadOnly Property MonitorCurrentState As Integer Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorCurrentState
            Get
                Return Me.CurrentState
            End Get
        End Property

        Public ReadOnly Property MonitorIsDataCollecting As Boolean Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorIsDataCollecting
            Get
                Return Me.DataCollector
            End Get
        End Property

        Public ReadOnly Property MonitorAlertType As Integer Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorAlertType
            Get
                Return Me.AlertType
            End Get
        End Property

        Public ReadOnly Property MonitorFailCount As Integer Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorFailCount
            Get
                Return Me.FailCount
            End Get
        End Property

        Public ReadOnly Property MonitorIsRunning As Boolean Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorIsRunning
            Get
                Return Me.Running
            End Get
        End Property

        Public ReadOnly Property MonitorIsTest As Boolean Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorIsTest
            Get
                Return Me.IsTest
            End Get
        End Property

        Public Property MonitorLastResult As String Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorLastResult
            Get
                Return Me.LastResult
            End Get
            Set(value As String)
                Me.LastResult = value
            End Set
        End Property

        Public Property MonitorLastRetrievedData As String Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorLastRetrievedData
            Get
                Return Me.LastRetrievedData
            End Get
            Set(value As String)
                Me.LastRetrievedData = value
            End Set
        End Property

        Public Property MonitorLastRetrievedDataTime As Date Implements EvvaLin.Interfaces.IRemoteMonitorConfiguration.MonitorLastRetrievedDataTime
            Get
                Return Me.LastRetrievedDataTime
            End Get
            Set(value As Date)
                Me.LastRetrievedDataTime = value
            End Set
        End Property
#End Region
    End Class

#Region "State Classes"
    ''' <summary>
    ''' Base of the monitor state machine. Each subclass answers the five transitions by replacing
    ''' Monitor.State where the state changes, adjusting FailCount and returning an Action: whether
    ''' a success or a failure should be sent. Transitions that a state does not allow throw
    ''' NotSupportedException.
    ''' </summary>
    Public MustInherit Class MonitorDefState
        Protected ReadOnly _monitorDef As MonitorDef

        Public Enum Action
            SendSuccess
            SendFail
            None
        End Enum

        Public ReadOnly Property Monitor As MonitorDef
            Get
                Return Me._monitorDef
            End Get
        End Property

        Public Sub New(ByRef monitorDef As MonitorDef)
            Me._monitorDef = monitorDef
        End Sub

        ''' <summary>
        ''' Used by the transitions, so the new state object shares the same MonitorDef as the one
        ''' it replaces.
        ''' </summary>
        Public Sub New(ByVal monitorDefState As MonitorDefState)
            Me._monitorDef = monitorDefState.Monitor
        End Sub

        Public Shared Function Create(ByRef monitorDef As MonitorDef, ByVal initialState As Integer) As MonitorDefState
            Select Case initialState
                Case 1
                    Return New FailureState(monitorDef)
                Case -2
                    Return New DataCollectionOnlyState(monitorDef)
                Case -1
                    Return New InstallingState(monitorDef)
                Case 0
                    Return New SuccessState(monitorDef)
                Case 2
                    Return New WarningState(monitorDef)
                Case Else
                    ' The accepted codes match the names table in MonitorDef. Any other code
                    ' throws, which the MonitorDef constructor catches.
                    Throw New ArgumentException(StringConstants.NetMon_Unknown_State, NameOf(initialState))
            End Select
        End Function

        ''' <summary>
        ''' Dispatches an integer code to the matching transition on the current state object.
        ''' FailCount and whether the code differs are captured first, so the Finally block can set
        ''' NeedRegistrySave after the transition has run. An exception from the transition, such as
        ''' NotSupportedException, is swallowed and ends at the ArgumentException below, as does an
        ''' unknown code.
        ''' </summary>
        Public Function ChangeState(ByVal state As Integer) As Action
            Try
                If Monitor IsNot Nothing Then
                    Diagnostics2.Tracer.WriteTrace("Changing state for Monitor {0} from {1}({2}) to {3}({4})", Monitor.Name, MonitorDef.GetStateName(Monitor.CurrentState), Monitor.CurrentState, MonitorDef.GetStateName(state), state)
                End If
            Catch
            End Try

            Dim monitorFailCount As Integer = 0
            Dim monitorStateChanged As Boolean = False
            monitorFailCount = Monitor.FailCount

            ' CurrentState is read before the transition replaces Monitor.State, so this compares
            ' the old code with the requested one.
            If Monitor.CurrentState <> state Then monitorStateChanged = True
            Try
                Select Case state
                    Case 1
                        Return Fail()
                    Case -2
                        Return DataCollectOnly()
                    Case -1
                        Return Install()
                    Case 0
                        Return Succeed()
                    Case 2
                        Return Warn()
                End Select
            Catch Ex As Exception
            Finally
                If (monitorStateChanged OrElse (monitorFailCount <> Monitor.FailCount)) Then
                    Monitor.NeedRegistrySave = True
                End If
            End Try
            Throw New ArgumentException(StringConstants.IllegalValueForState, NameOf(state))
        End Function

        Public MustOverride Function Install() As Action
        Public MustOverride Function DataCollectOnly() As Action
        Public MustOverride Function Fail() As Action
        Public MustOverride Function Warn() As Action
        Public MustOverride Function Succeed() As Action


        Public MustOverride Function GetCurrentState() As Integer
    End Class

    Public NotInheritable Class InstallingState
        Inherits MonitorDefState

        Public Sub New(ByRef monitorDef As MonitorDef)
            MyBase.New(monitorDef)
        End Sub

        Public Sub New(ByRef monitorDefState As MonitorDefState)
            MyBase.New(monitorDefState)
        End Sub

        ''' <summary>
        ''' Staying in the installing state keeps FailCount at -1 and sends nothing.
        ''' </summary>
        Public Overrides Function Install() As Action
            Me.Monitor.FailCount = -1
            Return Action.None
        End Function

        Public Overrides Function DataCollectOnly() As Action
            Monitor.State = New DataCollectionOnlyState(Me)
            Me.Monitor.FailCount = -1
            Return Action.SendSuccess
        End Function

        ''' <summary>
        ''' Leaving the installing state for failure or warning always sends a failure, whatever
        ''' AlertType says, and starts FailCount at 1.
        ''' </summary>
        Public Overrides Function Fail() As Action
            Me.Monitor.State = New FailureState(Me)
            Me.Monitor.FailCount = 1
            Return Action.SendFail
        End Function

        Public Overrides Function Warn() As Action
            Me.Monitor.State = New WarningState(Me)
            Me.Monitor.FailCount = 1
            Return Action.SendFail
        End Function

        Public Overrides Function Succeed() As Action
            Me.Monitor.State = New SuccessState(Me)
            Me.Monitor.FailCount = -1
            Return Action.SendSuccess
        End Function


        Public Overrides Function GetCurrentState() As Integer
            Return -1
        End Function

    End Class

    ''' <summary>
    ''' A data-collection-only monitor may only stay data-collection-only. Every other transition
    ''' throws, and ChangeState then raises ArgumentException.
    ''' </summary>
    Public NotInheritable Class DataCollectionOnlyState
        Inherits MonitorDefState

        Public Sub New(ByRef monitorDef As MonitorDef)
            MyBase.New(monitorDef)
        End Sub

        Public Sub New(ByRef monitorDefState As MonitorDefState)
            MyBase.New(monitorDefState)
        End Sub


        Public Overrides Function Install() As Action
            Throw New NotSupportedException(StringConstants.NetMon_DataCollection_Install)
        End Function

        Public Overrides Function DataCollectOnly() As Action
            Me.Monitor.FailCount = 0
            Return Action.None
        End Function

        Public Overrides Function Fail() As Action
            Throw New NotSupportedException(StringConstants.NetMon_DataCollection_Fail)
        End Function

        Public Overrides Function Warn() As Action
            Throw New NotSupportedException(StringConstants.NetMon_DataCollection_Warn)
        End Function

        Public Overrides Function Succeed() As Action
            Throw New NotSupportedException(StringConstants.NetMon_DataCollection_Succeed)
        End Function

        Public Overrides Function GetCurrentState() As Integer
            Return -2
        End Function
    End Class

    ''' <summary>
    ''' A failing monitor can move to success, warning or data collection only. Installing is not
    ''' allowed from here.
    ''' </summary>
    Public NotInheritable Class FailureState
        Inherits MonitorDefState

        Public Sub New(ByRef monitorDef As MonitorDef)
            MyBase.New(monitorDef)
        End Sub
        Public Sub New(ByRef monitorDefState As MonitorDefState)
            MyBase.New(monitorDefState)
        End Sub

        Public Overrides Function Install() As Action
            Throw New NotSupportedException(StringConstants.NetMon_Fail_Install)
        End Function

        Public Overrides Function DataCollectOnly() As Action
            Me.Monitor.State = New DataCollectionOnlyState(Me)
            Me.Monitor.FailCount = 0
            Return Action.SendSuccess
        End Function

        Public Overrides Function Fail() As Action
            Fail = Action.None
            ' A repeated failure sends an alert every time when AlertType is 0; otherwise it sends
            ' one only when FailCount equals AlertType - 1. For example, with AlertType 3,
            ' Success.Fail sets FailCount to 1 without sending; the next failure finds 1 and moves
            ' to 2; the one after finds 2 = 2 and sends. After that, no more alerts.
            If Monitor.AlertType = 0 OrElse Monitor.AlertType - 1 = Monitor.FailCount Then
                Fail = Action.SendFail
            End If
            Monitor.FailCount += 1
        End Function

        Public Overrides Function Warn() As Action
            Warn = Action.None
            ' Moving from failure to warning sends for AlertType 0 or 1. FailCount keeps counting
            ' only when AlertType is 0; otherwise it restarts at 1.
            If Monitor.AlertType = 1 OrElse Monitor.AlertType = 0 Then
                Warn = Action.SendFail
            End If
            Monitor.State = New WarningState(Me)
            If Monitor.AlertType = 0 Then
                Monitor.FailCount += 1
            Else
                Monitor.FailCount = 1
            End If
        End Function

        Public Overrides Function Succeed() As Action
            Me.Monitor.State = New SuccessState(Me)
            Me.Monitor.FailCount = 0
            Return Action.SendSuccess
        End Function

        Public Overrides Function GetCurrentState() As Integer
            Return 1
        End Function
    End Class

    ''' <summary>
    ''' Mirror of FailureState with warning and failure swapped. Repeated warnings use the same
    ''' threshold rule, and moving to failure uses the same reset rule.
    ''' </summary>
    Public NotInheritable Class WarningState
        Inherits MonitorDefState

        Public Sub New(ByRef monitorDef As MonitorDef)
            MyBase.New(monitorDef)
        End Sub
        Public Sub New(ByRef monitorDefState As MonitorDefState)
            MyBase.New(monitorDefState)
        End Sub

        Public Overrides Function Install() As Action
            Throw New NotSupportedException(StringConstants.NetMon_Warning_Install)
        End Function

        Public Overrides Function DataCollectOnly() As Action
            Me.Monitor.State = New DataCollectionOnlyState(Me)
            Me.Monitor.FailCount = 0
            Return Action.SendSuccess
        End Function

        Public Overrides Function Fail() As Action
            Fail = Action.None
            If Monitor.AlertType = 1 OrElse Monitor.AlertType = 0 Then
                Fail = Action.SendFail
            End If
            Monitor.State = New FailureState(Me)
            If Monitor.AlertType = 0 Then
                Monitor.FailCount += 1
            Else
                Monitor.FailCount = 1
            End If
        End Function

        Public Overrides Function Warn() As Action
            Warn = Action.None
            ' The same threshold as a repeated failure: AlertType 0 alerts every time, any other
            ' AlertType alerts once when FailCount reaches AlertType - 1.
            If Monitor.AlertType = 0 OrElse Monitor.AlertType - 1 = Monitor.FailCount Then
                Warn = Action.SendFail
            End If
            Monitor.FailCount += 1
        End Function

        Public Overrides Function Succeed() As Action
            Me.Monitor.State = New SuccessState(Me)
            Me.Monitor.FailCount = 0
            Return Action.SendSuccess
        End Function

        Public Overrides Function GetCurrentState() As Integer
            Return 2
        End Function
    End Class

    ''' <summary>
    ''' Normal state. A further success sends nothing, while moving to failure or warning starts the
    ''' count at 1.
    ''' </summary>
    Public NotInheritable Class SuccessState
        Inherits MonitorDefState

        Public Sub New(ByRef monitorDef As MonitorDef)
            MyBase.New(monitorDef)
        End Sub

        Public Sub New(ByRef monitorDefState As MonitorDefState)
            MyBase.New(monitorDefState)
        End Sub

        Public Overrides Function Install() As Action
            Throw New NotSupportedException(StringConstants.NetMon_Success_Install)
        End Function

        Public Overrides Function DataCollectOnly() As Action
            Me.Monitor.State = New DataCollectionOnlyState(Me)
            Me.Monitor.FailCount = 0
            Return Action.SendSuccess
        End Function

        Public Overrides Function Fail() As Action
            Fail = Action.None
            ' The first failure after success sends at once only for AlertType 0 or 1. Higher
            ' AlertType values wait for the repeated failures counted in FailureState.Fail.
            If Monitor.AlertType = 1 OrElse Monitor.AlertType = 0 Then
                Fail = Action.SendFail
            End If
            Me.Monitor.State = New FailureState(Me)
            Me.Monitor.FailCount = 1
        End Function

        Public Overrides Function Warn() As Action
            Warn = Action.None
            If Monitor.AlertType = 1 OrElse Monitor.AlertType = 0 Then
                Warn = Action.SendFail
            End If
            Me.Monitor.State = New WarningState(Me)
            Me.Monitor.FailCount = 1
        End Function

        ''' <summary>
        ''' Staying successful resets FailCount to 0 and sends nothing.
        ''' </summary>
        Public Overrides Function Succeed() As Action
            Me.Monitor.FailCount = 0
            Return Action.None
        End Function

        Public Overrides Function GetCurrentState() As Integer
            Return 0
        End Function
    End Class

#End Region

#Region "Network monitor tracking classes"
    ''' <summary>
    ''' One tracked sample and its timestamp. The one-argument constructor stamps the local time.
    ''' </summary>
    Public Class TrendingDataPoint

        Public Property Value As Double
        Public Property SampleDate As Date

        Public Sub New(ByVal argValue As Double)
            Me.Value = argValue
            Me.SampleDate = Date.Now
        End Sub

        Public Sub New(ByVal argValue As Double, ByVal argSampleDate As Date)
            Me.Value = argValue
            Me.SampleDate = argSampleDate
        End Sub

    End Class

    ''' <summary>
    ''' Keeps the newest 10 samples plus a running maximum, minimum and exponentially smoothed
    ''' value. Max and min cover every sample added since the tracker was created, not only the 10
    ''' kept, unless they are overwritten from saved data.
    ''' </summary>
    Public Class MonitorTendingDataTracker

        Public Property MaxValue As Double
        Public Property MinValue As Double
        Public Property SmoothedValue As Double

        Private dataPointList As New Queue(Of TrendingDataPoint)

        ''' <summary>
        ''' An empty queue makes this sample the max, the min and the smoothed value. Otherwise the
        ''' smoothed value moves toward the sample by the constant. For example, smoothed 10,
        ''' constant 0.5 and sample 20 give 10 + 0.5 × 10 = 15; a constant of 0 leaves it unchanged.
        ''' </summary>
        Public Sub AddDataPoint(ByVal argValue As Double, ByVal argSmoothingConstant As Double, ByVal argSampleDate As Date)
            If (dataPointList.Count = 0) Then
                Me.MaxValue = argValue
                Me.MinValue = argValue
                Me.SmoothedValue = argValue
            Else
                If (argValue > Me.MaxValue) Then Me.MaxValue = argValue
                If (argValue < Me.MinValue) Then Me.MinValue = argValue
                Me.SmoothedValue += argSmoothingConstant * (argValue - Me.SmoothedValue)
            End If

            SyncLock (dataPointList)
                dataPointList.Enqueue(New TrendingDataPoint(argValue, argSampleDate))
                ' Trims to 10 after each enqueue, dropping the oldest points first.
                While dataPointList.Count > 10
                    dataPointList.Dequeue()
                End While
            End SyncLock

        End Sub

        ''' <summary>
        ''' Returns a copy taken under the queue lock, oldest first, so callers can iterate while
        ''' samples keep arriving.
        ''' </summary>
        Public Function GetListOfQueuedData() As List(Of TrendingDataPoint)

            Dim retList As New List(Of TrendingDataPoint)

            SyncLock dataPointList
                For Each item In dataPointList
                    retList.Add(item)
                Next
            End SyncLock

            Return retList
        End Function

        Public Function GetDataPointCount() As Integer
            SyncLock dataPointList
                Return dataPointList.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' Averages the newest argLastDataPointCount points, or all queued points when the argument
        ''' is 0 or less. An empty queue gives 0. For example, the values 2, 4, 6, 8, 10 and 12 with
        ''' a count of 5 drop the 2 and average to 40 / 5 = 8.
        ''' </summary>
        Public Function GetAverage(ByVal argLastDataPointCount As Integer) As Double
            Dim CopyOfQueue As List(Of TrendingDataPoint) = GetListOfQueuedData()
            Dim totalValue As Double

            If (argLastDataPointCount > 0) Then
                While CopyOfQueue.Count > argLastDataPointCount
                    CopyOfQueue.RemoveAt(0)
                End While
            End If
            If (CopyOfQueue.Count = 0) Then
                Return 0
            End If

            For Each dataPoint As TrendingDataPoint In CopyOfQueue
                totalValue += dataPoint.Value
            Next
            Return totalValue / CopyOfQueue.Count
        End Function
    End Class
#End Region

End Module
End Namespace
