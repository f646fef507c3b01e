' Refreshes up to four local XML settings files from web addresses stored in the system settings.
' UpdateSystemSettings reads an enable flag and four address slots, and passes every non-empty
' address with its file name to DownloadFileIfModified. That function builds the local path under
' a folder keyed by Settings.MainRegkey and sends a conditional HTTP 1.0 GET based on the local
' file's last write time. On success it replaces the file with the parsed XML. Errors are
' swallowed at both levels, so the only output is a Boolean that UpdateSystemSettings ignores.
Imports System.IO
Imports System.Net
Imports QUALAVEX

Module SettingsUpdater


    ''' <summary>
    ''' Refresh the settings files from their configured addresses
    ''' </summary>
    Public Sub UpdateSystemSettings()
        ' Any failure, such as a slot that is Nothing or a flag that cannot convert, silently ends
        ' the whole refresh, so later slots are skipped.
        Try
            ' Slot 29 gates the refresh, and slots 30 to 33 each hold one address; an empty
            ' address is skipped.
            If CBool(Settings.SystemSettings(29)) Then
                If Settings.SystemSettings(30).ToString() <> "" Then
                    Dim command As String = Settings.SystemSettings(30).ToString()
                    DownloadFileIfModified(command, StringTable.fmf(237191))
                End If
                If Settings.SystemSettings(31).ToString() <> "" Then
                    Dim command As String = Settings.SystemSettings(31).ToString()
                    DownloadFileIfModified(command, StringTable.fmf(237245))
                End If
                If Settings.SystemSettings(32).ToString() <> "" Then
                    Dim command As String = Settings.SystemSettings(32).ToString()
                    DownloadFileIfModified(command, StringTable.fmf(237227))
                End If
                If Settings.SystemSettings(33).ToString() <> "" Then
                    Dim command As String = Settings.SystemSettings(33).ToString()
                    DownloadFileIfModified(command, StringTable.fmf(237217))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Download XML File
    ''' </summary>
    Public Function DownloadFileIfModified(ByRef url As String, fileName As String) As Boolean
        Try
            ' Default If-Modified-Since value, which stays in place when no local copy exists.
            Dim modDate As New Date(1921, 1, 1)
            ' The folder is created before any file check so that the later save has a target
            ' directory.
            If Directory.Exists(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237407))) = False Then
                Directory.CreateDirectory(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237407)))
            End If
            If File.Exists(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237392) & fileName & StringTable.fmf(237386))) = True Then
                ' With an address longer than three characters, the local file's write time
                ' becomes the condition. Otherwise the local copy is deleted, and the request
                ' below still goes out with the default date.
                If url.Length > 3 Then
                    modDate = File.GetLastWriteTime(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237392) & fileName & StringTable.fmf(237386)))
                Else
                    File.Delete(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237392) & fileName & StringTable.fmf(237386)))
                End If
            End If

            Dim request As HttpWebRequest = CType(WebRequest.Create(SystemTasks.ExpandEvvaLinPath(url)), HttpWebRequest)
            request.ProtocolVersion = HttpVersion.Version10
            request.KeepAlive = False
            request.Proxy = CommandBuilder.GetWebProxy()
            ' The server can reply Not Modified for an unchanged file. HttpWebRequest raises that
            ' reply as a WebException, which lands in the outer catch below.
            request.IfModifiedSince = modDate
            request.AllowAutoRedirect = True
            request.AllowWriteStreamBuffering = False
            request.MaximumAutomaticRedirections = 4
            ' A value of -1 removes the limit on response header size.
            request.MaximumResponseHeadersLength = -1
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.UseNagleAlgorithm = True

            ' Timeout is in milliseconds, so this waits 130 seconds.
            request.Timeout = 130 * 1000

            Dim response As WebResponse
            Try
                response = request.GetResponse()

                Try
                    ' The old copy is removed before parsing. If loading or saving then fails, the
                    ' error is swallowed, the file stays gone, and the result below is still True.
                    If File.Exists(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237392) & fileName & StringTable.fmf(237386))) = True Then
                        File.Delete(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237392) & fileName & StringTable.fmf(237386)))
                    End If

                    Dim dom As New Xml.XmlDocument
                    ' With no resolver, external DTDs and entities referenced by the downloaded
                    ' XML are not fetched.
                    dom.XmlResolver = Nothing
                    dom.Load(response.GetResponseStream())
                    dom.Save(SystemTasks.ExpandEvvaLinPath(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237392) & fileName & StringTable.fmf(237386))))
                Catch ex As Exception

                End Try

                DownloadFileIfModified = True

                response.Close()
                response = Nothing
            Catch ex As Exception
                ' Unless the exception message contains a particular string-table text, the local
                ' copy is deleted; when the text matches, the existing file is kept.
                If ex.Message.IndexOf(StringTable.fmf(185259)) = -1 Then
                    If File.Exists(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237392) & fileName & StringTable.fmf(237386))) = True Then
                        File.Delete(SystemTasks.ExpandEvvaLinPath(StringTable.fmf(48960) & Settings.MainRegkey & StringTable.fmf(237392) & fileName & StringTable.fmf(237386)))
                    End If
                End If
                DownloadFileIfModified = False
            End Try

            request.Proxy = Nothing
            request = Nothing

            Return DownloadFileIfModified
        Catch ex As Exception
            ' Failures outside the request, such as being unable to create the folder, end here
            ' with False.
            Return False
        End Try
    End Function

End Module
