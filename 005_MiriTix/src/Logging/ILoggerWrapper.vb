' Declares a single-method sink that takes log messages as plain strings.
Namespace Logging
    Public Interface ILoggerWrapper
        Sub LogEvent(msg As String)
    End Interface
End Namespace
