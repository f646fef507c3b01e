Imports System.IO
Imports System.Reflection
Imports Xunit

' PerfTest writes %windir%\qualavex\noperf, touches the performance counters and deletes the marker.
Public Class PerfTestTests

    Private Shared Sub RunPerfTest(windir As String)
        Dim old As String = Environment.GetEnvironmentVariable("windir")
        Environment.SetEnvironmentVariable("windir", windir)
        Try
            Assembly.Load("PerfTest").EntryPoint.Invoke(Nothing, Nothing)
        Finally
            Environment.SetEnvironmentVariable("windir", old)
        End Try
    End Sub

    <Fact>
    Public Sub MainReturnsAndLeavesNoMarker()
        Dim windir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(windir, "qualavex"))
        RunPerfTest(windir)
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(windir, "qualavex")))
    End Sub

    <Fact>
    Public Sub MainThrowsWithoutTheQualavexFolder()
        Dim windir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(windir)
        Dim ex As TargetInvocationException = Assert.Throws(Of TargetInvocationException)(Sub() RunPerfTest(windir))
        Assert.IsType(Of DirectoryNotFoundException)(ex.InnerException)
    End Sub

End Class
