' Turns an agent request into a Windows shutdown, reboot, suspend or hibernate. ShutdownControl
' creates a WindowsController and passes the option to ExitWindows. ExitWindows sends hibernate
' and suspend to SuspendSystem and sends the two patch reboots to helpers that clear Windows
' Update's RebootRequired key and record a flag under a Patches subkey. It passes every other
' option to the Integer overload as raw ExitWindowsEx flags. Each path that calls ExitWindowsEx
' first enables the shutdown privilege through EnableToken, and Win32 failures become
' PrivilegeException carrying FormatError's system text.
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace QUALAVEX
    ''' <summary>
    ''' Windows-specific methods for system control
    ''' </summary>
    Module WindowsControl
        ''' <summary>
        ''' Returns 0 on the NT path and when the OS check fails, and returns 1 only when an
        ''' exception escapes to here. Because the public ExitWindows catches and logs its own
        ''' exceptions, a failed privilege or suspend call still returns 0.
        ''' </summary>
        Friend Function ShutdownControl(ByVal opt As RestartOptions) As Integer
            Try
                If CompatOS(Compatiblity.WinNT) Then
                    Dim control As New WindowsController
                    ' Force is always True from here, so the Integer path ORs in 4 and
                    ' SuspendSystem receives force as 1.
                    control.ExitWindows(opt, True)
                    Return 0
                End If
            Catch ex As Exception
                LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "WinControl " & ex.Source & " " & ex.Message)
                Return 1
            End Try
            Return 0
        End Function

#Region " Windows Control "

        Public Class WindowsController
            Public Overloads Sub ExitWindows(ByVal how As RestartOptions, ByVal force As Boolean)
                Try
                    Select Case how
                        Case RestartOptions.Hibernate
                            Call SuspendSystem(True, force)

                        Case RestartOptions.Suspend
                            Call SuspendSystem(False, force)

                        Case RestartOptions.PatchReboot
                            Call HotfixReboot()

                        Case RestartOptions.PrePatchReboot
                            Call PrePatchReboot()

                        Case Else
                            ' Options without their own case are converted to Integer and passed
                            ' as ExitWindowsEx flags. The Integer argument makes overload
                            ' resolution pick the shared overload, not this one.
                            Call ExitWindows(CInt(how), force)
                    End Select
                Catch ex As Exception
                    ' Exceptions from every branch end here and are only logged, so nothing thrown
                    ' below reaches the caller.
                    Call LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Shutdown Control Error: " & ex.Message)
                End Try
            End Sub

            Protected Overloads Shared Sub ExitWindows(ByVal how As Integer, ByVal force As Boolean)
                If CompatOS(Compatiblity.WinNT) Then
                    Call EnableToken("SeShutdownPrivilege")
                    ' Forcing sets bit 4 on the caller's value, so for example 2 becomes 6.
                    If force Then how = how Or 4

                    ' A zero return means failure, and the last Win32 error is turned into message
                    ' text for the exception.
                    If ExitWindowsEx(how, &H80040001) = 0 Then
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
                    End If
                End If
            End Sub

            Protected Overloads Shared Sub HotfixReboot()
                If CompatOS(Compatiblity.WinNT) Then
                    Try
                        ' Any failure while deleting this key, such as the key not existing, is
                        ' ignored so that the reboot still goes ahead.
                        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\RebootRequired")
                    Catch
                    End Try

                    Try
                        ' Writes integer 1, whereas PrePatchReboot writes the string "1". A write
                        ' failure is only logged, and the reboot still happens.
                        Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(modLabReg.EvvaLinSvcBaseRegKey & "Patches")
                            regKey.SetValue("DidPatchReboot", 1)
                            regKey.Close()
                        End Using
                    Catch ex As Exception
                        LogError.LogEvent("Error setting DidPatchReboot registry key: " & ex.Message, False, False)
                    End Try

                    Call EnableToken("SeShutdownPrivilege")

                    ' Uses the same fixed flags as PrePatchReboot, so the two helpers differ only
                    ' in the registry value they write.
                    If ExitWindowsEx(6, &H80020011) = 0 Then
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
                    End If
                End If
            End Sub

            Protected Overloads Shared Sub PrePatchReboot()
                If CompatOS(Compatiblity.WinNT) Then
                    Try
                        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\RebootRequired")
                    Catch
                    End Try

                    Try
                        Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey(modLabReg.EvvaLinSvcBaseRegKey & "Patches")
                            ' Stored as a string, unlike the integer DidPatchReboot value.
                            regKey.SetValue("DidPrePatchReboot", "1")
                            regKey.Close()
                        End Using
                    Catch ex As Exception
                        LogError.LogEvent("Error setting DidPrePatchReboot registry key: " & ex.Message, False, False)
                    End Try

                    Call EnableToken("SeShutdownPrivilege")

                    ' ExitWindowsEx is attempted even if the registry write above failed.
                    If ExitWindowsEx(6, &H80020011) = 0 Then
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
                    End If
                End If
            End Sub

            Protected Overloads Shared Sub EnableToken(ByVal privilege As String)
                ' If the platform is not Win32NT or advapi32 lacks the AdjustTokenPrivileges
                ' export, this returns silently, and callers still attempt ExitWindowsEx.
                If CompatOS(Compatiblity.WinNT) AndAlso System.Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso CheckEntryPoint("advapi32.dll", "AdjustTokenPrivileges") Then
                    Dim hToken As System.IntPtr
                    Dim tokenLuid As LUID
                    Dim newState As New TOKEN_PRIVILEGES
                    Dim oldState As New TOKEN_PRIVILEGES

                    ' Opens the process token with access mask 40. A failure throws before the
                    ' Try, so CloseHandle runs only after a successful open.
                    If 0 = OpenProcessToken(Process.GetCurrentProcess().Handle, _
                        40, hToken) Then
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
                    End If

                    Try
                    Dim lpSystemName As String = ""
                    ' Resolves the privilege name to the LUID that goes into the single privilege
                    ' entry.
                    If 0 = LookupPrivilegeValue(lpSystemName, privilege, tokenLuid) Then
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
                    End If

                    newState.PrivilegeCount = 1
                    newState.Privileges.Attributes = 2
                    newState.Privileges.pLuid = tokenLuid
                    ' Buffer sizes are a 4-byte count plus 12 bytes per privilege entry, so
                    ' newState with one entry gives 16.
                    Dim returnLen As Integer = 4 + 12 * oldState.PrivilegeCount

                    If 0 = AdjustTokenPrivileges(hToken, 0, newState, 4 + 12 * newState.PrivilegeCount, _
                        oldState, returnLen) Then
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
                    End If
                    Finally
                        ' Closes the token whether the lookup and the adjustment succeed or throw.
                        CloseHandle(hToken)
                    End Try
                End If
            End Sub

            Protected Overloads Shared Sub SuspendSystem(ByVal hibernate As Boolean, ByVal force As Boolean)
                If CompatOS(Compatiblity.WinNT) Then
                    ' Use the power profile function if it's available.
                    Dim supportsSuspend As Boolean = CheckEntryPoint("powrprof.dll", "SetSuspendState")

                    If Not supportsSuspend Then
                        ' The public ExitWindows catches and logs this, so the caller gets no
                        ' exception.
                        Throw New PlatformNotSupportedException("The SetSuspendState method is not supported on this system!")
                    Else
                        ' Hibernate maps to 1 and suspend to 0, and force likewise maps to 1 or 0.
                        SetSuspendState(IIf(hibernate, 1, 0), IIf(force = True, 1, 0), 0)
                    End If
                End If
            End Sub

            Protected Overloads Shared Function CheckEntryPoint(ByVal library As String, ByVal [method] As String) As Boolean
                If CompatOS(Compatiblity.WinNT) Then
                    ' Loads the library only to probe for the export and frees it on both
                    ' outcomes. Returns False on non-NT systems, when the library fails to load,
                    ' or when the function is absent.
                    Dim libraryHandle As IntPtr = LoadLibrary(library)
                    If Not libraryHandle.Equals(IntPtr.Zero) Then
                        If Not GetProcAddress(libraryHandle, [method]).Equals(IntPtr.Zero) Then
                            FreeLibrary(libraryHandle)
                            Return True
                        End If
                        FreeLibrary(libraryHandle)
                    End If
                End If
                Return False
            End Function

            Protected Overloads Shared Function FormatError(ByVal number As Integer) As String
                Try
                    If CompatOS(Compatiblity.WinNT) Then
                        ' Message text is limited to the 255-character capacity passed as the
                        ' size. Non-NT systems get an empty string, and any exception yields a
                        ' fallback containing the error number.
                        Dim buf As New StringBuilder(255)
                        FormatMessage(4096, System.IntPtr.Zero, number, 0, buf, buf.Capacity, 0)
                        Return buf.ToString
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Return "Unspecified error [" & number.ToString & "]"
                End Try
            End Function
        End Class

        ''' <summary>
        ''' Thrown with FormatError's system text when opening the token, looking up the privilege,
        ''' adjusting the token or calling ExitWindowsEx fails.
        ''' </summary>
        Public Class PrivilegeException
            Inherits Exception
            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(ByVal message As String)
                MyBase.New(message)
            End Sub
        End Class

#End Region

    End Module
End Namespace
