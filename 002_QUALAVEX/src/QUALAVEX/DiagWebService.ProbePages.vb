Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports ICSharpCode.SharpZipLib.Zip
Imports QUALAVEX.Helpers
Imports QUALAVEX.BranoViaLibrary
Imports QUALAVEX.Repositories.InventoryRepo

Namespace QUALAVEX
Partial Public Class DiagWebService

#Region " Private variables "

    Private archivefiles1 As List(Of String)
    Private archivefiles2 As List(Of String)
    Private archivefiles3 As List(Of String)
    Private probewebserver As clsSimpleWebServer
    Private pagetitle As String
    Private pagepath As String

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Every page handler follows the same shape: clear the builder, set the title in pagetitle, call
    ''' AppendPageHead, add the two headings, run the probewebserver action, then call AppendPageFoot. The Do Until True = False loop
    ''' runs its body exactly once, because the body always ends in Return. AppendPageHead must come before the
    ''' headings and AppendPageFoot must come last.
    ''' </summary>
    Private Sub WriteDeviceQueuePage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119050)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ShowDeviceQueue(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteIncreaseDeviceQueuePage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119268)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.IncreaseDeviceQueue(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteResetDeviceQueuePage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119247)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ResetDeviceQueue(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteInitiateDetectionScanPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119187)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.InitiateDetectionScan(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteResetCollectionTrackingPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(118906)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ResetCollectionTracking(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteDeviceInternalsPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(118856)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ShowDeviceInternals(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    ''' <summary>
    ''' Uses the same title as WriteProcessPushEvvaLinPage, which handles the form this page shows.
    ''' </summary>
    Private Sub WritePushEvvaLinFormPage(builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(118803)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ShowEvvaLinPushForm(builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteProcessPushEvvaLinPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(118803)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ShowProcessPushEvvalinForm(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    ''' <summary>
    ''' Shares its title with WriteProcessDetectionPage.
    ''' </summary>
    Private Sub WriteDetectionFormPage(builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119026)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ShowEvvalinDetectionForm(builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteProcessDetectionPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119026)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ShowDetectionForm(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteToggleTransmissionTrackingPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119020)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ToggleTransmissionTracking(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteTransmissionTrackingPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(118984)
            AppendPageHead(builder, False)

            'Main code
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))


            Dim tempStringBuilder As New StringBuilder
            probewebserver.ShowTransmissionTracking(request, builder, False)

            tempStringBuilder.Replace(ob.fvh(61447), ob.fvh(99783))
            builder.AppendLine(tempStringBuilder.ToString)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteTransmissionPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(118953)
            AppendPageHead(builder, False)

            'Main code
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))


            Dim tempStringBuilder As New StringBuilder
            ' Output goes into a separate builder so it can be HTML-encoded as a whole. Its
            ' content then shows as text between the two fixed fragments instead of as markup.
            probewebserver.ShowTransmission(request, tempStringBuilder, False)

            builder.AppendLine(ob.fvh(118913))
            builder.AppendLine(HttpUtility.HtmlEncode(tempStringBuilder.ToString))
            builder.AppendLine(ob.fvh(102931))
            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteResetSyncTimersPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119675)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ResetSyncTimers(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteScanImmediatelyPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119635)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ScanImmediately(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteSendHeartbeatPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119624)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.SendHeartbeat(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    ''' <summary>
    ''' value is passed through unchanged as the switch state. The same page serves both turning the
    ''' setting on and turning it off.
    ''' </summary>
    Private Sub WriteChangeFastTalkPage(request As HttpListenerRequest, builder As StringBuilder, value As Boolean)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119613)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ChangeFastTalk(request, builder, value, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteAdvancedLoggingFormPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119574)
            AppendPageHead(builder, False)

            'Main code
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))


            Dim tempStringBuilder As New StringBuilder
            probewebserver.ShowAdvancedLoggingForm(request, builder, False)

            tempStringBuilder.Replace(ob.fvh(61447), ob.fvh(99783))
            builder.AppendLine(tempStringBuilder.ToString)


            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    ''' <summary>
    ''' Shares its title with WriteAdvancedLoggingFormPage, the form this request processes.
    ''' </summary>
    Private Sub WriteProcessAdvancedLoggingPage(request As HttpListenerRequest, builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119574)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ProcessAdvancedLoggingForm(request, builder, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    ''' <summary>
    ''' Like WriteChangeFastTalkPage, one handler serves both states of the switch.
    ''' </summary>
    Private Sub WriteChangeVerboseLoggingPage(request As HttpListenerRequest, builder As StringBuilder, value As Boolean)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119561)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            'Main code
            probewebserver.ChangeVerboseLogging(request, builder, value, False)

            AppendPageFoot(builder)
            Return
        Loop

    End Sub
    Private Sub WriteTraceDumpPage(builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119779)
            AppendPageHead(builder, False)
            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))

            ' A failed trace dump is reported on the page with the exception message instead of
            ' propagating. The page is still closed by AppendPageFoot.
            Try
                refProbeSystem.PerformTraceDump()
                builder.AppendLine(FormatMessageLine(ob.fvh(119768), False))
            Catch e As Exception
                builder.AppendLine(FormatMessageLine(String.Format(ob.fvh(119718), e.Message), False))
            End Try

            AppendPageFoot(builder)

            Return
        Loop

    End Sub
    Private Sub WriteSSDPFoundDevicesPage(builder As StringBuilder)
        builder.Remove(0, builder.Length)

        Do Until True = False
            pagetitle = ob.fvh(119413)

            AppendPageHead(builder, False)

            builder.AppendLine(FormatHeading(pagepath, 1))
            builder.AppendLine(FormatHeading(pagetitle, 2))
            Dim tempStringBuilder As New StringBuilder
            ' Device output is built on its own so the Replace below touches only this content,
            ' not the page header already in builder.
            probewebserver.ShowSSDPFoundDevices(tempStringBuilder, False)

            tempStringBuilder.Replace(ob.fvh(61447), ob.fvh(99783))
            builder.AppendLine(tempStringBuilder.ToString)

            AppendPageFoot(builder)

            Return
        Loop

    End Sub
    ''' <summary>
    ''' Builds the log archive in memory and returns its bytes. Names from archivefiles1, archivefiles2 and archivefiles3 go in
    ''' first, then the files found by the two directory patterns that those lists do not already
    ''' name.
    ''' </summary>
    Private Function BuildLogArchive() As Byte()
        Dim zipListing As New List(Of String)
        zipListing.AddRange(archivefiles1)
        zipListing.AddRange(archivefiles2)
        zipListing.AddRange(archivefiles3)

        Dim fileListing As List(Of String) = Directory.GetFiles(SystemCmds.ExpandEnvironment(Settings.BasePath), ob.fvh(113804)).ToList()
        Dim exeFileListing As List(Of String) = Directory.GetFiles(SystemCmds.ExpandEnvironment(Settings.BasePath), ob.fvh(114550)).ToList()

        Dim fullListing As List(Of String) = New List(Of String)
        For Each file In fileListing
            Dim fileInfo As New FileInfo(file)
            ' The match is on the lowercased file name, so archivefiles1, archivefiles2 and archivefiles3 must hold lowercase
            ' names. A mixed-case entry would let the same file in twice, once from the list and
            ' once from the scan.
            If Not archivefiles1.Contains(fileInfo.Name.ToLower()) AndAlso Not archivefiles2.Contains(fileInfo.Name.ToLower()) AndAlso Not archivefiles3.Contains(fileInfo.Name.ToLower()) Then fullListing.Add(file)
        Next
        For Each exeFile In exeFileListing
            Dim fileInfo2 As New FileInfo(exeFile)
            If Not archivefiles1.Contains(fileInfo2.Name.ToLower()) AndAlso Not archivefiles2.Contains(fileInfo2.Name.ToLower()) AndAlso Not archivefiles3.Contains(fileInfo2.Name.ToLower()) Then fullListing.Add(exeFile)
        Next

        If fullListing.Count > 0 Then
            zipListing.AddRange(fullListing)
        End If

        Using outputStream As New MemoryStream()
            Using zipStream As New ZipOutputStream(outputStream)
                ' Level 9 is the highest compression in SharpZipLib's 0 to 9 range. It trades CPU
                ' time for a smaller archive.
                zipStream.SetLevel(9)

                For Each f In zipListing
                    'remove quotes if path has spaces
                    f = SystemCmds.ExpandEnvironment(f.Trim(""""c))

                    'check if file exists
                    If Not File.Exists(f) Then
                        ' If the name does not resolve as given, it is retried against Settings.BasePath.
                        ' Entries that resolve neither way are skipped silently, so one missing
                        ' file does not stop the archive.
                        Dim combinedPath As String = SystemCmds.ExpandEnvironment(String.Format(ob.fvh(4352), Settings.BasePath, f))
                        If Not File.Exists(combinedPath) Then
                            Continue For
                        End If
                        f = combinedPath
                    End If

                    If File.Exists(f) Then

                        Dim filePath As New FileInfo(f)
                        Dim fileName As String = filePath.Name

                        ' Content is read as text and re-encoded as ASCII. Any character outside
                        ' ASCII is stored as '?', so the archived copy can differ from the file on
                        ' disk.
                        Dim fileAsString As String = File.ReadAllText(f)
                        Dim fileBytes As Byte() = Encoding.ASCII.GetBytes(fileAsString)

                        ' Only the file name is kept, so the archive is flat. Two paths with the
                        ' same name in different folders produce two entries with the same name.
                        Dim entry As New ZipEntry(ZipEntry.CleanName(fileName))
                        entry.DateTime = File.GetLastWriteTime(f)
                        ' The declared size is the length of the re-encoded bytes, which is
                        ' exactly what is written next.
                        entry.Size = fileBytes.LongLength

                        zipStream.PutNextEntry(entry)
                        zipStream.Write(fileBytes, 0, fileBytes.Length)
                        zipStream.CloseEntry()
                    End If
                Next
            End Using

            ' This runs after the zip stream's Using block has ended, so the archive is complete
            ' when copied. MemoryStream.ToArray still works after the stream is closed.
            Return outputStream.ToArray()
        End Using

    End Function
    Private Function GetSettingsListsReport(Optional showAllValues As Boolean = False) As String
        Dim builder As StringBuilder = New StringBuilder
        Dim collection As NameValueCollection = New NameValueCollection()

        ' GetSettingsReportData fills the collection. When it returns False, only an error block is rendered.
        If Not InventoryStore.GetSettingsReportData(False, collection) Then
            builder.AppendLine(FormatMessageLine(ob.fvh(120314), True))
        Else
            builder.AppendLine(ob.fvh(99783))

            If showAllValues Then
                For index = 0 To collection.Count - 1
                    ' Debug view: every key is shown with its value URL-decoded, in collection
                    ' order.
                    builder.AppendLine(FormatPropertyLine(collection.Keys(index), HttpUtility.UrlDecode(collection(index)), True, True))
                Next
            Else
                ' This list is reused by every section below and cleared before each one.
                Dim stringList1 = New List(Of String)
                ' A section is emitted only when its key is present. Absent keys leave no trace on
                ' the page.
                If collection(ob.fvh(119378)) IsNot Nothing Then
                    builder.Append(ob.fvh(119377))
                    stringList1.Clear()
                    ' Outer colons are trimmed before splitting. For example, ":b:a:" becomes
                    ' "b:a", then ["b","a"], and "a" is written before "b" after sorting. An inner
                    ' "::" still yields an empty item, which sorts first.
                    If HttpUtility.UrlDecode(collection(ob.fvh(119378))).Trim(":"c).Length > 0 Then
                        stringList1.AddRange(HttpUtility.UrlDecode(collection(ob.fvh(119378))).Trim(":"c).Split(":"c))
                    End If

                    If stringList1.Count > 0 Then
                        stringList1.Sort()
                        For Each value In stringList1
                            builder.Append($"{value}{FormatLineBreaks(1)}{ob.fvh(748)}")
                        Next

                        ' Dropping the last two characters assumes the separator appended after
                        ' each value is exactly two characters long. Changing that separator means
                        ' changing this count too.
                        builder.Remove(builder.Length - 2, 2)
                    Else
                        ' A present but blank value, such as ":" or "", shows this placeholder
                        ' instead of an empty list.
                        builder.Append(ob.fvh(119329))
                    End If

                    builder.AppendLine(ob.fvh(119326))
                End If

                If collection(ob.fvh(119301)) IsNot Nothing Then
                    builder.Append(ob.fvh(119304))
                    stringList1.Clear()
                    If HttpUtility.UrlDecode(collection(ob.fvh(119301))).Trim(":"c).Length > 0 Then
                        stringList1.AddRange(HttpUtility.UrlDecode(collection(ob.fvh(119301))).Trim(":"c).Split(":"c))
                    End If

                    If stringList1.Count > 0 Then
                        stringList1.Sort()
                        For Each value In stringList1
                            builder.Append($"{value}{FormatLineBreaks(1)}{ob.fvh(748)}")
                        Next

                        builder.Remove(builder.Length - 2, 2)
                    Else
                        builder.Append(ob.fvh(119518))
                    End If

                    builder.AppendLine(ob.fvh(119326))
                End If

                If collection(ob.fvh(119477)) IsNot Nothing Then
                    builder.Append(ob.fvh(119481))
                    stringList1.Clear()
                    If HttpUtility.UrlDecode(collection(ob.fvh(119477))).Trim(":"c).Length > 0 Then
                        stringList1.AddRange(HttpUtility.UrlDecode(collection(ob.fvh(119477))).Trim(":"c).Split(":"c))
                    End If

                    If stringList1.Count > 0 Then
                        stringList1.Sort()
                        For Each value In stringList1
                            ' This section and the two after it use a different separator from the
                            ' first two sections. The same two-character trim applies to all five.
                            builder.Append(value & ob.fvh(8291))
                        Next

                        builder.Remove(builder.Length - 2, 2)
                    Else
                        builder.Append(ob.fvh(119425))
                    End If

                    builder.AppendLine(ob.fvh(119326))
                End If

                If collection(ob.fvh(120182)) IsNot Nothing Then
                    builder.Append(ob.fvh(120186))
                    stringList1.Clear()
                    If HttpUtility.UrlDecode(collection(ob.fvh(120182))).Trim(":"c).Length > 0 Then
                        stringList1.AddRange(HttpUtility.UrlDecode(collection(ob.fvh(120182))).Trim(":"c).Split(":"c))
                    End If

                    If stringList1.Count > 0 Then
                        stringList1.Sort()
                        For Each value In stringList1
                            builder.Append(value & ob.fvh(8291))
                        Next

                        builder.Remove(builder.Length - 2, 2)
                    Else
                        builder.Append(ob.fvh(120130))
                    End If

                    builder.AppendLine(ob.fvh(119326))
                End If

                If collection(ob.fvh(120115)) IsNot Nothing Then
                    builder.Append(ob.fvh(120119))
                    stringList1.Clear()
                    If HttpUtility.UrlDecode(collection(ob.fvh(120115))).Trim(":"c).Length > 0 Then
                        stringList1.AddRange(HttpUtility.UrlDecode(collection(ob.fvh(120115))).Trim(":"c).Split(":"c))
                    End If

                    If stringList1.Count > 0 Then
                        stringList1.Sort()
                        For Each value In stringList1
                            builder.Append(value & ob.fvh(8291))
                        Next

                        builder.Remove(builder.Length - 2, 2)
                    Else
                        builder.Append(ob.fvh(120064))
                    End If

                    builder.AppendLine(ob.fvh(119326))
                End If
            End If

            builder.AppendLine(ob.fvh(61626))
        End If

        Return builder.ToString()
    End Function
    ''' <summary>
    ''' Renders the stored printer inventory. A null or empty result shows a message instead of a
    ''' table.
    ''' </summary>
    Private Function GetPrintersReport(Optional isJson As Boolean = False) As String
        Dim resultsString As StringBuilder = New StringBuilder

        Dim repo As PrintersRepository = New PrintersRepository(DataFiles.PrintersFile)
        Dim printers = repo.GetPrinters()

        If printers IsNot Nothing AndAlso printers.Any() Then
            resultsString.AppendLine(ob.fvh(99783))

            Dim serializer As New JsonSerializer
            If isJson Then
                ' With isJson, the serializer output passes through StringCipher.Encrypt before HTML encoding.
                ' Otherwise the raw JSON is encoded. Encoding keeps any markup in printer data
                ' from being rendered as HTML.
                resultsString.AppendLine(FormatPropertyLine(ob.fvh(120252), System.Web.HttpUtility.HtmlEncode(Utilities.StringCipher.Encrypt(serializer.GetJson(printers))), True, True))
            Else
                resultsString.AppendLine(FormatPropertyLine(ob.fvh(120218), System.Web.HttpUtility.HtmlEncode(serializer.GetJson(printers)), True, True))
            End If

            resultsString.AppendLine(ob.fvh(61626))
        Else
            resultsString.AppendLine(FormatMessageLine(ob.fvh(120197), True))
        End If

        Return resultsString.ToString()
    End Function

#End Region
End Class
End Namespace
