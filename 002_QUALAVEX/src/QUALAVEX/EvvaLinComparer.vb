Namespace QUALAVEX
''' <summary>
''' Shared helpers that evaluate Comparers against string or typed values and drive the normal,
''' warning and error state machine. The option caches are built on first use, each under its own
''' lock.
''' </summary>
Public Class EvvaLinComparer
    ''' <summary>
    ''' Master list of Comparers that can be used by the comparer system
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum Comparers As Integer
        ''' <summary>
        ''' Whether or not the value exists (length greater than 0)
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "Exists")>
        Exists = 0
        ''' <summary>
        ''' If this value equals comparison target or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates 
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "Equals")>
        Equals = 1
        ''' <summary>
        ''' If this value does not equal comparison target or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotEquals")>
        NotEquals = 2
        ''' <summary>
        ''' If this value is greater than the comparison target or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "GreaterThan")>
        GreaterThan = 3
        ''' <summary>
        ''' If this value is less than the comparison target or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "LessThan")>
        LessThan = 4
        ''' <summary>
        ''' If this value contains the comparison target or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "Contains")>
        Contains = 5
        ''' <summary>
        ''' The comparison always matches regardless of target value or this one
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "Anything")>
        Anything = 6
        ''' <summary>
        ''' Whether the value is in set of comma seperated values or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "InSet")>
        InSet = 7
        ''' <summary>
        ''' If this value is in the range of the test value, which must be in format val1:val2 where
        ''' val1 is the lower range and val2 is the higher range
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "Between")>
        Between = 8
        ''' <summary>
        ''' Whether the value does not contain the comparison target or not
        ''' </summary>
        ''' <remarks>
        ''' This is deprecated and should not be used
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotContains")>
        NotContains = 9
        ''' <summary>
        ''' If the regex matches this value  or not. This defaults to IgnoreCase = True in creation
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "RegexLike")>
        RegexLike = 10
        ''' <summary>
        ''' If the regex does not match this value or not. This defaults to IgnoreCase = True in creation.
        ''' </summary>
        ''' <remarks>
        ''' Implemented in Logic as (Not RegexLike)
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotRegexLike")>
        NotRegexLike = 11
        ''' <summary>
        ''' Sets an Error if the value is missing (ie, equal "", is not a valid IsNumeric, exists, or otherwise does not exist).
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "Missing")>
        Missing = 12
        ''' <summary>
        ''' If this value is less than or equal to the comparison target or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "LessThanOrEqual")>
        LessThanOrEqual = 13
        ''' <summary>
        ''' If this value is greater than or equal to the comparison target or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "GreaterThanOrEqual")>
        GreaterThanOrEqual = 14
        ''' <summary>
        ''' Whether the value is not in set of comma seperated values or not
        ''' </summary>
        ''' <remarks>
        ''' Supported by Strings, Numerics and Dates
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "NotInSet")>
        NotInSet = 15
        ''' <summary>
        ''' Determined by internals of the comparer, and never matches regardless of CurrentState
        ''' </summary>
        ''' <remarks>
        ''' Method Must be set normally when used in Monitors
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "StateBased")>
        StateBased = 16
        ''' <summary>
        ''' Never matches regardless of CurrentState
        ''' </summary>
        ''' <remarks>
        ''' Method Will not be used when used in Monitors
        ''' </remarks>
        <EvvaLinComparer.Localization(EvvaLinComparer.LOCALIZATION_CATEGORY, "NeverMatch")>
        NeverMatch = 17
    End Enum

    ''' <summary>
    ''' A method that takes a single EvvaLinComparer.Comparers parametere and returns a boolian.
    ''' </summary>
    ''' <param name="comparer">A Comparer of all types</param>
    ''' <returns>True if passing this EvvaLinComparer.Comparers will return a boolian value (the filter its self). Else False.</returns>
    ''' <remarks></remarks>
    Public Delegate Function ComparersFilter(ByVal comparer As Comparers) As Boolean


    Private Shared _courierValueOptionDict As Dictionary(Of Integer, String) = Nothing
    Private Shared _valueOptionDictionaryNonLocalizedLock As New Object
    ''' <summary>
    ''' Every Comparers member's LocalizationAttribute uses this category, and the localized option
    ''' list looks its strings up under it.
    ''' </summary>
    Public Const LOCALIZATION_CATEGORY As String = "ComparerData"
    Public Const LOCALIZATION_GUID As String = "47A6FFE5-68B2-431D-95E2-DBDE2A245326"

    ''' <summary>
    ''' This is the cache for GetLocalizedDictionaryOfOptions, filled from the first caller's
    ''' localization service.
    ''' </summary>
    Private Shared _localizedValueOptionDict As Dictionary(Of Integer, String) = Nothing
    Private Shared _valueOptionDictionaryLocalizedLock As New Object

    Private Shared _comparisonHelperDictionary As Dictionary(Of Comparers, String) = Nothing
    Private Shared _comparisonHelperDictoraryNonLocalizedLock As New Object

    'This dictionary is so that the gui input doesn't have to be changed.
    Private Shared _basicComparerDict As New Dictionary(Of Integer, String) From {
        {0, "Comparers.Exists"},
        {12, "Comparers.Missing"},
        {1, "Comparers.Equals"},
        {2, "Comparers.NotEquals"},
        {4, "Comparers.LessThan"},
        {13, "Comparers.LessThanOrEqual"},
        {3, "Comparers.GreaterThan"},
        {14, "Comparers.GreaterThanOrEqual"},
        {5, "Comparers.Contains"},
        {9, "Comparers.NotContains"},
        {7, "Comparers.InSet"},
        {15, "Comparers.NotInSet"},
        {6, "Comparers.Anything"},
        {8, "Comparers.Between"},
        {10, "Comparers.RegexLike"},
        {11, "Comparers.NotRegexLike"},
        {16, "Comparers.StateBased"},
        {17, "Comparers.NeverMatch"}
    }

    ''' <summary>
    ''' The Logger may stay Nothing, and every use checks for that. Logging is optional and never
    ''' changes a result.
    ''' </summary>
    Public Shared Property Logger As EvvaLin.Interfaces.ILogger


    ''' <summary>
    ''' Three or four dot-separated numeric parts are accepted; "1.2" is rejected. The regex also
    ''' lets through strings such as "1.2.3." that Version rejects, which is why the constructor is
    ''' tried and its exception turned into False. A Nothing argument also yields False.
    ''' </summary>
    Public Shared Function IsStringVersion(ByVal testString As String) As Boolean
        Try
            If Not Text.RegularExpressions.Regex.IsMatch(testString, "^\d+\.\d+\.\d+\.*(\d*)$") Then Return False
            Dim o As New Version(testString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only StateBased is non-basic. Any other integer cast to Comparers, defined or not, counts as
    ''' basic.
    ''' </summary>
    Public Shared Function IsBasicComparer(ByVal c As Comparers) As Boolean
        Select Case c
            Case Comparers.StateBased
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' If a comparer can have a value or not.  If not, data entry is not valid, set to blank if so.
    ''' </summary>
    ''' <returns>true if a comparer only compares a single value against state/system data or false it it compares value one and two.</returns>
    ''' <remarks></remarks>
    Public Shared Function IsUnaryComparer(ByVal c As Comparers) As Boolean
        ' The string DoComparison never reads value two for these four. Exists and Missing read
        ' only value one, and Anything and NeverMatch read neither. Value two must still not be
        ' Nothing there.
        Select Case c
            Case Comparers.Exists, Comparers.Missing,
                    Comparers.NeverMatch, Comparers.Anything
                Return True
            Case Else
                Return False
        End Select
    End Function

#Region " Dictionary of options "
    'Returns a Dictionary of options based on the enumerated Comparisons
    ''' <summary>
    ''' Returns a raw Dictionary(of Integer, String) of available Comparers filtered by an optional filter function.
    ''' This already translates Enum -> Name from the underlying IComparer
    ''' </summary>
    ''' <param name="passFilter">An optional EvvaLinComparer.ComparersFilter to bypass some EvvaLinComparer.Comparers from the output</param>
    ''' <returns>A new Dictionary(Of Integer, String) with results of all passing comparisons</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDictionaryOfOptions(Optional passFilter As ComparersFilter = Nothing) As Dictionary(Of Integer, String)
        ' The check is repeated inside the lock so that two threads arriving together fill the
        ' dictionary only once.
        If _courierValueOptionDict Is Nothing Then
            SyncLock _valueOptionDictionaryNonLocalizedLock
                If _courierValueOptionDict Is Nothing Then
                    Dim newDict = New Dictionary(Of Integer, String)
                    newDict.Add(CInt(Comparers.Exists), "Exists")
                    newDict.Add(CInt(Comparers.Missing), "Missing")
                    newDict.Add(CInt(Comparers.Equals), "Equals")
                    newDict.Add(CInt(Comparers.NotEquals), "Not Equals")
                    newDict.Add(CInt(Comparers.LessThan), "Less Than")
                    newDict.Add(CInt(Comparers.LessThanOrEqual), "Less Than Or Equal")
                    newDict.Add(CInt(Comparers.GreaterThan), "Greater Than")
                    newDict.Add(CInt(Comparers.GreaterThanOrEqual), "Greater Than Or Equal")
                    newDict.Add(CInt(Comparers.Contains), "Contains")
                    newDict.Add(CInt(Comparers.NotContains), "Does Not Contain")
                    newDict.Add(CInt(Comparers.InSet), "In Set (1,2,3,...)")
                    newDict.Add(CInt(Comparers.NotInSet), "Not in Set (1,2,3,...)")
                    newDict.Add(CInt(Comparers.Anything), "Anything")
                    newDict.Add(CInt(Comparers.Between), "Between (Value1:Value2)")
                    newDict.Add(CInt(Comparers.RegexLike), "Matches Regex")
                    newDict.Add(CInt(Comparers.NotRegexLike), "Does Not Match Regex")
                    newDict.Add(CInt(Comparers.StateBased), "State Based")
                    newDict.Add(CInt(Comparers.NeverMatch), "Never Match")
                    _courierValueOptionDict = newDict
                End If
            End SyncLock
        End If

        If passFilter Is Nothing Then
            ' This is the shared cache itself, not a copy. A caller that adds or removes entries
            ' changes the options for every later caller.
            Return _courierValueOptionDict
        Else
            ' The cache is copied first so that removing filtered comparers never touches it. The
            ' filter is called once per Comparers member, in enum order.
            Dim filteredDict As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)(_courierValueOptionDict)
            For Each Comparer As Comparers In [Enum].GetValues(GetType(Comparers))
                If Not passFilter(Comparer) Then
                    filteredDict.Remove(CInt(Comparer))
                End If
            Next
            Return filteredDict
        End If
    End Function

    ''' <summary>
    ''' Returns a raw Dictionary(of Integer, String) of available Comparers filtered by an optional filter function.
    ''' This already translates Enum -> Name from the underlying IComparer
    ''' </summary>
    ''' <param name="localizationService">An ILocalizationService from the EvvaLin.Interfaces.Localization namespace. This defines the locale used by the output Dictionary of strings</param>
    ''' <param name="passFilter">An optional EvvaLinComparer.ComparersFilter to bypass some EvvaLinComparer.Comparers from the output</param>
    ''' <returns>A new Dictionary(Of Integer, String) with results of all passing comparisons</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLocalizedDictionaryOfOptions(ByRef localizationService  As EvvaLin.Interfaces.Localization.ILocalizationService, Optional ByVal passFilter As ComparersFilter = Nothing) As Dictionary(Of Integer, String)
        ' The dictionary is built once per process from the first caller's localizationService.
        ' Later calls ignore the service they pass, so the cached text stays in the first locale.
        If _localizedValueOptionDict Is Nothing Then
            SyncLock _valueOptionDictionaryLocalizedLock
                If _localizedValueOptionDict Is Nothing Then
                    Dim newDict = New Dictionary(Of Integer, String)
                    newDict.Add(CInt(Comparers.Exists), GetLocalizationByAttribute(Comparers.Exists, localizationService))
                    newDict.Add(CInt(Comparers.Missing), GetLocalizationByAttribute(Comparers.Missing, localizationService))
                    newDict.Add(CInt(Comparers.Equals), GetLocalizationByAttribute(Comparers.Equals, localizationService))
                    newDict.Add(CInt(Comparers.NotEquals), GetLocalizationByAttribute(Comparers.NotEquals, localizationService))
                    newDict.Add(CInt(Comparers.LessThan), GetLocalizationByAttribute(Comparers.LessThan, localizationService))
                    newDict.Add(CInt(Comparers.LessThanOrEqual), GetLocalizationByAttribute(Comparers.LessThanOrEqual, localizationService))
                    newDict.Add(CInt(Comparers.GreaterThan), GetLocalizationByAttribute(Comparers.GreaterThan, localizationService))
                    newDict.Add(CInt(Comparers.GreaterThanOrEqual), GetLocalizationByAttribute(Comparers.GreaterThanOrEqual, localizationService))
                    newDict.Add(CInt(Comparers.Contains), GetLocalizationByAttribute(Comparers.Contains, localizationService))
                    newDict.Add(CInt(Comparers.NotContains), GetLocalizationByAttribute(Comparers.NotContains, localizationService))
                    newDict.Add(CInt(Comparers.InSet), GetLocalizationByAttribute(Comparers.InSet, localizationService))
                    newDict.Add(CInt(Comparers.NotInSet), GetLocalizationByAttribute(Comparers.NotInSet, localizationService))
                    newDict.Add(CInt(Comparers.Anything), GetLocalizationByAttribute(Comparers.Anything, localizationService))
                    newDict.Add(CInt(Comparers.Between), GetLocalizationByAttribute(Comparers.Between, localizationService))
                    newDict.Add(CInt(Comparers.RegexLike), GetLocalizationByAttribute(Comparers.RegexLike, localizationService))
                    newDict.Add(CInt(Comparers.NotRegexLike), GetLocalizationByAttribute(Comparers.NotRegexLike, localizationService))
                    newDict.Add(CInt(Comparers.StateBased), GetLocalizationByAttribute(Comparers.StateBased, localizationService))
                    newDict.Add(CInt(Comparers.NeverMatch), GetLocalizationByAttribute(Comparers.NeverMatch, localizationService))
                    _localizedValueOptionDict = newDict
                End If
            End SyncLock
        End If
        If passFilter IsNot Nothing Then
            ' The cache is copied first so that removing filtered comparers never touches it.
            Dim filteredDict As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)(_localizedValueOptionDict)
            For Each Comparer As Comparers In [Enum].GetValues(GetType(Comparers))
                If passFilter(Comparer) = False Then
                    filteredDict.Remove(CInt(Comparer))
                End If
            Next
            Return filteredDict
        Else
            ' This is the shared cache itself, not a copy. Changes made by a caller affect every
            ' later caller.
            Return _localizedValueOptionDict
        End If
    End Function

    ''' <summary>
    ''' Returns a user-friendly but internalized (not meant to adaptively change to reflect current locale) human-readable string mapping to a member of EvvaLinComparer.Comparers
    ''' </summary>
    ''' <param name="comp">A EvvaLinComparer.Comparers to convert to string</param>
    ''' <returns>A string matching a EvvaLinComparer.Comparers.</returns>
    ''' <remarks>
    ''' This implements a basic cache using a private member of EvvaLinComparer in order to avoid a big Select Case if possible.
    ''' This is thread-safe.
    ''' </remarks>
    Public Shared Function GetComparisonHelperText(ByVal comp As Comparers) As String
        If _comparisonHelperDictionary Is Nothing Then
            SyncLock _comparisonHelperDictoraryNonLocalizedLock
                If _comparisonHelperDictionary Is Nothing Then
                    Dim newDict = New Dictionary(Of Comparers, String)
                    newDict.Add(Comparers.Exists, "Whether the value exists (length greater than 0)")
                    newDict.Add(Comparers.Missing, "Sets an Error if the value is missing (ie, equal """", is not a valid IsNumeric, exists, or otherwise does not exist). Compares Value Two to a null or blank (""Not Set"" entry")
                    newDict.Add(Comparers.Equals, "If this value equals comparison target or not")
                    newDict.Add(Comparers.Anything, "The comparison always matches regardless of target value or this one")
                    newDict.Add(Comparers.Between, "Matches if the test value is within a numeric range of [Value 1]:[Value 2]")
                    newDict.Add(Comparers.Contains, "Matches if the test value Contains the specified text in Value 1")
                    newDict.Add(Comparers.GreaterThan, "If this value is greater than the comparison target or not")
                    newDict.Add(Comparers.GreaterThanOrEqual, "If this value is greater than or equal to the comparison target or not")
                    newDict.Add(Comparers.InSet, "If this value is an exact match to the comma separated value list or not. Modeled as: Value == COURIERDATA.Value1.ValueList.Contains( Value2 )")
                    newDict.Add(Comparers.NotInSet, "If this value is not an exact match to the comma separated value list or not. Modeled as: Not (Value == COURIERDATA.Value1.ValueList.Contains( Value2 ) )")
                    newDict.Add(Comparers.LessThan, "If this value is less than the comparison target or not")
                    newDict.Add(Comparers.LessThanOrEqual, "If this value is less than or equal to the comparison target or not")
                    newDict.Add(Comparers.NeverMatch, "The comparison never matches regardless of target value or this one and typically is used in Package Management")
                    newDict.Add(Comparers.NotContains, "Deprecated - Does not exist - do not use")
                    newDict.Add(Comparers.NotRegexLike, "Matches if the test value does not match the Regex expression in Value 1")
                    newDict.Add(Comparers.RegexLike, "Matches if the test value matches the Regex expression in Value 1")
                    newDict.Add(Comparers.StateBased, "State Based -- used internally in Monitors only")
                    newDict.Add(Comparers.NotEquals, "If this value does not equal comparison target or not")
                    ' The dictionary is published only after all entries are added. A thread
                    ' reading it on the unlocked check above never sees a partial dictionary.
                    _comparisonHelperDictionary = newDict
                End If
            End SyncLock
        End If

        ' This throws KeyNotFoundException for a value that is not a Comparers member.
        Return _comparisonHelperDictionary.Item(comp)
    End Function
#End Region

#Region " From now Deprecated "
    Private Shared Function GetGuiTypeToEnumDict() As Dictionary(Of Integer, String)
        ' This returns the shared dictionary, not a copy.
        Return _basicComparerDict
    End Function

    ''' <summary>
    ''' An unknown integer throws rather than returning a default.
    ''' </summary>
    Public Shared Function GetTextComparorFromEnum(ByVal comparer As Integer) As String
        Dim comparerLabels As Dictionary(Of Integer, String) = GetGuiTypeToEnumDict()

        If comparerLabels.ContainsKey(comparer) Then
            Return comparerLabels.Item(comparer)
        Else
            Throw New Exception("Type '" & comparer.ToString)
        End If
    End Function

    Public Shared Function ConvertTextComparerToEnum(ByVal textComparer As String) As Comparers
        'Reverse mapping
        Dim comparerLabels As Dictionary(Of Integer, String) = GetGuiTypeToEnumDict()

        textComparer = textComparer.ToLower

        ' This is a linear reverse lookup over the labels, and the matching integer key is
        ' returned as a Comparers value. No match throws. textComparer must not be Nothing, since
        ' ToLower runs first.
        For Each k As Integer In comparerLabels.Keys
            If String.Equals(comparerLabels.Item(k), textComparer, StringComparison.OrdinalIgnoreCase) Then
                Return k
            End If
        Next
        Throw New Exception("Cannot convert comparer " & textComparer & " to enumuration value")
    End Function
#End Region

    ''' <summary>
    ''' Core function to execute a single boolian operation against two strings, based on a desired EvvaLinComparer.Comparers setting
    ''' </summary>
    ''' <param name="valueOneOriginal">The String (or non-String cast to String) left-hand value (sometimes known as System State, desired state, etc.)</param>
    ''' <param name="compareType">The comparee bundle, contained in an Integer. Must directly map to a member of the EvvaLinComparer.Comparers enum</param>
    ''' <returns>A Boolian of th ecomparison result. A Return of True represents a true comparison for the selected item.
    ''' Some comparers, like EvvaLinComparer.Comparers.GreaterThan cast to Double and only will throw exceptions if the values do not cast to Double.
    ''' </returns>
    ''' <remarks>
    ''' EvvaLinComparers.TypedComparisonValue offers a method to do this with strongly typed values, and offers access to the value types as well.
    ''' This function remains available for backend operations that only require string output, and for backwards compatibility.
    ''' </remarks>
    Public Shared Function DoComparison(ByVal valueOneOriginal As String, _
                                        ByVal compareType As Integer, _
                                        ByVal valueTwoOriginal As String, _
                                        Optional ByVal noBlankExistsCheck As Boolean = False, _
                                        Optional ByVal onlyPartialStringEquality As Boolean = False) As Boolean
        ' A Nothing value one yields False for every comparer, including Missing. Only an empty or
        ' blank string counts as missing.
        If valueOneOriginal Is Nothing Then Return False
        ' This check runs before any comparer, so even comparers that never read value two, such
        ' as Exists, Missing and Anything, return False when value two is Nothing. Pass an empty
        ' string when there is no target.
        If valueTwoOriginal Is Nothing Then Return False

        ' Both values are trimmed and lowercased here, so every comparer except the two regex ones
        ' ignores case and surrounding spaces. The regex branches read the untouched originals
        ' instead.
        Dim valueOne As String = valueOneOriginal.Trim.ToLower
        Dim valueTwo As String = valueTwoOriginal.Trim.ToLower

        Try
            Select Case compareType
                Case CInt(Comparers.Exists)
                    If noBlankExistsCheck Then
                        Return (valueOne <> "not set")
                    Else
                        Return (valueOne.Length > 0)
                    End If
                Case CInt(Comparers.Missing)
                    If noBlankExistsCheck Then
                        Return (valueOne = "not set")
                    Else
                        Return (valueOne.Length = 0)
                    End If
                Case CInt(Comparers.Equals) 'Equals
                    ' Numeric is tried before version and date. So "1.10" and "1.9" compare as the
                    ' doubles 1.1 and 1.9, where 1.10 is the smaller. "1.10.0" and "1.9.0" fail
                    ' IsNumeric and compare as versions, where 1.10.0 is the greater. IsNumeric
                    ' and CDbl follow the current culture.
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) = CDbl(valueTwo))
                    Else
                        If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                            Dim aVer = New Version(valueOne)
                            Dim bVer = New Version(valueTwo)
                            Return (aVer = bVer)
                        End If
                        If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                            Return (CDate(valueOne) = CDate(valueTwo))
                        End If

                    End If
                    ' This is reached only when the two values are not both numeric, both versions
                    ' or both dates. With the flag set, "windows server 2019" equals "windows
                    ' server" because only the prefix must match. NotEquals below inverts the same
                    ' prefix test.
                    If onlyPartialStringEquality Then
                        Return (valueOne.Trim.StartsWith(valueTwo.Trim))
                    End If
                    Return (valueOne = valueTwo)
                Case CInt(Comparers.NotEquals) 'Not Equals
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) <> CDbl(valueTwo))
                    Else
                        If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                            Dim aVer = New Version(valueOne)
                            Dim bVer = New Version(valueTwo)
                            Return (aVer <> bVer)
                        End If
                        If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                            Return (CDate(valueOne) <> CDate(valueTwo))
                        End If

                    End If
                    If onlyPartialStringEquality Then
                        Return Not (valueOne.Trim.StartsWith(valueTwo.Trim))
                    End If
                    Return (valueOne <> valueTwo)
                Case CInt(Comparers.LessThan) 'Less than
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) < CDbl(valueTwo))
                    Else
                        If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                            Dim aVer = New Version(valueOne)
                            Dim bVer = New Version(valueTwo)
                            Return (aVer < bVer)
                        End If
                        If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                            Return (CDate(valueOne) < CDate(valueTwo))
                        End If
                    End If
                    ' Values that are not both numeric, versions or dates fall back to comparing
                    ' the lowercased, trimmed text. "10 mb" against "9 mb" is a text comparison,
                    ' and "10 mb" is the smaller.
                    Return (valueOne < valueTwo)
                Case CInt(Comparers.LessThanOrEqual) 'Less than or equals
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) <= CDbl(valueTwo))
                    Else
                        If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                            Dim aVer = New Version(valueOne)
                            Dim bVer = New Version(valueTwo)
                            Return (aVer <= bVer)
                        End If
                        If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                            Return (CDate(valueOne) <= CDate(valueTwo))
                        End If
                    End If
                    Return (valueOne <= valueTwo)
                Case CInt(Comparers.GreaterThan) 'greater than
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) > CDbl(valueTwo))
                    Else
                        If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                            Dim aVer = New Version(valueOne)
                            Dim bVer = New Version(valueTwo)
                            Return (aVer > bVer)
                        End If
                        If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                            Return (CDate(valueOne) > CDate(valueTwo))
                        End If
                    End If
                    Return (valueOne > valueTwo)
                Case CInt(Comparers.GreaterThanOrEqual) 'greater than or equals
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) >= CDbl(valueTwo))
                    Else
                        If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                            Dim aVer = New Version(valueOne)
                            Dim bVer = New Version(valueTwo)
                            Return (aVer >= bVer)
                        End If
                        If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                            Return (CDate(valueOne) >= CDate(valueTwo))
                        End If
                    End If
                    Return (valueOne >= valueTwo)
                Case CInt(Comparers.Contains)
                    ' The search is ordinal, but both values are already lowercased, so the match
                    ' is still case-insensitive. An empty target is found at index 0, so Contains
                    ' with a blank value two is always True.
                    If valueOne.IndexOf(valueTwo, StringComparison.Ordinal) > -1 Then Return True
                ' This is the exact inverse of Contains on the already normalized values, so a
                ' blank target makes it always False.
                Case CInt(Comparers.NotContains)
                    'Deprecated According to spec -- 20100622
                    Return Not (DoComparison(valueOne, CInt(Comparers.Contains), valueTwo, False, False))
                Case CInt(Comparers.InSet)
                    ' Value two is split on every comma and each entry is trimmed. Empty entries
                    ' from ",," are skipped. Example: value one " B " matches "a, b ,c". A miss
                    ' falls through to the final Return False.
                    Dim valueSet() As String = valueTwo.Split(","c)
                    For Each i As String In valueSet
                        If (i.Length > 0 AndAlso i.Trim = valueOne) Then
                            Return True
                        End If
                    Next
                Case CInt(Comparers.NotInSet)
                    ' This is the exact inverse of InSet, so an empty list gives True for every
                    ' value.
                    Return Not (DoComparison(valueOne, CInt(Comparers.InSet), valueTwo, False, False))
                Case CInt(Comparers.Anything)
                    Return True
                Case CInt(Comparers.Between)
                    ' Between here is numeric only and inclusive at both ends: "15", "10" and "20"
                    ' all lie in "10:20". The lower bound must come first, so "20:10" matches
                    ' nothing. Parts after a second colon are ignored. A non-numeric value or
                    ' bound falls through to False.
                    If valueTwo.IndexOf(":") > -1 AndAlso IsNumeric(valueOne) Then
                        Dim bounds() As String = Split(valueTwo, ":")
                        If bounds.Length > 1 AndAlso IsNumeric(bounds(0)) AndAlso IsNumeric(bounds(1)) Then
                            If CDbl(valueOne) >= CDbl(bounds(0)) AndAlso CDbl(valueOne) <= CDbl(bounds(1)) Then
                                Return True
                            End If
                        End If
                    End If
                Case CInt(Comparers.RegexLike)
                    ' The untrimmed, original-case values are matched with IgnoreCase. The pattern
                    ' is not anchored, so "run" matches "Service Running". An invalid pattern
                    ' throws, is caught below, and yields False for both RegexLike and
                    ' NotRegexLike.
                    If System.Text.RegularExpressions.Regex.IsMatch(valueOneOriginal, valueTwoOriginal, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return True
                Case CInt(Comparers.NotRegexLike)
                    If Not (System.Text.RegularExpressions.Regex.IsMatch(valueOneOriginal, valueTwoOriginal, System.Text.RegularExpressions.RegexOptions.IgnoreCase)) Then Return True
                ' StateBased and NeverMatch always return False here, whatever the values.
                Case CInt(Comparers.StateBased)
                    Return False
                Case CInt(Comparers.NeverMatch)
                    Return False
            End Select
        Catch ex As Exception
            ' Any exception, such as one from an invalid pattern, is logged when a Logger is set
            ' and is turned into False. Callers never see it.
            If Logger IsNot Nothing Then Logger.Error("Error running Compare: {0}", ex.Message)

            Return False
        End Try

        ' This is reached by a Contains, InSet, Between or regex miss, and by any compareType that
        ' is not a Comparers member.
        Return False
    End Function

    ''' <summary>
    ''' Core function to execute a single boolian operation against two strongly-typed strings, based on a desired EvvaLinComparer.Comparers setting
    ''' </summary>
    ''' <param name="valueOne">The EvvaLinComparer.TypedComparisonValue holding the left-hand value (aka the Current State or System value)</param>
    ''' <param name="compareType">The comparee bundle, contained in an Integer. Must directly map to a member of the EvvaLinComparer.Comparers enum</param>
    ''' <param name="valueTwo">The EvvaLinComparer.TypedComparisonValue holding the right-hand value (aka the Desired State value)</param>
    ''' <returns>A Boolian of th ecomparison result. A Return of True represents a true comparison for the selected item.
    ''' Comparisons against &lt;String&gt; always succeed if the value can be converted to a String, since all values implement Value.ToString()
    ''' In the event casting/serialzation should fail (typically because of an <seealso cref="System.InvalidOperatorException">InvalidOperatorException</seealso>), this function
    ''' will return False
    ''' </returns>
    ''' <exceptions cref="KeyNotFoundException">No entry in the code for a valid EvvaLinComaparer.Comparers member &lt;--> Integer cast for the member matters</exceptions>
    ''' <remarks>
    ''' This function remains available for backend operations  other functions to handle that barrier more gracefully.
    ''' This function will remain backwards-compatible in adding both types of this
    ''' 
    ''' </remarks>
    Public Shared Function DoComparison(ByVal valueOne As EvvaLinComparer.TypedComparisonValue, _
                                        ByVal compareType As Integer, _
                                        ByVal valueTwo As EvvaLinComparer.TypedComparisonValue, _
                                        Optional ByVal noBlankExistsCheck As Boolean = False, _
                                        Optional ByVal onlyPartialStringEquality As Boolean = False) As Boolean
        Const DEFAULT_COMPARER_RETURN_VALUE = False

        ' Values of different types never compare, not even as NotEquals or NotInSet. The mismatch
        ' returns False before the comparer is looked at.
        If valueOne.Type <> valueTwo.Type Then
            Logger?.Debug("Value type mismatch. Comparer v1 (type: {0}) to v2 (type {1}) cannot be compared natively. Try mapping to a native command, casting to String or Numeric, or using an evaluated DoComparison(string valueOne, int compareType, string valueTwo)",
                                     valueOne.Type.ToString, _
                                     valueTwo.Type.ToString)

            Return DEFAULT_COMPARER_RETURN_VALUE
        End If
        'Neither Version Number Nor String may be IsNumeric()!

        Try
            ' The generic overload has no Between case, so Between is resolved here. It is
            ' GreaterThanOrEqual on the lower bound and LessThanOrEqual on the upper, both
            ' inclusive. Each bound takes valueTwo's type and culture. For Numeric, "15" is
            ' between "10:20". Only the first two colon-separated parts are used.
            If valueOne.Type <> ValueType.Varchar AndAlso compareType = CInt(Comparers.Between) Then
                If valueTwo.Value.IndexOf(":") > -1 Then
                    Dim bounds() As String = Split(valueTwo.Value, ":")
                    Dim lowerBound As New TypedComparisonValue(bounds(0), valueTwo.Type, valueTwo.Culture)
                    Dim upperBound As New TypedComparisonValue(bounds(1), valueTwo.Type, valueTwo.Culture)
                    Return DoComparison(valueOne, CInt(Comparers.GreaterThanOrEqual), lowerBound, noBlankExistsCheck, onlyPartialStringEquality) AndAlso
                           DoComparison(valueOne, CInt(Comparers.LessThanOrEqual), upperBound, noBlankExistsCheck, onlyPartialStringEquality)
                End If
                Logger?.Debug("Between comparison requires a value in the format Value1:Value2 but received: {0}", valueTwo.Value)
                Return DEFAULT_COMPARER_RETURN_VALUE
            End If

            ' This inverts InSet. A value one that fails to parse equals no member, so it counts
            ' as not in the set and returns True.
            If valueOne.Type <> ValueType.Varchar AndAlso compareType = CInt(Comparers.NotInSet) Then
                Return Not DoComparison(valueOne, CInt(Comparers.InSet), valueTwo, noBlankExistsCheck, onlyPartialStringEquality)
            End If

            ' Each member is parsed with valueTwo's type and culture and tested with Equals.
            ' Members are split on every comma, including a comma the culture uses inside numbers,
            ' and they are not trimmed. Numeric parsing allows the spaces, but a Version member
            ' like " 2.0.0" fails IsStringVersion and never matches. On a miss, control falls
            ' through to the type Select below. That path ends in the generic overload's
            ' unhandled-comparer branch, which logs at debug level and returns False.
            If valueOne.Type <> ValueType.Varchar AndAlso compareType = CInt(Comparers.InSet) Then
                Dim setValues() As String = Split(valueTwo.Value, ",")
                For Each setValue As String In setValues
                    Dim setMember As New TypedComparisonValue(setValue, valueTwo.Type, valueTwo.Culture)
                    If DoComparison(valueOne, CInt(Comparers.Equals), setMember, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return True
                    End If
                Next
            End If

            'compare raw string values, not sanitized
            Select Case valueOne.Type
                ' For non-Varchar types only Equals, NotEquals and the four ordering comparers can
                ' return True, plus the Between and set comparers handled above. Exists, Missing,
                ' Anything, Contains and the regex comparers reach the generic overload's Case
                ' Else and return False.
                Case ValueType.Numeric
                    Dim doubleOne As Double
                    Dim doubleTwo As Double
                    ' NumberStyles.Any accepts currency symbols, group separators, exponents and
                    ' parentheses. Under en-US, "$1,200.50" parses to 1200.5 and "(5)" parses to
                    ' -5. A Nothing culture means the current culture. If either side fails to
                    ' parse, the result is False with no log entry.
                    If Not (Double.TryParse(valueOne.Value,
                                            Globalization.NumberStyles.Any,
                                            valueOne.Culture,
                                            doubleOne) AndAlso
                            Double.TryParse(valueTwo.Value,
                                            Globalization.NumberStyles.Any,
                                            valueTwo.Culture,
                                            doubleTwo)) Then Return False

                    Return DoComparison(Of Double)(doubleOne, compareType, doubleTwo, noBlankExistsCheck, onlyPartialStringEquality)
                Case ValueType.DateTime
                    Dim dateTimeOne As DateTime
                    Dim dateTimeTwo As DateTime
                    ' Each side is parsed with its own culture. DateTime comparison looks only at
                    ' ticks, so the Kind set while parsing does not affect the result.
                    If Not (DateTime.TryParse(valueOne.Value, _
                                              valueOne.Culture, _
                                              Globalization.DateTimeStyles.None, _
                                              dateTimeOne) AndAlso _
                            DateTime.TryParse(valueTwo.Value, _
                                              valueTwo.Culture, _
                                              Globalization.DateTimeStyles.None, _
                                              dateTimeTwo)) Then Return False

                    Return DoComparison(Of DateTime)(dateTimeOne, compareType, dateTimeTwo, noBlankExistsCheck, onlyPartialStringEquality)
                Case ValueType.Version
                    ' Version values need three or four numeric parts. "1.2" is not a version here
                    ' and yields False, as does any component too large for an Integer.
                    If IsStringVersion(valueOne.Value) AndAlso _
                       IsStringVersion(valueTwo.Value) Then
                        Dim SystemVersion As Version
                        Dim DesiredVersion As Version
                        Try
                            SystemVersion = New Version(valueOne.Value)
                            DesiredVersion = New Version(valueTwo.Value)

                        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                                   TypeOf ex Is ArgumentNullException OrElse
                                                   TypeOf ex Is ArgumentOutOfRangeException OrElse
                                                   TypeOf ex Is System.FormatException OrElse
                                                   TypeOf ex Is System.OverflowException
                            Return False
                        End Try

                        Return DoComparison(Of Version)(SystemVersion, compareType, DesiredVersion, noBlankExistsCheck, onlyPartialStringEquality)
                    Else
                        Return DEFAULT_COMPARER_RETURN_VALUE
                    End If
                ' Varchar delegates to the string overload. Culture is ignored there, and its
                ' trimming, lowercasing and numeric/version/date detection apply.
                Case ValueType.Varchar
                    Return DoComparison(valueOne.Value, compareType, valueTwo.Value, noBlankExistsCheck, onlyPartialStringEquality)
                ' Only an undefined ValueType value gets here.
                Case Else
                    Return DEFAULT_COMPARER_RETURN_VALUE
            End Select
        Catch ex As Exception
            Logger?.Error("Error running TypedComparisonVakue compare: {0}", ex.Message)

            Return DEFAULT_COMPARER_RETURN_VALUE
        End Try
    End Function

    ''' <summary>
    ''' Core function to execute a single boolian operation against two strongly-typed values, based on a desired EvvaLinComparer.Comparers setting
    ''' </summary>
    ''' <typeparam name="T">
    ''' Any object type that implements the System.IComparable(Of T) interface.
    ''' As well, it is recommended (though not required) that this type implement IEnumerable, ISerializable,
    ''' to properly support all Comparers beyond Equals, Not Equals, IsSmallerThanOrEqualTo, etc.
    ''' This API is intended to be used with System.Double, System.DateTime, System.Version and nearly any other system-level objects
    ''' that would reasonably be expected to be converted to String or naturally compared as per EvvaLinComparer.Comparers
    ''' </typeparam>
    ''' <param name="valueOneOriginal">The [MemberOfComparer] left-hand value (sometimes known as System State, desired state, etc.)</param>
    ''' <param name="compareType">The comparee bundle, contained in an Integer. Must directly map to a member of the EvvaLinComparer.Comparers enum</param>
    ''' <param name="valueTwoOriginal">The [MemberOfComparer] right-hand value (sometimes known as desired state, etc.)</param>
    ''' <returns>A Boolian of th ecomparison result. A Return of True represents a true comparison for the selected item.
    ''' In the event casting/serialzation should fail (typically because of an <seealso cref="System.InvalidOperatorException">InvalidOperatorException</seealso>), this function
    ''' will return False
    ''' </returns>
    ''' <exceptions cref="KeyNotFoundException">No entry in the code for a valid EvvaLinComaparer.Comparers member &lt;--> Integer cast for the member matters</exceptions>
    ''' <remarks>
    ''' This function remains available for backend operations other functions to handle that barrier more gracefully.
    ''' This function will remain backwards-compatible in adding both types of this
    ''' 
    ''' </remarks>
    Public Shared Function DoComparison(Of T As IComparable(Of T))(
                                        ByVal valueOneOriginal As T,
                                        ByVal compareType As Integer,
                                        ByVal valueTwoOriginal As T,
                                        Optional ByVal noBlankExistsCheck As Boolean = False,
                                        Optional ByVal onlyPartialStringEquality As Boolean = False) As Boolean
        ' Only Equals, NotEquals and the four ordering comparers exist for typed values.
        ' Everything else is logged at debug level and returns False. With CompareTo, a Double NaN
        ' equals NaN and sorts below every number, unlike the = operator. A Nothing value one of a
        ' reference type throws inside CompareTo, and the exception is turned into False.
        Try
            Select Case compareType
                Case CInt(Comparers.Equals)
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) = 0
                Case CInt(Comparers.NotEquals)
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) <> 0
                Case CInt(Comparers.LessThanOrEqual)
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) <= 0
                Case CInt(Comparers.GreaterThanOrEqual)
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) >= 0
                Case CInt(Comparers.GreaterThan)
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) > 0
                Case CInt(Comparers.LessThan)
                    Return valueOneOriginal.CompareTo(valueTwoOriginal) < 0
                Case Else
                    Logger?.Debug("Operator {0} could not be resolved in Typed Comparers against This Type. Only Operators that overload Comparers should be used in this function",
                                  compareType.ToString)
                    Return False
            End Select
        Catch ex As Exception
            Logger?.Error("Error running EvvaLinCompare: {0}", ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles progress in running INT-based state-based conditional statements: [IF COMP1 THEN 0 ELSEIF COMP 2 then 2 ElseIf Comp3 then 1 ELSE 2] based on the Comparisons passed in
    ''' </summary>
    ''' <param name="currentState">The current state of of what state machine is running it. Accepts the values: 0, 1 or 2</param>
    ''' <param name="dataIn">The title for what we are going to check and evaluate</param>
    ''' <param name="normalComparor">The EvvaLinComparer.Comparers for normal state</param>
    ''' <param name="normalCheckValue">The string value for normal state checked against the DataIn</param>
    ''' <param name="warningComparor">The EvvaLinComparer.Comparers for warning state</param>
    ''' <param name="warningCheckValue">The string value for warning state checked against the DataIn</param>
    ''' <param name="errorComparor">The EvvaLinComparer.Comparers for error state</param>
    ''' <param name="errorCheckValue">The value for value for error state checked against the DataIn</param>
    ''' <param name="noBlankExistsCheck">Whether or not a check can return success against a blank varchar (string) value, as determiened by <seealso cref="EvvaLinComparer.DoComparison(valueOneOriginal As String, ByVal compareType As Integer, ByVal valueTwoOriginal As String, ByVal noBlankExistsCheck As Boolean, ByVal onlyPartialStringEquality As Boolean)">EvvaLinComparer.DoComparison()</seealso></param>
    ''' <param name="onlyPartialStringEquality">Whether or not the comparison can return success after comaring a substring value, as determiened by <seealso cref="EvvaLinComparer.DoComparison(valueOneOriginal As String, ByVal compareType As Integer, ByVal valueTwoOriginal As String, ByVal noBlankExistsCheck As Boolean, ByVal onlyPartialStringEquality As Boolean)">EvvaLinComparer.DoComparison()</seealso></param>
    ''' <returns>a single int value indicating where the state machine should move if the result is successful. 0 = Normal, 1 = Error, 2 = Warning.  Anything else and it will stay where it is at.</returns>
    ''' <remarks>
    ''' It's important to understand how this funciton uses various values:
    ''' [Optional values that conditoally appear in comparers when Coparer = StateBased]: 
    ''' Warning/Error/Normal CheckValue: A system state integer cast as a via ToString() from a EvvaLinComparer.Comparers enumeration member. 
    '''     Never equals EvvaLinComparer.Comparers.StateBased
    '''     Conditionally Never equals EvvaLinComparer.Comparers.NeverMatch, depending on how the monitors are used
    ''' [Values that are shared]
    ''' dataIn and CurrentState must always be casted to a valid integer (enumeration member cast of EvvaLinComparer.Comparers). When used to call this function, they typically come from a monitors Normal Check, Warning Check and Error Check, respectively
    ''' </remarks>
    Public Shared Function DoStateBasedCheck(ByVal currentState As Integer, _
                                             ByVal dataIn As String, _
                                             ByVal normalComparor As Comparers, ByVal normalCheckValue As String, _
                                             ByVal warningComparor As Comparers, ByVal warningCheckValue As String, _
                                             ByVal errorComparor As Comparers, ByVal errorCheckValue As String, _
                                             Optional ByVal noBlankExistsCheck As Boolean = False, _
                                             Optional ByVal onlyPartialStringEquality As Boolean = False) _
                                        As Integer
        'currentState    = 0 Normal then we stay normal when the data's ok, otherwise kick to warning.
        '                = 1 Error then we stay error 'til the data's ok, but if warning, kick to warning.
        '                = 2 Warning then we stay warning until the data's ok, but if error, kick up to error.

        Try
            ' The state passed in is tested first, which keeps the current state when two
            ' conditions overlap. Example: normal is LessThan 90 and warning is GreaterThan 80. A
            ' value of 85 stays 0 from normal and stays 2 from warning. From normal, warning is
            ' tried before error. From warning or error, the other alert state is tried before
            ' normal. Return codes are 0 normal, 1 error, 2 warning.
            Select Case currentState
                Case 0 'normal
                    If DoComparison(dataIn, CInt(normalComparor), normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return 0
                    Else
                        If DoComparison(dataIn, CInt(warningComparor), warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 2 'warning
                        ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 1 'Error
                        End If
                    End If
                ' In warning, a value that matches both error and normal goes to error, because
                ' error is tested first.
                Case 2 'warning
                    If DoComparison(dataIn, CInt(warningComparor), warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return 2 'stay warning
                    ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return 1 'kick to error
                    ElseIf DoComparison(dataIn, CInt(normalComparor), normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        'clear warning
                        Return 0
                    End If
                ' In error, warning is tested before normal. A value that matches both warning and
                ' normal therefore moves to warning, not straight to normal.
                Case 1 'in error
                    If DoComparison(dataIn, CInt(errorComparor), errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return 1 'stay in error
                    ElseIf DoComparison(dataIn, CInt(warningComparor), warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return 2 'kickup to warning
                    ElseIf DoComparison(dataIn, CInt(normalComparor), normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return 0 'Clear the error
                    End If
                ' An unknown state is evaluated like normal. When nothing matches, the unknown
                ' value itself is returned, not 0.
                Case Else 'unknown state, evaluate as normal
                    If DoComparison(dataIn, CInt(normalComparor), normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return 0
                    Else
                        If DoComparison(dataIn, CInt(warningComparor), warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 2 'warning
                        ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 1 'Error
                        End If
                    End If
            End Select

        Catch ex As Exception

            ' The string comparisons already swallow their own exceptions. If any exception does
            ' reach here, the state is left unchanged.
            Logger?.Error("Error running EvvaLinCompare: {0}", ex.Message)
        End Try

        'No Change.
        Return currentState
    End Function

    ''' <summary>
    ''' Handles progress in running strongly-typed values in state-based conditional statements: [IF COMP1 THEN 0 ELSEIF COMP 2 then 2 ElseIf Comp3 then 1 ELSE 2] based on the Comparisons passed in
    ''' </summary>
    ''' <param name="currentState">The current state of of what state machine is running it. Accepts the values: 0, 1 or 2</param>
    ''' <param name="dataIn">The title for what we are going to check and evaluate</param>
    ''' <param name="normalComparor">The EvvaLinComparer.Comparers for normal state</param>
    ''' <param name="normalCheck">The value to check against the State for the Normal Check</param>
    ''' <param name="warningComparor">The EvvaLinComparer.Comparers for warning state</param>
    ''' <param name="warningCheck">The value to check against the State for the Warning Check</param>
    ''' <param name="errorComparor">The EvvaLinComparer.Comparers for error state</param>
    ''' <param name="errorCheck">The value to check against the State for the Error Check</param>
    ''' <param name="noBlankExistsCheck">Whether or not a check can return success against a blank varchar (string) value, as determiened by <seealso cref="EvvaLinComparer.DoComparison(valueOneOriginal As String, ByVal compareType As Integer, ByVal valueTwoOriginal As String, ByVal noBlankExistsCheck As Boolean, ByVal onlyPartialStringEquality As Boolean)">EvvaLinComparer.DoComparison()</seealso></param>
    ''' <param name="onlyPartialStringEquality">Whether or not the comparison can return success after comaring a substring value, as determiened by <seealso cref="EvvaLinComparer.DoComparison(valueOneOriginal As String, ByVal compareType As Integer, ByVal valueTwoOriginal As String, ByVal noBlankExistsCheck As Boolean, ByVal onlyPartialStringEquality As Boolean)">EvvaLinComparer.DoComparison()</seealso></param>
    ''' <returns>The appropriate integer returned for the comparison.
    ''' In the event ComparerType or CurrentState are whithin specification, with expected strings and points of context (ie. not a system throw/except on a split/cast value),
    ''' this method should behave the same way on raw string as a casted value or as a strongly-typed value.
    ''' That being said, it is possible a missed cast or improper type cast will cause no match because a change in type triggers an invalid operator,
    ''' (ie, comparing against "$300" will trigger a cast of any numerics to a String, but lead to false for a DoubleValue</returns>
    ''' <exceptions>No entry in the code for a valid EvvaLinComaparer.Comparers member &lt;--> Integer cast for the member matters</exceptions>
    ''' <remarks>
    ''' This method may be used in place of <seealso cref="DoStateBasedCheck(currentState As Integer, dataIn As String, normalComparor As Comparers, normalCheckValue As String, warningComparor As Comparers, warningCheckValue As String, errorComparor As Comparers, errorCheckValue As String, noBlankExistsCheck As Boolean, onlyPartialStringEquality As Boolean)">DoStateBasedCheck(Int, String, Comparers, String, Comparers, String, Comparers, String)</seealso> if monitoring content
    ''' holds numerous types
    ''' </remarks>
    Public Shared Function DoStateBasedCheck(ByVal currentState As Integer, _
                                             ByVal dataIn As EvvaLinComparer.TypedComparisonValue, _
                                             ByVal normalComparor As Comparers, ByVal normalCheck As EvvaLinComparer.TypedComparisonValue, _
                                             ByVal warningComparor As Comparers, ByVal warningCheck As EvvaLinComparer.TypedComparisonValue, _
                                             ByVal errorComparor As Comparers, ByVal errorCheck As EvvaLinComparer.TypedComparisonValue, _
                                             Optional ByVal noBlankExistsCheck As Boolean = False, _
                                             Optional ByVal onlyPartialStringEquality As Boolean = False) _
                                        As Integer
        'currentState    = 0 Normal then we stay normal when the data's ok, otherwise kick to warning.
        '                = 1 Error then we stay error 'til the data's ok, but if warning, kick to warning.
        '                = 2 Warning then we stay warning until the data's ok, but if error, kick up to error.

        Try

            ' All four values must share one type. Otherwise the state is returned unchanged and
            ' only a debug message is logged, so a type mismatch never moves a monitor.
            If dataIn.Type <> normalCheck.Type OrElse _
               dataIn.Type <> warningCheck.Type OrElse _
                dataIn.Type <> errorCheck.Type Then
                Logger?.Debug("Value type mismatch. Unable to process adaptive state check with dataIn: ({0}), normalCheck ({1}), warningCheck ({2}) and errorCheck ({3}) -- try casting each respective value to a String, use DoComparison(String, ...) overload or massage back to a singular type before setting conditions",
                              dataIn.Type.ToString(), _
                              normalCheck.Type.ToString(), _
                              warningCheck.Type.ToString(), _
                              errorCheck.Type.ToString())

                Return currentState
            End If

            ' Strings go through the string state machine, so they get its trimming, lowercasing
            ' and numeric/version/date detection.
            If dataIn.Type = EvvaLinComparer.ValueType.Varchar Then
                Return DoStateBasedCheck(currentState, _
                                         dataIn.Value, _
                                         normalComparor, normalCheck.Value, _
                                         warningComparor, warningCheck.Value, _
                                         errorComparor, errorCheck.Value, _
                                         noBlankExistsCheck, _
                                         onlyPartialStringEquality)
            Else
                'Non-strings must be handled in a more type safe mechanism with code that does not reduce everything to strings
                Select Case currentState
                    ' The precedence matches the string overload, but each step uses the typed
                    ' DoComparison. So Exists, Missing or Anything never match for non-string
                    ' types.
                    Case 0 'normal
                        If DoComparison(dataIn, CInt(normalComparor), normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 0
                        Else
                            If DoComparison(dataIn, CInt(warningComparor), warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                                Return 2 'warning
                            ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                                Return 1 'Error
                            End If
                        End If
                    Case 2 'warning
                        If DoComparison(dataIn, CInt(warningComparor), warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 2 'stay warning
                        ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 1 'kick to error
                        ElseIf DoComparison(dataIn, CInt(normalComparor), normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            'clear warning
                            Return 0
                        End If
                    Case 1 'in error
                        If DoComparison(dataIn, CInt(errorComparor), errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 1 'stay in error
                        ElseIf DoComparison(dataIn, CInt(warningComparor), warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 2 'kickup to warning
                        ElseIf DoComparison(dataIn, CInt(normalComparor), normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 0 'Clear the error
                        End If
                    Case Else 'unknown state, evaluate as normal
                        If DoComparison(dataIn, CInt(normalComparor), normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return 0
                        Else
                            If DoComparison(dataIn, CInt(warningComparor), warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                                Return 2 'warning
                            ElseIf DoComparison(dataIn, CInt(errorComparor), errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                                Return 1 'Error
                            End If
                        End If
                End Select
            End If


        Catch ex As Exception

            Logger?.Error("Error running DoStateBasedCheck(EvvaLinComparer.TypedComparisonValue, Int, EvvaLinComparer.TypedComparisonValue, EvvaLinComparer.TypedComparisonValue...): {0}", ex.Message)
        End Try

        'No Change.
        Return currentState
    End Function

    ''' <summary>
    ''' Returns the string value of an enumeration or other type that contains a DescriptionAttribute at runtime.
    ''' </summary>
    ''' <typeparam name="T">Any type with a CLI attribute marking type, sub or field with either an inject of Description, DescriptionAttribute, EvvaLinComparer.LocalizationAttribute</typeparam>
    ''' <param name="value">A type T value with an assign overloaded (DescriptionAttribute) value usually injected by an attribute on the Type, Sub or Field identity</param>
    ''' <param name="localizationService">EvvaLin.Interfaces.Localization.ILocalizationService to use to translate tag for this type</param>
    ''' <returns>The localized string in the format of: en-us: [KEY]</returns>
    ''' <remarks>
    ''' Returns string.empty if no description text found. Otherwise, returns the content of the element's
    ''' </remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
    Public Shared Function GetLocalizationByAttribute(Of T)(ByVal value As T, _
                                                           ByRef localizationService As EvvaLin.Interfaces.Localization.ILocalizationService) As String
        ' The value must be a declared member of its type. For an undefined enum value GetField
        ' returns Nothing and this line throws. Only LocalizationAttribute is read; a Description
        ' attribute on its own is ignored.
        Dim attributes = TryCast(value.GetType().GetField(value.ToString).GetCustomAttributes(GetType(EvvaLinComparer.LocalizationAttribute), True), EvvaLinComparer.LocalizationAttribute())

        ' A member without the attribute yields "Localization missing for: " followed by its name,
        ' never an empty string. Missing keys therefore show up in the option lists.
        If attributes Is Nothing OrElse attributes.Length = 0 Then
            ' As a last straw, return the value name
            Return String.Format("Localization missing for: {0}", value.ToString)
        Else
            ' AllowMultiple is False on the attribute, so the first entry is the only one.
            Return localizationService.GetString(attributes(0).LocalizationCategory, attributes(0).LocalizationKey, True)
        End If
    End Function

    ''' <summary>
    ''' Reperesents the datatypes for the generic TypedComparisonValue that can be used as the type for a EvvaLinComparer.TypedComparisonValue without custom implementation (due to other
    ''' dependencies built into the system at large in handling the value)
    ''' </summary>
    ''' <remarks>
    ''' This is decoupled from direct cast/ToString types. They are equivalent, but different data may exist in the cast to a string than another cast.
    ''' </remarks>
    Public Enum ValueType
        ''' <summary>
        ''' All values that cast to Double. Please see numeric requirements of <seealso cref="System.Char.IsNumeric(Char)">Char.IsNumeric</seealso>
        ''' and <seealso cref="System.String.IsNumeric(String)">String.IsNumeric</seealso>
        ''' </summary>
        <ComponentModel.Description("Numeric")>
        <EvvaLinComparer.Localization("ValueType", "Numeric")>
        Numeric = 0
        ''' <summary>
        ''' All values that cast to <seealso cref="DateTime">DateTime</seealso> --- see <seealso cref="System.string.IsDate(String)">String.IsDate</seealso>
        ''' </summary>
        <ComponentModel.Description("DateTime")>
        <EvvaLinComparer.Localization("ValueType", "DateTime")>
        DateTime = 1
        ''' <summary>
        ''' All values that cast to <seealso cref="System.Version">Version</seealso> via a SafeCast. This might mean it requires the user to check a boolian value
        ''' </summary>
        <ComponentModel.Description("Version")>
        <EvvaLinComparer.Localization("ValueType", "Version")>
        Version = 2
        ''' <summary>
        ''' All values that cast to String (in VBx86, effectively the same as System.Data.SqlDbType.varchar, until or unless String implements StringFormatInfo as a non-base type for rendering)
        ''' </summary>
        <ComponentModel.Description("String")>
        <EvvaLinComparer.Localization("ValueType", "String")>
        Varchar = 3
    End Enum

    ''' <summary>
    ''' Strongly typed value for use in representing a value and its type to be compared against another strong typed value via DoComparison.
    ''' </summary>
    Public Structure TypedComparisonValue
        ''' <summary>
        ''' A position- or culture-neutral string that, when cast to type T and passed in a reverse casting operator ToString, returns the exact value that was cast in
        ''' </summary>
        Public ReadOnly Property Value As String
        ''' <summary>
        ''' The representative value type of Value
        ''' </summary>
        Public ReadOnly Property Type As ValueType
        ''' <summary>
        ''' The culture, if any used when casting into Value
        ''' </summary>
        Public ReadOnly Property Culture As Globalization.CultureInfo
        ''' <summary>
        ''' Creates a new instance of EvvaLinComparer.TypedComparisonValue of the supported types EvvaLinComparer.ValueType
        ''' </summary>
        ''' <param name="value">The string-neutral value holding the value. Can be empty or string.empty if no value is present to signal that tehre is no value, but not ByVal reference to Nothing.</param>
        ''' <param name="type">A value matching the System.Type of the underlying data. Is used to deserialze the cast in thing as invariant culture.</param>
        ''' <param name="culture">The culture used for a language that differs from CultureInfo.InvariantCulture</param>
        Public Sub New(value As String, type As ValueType, culture As Globalization.CultureInfo)
            ' Every field is reset to its default first, then all three are set. A
            ' TypedComparisonValue made without this constructor has a Nothing Value and Culture
            ' and Type Numeric, the 0 member of ValueType. Typed comparisons return False for it.
            Me = New TypedComparisonValue

            _Value = value
            _Type = type
            _Culture = culture
        End Sub
    End Structure

    ''' <summary>
    ''' Represents the EvvaLinComparer.Comparers member with a localized value via a StringID
    ''' </summary>
    <AttributeUsage(AttributeTargets.All, AllowMultiple:=False)>
    Public Class LocalizationAttribute
        Inherits Attribute

        Private _localizationCategory As String
        Private _localizationKey As String

        ''' <summary>
        ''' Category and key are stored as given. GetLocalizationByAttribute passes them to the
        ''' localization service in that order.
        ''' </summary>
        Public Sub New(ByVal localizationCategory As String, ByVal localizationKey As String)
            _localizationCategory = localizationCategory
            _localizationKey = localizationKey
        End Sub

        Public Overridable ReadOnly Property LocalizationKey As String
            Get
                Return _localizationKey
            End Get
        End Property

        Public Overridable ReadOnly Property LocalizationCategory As String
            Get
                Return _localizationCategory
            End Get
        End Property
    End Class
End Class
End Namespace
