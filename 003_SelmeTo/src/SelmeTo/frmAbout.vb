Namespace SelmeTo
''' <summary>
''' The tray's form: the program, the session and user it serves and its service. It also shows
''' the deadline prompts of clsTrayhost.DelayInevitable; closing it only hides it.
''' </summary>
Public Class frmAbout
    Inherits Form

    Public Delegate Function ShowDelayInevitable_Delegate(promptMessage As String, deadlineMessage As String, promptIntervalMinutes As Integer,
                                                         deadlineHours As Integer, deadlinePromptDurationSeconds As Integer, acceptButtonText As String,
                                                         timeLeft As TimeSpan, isFinal As Boolean) As Boolean

    Public Sub New()
        Text = "About " & Application.ProductName
        ClientSize = New Size(360, 120)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        ShowInTaskbar = False
        Controls.Add(New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
            .Text = String.Format("{0} {1}{2}console {3}, user {4}{2}service {5} on port {6}", Application.ProductName, My.Application.Info.Version, vbCrLf,
                                  ConsoleNumber, UserName, ServiceName, TrayPort)})
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Shows the prompt with the time left and the accept button, and gives True when the user
    ''' accepts. With no time left it shows the deadline message and closes by itself after
    ''' deadlinePromptDurationSeconds.
    ''' </summary>
    Public Function ShowDelayInevitable(promptMessage As String, deadlineMessage As String, promptIntervalMinutes As Integer,
                                        deadlineHours As Integer, deadlinePromptDurationSeconds As Integer, acceptButtonText As String,
                                        timeLeft As TimeSpan, isFinal As Boolean) As Boolean
        Using prompt As New Form() With {.Text = Application.ProductName, .ClientSize = New Size(360, 140), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                         .StartPosition = FormStartPosition.CenterScreen, .TopMost = True},
              closer As New Timer() With {.Interval = Math.Max(1, deadlinePromptDurationSeconds) * 1000, .Enabled = timeLeft <= TimeSpan.Zero}
            AddHandler closer.Tick, Sub() prompt.Close()
            Dim accept As New Button() With {.Text = acceptButtonText, .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            prompt.Controls.Add(New Label() With {.Dock = DockStyle.Fill,
                .Text = If(timeLeft > TimeSpan.Zero, promptMessage & vbCrLf & timeLeft.ToString("hh\:mm"), deadlineMessage)})
            prompt.Controls.Add(accept)
            prompt.AcceptButton = accept
            Return prompt.ShowDialog() = DialogResult.OK
        End Using
    End Function
End Class
End Namespace
