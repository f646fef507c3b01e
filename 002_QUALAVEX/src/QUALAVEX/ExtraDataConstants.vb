' Holds the file names of the computer, location and client EDF ini caches; the private
' constructor blocks instantiation.
Namespace QUALAVEX
Public NotInheritable Class ExtraDataConstants
    Public Const ComputerEdfCacheFile As String = "ComputerEdf.ini"
    Public Const LocationEdfCacheFile As String = "LocationEdf.ini"
    Public Const ClientEdfCacheFile As String = "ClientEdf.ini"

    Private Sub New()
    End Sub
End Class
End Namespace
