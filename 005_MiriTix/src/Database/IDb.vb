' Defines the database access contract: callers pass SQL text, or an IParameterizedQuery from the
' imported namespace, and get back affected counts, single values, DataSets, Hashtables or
' ArrayLists. Open reports success as a Boolean and pairs with Close around query calls.
Imports EvvaLin.Interfaces

Namespace Database
    Public Interface IDb
        Property ServerName As String

        Function ExecuteNonQuery(sql As String, Optional IsLongQuery As Boolean = False) As Integer

        Function Execute(sql As String, Optional IsLongQuery As Boolean = False) As Integer

        Function GetValue(sql As String, Optional NotFoundValue As String = "-9999", Optional IsLongQuery As Boolean = False) As String

        Function ExecuteDataSet(sql As String, Optional IsLongQuery As Boolean = False) As DataSet

        ''' <summary>
        ''' Of the query members, only ExecuteScalar and ParameterizedQuery lack the IsLongQuery
        ''' flag, which every other one defaults to False.
        ''' </summary>
        Function ExecuteScalar(sql As String) As Object

        Function ExecuteDataTable(sql As String, Optional IsLongQuery As Boolean = False) As DataSet

        Function Open() As Boolean

        Sub Close()

        Function GetRowsTable(sql As String, Optional IsLongQuery As Boolean = False) As Hashtable

        Function GetValues(sql As String, Optional IsLongQuery As Boolean = False) As ArrayList

        Function ExecuteSQLL(sql As String, Optional IsLongQuery As Boolean = False) As Integer

        ''' <summary>
        ''' Binary data goes in byteData under paramName rather than in the SQL text.
        ''' </summary>
        Sub CommandExecute(sql As String, paramName As String, byteData As Byte(), Optional IsLongQuery As Boolean = False)

        Sub ParameterizedNonQuery(stmt As IParameterizedQuery, Optional IsLongQuery As Boolean = False)

        Function ParameterizedQuery(statement As IParameterizedQuery) As DataSet

        Function ParameterizedScalarQuery(statement As IParameterizedQuery, Optional IsLongQuery As Boolean = False) As String
    End Interface
End Namespace
