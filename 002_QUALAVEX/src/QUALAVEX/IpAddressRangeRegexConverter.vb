Imports System.Net
Imports System.Text.RegularExpressions

Namespace QUALAVEX
''' <summary>
''' This class converts ipaddress range @[{1,2},{3,4},5,6,7...] into regex and back (regex into address range).
''' When not in address range format, string is being considered to be a regex.
''' </summary>
Public Class IpAddressRangeRegexConverter
    ''' <summary>
    ''' When string is not considered an address range, this special regex subexpression is being used.
    ''' </summary>
    Private Const RegexNode As String = "($z)|"

    ''' <summary>
    ''' Unions converted into regex address blocks (@[...])
    ''' </summary>
    ''' <param name="input">Input string in address block.</param>
    ''' <returns>Regex pattern (matching strings to range entered).</returns>
    Public Shared Function RegexToIpAddresses(ByVal input As String) As String
        If String.IsNullOrEmpty(input) Then
            Return ""
        End If

        ' The prefix is stripped only when present after trimming; unprefixed input goes to
        ' ReverseMap unchanged.
        If IsIpAddressRange(input) Then
            input = RemoveRangeIdentifier(input.TrimStart())
        End If

        input = ReverseMap(input)

        ' Each Replace runs on the previous one's output, so reordering these calls changes the
        ' result.
        input = input.Replace(td.ifc(74928), td.ifc(19946)).
                Replace(td.ifc(74931), td.ifc(2136)).
                Replace(td.ifc(24072), "").
                Replace(td.ifc(22182), "").
                Replace(td.ifc(6648), td.ifc(11722)).
                Replace(td.ifc(74935), "")

        Return input
    End Function

    ''' <summary>
    ''' Transforms regex into expressions inside addres block @[exp1,exp2,...,expN].
    '''  If string is not a regex, does nothing with or returns as is.
    ''' </summary>
    ''' <param name="input">Input regex.</param>
    ''' <returns>Regex in address block format.</returns>
    Public Shared Function IpAddressesToRegex(ByVal input As String) As String
        ' Like IsIpAddressRange, this check ignores leading whitespace; unlike it, it uses the
        ' culture-sensitive StartsWith overload. input must not be Nothing.
        Dim changeState = (input.TrimStart().StartsWith(td.ifc(74898)))

        If changeState Then
            input = RemoveRangeIdentifier(input.TrimStart())
        End If

        Dim subExpressions As New List(Of String)()
        Dim nextIndex As Integer = 0

        ' The loop body runs at least once, so subExpressions always holds at least one entry,
        ' even for empty input.
        Do
            Dim subExp = ReadNextSubExpression(input, nextIndex)
            subExpressions.Add(subExp.Expression)
            nextIndex = subExp.NextIndex
        Loop While nextIndex <> -1

        For i As Integer = 0 To subExpressions.Count - 1
            subExpressions(i) = String.Format(td.ifc(74888), ParseSubExpressionForRange(subExpressions(i).Trim()))
        Next

        Dim joinRes = String.Join(td.ifc(6648), subExpressions.ToArray())

        Select Case joinRes
            Case td.ifc(74894)
                Return ""
            Case td.ifc(74883)
                Return td.ifc(96506)
            Case Else
                Return joinRes
        End Select
    End Function

    ''' <summary>
    ''' Gets first subexpression in the regex.
    ''' </summary>
    ''' <param name="input">Input regex.</param>
    ''' <param name="startIndex">Index to start looking for the subexpression.</param>
    ''' <returns>First subexpression in regex and starting position of the next subexpression .</returns>
    Private Shared Function ReadNextSubExpression(ByVal input As String, ByVal startIndex As Integer) As SubExpression
        ' Blank or whitespace-only input ends the scan at once with NextIndex -1.
        If String.IsNullOrEmpty(input) OrElse String.IsNullOrEmpty(input.Trim()) Then
            Return New SubExpression("", -1)
        End If

        If startIndex >= input.Length Then
            Return New SubExpression("", -1)
        End If

        ' Commas inside [...] do not split; only a comma at bracket depth 0 ends a subexpression.
        Dim startNestedGroup As Integer = 0
        Dim nextSubExpressionIndex As Integer
        For nextSubExpressionIndex = startIndex To input.Length - 1
            Dim currentChar As Char = input(nextSubExpressionIndex)

            Select Case currentChar
                Case CChar("[")
                    startNestedGroup += 1
                Case CChar("]")
                    startNestedGroup -= 1
                Case CChar(",")
                    If startNestedGroup = 0 Then
                        Dim nextSubExpressionIndexPos As Integer
                        ' Inside the loop this test always holds, so a trailing comma returns
                        ' input.Length as the next index. The following call then returns an empty
                        ' piece: "a,b," reads as "a", "b", "".
                        If nextSubExpressionIndex + 1 <= input.Length Then
                            nextSubExpressionIndexPos = nextSubExpressionIndex + 1
                        Else
                            nextSubExpressionIndexPos = -1
                        End If

                        Return New SubExpression(input.Substring(startIndex, nextSubExpressionIndex - startIndex), nextSubExpressionIndexPos)
                    End If
            End Select
        Next

        ' After the For loop, nextSubExpressionIndex equals input.Length, so this takes the rest
        ' of the string from startIndex.
        Return New SubExpression(input.Substring(startIndex, nextSubExpressionIndex - startIndex), -1)
    End Function

    ''' <summary>
    ''' Converts regex vectors into ip addresses.
    ''' </summary>
    ''' <param name="input">Input regex.</param>
    ''' <returns>Regexe in IP special notation {} for specifying ranges.</returns>
    Private Shared Function ParseSubExpressionForRange(ByVal input As String) As String
        ' Each match's first group is expanded by ConvertIpBlockParts before
        ' ReplaceRangeIdentifier runs on the whole piece.
        Dim r As New Regex(td.ifc(74922))
        input = r.Replace(input, Function(m As Match)
                                     Return ConvertIpBlockParts(m.Groups(1).Value)
                                 End Function)
        Return ReplaceRangeIdentifier(input)
    End Function

    ''' <summary>
    ''' If expression contains ipaddress converter notation @[...], converts it back tu address block notation (including @)
    ''' </summary>
    ''' <param name="input">Input regex.</param>
    ''' <returns>Regex with IP converter notation.</returns>
    Private Shared Function ReplaceRangeIdentifier(ByVal input As String) As String
        ' An empty piece gets a fixed replacement instead of passing through the Replace calls.
        If String.IsNullOrEmpty(input) Then
            Return td.ifc(74935)
        End If

        Return input.Replace(td.ifc(2136), td.ifc(74931)).
               Replace(td.ifc(19946), td.ifc(74928))
    End Function

    ''' <summary>
    ''' If expression contains ip range identifier, removes it.
    ''' </summary>
    ''' <param name="input">Input regex containing ipaddress notation {}</param>
    ''' <returns>Removes state change notation @ from the string.</returns>
    Private Shared Function RemoveRangeIdentifier(ByVal input As String) As String
        ' Removes as many leading characters as the prefix has without comparing them, so callers
        ' must check the prefix first.
        Return input.Remove(0, td.ifc(74898).Length)
    End Function

    ''' <summary>
    ''' Determines wheter the string is an ip address expression.
    ''' </summary>
    Public Shared Function IsIpAddressRange(ByVal input As String) As Boolean
        If String.IsNullOrEmpty(input) Then
            Return False
        End If

        ' Leading whitespace is ignored and the prefix is compared ordinally.
        Return input.Trim().StartsWith(td.ifc(74898), StringComparison.Ordinal)
    End Function


    ''' <summary>
    ''' Adds prefix notation @ if expression is not marked as an ip address range yet. Otherwise returns original expression.
    ''' </summary>
    ''' <param name="input">Input expression.</param>
    ''' <returns>Returns the expression with IP range prefix notation (@).</returns>
    Public Shared Function MarkAsAddressRange(ByVal input As String) As String
        ' Idempotent: an already marked expression is not prefixed twice. Nothing becomes just the
        ' prefix.
        Dim IsRange = IsIpAddressRange(input)

        If IsRange Then
            Return input
        Else
            Return td.ifc(74898) + input
        End If
    End Function

    ''' <summary>
    ''' Parses the IP address into proper expression.
    ''' </summary>
    ''' <param name="ipValue">IP value in dotted quad notation.</param>
    ''' <returns>String ready for regex.</returns>
    Private Shared Function ConvertIpBlockParts(ByVal ipValue As String) As String
        'Split values into groups
        Dim groups As List(Of String) = New List(Of String)()
        Dim splitRes As String() = ipValue.Split(New Char() {CChar(",")})

        For Each split As String In splitRes
            groups.Add(ParseIpValue(split.Trim()))
        Next

        Return String.Format(td.ifc(74919), ipValue.Replace(td.ifc(20267), td.ifc(11679)).
                              Replace(td.ifc(2687), td.ifc(74836)).
                              Replace(td.ifc(15587), td.ifc(74838)), String.Join(td.ifc(6648), groups.ToArray()))
    End Function

    ''' <summary>
    ''' Parses IP address value and returns it in a format ready for regex.
    ''' </summary>
    ''' <param name="input">Input IP value.</param>
    ''' <returns>String ready for regex.</returns>
    Private Shared Function ParseIpValue(ByVal input As String) As String
        ' Empty parts stay empty; only parts containing the range marker are expanded, all others
        ' pass through unchanged.
        If String.IsNullOrEmpty(input) Then
            Return ""
        End If

        If input.Contains(td.ifc(15587)) Then
            Return GetRangeFromString(input)
        End If

        Return input
    End Function

    ''' <summary>
    ''' Parses the ip range specified with x-y format.
    ''' </summary>
    ''' <param name="input">Input IP range.</param>
    ''' <returns>String usable for regex.</returns>
    Private Shared Function GetRangeFromString(ByVal input As String) As String
        Dim values As String() = input.Split(New Char() {CChar("-")})
        Dim returnChunk As String

        Dim start, last As Integer

        ' Only a single "-" separator is expanded; three or more pieces give an empty string.
        Select Case values.Length
            Case Is <= 2
                ' A non-numeric bound makes the whole part an empty string.
                If Not Int32.TryParse(values(0).Trim(), start) OrElse
                Not Int32.TryParse(values(1).Trim(), last) Then
                    Return ""
                End If

                Dim numArray As New List(Of String)()
                ' Bounds may come in either order: "9-3" and "3-9" both list 3 to 9. A range like
                ' 0-255 produces 256 formatted entries.
                Dim indxMin As Integer = Math.Min(start, last)
                Dim indxMax As Integer = Math.Max(start, last)

                For i As Integer = indxMin To indxMax
                    numArray.Add(String.Format(td.ifc(30679), i))
                Next

                returnChunk = String.Join(td.ifc(6648), numArray.ToArray())

            Case Else
                returnChunk = ""
        End Select

        Return returnChunk
    End Function

    ''' <summary>
    ''' Reads subexpressions from address block and returns regex that matches the subexpression values range.
    ''' </summary>
    ''' <returns>Regex expression for the subexpression (e.g. @{192,168,1.1[1-9]}).</returns>
    Private Shared Function ReverseMap(ByVal input As String) As String
        ' Maps the string ConvertIpBlockParts substitutes for the range marker back to the marker.
        Dim r As New Regex(td.ifc(74824))
        Return r.Replace(input, Function(m As Match) String.Format(td.ifc(74867), m.Groups(1).Value.Replace(td.ifc(74838), td.ifc(15587)).Replace(td.ifc(74836), td.ifc(11722))))
    End Function

    ''' <summary>
    ''' A subexpression and the starting position of the next one (-1 when there is none).
    ''' </summary>
    Private Class SubExpression
        ''' <summary>
        ''' NextIndex is -1 when no further subexpression follows.
        ''' </summary>
        Public Expression As String
        Public NextIndex As Integer

        Public Sub New(ByVal expressionText As String, ByVal nextExpressionIndex As Integer)
            Expression = expressionText
            NextIndex = nextExpressionIndex
        End Sub
    End Class
End Class
End Namespace
