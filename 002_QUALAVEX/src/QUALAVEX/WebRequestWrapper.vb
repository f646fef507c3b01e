' Creates a request for the URL through WebRequest.Create and wraps it as an IHttpWebRequest; for
' non-HTTP schemes DirectCast throws InvalidCastException.
Namespace QUALAVEX
Public Class WebRequestWrapper
    Implements IWebRequestWrapper

    Function Create(url As String) As IHttpWebRequest Implements IWebRequestWrapper.Create
        Dim x = Net.WebRequest.Create(url)
        Return New HttpWebRequestWrapper(DirectCast(x, Net.HttpWebRequest))
    End Function
End Class
End Namespace
