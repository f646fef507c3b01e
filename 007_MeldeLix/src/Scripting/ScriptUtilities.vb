' Shared helpers used while a script runs against a target machine. They rewrite registry paths
' into key:value command form, evaluate conditional jumps from a step result, substitute internal
' variables, and wrap PowerShell commands and clean their output. Other helpers build SQL text for
' logging and for checking how fresh a computer's inventory is. Several take an IScriptInstance or
' ScriptInstance and read its current function id, target OS, client id or variables, so their
' result depends on that instance's state at the moment of the call. The SQL helpers only return
' strings; running them is up to the caller. TestOperatingSystemFilter turns a numeric filter code
' into a yes or no for the target OS.
Imports MeldeLix.Utilities
Imports MeldeLix.Common
Imports System.Text.RegularExpressions
Imports System.Text

Namespace Scripting
    Public Class ScriptUtilities
        Public Const CURRENT_INVENTORY_SOFTWARE_THRESHOLD As Integer = 1200
        ''' <summary>
        ''' These are minute windows spliced into the inventory queries: if the computer's
        ''' LastContact is older than the window, the query reports 0 instead of an age.
        ''' </summary>
        Public Const CURRENT_INVENTORY_AUTOSTARTUP_THRESHOLD As Integer = 10
        Public Const CURRENT_INVENTORY_EVENTLOG_THRESHOLD As Integer = 10

        ' Converts script registry strings into the "key:value" format.
        Public Shared Function ConvertScriptRegsitryParameterToCommandRegistryParameter(ByVal parameter As String,
                                                                                        ByVal ScriptInstance As IScriptInstance) As String
            ' For a RegistryDeleteKey step without a colon, the last path segment moves after the
            ' colon and a trailing backslash is kept. Example: HKEY_LOCAL_MACHINE\Software\Foo\
            ' gives HKEY_LOCAL_MACHINE\Software:Foo\, and then HKLM\Software:Foo\ after the hive
            ' rewrite.
            If ScriptInstance.CurrentFunctionId() = PackedScript.FunctionIdentifiers.RegistryDeleteKey AndAlso parameter.IndexOf(":") = -1 Then
                If parameter.EndsWith("\") Then
                    parameter = parameter.TrimEnd("\"c)
                    parameter = parameter.Substring(0, parameter.LastIndexOf("\"c)) &
                                ":" & parameter.Substring(parameter.LastIndexOf("\"c) + 1) & "\"
                Else
                    parameter =
                        parameter.Substring(0, parameter.LastIndexOf("\"c)) &
                        ":" & parameter.Substring(parameter.LastIndexOf("\"c) + 1)
                End If
            Else

                ' Input that already has a colon is left as it is. Otherwise a trailing backslash
                ' gets an empty value name (HKLM\Software\ becomes HKLM\Software\:), and a path
                ' without one is split at its last backslash (HKLM\Software\Foo\Bar becomes
                ' HKLM\Software\Foo:Bar). A colon-free input with no backslash makes Substring
                ' throw, because LastIndexOf returns -1.
                If parameter.IndexOf(":") = -1 Then
                    If parameter.EndsWith("\") Then
                        parameter &= ":"
                    Else
                        parameter =
                            parameter.Substring(0, parameter.LastIndexOf("\"c)) &
                            ":" & parameter.Substring(parameter.LastIndexOf("\"c) + 1)
                    End If
                End If
            End If
            ' Hive names are shortened case-insensitively anywhere in the string; HKEY_USERS
            ' becomes HKUU exactly as written.
            parameter = Regex.Replace(parameter, "HKEY_CURRENT_USER", "HKCU", RegexOptions.IgnoreCase)
            parameter = Regex.Replace(parameter, "HKEY_LOCAL_MACHINE", "HKLM", RegexOptions.IgnoreCase)
            parameter = Regex.Replace(parameter, "HKEY_USERS", "HKUU", RegexOptions.IgnoreCase)
            ' On a target that is not 64-bit, the Wow6432Node segment is removed in the five
            ' listed casings, and only when a backslash follows it. Because the colon is already
            ' in place, a node name that ended up as the value name after the colon is left
            ' untouched.
            If Not ScriptInstance.IsTargetOs64Bit() Then _
                parameter =
                    parameter.Replace("Wow6432Node\", "").Replace("wow6432node\", "").Replace("Wow6432node\", "") _
                        .Replace("WOW6432NODE\", "").Replace("WOW6432Node\", "")
            Return parameter
        End Function


        Public Shared Function HandleIfJumpScenarios(ByVal si As IScriptInstance, ByVal result As ScriptFunctionResult,
                                                     ByVal jumpInformation As String) As Boolean
            Dim conditionMet As Boolean
            Dim was_error As Boolean = False
            Dim returnValue As Boolean = True

            ' A ! at either end marks a jump taken on failure instead of on success. Trim strips
            ' every leading and trailing !, so !!Cleanup! targets the label Cleanup.
            If jumpInformation.StartsWith("!") OrElse jumpInformation.EndsWith("!") Then
                was_error = True
                jumpInformation = jumpInformation.Trim("!"c)
            End If

            ' A result code other than StepFailed or StepSucceeded never meets either condition,
            ' so no jump happens.
            If was_error Then _
                conditionMet = result.ResultCode = ScriptFunctionResult.ResultCodes.StepFailed _
            Else _
                conditionMet = result.ResultCode = ScriptFunctionResult.ResultCodes.StepSucceeded

            ' Returns True when no jump is needed, otherwise whatever JumpToLabel reports.
            ' Example: !Cleanup with a StepFailed result jumps to Cleanup, while the same text
            ' with StepSucceeded skips the jump and returns True.
            If conditionMet Then _
                returnValue = si.JumpToLabel(jumpInformation)
            Return returnValue
        End Function

        Public Shared Function ReplaceInternalVariables(ByVal originalString As String, ByVal si As IScriptInstance) _
            As String
            ' Null or empty input yields an empty string without consulting the variable list.
            If String.IsNullOrEmpty(originalString) Then Return ""
            Dim VariableList As List(Of String) = si.GetAllInternalVariableNames()
            For Each internalVariableName As String In VariableList
                Try
                    ' Start 1 and Count 1 replace only the first occurrence of each name, compared
                    ' as text so case does not matter; a name appearing twice keeps its second
                    ' copy. Any exception while reading or converting a value skips that variable
                    ' and moves on to the next.
                    originalString = Replace(originalString, internalVariableName.ToLower(),
                                             si.GetInternalVariableValue(internalVariableName).ToString(),
                                             1, 1, CompareMethod.Text)
                Catch ex As Exception
                End Try
            Next
            ' Turns a Nothing result from the replacements into an empty string, so callers always
            ' get a string back.
            If originalString Is Nothing Then Return ""
            Return originalString
        End Function


        Public Shared Function CreatePowershellCommand(ByVal originalCommand As String,
                                                       Optional ByVal forPowerShellAsAdmin As Boolean = False) As String
            ' Leading tildes are removed and each double quote becomes \" so the command survives
            ' inside the quoted -Command argument. Example: ~Get-Item "C:\x" becomes
            ' powershell.exe!!! -Command "Get-Item \"C:\x\"".
            originalCommand = originalCommand.TrimStart("~"c).Replace("""", "\""")
            ' The admin form runs PowerShell through Cmd.exe /c using a path built from %Windir%,
            ' and it lacks the !!! marker that the plain form carries.
            If forPowerShellAsAdmin Then
                Return String.Format("""%Windir%\System32\Cmd.exe"" /c powershell.exe -Command ""{0}""", originalCommand)
            Else
                Return String.Format("powershell.exe!!! -Command ""{0}""", originalCommand)
            End If
        End Function


        Public Shared Function CleansePowershellResponse(ByVal response As String) As String
            ' Singleline lets . span newlines, and the greedy .* removes everything from the first
            ' #< CLIXML to the last </Objs>, including any ordinary output lying between two such
            ' blocks.
            Return Regex.Replace(response, "#< CLIXML.*</Objs>", String.Empty, RegexOptions.Singleline)
        End Function

        Public Shared Function GetValueFromNameNumberString(ByVal argString As String) As Integer
            ' Split always returns at least one element, so the last segment is always parsed.
            ' Example: Priority:5 gives 5. A non-numeric last segment gives 0, because TryParse
            ' writes 0 to result on failure and replaces the -9999 start value.
            Dim theList As String() = argString.Split(":"c)
            Dim result As Integer = -9999
            If theList.Length > 0 Then _
                Integer.TryParse(theList(theList.Length - 1), result)
            Return result
        End Function

        Public Shared Function ConvertToScriptVariableName(ByVal originalParameter As String) As String
            ' VB compares Nothing as equal to the empty string, so a null input also returns @@. A
            ' lone @ already starts and ends with @, so it comes back unchanged.
            If originalParameter = "" Then
                Return "@@"
            Else
                If Not originalParameter.StartsWith("@") Then _
                    originalParameter = "@" & originalParameter
                If Not originalParameter.EndsWith("@") Then _
                    originalParameter += "@"
                Return originalParameter
            End If
        End Function

        Public Shared Function ConvertToInternalVariableName(ByVal originalParameter As String) As String
            ' Same wrapping as ConvertToScriptVariableName, using % instead of @: Nothing or empty
            ' gives %%, and Temp becomes %Temp%.
            If originalParameter = "" Then
                Return "%%"
            Else
                If Not originalParameter.StartsWith("%") Then _
                    originalParameter = "%" & originalParameter
                If Not originalParameter.EndsWith("%") Then _
                    originalParameter += "%"
                Return originalParameter
            End If
        End Function

        Public Shared Function NormalizeShellResponse(ByVal input As String) As String
            ' Trims surrounding whitespace, drops NUL characters and turns backspaces into spaces;
            ' a Nothing input throws on Trim.
            Return input.Trim().TrimEnd(Chr(10)).TrimEnd(Chr(13)).Replace(Chr(0), "").Replace(Chr(8), " ")
        End Function

        Public Shared Function ListToString(ByVal commandList As List(Of Integer)) As String
            Dim output As New StringBuilder
            ' Each id is followed by a comma, so 3 and 7 give 3,7, with a trailing comma, and an
            ' empty list gives an empty string.
            For Each i As Integer In commandList
                output.Append(i.ToString())
                output.Append(",")
            Next
            Return output.ToString()
        End Function

        Public Shared Function FormatScriptLogMessage(ByVal message As String, ByVal scriptInstance As IScriptInstance,
                                                      Optional ByVal computerId As Integer = 0) As String
            ' Only the message is escaped and quoted. ScriptStatus is always 2 and ComputerID
            ' defaults to 0. ClientID is 0 when TargetClientId is empty and otherwise CInt of it,
            ' which throws if that text is not numeric.
            Return String.Format(
                    "Insert into h_Scripts (ScriptID,ComputerID,ClientID,StepID,ScriptStatus,Message,ScriptInstanceID) " &
                    "Values ({0},{1},{2},{3},{4},'{5}',{6})", scriptInstance.LoggingScriptId, computerId _
                    , If(scriptInstance.TargetClientId.Length > 0, CInt(scriptInstance.TargetClientId), 0) _
                    , scriptInstance.CurrentFunctionId, 2 _
                    , StringUtilities.EscapeStringForSql(message), scriptInstance.ScriptInstanceID)
        End Function

        ' Only a whole number is placed into the generated SQL.
        Private Shared Function SqlComputerId(ByVal computerId As String) As String
            Dim id As Integer
            ' TryParse accepts surrounding whitespace, so ' 42 ' yields 42, while null, empty or
            ' non-numeric text yields 0.
            If Integer.TryParse(computerId, id) Then Return id.ToString()
            Return "0"
        End Function

        ''' <summary>
        ''' Each inventory query returns one value from the row with the newest Last_Date. It is 0
        ''' when the computer's LastContact is older than the window, and otherwise the minutes
        ''' since that Last_Date; no rows gives an empty result. This query's window is
        ''' CURRENT_INVENTORY_AUTOSTARTUP_THRESHOLD (10), so a computer last seen 15 minutes ago
        ''' gives 0 however recent its drive data is.
        ''' </summary>
        Public Shared Function SqlIsCurrentInventoryDisk(ByVal computerId As String) As String
            Return String.Format("Select " &
                                 "IF(Computers.LastContact<DATE_ADD(NOW(), Interval -" &
                                 CURRENT_INVENTORY_AUTOSTARTUP_THRESHOLD &
                                 " minute),0,TIMESTAMPDIFF(MINUTE,Last_Date,NOW())) " &
                                 "from drives Join Computers Using(ComputerID) " &
                                 "Where ComputerID={0} Order by Last_Date DESC LIMIT 1", SqlComputerId(computerId))
        End Function

        ''' <summary>
        ''' Same shape over the software table, with the 10-minute window written as a literal in
        ''' the SQL text.
        ''' </summary>
        Public Shared Function SqlIsCurrentInventorySoftware(ByVal computerId As String) As String
            Return String.Format("Select " &
                                 "IF(Computers.LastContact<DATE_ADD(NOW(), Interval -10" &
                                 " minute),0,TIMESTAMPDIFF(MINUTE,Last_Date,NOW())) " &
                                 "from software Join Computers Using(ComputerID) " &
                                 "Where ComputerID={0} Order by Last_Date DESC LIMIT 1", SqlComputerId(computerId))
        End Function

        ''' <summary>
        ''' Same query over the autostartup table, using the autostartup window.
        ''' </summary>
        Public Shared Function SqlIsCurrentInventoryAutostartup(ByVal computerId As String) As String
            Return String.Format("Select " &
                                 "IF(Computers.LastContact<DATE_ADD(NOW(), Interval -" &
                                 CURRENT_INVENTORY_AUTOSTARTUP_THRESHOLD &
                                 " minute),0,TIMESTAMPDIFF(MINUTE,Last_Date,NOW())) " &
                                 "from autostartup Join Computers Using(ComputerID) " &
                                 " Where ComputerID={0} Order by Last_Date DESC LIMIT 1", SqlComputerId(computerId))
        End Function

        ''' <summary>
        ''' Same query over eventlogs, using CURRENT_INVENTORY_EVENTLOG_THRESHOLD, which is also 10
        ''' minutes.
        ''' </summary>
        Public Shared Function SqlIsCurrentInventoryEventlogs(ByVal computerId As String) As String
            Return String.Format("Select " &
                                 "IF(Computers.LastContact<DATE_ADD(NOW(), Interval -" &
                                 CURRENT_INVENTORY_EVENTLOG_THRESHOLD &
                                 " minute),0,TIMESTAMPDIFF(MINUTE,Last_Date,NOW())) " &
                                 "from eventlogs Join Computers Using(ComputerID) " &
                                 "Where ComputerID={0} Order by Last_Date DESC LIMIT 1", SqlComputerId(computerId))
        End Function

        Private Shared Function IsScriptFuncionDisabled(filterCode As Integer) As Boolean
            ' A code counts as disabled when its sign bit is set, which holds for every negative
            ' value, or when it is exactly 24. For example, -5 and 24 are disabled, but 23 is not.
            Return (filterCode And Integer.MinValue) <> 0 OrElse filterCode = 24
        End Function

        Public Shared Function TestOperatingSystemFilter(ByVal operatingSystemTypeId As Integer,
                                                         ByVal si As ScriptInstance) As Boolean
            Try
                ' The disabled check runs first, so a disabled code returns False even when no
                ' target computer is set.
                If IsScriptFuncionDisabled(operatingSystemTypeId) Then Return False

                ' Code 0, or a script without an @computerid@ variable, passes every target.
                If operatingSystemTypeId = 0 OrElse Not si.HasScriptVariable("@computerid@") Then
                    Return True
                End If

                Dim theTargetOs As String = si.TargetOs
                ' All matching is a case-sensitive substring search on TargetOs, and
                ' isWindowsServerOs is true for any string that contains Server.
                Dim isWindowsOs As Boolean = theTargetOs.IndexOf("Windows") > -1
                Dim isWindowsServerOs As Boolean = theTargetOs.IndexOf("Server") > -1
                Select Case operatingSystemTypeId
                    ' Padded tokens such as ' 2000 ' need a character after them, so a TargetOs
                    ' ending in 2000 fails this case.
                    Case 1 'Win2kOnly
                        If isWindowsOs AndAlso theTargetOs.IndexOf(" 2000 ") > -1 Then Return True
                    Case 2 'WinNTOnly
                        If isWindowsOs AndAlso theTargetOs.IndexOf(" NT ") > -1 Then Return True
                    Case 3 'WinXPOnly 
                        If isWindowsOs AndAlso theTargetOs.IndexOf(" XP ") > -1 Then Return True
                    Case 4 'WinVistaOnly 
                        If isWindowsOs AndAlso theTargetOs.IndexOf(" Vista") > -1 Then Return True
                    Case 5 'Win2kServerOnly 
                        If isWindowsOs AndAlso isWindowsServerOs AndAlso theTargetOs.IndexOf(" 2000 ") > -1 Then Return True
                    Case 6 'Win2k3ServerOnly
                        If isWindowsOs AndAlso theTargetOs.IndexOf("Server 2003") > -1 Then Return True
                    Case 7 'X86Only
                        ' Strings containing ' Hyper-V ' count as Windows here, and any such
                        ' string without ' x64' is treated as 32-bit.
                        If (isWindowsOs OrElse theTargetOs.IndexOf(" Hyper-V ") > -1) AndAlso theTargetOs.IndexOf(" x64") = -1 Then _
                            Return True
                    Case 8 'X64Only
                        If (isWindowsOs OrElse theTargetOs.IndexOf(" Hyper-V ") > -1) AndAlso theTargetOs.IndexOf(" x64") > -1 Then _
                            Return True
                    Case 9 'WinXPPlusServer2k3Only
                        If isWindowsOs AndAlso (theTargetOs.IndexOf(" XP ") > -1 OrElse theTargetOs.IndexOf("Server 2003") > -1) _
                            Then Return True
                    Case 10 'WinXPVistaPlusServer2k8Plus7Only
                        If isWindowsOs AndAlso (theTargetOs.IndexOf(" 2008") > -1 OrElse theTargetOs.IndexOf(" Hyper-V ") > -1 OrElse
                        theTargetOs.IndexOf(" Vista") > -1 OrElse theTargetOs.IndexOf(" 7 ") > -1 OrElse
                        theTargetOs.IndexOf(" 2011") > -1 OrElse theTargetOs.IndexOf(" 2010") > -1) Then Return True
                    Case 11 'Server2008Only
                        ' Any 2008 string without R2 passes; a Server 2008 R2 string fails here
                        ' and is matched by code 25 instead.
                        If (isWindowsOs OrElse theTargetOs.IndexOf(" Hyper-V ") > -1) AndAlso theTargetOs.IndexOf("2008") > -1 AndAlso
                           theTargetOs.IndexOf("R2") = -1 Then Return True
                    Case 12 'Windows7Only
                        ' The same padding rule applies: ' 7 ' needs a following character, unlike
                        ' codes 21 and 22, which also test EndsWith for ' 8' and ' 8.1'.
                        If isWindowsOs AndAlso theTargetOs.IndexOf(" 7 ") > -1 Then Return True
                    Case 13 'MacOnly
                        If theTargetOs.IndexOf("Darwin") > -1 Then Return True
                    Case 14 'LinuxOnly
                        If theTargetOs.IndexOf("Linux") > -1 Then Return True
                    Case 15 'Win CE
                        If theTargetOs.IndexOf("Windows CE") > -1 Then Return True
                    Case 16 'Non-Windows
                        ' Passes whenever the string contains neither Windows nor ' Hyper-V ', so
                        ' any non-Windows name, including an empty one, qualifies.
                        If Not isWindowsOs AndAlso theTargetOs.IndexOf(" Hyper-V ") = -1 Then Return True
                    Case 17 'Windows Except CE
                        If (isWindowsOs OrElse theTargetOs.IndexOf(" Hyper-V ") > -1) AndAlso
                            theTargetOs.IndexOf("Windows CE") = -1 Then Return True
                    Case 18 'Windows workstation
                        If isWindowsOs AndAlso Not isWindowsServerOs Then Return True
                    Case 19 'Windows Server
                        If (isWindowsOs OrElse theTargetOs.IndexOf(" Hyper-V ") > -1) AndAlso isWindowsServerOs Then Return True
                    Case 20 'Windows Small Business Server
                        If theTargetOs.IndexOf("Small Business Server") > -1 Then Return True
                    Case 21 ' Windows 8+ and 2012
                        If isWindowsOs AndAlso (theTargetOs.IndexOf(" 2012") > -1 OrElse theTargetOs.IndexOf(" 8 ") > -1 OrElse theTargetOs.IndexOf(" 8.1 ") > -1 OrElse
                                                theTargetOs.EndsWith(" 8") OrElse theTargetOs.EndsWith(" 8.1")) Then
                            Return True
                        End If
                    Case 22 ' Windows 8+ not 2012
                        If isWindowsOs AndAlso (theTargetOs.IndexOf(" 8 ") > -1 OrElse theTargetOs.IndexOf(" 8.1 ") > -1 OrElse
                                         theTargetOs.EndsWith(" 8") OrElse theTargetOs.EndsWith(" 8.1")) Then
                            Return True
                        End If
                    Case 23 'Server2012Only
                        ' Example: Microsoft Windows Server 2012 R2 Standard fails here because of
                        ' R2, but it passes code 26.
                        If (isWindowsOs OrElse theTargetOs.IndexOf(" Hyper-V ") > -1) AndAlso theTargetOs.IndexOf(" 2012") > -1 AndAlso
                           theTargetOs.IndexOf("R2") = -1 Then Return True
                    Case 25 'Server2008R2Plus2011
                        If (isWindowsOs OrElse theTargetOs.IndexOf(" Hyper-V ") > -1) AndAlso
                           (theTargetOs.IndexOf(" 2008") > -1 OrElse theTargetOs.IndexOf(" 2011") > -1 OrElse theTargetOs.IndexOf(" 2010") > -1) _
                           AndAlso theTargetOs.IndexOf("R2") > -1 Then Return True
                    Case 26 'Server2012R2
                        If (isWindowsOs OrElse theTargetOs.IndexOf(" Hyper-V ") > -1) AndAlso theTargetOs.IndexOf(" 2012") > -1 AndAlso
                            theTargetOs.IndexOf("R2") > -1 Then Return True
                    Case 27 'Windows 10 and Server 2016+
                        ' A Windows 10 string passes without the Windows check, while 2016 or 2019
                        ' also need the string to contain Windows.
                        If theTargetOs.IndexOf("Windows 10") > -1 OrElse
                            (isWindowsOs AndAlso (theTargetOs.IndexOf(" 2016") > -1 OrElse theTargetOs.IndexOf(" 2019") > -1)) Then
                            Return True
                        End If
                    Case 28 'Windows 10
                        If theTargetOs.IndexOf("Windows 10") > -1 Then
                            Return True
                        End If
                    Case 29 'Windows Server 2016
                        If isWindowsOs AndAlso isWindowsServerOs AndAlso theTargetOs.IndexOf(" 2016") > -1 Then Return True
                    Case 30 'Windows Server 2019
                        If isWindowsOs AndAlso isWindowsServerOs AndAlso theTargetOs.IndexOf(" 2019") > -1 Then Return True
                    Case 31 ' Windows 11
                        If theTargetOs.IndexOf("Windows 11") > -1 Then Return True
                    Case 32 ' Windows Server 2022
                        If isWindowsOs AndAlso isWindowsServerOs AndAlso theTargetOs.IndexOf(" 2022") > -1 Then Return True
                End Select
            Catch ex As Exception
                ' Any exception, such as one from a Nothing TargetOs, is logged through the host
                ' and then falls through to False.
                si.ProcessingUnit.Host.LogErrorMessage("Script Engine: " & "Scripting Error OS Test: " &
                                                       ex.Message)
            End Try
            ' Reached by every failed match and by codes 33 and above, which have no Case.
            Return False
        End Function
    End Class
End Namespace
