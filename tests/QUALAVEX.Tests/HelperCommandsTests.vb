Imports System.IO
Imports MeldeLix.Constants.modEnums
Imports QUALAVEX
Imports Xunit

' The commands of the agent's own helpers, run through AgentCommands.Handlers as the check-in
' runs them; they share the settings tables with the server channel's tests.
<Collection("Server channel")>
Public Class HelperCommandsTests

    Private Shared Function Run(command As RemoteCommandIDs, parameters As String) As String
        Return AgentCommands.Handlers(command)(parameters)
    End Function

    <Fact>
    Public Sub IniCommandsWriteAndReadBackThroughTheAgentsTokens()
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Settings.BasePath)
        File.WriteAllText(Path.Combine(Settings.BasePath, "agent.ini"), "[Main]" & vbLf)

        Assert.Equal("OK", Run(RemoteCommandIDs.INIWrite, "%startpath%/agent.ini|Main|Color|blue on %COMPUTERID% in %ltsvcinstallname%"))
        Assert.Equal("blue on 42 in LTService", Run(RemoteCommandIDs.INIRead, "%ltsvcdir%/agent.ini|main|color"))
        ' modINI's own answers: its default for a missing key, "" and a failure for a missing file,
        ' and "URR" for a specification without a key.
        Assert.Equal("NotFound", Run(RemoteCommandIDs.INIRead, "%ltsvcdir%/agent.ini|Main|Size"))
        Assert.Equal("", Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.INIRead, "%ltsvcdir%/none.ini|Main|Color")).Message)
        Assert.Equal("OK", Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.INIWrite, "%ltsvcdir%/none.ini|Main|Color|red")).Message)
        Assert.False(File.Exists(Path.Combine(Settings.BasePath, "none.ini")))
        Assert.Equal("URR", Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.INIRead, "%ltsvcdir%/agent.ini|Main")).Message)
    End Sub

    <Fact>
    Public Sub PowerAndPrinterCommandsTakeTheirNonWindowsPathsOnLinux()
        Assert.False(ModCompatiblity.CompatOS(Compatiblity.WinNT))
        Assert.True(ModCompatiblity.CompatOS(Compatiblity.LINUX))
        ' ShutdownControl does nothing off NT and gives 0; the print commands refuse with "ERR";
        ' the printer scan finds no WMI printers to send and succeeds.
        Assert.Equal("0", Run(RemoteCommandIDs.Reboot, ""))
        Assert.Equal("ERR", Assert.Throws(Of CommandFailedException)(Function() Run(RemoteCommandIDs.printDefault, "Office")).Message)
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Assert.Equal("True", Run(RemoteCommandIDs.getPrinters, ""))
    End Sub

End Class
