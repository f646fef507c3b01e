' Turns a configured base URL into the file upload address, keeping its host but forcing the
' scheme, port and path.
Namespace QUALAVEX.Helpers
    Public Class UrlHelper
        Implements IUrlHelper

        Public Function GetFileUploadUrl(baseUrl As String) As String Implements IUrlHelper.GetFileUploadUrl
            baseUrl = baseUrl.Trim()
            Dim preferedProtocol As String = If(baseUrl.StartsWith("https", StringComparison.InvariantCultureIgnoreCase), "https", "http")

            Return New UriBuilder(baseUrl) With
            {
                .Scheme = preferedProtocol,
                .Port = -1,
                .Path = "evvalin/transfer"
            }.ToString()
        End Function

    End Class
End Namespace
