' Automates an external backup engine through late-bound COM objects created from the
' "ShadowStor.ShadowProtect" ProgID, and reports its state to the agent's server.
' ShadowProtectEdit rewrites an existing backup job from URL-encoded, delimiter-packed arguments.
' ControlShadowProtect runs single commands by numeric code and hands code 0 to SendShadowProtect.
' SendShadowProtect walks every job and task into a key/value collection, adds a compressed
' summary of recent backup history built partly from the engine's log files, and sends it as an
' inventory command. Each routine creates its own COM root object and releases what it obtains, so
' no state is shared between calls.
Namespace QUALAVEX
Module modShadowProtect
	''' <summary>
	''' Edits the job in a fixed order: volumes, destination, comment, options, schedules, then an
	''' optional immediate run. The first failing section returns a descriptive message, and
	''' sections already applied stay applied. ErrorLevel is set to 0 only when every section
	''' succeeds; otherwise the caller's value is left unchanged. The Finally block releases the job
	''' and root objects on every return path.
	''' </summary>
	Friend Function ShadowProtectEdit(ByVal ExistingJobID As String, ByVal PreviousSource As String, ByVal Source As String, ByVal ImageName As String, ByVal BackupLocation As String, ByVal UserName As String, ByVal Password As String, ByVal Comment As String, ByVal Options As Long, ByVal AdvOptions As String, ByVal SchType As Long, ByVal InitialState As Long, ByVal PackedTriggers As String, Optional ByRef ErrorLevel As Integer = 0) As String
		Dim SPObj As Object = Nothing
		Dim SPJob As Object = Nothing
		Try
			SPObj = CreateObject("ShadowStor.ShadowProtect")
			If SPObj Is Nothing = False Then
				SPJob = SPObj.Jobs.GetBackupJob(ExistingJobID)
				If (SPJob Is Nothing) = False Then
					' The volume section runs only when both the new source and the image name are
					' non-empty; otherwise the job keeps its current volumes.
					If Source.Length > 0 AndAlso ImageName.Length > 0 Then
						Dim vol As Object = Nothing
						' Only PreviousSource has its backslashes trimmed, so the inequality test
						' below compares a trimmed previous value with an untrimmed new one.
						PreviousSource = System.Web.HttpUtility.UrlDecode(PreviousSource).Trim("\"c)
						Source = System.Web.HttpUtility.UrlDecode(Source)
						ImageName = System.Web.HttpUtility.UrlDecode(ImageName)
						' Derives a default volume label from the drive, e.g. "C:\" -> "C:" -> "C"
						' -> "C_VOL".
						Dim ImageVolume As String = Source.TrimEnd("\"c).TrimEnd(":"c) & "_VOL"
						' The source "*:" asks for the one volume that mountvol lists without a
						' mount point. Its GUID becomes the source, and the label becomes "System
						' Reserved_VOL".
						If Source = "*:" Then
							'We need to get the mounted Volumes of the EFI boot partition
							Dim sOutput As String = String.Empty
							' If mountvol.exe is absent, sOutput stays empty, the regex finds
							' nothing, and Source keeps the literal "*:".
							Dim mvPath As String = SystemCmds.ExpandEnvironment("%windir%") & "\system32\mountvol.exe"
							If System.IO.File.Exists(mvPath) Then
								Using myProcess As New Process
									myProcess.StartInfo.UseShellExecute = False
									myProcess.StartInfo.RedirectStandardOutput = True
									myProcess.StartInfo.CreateNoWindow = True
									myProcess.StartInfo.FileName = mvPath
									myProcess.Start()
									sOutput = myProcess.StandardOutput.ReadToEnd()
									myProcess.WaitForExit()
								End Using
							End If
							' Group 2 captures the braced GUID from a "\\?\Volume{...}\" line that
							' is followed by line breaks and the indented no-mount-points marker.
							' Because "." excludes newlines, the GUID must sit on the same line.
							Dim match As System.Text.RegularExpressions.Match = New System.Text.RegularExpressions.Regex("(\\\\\?\\Volume){1}(\{.+\})(\\[\n\r]+        \*\*\* NO MOUNT POINTS \*\*\*){1}").Match(sOutput)
							' Groups.Count is fixed by the pattern even when the match fails, so
							' the test that actually detects success is the empty check on group
							' 2.
							If match.Groups.Count > 1 Then
								If match.Groups(2).Value.Length > 0 Then
									Source = match.Groups(2).Value
									ImageVolume = "System Reserved_VOL"
								End If
							End If
						End If
						' Any non-empty decoded image name replaces the derived label, including
						' the System Reserved one.
						If ImageName.Length > 0 AndAlso ImageName <> "" Then
							ImageVolume = ImageName
						End If
						' Volumes change only when the source differs. The new "source|label"
						' volume is added and the job renamed before the old volume is removed,
						' and each step returns its own error message.
						If Source <> PreviousSource Then
							Try
								SPJob.AddVolumes(Source & "|" & ImageVolume, vol)
								SPJob.Name = ImageName
							Catch ex As Exception
								Return "Shadow Protect Edit Error Adding Volumes: " & ex.Message
							End Try
							' An empty previous source means there is nothing to remove, so the
							' job only gains the new volume.
							If PreviousSource.Length > 0 Then
								Try
									SPJob.RemoveVolumes(PreviousSource)
								Catch ex As Exception
									Return "Shadow Protect Edit Error Removing Volumes: " & ex.Message
								End Try
							End If
						End If
					End If
					' Credentials are decoded only when a destination is given. An empty
					' BackupLocation leaves the job's current destination untouched.
					If BackupLocation.Length > 0 Then
						Try
							BackupLocation = System.Web.HttpUtility.UrlDecode(BackupLocation)
							UserName = System.Web.HttpUtility.UrlDecode(UserName)
							Password = System.Web.HttpUtility.UrlDecode(Password)
							Dim dest As Object
							' Any colon marks a local path, e.g. "D:\Backups". A UNC path such as
							' "\\server\share" has no colon, so it is created as a network
							' destination carrying the user name and password.
							If BackupLocation.IndexOf(":") > -1 Then
								'Local backup
								dest = SPObj.NewDestinationObject(1) '1=Local
								dest.Path = BackupLocation
							Else
								'Network backup
								dest = SPObj.NewDestinationObject(4) '4=Network
								dest.Path = BackupLocation
								dest.UserName = UserName
								dest.Password = Password
							End If
							' The destination must be saved before its Id is assigned to the job.
							' The local COM reference is then released, because the job holds only
							' the Id.
							dest.Save()
							SPJob.Destination = dest.Id
							ReleaseComObject(dest)
						Catch ex As Exception
							Return "Shadow Protect Edit Destination Error: " & ex.Message
						End Try
					End If
					Try
						Comment = System.Web.HttpUtility.UrlDecode(Comment)
						' The sentinel text leaves the job's existing comment in place; any other
						' value, including an empty one, overwrites it.
						If Comment <> "!!!No Comment!!!" Then
							SPJob.Comment = Comment
						End If
					Catch ex As Exception
						Return "Shadow Protect Edit Comment Error: " & ex.Message
					End Try
					Try
						' An Options value of -1 or below skips the assignment. A rejected value
						' is swallowed, so the method continues with the advanced options.
						If Options > -1 Then
							Try
								SPJob.Options = Options
							Catch
							End Try
						End If
						' AdvOptions is '!'-separated. Field 0 is the I/O throttle, fields 1–3 are
						' URL-encoded pre-snapshot, post-snapshot and finish commands that all
						' take field 4 as their second argument, and fields 5–6 form the retention
						' policy. For example, "50!!!!!3!7" sets throttle 50 and retention 3/7,
						' and issues no commands.
						If AdvOptions.Length > 0 Then
							Dim AdvArr As String() = AdvOptions.Split("!"c)
							' With fewer than seven fields the whole advanced string is ignored
							' rather than partly applied.
							If AdvArr.Length >= 7 Then
								If AdvArr(0).Length > 0 Then
									SPJob.IoThrottle = AdvArr(0)
								End If
								If AdvArr(1).Length > 0 Then
									SPJob.SetPreSnapshotCommand(System.Web.HttpUtility.UrlDecode(AdvArr(1)), AdvArr(4))
								End If
								If AdvArr(2).Length > 0 Then
									SPJob.SetPostSnapshotCommand(System.Web.HttpUtility.UrlDecode(AdvArr(2)), AdvArr(4))
								End If
								If AdvArr(3).Length > 0 Then
									SPJob.SetFinishCommand(System.Web.HttpUtility.UrlDecode(AdvArr(3)), AdvArr(4))
								End If
								If AdvArr(5).Length > 0 Then
									SPJob.SetRetentionPolicy(AdvArr(5), AdvArr(6))
								End If
							End If
						End If
					Catch ex As Exception
						Return "Shadow Protect Edit Options Error: " & ex.Message
					End Try
					' Triggers are '!'-separated, and each is comma-separated with T(0) as the
					' kind. Items without a comma are skipped. A non-numeric field or a failing
					' full schedule aborts the loop with the schedule error message, and later
					' triggers are not applied.
					If PackedTriggers.Length > 0 Then
						Try
							For Each Trig As String In PackedTriggers.Split("!"c)
								If Trig.IndexOf(","c) > -1 Then
									Dim T As String() = Trig.Split(","c)
									' Kind 1 is an incremental schedule, skipped when SchType is
									' 2. It uses T(1) to T(5), and its errors are ignored. Kind 0
									' (full) uses only T(1), T(3) and T(4).
									If CLng(T(0)) = 1 AndAlso SchType <> 2 Then
										'Incremental
										Try
											SPJob.SetIncrementalSchedule(T(1), T(2), CLng(T(3)), CLng(T(4)), CLng(T(5)))
										Catch
											'Invalid set date/times
										End Try
									ElseIf CLng(T(0)) = 0 Then
										'Full
										SPJob.SetFullSchedule(T(1), CLng(T(3)), CLng(T(4)))
									End If
								End If
							Next
						Catch ex As Exception
							Return "Shadow Protect Edit Schedule Error: " & ex.Message
						End Try
					End If
					' InitialState 2 starts the edited job immediately. Any other value only saves
					' the edits.
					If InitialState = 2 Then
						Try
							'Execute now
							SPJob.Execute(3)
						Catch ex As Exception
							Return "Shadow Protect Edit Error Executing Now: " & ex.Message
						End Try
					End If
					' Reached only after every section has succeeded, so ErrorLevel 0 means the
					' whole edit applied.
					ErrorLevel = 0
					Return "Edited Existing Backup Job"
				Else
					Return "Existing Job Not Found"
				End If
			End If
			' Reached when CreateObject returns Nothing. A CreateObject exception goes to the
			' catch below instead.
			Return "ShadowProtect Missing"
		Catch ex As Exception
			Return "Shadow Protect Edit Error: " & ex.Message
		Finally
			' Runs on every Return above, including the early error returns, so the COM references
			' are always released.
			If SPJob IsNot Nothing Then ReleaseComObject(SPJob)
			If SPObj IsNot Nothing Then ReleaseComObject(SPObj)
		End Try
	End Function
	''' <summary>
	''' Dispatches on Control codes 0–6 and returns a status text. There is no exception handling
	''' here, so COM failures reach the caller. An unknown code, or a failed status send, returns ""
	''' and leaves ErrorLevel unchanged.
	''' </summary>
	Friend Function ControlShadowProtect(ByVal Control As Integer, ByVal JobID As String, Optional ByVal RunType As Integer = 1, Optional ByRef ErrorLevel As Integer = 0) As String
		Select Case Control
			Case 0 'Send Alert
				If SendShadowProtect() Then
					ErrorLevel = 0
					Return "ShadowProtect Status Sent"
				End If
			Case 1 'Enable Schedules
				Dim SPObj As Object = CreateObject("ShadowStor.ShadowProtect")
				If SPObj Is Nothing Then
					Return "ShadowProtect Missing"
				End If
				' FindObject looks up the job by its ID string. When it is missing, the root
				' object is released before returning so that no reference leaks.
				Dim SPJob As Object = SPObj.FindObject(JobID)
				If SPJob Is Nothing Then
					ReleaseComObject(SPObj)
					Return "JobID Missing"
				End If
				SPJob.Enable(True)
				ReleaseComObject(SPJob)
				ReleaseComObject(SPObj)
				SPJob = Nothing
				SPObj = Nothing
				ErrorLevel = 0
				Return "Job Enabled"
			Case 2 'Disable Schedules
				Dim SPObj As Object = CreateObject("ShadowStor.ShadowProtect")
				If SPObj Is Nothing Then
					Return "ShadowProtect Missing"
				End If
				Dim SPJob As Object = SPObj.FindObject(JobID)
				If SPJob Is Nothing Then
					ReleaseComObject(SPObj)
					Return "JobID Missing"
				End If
				SPJob.Enable(False)
				ReleaseComObject(SPJob)
				ReleaseComObject(SPObj)
				SPJob = Nothing
				SPObj = Nothing
				ErrorLevel = 0
				Return "Job Disabled"
			Case 3 'Clear Logs
				Dim SPObj As Object = CreateObject("ShadowStor.ShadowProtect")
				If SPObj Is Nothing Then
					Return "ShadowProtect Missing"
				End If
				SPObj.BackupHistory.Clear()
				ReleaseComObject(SPObj)
				SPObj = Nothing
				ErrorLevel = 0
				Return "Logs Cleared"
			Case 4 'Delete Job
				Dim SPObj As Object = CreateObject("ShadowStor.ShadowProtect")
				If SPObj Is Nothing Then
					Return "ShadowProtect Missing"
				End If
				' Removal goes straight through the root object with the ID, without a prior
				' lookup, so an unknown ID produces whatever the COM call does rather than "JobID
				' Missing".
				SPObj.RemoveJob(JobID)
				ReleaseComObject(SPObj)
				SPObj = Nothing
				ErrorLevel = 0
				Return "Job Deleted"
			Case 5 'Stop Job
				Dim SPObj As Object = CreateObject("ShadowStor.ShadowProtect")
				If SPObj Is Nothing Then
					Return "ShadowProtect Missing"
				End If
				Dim SPJob As Object = SPObj.FindObject(JobID)
				If SPJob Is Nothing Then
					ReleaseComObject(SPObj)
					Return "JobID Missing"
				End If
				SPJob.cancel()
				ReleaseComObject(SPJob)
				ReleaseComObject(SPObj)
				SPJob = Nothing
				SPObj = Nothing
				ErrorLevel = 0
				Return "Job Stopped"
			Case 6 'Run Now JobID RunType
				Dim SPObj As Object = CreateObject("ShadowStor.ShadowProtect")
				If SPObj Is Nothing Then
					Return "ShadowProtect Missing"
				End If
				Dim SPJob As Object = SPObj.FindObject(JobID)
				If SPJob Is Nothing Then
					ReleaseComObject(SPObj)
					Return "JobID Missing"
				End If
				' RunType is passed through unchanged and defaults to 1 when the caller omits it.
				SPJob.Execute(RunType)
				ReleaseComObject(SPJob)
				ReleaseComObject(SPObj)
				SPJob = Nothing
				SPObj = Nothing
				ErrorLevel = 0
				Return "Job Started"
		End Select
		Return ""
	End Function
	''' <summary>
	''' Returns True only when the COM root object can be created. The object is released
	''' immediately, and creation exceptions count as False.
	''' </summary>
	Friend Function TestShadowProtect() As Boolean
		Try
			Dim SPObj As Object = CreateObject("ShadowStor.ShadowProtect")
			If SPObj Is Nothing Then
				Return False
			Else
				ReleaseComObject(SPObj)
				SPObj = Nothing
				Return True
			End If
		Catch
			Return False
		End Try
	End Function
	''' <summary>
	''' Returns the result of processing the server's reply. It returns False if the COM root is
	''' missing, and it always returns False after an exception, even though a minimal message is
	''' still sent in that case.
	''' </summary>
	Friend Function SendShadowProtect() As Boolean
		Dim WORes As New Collections.Specialized.NameValueCollection
		WORes.Clear()
		Dim rebuild As String = ""
		Dim State() As String
		Try
			' The job and history scan runs only on WinNT-compatible systems. Elsewhere the
			' message is sent with no task keys and an empty compressed history.
			If ModCompatiblity.CompatOS(modEnums.Compatiblity.WinNT) Then
				' Maps a history FinishStatus number to the text placed in the history record.
				' Only indexes 1–13 are filled, so any other status makes that history item fail
				' inside its own Try.
				ReDim State(14)
				State(1) = "init"
				State(2) = "initialized"
				State(3) = "queued"
				State(4) = "running"
				State(5) = "aborting"
				State(6) = "aborted"
				State(7) = "failed"
				State(8) = "failedqueued"
				State(9) = "completed"
				State(10) = "completedqueued"
				State(11) = "deleted"
				State(12) = "expired"
				State(13) = "disabled"

				Dim SPObj As Object = CreateObject("ShadowStor.ShadowProtect")
				If SPObj Is Nothing Then
					Return False
				End If
				' Vol is a 1-based suffix shared by all per-task keys, e.g. "shid1", "shst1". It
				' advances only for tasks that are reported, so the suffixes stay contiguous.
				Dim Vol As Integer = 1
				For Each SPJob As Object In SPObj.Jobs
					For Each Task As Object In SPJob.Tasks
						Dim res As String = ""
						Dim src As String = ""
						Dim exc As String = ""
						Try
							Dim status As Integer
							Dim priority As Integer
							Dim exclist As Object = Nothing
							Dim srclist As Object = Nothing
							Dim destlist As Object = Nothing
							' The two parameter calls fill different by-reference outputs.
							' VBGetParameters supplies the exclusion, source and destination
							' lists, and GetParameters supplies status, priority, the source
							' volume (res), the image location (src) and exc.
							Task.VBGetParameters(Nothing, Nothing, exclist, Nothing, Nothing, Nothing, srclist, destlist)
							Task.GetParameters(status, priority, Nothing, res, src, exc, Nothing, Nothing)
							' Only tasks whose status is 1 or 5 are reported. All others are
							' skipped without using a suffix.
							If status = 1 Or status = 5 Then
								Try
									WORes.Add("shid" & CStr(Vol), AgentCommunications.FormatString(CStr(SPJob.ID)))
								Catch
									WORes.Add("shid" & CStr(Vol), AgentCommunications.FormatString(CStr(0)))
								End Try
								Try
									WORes.Add("shst" & CStr(Vol), AgentCommunications.FormatString(CStr(CInt(Task.Status))))
								Catch
									WORes.Add("shst" & CStr(Vol), AgentCommunications.FormatString(CStr(0)))
								End Try
								Try
									' Turns the task's last error into the reported status code:
									' 114 -> 9, 115 -> 6, any other positive value -> 7, and zero
									' or negative -> 1.
									If Task.lasterror = 114 Then
										WORes.Add("shlst" & CStr(Vol), AgentCommunications.FormatString(CStr(9))) 'canceled, completedqueued
									ElseIf Task.lasterror = 115 Then
										WORes.Add("shlst" & CStr(Vol), AgentCommunications.FormatString(CStr(6))) 'canceled, aborted
									ElseIf Task.lasterror > 0 Then
										WORes.Add("shlst" & CStr(Vol), AgentCommunications.FormatString(CStr(7))) 'failed, aborted
									Else
										WORes.Add("shlst" & CStr(Vol), AgentCommunications.FormatString(CStr(1)))
									End If
								Catch
									WORes.Add("shlst" & CStr(Vol), AgentCommunications.FormatString(CStr(1))) 'This should never occur, assume success
								End Try
								Try
									' If the next run time cannot be read, the current time is
									' sent instead, so the key is always present.
									WORes.Add("shnr" & CStr(Vol), AgentCommunications.FormatString(Settings.FormatTimeForEvvaLinServer(CDate(SPJob.NextRunTime))))
								Catch
									WORes.Add("shnr" & CStr(Vol), AgentCommunications.FormatString(Settings.FormatTimeForEvvaLinServer(Now())))
								End Try
								Try
									' Strips the 10-character "\\?\Volume" prefix, e.g.
									' "\\?\Volume{ab12}\" -> "{ab12}\". The result is then matched
									' case-insensitively against the volume ids so that it can be
									' replaced by a mount point. If no id matches, the stripped
									' text is sent as it is.
									If res.StartsWith("\\?\Volume") Then
										res = res.Substring(10)
									End If
									For Each vVol As Object In SPObj.getvolumes(0)
										If vVol.id.ToLower = res.ToLower Then
											res = vVol.MountPoint
											Exit For
										End If
									Next
								Catch
								End Try

								WORes.Add("shsr" & CStr(Vol), AgentCommunications.FormatString(res))
								Try
									' A "destination|image" value resolves the destination ID to
									' its path. Otherwise src is treated as a file path, e.g.
									' "D:\Img\C_VOL.spf" -> shds "D:\Img" and shim "C_VOL.spf".
									If src.IndexOf("|"c) > -1 Then
										'Destination|ImageName
										Dim arr As String() = src.Split("|"c)
										Try
											Dim DestObj As Object = SPObj.GetDestinationObject(arr(0))
											WORes.Add("shds" & CStr(Vol), AgentCommunications.FormatString(CStr(DestObj.path)))
										Catch
											WORes.Add("shds" & CStr(Vol), AgentCommunications.FormatString("Unknown"))
										End Try
										WORes.Add("shim" & CStr(Vol), AgentCommunications.FormatString(arr(1)))
										arr = Nothing
									Else
										WORes.Add("shds" & CStr(Vol), AgentCommunications.FormatString(System.IO.Path.GetDirectoryName(src)))
										WORes.Add("shim" & CStr(Vol), AgentCommunications.FormatString(System.IO.Path.GetFileName(src)))
									End If
								Catch
									WORes.Add("shds" & CStr(Vol), AgentCommunications.FormatString("Unknown"))
									WORes.Add("shim" & CStr(Vol), AgentCommunications.FormatString("UnKnown"))
								End Try
								Try
									WORes.Add("shcp" & CStr(Vol), AgentCommunications.FormatString(CStr(srclist)))
									srclist = Nothing
								Catch
									WORes.Add("shcp" & CStr(Vol), AgentCommunications.FormatString(CStr(0)))
								End Try
								Try
									WORes.Add("shen" & CStr(Vol), AgentCommunications.FormatString(CStr(destlist)))
									destlist = Nothing
								Catch
									WORes.Add("shen" & CStr(Vol), AgentCommunications.FormatString(CStr(0)))
								End Try
								Try
									WORes.Add("shop" & CStr(Vol), AgentCommunications.FormatString(CStr(priority)))
									priority = Nothing
								Catch
									WORes.Add("shop" & CStr(Vol), AgentCommunications.FormatString(CStr(0)))
								End Try
								Try
									WORes.Add("shtid" & CStr(Vol), AgentCommunications.FormatString(CStr(Task.TaskID)))
								Catch
									WORes.Add("shtid" & CStr(Vol), AgentCommunications.FormatString("0"))
								End Try
								' Running statistics are sent as "transferred,total,speed". On
								' failure the literal "0,0,0" is added without FormatString.
								Dim datatransferred As ULong
								Dim datatoset As ULong
								Dim speed As ULong
								Try
									Task.GetRunningStatistics(datatransferred, datatoset, speed)
									WORes.Add("shtt" & CStr(Vol), AgentCommunications.FormatString(datatransferred.ToString() & "," & datatoset.ToString() & "," & speed.ToString()))
								Catch
									WORes.Add("shtt" & CStr(Vol), "0,0,0")
								End Try
								Dim LoadLogs As String = ""
								Dim ii As Integer = 0
								Try
									' Collects at most 101 log entries, because the exit check
									' runs before appending and ii counts from 0. Entries that
									' throw are skipped and do not count.
									For Each Log As Object In Task.Logs
										Try
											If ii > 100 Then
												Exit For
											End If
											LoadLogs &= Log.DateTime & "," & Log.ModuleName & "," & Log.MessageCode & "," & Log.MessageTail & "|"
											ii += 1
										Catch
										End Try
									Next
									WORes.Add("shtl" & CStr(Vol), AgentCommunications.FormatString(LoadLogs))
								Catch
									WORes.Add("shtl" & CStr(Vol), AgentCommunications.FormatString(""))
								End Try
								LoadLogs = Nothing
								ii = Nothing
								datatransferred = Nothing
								datatoset = Nothing
								speed = Nothing
								priority = Nothing
								exclist = Nothing
								srclist = Nothing
								destlist = Nothing
								Dim schdt As String = ""
								Try
									If status = 1 Or status = 5 Then
										' The status test repeats the outer one and so always
										' passes here. Each trigger contributes eight
										' '~'-terminated fields, an optional excluder list and a
										' closing '|'.
										For Each SchTrg As Object In SPJob.Triggers
											Dim SchID As Object = Nothing
											Dim SchFull As Object = Nothing
											Dim SchStart As Object = Nothing
											Dim SchEnd As Object = Nothing
											SchTrg.vbGetRunTime(SchID, Nothing, Nothing, SchFull, SchStart, SchEnd)
											Dim RunTime As DateTime
											Dim EndTime As DateTime
											SchTrg.GetRunTime(Nothing, RunTime, EndTime, Nothing, Nothing, Nothing)
											' Concatenating the dates converts them with the
											' current culture's default format, not with
											' FormatTimeForEvvaLinServer.
											schdt &= SchTrg.ID & "~" & SchTrg.IsFull & "~" & SchID & "~"
											schdt &= RunTime & "~" & EndTime & "~" & SchStart & "~" & SchEnd & "~" & SchFull & "~"

											Dim count As Object = SchTrg.VBExcludersCount
											If (count Is Nothing = False) AndAlso CInt(count) > 0 Then
												Dim Pr As Object() = Nothing
												Dim srv As Object() = Nothing
												Dim tgt As Object() = Nothing
												Dim desc As Object() = Nothing
												' Fetches all excluders in one range call, then
												' appends each as
												' "index_priority_server_target_description!" inside
												' the trigger's entry.
												SchTrg.VBGetExcludersRange(0, CInt(count) - 1, Pr, srv, tgt, desc)
												For i As Integer = 0 To CInt(count) - 1
													schdt &= CStr(i) & "_" & Pr(i) & "_" & srv(i) & "_" & tgt(i) & "_" & desc(i) & "!"
												Next
												Pr = Nothing
												srv = Nothing
												tgt = Nothing
												desc = Nothing
											End If

											schdt &= "|"
											SchID = Nothing
											SchID = Nothing
											SchFull = Nothing
											SchStart = Nothing
											SchEnd = Nothing
											RunTime = Nothing
											EndTime = Nothing
										Next
									End If
								Catch ex As Exception
								End Try
								' Schedules go under "shsb", and "shse" is always sent as an empty
								' string.
								WORes.Add("shsb" & CStr(Vol), AgentCommunications.FormatString(schdt))
								schdt = ""
								WORes.Add("shse" & CStr(Vol), AgentCommunications.FormatString(schdt))
								Try
									WORes.Add("shis" & CStr(Vol), AgentCommunications.FormatString(Task.MaxImageSize.ToString()))
									WORes.Add("shio" & CStr(Vol), AgentCommunications.FormatString(Task.IoThrottle.ToString()))
									Dim SnapObj As Object = Nothing
									Try
										Dim o As Object = Nothing
										Dim pre As Object = Nothing
										Dim post As Object = Nothing
										Dim fin As Object = Nothing
										' The command getters are called on a backup-job object
										' fetched again by the job's ID, not on the enumerated
										' job, and that object is released in Finally.
										SnapObj = SPObj.Jobs.GetBackupJob(SPJob.ID)
										SnapObj.GetPreSnapshotCommand(o, pre)
										pre = Nothing
										SnapObj.GetPostSnapshotCommand(post, pre)
										pre = Nothing
										SnapObj.GetFinishCommand(fin, pre)
										WORes.Add("shpre" & CStr(Vol), AgentCommunications.FormatString(If(o Is Nothing = True, String.Empty, o.ToString())))
										WORes.Add("shps" & CStr(Vol), AgentCommunications.FormatString(If(post Is Nothing = True, String.Empty, post.ToString())))
										WORes.Add("shpb" & CStr(Vol), AgentCommunications.FormatString(If(fin Is Nothing = True, String.Empty, fin.ToString())))
										' pre is cleared before each getter, so shct carries the
										' second value returned by GetFinishCommand only.
										WORes.Add("shct" & CStr(Vol), AgentCommunications.FormatString(If(pre Is Nothing = True, String.Empty, pre.ToString())))
									Catch ex As Exception
										LogError.LogAgentEvent(LogLevels.Warning, LogType.File_System, "Error getting SP command values: " & ex.Message)
									Finally
										If Not SnapObj Is Nothing Then
											ReleaseComObject(SnapObj)
										End If
										SnapObj = Nothing
									End Try
									Try
										Dim cccBac As Object = Nothing
										Dim cccInc As Object = Nothing
										' A failure reading the retention policy is logged, its
										' two keys are omitted, and the task is still reported.
										SPJob.VBGetRetentionPolicy(cccBac, cccInc)
										WORes.Add("shrp" & CStr(Vol), AgentCommunications.FormatString(cccBac.ToString()))
										WORes.Add("shir" & CStr(Vol), AgentCommunications.FormatString(cccInc.ToString()))
									Catch ex As Exception
										LogError.LogAgentEvent(LogLevels.Warning, LogType.File_System, "Error getting retention policy values: " & ex.Message)
									End Try
									WORes.Add("shcm" & CStr(Vol), AgentCommunications.FormatString(exc))
								Catch ex As Exception
									LogError.LogAgentEvent(LogLevels.Warning, LogType.File_System, "Error sending SP job values: " & ex.Message)
								End Try
								Vol += 1
							End If
						Catch ex As Exception
							LogError.LogAgentEvent(LogLevels.Warning, LogType.File_System, "Task " & ex.Message)
						End Try
						res = Nothing
						src = Nothing
						exc = Nothing
						System.Threading.Thread.Sleep(1)
					Next
				Next
				' Sets the history cap: 100 by default, 200 when the NoSPLogLimit file or template
				' key exists, and 2 when only the SPLogLimit file or key exists.
				Dim ns As Integer = 100
				If System.IO.File.Exists(SystemCmds.ExpandEnvironment(Settings.BasePath & "\NoSPLogLimit")) OrElse Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_nosploglimit") Then
					ns = 200
				ElseIf System.IO.File.Exists(SystemCmds.ExpandEnvironment(Settings.BasePath & "\SPLogLimit")) OrElse Main.ManagedDictionaryTemplateProperties.SafeCheckKey("lt_sploglimit") Then
					ns = 2
				End If
				Vol = 1
				Try
					Dim y3 As New Hashtable
					' Walks the history from the newest item backwards, assuming the last index is
					' the most recent. Vol is reused here as a 1-based counter of records added.
					For x As Integer = CInt(SPObj.backuphistory.Count - 1) To 0 Step -1
						Dim bh As Object = SPObj.backuphistory.item(x)
						Try
							' Only items that started within the last 60 days are added. Older
							' items are skipped but the loop continues, since the cap counts only
							' added records.
							If CDate(bh.StartTime) > Now.AddDays(-60) Then
								rebuild += ",((("
								rebuild += AgentCommunications.CheckString(CStr(bh.TaskID), ",")
								rebuild += AgentCommunications.CheckString(Settings.FormatTimeForEvvaLinServer(bh.StartTime), ",")
								rebuild += AgentCommunications.CheckString(Settings.FormatTimeForEvvaLinServer(bh.FinishTime), ",")
								rebuild += AgentCommunications.CheckString(CStr(bh.srcPath), ",")
								rebuild += AgentCommunications.CheckString(CStr(bh.DOPath), ",")
								rebuild += AgentCommunications.CheckString(CStr(bh.Type), ",")
								' Each record starts with ",(((", then seven fields each passed
								' through CheckString with ",", then the parsed log lines closed
								' with "),".
								rebuild += AgentCommunications.CheckString(State(CInt(bh.FinishStatus)), ",")
								Dim lName As String = ""
								Try
									Dim Task As Object = SPObj.FindObject(bh.taskID)
									Dim LogFilepath As String = Task.Logs.Path
									Dim TaskPart As String = bh.TaskPart
									Dim res As ArrayList = Nothing
									' y3 caches each log file's lines by path, so tasks that share
									' a log file read it once per call.
									If y3.ContainsKey(LogFilepath) Then
										res = DirectCast(y3(LogFilepath), ArrayList)
									Else
										If (System.IO.File.Exists(LogFilepath)) Then
											LogError.LogAgentEvent(LogLevels.Warning, LogType.Backup, "Shadow Protect Try Loading Log: " & LogFilepath)
											' Files of 10 MB (10485760 bytes) or more are not
											' loaded. For such files, and for missing files, res
											' stays Nothing and the record carries no log lines.
											If (New System.IO.FileInfo(LogFilepath)).Length < 10485760 Then 'Max file size 10MB
												LogError.LogEvent("Shadow Protect Loading Log: " & LogFilepath, False, False)
												res = New ArrayList
												Dim sr As New System.IO.StreamReader(New System.IO.FileStream(LogFilepath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite, 1024, System.IO.FileOptions.SequentialScan), System.Text.Encoding.Unicode)
												' The file is read as UTF-16 with shared read/write
												' access so that the engine can keep writing to it.
												' The first line is discarded and the rest are
												' stored trimmed.
												sr.ReadLine()
												Dim Line As String
												While (sr.EndOfStream = False)
													Line = sr.ReadLine.Trim
													res.Add(Line)
													Line = Nothing
												End While
												sr.Close()
												sr.Dispose()
												sr = Nothing
												y3.Add(LogFilepath, res)
											End If
										End If
									End If
									If Not res Is Nothing Then
										' The task part is located by a line equal to its hex
										' form. For example, a TaskPart of "26" is searched for as
										' "1A".
										Dim tpIndex As Integer = res.IndexOf(Hex(TaskPart))
										If tpIndex > -1 Then
											' Reads at most the 300 lines after the marker. It
											' stops at the end of the list, an empty line, or a
											' line without a space.
											For zz As Integer = tpIndex + 1 To tpIndex + 300
												If res.Count > zz Then
													Dim ln As String = CStr(res(zz))
													If ln Is Nothing OrElse ln = "" OrElse ln.Contains(" ") = False Then
														Exit For
													End If
													Dim splr As String() = ln.Split(" "c)
													' Only lines with more than five space-separated
													' tokens are parsed. Tokens 0–1 form the timestamp,
													' tokens 2 and 3 are copied as they are, and the
													' rest are rejoined as the description.
													If splr.Length > 5 Then
														Dim tDescr As String = ""
														Dim ti As DateTime
														Dim ts As String
														Dim tm As String
														tDescr = ""
														ti = CDate(splr(0) & " " & splr(1))
														ts = splr(2)
														tm = splr(3)
														For tp As Integer = 4 To splr.Length - 1
															tDescr &= " " & splr(tp)
														Next
														lName &= ti.ToString() & "," & ts & "," & tm & "," & Trim(tDescr) & "|"
														ti = Nothing
														ts = Nothing
														tm = Nothing
														tDescr = Nothing
													End If
													splr = Nothing
													ln = Nothing
												End If
											Next
										End If
									End If
									ReleaseComObject(Task)
									Task = Nothing
									' The log text is appended on success and in the catch path
									' alike, so each started record is closed even when its log
									' cannot be read.
									rebuild += AgentCommunications.CheckString(lName, "),")
									LogError.LogAgentEvent(LogLevels.Warning, LogType.Backup, "Shadow Protect Adding Log Entry")
								Catch ex As Exception
									LogError.LogAgentEvent(LogLevels.Warning, LogType.File_System, "Shadowprotect Read LogLine: " & ex.Message)
									rebuild += AgentCommunications.CheckString(lName, "),")
								End Try
								lName = Nothing
								Vol += 1
							End If
						Catch ex As Exception
							LogError.LogAgentEvent(LogLevels.Warning, LogType.File_System, "BAckup History Item: " & ex.Message)
						End Try
						ReleaseComObject(bh)
						bh = Nothing
						' The cap is checked after every item. With ns = 100, the loop exits once
						' Vol reaches 101, that is, after 100 records.
						If Vol > ns Then
							Exit For
						End If
						System.Threading.Thread.Sleep(1)
					Next
					y3 = Nothing
				Catch ex As Exception
					LogError.LogAgentEvent(LogLevels.Warning, LogType.File_System, "Backup History: " & ex.Message)
				End Try
				ReleaseComObject(SPObj)
				SPObj = Nothing
			End If
			' The message always carries command 12, the flag csph=1 and the compressed history
			' text, and it is sent as an inventory command.
			WORes.Add("SCMD", "12")
			rebuild = Compress(rebuild)
			WORes.Add("csph", "1")
			WORes.Add("csphdata", rebuild)
			Dim SendingPath As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, WORes, "")
			Dim Params As List(Of String) = Nothing
			' The function's result is whatever processing the server's reply returns for the
			' sending path.
			SendShadowProtect = AgentCommands.ProcessIncomingCommands(SendingPath, Params)
			WORes = Nothing
		Catch ex As Exception
			' In the error path, the partial task keys are discarded and only command 12 is sent,
			' so the server still receives a reply.
			WORes.Clear()
			WORes.Add("SCMD", "12")
			Dim SendingPath As String = AgentCommunications.SendInfo(modEnums.AgentCommandIDs.cmdInventory, WORes, "")
			Dim Params As List(Of String) = Nothing
			SendShadowProtect = AgentCommands.ProcessIncomingCommands(SendingPath, Params)
			WORes = Nothing
			SendShadowProtect = False
		End Try
	End Function
End Module
End Namespace
