' Holds the outcome of a script queue request as a status code plus an untyped payload, with
' shared factories that set both fields. The message factories store a String in ResultObject, and
' the Boolean factories store True or False.
Namespace QUALAVEX
Public Class ScriptQueueRequestResult
    Public Enum QueueResults
        Succeeded
        Failed
        IssuedCommand
        IssuedDatabaseQuery
    End Enum

    Public Property QueueResult As QueueResults

    ''' <summary>
    ''' Callers must cast this according to which factory built the result.
    ''' </summary>
    Public Property ResultObject As Object

    Shared Function CreateSucceededResult(Optional message As String = "") As ScriptQueueRequestResult

        Dim result As New ScriptQueueRequestResult

        result.QueueResult = QueueResults.Succeeded
        result.ResultObject = message

        Return result

    End Function


    Shared Function CreateFailedResult(Optional message As String = "") As ScriptQueueRequestResult

        Dim result As New ScriptQueueRequestResult

        result.QueueResult = QueueResults.Failed
        result.ResultObject = message

        Return result

    End Function

    Shared Function CreateSucceededBoolean() As ScriptQueueRequestResult

        Dim result As New ScriptQueueRequestResult

        result.QueueResult = QueueResults.Succeeded
        result.ResultObject = True

        Return result

    End Function

    Shared Function CreateFailedBoolean(Optional message As String = "") As ScriptQueueRequestResult

        Dim result As New ScriptQueueRequestResult

        result.QueueResult = QueueResults.Failed
        result.ResultObject = False

        Return result

    End Function

End Class


End Namespace
