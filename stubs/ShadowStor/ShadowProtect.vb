' Stand-in for the backup product's automation server (ProgId ShadowStor.ShadowProtect), a host
' program that is not in the repository: its jobs, destinations, volumes and backup history with
' the members the agent calls. It keeps them in ShadowProtect.xml beside this assembly, read when
' a server object is created and written whenever one is released. A backup it is told to run is
' recorded in the history at once; nothing is copied.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Namespace ShadowStor

    ''' <summary>
    ''' The server object that CreateObject("ShadowStor.ShadowProtect") gives; it reads the
    ''' configuration when it is created and saves it when it is released (disposed).
    ''' </summary>
    <ComVisible(True), ProgId("ShadowStor.ShadowProtect"), Guid("AB081EFC-F62E-405A-A15B-7D5A5EF69624")>
    Public Class ShadowProtect
        Implements IDisposable

        Public Sub New()
            Configuration.Current = Configuration.Load()
        End Sub

        Public ReadOnly Property Jobs As JobList
            Get
                Return Configuration.Current.Jobs
            End Get
        End Property

        Public ReadOnly Property BackupHistory As List(Of HistoryEntry)
            Get
                Return Configuration.Current.BackupHistory
            End Get
        End Property

        ''' <summary>
        ''' A destination of the type (1 local, 4 network), kept once it is saved.
        ''' </summary>
        Public Function NewDestinationObject(ByVal type As Integer) As Destination
            Return New Destination With {.Type = type}
        End Function

        Public Function GetDestinationObject(ByVal id As String) As Destination
            Return Configuration.Current.Destinations.Find(Function(item) item.Id = id)
        End Function

        ''' <summary>
        ''' The job of the id, which is also its task's id; Nothing when there is none.
        ''' </summary>
        Public Function FindObject(ByVal id As String) As BackupJob
            Return Jobs.GetBackupJob(id)
        End Function

        Public Sub RemoveJob(ByVal id As String)
            Jobs.Remove(Jobs.GetBackupJob(id))
        End Sub

        Public Function GetVolumes(ByVal kind As Integer) As List(Of Volume)
            Return Configuration.Current.Volumes
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock Configuration.Current
                Using writer As New StreamWriter(Configuration.File)
                    Call New XmlSerializer(GetType(Configuration)).Serialize(writer, Configuration.Current)
                End Using
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Everything the server holds, as ShadowProtect.xml stores it.
    ''' </summary>
    <XmlRoot("ShadowProtect")>
    Public Class Configuration
        Public Jobs As New JobList
        Public Destinations As New List(Of Destination)
        Public Volumes As New List(Of Volume)
        Public BackupHistory As New List(Of HistoryEntry)

        Friend Shared ReadOnly File As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Configuration).Assembly.CodeBase).LocalPath), "ShadowProtect.xml")
        Public Shared Property Current As Configuration = New Configuration

        Friend Shared Function Load() As Configuration
            If Not IO.File.Exists(File) Then Return New Configuration
            Using reader As New StreamReader(File)
                Return CType(New XmlSerializer(GetType(Configuration)).Deserialize(reader), Configuration)
            End Using
        End Function
    End Class

    Public Class JobList
        Inherits List(Of BackupJob)

        Public Function GetBackupJob(ByVal id As String) As BackupJob
            Return Find(Function(job) job.ID = id)
        End Function
    End Class

    ''' <summary>
    ''' A backup job. It runs as one task, itself, so it also answers as its task.
    ''' </summary>
    Public Class BackupJob
        Public ID As String
        Public Name As String
        ''' <summary>
        ''' "source|image name" for each volume the job backs up.
        ''' </summary>
        Public Volumes As New List(Of String)
        ''' <summary>
        ''' The id of the destination the images go to.
        ''' </summary>
        Public Destination As String
        Public Comment As String
        Public Options As Long
        Public IoThrottle As Integer
        Public MaxImageSize As Long
        Public Enabled As Boolean = True
        ''' <summary>
        ''' The state of the last run, numbered as the history's FinishStatus.
        ''' </summary>
        Public Status As Integer
        Public LastError As Integer
        Public NextRunTime As Date
        Public PreSnapshotCommand, PreSnapshotOption, PostSnapshotCommand, PostSnapshotOption, FinishCommand, FinishOption As String
        Public RetainedBackups, RetainedIncrementals As String
        Public Triggers As New List(Of Trigger)
        Public Logs As New TaskLog

        Public Function Tasks() As BackupJob()
            Return {Me}
        End Function

        Public Function TaskID() As String
            Return ID
        End Function

        Public Sub AddVolumes(ByVal volume As String, ByRef added As Object)
            Volumes.Add(volume)
            added = volume
        End Sub

        Public Sub RemoveVolumes(ByVal source As String)
            Volumes.RemoveAll(Function(volume) volume.Split("|"c)(0).Trim("\"c) = source)
        End Sub

        Public Sub SetPreSnapshotCommand(ByVal command As String, ByVal options As String)
            PreSnapshotCommand = command
            PreSnapshotOption = options
        End Sub

        Public Sub SetPostSnapshotCommand(ByVal command As String, ByVal options As String)
            PostSnapshotCommand = command
            PostSnapshotOption = options
        End Sub

        Public Sub SetFinishCommand(ByVal command As String, ByVal options As String)
            FinishCommand = command
            FinishOption = options
        End Sub

        Public Sub GetPreSnapshotCommand(ByRef command As Object, ByRef options As Object)
            command = If(PreSnapshotCommand, "")
            options = If(PreSnapshotOption, "")
        End Sub

        Public Sub GetPostSnapshotCommand(ByRef command As Object, ByRef options As Object)
            command = If(PostSnapshotCommand, "")
            options = If(PostSnapshotOption, "")
        End Sub

        Public Sub GetFinishCommand(ByRef command As Object, ByRef options As Object)
            command = If(FinishCommand, "")
            options = If(FinishOption, "")
        End Sub

        Public Sub SetRetentionPolicy(ByVal backups As String, ByVal incrementals As String)
            RetainedBackups = backups
            RetainedIncrementals = incrementals
        End Sub

        Public Sub VBGetRetentionPolicy(ByRef backups As Object, ByRef incrementals As Object)
            backups = If(RetainedBackups, "")
            incrementals = If(RetainedIncrementals, "")
        End Sub

        ''' <summary>
        ''' Takes the place of the job's incremental schedule.
        ''' </summary>
        Public Sub SetIncrementalSchedule(ByVal start As String, ByVal finish As String, ByVal days As Long, ByVal interval As Long, ByVal extra As Long)
            SetSchedule(New Trigger With {.Start = start, .Finish = finish, .Days = days, .Interval = interval, .Extra = extra})
        End Sub

        ''' <summary>
        ''' Takes the place of the job's full schedule.
        ''' </summary>
        Public Sub SetFullSchedule(ByVal start As String, ByVal days As Long, ByVal interval As Long)
            SetSchedule(New Trigger With {.IsFull = True, .Start = start, .Days = days, .Interval = interval})
        End Sub

        Private Sub SetSchedule(ByVal schedule As Trigger)
            Triggers.RemoveAll(Function(item) item.IsFull = schedule.IsFull)
            Triggers.Add(schedule)
            For index As Integer = 0 To Triggers.Count - 1
                Triggers(index).ID = index + 1
            Next
        End Sub

        Public Sub Enable(ByVal value As Boolean)
            Enabled = value
        End Sub

        ''' <summary>
        ''' Runs the backup of the type now: it is recorded completed (9) in the history.
        ''' </summary>
        Public Sub Execute(ByVal type As Integer)
            Dim parts() As String = FirstVolume()
            Dim target As Destination = Configuration.Current.Destinations.Find(Function(item) item.Id = Destination)
            Status = 9
            Configuration.Current.BackupHistory.Add(New HistoryEntry With {.TaskID = ID, .StartTime = Date.Now, .FinishTime = Date.Now, .SrcPath = parts(0),
                                                    .DOPath = If(target Is Nothing, "", target.Path & "\") & parts(1), .Type = type, .FinishStatus = Status})
        End Sub

        ''' <summary>
        ''' The source and image name of the first volume; "" and the job's name when it has none.
        ''' </summary>
        Private Function FirstVolume() As String()
            Return If(Volumes.Count = 0, {"", Name}, Volumes(0).Split("|"c))
        End Function

        ''' <summary>
        ''' Stops the run; it is then aborted (6).
        ''' </summary>
        Public Sub Cancel()
            Status = 6
        End Sub

        ''' <summary>
        ''' status 1 while the job is enabled, 5 while it is not; priority the options; source the
        ''' first volume; target "destination id|image name"; comment the job's comment.
        ''' </summary>
        Public Sub GetParameters(ByRef status As Integer, ByRef priority As Integer, ByRef unused1 As Object, ByRef source As String, ByRef target As String, ByRef comment As String, ByRef unused2 As Object, ByRef unused3 As Object)
            Dim parts() As String = FirstVolume()
            status = If(Enabled, 1, 5)
            priority = CInt(Options)
            source = parts(0)
            target = Destination & "|" & parts(1)
            comment = If(Comment, "")
        End Sub

        ''' <summary>
        ''' The excluded files (none), the sources and the destination.
        ''' </summary>
        Public Sub VBGetParameters(ByRef unused1 As Object, ByRef unused2 As Object, ByRef excludes As Object, ByRef unused3 As Object, ByRef unused4 As Object, ByRef unused5 As Object, ByRef sources As Object, ByRef destinations As Object)
            excludes = ""
            sources = String.Join(",", Volumes.ConvertAll(Function(volume) volume.Split("|"c)(0)))
            destinations = If(Destination, "")
        End Sub

        ''' <summary>
        ''' A run is over when Execute returns, so no run is ever transferring.
        ''' </summary>
        Public Sub GetRunningStatistics(ByRef transferred As ULong, ByRef total As ULong, ByRef speed As ULong)
            transferred = 0
            total = 0
            speed = 0
        End Sub
    End Class

    Public Class Trigger
        Public ID As Integer
        Public IsFull As Boolean
        Public Start, Finish As String
        Public Days, Interval, Extra As Long

        Public Sub vbGetRunTime(ByRef days As Object, ByRef interval As Object, ByRef extra As Object, ByRef full As Object, ByRef start As Object, ByRef finish As Object)
            days = Me.Days
            interval = Me.Interval
            extra = Me.Extra
            full = IsFull
            start = If(Me.Start, "")
            finish = If(Me.Finish, "")
        End Sub

        ''' <summary>
        ''' The start and finish as times; Date's zero for one that is not a time.
        ''' </summary>
        Public Sub GetRunTime(ByRef unused1 As Object, ByRef runTime As Date, ByRef endTime As Date, ByRef unused2 As Object, ByRef unused3 As Object, ByRef unused4 As Object)
            Date.TryParse(Start, runTime)
            Date.TryParse(Finish, endTime)
        End Sub

        Public Function VBExcludersCount() As Integer
            Return 0
        End Function
    End Class

    Public Class Destination
        Public Id As String
        Public Type As Integer
        Public Path, UserName, Password As String

        ''' <summary>
        ''' Keeps the destination; a new one gets its id here.
        ''' </summary>
        Public Sub Save()
            If Id Is Nothing Then Id = "{" & Guid.NewGuid().ToString().ToUpperInvariant() & "}"
            If Not Configuration.Current.Destinations.Contains(Me) Then Configuration.Current.Destinations.Add(Me)
        End Sub
    End Class

    Public Class Volume
        Public Id As String
        Public MountPoint As String
    End Class

    ''' <summary>
    ''' One backup run.
    ''' </summary>
    Public Class HistoryEntry
        Public TaskID As String
        Public StartTime, FinishTime As Date
        Public SrcPath, DOPath As String
        Public Type, FinishStatus, TaskPart As Integer
    End Class

    ''' <summary>
    ''' The entries of a task's log; Path is its log file, which the stand-in does not write.
    ''' </summary>
    Public Class TaskLog
        Inherits List(Of LogEntry)
        Public Path As String = ""
    End Class

    Public Class LogEntry
        Public DateTime As Date
        Public ModuleName As String
        Public MessageCode As Integer
        Public MessageTail As String
    End Class

End Namespace
