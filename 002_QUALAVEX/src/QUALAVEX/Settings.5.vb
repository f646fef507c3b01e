Namespace QUALAVEX
    Partial Public Module Settings
        Public traceSvc As ServiceTrace = Diagnostics2.TraceService

        ''' <summary>
        ''' A time as the server stores it: yyyy-MM-dd HH:mm:ss.
        ''' </summary>
        Public Function FormatTimeForEvvaLinServer(ByVal time As Date) As String
            Return time.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
