' Stand-in for the Windows Update Agent's interop types (WUApiLib), which no package serves: the
' types and members the program calls, declared plainly. The agent's update objects come from the
' agent's searcher; nothing here talks to Windows Update.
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

End Namespace
