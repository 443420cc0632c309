' Stands in for System.Data.SqlClient.SqlCommand: runs a T-SQL batch on SQLite. A single statement goes
' to SQLite as it is rewritten and its reader is passed through; a batch of several (DECLARE, SET @v = ...,
' INSERT, SELECT ..., IF ... ELSE ...) runs statement by statement, with the T-SQL variables handed to SQLite
' as parameters, and SQLite answering each IF's condition.

Public Class StandInCommand
    Inherits DbCommand

    Private _cnnConnection As StandInConnection
    Private _trnTransaction As StandInTransaction
    Private ReadOnly _prmParameters As New StandInParameterCollection

    Public Overrides Property CommandText As String = ""
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _cnnConnection
        End Get
        Set(value As DbConnection)
            _cnnConnection = CType(value, StandInConnection)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _prmParameters
        End Get
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _trnTransaction
        End Get
        Set(value As DbTransaction)
            _trnTransaction = CType(value, StandInTransaction)
        End Set
    End Property

    Public Overrides Sub Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New StandInParameter
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        ' As SqlCommand, a command with no text is refused.
        If String.IsNullOrEmpty(CommandText) Then Throw New InvalidOperationException("ExecuteNonQuery: CommandText property has not been initialized")
        Dim iAffected As Integer
        RunBatch(TSqlBatch.Parse(CommandText), iAffected)
        Return iAffected
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Dim ds As DataSet = RunBatch(TSqlBatch.Parse(CommandText), 0)
        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then Return ds.Tables(0).Rows(0)(0)
        Return Nothing
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Dim lstStatements = TSqlBatch.Parse(CommandText)
        If lstStatements.Count = 1 AndAlso lstStatements(0).Kind = StatementKind.Sql Then
            Return NewSqliteCommand(lstStatements(0).Sql, Nothing).ExecuteReader(behavior)
        End If
        Dim ds As DataSet = RunBatch(lstStatements, 0)
        If (behavior And CommandBehavior.CloseConnection) <> 0 Then _cnnConnection.Close()
        Return ds.CreateDataReader()
    End Function

    Private Function NewSqliteCommand(sSql As String, dicVariables As Dictionary(Of String, Object)) As SqliteCommand
        If _cnnConnection Is Nothing Then Throw New InvalidOperationException("The command has no connection.")
        Dim cmd As SqliteCommand = _cnnConnection.Inner.CreateCommand()
        cmd.CommandText = sSql
        cmd.CommandTimeout = CommandTimeout
        If _trnTransaction IsNot Nothing Then cmd.Transaction = _trnTransaction.Inner
        For Each prm As StandInParameter In _prmParameters
            Dim prmSqlite As New SqliteParameter(prm.SqliteName, If(prm.Value, DBNull.Value))
            If prm.DbTypeSet Then prmSqlite.DbType = prm.DbType
            cmd.Parameters.Add(prmSqlite)
        Next
        If dicVariables IsNot Nothing Then
            For Each kv In dicVariables
                cmd.Parameters.Add(New SqliteParameter(kv.Key, kv.Value))
            Next
        End If
        Return cmd
    End Function

    ''' <summary>Runs each statement in turn; the rows of each SELECT become a table of the result.</summary>
    Private Function RunBatch(lstStatements As List(Of TSqlStatement), ByRef iAffected As Integer) As DataSet
        Dim ds As New DataSet
        Dim dicVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        iAffected = -1
        RunStatements(lstStatements, ds, dicVariables, iAffected)
        Return ds
    End Function

    Private Sub RunStatements(lstStatements As List(Of TSqlStatement), ds As DataSet, dicVariables As Dictionary(Of String, Object), ByRef iAffected As Integer)
        For Each st In lstStatements
            Select Case st.Kind
                Case StatementKind.DeclareVariables, StatementKind.SetVariable
                    For Each kv In st.Variables
                        Dim oValue As Object = DBNull.Value
                        If kv.Value IsNot Nothing Then
                            Using cmd = NewSqliteCommand("SELECT " & kv.Value, dicVariables)
                                oValue = cmd.ExecuteScalar()
                            End Using
                        End If
                        dicVariables(kv.Key) = If(oValue, DBNull.Value)
                    Next
                Case StatementKind.Sql
                    Using cmd = NewSqliteCommand(st.Sql, dicVariables)
                        Using rdr = cmd.ExecuteReader()
                            If rdr.FieldCount > 0 Then
                                ds.Tables.Add(ReadTable(rdr, "Table" & If(ds.Tables.Count = 0, "", ds.Tables.Count.ToString())))
                            ElseIf rdr.RecordsAffected >= 0 Then
                                iAffected = Math.Max(iAffected, 0) + rdr.RecordsAffected
                            End If
                        End Using
                    End Using
                Case StatementKind.IfElse
                    ' SQLite answers the condition; the branch it picks runs.
                    Dim oHolds As Object
                    Using cmd = NewSqliteCommand(st.Sql, dicVariables)
                        oHolds = cmd.ExecuteScalar()
                    End Using
                    RunStatements(If(Convert.ToInt64(oHolds) = 1, st.ThenPart, st.ElsePart), ds, dicVariables, iAffected)
            End Select
        Next
    End Sub

    Private Shared Function ReadTable(rdr As SqliteDataReader, sName As String) As DataTable
        Dim tbl As New DataTable(sName)
        Dim bRow As Boolean = rdr.Read()
        For i As Integer = 0 To rdr.FieldCount - 1
            Dim typ As Type = rdr.GetFieldType(i)
            If typ Is Nothing OrElse typ Is GetType(DBNull) Then typ = GetType(Object)
            Dim sColumn As String = rdr.GetName(i)
            Dim sUnique As String = sColumn
            Dim iSuffix As Integer = 1
            While tbl.Columns.Contains(sUnique)
                sUnique = sColumn & iSuffix
                iSuffix += 1
            End While
            tbl.Columns.Add(sUnique, typ)
        Next
        While bRow
            Dim aoValues(rdr.FieldCount - 1) As Object
            rdr.GetValues(aoValues)
            tbl.Rows.Add(aoValues)
            bRow = rdr.Read()
        End While
        tbl.AcceptChanges()
        Return tbl
    End Function
End Class
