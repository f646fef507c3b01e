' Tracks Background Intelligent Transfer Service (BITS) download jobs and reacts when they finish.
' The COM interfaces, enums and structures below describe the native shapes that the calls marshal
' to. CreateTransferJob creates a job, sets its credentials and file, starts it, and records its
' GUID with a number in the registry. GetJobStatusReport turns one job's progress into a
' pipe-separated line. ProcessPendingJobs reads the same registry key back, completes errored or
' transferred jobs, runs the recorded script for transferred ones, and deletes each record it has
' handled.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Partial Friend Module BitsJobHelper
    ''' <summary>
    ''' No values are given, so the members number 0 through 8 in declaration order. ToString yields
    ''' the member name, which the status report and the script variables use. ProcessPendingJobs
    ''' acts only on BG_JOB_STATE_ERROR (4) and BG_JOB_STATE_TRANSFERRED (6).
    ''' </summary>
    Public Enum BG_JOB_STATE
        BG_JOB_STATE_QUEUED
        BG_JOB_STATE_CONNECTING
        BG_JOB_STATE_TRANSFERRING
        BG_JOB_STATE_SUSPENDED
        BG_JOB_STATE_ERROR
        BG_JOB_STATE_TRANSIENT_ERROR
        BG_JOB_STATE_TRANSFERRED
        BG_JOB_STATE_ACKNOWLEDGED
        BG_JOB_STATE_CANCELLED
    End Enum
    ''' <summary>
    ''' A ComImport interface is called by vtable slot, in declaration order. Reordering, adding or
    ''' removing a declaration changes which native method each call reaches. None of these methods
    ''' use PreserveSig, so a failing HRESULT comes back as a COMException instead of a return
    ''' value.
    ''' </summary>
    <ComImport(), _
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
    Guid("5CE34C0D-0DC9-4C1F-897C-DAA1B78CEE7C")> _
    Public Interface IBackgroundCopyManager
        ''' <summary>
        ''' The Guid is passed ByRef so the native side can write the job's id back.
        ''' CreateTransferJob saves and returns whatever value it holds after this call.
        ''' </summary>
        Sub CreateJob(<MarshalAs(UnmanagedType.LPWStr)> _
         ByVal p0 As String, ByVal p1 As JobCreationFlag, ByRef p2 As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef p3 As IJob)
        Sub GetJob(ByRef p0 As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef p1 As IJob)
        Sub EnumJobs(ByVal p0 As UInt32, <MarshalAs(UnmanagedType.Interface)> ByRef p1 As IJobEnumerator)
        ''' <summary>
        ''' UnmanagedType.Error marshals the Int32 as an HRESULT.
        ''' </summary>
        Sub GetErrorDescription(<MarshalAs(UnmanagedType.Error)> ByVal p0 As Int32, ByVal p1 As UInt32, <MarshalAs(UnmanagedType.LPWStr)> ByRef p2 As String)
    End Interface
    <ComImport(), _
     Guid("97EA99C7-0186-4AD4-8DF9-C5B4E0ED6B22"), _
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IJobRegistry
        Sub AddJob(<MarshalAs(UnmanagedType.Interface)> ByVal p0 As IJob)
        Sub AttachFile(<MarshalAs(UnmanagedType.Interface)> ByVal p0 As IJob, <MarshalAs(UnmanagedType.Interface)> ByVal p1 As IJobFile)
        Sub RemoveFileAt(<MarshalAs(UnmanagedType.Interface)> ByVal p0 As IJob, ByVal p1 As UInt32)
    End Interface
    <ComImport(), _
     Guid("19C613A0-FCB8-4F28-81AE-897C3D078F81"), _
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IJobFile
        Sub GetError(ByRef p0 As ErrorContext, <MarshalAs(UnmanagedType.Error)> ByRef p1 As Int32)
        Sub GetJobDescriptor(<MarshalAs(UnmanagedType.Interface)> ByRef p0 As IJobDescriptor)
        Sub GetLocalName(ByVal p0 As UInt32, <MarshalAs(UnmanagedType.LPWStr)> ByRef p1 As String)
        Sub GetRemoteName(ByVal p0 As UInt32, <MarshalAs(UnmanagedType.LPWStr)> ByRef p1 As String)
        Sub GetTempFileName(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
    End Interface
    <ComImport(), _
     Guid("01B7BD23-FB88-4A77-8490-5891D3E4653A"), _
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IJobDescriptor
        Sub GetDisplayName(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        Sub GetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        Sub GetSizeInfo(ByRef p0 As JobSizeInfo)
    End Interface
    ''' <summary>
    ''' Of these methods, the shown code calls SetCommandLine, SetCredentials, AddFile, Resume,
    ''' GetState, GetProgress, GetTimes, GetErrorDescription and Complete. Their positions here fix
    ''' the slots they use.
    ''' </summary>
    <ComImport(), _
     Guid("37668D37-507E-4160-9316-26306D150B12"), _
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IJob
        Sub GetFileNames(ByVal p0 As UInt32, ByRef p1 As FileNameSet)
        Sub AddFile(<MarshalAs(UnmanagedType.LPWStr)> ByVal p0 As String, _
                                        <MarshalAs(UnmanagedType.LPWStr)> ByVal p1 As String)
        Sub EnumFiles(<MarshalAs(UnmanagedType.Interface)> ByRef p0 As IFileEnumerator)
        Sub Suspend()
        Sub [Resume]()
        Sub Cancel()
        Sub Complete()
        Sub GetJobId(ByRef p0 As Guid)
        Sub GetJobType(ByRef p0 As JobCreationFlag)
        Sub GetProgress(ByRef p0 As JobProgress)
        Sub GetTimes(ByRef p0 As JobTimestamps)
        Sub GetState(ByRef p0 As BG_JOB_STATE)
        Sub GetFile(<MarshalAs(UnmanagedType.Interface)> ByRef p0 As IJobFile)
        Sub GetDisplayName(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        Sub SetDisplayName(<MarshalAs(UnmanagedType.LPWStr)> ByVal p0 As String)
        Sub GetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        Sub SetCommandLine(<MarshalAs(UnmanagedType.LPWStr)> ByVal p0 As String)
        Sub GetErrorDescription(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        Sub SetPriority(ByVal p0 As JobPriority)
        Sub GetPriority(ByRef p0 As JobPriority)
        Sub SetRetryDelay(ByVal p0 As UInt32)
        Sub GetRetryDelay(ByRef p0 As UInt32)
        Sub SetNotifyInterface(<MarshalAs(UnmanagedType.IUnknown)> ByVal p0 As Object)
        Sub GetNotifyInterface(<MarshalAs(UnmanagedType.IUnknown)> ByRef p0 As Object)
        Sub SetRetryTimeout(ByVal p0 As UInt32)
        Sub GetRetryTimeout(ByRef p0 As UInt32)
        Sub SetNotifyFlags(ByVal p0 As UInt32)
        Sub GetNotifyFlags(ByRef p0 As UInt32)
        Sub GetErrorCount(ByRef p0 As UInt32)
        Sub SetCredentials(ByVal p0 As CredentialTarget, <MarshalAs(UnmanagedType.LPWStr)> ByVal p1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal p2 As String)
        Sub GetCredentials(ByRef p0 As CredentialTarget, <MarshalAs(UnmanagedType.LPWStr)> ByRef p1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByRef p2 As String)
        Sub Reinitialize()
    End Interface

    ''' <summary>
    ''' A derived ComImport interface does not inherit its base's vtable layout in .NET, so the base
    ''' methods are declared again with Shadows before the added ones. Each declaration takes the
    ''' next slot, overloads included, so this list must keep its order.
    ''' </summary>
    <ComImport(), _
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
    Guid("54B50739-686F-45EB-9DFF-D6A9A0FAA9AF")> _
    Interface IJobExtended
        Inherits IJob
        Shadows Sub GetFileNames(ByVal p0 As UInt32, <MarshalAs(UnmanagedType.LPArray)> ByVal p1() As FileNameEntry)
        Shadows Sub AddFile(<MarshalAs(UnmanagedType.LPWStr)> ByVal p0 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal p1 As String)
        Shadows Sub EnumFiles(<MarshalAs(UnmanagedType.Interface)> ByRef p0 As IFileEnumerator)
        Shadows Sub Suspend()
        Shadows Sub [Resume]()
        Shadows Sub Cancel()
        Shadows Sub Complete()
        Shadows Sub GetJobId(ByRef p0 As Guid)
        Shadows Sub GetJobType(ByRef p0 As JobCreationFlag)
        Shadows Sub GetProgress(ByRef p0 As JobProgress)
        Shadows Sub GetTimes(ByRef p0 As FileTimestamps)
        Shadows Sub GetState(ByRef p0 As BG_JOB_STATE)
        Shadows Sub GetFile(<MarshalAs(UnmanagedType.Interface)> ByRef p0 As IJobFile)
        Shadows Sub GetDisplayName(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        Shadows Sub SetDisplayName(<MarshalAs(UnmanagedType.LPWStr)> ByVal p0 As String)
        Shadows Sub GetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        Shadows Sub SetCommandLine(<MarshalAs(UnmanagedType.LPWStr)> ByVal p0 As String)
        Shadows Sub GetErrorDescription(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        Shadows Sub SetPriority(ByVal p0 As JobPriority)
        Shadows Sub GetPriority(ByRef p0 As JobPriority)
        Shadows Sub SetNotifyFlags(<MarshalAs(UnmanagedType.U4)> ByVal p0 As NotifyFlags)
        Shadows Sub GetRetryDelay(ByRef p0 As UInt32)
        Shadows Sub SetNotifyInterface(<MarshalAs(UnmanagedType.IUnknown)> ByVal p0 As Object)
        Shadows Sub GetNotifyInterface(<MarshalAs(UnmanagedType.IUnknown)> ByRef p0 As Object)
        Shadows Sub SetRetryTimeout(ByVal p0 As UInt32)
        Shadows Sub GetRetryTimeout(ByRef p0 As UInt32)
        Shadows Sub SetNotifyFlags(ByVal p0 As UInt32)
        Shadows Sub GetNotifyFlags(ByRef p0 As UInt32)
        Shadows Sub GetErrorCount(ByRef p0 As UInt32)
        Shadows Sub SetCredentials(ByVal p0 As CredentialTarget, <MarshalAs(UnmanagedType.LPWStr)> ByVal p1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal p2 As String)
        Shadows Sub GetCredentials(ByRef p0 As CredentialTarget, <MarshalAs(UnmanagedType.LPWStr)> ByRef p1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByRef p2 As String)
        Shadows Sub Reinitialize()
        ''' <summary>
        ''' The methods from here on follow the redeclared base methods. Of them, only
        ''' SetCredentialSetting is called in this file.
        ''' </summary>
        Sub AddFileWithNames(<[In]()> <MarshalAs(UnmanagedType.LPWStr)> ByVal p0 As String, <[In]()> <MarshalAs(UnmanagedType.LPWStr)> ByVal p1 As String)
        Sub GetFileNameStrings(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String, <MarshalAs(UnmanagedType.LPWStr)> ByRef p1 As String)
        Sub GetByteCounts(<Out()> ByRef p0 As ByteCounters)
        Sub GetHandleValue(<[In]()> <Out()> ByVal p0 As System.IntPtr, ByRef p1 As System.UInt64)
        Sub RemoveFile(<[In]()> <MarshalAs(UnmanagedType.LPWStr)> ByVal p0 As String)
        Sub GetOwnerName(<MarshalAs(UnmanagedType.LPWStr)> ByRef p0 As String)
        ''' <summary>
        ''' ByRef with In marshals the structure as a pointer into native memory, and no changes are
        ''' copied back.
        ''' </summary>
        Sub SetCredentialSetting(<[In]()> ByRef p0 As CredentialSetting)
        Sub SetAuthScheme(ByVal p0 As AuthTarget, ByVal p1 As AuthScheme)
    End Interface

    <ComImport(),
     Guid("CA51E165-C365-424C-8D41-24AAA4FF3C40"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IFileEnumerator
        ''' <summary>
        ''' Next asks for up to p0 items, and p2 receives how many were actually returned.
        ''' </summary>
        Sub [Next](ByVal p0 As UInt32, <MarshalAs(UnmanagedType.Interface)> ByRef p1 As IJobDescriptor, ByRef p2 As UInt32)
        Sub Skip(ByVal p0 As UInt32)
        Sub Reset()
        Sub Clone(<MarshalAs(UnmanagedType.Interface)> ByRef p0 As IFileEnumerator)
        Sub GetCount(ByRef p0 As UInt32)
    End Interface

    <ComImport(), _
     Guid("1AF4F612-3B71-466F-8F58-7B6F73AC57AD"), _
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IJobEnumerator
        Sub [Next](ByVal p0 As UInt32, <MarshalAs(UnmanagedType.Interface)> ByRef p1 As IJob, ByRef p2 As UInt32)
        Sub Skip(ByVal p0 As UInt32)
        Sub Reset()
        Sub Clone(<MarshalAs(UnmanagedType.Interface)> ByRef p0 As IJobEnumerator)
        Sub GetCount(ByRef p0 As UInt32)
    End Interface

    ''' <summary>
    ''' The numeric values are fixed because they must match what native code returns through
    ''' IJobFile.GetError.
    ''' </summary>
    Public Enum ErrorContext
        Unknown = 0
        GeneralQueue = 1
        GeneralRemote = 2
        GeneralLocal = 3
        RemoteFile = 4
        LocalFile = 5
        GeneralProxy = 6
    End Enum

    Public Enum JobPriority
        Foreground = 0
        High = 1
        Normal = 2
        Low = 3
    End Enum

    Public Enum CredentialTarget
        Any = 0
        Server = 1
        Proxy = 2
    End Enum

    Public Enum JobCreationFlag
        None = 0
    End Enum

    ''' <summary>
    ''' Both fields are marshalled as pointers to native UTF-16 strings.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)> Public Structure FileNameSet
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public LocalName As String
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public RemoteName As String
    End Structure
    ''' <summary>
    ''' Pack 8 keeps the UInt64 counters on 8-byte boundaries, which the native layout expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8)> Public Structure JobSizeInfo
        Public BytesTotal As UInt64
        Public BytesTransferred As UInt64
        Public FileCount As Int32
    End Structure
    <StructLayout(LayoutKind.Sequential, Pack:=8)> Public Structure JobProgress
        Public BytesTotal As UInt64
        Public BytesTransferred As UInt64
        Public FilesTotal As UInt32
        Public FilesTransferred As UInt32
    End Structure
    <StructLayout(LayoutKind.Sequential, Pack:=4)> Public Structure JobTimestamps
        Public CreationTime As FileTimeValue
        Public ModificationTime As FileTimeValue
        Public CompletionTime As FileTimeValue
    End Structure

    ''' <summary>
    ''' All four fields share the same 8 bytes, so one FILETIME can be read three ways. For example,
    ''' LowDateTime = 1 and HighDateTime = 2 give Ticks = 2 × 2^32 + 1 = 8589934593. SignedTicks is
    ''' the Int64 view that Date.FromFileTime accepts without conversion.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Size:=8)> Public Structure FileTimeValue
        <FieldOffset(0)> _
        Public LowDateTime As UInt32
        <FieldOffset(4)> _
        Public HighDateTime As UInt32
        <FieldOffset(0)> _
        Public Ticks As UInt64
        <FieldOffset(0)> _
        Public SignedTicks As Int64
    End Structure
    ''' <summary>
    ''' Groups the target, the scheme and a user/password pair into the form that
    ''' SetCredentialSetting sends. Size sets the minimum native size of the structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Size:=16)> Structure CredentialSetting
        Dim Target As AuthTarget
        Dim Scheme As AuthScheme
        Dim Credentials As CredentialHolder
    End Structure

    <StructLayout(LayoutKind.Sequential, Size:=8)> Structure CredentialHolder
        Dim Account As UserPasswordPair
    End Structure

    <StructLayout(LayoutKind.Sequential, Size:=8)> Structure UserPasswordPair
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend UserName As String
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend Password As String
    End Structure

    Enum AuthScheme
        Basic = 1
        Digest = 2
        Ntlm = 3
        Negotiate = 4
        Passport = 5
    End Enum

    Enum AuthTarget
        Server = 1
        Proxy = 2
    End Enum

    <StructLayout(LayoutKind.Sequential, Pack:=4)> Structure FileNameEntry
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim LocalName As String
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim RemoteName As String
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=8)> Structure ByteCounters
        Dim Total As UInt64
        Dim Transferred As UInt64
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=4)> Structure FileTimestamps
        ''' <summary>
        ''' This uses the runtime's own FILETIME structure, while JobTimestamps uses FileTimeValue.
        ''' IJobExtended.GetTimes therefore fills a different shape than IJob.GetTimes.
        ''' </summary>
        Dim CreationTime As Runtime.InteropServices.FILETIME
        Dim ModificationTime As Runtime.InteropServices.FILETIME
        Dim AccessTime As Runtime.InteropServices.FILETIME
    End Structure

    ''' <summary>
    ''' The values are single bits, so they combine with Or. For example, Completion Or Error gives
    ''' &amp;H3.
    ''' </summary>
    <Flags()> _
    Enum NotifyFlags As UInteger
        Completion = &H1UI
        [Error] = &H2UI
        Modification = &H4UI
        Transfer = &H8UI
    End Enum

    ''' <summary>
    ''' Addes a job to BITS
    ''' </summary>
    ''' <param name="jobDescription"></param>
    ''' <param name="jobLocalFile"></param>
    ''' <param name="priority"></param>
    ''' <returns>Guid as string</returns>
    ''' <remarks></remarks>
    Function CreateTransferJob(ByVal jobDescription As String, ByVal jobLocalFile As String, ByVal priority As Integer) As String
        ' Every COM reference starts as Nothing, so the Finally block releases only what was
        ' actually obtained.
        Dim BitsManager As IBackgroundCopyManager = Nothing
        Dim wjob As IJob = Nothing

        Dim authJob As IJobExtended = Nothing

        Dim jobId As Guid = Guid.Empty

        Try
            BitsManager = New BackgroundCopyManager
            ' A fresh Guid is passed into CreateJob ByRef. The saved and returned id is the value
            ' it holds after that call.
            jobId = Guid.NewGuid()
            BitsManager.CreateJob(jobDescription, JobCreationFlag.None, jobId, wjob)
            ' The local file is URL-decoded, then expanded by SystemTasks.ExpandEvvaLinPath. The
            ' same expression is built again for AddFile below.
            wjob.SetCommandLine(SystemTasks.ExpandEvvaLinPath(System.Web.HttpUtility.UrlDecode(jobLocalFile)))

            'Credentials
            Try
                ' Setting 58 counts as present only when it is non-null and longer than one
                ' character. It is sent as the proxy credential's first string, with an empty
                ' second string.
                If QUALAVEX.Settings.SystemSettings(58) IsNot Nothing AndAlso QUALAVEX.Settings.SystemSettings(58).ToString.Length > 1 Then
                    wjob.SetCredentials(CredentialTarget.Proxy, QUALAVEX.Settings.SystemSettings(58).ToString, "")
                    ' Setting 59 is not null-checked here. A Nothing value throws a
                    ' NullReferenceException into the Catch below, and the job goes on with
                    ' whatever credentials were already set.
                    If QUALAVEX.Settings.SystemSettings(59).ToString.Length > 1 Then
                        ' This assignment casts to IJobExtended, which makes the runtime query the
                        ' object for that interface. If the object does not support it, an
                        ' InvalidCastException lands in the same Catch.
                        authJob = wjob
                        ' Two settings go to the proxy with the same account from settings 59 and
                        ' 60: Basic first, then NTLM in the second structure.
                        Dim credentials1 As New CredentialSetting
                        credentials1.Scheme = AuthScheme.Basic
                        credentials1.Target = AuthTarget.Proxy
                        credentials1.Credentials.Account.UserName = QUALAVEX.Settings.SystemSettings(59).ToString
                        credentials1.Credentials.Account.Password = QUALAVEX.Settings.SystemSettings(60).ToString

                        authJob.SetCredentialSetting(credentials1)

                        Dim credentials2 As New CredentialSetting
                        credentials2.Scheme = AuthScheme.Ntlm
                        credentials2.Target = AuthTarget.Proxy
                        credentials2.Credentials.Account.UserName = QUALAVEX.Settings.SystemSettings(59).ToString
                        credentials2.Credentials.Account.Password = QUALAVEX.Settings.SystemSettings(60).ToString

                        authJob.SetCredentialSetting(credentials2)
                    End If
                End If

            Catch ex As Exception
                ' Credential failures are traced and logged but not rethrown, so the job is still
                ' given its file and started.
                Diagnostics2.Tracer.WriteTraceException(ex, "BITSHalper.AddJob - Login", jobDescription, jobLocalFile, priority)
                AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "BITSHalper.AddJob - Login: " & ex.Message)
            End Try

            ' The first argument is the decoded jobDescription, while CreateJob received it
            ' undecoded. For example, "a%20b" stays "a%20b" as the job name but reaches AddFile as
            ' "a b".
            wjob.AddFile(System.Web.HttpUtility.UrlDecode(jobDescription), SystemTasks.ExpandEvvaLinPath(System.Web.HttpUtility.UrlDecode(jobLocalFile)))
            ' Resume starts the transfer. Until it runs, the job sits suspended with its file
            ' attached.
            wjob.Resume()

            ' The priority argument is stored as the record's value, and ProcessPendingJobs later
            ' reads it as a script id; 0 or less means no script runs. SaveJobRecord handles its
            ' own errors, so the id is returned even when no record was written, and such a job is
            ' then never picked up by ProcessPendingJobs.
            SaveJobRecord(jobId.ToString, priority)

            Return jobId.ToString
        Finally
            ' There is no Catch here, so failures from CreateJob, AddFile or Resume propagate to
            ' the caller after these references are released.
            If wjob IsNot Nothing Then ReleaseComObject(wjob)
            If authJob IsNot Nothing Then ReleaseComObject(authJob)
            If BitsManager IsNot Nothing Then ReleaseComObject(BitsManager)
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when the decoded id is empty, and "" when GetJob yields no job. Otherwise it
    ''' returns one pipe-separated line. A malformed id makes New Guid throw a FormatException, and
    ''' a failing COM call throws a COMException; neither is caught here.
    ''' </summary>
    Function GetJobStatusReport(ByVal JobID As String) As String
        Dim BitsManager As IBackgroundCopyManager = Nothing
        Dim Job As IJob = Nothing

        Dim JobState As BG_JOB_STATE = Nothing

        Dim progressInfo As JobProgress = Nothing
        Dim JobTimes As JobTimestamps = Nothing
        Dim JobError As String = Nothing

        Dim RetValue As String = ""

        JobID = System.Web.HttpUtility.UrlDecode(JobID)
        Try
            If JobID = "" Then Return Nothing
            BitsManager = New BackgroundCopyManager
            BitsManager.GetJob(New Guid(JobID), Job)
            If Job IsNot Nothing Then
                Job.GetState(JobState)
                Job.GetProgress(progressInfo)
                Job.GetTimes(JobTimes)
                Job.GetErrorDescription(JobError)
                ' Fields 0–7 are: bytes total, bytes transferred, files transferred, files total,
                ' job id, state name, creation time and modification time. Note that files
                ' transferred comes before files total. The times are converted to local time,
                ' formatted with the invariant culture, then URL-encoded, which turns spaces into
                ' '+' and '|' into %7c so the separator stays unambiguous.
                RetValue = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7}", progressInfo.BytesTotal, progressInfo.BytesTransferred, progressInfo.FilesTransferred, progressInfo.FilesTotal, System.Web.HttpUtility.UrlEncode(JobID), System.Web.HttpUtility.UrlEncode(JobState.ToString), System.Web.HttpUtility.UrlEncode(Date.FromFileTime(JobTimes.CreationTime.SignedTicks).ToString("dddd dd MMMM yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)), System.Web.HttpUtility.UrlEncode(Date.FromFileTime(JobTimes.ModificationTime.SignedTicks).ToString("dddd dd MMMM yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)), System.Web.HttpUtility.UrlEncode(JobError))
                JobTimes = Nothing
                progressInfo = Nothing
                JobState = Nothing
                JobError = Nothing

                ' Job is released here and set to Nothing so the Finally block does not release it
                ' a second time.
                ReleaseComObject(Job)
                Job = Nothing
            End If
        Finally
            If Job IsNot Nothing Then ReleaseComObject(Job)
            If BitsManager IsNot Nothing Then ReleaseComObject(BitsManager)
        End Try
        Return RetValue
    End Function
    ''' <summary>
    ''' Writes one value under HKLM\&lt;DisplayTitle&gt;\Bits, named by the job GUID and holding the
    ''' script number. CreateSubKey opens the key or creates it. Errors are traced and logged, never
    ''' thrown.
    ''' </summary>
    Sub SaveJobRecord(ByVal Job As String, ByVal Script As Integer)
        Try
            Using bitsJobs As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & "\Bits")
                If Not (bitsJobs Is Nothing) Then
                    ' An Integer is written as a REG_DWORD. Saving the same GUID again overwrites
                    ' it, so each job has at most one record.
                    bitsJobs.SetValue(Job, Script)
                    bitsJobs.Close()
                End If
            End Using
        Catch ex As Exception
            Diagnostics2.Tracer.WriteTraceException(ex, "BITSHelper.AddJobToWatchers", Job, Script)
            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "BITSHelper.AddJobToWatchers: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Makes one pass over the records written by SaveJobRecord and handles each job that has
    ''' reached the error or transferred state. Records for jobs in any other state stay in place
    ''' for a later pass.
    ''' </summary>
    Sub ProcessPendingJobs()
        Try
            Using bitsJobs As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryHelpers.DisplayTitle & "\Bits")
                If Not (bitsJobs Is Nothing) Then
                    Dim bitsManager As IBackgroundCopyManager = Nothing
                    Dim Job As IJob = Nothing

                    Try
                        ' The manager is created only when there is at least one record to check.
                        If (bitsJobs.ValueCount > 0) Then
                            bitsManager = New BackgroundCopyManager
                            ' GetValueNames returns an array taken before the loop, so deleting
                            ' values inside the loop does not disturb the iteration.
                            For Each keyName As String In bitsJobs.GetValueNames
                                Dim keyJobId As String = keyName
                                ' CInt throws on data that isn't numeric, and New Guid below
                                ' throws on a name that isn't a GUID. Either ends the whole pass
                                ' at the outer Catch, and the remaining records are left untouched.
                                ' A record whose job BITS no longer holds is logged and removed.
                                Dim keyScriptId As String = CInt(bitsJobs.GetValue(keyName, 37704))
                                ' An empty name is the key's default value, which is not a job
                                ' record and is skipped.
                                If keyJobId <> "" Then
                                    Try
                                        bitsManager.GetJob(New Guid(keyJobId), Job)
                                    Catch ex As COMException When ex.ErrorCode = &H80200001
                                        AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "BITSHelper.CheckForCompletedJobs: " & ex.Message)
                                        bitsJobs.DeleteValue(keyName, False)
                                        Continue For
                                    End Try
                                    ' If GetJob returns without error but gives no job, the record
                                    ' is kept and tried again on the next pass.
                                    If (Job IsNot Nothing) Then
                                        Dim curState As BG_JOB_STATE
                                        Job.GetState(curState)
                                        Select Case curState
                                            Case BG_JOB_STATE.BG_JOB_STATE_ERROR
                                                Try
                                                    ' Complete is attempted on an errored job, and any
                                                    ' failure is only logged. The record below is
                                                    ' deleted either way, so the job is not looked at
                                                    ' again.
                                                    Job.Complete()
                                                Catch ex As Exception
                                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "BITSHelper.CheckForCompletedJobs: " & ex.Message)
                                                End Try
                                                bitsJobs.DeleteValue(keyName, False)
                                            Case BG_JOB_STATE.BG_JOB_STATE_TRANSFERRED
                                                Try
                                                    ' keyScriptId holds the stored integer as text, so a
                                                    ' stored 0 skips the script and goes straight to
                                                    ' Complete.
                                                    If CDbl(keyScriptId) > 0 Then
                                                        Dim progressInfo As JobProgress = Nothing
                                                        Dim JobTimes As JobTimestamps = Nothing
                                                        Dim JobError As String = Nothing
                                                        Job.GetProgress(progressInfo)
                                                        Job.GetTimes(JobTimes)
                                                        Job.GetErrorDescription(JobError)
                                                        ' Passes the job's figures to the recorded script as
                                                        ' $BITS… variables, with URL-encoded text and
                                                        ' invariant-culture local times. If Ticks exceeds
                                                        ' Int64.MaxValue, CLng throws an OverflowException
                                                        ' into the Catch below; both the script and Complete
                                                        ' are then skipped, but the record is still deleted.
                                                        QUALAVEX.AgentCommands.RunScriptOnMe(keyScriptId, "$BITSBYTESTOTAL=" & progressInfo.BytesTotal & _
                                                                        "$BITSBYTESTRANSFERRED=" & progressInfo.BytesTransferred & _
                                                                        "$BITSFILESTOTAL=" & progressInfo.FilesTotal & _
                                                                        "$BITSFILESTRANSFERRED=" & progressInfo.FilesTransferred & _
                                                                        "$BITSJOBID=" & System.Web.HttpUtility.UrlEncode(keyJobId) & _
                                                                        "$BITSJOBSTATE=" & System.Web.HttpUtility.UrlEncode(curState.ToString) & _
                                                                        "$BITSJOBSTARTTIME=" & System.Web.HttpUtility.UrlEncode(Date.FromFileTime(CLng(JobTimes.CreationTime.Ticks)).ToString("dddd dd MMMM yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)) & _
                                                                        "$BITSJOBENDTIME=" & System.Web.HttpUtility.UrlEncode(Date.FromFileTime(CLng(JobTimes.ModificationTime.Ticks)).ToString("dddd dd MMMM yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)) & _
                                                                        "$BITSJOBERROR=" & System.Web.HttpUtility.UrlEncode(JobError), 5)
                                                        JobTimes = Nothing
                                                        progressInfo = Nothing
                                                        curState = Nothing
                                                        JobError = Nothing
                                                    End If
                                                    ' Complete runs after the script call, and also when
                                                    ' no script is recorded.
                                                    Job.Complete()
                                                Catch ex As Exception
                                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "BITSHelper.CheckForCompletedJobs: " & ex.Message)
                                                End Try
                                                bitsJobs.DeleteValue(keyName, False)
                                        End Select
                                        ' Job is released and reset on every pass through the
                                        ' loop. The Finally block therefore releases a job only
                                        ' when an exception interrupts an iteration.
                                        ReleaseComObject(Job)
                                        Job = Nothing
                                    End If
                                End If
                            Next
                        End If
                    Finally
                        If (Job IsNot Nothing) Then ReleaseComObject(Job)
                        If bitsManager IsNot Nothing Then ReleaseComObject(bitsManager)
                    End Try
                    bitsJobs.Close()
                End If
            End Using
        Catch ex As Exception
            ' Any exception that reaches here ends the whole pass. Records that were not yet
            ' reached are handled on the next call.
            Diagnostics2.Tracer.WriteTraceException(ex, "BITSHelper.CheckForCompleteJobs")
            AgentMaintenance.LogTraced(AgentConstants.LogSection.MainThread, AgentConstants.LogLevel.Errors, "BITSHelper.CheckForCompletedJobs: " & ex.Message)
        End Try
    End Sub
End Module
