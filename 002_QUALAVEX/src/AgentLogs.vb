Imports MeldeLix.Constants

''' <summary>
''' The agent's logs. LogEvent writes to the agent log (LogService) and to the event log (the
''' clsLogger in Diagnostics2.EventLogger); LogAgentEvent writes to the agent log when its level is within
''' the level set for its section in Settings.TracingOptions.
''' </summary>
Public Module LogError
    Public Enum Event_Type
        [Error] = AgentConstants.LogLevel.Errors
        Warning = AgentConstants.LogLevel.SignificantActivity
        Information = AgentConstants.LogLevel.NormalActivity
    End Enum

    ''' <summary>
    ''' The level set for a section; a section with no level set logs errors only.
    ''' </summary>
    Public Function GetTracingOptionLevel(ByVal section As Integer) As Integer
        Dim level As Object = QUALAVEX.Settings.TracingOptions(section)
        If level Is Nothing Then Return AgentConstants.LogLevel.Errors
        Return CInt(level)
    End Function

    Public Sub LogAgentEvent(ByVal section As Integer, ByVal level As Integer, ByVal text As String)
        If level <= GetTracingOptionLevel(section) Then LogService.WriteLogEntry(text)
    End Sub

    Public Sub LogEvent(ByVal text As String, ByVal isError As Boolean, ByVal isPlugin As Boolean)
        LogService.WriteLogEntry(text)
        Diagnostics2.EventLogger.LogEvent(text, If(isError, EventLogEntryType.Error, EventLogEntryType.Information), 1, isPlugin)
    End Sub

    Public Sub LogPatch(ByVal text As String)
        LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.SignificantActivity, text)
    End Sub
End Module

''' <summary>
''' The older names of the agent's log calls.
''' </summary>
Public NotInheritable Class AgentMaintenance
    Public Shared Sub LogTraced(ByVal section As Integer, ByVal level As Integer, ByVal text As String)
        LogAgentEvent(section, level, text)
    End Sub

    Public Shared Sub WriteLog(ByVal text As String, ByVal isError As Boolean, ByVal isPlugin As Boolean)
        LogEvent(text, isError, isPlugin)
    End Sub

    Public Shared Sub AppendRotatingLog(ByVal text As String)
        LogService.WriteLogEntry(text)
    End Sub

    Public Shared Sub LogException(ByVal text As String, ByVal ex As Exception)
        LogEvent(text & ": " & ex.Message, True, False)
    End Sub
End Class

''' <summary>
''' A trace writer for one log section: traces are written to the agent log when the section's
''' level is NormalActivity, exceptions when it is at least Errors.
''' </summary>
Public Class ServiceTrace
    Private ReadOnly section As Integer

    Public Sub New(ByVal section As Integer)
        Me.section = section
    End Sub

    Public ReadOnly Property TracingEnabled As Boolean
        Get
            Return GetTracingOptionLevel(section) >= AgentConstants.LogLevel.NormalActivity
        End Get
    End Property

    Public Sub WriteTrace(ByVal text As String, ByVal ParamArray args() As Object)
        If TracingEnabled Then LogService.WriteLogEntry(FormatTrace(text, args))
    End Sub

    Public Sub WriteTraceException(ByVal ex As Exception, ByVal text As String, ByVal ParamArray args() As Object)
        If GetTracingOptionLevel(section) >= AgentConstants.LogLevel.Errors Then
            LogService.WriteLogEntry(FormatTrace(text, args) & " " & ex.ToString())
        End If
    End Sub

    Private Shared Function FormatTrace(ByVal text As String, ByVal args() As Object) As String
        If args Is Nothing OrElse args.Length = 0 Then Return text
        Return String.Format(text, args)
    End Function
End Class

''' <summary>
''' The section the older modules log their events under.
''' </summary>
Public Enum WTEventType
    Information = EventLogEntryType.Information
End Enum

''' <summary>
''' Sections and levels under the names the patching, role, backup and probe modules pass to
''' LogAgentEvent; their values are those of AgentConstants.
''' </summary>
Public Enum LogSource
    Commands = AgentConstants.LogSection.Commands
End Enum

Public Enum LogLevel
    Errors = AgentConstants.LogLevel.Errors
    SignificantActivity = AgentConstants.LogLevel.SignificantActivity
    NormalActivity = AgentConstants.LogLevel.NormalActivity
    Progress = AgentConstants.LogLevel.NormalActivity
End Enum

Public Enum LTErrorLoggingOptions
    lnErrors1 = AgentConstants.LogSection.Inventory
End Enum

Public Enum LogType
    ERRORS = AgentConstants.LogLevel.Errors
    NETWORK = AgentConstants.LogLevel.SignificantActivity
    File_System = AgentConstants.LogLevel.SignificantActivity
    Backup = AgentConstants.LogLevel.SignificantActivity
End Enum

Public Enum LogLevels
    Warning = AgentConstants.LogSection.Generic
    ALL_MSG = AgentConstants.LogLevel.NormalActivity
End Enum
