' Runs a background thread that sleeps a random time, then measures how long it waits to take the
' lock on refProbeSystem, holding it briefly. Each sleep is announced as an event, and each new
' longest wait is reported at significant level. The constructor sets the id before starting the
' thread because the loop seeds its generator from it.
Imports System.Threading

Namespace QUALAVEX
Friend Class clsTestThread
    Inherits clsThreadBase

    Public thread_id As Integer = -1

    Private Sub ThreadLoop()
    End Sub

    Private Sub RunTestLoop()
        ' The id seed gives each thread a repeatable sleep sequence.
        Dim rgen As New Random(Me.thread_id)
        Dim rount As Integer
        Dim msg As String


        Dim timeoutMin As Integer = 1000
        Dim timeoutMax As Integer = 5000
        Dim longestTime As Long = 0

        Dim sw As New Stopwatch

        'Debug
        timeoutMin = 50
        timeoutMax = 1000
        Do
            ' The upper bound is exclusive, so sleeps run from 50 to 999 ms.
            rount = rgen.Next(timeoutMin, timeoutMax)
            msg = String.Format("Thread {0} will sleep for {1} milliseconds..", Me.thread_id.ToString, rount.ToString)
            Me.AddEvent(New clsBranoViaEvent(msg))
            Thread.Sleep(rount) 'sleep random 
            sw.Reset()
            sw.Start()
            SyncLock (refProbeSystem)
                ' Stopping here times only the wait for the lock, not the 50 to 199 ms hold.
                sw.Stop()
                Thread.Sleep(rgen.Next(50, 200))
            End SyncLock
            If sw.ElapsedMilliseconds > longestTime Then
                longestTime = sw.ElapsedMilliseconds
                msg = String.Format("Thread {0} new longest wait time: {1}", Me.thread_id.ToString, longestTime.ToString)
                Me.AddEvent(New clsBranoViaEvent(msg, clsBranoViaEvent.ProbeEventLevel.EventLevelSignificant))
            End If
        Loop Until False
    End Sub

    Friend Sub New(ByVal id As Integer)

        MyBase.New("Test Thread " & id.ToString)
        Me.thread_id = id

        'Create and start the thread
        Me.threadRunningThread = New Thread(AddressOf Me.RunTestLoop)
        Me.threadRunningThread.Priority = ThreadPriority.BelowNormal
        Me.threadRunningThread.IsBackground = True
        Me.threadRunningThread.Start()
    End Sub
End Class
End Namespace
