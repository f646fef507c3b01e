' Expands placeholder tokens in script text. ApplyConstantVariableReplacements substitutes values
' supplied by the caller. ApplyDynamicVariableReplacements computes date and time strings: agent
' tokens take an hour offset from the variables passed in, and server and UTC tokens read the
' injected date-time helper. Both methods return an empty string for null or empty input, and both
' skip any token not found in the text, ignoring case.
Imports System.Text.RegularExpressions
Imports MeldeLix.Helpers

Namespace Scripting.Helpers
Public Class ScriptVariableHelper
	Implements IScriptVariableHelper

#Region "Fields"
	Private Const TimeZoneKeyName As String = "%timezone%"
	''' <summary>
	''' Token handlers that need the caller's variables. Both lookup tables use case-insensitive
	''' keys, so "%now%" resolves the same as "%Now%".
	''' </summary>
	Private ReadOnly _variableDependentFunctions As IDictionary(Of String, Func(Of IDictionary(Of String, Object), String))
	Private ReadOnly _standaloneFunctions As IDictionary(Of String, Func(Of String))
	Private ReadOnly _dateTimeHelper As IDateTimeHelper

	''' <summary>
	''' Shared instance that reads the real clock through a concrete DateTimeHelper.
	''' </summary>
	Friend Shared ReadOnly DefaultInstance As ScriptVariableHelper = New ScriptVariableHelper(New DateTimeHelper)
#End Region

#Region "Constructors"
	Public Sub New(dateTimeHelper As IDateTimeHelper)
		' "%Now%" shares the "%AgentTime%" handler, so it expands to the agent's time only, with
		' no date.
		_variableDependentFunctions = New Dictionary(Of String, Func(Of IDictionary(Of String, Object), String))(StringComparer.OrdinalIgnoreCase) From {
			{"%AgentDateTime%", AddressOf GetAgentDateTime},
			{"%AgentTime%", AddressOf GetAgentTime},
			{"%Now%", AddressOf GetAgentTime}
		}

		_standaloneFunctions = New Dictionary(Of String, Func(Of String))(StringComparer.OrdinalIgnoreCase) From {
			{"%ServerDateTime%", AddressOf GetServerDateTime},
			{"%UtcDateTime%", AddressOf GetUtcDateTime},
			{"%ServerTime%", AddressOf GetServerTime},
			{"%UtcTime%", AddressOf GetUtcTime}
		}

		_dateTimeHelper = dateTimeHelper
	End Sub
#End Region

#Region "Public Methods"
	Public Function ApplyConstantVariableReplacements(input As String, variableList As IDictionary(Of String, Object)) As String Implements IScriptVariableHelper.ApplyConstantVariableReplacements
		If String.IsNullOrEmpty(input) Then Return String.Empty

		' Keys are applied in dictionary order. If a substituted value contains a later key, that
		' key is expanded inside it too.
		For Each key As String In variableList.Keys
			'Performance hack!  We're called so often that we don't need to blow cycles if no replacment is needed
			If input.IndexOf(key, StringComparison.OrdinalIgnoreCase) = -1 Then Continue For

			Try
				' The key is matched as literal text. Doubling "$" keeps dollar signs in the value
				' literal instead of being read as group references. If the replacement throws,
				' this key is skipped and the text stays as it was.
				input = Regex.Replace(input, Regex.Escape(key), variableList(key).ToString().Replace("$", "$$"), RegexOptions.IgnoreCase)
			Catch
			End Try
		Next

		Return input
	End Function


	Public Function ApplyDynamicVariableReplacements(input As String, internalVariables As IDictionary(Of String, Object)) As String Implements IScriptVariableHelper.ApplyDynamicVariableReplacements
		If String.IsNullOrEmpty(input) Then Return String.Empty

		' Agent tokens are expanded before server and UTC tokens.
		For Each key As String In _variableDependentFunctions.Keys
			If input.IndexOf(key, StringComparison.OrdinalIgnoreCase) = -1 Then Continue For

			Dim sub_output As String = _variableDependentFunctions(key).Invoke(internalVariables).Replace("$", "$$")
			' The key is used as a pattern without escaping. Each fixed token holds only letters
			' and percent signs, which the regex reads literally.
			input = Regex.Replace(input, key, sub_output, RegexOptions.IgnoreCase)
		Next

		For Each key As String In _standaloneFunctions.Keys
			'Performance hack!  We're called so often that we don't need to blow cycles if no replacment is needed
			If input.IndexOf(key, StringComparison.OrdinalIgnoreCase) = -1 Then Continue For

			Dim sub_output As String = _standaloneFunctions(key).Invoke().Replace("$", "$$")
			input = Regex.Replace(input, key, sub_output, RegexOptions.IgnoreCase)
		Next

		Return input
	End Function
#End Region

#Region "Internal Methods"
	Private Function GetAgentDateTime(internalVariables As IDictionary(Of String, Object)) As String
		' Formats with the current culture's default date and time pattern.
		Return GetAgentDateTimeCore(internalVariables).ToString()
	End Function

	Private Function GetAgentTime(internalVariables As IDictionary(Of String, Object)) As String
		Return GetAgentDateTimeCore(internalVariables).ToLongTimeString()
	End Function

	Private Function GetServerDateTime() As String
		Return _dateTimeHelper.Now().ToString()
	End Function

	Private Function GetServerTime() As String
		Return _dateTimeHelper.Now().ToLongTimeString()
	End Function

	Private Function GetUtcDateTime() As String
		Return _dateTimeHelper.UtcNow().ToString()
	End Function

	Private Function GetUtcTime() As String
		Return _dateTimeHelper.UtcNow().ToLongTimeString()
	End Function

	Private Function GetAgentDateTimeCore(internalVariables As IDictionary(Of String, Object)) As Date
		Dim timeZoneValue As Object = Nothing

		' Without "%timezone%", agent tokens expand to the formatted minimum date instead of
		' failing.
		If Not internalVariables.TryGetValue(TimeZoneKeyName, timeZoneValue) Then Return Date.MinValue

		' The value is an hour offset from UTC and may be fractional. For example, 5.5 gives
		' UtcNow plus 5 hours 30 minutes, and -3 gives three hours behind. A value that cannot be
		' converted throws, and nothing here catches it.
		Dim timeZone As Double = Convert.ToDouble(timeZoneValue)
		Return _dateTimeHelper.UtcNow().AddHours(timeZone)
	End Function
#End Region
End Class
End Namespace
