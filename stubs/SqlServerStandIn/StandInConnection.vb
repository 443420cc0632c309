' Stands in for System.Data.SqlClient.SqlConnection: a connection to a SQL Server database, here the
' SQLite file named by the connection string's "Initial Catalog" (Data Source, user and password are ignored).

Public Class StandInConnection
    Inherits DbConnection

    Private _sConnectionString As String = ""
    Private _sDataSource As String = ""
    Private _sDatabase As String = ""
    Friend ReadOnly Inner As New SqliteConnection

    Shared Sub New()
        For Each typ In {GetType(TSqlGetDate), GetType(TSqlSysDateTimeOffset), GetType(TSqlLen), GetType(TSqlDateAdd), GetType(TSqlDateDiff), GetType(TSqlConvert), GetType(TSqlRight), GetType(TSqlRegexp), GetType(TSqlRaisError)}
            SqliteFunction.RegisterFunction(typ)
        Next
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return _sConnectionString
        End Get
        Set(value As String)
            _sConnectionString = If(value, "")
            Dim csb As New DbConnectionStringBuilder With {.ConnectionString = _sConnectionString}
            _sDataSource = Setting(csb, "Data Source", "Server")
            _sDatabase = Setting(csb, "Initial Catalog", "Database")
            ' GUIDs as text, so that they compare with the quoted GUIDs in the given SQL.
            Inner.ConnectionString = "Data Source=" & _sDatabase & ";Version=3;BinaryGUID=False;Default Timeout=30"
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
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        _sDatabase = databaseName
        If Inner.State = ConnectionState.Open Then Inner.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Sub Open()
        If _sDatabase = "" Then Throw New InvalidOperationException("The connection string names no Initial Catalog (the SQLite file).")
        Inner.Open()
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return New StandInTransaction(Me, Inner.BeginTransaction())
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
