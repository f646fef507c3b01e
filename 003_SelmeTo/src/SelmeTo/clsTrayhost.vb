' Exposes the tray side to plug-ins through ITrayHost2. Service calls are forwarded to RLTSVC's
' MessageFromTray, and the read-only properties pass through values held in modMain.
' DelayInevitable stores its arguments in instance fields and starts PromptLoop on a background
' thread. That loop repeatedly shows fMain.ShowDelayInevitable on the form's thread until the user
' accepts or the deadline passes, then calls endAction. A second DelayInevitable call on the same
' instance overwrites the fields any running loop reads.
Option Strict On
Option Explicit On

Imports EvvaLin.Interfaces
Imports System.Web.HttpUtility

Namespace SelmeTo
Friend Class clsTrayhost : Implements ITrayHost2
    Public Function CallServicePlugin(ByVal ConsoleNumber As Integer, ByVal CommandNumber As Integer, ByVal Param As Object) As Object _
        Implements ITrayHost2.CallServicePlugin
        Dim Result As Object = Nothing
        Try
            ' If RLTSVC doesn't implement IRemoteService, or the call throws, the error is logged
            ' and Nothing is returned.
            Result = DirectCast(RLTSVC, IRemoteService).MessageFromTray(ConsoleNumber, CommandNumber, Param)
        Catch ex As Exception
            LogEvent("Plugin Call Service Error:" & ex.Message, False)
        End Try
        Return Result
    End Function

    Public ReadOnly Property ServiceObject() As Object Implements ITrayHost.ServiceObject
        Get
            Return RLTSVC
        End Get
    End Property

    Public ReadOnly Property ConsoleNumber() As Integer Implements ITrayHost.ConsoleNumber
        Get
            Return modMain.ConsoleNumber
        End Get
    End Property

    Public ReadOnly Property DesktopConsole() As Integer Implements ITrayHost.DesktopConsole
        Get
            Return modMain.DesktopConsole
        End Get
    End Property

    Public ReadOnly Property UserName() As String Implements ITrayHost.UserName
        Get
            Return modMain.UserName
        End Get
    End Property

    Public Sub DelayInevitable(ByVal endAction As Action(Of Boolean), ByVal promptMessage As String,
                               ByVal deadlineMessage As String, ByVal promptIntervalMinutes As Integer,
                               ByVal deadlineHours As Integer, ByVal deadlinePromptDurationSeconds As Integer,
                               ByVal acceptButtonText As String) Implements ITrayHost2.DelayInevitable
        Try
            _promptMessage = promptMessage
            _deadlineMessage = deadlineMessage
            _promptIntervalMinutes = promptIntervalMinutes
            _deadlineHours = deadlineHours
            _deadlinePromptDurationSeconds = deadlinePromptDurationSeconds
            _acceptButtonText = acceptButtonText
            _endAction = endAction
            ' The call returns at once. Because the thread is a background thread, it does not
            ' keep the process alive on exit.
            Dim t As New Threading.Thread(AddressOf PromptLoop)
            t.IsBackground = True
            t.Start()
        Catch ex As Exception
            LogEvent("Error in DelayInevitable: " & ex.Message, False)
        End Try
    End Sub

    Private _endAction As Action(Of Boolean)
    Private _promptMessage As String
    Private _deadlineMessage As String
    Private _promptIntervalMinutes As Integer
    Private _deadlineHours As Integer
    Private _deadlinePromptDurationSeconds As Integer
    Private _acceptButtonText As String

    ''' <summary>
    ''' For example, with deadlineHours 4 and an interval of 60, prompts appear at 0, 60, 120 and
    ''' 180 minutes. At 180 the 60 minutes left are not more than the interval, so the loop sleeps
    ''' only that remainder. The loop then exits, and the final prompt follows at 240 minutes. With
    ''' deadlineHours 0, only the final prompt is shown.
    ''' </summary>
    Private Sub PromptLoop()
        Try
            Dim startTime As DateTime = Now
            Dim deadline As New TimeSpan(_deadlineHours, 0, 0)
            Dim asyncProxy As New frmAbout.ShowDelayInevitable_Delegate(AddressOf fMain.ShowDelayInevitable)
            Dim proxyArgs(7) As Object
            Do While (Now - startTime).TotalHours < _deadlineHours
                asyncProxy = New frmAbout.ShowDelayInevitable_Delegate(AddressOf fMain.ShowDelayInevitable)
                proxyArgs(0) = UrlDecode(_promptMessage)
                proxyArgs(1) = UrlDecode(_deadlineMessage)
                proxyArgs(2) = _promptIntervalMinutes
                proxyArgs(3) = _deadlineHours
                proxyArgs(4) = _deadlinePromptDurationSeconds
                proxyArgs(5) = UrlDecode(_acceptButtonText)
                ' The remaining time is passed to the dialog as a TimeSpan.
                proxyArgs(6) = deadline - (Now - startTime)
                proxyArgs(7) = False
                ' fMain.Invoke blocks until the dialog returns on the UI thread. Elapsed time is
                ' measured from startTime, so time spent with the dialog open counts against the
                ' deadline.
                If Convert.ToBoolean(fMain.Invoke(asyncProxy, proxyArgs)) Then
                    _endAction.Invoke(True)
                    Return
                End If

                If deadline.TotalMinutes - (Now - startTime).TotalMinutes > _promptIntervalMinutes Then
                    'sleep for the full interval because time is sufficient
                    Threading.Thread.Sleep(_promptIntervalMinutes*60000)
                Else
                    'sleep for the remainder of time since there's less than promptIntervalMinutes remaining
                    Dim lastSleepMillis As Int32 = Convert.ToInt32((deadline - (Now - startTime)).TotalMilliseconds)
                    ' A remaining time that rounds to zero or less skips the sleep, so the loop
                    ' condition is checked again straight away.
                    If lastSleepMillis > 0 Then
                        Threading.Thread.Sleep(lastSleepMillis)
                    End If
                End If
            Loop

            'this code should be reached only if the user has hit the deadline and has not responded

            asyncProxy = New frmAbout.ShowDelayInevitable_Delegate(AddressOf fMain.ShowDelayInevitable)
            proxyArgs(0) = UrlDecode(_promptMessage)
            proxyArgs(1) = UrlDecode(_deadlineMessage)
            proxyArgs(2) = _promptIntervalMinutes
            proxyArgs(3) = _deadlineHours
            proxyArgs(4) = _deadlinePromptDurationSeconds
            proxyArgs(5) = UrlDecode(_acceptButtonText)
            proxyArgs(6) = deadline - (Now - startTime)
            proxyArgs(7) = False
            ' Both branches pass True, so endAction receives True after the final prompt whether
            ' or not the user accepted.
            If Convert.ToBoolean(fMain.Invoke(asyncProxy, proxyArgs)) Then
                _endAction.Invoke(True)
            Else
                _endAction.Invoke(True)
            End If

        Catch ex As Exception
            ' An exception ends the loop and is logged without endAction being called.
            LogEvent("Error in delay inevitable prompt loop: " & ex.Message, False)
        End Try
    End Sub
End Class
End Namespace
