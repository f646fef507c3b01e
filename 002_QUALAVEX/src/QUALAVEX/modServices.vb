' Collects the machine's Windows services and drivers and sends them as an inventory message,
' letting plugins take part at several points. Gather plugins in section 7 are queried and
' answered first. Then the first inventory plugin that supplies its own service data replaces the
' built-in gathering and ends the call. Otherwise WMI is read, falling back to ServiceController
' if WMI throws, and the records are compressed into one field. Override plugins may then rewrite
' the collection in turn, and the result is optionally sent and handed back through returnData on
' success.
Imports EvvaLin.Interfaces

Namespace QUALAVEX
Module modServices

    ''' <summary>
    ''' Returns True once the built-in path completes and False if it throws outside the inner
    ''' handlers. On the early plugin path it returns whatever ProcessIncomingCommands yields and
    ''' leaves returnData untouched.
    ''' </summary>
    Function SendServices(Optional transmitData As Boolean = True, Optional ByRef returnData As Specialized.NameValueCollection = Nothing) As Boolean
        'Send Unique Data for Protocol
        Try
            If ObjPlugin IsNot Nothing Then
                For Each tmpPlugin As IGather In ObjPlugin.GatherPlugin.Values
                    ' Each matching plugin is asked with SCMD 255 and its own configuration
                    ' number, and a Nothing reply skips sending. Any exception in this loop is
                    ' swallowed and the remaining plugins are skipped.
                    If tmpPlugin.InventorySection = 7 Then
                        Dim tmpData As New Specialized.NameValueCollection
                        tmpData.Add("SCMD", "255")
                        tmpData.Add("PluginNumber", tmpPlugin.ConfigurationNumber.ToString)
                        tmpData = tmpPlugin.GatherData(tmpData)
                        If tmpData IsNot Nothing Then
                            Dim response As String = ""
                            response = SendInfo(modEnums.AgentCommandIDs.cmdInventory, tmpData, "")
                            ' Only the text before the first "|||" goes back to the plugin, while
                            ' the whole response still goes to ProcessIncomingCommands. With no
                            ' separator, the plugin gets nothing.
                            If response.Contains("|||") Then
                                Dim retSplit() As String = Split(response, "|||")
                                tmpPlugin.ProcessReturn(retSplit(0))
                            End If
                            ProcessIncomingCommands(response, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try


        'Send Regular Data
        '0- name
        '1 - display name
        '2- status
        '3 - startmode
        '4 - path
        '5 - type
        '6 - username

        Try
            ' ObjPlugin isn't checked here. If it is Nothing, the resulting exception is swallowed
            ' and the built-in gathering runs.
            For Each tmpInvPlugin As IInventory In ObjPlugin.InventoryPlugin
                Dim tmpData As Specialized.NameValueCollection = tmpInvPlugin.ServiceInventroy
                If tmpData IsNot Nothing Then
                    tmpData.Add("SCMD", "8")
                    ' The first plugin returning data wins: its collection, tagged SCMD 8, is sent
                    ' and the function exits, so later plugins, WMI, the override plugins and
                    ' returnData are all skipped.
                    Return ProcessIncomingCommands(SendInfo(modEnums.AgentCommandIDs.cmdInventory, tmpData, ""), Nothing)
                End If
            Next
        Catch

        End Try

        Dim trData As New Collections.Specialized.NameValueCollection
        trData.Clear()
        Try
            If CompatOS(modEnums.Compatiblity.WinNT) Then
                Try
                    Dim tmpSvcBuffer As New Text.StringBuilder(5000)
                    Dim svcInt As Integer = 1
                    Using mgClass As New Management.ManagementClass("Win32_Service")
                        ' Enumeration waits up to five minutes and fetches in blocks of 10000, so
                        ' a slow WMI provider can stall the call for that long.
                        Using colServices As Management.ManagementObjectCollection = mgClass.GetInstances(New Management.EnumerationOptions(New Management.ManagementNamedValueCollection(), New TimeSpan(0, 5, 0), 10000, True, False, True, False, False, False, True))
                            For Each objItem As Management.ManagementObject In colServices
                                ' Each record is ",(((" followed by seven CheckString fields in
                                ' the order Name, DisplayName, State, StartMode, PathName,
                                ' ServiceType, StartName, then a flag and "'')," to close it. The
                                ' flag is 0 here and 1 for drivers below, which is the only thing
                                ' telling the two kinds apart.
                                tmpSvcBuffer.Append(",(((")
                                tmpSvcBuffer.Append(CheckString(objItem.Item("Name"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("DisplayName"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("State"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("StartMode"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("PathName"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("ServiceType"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("StartName"), ","))

                                tmpSvcBuffer.Append("0,''),")
                                objItem.Dispose()
                                objItem = Nothing
                                svcInt += 1
                                ' The 2 ms pause per entry adds up: 300 services and 200 drivers
                                ' cost at least one second.
                                Threading.Thread.Sleep(2)
                            Next
                        End Using
                    End Using
                    Using mgClass As New Management.ManagementClass("Win32_SystemDriver")
                        Using colServices As Management.ManagementObjectCollection = mgClass.GetInstances()
                            For Each objItem As Management.ManagementObject In colServices
                                tmpSvcBuffer.Append(",(((")
                                tmpSvcBuffer.Append(CheckString(objItem.Item("Name"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("DisplayName"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("State"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("StartMode"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("PathName"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("ServiceType"), ","))
                                tmpSvcBuffer.Append(CheckString(objItem.Item("StartName"), ","))


                                tmpSvcBuffer.Append("1,''),")
                                objItem.Dispose()
                                objItem = Nothing
                                svcInt += 1
                                Threading.Thread.Sleep(2)
                            Next
                        End Using
                    End Using
                    ' These keys are added only when both WMI queries finish. A failure discards
                    ' the partial buffer, and the catch rebuilds it from scratch.
                    trData.Add("csvc", "1")
                    trData.Add("csvcdata", Compress(tmpSvcBuffer.ToString))
                Catch ex As Exception
                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format("Exception caught in SendServices(): {0}", ex.Message))
                    LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, "Using backup method to SendServices.")
                    traceSvc.WriteTraceException(ex, "Error trying to gather service info in modServices - SendServices. Trying alternate method to gather service info.")
                    ' The fallback lists services only, with no drivers, flags every record 0, and
                    ' leaves start mode, path and account empty.
                    Dim tmpSvcBuffer As New Text.StringBuilder(5000)
                    For Each tmpSvc As ServiceProcess.ServiceController In ServiceProcess.ServiceController.GetServices
                        Dim sStatus As String = ""
                        ' Statuses outside these seven cases leave sStatus empty.
                        Select Case tmpSvc.Status
                            Case ServiceProcess.ServiceControllerStatus.ContinuePending
                                sStatus = "ContinuePending"
                            Case ServiceProcess.ServiceControllerStatus.Paused
                                sStatus = "Paused"
                            Case ServiceProcess.ServiceControllerStatus.PausePending
                                sStatus = "PausePending"
                            Case ServiceProcess.ServiceControllerStatus.Running
                                sStatus = "Running"
                            Case ServiceProcess.ServiceControllerStatus.StartPending
                                sStatus = "StartPending"
                            Case ServiceProcess.ServiceControllerStatus.Stopped
                                sStatus = "Stopped"
                            Case ServiceProcess.ServiceControllerStatus.StopPending
                                sStatus = "StopPending"
                        End Select
                        tmpSvcBuffer.Append(",(((")
                        tmpSvcBuffer.Append(CheckString(tmpSvc.ServiceName, ","))
                        tmpSvcBuffer.Append(CheckString(tmpSvc.DisplayName, ","))
                        tmpSvcBuffer.Append(CheckString(sStatus, ","))
                        tmpSvcBuffer.Append(CheckString("", ","))
                        tmpSvcBuffer.Append(CheckString("", ","))
                        ' CStr on the ServiceType enum yields its numeric value rather than a
                        ' name.
                        tmpSvcBuffer.Append(CheckString(CStr(tmpSvc.ServiceType), ","))
                        tmpSvcBuffer.Append(CheckString("", ","))
                        tmpSvcBuffer.Append("0,''),")
                        tmpSvc.Dispose()
                        tmpSvc = Nothing
                    Next
                    trData.Add("csvc", "1")
                    trData.Add("csvcdata", Compress(tmpSvcBuffer.ToString))
                End Try
            End If
            ' When CompatOS rejects WinNT, SCMD is the only key in the collection.
            trData.Add("SCMD", "8")
            Try
                If ObjPlugin IsNot Nothing Then
                    ' Each override plugin receives the previous one's output. If one throws,
                    ' later ones are skipped, but changes already returned are kept.
                    For Each xPlugin As IInvOverride In ObjPlugin.InvOveridePlugin
                        trData = xPlugin.ServiceOverRide(trData)
                    Next
                End If
            Catch
            End Try

            ' With transmitData False, the collection is only built and returned to the caller.
            If transmitData Then
                ProcessIncomingCommands(SendInfo(modEnums.AgentCommandIDs.cmdInventory, trData, ""), Nothing)
            End If

            ' returnData is set only after sending succeeds, so a send failure leaves it unchanged
            ' and the function returns False.
            returnData = trData
            SendServices = True
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Services " & ex.Source & " - " & ex.Message)
            SendServices = False
        End Try
        ' Clearing the local variable doesn't affect returnData, which still refers to the
        ' collection.
        trData = Nothing
    End Function
End Module
End Namespace
