Imports QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template
    ''' <summary>
    ''' Unpacks agent template data and hands its tray menu portion to the tray menu repository.
    ''' </summary>
    Public Class AgentTemplate
        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="rawtemplateData">Full (server-side syntax for remote agent templates) template, delimited by backticks.</param>
        ''' <param name="trayMenuRepository">Repository that builds the tray menus.</param>
        Public Sub New(ByVal rawtemplateData As String, trayMenuRepository As ITrayMenuRepository)
            ' Split on backticks; a Nothing string throws NullReferenceException before the other
            ' constructor runs.
            Me.New(rawtemplateData.Split("`"c), trayMenuRepository)
        End Sub

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="rawTemplateDataArray">String array made from a full (server-side syntax for remote agent templates) template.</param>
        ''' <param name="trayMenuRepository">Repository that builds the tray menus.</param>
        Public Sub New(ByVal rawTemplateDataArray As String(), trayMenuRepository As ITrayMenuRepository)
            ' At least 101 elements are required. With exactly 101, the tray menu builder gets an
            ' empty array.
            If rawTemplateDataArray.Length < 101 Then
                Throw New ArgumentException("unexpected number of array elements in raw template data (incompetent failure check)")
            End If

            ' The 101 fields before the menus: the system settings and the system schedules, as many
            ' as the agent keeps of each (Settings.SystemSettings, Settings.SystemSchedule), then the
            ' global settings.
            systemSettings = rawTemplateDataArray.Take(Settings.SystemSettings.Length).ToArray()
            systemSchedules = rawTemplateDataArray.Skip(systemSettings.Length).Take(Settings.SystemSchedule.Length).ToArray()
            globalSettings = rawTemplateDataArray.Take(101).Skip(systemSettings.Length + systemSchedules.Length).ToArray()

            'Copy out the items from index 101 onward, which hold the tray menu data.
            Dim sanitizedTemplateDataArray(rawTemplateDataArray.Length - 72 - 30) As String
            ' Example: 120 elements give a buffer of 120 - 102 + 1 = 19 slots, filled from indices
            ' 101 to 119.
            Array.Copy(rawTemplateDataArray, 101, sanitizedTemplateDataArray, 0, sanitizedTemplateDataArray.Length)

            trayMenuRepo = trayMenuRepository
            ' Menus are built while the template is constructed; GetMenus later reads them back
            ' from this repository.
            trayMenuRepo.BuildMenus(sanitizedTemplateDataArray)
        End Sub


        Private trayMenuRepo As ITrayMenuRepository

        Private globalSettings As String()
        Private systemSettings As String()
        Private systemSchedules As String()

        Public Function GetGlobalSettings() As String()
            Return globalSettings
        End Function

        Public Function GetSystemSettings() As String()
            Return systemSettings
        End Function

        Public Function GetSystemSchedules() As String()
            Return systemSchedules
        End Function

        Public Function GetMenus() As ICollection(Of RemoteAgentCommand.Template.TrayMenus.TrayMenu)
            Return trayMenuRepo.GetMenus
        End Function
    End Class
End Namespace
