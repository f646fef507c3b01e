' Carries out control commands on a named printer and builds and sends the printer inventory.
' PrinterControl dispatches on the command and reports the outcome as text, using a console tray
' object, an external process or the spooler API. SendPrinters first lets section 10 gather
' plugins send their own data, then lets an inventory plugin replace the built-in scan. Only when
' no plugin does so does it read WMI and the user consoles, compress the records, pass them
' through override plugins and send them as an inventory command.
Imports System.Collections.Specialized
Imports EvvaLin.Extensions.CollectionsExtensions
Imports QUALAVEX.Extensions
Imports System.IO
Imports System.Management
Imports EvvaLin.Interfaces
Imports Interfaces = EvvaLin.Interfaces

Namespace QUALAVEX
Module Printers
    ''' <summary>
    ''' Returns text starting with "OK" or a description on success, and "ERR" when a step leaves
    ''' the Select through Exit Select. ErrorLevel is written only on success, where it becomes 0;
    ''' otherwise it keeps the caller's value.
    ''' </summary>
    Friend Function PrinterControl(ByVal Command As Printer_Control_Commands, ByVal PrinterName As String, Optional ByRef ErrorLevel As Integer = 0) As String
        Try
            If Not ModCompatiblity.CompatOS(modEnums.Compatiblity.WinNT) Then Return "ERR"
            Select Case Command
                Case Printer_Control_Commands.PRINTER_SET_DEFAULT
                    ' Setting the default printer is handed to the root console's tray object; an
                    ' exception on this path is logged and the method falls through to "ERR".
                    If Not ModCompatiblity.CompatOS(modEnums.Compatiblity.Win2000) Then Exit Select
                    Try
                        Dim userSid = ""
                        Dim TRayObject = Main.FindRootConsole(userSid, True).TrayObject
                        Dim retVar As String = TRayObject.MessageFromService(-103, PrinterName)
                        ErrorLevel = 0
                        Return "OK Set Default Printer to " & PrinterName
                    Catch ex As Exception
                        LogError.LogEvent("PrnControl " & ex.Message, False, False)
                    End Try
                Case Printer_Control_Commands.PRINTER_CONTROL_PURGE
                    ' The name goes inside a double-quoted WQL string, so a name containing a
                    ' quote is refused.
                    If InStr(PrinterName, """") > 0 Then Exit Select
                    ' Backslashes are doubled because WQL string literals treat the backslash as
                    ' an escape, so \\srv\prn becomes \\\\srv\\prn in the where clause.
                    Processes.RunProcess("cmd.exe", "/c wmic printer where name=""" & PrinterName.Replace("\", "\\") & """ call CancelAllJobs", 0, "", True, "", "", "", False)
                    ErrorLevel = 0
                    Return "Print Jobs Canceled for Printer: " & PrinterName

                Case Printer_Control_Commands.PRINTER_CONTROL_PAUSE, Printer_Control_Commands.PRINTER_CONTROL_RESUME

                    Dim hPrinter As Integer
                    Dim pd As PRINTER_DEFAULTS = Nothing
                    pd.DesiredAccess = 983052
                    If Not CBool(LibWrap.OpenPrinter(PrinterName, hPrinter, pd)) Then Exit Select
                    ' At level 0 with no buffer, SetPrinter acts only on the command argument. The
                    ' enum value itself is that argument, so the pause and resume values must
                    ' equal the spooler's command codes.
                    Dim setOk As Boolean = CBool(LibWrap.SetPrinter(hPrinter, 0, 0, Command))
                    ' The handle is closed before the result is checked, so it is released on
                    ' either outcome.
                    LibWrap.ClosePrinter(hPrinter)
                    pd = Nothing
                    If Not setOk Then Exit Select
                    ErrorLevel = 0
                    Return "OK Printer Control command sent to " & PrinterName
                Case Printer_Control_Commands.PRINTER_CONTROL_TESTPAGE
                    ' As with purge, quotes are refused because the name is wrapped in quotes on
                    ' the rundll32 command line.
                    If InStr(PrinterName, """") > 0 Then Exit Select
                    If ModCompatiblity.CompatOS(modEnums.Compatiblity.WinNT) Then
                        Processes.RunProcess("rundll32.exe", "printui.dll,PrintUIEntry /k /n """ & PrinterName & """", 0, "", True, "", "", "", False)
                    End If
                    ErrorLevel = 0
                    Return "OK Test Page send to " & PrinterName
            End Select
        Catch ex As Exception
            LogError.LogEvent("PrnControl " & ex.Message, False, False)
            Return "ERR - Print Control Error: " & ex.Message
        End Try
        Return "ERR"
    End Function

    ''' <param name="transmitData">Whether or not the gathered data should be transmitted to the server</param>
    ''' <returns>System.Boolean.</returns>
    Friend Function SendPrinters(Optional ByVal transmitData As Boolean = True, Optional ByRef returnData As System.Collections.Specialized.NameValueCollection = Nothing) As Boolean
        ' Each gather plugin for section 10 gets SCMD 255 and its configuration number, then fills
        ' the collection itself before it is sent. This pass never ends the method, and an
        ' exception silently stops the loop.
        Try
            If Main.ObjPlugin IsNot Nothing Then
                For Each objGather As EvvaLin.Interfaces.IGather In Main.ObjPlugin.GatherPlugin.Values
                    If objGather.InventorySection = 10 Then
                        Dim Params As New System.Collections.Specialized.NameValueCollection
                        Params.Add("SCMD", "255")
                        Params.Add("PluginNumber", objGather.ConfigurationNumber.ToString)
                        Params = objGather.GatherData(Params)
                        If Params IsNot Nothing Then
                            Dim res As String = ""
                            res = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, Params, "")
                            ' Only the part of the reply before the "|||" marker goes back to the
                            ' plugin; the whole reply is still processed as incoming commands.
                            If res.Contains("|||") Then
                                Dim dataStrings = Split(res, "|||")
                                objGather.ProcessReturn(dataStrings(0))
                            End If
                            AgentCommands.ProcessIncomingCommands(res, Nothing)
                        End If
                    End If
                Next
            End If
        Catch
        End Try
        ' The first inventory plugin that returns a printer collection replaces the built-in scan.
        ' Its data is sent with SCMD 7 and the result is returned at once, without the finish log
        ' or returnData.
        Try
            If Main.ObjPlugin IsNot Nothing Then
                For Each objInv As EvvaLin.Interfaces.IInventory In Main.ObjPlugin.InventoryPlugin
                    Dim Params As NameValueCollection = objInv.PrinterInventroy
                    If Params IsNot Nothing Then
                        Params.Add("SCMD", "7")
                        Dim res = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, Params, "")
                        Return AgentCommands.ProcessIncomingCommands(res, Nothing)
                    End If
                Next
            End If
        Catch
        End Try
        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, "Scanning Printers")
        Dim Params2 As New System.Collections.Specialized.NameValueCollection
        Dim Data As New System.Text.StringBuilder(5000)
        Dim x As Integer = 1
        Dim result As Boolean

        Try
            ' A NoPrinters file in the base path or the lt_noprinters key turns scanning off, and
            ' the method returns True without sending anything.
            If _
                File.Exists(SystemCmds.ExpandEnvironment(Settings.BasePath & "\NoPrinters")) OrElse
                Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_noprinters") Then Return True
            If ModCompatiblity.CompatOS(modEnums.Compatiblity.WinNT) Then
                Using servers As New ManagementClass("Win32_Printer")
                    ' Get the WMI entries for win32_printer, and if you don't have a printer, it'll fall through.
                    Using instances = servers.GetInstances
                        ' Each printer becomes a record opening with ",(((" and holding seven
                        ' fields: caption, capability mask, port, resolution, share, paper names
                        ' and "local". The last field uses ")," as its CheckString argument. Each
                        ' field has its own Try, so a missing property puts a placeholder in its
                        ' slot instead of dropping the record.
                        For Each Obj As ManagementObject In instances
                            If Obj("Caption").ToString() <> "" And Obj("Caption") IsNot Nothing Then
                                Data.Append(",(((")
                                Try
                                    Data.Append(
                                        AgentCommunications.CheckString(Obj("Caption").ToString.Replace(",", " "), ","))
                                Catch : Data.Append(AgentCommunications.CheckString("err", ",")) : End Try
                                Try
                                    Dim numb As Integer = 0
                                    ' Each capability number becomes a bit, so capabilities 2 and
                                    ' 3 give 4 + 8 = 12.
                                    For Each Cbvar As UInt16 In CType(Obj("Capabilities"), System.Array)
                                        numb += CInt(2 ^ Int32.Parse(Cbvar.ToString))
                                    Next
                                    Data.Append(AgentCommunications.CheckString(numb.ToString, ","))
                                Catch : Data.Append(AgentCommunications.CheckString("0", ",")) : End Try
                                Try
                                    Data.Append(
                                        AgentCommunications.CheckString(Obj("PortName").ToString, ","))
                                Catch : Data.Append(AgentCommunications.CheckString("0", ",")) : End Try
                                ' Each resolution is cut to at most four characters, so 600 and
                                ' 1200 give "600x1200".
                                Try
                                    Data.Append(
                                        AgentCommunications.CheckString(
                                            Obj("HorizontalResolution").ToString.Substring(0,
                                                Math.Min(
                                                    Obj("HorizontalResolution").ToString.Length, 4)) & "x" &
                                            Obj("VerticalResolution").ToString.Substring(0,
                                                Math.Min(
                                                    Obj("VerticalResolution").ToString.Length, 4)), ","))
                                Catch : Data.Append(AgentCommunications.CheckString("Standard", ",")) : End Try
                                Try
                                    Data.Append(AgentCommunications.CheckString(Obj("ShareName").ToString, ","))
                                Catch : Data.Append(AgentCommunications.CheckString(" ", ",")) : End Try
                                ' A comma follows every paper name, so Letter and A4 give
                                ' "Letter,A4,".
                                Try
                                    Dim pPN As String = ""
                                    For x2 As Integer = 0 To CType(Obj("PrinterPaperNames"), String()).Length - 1
                                        pPN &= CType(Obj("PrinterPaperNames"), String())(x2) & ","
                                    Next
                                    Data.Append(AgentCommunications.CheckString(pPN, ","))

                                Catch
                                    Data.Append(AgentCommunications.CheckString("0", ","))
                                End Try
                                Try
                                    Data.Append(AgentCommunications.CheckString("local", "),"))
                                Catch : Data.Append(AgentCommunications.CheckString("local", "),")) : End Try
                                x += 1
                            End If

                            Obj.Dispose()
                        Next
                    End Using
                End Using
                ' When remoting is on, each user console's tray object lists its printers as
                ' entries split by "||", with fields split by "|". Entries whose first six fields
                ' are not all non-blank are skipped. An exception ends this pass but keeps the WMI
                ' records already collected.
                Try
                    If Main.RemotingEnabled Then
                        Dim ThisHash As System.Collections.Hashtable =
                                CType(Settings.GlobalSettings(GSettings.UserConsoles), System.Collections.Hashtable)

                        For Each tmpObj In ThisHash.Values
                            Dim Printers = Split(CType(tmpObj, clsConsoles).TrayObject.GetUserPrinters, "||")
                            For Each tmp1 In Printers
                                Dim Pieces = tmp1.Split("|"c)
                                If Not Pieces(0).Trim.Length > 0 Or Not Pieces(1).Trim.Length > 0 Or
                                       Not Pieces(2).Trim.Length > 0 Or Not Pieces(3).Trim.Length > 0 Or
                                       Not Pieces(4).Trim.Length > 0 Or Not Pieces(5).Trim.Length > 0 Then _
                                    Continue For
                                Data.Append(",(((")
                                Data.Append(AgentCommunications.CheckString(Pieces(0).Trim, ","))
                                Data.Append(AgentCommunications.CheckString(Pieces(1).Trim, ","))
                                Data.Append(AgentCommunications.CheckString(Pieces(2).Trim, ","))
                                Data.Append(AgentCommunications.CheckString(Pieces(3).Trim, ","))
                                ' A blank fills the share slot, so console records keep the same
                                ' seven-field layout as WMI records.
                                Data.Append(AgentCommunications.CheckString(" ", ","))
                                '' Add Paper Names here
                                Data.Append(AgentCommunications.CheckString(Pieces(4).Trim, ","))
                                Data.Append(AgentCommunications.CheckString(Pieces(5).Trim, "),"))
                                x += 1
                            Next
                        Next

                        ThisHash = Nothing
                    End If
                Catch
                End Try
                ' Records are sent compressed under cprtdata, and cprt marks that they are
                ' present; with nothing collected, neither key is added.
                If Data.Length > 0 Then
                    Params2.Add("cprt", "1")
                    Params2.Add("cprtdata", modCompression.Compress(Data.ToString))
                End If
            End If
            Params2.Add("SCMD", "7")
            Try
                If Main.ObjPlugin IsNot Nothing Then
                    ' Override plugins run in order, each receiving the collection the previous
                    ' one returned.
                    For Each objOver As EvvaLin.Interfaces.IInvOverride In Main.ObjPlugin.InvOveridePlugin
                        Params2 = objOver.PrinterOverRide(Params2)
                    Next
                End If
            Catch
            End Try
            ' SCMD is always present, so a count above one means printer data or an override added
            ' something. With only SCMD, or with transmitData false, nothing is sent and the
            ' result is True.
            If Params2.Count > 1 AndAlso transmitData Then
                Dim x2 = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, Params2, "")
                result = AgentCommands.ProcessIncomingCommands(x2, Nothing)
            Else
                result = True
            End If
            ' The final collection is returned even when it was not transmitted, so callers can
            ' gather without sending.
            returnData = Params2
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Printer " & ex.Source & " - " & ex.Message & " ")
            result = False
        End Try
        LogError.LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, "Finshed Scanning Printers")
        Params2 = Nothing
        Return result
    End Function
End Module
End Namespace
