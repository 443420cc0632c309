' Stands in for System.Data.SqlClient.SqlCommand: runs a T-SQL batch on SQLite, statement by statement
' (DECLARE, SET @v = ..., INSERT, SELECT ..., IF ... ELSE ..., WHILE, cursors), with the T-SQL variables handed to SQLite
' as parameters, and SQLite answering each IF's condition; the rows of each SELECT are a table of the result. EXEC of a procedure of the database runs its
' body (TSqlRoutines) in the batch, and CallFunction runs a scalar function's body for TSQL_CALL. An unqualified [column] in a
' join's ON clause is read against the tables joined so far, as SQL Server reads it (QualifyOnColumns).

Public Class StandInCommand
    Inherits DbCommand

    Private _cnnConnection As StandInConnection
    Private _trnTransaction As StandInTransaction
    ' A function's body, run by TSQL_CALL, has the shared database and no connection object.
    Private _dbDirect As StandInDatabase
    Private ReadOnly _prmParameters As New StandInParameterCollection
    ''' <summary>The batch's cursors by name: each its SELECT, and from OPEN its rows and the next row's number.</summary>
    Private ReadOnly _dicCursors As New Dictionary(Of String, StandInCursor)(StringComparer.OrdinalIgnoreCase)

    Private Class StandInCursor
        Public Sql As String
        Public Rows As List(Of Object())
        Public NextRow As Integer
    End Class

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
        RunBatch(ParseText(), iAffected)
        Return iAffected
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Dim ds As DataSet = RunBatch(ParseText(), 0)
        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then Return ds.Tables(0).Rows(0)(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' The rows are read whole and the SQLite command disposed before they are handed on: a SQLite statement
    ''' left to the garbage collector is finalized on another thread, which may wait for this connection while
    ''' a database function (TSQL_CALL) runs on it, and so deadlock.
    ''' </summary>
    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Dim ds As DataSet = RunBatch(ParseText(), 0)
        If (behavior And CommandBehavior.CloseConnection) <> 0 Then _cnnConnection.Close()
        Return ds.CreateDataReader()
    End Function

    ''' <summary>The SQLite database the command runs on.</summary>
    Private ReadOnly Property Database As StandInDatabase
        Get
            If _dbDirect IsNot Nothing Then Return _dbDirect
            If _cnnConnection Is Nothing Then Throw New InvalidOperationException("The command has no connection.")
            If _cnnConnection.SharedDatabase Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
            Return _cnnConnection.SharedDatabase
        End Get
    End Property

    Private Function ParseText() As List(Of TSqlStatement)
        Return TSqlBatch.Parse(CommandText, AddressOf Database.RoutineDefinition)
    End Function

    Private Function NewSqliteCommand(sSql As String, dicVariables As Dictionary(Of String, Object)) As SqliteCommand
        Dim db As StandInDatabase = Database
        Dim cmd As SqliteCommand = db.Sqlite.CreateCommand()
        cmd.CommandText = sSql
        cmd.CommandTimeout = CommandTimeout
        If _trnTransaction IsNot Nothing AndAlso _trnTransaction.Inner IsNot Nothing Then cmd.Transaction = _trnTransaction.Inner
        ' TSQL_SETVAR and TSQL_GETVAR work on the variables of the statement that runs.
        db.Variables = If(dicVariables, NewVariables())
        For Each prm As StandInParameter In _prmParameters
            Dim prmSqlite As New SqliteParameter(prm.SqliteName, If(prm.Value, DBNull.Value))
            If prm.DbTypeSet Then prmSqlite.DbType = prm.DbType
            ' A date goes in as the text that GETDATE and the rewritten date literals give, so that they compare.
            If TypeOf prm.Value Is DateTime Then
                prmSqlite.DbType = DbType.String
                prmSqlite.Value = CDate(prm.Value).ToString(TSqlDates.DateFormat, Globalization.CultureInfo.InvariantCulture)
            End If
            cmd.Parameters.Add(prmSqlite)
        Next
        If dicVariables IsNot Nothing Then
            For Each kv In dicVariables
                cmd.Parameters.Add(New SqliteParameter(kv.Key, kv.Value))
            Next
        End If
        cmd.CommandText = QualifyOnColumns(sSql, cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' SQL Server reads an unqualified [column] in a join's ON clause against the tables joined so far; SQLite against every
    ''' table of the FROM (ambiguous column name). Such a [column] that exactly one table joined so far has is qualified with it.
    ''' </summary>
    Private Function QualifyOnColumns(sSql As String, cmd As SqliteCommand) As String
        If sSql.IndexOf("JOIN", StringComparison.OrdinalIgnoreCase) < 0 OrElse sSql.IndexOf(" ON ", StringComparison.OrdinalIgnoreCase) < 0 Then Return sSql
        Dim lst = TSqlBatch.Tokenize(sSql)
        Dim bChanged As Boolean = False
        ' Each source: its alias, its table (or Nothing) and its derived SELECT (or Nothing), per SELECT level.
        Dim lstSources As New List(Of String())
        Dim bOn As Boolean = False
        Dim stkLevels As New Stack(Of Tuple(Of List(Of String()), Boolean))
        Dim dicColumns As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To lst.Count - 1
            Dim tok = lst(i)
            If tok.IsSymbol("(") Then
                stkLevels.Push(Tuple.Create(lstSources, bOn))
                Dim iIn = TSqlBatch.NextSignificant(lst, i)
                If iIn >= 0 AndAlso lst(iIn).IsWord("SELECT", "WITH") Then
                    lstSources = New List(Of String())
                    bOn = False
                End If
            ElseIf tok.IsSymbol(")") Then
                If stkLevels.Count > 0 Then
                    Dim tpl = stkLevels.Pop()
                    lstSources = tpl.Item1
                    bOn = tpl.Item2
                End If
            ElseIf tok.IsWord("FROM", "JOIN") Then
                bOn = False
                Dim j = TSqlBatch.NextSignificant(lst, i)
                If j < 0 Then Continue For
                Dim sTable As String = Nothing
                Dim sDerived As String = Nothing
                Dim iLast As Integer = j
                If lst(j).IsSymbol("(") Then
                    iLast = TSqlBatch.MatchingParen(lst, j)
                    sDerived = TSqlBatch.Join(lst, j + 1, iLast - 1)
                ElseIf lst(j).Kind = TokenKind.Name OrElse lst(j).Kind = TokenKind.Word Then
                    While TSqlBatch.NextSignificant(lst, iLast) >= 0 AndAlso lst(TSqlBatch.NextSignificant(lst, iLast)).IsSymbol(".")
                        iLast = TSqlBatch.NextSignificant(lst, TSqlBatch.NextSignificant(lst, iLast))
                    End While
                    sTable = lst(iLast).Text
                Else
                    Continue For
                End If
                Dim sAlias As String = sTable
                Dim iAlias = TSqlBatch.NextSignificant(lst, iLast)
                If iAlias >= 0 AndAlso lst(iAlias).IsWord("AS") Then iAlias = TSqlBatch.NextSignificant(lst, iAlias)
                If iAlias >= 0 AndAlso (lst(iAlias).Kind = TokenKind.Name OrElse (lst(iAlias).Kind = TokenKind.Word AndAlso
                        Not lst(iAlias).IsWord("ON", "LEFT", "RIGHT", "INNER", "OUTER", "CROSS", "FULL", "JOIN", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "LIMIT", "EXCEPT", "INTERSECT", "WINDOW", "USING", "NATURAL"))) Then
                    sAlias = lst(iAlias).Text
                End If
                If sAlias IsNot Nothing Then lstSources.Add({sAlias, sTable, sDerived})
            ElseIf tok.IsWord("ON") Then
                bOn = True
            ElseIf tok.IsWord("WHERE", "GROUP", "ORDER", "HAVING", "UNION", "LIMIT", "SELECT") Then
                bOn = False
            ElseIf bOn AndAlso tok.Kind = TokenKind.Name Then
                Dim iBefore = TSqlBatch.PrevSignificant(lst, i)
                Dim iAfter = TSqlBatch.NextSignificant(lst, i)
                If (iBefore >= 0 AndAlso lst(iBefore).IsSymbol(".")) OrElse (iAfter >= 0 AndAlso (lst(iAfter).IsSymbol(".") OrElse lst(iAfter).IsSymbol("("))) Then Continue For
                Dim sColumn As String = TSqlRoutines.PlainName(tok.Text)
                Dim sOwner As String = Nothing
                Dim iOwners As Integer = 0
                For Each asSource In lstSources
                    Dim hsColumns = SourceColumns(asSource, cmd, dicColumns)
                    ' A source whose columns can't be read: SQLite's own reading stands.
                    If hsColumns Is Nothing Then
                        iOwners = 2
                        Exit For
                    End If
                    If hsColumns.Contains(sColumn) Then
                        iOwners += 1
                        sOwner = asSource(0)
                    End If
                Next
                If iOwners = 1 Then
                    lst(i) = New Token(TokenKind.Name, sOwner & "." & tok.Text)
                    bChanged = True
                End If
            End If
        Next
        Return If(bChanged, TSqlBatch.Join(lst, 0, lst.Count - 1), sSql)
    End Function

    ''' <summary>The column names of a FROM's source (a table or view, or a derived SELECT); Nothing where SQLite can't say.</summary>
    Private Function SourceColumns(asSource As String(), cmd As SqliteCommand, dicColumns As Dictionary(Of String, HashSet(Of String))) As HashSet(Of String)
        Dim sKey As String = If(asSource(1), "(" & asSource(2))
        Dim hsColumns As HashSet(Of String) = Nothing
        If dicColumns.TryGetValue(sKey, hsColumns) Then Return hsColumns
        hsColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Using cmdProbe = cmd.Connection.CreateCommand()
                cmdProbe.Transaction = cmd.Transaction
                If asSource(1) IsNot Nothing Then
                    cmdProbe.CommandText = "SELECT name FROM pragma_table_info(@__source)"
                    cmdProbe.Parameters.AddWithValue("@__source", TSqlRoutines.PlainName(asSource(1)))
                    Using rdr = cmdProbe.ExecuteReader()
                        While rdr.Read()
                            hsColumns.Add(rdr.GetString(0))
                        End While
                    End Using
                    If hsColumns.Count = 0 Then hsColumns = Nothing
                Else
                    cmdProbe.CommandText = "SELECT * FROM (" & asSource(2) & ") LIMIT 0"
                    For Each prm As SqliteParameter In cmd.Parameters
                        cmdProbe.Parameters.Add(New SqliteParameter(prm.ParameterName, prm.Value))
                    Next
                    Using rdr = cmdProbe.ExecuteReader()
                        For k As Integer = 0 To rdr.FieldCount - 1
                            hsColumns.Add(rdr.GetName(k))
                        Next
                    End Using
                End If
            End Using
        Catch ex As SqliteException
            hsColumns = Nothing
        End Try
        dicColumns(sKey) = hsColumns
        Return hsColumns
    End Function

    ''' <summary>Runs each statement in turn; the rows of each SELECT become a table of the result.</summary>
    Private Function RunBatch(lstStatements As List(Of TSqlStatement), ByRef iAffected As Integer) As DataSet
        Dim ds As New DataSet
        iAffected = -1
        RunStatements(lstStatements, ds, NewVariables(), iAffected, Nothing)
        Return ds
    End Function

    Private Shared Function NewVariables() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>The value of a SQLite expression, with the batch's variables.</summary>
    Private Function Evaluate(sExpression As String, dicVariables As Dictionary(Of String, Object)) As Object
        Using cmd = NewSqliteCommand("SELECT " & sExpression, dicVariables)
            Return If(cmd.ExecuteScalar(), DBNull.Value)
        End Using
    End Function

    ''' <summary>Runs the statements; True when a RETURN ended them, with its value in oReturn.</summary>
    Private Function RunStatements(lstStatements As List(Of TSqlStatement), ds As DataSet, dicVariables As Dictionary(Of String, Object), ByRef iAffected As Integer, ByRef oReturn As Object) As Boolean
        For Each st In lstStatements
            TSqlGetDate.StatementTime = DateTime.Now
            Select Case st.Kind
                Case StatementKind.DeclareVariables, StatementKind.SetVariable
                    For Each kv In st.VariableTypes
                        Database.VariableTypes(kv.Key) = kv.Value
                    Next
                    For Each kv In st.Variables
                        Dim oValue As Object = DBNull.Value
                        If kv.Value IsNot Nothing Then
                            Using cmd = NewSqliteCommand("SELECT " & kv.Value, dicVariables)
                                oValue = cmd.ExecuteScalar()
                            End Using
                        End If
                        dicVariables(kv.Key) = Database.AsDeclared(kv.Key, If(oValue, DBNull.Value))
                    Next
                Case StatementKind.Sql
                    Dim asProbe As String() = ProbeTypes(st, dicVariables)
                    Using cmd = NewSqliteCommand(WithInsertColumns(st.Sql), dicVariables)
                        Using rdr = cmd.ExecuteReader()
                            If rdr.FieldCount > 0 Then
                                ds.Tables.Add(ReadTable(rdr, "Table" & If(ds.Tables.Count = 0, "", ds.Tables.Count.ToString()), ColumnTypes(st, asProbe, rdr.FieldCount)))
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
                    If RunStatements(If(Convert.ToInt64(oHolds) = 1, st.ThenPart, st.ElsePart), ds, dicVariables, iAffected, oReturn) Then Return True
                Case StatementKind.While
                    Do
                        Dim oHolds As Object
                        Using cmd = NewSqliteCommand(st.Sql, dicVariables)
                            oHolds = cmd.ExecuteScalar()
                        End Using
                        If Convert.ToInt64(oHolds) <> 1 Then Exit Do
                        If RunStatements(st.ThenPart, ds, dicVariables, iAffected, oReturn) Then Return True
                    Loop
                Case StatementKind.Cursor
                    RunCursor(st, dicVariables)
                Case StatementKind.SelectVariables
                    ' Every row is read, so that each sets the variables in turn.
                    Using cmd = NewSqliteCommand(st.Sql, dicVariables)
                        Using rdr = cmd.ExecuteReader()
                            While rdr.Read()
                            End While
                        End Using
                    End Using
                Case StatementKind.Exec
                    RunProcedure(st, ds, dicVariables, iAffected)
                Case StatementKind.SelectInto
                    RunSelectInto(st, dicVariables, iAffected)
                Case StatementKind.OutputInto
                    ' OUTPUT ... INTO: the rows the statement returns are written into the table.
                    Dim lstRows As New List(Of Object())
                    Using cmd = NewSqliteCommand(st.Sql, dicVariables)
                        Using rdr = cmd.ExecuteReader()
                            While rdr.Read()
                                Dim aoRow(rdr.FieldCount - 1) As Object
                                rdr.GetValues(aoRow)
                                lstRows.Add(aoRow)
                            End While
                            iAffected = Math.Max(iAffected, 0) + Math.Max(rdr.RecordsAffected, 0)
                        End Using
                    End Using
                    For Each aoRow In lstRows
                        Dim asValues As New List(Of String)
                        Dim dicRow = NewVariables()
                        For k As Integer = 0 To aoRow.Length - 1
                            asValues.Add("@__output" & k)
                            dicRow("@__output" & k) = aoRow(k)
                        Next
                        Using cmd = NewSqliteCommand(st.Routine & " VALUES (" & String.Join(", ", asValues) & ")", dicRow)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                Case StatementKind.Return
                    If st.Sql IsNot Nothing Then
                        Using cmd = NewSqliteCommand(st.Sql, dicVariables)
                            oReturn = If(cmd.ExecuteScalar(), DBNull.Value)
                        End Using
                    End If
                    Return True
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' INSERT INTO table SELECT / VALUES with no column list: SQL Server fills the table's columns but its IDENTITY one,
    ''' in order; SQLite counts the AUTOINCREMENT column too, so the others are named.
    ''' </summary>
    Private Function WithInsertColumns(sSql As String) As String
        Dim mtc = Text.RegularExpressions.Regex.Match(sSql, "^\s*INSERT\s+INTO\s+((?:\[[^\]]+\]|""[^""]+""|\w+)(?:\.(?:\[[^\]]+\]|""[^""]+""|\w+))*)\s+(?=SELECT\b|VALUES\b)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not mtc.Success Then Return sSql
        Dim asName As String() = mtc.Groups(1).Value.Split("."c)
        Dim sTable As String = asName(asName.Length - 1).Trim("["c, "]"c, """"c)
        Dim lstColumns As New List(Of String)
        Using cmd = NewSqliteCommand("SELECT [sql] FROM sqlite_master WHERE [type] = 'table' AND [name] = @__table COLLATE NOCASE", New Dictionary(Of String, Object) From {{"@__table", sTable}})
            If Not If(TryCast(cmd.ExecuteScalar(), String), "").ToUpperInvariant().Contains("AUTOINCREMENT") Then Return sSql
        End Using
        Using cmd = NewSqliteCommand("PRAGMA table_info(""" & sTable.Replace("""", """""") & """)", Nothing)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    If Convert.ToInt64(rdr("pk")) = 0 Then lstColumns.Add("""" & CStr(rdr("name")).Replace("""", """""") & """")
                End While
            End Using
        End Using
        Return sSql.Substring(0, mtc.Length) & "(" & String.Join(", ", lstColumns) & ") " & sSql.Substring(mtc.Length)
    End Function

    ''' <summary>
    ''' A cursor's statement: DECLARE keeps its SELECT; OPEN reads its rows with the variables as they are then; FETCH
    ''' sets the INTO variables from the next row and @@FETCH_STATUS to 0, or to -1 past the last; CLOSE and
    ''' DEALLOCATE let it go.
    ''' </summary>
    Private Sub RunCursor(st As TSqlStatement, dicVariables As Dictionary(Of String, Object))
        If st.Routine = "DECLARE" Then
            _dicCursors(st.Cursor) = New StandInCursor With {.Sql = st.Sql}
            Exit Sub
        End If
        Dim cur As StandInCursor = Nothing
        If Not _dicCursors.TryGetValue(st.Cursor, cur) Then Throw New InvalidOperationException("A cursor with the name '" & st.Cursor & "' does not exist.")
        Select Case st.Routine
            Case "OPEN"
                cur.Rows = New List(Of Object())
                cur.NextRow = 0
                Using cmd = NewSqliteCommand(cur.Sql, dicVariables)
                    Using rdr = cmd.ExecuteReader()
                        While rdr.Read()
                            Dim aoRow(rdr.FieldCount - 1) As Object
                            rdr.GetValues(aoRow)
                            cur.Rows.Add(aoRow)
                        End While
                    End Using
                End Using
            Case "FETCH"
                If cur.Rows Is Nothing Then Throw New InvalidOperationException("The cursor is not open.")
                If cur.NextRow < cur.Rows.Count Then
                    For k As Integer = 0 To st.Variables.Count - 1
                        dicVariables(st.Variables(k).Key) = Database.AsDeclared(st.Variables(k).Key, cur.Rows(cur.NextRow)(k))
                    Next
                    cur.NextRow += 1
                    dicVariables(TSqlBatch.FetchStatus) = 0L
                Else
                    dicVariables(TSqlBatch.FetchStatus) = -1L
                End If
            Case "CLOSE"
                cur.Rows = Nothing
            Case "DEALLOCATE"
                _dicCursors.Remove(st.Cursor)
        End Select
    End Sub

    Private Shared Function FindRoutine(db As StandInDatabase, sName As String) As TSqlRoutine
        Dim sDefinition As String = db.RoutineDefinition(sName)
        If sDefinition Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure or function '" & sName & "'.")
        Return TSqlRoutines.ReadRoutine(sDefinition)
    End Function

    ''' <summary>
    ''' EXEC P args: the procedure's body runs in this batch (its SELECTs give result sets), with its
    ''' parameters as variables: from the arguments by position or name, else their defaults.
    ''' </summary>
    Private Sub RunProcedure(st As TSqlStatement, ds As DataSet, dicVariables As Dictionary(Of String, Object), ByRef iAffected As Integer)
        Dim rtn = FindRoutine(Database, st.Routine)
        If Not rtn.IsProcedure Then Throw New InvalidOperationException("'" & st.Routine & "' is not a procedure.")
        Dim dicProcedure = NewVariables()
        Dim iPosition As Integer = 0
        For Each arg In st.Arguments
            Dim k As Integer = iPosition
            If arg.Name Is Nothing Then
                iPosition += 1
            Else
                k = rtn.Parameters.FindIndex(Function(p) String.Equals(p.Name, arg.Name, StringComparison.OrdinalIgnoreCase))
                If k < 0 Then Throw New InvalidOperationException(arg.Name & " is not a parameter for procedure " & rtn.Name & ".")
            End If
            If k >= rtn.Parameters.Count Then Throw New InvalidOperationException("Procedure or function " & rtn.Name & " has too many arguments specified.")
            If Not arg.IsDefault Then dicProcedure(rtn.Parameters(k).Name) = Evaluate(arg.Sql, dicVariables)
        Next
        For Each prm In rtn.Parameters
            If prm.Type IsNot Nothing Then Database.VariableTypes(prm.Name) = prm.Type
            If dicProcedure.ContainsKey(prm.Name) Then Continue For
            If prm.DefaultValue Is Nothing Then Throw New InvalidOperationException("Procedure or function '" & rtn.Name & "' expects parameter '" & prm.Name & "', which was not supplied.")
            dicProcedure(prm.Name) = Evaluate(TSqlBatch.Rewrite(prm.DefaultValue), dicProcedure)
        Next
        Dim cmdBody As New StandInCommand With {._cnnConnection = _cnnConnection, ._trnTransaction = _trnTransaction, ._dbDirect = _dbDirect}
        cmdBody.RunStatements(TSqlBatch.Parse(rtn.Body, AddressOf Database.RoutineDefinition), ds, dicProcedure, iAffected, Nothing)
        ' An OUTPUT argument (a variable of the caller) takes the parameter's last value.
        iPosition = 0
        For Each arg In st.Arguments
            Dim sParameter As String = If(arg.Name, If(iPosition < rtn.Parameters.Count, rtn.Parameters(iPosition).Name, Nothing))
            If arg.Name Is Nothing Then iPosition += 1
            If arg.IsOutput AndAlso sParameter IsNot Nothing Then dicVariables(arg.Sql.Trim()) = dicProcedure(sParameter)
        Next
    End Sub

    ''' <summary>The rows of an inline table function of the database for the arguments (for TSQL_TABLE).</summary>
    Friend Shared Function CallTableFunction(db As StandInDatabase, sName As String, aoArguments As Object()) As DataTable
        Dim rtn = FindRoutine(db, sName)
        If Not rtn.IsTableFunction Then Throw New InvalidOperationException("'" & sName & "' is not a table function.")
        Dim ds As New DataSet
        RunFunction(db, rtn, aoArguments, ds)
        Return ds.Tables(0)
    End Function

    ''' <summary>Runs a function's body (its SELECT, or its statements) on the database with the arguments as its parameters.</summary>
    Private Shared Function RunFunction(db As StandInDatabase, rtn As TSqlRoutine, aoArguments As Object(), ds As DataSet) As Object
        If aoArguments.Length <> rtn.Parameters.Count Then Throw New InvalidOperationException("An insufficient number of arguments were supplied for the procedure or function " & rtn.Name & ".")
        Dim dicFunction = NewVariables()
        For k As Integer = 0 To aoArguments.Length - 1
            If rtn.Parameters(k).Type IsNot Nothing Then db.VariableTypes(rtn.Parameters(k).Name) = rtn.Parameters(k).Type
            dicFunction(rtn.Parameters(k).Name) = If(aoArguments(k), DBNull.Value)
        Next
        Dim dicCaller = db.Variables
        Try
            Dim oReturn As Object = DBNull.Value
            Dim cmdBody As New StandInCommand With {._dbDirect = db}
            cmdBody.RunStatements(TSqlBatch.Parse(rtn.Body, AddressOf db.RoutineDefinition), ds, dicFunction, 0, oReturn)
            Return oReturn
        Finally
            db.Variables = dicCaller
        End Try
    End Function

    ''' <summary>
    ''' A scalar function of the database called with the arguments (for TSQL_CALL): its body runs on the
    ''' database's connection with the parameters as variables; its RETURN value, as the RETURNS type.
    ''' </summary>
    Friend Shared Function CallFunction(db As StandInDatabase, sName As String, aoArguments As Object()) As Object
        Dim rtn = FindRoutine(db, sName)
        If rtn.IsProcedure OrElse rtn.IsTableFunction Then Throw New InvalidOperationException("'" & sName & "' is not a scalar function.")
        Return New TSqlConvert().Invoke({rtn.ReturnType, RunFunction(db, rtn, aoArguments, New DataSet)})
    End Function

    ''' <summary>The declared types of the columns of the statement's TypeProbe, as SQLite names them; Nothing without one.</summary>
    Private Function ProbeTypes(st As TSqlStatement, dicVariables As Dictionary(Of String, Object)) As String()
        If st.TypeProbe Is Nothing Then Return Nothing
        Using cmd = NewSqliteCommand(st.TypeProbe, dicVariables)
            Using rdr = cmd.ExecuteReader()
                Dim asTypes(rdr.FieldCount - 1) As String
                For k As Integer = 0 To rdr.FieldCount - 1
                    asTypes(k) = rdr.GetDataTypeName(k)
                Next
                Return asTypes
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The T-SQL type that SQL Server gives each of the iCount result columns where SQLite gives none (TSqlStatement.ColumnTypes),
    ''' else Nothing: the items before a star take the first columns, those after it the last.
    ''' </summary>
    Private Function ColumnTypeNames(st As TSqlStatement, asProbe As String(), iCount As Integer) As String()
        Dim asTypes(iCount - 1) As String
        If st.ColumnTypes Is Nothing Then Return asTypes
        Dim lst = st.ColumnTypes
        Dim iFirstStar As Integer = lst.IndexOf("*")
        Dim iLastStar As Integer = lst.LastIndexOf("*")
        If iFirstStar < 0 AndAlso lst.Count <> iCount Then Return asTypes
        For k As Integer = 0 To lst.Count - 1
            Dim iColumn As Integer = k
            If iFirstStar >= 0 AndAlso k > iLastStar Then iColumn = iCount - (lst.Count - k)
            If (iFirstStar >= 0 AndAlso k >= iFirstStar AndAlso k <= iLastStar) OrElse iColumn < 0 OrElse iColumn >= iCount OrElse lst(k) Is Nothing Then Continue For
            Dim sType As String = lst(k)
            If sType.StartsWith("@case ") Then
                ' Text in every result: NVARCHAR; else SQLite's own typing.
                Dim bText As Boolean = True
                For Each sPart In sType.Substring(6).Split("|"c)
                    If sPart.StartsWith("@probe ") Then sPart = asProbe(CInt(sPart.Substring(7)))
                    If ClrType(sPart) IsNot GetType(String) Then bText = False
                Next
                sType = If(bText, "NVARCHAR", Nothing)
            ElseIf sType.StartsWith("@probe ") Then
                sType = asProbe(CInt(sType.Substring(7)))
            ElseIf sType.StartsWith("@function ") Then
                Dim sDefinition As String = Database.RoutineDefinition(sType.Substring(10))
                Dim rtn = If(sDefinition Is Nothing, Nothing, TSqlRoutines.ReadRoutine(sDefinition))
                sType = If(rtn Is Nothing OrElse rtn.IsProcedure OrElse rtn.IsTableFunction, Nothing, rtn.ReturnType)
            End If
            asTypes(iColumn) = sType
        Next
        Return asTypes
    End Function

    ''' <summary>The .NET types of ColumnTypeNames.</summary>
    Private Function ColumnTypes(st As TSqlStatement, asProbe As String(), iCount As Integer) As Type()
        Return Array.ConvertAll(ColumnTypeNames(st, asProbe, iCount), AddressOf ClrType)
    End Function

    ''' <summary>
    ''' SELECT ... INTO T: T is made with the columns of the SELECT, each of the type that SQL Server gives it (the declared
    ''' type of a column as SQLite gives it through the query, else ColumnTypeNames), and takes its rows; #T is a temporary table.
    ''' </summary>
    Private Sub RunSelectInto(st As TSqlStatement, dicVariables As Dictionary(Of String, Object), ByRef iAffected As Integer)
        Dim asProbe As String() = ProbeTypes(st, dicVariables)
        Dim lstColumns As New List(Of String)
        Using cmd = NewSqliteCommand("SELECT * FROM (" & st.Sql & ") LIMIT 0", dicVariables)
            Using rdr = cmd.ExecuteReader()
                Dim asHints As String() = ColumnTypeNames(st, asProbe, rdr.FieldCount)
                For k As Integer = 0 To rdr.FieldCount - 1
                    Dim sType As String = rdr.GetDataTypeName(k)
                    If String.IsNullOrEmpty(sType) Then sType = If(asHints(k), "")
                    lstColumns.Add("[" & rdr.GetName(k).Replace("]", "]]") & "] " & sType)
                Next
            End Using
        End Using
        Dim bTemporary As Boolean = TSqlRoutines.PlainName(st.Routine).StartsWith("#")
        Using cmd = NewSqliteCommand("CREATE " & If(bTemporary, "TEMP ", "") & "TABLE " & st.Routine & " (" & String.Join(", ", lstColumns) & ")", dicVariables)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd = NewSqliteCommand("INSERT INTO " & st.Routine & " " & st.Sql, dicVariables)
            iAffected = Math.Max(iAffected, 0) + cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The .NET type of a T-SQL type's values, as the provider gives a table's column of that type; Nothing for others.</summary>
    Private Shared Function ClrType(sType As String) As Type
        If sType Is Nothing Then Return Nothing
        Dim sName As String = sType.Split("("c)(0).Replace("[", "").Replace("]", "").Trim().Split(" "c)(0).ToUpperInvariant()
        Select Case sName
            Case "DATETIME", "DATETIME2", "SMALLDATETIME", "DATE" : Return GetType(DateTime)
            Case "INT" : Return GetType(Integer)
            Case "BIGINT", "INTEGER" : Return GetType(Long)
            Case "SMALLINT" : Return GetType(Short)
            Case "TINYINT" : Return GetType(Byte)
            Case "BIT" : Return GetType(Boolean)
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return GetType(Decimal)
            Case "FLOAT" : Return GetType(Double)
            Case "REAL" : Return GetType(Single)
            Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT" : Return GetType(String)
            Case "UNIQUEIDENTIFIER" : Return GetType(Guid)
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>A SQLite value as a value of the type (ClrType), as SQL Server gives it.</summary>
    Private Shared Function ToClrValue(oValue As Object, typ As Type) As Object
        If TSqlDates.IsNull(oValue) Then Return DBNull.Value
        If typ Is GetType(DateTime) Then Return TSqlDates.ToDate(oValue)
        If typ Is GetType(String) Then Return Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
        If typ Is GetType(Guid) Then Return If(TypeOf oValue Is Guid, oValue, New Guid(Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)))
        If typ Is GetType(Boolean) Then
            If TypeOf oValue Is String Then Return CStr(oValue).Trim().Equals("true", StringComparison.OrdinalIgnoreCase) OrElse (IsNumeric(oValue) AndAlso Val(oValue) <> 0)
            Return Convert.ToDouble(oValue, Globalization.CultureInfo.InvariantCulture) <> 0
        End If
        If TypeOf oValue Is Double AndAlso (typ Is GetType(Integer) OrElse typ Is GetType(Long) OrElse typ Is GetType(Short) OrElse typ Is GetType(Byte)) Then oValue = Math.Truncate(CDbl(oValue))
        Return Convert.ChangeType(oValue, typ, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ReadTable(rdr As SqliteDataReader, sName As String, atypColumns As Type()) As DataTable
        Dim tbl As New DataTable(sName)
        Dim bRow As Boolean = rdr.Read()
        ' A decimal column, which SQLite holds as REAL (TSqlBatch.RewriteColumns), is read as a decimal, as SQL Server gives it.
        atypColumns = CType(atypColumns.Clone(), Type())
        For i As Integer = 0 To rdr.FieldCount - 1
            If atypColumns(i) Is Nothing AndAlso TSqlBatch.DecimalColumn(rdr.GetDataTypeName(i)) Then atypColumns(i) = GetType(Decimal)
        Next
        For i As Integer = 0 To rdr.FieldCount - 1
            Dim typ As Type = If(atypColumns(i), rdr.GetFieldType(i))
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
        Dim lstRows As New List(Of Object())
        While bRow
            Dim aoValues(rdr.FieldCount - 1) As Object
            rdr.GetValues(aoValues)
            For i As Integer = 0 To aoValues.Length - 1
                If atypColumns(i) IsNot Nothing Then aoValues(i) = ToClrValue(aoValues(i), atypColumns(i))
            Next
            lstRows.Add(aoValues)
            bRow = rdr.Read()
        End While
        ' SQLite types an expression's column by its first row's value: ISNULL(SUM(x), 0) or CASE ... THEN 0 gives a whole
        ' number there and 2.5 further down, which the column would cut to 2. SQL Server gives the column one type for
        ' all rows: the widest number its rows hold (text among numbers: each value as it is).
        For i As Integer = 0 To tbl.Columns.Count - 1
            If atypColumns(i) IsNot Nothing Then Continue For
            Dim iRank As Integer = NumberRank(tbl.Columns(i).DataType)
            If iRank = 0 Then Continue For
            Dim typWidest As Type = tbl.Columns(i).DataType
            For Each aoRow In lstRows
                If TSqlDates.IsNull(aoRow(i)) Then Continue For
                Dim iValueRank As Integer = NumberRank(aoRow(i).GetType())
                If iValueRank = 0 Then typWidest = GetType(Object) : Exit For
                If iValueRank > iRank Then iRank = iValueRank : typWidest = aoRow(i).GetType()
            Next
            tbl.Columns(i).DataType = typWidest
        Next
        For Each aoRow In lstRows
            tbl.Rows.Add(aoRow)
        Next
        tbl.AcceptChanges()
        Return tbl
    End Function

    ''' <summary>How wide a number type is: 1 whole numbers, 2 floating point, 3 decimal; 0 for other types.</summary>
    Private Shared Function NumberRank(typ As Type) As Integer
        If typ Is GetType(Byte) OrElse typ Is GetType(Short) OrElse typ Is GetType(Integer) OrElse typ Is GetType(Long) Then Return 1
        If typ Is GetType(Single) OrElse typ Is GetType(Double) Then Return 2
        If typ Is GetType(Decimal) Then Return 3
        Return 0
    End Function
End Class
