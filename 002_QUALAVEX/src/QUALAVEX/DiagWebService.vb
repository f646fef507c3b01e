' Builds diagnostic pages into a caller-supplied StringBuilder for queued and running remote
' commands, metric policies and data stores, and tunnel sessions. Each builder clears the buffer,
' sets navigationhome, writes the page head, two breadcrumb stubs from navigationpath and
' navigationhome, its sections, then the footer. Data is read from RemoteCommandHost.Processor,
' MetricsHost.Engine and TunnelManager.tunneldata at render time. Most per-row loops sit inside
' their own Try blocks, so a failing row ends that table early while the table close and footer
' are still appended.
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports EvvaLin.Interfaces
Imports EvvaLin.Interfaces.Consumers.Metrics
Imports MeldeLix.Constants
Imports MeldeLix.Metrics
Imports QUALAVEX.Interfaces.RemoteAgentCommands

Namespace QUALAVEX
Partial Public Class DiagWebService
    ''' <summary>
    ''' Shared instance state overwritten by every page builder below before it writes the level-2
    ''' stub, so its value is whatever the most recent page set.
    ''' </summary>
    Dim navigationhome As String
    ''' <summary>
    ''' Written as the level-1 stub on every page here, but assigned by none of these methods.
    ''' </summary>
    Dim navigationpath As String

    ''' <summary>
    ''' Replaces the buffer with a page of two tables, commands still pending and commands currently
    ''' running, each row showing id, command name or number, and parameters.
    ''' </summary>
    Private Sub createContentPlugins(ByVal sb As StringBuilder)
        ' Clearing first lets one builder be reused across requests; any earlier page text is
        ' discarded.
        sb.Remove(0, sb.Length)
        Me.navigationhome = "Plugins"
        With sb
            createContentHead(sb, False)

            .AppendLine(PageStub(navigationpath, 1))
            .AppendLine(PageStub(navigationhome, 2))

            .AppendLine(PageStub("", 3))
            ' Both lists are fetched before any rows are written, so the two sections come from
            ' back-to-back reads of the processor.
            Dim plugs As List(Of IRemoteAgentCommand) = RemoteCommandHost.Processor.GetPendingCommands()
            Dim currentcommands As List(Of IRemoteAgentCommand) = RemoteCommandHost.Processor.GetRunningCommands()
            ' A Nothing list and an empty list both fall through to the same "no command plugins"
            ' stub.
            If plugs IsNot Nothing AndAlso plugs.Count > 0 Then
                .AppendLine("")
                .AppendFormat("")
                ' An exception on one row stops the remaining rows, but the closing line after End
                ' Try is still appended.
                Try
                    For Each cmd In plugs
                        ' Falls back to the raw number when the enum has no matching member, e.g.
                        ' an undefined value 999 is shown as "999" while a defined value is
                        ' replaced by its member name from Enum.GetName.
                        Dim rcs As String = CStr(cmd.CommandNumber)
                        If System.Enum.IsDefined(GetType(RemoteCommandIDs), cmd.CommandNumber) Then
                            rcs = System.Enum.GetName(GetType(RemoteCommandIDs), cmd.CommandNumber)
                        End If
                        .AppendFormat("", cmd.CommandId, rcs, cmd.Parameters)
                    Next
                Catch ex As Exception
                End Try
                .AppendLine("")

            Else
                .AppendLine(PageStub("There are no command plugins to process", 4))
            End If

            .AppendLine(PageStub("", 3))
            ' Same layout and same enum-name fallback as the pending table, applied to the running
            ' list.
            If currentcommands IsNot Nothing AndAlso currentcommands.Count > 0 Then
                .AppendLine("")
                .AppendFormat("")
                Try
                    For Each cmd In currentcommands
                        Dim rcs As String = CStr(cmd.CommandNumber)
                        If System.Enum.IsDefined(GetType(RemoteCommandIDs), cmd.CommandNumber) Then
                            rcs = System.Enum.GetName(GetType(RemoteCommandIDs), cmd.CommandNumber)
                        End If
                        .AppendFormat("", cmd.CommandId, rcs, cmd.Parameters)
                    Next
                Catch ex As Exception
                End Try
                .AppendLine("")
            Else
                .AppendLine(PageStub("There are no current running plugins", 4))
            End If
            createContentFoot(sb)
        End With


    End Sub

    ''' <summary>
    ''' Chooses one of four pages from substrings of the request URL, checked in a fixed order:
    ''' metricmodels, then classInstance or classComputerInstance, then metricpolicy, else the
    ''' overview; each special branch returns after its footer, so a URL containing several keywords
    ''' gets the first one matched.
    ''' </summary>
    Private Sub createContentMetrics(ByVal ctx As HttpListenerRequest, ByVal sb As StringBuilder)
        sb.Remove(0, sb.Length)

        ' String.Contains is case-sensitive here, so only the exact spelling selects this branch.
        If ctx.Url.ToString.Contains("metricmodels") Then
            createContentHead(sb, False)
            navigationhome = "Metric Models"
            sb.AppendLine(PageStub(navigationpath, 1))
            sb.AppendLine(PageStub(navigationhome, 2))

            ' The Exit For at the end of the Try means only the first match that renders without
            ' an exception is used; if there is no match at all, the page has just head,
            ' breadcrumb and footer.
            For Each m As Match In Regex.Matches(ctx.Url.ToString, "")
                Try
                    ' A malformed GUID throws before Exit For is reached, so the Catch writes the
                    ' message and the loop moves on to the next match.
                    Dim templateGuid As New Guid(m.Groups(1).ToString)
                    Dim computerText As String = m.Groups(2).ToString
                    ' The store is looked up by template GUID alone; the second group is used only
                    ' in the not-found message.
                    Dim store As IMetricDataStore = MetricsHost.Engine.GetComputerDataStore(templateGuid)
                    If store Is Nothing Then
                        sb.AppendFormat("", templateGuid, computerText)
                    Else
                        sb.AppendLine(PageStub("", 3))
                        Dim models As List(Of IMetricObjectModelValue) = store.GetAllObjectModels()
                        If models IsNot Nothing AndAlso models.Count > 0 Then
                            sb.AppendLine("")
                            sb.AppendFormat("")
                            Try
                                For Each model As IMetricObjectModelValue In models
                                    ' A Nothing value is written as an empty string instead of
                                    ' throwing, so one empty model does not cut the table short.
                                    sb.AppendFormat("", model.ObjectModelKey, model.ValueType, If(model.Value IsNot Nothing, model.Value.ToString, ""))
                                Next
                            Catch ex As Exception
                            End Try
                            sb.AppendLine("")
                        Else
                            sb.AppendLine(PageStub("", 4))
                        End If
                    End If
                    Exit For
                Catch ex As Exception
                    sb.AppendFormat("", ex.Message)
                End Try
            Next

            createContentFoot(sb)
            Return
        End If

        ' "classComputerInstance" does not contain "classInstance", so the inner checks below send
        ' "classInstance" URLs to the computer lookups and all others reaching this branch to the
        ' network-device lookups.
        If ctx.Url.ToString.Contains("classInstance") OrElse
            ctx.Url.ToString.Contains("classComputerInstance") Then
            createContentHead(sb, False)
            navigationhome = ""
            sb.AppendLine(PageStub(navigationpath, 1))
            sb.AppendLine(PageStub(navigationhome, 2))

            For Each m As Match In Regex.Matches(ctx.Url.ToString, "")
                Try
                    ' CInt throws on non-numeric text; the outer Catch writes the message and the
                    ' next match is tried.
                    Dim metricId As Integer = CInt(m.Groups(1).ToString)
                    Dim effective As EffectiveMetricPolicy
                    If ctx.Url.ToString.Contains("classInstance") Then
                        effective = MetricsHost.Engine.GetComputerEffectiveMetric(metricId)
                    Else
                        effective = MetricsHost.Engine.GetNetworkDeviceEffectiveMetric(metricId)
                    End If
                    If effective Is Nothing Then
                        sb.AppendFormat("", metricId)
                    Else
                        sb.AppendLine("")
                        sb.AppendFormat("")
                        Try
                            ' If the tracker comes back Nothing, reading LastCollection throws
                            ' inside this inner Try, which skips only the remaining detail rows;
                            ' the table close and the data-store section still follow.
                            Dim tracker As MetricsEngine.MetricTimeTracking
                            If ctx.Url.ToString.Contains("classInstance") Then
                                tracker = MetricsHost.Engine.GetComputerTimeTracker(effective.EffectiveMetricId)
                            Else
                                tracker = MetricsHost.Engine.GetNetworkDeviceTimeTracker(effective.EffectiveMetricId)
                            End If
                            sb.AppendFormat("", effective.TemplateGuid)
                            sb.AppendFormat("", effective.TargetKey)
                            sb.AppendFormat("", tracker.LastCollection.ToLocalTime.ToString)
                        Catch ex As Exception
                        End Try
                        sb.AppendLine("")
                        ' The effective policy's TemplateGuid is the key used to find the
                        ' object-model store listed below.
                        Dim store As IMetricDataStore = MetricsHost.Engine.GetComputerDataStore(effective.TemplateGuid)
                        If store IsNot Nothing Then
                            sb.AppendLine(PageStub("", 3))
                            Dim models As List(Of IMetricObjectModelValue) = store.GetAllObjectModels()
                            If models IsNot Nothing AndAlso models.Count > 0 Then
                                sb.AppendLine("")
                                sb.AppendFormat("")
                                Try
                                    For Each model As IMetricObjectModelValue In models
                                        sb.AppendFormat("", model.ObjectModelKey, model.ValueType, If(model.Value IsNot Nothing, model.Value.ToString, ""))
                                    Next
                                Catch ex As Exception
                                End Try
                                sb.AppendLine("")
                            Else
                                sb.AppendLine(PageStub("", 4))
                            End If
                        End If
                    End If
                    Exit For
                Catch ex As Exception
                    sb.AppendFormat("", ex.Message)
                End Try
            Next

            createContentFoot(sb)
            Return
        End If

        ' Parses a template GUID and an integer device id from the URL; both are needed because
        ' network stores are keyed per device and template.
        If ctx.Url.ToString.Contains("metricpolicy") Then
            createContentHead(sb, False)
            navigationhome = ""
            sb.AppendLine(PageStub(navigationpath, 1))
            sb.AppendLine(PageStub(navigationhome, 2))

            For Each m As Match In Regex.Matches(ctx.Url.ToString, "")
                Try
                    Dim templateGuid As New Guid(m.Groups(1).ToString)
                    ' A non-numeric device id throws InvalidCastException, handled by the Catch
                    ' below like a bad GUID.
                    Dim deviceId As Integer = CInt(m.Groups(2).ToString)
                    Dim store As IMetricDataStore = MetricsHost.Engine.GetNetworkDataStore(deviceId, templateGuid)
                    If store Is Nothing Then
                        sb.AppendFormat("", templateGuid, deviceId)
                    Else
                        sb.AppendLine(PageStub("", 3))
                        Dim models As List(Of IMetricObjectModelValue) = store.GetAllObjectModels()
                        If models IsNot Nothing AndAlso models.Count > 0 Then
                            sb.AppendLine("")
                            sb.AppendFormat("")
                            Try
                                For Each model As IMetricObjectModelValue In models
                                    sb.AppendFormat("", model.ObjectModelKey, model.ValueType, If(model.Value IsNot Nothing, model.Value.ToString, ""))
                                Next
                            Catch ex As Exception
                            End Try
                            sb.AppendLine("")
                        Else
                            sb.AppendLine(PageStub("", 4))
                        End If
                    End If
                    Exit For
                Catch ex As Exception
                    sb.AppendFormat("", ex.Message)
                End Try
            Next

            createContentFoot(sb)
            Return
        End If

        ' Overview page, reached only when no keyword branch above matched.
        createContentHead(sb, False)
        navigationhome = "Metrics"
        sb.AppendLine(PageStub(navigationpath, 1))
        sb.AppendLine(PageStub(navigationhome, 2))

        ' Only this branch checks for a missing engine; in the keyword branches a Nothing engine
        ' throws inside the per-match Try and is written as an error message.
        If MetricsHost.Engine Is Nothing Then
            sb.AppendFormat("")
            createContentFoot(sb)
            Return
        End If

        ' Reused for every table below and reassigned per row, so a Nothing result from
        ' GetMetricTemplate shows as an empty template name rather than a stale one.
        Dim template As IMetricTemplate

        sb.AppendLine(PageStub("", 3))
        Dim policies As List(Of MetricPolicy) = MetricsHost.Engine.GetComputerMetricPolicyListClone()
        If policies IsNot Nothing AndAlso policies.Count > 0 Then
            sb.AppendLine("")
            sb.AppendFormat("")
            Try
                For Each policy As MetricPolicy In policies
                    template = MetricsHost.Engine.GetMetricTemplate(policy.TemplateGuid)
                    sb.AppendFormat("", policy.MetricPolicyId, policy.PolicyName, If(template IsNot Nothing, template.TemplateFullName, ""), policy.SampleIntervalInSeconds)
                Next
            Catch ex As Exception
            End Try
            sb.AppendLine("")
        Else
            sb.AppendLine(PageStub("", 4))
        End If

        ' Network-device policies are listed only when this global setting converts to 1; this
        ' CInt is outside any Try, so a non-numeric setting throws out of the method.
        If CInt(GlobalSettings(CType(35, GSettings))) = 1 Then
            sb.AppendLine(PageStub("", 3))
            policies = MetricsHost.Engine.GetNetworkDeviceMetricPolicyListClone()
            If policies IsNot Nothing AndAlso policies.Count > 0 Then
                sb.AppendLine("")
                sb.AppendFormat("")
                Try
                    For Each policy As MetricPolicy In policies
                        template = MetricsHost.Engine.GetMetricTemplate(policy.TemplateGuid)
                        sb.AppendFormat("", policy.MetricPolicyId, policy.PolicyName, If(template IsNot Nothing, template.TemplateFullName, ""), policy.SampleIntervalInSeconds)
                    Next
                Catch ex As Exception
                End Try
                sb.AppendLine("")
            Else
                sb.AppendLine(PageStub("", 4))
            End If
        End If

        ' The computer effective-metric table is always headed, even when filtering below emits no
        ' rows.
        sb.AppendLine(PageStub("", 3))
        Dim effectiveMetrics As List(Of EffectiveMetricPolicy) = MetricsHost.Engine.GetComputerEffectiveMetricClone()
        If effectiveMetrics IsNot Nothing AndAlso effectiveMetrics.Count > 0 Then
            sb.AppendLine("")
            sb.AppendFormat("")
            Try
                For Each effective As EffectiveMetricPolicy In effectiveMetrics
                    ' Only entries with TargetType 1 become rows; any others are skipped, so a
                    ' non-empty list can still give a table with no rows.
                    If effective.TargetType = 1 Then
                        template = MetricsHost.Engine.GetMetricTemplate(effective.TemplateGuid)
                        ' The link text is the effective metric id, so each row leads to the
                        ' classInstance view handled above.
                        sb.AppendFormat("", CreateLink(effective.EffectiveMetricId.ToString, String.Format("", effective.EffectiveMetricId)), If(template IsNot Nothing, template.TemplateFullName, ""), effective.TargetKey, effective.IsSynchronized)
                    End If
                Next
            Catch ex As Exception
            End Try
            sb.AppendLine("")
        Else
            sb.AppendLine(PageStub("", 4))
        End If

        sb.AppendLine(PageStub("", 3))
        ' Each key is a template GUID, used both to find the template name and to build the row's
        ' link.
        Dim dataStoreKeys As List(Of Guid) = MetricsHost.Engine.GetComputerDataStoreKeys()
        If dataStoreKeys IsNot Nothing AndAlso dataStoreKeys.Count > 0 Then
            sb.AppendLine("")
            sb.AppendFormat("")
            Try
                For Each dataStoreKey As Guid In dataStoreKeys
                    template = MetricsHost.Engine.GetMetricTemplate(dataStoreKey)
                    sb.AppendFormat("", If(template IsNot Nothing, template.TemplateFullName, ""), dataStoreKey, CreateLink("", String.Format("", dataStoreKey, "")))
                Next
            Catch ex As Exception
            End Try
            sb.AppendLine("")
        Else
            sb.AppendLine(PageStub("", 4))
        End If

        ' Unlike the earlier sections, the heading stub here is written only when the list has
        ' entries, while the empty case writes the level-4 stub without a heading.
        effectiveMetrics = MetricsHost.Engine.GetNetworkDeviceEffectiveMetricClone()
        If effectiveMetrics IsNot Nothing AndAlso effectiveMetrics.Count > 0 Then
            sb.AppendLine(PageStub("", 3))
            sb.AppendLine("")
            sb.AppendFormat("")
            Try
                For Each effective As EffectiveMetricPolicy In effectiveMetrics
                    ' Rows are limited to TargetType 5 entries, and TargetId is shown alongside
                    ' the template and target key.
                    If effective.TargetType = 5 Then
                        template = MetricsHost.Engine.GetMetricTemplate(effective.TemplateGuid)
                        sb.AppendFormat("", CreateLink(effective.EffectiveMetricId.ToString, String.Format("", effective.EffectiveMetricId)), effective.TargetId, If(template IsNot Nothing, template.TemplateFullName, ""), effective.TargetKey, effective.IsSynchronized)
                    End If
                Next
            Catch ex As Exception
            End Try
            sb.AppendLine("")
        Else
            sb.AppendLine(PageStub("", 4))
        End If

        ' Each pair holds an integer Key and a template GUID Value; the template name is found by
        ' Value, and both go into the link in Value-then-Key order.
        Dim networkDataStoreKeys As List(Of KeyValuePair(Of Integer, Guid)) = MetricsHost.Engine.GetNetworkDeviceDataStoreKeys()
        If networkDataStoreKeys IsNot Nothing AndAlso networkDataStoreKeys.Count > 0 Then
            sb.AppendLine(PageStub("", 3))
            sb.AppendLine("")
            sb.AppendFormat("")
            Try
                For Each dataStoreEntry As KeyValuePair(Of Integer, Guid) In networkDataStoreKeys
                    template = MetricsHost.Engine.GetMetricTemplate(dataStoreEntry.Value)
                    sb.AppendFormat("", If(template IsNot Nothing, template.TemplateFullName, ""), dataStoreEntry.Key, CreateLink("", String.Format("", dataStoreEntry.Value, dataStoreEntry.Key)))
                Next
            Catch ex As Exception
            End Try
            sb.AppendLine("")
        Else
            sb.AppendLine(PageStub("", 4))
        End If

        createContentFoot(sb)

    End Sub

    ''' <summary>
    ''' Renders TunnelManager.tunneldata, enumerated as DictionaryEntry items, as one key/value
    ''' table per entry, with a single stub when there are none.
    ''' </summary>
    Private Sub createContentTunnels(ByVal sb As StringBuilder)


        sb.Remove(0, sb.Length)
        navigationhome = "Tunnels"
        With sb
            createContentHead(sb, False)

            .AppendLine(PageStub(navigationpath, 1))
            .AppendLine(PageStub(navigationhome, 2))


            ' A Nothing or empty collection skips both passes and writes only the "no tunnels"
            ' stub.
            If TunnelManager.tunneldata IsNot Nothing AndAlso TunnelManager.tunneldata.Count > 0 Then

                Try
                    ' The first pass reads each value as a TunnelSession; a failed cast or read
                    ' ends this pass only, since the second pass has its own Try.
                    For Each ba As DictionaryEntry In TunnelManager.tunneldata

                        Dim session As TunnelManager.TunnelSession = CType(ba.Value, TunnelManager.TunnelSession)

                        .AppendLine(PageStub(String.Format("", ba.Key), 3))

                        .AppendLine("")
                        .AppendLine(TableStubFormatted("Mediator Server", session.Mediator, True, False))
                        .AppendLine(TableStubFormatted("Mediator Port", CStr(session.MediatorPort), True, False))
                        .AppendLine(TableStubFormatted("Peer IP Address", session.PeerAddress, True, False))
                        .AppendLine(TableStubFormatted("Relay Port", CStr(session.RelayPort), True, False))
                        .AppendLine(TableStubFormatted("", session.LocalAddress, True, False))
                        .AppendLine(TableStubFormatted("", CStr(session.LocalPort), True, False))
                        ' The same Traffic value is passed to FormatTraffic three times with
                        ' different second arguments, giving three separate rows.
                        .AppendLine(TableStubFormatted("", FormatTraffic(session.Traffic, 2), True, False))
                        .AppendLine(TableStubFormatted("", FormatTraffic(session.Traffic, 8), True, False))
                        .AppendLine(TableStubFormatted("", FormatTraffic(session.Traffic, 4), True, False))
                        .AppendLine(TableStubFormatted("", CStr(session.GetUptime()), True, False))
                        .AppendLine("")

                    Next
                Catch ex As Exception
                End Try

                Try
                    ' The second pass walks the same entries again and reads each value as a
                    ' clsTunnel, writing a heading that names the entry key as the target id.
                    For Each ba As DictionaryEntry In TunnelManager.tunneldata

                        Dim tun As clsTunnel = CType(ba.Value, clsTunnel)

                        .AppendLine(PageStub($"Tunnels to Target ID: {ba.Key}", 3))

                        .AppendLine("")
                        'Mediator srvr | port # | 
                        .AppendLine(TableStubFormatted("Mediator Server", tun.Mediator, True, False))
                        .AppendLine(TableStubFormatted("Mediator Port", CStr(tun.MediatorPort), True, False))

                        'Relay Srvr | port# | 
                        .AppendLine(TableStubFormatted("Relay Server", tun.Relay, True, False))
                        .AppendLine(TableStubFormatted("Relay Port", CStr(tun.RelayPort), True, False))

                        'PeerIP | peer port# |
                        .AppendLine(TableStubFormatted("Peer IP Address", tun.PeerAddress, True, False))
                        .AppendLine(TableStubFormatted("Peer Port #", CStr(tun.PeerPort), True, False))


                        'UDP 
                        .AppendLine(TableStubFormatted("UDP Port", CStr(tun.UDPPort), True, False))

                        'TCP 
                        .AppendLine(TableStubFormatted("TCP Port", CStr(tun.TCPPort), True, False))

                        'version
                        .AppendLine(TableStubFormatted("Command Version", tun.Version, True, False))

                        .AppendLine(TableStubFormatted("Bandwidth", tun.Bandwidth.ToString, True, False))

                        .AppendLine(TableStubFormatted("Number of pings", CStr(tun.NumberOfPings), True, False))
                        .AppendLine(TableStubFormatted("Last Ping Time", CStr(tun.PingTimeLast), True, False))

                        .AppendLine(TableStubFormatted("Average ping time", CStr(tun.PingTimeAvg), True, False))
                        .AppendLine(TableStubFormatted("Time controls were started", tun.TimeStarted.ToString, True, False))
                        ' Uptime is treated as seconds; TimeSpan normalises overflow into larger
                        ' units, e.g. 90000 seconds becomes 1 day 1 hour, shown with seconds by
                        ' FormatTime.
                        Dim span As TimeSpan = New TimeSpan(0, 0, tun.Uptime)

                        .AppendLine(TableStubFormatted("Uptime", FormatTime(span, FormatTimeFlags.IncludeSeconds), True, False))

                        ' Relay takes precedence over TCP, and "UDP" is shown only when both flags
                        ' are false.
                        If tun.peerRelay Then
                            .AppendLine(TableStubFormatted("Type", "Relay", True, False))

                        Else
                            If tun.PeerTCP Then
                                .AppendLine(TableStubFormatted("Type", "TCP", True, False))
                            Else
                                .AppendLine(TableStubFormatted("Type", "UDP", True, False))
                            End If
                        End If


                        .AppendLine("")


                    Next
                Catch ex As Exception
                End Try

            Else
                .AppendLine(PageStub("There are no tunnels at this time.", 3))

            End If

            ' The footer is written in every case, whether or not any tunnels were listed or
            ' either pass failed.
            createContentFoot(sb)
        End With


    End Sub

End Class
End Namespace
