' Installs a chosen set of Windows updates through the Windows Update Agent COM API and returns a
' line-by-line text report instead of throwing. A single online search lists both installed and
' missing updates. Missing updates whose UpdateID is in the caller's list are queued into one
' collection, downloaded, and then installed as a batch. The ByRef Reboot flag is raised when the
' installation asks for a restart, and failures are logged and appended to the report.
#Region " Imports "
Imports Microsoft.Win32
Imports SelmeTo.LTLogger.LogWriter
Imports SelmeTo.LOG_EVENTS
Imports WUApiLib
#End Region

Namespace SelmeTo
Module modHotFix

#Region " Public Methods "
    Friend Function InstallHotFixes(HFixGUID As Collections.ArrayList, ByRef Reboot As Boolean) As String
        Dim sHFixes As String = ""
        Try
            Dim HFixTitles As New Collections.ArrayList()
            Dim wuColl As UpdateCollection = CreateObject("Microsoft.Update.UpdateColl")
            Dim wuSess As UpdateSession = CreateObject("Microsoft.Update.Session")
            wuSess.ClientApplicationID = "EvvaLin"
            If Not wuSess Is Nothing Then
                With wuSess.CreateUpdateSearcher
                    .ClientApplicationID = "EvvaLin"
                    .Online = True
                    ' The criteria match both installed and not-installed updates, so
                    ' already-present requested updates can be reported rather than silently
                    ' skipped.
                    Dim wuResult As ISearchResult = .Search("IsInstalled=0 or IsInstalled=1")
                    If wuResult.ResultCode = OperationResultCode.orcSucceeded Then
                        For Each Item As IUpdate In wuResult.Updates
                            ' ArrayList.Contains compares with Equals, so the list must hold
                            ' UpdateID strings in the exact case; an empty list queues nothing and
                            ' ends in "No Updates to Install."
                            If HFixGUID.Contains(Item.Identity.UpdateID) Then
                                If Not Item.IsInstalled Then
                                    Try
                                        ' A failed EULA acceptance is ignored and the update is
                                        ' still queued, so any problem surfaces later as a
                                        ' download or install failure.
                                        Item.AcceptEula()
                                    Catch
                                    End Try
                                    HFixTitles.Add(Item.Title)
                                    ' HFixTitles and wuColl grow in step, so each title line in
                                    ' the report corresponds to one queued update.
                                    wuColl.Add(Item)
                                Else
                                    sHFixes &= Item.Title & " is already installed." & vbCrLf
                                End If
                            End If
                        Next
                    Else
                        sHFixes &= "The update search did not succeed." & vbCrLf
                    End If
                    wuResult = Nothing
                End With
            Else
                sHFixes &= "Could not connect to the Windows Update Server or WSUS Server."
            End If

            ' Also reached when the search did not succeed, which is reported above and then as
            ' nothing to install.
            If wuColl.Count > 0 Then
                Try
                    Dim wuDL As UpdateDownloader = wuSess.CreateUpdateDownloader()
                    wuDL.ClientApplicationID = "EvvaLin"
                    wuDL.Priority = DownloadPriority.dpLow
                    wuDL.Updates = wuColl
                    Dim wuResult As IDownloadResult = wuDL.Download()
                    If wuResult.ResultCode = OperationResultCode.orcSucceeded Then
                        With wuSess.CreateUpdateInstaller
                            .ClientApplicationID = "EvvaLin"
                            .Updates = wuColl
                            ' When the machine already needs a restart, nothing is installed and
                            ' Reboot is left unchanged.
                            If Not .RebootRequiredBeforeInstallation Then
                                Dim wuRes As IInstallationResult = .Install()
                                ' Reboot is only ever set to True here and never reset, so the
                                ' caller's initial value carries through.
                                If wuRes.RebootRequired Then Reboot = True
                                ' Only the batch result is checked, so every queued title gets the
                                ' same message; with two titles and a failed batch, both read
                                ' "could not be installed".
                                If wuRes.ResultCode = OperationResultCode.orcSucceeded Then
                                    For Each sTitle As String In HFixTitles
                                        sHFixes &= sTitle & " downloaded and installed successfully." & vbCrLf
                                    Next
                                Else
                                    For Each sTitle As String In HFixTitles
                                        sHFixes &= sTitle & " downloaded but could not be installed." & vbCrLf
                                    Next
                                End If
                            Else
                                sHFixes &= "Reboot required before Installing Updates." & vbCrLf
                            End If
                        End With
                    Else
                        For Each sTitle As String In HFixTitles
                            sHFixes &= sTitle & " could not be downloaded." & vbCrLf
                        Next
                    End If
                Catch rmt As Exception
                    ' Any download or install exception ends up here and is logged.
                    LogError.LogEvent("Install HotFixes " & rmt.Message, True)
                    ' This hint is appended for any download or install exception, whatever its
                    ' cause.
                    sHFixes &= "For Language Packs the Current Logged in User must be Admin." & vbCrLf
                End Try
            Else
                sHFixes &= "No Updates to Install." & vbCrLf
            End If
            wuSess = Nothing
            HFixTitles = Nothing

            Return sHFixes
        Catch ex As Exception
            LogError.LogEvent("Install HotFixes " & ex.Message, True)
            sHFixes &= "Error Occurred: " & ex.Message & vbCrLf
        End Try


        ' Reached only after the outer catch, returning whatever was reported before the error
        ' plus the error line.
        Return sHFixes
    End Function

#End Region

End Module
End Namespace
