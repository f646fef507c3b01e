Friend Module LogService

  ' <summary>
  ' Get the name of the app folder for the logs
  ' </summary>
  ' <returns></returns>
  Private ReadOnly Property LogFilePath() As String
    Get
      ' Both paths are expanded with SystemTasks.ExpandEvvaLinPath at each use, not here.
      Return IO.Path.Combine(QUALAVEX.Settings.BasePath, "LTAgentLog.txt")
    End Get
  End Property

  ' <summary>
  ' Get the name of the old log file
  ' </summary>
  ' <returns></returns>
  Private ReadOnly Property OldLogFilePath() As String
    Get
      Return IO.Path.Combine(QUALAVEX.Settings.BasePath, "LTAgentLog.old.txt")
    End Get
  End Property

  ' <summary>
  ' Logs a text to the debug log
  ' </summary>
  ' <param name="logText"></param>
  Public Sub WriteLogEntry(ByVal logText As String)
    'Echo the text to the console, then append it to the log file
    Try
      ' Every exception is swallowed so logging never throws into the caller. A failed write or
      ' rotation is simply lost, and rotation is tried again on the next write.
      Console.WriteLine(logText)

      Using sw As New IO.StreamWriter(SystemTasks.ExpandEvvaLinPath(LogFilePath), True)
        sw.WriteLine(LTServiceName & " Version=" & CStr(Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major) & "." & CStr(Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor) & ": " & CStr(Now()) & ": " & logText & ": ")
        sw.Close()
      End Using

      'Check if we need to create a new log file
      Dim info As New IO.FileInfo(SystemTasks.ExpandEvvaLinPath(LogFilePath))
      ' Rotation runs after the write, so the entry just written ends up in the old file. The old
      ' file is deleted first because File.Move throws when the target exists, so at most two
      ' files are kept.
      If info.Length > ServiceState2.MaxLogBytes Then
        If IO.File.Exists(SystemTasks.ExpandEvvaLinPath(OldLogFilePath)) Then
          IO.File.Delete(SystemTasks.ExpandEvvaLinPath(OldLogFilePath))
        End If
        IO.File.Move(SystemTasks.ExpandEvvaLinPath(LogFilePath), SystemTasks.ExpandEvvaLinPath(OldLogFilePath))
      End If

    Catch ex As Exception

    End Try
  End Sub

  ' <summary>
  ' Potentially inserts text into the debug log
  ' </summary>
  ' <param name="nDebugLevel"></param>
  ' <param name="nActionLevel"></param>
  ' <param name="logText"></param>
  Public Sub LogIfEnabled(ByVal nDebugLevel As Integer, ByVal nActionLevel As Integer, ByVal logText As String)
    Dim probe As QUALAVEX.BranoViaLibrary.BranoViaSystem = ServiceState2.ProbeSystem
    ' Nothing is logged until ServiceState2.ProbeSystem is set, and ShouldLog then decides by
    ' debug and action level.
    If probe IsNot Nothing AndAlso ServiceState2.ProbeSystem.ShouldLog(nDebugLevel, nActionLevel) Then
      WriteLogEntry(logText)
    End If
  End Sub

End Module
