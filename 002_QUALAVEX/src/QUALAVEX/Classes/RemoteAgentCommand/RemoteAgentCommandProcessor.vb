Imports QUALAVEX.Enums
Imports QUALAVEX.Interfaces.RemoteAgentCommands

Namespace QUALAVEX.Classes.RemoteAgentCommand
    ''' <summary>
    ''' Queues remote agent commands and runs each on a thread of its own as soon as it may. Pending
    ''' commands are taken by Priority, highest first, and in the order they came within a priority.
    ''' A unique-typed command waits while another command of its number runs; a command waits while
    ''' a command runs that it names in ConflictingCommands or that names it. Held-back commands are
    ''' tried again whenever a command finishes. CommandCompleted gives each command's result.
    ''' </summary>
    Public Class RemoteAgentCommandProcessor
        Private ReadOnly syncRoot As New Object
        Private ReadOnly pending As New List(Of IRemoteAgentCommand)
        Private ReadOnly running As New List(Of IRemoteAgentCommand)

        Public Event CommandCompleted As EventHandler(Of RemoteAgentCommandCompletedEventArgs)

        Public Sub AddCommand(ByVal command As IRemoteAgentCommand)
            SyncLock syncRoot
                pending.Add(command)
            End SyncLock
            StartCommands()
        End Sub

        ''' <summary>
        ''' The commands waiting to run, in the order they will be tried.
        ''' </summary>
        Public Function GetPendingCommands() As List(Of IRemoteAgentCommand)
            SyncLock syncRoot
                Return pending.OrderByDescending(Function(command) command.Priority).ToList()
            End SyncLock
        End Function

        Public Function GetRunningCommands() As List(Of IRemoteAgentCommand)
            SyncLock syncRoot
                Return New List(Of IRemoteAgentCommand)(running)
            End SyncLock
        End Function

        Private Sub StartCommands()
            Dim started As New List(Of IRemoteAgentCommand)
            SyncLock syncRoot
                For Each command As IRemoteAgentCommand In pending.OrderByDescending(Function(c) c.Priority).ToList()
                    If running.Any(Function(other) Excludes(command, other) OrElse Excludes(other, command)) Then Continue For
                    pending.Remove(command)
                    running.Add(command)
                    started.Add(command)
                Next
            End SyncLock
            For Each command As IRemoteAgentCommand In started
                Dim worker As New Threading.Thread(Sub() Run(command)) With {.IsBackground = True, .Name = "Remote command " & command.CommandId}
                worker.Start()
            Next
        End Sub

        ''' <summary>
        ''' Whether command may not run while other runs.
        ''' </summary>
        Private Shared Function Excludes(ByVal command As IRemoteAgentCommand, ByVal other As IRemoteAgentCommand) As Boolean
            If command.IsUniqueType AndAlso command.CommandNumber = other.CommandNumber Then Return True
            Return command.ConflictingCommands.Contains(other.CommandNumber)
        End Function

        Private Sub Run(ByVal command As IRemoteAgentCommand)
            Dim result As RemoteAgentCommandResult
            Try
                result = command.ExecuteCommand()
            Catch ex As Exception
                result = New RemoteAgentCommandResult With {.ResultValue = ex.Message, .ErrorLevel = 1, .OperationResult = RemoteAgentCommandOperationResult.Failed}
            End Try
            SyncLock syncRoot
                running.Remove(command)
            End SyncLock
            Try
                RaiseEvent CommandCompleted(Me, New RemoteAgentCommandCompletedEventArgs(command, result))
            Finally
                StartCommands()
            End Try
        End Sub
    End Class
End Namespace
