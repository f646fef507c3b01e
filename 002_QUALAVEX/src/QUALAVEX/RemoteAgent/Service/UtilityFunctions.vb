Namespace QUALAVEX.RemoteAgent.Service
    Public Class UtilityFunctions
        Implements Interfaces.IUtilityFunctions

        ''' <summary>
        ''' The Windows version; 0.0 where the system is not Windows, which reports no Windows version.
        ''' </summary>
        Public Function GetOSVersion() As Version Implements Interfaces.IUtilityFunctions.GetOSVersion
            If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return New Version(0, 0)
            Return Environment.OSVersion.Version
        End Function
    End Class
End Namespace
