' Evaluates configured trigger checks and builds a delimited string of the Ids of the checks that
' currently hold. BuildMatchingIdList reads the CheckItem list from the global settings and gates
' each item on its optional file. It expands the item's Definition into an actual value and hands
' that, with the configured Result, to CompareValues. CompareValues picks one comparison by the
' Comparors value, trying number, then date, then text readings where several apply. Any exception
' inside it is logged and turned into False.
Imports System.Text
Imports System.Text.RegularExpressions
Imports EvvaLin.Interfaces
Imports MeldeLix.Constants.modEnums

Module ConditionChecker
    ''' <summary>
    ''' One configured condition. Id is what gets reported, and FilePath is an optional file that
    ''' must exist. Definition is expanded into the actual value, Comparator holds a Comparors value
    ''' as an Integer, and Result is the expected operand.
    ''' </summary>
    Public Structure CheckItem
        Dim Id As Integer
        Dim FilePath As String
        Dim Definition As String
        Dim Comparator As Integer
        Dim Result As String
        Public Sub New(ByVal aid As Integer, ByVal afilename As String, ByVal adef As String, ByVal acond As Integer, ByVal ares As String)
            Me.Id = aid
            Me.FilePath = afilename
            Me.Definition = adef
            Me.Comparator = acond
            Me.Result = ares
        End Sub
    End Structure

    ''' <summary>
    ''' The output starts with the delimiter string, and each matching Id is followed by it, so
    ''' every Id is enclosed on both sides. With no settings or no matches, only the leading
    ''' delimiter is returned.
    ''' </summary>
    Friend Function BuildMatchingIdList() As String
        Dim idList As New StringBuilder(1000)
        idList.Append(StringTable.GetString(33910))
        Dim checks As ArrayList
        Try
            If QUALAVEX.Settings.GlobalSettings(GSettings.TriggerChecks) IsNot Nothing Then
                checks = CType(QUALAVEX.Settings.GlobalSettings(GSettings.TriggerChecks), ArrayList)
                For Each check As CheckItem In checks
                    Dim fileFound As Boolean = False
                    ' An empty FilePath means there is no file gate. Otherwise the expanded path
                    ' must exist, or the check is skipped entirely.
                    If check.FilePath = "" Then
                        fileFound = True
                    ElseIf IO.File.Exists(SystemTasks.ExpandEvvaLinPath(check.FilePath)) Then
                        fileFound = True
                    End If
                    ' A blank Definition makes file presence alone enough to report the Id, while
                    ' a non-blank one must also pass the comparison.
                    If fileFound And check.Definition.Trim().Length > 0 Then
                        Dim value As String = SystemTasks.ExpandEvvaLinPath(check.Definition.Trim())
                        ' The stored Integer is cast to Comparors, and a value that no case
                        ' handles leaves the result False.
                        If CompareValues(CType(check.Comparator, Comparors), check.Result, value) Then
                            idList.Append(check.Id)
                            idList.Append(StringTable.GetString(33910))
                        End If
                    ElseIf fileFound Then
                        idList.Append(check.Id)
                        idList.Append(StringTable.GetString(33910))
                    End If
                    ' Sleeps 1 ms after each check, yielding the thread between evaluations.
                    Threading.Thread.Sleep(1)
                Next
            End If
        Catch ex As Exception
            ' Any exception, including an element that is not a CheckItem, stops the loop, but the
            ' Ids appended so far are still returned.
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.GetString(260987) & ex.Message)
        End Try
        Return idList.ToString()
    End Function

    ''' <summary>
    ''' expected is the configured Result. actual is the expanded Definition value. Any exception,
    ''' such as an invalid regex, is logged and gives False.
    ''' </summary>
    Public Function CompareValues(ByVal comparator As Comparors, ByVal expected As String, ByVal actual As String) As Boolean
        Dim matched As Boolean = False
        Try
            Select Case comparator
                ' Exists holds for any actual whose trimmed text differs from both reserved table
                ' strings; expected is ignored.
                Case Comparors.Exists
                    If actual.Trim() <> StringTable.GetString(58576) And actual.Trim() <> StringTable.GetString(58402) Then
                        matched = True
                    End If
                Case Comparors.Contains
                    ' This is a case-insensitive substring test with expected trimmed but actual
                    ' not. A blank expected matches anything, because IndexOf of an empty string
                    ' returns 0.
                    If actual.ToLower().IndexOf(expected.ToLower().Trim()) > -1 Then
                        matched = True
                    End If
                Case Comparors.Equal
                    ' Equal rejects the same reserved values as Exists, then tries numbers, dates
                    ' and a prefix test in that order. Expected "1.0" and actual "1" match
                    ' numerically, and expected "abc" matches actual "abc123" by a case-sensitive
                    ' prefix.
                    If actual.Trim() = StringTable.GetString(58576) OrElse actual.Trim() = StringTable.GetString(58402) Then
                        Return False
                    End If
                    If IsNumeric(expected.Trim()) And IsNumeric(actual.Trim()) Then
                        If CDbl(expected.Trim()) = CDbl(actual.Trim()) Then
                            matched = True
                        End If
                    ElseIf IsDate(expected.Trim()) And IsDate(actual.Trim()) Then
                        If DateTime.Compare(CDate(expected.Trim()), CDate(actual.Trim())) = 0 Then
                            matched = True
                        End If
                    ElseIf actual.Trim().StartsWith(expected.Trim()) Then
                        matched = True
                    End If
                Case Comparors.GreaterThan
                    ' Matches when actual exceeds expected: expected "5" with actual "7" gives 5 <
                    ' 7, so True. Pairs that are neither both numeric nor both dates give False.
                    If IsNumeric(actual.Trim()) And IsNumeric(expected) Then
                        If CDbl(expected) < CDbl(actual.Trim()) Then
                            matched = True
                        End If
                    ElseIf IsDate(expected.Trim()) And IsDate(actual.Trim()) Then
                        If DateTime.Compare(CDate(expected.Trim()), CDate(actual.Trim())) < 0 Then
                            matched = True
                        End If
                    Else
                        matched = False
                    End If
                Case Comparors.LessThan
                    ' Mirror of GreaterThan, matching when actual is below expected, for example
                    ' expected "5" with actual "3".
                    If IsNumeric(actual.Trim()) And IsNumeric(expected) Then
                        If CDbl(expected) > CDbl(actual.Trim()) Then
                            matched = True
                        End If
                    ElseIf IsDate(expected.Trim()) And IsDate(actual.Trim()) Then
                        If DateTime.Compare(CDate(expected.Trim()), CDate(actual.Trim())) > 0 Then
                            matched = True
                        End If
                    Else
                        matched = False
                    End If
                Case Comparors.NotEqual
                    ' Uses the same number, date and prefix order as Equal, but negated and
                    ' without the reserved-value check.
                    If IsNumeric(expected.Trim()) And IsNumeric(actual.Trim()) Then
                        If CDbl(expected.Trim()) <> CDbl(actual.Trim()) Then
                            matched = True
                        End If
                    ElseIf IsDate(expected.Trim()) And IsDate(actual.Trim()) Then
                        If DateTime.Compare(CDate(expected.Trim()), CDate(actual.Trim())) <> 0 Then
                            matched = True
                        End If
                    ElseIf Not actual.Trim().StartsWith(expected.Trim()) Then
                        matched = True
                    End If
                Case Comparors.InSet
                    expected &= StringTable.GetString(33910)
                    ' Items are trimmed and compared case-sensitively with the trimmed
                    ' actual. Empty items are ignored. Without any comma, nothing matches.
                    If expected.IndexOf(","c) > -1 Then
                        Dim found As Boolean = False
                        Dim items As String() = expected.Split(","c)
                        For Each item As String In items
                            If item.Trim().Length > 0 AndAlso item.Trim() = actual.Trim() Then
                                found = True
                                Exit For
                            End If
                        Next
                        matched = found
                    Else
                        matched = False
                    End If
                Case Comparors.Between
                    ' Expected holds two bounds joined by the separator string, and actual must be
                    ' numeric. Both ends are inclusive, so bounds 10 and 20 match actual 10, 15 or
                    ' 20. Parts after the second are ignored.
                    If expected.IndexOf(StringTable.GetString(4945)) > -1 AndAlso IsNumeric(actual) Then
                        Dim bounds As String() = Split(expected, StringTable.GetString(4945))
                        If bounds.Length > 1 AndAlso IsNumeric(bounds(0)) AndAlso IsNumeric(bounds(1)) Then
                            If CDbl(actual) >= CDbl(bounds(0)) AndAlso CDbl(actual) <= CDbl(bounds(1)) Then
                                matched = True
                            End If
                        Else
                            matched = False
                        End If
                    Else
                        matched = False
                    End If
                Case Comparors.NotContains
                    ' Negation of Contains, with the same trimming and case folding, so a blank
                    ' expected never matches.
                    If actual.ToLower().IndexOf(expected.ToLower().Trim()) = -1 Then
                        matched = True
                    End If
                Case Comparors.NotRegexMatch
                    ' Expected is the pattern and actual the input, matched case-insensitively.
                    If Not Regex.IsMatch(actual, expected, RegexOptions.IgnoreCase) Then
                        matched = True
                    End If
                Case Comparors.RegexMatch
                    If Regex.IsMatch(actual, expected, RegexOptions.IgnoreCase) Then
                        matched = True
                    End If
            End Select
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.GetString(260975) & ex.Message)
        End Try
        Return matched
    End Function

End Module
