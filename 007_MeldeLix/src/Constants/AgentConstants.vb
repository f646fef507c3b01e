' Defines the agent's log sections and verbosity levels as nested enums; Count sits after SelfSnmp
' (6), so its value 7 equals the number of sections.
Namespace Constants

    Public Class AgentConstants

        Public Enum LogSection
            Generic = 0
            Inventory = 1
            Commands = 2
            Communication = 3
            MainThread = 4
            Monitors = 5
            SelfSnmp = 6
            Count = 7
        End Enum

        Public Enum LogLevel
            None = 0
            Errors = 1
            SignificantActivity = 2
            NormalActivity = 3
        End Enum

    End Class

End Namespace
