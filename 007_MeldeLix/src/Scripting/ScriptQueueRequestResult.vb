' Carries the outcome of a script queue request as a QueueResults code plus an untyped payload.
' The shared factory methods are the only builders shown. Each one sets the code and puts either
' the message string or a Boolean into ResultObject.
Namespace Scripting
Public Class ScriptQueueRequestResult
    ''' <summary>
    ''' None of the factories below produce IssuedCommand or IssuedDatabaseQuery. Only Succeeded and
    ''' Failed come out of them.
    ''' </summary>
    Enum QueueResults
        Succeeded
        Failed
        IssuedCommand
        IssuedDatabaseQuery
    End Enum

    Public Property QueueResult As QueueResults
    ''' <summary>
    ''' The payload's type depends on the factory that built it: a String from CreateSucceededResult
    ''' and CreateFailedResult, and a Boolean from the two Boolean factories. Readers must check the
    ''' type before casting.
    ''' </summary>
    Public Property ResultObject As Object

    Public Shared Function CreateSucceededResult(Optional ByVal message As String = "") As ScriptQueueRequestResult
        Dim sqrr As New ScriptQueueRequestResult
        sqrr.QueueResult = QueueResults.Succeeded
        sqrr.ResultObject = message
        Return sqrr
    End Function

    Public Shared Function CreateFailedResult(Optional ByVal message As String = "") As ScriptQueueRequestResult
        Dim sqrr As New ScriptQueueRequestResult
        sqrr.QueueResult = QueueResults.Failed
        sqrr.ResultObject = message
        Return sqrr
    End Function

    ''' <summary>
    ''' Unlike CreateSucceededResult, this puts the Boolean True into ResultObject instead of a
    ''' message.
    ''' </summary>
    Public Shared Function CreateSucceededBoolean() As ScriptQueueRequestResult
        Dim sqrr As New ScriptQueueRequestResult
        sqrr.QueueResult = QueueResults.Succeeded
        sqrr.ResultObject = True
        Return sqrr
    End Function

    Public Shared Function CreateFailedBoolean(Optional ByVal message As String = "") As ScriptQueueRequestResult
        Dim sqrr As New ScriptQueueRequestResult
        sqrr.QueueResult = QueueResults.Failed
        sqrr.ResultObject = False
        Return sqrr
    End Function

End Class
End Namespace
