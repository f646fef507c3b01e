' An exception that carries a numeric support code and a support text alongside its message. Every
' constructor sets both properties. A code that is not given becomes 0, which matches no named
' code, and support text that is not given becomes an empty string.
Imports MeldeLix.Constants.EvvaLinNotifications

Namespace Exceptions


Public Class ManagedException
    Inherits Exception
    Public Property SupportCode() As EvvaLinNotificationsCodes
    Public Property SupportData() As String
    ''' <summary>
    ''' Only this parameterless form supplies support text by itself, the manual-logic-exit notice,
    ''' and it passes no message to the base exception.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.SupportCode = CType(0, EvvaLinNotificationsCodes)
        Me.SupportData = EvvaLinNotificationData.ManualLogicExit
    End Sub
    Public Sub New(ByVal argMessage As String)
        MyBase.New(argMessage)
        Me.SupportCode = CType(0, EvvaLinNotificationsCodes)
        Me.SupportData = ""
    End Sub
    Public Sub New(ByVal argMessage As String, ByVal argSupportCode As EvvaLinNotificationsCodes)
        MyBase.New(argMessage)
        Me.SupportCode = argSupportCode
        Me.SupportData = ""
    End Sub
    Public Sub New(ByVal argMessage As String, ByVal argSupportData As String)
        MyBase.New(argMessage)
        Me.SupportCode = CType(0, EvvaLinNotificationsCodes)
        Me.SupportData = argSupportData
    End Sub
    Public Sub New(ByVal argMessage As String, ByVal argSupportCode As EvvaLinNotificationsCodes, ByVal argSupportData As String)
        MyBase.New(argMessage)
        Me.SupportCode = argSupportCode
        Me.SupportData = argSupportData
    End Sub
End Class

End Namespace
