' Carries out one printer control command for a named printer and returns a status text made of a
' string-table prefix plus the printer name or an error message. Nothing runs unless the UEC_0017
' compatibility check passes. The command then picks one route: a tray service message, a WMI
' query with delete, native open/set/close printer calls, or an external process for a test page.
' Every success path sets resultCode to 0 and returns early, and any path that falls through
' reaches the generic return at the end.
Imports System.Management
Imports MeldeLix.Constants
Imports MiriTix.Utilities

Friend Module PrinterControl

    Friend Function SendPrinterCommand(ByVal command As MiriTix.Utilities.Printer_Control_Commands, ByVal printerName As String, Optional ByRef resultCode As Integer = 0) As String
        Try
            ' If this check fails, no case runs and the generic text at the end is returned.
            If CompatibilityChecker.IsCompat(MeldeLix.Constants.modEnums.Compatiblity.UEC_0017) Then
                Select Case command
                    Case MiriTix.Utilities.Printer_Control_Commands.DefaultPrinter
                        ' Default printer also needs UEC_0018; without it this case falls through
                        ' to the generic return.
                        If CompatibilityChecker.IsCompat(MeldeLix.Constants.modEnums.Compatiblity.UEC_0018) Then
                            Try
                                Dim trayName As String = ""
                                Dim tray As EvvaLin.Interfaces.IRemoteTray = CType(Diagnostics2.dxw(trayName, True).cqd, EvvaLin.Interfaces.IRemoteTray)
                                ' Success is reported as soon as this call returns without
                                ' throwing; an exception is logged by the inner handler and
                                ' execution falls to the generic return.
                                Dim reply As String = CStr(tray.MessageFromService(-103, printerName))
                                resultCode = 0
                                Return StringTable.fmf(157318) & printerName
                            Catch ex As Exception
                                AgentMaintenance.WriteLog(StringTable.fmf(157572) & ex.Message, False, False)
                            End Try
                        End If
                    Case MiriTix.Utilities.Printer_Control_Commands.Delete
                        Try
                            Dim query As New System.Management.ObjectQuery(StringTable.fmf(157357))
                            Using searcher As New ManagementObjectSearcher(query)
                                Using printers As ManagementObjectCollection = searcher.Get()
                                    Dim printerValue As String
                                    For Each printer As ManagementObject In printers
                                        printerValue = printer.Properties(StringTable.fmf(54907)).Value.ToString()
                                        ' The property value is cut at its first comma and the
                                        ' first part is compared whole, so "A,B" matches "A";
                                        ' every matching printer is deleted, and success is
                                        ' returned even when none matched.
                                        If printerName = printerValue.Split(","c)(0).ToString() Then
                                            printer.Delete()
                                        End If
                                    Next
                                End Using
                            End Using
                            resultCode = 0
                            Return StringTable.fmf(157517) & printerName
                        Catch ex As Exception
                            AgentMaintenance.WriteLog(StringTable.fmf(157539) & ex.Message, True, False)
                            ' Delete errors return their own text here instead of reaching the
                            ' outer handler.
                            Return StringTable.fmf(157454) & ex.Message
                        End Try
                    Case MiriTix.Utilities.Printer_Control_Commands.Pause, MiriTix.Utilities.Printer_Control_Commands.Resume
                        Dim printerDefaults As MiriTix.Utilities.PRINTER_DEFAULTS
                        Dim printerHandle As Integer
                        printerDefaults.DesiredAccess = 983052
                        MiriTix.Utilities.LibWrap.OpenPrinter(printerName, printerHandle, printerDefaults)
                        ' The handle comes back through the ByRef argument; zero means the open
                        ' failed, so the case falls to the generic return.
                        If printerHandle = 0 Then
                            Exit Select
                        End If
                        ' The command value itself is passed as the SetPrinter command, which lets
                        ' Pause and Resume share this path.
                        Dim setResult As Integer = MiriTix.Utilities.LibWrap.SetPrinter(printerHandle, 0, 0, command)
                        ' Closing before the result check releases the handle on both success and
                        ' failure.
                        MiriTix.Utilities.LibWrap.ClosePrinter(printerHandle)
                        printerDefaults = Nothing
                        If setResult = 0 Then
                            Exit Select
                        End If
                        resultCode = 0
                        Return StringTable.fmf(157484) & printerName
                    Case MiriTix.Utilities.Printer_Control_Commands.TestPage
                        If CompatibilityChecker.IsCompat(MeldeLix.Constants.modEnums.Compatiblity.UEC_0017) Then
                            ' The call's return value is not checked; only an exception, caught by
                            ' the outer handler, stops the success text below.
                            ProcessRunner2.ecm(StringTable.fmf(157632), StringTable.fmf(157693) & printerName & StringTable.fmf(38169), 0, "", True, "", "", "", False)
                        End If
                        resultCode = 0
                        Return StringTable.fmf(157586) & printerName
                End Select
            End If
        Catch ex As Exception
            ' Exceptions from the compatibility checks, the Pause/Resume calls and the test page
            ' end here, with the message appended to the returned text.
            AgentMaintenance.WriteLog(StringTable.fmf(157572) & ex.Message, False, False)
            Return StringTable.fmf(157616) & ex.Message
        End Try

        ' Reached when a compatibility check fails, the tray call throws, the printer cannot be
        ' opened or controlled, or no case matches the command.
        Return StringTable.fmf(35449)
    End Function
End Module
