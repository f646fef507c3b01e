' Runs one WBEM query against a remote host and reduces the result to a single string: the
' instance count when several instances match, or the first property of a lone instance. Each
' outcome is logged under the monitors log section.
Imports QUALAVEX
Namespace QUALAVEX
Module modWbem
    Public Const DEFAULT_WBEM_SECURE_PORT As Integer = 5989
    Public Const DEFAULT_WBEM_NON_SECURE_PORT As Integer = 5988

    ''' <summary>
    ''' The result depends only on how many instances the query returns, and an empty string means
    ''' no value could be read.
    ''' </summary>
    Public Function DoWbemQuery(ByVal address As String, ByVal queryNamespace As String, ByVal username As String, ByVal password As String, ByVal query As String, Optional ByVal portNumber As Integer = DEFAULT_WBEM_SECURE_PORT) As String
        Dim wbemClient As New Wbem.WbemClient(address, username, password, queryNamespace)

        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("Doing WBEM Query to host {0} - query:{1}   namespace:{2}", address, query, queryNamespace))

        Dim objSet As Wbem.CimInstancePathList = wbemClient.ExecQuery("wql2", query)
        If objSet Is Nothing Then
            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, "List returned nothing")
        Else
            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("List returned {0} instances", objSet.Count))
            If objSet.Count > 0 Then
                ' With several instances the count is returned, so three matches give "3" rather
                ' than any property value.
                If objSet.Count > 1 Then
                    Return objSet.Count.ToString
                Else
                    ' With exactly one instance, only its first property is read.
                    If objSet(0).Instance.Properties.Count > 0 Then
                        If objSet(0).Instance.Properties(0).IsSet Then
                            Return objSet(0).Instance.Properties(0).Value
                        Else
                            LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("   Query property is not set"))
                        End If
                    Else
                        LogError.LogAgentEvent(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format("   Query has no properties"))
                    End If
                End If
            Else
                Return ""
            End If
        End If

        ' Reached when the list is Nothing or the lone instance has no set first property.
        Return ""
    End Function

End Module
End Namespace
