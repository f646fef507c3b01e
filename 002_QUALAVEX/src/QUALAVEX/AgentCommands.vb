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
            {modEnums.QualaVexCommandIDs.SendStatus, Function(parameters) CStr(SendStatus(False, parameters))}}

        Private Shared checkInThread As Threading.Thread
        Private Shared ReadOnly checkInStop As New Threading.ManualResetEvent(False)

        ''' <summary>
        ''' A reply is the plugin's data, "|||", then the commands part, or the commands part alone.
        ''' The commands part is "|"-separated: the status, then one "id,number,parameters" field a
        ''' command, the parameters in FormatString's encoding. Each command goes to its handler and
        ''' its result back to the server as cmdFinishCommand, a command with no handler as failed;
        ''' results are added to responses when it is given. True when the server answered and did
        ''' not fail the request.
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
                    If Not Handlers.TryGetValue(CInt(command(1)), handler) Then Throw New NotSupportedException("No handler for command " & command(1))
                    result = handler(StringUtilities.EvvaLinStringDecode(command(2)))
                Catch ex As Exception
                    status = modEnums.CmdStatus.Failed
                    result = ex.Message
                End Try
                If responses IsNot Nothing Then responses.Add(result)
                AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdFinishCommand, New NameValueCollection From {
                    {"CommandID", command(0)}, {"Status", CStr(CInt(status))}, {"Result", AgentCommunications.FormatString(result)}}, "")
            Next
            Return fields(0) <> FailureStatus
        End Function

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
        ''' Checks in every CheckinInterval seconds, or every SystemSettings(0) seconds when no
        ''' interval is set, until StopCheckIns.
        ''' </summary>
        Public Shared Sub StartCheckIns()
            checkInStop.Reset()
            checkInThread = New Threading.Thread(
                Sub()
                    Do
                        Try
                            SendStatus(False, "")
                        Catch ex As Exception
                            LogAgentEvent(AgentConstants.LogSection.Communication, AgentConstants.LogLevel.Errors, "Check-in: " & ex.Message)
                        End Try
                    Loop Until checkInStop.WaitOne(CheckInSeconds() * 1000)
                End Sub) With {.IsBackground = True, .Name = "Check-in"}
            checkInThread.Start()
        End Sub

        Public Shared Sub StopCheckIns()
            If checkInThread Is Nothing Then Return
            checkInStop.Set()
            checkInThread.Join()
            checkInThread = Nothing
        End Sub

        Private Shared Function CheckInSeconds() As Integer
            Dim seconds As Integer
            If Integer.TryParse(CStr(Settings.GlobalSettings(GSettings.CheckinInterval)), seconds) AndAlso seconds > 0 Then Return seconds
            Return CInt(Settings.SystemSettings(0))
        End Function
    End Class
End Namespace
