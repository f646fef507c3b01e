Imports System.Text

Namespace QUALAVEX
''' <summary>
''' Record of one patch run. The enum-typed fields are held as Integer so the stored numbers pass
''' unchanged through Serialize and Deserialize.
''' </summary>
Public Class PatchJob

    ''' <summary>
    ''' The stopwatch is not serialized. A job read back by Deserialize starts with a stopped watch,
    ''' even if Executing was saved as True.
    ''' </summary>
    Private ReadOnly _patchJobStopWatch As New Stopwatch()
    ''' <summary>
    ''' Serialized dates carry no fractional seconds, so a round trip drops milliseconds. For
    ''' example, 12:00:05.750 comes back as 12:00:05.
    ''' </summary>
    Public Const MySQLDateFormat As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' This is written as the first field and compared as text on read. A string written under any
    ''' other value deserializes to Nothing.
    ''' </summary>
    Public Shared SerializationVersion As Integer = 1

    ''' <summary>
    ''' JobType stores these numbers, so existing values must not be renumbered.
    ''' </summary>
    Public Enum PatchJobType
        ''' <summary> Unknown type </summary>
        Unknown = 0
        ' DB value = 0

        ''' <summary> Patching via controls </summary>
        [Manual] = 1
        ' DB value = 1

        ''' <summary> Patching automated </summary>
        Automatic = 2
        ' DB value = 2

        ''' <summary> Daytime Patching using DaytimeReboot  </summary>
        DaytimePatching = 3
        ' DB value = 3
    End Enum

    Public Enum PatchJobPolicyType
        ''' <summary> Unknown type </summary>
        Unknown = 0
        ' DB value = 0

        ''' <summary> Patch Microsoft Updates </summary>
        Microsoft = 1
        ' DB value = 1

        ''' <summary> Patch Third Party Updates (i.e. thirdpartypatching.dll) </summary>
        ThirdParty = 2
        ' DB value = 2

        ''' <summary> Patch all types </summary>
        MicrosoftThirdParty = 3
        ' DB value = 3
    End Enum

    Public Enum PatchJobScriptType
        ''' <summary> Unknown type </summary>
        Unknown = 0
        ' DB value = 0

        ''' <summary> Script is exeucted before patch job </summary>
        PrePatch = 1
        ' DB value = 1

        ''' <summary> Script is executed after patch job </summary>
        PostPatch = 2
        ' DB value = 2

        ''' <summary> Script is executed before reboot (server first) </summary>
        PreReboot = 3
        ' DB value = 3

        ''' <summary> Script is executed after reboot (server first) </summary>
        PostReboot = 4
        ' DB value = 4
    End Enum

    Public Enum PatchJobOperationType
        ''' <summary> Unknwon operation type </summary>
        Unknown = 0
        ' DB value = 0

        ''' <summary> Applying Update Operation (aka InstallJob) </summary>
        Installation = 1 ' DB value = 1 

        ''' <summary> Reverting Update Operation (aka UninstallJob ) </summary>
        Uninstallation = 2 ' DB value = 2 

        ''' <summary> Installing and Uninstalling in the same Patch Job </summary>
        Both = 3
    End Enum

    ''' <summary> Creates a new PatchJob marked as PatchJobType 'Unknown' with a new generated GUID. </summary>
    Public Sub New()
        ' StartDate keeps its default here, so GetJobDuration returns zero until both dates are
        ' set.
        Me.PatchJobGUID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Deserialize uses this constructor. StartDate is left for the caller to fill.
    ''' </summary>
    Public Sub New(patchJobGuid As Guid)
        Me.PatchJobGUID = patchJobGuid
    End Sub

    ''' <summary> Creates a new PatchJob with a time stamp and a new generated GUID. Use this creator to skip an additional DB lookup in cases where the PatchJobType is already available. </summary>
    ''' <param name="jobType"></param>
    Public Sub New(jobType As PatchJobType)
        Me.PatchJobGUID = Guid.NewGuid
        StartDate = Date.Now
        Me.JobType = CInt(jobType)
    End Sub

    Public Sub New(jobType As PatchJobType, policyType As PatchJobPolicyType)
        Me.PatchJobGUID = Guid.NewGuid
        StartDate = Date.Now
        Me.JobType = CInt(jobType)
        Me.PolicyType = CInt(policyType)
    End Sub

    Public Sub New(patchJobGuid As Guid, jobType As PatchJobType)
        Me.PatchJobGUID = patchJobGuid
        StartDate = Date.Now
        Me.JobType = CInt(jobType)
    End Sub

    Public ReadOnly Property PatchJobGUID As Guid

    Public Property StartDate As Date
    Public Property FinishDate As Date
    Public Property JobType As Integer
    Public Property PolicyType As Integer
    Public Property OperationType As Integer
    Public Property RequiresReboot As Boolean
    Public Property Executing As Boolean
    Public Property InstallHasRun As Boolean
    Public Property UninstallHasRun As Boolean
    Public Property ActionTime As Long
    Public Property Aborted As Boolean
    Public Property Closed As Boolean
    Public Property [Sent] As Boolean

    ''' <summary> Starts internal StopWatch thread. Operation additive. Use StopActionTime() method to finish stop watch run. </summary>
    Public Sub StartActionTime()
        ' A call while the watch is already running is ignored, so the current run is not
        ' restarted.
        If Not _patchJobStopWatch.IsRunning Then
            Me.Executing = True
            _patchJobStopWatch.Start()
        End If
    End Sub

    ''' <summary> Stops internal StopWatch thread. Operation additive. The internal stop watch is reset and time added to ActionTime property. Use ActionTime property to read total time.</summary>
    Public Sub StopActionTime()
        If _patchJobStopWatch.IsRunning Then
            _patchJobStopWatch.Stop()
            ' Only the elapsed time of this run is added, and the Reset keeps the next run from
            ' counting it again. For example, runs of 1500 ms and 2500 ms give an ActionTime of
            ' 4000.
            ActionTime = ActionTime + _patchJobStopWatch.ElapsedMilliseconds
            _patchJobStopWatch.Reset()
            Me.Executing = False
        End If
    End Sub

    ''' <summary> The Action time is the time the patch job has actual executed something from installoing an update, to running pre or post patch scripts or collecting patch information. </summary>
    Public Function GetActionTime() As TimeSpan
        Return TimeSpan.FromMilliseconds(Me.ActionTime)
    End Function

    ''' <summary> The Job duration must not be equal to the (active) time the patch job executed something. This property represents the time between the start and the finish date of the patch job.</summary>
    Public Function GetJobDuration() As TimeSpan
        Dim duration As TimeSpan
        ' A finish date that is not after the start yields zero rather than a negative span. This
        ' includes the default finish date before CloseJob.
        If Date.Compare(Me.FinishDate, Me.StartDate) > 0 Then
            duration = Me.FinishDate.Subtract(Me.StartDate)
        Else
            duration = TimeSpan.Zero
        End If
        Return duration
    End Function

    ''' <summary>Formats a TimeSpan object to a more user friendly string representation.</summary>
    Public Function FormatDuration(duration As TimeSpan) As String
        Dim formatedDuration As String
        Dim seconds = duration.TotalSeconds
        ' Under a minute the full TotalSeconds is printed, so fractions show, as in "1.5 seconds",
        ' while exactly 1 gives "1 second". Negative spans also land here.
        If seconds < 60 Then
            formatedDuration = String.Format("{0} second{1}", seconds, If(seconds <> 1, "s", ""))
        Else
            ' From here on, each larger unit is truncated and the smaller units are remainders.
            ' For example, 3725 seconds gives "1 hour, 2 minutes and 5 seconds".
            seconds = duration.Seconds
            Dim minutes = Math.Truncate(duration.TotalMinutes)
            If minutes < 60 Then
                formatedDuration = String.Format("{0} minute{1} and {2} second{3}", minutes, If(minutes <> 1, "s", ""), seconds, If(seconds <> 1, "s", ""))
            Else
                minutes = duration.Minutes
                Dim hours = Math.Truncate(duration.TotalHours)
                If hours < 24 Then
                    formatedDuration = String.Format("{0} hour{1}, {2} minute{3} and {4} second{5}", hours, If(hours <> 1, "s", ""), minutes, If(minutes <> 1, "s", ""), seconds, If(seconds <> 1, "s", ""))
                Else
                    hours = duration.Hours
                    ' Days are not capped at any unit. For example, 90061 seconds gives "1 day, 1
                    ' hour, 1 minute and 1 second".
                    Dim days = Math.Truncate(duration.TotalDays)
                    formatedDuration = String.Format("{0} day{1}, {2} hour{3}, {4} minute{5} and {6} second{7}", days, If(days <> 1, "s", ""), hours, If(hours <> 1, "s", ""), minutes, If(minutes <> 1, "s", ""), seconds, If(seconds <> 1, "s", ""))
                End If
            End If
        End If
        Return formatedDuration
    End Function

    Public Function Serialize() As String
        Dim sb As New StringBuilder(5000)

        ' Fields are joined by "!" and read back by position, so this order must match the indexes
        ' used in Deserialize.
        sb.AppendFormat("{0}!", PatchJob.SerializationVersion)
        sb.AppendFormat("{0}!", Me.PatchJobGUID)
        sb.AppendFormat("{0}!", Me.JobType)
        sb.AppendFormat("{0}!", Me.PolicyType)
        sb.AppendFormat("{0}!", Me.OperationType)
        ' Booleans are written as "True" or "False", which Convert.ToBoolean reads back.
        sb.AppendFormat("{0}!", Me.RequiresReboot)
        sb.AppendFormat("{0}!", Me.Executing)
        sb.AppendFormat("{0}!", Me.InstallHasRun)
        sb.AppendFormat("{0}!", Me.UninstallHasRun)
        sb.AppendFormat("{0}!", Me.ActionTime)
        sb.AppendFormat("{0}!", Me.Sent)
        sb.AppendFormat("{0}!", Me.Closed)
        sb.AppendFormat("{0}!", Me.StartDate.ToString(MySQLDateFormat))
        sb.AppendFormat("{0}", Me.FinishDate.ToString(MySQLDateFormat))
        Return sb.ToString
    End Function

    Public Shared Function Deserialize(serializedPatchJob As String) As PatchJob
        Dim job As PatchJob

        ' Null or empty input returns Nothing instead of throwing.
        If String.IsNullOrEmpty(serializedPatchJob) Then
            job = Nothing
        Else
            ' Missing fields throw IndexOutOfRangeException, and a malformed GUID, number, boolean
            ' or date throws FormatException. Only empty input or a version mismatch returns
            ' Nothing.
            Dim data() As String = serializedPatchJob.Split("!"c)
            If data(0) <> PatchJob.SerializationVersion.ToString Then
                job = Nothing
            Else
                job = New PatchJob(New Guid(data(1))) With {
                    .JobType = Convert.ToInt32(data(2)),
                    .PolicyType = Convert.ToInt32(data(3)),
                    .OperationType = Convert.ToInt32(data(4)),
                    .RequiresReboot = Convert.ToBoolean(data(5)),
                    .Executing = Convert.ToBoolean(data(6)),
                    .InstallHasRun = Convert.ToBoolean(data(7)),
                    .UninstallHasRun = Convert.ToBoolean(data(8)),
                    .ActionTime = Convert.ToInt64(data(9)),
                    .Sent = Convert.ToBoolean(data(10)),
                    .Closed = Convert.ToBoolean(data(11)),
                    .StartDate = Convert.ToDateTime(data(12)),
                    .FinishDate = Convert.ToDateTime(data(13))
                }
            End If
        End If

        Return job
    End Function

    Public Function GetOperationTypeDisplayText() As String
        Select Case Me.OperationType
            Case PatchJobOperationType.Both
                Return "Install and Uninstall"
            Case PatchJobOperationType.Installation
                Return "Install"
            Case PatchJobOperationType.Uninstallation
                Return "Uninstall"
            Case Else
                Return "Unknown"
        End Select
    End Function

    Public Function GetPatchJobTypeDisplayText() As String
        Select Case Me.JobType
            Case PatchJobType.Manual
                Return "Manual"
            Case PatchJobType.Automatic
                Return "Automatic"
            Case PatchJobType.DaytimePatching
                Return "DaytimePatching"
            Case Else
                Return "Unknown"
        End Select
    End Function

    Public Shared Function GetPatchJobScriptTypeDisplayText(scriptType As Integer) As String
        Select Case scriptType
            Case PatchJobScriptType.PrePatch
                Return "Pre Patch"
            Case PatchJobScriptType.PostPatch
                Return "Post Patch"
            Case PatchJobScriptType.PreReboot
                Return "Pre Reboot"
            Case PatchJobScriptType.PostReboot
                Return "Post Reboot"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Any value other than Microsoft, ThirdParty and MicrosoftThirdParty returns
    ''' "Unknown".
    ''' </summary>
    Public Function GetPatchJobPolicyTypeDisplayText() As String
        Select Case Me.PolicyType
            Case PatchJobPolicyType.Microsoft
                Return "Microsoft"
            Case PatchJobPolicyType.ThirdParty
                Return "Third Party"
            Case PatchJobPolicyType.MicrosoftThirdParty
                Return "Microsoft and Third Party"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary> Use this method to close the job by marking it as closed and setting the finish date to Date.Now. Job gets ignored for InstalHasRun, UninstallHasRun and HasRun operations. </summary>
    Public Sub CloseJob()
        ' GetJobDuration measures up to the FinishDate set here.
        Me.Closed = True
        Me.FinishDate = Date.Now
    End Sub

    ''' <summary> Checks if the job has full run and returns a boolean value, False if the PatchJob has no OperationType. </summary>
    Public Function HasRun() As Boolean?
        ' For Both, the job counts as run only when install and uninstall have both run. An
        ' Unknown or unrecognized operation type gives False.
        Select Case Me.OperationType
            Case PatchJobOperationType.Installation
                Return InstallHasRun
            Case PatchJobOperationType.Uninstallation
                Return UninstallHasRun
            Case PatchJobOperationType.Both
                Return (InstallHasRun AndAlso UninstallHasRun)
            Case Else
                Return False
        End Select
    End Function

End Class
End Namespace
