Namespace QUALAVEX.BranoViaLibrary
    ''' <summary>
    ''' An address waiting for an IP scan: a quick one (a ping) or an advanced one.
    ''' </summary>
    Public Class IpAddressToScan
        Public ReadOnly Property IpAddress As String
        Public ReadOnly Property IsQuickScan As Boolean

        Public Sub New(ByVal address As String, ByVal quick As Boolean)
            IpAddress = address
            IsQuickScan = quick
        End Sub

        Public Overrides Function ToString() As String
            Return IpAddress
        End Function
    End Class
End Namespace
