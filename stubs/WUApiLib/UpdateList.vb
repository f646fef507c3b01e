' Stand-in for the Windows Update Agent itself: its session, searcher, downloader and installer over
' the list of updates in WindowsUpdates.txt in the agent's base folder, one update a line:
'     update id|title|KB number|category|1 when installed, 0 when not
' The downloader and installer report every update as done; an install or uninstall marks the
' update in the list and adds a line to WindowsUpdateHistory.txt beside it, which the history
' members read, newest first.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace WUApiLib

    Friend Module UpdateList
        Public Const ListFile As String = "WindowsUpdates.txt"
        Public Const HistoryFile As String = "WindowsUpdateHistory.txt"

        ''' <summary>
        ''' The agent's base folder: the BasePath of the agent's settings in this process, else the
        ''' program's folder.
        ''' </summary>
        Public Function FilePath(ByVal name As String) As String
            For Each loaded As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim settings As Type = loaded.GetType("QUALAVEX.Settings")
                If settings IsNot Nothing Then Return Path.Combine(Environment.ExpandEnvironmentVariables(CStr(settings.GetField("BasePath").GetValue(Nothing))), name)
            Next
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
        End Function

        Public Function Load() As List(Of Update)
            Dim updates As New List(Of Update)
            Dim listPath As String = FilePath(ListFile)
            If Not File.Exists(listPath) Then Return updates
            For Each line As String In File.ReadAllLines(listPath)
                Dim f() As String = line.Split("|"c)
                If f.Length >= 5 Then updates.Add(New Update(f(0).Trim(), f(1).Trim(), f(2).Trim(), f(3).Trim(), f(4).Trim() = "1", File.GetLastWriteTime(listPath)))
            Next
            Return updates
        End Function

        ''' <summary>
        ''' Marks the update installed or not in the list and adds the operation to the history.
        ''' </summary>
        Public Sub Record(ByVal update As Update, ByVal operation As UpdateOperation, ByVal clientApplicationID As String)
            Dim listPath As String = FilePath(ListFile)
            Dim lines() As String = File.ReadAllLines(listPath)
            For i As Integer = 0 To lines.Length - 1
                Dim f() As String = lines(i).Split("|"c)
                If f.Length >= 5 AndAlso f(0).Trim() = update.UpdateID Then
                    f(4) = If(operation = UpdateOperation.uoInstallation, "1", "0")
                    lines(i) = String.Join("|", f)
                End If
            Next
            File.WriteAllLines(listPath, lines)
            File.AppendAllText(FilePath(HistoryFile), String.Join("|", Date.Now.ToString("o"), CInt(operation), CInt(OperationResultCode.orcSucceeded), update.UpdateID, update.Title, clientApplicationID) & Environment.NewLine)
        End Sub

        Public Function History() As List(Of HistoryEntry)
            Dim entries As New List(Of HistoryEntry)
            If Not File.Exists(FilePath(HistoryFile)) Then Return entries
            For Each line As String In File.ReadAllLines(FilePath(HistoryFile))
                Dim f() As String = line.Split("|"c)
                If f.Length >= 6 Then entries.Insert(0, New HistoryEntry(Date.Parse(f(0)), CType(CInt(f(1)), UpdateOperation), CType(CInt(f(2)), OperationResultCode), f(3), f(4), f(5)))
            Next
            Return entries
        End Function
    End Module

    <Runtime.InteropServices.ProgId("Microsoft.Update.Session")>
    Public Class UpdateSessionClass
        Implements UpdateSession
        Public Property ClientApplicationID As String Implements IUpdateSession.ClientApplicationID
        Public Property WebProxy As WebProxy Implements IUpdateSession.WebProxy
        Public Property UserLocale As Integer Implements IUpdateSession2.UserLocale

        Public Function CreateUpdateSearcher() As UpdateSearcher Implements IUpdateSession.CreateUpdateSearcher
            Return New Searcher()
        End Function

        Public Function CreateUpdateDownloader() As UpdateDownloader Implements IUpdateSession.CreateUpdateDownloader
            Return New Downloader()
        End Function

        Public Function CreateUpdateInstaller() As UpdateInstaller Implements IUpdateSession.CreateUpdateInstaller
            Return New Installer()
        End Function
    End Class

    <Runtime.InteropServices.ProgId("Microsoft.Update.UpdateColl")>
    Public Class UpdateCollectionClass
        Implements UpdateCollection
        Private ReadOnly items As New List(Of IUpdate)

        Public ReadOnly Property Count As Integer Implements IUpdateCollection.Count
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As IUpdate Implements IUpdateCollection.Item
            Get
                Return items(index)
            End Get
        End Property

        Public Function Add(ByVal value As IUpdate) As Integer Implements IUpdateCollection.Add
            items.Add(value)
            Return items.Count - 1
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The agent's version: this stand-in's own.
    ''' </summary>
    <Runtime.InteropServices.ProgId("Microsoft.Update.AgentInfo")>
    Public Class WindowsUpdateAgentInfo
        Public Function GetInfo(ByVal varInfoIdentifier As Object) As Object
            Return GetType(WindowsUpdateAgentInfo).Assembly.GetName().Version.ToString()
        End Function
    End Class

    Friend Class Update
        Implements IUpdate2, IUpdateIdentity, ICategory, ICategoryCollection, IInstallationBehavior, UpdateDownloadContentCollection

        Private ReadOnly category As String
        Private ReadOnly kb As String
        Private ReadOnly listed As Date
        Private downloaded As Boolean

        Public Sub New(ByVal id As String, ByVal title As String, ByVal kb As String, ByVal category As String, ByVal installed As Boolean, ByVal listed As Date)
            UpdateID = id
            Me.Title = title
            Me.kb = kb
            Me.category = category
            IsInstalled = installed
            Me.listed = listed
        End Sub

        Public ReadOnly Property UpdateID As String Implements IUpdateIdentity.UpdateID
        Public ReadOnly Property Title As String Implements IUpdate.Title
        Public ReadOnly Property IsInstalled As Boolean Implements IUpdate.IsInstalled

        Public ReadOnly Property Identity As IUpdateIdentity Implements IUpdate.Identity
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property IsDownloaded As Boolean Implements IUpdate.IsDownloaded
            Get
                Return downloaded OrElse IsInstalled
            End Get
        End Property

        Public ReadOnly Property KBArticleIDs As StringCollection Implements IUpdate.KBArticleIDs
            Get
                Dim ids As New StringCollection()
                If kb <> "" Then ids.Add(kb)
                Return ids
            End Get
        End Property

        Public ReadOnly Property Categories As ICategoryCollection Implements IUpdate.Categories
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Name As String Implements ICategory.Name
            Get
                Return category
            End Get
        End Property

        Public ReadOnly Property CategoryCount As Integer Implements ICategoryCollection.Count
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property CategoryItem(ByVal index As Integer) As ICategory Implements ICategoryCollection.Item
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IUpdate.Description
            Get
                Return Title
            End Get
        End Property

        Public ReadOnly Property SupportUrl As String Implements IUpdate.SupportUrl
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property MsrcSeverity As String Implements IUpdate.MsrcSeverity
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property Type As UpdateType Implements IUpdate.Type
            Get
                Return UpdateType.utSoftware
            End Get
        End Property

        Public ReadOnly Property IsBeta As Boolean Implements IUpdate.IsBeta
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsUninstallable As Boolean Implements IUpdate.IsUninstallable
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SecurityBulletinIDs As StringCollection Implements IUpdate.SecurityBulletinIDs
            Get
                Return New StringCollection()
            End Get
        End Property

        Public ReadOnly Property BundledUpdates As UpdateCollection Implements IUpdate.BundledUpdates
            Get
                Return New UpdateCollectionClass()
            End Get
        End Property

        Public ReadOnly Property InstallationBehavior As IInstallationBehavior Implements IUpdate.InstallationBehavior
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property RebootBehavior As InstallationRebootBehavior Implements IInstallationBehavior.RebootBehavior
            Get
                Return InstallationRebootBehavior.irbNeverReboots
            End Get
        End Property

        Public ReadOnly Property LastDeploymentChangeTime As Date Implements IUpdate.LastDeploymentChangeTime
            Get
                Return listed
            End Get
        End Property

        ''' <summary>
        ''' The update has no files to download.
        ''' </summary>
        Public ReadOnly Property DownloadContents As UpdateDownloadContentCollection Implements IUpdate.DownloadContents
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ContentCount As Integer Implements UpdateDownloadContentCollection.Count
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Content(ByVal index As Integer) As IUpdateDownloadContent Implements UpdateDownloadContentCollection.Item
            Get
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End Get
        End Property

        Public Sub AcceptEula() Implements IUpdate.AcceptEula
        End Sub

        Public Sub MarkDownloaded()
            downloaded = True
        End Sub

        Public Sub CopyToCache(ByVal pFiles As StringCollection) Implements IUpdate2.CopyToCache
            downloaded = True
        End Sub

        Public Sub CopyFromCache(ByVal path As String, ByVal toExtractCabFiles As Boolean) Implements IUpdate.CopyFromCache
            Directory.CreateDirectory(path)
        End Sub
    End Class

    Friend Class Searcher
        Implements UpdateSearcher
        Public Property ClientApplicationID As String Implements IUpdateSearcher2.ClientApplicationID
        Public Property Online As Boolean Implements IUpdateSearcher2.Online

        ''' <summary>
        ''' Understands the criteria the program gives: "IsInstalled=n" and "UpdateID='id'" terms
        ''' joined by "or".
        ''' </summary>
        Public Function Search(ByVal criteria As String) As ISearchResult Implements IUpdateSearcher2.Search
            Dim ids As New List(Of String)
            For Each term As Match In Regex.Matches(criteria, "UpdateID='([^']*)'")
                ids.Add(term.Groups(1).Value)
            Next
            Dim states As New List(Of Boolean)
            For Each term As Match In Regex.Matches(criteria, "IsInstalled=([01])")
                states.Add(term.Groups(1).Value = "1")
            Next
            Dim found As New Results()
            For Each update As Update In UpdateList.Load()
                If (ids.Count = 0 OrElse ids.Contains(update.UpdateID)) AndAlso (states.Count = 0 OrElse states.Contains(update.IsInstalled)) Then found.Updates.Add(update)
            Next
            Return found
        End Function

        Public Function GetTotalHistoryCount() As Integer Implements IUpdateSearcher2.GetTotalHistoryCount
            Return UpdateList.History().Count
        End Function

        Public Function QueryHistory(ByVal startIndex As Integer, ByVal count As Integer) As IUpdateHistoryEntryCollection Implements IUpdateSearcher2.QueryHistory
            Return New HistoryEntries(UpdateList.History().Skip(startIndex).Take(count).ToList())
        End Function
    End Class

    ''' <summary>
    ''' A search, download, install or uninstall that succeeded, for each update.
    ''' </summary>
    Friend Class Results
        Implements ISearchResult, IDownloadResult, IInstallationResult, IUpdateDownloadResult, IUpdateInstallationResult

        Public ReadOnly Property Updates As UpdateCollection = New UpdateCollectionClass() Implements ISearchResult.Updates

        Public ReadOnly Property ResultCode As OperationResultCode Implements ISearchResult.ResultCode, IDownloadResult.ResultCode, IInstallationResult.ResultCode, IUpdateDownloadResult.ResultCode, IUpdateInstallationResult.ResultCode
            Get
                Return OperationResultCode.orcSucceeded
            End Get
        End Property

        Public ReadOnly Property HResult As Integer Implements IUpdateDownloadResult.HResult, IUpdateInstallationResult.HResult
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property RebootRequired As Boolean Implements IInstallationResult.RebootRequired
            Get
                Return False
            End Get
        End Property

        Public Function GetDownloadResult(ByVal updateIndex As Integer) As IUpdateDownloadResult Implements IDownloadResult.GetUpdateResult
            Return Me
        End Function

        Public Function GetInstallationResult(ByVal updateIndex As Integer) As IUpdateInstallationResult Implements IInstallationResult.GetUpdateResult
            Return Me
        End Function
    End Class

    Friend Class Downloader
        Implements UpdateDownloader
        Public Property ClientApplicationID As String Implements IUpdateDownloader.ClientApplicationID
        Public Property Priority As DownloadPriority Implements IUpdateDownloader.Priority
        Public Property Updates As UpdateCollection Implements IUpdateDownloader.Updates

        Public Function Download() As IDownloadResult Implements IUpdateDownloader.Download
            For Each update As Update In Updates
                update.MarkDownloaded()
            Next
            Return New Results()
        End Function
    End Class

    Friend Class Installer
        Implements UpdateInstaller
        Public Property ClientApplicationID As String Implements IUpdateInstaller.ClientApplicationID
        Public Property ForceQuiet As Boolean Implements IUpdateInstaller.ForceQuiet
        Public Property IsForced As Boolean Implements IUpdateInstaller2.IsForced
        Public Property Updates As UpdateCollection Implements IUpdateInstaller.Updates

        Public ReadOnly Property RebootRequiredBeforeInstallation As Boolean Implements IUpdateInstaller.RebootRequiredBeforeInstallation
            Get
                Return False
            End Get
        End Property

        Public Function Install() As IInstallationResult Implements IUpdateInstaller.Install
            For Each update As Update In Updates
                UpdateList.Record(update, UpdateOperation.uoInstallation, ClientApplicationID)
            Next
            Return New Results()
        End Function

        Public Function Uninstall() As IInstallationResult Implements IUpdateInstaller2.Uninstall
            For Each update As Update In Updates
                UpdateList.Record(update, UpdateOperation.uoUninstallation, ClientApplicationID)
            Next
            Return New Results()
        End Function
    End Class

    Friend Class HistoryEntry
        Implements IUpdateHistoryEntry, IUpdateIdentity

        Public Sub New(ByVal [date] As Date, ByVal operation As UpdateOperation, ByVal resultCode As OperationResultCode, ByVal id As String, ByVal title As String, ByVal clientApplicationID As String)
            Me.Date = [date]
            Me.Operation = operation
            Me.ResultCode = resultCode
            UpdateID = id
            Me.Title = title
            Me.ClientApplicationID = clientApplicationID
        End Sub

        Public ReadOnly Property [Date] As Date Implements IUpdateHistoryEntry.Date
        Public ReadOnly Property Operation As UpdateOperation Implements IUpdateHistoryEntry.Operation
        Public ReadOnly Property ResultCode As OperationResultCode Implements IUpdateHistoryEntry.ResultCode
        Public ReadOnly Property UpdateID As String Implements IUpdateIdentity.UpdateID
        Public ReadOnly Property Title As String Implements IUpdateHistoryEntry.Title
        Public ReadOnly Property ClientApplicationID As String Implements IUpdateHistoryEntry.ClientApplicationID

        Public ReadOnly Property UpdateIdentity As IUpdateIdentity Implements IUpdateHistoryEntry.UpdateIdentity
            Get
                Return Me
            End Get
        End Property
    End Class

    Friend Class HistoryEntries
        Implements IUpdateHistoryEntryCollection
        Private ReadOnly entries As List(Of HistoryEntry)

        Public Sub New(ByVal entries As List(Of HistoryEntry))
            Me.entries = entries
        End Sub

        Public ReadOnly Property Count As Integer Implements IUpdateHistoryEntryCollection.Count
            Get
                Return entries.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As IUpdateHistoryEntry Implements IUpdateHistoryEntryCollection.Item
            Get
                Return entries(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return entries.GetEnumerator()
        End Function
    End Class

End Namespace
