Imports System.IO
Imports System.Xml
Imports MeldeLix.Constants.modEnums
Imports MeldeLix.Utilities
Imports Microsoft.Win32
Imports QUALAVEX
Imports Xunit

' Patch windows, the reboot policy's window, software definitions, the Windows Update policy
' command and the patch records. They share the settings and the agent's key with the server
' channel's tests.
<Collection("Server channel")>
Public Class PatchingTests

    ''' <summary>
    ''' Runs test under an agent key of its own, deleted afterwards.
    ''' </summary>
    Private Shared Sub WithAgentKey(test As Action)
        Settings.MainRegkey = "EvvaLinTest" & Path.GetRandomFileName().Replace(".", "")
        Try
            test()
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & Settings.MainRegkey, False)
            PatchingSystem.InstallPolicy = Nothing
            PatchingSystem.RebootPolicy = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub DaysAfterPatchTuesdayWindowFallsOnItsDay()
        WithAgentKey(
            Sub()
                ' The second Tuesday of December 2026 is the 8th, of January 2027 the 12th.
                Assert.Equal(New Date(2026, 12, 8), PatchingOrchestrator.GetPatchTuesday(New Date(2026, 12, 20)))
                PatchingSystem.InstallPolicy = New InstallSoftwarePolicy With {.Day = DayOptions.Custom, .CustomAction = 2, .DaysAfter = 2, .StartTime = 22, .Duration = 2}
                PatchingOrchestrator.ScheduleNextInstallWindow(New Date(2026, 12, 1, 9, 0, 0), True)
                ' DaysAfter + 1 days after Patch Tuesday, for Duration 2's hour and a half.
                Assert.Equal(New Date(2026, 12, 11, 22, 0, 0), PatchingSystem.InstallPolicy.NextWindowStartTime)
                Assert.Equal(New Date(2026, 12, 11, 23, 30, 0), PatchingSystem.InstallPolicy.NextWindowEndTime)
                Assert.Equal(New Date(2026, 12, 11, 22, 0, 0).ToString("o"), Registry.LocalMachine.OpenSubKey(EvvaLinSvcBaseRegKey & "Patching\Windows").GetValue("Next0"))
                ' Once this month's window has ended, next month's.
                PatchingOrchestrator.ScheduleNextInstallWindow(New Date(2026, 12, 12), True)
                Assert.Equal(New Date(2027, 1, 15, 22, 0, 0), PatchingSystem.InstallPolicy.NextWindowStartTime)
            End Sub)
    End Sub

    <Fact>
    Public Sub RebootWindowFollowsTheInstallWindowOrItsOwnSchedule()
        WithAgentKey(
            Sub()
                ' Monday 14 December 2026 at noon; the install window is Tuesday at 2:00 for an hour.
                Dim monday As New Date(2026, 12, 14, 12, 0, 0)
                PatchingSystem.InstallPolicy = New InstallSoftwarePolicy With {.Day = DayOptions.Tuesday, .StartTime = 2, .Duration = 0}
                ' Action 1: the install window, its end extended by (ExtendReboot + 1) * 10 minutes.
                PatchingSystem.RebootPolicy = New RebootPolicy With {.RebootAction = 1, .ExtendReboot = 2}
                PatchingOrchestrator.ScheduleNextInstallWindow(monday, True, False, True)
                Assert.Equal(New Date(2026, 12, 15, 2, 0, 0), PatchingSystem.RebootPolicy.NextWindowStartTime)
                Assert.Equal(New Date(2026, 12, 15, 3, 30, 0), PatchingSystem.RebootPolicy.NextWindowEndTime)
                ' Action 2: a schedule of its own, Fridays at 23:00.
                PatchingSystem.RebootPolicy = New RebootPolicy With {.RebootAction = 2, .Day = DayOptions.Friday, .StartTime = 23}
                PatchingOrchestrator.ScheduleNextInstallWindow(monday, False, False, True)
                Assert.Equal(New Date(2026, 12, 18, 23, 0, 0), PatchingSystem.RebootPolicy.NextWindowStartTime)
                ' Any other action has no window.
                PatchingSystem.RebootPolicy = New RebootPolicy With {.RebootAction = 0, .Day = DayOptions.Friday}
                Assert.Null(PatchingOrchestrator.ResolveSchedulePolicy(2, includeRebootPolicy:=True))
                Assert.Equal(Date.MinValue, PatchingSystem.RebootPolicy.NextWindowStartTime)
            End Sub)
    End Sub

    <Fact>
    Public Sub SoftwareDefinitionReadsBackAndIsRefusedWhenItsSignatureFails()
        Dim definition As New SoftwareDefinition With {.DefinitionName = "Editor", .SoftwareVersion = New SuperVersion("2.10.1"), .ApplicableOperatingSystemBits = 2,
            .CatalogValidation = Convert.ToBase64String(New Byte(255) {})}
        definition.InstallBasics.DownloadFiles.Add(New SoftwareDefinition.DefinitionBasics.DownloadFileInformation With {
            .DownloadUrl = "http://127.0.0.1/editor.msi", .FileLocation = "%tempdir%\editor.msi", .AliasName = "setup", .MD5Validation = ""})
        definition.InstallBasics.ExecutionCommand = "msiexec"
        definition.InstallBasics.PostInstruction.InstructionType = SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunCustomScript
        Dim doc As New XmlDocument()
        doc.LoadXml(definition.ConvertToXml())
        Dim copy As New SoftwareDefinition()
        copy.RevertFromXmlDocument(doc)
        ' The identifier the catalog signs covers the ids, the encrypted steps and the search.
        Assert.Equal(definition.BuildHashIdentifier(), copy.BuildHashIdentifier())
        Assert.Equal({"Editor", "2.10.1", "%setup%", "msiexec"}, {copy.DefinitionName, copy.SoftwareVersion.ToString(), copy.InstallBasics.DownloadFiles(0).AliasNameAsVariable, copy.InstallBasics.ExecutionCommand})
        Assert.Equal(SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunCustomScript, copy.InstallBasics.PostInstruction.InstructionType)
        ' Installed 2.9 is below 2.10.1, so the definition is still to install.
        Assert.False(New SuperVersion("2.9") >= copy.SoftwareVersion)
        Assert.False(copy.IsOsBitSizeAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemSide.OS32Bit))

        ' The loader refuses it, as it does a file that does not read.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Try
            File.WriteAllText(Path.Combine(folder, "editor.xml"), definition.ConvertToXml())
            File.WriteAllText(Path.Combine(folder, "broken.xml"), "<SoftwareDefinition><DefinitionGuid>none</DefinitionGuid></SoftwareDefinition>")
            PatchingSystem.SoftwareDefinitions = New List(Of SoftwareDefinition) From {definition}
            PatchingSystem.LoadSoftwareDefinitions(folder)
            Assert.Empty(PatchingSystem.SoftwareDefinitions)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub AFailedPreInstallScriptStopsTheInstall()
        ' The pre-install script ends failed (its goto finds no label), so the installer never runs.
        Dim script As New MeldeLix.Scripting.PackedScript()
        script.InitializeScriptDataSet()
        script.ModifyScriptGuid(Guid.NewGuid().ToString())
        script.AddScriptStep(MeldeLix.Scripting.PackedScript.FunctionTypes.InitialCheck, MeldeLix.Scripting.PackedScript.FunctionIdentifiers.InitialIfTrue, "", "", "", "", "", 0, 0, 0)
        script.AddScriptStep(MeldeLix.Scripting.PackedScript.FunctionTypes.ThenSection, MeldeLix.Scripting.PackedScript.FunctionIdentifiers.ScriptGoto, ":missing", "", "", "", "", 0, 0, 0)
        Dim basics As SoftwareDefinition.DefinitionBasics = New SoftwareDefinition().InstallBasics
        basics.PreInstruction.InstructionType = SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunCustomScript
        basics.PreInstruction.InstructionSupport = script.ConvertToXml()
        Dim marker As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        basics.ExecutionCommand = "touch"
        basics.ExecutionParameters = marker
        Dim transcript As New Text.StringBuilder()
        Assert.False(PatchUtilities.RunSoftwareDefinitionBasics(basics, New PatchingHost(), New UltimateHost(), transcript))
        Assert.Contains("Preinstruction failed", transcript.ToString())
        Assert.False(File.Exists(marker))
    End Sub

    <Fact>
    Public Sub DaytimePatchingIsTurnedOffAgainWhenTheServerSendsNoPatches()
        Using server As New StubServerProcess()
            server.PointAgentHere()
            server.WaitUntilAnswered()
            Directory.CreateDirectory(Path.Combine(server.Data, "answers"))
            File.WriteAllText(Path.Combine(server.Data, "answers", "37.txt"), "")
            WithAgentKey(
                Sub()
                    PatchingSystem.SoftwarePolicy = New InstallSoftwarePolicy()
                    Try
                        Assert.Throws(Of CommandFailedException)(Function() AgentCommands.Handlers(QualaVexCommandIDs.StartAppCareDaytimePatching)(""))
                    Finally
                        PatchingSystem.SoftwarePolicy = Nothing
                    End Try
                    Assert.Equal(0, PatchingSystem.PatchStats.DaytimePatching)
                    Dim flags() As String = server.RequestLines().Where(Function(line) line.Contains("80409=")).ToArray()
                    Assert.Equal(2, flags.Length)
                    Assert.Contains(" 80409=0&", flags(1))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub WindowsUpdateCommandWritesThePolicyValuesOfItsFunction()
        Dim windowsUpdate As Func(Of String, String) = AgentCommands.Handlers(RemoteCommandIDs.WindowsUpdate)
        Const explorer As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\Explorer"
        Const securityCenter As String = "SOFTWARE\Microsoft\Security Center"
        Try
            Assert.Equal("Disabled Access to the Windows Update Agent", windowsUpdate("7|1"))
            Assert.Equal(1, Registry.LocalMachine.OpenSubKey(explorer).GetValue("HideSCAHealth"))
            Assert.Equal(1, Registry.LocalMachine.OpenSubKey(securityCenter).GetValue("UpdatesDisableNotify"))
            Assert.Equal("Enabled Access to the Windows Update Agent", windowsUpdate("7|0"))
            Assert.Null(Registry.LocalMachine.OpenSubKey(explorer).GetValue("HideSCAHealth"))
            Assert.Null(Registry.LocalMachine.OpenSubKey(securityCenter).GetValue("UpdatesDisableNotify"))
            Dim failed As CommandFailedException = Assert.Throws(Of CommandFailedException)(Function() windowsUpdate("4|"))
            Assert.Equal("Failed to update Windows Update Settings - Invalid Parameters.", failed.Message)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(explorer, False)
            Registry.LocalMachine.DeleteSubKeyTree(securityCenter, False)
        End Try
    End Sub

    <Fact>
    Public Sub ErroredPatchIsReportedOnceAndClearedOnlyByItsOwnMark()
        Using server As New StubServerProcess()
            server.PointAgentHere()
            server.WaitUntilAnswered()
            WithAgentKey(
                Sub()
                    Dim id As String = "6b6c8a47-0d1c-4a5e-9f1e-3c2b1a000002"
                    modHotfix.RecordErroredPatch(id, False)
                    modHotfix.RecordErroredPatch(id, False)
                    Assert.Equal("1", Mark("Errored", id))
                    ' Saved is told to the server as hs=-1, errored as hf=-1, each once.
                    modHotfix.RecordSavedPatch(id, False)
                    Dim posts() As String = server.RequestLines().Where(Function(line) line.Contains("CMD=29")).ToArray()
                    Assert.Equal(2, posts.Length)
                    Assert.EndsWith("hf=-1&hs=0&hf1=" & id & "&CMD=29&ID=42", posts(0))
                    Assert.EndsWith("hf=0&hs=-1&hf1=" & id & "&CMD=29&ID=42", posts(1))
                    ' A value other than the mark "1" stays; the mark is removed.
                    Using saved As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Patches\Saved\")
                        saved.SetValue(id, "2")
                    End Using
                    modHotfix.RecordSavedPatch(id, True)
                    modHotfix.RecordErroredPatch(id, True)
                    Assert.Equal("2", Mark("Saved", id))
                    Assert.Null(Mark("Errored", id))
                End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' The patch's value under Patches\kind, read through the key the patch records open.
    ''' </summary>
    Private Shared Function Mark(kind As String, id As String) As Object
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(EvvaLinSvcBaseRegKey & "Patches\" & kind & "\")
            Return key.GetValue(id)
        End Using
    End Function
End Class
