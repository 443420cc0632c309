''' <summary>
''' The connector that DBStructure reaches its database through (clsConnectionVars.dbcConnector).
''' No call throws: a failure answers False, Nothing, 0 or TrueFalseErrorType.Error and keeps its
''' exception for GetErrorException until the next failure or ClearErrorException.
''' </summary>
Public Interface iDatabaseInterface

    ' --- literals
    Function Str2SQL(ByVal oValue As Object) As String
    ''' <summary>
    ''' Date2SQL takes any Object, while Date2RowFilter takes a typed Date; the RowFilter pair is
    ''' for DataView filter expressions rather than SQL text.
    ''' </summary>
    Function Date2SQL(ByVal oDate As Object) As String
    Function Str2RowFilter(ByVal sValue As String) As String
    Function Date2RowFilter(ByVal dteDate As Date) As String
    Function GetSQL_MLField(ByVal sFieldName As String, ByVal sDefaultTable As String, ByVal sMLTable As String, Optional ByVal sFieldAlias As String = "") As String

    ' --- reading
    Function GetDataSet(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As DataSet
    Function GetDataTable(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As DataTable
    Function GetDataView(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As DataView
    ''' <summary>
    ''' Answers a three-way TrueFalseErrorType instead of a Boolean, so a caller can tell a failed
    ''' check apart from an empty result.
    ''' </summary>
    Function DatasetIsEmpty(ByVal dtsDataSet As DataSet) As TrueFalseErrorType

    ' --- writing
    Function ExecSQL(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As Boolean
    ''' <summary>
    ''' The DbType and OleDbType arguments are nullable and stay Nothing when not given.
    ''' </summary>
    Function ExecTransaction(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing, Optional ByVal eDbType As DbType? = Nothing, Optional ByVal eOleDbType As OleDb.OleDbType? = Nothing) As Boolean
    Function Identity() As Long
    ReadOnly Property ScopeIdentity As Long
    ReadOnly Property RecordsAffected As Long
    Property BypassSafetyChecks As Boolean

    ' --- transactions
    Function BeginTransaction() As Boolean
    ''' <summary>
    ''' Commit and rollback answer Boolean like BeginTransaction; IsInTransaction lets a caller
    ''' check for an open transaction before ending it.
    ''' </summary>
    Function CommitTransaction() As Boolean
    Function RollbackTransaction() As Boolean
    Function IsInTransaction() As Boolean

    ' --- errors
    Function GetErrorException() As Exception
    ''' <summary>
    ''' Clears the kept exception, so a later GetErrorException reports only a newer failure.
    ''' </summary>
    Sub ClearErrorException()

    ' --- connection
    Function OpenConnection() As Boolean
    Sub CloseDatabase()
    Function Clone() As iDatabaseInterface
    ReadOnly Property ConnectionStatus As ConnectStatusType
    ReadOnly Property DatabaseName As String
    Function GetDatabaseType() As String
    ''' <summary>
    ''' Gives an OleDb connection, while GetSqlConnection gives a SqlClient one.
    ''' </summary>
    Function GetNewConnection() As OleDb.OleDbConnection
    Function GetSqlConnection() As SqlClient.SqlConnection
    ReadOnly Property SQLServerVersion As EnumSQLVersion
    ReadOnly Property SQLIsolation As EnumSQLIsolation

End Interface
