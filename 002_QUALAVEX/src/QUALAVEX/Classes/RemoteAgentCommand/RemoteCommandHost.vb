Imports QUALAVEX.Classes.RemoteAgentCommand
Imports QUALAVEX.Classes.RemoteAgentCommand.Template
Imports QUALAVEX.Enums
Imports QUALAVEX.Interfaces.RemoteAgentCommands

Namespace QUALAVEX
    ''' <summary>
    ''' The agent's command processor and what goes through it: Service_Start as ServiceStartCommand,
    ''' and each number a loaded plugin's service command claims as RemoteAgentPluginCommand. Each
    ''' result goes back to the server as cmdFinishCommand, as AgentCommands reports its handlers'.
    ''' </summary>
    Public NotInheritable Class RemoteCommandHost
        Public Shared ReadOnly Processor As RemoteAgentCommandProcessor = CreateProcessor()

        ''' <summary>
        ''' Held while the agent template's tray menus are saved.
        ''' </summary>
        Public Shared ReadOnly TemplateLock As New Object

        Private Shared Function CreateProcessor() As RemoteAgentCommandProcessor
            Dim created As New RemoteAgentCommandProcessor()
            AddHandler created.CommandCompleted, AddressOf ReportResult
            Return created
        End Function

        ''' <summary>
        ''' The command the processor runs for this command number, or Nothing when it is not one of
        ''' the processor's.
        ''' </summary>
        Public Shared Function CreateCommand(ByVal commandId As Integer, ByVal commandNumber As Integer, ByVal parameters As String) As IRemoteAgentCommand
            If commandNumber = modEnums.RemoteCommandIDs.Service_Start Then Return New ServiceStartCommand(commandId, parameters)
            Dim plugin As ISvcCommand = Nothing
            If Main.ObjPlugin.SvcCommandPlugin.TryGetValue(commandNumber, plugin) Then
                Return New RemoteAgentPluginCommand(plugin, commandNumber, commandId, parameters, RemoteAgentCommandType.User)
            End If
            Return Nothing
        End Function

        Private Shared Sub ReportResult(ByVal sender As Object, ByVal e As RemoteAgentCommandCompletedEventArgs)
            Dim status As modEnums.CmdStatus = If(e.Result.OperationResult = RemoteAgentCommandOperationResult.Successful, modEnums.CmdStatus.Success, modEnums.CmdStatus.Failed)
            AgentCommands.ReportFinished(CStr(e.Command.CommandId), status, e.Result.ResultValue)
        End Sub

        ''' <summary>
        ''' Asks the server for the agent template (request 31) on a thread of its own, then applies its
        ''' settings and saves its tray menus where the tray reads them.
        ''' </summary>
        Public Shared Sub StartTemplateUpdate()
            Dim worker As New Threading.Thread(AddressOf UpdateTemplate) With {.IsBackground = True, .Name = "Agent template"}
            worker.Start()
        End Sub

        Private Shared Sub UpdateTemplate()
            Try
                Dim command As New UpdateTemplateCommand(New LogErrorModuleWrapper(), New GALRIZO.System.Wrappers.Win32.RegistryWrapper(Microsoft.Win32.Registry.LocalMachine, RegistryHelpers.DisplayTitle),
                                                         New RemoteAgent.Service.AgentSystemSettings(), New RemoteAgent.Service.AgentCommunicationWrapper(), New RemoteAgent.Service.ClientCryptoFactory(), TemplateLock)
                If command.UpdateTemplate() Then
                    LogEvent(String.Format("Agent template applied, {0} tray menus saved", command.TrayMenuRepo.GetMenus().Count), False, False)
                Else
                    LogEvent("Agent template not applied", True, False)
                End If
            Catch ex As Exception
                LogEvent("Agent template not applied: " & ex.Message, True, False)
            End Try
        End Sub
    End Class
End Namespace
