Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports MeldeLix.Metrics
Imports MeldeLix.Patching
Imports MeldeLix.Scripting
Imports MeldeLix.Utilities
Imports Xunit

' MeldeLix: the evaluator and comparer the monitors use, the install search of software definitions,
' packed scripts with their engine, the text forms they are stored in, and effective metrics.
Public Class MeldeLixTests

    <Fact>
    Public Sub EvaluatorKeepsPrecedenceAndReadsVariables()
        Dim ev As New EquationEvaluator()
        ' NetMonitor passes its tracked values keyed with their percent signs.
        Dim vars As New Hashtable From {{"%max%", 110.0}, {"%min%", "100"}}
        Assert.Equal(60.0, ev.Evaluate("%max%-%min%/2", vars))
        Assert.Equal(3.0, ev.Evaluate("8-3-2"))
        Assert.Equal(8.0, ev.Evaluate("8/2*2"))
        Assert.Equal(-10.0, ev.Evaluate("(2+3)*-2"))
        Assert.Equal(4.0, ev.Evaluate("(2+3)-1"))
        ' Numbers read the same in every culture.
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Assert.Equal(3.0, ev.Evaluate("1.5*2"))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
        Assert.Throws(Of InvalidExpressionException)(Function() ev.Evaluate("%max%-%avg%", vars))
        Assert.Throws(Of InvalidExpressionException)(Function() ev.Evaluate("%max%*2"))
    End Sub

    <Fact>
    Public Sub ComparerTakesTheCodesItsCallersPass()
        ' Monitors are stored with two-letter codes (Settings.Save.vb writes them, NetMonitor reads them).
        For Each c As EvvaLinComparer.Comparers In [Enum].GetValues(GetType(EvvaLinComparer.Comparers))
            Assert.Equal(c, EvvaLinComparer.ConvertTextComparerToEnum(EvvaLinComparer.GetTextComparorFromEnum(c).ToUpper()))
        Next
        Dim num As Func(Of String, EvvaLinComparer.TypedComparisonValue) =
            Function(v) New EvvaLinComparer.TypedComparisonValue(v, EvvaLinComparer.ValueType.Numeric, CultureInfo.InvariantCulture)
        Assert.True(EvvaLinComparer.DoComparison(num("95"), EvvaLinComparer.ConvertTextComparerToEnum("gt"), num("90"), False, True))
        Assert.True(EvvaLinComparer.DoComparison(num("15"), EvvaLinComparer.ConvertTextComparerToEnum("bt"), num("10 and 20"), False, True))
        Assert.False(EvvaLinComparer.DoComparison(num("25"), EvvaLinComparer.ConvertTextComparerToEnum("bt"), num("10 and 20"), False, True))
        Assert.Throws(Of Exception)(Function() EvvaLinComparer.ConvertTextComparerToEnum("zz"))

        ' Script steps pass the older numbers 0 to 11.
        Assert.True(PackedScript.DoComparison("3", "4", "10"))
        Assert.True(PackedScript.DoComparison("B", "10", "a, b ,c"))
        Assert.False(PackedScript.DoComparison("", "0", "x"))
        Assert.Throws(Of Exception)(Function() PackedScript.DoComparison("a", "12", "b"))
    End Sub

    <Fact>
    Public Sub InstallSearchStoredInADefinitionFindsTheRightSoftware()
        Dim search As New InstallSearch()
        search.SetAsAndSearch()
        search.RootNode.AddComparisonNode("Name", "name", EvvaLinComparer.Comparers.Contains, "7-Zip", "7-zip")
        Dim anyVersion As InstallSearch.AbstractSearchNode = search.RootNode.AddOrNode()
        anyVersion.AddComparisonNode("Version", EvvaLinComparer.Comparers.GreaterThanOrEqual, "19.2.0")
        anyVersion.AddComparisonNode("Version", EvvaLinComparer.Comparers.InSet, "18.5.1,18.6.0")

        ' Stored under the definition's element and read back as SoftwareDefinition does.
        Dim doc As New XmlDocument()
        Dim holder As XmlElement = doc.CreateElement("InstallSearch")
        doc.AppendChild(holder)
        search.StoreInXml(holder, doc)
        Dim loaded As New InstallSearch()
        loaded.RevertFromXmlNode(DirectCast(holder.FirstChild, XmlElement))
        Dim root As InstallSearch.AbstractSearchNode = DirectCast(loaded.Clone(), InstallSearch).RootNode

        Assert.True(Matches(root, "7-Zip 19.00 (x64)", "19.2.1"))
        Assert.True(Matches(root, "7-Zip 18.05", "18.5.1"))
        Assert.False(Matches(root, "7-Zip 18.05", "18.5.2"))
        Assert.False(Matches(root, "WinZip", "19.2.1"))
        Assert.False(loaded.RevertFromXml("<InstallSearch><SearchNode /></InstallSearch>"))
    End Sub

    ' The walk the agent's patching makes over a search (PatchUtilities.CheckSoftwareAgainstSearchNode):
    ' the key names the installed program's field, which is compared with the node's DataKey.
    Private Shared Function Matches(node As InstallSearch.AbstractSearchNode, name As String, version As String) As Boolean
        Select Case node.NodeType
            Case InstallSearch.SearchType.AndNode
                Return node.ChildrenNodes.TrueForAll(Function(c) Matches(c, name, version))
            Case InstallSearch.SearchType.OrNode
                Return node.ChildrenNodes.Exists(Function(c) Matches(c, name, version))
            Case Else
                Dim value As String = If(node.EvvaLinObjectKey.ToLower() = "name", name, version)
                Return EvvaLinComparer.DoComparison(value, CInt(node.ComparisonOperator.Value), node.DataKey, False, False)
        End Select
    End Function

    Private Shared Function NewScript(id As Integer, message As String) As PackedScript
        Dim ps As New PackedScript()
        ps.InitializeScriptDataSet()
        ps.ModifyScriptGuid(Guid.NewGuid().ToString())
        ps.ScriptId = id
        ps.ScriptName = "Clean 'temp'"
        ps.IsOfflineScript = True
        ps.ScriptGlobals = "scriptengineenablelogger=True|greeting=hi%3Dthere"
        ps.AddScriptStep(PackedScript.FunctionTypes.InitialCheck, PackedScript.FunctionIdentifiers.InitialIfTrue, "", "", "", "", "", 0, 0, 0)
        ps.AddScriptStep(PackedScript.FunctionTypes.ThenSection, PackedScript.FunctionIdentifiers.ScriptLogMessage, message, "", "", "", "", 1, 0, 0, 2)
        Return ps
    End Function

    <Fact>
    Public Sub UnlicensedScriptSurvivesTheAgentsXmlAndTheScriptsTable()
        Dim ps As PackedScript = NewScript(42, "x is %x%")
        Assert.Equal(PackedScript.LicenseTypes.Unlicensed, CType(ps.LicenseType, PackedScript.LicenseTypes))

        Dim fromXml As New PackedScript()
        fromXml.RevertFromXmlString(ps.ConvertToXml())

        ' An unlicensed script's columns are only gzipped, so it is written and read without a CD key.
        Dim sql As String = ps.BuildLtScriptsInsertStatement()
        Assert.StartsWith("INSERT  INTO `Lt_Scripts` SET ", sql)
        Assert.Contains("`ScriptName`='Clean \'temp\''", sql)
        Dim columns As String() = {"ScriptId", "FolderId", "ScriptName", "ScriptNotes", "Permission", "EditPermission", "ComputerScript",
                                   "LocationScript", "MaintenanceScript", "FunctionScript", "ScriptVersion", "ScriptGuid", "AutomationTimeMinutes", "ScriptFlags"}
        Dim values As String() = {"42", "0", ps.ScriptName, "", "", "", "0", "0", "0", "0", "1", ps.ScriptGuid, "0", "1"}
        Dim table As New DataTable()
        Array.ForEach(columns, Sub(c) table.Columns.Add(c))
        table.Columns.Add("LicenseData", GetType(Byte()))
        table.Columns.Add("ScriptData", GetType(Byte()))
        Dim row As DataRow = table.NewRow()
        For i As Integer = 0 To columns.Length - 1
            row(columns(i)) = values(i)
        Next
        row("LicenseData") = Encoding.ASCII.GetBytes(StringUtilities.GzipString(ps.GetLicenseXmlString()))
        row("ScriptData") = Encoding.ASCII.GetBytes(ps.BuildLtScriptsStepsColumn())
        Dim fromRow As New PackedScript()
        Assert.True(fromRow.LoadFromDataRow(row))
        Assert.False(fromRow.IsEncrypted)

        For Each loaded As PackedScript In {fromXml, fromRow}
            Assert.Equal(42, loaded.ScriptId)
            Assert.Equal("Clean 'temp'", loaded.ScriptName)
            Assert.True(loaded.IsOfflineScript)
            Assert.Equal(PackedScript.LicenseTypes.Unlicensed, CType(loaded.LicenseType, PackedScript.LicenseTypes))
            Assert.Equal(ps.ScriptGlobals, loaded.ScriptGlobals)
            Dim stepRead As PackedScript.ScriptStep = loaded.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ThenSection).Single()
            Assert.Equal("x is %x%", stepRead.ParamOne)
            Assert.Equal(2, stepRead.IndentationCount)
        Next

        ' A script without steps writes no step table; it reads back and takes steps all the same.
        Dim empty As New PackedScript()
        empty.InitializeScriptDataSet()
        empty.ModifyScriptGuid(ps.ScriptGuid)
        Dim emptyFromXml As New PackedScript()
        emptyFromXml.RevertFromXmlString(empty.ConvertToXml())
        row("ScriptData") = Encoding.ASCII.GetBytes(empty.BuildLtScriptsStepsColumn())
        Dim emptyFromRow As New PackedScript()
        Assert.True(emptyFromRow.LoadFromDataRow(row))
        For Each loaded As PackedScript In {emptyFromXml, emptyFromRow}
            loaded.AddScriptStep(PackedScript.FunctionTypes.ThenSection, PackedScript.FunctionIdentifiers.ScriptLogMessage, "y", "", "", "", "", 0, 0, 0)
            Assert.Equal("y", loaded.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ThenSection).Single().ParamOne)
        Next

        ' Script data of another script is refused, and a licensed script is not written without a key.
        row("ScriptGuid") = Guid.NewGuid().ToString()
        Assert.False(New PackedScript().LoadFromDataRow(row))
        ps.LicenseType = PackedScript.LicenseTypes.FullyLicensed
        Assert.Equal("", ps.BuildLtScriptsStepsColumn())

        ' Steps saved before 2007 have no Indentation and read as level 0.
        Dim oldData As String = "<ScriptData><Scripts><ScriptVersion>1</ScriptVersion></Scripts><ScriptSteps><Action>2</Action>" &
            "<FunctionId>29</FunctionId><Param1>old</Param1><Param2 /><Param3 /><Param4 /><Param5 /><Sort>0</Sort><Continue>0</Continue>" &
            "<OsLimit>0</OsLimit></ScriptSteps></ScriptData>"
        Dim old As New PackedScript()
        old.RevertFromXmlString("<PackedScript><sd>" & StringUtilities.GzipString(oldData) & "</sd></PackedScript>")
        Assert.Equal(0, old.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ThenSection).Single().IndentationCount)
    End Sub

    <Fact>
    Public Sub VariablesKeepTheirDollarSignsAndMatchTheirNamesAsText()
        Dim si As New ScriptInstance(NewScript(7, "x"))
        si.SetInternalVariableValue("%share%", "\\srv\C$")
        si.SetVariables(New Dictionary(Of String, String) From {{"@a.b@", "D$1"}})
        Assert.Equal("\\srv\C$ D$1 @axb@", si.DoVariableReplacements("%share% @a.b@ @axb@"))
    End Sub

    <Fact>
    Public Sub ArchivedInstanceComesBackWithItsResultAndTimeRecords()
        Dim si As New ScriptInstance(NewScript(7, "x"))
        si.SetInternalVariableValue("%x%", "5")
        si.AsyncScriptStepResult = ScriptFunctionResult.CreateSuccessResult()
        si.AsyncScriptStepResult.ResultData = "done|50%"
        si.TimeRecorder = New ScriptTimeRecorder("T-7", 1, "Disk|full", "Maint", "ops@example.org")
        si.TimeRecorder.TimeRecords.Add(New ScriptTimeRecord("cleanup, temp", "15", "Maint", "me"))

        Dim back As New ScriptInstance(si.SerializeInstanceInformation())

        Assert.Equal(ScriptFunctionResult.ResultCodes.StepSucceeded, back.AsyncScriptStepResult.ResultCode)
        Assert.True(back.AsyncScriptStepResult.AdvanceScript)
        Assert.Equal("done|50%", back.AsyncScriptStepResult.ResultData)
        Assert.Equal("Disk|full", back.TimeRecorder.Subject)
        Assert.Equal("cleanup, temp", back.TimeRecorder.TimeRecords.Single().Description)
        Assert.Equal("5", back.GetInternalVariableValue("%x%"))
        Assert.Equal("hi=there", back.GetScriptVariableValue("@greeting@"))
        Assert.Equal(7, back.CurrentScript.ScriptId)
    End Sub

    <Fact>
    Public Sub TextFormsRoundTripExactly()
        Dim value As String = "a|b,c=d;e&f%7C" & vbCrLf & vbTab & "ü €"
        Dim encoded As String = StringUtilities.EvvaLinStringEncode(value)
        Assert.DoesNotMatch("[|,=;\r\n]", encoded)
        Assert.Equal(value, StringUtilities.EvvaLinStringDecode(encoded))
        Dim start As ScriptDebuggingInformation.ScriptStartInformation =
            ScriptDebuggingInformation.DecodeScriptStartInformation(ScriptDebuggingInformation.EncodeScriptStartInformation(12, 3, 1, 40, 0, value))
        Assert.Equal(12, start.ScriptId)
        Assert.Equal(value, start.Parameters)

        Dim xml As String = New String("x"c, 5000) & value
        Dim packed As String = StringUtilities.GzipString(xml)
        Assert.True(packed.Length < 200 AndAlso packed.All(Function(ch) AscW(ch) < 128))
        Assert.Equal(xml, StringUtilities.GunzipString(packed))
        Assert.ThrowsAny(Of Exception)(Function() StringUtilities.GunzipString(Convert.ToBase64String(Encoding.ASCII.GetBytes("<not gzip>"))))

        Dim sqlText As String = "O'Brien \ ""x"" " & vbCrLf & ChrW(0) & ChrW(26) & "\'"
        Dim escaped As String = StringUtilities.EscapeStringForSql(sqlText)
        Assert.DoesNotMatch("(?<!\\)(\\\\)*'", escaped)
        Assert.Equal(sqlText, ReadMySqlLiteral(escaped))
    End Sub

    ' How MySQL reads the backslash escapes of a quoted string.
    Private Shared Function ReadMySqlLiteral(escaped As String) As String
        Dim named As New Dictionary(Of String, String) From {{"0", ChrW(0)}, {"n", vbLf}, {"r", vbCr}, {"Z", ChrW(26)}}
        Return Regex.Replace(escaped, "\\(.)", Function(m) If(named.ContainsKey(m.Groups(1).Value), named(m.Groups(1).Value), m.Groups(1).Value), RegexOptions.Singleline)
    End Function

    <Fact>
    Public Sub PoliciesForOneMetricFoldIntoTheFasterOne()
        Dim template As Guid = Guid.NewGuid()
        Dim hourly As New MetricPolicy With {.TemplateGuid = template, .TargetType = 1, .TargetId = 7, .SampleIntervalInSeconds = 3600, .SampleIntervalId = 4}
        Dim minutely As New MetricPolicy With {.TemplateGuid = template, .TargetType = 1, .TargetId = 7, .SampleIntervalInSeconds = 60, .SampleIntervalId = 1}
        Dim kept As EffectiveMetricPolicy = EffectiveMetricPolicy.CreateFromMetricPolicy(hourly, "C:")
        Dim other As EffectiveMetricPolicy = EffectiveMetricPolicy.CreateFromMetricPolicy(minutely, "C:")
        Assert.True(kept.IsLogicallyEquivalent(other))
        Assert.False(kept.IsLogicallyEquivalent(EffectiveMetricPolicy.CreateFromMetricPolicy(minutely, "D:")))
        Assert.False(kept.IsConfigurationEquivalent(other))

        kept.MergePolicy(other)
        Assert.True(kept.IsConfigurationEquivalent(other))
        Assert.False(kept.IsValidForCollection())
        kept.EffectiveMetricId = 12
        Assert.True(kept.IsValidForCollection())
    End Sub

End Class
