Namespace QUALAVEX
    ''' <summary>
    ''' A thread of the network probe. The constructor puts it in listThreads, where the supervisor
    ''' raises its watchdog counter every pass; the thread's own loop resets the counter, runs while
    ''' KeeepRunning holds and calls OnThreadExit last, which takes it out of the list when
    ''' boolAutoRemove is set. A derived class starts threadRunningThread itself.
    ''' </summary>
    Public Class clsThreadBase
        Implements IDisposable

        Public boolAutoRemove As Boolean = False
        Public threadRunningThread As Threading.Thread = Nothing
        Public boolKeepRunnnig As Boolean = True
        Public strThreadSubTask As String = ""

        Private ReadOnly listEvents As New List(Of clsBranoViaEvent)
        Private Const MaxEvents As Integer = 50
        Private intWatchdogCounter As Integer = 0

        Public Sub New(ByVal name As String)
            Me.New(name, False)
        End Sub

        ''' <summary>
        ''' A disabled thread is made but not listed, so nothing watches or stops it.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal disabled As Boolean)
            ThreadName = name
            If Not disabled Then ServiceState.AddThread(Me)
        End Sub

        Public Property ThreadName As String
        Public Property ThreadTask As String = ""

        Public Property ThreadSubTask As String
            Get
                Return strThreadSubTask
            End Get
            Set(ByVal value As String)
                strThreadSubTask = value
            End Set
        End Property

        Public Property KeeepRunning As Boolean
            Get
                Return boolKeepRunnnig
            End Get
            Set(ByVal value As Boolean)
                boolKeepRunnnig = value
            End Set
        End Property

        ''' <summary>
        ''' Supervisor passes since the thread last reset it.
        ''' </summary>
        Public ReadOnly Property WatchdogCounter As Integer
            Get
                Return intWatchdogCounter
            End Get
        End Property

        Public Sub IncrementWatchdog()
            Threading.Interlocked.Increment(intWatchdogCounter)
        End Sub

        Public Sub ResetWatchdog()
            intWatchdogCounter = 0
        End Sub

        ''' <summary>
        ''' The supervisor calls this when the counter reaches intWatchdogCounterJogRequirement: the
        ''' stall is recorded and the counter starts again.
        ''' </summary>
        Public Overridable Sub JogWatchdog()
            AddEvent(New clsBranoViaEvent(String.Format("Watchdog jogged at {0} passes, task: {1} - {2}", WatchdogCounter, ThreadTask, ThreadSubTask), clsBranoViaEvent.ProbeEventLevel.EventLevelWarning))
            ResetWatchdog()
        End Sub

        ''' <summary>
        ''' True while the thread takes no new work.
        ''' </summary>
        Public Overridable Function IsPaused() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Asks the thread to end; the loop ends at its next KeeepRunning test.
        ''' </summary>
        Public Overridable Sub AttemptToStopThread()
            KeeepRunning = False
        End Sub

        Public Sub AbortThread()
            KeeepRunning = False
            If threadRunningThread IsNot Nothing AndAlso threadRunningThread.IsAlive Then threadRunningThread.Abort()
            OnThreadExit()
        End Sub

        ''' <summary>
        ''' Called by the thread as it ends.
        ''' </summary>
        Public Sub OnThreadExit()
            If boolAutoRemove Then
                SyncLock modProbeVariables.listThreads
                    modProbeVariables.listThreads.Remove(Me)
                End SyncLock
            End If
            Dispose()
        End Sub

        ''' <summary>
        ''' Starts a new section of the thread's work: its task and subtask.
        ''' </summary>
        Public Sub OnNewSection(ByVal task As String, ByVal subTask As String)
            ThreadTask = task
            ThreadSubTask = subTask
        End Sub

        ''' <summary>
        ''' Keeps the thread's last events for its dump and writes them to the probe log.
        ''' </summary>
        Public Sub AddEvent(ByVal probeEvent As clsBranoViaEvent)
            clsBranoViaEvent.AddToList(listEvents, probeEvent, MaxEvents)
            LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, probeEvent.EventLevel, ThreadName & ": " & probeEvent.EventText)
        End Sub

        Public Sub DumpEventsToStringBuilder(ByVal sb As Text.StringBuilder)
            clsBranoViaEvent.DumpList(listEvents, sb)
        End Sub

        Public Overridable Sub DumpCustomInformationToStringBuilder(ByVal sb As Text.StringBuilder)
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
