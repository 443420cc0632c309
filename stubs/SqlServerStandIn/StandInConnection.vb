' Stands in for System.Data.SqlClient.SqlConnection: a connection to a SQL Server database, here the
' SQLite file named by the connection string's "Initial Catalog" (Data Source, user and password are ignored).
' SQL Server locks rows, so a second connection may write while the first holds a transaction (as
' DBConnector's Clone does); SQLite locks the whole file. So the connections of this process to one
' file share one SQLite connection (StandInDatabase): a transaction begun while another is open on the
' file is a SAVEPOINT inside it, and every connection sees and writes the same data.

Public Class StandInConnection
    Inherits DbConnection

    Private _sConnectionString As String = ""
    Private _sDataSource As String = ""
    Private _sDatabase As String = ""
    Private _dbShared As StandInDatabase

    Shared Sub New()
        For Each typ In {GetType(TSqlGetDate), GetType(TSqlNewId), GetType(TSqlSysDateTimeOffset), GetType(TSqlLen), GetType(TSqlDateAdd), GetType(TSqlDateDiff), GetType(TSqlConvert), GetType(TSqlRight), GetType(TSqlRegexp), GetType(TSqlRaisError),
                         GetType(TSqlCall), GetType(TSqlTable), GetType(TSqlVarSet), GetType(TSqlVarGet), GetType(TSqlAdd),
                         GetType(TSqlDatePart), GetType(TSqlYear), GetType(TSqlMonth), GetType(TSqlDay), GetType(TSqlStuff), GetType(TSqlDataLength), GetType(TSqlServerProperty), GetType(TSqlObjectProperty), GetType(TSqlStringAgg), GetType(TSqlAsDateOf)}
            SqliteFunction.RegisterFunction(typ)
        Next
        SqliteFunction.RegisterFunction(GetType(TSqlDecimalText))
        SqliteFunction.RegisterFunction(GetType(TSqlDateOfColumn))
    End Sub

    ''' <summary>The shared SQLite connection to the file, while this connection is open.</summary>
    Friend ReadOnly Property SharedDatabase As StandInDatabase
        Get
            Return _dbShared
        End Get
    End Property

    Friend ReadOnly Property Inner As SqliteConnection
        Get
            If _dbShared Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
            Return _dbShared.Sqlite
        End Get
    End Property

    Public Overrides Property ConnectionString As String
        Get
            Return _sConnectionString
        End Get
        Set(value As String)
            _sConnectionString = If(value, "")
            Dim csb As New DbConnectionStringBuilder With {.ConnectionString = _sConnectionString}
            _sDataSource = Setting(csb, "Data Source", "Server")
            _sDatabase = Setting(csb, "Initial Catalog", "Database")
        End Set
    End Property

    Private Shared Function Setting(csb As DbConnectionStringBuilder, ParamArray asKeys() As String) As String
        For Each sKey In asKeys
            If csb.ContainsKey(sKey) Then Return Convert.ToString(csb(sKey))
        Next
        Return ""
    End Function

    Public Overrides ReadOnly Property Database As String
        Get
            Return _sDatabase
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return _sDataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return SqliteConnection.SQLiteVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return If(_dbShared Is Nothing, ConnectionState.Closed, ConnectionState.Open)
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Dim bOpen As Boolean = _dbShared IsNot Nothing
        Close()
        _sDatabase = databaseName
        If bOpen Then Open()
    End Sub

    Public Overrides Sub Open()
        If _sDatabase = "" Then Throw New InvalidOperationException("The connection string names no Initial Catalog (the SQLite file).")
        If _dbShared IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
        _dbShared = StandInDatabase.Open(_sDatabase)
    End Sub

    Public Overrides Sub Close()
        If _dbShared Is Nothing Then Exit Sub
        _dbShared.Release()
        _dbShared = Nothing
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return New StandInTransaction(Me)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Close()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' One SQLite connection to a database file, shared by every StandInConnection of the process that is
''' open on that file, and closed when the last of them closes. It keeps the variables of the statement
''' running on it, for the SQLite functions that read and set T-SQL variables inside a statement.
''' </summary>
Friend Class StandInDatabase
    Private Shared ReadOnly _dicOpen As New Dictionary(Of String, StandInDatabase)(StringComparer.Ordinal)
    ''' <summary>The database whose SQLite connection is opening: its SQLite functions take it as their owner.</summary>
    <ThreadStatic> Friend Shared Opening As StandInDatabase

    Friend ReadOnly Sqlite As New SqliteConnection
    Private ReadOnly _sKey As String
    Private _iOpenCount As Integer
    ''' <summary>Open transactions (the first BEGIN, then savepoints), innermost last.</summary>
    Friend ReadOnly Transactions As New List(Of StandInTransaction)
    ''' <summary>The T-SQL variables of the statement that runs now (TSqlVarSet and TSqlVarGet use them).</summary>
    Friend Variables As Dictionary(Of String, Object)
    ''' <summary>The declared type of each variable, as last declared (DECLARE @v type).</summary>
    Friend ReadOnly VariableTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The value as the variable holds it, as SQL Server converts on assignment (DECLARE, SET, SELECT @v =, FETCH INTO):
    ''' a number with a fraction in a whole-number type loses it (1.0 from a DECIMAL column in DECLARE @n INT is 1); a
    ''' whole number in a decimal type keeps a fraction in arithmetic (7 in DECIMAL(18,2), divided by 2, is 3.5) and is
    ''' rounded to the type's places (a whole number for none).
    ''' </summary>
    Friend Function AsDeclared(sVariable As String, oValue As Object) As Object
        Dim sType As String = Nothing
        If TSqlDates.IsNull(oValue) OrElse Not VariableTypes.TryGetValue(sVariable, sType) Then Return oValue
        If Not (TypeOf oValue Is Long OrElse TypeOf oValue Is Integer OrElse TypeOf oValue Is Double OrElse TypeOf oValue Is Decimal OrElse TypeOf oValue Is Single) Then Return oValue
        Dim asType = sType.ToUpperInvariant().Replace(" ", "").Split({"("c, ","c, ")"c}, StringSplitOptions.RemoveEmptyEntries)
        If asType.Length = 0 Then Return oValue
        Select Case asType(0)
            Case "INT", "BIGINT", "SMALLINT", "TINYINT"
                Return CLng(Math.Truncate(Convert.ToDouble(oValue, Globalization.CultureInfo.InvariantCulture)))
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY"
                Dim iScale As Integer = If(asType(0).EndsWith("MONEY"), 4, If(asType.Length > 2, CInt(asType(2)), 0))
                Dim dblValue As Double = Math.Round(Convert.ToDouble(oValue, Globalization.CultureInfo.InvariantCulture), iScale, MidpointRounding.AwayFromZero)
                If iScale = 0 Then Return CLng(dblValue)
                Return dblValue
            Case "FLOAT", "REAL"
                Return Convert.ToDouble(oValue, Globalization.CultureInfo.InvariantCulture)
        End Select
        Return oValue
    End Function
    Private _iSavepoint As Integer

    Private Sub New(sFile As String)
        _sKey = sFile
        ' GUIDs as text, so that they compare with the quoted GUIDs in the given SQL.
        Sqlite.ConnectionString = "Data Source=" & sFile & ";Version=3;BinaryGUID=False;Default Timeout=30"
    End Sub

    Friend Shared Function Open(sFile As String) As StandInDatabase
        Dim sKey As String = IO.Path.GetFullPath(sFile)
        SyncLock _dicOpen
            Dim db As StandInDatabase = Nothing
            If Not _dicOpen.TryGetValue(sKey, db) Then
                db = New StandInDatabase(sFile)
                Opening = db
                Try
                    db.Sqlite.Open()
                Finally
                    Opening = Nothing
                End Try
                ' The routines' table is there from the start, so that sys.objects can read it.
                db.Run(TSqlRoutines.RoutineTableDefinition)
                _dicOpen(sKey) = db
            End If
            db._iOpenCount += 1
            Return db
        End SyncLock
    End Function

    Friend Sub Release()
        SyncLock _dicOpen
            _iOpenCount -= 1
            If _iOpenCount > 0 Then Exit Sub
            _dicOpen.Remove(IO.Path.GetFullPath(_sKey))
            Sqlite.Dispose()
        End SyncLock
    End Sub

    Friend Function NextSavepoint() As String
        _iSavepoint += 1
        Return "standin_" & _iSavepoint
    End Function

    ''' <summary>The text of the function or procedure sName kept in [StandIn_Routines], or Nothing.</summary>
    Friend Function RoutineDefinition(sName As String) As String
        Using cmd = Sqlite.CreateCommand()
            cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = '" & TSqlRoutines.RoutineTable & "'"
            If Convert.ToInt64(cmd.ExecuteScalar()) = 0 Then Return Nothing
            cmd.CommandText = "SELECT [Definition] FROM [" & TSqlRoutines.RoutineTable & "] WHERE [Name] = @Name"
            cmd.Parameters.Add(New SqliteParameter("@Name", sName))
            Dim oDefinition As Object = cmd.ExecuteScalar()
            If oDefinition Is Nothing OrElse TypeOf oDefinition Is DBNull Then Return Nothing
            Return CStr(oDefinition)
        End Using
    End Function

    ''' <summary>The places of each column name that every table of the database declares decimal with the same places (MONEY: 2, as text shows it).</summary>
    Private _dicDecimalPlaces As Dictionary(Of String, Integer)
    Private _dicDateTimeColumns As Dictionary(Of String, Boolean)
    Private _lDecimalPlacesSchema As Long = -1

    ''' <summary>
    ''' The places with which SQL Server writes column sColumn as text: those of its DECIMAL(p, s) declaration, 2 for MONEY;
    ''' -1 where a table declares that name otherwise or the tables disagree.
    ''' </summary>
    Friend Function DecimalPlaces(sColumn As String) As Integer
        Using cmd = Sqlite.CreateCommand()
            cmd.CommandText = "PRAGMA schema_version"
            Dim lSchema As Long = Convert.ToInt64(cmd.ExecuteScalar())
            If lSchema <> _lDecimalPlacesSchema Then
                Dim dicPlaces As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                Dim dicDateTimes As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
                Dim lstTables As New List(Of String)
                cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table'"
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        lstTables.Add(rdr.GetString(0))
                    End While
                End Using
                For Each sTable In lstTables
                    cmd.CommandText = "PRAGMA table_info([" & sTable.Replace("]", "]]") & "])"
                    Using rdr = cmd.ExecuteReader()
                        While rdr.Read()
                            ' Declared as TSqlBatch.RewriteColumns writes it: DECIMAL REAL(18,4).
                            Dim sType As String = If(rdr.IsDBNull(2), "", rdr.GetString(2)).ToUpperInvariant()
                            Dim sTypeName As String = sType.Split({"("c, " "c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                            Dim asSize = If(sType.Contains("("), sType.Substring(sType.IndexOf("("c) + 1).TrimEnd(")"c, " "c).Split(","c), New String() {})
                            Dim iPlaces As Integer = -1
                            If sTypeName = "MONEY" OrElse sTypeName = "SMALLMONEY" Then
                                iPlaces = 2
                            ElseIf sTypeName = "DECIMAL" OrElse sTypeName = "NUMERIC" Then
                                iPlaces = If(asSize.Length > 1 AndAlso IsNumeric(asSize(1)), CInt(asSize(1)), 0)
                            End If
                            Dim iKept As Integer
                            Dim sName As String = rdr.GetString(1)
                            If dicPlaces.TryGetValue(sName, iKept) AndAlso iKept <> iPlaces Then iPlaces = -1
                            dicPlaces(sName) = iPlaces
                            Dim bDateTime As Boolean = sTypeName = "DATETIME" OrElse sTypeName = "DATETIME2" OrElse sTypeName = "SMALLDATETIME"
                            Dim bKept As Boolean
                            If dicDateTimes.TryGetValue(sName, bKept) Then bDateTime = bDateTime AndAlso bKept
                            dicDateTimes(sName) = bDateTime
                        End While
                    End Using
                Next
                _dicDecimalPlaces = dicPlaces
                _dicDateTimeColumns = dicDateTimes
                _lDecimalPlacesSchema = lSchema
            End If
        End Using
        Dim iResult As Integer
        If _dicDecimalPlaces.TryGetValue(sColumn, iResult) Then Return iResult
        Return -1
    End Function

    ''' <summary>
    ''' True where every table of the database that has a column sColumn declares it DATETIME (DATETIME2, SMALLDATETIME);
    ''' for a variable (@v), where it was last declared so.
    ''' </summary>
    Friend Function IsDateTimeColumn(sColumn As String) As Boolean
        If sColumn.StartsWith("@") Then
            Dim sType As String = Nothing
            If Not VariableTypes.TryGetValue(sColumn, sType) Then Return False
            Dim sWord As String = sType.Split({"("c, " "c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
            Return sWord IsNot Nothing AndAlso {"DATETIME", "DATETIME2", "SMALLDATETIME"}.Contains(sWord.ToUpperInvariant())
        End If
        DecimalPlaces(sColumn)
        Dim bResult As Boolean
        Return _dicDateTimeColumns.TryGetValue(sColumn, bResult) AndAlso bResult
    End Function

    ''' <summary>Runs one statement with no result on the shared connection.</summary>
    Friend Sub Run(sSql As String)
        Using cmd = Sqlite.CreateCommand()
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
