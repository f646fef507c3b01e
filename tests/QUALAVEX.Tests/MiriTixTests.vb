Imports System.IO
Imports MiriTix.Utilities
Imports Xunit

Public Class MiriTixTests

    <Fact>
    Public Sub IniFileWritesAndReadsBack()
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllLines(path, {"[boot loader]", "default=disk1", "", "[operating systems]", "disk1=""XP"" /fastdetect"})
        Dim ini As New IniFile(path)
        ini.WriteString("operating systems", "disk1", """XP"" /fastdetect /SAFEBOOT:NETWORK")
        ini.WriteString("Boot Loader", "timeout", "30")
        ini.WriteString("new", "key", "a=b")

        Dim again As New IniFile(path)
        Assert.Equal("""XP"" /fastdetect /SAFEBOOT:NETWORK", again.GetString("operating systems", again.GetString("boot loader", "default", ""), ""))
        Assert.Equal("30", again.GetString("boot loader", "TIMEOUT", ""))
        Assert.Equal("a=b", again.GetString("new", "key", ""))
        Assert.Equal({"[boot loader]", "default=disk1", "timeout=30", ""}, File.ReadAllLines(path).Take(4))
    End Sub

    <Fact>
    Public Sub IniFileGivesTheDefaultWhenMissing()
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllLines(path, {"[a]", "x=1", "[b]", "y=2"})
        Dim ini As New IniFile(path)
        Assert.Equal("NotFound", ini.GetString("a", "y", "NotFound"))
        Assert.Equal("NotFound", ini.GetString("c", "x", "NotFound"))
        Assert.Equal("NotFound", New IniFile(path & ".none").GetString("a", "x", "NotFound"))
    End Sub

End Class
