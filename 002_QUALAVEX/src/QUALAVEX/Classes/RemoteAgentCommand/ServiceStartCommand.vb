' Starts a named Windows service for the remote agent by running "net start", or another shell
' command on other compatibility levels, and packs the shell output and error level into a
' RemoteAgentCommandResult. The constructor stores the command id and the raw parameter text. The
' interface properties report fixed metadata, and ExecuteCommand does the work after recording its
' start time. When the parameter names the self-check service, a test log is written and opened
' and no service is touched. Exceptions raised inside the Try become cancelled or failed results,
' so callers read the outcome from OperationResult.
Imports MeldeLix.Constants
Imports QUALAVEX.Enums
Imports QUALAVEX.Interfaces.RemoteAgentCommands

Namespace QUALAVEX.Classes.RemoteAgentCommand

Public Class ServiceStartCommand
    Implements IRemoteAgentCommand
    
#Region "Fields"

    ''' <summary>
    ''' Caller-supplied id. Only a value above zero lets the catch blocks rewrite the result into a
    ''' cancelled or failed banner.
    ''' </summary>
    Private ReadOnly _commandId As Integer
    ''' <summary>
    ''' Raw parameter text. Its first "|"-separated field, or the whole trimmed text, becomes the
    ''' service name.
    ''' </summary>
    Private ReadOnly _parameters As String
    ''' <summary>
    ''' Holds the default Date value until ExecuteCommand stamps the local time, so StartDate read
    ''' before execution is not a real start time.
    ''' </summary>
    Private _startDate As Date = New Date()

#End Region

#Region "Constructors and Destructor"

    ''' <summary>
    ''' Stores both values as given with no validation, so a Nothing parameter string fails only
    ''' later, at the Split in ExecuteCommand.
    ''' </summary>
    Public Sub New(ByVal commandId As Integer, ByVal parameters As String)
        Me._parameters = parameters
        Me._commandId = commandId
    End Sub

#End Region

#Region "Interface Specific Properties"

    Public ReadOnly Property Priority() As RemoteAgentCommandPriority Implements IRemoteAgentCommand.Priority
        Get
            Return RemoteAgentCommandPriority.Normal
        End Get
    End Property

    Public ReadOnly Property CommandType() As RemoteAgentCommandType Implements IRemoteAgentCommand.CommandType
        Get
            Return RemoteAgentCommandType.User
        End Get
    End Property

    ''' <summary>
    ''' Fixed command number. The failure log in ExecuteCommand writes the same literal.
    ''' </summary>
    Public ReadOnly Property CommandNumber() As Integer Implements IRemoteAgentCommand.CommandNumber
        Get
            Return 58
        End Get
    End Property

    Public ReadOnly Property CommandId() As Integer Implements IRemoteAgentCommand.CommandId
        Get
            Return Me._commandId
        End Get
    End Property

    Public ReadOnly Property Parameters() As String Implements IRemoteAgentCommand.Parameters
        Get
            Return Me._parameters
        End Get
    End Property

    Public ReadOnly Property IsUniqueType() As Boolean Implements IRemoteAgentCommand.IsUniqueType
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property StartDate() As Date Implements IRemoteAgentCommand.StartDate
        Get
            Return Me._startDate
        End Get
    End Property

    Public ReadOnly Property ConflictingCommands() As IEnumerable(Of Integer) _
        Implements IRemoteAgentCommand.ConflictingCommands
        Get
            ' Each read returns a new empty list, so this command declares no conflicting command
            ' numbers.
            Return New List(Of Integer)()
        End Get
    End Property

#End Region

#Region "Execute Methods"

    ''' <summary>
    ''' Returns a result unless the Split before the Try throws. OperationResult is derived from
    ''' ErrorLevel alone after the Try, so any path that leaves ErrorLevel at 0 reports Successful.
    ''' </summary>
    Public Function ExecuteCommand() As RemoteAgentCommandResult Implements IRemoteAgentCommand.ExecuteCommand
        ' Stamped before any work so that StartDate reflects the attempt even when execution
        ' throws.
        Me._startDate = Now()

        Dim result As New RemoteAgentCommandResult()
        ' Runs outside the Try, so a Nothing parameter string reaches the caller as an exception.
        ' Parameter(0) is the text before the first "|": "Spooler|x" gives "Spooler", and text
        ' with no "|" is kept whole.
        Dim Parameter As String() = Me._parameters.Split("|"c)
        Try
            ' Parameters here is the property, the raw unsplit text. Only text containing a space
            ' takes this branch: "Print Spooler" does, while "Spooler" goes to the plain net start
            ' at the end.
            If Parameters.IndexOf(" ") > -1 Then
                If CompatibilityChecker.CheckCompatibility(modEnums.Compatiblity.BASIC) Then
                    ' A case-insensitive match of the first field against "remcheck" or the
                    ' self-check service name selects the test-log path instead of a service
                    ' start.
                    If Parameter(0).ToLowerInvariant = "remcheck" OrElse Parameter(0).ToLowerInvariant = Diagnostics2.RemChkSvc.ToLowerInvariant() Then
                        ' The success values are set before the file I/O, so an I/O exception
                        ' reaches the general catch with "No Activity" as the text kept below the
                        ' failure banner.
                        result.ResultValue = "No Activity"
                        result.ErrorLevel = 0

                        ' Passing False for append overwrites any earlier testlog.txt on each run.
                        ' The path is built from Settings.BasePath and passed through
                        ' ExpandEvvaLinPath.
                        Using sw As Global.System.IO.StreamWriter = New Global.System.IO.StreamWriter(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & "\logs\testlog.txt"), False)
                            sw.WriteLine("Running Test : Service Start")
                            sw.WriteLine("This text is written directly to disk, Cache is not used however the Agent must process this command as part of the test listed in the testlog.txt. Internet must be available and this will FAIL if the following line is missing the number 3 test : " & Diagnostics2.RemChkSvc & ".")
                            sw.WriteLine("Closing - Test Skipped")
                            sw.WriteLine("[line] " & Diagnostics2.RemChkSvc)
                            sw.WriteLine("[line] " & Diagnostics2.RemChkSvc)
                            sw.WriteLine("[line] " & Diagnostics2.RemChkSvc)
                            sw.WriteLine("[line]")
                            sw.WriteLine("[line] " & Diagnostics2.RemChkSvc)
                            sw.WriteLine("[line]")
                            sw.WriteLine("[line] " & Diagnostics2.RemChkSvc)
                            sw.Close()
                        End Using

                        ' Opens the freshly written log with the program associated with the file.
                        ' The Using only disposes the Process object and does not wait for that
                        ' program.
                        Using p As Process = Process.Start(SystemTasks.ExpandEvvaLinPath(Settings.BasePath & "\logs\testlog.txt"))

                        End Using
                    Else
                        If CompatibilityChecker.CheckCompatibility(modEnums.Compatiblity.BASIC) Then
                            ' Embedded double quotes are removed from the name before it is
                            ' wrapped in quotes, so the name stays a single quoted argument.
                            result.ResultValue = Processes.RunProcess("net", "[prefix] """ & Parameter(0).Replace("""", "") & """[suffix]", result.ErrorLevel, "", True, "", "", "", False)
                        Else
                            result.ResultValue = "Not Available"
                        End If
                        If CompatibilityChecker.CheckCompatibility(modEnums.Compatiblity.BASIC) Then
                            ' Uses the same quoting, so "Print Spooler" becomes start "Print
                            ' Spooler". ResultValue holds the output of this call when the method
                            ' returns.
                            result.ResultValue = Processes.RunProcess("net", "start """ & Parameter(0).Replace("""", "") & """", result.ErrorLevel, "", True, "", "", "", False)
                        Else
                            result.ResultValue = "Not Available"
                        End If
                    End If
                ElseIf CompatibilityChecker.CheckCompatibility(modEnums.Compatiblity.VISTA) Then
                    ' Reached only when BASIC compatibility fails and VISTA holds. The name is
                    ' quoted the same way as above.
                    result.ResultValue = Processes.RunProcess("[command]", """" & Parameter(0).Replace("""", "") & """ [suffix]", result.ErrorLevel, "", True, "", "", "", False)
                ElseIf CompatibilityChecker.CheckCompatibility(modEnums.Compatiblity.WinXP) Then
                    result.ResultValue = Processes.RunProcess("[command]", """" & Parameter(0).Replace("""", "") & """ [suffix]", result.ErrorLevel, "", True, "", "", "", False)
                Else
                    result.ResultValue = "Not Available"
                End If
            ElseIf CompatibilityChecker.CheckCompatibility(modEnums.Compatiblity.BASIC) Then
                ' A name without spaces is trimmed and stripped of quotes, so " Spooler " runs net
                ' start "Spooler".
                result.ResultValue = Processes.RunProcess("net", "start """ & Parameters.Trim().Replace("""", "") & """", result.ErrorLevel, "", True, "", "", "", False)
            Else
                result.ResultValue = "Not Available"
            End If

        Catch ex1 As Threading.ThreadAbortException
            ' Only commands with a positive id are reported as cancelled. Error level 0 makes the
            ' cancellation count as Successful. Other ids keep whatever result was already set.
            If Me._commandId > 0 Then
                result.ResultValue = "##### REMOTE COMMAND CANCELLED #####"
                result.ErrorLevel = 0
            End If
        Catch ex2 As Exception
            ' Logs the id, the current error level, the command number and at most the first 200
            ' characters of any output gathered before the failure.
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors,
                               "Failed to execute RemoteCommand(" & Me._commandId & "," & result.ErrorLevel &
                               "," & 58 & "," & Left(result.ResultValue, 200) &
                               "): " & ex2.Message)
            ' The trace record names the command by the Service_Start member of RemoteCommandIDs
            ' and carries the raw parameter text.
            Diagnostics2.EvvaLinBase.WriteTraceException(ex2, "ExecuteCommand",
                                                          Me._commandId,
                                                          System.Enum.GetName(GetType(RemoteCommandIDs),
                                                           RemoteCommandIDs.Service_Start), Me._parameters,
                                                          result.ResultValue, result.ErrorLevel)
            ' Any earlier output is kept below the failure banner. Error level 1 makes the
            ' operation result Failed.
            If Me.CommandId > 0 Then
                result.ResultValue = String.Format("##### REMOTE COMMAND FAILED ({0}) #####" & vbCrLf & "{1}",
                                                    ex2.Message, result.ResultValue)
                result.ErrorLevel = 1
            End If
        End Try
        ' Any nonzero error level, including one returned by the shell, maps to Failed.
        result.OperationResult = If(result.ErrorLevel = 0, RemoteAgentCommandOperationResult.Successful, RemoteAgentCommandOperationResult.Failed)

        Return result
    End Function

#End Region

End Class

End Namespace
