' Evaluates the configured trackers and reports which ones match. RunTrackers walks the TrackerDef
' list held in GlobalSettings under TrkLoc and checks each tracker's file. It then expands the
' tracker's definition and passes that text, with the tracker's expected Result and comparison
' code, to CompareResults. The ids of matching trackers are collected into a comma-separated
' string. Both functions log their errors instead of throwing.
Option Strict On
Imports System.Threading
Imports System.Text.RegularExpressions

Namespace QUALAVEX
Module modTrackers
    ''' <summary>
    ''' Comparor is stored as an Integer and cast to Comparors when compared; Result holds the
    ''' expected value, not an outcome.
    ''' </summary>
    Structure TrackerDef
        Public id As Integer
        Public Filename As String
        Public Definition As String
        Public Comparor As Integer
        Public Result As String
        Public Sub New(ByVal i As Integer, ByVal df As String, ByVal d As String, ByVal c As Integer, ByVal r As String)
            id = i
            Filename = df
            Definition = d
            Comparor = c
            Result = r
        End Sub
    End Structure
    ''' <summary>
    ''' Every id is followed by a comma after a leading one, so matches 3 and 7 give ",3,7," and no
    ''' matches or no list give ",". An exception stops the loop but keeps the ids already appended.
    ''' </summary>
    Friend Function RunTrackers() As String
        Dim sb As New System.Text.StringBuilder(1000)
        sb.Append(",")

        Try
            If GlobalSettings(GSettings.TrkLoc) IsNot Nothing Then
                ' The setting must hold an ArrayList of TrackerDef values; any other item throws
                ' into the Catch and ends the run.
                For Each itm As TrackerDef In DirectCast(GlobalSettings(GSettings.TrkLoc), ArrayList)
                    Dim bGoodDef As Boolean = False
                    ' An empty Filename skips the file check; any other path must exist after
                    ' environment expansion, or the tracker is dropped whatever its definition.
                    If itm.Filename = "" Then
                        bGoodDef = True
                    Else
                        'Valid Tracker Definitions can have blank values for File Path and Definition.
                        If IO.File.Exists(ExpandEnvironment(itm.Filename)) Then bGoodDef = True
                    End If
                    If bGoodDef And (itm.Definition.Trim.Length > 0) Then
                        Dim fString As String = ExpandEnvironment(itm.Definition.Trim)
                        ' The tracker's Result becomes CompareTo, the expected value, and the
                        ' expanded definition becomes Result, the value tested; so for GreaterThan
                        ' the tracker matches when the definition exceeds Result.
                        If CompareResults(CType(itm.Comparor, Comparors), itm.Result, fString) Then
                            sb.Append(itm.id)
                            sb.Append(",")
                        End If
                    ElseIf bGoodDef Then
                        'No Defination, just check if File Exists
                        sb.Append(itm.id)
                        sb.Append(",")
                    End If

                    ' Yields the thread for about a millisecond between trackers.
                    Thread.Sleep(1)
                Next
            End If
        Catch ex As Exception
            LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Run Trackers Error:" + ex.Message)
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns False by default and for any comparor not listed. Numeric checks run before date
    ''' checks, and text that is neither falls back to prefix matching for Equals and NotEquals.
    ''' </summary>
    Public Function CompareResults(ByVal Comparor As Comparors, ByVal CompareTo As String, ByVal Result As String) As Boolean
        ' returns true or false depending on comparor and strings submitted
        Dim ret As Boolean = False

        Try
            Select Case Comparor

                Case Comparors.AnyThing
                    ' Any value other than the markers "Closed" and "Timeout" matches, an empty
                    ' string included.
                    If (Result.Trim <> "Closed") And (Result.Trim <> "Timeout") Then ret = True

                Case Comparors.Contains
                    ' Case-insensitive; an empty CompareTo always matches, since IndexOf of an
                    ' empty string is 0.
                    If Result.ToLower.IndexOf(CompareTo.ToLower.Trim) > -1 Then ret = True

                Case Comparors.Equals
                    If (Result.Trim = "Closed") OrElse (Result.Trim = "Timeout") Then
                        ' A "Closed" or "Timeout" result never equals anything; the function
                        ' leaves with its default False.
                        Exit Function
                    Else
                        ' Compared as Double, so "5.4" does not equal "5".
                        If IsNumeric(CompareTo.Trim) And IsNumeric(Result.Trim) Then
                            If CDbl(CompareTo.Trim) = CDbl(Result.Trim) Then ret = True
                        ElseIf IsDate(CompareTo.Trim) And IsDate(Result.Trim) Then
                            If CDate(CompareTo.Trim) = CDate(Result.Trim) Then ret = True
                        Else
                            ' Prefix match, case-sensitive: CompareTo "abc" matches Result
                            ' "abcdef" but not "ABC".
                            If Result.Trim.StartsWith(CompareTo.Trim) Then ret = True
                        End If
                    End If

                Case Comparors.GreaterThan
                    If IsNumeric(Result.Trim) And IsNumeric(CompareTo) Then
                        ' True when Result is larger: CompareTo "10" and Result "12" give 10 < 12.
                        If CDbl(CompareTo) < CDbl(Result.Trim) Then ret = True
                    ElseIf IsDate(Result.Trim) And IsDate(CompareTo) Then
                        If CDate(CompareTo) < CDate(Result.Trim) Then ret = True
                    Else
                        ret = False
                    End If

                Case Comparors.LessThan
                    If IsNumeric(Result.Trim) And IsNumeric(CompareTo) Then
                        ' True when Result is smaller, e.g. CompareTo "10" and Result "8".
                        If CDbl(CompareTo) > CDbl(Result.Trim) Then ret = True
                    ElseIf IsDate(Result.Trim) And IsDate(CompareTo) Then
                        If CDate(CompareTo) > CDate(Result.Trim) Then ret = True
                    Else
                        ret = False
                    End If

                Case Comparors.NotEquals
                    ' Unlike Equals there is no Closed/Timeout guard, so a "Closed" result counts
                    ' as not equal to, say, "Open".
                    If IsNumeric(CompareTo.Trim) And IsNumeric(Result.Trim) Then
                        If CDbl(CompareTo.Trim) <> CDbl(Result.Trim) Then ret = True
                    ElseIf IsDate(CompareTo.Trim) And IsDate(Result.Trim) Then
                        If CDate(CompareTo.Trim) <> CDate(Result.Trim) Then ret = True
                    Else
                        If Not Result.Trim.StartsWith(CompareTo.Trim) Then ret = True
                    End If

                Case Comparors.InSet
                    ' The added comma lets the last entry split like the others. Entries are
                    ' trimmed and must match case-sensitively: in "a, b" the entry " b" matches
                    ' "b".
                    CompareTo &= ","
                    If CompareTo.IndexOf(","c) > -1 Then
                        Dim b As Boolean = False
                        For Each itm As String In CompareTo.Split(","c)
                            ' Empty entries are skipped, so an empty Result never matches.
                            If itm.Trim.Length > 0 Then
                                If itm.Trim = Result.Trim Then
                                    b = True
                                    Exit For
                                End If

                            End If
                        Next
                        ret = b
                    Else
                        ret = False
                    End If

                Case Comparors.Between
                    ' CompareTo takes the form "low and high" with a lowercase " and "; bounds are
                    ' inclusive, so "10 and 20" accepts 10, 15 and 20. Parts after the second are
                    ' ignored.
                    If (CompareTo.IndexOf(" and ") > -1) AndAlso IsNumeric(Result) Then
                        Dim s() As String = Split(CompareTo, " and ")
                        If (s.Length > 1) AndAlso IsNumeric(s(0)) AndAlso IsNumeric(s(1)) Then
                            If (CDbl(Result) >= CDbl(s(0)) AndAlso CDbl(Result) <= CDbl(s(1))) Then ret = True
                        Else
                            ret = False
                        End If
                    Else
                        ret = False
                    End If

                Case Comparors.NotContains
                    ' An empty CompareTo never matches here, the mirror of Contains.
                    If Result.ToLower.IndexOf(CompareTo.ToLower.Trim) = -1 Then ret = True

                Case Comparors.NotRegexLike
                    If Not Regex.IsMatch(Result, CompareTo, RegexOptions.IgnoreCase) Then ret = True

                Case Comparors.RegexLike
                    ' The pattern is unanchored, so it matches if any part of Result fits unless
                    ' the pattern itself uses ^ or $.
                    If Regex.IsMatch(Result, CompareTo, RegexOptions.IgnoreCase) Then ret = True

            End Select

        Catch ex As Exception
            ' Any exception, such as an invalid regex pattern, leaves the result False, even for
            ' NotRegexLike.
            LogAgentEvent(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, "Tracker Compare Results Error:" + ex.Message)
        End Try
        Return ret
    End Function
End Module
End Namespace
