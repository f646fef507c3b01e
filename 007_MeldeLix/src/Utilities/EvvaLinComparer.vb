' Evaluates monitor conditions. It compares a measured value with a configured value using one of
' the Comparers operations, and it maps three such tests to a Normal, Warning or Error state. The
' string overload of DoComparison guesses a type on each call, trying number, then version, then
' date, then text. The typed overload parses by a declared ValueType and culture, passes ordered
' comparisons to a generic CompareTo overload, and sends Varchar to the string overload.
' DoStateBasedCheck is built on these overloads. Lock-guarded caches, built on first use, supply
' display names, localized names, helper texts and two-letter codes for the same enum numbers.
Imports System.ComponentModel
Imports System.Globalization
Imports MeldeLix.Attributes
Imports System.Text.RegularExpressions
Imports EvvaLin.Interfaces
Imports EvvaLin.Interfaces.Localization

Namespace Utilities
Public Class EvvaLinComparer

    ''' <summary>
    ''' Optional diagnostics sink. Every use goes through ?., so leaving it Nothing turns logging
    ''' off without changing any result.
    ''' </summary>
    Public Shared Property Logger As ILogger

    ''' <summary>
    ''' DoStateBasedCheck only ever produces STATE_NORMAL, STATE_ERROR or STATE_WARNING. The
    ''' negative states, and any other number, take its Case Else path and are returned unchanged
    ''' when no test matches.
    ''' </summary>
    Public Const STATE_DATA_COLLECTION_ONLY As Integer = -2 'int representation of monitor types and modules.
    Public Const STATE_INSTALLING As Integer = -1 'int representation of monitor types and modules.
    Public Const STATE_NORMAL As Integer = 0 'int representation of monitor types and modules.
    Public Const STATE_ERROR As Integer = 1 'int representation of monitor types and modules.
    Public Const STATE_WARNING As Integer = 2 'int representation of monitor types and modules.

    ''' <summary>
    ''' Separates the values of a set, as InSet and NotInSet read them: "aa,bb".
    ''' </summary>
    Public Const BetweenDelimiter As String = ","

    ''' <summary>
    ''' Category named by every Comparers LocalizationAttribute, so changing this value changes the
    ''' category used by every comparer lookup.
    ''' </summary>
    Public Const LOCALIZATION_CATEGORY As String = "ComparerData"
    Public Const LOCALIZATION_GUID As String = "47A6FFE5-68B2-431D-95E2-DBDE2A245326"

    ''' <summary>
    ''' Each cache has its own lock. The Get methods test for Nothing, lock, test again, and assign
    ''' the dictionary only after all entries are added, so a reader outside the lock sees either
    ''' Nothing or a complete table.
    ''' </summary>
    Private Shared _optionsDictionary As Dictionary(Of Integer, String) = Nothing
    Private Shared _optionsLock As New Object
    Private Shared _localizedOptionsDictionary As Dictionary(Of Integer, String) = Nothing
    Private Shared _localizedOptionsLock As New Object
    Private Shared _helperTextDictionary As Dictionary(Of Comparers, String) = Nothing
    Private Shared _helperTextLock As New Object

#Region "Localized Data Generation"

    ''' <summary>
    ''' Without a filter, the cached instance itself is returned, so a caller that edits it changes
    ''' what every later call sees. With a filter, a copy is made and each enum value the filter
    ''' rejects is removed from it. Example: passing IsUnaryComparer as the filter leaves keys 0,
    ''' 12, 6 and 17.
    ''' </summary>
    Public Shared Function GetDictionaryOfOptions(Optional ByVal passFilter As ComparersFilter = Nothing) As Dictionary(Of Integer, String)
        If (_optionsDictionary Is Nothing) Then
            SyncLock (_optionsLock)
                If (_optionsDictionary Is Nothing) Then
                    Dim newDict As New Dictionary(Of Integer, String)()
                    newDict.Add(0, "Exists")
                    newDict.Add(12, "Missing")

                    newDict.Add(1, "Equals")
                    newDict.Add(2, "Not Equals")

                    newDict.Add(4, "Less Than")
                    newDict.Add(13, "Less Than/Equal")
                    newDict.Add(3, "Greater Than")
                    newDict.Add(14, "Greater Than/Equal")

                    newDict.Add(5, "Contains")
                    newDict.Add(9, "Does Not Contain")

                    newDict.Add(7, "In Set (aa,bb)")
                    newDict.Add(15, "Not In Set (aa,bb)")

                    newDict.Add(6, "Anything")
                    newDict.Add(8, "Between xx and yy")
                    newDict.Add(10, "Regex Match")
                    newDict.Add(11, "Does Not Regex Match")

                    newDict.Add(16, "State Based")
                    newDict.Add(17, "Never Match (log only)")
                    _optionsDictionary = newDict
                End If
            End SyncLock
        End If

        If passFilter IsNot Nothing Then
            Dim returnDict As New Dictionary(Of Integer, String)(_optionsDictionary)
            ' Removing a key that is already gone does nothing, so enum aliases that share a
            ' number with a base member cause no error.
            For Each item As Comparers In [Enum].GetValues(GetType(Comparers))
                If passFilter(item) = False Then
                    returnDict.Remove(item)
                End If
            Next
            Return returnDict
        End If

        Return _optionsDictionary
    End Function

    ''' <summary>
    ''' Same shape as GetDictionaryOfOptions, but the names come from each member's
    ''' LocalizationAttribute. The table is built once, with the service passed on the first call.
    ''' Later calls reuse that table whatever service they pass.
    ''' </summary>
    Public Shared Function GetLocalizedDictionaryOfOptions(ByRef localizationService As ILocalizationService, Optional ByVal passFilter As ComparersFilter = Nothing) As Dictionary(Of Integer, String)
        If (_localizedOptionsDictionary Is Nothing) Then
            SyncLock (_localizedOptionsLock)
                If (_localizedOptionsDictionary Is Nothing) Then
                    Dim newDict As New Dictionary(Of Integer, String)()
                    newDict.Add(0, GetLocalizationByAttribute(Comparers.Exists, localizationService))
                    newDict.Add(12, GetLocalizationByAttribute(Comparers.Missing, localizationService))

                    newDict.Add(1, GetLocalizationByAttribute(Comparers.Equals, localizationService))
                    newDict.Add(2, GetLocalizationByAttribute(Comparers.NotEquals, localizationService))

                    newDict.Add(4, GetLocalizationByAttribute(Comparers.LessThan, localizationService))
                    newDict.Add(13, GetLocalizationByAttribute(Comparers.LessThanOrEqual, localizationService))
                    newDict.Add(3, GetLocalizationByAttribute(Comparers.GreaterThan, localizationService))
                    newDict.Add(14, GetLocalizationByAttribute(Comparers.GreaterThanOrEqual, localizationService))

                    newDict.Add(5, GetLocalizationByAttribute(Comparers.Contains, localizationService))
                    newDict.Add(9, GetLocalizationByAttribute(Comparers.NotContains, localizationService))

                    newDict.Add(7, GetLocalizationByAttribute(Comparers.InSet, localizationService))
                    newDict.Add(15, GetLocalizationByAttribute(Comparers.NotInSet, localizationService))

                    newDict.Add(6, GetLocalizationByAttribute(Comparers.Anything, localizationService))
                    newDict.Add(8, GetLocalizationByAttribute(Comparers.Between, localizationService))
                    newDict.Add(10, GetLocalizationByAttribute(Comparers.RegexLike, localizationService))
                    newDict.Add(11, GetLocalizationByAttribute(Comparers.NotRegexLike, localizationService))

                    newDict.Add(16, GetLocalizationByAttribute(Comparers.StateBased, localizationService))
                    newDict.Add(17, GetLocalizationByAttribute(Comparers.NeverMatch, localizationService))
                    _localizedOptionsDictionary = newDict
                End If
            End SyncLock
        End If

        If (passFilter IsNot Nothing) Then
            Dim returnDict As New Dictionary(Of Integer, String)(_localizedOptionsDictionary)
            For Each item As Comparers In [Enum].GetValues(GetType(Comparers))
                If (passFilter(item) = False) Then
                    returnDict.Remove(item)
                End If
            Next
            Return returnDict
        End If

        Return _localizedOptionsDictionary
    End Function

    ''' <summary>
    ''' All eighteen distinct Comparers numbers have an entry, and aliases such as None or
    ''' Is_Between resolve to their base member's text. A number outside 0 to 17 cast to Comparers
    ''' makes the indexer throw KeyNotFoundException.
    ''' </summary>
    Public Shared Function GetComparisonHelperText(ByVal comp As Comparers) As String
        If (_helperTextDictionary Is Nothing) Then
            SyncLock (_helperTextLock)
                If (_helperTextDictionary Is Nothing) Then
                    Dim newDict As New Dictionary(Of Comparers, String)()
                    ' The untyped DoComparison trims and lowercases both values before these
                    ' tests, so the text matches described here ignore case and surrounding
                    ' spaces.
                    newDict.Add(Comparers.Exists, "Returns true if the value is not an empty string.")
                    newDict.Add(Comparers.Missing, "Returns true if the value is an empty string.")

                    newDict.Add(Comparers.Equals, "Returns true if the value matches the specified input exactly.")
                    newDict.Add(Comparers.Anything, "Returns true always.")
                    newDict.Add(Comparers.Between, "Returns true if the numeric value is between the specified input values. Input should be in format: XXX and YYY")
                    newDict.Add(Comparers.Contains, "Returns true if the value contains the specified input.")
                    newDict.Add(Comparers.GreaterThan, "Returns true if the value is greater than the specified input. Returns false if the value is equal to the specified input.")
                    newDict.Add(Comparers.GreaterThanOrEqual, "Returns true if the value is greater than the specified input. Returns true if the value is equal to the specified input.")
                    newDict.Add(Comparers.InSet, "Returns true if the value is equal to at least one value in the specified set. Input should be in format: XXX,YYY,ZZZ")
                    newDict.Add(Comparers.NotInSet, "Returns true if the value is not equal to any value in the specified set. Input should be in format: XXX,YYY,ZZZ")
                    newDict.Add(Comparers.LessThan, "Returns true if the value is less than the specified input. Returns false if the value is equal to the specified input.")
                    newDict.Add(Comparers.LessThanOrEqual, "Returns true if the value is less than the specified input. Returns true if the value is equal to the specified input.")
                    newDict.Add(Comparers.NeverMatch, "Returns false always.")
                    newDict.Add(Comparers.NotContains, "Returns true if the value does not contain the specified input.")
                    newDict.Add(Comparers.NotRegexLike, "Returns true if the specified regex does not match the value. Regex is case insensitive.")
                    newDict.Add(Comparers.RegexLike, "Returns true if the specified regex matches the value. Regex is case insensitive.")
                    newDict.Add(Comparers.StateBased, "Returns the state of the object (Normal, Warning, Error) based on the comparison of the value with the specified state comparisons. The state will change only if the value is outside the range of it's current state.")
                    newDict.Add(Comparers.NotEquals, "Returns true if the value does not match the specified input exactly.")
                    _helperTextDictionary = newDict
                End If
            End SyncLock
        End If
        Return _helperTextDictionary(comp)
    End Function

#End Region

#Region "Version Stuff"
    Public Shared Function IsStringVersion(testString As String) As Boolean
        Try
            If Not Regex.IsMatch(testString, "^(\d+\.){1,3}(\d+)$") Then
                Return False
            End If

            Dim tempVersion As System.Version = New System.Version(testString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Comparisons"

    Private Shared Function GetComparerLookupCodeDictionary() As Dictionary(Of Integer, String)
        Return _comparerLookupDictionary
    End Function

    ''' <summary>
    ''' Two-letter codes keyed by Comparers number. Each code must stay unique and lowercase,
    ''' because the reverse lookup lowercases its input and returns the first key whose code
    ''' matches.
    ''' </summary>
    Private Shared _comparerLookupDictionary As New Dictionary(Of Integer, String) From {{0, "ex"}, {12, "mi"}, {1, "eq"}, {2, "ne"}, {4, "lt"}, {13, "le"}, {3, "gt"}, {14, "ge"}, {5, "ct"}, {9, "nc"}, {7, "in"}, {15, "ni"}, {6, "at"}, {8, "bt"}, {10, "rl"}, {11, "nr"}, {16, "sb"}, {17, "nx"}}

    ''' <summary>
    ''' Example: 13 gives 'le'. A number with no entry, such as 18 or -1, throws instead of
    ''' returning Nothing.
    ''' </summary>
    Public Shared Function GetTextComparorFromEnum(ByVal comparer As Integer) As String
        Dim comparerDict = GetComparerLookupCodeDictionary()
        If comparerDict.ContainsKey(comparer) Then
            Return comparerDict(comparer)
        Else
            Throw New Exception("Unsupported comparer id:" & comparer.ToString())
        End If
    End Function

    ''' <summary>
    ''' Scans the entries linearly. Case does not matter, so 'GE' gives GreaterThanOrEqual. Spaces
    ''' are not trimmed, so ' ge' throws like any unknown code, and a Nothing argument fails at
    ''' ToLower.
    ''' </summary>
    Public Shared Function ConvertTextComparerToEnum(ByVal textComparer As String) As Comparers
        Dim comparerDict = GetComparerLookupCodeDictionary()

        textComparer = textComparer.ToLower()
        For Each key As Integer In comparerDict.Keys
            If comparerDict(key) = textComparer Then
                Return CType(key, Comparers)
            End If
        Next

        Throw New Exception("Unsupported comparer:" & textComparer)
    End Function

#Region "cheat by not being fully typed"
    ''' <summary>
    ''' Returns False for Nothing input, for any exception (which is logged) and for a compareType
    ''' that no Case handles. noBlankExistsCheck affects only Exists and Missing.
    ''' onlyPartialStringEquality affects only the text branch of Equals and NotEquals.
    ''' </summary>
    Public Shared Function DoComparison(ByVal valueOneOriginal As String, ByVal compareType As Integer, ByVal valueTwoOriginal As String, Optional ByVal noBlankExistsCheck As Boolean = False, Optional ByVal onlyPartialStringEquality As Boolean = False) As Boolean

        ' This runs before the Select, so a Nothing on either side gives False even for Anything,
        ' NotContains or NotInSet.
        If valueOneOriginal Is Nothing OrElse valueTwoOriginal Is Nothing Then
            Return False
        End If

        'first, all strings become lower. 
        Dim valueOne = valueOneOriginal.Trim().ToLower()
        Dim valueTwo = valueTwoOriginal.Trim().ToLower()
        Try

            Select Case compareType
                Case Comparers.Exists 'ex
                    ' With this flag, the literal -9999 marks a value as missing instead of
                    ' blankness, so an empty string counts as existing.
                    If noBlankExistsCheck Then
                        Return (Not (valueOne = "-9999"))
                    Else
                        Return (valueOne.Length > 0)
                    End If
                Case Comparers.Missing 'mi
                    If noBlankExistsCheck Then
                        Return (valueOne = "-9999")
                    Else
                        Return (valueOne.Length = 0)
                    End If
                Case Comparers.Equals 'eq
                    ' Numbers are tested before versions. Under a culture whose decimal separator
                    ' is '.', '1.10' equals '1.1' here because both parse to the same Double,
                    ' although as versions they differ.
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return CDbl(valueOne) = CDbl(valueTwo)
                    ElseIf IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim v1 As New System.Version(valueOne)
                        Dim v2 As New System.Version(valueTwo)
                        Return v1 = v2
                    ElseIf IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return CDate(valueOne) = CDate(valueTwo)
                    Else
                        ' Prefix test on the trimmed, lowercased text: 'error: disk full' against
                        ' 'error' is True, but the reverse order is False.
                        If onlyPartialStringEquality Then
                            Return valueOne.Trim().StartsWith(valueTwo.Trim())
                        End If

                        Return (valueOne = valueTwo)
                    End If
                ' Mirror of Equals with each result negated, so the same order of number, version,
                ' date and text applies.
                Case Comparers.NotEquals 'ne
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return Not (CDbl(valueOne) = CDbl(valueTwo))
                    ElseIf IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim v1 As New System.Version(valueOne)
                        Dim v2 As New System.Version(valueTwo)
                        Return v1 <> v2
                    ElseIf IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return CDate(valueOne) <> CDate(valueTwo)
                    Else
                        If onlyPartialStringEquality Then
                            Return Not (valueOne.Trim().StartsWith(valueTwo.Trim()))
                        End If

                        Return (valueOne <> valueTwo)
                    End If
                ' Example under a '.' decimal culture: '1.9' against '1.10' is numeric, and 1.9 <
                ' 1.1 is False. The version order would say True, but it is never reached because
                ' both strings are numbers.
                Case Comparers.LessThan 'lt
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) < CDbl(valueTwo))
                    ElseIf IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim v1 As New System.Version(valueOne)
                        Dim v2 As New System.Version(valueTwo)
                        Return v1 < v2
                    ElseIf IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return CDate(valueOne) < CDate(valueTwo)
                    Else
                        ' Text ordering is reached only when the values are not both numbers,
                        ' versions or dates. Example: 'abc' < 'b' is True.
                        Return (valueOne < valueTwo)
                    End If
                Case Comparers.LessThanOrEqual 'le
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return CDbl(valueOne) <= CDbl(valueTwo)
                    ElseIf IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim v1 As New System.Version(valueOne)
                        Dim v2 As New System.Version(valueTwo)
                        Return v1 <= v2
                    ElseIf IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return CDate(valueOne) <= CDate(valueTwo)
                    Else
                        Return (valueOne <= valueTwo)
                    End If
                Case Comparers.GreaterThan 'gt
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) > CDbl(valueTwo))
                    ElseIf IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim v1 As New System.Version(valueOne)
                        Dim v2 As New System.Version(valueTwo)
                        Return v1 > v2
                    ElseIf IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return CDate(valueOne) > CDate(valueTwo)
                    Else
                        Return (valueOne > valueTwo)
                    End If
                Case Comparers.GreaterThanOrEqual 'ge
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return CDbl(valueOne) >= CDbl(valueTwo)
                    ElseIf IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim v1 As New System.Version(valueOne)
                        Dim v2 As New System.Version(valueTwo)
                        Return v1 >= v2
                    ElseIf IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return CDate(valueOne) >= CDate(valueTwo)
                    Else
                        Return (valueOne >= valueTwo)
                    End If
                Case Comparers.Contains 'ct
                    ' Ordinal search on text that is already lowercased. An empty second value is
                    ' found at index 0 and gives True. A miss falls out of the Select to the final
                    ' Return False.
                    If valueOne.IndexOf(valueTwo, StringComparison.Ordinal) > -1 Then
                        Return True
                    End If
                Case Comparers.NotContains 'nc
                    ' The recursive call receives the already trimmed, lowercased strings and
                    ' ignores both flags. Contains cannot throw with non-Nothing strings, so the
                    ' result is a plain negation.
                    Return Not DoComparison(valueOne, 5, valueTwo, False, False)
                Case Comparers.InSet 'in
                    ' Splits on a literal comma, not BetweenDelimiter, trims each part and skips
                    ' zero-length parts. Example: 'b' against 'a, b,,c' matches the second part.
                    ' Only text is compared, so '1.0' does not match '1'.
                    Dim sets = valueTwo.Split(","c)
                    For Each splitSet In sets
                        If splitSet.Length > 0 AndAlso splitSet.Trim = valueOne Then
                            Return True
                        End If
                    Next
                Case Comparers.NotInSet 'ni
                    Return Not DoComparison(valueOne, 7, valueTwo, False, False)
                Case Comparers.Anything 'at
                    Return True
                Case Comparers.Between 'bt
                    'special case: here, valueTwo should be a string set in term of a (low) and a (high)
                    If valueTwo.IndexOf(" and ") > -1 AndAlso IsNumeric(valueOne) Then
                        Dim parts() = Split(valueTwo, " and ")
                        If parts.Length > 1 AndAlso IsNumeric(parts(0)) AndAlso IsNumeric(parts(1)) Then
                            If CDbl(valueOne) >= CDbl(parts(0)) AndAlso CDbl(valueOne) <= CDbl(parts(1)) Then
                                Return True
                            End If
                        End If
                    End If
                Case Comparers.RegexLike 'rl
                    ' The regex cases use the original strings, untrimmed and in their original
                    ' case, and rely on IgnoreCase. An invalid pattern throws, is logged by the
                    ' Catch, and gives False, so NotRegexLike is also False for such a pattern.
                    If Regex.IsMatch(valueOneOriginal, valueTwoOriginal, RegexOptions.IgnoreCase) Then
                        Return True
                    End If
                Case Comparers.NotRegexLike 'nr
                    If Not Regex.IsMatch(valueOneOriginal, valueTwoOriginal, RegexOptions.IgnoreCase) Then
                        Return True
                    End If
                Case Comparers.StateBased 'sb
                    Return False
                Case Comparers.NeverMatch 'nx
                    Return False
            End Select

        Catch ex As Exception
            Logger?.[Error]("Exception occured in non typed DoComparison: {0}", ex.Message)
            Return False
        End Try
        Return False
    End Function
#End Region

#Region "cheat by using enums"
    ''' <summary>
    ''' Both values must carry the same ValueType, and each is parsed with its own culture. Between,
    ''' InSet and NotInSet are first rewritten as Equals and ordered comparisons. The rest goes to
    ''' the generic overload for Numeric, DateTime and Version, and to the untyped overload for
    ''' Varchar. For the non-text types, Exists, Contains, Anything and the other non-ordering
    ''' comparers reach the generic overload's Case Else and return False.
    ''' </summary>
    Public Shared Function DoComparison(ByVal valueOne As TypedComparisonValue, ByVal compareType As Integer, ByVal valueTwo As TypedComparisonValue, Optional ByVal noBlankExistsCheck As Boolean = False, Optional ByVal onlyPartialStringEquality As Boolean = False) As Boolean

        If valueOne.Type <> valueTwo.Type Then
            Logger?.Debug("Types did not match in typed do comparison. Type 1: {0} - Type 2: {1}", valueOne.Type.ToString, valueTwo.Type.ToString)
            Return False
        End If

        Try

#Region "Handle Special Case Of Between"

            'here, valueTwo should be a string set in term of a (low) and a (high)
            If valueOne.Type <> ValueType.Varchar AndAlso compareType = Comparers.Between Then
                ' Nothing is lowercased here, so the separator is case-sensitive: '1 AND 5' is
                ' logged and gives False. Each part becomes a value with the second argument's
                ' type and culture. Example for Numeric: '7' against '5 and 10' gives 7 >= 5
                ' AndAlso 7 <= 10, which is True.
                If valueTwo.Value.IndexOf(" and ") > -1 Then
                    Dim parts() = Split(valueTwo.Value, " and ")
                    Dim lowVal As New TypedComparisonValue(parts(0), valueTwo.Type, valueTwo.Culture)
                    Dim highVal As New TypedComparisonValue(parts(1), valueTwo.Type, valueTwo.Culture)
                    Return ((DoComparison(valueOne, Comparers.GreaterThanOrEqual, lowVal, noBlankExistsCheck, onlyPartialStringEquality)) AndAlso (DoComparison(valueOne, Comparers.LessThanOrEqual, highVal, noBlankExistsCheck, onlyPartialStringEquality)))
                Else
                    Logger?.Debug("Between parameter in improper format. Should be 'xx and yy'. No and found. Provided: {0}. Monitor returning false.", valueTwo.Value)
                    Return False
                End If
            End If
#End Region

            'we earlier covered the ability for multi value (non-string) to succeed on "not in" (if missing info in any case)
            'however, now we need to add ability for true, not in to effectively Not(DoComparison(valueOne, Comparers.InSet, valueTwo))
            If valueOne.Type <> ValueType.Varchar AndAlso compareType = Comparers.NotInSet Then
                ' Defined as the negation of the InSet path below, so a value that fails to parse
                ' against every set member counts as not in the set.
                Return Not (DoComparison(valueOne, Comparers.InSet, valueTwo, noBlankExistsCheck, onlyPartialStringEquality))
            End If

            'typed update of multi value sets:
            If valueOne.Type <> ValueType.Varchar AndAlso compareType = Comparers.InSet Then
                ' Parts are not trimmed. Numeric parsing tolerates the spaces, but the version
                ' check does not, so for Version '1.0,2.0' finds 2.0 while '1.0, 2.0' does not.
                ' When no part matches, control continues into the Select with InSet, which the
                ' generic overload rejects, so the result is False.
                Dim sets = Split(valueTwo.Value, ",")
                'we keep the culture for establishing the value object.
                For Each splitSet In sets
                    Dim tempVO As New TypedComparisonValue(splitSet, valueTwo.Type, valueTwo.Culture)
                    If (DoComparison(valueOne, Comparers.Equals, tempVO, noBlankExistsCheck, onlyPartialStringEquality)) Then
                        Return True
                    End If
                Next
            End If

            Select Case valueOne.Type
                Case ValueType.Numeric
                    Dim valOneNum As Double
                    Dim valTwoNum As Double
                    ' NumberStyles.Any accepts signs, group separators, currency symbols and
                    ' exponents in each side's culture, and a Nothing culture means the current
                    ' one. With a German culture, '1.234,5' parses as 1234.5. A parse failure
                    ' gives False, not an exception.
                    If Not (Double.TryParse(valueOne.Value, NumberStyles.Any, valueOne.Culture, valOneNum)) OrElse Not (Double.TryParse(valueTwo.Value, NumberStyles.Any, valueTwo.Culture, valTwoNum)) Then
                        Return False
                    End If
                    Return DoComparison(Of Double)(valOneNum, compareType, valTwoNum, noBlankExistsCheck, onlyPartialStringEquality)
                Case ValueType.DateTime
                    Dim valOneDate As Date
                    Dim valTwoDate As Date
                    If Not (Date.TryParse(valueOne.Value, valueOne.Culture, DateTimeStyles.None, valOneDate)) OrElse Not (Date.TryParse(valueTwo.Value, valueTwo.Culture, DateTimeStyles.None, valTwoDate)) Then
                        Return False
                    End If
                    Return DoComparison(Of Date)(valOneDate, compareType, valTwoDate, noBlankExistsCheck, onlyPartialStringEquality)
                Case ValueType.Version
                    ' IsStringVersion has already rejected the strings the constructor cannot
                    ' parse, so the catches below only turn any remaining failure into False.
                    If Not IsStringVersion(valueOne.Value) OrElse Not IsStringVersion(valueTwo.Value) Then
                        Return False
                    End If
                    Dim valOneVersion As System.Version
                    Dim valTwoVersion As System.Version
                    Try
                        valOneVersion = New System.Version(valueOne.Value)
                        valTwoVersion = New System.Version(valueTwo.Value)
                    Catch exc As ArgumentException
                        Return False
                    Catch exc As ArgumentNullException
                        Return False
                    Catch exc As ArgumentOutOfRangeException
                        Return False
                    Catch exc As OverflowException
                        Return False
                    Catch exc As FormatException
                        Return False
                    End Try
                    Return DoComparison(Of System.Version)(valOneVersion, compareType, valTwoVersion, noBlankExistsCheck, onlyPartialStringEquality)
                ' Declaring Varchar does not force a text comparison. The untyped overload still
                ' tries numbers first, so '10' > '9' is True.
                Case ValueType.Varchar
                    'use the untyped comparison, which runs string comparisons.
                    Return DoComparison(valueOne.Value, compareType, valueTwo.Value, noBlankExistsCheck, onlyPartialStringEquality)
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            Logger?.Error("Exception occured in typed DoComparison: {0}", ex.Message)
        End Try
        Return False
    End Function
#End Region

#Region "real genericness"
    ''' <summary>
    ''' Handles only the six equality and ordering comparers through CompareTo. Any other comparer
    ''' is logged at debug level and gives False. The two flags exist for a uniform signature and
    ''' are not read. A Nothing first value of a reference type makes CompareTo throw, which is
    ''' caught and gives False.
    ''' </summary>
    Public Shared Function DoComparison(Of T As IComparable(Of T))(valueOneOriginal As T, compareType As Integer, valueTwoOriginal As T, Optional ByVal noBlankExistsCheck As Boolean = False, Optional ByVal onlyPartialStringEquality As Boolean = False) As Boolean

        Try

            Select Case compareType
                Case Comparers.Equals 'eq
                    ' Versions compare missing parts as lower, so 1.2 and 1.2.0 are not equal and
                    ' 1.2 < 1.2.0.
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) = 0
                Case Comparers.NotEquals 'ne
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) <> 0

                Case Comparers.LessThan 'lt
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) < 0
                Case Comparers.LessThanOrEqual 'le
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) <= 0
                Case Comparers.GreaterThan 'gt
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) > 0
                Case Comparers.GreaterThanOrEqual 'ge
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) >= 0
                Case Else
                    Logger?.Debug("Comparer provided to generic comparer was not a binary comparer: {0}", compareType.ToString())
                    Return False

            End Select
        Catch ex As Exception
            Logger?.Error("Exception occured in generic DoComparison: {0}", ex.Message)
            Return False
        End Try

    End Function
#End Region

#End Region

#Region "State Based Comparisons"
#Region "cheat by not being fully typed"
    ''' <summary>
    ''' Tests the three configured comparers in an order that starts with the current state, and
    ''' returns the first state whose test passes. It returns currentState when none passes or an
    ''' exception is logged. Example with normal Less Than 80, warning Greater Than/Equal 70 and
    ''' error Greater Than/Equal 90: 75 stays Normal from Normal and Warning from Warning. 95 from
    ''' Normal becomes Warning, because warning is tested before error.
    ''' </summary>
    Public Shared Function DoStateBasedCheck(ByVal currentState As Integer, ByVal dataIn As String, ByVal normalComparor As Comparers, ByVal normalCheckValue As String, ByVal warningComparor As Comparers, ByVal warningCheckValue As String, ByVal errorComparor As Comparers, ByVal errorCheckValue As String, Optional ByVal noBlankExistsCheck As Boolean = False, Optional ByVal onlyPartialStringEquality As Boolean = False) As Integer
        Try
            Select Case currentState
                Case EvvaLinComparer.STATE_NORMAL
                    If DoComparison(dataIn, CInt(normalComparor), normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    ElseIf DoComparison(dataIn, CInt(warningComparor), warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    End If
                ' From Warning, error is tested before normal, so a value that passes both the
                ' error and the normal tests escalates.
                Case EvvaLinComparer.STATE_WARNING
                    If DoComparison(dataIn, CInt(warningComparor), warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    ElseIf DoComparison(dataIn, CInt(normalComparor), normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    End If
                Case EvvaLinComparer.STATE_ERROR
                    If DoComparison(dataIn, CInt(errorComparor), errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    ElseIf DoComparison(dataIn, CInt(warningComparor), warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, CInt(normalComparor), normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    End If
                ' Covers STATE_INSTALLING, STATE_DATA_COLLECTION_ONLY and any other number, using
                ' the same order as Normal.
                Case Else
                    If DoComparison(dataIn, CInt(normalComparor), normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    ElseIf DoComparison(dataIn, CInt(warningComparor), warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    End If
            End Select
        Catch ex As Exception
            Logger?.Error("Exception occured in untyped state based check: {0}", ex.Message)
        End Try
        Return currentState

    End Function
#End Region

#Region "cheat by using enums"
    ''' <summary>
    ''' If the value and the three check values do not all share one ValueType, the state is left
    ''' unchanged. Otherwise this follows the same state-dependent order as the string overload,
    ''' through the typed DoComparison, so each check value's culture and its Between and InSet
    ''' handling apply.
    ''' </summary>
    Public Shared Function DoStateBasedCheck(ByVal currentState As Integer, ByVal dataIn As TypedComparisonValue, ByVal normalComparor As Comparers, ByVal normalCheck As TypedComparisonValue, ByVal warningComparor As Comparers, ByVal warningCheck As TypedComparisonValue, ByVal errorComparor As Comparers, ByVal errorCheck As TypedComparisonValue, Optional ByVal noBlankExistsCheck As Boolean = False, Optional ByVal onlyPartialStringEquality As Boolean = False) As Integer
        Try

            If dataIn.Type <> normalCheck.Type OrElse dataIn.Type <> warningCheck.Type OrElse dataIn.Type <> errorCheck.Type Then
                Logger?.Debug("Types did not match in typed state based check. Types: Value: {0} - Normal: {1} - Warning: {2} - Error: {3}", dataIn.Type.ToString, normalCheck.Type.ToString, warningCheck.Type.ToString, errorCheck.Type.ToString)
                Return currentState
            End If
            ' Delegating before the Select means string states use the untyped rules, including
            ' trimming, lowercasing and guessing the type.
            If dataIn.Type = ValueType.Varchar Then
                Return DoStateBasedCheck(currentState, dataIn.Value, normalComparor, normalCheck.Value, warningComparor, warningCheck.Value, errorComparor, errorCheck.Value, noBlankExistsCheck, onlyPartialStringEquality)
            End If

            Select Case currentState
                Case EvvaLinComparer.STATE_NORMAL
                    If DoComparison(dataIn, CInt(normalComparor), normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    ElseIf DoComparison(dataIn, CInt(warningComparor), warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    End If
                Case EvvaLinComparer.STATE_WARNING
                    If DoComparison(dataIn, CInt(warningComparor), warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    ElseIf DoComparison(dataIn, CInt(normalComparor), normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    End If
                Case EvvaLinComparer.STATE_ERROR
                    If DoComparison(dataIn, CInt(errorComparor), errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    ElseIf DoComparison(dataIn, CInt(warningComparor), warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, CInt(normalComparor), normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    End If
                Case Else
                    If DoComparison(dataIn, CInt(normalComparor), normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    ElseIf DoComparison(dataIn, CInt(warningComparor), warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    End If
            End Select

        Catch ex As Exception
            Logger?.Error("Exception occured in typed state based check: {0}", ex.Message)
        End Try
        Return currentState

    End Function
#End Region
#End Region

#Region "Localization Support"

    ''' <summary>
    ''' Reads the first LocalizationAttribute on the enum field named by value.ToString() and asks
    ''' localizationService for its category and key. A member without the attribute gives its name
    ''' wrapped in percent signs. value must be a named member: for CType(99, Comparers), GetField
    ''' returns Nothing and the call throws. Comparers aliases carry their base member's attribute,
    ''' so either name gives the same key.
    ''' </summary>
    Public Shared Function GetLocalizationByAttribute(Of T)(value As T, ByRef localizationService As ILocalizationService) As String
        Dim localizations = TryCast(value.GetType().GetField(value.ToString()).GetCustomAttributes(GetType(LocalizationAttribute), True), LocalizationAttribute())
        If ((localizations Is Nothing) OrElse (localizations.Length = 0)) Then
            Return [String].Format("%{0}%", value.ToString())
        End If
        Return localizationService.GetString(localizations(0).LocalizationCategory, localizations(0).LocalizationKey, True)
    End Function

#End Region

#Region "Enums"

    ''' <summary>
    ''' Selects how the typed DoComparison parses a value. The last three names share a number with
    ''' an earlier member, so Select Case and equality treat them as the same type.
    ''' </summary>
    Public Enum ValueType
        <Description("Numeric")> <LocalizationAttribute("ValueType", "Numeric")> Numeric = 0
        <Description("DateTime")> <LocalizationAttribute("ValueType", "DateTime")> DateTime = 1
        <Description("Version")> <LocalizationAttribute("ValueType", "Version")> Version = 2
        <Description("String")> <LocalizationAttribute("ValueType", "String")> Varchar = 3
        StringValue = Varchar
        <Description("Numeric")> <LocalizationAttribute("ValueType", "Numeric")> NumericValue = Numeric
        <Description("DateTime")> <LocalizationAttribute("ValueType", "DateTime")> DateValue = DateTime
    End Enum

    ''' <summary>
    ''' These numbers are the keys of the dictionaries above and of the two-letter codes, and
    ''' DoComparison switches on them as plain integers, so existing values must not change.
    ''' </summary>
    Public Enum Comparers
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Exists")> Exists = 0
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Equals")> Equals = 1
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotEquals")> NotEquals = 2
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "GreaterThan")> GreaterThan = 3
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "LessThan")> LessThan = 4
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Contains")> Contains = 5
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Anything")> Anything = 6
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "InSet")> InSet = 7
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Between")> Between = 8
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotContains")> NotContains = 9
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "RegexLike")> RegexLike = 10
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotRegexLike")> NotRegexLike = 11
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Missing")> Missing = 12
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "LessThanOrEqual")> LessThanOrEqual = 13
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "GreaterThanOrEqual")> GreaterThanOrEqual = 14
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotInSet")> NotInSet = 15
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "StateBased")> StateBased = 16
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "NeverMatch")> NeverMatch = 17
        ' The names the monitor code uses. None and NoComparer, a monitor without a comparer,
        ' match any answer.
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Anything")> None = Anything
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Anything")> NoComparer = Anything
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "Between")> Is_Between = Between
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "InSet")> One_Is_Between_The_Other = InSet
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotInSet")> One_Is_Not_Between_The_Other = NotInSet
        <LocalizationAttribute(EvvaLinComparer.LOCALIZATION_CATEGORY, "StateBased")> BigString_Is = StateBased
    End Enum

    ''' <summary>
    ''' Returning False for a comparer removes its entry from the copied option dictionary.
    ''' </summary>
    Public Delegate Function ComparersFilter(ByVal comparer As Comparers) As Boolean

#End Region

#Region "TypedComparisonValue"

    ''' <summary>
    ''' Holds raw text, its declared type and the culture used to parse it. As a Structure it is
    ''' never Nothing itself, but Value and Culture can be, and a Nothing Culture makes the parsers
    ''' use the current culture.
    ''' </summary>
    Public Structure TypedComparisonValue

        Public ReadOnly Property Value() As String
        Public ReadOnly Property Type() As ValueType
        Public ReadOnly Property Culture() As CultureInfo

        Public Sub New(ByVal value As String, ByVal type As ValueType, ByVal culture As CultureInfo)
            Me.Value = value
            Me.Type = type
            Me.Culture = culture
        End Sub

    End Structure

#End Region
#Region "Utilities"

    ''' <summary>
    ''' StateBased is excluded because it needs three check values and DoStateBasedCheck; a single
    ''' DoComparison always returns False for it.
    ''' </summary>
    Public Shared Function IsBasicComparer(c As Comparers) As Boolean
        Select Case c
            Case Comparers.StateBased
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' These four comparers ignore the second value in the untyped DoComparison, but that value
    ''' must still be non-Nothing there, or the result is False.
    ''' </summary>
    Public Shared Function IsUnaryComparer(c As Comparers) As Boolean
        Select Case c
            Case Comparers.Anything, Comparers.Exists, Comparers.Missing, Comparers.NeverMatch
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region

End Class
End Namespace
