' Keeps agent-wide settings as module fields, and loads persisted state from registry subkeys
' under RegistryHelpers.DisplayTitle into GlobalSettings entries and the clsPlugin hashtables.
' Each record loader opens its subkey with CreateSubKey, so a missing key is created empty instead
' of failing. Each loader turns subkeys or values into records and silently drops any entry that
' fails to convert. Most loaders still store what they collected when the read throws, so
' consumers find a list, possibly empty. CheckForWowRegistrySettings moves a key tree from under
' SOFTWARE\MainRegkey into DisplayTitle, and CheckFileWriteAccess sets TestMode from a write probe
' under BasePath.
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.Management
Imports MeldeLix.CommonFunctions
Imports System.ServiceProcess
Imports MeldeLix.Constants
Imports MiriTix
Imports System.Security.AccessControl

Namespace QUALAVEX

    Partial Public Module Settings
        Public Const WelcomeMessage As String = "Thank you for using Fabrikam."



        ''' <summary>
        ''' Module fields are shared process-wide state, and nothing in this module locks them, so
        ''' concurrent writers must coordinate themselves.
        ''' </summary>
        Public Updating As Boolean

        Public UpdateCount As Integer = 0

        ''' <summary>
        ''' Captured once, when the module is first initialised, not when an update happens.
        ''' </summary>
        Public LastUpdateDate As Date = Now

        Public UpdatingConfig As Boolean = False

        ''' <summary>
        ''' VB array bounds are inclusive, so this holds 73 slots, indexes 0 to 72.
        ''' </summary>
        Public SystemSettings(72) As Object

        ''' <summary>
        ''' Holds 16 slots, indexes 0 to 15.
        ''' </summary>
        Public SystemSchedule(15) As DateTime

        Public TracingOptions As New Hashtable

        ''' <summary>
        ''' Resolved from the string table at module initialisation, and passed through
        ''' SystemTasks.ExpandEvvaLinPath before use as a file path.
        ''' </summary>
        Public BasePath As String = StringTable.fmf(229633)

        Public DefaultTempPath As String = "Temp"

        Public TrayPort As Integer

        Public QualaVexName As String

        Public VNCServiceName As String

        Public FullSystemFunction As Boolean

        Public MainRegkey As String

        Public SavedMac As String

        Public SqliteDatabasePath As String
        ''' <summary>
        ''' Reports the bitness of the running process, not of the operating system: IntPtr.Size is
        ''' 8 in a 64-bit process and 4 in a 32-bit one.
        ''' </summary>
        Public ReadOnly Property Is64Bit() As Boolean
            Get
                Return IntPtr.Size = 8
            End Get
        End Property

        ''' <summary>
        ''' Copies the subkey named by LTServiceName.Substring(2) under SOFTWARE\MainRegkey to
        ''' DisplayTitle, then deletes the source. This runs only when the DisplayTitle marker value
        ''' is unset and DisplayTitle does not already exist. It needs MainRegkey and LTServiceName
        ''' set beforehand; a null name or a name under two characters throws and is logged by the
        ''' outer handler.
        ''' </summary>
        Public Sub CheckForWowRegistrySettings()
            Dim basekey As RegistryKey = Nothing
            Dim success As Boolean = False
            Try
                basekey = Registry.LocalMachine.OpenSubKey(RegistryHelpers.DisplayTitle)
                If basekey IsNot Nothing Then
                    Using basekey
                        ' The lookup's default is the same string it is compared to. A missing
                        ' value therefore reads as "not migrated", and so does a stored value
                        ' equal to that default.
                        success = CStr(basekey.GetValue(StringTable.fmf(229680), StringTable.fmf(229667))) <> StringTable.fmf(229667)
                        basekey.Close()
                    End Using
                End If
            Catch ex As Exception
                AgentMaintenance.WriteLog("Could not open EvvaLin base key for testing first run." & ex.ToString(), False, False)
            End Try
            ' A marker value present means migration already happened, so the rest is skipped.
            If success Then
                Return
            End If

            Try
                ' Opened with FullControl because the tree below it is deleted after the copy; a
                ' read-only open would make DeleteSubKeyTree fail.
                basekey = Registry.LocalMachine.OpenSubKey("SOFTWARE", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.FullControl)
                If basekey Is Nothing Then Return
                Using basekey
                    Dim newKey = basekey.OpenSubKey(MainRegkey, RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.FullControl)
                    If newKey Is Nothing Then Return

                    Using newKey
                        Dim RemoveKey = False
                        ' The subkey name is LTServiceName without its first two characters. The delete
                        ' below uses the same expression, so the key that was copied is the key
                        ' that is removed.
                        Dim regKey As RegistryKey = newKey.OpenSubKey(LTServiceName.Substring(2), RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.FullControl)
                        ' Every Return inside these Using blocks still disposes the keys opened so
                        ' far.
                        If regKey Is Nothing Then Return
                        Using regKey
                            Using oldKey = Registry.LocalMachine.OpenSubKey(RegistryHelpers.DisplayTitle)
                                ' An existing destination key is never overwritten; the method
                                ' leaves both trees as they are and returns.
                                If oldKey IsNot Nothing Then Return
                            End Using

                            Using regNew As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle)
                                MiriTix.Utilities.RegistryUtilities.CopyKey(regKey, regNew)
                                ' Set only after CopyKey returns, so a copy that throws reaches
                                ' the outer handler and the source is not deleted.
                                RemoveKey = True
                            End Using
                        End Using
                        ' The deletion happens after regKey's Using block has closed the handle on
                        ' the subtree being removed.
                        If RemoveKey Then
                            ' These five exception types from DeleteSubKeyTree are logged as
                            ' Information and leave the copied tree in place. Any other exception
                            ' type falls through to the outer handler and is logged as an Error.
                            Try

                                newKey.DeleteSubKeyTree(LTServiceName.Substring(2))
                            Catch e1 As ArgumentNullException
                                Diagnostics2.EventLogger.LogEvent("Could not remove the 64 bit registry keys:", EventLogEntryType.Information, 1, False)
                            Catch e2 As ArgumentException
                                Diagnostics2.EventLogger.LogEvent("Could not remove the 64 bit registry keys:", EventLogEntryType.Information, 1, False)
                            Catch e3 As System.IO.IOException
                                Diagnostics2.EventLogger.LogEvent("Could not remove the 64 bit registry keys:", EventLogEntryType.Information, 1, False)
                            Catch e4 As System.Security.SecurityException
                                Diagnostics2.EventLogger.LogEvent("Could not remove the 64 bit registry keys:", EventLogEntryType.Information, 1, False)
                            Catch e5 As UnauthorizedAccessException
                                Diagnostics2.EventLogger.LogEvent("Could not remove the 64 bit registry keys:", EventLogEntryType.Information, 1, False)
                            End Try

                        End If
                    End Using
                End Using
            Catch ex As Exception
                ' String.Format gets an empty argument array, so braces inside ex.ToString would
                ' make the formatting itself throw.
                Diagnostics2.EventLogger.LogEvent(String.Format("Unable to Update Registry Members or paths to use Wow:" & ex.ToString, New Object() {}), EventLogEntryType.Error, 1, False)
            End Try
        End Sub

        ''' <summary>
        ''' Probes whether the agent can create a file under BasePath, and sets GlobalSettings
        ''' TestMode to 1 only when the probe succeeds and both the compatibility check and
        ''' TestShadowProtect pass. It exits without touching TestMode when the probe file already
        ''' exists or when the key-value check returns true.
        ''' </summary>
        Private Sub CheckFileWriteAccess()

            Dim bExists As Boolean = IO.File.Exists(SystemTasks.ExpandEvvaLinPath(BasePath & StringTable.fmf(145028)))

            If bExists OrElse Diagnostics2.KeyValStorage.SafeCheckKey(StringTable.fmf(145074)) Then Exit Sub

            Try
                Using FileObj As FileStream = File.Create(SystemTasks.ExpandEvvaLinPath(BasePath & StringTable.fmf(145028)))
                    ' One byte is written so the create is followed by a real write, not only an
                    ' empty-file creation.
                    FileObj.WriteByte(89)
                    FileObj.Close()
                End Using
                If CompatibilityChecker.IsCompat(MeldeLix.Constants.modEnums.Compatiblity.StandardDNS) AndAlso modShadowProtect.TestShadowProtect() Then
                    GlobalSettings.Item(EvvaLin.Interfaces.GSettings.TestMode) = 1
                Else
                    GlobalSettings.Item(EvvaLin.Interfaces.GSettings.TestMode) = 0
                End If
                ' TestMode is already set here. If this Delete throws, the handler below resets
                ' TestMode to 0, so a leftover probe file ends as TestMode 0. The next call then
                ' exits early, because the file still exists.
                IO.File.Delete(SystemTasks.ExpandEvvaLinPath(BasePath & StringTable.fmf(145028)))
            Catch E As Exception
                Diagnostics2.Tracer.WriteTraceException(E, "Checking for test mode resulted in an error." & vbCrLf, New Object() {})
                ' Any failure, including lacking write access, leaves TestMode at 0.
                GlobalSettings.Item(EvvaLin.Interfaces.GSettings.TestMode) = 0
            End Try

        End Sub

        ''' <summary>
        ''' Reads 16 timestamps from values named "1" to "16" into new_time(1) to new_time(16), and
        ''' stores the array as RegTroubleTimes. Index 0 is never filled and stays DateTime's
        ''' default. The ByRef reg makes the caller's variable refer to this key, which the Using
        ''' block disposes before returning.
        ''' </summary>
        Private Sub LoadSystemSchedule(ByRef reg As RegistryKey)
            Dim new_time(0 To 16) As DateTime, index As Integer
            Try
                reg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.fmf(229930))
                If reg IsNot Nothing Then
                    Using reg
                        index = 1
                        Do
                            ' A missing value defaults to Now. A present value goes through CDate,
                            ' so one that cannot convert throws and sends control to the handler.
                            new_time(index) = CDate(reg.GetValue(CStr(index), Now))
                            index += 1
                        Loop While index <= 16
                        reg.Close()
                        GlobalSettings.Add(EvvaLin.Interfaces.GSettings.RegTroubleTimes, new_time)
                    End Using
                End If
            Catch regE As Exception

                For index = 0 To 15
                    ' On failure, all 16 slots are overwritten with one day before now, replacing
                    ' any already read. For example, if value "5" fails to convert, slots 1 to 4
                    ' read earlier are discarded too.
                    new_time(index + 1) = Now.AddDays(-1.0)
                Next
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.RegTroubleTimes, new_time)
                Diagnostics2.Tracer.WriteTraceException(regE, "ReadSettings:Get Troubles Reg ERror" & vbCrLf, New Object() {})
                AgentMaintenance.WriteLog(vbTab & vbTab & "Error getting trouble times from registry. - " & regE.Message, True, False)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, vbTab & vbTab & "Error getting trouble times from registry. - " & regE.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds StartupDefinition records from each subkey of its registry key and stores the
        ''' list as TicketTaskList. The list is stored whether or not reading succeeds.
        ''' </summary>
        Private Sub LoadRegistryRecords(ByRef reg As RegistryKey)
            Dim temp As New ArrayList
            Try
                reg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.fmf(230043))
                If reg IsNot Nothing Then
                    Using reg
                        For Each strKey In reg.GetSubKeyNames
                            Dim regKey = reg.OpenSubKey(strKey)
                            Try
                                ' A missing TicketID converts to 0 and is skipped, so only entries
                                ' with a positive id become records. If OpenSubKey returned
                                ' Nothing because the subkey vanished, the GetValue call throws,
                                ' and the empty Catch drops that entry.
                                If CInt(regKey.GetValue("TicketID")) > 0 Then
                                    ' The Date and DateLastModified values fall back to
                                    ' string-table defaults and go through CInt. A stored value
                                    ' that is not numeric throws and drops only this entry.
                                    temp.Add(New AutoStartupScanner.StartupDefinition(CInt(regKey.GetValue("TicketID")), CInt(regKey.GetValue("Date", StringTable.fmf(39638))), CStr(regKey.GetValue(StringTable.fmf(193658), "")), CInt(regKey.GetValue("DateLastModified", StringTable.fmf(34978)))))
                                End If
                            Catch

                            End Try
                            If regKey IsNot Nothing Then regKey.Close()
                        Next
                        reg.Close()
                    End Using
                End If
                ' An empty list is stored when the key has no subkeys or CreateSubKey returns
                ' Nothing.
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.TicketTaskList, temp)
            Catch ex As Exception
                Diagnostics2.Tracer.WriteTraceException(ex, "GetRegFullStoredTickets:Error encountered when reading full tasklist keys." & vbCrLf, New Object() {})
                AgentMaintenance.WriteLog(vbTab & vbTab & "Error encountered when reading full tasklist keys." & ex.Message, True, False)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, vbTab & vbTab & "Error encountered when reading full tasklist keys." & ex.Message)
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.TicketTaskList, temp)
            End Try
        End Sub

        ''' <summary>
        ''' Builds an ExtendedRecord from each subkey and stores the list as TaskListShown. Only
        ''' TicketID is converted to an integer; the other fields are kept as strings, with missing
        ''' ones passed as empty or default strings.
        ''' </summary>
        Private Sub LoadExtendedRecords(ByRef reg As RegistryKey)
            Dim temp As New ArrayList
            Try
                reg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.fmf(230250))
                If reg IsNot Nothing Then
                    Using reg
                        For Each strKey In reg.GetSubKeyNames
                            Dim regKey = reg.OpenSubKey(strKey)
                            Try
                                ' Unlike LoadRegistryRecords, there is no TicketID filter, so a
                                ' subkey without TicketID still yields a record with id 0.
                                temp.Add(New RecordStore.ExtendedRecord(CInt(regKey.GetValue("TicketID")), CStr(regKey.GetValue("IDKey")), CStr(regKey.GetValue("Name")), CStr(regKey.GetValue("MachineEmail")), CStr(regKey.GetValue("MachineFrom")), CStr(regKey.GetValue(StringTable.fmf(230197), StringTable.fmf(34978))), CStr(regKey.GetValue("DateLastModified", "")), CStr(regKey.GetValue("TicketStatus", "")), CStr(regKey.GetValue("LocationID", "")), CStr(regKey.GetValue("DateLastNotified", ""))))
                            Catch
                            End Try
                            If regKey IsNot Nothing Then regKey.Close()
                        Next
                        reg.Close()
                    End Using
                End If
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.TaskListShown, temp)
            Catch ex As Exception
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.TaskListShown, temp)
                Diagnostics2.Tracer.WriteTraceException(ex, "GetRegFullStoredTickets:Error encountered when reading full tasklist keys." & vbCrLf, New Object() {})
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, vbTab & vbTab & "Error encountered when reading full tasklist keys." & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds RoleDefinition records from each subkey and replaces or adds RoleDefinitionPaths.
        ''' Unlike the other loaders, it leaves an existing entry untouched when the read fails, and
        ''' stores nothing when CreateSubKey returns Nothing.
        ''' </summary>
        Private Sub LoadDetailedRecords(ByRef reg As RegistryKey)
            Dim temp As New ArrayList
            Try
                reg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.fmf(230493))
                If reg IsNot Nothing Then
                    Using reg
                        For Each strKey In reg.GetSubKeyNames
                            Dim regKey = reg.OpenSubKey(strKey)
                            Try
                                ' The last argument defaults to a string-table value and goes
                                ' through CInt. A value that does not convert throws, and this
                                ' subkey is dropped.
                                temp.Add(New RoleDefinitionLoader.RoleDefinition(CInt(regKey.GetValue("ScriptId")), CStr(regKey.GetValue("Computer Name")), CStr(regKey.GetValue("ClientName")), CStr(regKey.GetValue("ScriptName")), CStr(regKey.GetValue(StringTable.fmf(56452))), CStr(regKey.GetValue("Comment")), CStr(regKey.GetValue("DateModlfied")), CStr(regKey.GetValue("DateTimeToStart")), CStr(regKey.GetValue("LastStatus")), CInt(regKey.GetValue(StringTable.fmf(230197), StringTable.fmf(37704)))))
                            Catch
                            End Try
                            If regKey IsNot Nothing Then regKey.Close()
                        Next
                        ' Replace-or-add lets this run repeatedly without a duplicate-key error,
                        ' and a reload discards the previous list.
                        If GlobalSettings.ContainsKey(EvvaLin.Interfaces.GSettings.RoleDefinitionPaths) Then
                            GlobalSettings.Item(EvvaLin.Interfaces.GSettings.RoleDefinitionPaths) = temp
                        Else
                            GlobalSettings.Add(EvvaLin.Interfaces.GSettings.RoleDefinitionPaths, temp)
                        End If
                        reg.Close()
                    End Using
                End If
            Catch ex As Exception
                ' An existing list from an earlier load is kept; an empty one is added only if
                ' none exists.
                If Not GlobalSettings.ContainsKey(EvvaLin.Interfaces.GSettings.RoleDefinitionPaths) Then
                    GlobalSettings.Add(EvvaLin.Interfaces.GSettings.RoleDefinitionPaths, temp)
                End If
                Diagnostics2.Tracer.WriteTraceException(ex, "GetRegFullScriptTasks:Error encountered when reading full script list keys." & vbCrLf, New Object() {})
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, vbTab & vbTab & "No script tasks.  Empty list will be created." & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Resets PluginLastRunTimes, then fills it with one entry per value name, each value
        ''' parsed as a DateTime. The table is replaced before reading, so a failure leaves it empty
        ''' or only partly filled.
        ''' </summary>
        Private Sub LoadPluginTimestamps(ByRef reg As RegistryKey)
            clsPlugin.PluginLastRunTimes = New Hashtable
            Try
                reg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.fmf(230626))
                If reg IsNot Nothing Then
                    Using reg
                        For Each strKey In reg.GetValueNames
                            ' DateTime.Parse uses the current culture. The first unparsable value
                            ' throws, ends the loop, and keeps only the entries added before it.
                            clsPlugin.PluginLastRunTimes.Add(strKey, DateTime.Parse(reg.GetValue(strKey).ToString))
                        Next
                        reg.Close()
                    End Using
                End If
            Catch regE As Exception
                Diagnostics2.Tracer.WriteTraceException(regE, "PH:  Error reading plugin last run file" & vbCrLf, New Object() {})
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, vbTab & vbTab & "No plugin last executed regsitry key था create_new to record the process id.  credp: " & regE.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Same pattern as LoadPluginTimestamps, filling PluginNextUpdateTimes from its own subkey.
        ''' </summary>
        Private Sub LoadPluginDates(ByRef reg As RegistryKey)
            clsPlugin.PluginNextUpdateTimes = New Hashtable
            Try
                reg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.fmf(230780))
                If reg IsNot Nothing Then
                    Using reg
                        For Each strKey In reg.GetValueNames
                            ' The Now default applies only if a listed value vanishes between
                            ' GetValueNames and GetValue.
                            clsPlugin.PluginNextUpdateTimes.Add(strKey, DateTime.Parse(reg.GetValue(strKey, Now).ToString))
                        Next
                        reg.Close()
                    End Using
                End If
            Catch regE As Exception
                Diagnostics2.Tracer.WriteTraceException(regE, "PH:  Error reading plugin next update time(s) from registry" & vbCrLf, New Object() {})
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, vbTab & vbTab & "No plugin last executed regsitry key था create_new to record the process id.  credp: " & regE.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Builds DiskCleanUp records from each subkey and stores the list as FolderCleanup.
        ''' </summary>
        Private Sub LoadInventoryRecords(ByRef reg As RegistryKey)
            Dim temp As New ArrayList
            Try
                reg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.fmf(230688))
                If reg IsNot Nothing Then
                    Using reg
                        For Each strKey In reg.GetSubKeyNames
                            Dim regKey = reg.OpenSubKey(strKey)
                            ' A Nothing key is allowed in Using; the GetValue call below then
                            ' throws, and the empty Catch skips that subkey.
                            Using regKey
                                Dim regVal = regKey
                                Try
                                    ' DateRecieved and MachineTicket go through CInt with no
                                    ' default. A missing value converts to 0, but a non-numeric
                                    ' string throws and drops the entry.
                                    temp.Add(New modDiskCleanUp.DiskCleanUp(CInt(regVal.GetValue("TicketID")), CStr(regVal.GetValue(StringTable.fmf(193658))), CInt(regVal.GetValue("DateRecieved")), CInt(regVal.GetValue("MachineTicket")), CStr(regVal.GetValue("MachineTicketID"))))

                                Catch
                                End Try
                                regVal = Nothing
                            End Using

                        Next
                        reg.Close()
                    End Using
                End If
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.FolderCleanup, temp)
            Catch ex As Exception
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.FolderCleanup, temp)
                Diagnostics2.Tracer.WriteTraceException(ex, "GetRegFullStoredTickets:Error encountered when reading full tasklist keys." & vbCrLf, New Object() {})
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, vbTab & vbTab & "Error encountered when reading full tasklist keys." & ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Builds CheckItem records from each subkey and stores the list as TriggerChecks. Subkeys
        ''' that cannot be opened are skipped before any read is attempted.
        ''' </summary>
        Private Sub LoadSimpleRecords(ByRef reg As RegistryKey)
            Dim temp As New ArrayList
            Try
                reg = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & StringTable.fmf(230840))
                If reg IsNot Nothing Then
                    Using reg
                        For Each strKey In reg.GetSubKeyNames
                            Dim regKey = reg.OpenSubKey(strKey)
                            If regKey IsNot Nothing Then
                                Using regKey
                                    Dim regVal = regKey
                                    Try
                                        ' ReplyType is the only numeric field besides TicketID. A
                                        ' stored value that does not convert to an integer drops
                                        ' this subkey.
                                        temp.Add(New ConditionChecker.CheckItem(CInt(regVal.GetValue("TicketID")), CStr(regVal.GetValue("DateReplied")), CStr(regVal.GetValue("ReplyMessage")), CInt(regVal.GetValue("ReplyType")), CStr(regVal.GetValue(StringTable.fmf(56452)))))
                                    Catch
                                    End Try
                                    regVal = Nothing
                                End Using
                            End If


                        Next
                        reg.Close()
                    End Using
                End If
                ' As in the other list loaders, the list is stored on both the success path and
                ' the error path, so TriggerChecks is always added.
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.TriggerChecks, temp)
            Catch ex As Exception
                GlobalSettings.Add(EvvaLin.Interfaces.GSettings.TriggerChecks, temp)
                Diagnostics2.Tracer.WriteTraceException(ex, "GetRegFullStoredTickets:Error encountered when reading full tasklist keys." & vbCrLf, New Object() {})
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, vbTab & vbTab & "Error encountered when reading full tasklist keys." & ex.Message)
            End Try
        End Sub
    End Module
End Namespace
