' Writes application messages to the Windows event log named "RMM System", under one of two
' sources built from the constructor argument: the plain name, and the same name with " Plugin"
' appended. CreateSources registers those sources, and an optional third, under that log and sizes
' the log. It should run before any logging, because LogEventEntry checks that the source belongs
' to this log and silently skips the entry when it does not. Every other logging member, including
' the ILogger and ILoggerWrapper implementations, passes its message to LogEventEntry, which
' catches its own exceptions.
Imports System.Reflection
Imports EvvaLin.Interfaces


Namespace Logging
Public Class clsLogger
    Implements ILogger
    Implements ILoggerWrapper

    ''' <summary>
    ''' Name of the target log; each source is checked against this value and re-registered under it
    ''' when it points to another log.
    ''' </summary>
    Private Const cLogname As String = "RMM System"

    ''' <summary>
    ''' Source takes ordinary entries and SourcePlugin takes entries flagged IsPlugin; for the
    ''' argument "Agent" they are "Agent" and "Agent Plugin".
    ''' </summary>
    Private ReadOnly Source As String
    Private ReadOnly SourcePlugin As String

    Public Sub New(mSource As String)
        Source = mSource
        SourcePlugin = mSource & " Plugin"
    End Sub

    Public Sub CreateSources(Optional AdditionalSource As String = "")
        Try
            Dim NewSourcesInstalled As Boolean = False

            ' If a source is missing, or is registered under a different log, it is deleted when
            ' present and recreated under cLogname; a source already bound to cLogname is left as
            ' it is.
            If Not EventLog.SourceExists(Source) OrElse Not EventLog.LogNameFromSourceName(Source, ".") = cLogname Then
                Dim escData As New EventSourceCreationData(Source, cLogname)

                If EventLog.SourceExists(Source) Then
                    EventLog.DeleteEventSource(Source)
                End If
                EventLog.CreateEventSource(escData)
                NewSourcesInstalled = True
            End If

            If Not EventLog.SourceExists(SourcePlugin) OrElse Not EventLog.LogNameFromSourceName(SourcePlugin, ".") = cLogname Then
                Dim escData As New EventSourceCreationData(SourcePlugin, cLogname)

                If EventLog.SourceExists(SourcePlugin) Then
                    EventLog.DeleteEventSource(SourcePlugin)
                End If
                EventLog.CreateEventSource(escData)
                NewSourcesInstalled = True
            End If

            ' An empty AdditionalSource skips the third registration; otherwise the same
            ' delete-and-recreate rule applies.
            If AdditionalSource <> "" Then
                If Not EventLog.SourceExists(AdditionalSource) OrElse Not EventLog.LogNameFromSourceName(AdditionalSource, ".") = cLogname Then
                    Dim escData As New EventSourceCreationData(AdditionalSource, cLogname)

                    If EventLog.SourceExists(AdditionalSource) Then
                        EventLog.DeleteEventSource(AdditionalSource)
                    End If

                    EventLog.CreateEventSource(escData)
                    NewSourcesInstalled = True
                End If
            End If

            ' Log limits are set only when at least one source was created or recreated: a 5120 KB
            ' cap, with old entries overwritten as needed (the retention-days argument is 0).
            If NewSourcesInstalled Then
                Using oLog As New EventLog(cLogname)
                    oLog.MaximumKilobytes = 5120
                    oLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0)
                End Using
            End If
        Catch ex As Exception
            ' Failures are reported through LogEvent instead of being rethrown; LogEventEntry
            ' swallows its own errors, so this report cannot throw, and it is skipped if the
            ' source is not bound to cLogname.
            LogEvent("Failed to Create Sources Error: " & ex.Message, EventLogEntryType.Information, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Records an exception as an Error entry with event ID 1000 on the non-plugin source; the
    ''' inner exception's message is appended only when there is one.
    ''' </summary>
    Public Sub LogEventHandler(ID As String, ex As Exception)
        If Not ex.InnerException Is Nothing Then
            LogEventEntry(String.Format("ID:{0} Name:{1} MSG:{2} STACK:{3} INNER:{4}", ID, ex.TargetSite.Name, ex.Message, ex.StackTrace, ex.InnerException.Message), EventLogEntryType.Error, 1000, False)
        Else
            LogEventEntry(String.Format("ID:{0} Name:{1} MSG:{2} STACK:{3}", ID, ex.TargetSite.Name, ex.Message, ex.StackTrace), EventLogEntryType.Error, 1000, False)
        End If
    End Sub

    ''' <summary>
    ''' Writes only when the chosen source is bound to cLogname; it returns True even when the entry
    ''' is skipped for that reason, and False only when an exception occurs.
    ''' </summary>
    Public Function LogEventEntry(message As String, eType As EventLogEntryType, EventID As Integer, IsPlugin As Boolean) As Boolean
        Try
            If IsPlugin Then
                If EventLog.LogNameFromSourceName(SourcePlugin, ".") = cLogname Then
                    EventLog.WriteEntry(SourcePlugin, message, eType, EventID)
                End If
            Else
                If EventLog.LogNameFromSourceName(Source, ".") = cLogname Then
                    ' Non-plugin entries get the executing assembly's major.minor version
                    ' appended, so "Started" with version 2.3 becomes "Started v2.3"; plugin
                    ' entries are written unchanged.
                    EventLog.WriteEntry(Source, String.Format("{0} v{1}.{2}", message, Assembly.GetExecutingAssembly().GetName().Version.Major, Assembly.GetExecutingAssembly().GetName().Version.Minor), eType, EventID)
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes under any source name with no log-name check; IsPlugin is not used and any exception
    ''' is discarded.
    ''' </summary>
    Public Sub LogWithSource(Src As String, message As String, eType As EventLogEntryType, EventID As Integer, IsPlugin As Boolean)
        Try
            EventLog.WriteEntry(Src, message, eType, EventID)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LogEvent(message As String, Optional eType As EventLogEntryType = EventLogEntryType.Information, Optional EventID As Integer = 1, Optional IsPlugin As Boolean = False)
        LogEventEntry(message, eType, EventID, IsPlugin)

    End Sub

    ''' <summary>
    ''' Because it is Private, it is reached only through ILoggerWrapper; it logs with the
    ''' Information defaults.
    ''' </summary>
    Private Sub LogWrapperEvent(msg As String) Implements ILoggerWrapper.LogEvent
        LogEvent(msg)
    End Sub

#Region "Implementation of ILogger"

    ''' <summary>
    ''' ILogger severity mapping: Debug, Info and Trace write Information entries, Warn writes
    ''' Warning, and Error and Fatal write Error, all with event ID 1 on the non-plugin source.
    ''' </summary>
    Public Sub Debug(message As String) Implements ILogger.Debug
        LogEvent(message, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' The ParamArray overloads run String.Format first, so a placeholder index beyond args throws
    ''' FormatException before anything is logged.
    ''' </summary>
    Public Sub Debug(message As String, ParamArray args() As String) Implements ILogger.Debug
        Debug(String.Format(message, args))
    End Sub

    Public Sub [Error](message As String) Implements ILogger.Error
        LogEvent(message, EventLogEntryType.Error)
    End Sub

    Public Sub [Error](message As String, ParamArray args() As String) Implements ILogger.Error
        [Error](String.Format(message, args))
    End Sub

    Public Sub Fatal(message As String) Implements ILogger.Fatal
        LogEvent(message, EventLogEntryType.Error)
    End Sub

    Public Sub Fatal(message As String, ParamArray args() As String) Implements ILogger.Fatal
        Fatal(String.Format(message, args))
    End Sub

    Public Sub Info(message As String) Implements ILogger.Info
        LogEvent(message, EventLogEntryType.Information)
    End Sub

    Public Sub Info(message As String, ParamArray args() As String) Implements ILogger.Info
        Info(String.Format(message, args))
    End Sub

    Public Property TargetClass As Type Implements ILogger.TargetClass

    Public Sub Trace(message As String) Implements ILogger.Trace
        LogEvent(message, EventLogEntryType.Information)
    End Sub

    Public Sub Trace(message As String, ParamArray args() As String) Implements ILogger.Trace
        Trace(String.Format(message, args))
    End Sub

    Public Sub Warn(message As String) Implements ILogger.Warn
        LogEvent(message, EventLogEntryType.Warning)
    End Sub

    Public Sub Warn(message As String, ParamArray args() As String) Implements ILogger.Warn
        Warn(String.Format(message, args))
    End Sub

#End Region

    ''' <summary>
    ''' A call with one argument binds to this overload rather than the optional-parameter one; both
    ''' write the same Information, ID 1, non-plugin entry.
    ''' </summary>
    Public Sub LogEvent(msg As String)
        LogEvent(msg, EventLogEntryType.Information, 1, False)
    End Sub

End Class
End Namespace
