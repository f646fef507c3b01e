Imports System.ServiceProcess
Imports System.Threading
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Namespace QUALAVEX
''' <summary>
''' Brings local dependency files in line with a list received as XML. Each row names a file and
''' folder, an expected version and MD5 hash, an optional service and process, and download sources.
''' ParseDependancys walks the rows and hands each to CheckDepFile, which decides whether the file
''' is missing or stale and, if so, calls GetDepFile. GetDepFile stops the row's service and
''' process, downloads the file (alternate URL first, then the agent channel with retries), checks
''' it against the hash and restarts the service. FailedDep is cleared at the start of each parse
''' and set by any row that still fails its check, so it reflects only the latest list.
''' </summary>
Module modDependancy
    ''' <summary>
    ''' Reset by ParseDependancys and set by GetDepFile, so it holds the outcome of the most recent
    ''' parse only.
    ''' </summary>
    Public FailedDep As Boolean
    ''' <summary>
    ''' opens the xml file of dependancies and parses into a Dependancy Collection
    ''' </summary>
    Public Sub ParseDependancys(DepString As String)
        Try
            FailedDep = False
            Using ds As New DataSet()
                Using xmlreader As New StringReader(DepString)
                    ' ReadSchema applies an inline schema if the XML carries one; only the rows of
                    ' the first table are processed.
                    ds.ReadXml(xmlreader, XmlReadMode.ReadSchema)
                    xmlreader.Close()
                    If ds IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                        LogError.LogAgentEvent(WTEventType.Information, 3, " Recieved List of Dependancies:" & ds.Tables(0).Rows.Count)
                        ' CheckDepFile catches its own errors, so one bad row does not stop the
                        ' remaining rows from being checked.
                        For Each rs In ds.Tables(0).Rows
                            CheckDepFile(DirectCast(rs, DataRow))
                        Next
                    End If
                End Using
            End Using
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modDependancy - ParseDependancys(DepString: ""{0}"")", DepString)
            LogError.LogAgentEvent(WTEventType.Information, 1, "Parse Dependancy Error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' checks to see if the file needs to be updated or downloaded 
    ''' </summary>
    ''' <param name="rs">row of the dependancies</param>
    Public Function CheckDepFile(rs As DataRow) As Boolean
        Try
            Dim bDownload As Boolean = False
            ' Location may contain environment variables, which are expanded here. For example,
            ' "%ProgramFiles%\Tool" with "a.dll" becomes the full path of a.dll in that folder.
            Dim basePath As String = SystemCmds.ExpandEnvironment(String.Format("{0}\{1}", rs("Location"), rs("FileName")))
            If IO.File.Exists(basePath) Then
                ' When ForceLocalDependencies is set, an existing file is kept as it is; a missing
                ' file is still downloaded.
                If DebugFunctions.EvvaLinPropertyExists("ForceLocalDependencies", "") Then
                    'need to see if we have overridden dependency here.
                    traceSvc.WriteTrace("Skipping file ""{0}"" in modDependancy - CheckDepFile. ForceLocalDependencies is ON.", rs("FileName"))
                    LogError.LogAgentEvent(WTEventType.Information, 2, String.Format("Skipping dependency file ""{0}"". ForceLocalDependencies is ON.", rs("FileName")))
                Else
                    Dim verInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(basePath)
                    If Not String.IsNullOrEmpty(rs("Version").ToString()) AndAlso verInfo.FileVersion IsNot Nothing AndAlso rs("Version").ToString() <> verInfo.FileVersion.Replace(",", ".").Replace(" ", "") Then
                        bDownload = True
                    End If
                    ' The expected hash is uppercased before comparing it with EvvaLinHashFile's
                    ' result; an empty hash skips the check.
                    If Not String.IsNullOrEmpty(rs("MD5Hash").ToString) AndAlso rs("MD5Hash").ToString.ToUpperInvariant <> Main.EvvaLinHashFile(basePath) Then
                        bDownload = True
                    End If
                End If
            Else
                bDownload = True
            End If
            ' lt_nolabvnc vetoes any download of these two files, whatever the checks above
            ' decided; names are compared case-insensitively.
            If rs("Filename").ToString.ToLower.Equals("labvnc.exe") OrElse rs("Filename").ToString.ToLower.Equals("vnchooks.dll") Then
                If DebugFunctions.EvvaLinPropertyExists("lt_nolabvnc", "") Then
                    bDownload = False
                End If
            End If
            If bDownload Then
                GetDepFile(rs)
            End If
        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modDependancy - CheckDepFile")
            LogError.LogAgentEvent(WTEventType.Information, 1, String.Format("Check Dependancy Error: {0}", ex.Message))
        End Try
    End Function

    Private Sub getDepFileWithRetry(dependencyRow As DataRow, localDestination As String)
        Dim retryCount = 0
        Dim success As Boolean = False
        ' Makes up to six attempts, with a 10 second pause after each failure including the last.
        ' A total failure therefore takes about a minute plus the time of the calls themselves.
        While Not success And retryCount < 6
            retryCount += 1
            success = AgentCommunications.GetDependancyFile(dependencyRow("DependancyID").ToString, localDestination)
            If Not success Then
                Thread.Sleep(10000)
            End If
        End While
        If Not success Then
            LogError.LogAgentEvent(WTEventType.Information, 1, String.Format("Failed to get Dependancy: {0}  {1}", dependencyRow("DependancyID"), SystemCmds.ExpandEnvironment(String.Format("{0}\{1}", dependencyRow("Location"), dependencyRow("FileName")))))
        End If
    End Sub

    ''' <summary>
    ''' kills the process, get the file and starts the service back up
    ''' </summary>
    ''' <param name="dependencyRow">dependance collection item needing to be updated</param>
    Public Sub GetDepFile(dependencyRow As DataRow)
        Try
            LogError.LogAgentEvent(WTEventType.Information, 3, String.Format(" Getting Dependancies {0} MD5: {1}", dependencyRow("FileName"), dependencyRow("MD5Hash")))
            Dim zipTarget As String
            ' A named service is stopped before the file is replaced and started again at the end.
            ' The value "EvteNo" maps to the service named by Main.LTServiceMonName.
            If dependencyRow("Service").ToString <> "" Then
                If dependencyRow("Service") = "EvteNo" Then
                    Processes.RunProcess("CMD.exe", String.Format(" /c NET Stop ""{0}""", Main.LTServiceMonName), 0, "", True, "", "", "", False)
                Else
                    ' Quotes are stripped from the name so that it can be wrapped in quotes for
                    ' NET without breaking the command line.
                    Processes.RunProcess("CMD.exe", String.Format(" /c NET Stop ""{0}""", dependencyRow("Service").ToString.Replace("""", "")), 0, "", True, "", "", "", False)
                End If
                ' Pauses after the stop command so it can take effect before the process is killed
                ' and the file replaced.
                System.Threading.Thread.Sleep(2000)
            End If


            If dependencyRow("Process").ToString <> "" Then
                ' The value "selmeto" ends all tray programs through Main instead of killing a
                ' single named process.
                If dependencyRow("Process") = "selmeto" Then
                    Main.EndAllTrayPrograms()
                Else
                    Processes.KillProcess(dependencyRow("Process").ToString.ToLower)
                End If
                System.Threading.Thread.Sleep(1000)
            End If

            If (Not System.IO.Directory.Exists(SystemCmds.ExpandEnvironment(dependencyRow("Location").ToString))) Then
                System.IO.Directory.CreateDirectory(SystemCmds.ExpandEnvironment(dependencyRow("Location").ToString))
            End If
            zipTarget = SystemCmds.ExpandEnvironment(String.Format("{0}\{1}", dependencyRow("Location"), dependencyRow("FileName")))
            ' A non-null, non-empty AltURL is tried first as AltURL/FileName. Any status that does
            ' not start with "OK" falls back to the agent download with retries.
            If (Not dependencyRow.IsNull("AltURL")) AndAlso dependencyRow("AltURL").ToString() <> String.Empty Then
                Dim status = AgentCommunications.GetRemoteFile(String.Format("{0}/{1}", dependencyRow("AltURL"), dependencyRow("FileName")), zipTarget, False)
                If Not status.StartsWith("OK") Then
                    'Fall Back to default if AltURL fails
                    LogError.LogAgentEvent(WTEventType.Information, 1, String.Format("Failed to get Alt Dependancy, doing main call: {0} {1}/{2}  {3}", dependencyRow("DependancyID"), dependencyRow("AltURL"), dependencyRow("FileName"), zipTarget))
                    getDepFileWithRetry(dependencyRow, zipTarget)
                End If
            Else
                getDepFileWithRetry(dependencyRow, zipTarget)
            End If

            ' AndAlso binds tighter than OrElse, so the check fails when the file is missing, or
            ' when a hash is given and differs. A failure is logged and sets FailedDep, but the
            ' service is still started again below.
            If Not IO.File.Exists(SystemCmds.ExpandEnvironment(String.Format("{0}\{1}", dependencyRow("Location"), dependencyRow("FileName")))) OrElse dependencyRow("MD5Hash").ToString <> "" AndAlso dependencyRow("MD5Hash").ToString.ToUpper <> Main.EvvaLinHashFile(SystemCmds.ExpandEnvironment(String.Format("{0}\{1}", dependencyRow("Location"), dependencyRow("FileName")))) Then
                LogError.LogAgentEvent(WTEventType.Information, 1, String.Format("Failed to check Dependancy: {0}  {1}", dependencyRow("DependancyID"), SystemCmds.ExpandEnvironment(String.Format("{0}\{1}", dependencyRow("Location"), dependencyRow("FileName")))))
                FailedDep = True
            End If

            ' Starting the service mirrors the stop step above and uses the same "EvteNo" name
            ' mapping.
            If dependencyRow("Service").ToString <> "" Then
                If dependencyRow("Service") = "EvteNo" Then
                    Processes.RunProcess("CMD.exe", String.Format(" /c NET Start ""{0}""", Main.LTServiceMonName), 0, "", True, "", "", "", False)
                Else
                    Processes.RunProcess("CMD.exe", String.Format(" /c NET Start ""{0}""", dependencyRow("Service").ToString.Replace("""", "")), 0, "", True, "", "", "", False)
                End If
            End If


        Catch ex As Exception
            traceSvc.WriteTraceException(ex, "General error in modDependancy - GetDepFile")
            LogError.LogAgentEvent(WTEventType.Information, 1, "Get Dependancy Error:" & ex.Message)
        End Try
    End Sub

End Module
End Namespace
