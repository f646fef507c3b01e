Imports System.Runtime.InteropServices
Imports MiriTix.Utilities

Namespace QUALAVEX.Helpers
    Public Class OperatingSystemVersionHelper
        Implements IOperatingSystemVersionHelper

        Private _osVersionInfo As OSVERSIONINFOEX?

        Public Function GetOsVersionInfo() As OSVERSIONINFOEX Implements IOperatingSystemVersionHelper.GetOsVersionInfo
            If Not _osVersionInfo.HasValue Then
                Dim v As New OSVERSIONINFOEX
                ' The size field must be set before the call so the native side knows which
                ' structure layout it was given.
                v.dwOSVersionInfoSize = Marshal.SizeOf(v)
                If LibWrap.GetVersionEx(v) <> 0 Then
                    _osVersionInfo = v
                End If
            End If
            ' If GetVersionEx fails, nothing is cached, so this throws InvalidOperationException
            ' and the next call tries the native query again.
            Return _osVersionInfo.Value
        End Function

        Public Function GetOperatingSystem() As OperatingSystem Implements IOperatingSystemVersionHelper.GetOperatingSystem
            Return Environment.OSVersion
        End Function
    End Class

    Public Class OperatingSystemHelper

        Private ReadOnly _operatingSystemVersionHelper As IOperatingSystemVersionHelper

        Public Sub New(operatingSystemVersionHelper As IOperatingSystemVersionHelper)
            _operatingSystemVersionHelper = operatingSystemVersionHelper
        End Sub

        ''' <summary>
        ''' A helper function to determine if the OS is a version of Server 2016
        ''' </summary>
        Public Function IsWindowsServer2016() As Boolean
            ' Both checks must hold: a server product type with a 10.0 kernel version.
            Return IsWindowsServer() AndAlso IsWin10Based()
        End Function

        ''' <summary>
        ''' A helper function to determine if the OS family ID = 10
        ''' </summary>
        Private Function IsWin10Based() As Boolean
            Dim os As OperatingSystem = _operatingSystemVersionHelper.GetOperatingSystem()

            With os
                If .Platform = PlatformID.Win32NT Then
                    If .Version.Major = 10 Then
                        Return .Version.Minor = 0
                    End If
                End If
            End With

            Return False
        End Function

        ''' <summary>
        ''' A helper function to determine if the OS is a version of Windows Server
        ''' </summary>
        Private Function IsWindowsServer() As Boolean
            ' Product type 1 is a workstation; 2 (domain controller) and 3 (server) both count as
            ' server here.
            Return _operatingSystemVersionHelper.GetOsVersionInfo().bProductType > 1
        End Function
    End Class
End Namespace
