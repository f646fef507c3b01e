' Holds fixed message texts and numeric codes, paired by name, for manual logic exits and invalid
' operations.
Namespace QUALAVEX
Public Module EvvaLinNotifications
    Class EvvaLinNotificationData
        Public Const ManualLogicExit As String = "The code's logic path has manually been exited."
        Public Const InvalidOperation As String = "Invalid Operation."
    End Class

    Enum EvvaLinNotificationsCodes
        LogicExit = 8000
        InvalidOperation = 8001
    End Enum
End Module
End Namespace
