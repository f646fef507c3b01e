Imports System.Collections.Specialized
Imports System.Xml

Namespace QUALAVEX
''' <summary>
''' The patching state the agent keeps while it runs: its stats, its policies and the third-party
''' software definitions it knows.
''' </summary>
Public Module PatchingSystem
    Public PatchStats As New PatchingStats()
    Public InstallPolicy As InstallSoftwarePolicy
    Public SoftwarePolicy As InstallSoftwarePolicy
    Public RebootPolicy As RebootPolicy
    Public SoftwareDefinitions As New List(Of SoftwareDefinition)
    Public PendingRemoveThirdPartyPatches As List(Of SoftwareDefinition)
    Public PendingUpdateThirdPartyPatches As List(Of SoftwareDefinition)
    ''' <summary>
    ''' Held while Windows Update is searched, so one search runs at a time.
    ''' </summary>
    Public ReadOnly UpdateConfigLock As New Object

    ''' <summary>
    ''' The install policy's ServiceBranch, in the order of modEnums.PatchServiceBranches.
    ''' </summary>
    Public Enum ReleaseBranch
        NotConfigured = 0
        CurrentBranch = 1
        SlowRing = 2
    End Enum

    Private windowTimer As Threading.Timer
    Private lastSoftwareWindow As Date

    ''' <summary>
    ''' Starts patching with the service: loads the software definitions, syncs the stats and works
    ''' out the next window of each stored policy; then every minute runs the third-party patching
    ''' cycle once in each window of the software policy.
    ''' </summary>
    Public Sub StartPatchWindows()
        LoadSoftwareDefinitions(IO.Path.Combine(SystemTasks.ExpandEvvaLinPath(Settings.BasePath), DEFINITIONS_FOLDER))
        Try
            PatchingOrchestrator.SyncPatchingStats()
        Catch ex As Exception
            LogEvent("Patching stats not synchronized: " & ex.Message, False, False)
        End Try
        PatchingOrchestrator.ScheduleNextInstallWindow(Now, True, True, True)
        windowTimer = New Threading.Timer(Sub(state) CheckSoftwareWindow(), Nothing, 60000, 60000)
    End Sub

    Public Sub StopPatchWindows()
        If windowTimer IsNot Nothing Then windowTimer.Dispose()
        windowTimer = Nothing
    End Sub

    Private Sub CheckSoftwareWindow()
        If SoftwarePolicy Is Nothing OrElse SoftwarePolicy.NextWindowStartTime = lastSoftwareWindow Then Return
        If PatchingOrchestrator.GetScheduleWindowResult(SoftwarePolicy) = modEnums.ScheduleWindowResult.InWindow Then
            lastSoftwareWindow = SoftwarePolicy.NextWindowStartTime
            PatchingOrchestrator.TryRunPatchingCycle()
        End If
    End Sub

    ''' <summary>
    ''' The operating system's name and version.
    ''' </summary>
    Public Function GetOSName() As String
        Return Environment.OSVersion.VersionString
    End Function

    ''' <summary>
    ''' The folder under the base folder whose definition files LoadSoftwareDefinitions reads.
    ''' </summary>
    Public Const DEFINITIONS_FOLDER As String = "SoftwareDefinitions"

    ''' <summary>
    ''' Reads each definition file (the XML SoftwareDefinition.ConvertToXml writes) of the folder
    ''' into SoftwareDefinitions; a definition whose catalog signature does not verify, or that does
    ''' not read, is refused and logged.
    ''' </summary>
    Public Sub LoadSoftwareDefinitions(ByVal folder As String)
        Dim loaded As New List(Of SoftwareDefinition)
        If IO.Directory.Exists(folder) Then
            For Each file As String In IO.Directory.GetFiles(folder, "*.xml")
                Try
                    Dim doc As New XmlDocument With {.XmlResolver = Nothing}
                    doc.Load(file)
                    Dim definition As New SoftwareDefinition With {.FileName = file}
                    definition.RevertFromXmlDocument(doc)
                    If definition.VerifyLegitimateDefinition() Then
                        loaded.Add(definition)
                    Else
                        LogEvent(String.Format("Software definition {0} refused: its catalog signature does not verify", file), False, False)
                    End If
                Catch ex As Exception
                    LogEvent(String.Format("Software definition {0} refused: {1}", file, ex.Message), False, False)
                End Try
            Next
        End If
        SoftwareDefinitions = loaded
    End Sub
End Module

''' <summary>
''' The patching figures the server keeps for this computer.
''' </summary>
Public Class PatchingStats
    Implements Interfaces.IDifferences

    Public Property WSUSEnabled As Integer
    Public Property PendingReboot As Integer
    Public Property JobsRunning As Integer
    Public Property DaytimePatching As Integer
    Public Property WUAVersion As New Version()

    ''' <summary>
    ''' The fields whose value differs from databaseObject's, under their names, with this one's
    ''' values.
    ''' </summary>
    Public Function GetDifferences(ByVal databaseObject As Object) As NameValueCollection Implements Interfaces.IDifferences.GetDifferences
        Dim stored As PatchingStats = DirectCast(databaseObject, PatchingStats)
        Dim differences As New NameValueCollection
        If WSUSEnabled <> stored.WSUSEnabled Then differences.Add(NameOf(WSUSEnabled), CStr(WSUSEnabled))
        If PendingReboot <> stored.PendingReboot Then differences.Add(NameOf(PendingReboot), CStr(PendingReboot))
        If JobsRunning <> stored.JobsRunning Then differences.Add(NameOf(JobsRunning), CStr(JobsRunning))
        If DaytimePatching <> stored.DaytimePatching Then differences.Add(NameOf(DaytimePatching), CStr(DaytimePatching))
        If WUAVersion <> stored.WUAVersion Then differences.Add(NameOf(WUAVersion), WUAVersion.ToString())
        Return differences
    End Function

    ''' <summary>
    ''' Reads the fields from the children of xmlNod, each element named after its field.
    ''' </summary>
    Public Sub RevertFromXmlNode(ByVal xmlNod As XmlNode)
        For Each field As XmlNode In xmlNod.ChildNodes
            Select Case field.Name
                Case NameOf(WSUSEnabled)
                    WSUSEnabled = CInt(field.InnerText)
                Case NameOf(PendingReboot)
                    PendingReboot = CInt(field.InnerText)
                Case NameOf(JobsRunning)
                    JobsRunning = CInt(field.InnerText)
                Case NameOf(DaytimePatching)
                    DaytimePatching = CInt(field.InnerText)
                Case NameOf(WUAVersion)
                    WUAVersion = New Version(field.InnerText)
            End Select
        Next
    End Sub
End Class
End Namespace
