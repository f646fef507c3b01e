Namespace SelmeTo
''' <summary>
''' The tray's log: each line goes to standard output and to the "RMM System" event log under the
''' source SelmeTo.
''' </summary>
Friend Module LogError
    Private ReadOnly Logger As MiriTix.Logging.clsLogger = CreateLogger()

    Private Function CreateLogger() As MiriTix.Logging.clsLogger
        Dim eventLogger As New MiriTix.Logging.clsLogger("SelmeTo")
        eventLogger.CreateSources()
        Return eventLogger
    End Function

    Public Sub LogEvent(ByVal text As String, ByVal isError As Boolean)
        Console.WriteLine(Now.ToString("s") & " " & text)
        Logger.LogEvent(text, If(isError, EventLogEntryType.Error, EventLogEntryType.Information))
    End Sub
End Module
End Namespace
