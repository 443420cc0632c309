Imports System.Configuration
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The connector for Microsoft SQL Server, in plain ADO.NET. The provider is taken from
''' System.Data.Common.DbProviderFactories under the invariant name in the appSettings key
''' "SqlServerProvider" (System.Data.SqlClient when the key is absent), so that another provider
''' that speaks T-SQL can be named in an application's config.
''' </summary>
Public Class SQLServer
    Implements iDatabaseInterface

    Private Const DEFAULT_PROVIDER As String = "System.Data.SqlClient"

    Private _sIPAddress As String = ""
    Private _sPortNo As String = ""
    Private _sDatabaseName As String = ""
    Private _sUserName As String = ""
    Private _sPassword As String = ""

    Private _fctFactory As DbProviderFactory
    Private _cnConnection As DbConnection
    Private _trnTransaction As DbTransaction
    ' Nesting depth of BeginTransaction, as SQL Server's @@TRANCOUNT: only the outermost commit
    ' commits, and a rollback at any depth rolls everything back.
    Private _iTranCount As Integer
    Private _exError As Exception
    Private _lRecordsAffected As Long
    Private _bBypassSafetyChecks As Boolean
    Private _eSQLVersion As EnumSQLVersion = EnumSQLVersion.sqlUnknown

#Region "Connection"

    Public ReadOnly Property IPAddress As String
        Get
            Return _sIPAddress
        End Get
    End Property

    Public ReadOnly Property PortNo As String
        Get
            Return _sPortNo
        End Get
    End Property

    Public ReadOnly Property DatabaseName As String Implements iDatabaseInterface.DatabaseName
        Get
            Return _sDatabaseName
        End Get
    End Property

    Public ReadOnly Property UserName As String
        Get
            Return _sUserName
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return _sPassword
        End Get
    End Property

    ''' <summary>
    ''' Keeps the server, port (empty or 0 for the default), database and login, and opens the
    ''' connection. With no user name the connection uses Windows authentication.
    ''' </summary>
    Public Function OpenConnection(ByVal sIPAddress As String, ByVal sPortNo As String, ByVal sDatabaseName As String, ByVal sUserName As String, ByVal sPassword As String) As Boolean
        CloseDatabase()
        _sIPAddress = If(sIPAddress, "")
        _sPortNo = If(sPortNo, "")
        _sDatabaseName = If(sDatabaseName, "")
        _sUserName = If(sUserName, "")
        _sPassword = If(sPassword, "")
        _eSQLVersion = EnumSQLVersion.sqlUnknown
        Return OpenConnection()
    End Function

    ''' <summary>
    ''' Opens the connection with the details already kept (for example by Clone). True when it
    ''' is open.
    ''' </summary>
    Public Function OpenConnection() As Boolean Implements iDatabaseInterface.OpenConnection
        If ConnectionStatus = ConnectStatusType.Connected Then Return True
        Try
            Dim sProvider As String = ConfigurationManager.AppSettings("SqlServerProvider")
            If String.IsNullOrEmpty(sProvider) Then sProvider = DEFAULT_PROVIDER
            _fctFactory = DbProviderFactories.GetFactory(sProvider)
            _cnConnection = _fctFactory.CreateConnection()
            _cnConnection.ConnectionString = BuildConnectionString()
            _cnConnection.Open()
            Return True
        Catch ex As Exception
            _exError = ex
            If _cnConnection IsNot Nothing Then _cnConnection.Dispose()
            _cnConnection = Nothing
            Return False
        End Try
    End Function

    Private Function BuildConnectionString() As String
        Dim csbBuilder As New DbConnectionStringBuilder()
        FillConnectionString(csbBuilder)
        Return csbBuilder.ConnectionString
    End Function

    Private Sub FillConnectionString(ByVal csbBuilder As DbConnectionStringBuilder)
        If _sPortNo = "" OrElse _sPortNo = "0" Then
            csbBuilder("Data Source") = _sIPAddress
        Else
            csbBuilder("Data Source") = _sIPAddress & "," & _sPortNo
        End If
        csbBuilder("Initial Catalog") = _sDatabaseName
        If _sUserName <> "" Then
            csbBuilder("User ID") = _sUserName
            csbBuilder("Password") = _sPassword
        Else
            csbBuilder("Integrated Security") = "True"
        End If
    End Sub

    ''' <summary>
    ''' Closes the connection. A transaction still open is rolled back, as the server does when
    ''' a connection ends.
    ''' </summary>
    Public Sub CloseDatabase() Implements iDatabaseInterface.CloseDatabase
        Try
            If _trnTransaction IsNot Nothing Then _trnTransaction.Rollback()
        Catch ex As Exception
            If _exError Is Nothing Then _exError = ex
        End Try
        _trnTransaction = Nothing
        _iTranCount = 0
        If _cnConnection IsNot Nothing Then
            _cnConnection.Dispose()
            _cnConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A new connector with the same server, database and login, not yet opened.
    ''' </summary>
    Public Function Clone() As iDatabaseInterface Implements iDatabaseInterface.Clone
        Dim dbcClone As New SQLServer
        dbcClone._sIPAddress = _sIPAddress
        dbcClone._sPortNo = _sPortNo
        dbcClone._sDatabaseName = _sDatabaseName
        dbcClone._sUserName = _sUserName
        dbcClone._sPassword = _sPassword
        Return dbcClone
    End Function

    Public ReadOnly Property ConnectionStatus As ConnectStatusType Implements iDatabaseInterface.ConnectionStatus
        Get
            If _cnConnection IsNot Nothing AndAlso _cnConnection.State = ConnectionState.Open Then Return ConnectStatusType.Connected
            Return ConnectStatusType.Closed
        End Get
    End Property

    Public Function GetDatabaseType() As String Implements iDatabaseInterface.GetDatabaseType
        Return "SQL Server"
    End Function

    ''' <summary>
    ''' A new, closed OLE DB connection (provider SQLOLEDB) to the same database and login.
    ''' </summary>
    Public Function GetNewConnection() As OleDb.OleDbConnection Implements iDatabaseInterface.GetNewConnection
        Dim csbBuilder As New DbConnectionStringBuilder()
        csbBuilder("Provider") = "SQLOLEDB"
        FillConnectionString(csbBuilder)
        Return New OleDb.OleDbConnection(csbBuilder.ConnectionString)
    End Function

    ''' <summary>
    ''' A new, closed SqlClient connection to the same database and login, outside the
    ''' connector's transaction.
    ''' </summary>
    Public Function GetSqlConnection() As SqlClient.SqlConnection Implements iDatabaseInterface.GetSqlConnection
        Return New SqlClient.SqlConnection(BuildConnectionString())
    End Function

    ''' <summary>
    ''' The server's release, read once per connection from SERVERPROPERTY('ProductVersion').
    ''' sqlUnknown when it can't be read or isn't listed.
    ''' </summary>
    Public ReadOnly Property SQLServerVersion As EnumSQLVersion Implements iDatabaseInterface.SQLServerVersion
        Get
            If _eSQLVersion = EnumSQLVersion.sqlUnknown Then
                Dim oVersion As Object = GetScalar("SELECT CAST(SERVERPROPERTY('ProductVersion') AS NVARCHAR(128))")
                Dim iMajor As Integer
                If oVersion IsNot Nothing AndAlso Integer.TryParse(oVersion.ToString.Split("."c)(0), iMajor) AndAlso [Enum].IsDefined(GetType(EnumSQLVersion), iMajor) Then
                    _eSQLVersion = CType(iMajor, EnumSQLVersion)
                End If
            End If
            Return _eSQLVersion
        End Get
    End Property

    ''' <summary>
    ''' The isolation level the server reports for this session: read (un)committed, snapshot,
    ''' or Undefined for any other level or when it can't be read.
    ''' </summary>
    Public ReadOnly Property SQLIsolation As EnumSQLIsolation Implements iDatabaseInterface.SQLIsolation
        Get
            Dim oLevel As Object = GetScalar("SELECT transaction_isolation_level FROM sys.dm_exec_sessions WHERE session_id = @@SPID")
            If oLevel Is Nothing Then Return EnumSQLIsolation.SQLIsolation_Undefined
            Select Case CInt(oLevel)
                Case 1, 2
                    Return EnumSQLIsolation.SQLIsolation_Committed
                Case 5
                    Return EnumSQLIsolation.SQLIsolation_Snapshot
                Case Else
                    Return EnumSQLIsolation.SQLIsolation_Undefined
            End Select
        End Get
    End Property

#End Region

#Region "Errors"

    ''' <summary>
    ''' The exception of the last failed call, kept until the next failure or ClearErrorException.
    ''' </summary>
    Public Function GetErrorException() As Exception Implements iDatabaseInterface.GetErrorException
        Return _exError
    End Function

    Public Sub ClearErrorException() Implements iDatabaseInterface.ClearErrorException
        _exError = Nothing
    End Sub

#End Region

#Region "Literals"

    ''' <summary>
    ''' A T-SQL Unicode string literal: quotes doubled, for example O'Brien gives N'O''Brien'.
    ''' Nothing gives N'' (as an empty String); DBNull gives NULL.
    ''' </summary>
    Public Function Str2SQL(ByVal oValue As Object) As String Implements iDatabaseInterface.Str2SQL
        If oValue Is Nothing Then Return "N''"
        If TypeOf oValue Is DBNull Then Return "NULL"
        Return "N'" & CStr(oValue).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' A T-SQL date and time literal in ISO 8601 ('yyyy-MM-ddTHH:mm:ss.fff'), which the server
    ''' reads the same whatever its language. Nothing, DBNull, an empty string and an unset Date
    ''' (Date.MinValue) give NULL.
    ''' </summary>
    Public Function Date2SQL(ByVal oDate As Object) As String Implements iDatabaseInterface.Date2SQL
        If oDate Is Nothing OrElse TypeOf oDate Is DBNull Then Return "NULL"
        If TypeOf oDate Is String AndAlso CStr(oDate).Trim = "" Then Return "NULL"
        Dim dteDate As Date = CDate(oDate)
        If dteDate = Date.MinValue Then Return "NULL"
        Return "'" & dteDate.ToString("yyyy-MM-dd\THH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' A string literal for a DataView RowFilter: single quotes, quotes doubled.
    ''' </summary>
    Public Function Str2RowFilter(ByVal sValue As String) As String Implements iDatabaseInterface.Str2RowFilter
        Return "'" & If(sValue, "").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' A date literal for a DataView RowFilter: #MM/dd/yyyy HH:mm:ss#.
    ''' </summary>
    Public Function Date2RowFilter(ByVal dteDate As Date) As String Implements iDatabaseInterface.Date2RowFilter
        Return "#" & dteDate.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#"
    End Function

    ''' <summary>
    ''' A column expression that takes sFieldName from sMLTable when the caller's LEFT JOIN found
    ''' a translation row, and from sDefaultTable otherwise, named sFieldAlias when given.
    ''' </summary>
    Public Function GetSQL_MLField(ByVal sFieldName As String, ByVal sDefaultTable As String, ByVal sMLTable As String, Optional ByVal sFieldAlias As String = "") As String Implements iDatabaseInterface.GetSQL_MLField
        Dim sReturn As String = " CASE WHEN [" & sMLTable & "].ID IS NULL THEN [" & sDefaultTable & "].[" & sFieldName & "] ELSE [" & sMLTable & "].[" & sFieldName & "] END "
        If sFieldAlias <> "" Then sReturn &= "AS [" & sFieldAlias & "] "
        Return sReturn
    End Function

#End Region

#Region "Reading"

    ''' <summary>
    ''' Runs the query (inside the open transaction, if any) and returns its result sets, or
    ''' Nothing when it fails. hshParameters passes values as ExecSQL does.
    ''' </summary>
    Public Function GetDataSet(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As DataSet Implements iDatabaseInterface.GetDataSet
        Try
            Using cmdCommand As DbCommand = NewCommand(sSQL)
                AddParameters(cmdCommand, hshParameters, Nothing, Nothing)
                Using dadAdapter As DbDataAdapter = _fctFactory.CreateDataAdapter()
                    dadAdapter.SelectCommand = cmdCommand
                    Dim dtsResult As New DataSet
                    dadAdapter.Fill(dtsResult)
                    Return dtsResult
                End Using
            End Using
        Catch ex As Exception
            _exError = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The first result set of the query, or Nothing when it fails.
    ''' </summary>
    Public Function GetDataTable(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As DataTable Implements iDatabaseInterface.GetDataTable
        Dim dtsResult As DataSet = GetDataSet(sSQL, hshParameters)
        If dtsResult Is Nothing OrElse dtsResult.Tables.Count = 0 Then Return Nothing
        ' The table is taken out of its data set, so callers can add it to a data set of their own.
        Dim dtaResult As DataTable = dtsResult.Tables(0)
        dtsResult.Tables.Remove(dtaResult)
        Return dtaResult
    End Function

    ''' <summary>
    ''' A view of the first result set of the query, or Nothing when it fails. Its table stays in
    ''' its data set: callers read dtvView.Table.DataSet.
    ''' </summary>
    Public Function GetDataView(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As DataView Implements iDatabaseInterface.GetDataView
        Dim dtsResult As DataSet = GetDataSet(sSQL, hshParameters)
        If dtsResult Is Nothing OrElse dtsResult.Tables.Count = 0 Then Return Nothing
        Return New DataView(dtsResult.Tables(0))
    End Function

    ''' <summary>
    ''' True when the first table of the data set has no rows, False when it has rows, Error when
    ''' there is no data set or table (a failed query; GetErrorException tells why).
    ''' </summary>
    Public Function DatasetIsEmpty(ByVal dtsDataSet As DataSet) As TrueFalseErrorType Implements iDatabaseInterface.DatasetIsEmpty
        If dtsDataSet Is Nothing OrElse dtsDataSet.Tables.Count = 0 Then
            If _exError Is Nothing Then _exError = New InvalidOperationException("There is no result to check: the query returned no data set.")
            Return TrueFalseErrorType.Error
        End If
        If dtsDataSet.Tables(0).Rows.Count = 0 Then Return TrueFalseErrorType.True
        Return TrueFalseErrorType.False
    End Function

    Private Function GetScalar(ByVal sSQL As String) As Object
        Try
            Using cmdCommand As DbCommand = NewCommand(sSQL)
                Dim oResult As Object = cmdCommand.ExecuteScalar()
                If oResult Is Nothing OrElse TypeOf oResult Is DBNull Then Return Nothing
                Return oResult
            End Using
        Catch ex As Exception
            _exError = ex
            Return Nothing
        End Try
    End Function

    Private Function NewCommand(ByVal sSQL As String) As DbCommand
        If ConnectionStatus <> ConnectStatusType.Connected Then Throw New InvalidOperationException("The connection to the database is not open.")
        Dim cmdCommand As DbCommand = _cnConnection.CreateCommand()
        cmdCommand.CommandText = sSQL
        cmdCommand.Transaction = _trnTransaction
        Return cmdCommand
    End Function

#End Region

#Region "Writing"

    ''' <summary>
    ''' Runs the statements, inside the open transaction if any. Each key of hshParameters is the
    ''' placeholder written in the SQL ("?" or a name such as "@Image"), and its value is passed
    ''' as a parameter in that place. False when it fails.
    ''' </summary>
    Public Function ExecSQL(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As Boolean Implements iDatabaseInterface.ExecSQL
        Return Execute(sSQL, hshParameters, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' As ExecSQL; eDbType (and eOleDbType, on an OLE DB provider) set the type of the parameters.
    ''' Statements run between BeginTransaction and CommitTransaction/RollbackTransaction are
    ''' kept or undone together.
    ''' </summary>
    Public Function ExecTransaction(ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing, Optional ByVal eDbType As DbType? = Nothing, Optional ByVal eOleDbType As OleDb.OleDbType? = Nothing) As Boolean Implements iDatabaseInterface.ExecTransaction
        Return Execute(sSQL, hshParameters, eDbType, eOleDbType)
    End Function

    Private Function Execute(ByVal sSQL As String, ByVal hshParameters As Hashtable, ByVal eDbType As DbType?, ByVal eOleDbType As OleDb.OleDbType?) As Boolean
        Try
            CheckSafety(sSQL)
            Using cmdCommand As DbCommand = NewCommand(sSQL)
                AddParameters(cmdCommand, hshParameters, eDbType, eOleDbType)
                _lRecordsAffected = cmdCommand.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            _exError = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each key of hshParameters is the placeholder written in the SQL ("?" or a name such as
    ''' "@Image"), and its value is passed as a parameter in that place.
    ''' </summary>
    Private Shared Sub AddParameters(ByVal cmdCommand As DbCommand, ByVal hshParameters As Hashtable, ByVal eDbType As DbType?, ByVal eOleDbType As OleDb.OleDbType?)
        If hshParameters Is Nothing Then Exit Sub
        Dim iParameter As Integer = 0
        For Each dePair As DictionaryEntry In hshParameters
            Dim sPlaceholder As String = CStr(dePair.Key)
            Dim sName As String = sPlaceholder
            If Not sPlaceholder.StartsWith("@") Then
                sName = "@prm" & iParameter
                cmdCommand.CommandText = ReplacePlaceholder(cmdCommand.CommandText, sPlaceholder, sName)
            End If
            Dim prmParameter As DbParameter = cmdCommand.CreateParameter()
            prmParameter.ParameterName = sName
            prmParameter.Value = If(dePair.Value, DBNull.Value)
            If eDbType.HasValue Then prmParameter.DbType = eDbType.Value
            If eOleDbType.HasValue AndAlso TypeOf prmParameter Is OleDb.OleDbParameter Then CType(prmParameter, OleDb.OleDbParameter).OleDbType = eOleDbType.Value
            cmdCommand.Parameters.Add(prmParameter)
            iParameter += 1
        Next
    End Sub

    ' Puts sName where sPlaceholder stands in the SQL, leaving string literals and [identifiers] alone.
    Private Shared Function ReplacePlaceholder(ByVal sSQL As String, ByVal sPlaceholder As String, ByVal sName As String) As String
        Dim stbResult As New StringBuilder
        Dim cClosing As Char = Nothing
        Dim i As Integer = 0
        While i < sSQL.Length
            Dim c As Char = sSQL(i)
            If cClosing <> Nothing Then
                If c = cClosing Then cClosing = Nothing
            ElseIf c = "'"c Then
                cClosing = "'"c
            ElseIf c = "["c Then
                cClosing = "]"c
            ElseIf String.CompareOrdinal(sSQL, i, sPlaceholder, 0, sPlaceholder.Length) = 0 Then
                stbResult.Append(sName)
                i += sPlaceholder.Length
                Continue While
            End If
            stbResult.Append(c)
            i += 1
        End While
        Return stbResult.ToString
    End Function

    ''' <summary>
    ''' While False (the default), statements that drop or empty a whole permanent table or
    ''' drop a database are refused. Set True only around trusted maintenance scripts.
    ''' </summary>
    Public Property BypassSafetyChecks As Boolean Implements iDatabaseInterface.BypassSafetyChecks
        Get
            Return _bBypassSafetyChecks
        End Get
        Set(ByVal value As Boolean)
            _bBypassSafetyChecks = value
        End Set
    End Property

    Private Shared ReadOnly _rgxUnsafe As New Regex("\bDROP\s+DATABASE\b|\b(DROP\s+TABLE\s+(IF\s+EXISTS\s+)?|TRUNCATE\s+TABLE\s+)(?!\[?#)", RegexOptions.IgnoreCase)

    Private Sub CheckSafety(ByVal sSQL As String)
        If _bBypassSafetyChecks Then Exit Sub
        Dim sCode As String = Regex.Replace(sSQL, "'([^']|'')*'", "''")
        If _rgxUnsafe.IsMatch(sCode) Then Throw New InvalidOperationException("The statement drops or truncates a table or database; it runs only with BypassSafetyChecks set.")
    End Sub

    ''' <summary>
    ''' The last identity value inserted on this connection (@@IDENTITY), or 0 when there is none
    ''' or the query fails.
    ''' </summary>
    Public Function Identity() As Long Implements iDatabaseInterface.Identity
        Dim oResult As Object = GetScalar("SELECT @@IDENTITY")
        If oResult Is Nothing Then Return 0
        Return CLng(oResult)
    End Function

    ''' <summary>
    ''' The identity of the last insert. Each statement runs in its own batch, so the session's
    ''' last identity (as Identity) is the one the caller's batch inserted.
    ''' </summary>
    Public ReadOnly Property ScopeIdentity As Long Implements iDatabaseInterface.ScopeIdentity
        Get
            Return Identity()
        End Get
    End Property

    ''' <summary>
    ''' Rows changed by the last ExecSQL/ExecTransaction (-1 when the statements report none).
    ''' </summary>
    Public ReadOnly Property RecordsAffected As Long Implements iDatabaseInterface.RecordsAffected
        Get
            Return _lRecordsAffected
        End Get
    End Property

#End Region

#Region "Transactions"

    ''' <summary>
    ''' Opens a transaction, or goes one level deeper in the one already open.
    ''' </summary>
    Public Function BeginTransaction() As Boolean Implements iDatabaseInterface.BeginTransaction
        Try
            If _iTranCount = 0 Then
                If ConnectionStatus <> ConnectStatusType.Connected Then Throw New InvalidOperationException("The connection to the database is not open.")
                _trnTransaction = _cnConnection.BeginTransaction()
            End If
            _iTranCount += 1
            Return True
        Catch ex As Exception
            _exError = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Commits at the outermost level; an inner level only closes itself. False (error kept)
    ''' when no transaction is open or the commit fails.
    ''' </summary>
    Public Function CommitTransaction() As Boolean Implements iDatabaseInterface.CommitTransaction
        Try
            If _iTranCount = 0 Then Throw New InvalidOperationException("There is no open transaction to commit.")
            _iTranCount -= 1
            If _iTranCount = 0 Then
                Dim trnTransaction As DbTransaction = _trnTransaction
                _trnTransaction = Nothing
                Try
                    trnTransaction.Commit()
                Catch
                    Try
                        trnTransaction.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End If
            Return True
        Catch ex As Exception
            _exError = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Undoes everything done since the outermost BeginTransaction. False when no transaction
    ''' is open; the error kept from the failure that led here stays.
    ''' </summary>
    Public Function RollbackTransaction() As Boolean Implements iDatabaseInterface.RollbackTransaction
        If _iTranCount = 0 Then Return False
        Dim trnTransaction As DbTransaction = _trnTransaction
        _iTranCount = 0
        _trnTransaction = Nothing
        Try
            trnTransaction.Rollback()
            Return True
        Catch ex As Exception
            If _exError Is Nothing Then _exError = ex
            Return False
        End Try
    End Function

    Public Function IsInTransaction() As Boolean Implements iDatabaseInterface.IsInTransaction
        Return _iTranCount > 0
    End Function

#End Region

End Class
