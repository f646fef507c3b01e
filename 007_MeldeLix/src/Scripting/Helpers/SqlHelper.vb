Imports System.Text

Namespace Scripting.Helpers
Public Class SqlHelper

#Region " Public Constants "

    ''' <summary>
    ''' These are flags that can be applied to columns to set some options on the column.
    ''' You can apply more than one flag using bitwise OR calculations.
    ''' </summary>
    ''' <remarks> For example the flags FlagNotNull and FlagAutoIncrement would be FlagNotNull Or FlagAutoIncrement </remarks>
    Public Enum ColumnFlags
        ''' <summary>
        ''' Values are powers of two so they combine without overlap: FlagNotNull Or FlagPrimaryKey
        ''' is 3.
        ''' </summary>
        FlagNotNull = 1
        FlagPrimaryKey = 2
        FlagAutoIncrement = 4
    End Enum

    ''' <summary>
    ''' This holds the different types of sql in different databases.
    ''' </summary>
    Public Enum ColumnTypes
        SqlInteger
        SqlTinyInt
        SqlText
        SqlChar
        SqlDouble
        SqlDateTime
        SqlBoolAsInt
        SqlBoolAsString
        SqlVarChar
        SqlUnixTimestamp
        SqlLongBlob
    End Enum

    ''' <summary>
    ''' This holds the different database types that are currently handled automatically.
    ''' </summary>
    Public Enum DatabaseTypes
        None
        MySQL
        SqlLite
    End Enum

#End Region

#Region " Interfaces "

    ''' <summary>
    ''' This is an interface that the database accessor (DB.vb) implements.
    ''' </summary>
    ''' <remarks></remarks>
    Interface IDatabaseAccessor
        ''' <summary>
        ''' This executes the passed in SQL and returns the data set filled from it.
        ''' </summary>
        ''' <param name="sql"></param>
        ''' <returns>A valid dataset, either populated or empty</returns>
        ''' <remarks></remarks>
        Function GetDataSet(ByVal sql As String) As Data.DataSet

        ''' <summary>
        ''' This sets the SQL to be executed. This execution should be fully (and immediately) executed.
        ''' </summary>
        ''' <param name="sql"></param>
        ''' <remarks></remarks>
        Sub SetSql(ByVal sql As String)
    End Interface

#End Region

#Region " Accessible members "

    Private var_DBType As DatabaseTypes

    ''' <summary>
    ''' This is a dictionary that holds a lookup table for a class name to a class object / 
    ''' property value dictionary.
    ''' </summary>
    Shared Private mClassObjectDictionary As New Dictionary(Of Type, ClassObj)

    ''' <summary>
    ''' This holds the different column mappings for a given StructureToDataRow call.
    ''' </summary>
    Private m_ColumnMappings As New List(Of ColNameSqlType)

    ''' <summary>
    ''' The list of columns that are part of the primary key (for the ignore update)
    ''' </summary>
    Private m_PrimaryKeys As New List(Of ColNameSqlType)

    ''' <summary>
    ''' This holds the table name for generating SQL statments.
    ''' </summary>
    Private m_sTableName As String = ""

    ''' <summary>
    ''' This holds a list of indexed columns that are used for table creation.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sTableCreateIndexList As New Dictionary(Of String, String)

#End Region

#Region " Constructors "

    Public Sub New()
        ' MySQL quoting is used until DatabaseType is changed. Set it before adding quick values,
        ' since each value keeps the type that was current when it was added.
        DatabaseType = DatabaseTypes.MySQL
    End Sub

    Public Sub New(ByVal argTableName As String)
        m_sTableName = argTableName
        DatabaseType = DatabaseTypes.MySQL
    End Sub

#End Region

#Region " Private classes and enums for the column name mapping "

    ''' <summary>
    ''' This holds the core data for a class objects single column, thatis the classe name (index) and column information.
    ''' </summary>
    ''' <remarks></remarks>
    Private Class ClassObj
        Public PropertiesInClass As Reflection.PropertyInfo()
        Public PropIndexDictionary As New Dictionary(Of String, Reflection.PropertyInfo)

        ''' <summary>
        ''' Initializes the class object properties array and fills in all of the properties.
        ''' </summary>
        ''' <param name="argClassProperties">Pass in classType.GetProperties()</param>
        ''' <remarks></remarks>
        Sub New(ByVal argClassProperties As Reflection.PropertyInfo())
            ' Initializes an empty array of property info objects.
            PropertiesInClass = argClassProperties

            ' Now add every property info as a map, so we don't have to iterate
            ' through the list over and over again. We can just do a quick table lookup.
            For Each pi As Reflection.PropertyInfo In argClassProperties
                ' Add throws ArgumentException on a repeated name, for example a type with
                ' overloaded indexers, since each overload is named Item.
                PropIndexDictionary.Add(pi.Name, pi)
            Next
        End Sub
    End Class


    ''' <summary>
    ''' This takes values from the context object to pass into the SQL statment. Its logically
    ''' an enumeration for the SQL written. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Class ColNameSqlType
        Private var_classPropieryName As String
        Private var_columnName As String
        Private var_sqlType As ColumnTypes

        Private var_maxLength As Integer

        ''' <summary>
        ''' This holds the extra flags that are possible for the column.
        ''' </summary>
        ''' <remarks></remarks>
        Private var_flags As Integer

        ''' <summary>
        ''' This holds the default value for the column.
        ''' </summary>
        ''' <remarks></remarks>
        Private var_DefaultValue As String

        ''' <summary>
        ''' The ctor just initializes the default value to nothing.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            var_DefaultValue = Nothing

        End Sub

        ''' <summary>
        ''' This is the name of our class property.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property PropertyName() As String
            Get
                Return var_classPropieryName
            End Get
            Set(ByVal Value As String)
                var_classPropieryName = Value
            End Set
        End Property

        ''' <summary>
        ''' This is the column name associated with our class property.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property ColumnName() As String
            Get
                Return var_columnName
            End Get
            Set(ByVal Value As String)
                var_columnName = Value
            End Set
        End Property

        ''' <summary>
        ''' This represents the type of column for the given sql.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property ColumnType() As ColumnTypes
            Get
                Return var_sqlType
            End Get
            Set(ByVal Value As ColumnTypes)
                var_sqlType = Value
            End Set
        End Property

        ''' <summary>
        ''' This is the max length of the column
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property ColumnLength() As Integer
            Get
                Return var_maxLength
            End Get
            Set(ByVal Value As Integer)
                var_maxLength = Value
            End Set
        End Property

        ''' <summary>
        ''' The flags that stipulate how the column type is handled
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property ColumnFlag() As Integer
            Get
                Return var_flags
            End Get
            Set(ByVal Value As Integer)
                var_flags = Value
            End Set
        End Property


        ''' <summary>
        ''' This holds the default value for the column
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ColumnDefaultValue() As String
            Get
                Return var_DefaultValue
            End Get
            Set(ByVal value As String)
                var_DefaultValue = value
            End Set
        End Property

        ''' <summary>
        ''' Verifies if a given flag is set or not by passing back a boolean value
        ''' </summary>
        ''' <param name="argValue"></param>
        ''' <returns>True or False depending on if the flag is set or not.</returns>
        ''' <remarks></remarks>
        Public Function GetIfFlagIsSet(ByVal argValue As Integer) As Boolean
            ' True when any bit of argValue is set, not only when all are: flags 1 tested against
            ' FlagNotNull Or FlagAutoIncrement (5) gives True.
            Return (var_flags And argValue) <> 0
        End Function
    End Class

    Private Class ColNameSqlValType
        Private var_classPropieryName As String
        Private var_objValue As Object
        Private var_sqlType As ColumnTypes

        Private var_databaseType As DatabaseTypes
        ''' <summary>
        ''' This is our property name.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property ColumnName() As String
            Get
                Return var_classPropieryName
            End Get
            Set(ByVal Value As String)
                var_classPropieryName = Value
            End Set
        End Property

        ''' <summary>
        ''' This is the object value 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property ColumnValue() As Object
            Get
                Return var_objValue
            End Get
            Set(ByVal Value As Object)
                var_objValue = Value
            End Set
        End Property


        ''' <summary>
        ''' This represents the type of column for the given sql.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property ColumnType() As ColumnTypes
            Get
                Return var_sqlType
            End Get
            Set(ByVal Value As ColumnTypes)
                var_sqlType = Value
            End Set
        End Property

        ''' <summary>
        ''' This sets the database type used to format the value.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal argDatabaseType As DatabaseTypes)
            var_databaseType = argDatabaseType

        End Sub


        ''' <summary>
        ''' Based on the type, this converts the internal value into the string value to
        ''' inject into a statement.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToColumnNameEqualsSql() As String
            ' Both sides are padded with a space so pairs can be joined with a bare comma or " AND
            ' ". Example: column name with value 5 as SqlInteger gives " `name`=5 ".
            Return String.Format(" {0}={1} ", QuoteIdentifier(ColumnName), GetColumValue())

        End Function

        ''' <summary>
        ''' Converts the internal value into an invariant numeric literal.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetNumericValueAsString() As String
            ' Double and Single use the round-trip "R" format in the invariant culture, so the
            ' text reads back to the same double and always uses a dot as the decimal separator. A
            ' Single is widened first, so it prints the double's digits rather than its own
            ' shorter text.
            If TypeOf ColumnValue Is Double OrElse TypeOf ColumnValue Is Single Then
                Return Convert.ToDouble(ColumnValue, Globalization.CultureInfo.InvariantCulture).ToString("R", Globalization.CultureInfo.InvariantCulture)
            End If

            ' Strings are parsed as Decimal with an exponent allowed, so "1e3" is written as 1000.
            ' Text that is not a number throws FormatException.
            If TypeOf ColumnValue Is String Then
                Return Decimal.Parse(CStr(ColumnValue), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
            End If

            ' Remaining types go through Decimal, for example Integer 42 gives "42" and Boolean
            ' True gives "1".
            Return Convert.ToDecimal(ColumnValue, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function


        ''' <summary>
        ''' Gets the column value for the object.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetValueAsDatabaseCompatibleString(ByVal argValue As Object) As String
            Select Case var_databaseType
                Case DatabaseTypes.MySQL
                    Return String.Format("'{0}'", StringUtilities.EscapeStringForSql(argValue.ToString()))

                ' Each single quote is doubled, which is SQLite's escape: O'Neil becomes
                ' 'O''Neil'.
                Case DatabaseTypes.SqlLite
                    Dim svalue As String = argValue.ToString()

                    Dim sb As New System.Text.StringBuilder
                    Try
                        For i As Integer = 0 To svalue.Length - 1
                            If svalue(i) = "'"c Then
                                sb.Append("'")
                            End If
                            sb.Append(svalue(i))
                        Next
                    Catch ex As Exception

                    End Try

                    Return String.Format("'{0}'", sb.ToString)

                ' DatabaseTypes.None takes this path, the same as MySQL.
                Case Else
                    Return String.Format("'{0}'", StringUtilities.EscapeStringForSql(argValue.ToString()))
            End Select

        End Function

        Public Function GetColumValue() As String
            ' Only Nothing becomes the unquoted keyword null. DBNull.Value is not caught here and
            ' goes through the column type below.
            If ColumnValue Is Nothing Then
                Return "null"
            End If

            Select Case ColumnType
                Case ColumnTypes.SqlInteger, ColumnTypes.SqlTinyInt, ColumnTypes.SqlDouble
                    Return String.Format("{0}", GetNumericValueAsString())

                Case ColumnTypes.SqlChar, ColumnTypes.SqlText
                    Return GetValueAsDatabaseCompatibleString(ColumnValue)

                ' The value must be a Date or convertible to one by CType; otherwise
                ' InvalidCastException is thrown.
                Case ColumnTypes.SqlDateTime
                    Return String.Format("'{0}'", FormatDateForInsert(CType(ColumnValue, Date)))

                ' The 1 or 0 is still written inside quotes.
                Case ColumnTypes.SqlBoolAsInt
                    Return String.Format("'{0}'", If(Convert.ToBoolean(ColumnValue), 1, 0))

                Case ColumnTypes.SqlBoolAsString
                    Return String.Format("'{0}'", If(Convert.ToBoolean(ColumnValue), True_ValuesForSql, False_ValuesForSql))

                ' SqlVarChar, SqlUnixTimestamp, SqlLongBlob and any unlisted type are written as
                ' their ToString text in quotes.
                Case Else
                    Return GetValueAsDatabaseCompatibleString(ColumnValue)
            End Select

        End Function

    End Class

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets/sets the database type used for generating the SQL statements on the data given to 
    ''' this object.
    ''' </summary>
    Public Property DatabaseType() As DatabaseTypes
        Get
            Return var_DBType
        End Get
        Set(ByVal value As DatabaseTypes)
            var_DBType = value

        End Set
    End Property

    ''' <summary>
    ''' Returns the stored class object for the given class type.
    ''' </summary>
    ''' <param name="argClassType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function QuoteIdentifier(ByVal name As String) As String
        ' Backticks inside the name are doubled so the name cannot close the quoting early: a`b
        ' becomes `a``b`. Nothing gives an empty quoted name.
        Return "`" & If(name, "").Replace("`", "``") & "`"
    End Function

    Private Shared Function GetClassObj(ByVal argClassType As Type) As ClassObj
        Dim [cobj] As ClassObj
        If mClassObjectDictionary.ContainsKey(argClassType) = False Then
            ' The cache is Shared, so after the first lookup every instance reuses the property
            ' map for that type until Purge clears it.
            [cobj] = New ClassObj(argClassType.GetProperties())
            mClassObjectDictionary.Add(argClassType, [cobj])
        End If

        Return mClassObjectDictionary(argClassType)
    End Function

    ''' <summary>
    ''' This takes a given structure property and converts it into the
    ''' corresponding SQL.
    ''' </summary>
    ''' <param name="argObject">Object reference for the data we're retreiving</param>
    ''' <param name="argColumnType">Column type to process</param>
    ''' <returns>SQL without a bounding select statment</returns>
    ''' <remarks></remarks>
    Private Function GetColumnToSqlForStatement(ByVal argObject As Object, ByVal argColumnType As ColNameSqlType) As String
        Dim [cobj] As ClassObj = GetClassObj(argObject.GetType)

        Dim res As String = ""

        'Here, we first get the property info for the given column.
        If [cobj].PropIndexDictionary.ContainsKey(argColumnType.PropertyName) = False Then
            Throw New ManagedException(String.Format("Can not locate the column property ({0}) in the object {1}. Did you set up the class name properly?", argColumnType.PropertyName, argObject.GetType.ToString))
        End If

        ' The lookup is case-sensitive because the dictionary uses the default string comparer.
        Dim piTarget As Reflection.PropertyInfo = [cobj].PropIndexDictionary(argColumnType.PropertyName)

        Select Case argColumnType.ColumnType
            Case ColumnTypes.SqlInteger, ColumnTypes.SqlTinyInt, ColumnTypes.SqlDouble
                res = String.Format("`{0}`={1}", argColumnType.ColumnName, piTarget.GetValue(argObject, Nothing))

            Case ColumnTypes.SqlText, ColumnTypes.SqlChar
                res = String.Format("'{0}'=`{1}`", argColumnType.ColumnName, piTarget.GetValue(argObject, Nothing))
            Case Else
                res = String.Format("'{0}'=`{1}`", argColumnType.ColumnName, piTarget.GetValue(argObject, Nothing))
        End Select

        Return res
    End Function


    ''' <summary>
    ''' This adds a column complete with the data type to map the column from the data
    ''' </summary>
    ''' <param name="argPropertyName">String value for the class property name</param>
    ''' <param name="argColumnName">String value for the database column name</param>
    ''' <param name="argColumnType">SQL value to convert to from the types above</param>
    ''' <param name="argLength">Optional length of the max string parameter if its a string (instead of text)</param>
    ''' <remarks></remarks>
    Public Sub AddColumnMap(ByVal argPropertyName As String, ByVal argColumnName As String, Optional ByVal argColumnType As ColumnTypes = ColumnTypes.SqlText, Optional ByVal argLength As Integer = 0)
        Dim csmap As New ColNameSqlType
        With csmap
            .PropertyName = argPropertyName
            .ColumnName = argColumnName
            .ColumnType = argColumnType
            .ColumnLength = argLength
        End With

        m_ColumnMappings.Add(csmap)

    End Sub


    ''' <summary>
    ''' This adds a column as the primary key.
    ''' </summary>
    ''' <param name="argPropertyName"></param>
    ''' <param name="argColumnName"></param>
    ''' <param name="argColumnType"></param>
    ''' <param name="argLength"></param>
    ''' <remarks></remarks>
    Public Sub AddPrimaryKeyMap(ByVal argPropertyName As String, ByVal argColumnName As String, Optional ByVal argColumnType As ColumnTypes = ColumnTypes.SqlText, Optional ByVal argLength As Integer = 0)
        Dim csmap As New ColNameSqlType
        With csmap
            .PropertyName = argPropertyName
            .ColumnName = argColumnName
            .ColumnType = argColumnType
            .ColumnLength = argLength
        End With

        m_PrimaryKeys.Add(csmap)

    End Sub


    ''' <summary>
    ''' This generates the SQL update statment for the generated class mappings on the given
    ''' object passed in.
    ''' </summary>
    ''' <param name="argTarget">Object to be mapped to the table</param>
    ''' <returns>String value with sql to send to any database engine compatible with MiniSql</returns>
    ''' <remarks></remarks>
    Public Function GenerateUpdateSqlStatement(ByVal argTarget As Object) As String
        Dim sb As New StringBuilder

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have at least 1 property and 1 primary key property for GenerateUpdateSqlStatement. Are both set on add?")
        End If

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class objects must be set to a table for it to have a SQL output")
        End If

        sb.Append(String.Format("UPDATE `{0}` set ", m_sTableName))


        Return sb.ToString
    End Function


#End Region

#Region " Quick Access Functions "

#Region " Data Set Data Values "

    ''' <summary>
    ''' These are the properties used with quick access sql generation.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_QuickDataValues As New List(Of ColNameSqlValType)
    Private m_QuickDataWhereValues As New List(Of ColNameSqlValType)

    ''' <summary>
    ''' This adds data to the quick values list, and sets the column to the property with the value.
    ''' </summary>
    ''' <param name="argColumnName"></param>
    ''' <param name="argValue"></param>
    ''' <param name="argColumnType"></param>
    ''' <remarks></remarks>
    Public Sub AddQuickSetData(ByVal argColumnName As String, ByVal argValue As Object, Optional ByVal argColumnType As ColumnTypes = ColumnTypes.SqlText)

        ' The database type is captured when the value is added, so changing DatabaseType
        ' afterwards does not change how earlier values are quoted.
        Dim csv As New ColNameSqlValType(DatabaseType)
        With csv
            .ColumnName = argColumnName
            .ColumnType = argColumnType
            .ColumnValue = argValue
        End With

        ' Values accumulate until ResetQuickInformation or Purge, so building a second statement
        ' without resetting repeats every earlier column.
        m_QuickDataValues.Add(csv)
    End Sub


    ''' <summary>
    ''' This adds data to the quick values list, and sets the column to the property with the value.
    ''' </summary>
    ''' <param name="argColumnName"></param>
    ''' <param name="argValue"></param>
    ''' <param name="argColumnType"></param>
    ''' <remarks></remarks>
    Public Sub AddQuickWhereData(ByVal argColumnName As String, ByVal argValue As Object, Optional ByVal argColumnType As ColumnTypes = ColumnTypes.SqlText)

        Dim csv As New ColNameSqlValType(DatabaseType)
        With csv
            .ColumnName = argColumnName
            .ColumnType = argColumnType
            .ColumnValue = argValue
        End With

        m_QuickDataWhereValues.Add(csv)
    End Sub

#End Region


    ''' <summary>
    ''' This builds a quick 1 column value Sql insert statment for the quick values 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildQuickInsertSqlStatment(Optional ByVal argIncludeNulls As Boolean = False, Optional ByVal doInsertIgnore As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim is1stItem As Boolean = True

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        If m_QuickDataValues.Count = 0 Then
            Throw New ManagedException("Quick statments can not be used unless quick values have been added.")
        End If

        sb.Append(String.Format("INSERT {1} INTO `{0}` SET ", m_sTableName, If(doInsertIgnore, "IGNORE", "")))

        For Each cnv As ColNameSqlValType In m_QuickDataValues
            If argIncludeNulls = False AndAlso cnv.ColumnValue Is Nothing Then
                Continue For
            End If

            If is1stItem = False Then
                sb.Append(",")
            End If

            sb.Append(cnv.ToColumnNameEqualsSql())
            is1stItem = False
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' This builds a quick basic insert statment, with the columns as a {table} ({columns}) values ({values})
    ''' </summary>
    ''' <param name="argIncludeNulls"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildQuickTraditionalInsertSqlStatment(Optional ByVal argIncludeNulls As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim sbColumn As New StringBuilder
        Dim sbValues As New StringBuilder
        Dim is1stItem As Boolean = True

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        If m_QuickDataValues.Count = 0 Then
            Throw New ManagedException("Quick statments can not be used unless quick values have been added.")
        End If


        For Each cnv As ColNameSqlValType In m_QuickDataValues
            If argIncludeNulls = False AndAlso cnv.ColumnValue Is Nothing Then
                Continue For
            End If


            If is1stItem = False Then
                sbColumn.Append(",")
                sbValues.Append(",")
            End If

            sbColumn.Append(QuoteIdentifier(cnv.ColumnName))

            sbValues.Append(cnv.GetColumValue())
            is1stItem = False
        Next

        ' Example: id=5 as SqlInteger and name=Nothing give "insert into `t` ( `id` ) values ( 5
        ' )". With argIncludeNulls True they give "( `id`,`name` ) values ( 5,null )".
        sb.Append(String.Format("insert into `{0}` ( {1} ) values ( {2} )", m_sTableName, sbColumn.ToString, sbValues.ToString))
        Return sb.ToString

    End Function


    ''' <summary>
    ''' This builds a quick replace statment for the table
    ''' </summary>
    ''' <param name="argIncludeNulls"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildQuickSlqLiteReplaceOrInsertSqlStatment(Optional ByVal argIncludeNulls As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim sbColumn As New StringBuilder
        Dim sbValues As New StringBuilder
        Dim is1stItem As Boolean = True

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        If m_QuickDataValues.Count = 0 Then
            Throw New ManagedException("Quick statments can not be used unless quick values have been added.")
        End If


        For Each cnv As ColNameSqlValType In m_QuickDataValues
            If argIncludeNulls = False AndAlso cnv.ColumnValue Is Nothing Then
                Continue For
            End If


            If is1stItem = False Then
                sbColumn.Append(",")
                sbValues.Append(",")
            End If

            ' Column and value lists grow in step, one entry each per kept value, so their counts
            ' always match.
            sbColumn.Append(QuoteIdentifier(cnv.ColumnName))

            sbValues.Append(cnv.GetColumValue())
            is1stItem = False
        Next

        sb.Append(String.Format("replace into `{0}` ( {1} ) values ( {2} )", m_sTableName, sbColumn.ToString, sbValues.ToString))
        Return sb.ToString

    End Function


    ''' <summary>
    ''' This builds a quick replace statment for the table
    ''' </summary>
    ''' <param name="argIncludeNulls"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildQuickReplaceSqlStatment(Optional ByVal argIncludeNulls As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim is1stItem As Boolean = True

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        If m_QuickDataValues.Count = 0 Then
            Throw New ManagedException("Quick statments can not be used unless quick values have been added.")
        End If

        ' Example with the SQLite type: name="O'Neil" gives "REPLACE INTO `t` SET
        ' `name`='O''Neil' ".
        sb.Append(String.Format("REPLACE INTO `{0}` SET ", m_sTableName))

        For Each cnv As ColNameSqlValType In m_QuickDataValues
            If argIncludeNulls = False AndAlso cnv.ColumnValue Is Nothing Then
                Continue For
            End If


            If is1stItem = False Then
                sb.Append(",")
            End If

            sb.Append(cnv.ToColumnNameEqualsSql())
            is1stItem = False
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' This will build a SELECT statment for the given quick values and where values.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildQuickSelectStatmenet() As String
        Dim sb As New StringBuilder
        Dim is1stItem As Boolean = True

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        If m_QuickDataValues.Count = 0 Then
            Throw New ManagedException("Quick statments can not be used unless quick values have been added.")
        End If


        sb.Append("select ")

        For Each cnv As ColNameSqlValType In m_QuickDataValues
            If is1stItem = False Then
                sb.Append(",")
            End If

            ' Column and table names are appended as given, without backticks.
            sb.Append(cnv.ColumnName)
            is1stItem = False
        Next

        sb.Append(" from " & m_sTableName)

        'IF we have a where cluase, then we need to add it.
        If m_QuickDataWhereValues.Count > 0 Then
            is1stItem = True
            sb.Append(" where ")

            For Each cnv As ColNameSqlValType In m_QuickDataWhereValues
                If cnv.ColumnValue Is Nothing Then
                    Continue For
                End If


                If is1stItem = False Then
                    sb.Append(" AND ")
                End If

                sb.Append(cnv.ToColumnNameEqualsSql())
                is1stItem = False
            Next

        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' This adds a quick values statement for the basic quick insert statment
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildQuickUpdateSqlStatment(Optional ByVal argIncludeNulls As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim is1stItem As Boolean = True

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        If m_QuickDataValues.Count = 0 Then
            Throw New ManagedException("Quick statments can not be used unless quick values have been added.")
        End If

        sb.Append(String.Format("UPDATE `{0}` set ", m_sTableName))

        For Each cnv As ColNameSqlValType In m_QuickDataValues
            If argIncludeNulls = False AndAlso cnv.ColumnValue Is Nothing Then
                Continue For
            End If


            If is1stItem = False Then
                sb.Append(",")
            End If

            sb.Append(cnv.ToColumnNameEqualsSql())
            is1stItem = False
        Next

        'IF we have a where cluase, then we need to add it.
        If m_QuickDataWhereValues.Count > 0 Then
            is1stItem = True
            sb.Append(" where ")

            For Each cnv As ColNameSqlValType In m_QuickDataWhereValues
                ' Where values that are Nothing are always skipped whatever argIncludeNulls says,
                ' since "= null" matches no row in SQL.
                If cnv.ColumnValue Is Nothing Then
                    Continue For
                End If


                If is1stItem = False Then
                    sb.Append(" AND ")
                End If

                sb.Append(cnv.ToColumnNameEqualsSql())
                is1stItem = False
            Next

        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' This will generate a delete statment based on the where values
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildQuickDeleteSqlStatment(Optional ByVal argIncludeNulls As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim is1stItem As Boolean = True

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        sb.Append(String.Format("delete from `{0}` ", m_sTableName))

        'IF we have a where cluase, then we need to add it.
        If m_QuickDataWhereValues.Count > 0 Then
            is1stItem = True
            sb.Append(" where ")

            For Each cnv As ColNameSqlValType In m_QuickDataWhereValues
                If cnv.ColumnValue Is Nothing Then
                    Continue For
                End If


                If is1stItem = False Then
                    sb.Append(" AND ")
                End If

                sb.Append(cnv.ToColumnNameEqualsSql())
                is1stItem = False
            Next

        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' This adds a quick values statement for the basic quick insert statment
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildQuickInsertOnDuplicateUpdate(Optional ByVal argIncludeNulls As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim is1stItem As Boolean = True

        If String.IsNullOrEmpty(m_sTableName) Then
            Throw New ManagedException("Class must have a proper table name set before running GenerateUpdateSqlStatement")
        End If

        If m_QuickDataValues.Count = 0 Then
            Throw New ManagedException("Quick statments can not be used unless quick values have been added.")
        End If


        ' No space follows SET because each pair starts with one. Example: a single value a=1 as
        ' SqlInteger gives "insert into `t` SET `a`=1  ON DUPLICATE KEY UPDATE  `a`=1 ".
        sb.Append(String.Format("insert into `{0}` SET", m_sTableName))

        For Each cnv As ColNameSqlValType In m_QuickDataValues
            If argIncludeNulls = False AndAlso cnv.ColumnValue Is Nothing Then
                Continue For
            End If


            If is1stItem = False Then
                sb.Append(",")
            End If

            sb.Append(cnv.ToColumnNameEqualsSql())
            is1stItem = False
        Next
        sb.Append(" ON DUPLICATE KEY UPDATE ")
        is1stItem = True
        ' The update list repeats the insert list, so on a key clash every listed column is
        ' overwritten, key columns included.
        For Each cnv As ColNameSqlValType In m_QuickDataValues
            If argIncludeNulls = False AndAlso cnv.ColumnValue Is Nothing Then
                Continue For
            End If


            If is1stItem = False Then
                sb.Append(",")
            End If

            sb.Append(cnv.ToColumnNameEqualsSql())
            is1stItem = False
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' This resets all of the quick values and where values so we can generate new SQL statements
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetQuickInformation()
        m_QuickDataValues.Clear()
        m_QuickDataWhereValues.Clear()
    End Sub

#End Region

#Region " Shared Support Functions "

    ''' <summary>
    ''' This checks to see if the data set has actual data.
    ''' </summary>
    ''' <param name="argDataSet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsDataSetPopulated(ByVal argDataSet As Data.DataSet) As Boolean
        If argDataSet IsNot Nothing Then
            If argDataSet.Tables.Count > 0 Then
                ' Only the first table is checked; rows in later tables are ignored.
                Return argDataSet.Tables(0).Rows.Count > 0
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' This sets a data row column only if it's different using column name
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="columnName"></param>
    ''' <param name="newValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SetDataSetValueOnlyIfDifferent(ByVal dr As Data.DataRow, ByVal columnName As String, ByVal newValue As Object) As Boolean
        ' Columns.Item returns Nothing for an unknown name, so an unknown columnName fails here
        ' with NullReferenceException.
        Dim idx As Integer = dr.Table.Columns.Item(columnName).Ordinal
        Return SetDataSetValueOnlyIfDifferent(dr, idx, newValue)
    End Function

    ''' <summary>
    ''' This sets a data row column only if its different.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="columnIndex"></param>
    ''' <param name="newValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SetDataSetValueOnlyIfDifferent(ByVal dr As Data.DataRow, ByVal columnIndex As Integer, ByVal newValue As Object) As Boolean
        ' Nothing is written as DBNull.Value, the null a data row holds.
        If newValue Is Nothing Then newValue = DBNull.Value
        Dim newIsDBNull As Boolean = IsDBNull(newValue)
        Dim oldIsDBNull As Boolean = IsDBNull(dr(columnIndex))

        'If both are nulls, there is nothing to change.
        If newIsDBNull Then
            If oldIsDBNull Then
                Return False
            End If
        End If

        'Here, if either are nulls then we force a set set point.
        If newIsDBNull OrElse oldIsDBNull Then
            GoTo SetValue
        End If

        ' CompareTo on the built-in types throws ArgumentException when the other value has a
        ' different type, for example an Integer against a stored Long. newValue should therefore
        ' match the column's data type.
        Dim thisAsComparable As IComparable = TryCast(newValue, IComparable)
        Dim otherAsComparable As IComparable = TryCast(dr.Item(columnIndex), IComparable)

        'Here, if both are icomparible abd the values are the same, we can skip changing them.
        If thisAsComparable IsNot Nothing AndAlso otherAsComparable IsNot Nothing Then
            If thisAsComparable.CompareTo(otherAsComparable) = 0 Then
                Return False
            End If
            GoTo SetValue
        End If

        ' Values that are not IComparable are compared by their text, so two objects with the same
        ' ToString count as equal.
        If newValue.ToString() = dr.Item(columnIndex).ToString() Then
            Return False
        End If

' Writing a value moves an Unchanged row to Modified. That is why equal values are skipped: rows
' left Unchanged are the ones CleanDataTable drops.
SetValue:
        dr.Item(columnIndex) = newValue
        Return True
    End Function

    ''' <summary>
    ''' This builds a select statement for the table and the given arguments
    ''' </summary>
    ''' <param name="argTable">String for the table name</param>
    ''' <param name="argWhereStatement">String for the where statement</param>
    ''' <param name="argColumns">The list of columns to add</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BuildSelectStatement(ByVal argTable As String, ByVal argWhereStatement As String, ByVal ParamArray argColumns() As String) As String
        Dim sb As New Text.StringBuilder
        Dim isFirst As Boolean = True

        sb.Append("select ")
        For Each Str As String In argColumns
            If isFirst = False Then
                sb.Append(",")
            End If

            sb.Append(Str)
            isFirst = False
        Next
        sb.Append(" from " & argTable)

        ' argWhereStatement must not be Nothing; pass an empty string for no where clause.
        ' Example: ("users", "id=3", "id", "name") gives "select id,name from users where id=3".
        ' Table and columns are inserted as given, without quoting.
        If argWhereStatement.Length > 0 Then
            sb.Append(" where " & argWhereStatement)
        End If


        Return sb.ToString
    End Function


    ''' <summary>
    ''' This will check (and if needed fix) any date to make it suitable for inserting into the database.
    ''' </summary>
    ''' <param name="argDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatDateForInsert(ByVal argDate As DateTime) As String
        ' The invariant culture keeps the Gregorian calendar and the ":" separators whatever the
        ' thread's culture. The Kind of the date is ignored and no time zone conversion takes place.
        Return argDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)

    End Function

#End Region

#Region " Sql Management Functions "

    ''' <summary>
    ''' This purges the object of any data held. When the SQL is generated again we will ensure that the
    ''' memory options are correct.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Purge()
        m_sTableName = ""
        m_ColumnMappings.Clear()
        m_PrimaryKeys.Clear()
        m_QuickDataValues.Clear()
        m_QuickDataWhereValues.Clear()
        ' mClassObjectDictionary is Shared, so this clears the cached property maps for every
        ' SqlHelper instance, not only this one.
        mClassObjectDictionary.Clear()
    End Sub

    Public Shared Function IntegerListToCSV(ByVal intList As List(Of Integer)) As String
        If intList Is Nothing Then
            Return String.Empty
        End If

        If intList.Count = 0 Then
            Return String.Empty
        End If

        Dim sb As New StringBuilder
        ' The flag turns True after the first value, so commas fall only between values: 3, 14, 15
        ' gives "3,14,15".
        Dim isFirst As Boolean = False
        For Each intValue As Integer In intList
            If isFirst Then
                sb.Append(",")
            End If

            sb.Append(intValue.ToString(Globalization.CultureInfo.InvariantCulture))
            isFirst = True
        Next

        Return sb.ToString()
    End Function


    Public Shared Function CSVToIntegerList(ByVal csv As String) As List(Of Integer)
        Dim intList As New List(Of Integer)

        If csv IsNot Nothing Then

            Dim listStrings() As String = csv.Split(","c)
            For Each str As String In listStrings
                ' IsNumeric uses the current culture and accepts spaces and decimals, and CInt
                ' rounds half to even, so "1, x,2.5" gives 1 and 2. An empty string gives an empty
                ' list.
                If IsNumeric(str) Then
                    intList.Add(CInt(str))
                End If
            Next
        End If

        Return intList
    End Function

    Public Shared Function CleanDataTable(ByVal OriginalDataTable As DataTable, ByVal UpdatedDataTable As DataTable, ByVal keys As List(Of String)) As DataTable
        ' Runs from the last row down because RemoveAt shifts every later row up by one.
        For intRow As Integer = UpdatedDataTable.Rows.Count - 1 To 0 Step -1
            Select Case UpdatedDataTable.Rows(intRow).RowState
                Case DataRowState.Unchanged
                    ' RemoveAt takes the row out of the table instead of marking it Deleted. The
                    ' same table object that was passed in is changed and returned.
                    UpdatedDataTable.Rows.RemoveAt(intRow)

                Case DataRowState.Deleted
                    ' A deleted row is a change whose values can no longer be read; it is kept.

                Case Else
                    Dim updatedRow As DataRow = UpdatedDataTable.Rows(intRow)

                    Dim keyList As New List(Of Object)
                    For Each key As String In keys
                        keyList.Add(updatedRow.Item(key))
                    Next

                    Dim pkArray() As Object = keyList.ToArray
                    ' Rows.Find throws MissingPrimaryKeyException unless OriginalDataTable has a
                    ' PrimaryKey set. The names in keys must follow the order of its key columns.
                    Dim originRow As DataRow = OriginalDataTable.Rows.Find(pkArray)

                    ' A changed row with no counterpart in the original, such as a new row, is
                    ' always kept.
                    If originRow IsNot Nothing Then
                        Dim identicalRows As Boolean = True

                        For Each dc As DataColumn In OriginalDataTable.Columns
                            ' Every column of the original table is read from the updated row by
                            ' name, so UpdatedDataTable must contain all of them. A row counts as
                            ' identical only when each value prints the same text.
                            If originRow.Item(dc.ColumnName).ToString <> updatedRow.Item(dc.ColumnName).ToString Then
                                identicalRows = False
                                Exit For
                            End If
                        Next

                        If identicalRows Then
                            UpdatedDataTable.Rows.RemoveAt(intRow)
                        End If
                    End If
            End Select
        Next

        Return UpdatedDataTable
    End Function

    ''' <summary>
    ''' Each entry ends in a space, so a keyword followed by a newline or tab instead of a space
    ''' does not start a section.
    ''' </summary>
    Private Shared mIgnoredPrefixes As New List(Of String)(New String() {"ALTER ", "CREATE ", "DROP ", "INSERT ", "SELECT "})

    ''' <summary>
    ''' This will return the sql command starting at the given index. If the text at that location
    ''' matches one of the prefixes in mIgnoredPrefixes, the original string that matches that will
    ''' be returned.
    ''' Otherwise, an empty string will be returned.
    ''' </summary>
    Private Shared Function GetIgnoredPrefix(originalSql As String, index As Integer) As String

        For Each kvp As String In mIgnoredPrefixes
            ' The match ignores case and includes the trailing space of each prefix, so "select "
            ' matches but "SELECTED" does not. The list entry is returned rather than the text as
            ' written, so section keys are always the upper-case forms such as "CREATE ".
            If String.Compare(kvp, 0, originalSql, index, kvp.Length, True) = 0 Then
                Return kvp
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' This takes the given SQL statement and breaks it into its component parts.
    ''' Ie: column definitions, key definitions, create table statement,
    ''' drop table statement, and an alter table to add all of the indexes.
    ''' </summary>
    ''' <param name="originalSql"></param>
    ''' <returns></returns>
    Public Shared Function BreakSqlIntoSections(originalSql As String) As Dictionary(Of String, String)

        ' Example: "CREATE TABLE t (a int); INSERT INTO t VALUES (1)" gives "CREATE " mapped to
        ' "TABLE t (a int); " and "INSERT " mapped to "INTO t VALUES (1)". Separators such as the
        ' semicolon stay at the end of the earlier section.
        Dim sections As New Dictionary(Of String, String)

        Dim originalIndex As Integer = 0


        ' depth counts open brackets outside quotes and backticks. While it is not zero no new
        ' section can start, and an unmatched ")" takes it below zero for the rest of the script.
        Dim depth As Integer = 0

        Dim insideString As Boolean = False
        Dim insideColumnName As Boolean = False

        originalSql = originalSql.Trim()
        Dim sqlChars() As Char = originalSql.ToCharArray()

        'Get the name of the section being defined, by getting characters as far as the first word break.
        Dim startOfCurrentSection As String = GetIgnoredPrefix(originalSql, originalIndex)
        ' The trimmed script must start with one of the prefixes; anything else, including an
        ' empty script, throws.
        If startOfCurrentSection.Length = 0 Then
            Throw New Exception("Can't get beginning of statement: ")
        End If


        originalIndex = startOfCurrentSection.Length

        'This string will contain the SQL of the current section.
        Dim currentSectionSql As New System.Text.StringBuilder

        'Here we process the original string character by character, checking for matching brackets and commas 
        'to know where the underlying sub commands or columns are, and for quotes or backticks to know we 
        'shouldn't parse some of the characters.
        While originalIndex < originalSql.Length
            Dim currentChar As Char = sqlChars(originalIndex)

            Dim shouldAddChar As Boolean = True

            If insideColumnName Then
                If currentChar = "`"c Then
                    insideColumnName = False
                End If

            ElseIf insideString Then
                If currentChar = "'"c Then
                    ' Two adjacent single quotes are SQL's escaped quote. Both are copied and the
                    ' string stays open, so a following SELECT or INSERT inside the text is never
                    ' taken as the start of a new section.
                    If originalIndex < originalSql.Length - 1 AndAlso sqlChars(originalIndex + 1) = "'"c Then
                        'Treat two single quotes inside the string as an escaped quote.
                        currentSectionSql.Append("''")
                        originalIndex += 2
                        'The index has already moved past both quotes, so the character must not be added again.
                        shouldAddChar = False
                    Else
                        'otherwise, a single quote ends the string.
                        insideString = False
                    End If
                ElseIf currentChar = "\"c Then
                    ' A backslash before a quote is the MySQL-style escape. Both characters are
                    ' copied and skipped together, so that quote does not end the string. A
                    ' backslash before any other character is copied as an ordinary character.
                    If originalIndex < originalSql.Length - 1 AndAlso sqlChars(originalIndex + 1) = "'"c Then
                        ' If we find an escaped quote, copy both characters and skip parsing the next character for single quotes
                        currentSectionSql.Append("\")
                        currentSectionSql.Append("'")
                        originalIndex += 2
                        shouldAddChar = False
                    End If
                End If
            Else
                Select Case currentChar
                    Case "'"c
                        insideString = True
                    Case "`"c
                        insideColumnName = True
                    Case "("c
                        depth += 1
                    Case ")"c
                        depth -= 1
                End Select
            End If

            ' A new section can only begin at bracket depth zero and outside quotes and backticks,
            ' so a SELECT inside a sub-query or a literal never splits the script. The test runs
            ' before the current character is appended, so the prefix text itself is never copied
            ' into a section.
            If depth = 0 AndAlso insideString = False AndAlso insideColumnName = False Then
                Dim nextPrefix As String = GetIgnoredPrefix(originalSql, originalIndex)
                If nextPrefix.Length > 0 Then
                    'If we get here at a top-level context, that means that we found the beginning of a new statement.

                    'Save the previous section
                    If sections.ContainsKey(startOfCurrentSection) Then
                        Throw New Exception(String.Format("Section {0} already exists in this collection.", startOfCurrentSection))
                    Else
                        sections.Add(startOfCurrentSection, currentSectionSql.ToString)
                    End If

                    'update the variables to know where we are.
                    startOfCurrentSection = nextPrefix

                    'Don't want extra memory hanging around when the stringbuilder is discarded
                    currentSectionSql.Length = 0

                    'Move the pointer to the end of the current command.
                    originalIndex += nextPrefix.Length

                    'Don't add the character to this string builder, the command starts with the next character.
                    shouldAddChar = False
                End If
            End If

            If shouldAddChar Then
                currentSectionSql.Append(currentChar)
                originalIndex += 1
            End If

        End While

        If sections.ContainsKey(startOfCurrentSection) Then
            Throw New Exception(String.Format("Section {0} already exists in this collection.", startOfCurrentSection))
        Else
            sections.Add(startOfCurrentSection, currentSectionSql.ToString)
        End If

        Return sections
    End Function

#Region " Table Appends "

    ''' <summary>
    ''' This adds the table name for the creation of the SQL
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <remarks></remarks>
    Public Sub SetTableCreationInformation(ByVal tableName As String)
        m_sTableName = tableName
        ' Column mappings and indexes are cleared, but primary key maps and quick values are kept.
        m_ColumnMappings.Clear()
        m_sTableCreateIndexList.Clear()
    End Sub


    ''' <summary>
    ''' This adds a column that needs to be added for the table creation
    ''' </summary>
    ''' <param name="name">Name of the column to add</param>
    ''' <param name="type">SqlType of the column</param>
    ''' <param name="flags">Optional paramater to add flags like NotNull or AutoIncrement</param>
    ''' <param name="length">Optional value for a length( used in SqlChar and SqlVarChar )</param>
    ''' <remarks></remarks>
    Public Sub AddColumnForTableCreation(ByVal name As String, ByVal type As ColumnTypes, Optional ByVal flags As Integer = 0, Optional ByVal length As Integer = -1, Optional ByVal defaultValue As String = Nothing)
        Dim colTypeMap As New ColNameSqlType
        With colTypeMap
            .ColumnName = name
            .ColumnType = type
            .ColumnFlag = flags
            .ColumnLength = length
            colTypeMap.ColumnDefaultValue = defaultValue
        End With

        m_ColumnMappings.Add(colTypeMap)
    End Sub


    ''' <summary>
    ''' This adds an index to the index list
    ''' </summary>
    ''' <param name="indexName"></param>
    ''' <param name="indexColumns"></param>
    ''' <remarks></remarks>
    Public Sub AddIndexForTableCreation(ByVal indexName As String, ByVal ParamArray indexColumns() As String)
        Dim sbIndex As String = ""

        For Each col As String In indexColumns
            If sbIndex.Length > 0 Then
                sbIndex &= ","
            End If

            sbIndex &= "`" & col & "`"
        Next

        ' Index names are dictionary keys, so adding the same name twice throws ArgumentException.
        ' Example: ("ix_ab", "a", "b") stores "`a`,`b`".
        m_sTableCreateIndexList.Add(indexName, sbIndex)
    End Sub


    Private Function CreateMySqlColumnCreationLine(ByVal argColumn As ColNameSqlType) As String
        Dim sb As New System.Text.StringBuilder
        sb.Append(String.Format(" `{0}` ", argColumn.ColumnName))

        'Append the type
        Select Case argColumn.ColumnType
            Case ColumnTypes.SqlBoolAsInt
                sb.Append(SqlMysql_CreateColAsTinyIntUnsigned)

            Case ColumnTypes.SqlBoolAsString
                sb.Append(SqlMysql_CreateColAsEnum)

            Case ColumnTypes.SqlChar
                ' A length of zero or less, including the -1 default from
                ' AddColumnForTableCreation, falls back to 255 for char and varchar, 11 for
                ' integer and 1 for tinyint.
                sb.Append(String.Format(SqlMysql_CreateColAsChar, If(argColumn.ColumnLength > 0, argColumn.ColumnLength, 255)))

            Case ColumnTypes.SqlDateTime
                sb.Append(SqlMysql_CreateColAsTimeStamp)

            Case ColumnTypes.SqlDouble
                sb.Append(SqlMysql_CreateColAsDouble)

            Case ColumnTypes.SqlInteger
                sb.Append(String.Format(SqlMysql_CreateColAsInteger, If(argColumn.ColumnLength > 0, argColumn.ColumnLength, 11)))

            Case ColumnTypes.SqlText
                sb.Append(SqlMysql_CreateColAsText)

            Case ColumnTypes.SqlTinyInt
                sb.Append(String.Format(SqlMysql_CreateColAsTinyInt, If(argColumn.ColumnLength > 0, argColumn.ColumnLength, 1)))

            Case ColumnTypes.SqlVarChar
                sb.Append(String.Format(SqlMysql_CreateColAsVarchar, If(argColumn.ColumnLength > 0, argColumn.ColumnLength, 255)))

            Case ColumnTypes.SqlLongBlob
                sb.Append(" LONGBLOB")

        End Select

        'Add the default value, if it exists
        If argColumn.ColumnDefaultValue IsNot Nothing Then
            sb.Append(String.Format(" DEFAULT ('{0}')  ", StringUtilities.EscapeStringForSql(argColumn.ColumnDefaultValue)))

        End If

        'Add the not null field if its given
        If argColumn.GetIfFlagIsSet(ColumnFlags.FlagNotNull) = True Then
            sb.Append(" NOT NULL ")
        End If

        'Finally, add the extra column text if the auto increment flag is set.
        If argColumn.GetIfFlagIsSet(ColumnFlags.FlagAutoIncrement) = True Then
            sb.Append(" NULL")
        End If

        Return sb.ToString
    End Function

    Public Sub CreateMySqlTable(ByVal databaseName As String, ByVal dbAccessor As IDatabaseAccessor, ByVal sbResult As System.Text.StringBuilder)
        Dim sb As New Text.StringBuilder

        Dim isFirst As Boolean = False


        Dim primaryKeyList As New List(Of String)
        sb.AppendLine(String.Format("CREATE TABLE `{0}`( ", m_sTableName))

        For Each col As ColNameSqlType In m_ColumnMappings
            ' isFirst turns True after the first column, so a comma goes before each later column
            ' and none after the last.
            If isFirst Then
                sb.AppendLine(",")
            End If

            sb.Append(CreateMySqlColumnCreationLine(col))

            ' The primary key clause is built from columns flagged FlagPrimaryKey, in the order
            ' they were added. Maps from AddPrimaryKeyMap are not read here.
            If col.GetIfFlagIsSet(ColumnFlags.FlagPrimaryKey) = True Then
                primaryKeyList.Add(col.ColumnName)
            End If

            isFirst = True
        Next

        If primaryKeyList.Count > 0 Then
            sb.AppendLine(",")

            sb.Append(SqlMysql_CreateTablePrimaryKey)

            isFirst = False
            For Each pk As String In primaryKeyList
                If isFirst Then
                    sb.Append(",")
                End If
                sb.Append(String.Format("`{0}`", pk))
                isFirst = True
            Next

            sb.Append(")")
        End If

        'Here, add in the index columns for the table.
        If m_sTableCreateIndexList.Count > 0 Then
            For Each idxName As String In m_sTableCreateIndexList.Keys
                sb.AppendLine(",")
                sb.Append(String.Format(SqlMysql_CreateTableIndexes, idxName, m_sTableCreateIndexList.Item(idxName)))
            Next
        End If


        sb.AppendLine()

        sb.Append(")")

        ' The statement is logged before it runs, so the log still shows it if SetSql throws.
        sbResult.AppendLine("Creating table<br>" & sb.ToString)

        dbAccessor.SetSql(sb.ToString)
    End Sub


    ''' <summary>
    ''' This will updat ethe existing table for any new columns or new changes in the 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ValidateExistingMySqlTable(ByVal databaseName As String, ByVal dbAccessor As IDatabaseAccessor, ByVal sbResult As System.Text.StringBuilder)
        Dim sql As String
        Dim exists As Boolean

        Using ds As DataSet = dbAccessor.GetDataSet(String.Format(SqlMysql_RetrieveColumnInformation, m_sTableName))
            For Each col As ColNameSqlType In m_ColumnMappings
                exists = False
                'Here we want to see if the index exists or not.
                For Each dr As DataRow In ds.Tables(0).Rows()
                    ' Names are compared lower-cased against the first field of each row, so a
                    ' difference in case does not add a duplicate column. Existing columns are
                    ' never altered or dropped; only missing ones are added.
                    If dr(0).ToString.ToLower = col.ColumnName.ToLower Then
                        exists = True
                        Exit For
                    End If
                Next

                'If we can't find the column name in the list of columns that exist, add it to the database.
                If exists = False Then
                    sql = String.Format(SqlMysql_AddColumnToTable, m_sTableName, CreateMySqlColumnCreationLine(col))
                    sbResult.AppendLine("Adding column<br>" & sql)

                    ' SetSql is expected to run at once, so each missing column exists before the
                    ' next one is checked.
                    dbAccessor.SetSql(sql)
                End If
            Next
        End Using

    End Sub

    Public Function EnsureMySqlDatabaseIsCorrect(ByVal databaseName As String, ByVal dbAccessor As IDatabaseAccessor) As String
        Dim sql As String
        Dim tableExists As Boolean = False
        Dim sb As New Text.StringBuilder

        sb.AppendLine(String.Format("Running database checker on table : {0}<br>", m_sTableName))

        sql = String.Format(SqlMysql_RetrieveDBTable, databaseName, m_sTableName)
        Using ds As DataSet = dbAccessor.GetDataSet(sql)
            ' The table counts as existing only when the lookup returns at least one row.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                tableExists = True
            End If
        End Using

        If tableExists Then
            sb.AppendLine("Table Exists<br>")
            ValidateExistingMySqlTable(databaseName, dbAccessor, sb)
        Else
            CreateMySqlTable(databaseName, dbAccessor, sb)

            sb.AppendLine("Finished running database checker.<hr><br>")
        End If

        Return sb.ToString
    End Function

    Private Function CreateSqlLiteColumnCreationLine(ByVal argColumn As ColNameSqlType) As String
        Dim sb As New System.Text.StringBuilder
        sb.Append(String.Format(" `{0}` ", argColumn.ColumnName))

        'Append the type
        Select Case argColumn.ColumnType
            Case ColumnTypes.SqlBoolAsInt
                sb.Append(" INTEGER")


            Case ColumnTypes.SqlBoolAsString
                sb.Append(" TEXT")

            Case ColumnTypes.SqlChar
                sb.Append(" TEXT")

            Case ColumnTypes.SqlDateTime
                sb.Append(" TEXT")

            Case ColumnTypes.SqlDouble
                sb.Append(" INTEGER")

            Case ColumnTypes.SqlInteger
                sb.Append(" INTEGER")

            Case ColumnTypes.SqlText
                sb.Append(SqlMysql_CreateColAsText)

            Case ColumnTypes.SqlTinyInt
                sb.Append(" TEXT")

            Case ColumnTypes.SqlVarChar
                sb.Append(" TEXT")

            Case ColumnTypes.SqlUnixTimestamp
                sb.Append(" INTEGER")
        End Select

        'Add the default value, if it exists
        If argColumn.ColumnDefaultValue IsNot Nothing Then
            sb.Append(String.Format(" DEFAULT ('{0}')  ", StringUtilities.EscapeStringForSql(argColumn.ColumnDefaultValue)))

        End If

        'Add the not null field if its given
        If argColumn.GetIfFlagIsSet(ColumnFlags.FlagNotNull) = True Then
            sb.Append(" NOT NULL ")
        End If

        'Finally, add the extra column text if the auto increment flag is set.
        If argColumn.GetIfFlagIsSet(ColumnFlags.FlagAutoIncrement) = True Then
            sb.Append(" NULL")
        End If

        Return sb.ToString
    End Function

    Public Sub CreateSqlLiteTable(ByVal dbAccessor As IDatabaseAccessor, Optional ByVal treatTimeAsUnixEpoch As Boolean = False)
        Dim sb As New Text.StringBuilder

        Dim isFirst As Boolean = False

        Dim primaryKeyList As New List(Of String)
        ' IF NOT EXISTS makes a repeated call do nothing when the table is already there.
        sb.AppendLine(String.Format("CREATE TABLE IF NOT EXISTS `{0}` ( ", m_sTableName))

        For Each col As ColNameSqlType In m_ColumnMappings
            If isFirst Then
                sb.AppendLine(",")
            End If

            sb.Append(CreateSqlLiteColumnCreationLine(col))

            If col.GetIfFlagIsSet(ColumnFlags.FlagPrimaryKey) = True Then
                primaryKeyList.Add(col.ColumnName)
            End If

            isFirst = True
        Next

        If primaryKeyList.Count > 0 Then
            sb.AppendLine(",")

            sb.Append(" PRIMARY KEY (")

            isFirst = False
            For Each pk As String In primaryKeyList
                If isFirst Then
                    sb.Append(",")
                End If
                sb.Append(String.Format("`{0}`", pk))
                isFirst = True
            Next

            sb.Append(")")
        End If

        sb.AppendLine()

        sb.Append(SqlLite_CreateTableCommonEnd)

        dbAccessor.SetSql(sb.ToString)
    End Sub

    ''' <summary>
    ''' This will updat ethe existing table for any new columns or new changes in the 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ValidateExistingSqlLiteTable(ByVal dbAccessor As IDatabaseAccessor)
        Dim sql As String
        Dim exists As Boolean

        Using ds As DataSet = dbAccessor.GetDataSet(String.Format(Sql_RetrieveColumnInformation, m_sTableName))
            For Each col As ColNameSqlType In m_ColumnMappings
                exists = False
                'Here we want to see if the index exists or not.
                For Each dc As DataColumn In ds.Tables(0).Columns
                    ' Here the existing names come from the result's column headers, not from its
                    ' rows as in the MySQL check.
                    If dc.ColumnName.ToLower = col.ColumnName.ToLower Then
                        exists = True
                        Exit For
                    End If
                Next

                'If we can't find the column name in the list of columns that exist, add it to the database.
                If exists = False Then
                    ' SQLite columns are added with the same add-column format string as MySQL.
                    sql = String.Format(SqlMysql_AddColumnToTable, m_sTableName, CreateSqlLiteColumnCreationLine(col))
                    dbAccessor.SetSql(sql)

                End If
            Next
        End Using

    End Sub

    Public Sub EnsureSqlLiteDatabaseIsUpToDate(ByVal dbAccessor As IDatabaseAccessor)
        Dim dataExists As Boolean = False
        Dim sql As String = String.Format(Sql_RetrieveDBTable, m_sTableName)

        Using ds As DataSet = dbAccessor.GetDataSet(sql)
            If ds IsNot Nothing Then
                ' As with MySQL, the table counts as present only when the lookup returns a row.
                If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    dataExists = True
                End If
            End If
        End Using

        If dataExists Then
            ValidateExistingSqlLiteTable(dbAccessor)
        Else
            CreateSqlLiteTable(dbAccessor, False)
        End If

    End Sub
#End Region

#End Region

End Class
End Namespace
