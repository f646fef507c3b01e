Namespace Scripting.Helpers
''' <summary>
''' The SQL text pieces SqlHelper builds its table statements from. The {n} places take table,
''' database and column names (identifiers, in backticks) or column lengths; no value goes in.
''' </summary>
Partial Public Class SqlHelper

    ' What SqlBoolAsString columns store; the ENUM column below allows exactly these two.
    Private Const True_ValuesForSql As String = "True"
    Private Const False_ValuesForSql As String = "False"

    ' MySQL column types, appended after the column name.
    Private Const SqlMysql_CreateColAsTinyIntUnsigned As String = " TINYINT(1) UNSIGNED"
    Private Const SqlMysql_CreateColAsEnum As String = " ENUM('" & True_ValuesForSql & "','" & False_ValuesForSql & "')"
    Private Const SqlMysql_CreateColAsChar As String = " CHAR({0})"
    Private Const SqlMysql_CreateColAsTimeStamp As String = " TIMESTAMP"
    Private Const SqlMysql_CreateColAsDouble As String = " DOUBLE"
    Private Const SqlMysql_CreateColAsInteger As String = " INT({0})"
    Private Const SqlMysql_CreateColAsText As String = " TEXT"
    Private Const SqlMysql_CreateColAsTinyInt As String = " TINYINT({0})"
    Private Const SqlMysql_CreateColAsVarchar As String = " VARCHAR({0})"

    ' CREATE TABLE parts: the key list and ")" follow the first; {0} index name, {1} its column list.
    Private Const SqlMysql_CreateTablePrimaryKey As String = " PRIMARY KEY ("
    Private Const SqlMysql_CreateTableIndexes As String = " INDEX `{0}` ({1})"

    ' {0} table: one row per column, the column name first.
    Private Const SqlMysql_RetrieveColumnInformation As String = "SHOW COLUMNS FROM `{0}`"
    ' {0} table, {1} column line; SQLite takes the same form.
    Private Const SqlMysql_AddColumnToTable As String = "ALTER TABLE `{0}` ADD {1}"
    ' {0} database, {1} table: rows only when the table is there (the accessor gives an empty set
    ' for a missing one).
    Private Const SqlMysql_RetrieveDBTable As String = "SHOW COLUMNS FROM `{1}` FROM `{0}`"

    ' Closes the SQLite CREATE TABLE.
    Private Const SqlLite_CreateTableCommonEnd As String = ")"
    ' {0} table: a result whose columns are the table's columns.
    Private Const Sql_RetrieveColumnInformation As String = "SELECT * FROM `{0}` LIMIT 1"
    ' {0} table: one row per column, none when the table is missing.
    Private Const Sql_RetrieveDBTable As String = "PRAGMA table_info(`{0}`)"

End Class
End Namespace
