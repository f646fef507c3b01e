' Carries a completed remote agent command together with the result it produced, so a handler
' receives both in one object.
Imports QUALAVEX.Interfaces.RemoteAgentCommands

Namespace QUALAVEX.Classes.RemoteAgentCommand
    Public Class RemoteAgentCommandCompletedEventArgs
        Property Command As IRemoteAgentCommand
        Property Result As RemoteAgentCommandResult

        Public Sub New(command As IRemoteAgentCommand, result As RemoteAgentCommandResult)
            Me.Command = command
            Me.Result = result
        End Sub

    End Class
End Namespace
