Namespace QUALAVEX
    ''' <summary>
    ''' A command the server sent the probe: its id, its code (ProbeConstants.ProbeCommands) and
    ''' its parameters, sent as one text of "|"-separated values, each EvvaLinStringEncode'd.
    ''' </summary>
    Public Class clsProbeCommand
        Public CommandId As Integer
        Public CommandCode As Integer
        Public Parameters As String() = {}

        Public Sub DecodeParameters(ByVal text As String)
            Parameters = text.Split("|"c).Select(Function(p) MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(p)).ToArray()
        End Sub
    End Class
End Namespace
