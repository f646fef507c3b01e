' Defines two enumerations inside one class: logging verbosity levels rising from None, and log
' sections, whose final Count member equals the number of sections.
Option Strict On
Option Explicit On

Namespace SelmeTo
Public Class AgentConstants
    Public Enum LogLevel
        None = 0
        Errors = 1
        SignificantActivity = 2
        NormalActivity = 3
    End Enum
    Public Enum LogSection
        Generic = 0
        Inventory = 1
        Commands = 2
        Communication = 3
        [MainThread] = 4
        [Monitors] = 5
        SelfSnmp = 6
        Count = 7
    End Enum
End Class
End Namespace
