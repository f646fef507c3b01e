Namespace QUALAVEX
    ''' <summary>
    ''' Until the probe's listeners come into the build (their own issue), the two the supervisor
    ''' looks after, with only what it uses: it finds no web server to give the port of
    ''' ProbeInteraction.txt, and a TFTP server it starts for a configured port only holds that
    ''' port's number.
    ''' </summary>
    Public Class clsSimpleWebServer
        Inherits clsThreadBase

        Public Property PendingPort As Integer

        Private Sub New()
            MyBase.New("Simple Http Listening Thread", True)
        End Sub
    End Class

    Public Class clsTFTPServer
        Inherits clsThreadBase

        Public ReadOnly Property TftpListeningPort As Integer

        Public Sub New(ByVal name As String, ByVal port As Integer)
            MyBase.New(name)
            boolAutoRemove = True
            TftpListeningPort = port
        End Sub

        Public Overrides Function IsPaused() As Boolean
            Return True
        End Function

        Public Overrides Sub AttemptToStopThread()
            AbortThread()
        End Sub
    End Class
End Namespace
