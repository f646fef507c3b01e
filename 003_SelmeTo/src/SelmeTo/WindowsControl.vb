' Shutdown, reboot, suspend and hibernate control for NT-class systems. ShutdownControl creates a
' WindowsController and passes it the requested RestartOptions value. The instance ExitWindows
' sends the two patch options to routines that write registry markers first, sends the suspend and
' hibernate options to SetSuspendState, and passes any other value to ExitWindowsEx as an integer.
' Each path that reaches ExitWindowsEx first enables SeShutdownPrivilege through EnableToken. A
' failed API call raises PrivilegeException with the text from FormatError.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text

Namespace SelmeTo
Friend Module WindowsControl

    ''' <summary>
    ''' The instance ExitWindows logs its own exceptions, so a failed shutdown still returns 0 here.
    ''' A 1 comes only from an exception raised outside that call, and non-NT systems return the
    ''' default 0.
    ''' </summary>
    Friend Function ShutdownControl(ByVal opt As modEnums.RestartOptions) As Integer
        Try
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                Dim wc As New WindowsController()
                wc.ExitWindows(opt, True)
                ShutdownControl = 0
            End If
        Catch ex As Exception
            Call LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "WinControl " & ex.Source & " " & ex.Message)
            ShutdownControl = 1
        End Try
    End Function

    Public Class WindowsController
        Public Sub ExitWindows(ByVal how As modEnums.RestartOptions, ByVal force As Boolean)
            Try
                Select Case how
                    Case modEnums.RestartOptions.PatchReboot
                        HotfixReboot()
                    Case modEnums.RestartOptions.PrePatchReboot
                        PrePatchReboot()
                    Case modEnums.RestartOptions.Suspend
                        SuspendSystem(False, force)
                    Case modEnums.RestartOptions.Hibernate
                        SuspendSystem(True, force)
                    Case Else
                        ' CInt selects the Shared Integer overload rather than calling this method
                        ' again. The enum's numeric value becomes the ExitWindowsEx flag word, so
                        ' any other RestartOptions member must hold a value that ExitWindowsEx
                        ' accepts.
                        ExitWindows(CInt(how), force)
                End Select
            Catch ex As Exception
                LogError.LogAgentEvent(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "Shutdown Control Error: " & ex.Message)
            End Try
        End Sub

        Protected Shared Sub ExitWindows(ByVal how As Integer, ByVal force As Boolean)
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                EnableToken("SeShutdownPrivilege")
                If force Then
                    ' OR-ing in 4 sets that bit and keeps the others; for example, 2 becomes 6.
                    how = how Or 4
                End If
                If LibWrap.ExitWindowsEx(how, &H80040001) = 0 Then _
                    Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
            End If
        End Sub

        Protected Shared Sub HotfixReboot()
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                Try
                    ' DeleteSubKeyTree throws when the key is absent, and that exception is
                    ' deliberately ignored.
                    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(
                        "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\RebootRequired")
                Catch
                End Try

                Try
                    ' "Patches" is appended directly to EvvaLinSvcBaseRegKey, so that value must
                    ' end with a separator.
                    Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Patches")
                        ' DidPatchReboot is stored as an integer, while PrePatchReboot stores
                        ' DidPrePatchReboot as the string "1". Code that reads these values must
                        ' expect those types.
                        rk.SetValue("DidPatchReboot", 1)
                        rk.Close()
                    End Using
                Catch rex As Exception
                    LogError.LogEvent("Error setting DidPatchReboot registry key: " & rex.Message, False)
                End Try

                EnableToken("SeShutdownPrivilege")

                ' The registry marker is written before the shutdown request, so it is in place
                ' even if ExitWindowsEx fails and throws.
                If LibWrap.ExitWindowsEx(6, &H80020011) = 0 Then _
                    Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
            End If
        End Sub

        Protected Shared Sub PrePatchReboot()
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                Try
                    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(
                        "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\RebootRequired")
                Catch
                End Try

                Try
                    Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Patches")
                        rk.SetValue("DidPrePatchReboot", "1")
                        rk.Close()
                    End Using
                Catch rex As Exception
                    LogError.LogEvent("Error setting DidPrePatchReboot registry key: " & rex.Message, False)
                End Try

                EnableToken("SeShutdownPrivilege")

                If LibWrap.ExitWindowsEx(6, &H80020011) = 0 Then _
                    Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
            End If
        End Sub

        ''' <summary>
        ''' Opens this process's token and looks up the privilege's LUID on the local system, where
        ''' the empty name means local. It then applies a one-entry TOKEN_PRIVILEGES. The buffer
        ''' length is 4 plus 12 per entry: 16 for newState, and 4 for oldState because its count is
        ''' still 0. Nothing happens if advapi32 lacks AdjustTokenPrivileges.
        ''' </summary>
        Protected Shared Sub EnableToken(ByVal privilege As String)
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                If (Environment.OSVersion.Platform = PlatformID.Win32NT) AndAlso _
                   (CheckEntryPoint("advapi32.dll", "AdjustTokenPrivileges")) Then
                    Dim hToken As IntPtr
                    If LibWrap.OpenProcessToken(Process.GetCurrentProcess().Handle, 40, hToken) = 0 Then _
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))

                    Try
                    Dim privLuid As MiriTix.Utilities.LUID
                    If LibWrap.LookupPrivilegeValue("", privilege, privLuid) = 0 Then _
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))

                    Dim newState As TOKEN_PRIVILEGES
                    newState.PrivilegeCount = 1
                    newState.Privileges.Attributes = 2
                    newState.Privileges.pLuid = privLuid

                    Dim oldState As TOKEN_PRIVILEGES
                    If LibWrap.AdjustTokenPrivileges(hToken, 0, newState,
                                                     4 + (12*newState.PrivilegeCount),
                                                     oldState, 4 + (12*oldState.PrivilegeCount)) = 0 Then _
                        Throw New PrivilegeException(FormatError(Marshal.GetLastWin32Error()))
                    Finally
                        ' The token handle is closed on every path once it has been opened,
                        ' including when LookupPrivilegeValue or AdjustTokenPrivileges throws.
                        LibWrap.CloseHandle(hToken)
                    End Try
                End If
            End If
        End Sub

        Protected Shared Sub SuspendSystem(ByVal hibernate As Boolean, ByVal force As Boolean)
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                If Not CheckEntryPoint("powrprof.dll", "SetSuspendState") Then _
                    Throw New PlatformNotSupportedException(
                        "The SetSuspendState method is not supported on this system!")
                ' IIf turns the two Booleans into 1 or 0 for the native call; the third argument
                ' is always 0.
                LibWrap.SetSuspendState(CInt(IIf(hibernate, 1, 0)), CInt(IIf(force, 1, 0)), 0)
            End If
        End Sub

        ''' <summary>
        ''' Loads the library, probes for the export and frees the handle on both outcomes. Returns
        ''' False on non-NT systems, when the DLL cannot be loaded, or when the export is missing.
        ''' </summary>
        Protected Shared Function CheckEntryPoint(ByVal library As String, ByVal method As String) As Boolean
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                Dim hLibrary As IntPtr = LibWrap.LoadLibrary(library)
                If Not hLibrary.Equals(IntPtr.Zero) Then
                    If Not LibWrap.GetProcAddress(hLibrary, method).Equals(IntPtr.Zero) Then
                        LibWrap.FreeLibrary(hLibrary)
                        Return True
                    End If
                    LibWrap.FreeLibrary(hLibrary)
                End If
            End If
            Return False
        End Function

        Protected Shared Function FormatError(ByVal number As Integer) As String
            Try
                If CompatOS(modEnums.Compatiblity.WinNT) Then
                    Dim sb As New StringBuilder(255)
                    ' The message for the error number is written into a buffer of capacity 255.
                    ' If FormatMessage fails, the buffer stays empty and an empty string is
                    ' returned. The "Unspecified error" text is returned only when the call itself
                    ' throws.
                    LibWrap.FormatMessage(&H1000, IntPtr.Zero, number, 0, sb, sb.Capacity, 0)
                    Return sb.ToString
                End If
                Return ""
            Catch
                Return "Unspecified error [" & number.ToString & "]"
            End Try
        End Function
    End Class

    Public Class PrivilegeException : Inherits System.Exception
        Public Sub New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Module
End Namespace
