' Numeric support codes and matching message texts that ManagedException attaches to its errors.
Namespace Constants

Public Module EvvaLinNotifications

    Public Enum EvvaLinNotificationsCodes
        LogicExit = 8000
        ''' <summary>
        ''' Unnumbered, so it takes 8001, one past LogicExit.
        ''' </summary>
        InvalidOperation
    End Enum

    Public Class EvvaLinNotificationData
        Public Const ManualLogicExit As String = "The code's logic path has manually been exited."
        Public Const InvalidOperation As String = "Invalid Operation."
    End Class

End Module

End Namespace
