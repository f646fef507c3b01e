' Part of a stand-in for the maker's system-wrappers library: the file and folder wrappers the program uses.
Namespace GALRIZO.System.Wrappers.IO

    Public Interface IFileInfoWrapper
        ReadOnly Property Name As String
        ReadOnly Property LastWriteTime As Date
    End Interface

    ''' <summary>
    ''' Passes each call to the wrapped file.
    ''' </summary>
    Public Class FileInfoWrapper
        Implements IFileInfoWrapper

        Private ReadOnly file As Global.System.IO.FileInfo

        Public Sub New(file As Global.System.IO.FileInfo)
            Me.file = file
        End Sub

        Public ReadOnly Property Name As String Implements IFileInfoWrapper.Name
            Get
                Return file.Name
            End Get
        End Property

        Public ReadOnly Property LastWriteTime As Date Implements IFileInfoWrapper.LastWriteTime
            Get
                Return file.LastWriteTime
            End Get
        End Property
    End Class

    Public Interface IDirectoryWrapper
        Function GetFileSystemEntries(path As String) As String()
    End Interface

    ''' <summary>
    ''' Passes each call to System.IO.Directory.
    ''' </summary>
    Public Class DirectoryWrapper
        Implements IDirectoryWrapper

        Public Function GetFileSystemEntries(path As String) As String() Implements IDirectoryWrapper.GetFileSystemEntries
            Return Global.System.IO.Directory.GetFileSystemEntries(path)
        End Function
    End Class

End Namespace
