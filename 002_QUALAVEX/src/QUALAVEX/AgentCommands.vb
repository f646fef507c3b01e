Imports System.Collections.Specialized

Namespace QUALAVEX
    ''' <summary>
    ''' The commands the server sends the agent in its replies, and the agent's check-ins.
    ''' </summary>
    Public NotInheritable Class AgentCommands
        ''' <summary>
        ''' The status a reply's first field holds when the server failed the request.
        ''' </summary>
        Public Const FailureStatus As String = "0"

        ''' <summary>
        ''' The handler of each command number the server may send: it takes the command's
        ''' parameters and gives the result text, or throws when the command fails.
        ''' </summary>
        Public Shared ReadOnly Handlers As New Dictionary(Of Integer, Func(Of String, String)) From {
            {modEnums.QualaVexCommandIDs.SendStatus, Function(parameters) CStr(SendStatus(False, parameters))},
            {modEnums.RemoteCommandIDs.INIRead, Function(parameters) WithErrorLevel(AddressOf modINI.iniRead, parameters)},
            {modEnums.RemoteCommandIDs.INIWrite, Function(parameters) WithErrorLevel(AddressOf modINI.iniWrite, parameters)},
            {modEnums.RemoteCommandIDs.getPrinters, Function(parameters) Succeeded(Printers.SendPrinters())},
            {modEnums.QualaVexCommandIDs.SendPrinters, Function(parameters) Succeeded(Printers.SendPrinters())},
            {modEnums.RemoteCommandIDs.printCancelAll, PrinterCommand(Printer_Control_Commands.PRINTER_CONTROL_PURGE)},
            {modEnums.RemoteCommandIDs.printResume, PrinterCommand(Printer_Control_Commands.PRINTER_CONTROL_RESUME)},
            {modEnums.RemoteCommandIDs.printDefault, PrinterCommand(Printer_Control_Commands.PRINTER_SET_DEFAULT)},
            {modEnums.RemoteCommandIDs.printTest, PrinterCommand(Printer_Control_Commands.PRINTER_CONTROL_TESTPAGE)},
            {modEnums.RemoteCommandIDs.Logoff, ShutdownCommand(modEnums.RestartOptions.LogOff)},
            {modEnums.RemoteCommandIDs.Reboot, ShutdownCommand(modEnums.RestartOptions.Reboot)},
            {modEnums.RemoteCommandIDs.Shutdown, ShutdownCommand(modEnums.RestartOptions.ShutDown)},
            {modEnums.RemoteCommandIDs.Hibernate, ShutdownCommand(modEnums.RestartOptions.Hibernate)},
            {modEnums.RemoteCommandIDs.Suspend, ShutdownCommand(modEnums.RestartOptions.Suspend)},
            {modEnums.QualaVexCommandIDs.KillTrays, Function(parameters)
                                                        EndAllTrayPrograms()
                                                        Return "OK"
                                                    End Function},
            {modEnums.RemoteCommandIDs.getEvents, Function(parameters) Succeeded(modEventLogs.SendEventLogs())},
            {modEnums.QualaVexCommandIDs.SendEvents, Function(parameters) Succeeded(modEventLogs.SendEventLogs())},
            {modEnums.RemoteCommandIDs.Ping, Function(parameters) WithErrorLevel(MonitorRunner.PingCommand(10), parameters)},
            {modEnums.RemoteCommandIDs.qPing, Function(parameters) WithErrorLevel(MonitorRunner.PingCommand(1), parameters)},
            {modEnums.RemoteCommandIDs.GetPortString, AddressOf MonitorRunner.GetPortString},
            {modEnums.RemoteCommandIDs.TestMonitor, AddressOf MonitorRunner.TestMonitor},
            {modEnums.RemoteCommandIDs.LocalAgentMon, AddressOf MonitorRunner.InstallMonitor},
            {modEnums.RemoteCommandIDs.LocalAgentMonRemove, AddressOf MonitorRunner.RemoveMonitor},
            {modEnums.RemoteCommandIDs.SynchronizeMonitors, AddressOf MonitorRunner.SynchronizeMonitors},
            {modEnums.RemoteCommandIDs.UploadMonitorTrendingData, AddressOf MonitorRunner.UploadTrendingData},
            {modEnums.RemoteCommandIDs.ClearMonitorTrendingData, AddressOf MonitorRunner.ClearTrendingData},
            {modEnums.RemoteCommandIDs.getServices, Function(parameters) Succeeded(modServices.SendServices())},
            {modEnums.QualaVexCommandIDs.SendServices, Function(parameters) Succeeded(modServices.SendServices())},
            {modEnums.RemoteCommandIDs.UpdatePlugins, Function(parameters) CStr(Main.ObjPlugin.LoadPlugins())},
            {modEnums.RemoteCommandIDs.ShadowProtectControl, Function(parameters) WithErrorLevel(
                Function(text As String, ByRef errorLevel As Integer)
                    Dim p() As String = text.Split("|"c)
                    Return modShadowProtect.ControlShadowProtect(CInt(p(0)), If(p.Length > 1, p(1), ""), If(p.Length > 2, CInt(p(2)), 1), errorLevel)
                End Function, parameters)},
            {modEnums.RemoteCommandIDs.ShadowProtectEdit, Function(parameters) WithErrorLevel(
                Function(text As String, ByRef errorLevel As Integer)
                    Dim p() As String = text.Split("|"c)
                    Return modShadowProtect.ShadowProtectEdit(p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), CLng(p(8)), p(9), CLng(p(10)), CLng(p(11)), p(12), errorLevel)
                End Function, parameters)},
            {modEnums.RemoteCommandIDs.GetBackupJobs, Function(parameters) Succeeded(modShadowProtect.SendShadowProtect())},
            {modEnums.RemoteCommandIDs.BitsDownload, Function(parameters)
                                                         Dim p() As String = parameters.Split("|"c)
                                                         Return BitsJobHelper.GetJobStatusReport(BitsJobHelper.CreateTransferJob(p(0), p(1), CInt(p(2))))
                                                     End Function},
            {modEnums.RemoteCommandIDs.CleanDisk, Function(parameters) modDiskCleanUp.CleanDisk(True)},
            {modEnums.RemoteCommandIDs.SendSystemInfo, Function(parameters) Succeeded(Inventory.SendSystemInfo())},
            {modEnums.RemoteCommandIDs.SendNetworkInventory, Function(parameters) Succeeded(Inventory.SendNetworkInventroy())},
            {modEnums.RemoteCommandIDs.getHardware, Function(parameters) Succeeded(Inventory.SendHardware())},
            {modEnums.RemoteCommandIDs.getDiskInfo, Function(parameters) Succeeded(Inventory.SendDisks())},
            {modEnums.RemoteCommandIDs.Defrag, AddressOf DefragCommand},
            {modEnums.RemoteCommandIDs.SNMPString, AddressOf SnmpQueries.StringCommand},
            {modEnums.RemoteCommandIDs.SNMPWalk, AddressOf SnmpQueries.WalkCommand},
            {modEnums.RemoteCommandIDs.NetGetSNMPOID, Function(parameters) WithErrorLevel(AddressOf SnmpQueries.GetCommand, parameters)},
            {modEnums.RemoteCommandIDs.NetSetSNMPOID, Function(parameters) WithErrorLevel(AddressOf SnmpQueries.SetCommand, parameters)},
            {modEnums.RemoteCommandIDs.ScanForHotFixes, Function(parameters) Succeeded(modHotfix.SendHotFixes3())},
            {modEnums.RemoteCommandIDs.InstallHotFix, Function(parameters) WithErrorLevel(
                Function(text As String, ByRef errorLevel As Integer)
                    Dim p() As String = text.Split("|"c)
                    Return modHotfix.InstallHotFixes(New ArrayList(p(0).Split(","c)), False, errorLevel, If(p.Length > 1, New Guid(p(1)), Guid.Empty))
                End Function, parameters)},
            {modEnums.RemoteCommandIDs.WindowsUpdate, Function(parameters) WithErrorLevel(
                Function(text As String, ByRef errorLevel As Integer)
                    Dim p() As String = text.Split(New Char() {"|"c}, 2)
                    Return modWindowsUpdate.SetWindowsUpdate(CInt(p(0)), If(p.Length > 1, p(1), ""), errorLevel)
                End Function, parameters)},
            {modEnums.QualaVexCommandIDs.SendPatchReboot, ShutdownCommand(modEnums.RestartOptions.PatchReboot)},
            {modEnums.QualaVexCommandIDs.RunAppCareUpdate, Function(parameters)
                                                               PatchingOrchestrator.RunPendingThirdPartyPatches()
                                                               Return ""
                                                           End Function},
            {modEnums.QualaVexCommandIDs.StartAppCareDaytimePatching, Function(parameters) Succeeded(PatchingOrchestrator.TryRunPatchingCycle())},
            {modEnums.RemoteCommandIDs.ClearDaytimePatching, Function(parameters) Succeeded(PatchingOrchestrator.SetDaytimePatching(False))},
            {modEnums.RemoteCommandIDs.ToggleProbe, Function(parameters) Succeeded(BranoViaLibrary.BranoViaSystem.ToggleProbe(parameters))},
            {modEnums.RemoteCommandIDs.ProbeControl, Function(parameters) Succeeded(BranoViaLibrary.BranoViaSystem.ControlProbe(parameters))},
            {modEnums.RemoteCommandIDs.TFTPSend_Obsolete, Function(parameters) TftpSendCommand(parameters)}}

        ''' <summary>
        ''' TFTPSend: "file|server", the file of the base folder sent to the TFTP server (whose host
        ''' may carry a port) under its name.
        ''' </summary>
        Private Shared Function TftpSendCommand(ByVal parameters As String) As String
            Dim parts() As String = parameters.Split("|"c)
            Return Succeeded(TftpUploader.UploadFile(parts(0), If(parts.Length > 1, parts(1), "")))
        End Function

        ''' <summary>
        ''' Defrag: "drive|server drive id", the figures of one drive under the id SendDisks stored.
        ''' </summary>
        Private Shared Function DefragCommand(ByVal parameters As String) As String
            Dim parts() As String = parameters.Split("|"c)
            Inventory.SendDefragInfo(parts(0), If(parts.Length > 1, parts(1), "0"))
            Return ""
        End Function

        ''' <summary>
        ''' A routine that sets errorLevel to 0 when it succeeds and leaves it as the caller set it
        ''' otherwise.
        ''' </summary>
        Public Delegate Function ErrorLevelRoutine(ByVal parameters As String, ByRef errorLevel As Integer) As String

        ''' <summary>
        ''' Runs the routine with errorLevel 1; its result goes back as failed unless it set 0.
        ''' </summary>
        Private Shared Function WithErrorLevel(ByVal routine As ErrorLevelRoutine, ByVal parameters As String) As String
            Dim errorLevel As Integer = 1
            Dim result As String = routine(parameters, errorLevel)
            If errorLevel <> 0 Then Throw New CommandFailedException(result)
            Return result
        End Function

        Private Shared Function Succeeded(ByVal done As Boolean) As String
            If Not done Then Throw New CommandFailedException(CStr(done))
            Return CStr(done)
        End Function

        ''' <summary>
        ''' The print commands: the parameters are the printer's name.
        ''' </summary>
        Private Shared Function PrinterCommand(ByVal command As Printer_Control_Commands) As Func(Of String, String)
            Return Function(parameters) WithErrorLevel(Function(name As String, ByRef errorLevel As Integer) Printers.PrinterControl(command, name, errorLevel), parameters)
        End Function

        ''' <summary>
        ''' The power commands, through WindowsControl.ShutdownControl, which gives 1 when it fails.
        ''' </summary>
        Private Shared Function ShutdownCommand(ByVal how As modEnums.RestartOptions) As Func(Of String, String)
            Return Function(parameters)
                       If WindowsControl.ShutdownControl(how) <> 0 Then Throw New CommandFailedException("1")
                       Return "0"
                   End Function
        End Function

        Private Shared ReadOnly checkIns As New PeriodicLoop("Check-in", Function() CheckInSeconds() * 1000,
            Sub()
                Try
                    SendStatus(False, "")
                Catch ex As Exception
                    LogAgentEvent(AgentConstants.LogSection.Communication, AgentConstants.LogLevel.Errors, "Check-in: " & ex.Message)
                End Try
            End Sub)

        ''' <summary>
        ''' A reply is the plugin's data, "|||", then the commands part, or the commands part alone.
        ''' The commands part is "|"-separated: the status, then one "id,number,parameters" field a
        ''' command, the parameters in FormatString's encoding. Each command goes to its handler and
        ''' its result back to the server as cmdFinishCommand, a command with no handler as failed;
        ''' results are added to responses when it is given. True when the server answered and did
        ''' not fail the request. A command of the command processor (RemoteCommandHost.CreateCommand)
        ''' is queued there instead, and the processor reports it when it has run.
        ''' </summary>
        Public Shared Function ProcessIncomingCommands(ByVal reply As String, ByRef responses As List(Of String)) As Boolean
            If String.IsNullOrEmpty(reply) Then Return False
            Dim parts() As String = Split(reply, "|||")
            Dim fields() As String = parts(parts.Length - 1).Split("|"c)
            For Each field As String In fields.Skip(1)
                Dim command() As String = field.Split(","c)
                If command.Length < 3 Then Continue For
                Dim status As modEnums.CmdStatus = modEnums.CmdStatus.Success
                Dim result As String
                Dim handler As Func(Of String, String) = Nothing
                Try
                    Dim number As Integer = CInt(command(1))
                    Dim parameters As String = StringUtilities.EvvaLinStringDecode(command(2))
                    Dim queued As Interfaces.RemoteAgentCommands.IRemoteAgentCommand = RemoteCommandHost.CreateCommand(CInt(command(0)), number, parameters)
                    If queued IsNot Nothing Then
                        RemoteCommandHost.Processor.AddCommand(queued)
                        Continue For
                    End If
                    If Not Handlers.TryGetValue(number, handler) Then Throw New NotSupportedException("No handler for command " & command(1))
                    result = handler(parameters)
                Catch ex As Exception
                    status = modEnums.CmdStatus.Failed
                    result = ex.Message
                End Try
                If responses IsNot Nothing Then responses.Add(result)
                ReportFinished(command(0), status, result)
            Next
            Return fields(0) <> FailureStatus
        End Function

        ''' <summary>
        ''' Sends a command's status and result to the server (cmdFinishCommand).
        ''' </summary>
        Friend Shared Sub ReportFinished(ByVal commandId As String, ByVal status As modEnums.CmdStatus, ByVal result As String)
            AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdFinishCommand, New NameValueCollection From {
                {"CommandID", commandId}, {"Status", CStr(CInt(status))}, {"Result", AgentCommunications.FormatString(result)}}, "")
        End Sub

        ''' <summary>
        ''' Checks in with the server and runs the commands it answers with.
        ''' </summary>
        Public Shared Function SendStatus(ByVal full As Boolean, ByVal extra As String) As Boolean
            Return ProcessIncomingCommands(AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdStatus, New NameValueCollection(), extra), Nothing)
        End Function


        ''' <summary>
        ''' Asks the server to run a script on this computer; the server answers with the id of
        ''' the command it queued, 0 when it queued none.
        ''' </summary>
        Public Shared Function RunScriptOnMe(ByVal script As String, ByVal parameters As String, ByVal priority As Integer) As Integer
            Dim reply() As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdRunScriptonMe, New NameValueCollection From {
                {"ScriptID", script}, {"Parameters", AgentCommunications.FormatString(parameters)}, {"Priority", CStr(priority)}}, "").Split("|"c)
            Dim commandId As Integer
            If reply.Length > 1 AndAlso Integer.TryParse(reply(1), commandId) Then Return commandId
            Return 0
        End Function

        ''' <summary>
        ''' Checks in every CheckinInterval seconds, or every PokeSeconds seconds when no
        ''' interval is set, until StopCheckIns.
        ''' </summary>
        Public Shared Sub StartCheckIns()
            checkIns.Start()
        End Sub

        Public Shared Sub StopCheckIns()
            checkIns.Stop()
        End Sub

        Private Shared Function CheckInSeconds() As Integer
            Dim seconds As Integer
            If Integer.TryParse(CStr(Settings.GlobalSettings(GSettings.CheckinInterval)), seconds) AndAlso seconds > 0 Then Return seconds
            Return CInt(Settings.SystemSettings(Settings.SSettings.PokeSeconds))
        End Function
    End Class

    ''' <summary>
    ''' A command's routine ended without success; the message is its result.
    ''' </summary>
    Public Class CommandFailedException
        Inherits Exception

        Public Sub New(ByVal result As String)
            MyBase.New(result)
        End Sub
    End Class
End Namespace
