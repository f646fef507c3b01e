Namespace QUALAVEX
    ''' <summary>
    ''' A transmission or reply of the probe channel kept while BranoViaSystem.transmissionTracking
    ''' is set: its number, XML text, command code and whether it went out.
    ''' </summary>
    Public Class clsTransmissionTracker
        Private Shared lastId As Integer

        Public ReadOnly Property uniqueId As Integer = Threading.Interlocked.Increment(lastId)
        Public ReadOnly Property transmission As String
        Public ReadOnly Property commandCode As Integer
        Public ReadOnly Property isRequest As Boolean
        Public ReadOnly Property time As Date = Date.Now

        Public Sub New(ByVal xmlText As String, ByVal code As Integer, ByVal request As Boolean)
            transmission = xmlText
            commandCode = code
            isRequest = request
        End Sub
    End Class
End Namespace
