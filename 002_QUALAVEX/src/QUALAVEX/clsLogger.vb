' Writes application messages to the Windows event log under two sources: the name given to the
' constructor and a plugin name derived from it. CreateSources registers each source, plus an
' optional extra one, under a localized target log, and caps that log's size when anything was
' registered. Every ILogger level method funnels through LogEvent into LogEventEntry.
' LogEventEntry writes only when the chosen source already maps to the target log, so entries are
' skipped while a source is missing or bound elsewhere. Failures are returned as False or
' swallowed rather than thrown.
Imports System.Reflection

Imports EvvaLin.Interfaces

Namespace QUALAVEX
Public Class clsLogger
    Implements ILogger

    Private ReadOnly MajorVersion As Integer = Assembly.GetExecutingAssembly().GetName().Version.Major
    Private ReadOnly MinorVersion As Integer = Assembly.GetExecutingAssembly().GetName().Version.Minor
    Private Const SystemName As String = "RMM System"
    Private ReadOnly Source As String
    Private ReadOnly PluginSource As String
    Private ReadOnly DateStamp As String = Today.Date.Year & Today.Date.Month.ToString().PadLeft(2, "0"c) & Today.Date.Day.ToString().PadLeft(2, "0"c)
    Private Const ErrorFileSuffix As String = "_LTcErrors.txt"

    ''' <summary>
    ''' The plugin source is the given name plus a localized suffix, so each instance works with two
    ''' distinct source names.
    ''' </summary>
    Public Sub New(ByVal mSource As String)
        Source = mSource
        PluginSource = mSource & L10N.GetString(19954)
    End Sub

    ''' <summary>
    ''' Re-registers any source that is absent or tied to a different log, then applies size and
    ''' overflow settings to the target log only if at least one registration happened.
    ''' </summary>
    Public Sub CreateSources(Optional ByVal AdditionalSource As String = "")
        Try
            Dim br As Boolean = False
            ' An existing source must be deleted before it is re-created, because
            ' CreateEventSource rejects a name that is already registered.
            If Not EventLog.SourceExists(Source) OrElse EventLog.LogNameFromSourceName(Source, L10N.GetString(19946)) <> L10N.GetString(19948) Then
                Dim oEventSource As New EventSourceCreationData(Source, L10N.GetString(19948))
                If EventLog.SourceExists(Source) Then EventLog.DeleteEventSource(Source)
                EventLog.CreateEventSource(oEventSource)
                br = True
            End If
            If Not EventLog.SourceExists(PluginSource) OrElse EventLog.LogNameFromSourceName(PluginSource, L10N.GetString(19946)) <> L10N.GetString(19948) Then
                Dim oEventSource As New EventSourceCreationData(PluginSource, L10N.GetString(19948))
                If EventLog.SourceExists(PluginSource) Then EventLog.DeleteEventSource(PluginSource)
                EventLog.CreateEventSource(oEventSource)
                br = True
            End If
            ' An empty AdditionalSource is skipped entirely, so the default call handles only the
            ' two built-in sources.
            If AdditionalSource <> "" AndAlso (Not EventLog.SourceExists(AdditionalSource) OrElse EventLog.LogNameFromSourceName(AdditionalSource, L10N.GetString(19946)) <> L10N.GetString(19948)) Then
                Dim oEventSource As New EventSourceCreationData(AdditionalSource, L10N.GetString(19948))
                If EventLog.SourceExists(AdditionalSource) Then EventLog.DeleteEventSource(AdditionalSource)
                EventLog.CreateEventSource(oEventSource)
                br = True
            End If
            If Not br Then Return
            Using oLogger = New EventLog(L10N.GetString(19948))
                ' 5120 kilobytes caps the log at 5 MB; with OverwriteAsNeeded, the retention-day
                ' argument of 0 is not used.
                oLogger.MaximumKilobytes = 5120
                oLogger.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0)
            End Using
        Catch ex As Exception
            ' Registration usually needs administrative rights; failures are reported through
            ' LogEvent, which itself never throws.
            LogEvent(L10N.GetString(19943) + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the format with the inner exception's message when one exists, and always writes to
    ''' the main source as an Error entry.
    ''' </summary>
    Sub LogEventHandler(ByVal ID As String, ByVal ex As Exception) Implements ILogger.ErrorHandler
        If ex.InnerException IsNot Nothing Then
            LogEventEntry(String.Format(L10N.GetString(19896), ID, ex.TargetSite.Name, ex.Message, ex.StackTrace, ex.InnerException.Message), EventLogEntryType.Error, 1000, False)
        Else
            LogEventEntry(String.Format(L10N.GetString(19796), ID, ex.TargetSite.Name, ex.Message, ex.StackTrace), EventLogEntryType.Error, 1000, False)
        End If
    End Sub

#Region "Legacy Logging AddOns"
    ''' <summary>
    ''' Checks the source-to-log mapping before each write, so nothing is written until
    ''' CreateSources has bound the source to the target log.
    ''' </summary>
    Public Function LogEventEntry(ByVal message As String, ByVal eType As EventLogEntryType, ByVal EventID As Integer, ByVal IsPlugin As Boolean) As Boolean
        Try
            If IsPlugin Then
                If EventLog.LogNameFromSourceName(PluginSource, L10N.GetString(19946)) = L10N.GetString(19948) Then
                    EventLog.WriteEntry(PluginSource, message, eType, EventID)
                End If
            Else
                If EventLog.LogNameFromSourceName(Source, L10N.GetString(19946)) = L10N.GetString(19948) Then
                    ' Only main-source entries are wrapped in a format that appends the assembly's
                    ' major and minor version; plugin entries are written as given.
                    EventLog.WriteEntry(Source, String.Format(L10N.GetString(19830), message, Assembly.GetExecutingAssembly().GetName().Version.Major, Assembly.GetExecutingAssembly().GetName().Version.Minor), eType, EventID)
                End If
            End If

            Return True
        Catch
            ' Any failure becomes False, and LogEvent discards this result.
            Return False
        End Try
    End Function

    Public Sub LogWithSource(ByVal Src As String, ByVal message As String, ByVal eType As EventLogEntryType, ByVal EventID As Integer, ByVal IsPlugin As Boolean)
        Try
            ' Writes straight to the named source without the mapping check used by LogEventEntry,
            ' and silently ignores any error.
            EventLog.WriteEntry(Src, message, eType, EventID)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Defaults to an Information entry with event ID 1 on the main source.
    ''' </summary>
    Public Sub LogEvent(ByVal message As String, Optional ByVal eType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 1, Optional ByVal IsPlugin As Boolean = False) Implements ILogger.LogEvent
        LogEventEntry(message, eType, EventID, IsPlugin)
    End Sub
#End Region

    Public Sub Debug(ByVal message As String) Implements ILogger.Debug
        LogEvent(message)
    End Sub

    ''' <summary>
    ''' String.Format throws FormatException on malformed placeholders, and nothing here catches it.
    ''' </summary>
    Public Sub Debug(ByVal message As String, ByVal ParamArray args() As String) Implements ILogger.Debug
        Debug(String.Format(message, args))
    End Sub

    Public Sub [Error](ByVal message As String) Implements ILogger.Error
        LogEvent(message, EventLogEntryType.Error)
    End Sub

    Public Sub [Error](ByVal message As String, ByVal ParamArray args() As String) Implements ILogger.Error
        [Error](String.Format(message, args))
    End Sub

    ''' <summary>
    ''' Fatal and Error produce identical entries.
    ''' </summary>
    Public Sub Fatal(ByVal message As String) Implements ILogger.Fatal
        LogEvent(message, EventLogEntryType.Error)
    End Sub

    Public Sub Fatal(ByVal message As String, ByVal ParamArray args() As String) Implements ILogger.Fatal
        Fatal(String.Format(message, args))
    End Sub

    Public Sub Info(ByVal message As String) Implements ILogger.Info
        LogEvent(message)
    End Sub

    Public Sub Info(ByVal message As String, ByVal ParamArray args() As String) Implements ILogger.Info
        Info(String.Format(message, args))
    End Sub

    Public Property TargetClass As Type Implements ILogger.TargetClass

    ''' <summary>
    ''' Trace, Debug and Info all write Information entries, so the event log does not separate
    ''' these levels.
    ''' </summary>
    Public Sub Trace(ByVal message As String) Implements ILogger.Trace
        LogEvent(message)
    End Sub

    Public Sub Trace(ByVal message As String, ByVal ParamArray args() As String) Implements ILogger.Trace
        Trace(String.Format(message, args))
    End Sub

    ''' <summary>
    ''' Warn is the only level method that produces Warning entries.
    ''' </summary>
    Public Sub Warn(ByVal message As String) Implements ILogger.Warn
        LogEvent(message, EventLogEntryType.Warning)
    End Sub

    Public Sub Warn(ByVal message As String, ByVal ParamArray args() As String) Implements ILogger.Warn
        Warn(String.Format(message, args))
    End Sub
End Class

End Namespace
