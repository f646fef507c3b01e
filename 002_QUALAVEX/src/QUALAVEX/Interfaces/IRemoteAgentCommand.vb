Imports QUALAVEX.Enums

Namespace QUALAVEX.Interfaces.RemoteAgentCommands
    ''' <summary>
    ''' A command from the server that the command processor (RemoteCommandHost.Processor) queues
    ''' and runs: higher Priority first; a unique-typed command never runs beside another of its
    ''' CommandNumber; a command waits while one of its ConflictingCommands runs.
    ''' </summary>
    Public Interface IRemoteAgentCommand
        ReadOnly Property Priority As RemoteAgentCommandPriority
        ReadOnly Property CommandType As RemoteAgentCommandType
        ReadOnly Property CommandNumber As Integer
        ''' <summary>
        ''' The server's id of this command, which its result is reported under.
        ''' </summary>
        ReadOnly Property CommandId As Integer
        ReadOnly Property Parameters As String
        ReadOnly Property IsUniqueType As Boolean
        ReadOnly Property StartDate As Date
        ReadOnly Property ConflictingCommands As IEnumerable(Of Integer)
        Function ExecuteCommand() As RemoteAgentCommandResult
    End Interface

    ''' <summary>
    ''' What a command gave: its text, its error level and whether it succeeded.
    ''' </summary>
    Public Class RemoteAgentCommandResult
        Public Property ResultValue As String
        Public Property ErrorLevel As Integer
        Public Property OperationResult As RemoteAgentCommandOperationResult
    End Class
End Namespace

Namespace QUALAVEX.Enums
    Public Enum RemoteAgentCommandPriority
        Low
        Normal
        High
    End Enum

    Public Enum RemoteAgentCommandType
        User
    End Enum

    Public Enum RemoteAgentCommandOperationResult
        Successful
        Failed
    End Enum
End Namespace
