''' <summary>
''' Uploads a file from under the configured base path to a TFTP server under the same remote name.
''' It returns True only when PutFile completes without throwing; errors are logged and give False.
''' </summary>
Module TftpUploader
    Private pendingFiles As ArrayList

    Public Function UploadFile(ByVal FileName As String, ByVal Server As String) As Boolean
        Dim myResult = False
        Try
            Using ftp = New nsoftware.IPWorks.Tftp(Diagnostics2.ComponentHost.Container)
                ftp.LocalFile = SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & "\" & FileName)
                ftp.RemoteFile = FileName
                ftp.TFTPServer = Server
                ftp.PutFile()
                myResult = True
            End Using
        Catch ex As Exception
            AgentMaintenance.WriteLog("Function - TransferFile: " & ex.Message, False, False)
        End Try
        Return myResult
    End Function

End Module
