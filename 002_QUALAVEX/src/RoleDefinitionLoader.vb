' Builds the list of roles that apply to this machine from role definitions held in GlobalSettings
' under RoleDefinitionPaths. It first evaluates the definitions whose MatchKey is empty, then
' repeats for each key returned by the server's cmdGetServerDetectedRoles request. A definition
' matches when its expanded FieldName passes its comparison against its expanded Result, which
' yields a RoleMatch. A match also pulls in the definitions keyed by its ParentId, recursively.
' JoinRoleEntries turns the matches into one string, and any error while loading gives an empty
' list.
Imports EvvaLin.Interfaces
Imports MeldeLix.Constants.modEnums

Module RoleDefinitionLoader
	Public Const RoleDefinitionsSection As String = "RoleDefinitions"

	Friend Function LoadRoleDefinitions() As ArrayList
		CompatibilityChecker.DisableWowRedirection()
		Try
			Dim roles As New ArrayList

			' A missing key or a Nothing value is logged and returns an empty list instead of
			' failing the cast below.
			If QUALAVEX.Settings.GlobalSettings.ContainsKey(GSettings.RoleDefinitionPaths) = False OrElse QUALAVEX.Settings.GlobalSettings(GSettings.RoleDefinitionPaths) Is Nothing Then
				AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.fmf(94210))
				Return New ArrayList
			End If

			Dim definitions As ArrayList = CType(QUALAVEX.Settings.GlobalSettings(GSettings.RoleDefinitionPaths), ArrayList)
			' The default key "" selects definitions whose MatchKey was left at its empty default.
			roles.AddRange(CollectMatches(definitions))

			' Results from every pass are appended without removing duplicates, so a key the
			' server sends twice adds its matches twice.
			For Each key As String In RequestRoleKeys()
				roles.AddRange(CollectMatches(definitions, key))
			Next

			Return roles
		Catch ex As Exception
			AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.fmf(94244) & ex.Message)
		End Try
		' Reached only when an exception was caught above.
		Return New ArrayList
	End Function

	Private Function RequestRoleKeys() As String()
		Diagnostics2.Tracer.WriteTrace(StringTable.fmf(94412))
		Dim result() As String
		Dim params As New Collections.Specialized.NameValueCollection
		params.Clear()
		params.Add(StringTable.fmf(94353), StringTable.fmf(113357))
		AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.fmf(94348))
		' Only the first segment of the reply is used. VB's Split returns one empty element for an
		' empty reply, so rSplit(0) always exists.
		Dim rSplit() As String = Split(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdGetServerDetectedRoles, params, ""), StringTable.fmf(39762))
		Diagnostics2.Tracer.WriteTrace(StringTable.fmf(94382), rSplit(0))
		AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.fmf(94587), rSplit(0)))

		If rSplit(0).Length > 0 Then
			result = Split(rSplit(0), StringTable.fmf(40801))
		Else
			result = New String() {}
		End If

		Return result
	End Function

	Private Function CollectMatches(ByRef definitions As ArrayList, Optional key As String = "") As ArrayList
		Dim retl As New ArrayList

		' Each entry is cast to RoleDefinition, so any other item type in the settings list throws
		' and ends the load with an empty list.
		For Each definition As RoleDefinition In definitions
			If definition.MatchKey = key Then
				Dim match As RoleMatch = EvaluateDefinition(definition)
				If match IsNot Nothing Then
					retl.Add(match)
					' A match recurses into definitions whose MatchKey equals its ParentId. For
					' example, A with ParentId "x" adds A, then evaluates everything keyed "x".
					' The only guard skips a ParentId equal to the current key.
					If definition.ParentId <> key Then retl.AddRange(CollectMatches(definitions, definition.ParentId))
				End If
			End If
		Next

		Return retl
	End Function

	Private Function EvaluateDefinition(definition As RoleDefinition) As RoleMatch
		' Kinds 0 and 1 are always evaluated. Kind 4 is evaluated only in a 32-bit process
		' (IntPtr.Size 4) and kind 5 only in a 64-bit one. Every other kind yields no match.
		Select Case definition.ElementKind
		Case 0, 1
		Case 4
			If IntPtr.Size <> 4 Then Return Nothing
		Case 5
			If IntPtr.Size <> 8 Then Return Nothing
		Case Else
			Return Nothing
		End Select

		Dim s As String = SystemTasks.ExpandEvvaLinPath(definition.FieldName)
		' If expansion leaves FieldName unchanged, or the expanded text starts and ends with the
		' two table strings, the definition is logged and yields no match.
		If s = definition.FieldName OrElse (s.StartsWith(StringTable.fmf(73485)) AndAlso s.EndsWith(StringTable.fmf(94491))) Then
			AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, String.Format(StringTable.fmf(94494), definition.Id, s))
		Else
			' ComparisonOperator is read here, outside CompareValues' Try, so a ComparisonText
			' shorter than two characters throws up to LoadRoleDefinitions and empties the whole
			' result.
			If CompareValues(s, definition.ComparisonOperator, SystemTasks.ExpandEvvaLinPath(definition.Result)) Then
				AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.fmf(94675) & definition.Id)
				' Both output values are expanded the same way as the field and expected value.
				Return New RoleMatch() With {.RoleId = definition.Id, .SecondaryValue = SystemTasks.ExpandEvvaLinPath(definition.AlternateValue), .PrimaryValue = SystemTasks.ExpandEvvaLinPath(definition.ValueTemplate)}
			End If
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Only six operators are handled. EndsWith, NotEndsWith, Equals, NotEquals, LessThan and
	''' GreaterThan fall through and return False. StartsWith trims both sides and is
	''' case-sensitive, while Contains lowercases both and trims only the expected value. An
	''' exception, such as an invalid regex pattern, is logged and returns False.
	''' </summary>
	Private Function CompareValues(actual As String, comparison As Comparors, expected As String) As Boolean
		Try
			Select Case comparison
			Case Comparors.StartsWith
				Return actual.Trim().StartsWith(expected.Trim())
			Case Comparors.NotStartsWith
				Return Not actual.Trim().StartsWith(expected.Trim())
			Case Comparors.Contains
				Return actual.ToLower().IndexOf(expected.ToLower().Trim()) > -1
			Case Comparors.IsNotEmpty
				Return actual <> ""
			Case Comparors.MatchesRegex
				Return Text.RegularExpressions.Regex.IsMatch(actual, expected, Text.RegularExpressions.RegexOptions.IgnoreCase)
			Case Comparors.IsEmpty
				Return (actual.Length = 0)
			End Select
		Catch ex As Exception
			AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.fmf(94716), actual, expected))
		End Try

		Return False
	End Function

	Public Function JoinRoleEntries(matches As ArrayList) As String
		' Count is used as a Boolean, so any nonzero count enters the block.
		If matches IsNot Nothing AndAlso matches.Count Then
			Dim s As New Text.StringBuilder

			For Each t As RoleMatch In matches
				s.Append(t.ToString()).Append(StringTable.fmf(52817))
			Next

			If s.Length > 0 Then
				' Two characters are cut from the end, where the separator appended after the last
				' entry sits.
				Return s.Remove(s.Length - 2, 2).ToString()
			Else
				Return ""
			End If
		End If

		' A Nothing or empty list returns the separator string itself, not an empty string.
		Return StringTable.fmf(52817)
	End Function

	Public Class RoleDefinition
		Public Property Id() As Integer
		Public Property Name() As String
		Public Property FieldName() As String
		Public Property ComparisonText() As String
		Public Property Result() As String
		Public Property ValueTemplate() As String
		Public Property AlternateValue() As String
		Public Property ParentId() As String = ""
		Public Property MatchKey() As String = ""
		Public Property ElementKind() As Integer
		Public ReadOnly Property ComparisonOperator() As Comparors
		Get
			' The first two characters, lowercased, select the operator. Unrecognised codes fall
			' back to IsNotEmpty.
			Select Case ComparisonText.Substring(0, 2).ToLower()
				Case StringTable.fmf(117117) : Return Comparors.StartsWith
				Case StringTable.fmf(117104) : Return Comparors.EndsWith
				Case StringTable.fmf(117118) : Return Comparors.Contains
				Case StringTable.fmf(94608) : Return Comparors.Equals
				Case StringTable.fmf(94615) : Return Comparors.NotEquals
				Case StringTable.fmf(94601) : Return Comparors.LessThan
				Case StringTable.fmf(117098) : Return Comparors.NotStartsWith
				Case StringTable.fmf(117111) : Return Comparors.NotEndsWith
				Case StringTable.fmf(117097) : Return Comparors.IsNotEmpty
				Case StringTable.fmf(94602) : Return Comparors.GreaterThan
				Case StringTable.fmf(94604) : Return Comparors.MatchesRegex
				Case StringTable.fmf(111379) : Return Comparors.IsEmpty
			End Select
			Return Comparors.IsNotEmpty
		End Get
		End Property

		''' <summary>
		''' Fields are read by child position 0 to 9, and Id and ElementKind are converted
		''' implicitly from text. A missing tenth child or non-numeric text leaves ElementKind at 0,
		''' which is evaluated on every platform. A bad Id or a missing earlier child throws to the
		''' caller.
		''' </summary>
		Public Sub New(node As Xml.XmlNode)
			Id = node.ChildNodes(0).InnerText
			Name = node.ChildNodes(1).InnerText
			FieldName = node.ChildNodes(2).InnerText
			ComparisonText = node.ChildNodes(3).InnerText
			Result = node.ChildNodes(4).InnerText
			ValueTemplate = node.ChildNodes(5).InnerText
			AlternateValue = node.ChildNodes(6).InnerText
			MatchKey = node.ChildNodes(7).InnerText
			ParentId = node.ChildNodes(8).InnerText
			Try
				ElementKind = node.ChildNodes(9).InnerText
			Catch ex As Exception
			End Try
		End Sub

		Public Sub New(roleId As Integer, roleName As String, field As String, comparison As String, expected As String, template As String, alternate As String, key As String, parent As String,
	 kind As Integer)
			Id = roleId
			Name = roleName
			FieldName = field
			ComparisonText = comparison
			Result = expected
			ValueTemplate = template
			AlternateValue = alternate
			MatchKey = key
			ParentId = parent
			ElementKind = kind
		End Sub
	End Class

	Public Class RoleMatch
		''' <summary>
		''' These defaults remain only when a RoleMatch is built without setting them.
		''' EvaluateDefinition sets all three.
		''' </summary>
		Public Property RoleId() As Integer = -1
		Public Property PrimaryValue() As String = StringTable.fmf(40426)
		Public Property SecondaryValue() As String = StringTable.fmf(40426)

		Public Overrides Function ToString() As String
			' Both values are encoded before formatting, so the separators used by the format
			' string and by JoinRoleEntries stay distinct from the values.
			Return String.Format(StringTable.fmf(46120), RoleId, MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(PrimaryValue), MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(SecondaryValue))
		End Function
	End Class
End Module
