' Stand-in for the Windows BITS service, which Linux does not have: the job manager and the jobs
' behind the interfaces Interop.BITS.vb declares, with the members it calls. QUALAVEX.exe compiles
' this file into BitsJobHelper. The job table lives as long as the program; a resumed job downloads
' its file with the framework's HTTP client before Resume returns.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices

Partial Friend Module BitsJobHelper
    ''' <summary>
    ''' The BITS job manager over the program's job table.
    ''' </summary>
    Public Class BackgroundCopyManager
        Implements IBackgroundCopyManager

        Private Shared ReadOnly jobs As New Dictionary(Of Guid, TransferJob)

        ''' <summary>
        ''' A new download job, suspended until Resume; BITS gives its id.
        ''' </summary>
        Public Sub CreateJob(displayName As String, flags As JobCreationFlag, ByRef id As Guid, ByRef job As IJob) Implements IBackgroundCopyManager.CreateJob
            Dim created As New TransferJob()
            id = Guid.NewGuid()
            SyncLock jobs
                jobs(id) = created
            End SyncLock
            created.Id = id
            job = created
        End Sub

        ''' <summary>
        ''' The job of the table, a COMException (BG_E_NOT_FOUND) for an id it does not hold.
        ''' </summary>
        Public Sub GetJob(ByRef id As Guid, ByRef job As IJob) Implements IBackgroundCopyManager.GetJob
            SyncLock jobs
                Dim found As TransferJob = Nothing
                If Not jobs.TryGetValue(id, found) Then Throw New COMException("The requested job was not found.", &H80200001)
                job = found
            End SyncLock
        End Sub

        ' The members the program does not call do nothing.
        Public Sub EnumJobs(p0 As UInteger, ByRef p1 As IJobEnumerator) Implements IBackgroundCopyManager.EnumJobs : End Sub
        Public Sub GetErrorDescription(p0 As Integer, p1 As UInteger, ByRef p2 As String) Implements IBackgroundCopyManager.GetErrorDescription : End Sub

        ''' <summary>
        ''' A download job of one file. Complete takes it out of the table.
        ''' </summary>
        Private Class TransferJob
            Implements IJob

            Public Id As Guid
            Private remoteName, localName, proxy, errorText As String
            Private state As BG_JOB_STATE = BG_JOB_STATE.BG_JOB_STATE_SUSPENDED
            Private progress As JobProgress
            Private times As JobTimestamps

            Public Sub New()
                times.CreationTime.SignedTicks = Date.Now.ToFileTime()
                times.ModificationTime = times.CreationTime
            End Sub

            Private Sub SetState(value As BG_JOB_STATE)
                state = value
                times.ModificationTime.SignedTicks = Date.Now.ToFileTime()
            End Sub

            Public Sub AddFile(remote As String, local As String) Implements IJob.AddFile
                remoteName = remote
                localName = local
                progress.FilesTotal = 1
            End Sub

            ''' <summary>
            ''' Downloads the file to its local name: TRANSFERRED when done, else ERROR with the
            ''' reason as the error description.
            ''' </summary>
            Public Sub [Resume]() Implements IJob.Resume
                SetState(BG_JOB_STATE.BG_JOB_STATE_TRANSFERRING)
                Try
                    Using client As New HttpClient(New HttpClientHandler With {.UseProxy = proxy IsNot Nothing, .Proxy = If(proxy Is Nothing, Nothing, New WebProxy(proxy))})
                        Using response As HttpResponseMessage = client.GetAsync(remoteName).Result
                            response.EnsureSuccessStatusCode()
                            Dim data() As Byte = response.Content.ReadAsByteArrayAsync().Result
                            progress.BytesTotal = CULng(data.Length)
                            File.WriteAllBytes(localName, data)
                            progress.BytesTransferred = progress.BytesTotal
                            progress.FilesTransferred = 1
                        End Using
                    End Using
                    times.CompletionTime.SignedTicks = Date.Now.ToFileTime()
                    SetState(BG_JOB_STATE.BG_JOB_STATE_TRANSFERRED)
                Catch ex As Exception
                    errorText = ex.GetBaseException().Message
                    SetState(BG_JOB_STATE.BG_JOB_STATE_ERROR)
                End Try
            End Sub

            Public Sub Complete() Implements IJob.Complete
                SetState(BG_JOB_STATE.BG_JOB_STATE_ACKNOWLEDGED)
                SyncLock jobs
                    jobs.Remove(Id)
                End SyncLock
            End Sub

            Public Sub GetProgress(ByRef p0 As JobProgress) Implements IJob.GetProgress
                p0 = progress
            End Sub

            Public Sub GetTimes(ByRef p0 As JobTimestamps) Implements IJob.GetTimes
                p0 = times
            End Sub

            Public Sub GetState(ByRef p0 As BG_JOB_STATE) Implements IJob.GetState
                p0 = state
            End Sub

            ''' <summary>
            ''' Why the job failed; Nothing while it has not.
            ''' </summary>
            Public Sub GetErrorDescription(ByRef p0 As String) Implements IJob.GetErrorDescription
                p0 = errorText
            End Sub

            ''' <summary>
            ''' With the Proxy target, the proxy the job downloads through.
            ''' </summary>
            Public Sub SetCredentials(p0 As CredentialTarget, p1 As String, p2 As String) Implements IJob.SetCredentials
                If p0 = CredentialTarget.Proxy Then proxy = p1
            End Sub

            ''' <summary>
            ''' The stand-in runs no program when a job ends.
            ''' </summary>
            Public Sub SetCommandLine(p0 As String) Implements IJob.SetCommandLine
            End Sub

            ' The members the program does not call do nothing.
            Public Sub GetFileNames(p0 As UInteger, ByRef p1 As FileNameSet) Implements IJob.GetFileNames : End Sub
            Public Sub EnumFiles(ByRef p0 As IFileEnumerator) Implements IJob.EnumFiles : End Sub
            Public Sub Suspend() Implements IJob.Suspend : End Sub
            Public Sub Cancel() Implements IJob.Cancel : End Sub
            Public Sub GetJobId(ByRef p0 As Guid) Implements IJob.GetJobId : End Sub
            Public Sub GetJobType(ByRef p0 As JobCreationFlag) Implements IJob.GetJobType : End Sub
            Public Sub GetFile(ByRef p0 As IJobFile) Implements IJob.GetFile : End Sub
            Public Sub GetDisplayName(ByRef p0 As String) Implements IJob.GetDisplayName : End Sub
            Public Sub SetDisplayName(p0 As String) Implements IJob.SetDisplayName : End Sub
            Public Sub GetDescription(ByRef p0 As String) Implements IJob.GetDescription : End Sub
            Public Sub SetPriority(p0 As JobPriority) Implements IJob.SetPriority : End Sub
            Public Sub GetPriority(ByRef p0 As JobPriority) Implements IJob.GetPriority : End Sub
            Public Sub SetRetryDelay(p0 As UInteger) Implements IJob.SetRetryDelay : End Sub
            Public Sub GetRetryDelay(ByRef p0 As UInteger) Implements IJob.GetRetryDelay : End Sub
            Public Sub SetNotifyInterface(p0 As Object) Implements IJob.SetNotifyInterface : End Sub
            Public Sub GetNotifyInterface(ByRef p0 As Object) Implements IJob.GetNotifyInterface : End Sub
            Public Sub SetRetryTimeout(p0 As UInteger) Implements IJob.SetRetryTimeout : End Sub
            Public Sub GetRetryTimeout(ByRef p0 As UInteger) Implements IJob.GetRetryTimeout : End Sub
            Public Sub SetNotifyFlags(p0 As UInteger) Implements IJob.SetNotifyFlags : End Sub
            Public Sub GetNotifyFlags(ByRef p0 As UInteger) Implements IJob.GetNotifyFlags : End Sub
            Public Sub GetErrorCount(ByRef p0 As UInteger) Implements IJob.GetErrorCount : End Sub
            Public Sub GetCredentials(ByRef p0 As CredentialTarget, ByRef p1 As String, ByRef p2 As String) Implements IJob.GetCredentials : End Sub
            Public Sub Reinitialize() Implements IJob.Reinitialize : End Sub
        End Class
    End Class
End Module
