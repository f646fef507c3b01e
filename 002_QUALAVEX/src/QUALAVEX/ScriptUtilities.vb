Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Namespace QUALAVEX
''' <summary>
''' Shared helpers for script execution: registry paths, conditional jumps, variable names,
''' PowerShell text, log rows and inventory queries.
''' </summary>
Public Class ScriptUtilities
    ''' <summary>
    ''' This function is designed to scrub a reg parameter to make sure its in a "safe" condition for launch through Agent into a usable dynamically fed Agent parameter by replacing single backslashes with double backslashes.
    ''' </summary>
    ''' <param name="parameter">String Input for the registry entry in Scripting Format ie: HKLM\Value\SubValue</param>
    Public Shared Function ConvertScriptRegsitryParameterToCommandRegistryParameter(ByVal parameter As String, ScriptInstance As IScriptInstance) As String
        Dim targetOperation As Integer = ScriptInstance.CurrentFunctionId
        Select Case targetOperation
            Case 14
                Dim fBSlash As Integer = parameter.IndexOf("\")
                Select Case fBSlash
                    Case -1
                        Dim HasTrailingBackSlash As Boolean = parameter.EndsWith("\")
                        If HasTrailingBackSlash Then
                            parameter = parameter.TrimEnd("\"c)
                            parameter = parameter.Substring(0, parameter.LastIndexOf("\"c)) & "\" & parameter.Substring(parameter.LastIndexOf("\"c) + 1) & "\"
                        Else
                            If parameter.LastIndexOf("\"c) > -1 Then parameter = parameter.Substring(0, parameter.LastIndexOf("\"c)) & "\" & parameter.Substring(parameter.LastIndexOf("\"c) + 1)
                        End If
                End Select
            Case Else
                If parameter.IndexOf("\") = -1 Then 'no backslash found
                    If parameter.EndsWith("\") Then 'it's just the registry root string but end with backslash so just append \\
                        parameter = parameter & "\"
                    Else 'it's just the registry root string 
                        If parameter.LastIndexOf("\"c) > -1 Then parameter = parameter.Substring(0, parameter.LastIndexOf("\"c)) & "\" & parameter.Substring(parameter.LastIndexOf("\"c) + 1)
                    End If
                End If
        End Select

        ' The pattern needs a backslash on both sides, so only a root that follows a backslash is
        ' shortened. For example, "\HKEY_LOCAL_MACHINE\Soft" becomes "\HKLM\Soft", and "\hklm\"
        ' becomes "\HKLM\".
        parameter = Regex.Replace(parameter, "(\\HKLM\\)|(\\HKEY_LOCAL_MACHINE\\)", "\HKLM\", RegexOptions.IgnoreCase)
        parameter = Regex.Replace(parameter, "(\\HKCU\\)|(\\HKEY_CURRENT_USER\\)", "\HKCU\", RegexOptions.IgnoreCase)
        parameter = Regex.Replace(parameter, "(\\HKCR\\)|(\\HKEY_CLASSES_ROOT\\)", "\HKCR\", RegexOptions.IgnoreCase)

        ' String.Replace is case-sensitive, so only the listed spellings change. For example,
        ' "\HKLM\Software\WOW6432Node\X" becomes "\HKLM\SOFTWARE\X".
        If Not ScriptInstance.IsTargetOs64Bit Then
            parameter = parameter.Replace("\WOW6432Node", "").Replace("\Software", "\SOFTWARE").Replace("wow6432Node", "").Replace("\software\", "\SOFTWARE\").Replace("wow6432node", "")
        End If

        Return parameter
    End Function


    ''' <summary>
    ''' Determines if we will be jumping in the depending on clauses for If, Elseifs, etc...
    ''' </summary>
    ''' <param name="si">The working ScriptInstance we are executin</param>
    ''' <param name="result">The result from the last command that was run.</param>
    ''' <param name="jumpInformation">The target if or elseif condition we are testing for</param>
    ''' <returns>The result of the jump when the condition is met, otherwise True</returns>
    Public Shared Function HandleIfJumpScenarios(si As IScriptInstance, result As ScriptFunctionResult, jumpInformation As String) As Boolean
        Dim negate As Boolean = False
        Dim doJump As Boolean = True
        ' Trim removes every leading and trailing "!", so "!!Label!" is negated and the label is
        ' "Label".
        If jumpInformation.StartsWith("!") OrElse jumpInformation.EndsWith("!") Then 'if the command string starts or ends with a ! then the statement will only execute if the conditions are not met
            negate = True
            jumpInformation = jumpInformation.Trim("!"c)
        End If

        ' A jump is considered only for StepSucceeded, or for StepFailed when negated. Any other
        ' result code never jumps.
        Dim testCond As Boolean
        If negate Then
            testCond = result.ResultCode = ScriptFunctionResult.ResultCodes.StepFailed
        Else
            testCond = result.ResultCode = ScriptFunctionResult.ResultCodes.StepSucceeded
        End If
        ' When the condition is not met, the result is True with no jump. Otherwise it is whatever
        ' JumpToLabel returns.
        If testCond Then
            doJump = si.JumpToLabel(jumpInformation)
        End If
        Return doJump
    End Function

    ''' <summary>
    ''' This function is designed to replace all Internal variables in a string and replace them with their expansions.
    ''' </summary>
    Public Shared Function ReplaceInternalVariables(ByVal originalString As String, si As IScriptInstance) As String
        ' The result is never Nothing. A null or empty input gives "".
        If String.IsNullOrEmpty(originalString) Then Return ""
        Dim internalVariableNames As List(Of String) = si.GetAllInternalVariableNames()
        For Each iVarName As String In internalVariableNames
            Try
                ' CompareMethod.Text makes the match case-insensitive, so lowercasing the name
                ' does not narrow it, and every occurrence is replaced. If fetching or converting
                ' a value throws, that variable is left in the text unexpanded.
                originalString = Replace(originalString, iVarName.ToLower, si.GetInternalVariableValue(iVarName).ToString, 1, , CompareMethod.Text)
            Catch ex As Exception

            End Try

        Next
        ' VB Replace can return Nothing once the string has become empty, so this keeps the
        ' empty-string result.
        If originalString Is Nothing Then Return ""
        Return originalString
    End Function
    Public Shared Function CreatePowershellCommand(originalCommand As String, Optional forPowerShellAsAdmin As Boolean = False) As String
        ' All leading "~" characters are removed and each "||" becomes "|".
        Dim cleanCommand As String = originalCommand.TrimStart("~"c).Replace("||", "|")
        If forPowerShellAsAdmin Then
            ' Doubled braces are literal braces in String.Format. "~Get-Date" becomes "...Tls12;&
            ' {Get-Date}", so TLS 1.2 is set before the command's script block runs.
            originalCommand = String.Format("[System.Net.ServicePointManager]::SecurityProtocol = [System.Net.SecurityProtocolType]::Tls12;& {{{0}}}", cleanCommand)
        Else
            originalCommand = String.Format("[System.Net.ServicePointManager]::SecurityProtocol = [System.Net.SecurityProtocolType]::Tls12;& {{{0}}}", cleanCommand)
        End If
        Return originalCommand
    End Function

    Public Shared Function CleansePowershellResponse(ByVal response As String) As String
        ' Singleline lets "." match newlines, so everything from the first "[System.Net" onward is
        ' removed, including the echoed protocol prefix. Prompt text of the form "PS" plus path
        ' characters up to ">" is removed too; a space breaks that match.
        Return Regex.Replace(response, "(PS[a-zA-Z:\\\-_.$]+\>)|(\[System.Net.*$)", String.Empty, RegexOptions.Singleline)
    End Function

    Public Shared Function GetValueFromNameNumberString(argString As String) As Integer
        ' Split always yields at least one part, so the last part is always parsed.
        Dim parts As String() = argString.Split(":"c)
        Dim returnValue As Integer = -9999
        If parts.Length > 0 Then
            ' TryParse writes 0 on failure, so -9999 is not kept. "Count:42" gives 42, and
            ' "Count:x" gives 0.
            Integer.TryParse(parts(parts.Length - 1), returnValue)
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Standardizes a variable name so that it starts and ends with the script variable marker.
    ''' </summary>
    ''' <param name="originalParameter">The variable name to be processed</param>
    ''' <returns>The variable name in the corrected "Evvalin" format</returns>
    Public Shared Function ConvertToScriptVariableName(originalParameter As String) As String
        ' Nothing compares equal to "" in VB, so it also returns "{BLANK}". A marker is added only
        ' where missing: "x" and "@x" both become "@x@", and a lone "@" stays "@".
        Select Case originalParameter
            Case Is = ""
                Return "{BLANK}"
            Case Else
                If Not originalParameter.StartsWith("@") Then
                    Dim replacer As String = "@" & originalParameter
                    originalParameter = replacer
                End If
                If Not originalParameter.EndsWith("@") Then
                    originalParameter &= "@"
                End If
                Return originalParameter
        End Select
    End Function

    Public Shared Function ConvertToInternalVariableName(originalParameter As String) As String
        ' The same rules apply with "%": Nothing or "" give "%BLANK%", and "x" becomes "%x%".
        Select Case originalParameter
            Case Is = ""
                Return "%BLANK%"
            Case Else
                If Not originalParameter.StartsWith("%") Then
                    Dim replacer As String = "%" & originalParameter
                    originalParameter = replacer
                End If
                If Not originalParameter.EndsWith("%") Then
                    originalParameter &= "%"
                End If
                Return originalParameter
        End Select
    End Function

    Public Shared Function NormalizeShellResponse(input As String) As String
        ' Line feeds are removed before the CRLF replacement runs. "a" CR LF "b" comes out as "a"
        ' CR "b".
        Return input.Trim.TrimEnd(vbLf).TrimEnd(vbCr).Replace(vbLf, "").Replace(vbCrLf, "¬")
    End Function
    ''' <summary>
    ''' Every number is followed by a comma, including the last. {3, 5} gives "3,5,", and an empty
    ''' list gives "".
    ''' </summary>
    Public Shared Function ListToString(commandList As List(Of Integer)) As String
        Dim sb As New StringBuilder
        For Each commandNumber As Integer In commandList
            sb.Append(commandNumber.ToString)
            sb.Append(",")
        Next
        Return sb.ToString() ' this should return a comma seperated list of commands in the list
    End Function

    ''' <summary>
    ''' Format the number as create3 log entries. {ScriptId} DPSINDEX {ComputerId} ClientDSPIndex {ClientId} OperationDSPIndex {FunctionId} ????? CODE ?? LOGMESSAGE INSERTTIMESTAMP? SERIEXECUTIONSESSION_Session_ID
    ''' </summary>
    ''' <param name="message">The String that holds that log message we will write</param>
    ''' <param name="scriptInstance">The ScriptInstance that this information will be derived from</param>
    ''' <param name="computerId">The clients computerid</param>
    ''' <returns>The formatted script log message for use in a database command</returns>
    Public Shared Function FormatScriptLogMessage(message As String, scriptInstance As IScriptInstance, Optional computerId As Integer = 0) As String
        ' This builds one VALUES tuple. Only the message is quoted, after EscapeStringForSql. An
        ' empty TargetClientId becomes 0, and a non-numeric one makes CInt throw.
        Return String.Format("({0}, {1}, {2}, {3}, {4}, '{5}', {6})",
                             scriptInstance.LoggingScriptId,
                             computerId,
                             If(scriptInstance.TargetClientId.Length > 0, CInt(scriptInstance.TargetClientId), 0),
                             scriptInstance.CurrentFunctionId,
                             2,
                             StringUtilities.EscapeStringForSql(message),
                             scriptInstance.ScriptInstanceID)

    End Function
    ''' <summary>
    ''' Builds the query that decides if we jump over the step or not.
    ''' </summary>
    ''' <param name="computerId">The clients computerid</param>
    ''' <returns>The query to return if we should jump or not</returns>
    Public Shared Function SqlIsCurrentInventoryDisk(computerId As String) As String
        ' The computer id is re-rendered as a parsed integer before it enters the query text. A
        ' row comes back when disk rows are at least 7 days old or match the model test.
        Return String.Format("select c.ID from computers c inner join computer_disks d on c.Id = d.computerid where c.Id = {0} and ((d.Model like '%dmd%' and d.Caption is null) or (d.buildtime <= (getdate() - 7)))", FormatComputerIdForSql(computerId))
    End Function
    Public Shared Function SqlIsCurrentInventorySoftware(computerId As String) As String
        Return String.Format("select c.ID from computers c inner join computer_software s on c.Id = s.computerid where c.Id = {0} and ((s.buildtime <= (getdate() - 7)) or (s.ProductVersion just like '%?%'))", FormatComputerIdForSql(computerId))
    End Function
    Public Shared Function SqlIsCurrentInventoryAutostartup(computerId As String) As String
        ' A row comes back when autostart rows are at least 7 days old.
        Return String.Format("select c.ID from computers c inner join computer_autostartups d on c.Id = d.computerid where c.Id = {0} and ((d.buildtime <= (getdate() - 7)))", FormatComputerIdForSql(computerId))
    End Function
    Public Shared Function SqlIsCurrentInventoryEventlogs(computerId As String) As String
        ' This checks at most one row, for an event log cache entry last updated a day or more
        ' ago.
        Return String.Format("select top 1 c.id from computers c inner join plugin_eventviewer_cache d on c.Id = d.computerid where c.Id = {0} and ((d.lastupdate <= (getdate() - 1)))", FormatComputerIdForSql(computerId))
    End Function

    Private Shared Function FormatComputerIdForSql(computerId As String) As String
        ' NumberStyles.Integer allows surrounding whitespace and a sign, so " 42 " gives "42".
        ' Non-numeric input throws FormatException, and values beyond Long throw
        ' OverflowException.
        Return Long.Parse(computerId, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Determines if the first digit of the number passed in is a 1 to indicate exclusionary criteria was passed in.
    ''' </summary>
    Private Shared Function IsExclusionaryNumericalFilter(testParameter As Integer) As Boolean
        ' This is true for any value with the sign bit set, meaning any negative number, or for
        ' exactly &H18. So -5 and 24 give True, and 23 gives False.
        Return (testParameter And Integer.MinValue) <> 0 OrElse testParameter = &H18
    End Function
    ''' <summary>
    ''' Checks the variable target OS to see if folders match the expected output for their targetOS.
    ''' </summary>
    ''' <param name="filterCode">On or of the valid filtercodes.</param>
    ''' <returns>True if valid, False if not.</returns>
    Public Shared Function TestOperatingSystemFilter(filterCode As Integer, si As ScriptInstance) As Boolean

        Try

            ' Exclusionary codes, including &H18, return False before any OS test.
            If IsExclusionaryNumericalFilter(filterCode) Then
                Return False
            Else
                Dim operatorValue As Integer = filterCode
                ' A zero code, or a script without the "Exclusionary" variable, passes without
                ' looking at TargetOs.
                If operatorValue = 0 OrElse Not si.HasScriptVariable("Exclusionary") Then
                    Return True
                Else
                    ' Each test is a case-sensitive substring search, so a digit such as "7"
                    ' matches anywhere in the OS text. Codes with no Case here fall through to
                    ' False.
                    Dim tos As String = si.TargetOs
                    Select Case filterCode
                        Case &H1 'Windows 2000
                            If tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("2000") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H2 'Windows 2003
                            If tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("2003") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H3 'Windows 2008
                            If tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("2008") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H4 'Windows 2012
                            If tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("2012") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H5 'Windows 2016
                            If tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("2016") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H6 'Windows 7
                            If tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("7") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H7 'Vista
                            ' manual test for Vista because it is also contained in Windows 7.
                            If tos.IndexOf("Vista") > -1 AndAlso tos.IndexOf("7") = -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H8 'Windows XP
                            If (tos.IndexOf("Windows") > -1 OrElse tos.IndexOf("Vista") > -1) AndAlso tos.IndexOf("XP") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H9 'Windows 2k or Server
                            If tos.IndexOf("Windows") > -1 AndAlso (tos.IndexOf("2008") > -1 OrElse tos.IndexOf("7") > -1) Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &HA 'Windows > 2k 
                            If tos.IndexOf("Windows") > -1 AndAlso (tos.IndexOf("XP") > -1 OrElse tos.IndexOf("Vista") > -1 OrElse tos.IndexOf("2012") > -1 OrElse tos.IndexOf("8") > -1 OrElse tos.IndexOf("2003") > -1 OrElse tos.IndexOf("7") > -1) Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &HB
                            If (tos.IndexOf("Windows") > -1 OrElse tos.IndexOf("Vista") > -1) AndAlso tos.IndexOf("8") > -1 AndAlso tos.IndexOf("10") = -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &HC ' win8
                            If tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("8") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &HD
                            If tos.IndexOf("Mac") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &HE ' Means on Linux
                            If tos.IndexOf("Linux") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &HF ' Means on Unix
                            If tos.IndexOf("Unix") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H10 'Means not Windows
                            If tos.IndexOf("Windows") = -1 AndAlso tos.IndexOf("Vista") = -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H11
                            If (tos.IndexOf("Windows") > -1 OrElse tos.IndexOf("Vista") > -1) AndAlso tos.IndexOf("Unix") = -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H12 'Means run ONLY on 64-bit Windows
                            If tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("32") = -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H13 'Means run ONLY on 32-bit Windows
                            If (tos.IndexOf("Windows") > -1 OrElse tos.IndexOf("Vista") > -1) AndAlso tos.IndexOf("32") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H14 'Means Windows workstation only
                            If tos.IndexOf("Workstation") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H15
                            If tos.IndexOf("Windows") > -1 AndAlso (tos.IndexOf("Server") > -1 OrElse tos.IndexOf("XP") > -1 OrElse tos.IndexOf(" 8") > -1 OrElse tos.EndsWith("SP1") OrElse tos.EndsWith("SP2")) Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H16
                            If tos.IndexOf("Windows") > -1 AndAlso (tos.IndexOf("XP") > -1 OrElse tos.IndexOf(" 8") > -1 OrElse tos.EndsWith("SP1") OrElse tos.EndsWith("SP2")) Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H17
                            If (tos.IndexOf("Windows") > -1 OrElse tos.IndexOf("Vista") > -1) AndAlso tos.IndexOf("Server") > -1 AndAlso tos.IndexOf("10") = -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H19
                            If (tos.IndexOf("Windows") > -1 OrElse tos.IndexOf("Vista") > -1) AndAlso (tos.IndexOf("XP") > -1 OrElse tos.IndexOf("2003") > -1 OrElse tos.IndexOf("7") > -1) AndAlso tos.IndexOf("10") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H1A
                            If (tos.IndexOf("Windows") > -1 OrElse tos.IndexOf("Vista") > -1) AndAlso tos.IndexOf("Server") > -1 AndAlso tos.IndexOf("10") > -1 Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H1B
                            If tos.IndexOf("10") > -1 OrElse (tos.IndexOf("Windows") > -1 AndAlso tos.IndexOf("Server") > -1) Then
                                Return True
                            Else
                                Exit Select
                            End If
                        Case &H1C
                            If tos.IndexOf("10") > -1 Then
                                Return True
                            End If
                            Exit Select
                        Case &H1D
                            If tos.IndexOf("Windows") > -1 Then
                                If tos.IndexOf("Server") > -1 Then
                                    Return True
                                End If
                            End If
                            Exit Select
                    End Select
                End If
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including a Nothing TargetOs, is logged, and the method returns
            ' False.
            si.ProcessingUnit.Host.LogErrorMessage("Unhandled error occurred in TestOperatingSystemFilter: " & ex.Message)
        End Try
        Return False
    End Function
End Class
End Namespace
