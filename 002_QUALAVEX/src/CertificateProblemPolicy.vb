' Accepts or rejects a server certificate that has a validation problem, by matching the request
' URL against a looked-up string and then testing bits of a numeric system setting.
Imports System.Data.SqlClient

Friend Class CertificateProblemPolicy
    Implements System.Net.ICertificatePolicy

    Public Function CheckValidationResult(srvPoint As Net.ServicePoint, cert As System.Security.Cryptography.X509Certificates.X509Certificate, request As System.Net.WebRequest, Problem As Integer) As Boolean Implements Net.ICertificatePolicy.CheckValidationResult
        ' A problem of zero means the certificate passed validation.
        If Problem = 0 Then Return True
        Dim reqUrl As String = request.RequestUri.ToString.ToLower
        If Not reqUrl.Contains(StringTable.GetString(97036)) Then Return False
        ' Each listed problem code has its own bit, so a setting of 8 accepts -2146762484 and no
        ' other code, while bit 16 accepts every code.
        Dim anyAllow As Integer = CInt(QUALAVEX.Settings.SystemSettings(63))
        Select Case Problem
            Case -2146762495
                If (anyAllow And 1) = 1 Then Return True
            Case -2146762487
                If (anyAllow And 2) = 2 Then Return True
            Case -2146762484
                If (anyAllow And 8) = 8 Then Return True
            Case -2146762481
                If (anyAllow And 4) = 4 Then Return True
        End Select
        If (anyAllow And 16) = 16 Then Return True
        Return Problem = 0

    End Function

End Class
