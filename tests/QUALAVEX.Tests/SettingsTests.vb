Imports System.IO
Imports Microsoft.Win32
Imports QUALAVEX
Imports Xunit

<Collection("Server channel")>
Public Class SettingsTests

    <Fact>
    Public Sub SavedSettingsLoadBack()
        Settings.MainRegkey = "EvvaLinTest" & Path.GetRandomFileName().Replace(".", "")
        Settings.BasePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Settings.BasePath)
        Try
            Settings.ReadSettings(String.Empty)
            Settings.SystemSettings(16) = "http://127.0.0.1:8089"
            Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CheckinInterval) = 120
            Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.TicketTaskList) = New ArrayList From {New AutoStartupScanner.StartupDefinition(5, 2, "/tmp/run.sh", 3)}
            Diagnostics2.KeyValStorage.SafeSetKey("lt_nonetscan", "1")
            Settings.SaveSettings()

            Diagnostics2.KeyValStorage.IManagedDictionary.Clear()
            Settings.SystemSettings(16) = Nothing
            Settings.ReadSettings(String.Empty)
            Assert.Equal("http://127.0.0.1:8089", Settings.SystemSettings(16))
            Assert.Equal(120, CInt(Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CheckinInterval)))
            Dim startup As AutoStartupScanner.StartupDefinition = CType(CType(Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.TicketTaskList), ArrayList)(0), AutoStartupScanner.StartupDefinition)
            Assert.Equal("/tmp/run.sh", startup.Path)
            Assert.Equal(3, startup.Flags)
            Assert.Equal("1", Diagnostics2.KeyValStorage.SafeGetValue("lt_nonetscan"))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & Settings.MainRegkey, False)
        End Try
    End Sub

End Class
