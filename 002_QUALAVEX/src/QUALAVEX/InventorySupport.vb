Imports System.Management
Imports System.Runtime.CompilerServices
Imports System.Web
Imports Microsoft.Win32

Namespace QUALAVEX
''' <summary>
''' What the inventory uploads read besides WMI: the virtual-machine flag the SMBIOS inventory
''' sets, the local accounts, the antivirus scanner, the uptime and the registry paths in the
''' "HIVE\key:value[:data]" form the agent's commands use.
''' </summary>
Module InventorySupport
    ''' <summary>
    ''' Set by SystemInventory.CollectInventory when the firmware or the product names tell of a
    ''' virtual machine; such machines send no sensors or SMART data.
    ''' </summary>
    Public VirtualMachine As Boolean

    ''' <summary>
    ''' The local user accounts, each followed by ":", for example "Administrator:Guest:".
    ''' </summary>
    Public Function ScanUsers(ByVal mode As Integer) As String
        Dim users As New Text.StringBuilder
        Using searcher As New ManagementObjectSearcher("SELECT Name FROM Win32_UserAccount WHERE LocalAccount = True")
            For Each account As ManagementObject In searcher.Get()
                users.Append(account("Name").ToString().Replace(":", "")).Append(":")
            Next
        End Using
        Return users.ToString()
    End Function

    ''' <summary>
    ''' Looks for the antivirus scanners the security center knows: returns how many there are,
    ''' with the product state of the first in scannerState and the id of its running process in
    ''' processId (0 when it is not running).
    ''' </summary>
    Public Function LookForScanners(ByRef processId As Integer, ByRef scannerState As Integer) As Integer
        Dim count As Integer = 0
        Using searcher As New ManagementObjectSearcher("root\SecurityCenter2", "SELECT * FROM AntiVirusProduct")
            For Each product As ManagementObject In searcher.Get()
                count += 1
                If count > 1 Then Continue For
                scannerState = Convert.ToInt32(product("productState"))
                Dim exe As String = IO.Path.GetFileNameWithoutExtension(Environment.ExpandEnvironmentVariables(CStr(product("pathToSignedReportingExe"))))
                For Each running As Process In Process.GetProcessesByName(exe)
                    processId = running.Id
                Next
            Next
        End Using
        Return count
    End Function

    ''' <summary>
    ''' Seconds since the system started, from the performance counter PerfTest checks.
    ''' </summary>
    Public Function Uptime() As Long
        Using counter As New PerformanceCounter("System", "System Up Time")
            counter.NextValue()
            Return CLng(counter.NextValue())
        End Using
    End Function

    ''' <summary>
    ''' Opens the key of "HIVE\key" (HKLM, HKCU, HKU or HKUU, HKCR), creating it when create is set.
    ''' </summary>
    Friend Function OpenRegistryPath(ByVal keyPath As String, ByVal create As Boolean) As RegistryKey
        Dim hive As String = keyPath.Split("\"c)(0).ToUpperInvariant()
        Dim subKey As String = keyPath.Substring(Math.Min(keyPath.Length, hive.Length + 1))
        Dim root As RegistryKey
        Select Case hive
            Case "HKLM", "HKEY_LOCAL_MACHINE" : root = Registry.LocalMachine
            Case "HKCU", "HKEY_CURRENT_USER" : root = Registry.CurrentUser
            Case "HKU", "HKUU", "HKEY_USERS" : root = Registry.Users
            Case "HKCR", "HKEY_CLASSES_ROOT" : root = Registry.ClassesRoot
            Case Else : Return Nothing
        End Select
        Return If(create, root.CreateSubKey(subKey), root.OpenSubKey(subKey))
    End Function

    ''' <summary>
    ''' Reads "HIVE\key:value" (the value name URL-encoded): the value as text, a list's entries
    ''' joined by ",", or "Key Not Found" when the key or the value is missing. errorLevel is 0
    ''' when the value was read.
    ''' </summary>
    Public Function RegRead(ByVal path As String, ByRef errorLevel As Integer) As String
        Dim parts() As String = path.Split(":"c)
        Using key As RegistryKey = OpenRegistryPath(parts(0), False)
            Dim value As Object = Nothing
            If key IsNot Nothing AndAlso parts.Length > 1 Then value = key.GetValue(HttpUtility.UrlDecode(parts(1)))
            If value Is Nothing Then Return "Key Not Found"
            errorLevel = 0
            If TypeOf value Is String() Then Return String.Join(",", CType(value, String()))
            If TypeOf value Is Byte() Then Return BitConverter.ToString(CType(value, Byte())).Replace("-", "")
            Return value.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Writes "HIVE\key:value:data", creating the key; the value name and the data are
    ''' URL-encoded, data "-lt-i" and a number is written as a DWORD, other data as a string.
    ''' Gives "OK" and errorLevel 0, or "Key Not Found" for a path without a hive or value.
    ''' </summary>
    Public Function RegWrite(ByVal path As String, ByRef errorLevel As Integer) As String
        Dim parts() As String = path.Split(":"c)
        If parts.Length < 3 Then Return "Key Not Found"
        Using key As RegistryKey = OpenRegistryPath(parts(0), True)
            If key Is Nothing Then Return "Key Not Found"
            Dim data As String = HttpUtility.UrlDecode(String.Join(":", parts, 2, parts.Length - 2))
            If data.StartsWith("-lt-i") Then
                key.SetValue(HttpUtility.UrlDecode(parts(1)), CInt(data.Substring(5)), RegistryValueKind.DWord)
            Else
                key.SetValue(HttpUtility.UrlDecode(parts(1)), data)
            End If
        End Using
        errorLevel = 0
        Return "OK"
    End Function

    ''' <summary>
    ''' ServiceTrace's error trace: written where exceptions are.
    ''' </summary>
    <Extension>
    Public Sub WriteTraceError(ByVal trace As ServiceTrace, ByVal text As String, ByVal ParamArray args() As Object)
        trace.WriteTraceException(New Exception(String.Format(text, args)), text, args)
    End Sub
End Module

''' <summary>
''' The drive technology the storage service reports for a physical drive.
''' </summary>
Module DriveTechModule
    ''' <summary>
    ''' MSFT_PhysicalDisk's MediaType of "\\.\PHYSICALDRIVEn" (3 HDD, 4 SSD, 5 SCM), 0 when it is
    ''' unknown.
    ''' </summary>
    Public Function Detect(ByVal physicalDrive As String, ByVal model As String) As Integer
        Dim number As String = physicalDrive.Substring(physicalDrive.ToUpperInvariant().LastIndexOf("DRIVE") + 5)
        Using searcher As New ManagementObjectSearcher("root\Microsoft\Windows\Storage", "SELECT MediaType FROM MSFT_PhysicalDisk WHERE DeviceId = '" & number & "'")
            For Each disk As ManagementObject In searcher.Get()
                Return Convert.ToInt32(disk("MediaType"))
            Next
        End Using
        Return 0
    End Function
End Module

''' <summary>
''' When Windows Update last looked for updates.
''' </summary>
Partial Module PatchingModule
    ''' <summary>
    ''' The first non-empty date an inventory plugin reports, "" when none does.
    ''' </summary>
    Public Function GetWindowsUpdateDateFromPlugin() As String
        Return PatchingOrchestrator.GetWindowsUpdateStatus()
    End Function

    ''' <summary>
    ''' The last successful detection Windows Update recorded, in the server's time format;
    ''' "" when there is none.
    ''' </summary>
    Public Function GetWindowsUpdateDateFromRegistry() As String
        Try
            Dim errorLevel As Integer = 1
            Dim detected As String = RegRead("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\Results\Detect:LastSuccessTime", errorLevel)
            If errorLevel = 0 Then Return FormatString(FormatTimeForEvvaLinServer(CDate(detected)))
        Catch
        End Try
        Return ""
    End Function
End Module

Partial Public Module Settings
    ''' <summary>
    ''' The section the sensor module logs under.
    ''' </summary>
    Public Const SYSTEM_LOG As Integer = AgentConstants.LogSection.Generic
End Module
End Namespace
