Namespace QUALAVEX
    ''' <summary>
    ''' A named background thread that runs its body, then waits the interval (milliseconds, asked
    ''' anew each pass), until [Stop], which waits for the pass that runs to end.
    ''' </summary>
    Public NotInheritable Class PeriodicLoop
        Private ReadOnly name As String
        Private ReadOnly interval As Func(Of Integer)
        Private ReadOnly body As Action
        Private ReadOnly stopSignal As New Threading.ManualResetEvent(False)
        Private loopThread As Threading.Thread

        Public Sub New(ByVal name As String, ByVal interval As Func(Of Integer), ByVal body As Action)
            Me.name = name
            Me.interval = interval
            Me.body = body
        End Sub

        Public Sub Start()
            stopSignal.Reset()
            loopThread = New Threading.Thread(
                Sub()
                    Do
                        body()
                    Loop Until stopSignal.WaitOne(interval())
                End Sub) With {.IsBackground = True, .Name = name}
            loopThread.Start()
        End Sub

        Public Sub [Stop]()
            If loopThread Is Nothing Then Return
            stopSignal.Set()
            loopThread.Join()
            loopThread = Nothing
        End Sub
    End Class
End Namespace
