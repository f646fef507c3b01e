' Helpers for boot mode, environment paths, resource extraction, idle detection and shell
' shortcuts. On Vista-class systems the boot mode is changed through BCDedit. On older systems the
' default entry in boot.ini is edited, after clearing the file's attributes, and the file is then
' set back to read-only hidden. ExpandEnvironment is the path resolver the other routines pass
' their paths through, so tokens such as %startpath% and %programfiles32% resolve everywhere. Most
' failures are only logged through LogAgentEvent; CreateShortCut and GetShortCutTarget let
' exceptions through after releasing their COM object.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Namespace SelmeTo
Friend Module SystemCmds

    ''' <summary>
    ''' Undoes SetSafeBootMode and SetLastBootMode. On Vista-class systems the SAFEBOOT value is
    ''' deleted from the boot store; on NT-class systems both switches are stripped from the default
    ''' boot.ini entry. On any other system neither branch runs.
    ''' </summary>
    Public Sub RemoveBootMods()
        Try
            If CompatOS(modEnums.Compatiblity.VISTA) Then
                Dim exe As String
                Dim parms As String
                Dim exitCode As Integer
                exe = ExpandEnvironment("%windir%\system32\BCDedit.exe")
                parms = " /deletevalue SAFEBOOT"
                exitCode = 0
                RunProcess(exe, parms, exitCode, "", True)
            ElseIf CompatOS(modEnums.Compatiblity.WinNT) Then
                'Remove Boot.ini Core Entrys from Tool
                System.IO.File.SetAttributes(ExpandEnvironment("%Systemdrive%\boot.ini"), System.IO.FileAttributes.Normal)
                Dim BootINI As New IniFile(ExpandEnvironment("%Systemdrive%\boot.ini"))
                Dim DefaultStartup As String
                Dim DefaultLoader As String
                ' The [boot loader] default value is the key of the default entry under [operating
                ' systems]. For example, default=multi(0)disk(0)rdisk(0)partition(1)\WINDOWS is
                ' looked up there to get a line such as "Windows" /fastdetect. If no default is
                ' set, the key is empty and the loader line comes back empty.
                DefaultStartup = BootINI.GetString("boot loader", "default", "")
                DefaultLoader = BootINI.GetString("operating systems", DefaultStartup, "")
                ' IndexOf is case-sensitive, so lower-case switches are not detected. The Replace
                ' calls remove each switch with its leading space, matching how the Set routines
                ' append it. A switch found without a preceding space passes the test but is
                ' written back unchanged.
                If DefaultLoader.IndexOf("/SAFEBOOT:NETWORK") > -1 Or DefaultLoader.IndexOf("/LASTKNOWNGOOD") > -1 Then
                    DefaultLoader = DefaultLoader.Replace(" /SAFEBOOT:NETWORK", "")
                    DefaultLoader = DefaultLoader.Replace(" /LASTKNOWNGOOD", "")
                    BootINI.WriteString("operating systems", DefaultStartup, DefaultLoader)
                End If
                ' The attributes are set to ReadOnly plus Hidden rather than to whatever they were
                ' before. If an exception occurs after the first SetAttributes, the catch only
                ' logs it, and the file stays with Normal attributes.
                System.IO.File.SetAttributes(ExpandEnvironment("%Systemdrive%\boot.ini"), IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden)
                BootINI = Nothing
            End If
        Catch ex As Exception
            LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Remote Boot Mods Error: " & ex.Source & " " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike RemoveBootMods, the fallback here is a plain Else with no WinNT check, so every
    ''' system that is not Vista-class goes down the boot.ini path.
    ''' </summary>
    Public Sub SetSafeBootMode()
        Try
            If CompatOS(modEnums.Compatiblity.VISTA) Then
                Dim exe As String
                Dim parms As String
                Dim exitCode As Integer
                exe = ExpandEnvironment("%windir%\system32\BCDedit.exe")
                parms = " /set SAFEBOOT Network"
                exitCode = 0
                RunProcess(exe, parms, exitCode, "", True)
            Else
                System.IO.File.SetAttributes(ExpandEnvironment("%Systemdrive%\boot.ini"), System.IO.FileAttributes.Normal)
                Dim BootINI As New IniFile(ExpandEnvironment("%Systemdrive%\boot.ini"))
                Dim DefaultStartup As String
                Dim DefaultLoader As String
                DefaultStartup = BootINI.GetString("boot loader", "default", "")
                DefaultLoader = BootINI.GetString("operating systems", DefaultStartup, "")
                ' The switch is appended only when it is absent, so repeated calls don't stack it.
                ' For example, "Windows" /fastdetect becomes "Windows" /fastdetect
                ' /SAFEBOOT:NETWORK.
                If DefaultLoader.IndexOf("/SAFEBOOT:NETWORK") = -1 Then
                    DefaultLoader = DefaultLoader & " /SAFEBOOT:NETWORK"
                    BootINI.WriteString("operating systems", DefaultStartup, DefaultLoader)
                End If
                System.IO.File.SetAttributes(ExpandEnvironment("%Systemdrive%\boot.ini"), IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden)
                BootINI = Nothing
            End If
        Catch ex As Exception
            LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Set Safe Boot Mode Error: " & ex.Source & " " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works only through boot.ini, with no OS check. Where no boot.ini exists, the first
    ''' SetAttributes throws and the error is logged.
    ''' </summary>
    Public Sub SetLastBootMode()
        Try
            System.IO.File.SetAttributes(ExpandEnvironment("%Systemdrive%\boot.ini"), System.IO.FileAttributes.Normal)
            Dim BootINI As New IniFile(ExpandEnvironment("%Systemdrive%\boot.ini"))
            Dim DefaultStartup As String
            Dim DefaultLoader As String
            DefaultStartup = BootINI.GetString("boot loader", "default", "")
            DefaultLoader = BootINI.GetString("operating systems", DefaultStartup, "")
            If DefaultLoader.IndexOf("/LASTKNOWNGOOD") = -1 Then
                DefaultLoader = DefaultLoader & " /LASTKNOWNGOOD"
                BootINI.WriteString("operating systems", DefaultStartup, DefaultLoader)
            End If
            System.IO.File.SetAttributes(ExpandEnvironment("%Systemdrive%\boot.ini"), IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden)
            BootINI = Nothing
        Catch ex As Exception
            LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Set Last Boot Mode Error: " & ex.Source & " " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Null or empty input is returned unchanged. %startpath% becomes %ltsvcdir% before
    ''' EvvaLinReplacements runs. If any step throws, the partly replaced text still goes through
    ''' Environment.ExpandEnvironmentVariables.
    ''' </summary>
    Public Function ExpandEnvironment(ByVal Input As String) As String
        Try
            If String.IsNullOrEmpty(Input) Then Return Input
            Input = Text.RegularExpressions.Regex.Replace(Input, "%startpath%", "%ltsvcdir%", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Input = EvvaLinReplacements(Input)
            ' The cmd.exe and windir rewrites apply only when CompatOS reports Win98 but not
            ' WinNT. The programfiles tokens are resolved only inside the outer Win98 test.
            If CompatOS(modEnums.Compatiblity.Win98) Then
                If Not CompatOS(modEnums.Compatiblity.WinNT) Then
                    ' If windir is not defined, ToUpper throws; the catch logs it, and the text is
                    ' still expanded at the end.
                    If Environment.GetEnvironmentVariable("windir").ToUpper = "X:\I386" Then
                        Input = Text.RegularExpressions.Regex.Replace(Input, "\%windir\%\\temp\\", "%temp%", Text.RegularExpressions.RegexOptions.IgnoreCase)
                        Input = Text.RegularExpressions.Regex.Replace(Input, "\%windir\%\\QualaVex\\LTErrors.txt", "%temp%\LTErrors.txt", Text.RegularExpressions.RegexOptions.IgnoreCase)
                    End If
                    ' The full %windir%\system32\cmd.exe path is rewritten first, so it becomes
                    ' %windir%\command.com rather than %windir%\system32\command.com. The general
                    ' cmd.exe rewrite below then handles any other occurrence. These patterns are
                    ' regular expressions, so their dots match any character.
                    Input = Text.RegularExpressions.Regex.Replace(Input, "\%windir\%\\system32\\cmd.exe", "%windir%\command.com", Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Input = Text.RegularExpressions.Regex.Replace(Input, "cmd.exe", "command.com", Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
                ' On 64-bit or WOW, %programfiles32% maps to the x86 folder and %programfiles64%
                ' to %programfiles%. Otherwise both tokens map to %programfiles%.
                If Settings.Is64Bit Or WOW Then
                    Input = Text.RegularExpressions.Regex.Replace(Input, "%programfiles32%", Environment.ExpandEnvironmentVariables("%programfiles(x86)%"), Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Input = Text.RegularExpressions.Regex.Replace(Input, "%programfiles64%", Environment.ExpandEnvironmentVariables("%programfiles%"), Text.RegularExpressions.RegexOptions.IgnoreCase)
                Else
                    Input = Text.RegularExpressions.Regex.Replace(Input, "%programfiles32%", Environment.ExpandEnvironmentVariables("%programfiles%"), Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Input = Text.RegularExpressions.Regex.Replace(Input, "%programfiles64%", Environment.ExpandEnvironmentVariables("%programfiles%"), Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
            End If
        Catch ex As Exception
            LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "ExpandEnvironment Error: " & ex.Source & " " & ex.Message)
        End Try
        ' Environment.ExpandEnvironmentVariables leaves variables it doesn't know, such as an
        ' unresolved %ltsvcdir%, as literal text.
        Return (Environment.ExpandEnvironmentVariables(Input))
    End Function

    ''' <summary>
    ''' On NT-class systems the limits applied are the fixed values below: a maximum of 1413120
    ''' bytes (1380 × 1024) and a minimum of 204800 bytes (200 × 1024). Any exception is silently
    ''' swallowed.
    ''' </summary>
    Public Sub SetWorkingSet(ByVal lnMaxSize As IntPtr, ByVal lnMinSize As IntPtr)
        Try
            Dim thisProcess As Process
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                thisProcess = Process.GetCurrentProcess()
                thisProcess.MaxWorkingSet = CType(1413120, IntPtr)
                thisProcess.MinWorkingSet = CType(204800, IntPtr)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes an embedded resource of the entry assembly to disk. The name is built from the
    ''' assembly name, a dot, and FileName with slashes turned into dots. For example, "bin\x.exe"
    ''' in assembly "SelmeTo" is read from "SelmeTo.bin.x.exe" and written to %WINDIR%\TEMP\bin\x.exe.
    ''' </summary>
    Friend Function ExtractFile(ByVal FileName As String, Optional ByVal Location As String = "%WINDIR%\TEMP\") As Boolean
        Try
            ' When FileName already starts with a dot, no extra dot is inserted, so ".x.exe" reads
            ' "SelmeTo.x.exe". The output path trims those leading dots.
            Using _
                s As IO.Stream =
                    System.Reflection.Assembly.GetEntryAssembly() _
                        .GetManifestResourceStream(
                            System.Reflection.Assembly.GetEntryAssembly().GetName().Name.ToString _
                                 & CStr(IIf(FileName.StartsWith("."), "", ".")) _
                                 & FileName.Replace("\", ".").Replace("/", "."))

                If (s IsNot Nothing) Then
                    DisableWOW()
                    Try
                        Using _
                            ofs As New IO.FileStream(ExpandEnvironment(Location & FileName.TrimStart(CType(".", Char))),
                                                     IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                            Dim binary As Byte() = New Byte(CInt(s.Length) - 1) {}
                            s.Read(binary, 0, CInt(s.Length))
                            ofs.Write(binary, 0, CInt(s.Length))
                        End Using
                    Catch fex As Exception
                        LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors,
                                      "Extracting File " & FileName & " save Exception:" & fex.Message &
                                      fex.StackTrace)
                    End Try
                    ' Once the resource is found, EnableWOW runs and True is returned even when
                    ' the save step logged an error. If the outer catch runs, the function ends
                    ' without a Return and yields False.
                    s.Close()
                    EnableWOW()
                    Return True
                Else
                    LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Unable to find stream for extraction file " & FileName)
                    Return False
                End If
            End Using
        Catch ex As Exception
            LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Extracting File " & FileName & " general Exception:" & ex.Message & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Reports idle when the input tick from GetLastInputInfo has not changed for more than 10
    ''' minutes, so it relies on being called periodically. For example, if the last change was seen
    ''' at 09:00, a call at 09:15 gives 15 and returns True, while a call at 09:05 returns False. It
    ''' always returns False when LibMode is False or the system is not Win2000-class.
    ''' </summary>
    Friend Function IsIDLE(Optional ByVal LibMode As Boolean = True) As Boolean
        Try
            If CompatOS(modEnums.Compatiblity.Win2000) And LibMode Then
                Dim liInfo As MiriTix.Utilities.LASTINPUTINFO
                liInfo = New MiriTix.Utilities.LASTINPUTINFO
                ' GetLastInputInfo requires cbSize to hold the structure size before the call.
                liInfo.cbSize = CType(Marshal.SizeOf(liInfo), UInt32)
                If LibWrap.GetLastInputInfo(liInfo) Then
                    ' The idle clock restarts only when a call observes a new tick value. If the
                    ' API call fails, the last recorded change time is kept.
                    If liInfo.dwTime <> llTime Then
                        llTime = liInfo.dwTime
                        llTimeChanged = Date.Now
                    End If
                End If
                If DateDiff(DateInterval.Minute, llTimeChanged, (Now())) > 10 Then Return True
            End If
        Catch ex As Exception
            LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Idle ERR " & ex.Source & " - " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The last input tick seen, kept across calls.
    ''' </summary>
    Private llTime As UInt32
    ''' <summary>
    ''' When that tick last changed. It starts at Date.MinValue, so it reads as idle until a change
    ''' has been observed.
    ''' </summary>
    Private llTimeChanged As Date

    ''' <summary>
    ''' Builds a .lnk named lPath &amp; lName &amp; ".lnk" using the shell link COM class. For
    ''' example, lName "Agent", lPath "C:\Users\Public\Desktop\" and tPath "C:\Tools\a.exe" give
    ''' working folder C:\Tools and file C:\Users\Public\Desktop\Agent.lnk. A tPath with no
    ''' backslash makes Substring throw.
    ''' </summary>
    Friend Sub CreateShortCut(ByVal lName As String, ByVal lPath As String, ByVal tPath As String, Optional ByVal iPath As String = "")
        If CompatOS(modEnums.Compatiblity.WinNT) Then
            Dim ourShortcut As IShellLinkA
            ourShortcut = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("00021401-0000-0000-C000-000000000046"))), IShellLinkA)
            Try
            ourShortcut.SetWorkingDirectory(tPath.Substring(0, tPath.LastIndexOf("\")))
            ourShortcut.SetDescription(lName)
            ourShortcut.SetPath(tPath)
            If iPath.Length > 0 Then ourShortcut.SetIconLocation(iPath, 0)
            CType(ourShortcut, System.Runtime.InteropServices.ComTypes.IPersistFile).Save(lPath & lName & ".lnk",
                                                                                          True)
            Finally
                ' The COM object is released whether or not Save succeeds, and any exception still
                ' propagates to the caller.
                Marshal.ReleaseComObject(ourShortcut)
                ourShortcut = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the .lnk through IPersistFile and reads its target into a 255-character buffer through
    ''' the link interface. Returns an empty string on non-NT systems.
    ''' </summary>
    Friend Function GetShortCutTarget(ByVal lname As String) As String
        Dim Target As String = ""
        If CompatOS(modEnums.Compatiblity.WinNT) Then
            Dim lnk As Object = Nothing
            Dim clsid As New Guid("00021401-0000-0000-C000-000000000046")
            Dim sb As New Text.StringBuilder(255)
            Try
                lnk = Activator.CreateInstance(Type.GetTypeFromCLSID(clsid))
                CType(lnk, System.Runtime.InteropServices.ComTypes.IPersistFile).Load(lname, 0)
                Dim x As IShellLinkW = DirectCast(lnk, IShellLinkW)
                Dim wfd As WIN32_FIND_DATAA
                If x Is Nothing Then
                    Dim y As IShellLinkA = DirectCast(lnk, IShellLinkA)
                    If x Is Nothing Then
                        Throw New Exception("An exception has occurred.")
                    End If
                    wfd = New WIN32_FIND_DATAA
                    y.GetPath(sb, sb.Capacity, wfd, SLGP_FLAGS.SLGP_UNCPRIORITY)
                Else
                    Dim wfd2 As New WIN32_FIND_DATAW
                    x.GetPath(sb, sb.Capacity, wfd2, SLGP_FLAGS.SLGP_UNCPRIORITY)
                End If
            Finally
                If Not (lnk Is Nothing) Then
                    Marshal.ReleaseComObject(lnk)
                End If
            End Try
            ' The buffer is a managed StringBuilder, so it can still be read after the COM object
            ' has been released.
            Target = sb.ToString()
            lnk = Nothing
            sb = Nothing
            clsid = Nothing
        End If
        Return Target
    End Function

End Module
End Namespace
