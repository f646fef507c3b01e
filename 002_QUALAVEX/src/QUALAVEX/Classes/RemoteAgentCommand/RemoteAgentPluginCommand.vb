' Wraps a plugin's ISvcCommand so it can be handled as an IRemoteAgentCommand. The constructors
' store identity, parameters, type, priority and uniqueness, and these stay read-only afterwards,
' so the properties only expose them. ExecuteCommand is the only place state changes. It stamps
' the start time, hands the stored parameter string to the plugin, and turns the plugin's error
' level into a success or failure result.
Imports QUALAVEX.Enums
Imports QUALAVEX.Interfaces.RemoteAgentCommands
Imports EvvaLin.Interfaces

Namespace QUALAVEX.Classes.RemoteAgentCommand
    Public Class RemoteAgentPluginCommand
        Implements IRemoteAgentCommand

        ''' <summary>
        ''' The Normal initializer is always replaced, because every constructor ends in the full
        ''' overload, which assigns priority.
        ''' </summary>
        Private ReadOnly _priority As RemoteAgentCommandPriority = RemoteAgentCommandPriority.Normal
        Private ReadOnly _type As RemoteAgentCommandType
        Private ReadOnly _commandNumber As Integer
        Private ReadOnly _commandId As Integer
        Private ReadOnly _parameters As String
        Private ReadOnly uniqueType As Boolean
        ''' <summary>
        ''' No constructor sets this, so it keeps the Date default until ExecuteCommand runs, and
        ''' each later execution overwrites it.
        ''' </summary>
        Private _startDate As Date
        Private ReadOnly _conflictingCommands As IEnumerable(Of Integer)
        Private ReadOnly pluginCommand As ISvcCommand

        Public Sub New(pluginCommand As ISvcCommand, commandNumber As Integer, commandId As Integer, parameters As String, commandType As RemoteAgentCommandType)
            ' Defaults priority to Normal and marks the command as a unique type.
            Me.New(pluginCommand, commandNumber, commandId, parameters, commandType, RemoteAgentCommandPriority.Normal, True)
        End Sub

        Public Sub New(pluginCommand As ISvcCommand, commandNumber As Integer, commandId As Integer, parameters As String, commandType As RemoteAgentCommandType, priority As RemoteAgentCommandPriority)
            ' Same as the shortest overload but with a caller-chosen priority; uniqueness still
            ' defaults to True.
            Me.New(pluginCommand, commandNumber, commandId, parameters, commandType, priority, True)
        End Sub

        Public Sub New(pluginCommand As ISvcCommand, commandNumber As Integer, commandId As Integer, parameters As String, commandType As RemoteAgentCommandType, priority As RemoteAgentCommandPriority, isUniqueType As Boolean)
            Me.pluginCommand = pluginCommand
            _commandNumber = commandNumber
            _commandId = commandId
            _parameters = parameters
            _type = commandType
            _priority = priority
            uniqueType = isUniqueType
            ' A fresh empty list, so ConflictingCommands never returns Nothing; no member of this
            ' class adds entries to it.
            _conflictingCommands = New List(Of Integer)
        End Sub

        Public ReadOnly Property Priority As RemoteAgentCommandPriority Implements IRemoteAgentCommand.Priority
            Get
                Return _priority
            End Get
        End Property

        Public ReadOnly Property CommandType As RemoteAgentCommandType Implements IRemoteAgentCommand.CommandType
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property CommandNumber As Integer Implements IRemoteAgentCommand.CommandNumber
            Get
                Return _commandNumber
            End Get
        End Property

        Public ReadOnly Property CommandId As Integer Implements IRemoteAgentCommand.CommandId
            Get
                Return _commandId
            End Get
        End Property

        Public ReadOnly Property Parameters As String Implements IRemoteAgentCommand.Parameters
            Get
                Return _parameters
            End Get
        End Property

        Public ReadOnly Property IsUniqueType As Boolean Implements IRemoteAgentCommand.IsUniqueType
            Get
                Return uniqueType
            End Get
        End Property

        Public ReadOnly Property StartDate As Date Implements IRemoteAgentCommand.StartDate
            Get
                Return _startDate
            End Get
        End Property

        Public ReadOnly Property ConflictingCommands As IEnumerable(Of Integer) Implements IRemoteAgentCommand.ConflictingCommands
            Get
                Return _conflictingCommands
            End Get
        End Property

        Public Function ExecuteCommand() As RemoteAgentCommandResult Implements IRemoteAgentCommand.ExecuteCommand
            ' Taken with Now, so it is local time, recorded before the plugin runs; it marks when
            ' execution began, not when it finished.
            _startDate = Now()
            Dim result As New RemoteAgentCommandResult
            With result
                ' If the plugin declares the error-level parameter ByRef, VB copies
                ' result.ErrorLevel in and writes the plugin's value back to the property after
                ' the call, which is what the next line reads.
                .ResultValue = pluginCommand.ExecuteCommand(Parameters, result.ErrorLevel)
                ' Zero means Successful and any other value, such as 3 or -1, means Failed.
                .OperationResult = If(.ErrorLevel = 0, RemoteAgentCommandOperationResult.Successful, RemoteAgentCommandOperationResult.Failed)
            End With
            Return result
        End Function

    End Class
End Namespace
