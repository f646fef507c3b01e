Imports System.Xml
Imports Microsoft.Win32

Namespace QUALAVEX
''' <summary>
''' The agent's local stores.
''' </summary>
Public Module modRepositories
    Public ReadOnly PatchingRepo As New PatchingRepository()
End Module

''' <summary>
''' The patching state the agent keeps between runs, under the Patching key of the agent's
''' registry key: the stats as values, and the subkeys Policies (the install policies by index, 0
''' Microsoft and 1 third-party, and Reboot, each as its ConvertToXml text), Windows (the next
''' window start of each policy index, and the last of the software policy), PatchJobReboots and
''' PatchJobPatches (serialized), ThirdParty (1 for a definition's product key installed, 0
''' uninstalled) and RegistrySettings\category ("path:value" = "create|data").
''' </summary>
Public Class PatchingRepository
    Private ReadOnly Property KeyPath As String
        Get
            Return EvvaLinSvcBaseRegKey & "Patching"
        End Get
    End Property

    Private Function OpenKey(ByVal subKey As String) As RegistryKey
        Return Registry.LocalMachine.CreateSubKey(If(subKey = "", KeyPath, KeyPath & "\" & subKey))
    End Function

    ''' <summary>
    ''' The stats stored, Nothing when none are.
    ''' </summary>
    Public Function GetPatchingStats() As PatchingStats
        Using key As RegistryKey = OpenKey("")
            If key.GetValue(NameOf(PatchingStats.WUAVersion)) Is Nothing Then Return Nothing
            Return New PatchingStats With {
                .WSUSEnabled = CInt(key.GetValue(NameOf(PatchingStats.WSUSEnabled), 0)),
                .PendingReboot = CInt(key.GetValue(NameOf(PatchingStats.PendingReboot), 0)),
                .JobsRunning = CInt(key.GetValue(NameOf(PatchingStats.JobsRunning), 0)),
                .DaytimePatching = CInt(key.GetValue(NameOf(PatchingStats.DaytimePatching), 0)),
                .WUAVersion = New Version(CStr(key.GetValue(NameOf(PatchingStats.WUAVersion))))}
        End Using
    End Function

    Public Sub CreatePatchingStats(ByVal stats As PatchingStats)
        UpdatePatchingStats(stats)
    End Sub

    Public Sub UpdatePatchingStats(ByVal stats As PatchingStats)
        SetValue("", NameOf(PatchingStats.WSUSEnabled), stats.WSUSEnabled)
        UpdatePendingReboot(stats.PendingReboot)
        UpdateJobsRunning(stats.JobsRunning)
        UpdateDaytimePatching(stats.DaytimePatching)
        SetValue("", NameOf(PatchingStats.WUAVersion), stats.WUAVersion.ToString())
    End Sub

    Public Sub UpdatePendingReboot(ByVal value As Integer)
        SetValue("", NameOf(PatchingStats.PendingReboot), value)
    End Sub

    Public Sub UpdateJobsRunning(ByVal value As Integer)
        SetValue("", NameOf(PatchingStats.JobsRunning), value)
    End Sub

    Public Sub UpdateDaytimePatching(ByVal value As Integer)
        SetValue("", NameOf(PatchingStats.DaytimePatching), value)
    End Sub

    Private Sub SetValue(ByVal subKey As String, ByVal name As String, ByVal value As Object)
        Using key As RegistryKey = OpenKey(subKey)
            key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>
    ''' Keeps a policy's next window start (isNext) or the start of the window it last ran in.
    ''' </summary>
    Public Sub UpdateInstallWindowStartTime(ByVal windowStart As Date, ByVal isNext As Boolean, ByVal policyIndex As Integer)
        SetValue("Windows", If(isNext, "Next", "Last") & policyIndex, windowStart.ToString("o"))
    End Sub

    ''' <summary>
    ''' The install policy of the index (0 Microsoft, 1 third-party), Nothing when none is stored.
    ''' </summary>
    Public Function GetInstallPolicy(ByVal policyIndex As Integer) As InstallSoftwarePolicy
        Dim node As XmlNode = ReadPolicy(CStr(policyIndex))
        If node Is Nothing Then Return Nothing
        Dim policy As New InstallSoftwarePolicy()
        policy.RevertFromXmlNode(node)
        Return policy
    End Function

    Public Function GetRebootPolicy() As RebootPolicy
        Dim node As XmlNode = ReadPolicy("Reboot")
        If node Is Nothing Then Return Nothing
        Dim policy As New RebootPolicy()
        policy.RevertFromXmlDocument(node)
        Return policy
    End Function

    Private Function ReadPolicy(ByVal name As String) As XmlNode
        Using key As RegistryKey = OpenKey("Policies")
            Dim text As String = CStr(key.GetValue(name))
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            doc.LoadXml(text)
            Return doc.DocumentElement
        End Using
    End Function

    Public Function GetAllPatchJobReboots() As List(Of PatchJobReboot)
        Dim reboots As New List(Of PatchJobReboot)
        Using key As RegistryKey = OpenKey("PatchJobReboots")
            For Each name As String In key.GetValueNames()
                reboots.Add(PatchJobReboot.Deserialize(CStr(key.GetValue(name))))
            Next
        End Using
        Return reboots
    End Function

    Public Sub RemovePatchJobReboot(ByVal patchJobGuid As Guid)
        Using key As RegistryKey = OpenKey("PatchJobReboots")
            key.DeleteValue(patchJobGuid.ToString(), False)
        End Using
    End Sub

    Public Sub InsertPatchJobPatch(ByVal patch As PatchJobPatch)
        SetValue("PatchJobPatches", patch.PatchJobGUID.ToString() & ":" & patch.PatchId, patch.Serialize())
    End Sub

    Public Sub RecordSuccessPatch(ByVal productKey As String)
        SetValue("ThirdParty", productKey, 1)
    End Sub

    Public Sub RecordUninstalledPatch(ByVal productKey As String)
        SetValue("ThirdParty", productKey, 0)
    End Sub

    Public Sub AddRegistrySetting(ByVal setting As RegistrySetting)
        SetValue("RegistrySettings\" & setting.Category.ToString(), setting.FullRegistryPath & ":" & setting.ValueName, If(setting.CreateIfPathNotFound, "1", "0") & "|" & setting.DataToSet)
    End Sub

    Public Function GetRegistrySettings(ByVal category As RegistrySetting.RegistrySettingCategoryType) As List(Of RegistrySetting)
        Dim settings As New List(Of RegistrySetting)
        Using key As RegistryKey = OpenKey("RegistrySettings\" & category.ToString())
            For Each name As String In key.GetValueNames()
                Dim data() As String = CStr(key.GetValue(name)).Split(New Char() {"|"c}, 2)
                Dim split As Integer = name.LastIndexOf(":"c)
                settings.Add(New RegistrySetting(category, name.Substring(0, split), name.Substring(split + 1), data(1), data(0) = "1"))
            Next
        End Using
        Return settings
    End Function

    Public Sub DeleteRegistrySetting(ByVal setting As RegistrySetting)
        Using key As RegistryKey = OpenKey("RegistrySettings\" & setting.Category.ToString())
            key.DeleteValue(setting.FullRegistryPath & ":" & setting.ValueName, False)
        End Using
    End Sub
End Class

''' <summary>
''' A registry value to set later, such as a Windows Update policy value a feature upgrade changed
''' and that is to be put back: "HIVE\key", the value's name and RegWrite's data.
''' </summary>
Public Class RegistrySetting
    Public Enum RegistrySettingCategoryType
        FeatureUpdate = 1
    End Enum

    Public Sub New(ByVal category As RegistrySettingCategoryType, ByVal fullRegistryPath As String, ByVal valueName As String, ByVal dataToSet As String, ByVal createIfPathNotFound As Boolean)
        Me.Category = category
        Me.FullRegistryPath = fullRegistryPath
        Me.ValueName = valueName
        Me.DataToSet = dataToSet
        Me.CreateIfPathNotFound = createIfPathNotFound
    End Sub

    Public ReadOnly Property Category As RegistrySettingCategoryType
    Public ReadOnly Property FullRegistryPath As String
    Public ReadOnly Property ValueName As String
    Public ReadOnly Property DataToSet As String
    Public ReadOnly Property CreateIfPathNotFound As Boolean
End Class
End Namespace
