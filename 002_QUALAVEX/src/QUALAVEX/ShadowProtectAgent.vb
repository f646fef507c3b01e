' Configures, controls and reports on backup jobs through a COM automation server that is created
' by ProgID and driven entirely through late-bound CallByName calls. RunBackupJob applies
' credentials, a remote service, policies, paths and extra entries to one drive object and returns
' a status text. ControlBackupService maps a numeric action to one call on the server or on a
' named job. CollectBackupHistory walks every drive and volume, reads recent job history together
' with matching lines from job log files, and sends the result as one inventory command. Each COM
' object these methods create is released explicitly with Marshal.ReleaseComObject instead of
' waiting for the garbage collector.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web
Imports MeldeLix.Constants
Imports QUALAVEX.Helpers
Imports QUALAVEX.Models.Inventory

Namespace QUALAVEX
''' <summary>
''' Every member here creates its own manager object from the same ProgID entry, so no COM state is
''' kept between calls.
''' </summary>
Module ShadowProtectAgent
    ''' <summary>
    ''' Runs its steps in a fixed order against one drive object, and each step has its own Try. The
    ''' first step that fails returns its own prefix plus the exception message, and the later steps
    ''' are then skipped. resultCode is written only on full success, so on an error path the
    ''' caller's value is left as it was. Empty strings switch off the credential, service, path and
    ''' extra-entry steps. A value of -1 switches off the policy-time step.
    ''' </summary>
    Friend Function RunBackupJob(ByVal volumeKey As String, ulServer As String, ullogin As String, ulpassword As String, ByVal ulsvc_url As String, ulsvc_login As String, ulsvc_password As String, ByVal ullogoff_policy As String,
                        ByVal ulgpo_time As Long, ByVal ullocal_drive_letter As String, ByVal ultimeout As Long, ByVal ulreconnect As Long, ByVal ulextra_path_custom As String, Optional ByRef resultCode As Integer = 0) As String
        ' Both objects are declared outside the Try so that the Finally block can release
        ' whichever of them was actually obtained.
        Dim manager As Object = Nothing
        Dim drive As Object = Nothing
        Try
            ' CreateObject raises an exception when the ProgID cannot be created, and that lands
            ' in the outer Catch. The Nothing check covers the case where no exception is raised
            ' but no object comes back.
            manager = CreateObject(StringTable.fmf(251956))
            If manager Is Nothing Then
                Return StringTable.fmf(252125)
            End If
            ' Gets a collection property from the manager, then indexes it with volumeKey to get
            ' the drive object that all later steps configure.
            drive = CallByName(CallByName(manager, StringTable.fmf(252467), CallType.Get), StringTable.fmf(252588), CallType.Get, volumeKey)
            If drive Is Nothing Then
                Return StringTable.fmf(253220)
            End If
            ' Credentials are applied only when both the login and the password arrive non-empty.
            ' A login with no password skips this whole block.
            If ullogin.Length > 0 AndAlso ulpassword.Length > 0 Then
                Dim connectResult As Object = Nothing
                ' Arguments arrive URL-encoded. The server value also loses leading and trailing
                ' backslashes, so a value such as "\\host\" becomes "host".
                ulServer = System.Web.HttpUtility.UrlDecode(ulServer).Trim("\"c)
                ullogin = System.Web.HttpUtility.UrlDecode(ullogin)
                ulpassword = System.Web.HttpUtility.UrlDecode(ulpassword)
                ' Starts the credential text from the login with trailing '\' and ':' characters
                ' removed, then appends a fixed suffix.
                Dim credential As String = ullogin.TrimEnd("\"c).TrimEnd(":"c) & StringTable.fmf(252998)
                ' When the login equals one special entry, the real login is taken from the
                ' standard output of a helper executable found under the expanded base path. If
                ' the executable is missing, the output stays empty and the regular expression
                ' then finds nothing.
                If ullogin = StringTable.fmf(252058) Then
                    Dim output As String = String.Empty
                    Dim toolPath As String = SystemTasks.ExpandEvvaLinPath(StringTable.fmf(194081)) & StringTable.fmf(252057)
                    If IO.File.Exists(toolPath) Then
                        Dim proc As New Process
                        Try
                            proc.StartInfo.UseShellExecute = False
                            proc.StartInfo.RedirectStandardOutput = True
                            proc.StartInfo.CreateNoWindow = True
                            proc.StartInfo.FileName = toolPath
                            proc.Start()
                            ' Reads all of standard output before WaitForExit, so a full output
                            ' pipe cannot block the child process.
                            output = proc.StandardOutput.ReadToEnd()
                            proc.WaitForExit()
                        Finally
                            If proc IsNot Nothing Then
                                DirectCast(proc, IDisposable).Dispose()
                            End If
                        End Try
                    End If
                    ' The pattern must have at least two groups, because the value is read from
                    ' group 2.
                    Dim match As System.Text.RegularExpressions.Match = New System.Text.RegularExpressions.Regex(StringTable.fmf(252032)).Match(output)
                    ' Groups.Count depends on the pattern and not on whether the match succeeded.
                    ' On a failed match the group values are empty, so the length test on group 2
                    ' is what actually decides.
                    If match.Groups.Count > 1 AndAlso match.Groups(2).Value.Length > 0 Then
                        ullogin = match.Groups(2).Value
                        credential = StringTable.fmf(253051)
                    End If
                End If
                If ulpassword.Length > 0 AndAlso ulpassword <> "" Then
                    credential = ulpassword
                End If
                ' The connect calls are skipped when the resolved login is identical to the server
                ' text.
                If ullogin <> ulServer Then
                    Try
                        ' Passes login, a separator entry and the credential as one string.
                        ' connectResult is given as the second argument and receives whatever the
                        ' method hands back.
                        CallByName(drive, StringTable.fmf(253039), CallType.Method, ullogin & StringTable.fmf(40801) & credential, connectResult)
                        ' After the method call, the decoded password is also assigned to a
                        ' property of the drive.
                        CallByName(drive, StringTable.fmf(54907), CallType.Let, ulpassword)
                    Catch ex1 As Exception
                        Return StringTable.fmf(252954) & ex1.Message
                    End Try
                    ' The server call runs only when a server remains after decoding and trimming.
                    ' Its failure has its own message prefix, separate from the connect failure.
                    If ulServer.Length > 0 Then
                        Try
                            CallByName(drive, StringTable.fmf(252977), CallType.Method, ulServer, Nothing)
                        Catch ex1 As Exception
                            Return StringTable.fmf(252963) & ex1.Message
                        End Try
                    End If
                End If
            End If
            ' Optional remote service: the manager supplies an object by index, the object is
            ' filled in and run, and a property read from it is copied onto the drive.
            If ulsvc_url.Length > 0 Then
                Try
                    ulsvc_url = System.Web.HttpUtility.UrlDecode(ulsvc_url)
                    ulsvc_login = System.Web.HttpUtility.UrlDecode(ulsvc_login)
                    ulsvc_password = System.Web.HttpUtility.UrlDecode(ulsvc_password)
                    Dim remote As Object
                    ' A URL that contains the marker entry uses the index 1 object and sets only
                    ' the URL property. Any other URL uses the index 4 object and also sets the
                    ' login and password properties.
                    If ulsvc_url.IndexOf(StringTable.fmf(35341)) > -1 Then
                        remote = CallByName(manager, StringTable.fmf(252103), CallType.Get, 1)
                        CallByName(remote, StringTable.fmf(71461), CallType.Let, ulsvc_url)
                    Else
                        remote = CallByName(manager, StringTable.fmf(252103), CallType.Get, 4)
                        CallByName(remote, StringTable.fmf(71461), CallType.Let, ulsvc_url)
                        CallByName(remote, StringTable.fmf(252136), CallType.Let, ulsvc_login)
                        CallByName(remote, StringTable.fmf(56977), CallType.Let, ulsvc_password)
                    End If
                    ' The method runs before the property is read on the next line, so the drive
                    ' receives the value that this call produces.
                    CallByName(remote, StringTable.fmf(253180), CallType.Method)
                    CallByName(drive, StringTable.fmf(253169), CallType.Let, CallByName(remote, StringTable.fmf(119989), CallType.Get))
                    Marshal.ReleaseComObject(remote)
                Catch ex1 As Exception
                    Return StringTable.fmf(253165) & ex1.Message
                End Try
            End If
            Try
                ullogoff_policy = System.Web.HttpUtility.UrlDecode(ullogoff_policy)
                ' The decoded policy is applied unless it equals a sentinel entry that means no
                ' change.
                If ullogoff_policy <> StringTable.fmf(253061) Then
                    CallByName(drive, StringTable.fmf(252680), CallType.Let, ullogoff_policy)
                End If
            Catch ex2 As Exception
                Return StringTable.fmf(253098) & ex2.Message
            End Try
            Try
                ' A policy time of -1 or lower means not set. A failure while setting it is
                ' ignored and does not stop the remaining steps.
                If ulgpo_time > -1 Then
                    Try
                        CallByName(drive, StringTable.fmf(75779), CallType.Let, ulgpo_time)
                    Catch
                    End Try
                End If
                If ullocal_drive_letter.Length > 0 Then
                    ' The value is a '!'-separated record that must have at least seven fields, or
                    ' nothing in it is applied. Field 0 is assigned as a property. Fields 1 to 3
                    ' are URL-decoded and each is passed with field 4. Field 5 is passed with
                    ' field 6. Example "a!b!!!x!!": a is assigned, b goes with x, and the other
                    ' calls are skipped because their fields are empty.
                    Dim pathBits() As String = ullocal_drive_letter.Split("!"c)
                    If pathBits.Length >= 7 Then
                        If pathBits(0).Length > 0 Then CallByName(drive, StringTable.fmf(252733), CallType.Let, pathBits(0))
                        ' Fields 1 to 3 are decoded here, but fields 4, 5 and 6 are passed exactly
                        ' as they arrived.
                        If pathBits(1).Length > 0 Then CallByName(drive, StringTable.fmf(252712), CallType.Method, HttpUtility.UrlDecode(pathBits(1)), pathBits(4))
                        If pathBits(2).Length > 0 Then CallByName(drive, StringTable.fmf(252882), CallType.Method, HttpUtility.UrlDecode(pathBits(2)), pathBits(4))
                        If pathBits(3).Length > 0 Then CallByName(drive, StringTable.fmf(252869), CallType.Method, HttpUtility.UrlDecode(pathBits(3)), pathBits(4))
                        If pathBits(5).Length > 0 Then CallByName(drive, StringTable.fmf(252906), CallType.Method, pathBits(5), pathBits(6))
                    End If
                End If
            Catch ex2 As Exception
                Return StringTable.fmf(252825) & ex2.Message
            End Try
            ' Extra entries are separated by '!' and their fields by ','. Field 0 selects the kind
            ' of entry, and entries that contain no comma are skipped.
            If ulextra_path_custom.Length > 0 Then
                Try
                    ' CLng raises on a field that is not numeric, and on a type-0 entry a failing
                    ' call also raises. Either one aborts the whole list through the Catch, so
                    ' entries already applied stay applied.
                    Dim entries() As String = ulextra_path_custom.Split("!"c)
                    For Each entry As String In entries
                        If entry.IndexOf(","c) > -1 Then
                            Dim entryBits() As String = entry.Split(","c)
                            ' Kind 1 uses fields 1 to 5 and its errors are ignored, but it is
                            ' skipped when ultimeout is 2. Example "1,a,b,1,2,3" calls with a, b,
                            ' 1, 2 and 3.
                            If CLng(entryBits(0)) = 1 AndAlso ultimeout <> 2 Then
                                Try
                                    CallByName(drive, StringTable.fmf(252761), CallType.Method, entryBits(1), entryBits(2), CLng(entryBits(3)), CLng(entryBits(4)), CLng(entryBits(5)))
                                Catch
                                End Try
                            ElseIf CLng(entryBits(0)) = 0 Then
                                ' Kind 0 uses fields 1, 3 and 4 and leaves field 2 out. Example
                                ' "0,c,,4,5" calls with c, 4 and 5.
                                CallByName(drive, StringTable.fmf(252736), CallType.Method, entryBits(1), CLng(entryBits(3)), CLng(entryBits(4)))
                            End If
                        End If
                    Next
                Catch ex2 As Exception
                    Return StringTable.fmf(253262) & ex2.Message
                End Try
            End If
            ' Only the value 2 triggers this call. It passes 3 to the same method that
            ' ControlBackupService action 6 calls on a job.
            If ulreconnect = 2 Then
                Try
                    CallByName(drive, StringTable.fmf(252861), CallType.Method, 3)
                Catch ex2 As Exception
                    Return StringTable.fmf(253283) & ex2.Message
                End Try
            End If
            ' Reached only after every enabled step has succeeded.
            resultCode = 0
            Return StringTable.fmf(253241)
        Catch ex As Exception
            ' Catches anything outside the step-level Trys, including failures of CreateObject and
            ' of the drive lookup.
            Return StringTable.fmf(253391) & ex.Message
        Finally
            ' The Finally runs on every return inside the Try, so the early error returns above
            ' also release both objects.
            If drive IsNot Nothing Then Marshal.ReleaseComObject(drive)
            If manager IsNot Nothing Then Marshal.ReleaseComObject(manager)
        End Try
    End Function

    ''' <summary>
    ''' action selects one operation: 0 collects and sends history, 1 and 2 call one job method with
    ''' True or False, 3 calls a method on a manager sub-object, 4 passes jobName to a manager
    ''' method, 5 calls another job method, and 6 passes value to a job method. Nothing here catches
    ''' exceptions, so COM failures reach the caller.
    ''' </summary>
    Friend Function ControlBackupService(ByVal action As Integer, ByVal jobName As String, Optional ByVal value As Integer = 1, Optional ByRef resultCode As Integer = 0) As String
        Dim manager As Object
        Dim job As Object
        Select Case action
            ' If collection returns False, control leaves the Select and the function returns the
            ' empty string.
            Case 0
                If CollectBackupHistory() Then
                    resultCode = 0
                    Return StringTable.fmf(253419)
                End If
            ' Cases 1, 2, 5 and 6 share one pattern: create the manager, look up the job by
            ' jobName, and release the manager before returning if the job is missing.
            Case 1
                manager = CreateObject(StringTable.fmf(251956))
                If manager Is Nothing Then Return StringTable.fmf(252125)
                job = CallByName(manager, StringTable.fmf(253329), CallType.Get, jobName)
                If job Is Nothing Then
                    Marshal.ReleaseComObject(manager)
                    Return StringTable.fmf(253324)
                End If
                ' The same job method is used for actions 1 and 2, and only the Boolean differs:
                ' True here and False in case 2.
                CallByName(job, StringTable.fmf(253374), CallType.Method, True)
                Marshal.ReleaseComObject(job)
                Marshal.ReleaseComObject(manager)
                job = Nothing
                manager = Nothing
                resultCode = 0
                Return StringTable.fmf(253361)
            Case 2
                manager = CreateObject(StringTable.fmf(251956))
                If manager Is Nothing Then Return StringTable.fmf(252125)
                job = CallByName(manager, StringTable.fmf(253329), CallType.Get, jobName)
                If job Is Nothing Then
                    Marshal.ReleaseComObject(manager)
                    Return StringTable.fmf(253324)
                End If
                CallByName(job, StringTable.fmf(253374), CallType.Method, False)
                Marshal.ReleaseComObject(job)
                Marshal.ReleaseComObject(manager)
                job = Nothing
                manager = Nothing
                resultCode = 0
                Return StringTable.fmf(253357)
            ' Needs no job name. It gets a sub-object from the manager and calls one method on it.
            Case 3
                manager = CreateObject(StringTable.fmf(251956))
                If manager Is Nothing Then Return StringTable.fmf(252125)
                CallByName(CallByName(manager, StringTable.fmf(253534), CallType.Get), StringTable.fmf(253512), CallType.Method)
                Marshal.ReleaseComObject(manager)
                manager = Nothing
                resultCode = 0
                Return StringTable.fmf(253506)
            ' Passes jobName directly to a manager method, so no job lookup or Nothing check
            ' happens first.
            Case 4
                manager = CreateObject(StringTable.fmf(251956))
                If manager Is Nothing Then Return StringTable.fmf(252125)
                CallByName(manager, StringTable.fmf(253567), CallType.Method, jobName)
                Marshal.ReleaseComObject(manager)
                manager = Nothing
                resultCode = 0
                Return StringTable.fmf(253557)
            Case 5
                manager = CreateObject(StringTable.fmf(251956))
                If manager Is Nothing Then Return StringTable.fmf(252125)
                job = CallByName(manager, StringTable.fmf(253329), CallType.Get, jobName)
                If job Is Nothing Then
                    Marshal.ReleaseComObject(manager)
                    Return StringTable.fmf(253324)
                End If
                CallByName(job, StringTable.fmf(253537), CallType.Method)
                Marshal.ReleaseComObject(job)
                Marshal.ReleaseComObject(manager)
                job = Nothing
                manager = Nothing
                resultCode = 0
                Return StringTable.fmf(253464)
            Case 6
                manager = CreateObject(StringTable.fmf(251956))
                If manager Is Nothing Then Return StringTable.fmf(252125)
                job = CallByName(manager, StringTable.fmf(253329), CallType.Get, jobName)
                If job Is Nothing Then
                    Marshal.ReleaseComObject(manager)
                    Return StringTable.fmf(253324)
                End If
                ' value defaults to 1 when the caller leaves it out.
                CallByName(job, StringTable.fmf(252861), CallType.Method, value)
                Marshal.ReleaseComObject(job)
                Marshal.ReleaseComObject(manager)
                job = Nothing
                manager = Nothing
                resultCode = 0
                Return StringTable.fmf(183797)
            Case Else
        End Select
        ' Reached for undefined action values and for a failed action 0.
        Return ""
    End Function

    ''' <summary>
    ''' Reports True only if the ProgID can be created right now. The instance is released at once,
    ''' and any exception is turned into False.
    ''' </summary>
    Friend Function IsComServerAvailable() As Boolean
        Dim manager As Object
        Try
            manager = CreateObject(StringTable.fmf(251956))
            If manager Is Nothing Then Return False
            Marshal.ReleaseComObject(manager)
            manager = Nothing
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a NameValueCollection of numbered per-volume keys plus an optional gzipped JSON list
    ''' of recent jobs, and sends it as an inventory command. The result is whatever
    ''' ProcessIncomingCommands returns on the normal path and always False after an unexpected
    ''' exception. When the compatibility check fails, only the fixed keys are sent.
    ''' </summary>
    Friend Function CollectBackupHistory() As Boolean
        Dim values As New System.Collections.Specialized.NameValueCollection
        Dim backups As ICollection(Of ShadowProtectHistory) = New List(Of ShadowProtectHistory)()
        Dim statusCode As Integer
        Dim statusDetail As Integer
        ' These values are declared outside the loops and passed as the starting values of out
        ' arguments, so the values from one volume are carried into the next call unless they are
        ' reset at the end of the volume.
        Dim size1, size2, size3 As ULong
        Dim time1, time2 As Date
        Try
            If CompatibilityChecker.IsCompat(modEnums.Compatiblity.ATI) Then
                ' Fifteen slots, of which slots 1 to 13 are filled. A job status of 0 or 14 gives
                ' Nothing, and a status above 14 raises, which the per-job Catch then logs.
                Dim statusNames() As String = New String(14) {}
                statusNames(1) = StringTable.fmf(253460)
                statusNames(2) = StringTable.fmf(253449)
                statusNames(3) = StringTable.fmf(253445)
                statusNames(4) = StringTable.fmf(253500)
                statusNames(5) = StringTable.fmf(253492)
                statusNames(6) = StringTable.fmf(253485)
                statusNames(7) = StringTable.fmf(18851)
                statusNames(8) = StringTable.fmf(253477)
                statusNames(9) = StringTable.fmf(253654)
                statusNames(10) = StringTable.fmf(253644)
                statusNames(11) = StringTable.fmf(253692)
                statusNames(12) = StringTable.fmf(253684)
                statusNames(13) = StringTable.fmf(253676)
                Dim manager As Object = CreateObject(StringTable.fmf(251956))
                If manager Is Nothing Then Return False
                ' index numbers the per-volume keys. It advances only for volumes that get
                ' reported, so the keys stay 1..n with no gaps.
                Dim index As Integer = 1
                ' Every volume of every drive is visited. A failure inside one volume is logged at
                ' the per-volume Catch, and the loop moves on.
                For Each drive As Object In CallByName(manager, StringTable.fmf(252467), CallType.Get)
                    For Each volume As Object In CallByName(drive, StringTable.fmf(253669), CallType.Get)
                        Dim volumeName As String = String.Empty
                        Dim imagePath As String = String.Empty
                        Dim extraInfo As String = String.Empty
                        Try
                            Dim stateInfo1 As Object = Nothing
                            Dim stateInfo2 As Object = Nothing
                            Dim stateInfo3 As Object = Nothing
                            ' When a single Object() is passed as CallByName's argument list, it
                            ' becomes the argument array itself, so ByRef results are written back
                            ' into its elements and must be read from the array afterwards.
                            Dim stateArgs() As Object = {Nothing, Nothing, stateInfo1, Nothing, Nothing, Nothing, stateInfo2, stateInfo3}
                            CallByName(volume, StringTable.fmf(253599), CallType.Method, stateArgs)
                            stateInfo1 = stateArgs(2)
                            stateInfo2 = stateArgs(6)
                            stateInfo3 = stateArgs(7)
                            ' The same write-back pattern as above. Elements 0, 1, 3, 4 and 5
                            ' carry the status code, the detail and three strings.
                            Dim statusArgs() As Object = {statusCode, statusDetail, Nothing, volumeName, imagePath, extraInfo, Nothing, Nothing}
                            CallByName(volume, StringTable.fmf(253583), CallType.Method, statusArgs)
                            statusCode = CInt(statusArgs(0))
                            statusDetail = CInt(statusArgs(1))
                            volumeName = CStr(statusArgs(3))
                            imagePath = CStr(statusArgs(4))
                            extraInfo = CStr(statusArgs(5))
                            ' Only status codes 1 and 5 produce keys. Volumes with any other code
                            ' are skipped without advancing index.
                            If statusCode = 1 Or statusCode = 5 Then
                                Try
                                    ' Each value comes with its own fallback, so one failing
                                    ' property still yields a key, usually "0", and key numbering
                                    ' stays complete for this volume.
                                    values.Add(StringTable.fmf(253625) & CStr(index), CommandBuilder.EncodeValue(CStr(CallByName(drive, StringTable.fmf(76136), CallType.Get))))
                                Catch
                                    values.Add(StringTable.fmf(253625) & CStr(index), CommandBuilder.EncodeValue(CStr(0)))
                                End Try
                                Try
                                    values.Add(StringTable.fmf(253618) & CStr(index), CommandBuilder.EncodeValue(CStr(CInt(CallByName(volume, StringTable.fmf(58168), CallType.Get)))))
                                Catch
                                    values.Add(StringTable.fmf(253618) & CStr(index), CommandBuilder.EncodeValue(CStr(0)))
                                End Try
                                Try
                                    ' The volume property is mapped to a reported code: 114
                                    ' becomes 9, 115 becomes 6, any other positive value becomes
                                    ' 7, and zero, negatives or a read failure become 1.
                                    If CallByName(volume, StringTable.fmf(253623), CallType.Get) = 114 Then
                                        values.Add(StringTable.fmf(253613) & CStr(index), CommandBuilder.EncodeValue(CStr(9)))
                                    ElseIf CallByName(volume, StringTable.fmf(253623), CallType.Get) = 115 Then
                                        values.Add(StringTable.fmf(253613) & CStr(index), CommandBuilder.EncodeValue(CStr(6)))
                                    ElseIf CallByName(volume, StringTable.fmf(253623), CallType.Get) > 0 Then
                                        values.Add(StringTable.fmf(253613) & CStr(index), CommandBuilder.EncodeValue(CStr(7)))
                                    Else
                                        values.Add(StringTable.fmf(253613) & CStr(index), CommandBuilder.EncodeValue(CStr(1)))
                                    End If
                                Catch
                                    values.Add(StringTable.fmf(253613) & CStr(index), CommandBuilder.EncodeValue(CStr(1)))
                                End Try
                                Try
                                    ' The time is read from the drive, not the volume, and
                                    ' formatted for the server. If that read fails, the current
                                    ' time is sent instead.
                                    values.Add(StringTable.fmf(253607) & CStr(index), CommandBuilder.EncodeValue(QUALAVEX.Settings.FormatTimeForEvvaLinServer(CDate(CallByName(drive, StringTable.fmf(71676), CallType.Get)))))
                                Catch
                                    values.Add(StringTable.fmf(253607) & CStr(index), CommandBuilder.EncodeValue(QUALAVEX.Settings.FormatTimeForEvvaLinServer(Now())))
                                End Try
                                'Volume Label needs ID
                                Try
                                    ' A name that starts with the prefix entry loses its first 10
                                    ' characters. It is then compared in lower case with one
                                    ' property of each manager entry, and the first match replaces
                                    ' it with another property of that entry.
                                    If volumeName.StartsWith(StringTable.fmf(253784)) Then
                                        volumeName = volumeName.Substring(10)
                                    End If
                                    For Each volumeEntry As Object In CallByName(manager, StringTable.fmf(253783), CallType.Get, 0)
                                        If CallByName(CallByName(volumeEntry, StringTable.fmf(31693), CallType.Get), StringTable.fmf(253762), CallType.Get) = volumeName.ToLower() Then
                                            volumeName = CStr(CallByName(volumeEntry, StringTable.fmf(253818), CallType.Get))
                                            Exit For
                                        End If
                                    Next
                                Catch
                                End Try
                                values.Add(StringTable.fmf(253809) & CStr(index), CommandBuilder.EncodeValue(volumeName))
                                Try
                                    ' A '|' in the image path marks two parts. The first is used
                                    ' to look up an object whose property becomes the directory,
                                    ' and the second becomes the file name.
                                    If imagePath.IndexOf("|"c) > -1 Then
                                        Dim pathParts() As String = imagePath.Split("|"c)
                                        Try
                                            Dim mount As Object = CallByName(manager, StringTable.fmf(253802), CallType.Get, pathParts(0))
                                            values.Add(StringTable.fmf(253727) & CStr(index), CommandBuilder.EncodeValue(CStr(CallByName(mount, StringTable.fmf(253712), CallType.Get))))
                                        Catch
                                            values.Add(StringTable.fmf(253727) & CStr(index), CommandBuilder.EncodeValue(StringTable.fmf(2560)))
                                        End Try
                                        values.Add(StringTable.fmf(253717) & CStr(index), CommandBuilder.EncodeValue(pathParts(1)))
                                        pathParts = Nothing
                                    Else
                                        ' For an ordinary path such as "D:\img\x.spi", the
                                        ' directory key gets "D:\img" and the file key gets
                                        ' "x.spi".
                                        values.Add(StringTable.fmf(253727) & CStr(index), CommandBuilder.EncodeValue(IO.Path.GetDirectoryName(imagePath)))
                                        values.Add(StringTable.fmf(253717) & CStr(index), CommandBuilder.EncodeValue(IO.Path.GetFileName(imagePath)))
                                    End If
                                Catch
                                    ' Any failure while splitting the path sends fixed placeholder
                                    ' entries for both keys.
                                    values.Add(StringTable.fmf(253727) & CStr(index), CommandBuilder.EncodeValue(StringTable.fmf(2560)))
                                    values.Add(StringTable.fmf(253717) & CStr(index), CommandBuilder.EncodeValue(StringTable.fmf(253710)))
                                End Try
                                Try
                                    values.Add(StringTable.fmf(253702) & CStr(index), CommandBuilder.EncodeValue(CStr(stateInfo2)))
                                Catch
                                    values.Add(StringTable.fmf(253702) & CStr(index), CommandBuilder.EncodeValue(CStr(0)))
                                End Try
                                Try
                                    values.Add(StringTable.fmf(253755) & CStr(index), CommandBuilder.EncodeValue(CStr(stateInfo3)))
                                Catch
                                    values.Add(StringTable.fmf(253755) & CStr(index), CommandBuilder.EncodeValue(CStr(0)))
                                End Try
                                Try
                                    values.Add(StringTable.fmf(253756) & CStr(index), CommandBuilder.EncodeValue(CStr(statusDetail)))
                                Catch
                                    values.Add(StringTable.fmf(253756) & CStr(index), CommandBuilder.EncodeValue(CStr(0)))
                                End Try
                                Try
                                    values.Add(StringTable.fmf(253745) & CStr(index), CommandBuilder.EncodeValue(CStr(CallByName(volume, StringTable.fmf(253739), CallType.Get))))
                                Catch
                                    values.Add(StringTable.fmf(253745) & CStr(index), CommandBuilder.EncodeValue(StringTable.fmf(37704)))
                                End Try
                                Try
                                    ' Three sizes come back through the argument array and are
                                    ' joined with a separator entry into one value.
                                    Dim sizeArgs() As Object = {size1, size2, size3}
                                    CallByName(volume, StringTable.fmf(253730), CallType.Method, sizeArgs)
                                    size1 = CULng(sizeArgs(0))
                                    size2 = CULng(sizeArgs(1))
                                    size3 = CULng(sizeArgs(2))
                                    values.Add(StringTable.fmf(253911) & CStr(index), CommandBuilder.EncodeValue(size1.ToString() & StringTable.fmf(33910) & size2.ToString() & StringTable.fmf(33910) & size3.ToString()))
                                Catch
                                    ' The fallback is added as stored and is not passed through
                                    ' EncodeValue.
                                    values.Add(StringTable.fmf(253911) & CStr(index), StringTable.fmf(253896))
                                End Try
                                ' The directory list is capped by a counter that grows only when
                                ' an entry was read fully. At most 101 entries are added, because
                                ' the check is made before each add and fails only when the
                                ' counter reaches 101.
                                Dim dirCount As Integer = 0
                                Dim dirList As String = String.Empty
                                Try
                                    For Each directoryEntry As Object In CallByName(volume, StringTable.fmf(253890), CallType.Get)
                                        Try
                                            If dirCount > 100 Then Exit For
                                            dirList &= CallByName(directoryEntry, StringTable.fmf(253895), CallType.Get) & StringTable.fmf(33910) & CallByName(directoryEntry, StringTable.fmf(253948), CallType.Get) & StringTable.fmf(33910) & CallByName(directoryEntry, StringTable.fmf(253931), CallType.Get) & StringTable.fmf(33910) & CallByName(directoryEntry, StringTable.fmf(253927), CallType.Get) & StringTable.fmf(40801)
                                            dirCount += 1
                                        Catch
                                        End Try
                                    Next
                                    values.Add(StringTable.fmf(253843) & CStr(index), CommandBuilder.EncodeValue(dirList))
                                Catch
                                    values.Add(StringTable.fmf(253843) & CStr(index), CommandBuilder.EncodeValue(""))
                                End Try
                                dirList = Nothing
                                dirCount = 0
                                size1 = 0
                                size2 = 0
                                size3 = 0
                                ' statusDetail and the sizes are reset here so that the next
                                ' volume's out-argument calls start from zero.
                                statusDetail = 0
                                stateInfo1 = Nothing
                                stateInfo2 = Nothing
                                stateInfo3 = Nothing
                                Dim eventList As String = String.Empty
                                Try
                                    ' This repeats the outer status test, so for a reported volume
                                    ' the history entries of the drive are always listed.
                                    If statusCode = 1 Or statusCode = 5 Then
                                        For Each changeEntry As Object In CallByName(drive, StringTable.fmf(71656), CallType.Get)
                                            Dim info0 As Object = Nothing
                                            Dim info3 As Object = Nothing
                                            Dim info4 As Object = Nothing
                                            Dim info5 As Object = Nothing
                                            ' Elements 0, 3, 4 and 5 receive values through the
                                            ' same array write-back, and elements 1 and 2 are
                                            ' ignored.
                                            Dim infoArgs() As Object = {info0, Nothing, Nothing, info3, info4, info5}
                                            CallByName(changeEntry, StringTable.fmf(253844), CallType.Method, infoArgs)
                                            info0 = infoArgs(0)
                                            info3 = infoArgs(3)
                                            info4 = infoArgs(4)
                                            info5 = infoArgs(5)
                                            ' A second call returns two dates in elements 1 and 2.
                                            ' They are reset to Date.MinValue after each entry.
                                            Dim timeArgs() As Object = {Nothing, time1, time2, Nothing, Nothing, Nothing}
                                            CallByName(changeEntry, StringTable.fmf(253825), CallType.Method, timeArgs)
                                            time1 = CDate(timeArgs(1))
                                            time2 = CDate(timeArgs(2))
                                            eventList &= CallByName(changeEntry, StringTable.fmf(76136), CallType.Get) & StringTable.fmf(187871) & CallByName(changeEntry, StringTable.fmf(253884), CallType.Get) & StringTable.fmf(187871) & info0 & StringTable.fmf(187871)
                                            eventList &= CStr(time1) & StringTable.fmf(187871) & CStr(time2) & StringTable.fmf(187871) & info4 & StringTable.fmf(187871) & info5 & StringTable.fmf(187871) & info3 & StringTable.fmf(187871)
                                            ' The detail arrays are requested for the range 0 to
                                            ' count-1 and then read by position. If an array comes
                                            ' back shorter, the Catch below ends the listing, and
                                            ' whatever eventList already holds is still sent.
                                            Dim detailCount As Object = CallByName(changeEntry, StringTable.fmf(253879), CallType.Get)
                                            If detailCount IsNot Nothing AndAlso CInt(detailCount) > 0 Then
                                                Dim detail1() As Object = Nothing
                                                Dim detail2() As Object = Nothing
                                                Dim detail3() As Object = Nothing
                                                Dim detail4() As Object = Nothing
                                                Dim detailArgs() As Object = {0, CInt(detailCount) - 1, detail1, detail2, detail3, detail4}
                                                CallByName(changeEntry, StringTable.fmf(253860), CallType.Method, detailArgs)
                                                detail1 = CType(detailArgs(2), Object())
                                                detail2 = CType(detailArgs(3), Object())
                                                detail3 = CType(detailArgs(4), Object())
                                                detail4 = CType(detailArgs(5), Object())
                                                ' Each detail row is its position followed by four
                                                ' values joined with one separator entry, and a
                                                ' second entry ends the row.
                                                For detailIndex As Integer = 0 To CInt(detailCount) - 1
                                                    eventList &= CStr(detailIndex) & StringTable.fmf(48150) & detail1(detailIndex) & StringTable.fmf(48150) & detail2(detailIndex) & StringTable.fmf(48150) & detail3(detailIndex) & StringTable.fmf(48150) & detail4(detailIndex) & StringTable.fmf(38053)
                                                Next
                                                detail1 = Nothing
                                                detail2 = Nothing
                                                detail3 = Nothing
                                                detail4 = Nothing
                                            End If
                                            eventList &= StringTable.fmf(40801)
                                            info0 = Nothing
                                            info3 = Nothing
                                            info4 = Nothing
                                            info5 = Nothing
                                            time1 = Date.MinValue
                                            time2 = Date.MinValue
                                        Next
                                    End If
                                Catch
                                End Try
                                values.Add(StringTable.fmf(249928) & CStr(index), CommandBuilder.EncodeValue(eventList))
                                eventList = ""
                                values.Add(StringTable.fmf(249933) & CStr(index), CommandBuilder.EncodeValue(eventList))
                                Try
                                    values.Add(StringTable.fmf(249926) & CStr(index), CommandBuilder.EncodeValue(CallByName(volume, StringTable.fmf(252672), CallType.Get).ToString()))
                                    values.Add(StringTable.fmf(249979) & CStr(index), CommandBuilder.EncodeValue(CallByName(volume, StringTable.fmf(252733), CallType.Get).ToString()))
                                    Dim spaceSource As Object = Nothing
                                    Try
                                        Try
                                            Dim spaceValue4 As Object = Nothing
                                            Dim spaceValue1 As Object = Nothing
                                            Dim spaceValue2 As Object = Nothing
                                            Dim spaceValue3 As Object = Nothing
                                            ' Fetches the drive object again from the manager by
                                            ' the same drive property used for the first key, then
                                            ' reads three space values from it through array
                                            ' write-back.
                                            spaceSource = CallByName(CallByName(manager, StringTable.fmf(252467), CallType.Get), StringTable.fmf(252588), CallType.Get, CallByName(drive, StringTable.fmf(76136), CallType.Get))
                                            Dim spaceArgs1() As Object = {spaceValue1, spaceValue4}
                                            CallByName(spaceSource, StringTable.fmf(249980), CallType.Method, spaceArgs1)
                                            spaceValue1 = spaceArgs1(0)
                                            spaceValue4 = spaceArgs1(1)
                                            ' Element 1 of each call is dropped before the next
                                            ' call, so only the one from the third call is
                                            ' reported in the fourth key.
                                            spaceValue4 = Nothing
                                            Dim spaceArgs2() As Object = {spaceValue2, spaceValue4}
                                            CallByName(spaceSource, StringTable.fmf(249958), CallType.Method, spaceArgs2)
                                            spaceValue2 = spaceArgs2(0)
                                            spaceValue4 = spaceArgs2(1)
                                            spaceValue4 = Nothing
                                            Dim spaceArgs3() As Object = {spaceValue3, spaceValue4}
                                            CallByName(spaceSource, StringTable.fmf(249865), CallType.Method, spaceArgs3)
                                            spaceValue3 = spaceArgs3(0)
                                            spaceValue4 = spaceArgs3(1)
                                            ' A value that did not come back is sent empty.
                                            values.Add(StringTable.fmf(249918) & CStr(index), CommandBuilder.EncodeValue(If(spaceValue1 IsNot Nothing, spaceValue1.ToString(), String.Empty)))
                                            values.Add(StringTable.fmf(249904) & CStr(index), CommandBuilder.EncodeValue(If(spaceValue2 IsNot Nothing, spaceValue2.ToString(), String.Empty)))
                                            values.Add(StringTable.fmf(249909) & CStr(index), CommandBuilder.EncodeValue(If(spaceValue3 IsNot Nothing, spaceValue3.ToString(), String.Empty)))
                                            values.Add(StringTable.fmf(249902) & CStr(index), CommandBuilder.EncodeValue(If(spaceValue4 IsNot Nothing, spaceValue4.ToString(), String.Empty)))
                                        Catch ex2 As Exception
                                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.fmf(249891) & ex2.Message)
                                        End Try
                                    Finally
                                        If spaceSource IsNot Nothing Then
                                            Marshal.ReleaseComObject(spaceSource)
                                        End If
                                        spaceSource = Nothing
                                    End Try
                                    Try
                                        Dim capacity1 As Object = Nothing
                                        Dim capacity2 As Object = Nothing
                                        Dim capacityArgs() As Object = {capacity1, capacity2}
                                        ' If either returned value is Nothing, ToString raises
                                        ' here. The error is logged, and only the keys added
                                        ' before the failure remain.
                                        CallByName(drive, StringTable.fmf(250049), CallType.Method, capacityArgs)
                                        capacity1 = capacityArgs(0)
                                        capacity2 = capacityArgs(1)
                                        values.Add(StringTable.fmf(250090) & CStr(index), CommandBuilder.EncodeValue(capacity1.ToString()))
                                        values.Add(StringTable.fmf(250095) & CStr(index), CommandBuilder.EncodeValue(capacity2.ToString()))
                                    Catch ex2 As Exception
                                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.fmf(250080) & ex2.Message)
                                    End Try
                                    values.Add(StringTable.fmf(250040) & CStr(index), CommandBuilder.EncodeValue(extraInfo))
                                Catch ex1 As Exception
                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.fmf(250045) & ex1.Message)
                                End Try
                                ' index advances after each reported volume, even if some of its
                                ' later keys failed.
                                index += 1
                            End If
                        Catch ex1 As Exception
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.fmf(250207) & ex1.Message)
                        End Try
                        volumeName = Nothing
                        imagePath = Nothing
                        extraInfo = Nothing
                        ' A 1 ms sleep after each volume yields the thread during long scans.
                        Threading.Thread.Sleep(1)
                    Next
                Next
                ' The job limit defaults to 100. A marker file under the base path or a stored key
                ' raises it to 200, and a second marker lowers it to 2. The first marker found
                ' wins.
                Dim maxNumberOfJobs As Integer = 100
                If File.Exists(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.fmf(250193))) OrElse Diagnostics2.KeyValStorage.SafeCheckKey(StringTable.fmf(250179)) Then
                    maxNumberOfJobs = 200
                ElseIf File.Exists(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.fmf(250227))) OrElse Diagnostics2.KeyValStorage.SafeCheckKey(StringTable.fmf(250223)) Then
                    maxNumberOfJobs = 2
                End If

                Dim jobCount As Integer = 1
                Try
                    ' Log lines are cached by path, so each log file is read at most once per run
                    ' even when many jobs share it.
                    Dim logCache As New Collections.Hashtable()
                    ' Walks the job collection from its highest index down to 0.
                    For jobIndex As Integer = CInt(CallByName(CallByName(manager, StringTable.fmf(250137), CallType.Get), StringTable.fmf(71470), CallType.Get) - 1) To 0 Step -1
                        Dim job As Object = CallByName(CallByName(manager, StringTable.fmf(250137), CallType.Get), StringTable.fmf(250123), CallType.Get, jobIndex)
                        Try
                            ' Only jobs that started within the last 60 days are reported. Older
                            ' jobs are skipped without counting toward the limit.
                            If CDate(CallByName(job, StringTable.fmf(75865), CallType.Get)) > Now().AddDays(-60) Then
                                Dim events As String = String.Empty
                                Try
                                    ' Looks up the job's definition by a property of the history
                                    ' entry. The definition's log path is the file searched for
                                    ' this job's lines.
                                    Dim jobDetails As Object = CallByName(manager, StringTable.fmf(253329), CallType.Get, CallByName(job, StringTable.fmf(250124), CallType.Get))
                                    Dim logPath As String = CStr(CallByName(CallByName(jobDetails, StringTable.fmf(253890), CallType.Get), StringTable.fmf(71461), CallType.Get))
                                    Dim jobSource As String = CStr(CallByName(job, StringTable.fmf(250119), CallType.Get))
                                    Dim logLines As ArrayList = Nothing
                                    If logCache.ContainsKey(logPath) Then
                                        logLines = DirectCast(logCache(logPath), ArrayList)
                                    ElseIf File.Exists(logPath) Then
                                        ' Only files under 10 * 1024 * 1024 = 10485760 bytes are
                                        ' read. A larger or missing file leaves logLines as
                                        ' Nothing, and the events value stays empty.
                                        Dim maxLogSize As Integer = 10 * 1024 * 1024
                                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.fmf(250172) & logPath)
                                        Dim logInfo As New FileInfo(logPath)
                                        If logInfo.Length < maxLogSize Then
                                            AgentMaintenance.WriteLog(StringTable.fmf(250333) & logPath, False, False)
                                            logLines = New ArrayList()
                                            ' The log is read as UTF-16 with FileShare.ReadWrite,
                                            ' so a file that the backup service still holds open
                                            ' can be read.
                                            Using reader As New System.IO.StreamReader(New System.IO.FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1024, System.IO.FileOptions.SequentialScan), Encoding.Unicode)
                                                ' The first line is skipped, and every later line is
                                                ' stored trimmed.
                                                reader.ReadLine()
                                                While Not reader.EndOfStream
                                                    logLines.Add(reader.ReadLine().Trim())
                                                End While
                                            End Using
                                            logCache.Add(logPath, logLines)
                                        End If
                                    End If
                                    If logLines IsNot Nothing Then
                                        ' The job's block starts at the line that equals the Hex
                                        ' text of the job's source property. At most the next 300
                                        ' lines are examined.
                                        Dim lineIndex As Integer = logLines.IndexOf(Hex(jobSource))
                                        If lineIndex > -1 Then
                                            For lineNumber As Integer = lineIndex + 1 To lineIndex + 300
                                                If logLines.Count > lineNumber Then
                                                    Dim line As String = CStr(logLines(lineNumber))
                                                    ' The block ends at the first empty line or the
                                                    ' first line that does not contain the separator
                                                    ' entry.
                                                    If String.IsNullOrEmpty(line) OrElse Not line.Contains(StringTable.fmf(40955)) Then Exit For
                                                    ' A line needs more than five space-separated parts.
                                                    ' Parts 0 and 1 form the date, parts 2 and 3 are two
                                                    ' fields, and parts 4 onward are joined back into
                                                    ' the message.
                                                    Dim parts() As String = line.Split(" "c)
                                                    If parts.Length > 5 Then
                                                        Dim message As String = String.Empty
                                                        Dim eventTime As Date = CDate(parts(0) & StringTable.fmf(40955) & parts(1))
                                                        Dim eventField1 As String = parts(2)
                                                        Dim eventField2 As String = parts(3)
                                                        For partIndex As Integer = 4 To parts.Length - 1
                                                            message = message & StringTable.fmf(40955) & parts(partIndex)
                                                        Next
                                                        events = events & eventTime.ToString() & StringTable.fmf(33910) & eventField1 & StringTable.fmf(33910) & eventField2 & StringTable.fmf(33910) & Trim(message) & StringTable.fmf(40801)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                    Marshal.ReleaseComObject(jobDetails)
                                    jobDetails = Nothing
                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.fmf(250366))
                                Catch ex1 As Exception
                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.fmf(250270) & ex1.Message)
                                End Try
                                ' The history record is built even when log reading failed, and in
                                ' that case it has empty or partial events. A failing property
                                ' read or status lookup drops only this job.
                                Dim history As New ShadowProtectHistory() With {
                                                                           .JobId = CStr(CallByName(job, StringTable.fmf(253739), CallType.Get)),
                                                                           .BackupType = CInt(CallByName(job, StringTable.fmf(71629), CallType.Get)),
                                                                           .Source = CStr(CallByName(job, StringTable.fmf(250299), CallType.Get)),
                                                                           .Destination = CStr(CallByName(job, StringTable.fmf(250291), CallType.Get)),
                                                                           .Status = statusNames(CInt(CallByName(job, StringTable.fmf(250282), CallType.Get))),
                                                                           .[StartTime] = QUALAVEX.Settings.FormatTimeForEvvaLinServer(CDate(CallByName(job, StringTable.fmf(75865), CallType.Get))),
                                                                           .[EndTime] = QUALAVEX.Settings.FormatTimeForEvvaLinServer(CDate(CallByName(job, StringTable.fmf(250279), CallType.Get))),
                                                                           .Events = events
                                                                       }

                                backups.Add(history)
                                events = Nothing
                                jobCount += 1
                            End If
                        Catch ex1 As Exception
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.fmf(250450) & ex1.Message)
                        End Try
                        Marshal.ReleaseComObject(job)
                        job = Nothing
                        ' The limit is checked after the job has been released, so each job object
                        ' gets released even when this is the last one.
                        If jobCount > maxNumberOfJobs Then Exit For
                        Threading.Thread.Sleep(1)
                    Next
                    logCache = Nothing
                Catch ex1 As Exception
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.fmf(250436) & ex1.Message)
                End Try
                ' The manager is released only after both the volume loop and the job loop have
                ' finished.
                Marshal.ReleaseComObject(manager)
                manager = Nothing
            End If
            ' These two fixed pairs are sent on every call, even when the compatibility check
            ' failed or nothing was found.
            values.Add(StringTable.fmf(39642), StringTable.fmf(123652))
            values.Add(StringTable.fmf(250485), StringTable.fmf(39638))
            ' The job list is serialized to JSON and gzipped only when at least one recent job was
            ' collected. Otherwise its key is left out.
            If backups.Count > 0 Then
                Dim serializer As New JsonSerializer
                values.Add(StringTable.fmf(250478), StringUtilities.GzipString(serializer.GetJson(backups)))
            End If
            ' The values are wrapped as an inventory command and handed to the local command
            ' processor. Its Boolean result becomes the return value.
            Dim command As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, values, "")
            Dim responses As List(Of String) = Nothing
            CollectBackupHistory = QUALAVEX.AgentCommands.ProcessIncomingCommands(command, responses)
            values = Nothing
        Catch ex As Exception
            ' After an unexpected failure, partial data is discarded, and only the first fixed
            ' pair is sent.
            values.Clear()
            values.Add(StringTable.fmf(39642), StringTable.fmf(123652))
            Dim command As String = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, values, "")
            Dim responses As List(Of String) = Nothing
            CollectBackupHistory = QUALAVEX.AgentCommands.ProcessIncomingCommands(command, responses)
            values = Nothing
            ' The send result is overwritten, so this path always returns False.
            CollectBackupHistory = False
        End Try
    End Function

End Module
End Namespace
