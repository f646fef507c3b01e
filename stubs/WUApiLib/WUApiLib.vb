' Stand-in for the Windows Update Agent's interop types (WUApiLib), which no package serves: the
' types and members the program calls, declared plainly. Nothing here talks to Windows Update: the
' updates are those listed in WindowsUpdates.txt in the agent's base folder (UpdateList.vb).
Namespace WUApiLib

    ''' <summary>
    ''' One update as the searcher hands it out.
    ''' </summary>
    Public Interface IUpdate
        ReadOnly Property Title As String
        ReadOnly Property IsDownloaded As Boolean
        ReadOnly Property DownloadContents As UpdateDownloadContentCollection
        ''' <summary>
        ''' Copies the update's downloaded files into the folder path.
        ''' </summary>
        Sub CopyFromCache(ByVal path As String, ByVal toExtractCabFiles As Boolean)
        ReadOnly Property Identity As IUpdateIdentity
        ReadOnly Property Description As String
        ReadOnly Property SupportUrl As String
        ReadOnly Property MsrcSeverity As String
        ReadOnly Property Type As UpdateType
        ReadOnly Property IsBeta As Boolean
        ReadOnly Property IsInstalled As Boolean
        ReadOnly Property IsUninstallable As Boolean
        ReadOnly Property KBArticleIDs As StringCollection
        ReadOnly Property SecurityBulletinIDs As StringCollection
        ReadOnly Property Categories As ICategoryCollection
        ReadOnly Property BundledUpdates As UpdateCollection
        ReadOnly Property InstallationBehavior As IInstallationBehavior
        ReadOnly Property LastDeploymentChangeTime As Date
        Sub AcceptEula()
    End Interface

    Public Interface IUpdate2
        Inherits IUpdate
        ''' <summary>
        ''' Takes the update's files from the paths listed, so the update counts as downloaded.
        ''' </summary>
        Sub CopyToCache(ByVal pFiles As StringCollection)
    End Interface

    Public Interface UpdateDownloadContentCollection
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IUpdateDownloadContent
    End Interface

    Public Interface IUpdateDownloadContent
        ReadOnly Property DownloadUrl As String
    End Interface

    ''' <summary>
    ''' A list of texts, such as file paths.
    ''' </summary>
    Public Class StringCollection
        Inherits List(Of String)
    End Class

    Public Interface IUpdateIdentity
        ReadOnly Property UpdateID As String
    End Interface

    Public Interface ICategory
        ReadOnly Property Name As String
    End Interface

    Public Interface ICategoryCollection
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As ICategory
    End Interface

    Public Interface IInstallationBehavior
        ReadOnly Property RebootBehavior As InstallationRebootBehavior
    End Interface

    Public Interface IUpdateCollection
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IUpdate
        Function Add(ByVal value As IUpdate) As Integer
    End Interface

    Public Interface UpdateCollection
        Inherits IUpdateCollection
    End Interface

    Public Interface IUpdateSession
        Property ClientApplicationID As String
        Property WebProxy As WebProxy
        Function CreateUpdateSearcher() As UpdateSearcher
        Function CreateUpdateDownloader() As UpdateDownloader
        Function CreateUpdateInstaller() As UpdateInstaller
    End Interface

    Public Interface IUpdateSession2
        Inherits IUpdateSession
        Property UserLocale As Integer
    End Interface

    Public Interface UpdateSession
        Inherits IUpdateSession2
    End Interface

    Public Interface IUpdateSearcher2
        Property ClientApplicationID As String
        Property Online As Boolean
        Function Search(ByVal criteria As String) As ISearchResult
        Function GetTotalHistoryCount() As Integer
        Function QueryHistory(ByVal startIndex As Integer, ByVal count As Integer) As IUpdateHistoryEntryCollection
    End Interface

    Public Interface UpdateSearcher
        Inherits IUpdateSearcher2
    End Interface

    Public Interface ISearchResult
        ReadOnly Property ResultCode As OperationResultCode
        ReadOnly Property Updates As UpdateCollection
    End Interface

    Public Interface IUpdateDownloader
        Property ClientApplicationID As String
        Property Priority As DownloadPriority
        Property Updates As UpdateCollection
        Function Download() As IDownloadResult
    End Interface

    Public Interface UpdateDownloader
        Inherits IUpdateDownloader
    End Interface

    Public Interface IDownloadResult
        ReadOnly Property ResultCode As OperationResultCode
        Function GetUpdateResult(ByVal updateIndex As Integer) As IUpdateDownloadResult
    End Interface

    Public Interface IUpdateDownloadResult
        ReadOnly Property ResultCode As OperationResultCode
        ReadOnly Property HResult As Integer
    End Interface

    Public Interface IUpdateInstaller
        Property ClientApplicationID As String
        Property ForceQuiet As Boolean
        Property Updates As UpdateCollection
        ReadOnly Property RebootRequiredBeforeInstallation As Boolean
        Function Install() As IInstallationResult
    End Interface

    Public Interface IUpdateInstaller2
        Inherits IUpdateInstaller
        Property IsForced As Boolean
        Function Uninstall() As IInstallationResult
    End Interface

    Public Interface UpdateInstaller
        Inherits IUpdateInstaller2
    End Interface

    Public Interface IInstallationResult
        ReadOnly Property ResultCode As OperationResultCode
        ReadOnly Property RebootRequired As Boolean
        Function GetUpdateResult(ByVal updateIndex As Integer) As IUpdateInstallationResult
    End Interface

    Public Interface IUpdateInstallationResult
        ReadOnly Property ResultCode As OperationResultCode
        ReadOnly Property HResult As Integer
    End Interface

    Public Interface IUpdateHistoryEntry
        ReadOnly Property ResultCode As OperationResultCode
        ReadOnly Property ClientApplicationID As String
        ReadOnly Property [Date] As Date
        ReadOnly Property Operation As UpdateOperation
        ReadOnly Property UpdateIdentity As IUpdateIdentity
        ReadOnly Property Title As String
    End Interface

    Public Interface IUpdateHistoryEntryCollection
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IUpdateHistoryEntry
    End Interface

    ''' <summary>
    ''' The proxy a session downloads through; kept, not used.
    ''' </summary>
    Public Class WebProxy
        Public Property AutoDetect As Boolean
        Public Property Address As String
        Public Property BypassProxyOnLocal As Boolean
        Public Property UserName As String
        Private password As String

        Public Sub SetPassword(ByVal value As String)
            password = value
        End Sub
    End Class

    Public Enum OperationResultCode
        orcNotStarted = 0
        orcInProgress = 1
        orcSucceeded = 2
        orcSucceededWithErrors = 3
        orcFailed = 4
        orcAborted = 5
    End Enum

    Public Enum DownloadPriority
        dpLow = 1
        dpNormal = 2
        dpHigh = 3
    End Enum

    Public Enum UpdateType
        utSoftware = 1
        utDriver = 2
    End Enum

    Public Enum UpdateOperation
        uoInstallation = 1
        uoUninstallation = 2
    End Enum

    Public Enum InstallationRebootBehavior
        irbNeverReboots = 0
        irbAlwaysRequiresReboot = 1
        irbCanRequestReboot = 2
    End Enum

End Namespace
