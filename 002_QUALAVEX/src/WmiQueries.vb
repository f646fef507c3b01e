''' <summary>
''' Runs a CIM query against a WBEM host and reduces the answer to one string: the match count when
''' several instances return, the first property of a lone match, or an empty string otherwise,
''' tracing each outcome to the monitors log.
''' </summary>
Module WmiQueries

    Public Function QuerySingleProperty(ByVal host As String, ByVal [nameSpace] As String, ByVal userName As String, ByVal password As String, ByVal query As String, Optional ByVal port As Integer = 5989) As String
        Dim client As Wbem.WbemClient = New Wbem.WbemClient(host, userName, password, [nameSpace])
        AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.GetString(67749), host, query, [nameSpace]))
        ' DirectCast throws if ExecQuery returns a non-Nothing result of another type.
        Dim results As Wbem.CimInstancePathList = DirectCast(client.ExecQuery(StringTable.GetString(67938), query), Wbem.CimInstancePathList)
        If results IsNot Nothing Then
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.GetString(67849), results.Count))
            If results.Count > 0 Then
                ' With three matches the caller gets "3", which looks like an ordinary property
                ' value.
                If results.Count > 1 Then
                    Return results.Count.ToString
                ElseIf results(0).Instance.Properties.Count > 0 Then
                    ' Only the first property is read.
                    If results(0).Instance.Properties(0).IsSet Then
                        Return results(0).Instance.Properties(0).Value
                    Else
                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.GetString(67893)))
                    End If
                Else
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.GetString(68054)))
                End If
            Else
                Return ""
            End If
        Else
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Monitors, AgentConstants.LogLevel.NormalActivity, StringTable.GetString(67943))
        End If
        ' An unset property, a property-less instance and a Nothing result all reach here, so the
        ' caller sees the same empty string as zero matches.
        Return ""
    End Function

End Module
