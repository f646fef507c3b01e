Namespace QUALAVEX.Classes.RemoteAgentCommand.Template
    ''' <summary>
    ''' Requests the agent template from the server and saves its tray menu data.
    ''' </summary>
    Public Class UpdateTemplateCommand


        Private aLogger As ILogErrorModuleWrapper
        Private aRegistry As GALRIZO.System.Wrappers.Win32.IRegistryWrapper
        Private aAgentCommunicationWrapper As RemoteAgent.Service.Interfaces.IAgentCommunicationWrapper
        Private aClientCryptoFactory As RemoteAgent.Service.Interfaces.IClientCryptoFactory
        ''' <summary>
        ''' The caller supplies this object so saves here and other code that locks on it do not
        ''' overlap.
        ''' </summary>
        Private aAgentTemplateLockObject As Object
        Private aAgentTemplate As QUALAVEX.Classes.RemoteAgentCommand.Template.AgentTemplate
        Private systemSettings As RemoteAgent.Service.Interfaces.ISystemSettings

        Public Property TrayMenuRepo As Template.TrayMenus.Interfaces.ITrayMenuRepository


        Public Sub New(ByVal logger As ILogErrorModuleWrapper, _
                       ByVal registry As GALRIZO.System.Wrappers.Win32.IRegistryWrapper, _
                       ByVal systemSettings As RemoteAgent.Service.Interfaces.ISystemSettings, _
                       ByVal agentCommunicationWrapper As RemoteAgent.Service.Interfaces.IAgentCommunicationWrapper, _
                       ByVal clientCryptoFactory As RemoteAgent.Service.Interfaces.IClientCryptoFactory, _
                       ByVal lockObject As Object)
            Me.aLogger = logger
            Me.aRegistry = registry
            Me.systemSettings = systemSettings
            Me.aAgentCommunicationWrapper = agentCommunicationWrapper
            Me.aClientCryptoFactory = clientCryptoFactory
            Me.aAgentTemplateLockObject = lockObject

            ' Each command starts with its own repository; replace TrayMenuRepo before updating to
            ' use another one.
            TrayMenuRepo = New Template.TrayMenus.TrayMenuRepository(aLogger)
        End Sub

        Public Function UpdateTemplateFromData(rawTemplateDataArray As String()) As Boolean
            Dim aTemplateBuffer As String()

            If rawTemplateDataArray Is Nothing OrElse rawTemplateDataArray.Length = 0 Then
                aLogger.LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "external array passed is invalid")
                Return False
            End If

            ' Keeps every element except the last. Example: 5 elements give a buffer of 4. A
            ' single element gives an empty buffer.
            ReDim aTemplateBuffer(rawTemplateDataArray.Length - 2) 'zero-based array

            Array.ConstrainedCopy(rawTemplateDataArray, 0, aTemplateBuffer, 0, aTemplateBuffer.Length)

            ' Fewer than 102 incoming elements make AgentTemplate throw ArgumentException, which
            ' this method does not catch.
            aAgentTemplate = New AgentTemplate(aTemplateBuffer, TrayMenuRepo)
            systemSettings.ApplyTemplateSettings(aAgentTemplate.GetSystemSettings(), aAgentTemplate.GetSystemSchedules())

            ' aAgentTemplate is set outside the lock; SaveToDisk reads it inside the lock.
            Return SaveToDisk()
        End Function

        ''' <summary>
        ''' Requests the template from the server and saves its tray menu data.
        ''' </summary>
        Public Function UpdateTemplate() As Boolean
            Dim temp As String, templateData As String

            temp = RequestTemplateData()

            ' A missing or empty server reply is logged and reported as failure before any parsing
            ' happens.
            If String.IsNullOrEmpty(temp) Then
                aLogger.LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "external array passed is invalid")
                Return False
            End If

            templateData = temp

            Return UpdateTemplateFromData(templateData.Split("`"c))
        End Function

        Private Function SaveToDisk() As Boolean
            Try
                SyncLock aAgentTemplateLockObject
                    aLogger.LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.NormalActivity, "saving template menu data to disk")
                    ' Any exception from the save is logged without its details and turned into
                    ' False, so callers see only the result flag.
                    TrayMenuRepo.SaveMenus(aAgentTemplate.GetMenus(), _
                                           aRegistry, _
                                           aClientCryptoFactory, _
                                           systemSettings)
                End SyncLock
            Catch ex As Exception
                aLogger.LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "unable to save template to disk")
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Request a template from the server (to support subsystems using the same commands used by the tray menu currently).
        ''' </summary>
        ''' <returns>
        ''' Template data.
        ''' </returns>
        Private Function RequestTemplateData() As String
            Dim asTemplateData As String
            aLogger.LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.NormalActivity, "requesting template from main control server")
            asTemplateData = String.Empty

            asTemplateData = aAgentCommunicationWrapper.SendInfo(modEnums.AgentCommandIDs.cmdGetCondensedTemplateInformation, New System.Collections.Specialized.NameValueCollection)

            'Request tray menus; servers have returned empty lists rather than bringing the string from the line up or just being empty... placing the responsibility on the agent to verify integrity.
            Dim asMenuOnlyTemplate As String = String.Empty
            ' Only the text before the first null character is used. If there is no null character
            ' the loop does not run and the result is empty.
            Dim oTemplateLimiter As Integer = asTemplateData.IndexOf(vbNullChar)

            For x = 0 To oTemplateLimiter
                asMenuOnlyTemplate = Split(asTemplateData, vbNullChar)(0)


                If Not String.IsNullOrEmpty(asMenuOnlyTemplate) Then
                    ' A single trailing backtick is removed so splitting does not leave an empty
                    ' last element.
                    If asMenuOnlyTemplate.EndsWith("`") Then
                        'we know it's "bad" when we get an ` before any n^x, so we can just chop the entire thing.

                        asMenuOnlyTemplate = asMenuOnlyTemplate.Remove(asMenuOnlyTemplate.Length - 1)
                    End If
                End If

                ' The loop body runs at most once.
                Exit For
            Next

            Return asMenuOnlyTemplate
        End Function
    End Class
End Namespace
