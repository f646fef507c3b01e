Imports System.Threading

Namespace Scripting
    ''' <summary>
    ''' Tracks one worker for monitoring: a process-wide id, a watchdog counter, a keep-running flag
    ''' and three bounded event queues, one per severity level.
    ''' </summary>
    Public Class TrackableThread
        Public Enum ThreadEventLevels
            Critical

            Significant

            Normal
        End Enum

        Public Class ThreadEvent
            Public Property Timestamp() As Date
            Public Property Message() As String
            Public Property Level() As ThreadEventLevels

            Public Sub New(eventMessage As String, eventLevel As ThreadEventLevels)
                Timestamp = Date.Now
                Message = eventMessage
                Level = eventLevel
            End Sub
        End Class

        Protected myThreadId As Integer
        Protected myHasThreadEndeded As Boolean = False
        Protected myKeepRunning As Boolean = True
        Protected myThread As Thread = Nothing

        Protected myWatchdogCounter As Integer = 0
        Private Shared myThreadAutoCounter As Integer = 1
        Private Shared myAllThreadsList As New List(Of TrackableThread)
        Private myThreadName As String

        Public ReadOnly Property ThreadId() As Integer
            Get
                Return myThreadId
            End Get
        End Property

        Public ReadOnly Property HasThreadEnded() As Boolean
            Get
                Return myHasThreadEndeded
            End Get
        End Property

        Public ReadOnly Property KeepRunning() As Boolean
            Get
                Return myKeepRunning
            End Get
        End Property

        Public ReadOnly Property ThreadName() As String
            Get
                Return myThreadName
            End Get
        End Property

        Public ReadOnly Property WatchdogCounter() As Integer
            Get
                Return myWatchdogCounter
            End Get
        End Property

        Private _threadTask As String = ""

        Public Property ThreadTask() As String
            Get
                Return _threadTask
            End Get
            Set(value As String)
                _threadTask = value
            End Set
        End Property

        Private _threadSubTask As String = ""

        Public Property ThreadSubTask() As String
            Get
                ' A space and the override's text are always appended, so "Copying" with no
                ' override returns "Copying " with a trailing space.
                Return _threadSubTask & " " & GetSubtaskAdditionalInformation()
            End Get
            Set(value As String)
                _threadSubTask = value
            End Set
        End Property

        Public ReadOnly Property WinOsThreadId() As Integer
            Get
                If myThread Is Nothing Then Return 0
                Return myThread.ManagedThreadId
            End Get
        End Property

        ''' <summary>
        ''' The id comes from a shared counter that starts at 1, and both steps lock the shared
        ''' list, so concurrent constructors get distinct ids. The instance stays in
        ''' AllTrackableThreads until OnThreadExit removes it.
        ''' </summary>
        Public Sub New(name As String)
            SyncLock myAllThreadsList
                myThreadId = myThreadAutoCounter
                myThreadAutoCounter += 1
            End SyncLock

            SyncLock myAllThreadsList
                myAllThreadsList.Add(Me)
            End SyncLock

            myThreadName = name
        End Sub

        Public Sub IncrementWatchdog()
            myWatchdogCounter += 1
        End Sub

        Public Sub ResetWatchdog()
            myWatchdogCounter = 0
        End Sub

        'if the thread is doing something that takes a while, this routine should be implemented.  When log events are dumped
        'to facilitate troubleshooting, this will "hitch a ride" on the event.  This should be used sparingly, as the
        'thread event log timestamp and this value will not be coherent together.
        Public Overridable Function GetSubtaskAdditionalInformation() As String
            Return ""
        End Function

        'All events are added to their respective queue.
        '  1. If the queue is full (for a particular level), the oldest is tossed.
        '  2. If the queue is not full, it is added.
        Private Sub AddEventToQueue(te As ThreadEvent, q As Queue(Of ThreadEvent), max_count As Integer)
            ' The lock is per instance, so adds and dumps on the same instance don't interleave.
            ' Separate instances don't block each other.
            SyncLock _lockObject
                Try
                    ' While rather than If, so a queue that already holds more than max_count (the
                    ' queues are public) is trimmed back. With a limit of 25, the 26th add drops
                    ' the oldest and keeps the newest 25.
                    While q.Count >= max_count
                        q.Dequeue()
                    End While

                    q.Enqueue(te)
                Catch ex As Exception
                    'do nothing

                End Try
            End SyncLock
        End Sub

        Public Sub AddEvent(level As ThreadEventLevels, message As String)
            Dim te As New ThreadEvent(message, level)

            ' A level value outside the three enum members matches no case, and the event is
            ' dropped without notice.
            Select Case te.Level
                Case ThreadEventLevels.Critical
                    AddEventToQueue(te, queueCriticalEventQueue, MAX_CRITICAL_QUEUE_COUNT)
                Case ThreadEventLevels.Significant
                    AddEventToQueue(te, queueSignificantEventQueue, MAX_SIGNIFICANT_QUEUE_COUNT)
                Case ThreadEventLevels.Normal
                    AddEventToQueue(te, queueNormalEventQueue, MAX_NORMAL_QUEUE_COUNT)
            End Select
        End Sub

        Private Sub DumpQueueToStringBuilder(q As Queue(Of ThreadEvent), ByRef sb As Text.StringBuilder)
            SyncLock _lockObject
                Try
                    For Each te As ThreadEvent In q
                        sb.AppendLine(String.Format("      {0}: {1}", te.Timestamp.ToString("MM/dd/yyyy HH:mm:ss.fff"), te.Message))
                    Next
                Catch ex As Exception
                    'do nothing
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Output order is critical, significant, normal, each oldest first, then the custom
        ''' information. Each queue is locked separately, so the three sections are not one
        ''' snapshot.
        ''' </summary>
        Public Sub DumpEventsToStringBuilder(ByRef sb As Text.StringBuilder)
            sb.AppendLine("   Critical Queue Contents:")
            DumpQueueToStringBuilder(queueCriticalEventQueue, sb)

            sb.AppendLine("   Significant Queue Contents:")
            DumpQueueToStringBuilder(queueSignificantEventQueue, sb)

            sb.AppendLine("   Normal Queue Contents:")
            DumpQueueToStringBuilder(queueNormalEventQueue, sb)

            DumpCustomInformationToStringBuilder(sb)
        End Sub

        Public Overridable Sub DumpCustomInformationToStringBuilder(sb As Text.StringBuilder)
            'do nothing.
            'this should be overridden by the actual thread.
        End Sub

        'call this when the thread exists.  This will indicated to anyone else
        'monitoring it that the thread has ended (ie, a watchdog), and it removes
        'it from the public all threads list (if it hasn't been already done).
        Public Sub OnThreadExit(Optional ByVal removeFromGlobalList As Boolean = True)
            ' The ended flag and the cleared thread reference are set whether or not removal is
            ' requested. With removeFromGlobalList False, the instance stays listed but reports
            ' HasThreadEnded.
            myHasThreadEndeded = True
            myThread = Nothing

            If removeFromGlobalList Then
                SyncLock myAllThreadsList
                    Try
                        If myAllThreadsList.Contains(Me) Then myAllThreadsList.Remove(Me)
                    Catch ex As Exception
                        'do nothing
                    End Try
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Clearing myThread makes WinOsThreadId report 0 afterwards. OnThreadExit runs even when
        ''' no thread was attached, so this always unregisters the instance.
        ''' </summary>
        Public Overridable Sub AbortThread()
            If myThread IsNot Nothing Then
                myThread.Abort()
                myThread = Nothing
            End If

            OnThreadExit()
        End Sub

        'this IS allowed to "hang".  This should attempt to gracefully shut down
        'the thread but allow it to be susceptible to a thread abort if it takes
        'a little too long.
        Public Overridable Sub AttemptToStopThread(Optional secondsToWait As Integer = 5)
            ' The base implementation does not use secondsToWait; it aborts at once. Overrides
            ' supply any graceful wait.
            AbortThread()
        End Sub

        'if a thread is known to take a long time, it should have this implemented
        'to jog the watchdog.
        Public Overridable Sub JogWatchdog()
            'do nothing
        End Sub

        ''' <summary>
        ''' This sets KeepRunning to False. Nothing in this class sets it back to True.
        ''' </summary>
        Public Sub ResetKeepRunningFlag()
            myKeepRunning = False
        End Sub

        Private _lockObject As Object = New Object

        'Added 01/10/13, this returns a winform proper list rather than a concurrent data
        'type.  This will resolve issues when LINQ queries are made against it.
        Public Shared ReadOnly Property AllTrackableThreads As List(Of TrackableThread)
            Get
                ' Copying under the lock lets callers enumerate or query the result while threads
                ' register or exit. Later changes to the shared list do not show in the returned
                ' copy.
                Dim al As New List(Of TrackableThread)

                SyncLock myAllThreadsList
                    For Each tt As TrackableThread In myAllThreadsList
                        al.Add(tt)
                    Next
                End SyncLock

                Return al
            End Get
        End Property

        'each thread (per event level) can only have 25 events at a time 
        Private Const MAX_CRITICAL_QUEUE_COUNT As Integer = 25
        Private Const MAX_SIGNIFICANT_QUEUE_COUNT As Integer = 25
        Private Const MAX_NORMAL_QUEUE_COUNT As Integer = 25

        ''' <summary>
        ''' Adds made through AddEvent take _lockObject and keep each queue at no more than 25
        ''' entries.
        ''' </summary>
        Public queueCriticalEventQueue As New Queue(Of ThreadEvent)
        Public queueSignificantEventQueue As New Queue(Of ThreadEvent)
        Public queueNormalEventQueue As New Queue(Of ThreadEvent)
    End Class
End Namespace
