' Nested enums naming the agent's log sections and log levels; Count sits last, so its value, 7,
' equals the number of sections before it.
Namespace QUALAVEX
Public Class AgentConstants

    Enum LogSection
        Generic
        Inventory
        Commands
        Communication
        MainThread
        Monitors
        SelfSnmp
        Count
    End Enum

    Enum LogLevel
        None
        Errors
        SignificantActivity
        NormalActivity
    End Enum

End Class
End Namespace
