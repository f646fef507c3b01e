Imports System.IO
Imports MeldeLix.Scripting
Imports Microsoft.Win32
Imports QUALAVEX
Imports Xunit
Imports F = MeldeLix.Scripting.PackedScript.FunctionIdentifiers

' Packed scripts run by the engine with the agent's host, as RunAdvancedInstruction runs them; the
' host expands the agent's tokens from the settings tables the server channel's tests share.
<Collection("Server channel")>
Public Class ScriptStepsTests

    Private Const ThenSection As Integer = PackedScript.FunctionTypes.ThenSection

    Private Shared Function NewScript(ifStep As F, ifParameter As String, ParamArray steps As Object()()) As PackedScript
        Dim ps As New PackedScript()
        ps.InitializeScriptDataSet()
        ps.ModifyScriptGuid(Guid.NewGuid().ToString())
        ps.ScriptGlobals = "scriptengineenablelogger=True"
        ps.AddScriptStep(PackedScript.FunctionTypes.InitialCheck, ifStep, ifParameter, "0", "", "", "", 0, 0, 0)
        ' Each step: section, function, Param1 to Param4 and, optionally, its OS filter.
        For Each s As Object() In steps
            ps.AddScriptStep(CInt(s(0)), CInt(s(1)), CStr(s(2)), CStr(s(3)), CStr(s(4)), CStr(s(5)), "", 0, 0, If(s.Length > 6, CInt(s(6)), 0))
        Next
        Return ps
    End Function

    Private Shared Function RunToTheEnd(ps As PackedScript, ParamArray variables As Dictionary(Of String, String)()) As List(Of ScriptInstance)
        Dim spu As New ScriptProcessingUnit(New UltimateHost())
        Try
            Dim instances As New List(Of ScriptInstance)
            For Each v As Dictionary(Of String, String) In variables
                Dim si As New ScriptInstance(ps) With {.TargetOs = "Linux"}
                si.SetVariables(v)
                spu.AddScriptInstance(si)
                instances.Add(si)
            Next
            StubServerProcess.WaitFor(Function() Not instances.Exists(Function(si) Not si.IsFinished), "the scripts did not finish", 30)
            Return instances
        Finally
            spu.ResetKeepRunningFlag()
        End Try
    End Function

    <Fact>
    Public Sub StepsActOnThisComputerAndABadParameterFailsTheScript()
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "marker"), "")
        Dim keyName As String = "Software\" & Guid.NewGuid().ToString("N")
        Dim value As String = "HKEY_CURRENT_USER\" & keyName & "\Color"
        Dim ps As PackedScript = NewScript(F.InitialFileCheck, "@marker@",
            ({ThenSection, F.VariableSet, "", "then", "branch", ""}),
            ({ThenSection, F.Shell, "echo shell says @branch@ on %computerid%", "", "", ""}),
            ({ThenSection, F.RegistrySetValue, value, "blue @branch@", "", ""}),
            ({ThenSection, F.IfRegistryCheck, value, "2", "blue then", ":matched"}),
            ({ThenSection, F.ScriptLogMessage, "registry differs", "", "", ""}),
            ({ThenSection, F.ScriptNote, ":matched", "", "", ""}),
            ({ThenSection, F.FileWriteText, folder & "/out.txt", "%shellresult%, %registryresult%", "", ""}),
            ({ThenSection, F.VariableSet, "1", folder & "/out.txt", "@fromfile@", ""}),
            ({ThenSection, F.ScriptLogMessage, "read @fromfile@", "", "", ""}),
            ({ThenSection, F.ScriptMath, "(@count@+1)*6", "answer", "", ""}),
            ({PackedScript.FunctionTypes.ElseSection, F.VariableSet, "", "else", "branch", ""}),
            ({PackedScript.FunctionTypes.ElseSection, F.ScriptMath, "2+", "answer", "", ""}),
            ({PackedScript.FunctionTypes.ElseSection, F.ScriptLogMessage, "after the bad step", "", "", ""}))
        Try
            Dim finished As List(Of ScriptInstance) = RunToTheEnd(ps, New Dictionary(Of String, String) From {{"@marker@", folder & "/marker"}, {"@count@", "6"}},
                                                                      New Dictionary(Of String, String) From {{"@marker@", folder & "/none"}})
            Dim found As ScriptInstance = finished(0), missing As ScriptInstance = finished(1)

            Assert.Equal(ScriptInstance.ScriptStates.FinishedSucceeded, found.CurrentScriptState)
            Assert.Equal("shell says then on 42", found.GetInternalVariableValue("%shellresult%"))
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyName)
                Assert.Equal("blue then", key.GetValue("Color"))
            End Using
            Assert.Equal("shell says then on 42, blue then", found.GetScriptVariableValue("@fromfile@"))
            Assert.Contains("read shell says then on 42, blue then", found.ScriptLog.Split({Environment.NewLine}, StringSplitOptions.None))
            Assert.Contains("L9 F29 Message(1): read shell says then on 42, blue then", found.ScriptLog)
            Assert.DoesNotContain("registry differs", found.ScriptLog)
            Assert.Equal("42", found.GetScriptVariableValue("@answer@"))

            Assert.Equal(ScriptInstance.ScriptStates.FinishedFailed, missing.CurrentScriptState)
            Assert.Equal("else", missing.GetScriptVariableValue("@branch@"))
            Assert.Equal("1", missing.GetInternalVariableValue("%errorlevel%"))
            Assert.StartsWith("Found addition operator but not enough", missing.CurrentScriptStateMessage)
            Assert.DoesNotContain("after the bad step", missing.ScriptLog)
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(keyName, False)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub JumpsAndTheOsFilterDecideWhichStepsRun()
        ' Jump to :one when @n@ is 1, to :other when it is not 2, end the script when it is 2.
        Dim ps As PackedScript = NewScript(F.InitialIfTrue, "",
            ({ThenSection, F.VariableCheck, "@n@", "2", "1", ":one"}),
            ({ThenSection, F.VariableCheck, "@n@", "2", "2", "!:other"}),
            ({ThenSection, F.ScriptLogMessage, "step-two", "", "", ""}),
            ({ThenSection, F.VariableCheck, "@n@", "2", "2", ""}),
            ({ThenSection, F.ScriptNote, ":one", "", "", ""}),
            ({ThenSection, F.ScriptLogMessage, "step-mac", "", "", "", 13}),
            ({ThenSection, F.ScriptLogMessage, "step-linux", "", "", "", 14}),
            ({ThenSection, F.ScriptGoto, ":missing", "", "", ""}),
            ({ThenSection, F.ScriptNote, ":other", "", "", ""}),
            ({ThenSection, F.ScriptLogMessage, "step-other", "", "", ""}))
        ' The OS filter applies only to scripts run for a computer (@computerid@ set).
        Dim finished As List(Of ScriptInstance) = RunToTheEnd(ps, New Dictionary(Of String, String) From {{"@n@", "1"}, {"@computerid@", "42"}},
                        New Dictionary(Of String, String) From {{"@n@", "1"}},
                        New Dictionary(Of String, String) From {{"@n@", "2"}},
                        New Dictionary(Of String, String) From {{"@n@", "3"}})
        Dim logs As List(Of String) = finished.ConvertAll(Function(si) String.Join(",", si.ScriptLog.Split({Environment.NewLine}, StringSplitOptions.None).Where(Function(l) l.StartsWith("step-"))))
        Assert.Equal({"step-linux", "step-mac,step-linux", "step-two", "step-other"}, logs)
        Assert.Equal("FinishedFailed,FinishedFailed,FinishedSucceeded,FinishedSucceeded", String.Join(",", finished.ConvertAll(Function(si) si.CurrentScriptState)))
        Assert.Equal("Label not found: :missing", finished(0).CurrentScriptStateMessage)
    End Sub

End Class
