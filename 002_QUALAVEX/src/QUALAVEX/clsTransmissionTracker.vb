Namespace QUALAVEX
    ''' <summary>
    ''' A transmission or reply of the probe channel kept while BranoViaSystem.transmissionTracking
    ''' is set: its XML text, command code and whether it went out.
    ''' </summary>
    Public Class clsTransmissionTracker
        Public ReadOnly Property Text As String
        Public ReadOnly Property CommandCode As Integer
        Public ReadOnly Property IsRequest As Boolean
        Public ReadOnly Property TrackedTime As Date = Date.Now

        Public Sub New(ByVal xmlText As String, ByVal code As Integer, ByVal request As Boolean)
            Text = xmlText
            CommandCode = code
            IsRequest = request
        End Sub
    End Class
End Namespace
