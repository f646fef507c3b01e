Imports MeldeLix.Constants.modEnums

''' <summary>
''' Tells which of the Compatiblity levels this machine's operating system meets: a level is met
''' when the system is that one or newer, in the order of the Compatiblity enum.
''' </summary>
Public NotInheritable Class CompatibilityChecker
    Public Shared ReadOnly Property CompatiblityLevel As Compatiblity
        Get
            Dim os As OperatingSystem = Environment.OSVersion
            Select Case os.Platform
                Case PlatformID.Unix
                    Return Compatiblity.LINUX
                Case PlatformID.MacOSX
                    Return Compatiblity.MAC
                Case PlatformID.Win32Windows
                    Return If(os.Version.Minor >= 90, Compatiblity.WinME, Compatiblity.Win98)
                Case PlatformID.Win32NT
                    Dim v As Version = os.Version
                    If v.Major >= 10 Then Return Compatiblity.Windows10
                    If v.Major = 6 AndAlso v.Minor >= 2 Then Return Compatiblity.Windows2012
                    If v.Major = 6 AndAlso v.Minor = 1 Then Return Compatiblity.Windows7
                    If v.Major = 6 Then Return Compatiblity.VISTA
                    If v.Major = 5 AndAlso v.Minor >= 2 Then Return Compatiblity.Win2003
                    If v.Major = 5 AndAlso v.Minor = 1 Then Return Compatiblity.WinXP
                    If v.Major = 5 Then Return Compatiblity.Win2000
                    Return Compatiblity.WinNT
            End Select
            Return Compatiblity.BASIC
        End Get
    End Property

    Public Shared Function IsCompat(ByVal level As Compatiblity) As Boolean
        Return CompatiblityLevel <= level
    End Function

    Public Shared Function CheckCompatibility(ByVal level As Compatiblity) As Boolean
        Return IsCompat(level)
    End Function

    Private Shared busyCount As Integer

    ''' <summary>
    ''' Counts the long folder and file scans under way; each PushBusy is paired with a ReleaseBusy.
    ''' </summary>
    Public Shared Sub PushBusy()
        Threading.Interlocked.Increment(busyCount)
    End Sub

    Public Shared Sub ReleaseBusy()
        Threading.Interlocked.Decrement(busyCount)
    End Sub

    Private Shared wowRedirection As Integer

    ''' <summary>
    ''' Turns off the file-system redirection of a 32-bit process on 64-bit Windows, so that it
    ''' sees the real system folders; RevertWowRedirection turns it back on. Elsewhere there is none to turn off.
    ''' </summary>
    Public Shared Sub DisableWowRedirection()
        If IsWow64() Then MiriTix.Utilities.LibWrap.Wow64DisableWow64FsRedirection(wowRedirection)
    End Sub

    Public Shared Sub RevertWowRedirection()
        If IsWow64() Then MiriTix.Utilities.LibWrap.Wow64RevertWow64FsRedirection(wowRedirection)
    End Sub

    Public Shared Function IsWow64() As Boolean
        Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.Is64BitOperatingSystem AndAlso Not Environment.Is64BitProcess
    End Function
End Class
