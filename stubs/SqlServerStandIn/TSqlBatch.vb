' Stands in for SQL Server's reading of a T-SQL batch: splits the batch into statements, reads
' IF ... [ELSE ...] and BEGIN ... END for the command to choose a branch, and rewrites, in each statement, only what
' SQLite lacks (TOP n, ISNULL, N'..', @@IDENTITY, DELETE without FROM or with a join, IDENTITY columns, date parts,
' CONVERT and date and decimal CASTs, decimal columns, (MAX) lengths, SYS.COLUMNS, SYS.TABLES, SYS.DM_EXEC_SESSIONS and @@SPID, OBJECT_ID and COL_LENGTH, EXEC ('batch'), RAISERROR, [alias] = expression in a SELECT
' list, + joining text, UPDATE ... SET [T.]c ... FROM and DELETE a FROM that name the target in the FROM (by the table or an alias),
' numbers glued to a keyword (1ORDER BY), [name ] with trailing spaces, table variables, OUTPUT ... [INTO @t],
' CROSS / OUTER APPLY, FOR XML PATH(''), STRING_AGG ... WITHIN GROUP, WHILE and cursors, variables set inside a statement, the database's functions and EXEC of its
' procedures (TSqlRoutines), BEGIN TRANSACTION ... COMMIT, TOP 100 PERCENT, #temporary tables and SELECT ... INTO, SYS.OBJECTS, sysobjects and syscomments, ALTER VIEW,
' a select item T.col named col for ORDER BY, text written from a date compared with a column as a date, ISNULL of a DATETIME column with a date in text). SQLite runs the result; the
' types SQL Server gives a SELECT's expressions (CAST, CONVERT, functions, ISNULL) go with the statement (ColumnTypes).

Friend Enum TokenKind
    Space
    Word
    Name
    Text
    Number
    Symbol
End Enum

Friend Class Token
    Public Kind As TokenKind
    Public Text As String

    Public Sub New(eKind As TokenKind, sText As String)
        Kind = eKind
        Text = sText
    End Sub

    Public Function IsWord(ParamArray asWords() As String) As Boolean
        If Kind <> TokenKind.Word Then Return False
        For Each s In asWords
            If String.Equals(Text, s, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function IsSymbol(s As String) As Boolean
        Return Kind = TokenKind.Symbol AndAlso Text = s
    End Function
End Class

Friend Enum StatementKind
    Sql
    DeclareVariables
    SetVariable
    Ignore
    IfElse
    ''' <summary>EXEC of a procedure of the database (Routine, Arguments).</summary>
    Exec
    ''' <summary>SELECT @v = ...: runs for its assignments, giving no result set.</summary>
    SelectVariables
    ''' <summary>RETURN [expr]: ends the body (Sql gives the value, or is Nothing).</summary>
    [Return]
    ''' <summary>A statement whose RETURNING rows go into a table (Routine: INSERT INTO table [(columns)]).</summary>
    OutputInto
    ''' <summary>WHILE condition body: ThenPart runs while the condition (Sql) gives 1.</summary>
    [While]
    ''' <summary>A cursor's DECLARE (Sql: its SELECT), OPEN, FETCH [NEXT] (Variables: INTO), CLOSE or DEALLOCATE (Routine), of Cursor.</summary>
    Cursor
    ''' <summary>SELECT ... INTO table: the table (Routine) is made with the SELECT's columns (Sql, without INTO) and takes its rows.</summary>
    SelectInto
End Enum

''' <summary>One statement of a batch: SQL for SQLite, or a variable step the command does itself.</summary>
Friend Class TSqlStatement
    Public Kind As StatementKind
    Public Sql As String
    ''' <summary>For DECLARE and SET: each variable with the SQLite expression giving its value (Nothing: NULL).</summary>
    Public Variables As New List(Of KeyValuePair(Of String, String))
    ''' <summary>For DECLARE: each variable's declared T-SQL type.</summary>
    Public VariableTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>For IF: the statements run when the condition (Sql, a SELECT giving 1 or 0) holds, and the others.</summary>
    Public ThenPart As New List(Of TSqlStatement)
    Public ElsePart As New List(Of TSqlStatement)
    ''' <summary>For EXEC: the procedure's name and the arguments given.</summary>
    Public Routine As String
    Public Arguments As New List(Of TSqlArgument)
    ''' <summary>For a cursor's statements: the cursor's name.</summary>
    Public Cursor As String
    ''' <summary>
    ''' For a SELECT, each item of its list: the T-SQL type SQL Server gives it where SQLite's result carries none
    ''' (CAST or CONVERT to a type; "@function F" for the database's function F; "@probe k" for ISNULL of a column,
    ''' whose declared type is column k of TypeProbe), "*" for a star, else Nothing. Nothing where no item has one.
    ''' </summary>
    Public ColumnTypes As List(Of String)
    ''' <summary>SELECT of the columns that ISNULL items take their type from, over the statement's FROM, with no rows.</summary>
    Public TypeProbe As String
End Class

Friend Module TSqlBatch

    Private ReadOnly _StatementWords As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "EXEC", "EXECUTE",
                                                    "CREATE", "DROP", "ALTER", "TRUNCATE", "PRINT", "WITH", "RETURN", "RAISERROR", "WHILE", "FETCH",
                                                    "BEGIN", "COMMIT", "ROLLBACK"}
    ''' <summary>Words that start a cursor's statement where a cursor's name follows them.</summary>
    Private ReadOnly _CursorWords As String() = {"OPEN", "CLOSE", "DEALLOCATE"}
    Private ReadOnly _TextTypes As String() = {"CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "UNIQUEIDENTIFIER", "SYSNAME"}
    Private ReadOnly _rgxSlashDate As New Text.RegularExpressions.Regex("^'\d{4}/\d{2}/\d{2}( \d{2}:\d{2}(:\d{2})?)?'$")
    Private ReadOnly _rgxIsoDate As New Text.RegularExpressions.Regex("^'\d{4}-\d{2}-\d{2}T\d{2}:\d{2}(:\d{2}(\.\d+)?)?'$")
    Private ReadOnly _rgxDateText As New Text.RegularExpressions.Regex("^'\d{4}-\d{2}-\d{2}([ T]\d{2}:\d{2}(:\d{2}(\.\d+)?)?)?'$")
    Private ReadOnly _DateTypes As String() = {"DATETIME", "DATETIME2", "SMALLDATETIME", "DATE", "TIME", "DATETIMEOFFSET"}
    ''' <summary>SQL Server's own @@ functions; any other @@name is a variable of the batch.</summary>
    Private ReadOnly _SystemVariables As String() = {"IDENTITY", "ROWCOUNT", "ERROR", "TRANCOUNT", "VERSION", "SERVERNAME", "SPID",
                                                     "DATEFIRST", "LANGUAGE", "LANGID", "NESTLEVEL", "PROCID", "DBTS"}
    ''' <summary>The savepoint that a batch's own BEGIN TRANSACTION opens.</summary>
    Private Const BatchTransaction As String = "tsql_transaction"
    ''' <summary>@@FETCH_STATUS: a variable of the batch (as @@X of the batch's own), which each FETCH sets.</summary>
    Friend Const FetchStatus As String = "@__FETCH_STATUS"

    ''' <summary>
    ''' Reads a T-SQL batch into the statements to run, each rewritten for SQLite. A batch that creates a
    ''' function or procedure keeps its text (TSqlRoutines); fnDefinition, where given, finds a routine's
    ''' definition by name, so that the table functions the batch names are read into it.
    ''' </summary>
    Public Function Parse(sBatch As String, Optional fnDefinition As Func(Of String, String) = Nothing) As List(Of TSqlStatement)
        Return Parse(Tokenize(sBatch), fnDefinition)
    End Function

    Public Function Parse(lstTokens As List(Of Token), fnDefinition As Func(Of String, String)) As List(Of TSqlStatement)
        Dim lstDefine = TSqlRoutines.DefinitionStatements(lstTokens)
        If lstDefine IsNot Nothing Then Return lstDefine
        If fnDefinition IsNot Nothing Then lstTokens = TSqlRoutines.ExpandTableFunctions(lstTokens, fnDefinition)
        lstTokens = NameTableVariables(lstTokens)
        Dim i As Integer = 0
        Return ParseBlock(lstTokens, i, False)
    End Function

    ''' <summary>
    ''' DECLARE @t [AS] TABLE (...): a table variable is SQLite's temporary table [@t], which its DECLARE
    ''' creates anew; every @t of the batch names it.
    ''' </summary>
    Private Function NameTableVariables(lstIn As List(Of Token)) As List(Of Token)
        Dim lstNames As New List(Of String)
        For j As Integer = 0 To lstIn.Count - 1
            If Not lstIn(j).IsWord("DECLARE") Then Continue For
            Dim iVar = NextSignificant(lstIn, j)
            Dim iType = If(iVar >= 0, NextSignificant(lstIn, iVar), -1)
            If iType >= 0 AndAlso lstIn(iType).IsWord("AS") Then iType = NextSignificant(lstIn, iType)
            If iType >= 0 AndAlso lstIn(iType).IsWord("TABLE") AndAlso lstIn(iVar).Text.StartsWith("@") Then lstNames.Add(lstIn(iVar).Text)
        Next
        If lstNames.Count = 0 Then Return lstIn
        Dim lst As New List(Of Token)
        For Each tok In lstIn
            If tok.Kind = TokenKind.Word AndAlso lstNames.Exists(Function(v) String.Equals(v, tok.Text, StringComparison.OrdinalIgnoreCase)) Then
                lst.Add(New Token(TokenKind.Name, "[" & lstNames.Find(Function(v) String.Equals(v, tok.Text, StringComparison.OrdinalIgnoreCase)) & "]"))
            Else
                lst.Add(tok)
            End If
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Reads the statements from i to the END that closes the block (bInBlock) or to the end of the batch.
    ''' IF, BEGIN, ELSE and END count only outside parentheses and CASE ... END.
    ''' </summary>
    Private Function ParseBlock(lst As List(Of Token), ByRef i As Integer, bInBlock As Boolean) As List(Of TSqlStatement)
        Dim lstResult As New List(Of TSqlStatement)
        Dim lstPlain As New List(Of Token)
        Dim iDepth As Integer = 0
        Dim iCase As Integer = 0
        While i < lst.Count
            Dim tok = lst(i)
            If iDepth = 0 AndAlso iCase = 0 Then
                If tok.IsWord("IF", "WHILE") Then
                    AddStatements(lstResult, lstPlain)
                    lstResult.Add(ParseIf(lst, i))
                    Continue While
                End If
                If bInBlock AndAlso tok.IsWord("END") Then
                    i += 1
                    Exit While
                End If
                ' BEGIN ... END on its own groups statements only.
                Dim iAfter = NextSignificant(lst, i)
                If tok.IsWord("BEGIN") AndAlso (iAfter < 0 OrElse Not lst(iAfter).IsWord("TRAN", "TRANSACTION", "TRY", "CATCH", "DISTRIBUTED")) Then
                    AddStatements(lstResult, lstPlain)
                    i += 1
                    lstResult.AddRange(ParseBlock(lst, i, True))
                    Continue While
                End If
            End If
            If tok.IsSymbol("(") Then iDepth += 1
            If tok.IsSymbol(")") Then iDepth -= 1
            If tok.IsWord("CASE") Then iCase += 1
            If tok.IsWord("END") AndAlso iCase > 0 Then iCase -= 1
            lstPlain.Add(tok)
            i += 1
        End While
        AddStatements(lstResult, lstPlain)
        Return lstResult
    End Function

    Private Sub AddStatements(lstResult As List(Of TSqlStatement), lstPlain As List(Of Token))
        For Each lstTokens In SplitStatements(lstPlain)
            lstResult.Add(MakeStatement(lstTokens))
        Next
        lstPlain.Clear()
    End Sub

    ''' <summary>IF condition body [ELSE body] or WHILE condition body, from the IF or WHILE at i; the command evaluates the condition on SQLite.</summary>
    Private Function ParseIf(lst As List(Of Token), ByRef i As Integer) As TSqlStatement
        Dim st As New TSqlStatement With {.Kind = If(lst(i).IsWord("WHILE"), StatementKind.While, StatementKind.IfElse)}
        i += 1
        ' The condition runs to the BEGIN or the first statement outside parentheses.
        Dim iCondition As Integer = i
        Dim iDepth As Integer = 0
        While i < lst.Count
            If lst(i).IsSymbol("(") Then iDepth += 1
            If lst(i).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso (lst(i).IsWord("BEGIN", "IF") OrElse lst(i).IsWord(_StatementWords)) Then Exit While
            i += 1
        End While
        st.Sql = "SELECT CASE WHEN " & Rewrite(lst.GetRange(iCondition, i - iCondition)) & " THEN 1 ELSE 0 END"
        st.ThenPart = ParseBody(lst, i)
        If st.Kind = StatementKind.While Then Return st
        Dim iElse = NextSignificant(lst, i - 1)
        If iElse >= 0 AndAlso lst(iElse).IsWord("ELSE") Then
            i = iElse + 1
            st.ElsePart = ParseBody(lst, i)
        End If
        Return st
    End Function

    ''' <summary>The body of an IF or ELSE at i: a BEGIN ... END block, another IF, or one statement.</summary>
    Private Function ParseBody(lst As List(Of Token), ByRef i As Integer) As List(Of TSqlStatement)
        Dim iStart = NextSignificant(lst, i - 1)
        If iStart < 0 Then
            i = lst.Count
            Return New List(Of TSqlStatement)
        End If
        i = iStart
        If lst(iStart).IsWord("BEGIN") Then
            i += 1
            Return ParseBlock(lst, i, True)
        End If
        If lst(iStart).IsWord("IF", "WHILE") Then Return New List(Of TSqlStatement) From {ParseIf(lst, i)}

        ' One statement: it ends where the batch's splitting starts the next, or at ELSE, END or IF.
        Dim iBound As Integer = lst.Count
        Dim iDepth As Integer = 0
        Dim iCase As Integer = 0
        For j As Integer = iStart To lst.Count - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then iDepth -= 1
            If lst(j).IsWord("CASE") Then
                iCase += 1
            ElseIf lst(j).IsWord("END") AndAlso iCase > 0 Then
                iCase -= 1
            ElseIf iDepth = 0 AndAlso iCase = 0 AndAlso lst(j).IsWord("ELSE", "END", "IF") Then
                iBound = j
                Exit For
            End If
        Next
        Dim lstFirst = SplitStatements(lst.GetRange(iStart, iBound - iStart))(0)
        i = lst.IndexOf(lstFirst(lstFirst.Count - 1), iStart) + 1
        Return New List(Of TSqlStatement) From {MakeStatement(lstFirst)}
    End Function

    Public Function Tokenize(sSql As String) As List(Of Token)
        Dim lst As New List(Of Token)
        Dim i As Integer = 0
        Dim n As Integer = sSql.Length
        While i < n
            Dim c As Char = sSql(i)
            Dim iStart As Integer = i
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(sSql(i)) : i += 1 : End While
                lst.Add(New Token(TokenKind.Space, sSql.Substring(iStart, i - iStart)))
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sSql(i + 1) = "-"c Then
                While i < n AndAlso sSql(i) <> vbLf(0) : i += 1 : End While
                lst.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sSql(i + 1) = "*"c Then
                Dim iEnd As Integer = sSql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(iEnd < 0, n, iEnd + 2)
                lst.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sSql(i + 1) = "'"c) Then
                ' N'..' is SQL Server's Unicode literal; SQLite's strings are Unicode already.
                If c <> "'"c Then i += 1
                Dim iQuote As Integer = i
                i += 1
                While i < n
                    If sSql(i) = "'"c Then
                        If i + 1 < n AndAlso sSql(i + 1) = "'"c Then
                            i += 2
                            Continue While
                        End If
                        i += 1
                        Exit While
                    End If
                    i += 1
                End While
                lst.Add(New Token(TokenKind.Text, sSql.Substring(iQuote, i - iQuote)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim cClose As Char = If(c = "["c, "]"c, """"c)
                i += 1
                While i < n
                    If sSql(i) = cClose Then
                        If i + 1 < n AndAlso sSql(i + 1) = cClose Then
                            i += 2
                            Continue While
                        End If
                        i += 1
                        Exit While
                    End If
                    i += 1
                End While
                Dim sName As String = sSql.Substring(iStart, i - iStart)
                ' [Col ]: SQL Server leaves out the trailing spaces of a name.
                If c = "["c AndAlso sName.EndsWith(" ]") Then sName = sName.Substring(0, sName.Length - 1).TrimEnd() & "]"
                lst.Add(New Token(TokenKind.Name, sName))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While i < n AndAlso (Char.IsLetterOrDigit(sSql(i)) OrElse "_@#$".IndexOf(sSql(i)) >= 0) : i += 1 : End While
                Dim sWord As String = sSql.Substring(iStart, i - iStart)
                ' A batch's own variable may be named @@X; SQLite's parameter names take one @.
                If sWord.StartsWith("@@") AndAlso Array.IndexOf(_SystemVariables, sWord.Substring(2).ToUpperInvariant()) < 0 Then sWord = "@__" & sWord.Substring(2)
                lst.Add(New Token(TokenKind.Word, sWord))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sSql(i + 1))) Then
                ' A number ends where its digits do, as SQL Server reads it: 1ORDER BY is 1 and ORDER BY.
                If c = "0"c AndAlso i + 1 < n AndAlso (sSql(i + 1) = "x"c OrElse sSql(i + 1) = "X"c) Then
                    i += 2
                    While i < n AndAlso Uri.IsHexDigit(sSql(i)) : i += 1 : End While
                Else
                    While i < n AndAlso (Char.IsDigit(sSql(i)) OrElse sSql(i) = "."c) : i += 1 : End While
                    ' An exponent: e or E, a sign maybe, and digits.
                    Dim iSign As Integer = i + 1
                    If iSign < n AndAlso (sSql(iSign) = "+"c OrElse sSql(iSign) = "-"c) Then iSign += 1
                    If i < n AndAlso (sSql(i) = "e"c OrElse sSql(i) = "E"c) AndAlso iSign < n AndAlso Char.IsDigit(sSql(iSign)) Then
                        i = iSign
                        While i < n AndAlso Char.IsDigit(sSql(i)) : i += 1 : End While
                    End If
                End If
                lst.Add(New Token(TokenKind.Number, sSql.Substring(iStart, i - iStart)))
                If i < n AndAlso (Char.IsLetter(sSql(i)) OrElse sSql(i) = "_"c) Then lst.Add(New Token(TokenKind.Space, " "))
            Else
                Dim s2 As String = If(i + 1 < n, sSql.Substring(i, 2), "")
                If s2 = "<=" OrElse s2 = ">=" OrElse s2 = "<>" OrElse s2 = "!=" OrElse s2 = "||" Then
                    i += 2
                Else
                    i += 1
                End If
                lst.Add(New Token(TokenKind.Symbol, sSql.Substring(iStart, i - iStart)))
            End If
        End While
        Return lst
    End Function

    ''' <summary>T-SQL needs no separator between statements: a new one starts at its first keyword.</summary>
    Public Function SplitStatements(lstTokens As List(Of Token)) As List(Of List(Of Token))
        Dim lstResult As New List(Of List(Of Token))
        Dim lstCurrent As New List(Of Token)
        Dim iDepth As Integer = 0
        Dim sFirst As String = ""
        Dim bSeenSet As Boolean = False
        Dim bSeenSelect As Boolean = False
        Dim bSeenValues As Boolean = False
        Dim tokPrev As Token = Nothing

        For i As Integer = 0 To lstTokens.Count - 1
            Dim tok = lstTokens(i)
            If tok.IsSymbol("(") Then iDepth += 1
            If tok.IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso tok.IsSymbol(";") Then
                lstResult.Add(lstCurrent)
                lstCurrent = New List(Of Token)
                sFirst = "" : bSeenSet = False : bSeenSelect = False : bSeenValues = False : tokPrev = Nothing
                Continue For
            End If

            If iDepth = 0 AndAlso sFirst <> "" AndAlso IsCursorStatement(lstTokens, i) Then
                lstResult.Add(lstCurrent)
                lstCurrent = New List(Of Token)
                sFirst = "" : bSeenSet = False : bSeenSelect = False : bSeenValues = False
            ElseIf iDepth = 0 AndAlso tok.Kind = TokenKind.Word AndAlso tok.IsWord(_StatementWords) AndAlso sFirst <> "" Then
                Dim bNew As Boolean = True
                Dim sWord As String = tok.Text.ToUpperInvariant()
                Select Case sWord
                    Case "SELECT"
                        If (sFirst = "INSERT" OrElse sFirst = "WITH") AndAlso Not bSeenSelect AndAlso Not bSeenValues Then bNew = False
                        If tokPrev IsNot Nothing AndAlso tokPrev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT", "AS", "FOR") Then bNew = False
                    Case "SET"
                        If sFirst = "UPDATE" AndAlso Not bSeenSet Then bNew = False
                    Case "UPDATE", "DELETE", "INSERT"
                        If sFirst = "WITH" AndAlso Not bSeenSelect Then bNew = False
                        If tokPrev IsNot Nothing AndAlso tokPrev.IsWord("ON") AndAlso sFirst <> "SET" Then bNew = False
                    Case "EXEC", "EXECUTE"
                        If sFirst = "INSERT" AndAlso Not bSeenSelect AndAlso Not bSeenValues Then bNew = False
                    Case "WITH"
                        bNew = IsCommonTableExpression(lstTokens, i)
                End Select
                If bNew Then
                    lstResult.Add(lstCurrent)
                    lstCurrent = New List(Of Token)
                    sFirst = "" : bSeenSet = False : bSeenSelect = False : bSeenValues = False
                End If
            End If

            If tok.Kind <> TokenKind.Space Then
                If sFirst = "" Then
                    sFirst = tok.Text.ToUpperInvariant()
                ElseIf iDepth = 0 Then
                    If tok.IsWord("SET") Then bSeenSet = True
                    If tok.IsWord("VALUES") Then bSeenValues = True
                    If tok.IsWord("SELECT", "INSERT", "UPDATE", "DELETE") Then bSeenSelect = True
                End If
                tokPrev = tok
            End If
            lstCurrent.Add(tok)
        Next
        lstResult.Add(lstCurrent)
        lstResult.RemoveAll(Function(l) l.TrueForAll(Function(t) t.Kind = TokenKind.Space))
        Return lstResult
    End Function

    ''' <summary>OPEN, CLOSE or DEALLOCATE at i followed by a name (a cursor's), not by a keyword.</summary>
    Private Function IsCursorStatement(lstTokens As List(Of Token), i As Integer) As Boolean
        If Not lstTokens(i).IsWord(_CursorWords) Then Return False
        Dim iName = NextSignificant(lstTokens, i)
        Return iName >= 0 AndAlso (lstTokens(iName).Kind = TokenKind.Name OrElse
                                   (lstTokens(iName).Kind = TokenKind.Word AndAlso Not lstTokens(iName).IsWord(_NotTerms) AndAlso Not lstTokens(iName).IsWord("ASC", "DESC")))
    End Function

    Private Function IsCommonTableExpression(lstTokens As List(Of Token), iWith As Integer) As Boolean
        Dim iName = NextSignificant(lstTokens, iWith)
        If iName < 0 OrElse (lstTokens(iName).Kind <> TokenKind.Word AndAlso lstTokens(iName).Kind <> TokenKind.Name) Then Return False
        Dim iAfter = NextSignificant(lstTokens, iName)
        Return iAfter >= 0 AndAlso (lstTokens(iAfter).IsWord("AS") OrElse lstTokens(iAfter).IsSymbol("("))
    End Function

    Friend Function NextSignificant(lst As List(Of Token), i As Integer) As Integer
        For j As Integer = i + 1 To lst.Count - 1
            If lst(j).Kind <> TokenKind.Space Then Return j
        Next
        Return -1
    End Function

    Friend Function PrevSignificant(lst As List(Of Token), i As Integer) As Integer
        For j As Integer = i - 1 To 0 Step -1
            If lst(j).Kind <> TokenKind.Space Then Return j
        Next
        Return -1
    End Function

    ''' <summary>Index of the ")" that closes the "(" at iOpen.</summary>
    Friend Function MatchingParen(lst As List(Of Token), iOpen As Integer) As Integer
        Dim iDepth As Integer = 0
        For j As Integer = iOpen To lst.Count - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then
                iDepth -= 1
                If iDepth = 0 Then Return j
            End If
        Next
        Return lst.Count - 1
    End Function

    Friend Function Join(lst As List(Of Token), iFrom As Integer, iTo As Integer) As String
        Dim sb As New Text.StringBuilder
        For j As Integer = iFrom To iTo
            sb.Append(lst(j).Text)
        Next
        Return sb.ToString()
    End Function

    Private Function MakeStatement(lstTokens As List(Of Token)) As TSqlStatement
        Dim st As New TSqlStatement
        Dim iFirst = NextSignificant(lstTokens, -1)
        Dim tokFirst = lstTokens(iFirst)

        If tokFirst.IsWord("DECLARE") Then
            Dim iTable = NextSignificant(lstTokens, iFirst)
            If lstTokens(iTable).Kind = TokenKind.Name AndAlso lstTokens(iTable).Text.StartsWith("[@") Then
                ' A table variable (NameTableVariables): its temporary table, made anew.
                Dim iColumns = lstTokens.FindIndex(iTable, Function(t) t.IsSymbol("("))
                st.Kind = StatementKind.IfElse
                st.Sql = "SELECT 1"
                st.ThenPart.Add(New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = "DROP TABLE IF EXISTS temp." & lstTokens(iTable).Text})
                st.ThenPart.Add(New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = Rewrite(Tokenize("CREATE TABLE temp." & lstTokens(iTable).Text & " " & Join(lstTokens, iColumns, lstTokens.Count - 1)))})
                Return st
            End If
            Dim iCursor = NextSignificant(lstTokens, iTable)
            If iCursor >= 0 AndAlso lstTokens(iCursor).IsWord("CURSOR") AndAlso Not lstTokens(iTable).Text.StartsWith("@") Then
                ' DECLARE c CURSOR [options] FOR SELECT ...: OPEN runs the SELECT.
                Dim iFor = lstTokens.FindIndex(iCursor, Function(t) t.IsWord("FOR"))
                Return New TSqlStatement With {.Kind = StatementKind.Cursor, .Routine = "DECLARE", .Cursor = TSqlRoutines.PlainName(lstTokens(iTable).Text),
                                               .Sql = Rewrite(lstTokens.GetRange(iFor + 1, lstTokens.Count - iFor - 1))}
            End If
            st.Kind = StatementKind.DeclareVariables
            ' DECLARE @a type [= value] [, @b type [= value]] ...
            For Each lstPart In SplitTopLevel(lstTokens, iFirst + 1, lstTokens.Count - 1)
                Dim iVar = NextSignificant(lstPart, -1)
                If iVar < 0 Then Continue For
                Dim sValue As String = Nothing
                Dim iEquals = lstPart.FindIndex(Function(t) t.IsSymbol("="))
                If iEquals >= 0 Then sValue = Rewrite(lstPart.GetRange(iEquals + 1, lstPart.Count - iEquals - 1))
                st.Variables.Add(New KeyValuePair(Of String, String)(lstPart(iVar).Text, sValue))
                Dim iType = NextSignificant(lstPart, iVar)
                If iType >= 0 AndAlso lstPart(iType).IsWord("AS") Then iType = NextSignificant(lstPart, iType)
                If iType >= 0 Then st.VariableTypes(lstPart(iVar).Text) = Join(lstPart, iType, If(iEquals >= 0, iEquals, lstPart.Count) - 1).Trim()
            Next
            Return st
        End If

        If tokFirst.IsWord("EXEC", "EXECUTE") Then
            ' EXEC ('batch'): SQL Server's dynamic SQL; the text runs as a batch of its own.
            Dim iOpen = NextSignificant(lstTokens, iFirst)
            Dim iText = If(iOpen >= 0 AndAlso lstTokens(iOpen).IsSymbol("("), NextSignificant(lstTokens, iOpen), -1)
            If iText >= 0 AndAlso lstTokens(iText).Kind = TokenKind.Text AndAlso NextSignificant(lstTokens, iText) >= 0 AndAlso
               lstTokens(NextSignificant(lstTokens, iText)).IsSymbol(")") Then
                Dim sText As String = lstTokens(iText).Text
                st.Kind = StatementKind.IfElse
                st.Sql = "SELECT 1"
                st.ThenPart = Parse(sText.Substring(1, sText.Length - 2).Replace("''", "'"))
                Return st
            End If
        End If

        If tokFirst.IsWord("EXEC", "EXECUTE") Then Return TSqlRoutines.ExecStatement(lstTokens, iFirst)

        If tokFirst.IsWord("FETCH") OrElse IsCursorStatement(lstTokens, iFirst) Then
            ' OPEN c, CLOSE c, DEALLOCATE c, FETCH [NEXT] [FROM] c [INTO @a, @b, ...]
            st.Kind = StatementKind.Cursor
            st.Routine = tokFirst.Text.ToUpperInvariant()
            Dim iName = NextSignificant(lstTokens, iFirst)
            While lstTokens(iName).IsWord("NEXT", "FROM", "GLOBAL")
                iName = NextSignificant(lstTokens, iName)
            End While
            st.Cursor = TSqlRoutines.PlainName(lstTokens(iName).Text)
            Dim iInto = NextSignificant(lstTokens, iName)
            If iInto >= 0 AndAlso lstTokens(iInto).IsWord("INTO") Then
                For Each lstPart In SplitTopLevel(lstTokens, iInto + 1, lstTokens.Count - 1)
                    st.Variables.Add(New KeyValuePair(Of String, String)(lstPart(NextSignificant(lstPart, -1)).Text, Nothing))
                Next
            End If
            Return st
        End If

        If tokFirst.IsWord("BEGIN", "COMMIT", "ROLLBACK") AndAlso (Not tokFirst.IsWord("BEGIN") OrElse lstTokens(NextSignificant(lstTokens, iFirst)).IsWord("TRAN", "TRANSACTION")) Then
            ' BEGIN TRAN[SACTION] ... COMMIT / ROLLBACK in the batch: a savepoint of SQLite's, inside any transaction the connection holds.
            If tokFirst.IsWord("ROLLBACK") Then
                st.Kind = StatementKind.IfElse
                st.Sql = "SELECT 1"
                st.ThenPart.Add(New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = "ROLLBACK TO " & BatchTransaction})
                st.ThenPart.Add(New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = "RELEASE " & BatchTransaction})
            Else
                st.Kind = StatementKind.Sql
                st.Sql = If(tokFirst.IsWord("BEGIN"), "SAVEPOINT ", "RELEASE ") & BatchTransaction
            End If
            Return st
        End If

        If tokFirst.IsWord("ALTER") AndAlso lstTokens(NextSignificant(lstTokens, iFirst)).IsWord("VIEW") Then
            ' ALTER VIEW v AS ...: SQLite alters no view; it is made anew.
            Dim iName = NextSignificant(lstTokens, NextSignificant(lstTokens, iFirst))
            Dim iAfter = iName
            TSqlRoutines.ReadName(lstTokens, iAfter)
            Dim lstCreate As New List(Of Token)(lstTokens)
            lstCreate(iFirst) = New Token(TokenKind.Word, "CREATE")
            st.Kind = StatementKind.IfElse
            st.Sql = "SELECT 1"
            st.ThenPart.Add(New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = Rewrite(Tokenize("DROP VIEW IF EXISTS " & Join(lstTokens, iName, iAfter)))})
            st.ThenPart.Add(New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = Rewrite(lstCreate)})
            Return st
        End If

        If tokFirst.IsWord("DROP") Then
            Dim stDrop = TSqlRoutines.DropStatement(lstTokens, iFirst)
            If stDrop IsNot Nothing Then Return stDrop
        End If

        If tokFirst.IsWord("RETURN") Then
            st.Kind = StatementKind.Return
            If NextSignificant(lstTokens, iFirst) >= 0 Then st.Sql = "SELECT " & Rewrite(lstTokens.GetRange(iFirst + 1, lstTokens.Count - iFirst - 1))
            Return st
        End If

        If tokFirst.IsWord("SELECT") Then
            Dim iInto = SelectInto(lstTokens, iFirst)
            If iInto >= 0 Then
                Dim iTarget = NextSignificant(lstTokens, iInto)
                Dim lstSelect As New List(Of Token)(lstTokens)
                lstSelect.RemoveRange(iInto, iTarget - iInto + 1)
                st.Kind = StatementKind.SelectInto
                st.Routine = Rewrite(lstTokens.GetRange(iTarget, 1)).Trim()
                st.Sql = Rewrite(lstSelect)
                ReadColumnTypes(lstSelect, st)
                Return st
            End If
            Dim iItem = FirstSelectItem(lstTokens, iFirst)
            If iItem >= 0 AndAlso lstTokens(iItem).Text.StartsWith("@") AndAlso NextSignificant(lstTokens, iItem) >= 0 AndAlso lstTokens(NextSignificant(lstTokens, iItem)).IsSymbol("=") Then
                st.Kind = StatementKind.SelectVariables
                st.Sql = Rewrite(lstTokens)
                Return st
            End If
        End If

        If tokFirst.IsWord("RAISERROR") Then
            ' RAISERROR (message, severity, state, ...): SQLite's RAISERROR function fails the statement
            ' above severity 10 and gives NULL otherwise; nothing is run after it here.
            st.Kind = StatementKind.IfElse
            st.Sql = "SELECT " & Rewrite(lstTokens) & " IS NULL"
            Return st
        End If

        If tokFirst.IsWord("SET") Then
            Dim iVar = NextSignificant(lstTokens, iFirst)
            If iVar >= 0 AndAlso lstTokens(iVar).Text.StartsWith("@") Then
                st.Kind = StatementKind.SetVariable
                Dim iEquals = NextSignificant(lstTokens, iVar)
                st.Variables.Add(New KeyValuePair(Of String, String)(lstTokens(iVar).Text, Rewrite(lstTokens.GetRange(iEquals + 1, lstTokens.Count - iEquals - 1))))
            Else
                ' SET NOCOUNT ON and other session options: nothing to do on SQLite.
                st.Kind = StatementKind.Ignore
            End If
            Return st
        End If

        If tokFirst.IsWord("INSERT", "UPDATE", "DELETE") Then
            Dim stOutput = OutputStatement(lstTokens)
            If stOutput IsNot Nothing Then Return stOutput
        End If

        st.Kind = StatementKind.Sql
        st.Sql = Rewrite(lstTokens)
        If tokFirst.IsWord("SELECT", "WITH") Then ReadColumnTypes(lstTokens, st)
        Return st
    End Function

    ''' <summary>The INTO of SELECT list INTO table FROM ..., at the SELECT's own level; -1 where there is none.</summary>
    Private Function SelectInto(lst As List(Of Token), iSelect As Integer) As Integer
        Dim iDepth As Integer = 0
        For j As Integer = iSelect + 1 To lst.Count - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lst(j).IsWord("FROM", "UNION", "WHERE") Then Return -1
            If iDepth = 0 AndAlso lst(j).IsWord("INTO") Then Return j
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The types of the outer SELECT's items that SQL Server types and SQLite doesn't (TSqlStatement.ColumnTypes):
    ''' SQLite gives an expression's value with no declared type, where SQL Server gives CAST's or CONVERT's type,
    ''' a function's RETURNS type, and ISNULL its first argument's type.
    ''' </summary>
    Private Sub ReadColumnTypes(lst As List(Of Token), st As TSqlStatement)
        Dim iSelect As Integer = -1, iDepth As Integer = 0
        For j As Integer = 0 To lst.Count - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lst(j).IsWord("SELECT") Then iSelect = j : Exit For
        Next
        If iSelect < 0 Then Exit Sub
        Dim lstTypes As New List(Of String)
        Dim lstProbe As New List(Of List(Of Token))
        Dim iFrom As Integer = -1
        Dim iItem = FirstSelectItem(lst, iSelect)
        While iItem >= 0
            Dim iEnd As Integer = lst.Count
            Dim bMore As Boolean = False
            iDepth = 0
            For j As Integer = iItem To lst.Count - 1
                If lst(j).IsSymbol("(") Then iDepth += 1
                If lst(j).IsSymbol(")") Then iDepth -= 1
                If iDepth < 0 OrElse (iDepth = 0 AndAlso lst(j).IsWord(_SelectListEnds)) Then iEnd = j : Exit For
                If iDepth = 0 AndAlso lst(j).IsSymbol(",") Then iEnd = j : bMore = True : Exit For
            Next
            lstTypes.Add(ItemType(lst.GetRange(iItem, iEnd - iItem), lstProbe))
            If Not bMore Then
                If iEnd < lst.Count AndAlso lst(iEnd).IsWord("FROM") Then iFrom = iEnd
                Exit While
            End If
            iItem = NextSignificant(lst, iEnd)
        End While
        If lstTypes.TrueForAll(Function(s) s Is Nothing OrElse s = "*") Then Exit Sub
        st.ColumnTypes = lstTypes
        If lstProbe.Count = 0 Then Exit Sub
        ' The probe's FROM runs to the statement's ORDER BY (which may name the list's aliases) or next SELECT.
        Dim lstProbeSql As New List(Of Token) From {New Token(TokenKind.Word, "SELECT"), New Token(TokenKind.Space, " ")}
        For k As Integer = 0 To lstProbe.Count - 1
            If k > 0 Then lstProbeSql.Add(New Token(TokenKind.Symbol, ","))
            lstProbeSql.AddRange(lstProbe(k))
        Next
        If iFrom >= 0 Then
            Dim iTo As Integer = lst.Count
            iDepth = 0
            For j As Integer = iFrom To lst.Count - 1
                If lst(j).IsSymbol("(") Then iDepth += 1
                If lst(j).IsSymbol(")") Then iDepth -= 1
                If iDepth = 0 AndAlso lst(j).IsWord("ORDER", "UNION", "EXCEPT", "INTERSECT", "FOR", "OPTION") Then iTo = j : Exit For
            Next
            lstProbeSql.Add(New Token(TokenKind.Space, " "))
            lstProbeSql.AddRange(lst.GetRange(iFrom, iTo - iFrom))
        End If
        st.TypeProbe = Rewrite(lstProbeSql) & " LIMIT 0"
    End Sub

    ''' <summary>The type of one item of a SELECT list ([alias =] expression [[AS] alias]), as ColumnTypes holds it.</summary>
    Private Function ItemType(lstItem As List(Of Token), lstProbe As List(Of List(Of Token))) As String
        Dim iStart = NextSignificant(lstItem, -1)
        If iStart < 0 Then Return Nothing
        Dim iLast = PrevSignificant(lstItem, lstItem.Count)
        If lstItem(iLast).IsSymbol("*") Then Return "*"
        Dim iEquals = NextSignificant(lstItem, iStart)
        If (lstItem(iStart).Kind = TokenKind.Name OrElse (lstItem(iStart).Kind = TokenKind.Word AndAlso Not lstItem(iStart).Text.StartsWith("@"))) AndAlso
           iEquals >= 0 AndAlso lstItem(iEquals).IsSymbol("=") Then iStart = NextSignificant(lstItem, iEquals)
        Dim iEnd = TermEnd(lstItem, iStart)
        If iEnd < 0 Then Return Nothing
        ' Nothing may follow the term but its alias.
        Dim iAfter = NextSignificant(lstItem, iEnd)
        If iAfter >= 0 AndAlso lstItem(iAfter).IsWord("AS") Then iAfter = NextSignificant(lstItem, iAfter)
        If iAfter >= 0 AndAlso iAfter <> iLast Then Return Nothing
        Return TermType(lstItem.GetRange(iStart, iEnd - iStart + 1), False, lstProbe)
    End Function

    ''' <summary>
    ''' The type of a term: CAST's or CONVERT's type, a database function's, GETDATE's, NEWID's, ISNULL's first argument's and DATEADD's date's; of a
    ''' column only as that argument (bColumn), for elsewhere SQLite gives a column's declared type itself.
    ''' </summary>
    Private Function TermType(lstTerm As List(Of Token), bColumn As Boolean, lstProbe As List(Of List(Of Token))) As String
        Dim iFirst = NextSignificant(lstTerm, -1)
        Dim iOpen = lstTerm.FindIndex(Function(t) t.IsSymbol("("))
        ' A lone text literal is VARCHAR in SQL Server; SQLite gives it no type when the result has no rows.
        If lstTerm(iFirst).Kind = TokenKind.Text AndAlso iFirst = PrevSignificant(lstTerm, lstTerm.Count) Then Return "VARCHAR"
        If lstTerm(iFirst).IsWord("CASE") Then Return CaseType(lstTerm, iFirst, lstProbe)
        If iOpen < 0 Then
            If Not bColumn OrElse lstTerm(iFirst).Text.StartsWith("@") OrElse Not (lstTerm(iFirst).Kind = TokenKind.Name OrElse lstTerm(iFirst).Kind = TokenKind.Word) Then Return Nothing
            lstProbe.Add(lstTerm)
            Return "@probe " & (lstProbe.Count - 1)
        End If
        Dim iClose = MatchingParen(lstTerm, iOpen)
        Dim lstArgs = SplitTopLevel(lstTerm, iOpen + 1, iClose - 1)
        If lstTerm(iFirst).IsWord("CAST") Then
            Dim lstArg = lstArgs(0)
            Dim iAs = lstArg.FindLastIndex(Function(t) t.IsWord("AS"))
            If iAs < 0 Then Return Nothing
            Return lstArg(NextSignificant(lstArg, iAs)).Text
        ElseIf lstTerm(iFirst).IsWord("CONVERT") Then
            Return lstArgs(0)(NextSignificant(lstArgs(0), -1)).Text
        ElseIf lstTerm(iFirst).IsWord("GETDATE") Then
            Return "DATETIME"
        ElseIf lstTerm(iFirst).IsWord("NEWID") Then
            Return "UNIQUEIDENTIFIER"
        ElseIf (lstTerm(iFirst).IsWord("ISNULL") AndAlso lstArgs.Count = 2) OrElse (lstTerm(iFirst).IsWord("DATEADD") AndAlso lstArgs.Count = 3) Then
            ' ISNULL(x, y) and DATEADD(part, n, x) take x's type.
            Dim lstArg = lstArgs(If(lstArgs.Count = 3, 2, 0))
            Dim iArg = NextSignificant(lstArg, -1)
            If iArg < 0 OrElse TermEnd(lstArg, iArg) <> PrevSignificant(lstArg, lstArg.Count) Then Return Nothing
            Return TermType(lstArg.GetRange(iArg, lstArg.Count - iArg), True, lstProbe)
        End If
        Dim iDot = NextSignificant(lstTerm, iFirst)
        If iDot >= 0 AndAlso lstTerm(iDot).IsSymbol(".") AndAlso TSqlRoutines.PlainName(lstTerm(iFirst).Text).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then
            Dim iName = iFirst
            Return "@function " & TSqlRoutines.ReadName(lstTerm, iName)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A CASE whose every result (THEN, ELSE) is a text literal or a column: "@case " and their types joined by "|", which
    ''' ColumnTypeNames makes NVARCHAR when all are text (SQL Server's type for it, which SQLite gives no result without rows).
    ''' </summary>
    Private Function CaseType(lstTerm As List(Of Token), iCase As Integer, lstProbe As List(Of List(Of Token))) As String
        Dim iProbes As Integer = lstProbe.Count
        Dim lstTypes As New List(Of String)
        Dim iNested As Integer = 0, iDepth As Integer = 0, iBranch As Integer = -1
        For j As Integer = iCase To lstTerm.Count - 1
            If lstTerm(j).IsSymbol("(") Then iDepth += 1
            If lstTerm(j).IsSymbol(")") Then iDepth -= 1
            If lstTerm(j).IsWord("CASE") Then iNested += 1
            Dim bEnd As Boolean = lstTerm(j).IsWord("END") AndAlso iNested = 1
            If lstTerm(j).IsWord("END") Then iNested -= 1
            If iNested <> 1 OrElse iDepth <> 0 Then If Not bEnd Then Continue For
            If iBranch >= 0 AndAlso (bEnd OrElse lstTerm(j).IsWord("WHEN", "ELSE")) Then
                Dim lstBranch = lstTerm.GetRange(iBranch, j - iBranch)
                Dim iStart = NextSignificant(lstBranch, -1)
                Dim sType As String = Nothing
                If iStart >= 0 AndAlso TermEnd(lstBranch, iStart) = PrevSignificant(lstBranch, lstBranch.Count) Then sType = TermType(lstBranch.GetRange(iStart, lstBranch.Count - iStart), True, lstProbe)
                If sType Is Nothing OrElse sType.StartsWith("@case ") Then lstProbe.RemoveRange(iProbes, lstProbe.Count - iProbes) : Return Nothing
                lstTypes.Add(sType)
                iBranch = -1
            End If
            If lstTerm(j).IsWord("THEN", "ELSE") Then iBranch = j + 1
            If bEnd Then Exit For
        Next
        If lstTypes.Count = 0 Then Return Nothing
        Return "@case " & String.Join("|", lstTypes)
    End Function

    ''' <summary>
    ''' INSERT / UPDATE / DELETE ... OUTPUT INSERTED.a, ... [INTO @t [(cols)]] ...: SQLite's RETURNING a, ...
    ''' gives the rows; with INTO, the command writes them into the table (Kind OutputInto), else they are
    ''' the statement's result. (DELETED.x gives the value after an UPDATE, not before.)
    ''' </summary>
    Private Function OutputStatement(lstIn As List(Of Token)) As TSqlStatement
        Dim iOutput As Integer = -1, iDepth As Integer = 0
        For j As Integer = 0 To lstIn.Count - 1
            If lstIn(j).IsSymbol("(") Then iDepth += 1
            If lstIn(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lstIn(j).IsWord("OUTPUT") Then iOutput = j : Exit For
        Next
        If iOutput < 0 Then Return Nothing
        ' The clause runs to INTO target [(columns)], or to the next part of the statement.
        Dim iEnd As Integer = lstIn.Count - 1, iInto As Integer = -1
        iDepth = 0
        For j As Integer = iOutput + 1 To lstIn.Count - 1
            If lstIn(j).IsSymbol("(") Then iDepth += 1
            If lstIn(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lstIn(j).IsWord("INTO") Then iInto = j : Exit For
            If iDepth = 0 AndAlso lstIn(j).IsWord("SELECT", "VALUES", "FROM", "WHERE", "DEFAULT") Then iEnd = j - 1 : Exit For
        Next
        Dim lstReturning = lstIn.GetRange(iOutput + 1, If(iInto >= 0, iInto, iEnd + 1) - iOutput - 1)
        For j As Integer = lstReturning.Count - 2 To 0 Step -1
            If lstReturning(j).IsWord("INSERTED", "DELETED") AndAlso lstReturning(j + 1).IsSymbol(".") Then lstReturning.RemoveRange(j, 2)
        Next
        Dim st As New TSqlStatement With {.Kind = StatementKind.Sql}
        If iInto >= 0 Then
            Dim iTarget = NextSignificant(lstIn, iInto)
            iEnd = iTarget
            Dim iColumns = NextSignificant(lstIn, iTarget)
            If iColumns >= 0 AndAlso lstIn(iColumns).IsSymbol("(") Then iEnd = MatchingParen(lstIn, iColumns)
            st.Kind = StatementKind.OutputInto
            st.Routine = "INSERT INTO " & Join(lstIn, iTarget, iEnd)
        End If
        Dim lst As New List(Of Token)(lstIn)
        lst.RemoveRange(iOutput, iEnd - iOutput + 1)
        st.Sql = Rewrite(lst) & " RETURNING " & Rewrite(lstReturning)
        Return st
    End Function

    Private ReadOnly _FromEnds As String() = {"WHERE", "GROUP", "ORDER", "OPTION", "HAVING", "UNION"}
    Private ReadOnly _NotAliases As String() = {"INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "JOIN", "ON", "WHERE", "GROUP", "ORDER", "OPTION", "HAVING", "UNION"}

    ''' <summary>
    ''' The row source that an UPDATE's or DELETE's target names in the FROM from iFrom, outside parentheses: the
    ''' table whose alias it is (UPDATE a ... FROM T [AS] a), or the table itself, by its alias where it has one
    ''' (UPDATE T ... FROM X JOIN T [AS] a). False where the FROM names it nowhere.
    ''' </summary>
    Private Function FindTargetInFrom(lst As List(Of Token), iFrom As Integer, sTarget As String, ByRef sTable As String, ByRef sRef As String) As Boolean
        Dim iDepth As Integer = 0
        ' Parentheses around joins (FROM (T JOIN X ON c)) hide nothing; those of a subquery or a call do.
        Dim stkCounted As New Stack(Of Boolean)
        For j As Integer = iFrom + 1 To lst.Count - 1
            If lst(j).IsSymbol("(") Then
                Dim iBeforeParen = PrevSignificant(lst, j)
                Dim iInside = NextSignificant(lst, j)
                Dim bGroup As Boolean = iDepth = 0 AndAlso (lst(iBeforeParen).IsWord("FROM", "JOIN") OrElse lst(iBeforeParen).IsSymbol("(")) AndAlso
                                        iInside >= 0 AndAlso Not lst(iInside).IsWord("SELECT", "WITH")
                stkCounted.Push(Not bGroup)
                If Not bGroup Then iDepth += 1
            End If
            If lst(j).IsSymbol(")") Then
                If stkCounted.Count = 0 Then Exit For
                If stkCounted.Pop() Then iDepth -= 1
            End If
            If iDepth < 0 OrElse (iDepth = 0 AndAlso lst(j).IsWord(_FromEnds)) Then Exit For
            If iDepth <> 0 OrElse (lst(j).Kind <> TokenKind.Word AndAlso lst(j).Kind <> TokenKind.Name) Then Continue For
            If Not String.Equals(TSqlRoutines.PlainName(lst(j).Text), sTarget, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim iBefore = PrevSignificant(lst, j)
            If lst(iBefore).IsWord("FROM", "JOIN") OrElse lst(iBefore).IsSymbol(",") OrElse lst(iBefore).IsSymbol("(") Then
                sTable = lst(j).Text
                sRef = sTable
                Dim iAlias = NextSignificant(lst, j)
                If iAlias >= 0 AndAlso lst(iAlias).IsWord("AS") Then iAlias = NextSignificant(lst, iAlias)
                If iAlias >= 0 AndAlso (lst(iAlias).Kind = TokenKind.Name OrElse (lst(iAlias).Kind = TokenKind.Word AndAlso Not lst(iAlias).IsWord(_NotAliases))) Then sRef = lst(iAlias).Text
                Return True
            End If
            If lst(iBefore).IsWord("AS") Then iBefore = PrevSignificant(lst, iBefore)
            If (lst(iBefore).Kind = TokenKind.Name OrElse lst(iBefore).Kind = TokenKind.Word) AndAlso Not lst(iBefore).IsWord(_NotTerms) Then
                sTable = lst(iBefore).Text
                sRef = lst(j).Text
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' UPDATE T SET [T.]c = x, ... FROM ... [WHERE ...]. SQLite's SET names a column alone, and its UPDATE ... FROM
    ''' may not name the target again. So, where the FROM names the target (its alias, or the table itself), the new
    ''' values are worked out for each row over the whole FROM and set by rowid:
    ''' UPDATE T SET c = __u.[__value0] FROM (SELECT a.rowid AS __rowid, x AS [__value0], ... FROM ... T [AS] a ...
    ''' [WHERE ...]) AS __u WHERE T.rowid = __u.__rowid. A FROM that leaves the target out is SQLite's own.
    ''' </summary>
    Private Sub RewriteUpdateFrom(lst As List(Of Token), iUpdate As Integer)
        Dim iTarget = NextSignificant(lst, iUpdate)
        Dim iSet = If(iTarget >= 0, NextSignificant(lst, iTarget), -1)
        If iSet < 0 OrElse Not lst(iSet).IsWord("SET") Then Exit Sub
        Dim sTarget As String = TSqlRoutines.PlainName(lst(iTarget).Text)
        Dim iFrom As Integer = -1, iDepth As Integer = 0
        For j As Integer = iSet + 1 To lst.Count - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lst(j).IsWord("FROM") Then iFrom = j : Exit For
        Next
        If iFrom < 0 Then Exit Sub
        Dim sTable As String = Nothing, sRef As String = Nothing
        If Not FindTargetInFrom(lst, iFrom, sTarget, sTable, sRef) Then Exit Sub

        Dim lstNew As New List(Of Token)
        Dim lstValues As New List(Of Token)
        Dim k As Integer = 0
        For Each lstItem In SplitTopLevel(lst, iSet + 1, iFrom - 1)
            Dim iEquals = lstItem.FindIndex(Function(t) t.IsSymbol("="))
            Dim iColumn = PrevSignificant(lstItem, iEquals)
            lstNew.AddRange(Tokenize(If(k = 0, "", ", ") & lstItem(iColumn).Text & " = __u.[__value" & k & "]"))
            lstValues.AddRange(Tokenize(", "))
            lstValues.AddRange(lstItem.GetRange(iEquals + 1, lstItem.Count - iEquals - 1))
            lstValues.AddRange(Tokenize(" AS [__value" & k & "] "))
            k += 1
        Next
        lstNew.InsertRange(0, Tokenize(" SET "))
        lstNew.AddRange(Tokenize(" FROM (SELECT " & sRef & ".rowid AS __rowid"))
        lstNew.AddRange(lstValues)
        lstNew.AddRange(lst.GetRange(iFrom, lst.Count - iFrom))
        lstNew.AddRange(Tokenize(") AS __u WHERE " & sTable & ".rowid = __u.__rowid"))
        lst.RemoveRange(iTarget, lst.Count - iTarget)
        lst.Add(New Token(TokenKind.Name, sTable))
        lst.AddRange(lstNew)
    End Sub

    ''' <summary>
    ''' (VALUES (...), ...) [AS] R(c1, c2): SQLite names a VALUES table's columns column1, column2, ... and takes no
    ''' column list after its alias: (SELECT column1 AS c1, column2 AS c2 FROM (VALUES (...), ...)) [AS] R.
    ''' </summary>
    Private Sub RewriteValuesColumns(lst As List(Of Token))
        For i As Integer = lst.Count - 1 To 0 Step -1
            Dim iValues = NextSignificant(lst, i)
            If Not lst(i).IsSymbol("(") OrElse iValues < 0 OrElse Not lst(iValues).IsWord("VALUES") Then Continue For
            Dim iClose = MatchingParen(lst, i)
            Dim iAlias = NextSignificant(lst, iClose)
            If iAlias >= 0 AndAlso lst(iAlias).IsWord("AS") Then iAlias = NextSignificant(lst, iAlias)
            Dim iNames = If(iAlias >= 0, NextSignificant(lst, iAlias), -1)
            If iNames < 0 OrElse Not lst(iNames).IsSymbol("(") Then Continue For
            Dim iNamesClose = MatchingParen(lst, iNames)
            Dim lstColumns = SplitTopLevel(lst, iNames + 1, iNamesClose - 1).Select(Function(lstName, k) "column" & (k + 1) & " AS " & Join(lstName, 0, lstName.Count - 1).Trim())
            lst.RemoveRange(iNames, iNamesClose - iNames + 1)
            lst.Insert(iClose, New Token(TokenKind.Symbol, ")"))
            lst.InsertRange(i + 1, Tokenize("SELECT " & String.Join(", ", lstColumns) & " FROM ("))
        Next
    End Sub

    ''' <summary>
    ''' DELETE a FROM ... T [AS] a ... [WHERE w] (or DELETE T FROM ... T [AS a] ...): SQLite's DELETE takes one table,
    ''' so the rows go by rowid: DELETE FROM T WHERE rowid IN (SELECT a.rowid FROM ... [WHERE w]).
    ''' </summary>
    Private Sub RewriteDeleteFrom(lst As List(Of Token), iDelete As Integer)
        Dim iTarget = NextSignificant(lst, iDelete)
        If iTarget < 0 OrElse lst(iTarget).IsWord("FROM") OrElse Not (lst(iTarget).Kind = TokenKind.Name OrElse lst(iTarget).Kind = TokenKind.Word) Then Return
        Dim iFrom = NextSignificant(lst, iTarget)
        If iFrom < 0 OrElse Not lst(iFrom).IsWord("FROM") Then Return
        Dim sTable As String = lst(iTarget).Text, sRef As String = lst(iTarget).Text
        FindTargetInFrom(lst, iFrom, TSqlRoutines.PlainName(lst(iTarget).Text), sTable, sRef)
        Dim sRest As String = Join(lst, iFrom + 1, lst.Count - 1)
        lst.RemoveRange(iDelete, lst.Count - iDelete)
        lst.AddRange(Tokenize("DELETE FROM " & sTable & " WHERE rowid IN (SELECT " & sRef & ".rowid FROM " & sRest & ")"))
    End Sub
    ''' <summary>Splits tokens iFrom..iTo at the commas outside parentheses.</summary>
    Friend Function SplitTopLevel(lst As List(Of Token), iFrom As Integer, iTo As Integer) As List(Of List(Of Token))
        Dim lstResult As New List(Of List(Of Token))
        Dim lstPart As New List(Of Token)
        Dim iDepth As Integer = 0
        For j As Integer = iFrom To iTo
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lst(j).IsSymbol(",") Then
                lstResult.Add(lstPart)
                lstPart = New List(Of Token)
            Else
                lstPart.Add(lst(j))
            End If
        Next
        lstResult.Add(lstPart)
        Return lstResult
    End Function

    ''' <summary>Rewrites one statement's tokens into SQLite's dialect.</summary>
    Public Function Rewrite(lstIn As List(Of Token)) As String
        Dim lst As New List(Of Token)(lstIn)
        Dim iFirst = NextSignificant(lst, -1)
        Dim bCreateTable As Boolean = False
        If iFirst >= 0 AndAlso lst(iFirst).IsWord("CREATE") Then
            Dim iSecond = NextSignificant(lst, iFirst)
            bCreateTable = iSecond >= 0 AndAlso lst(iSecond).IsWord("TABLE")
        End If

        If iFirst >= 0 Then RewriteAssignments(lst, iFirst)
        RewriteDateTextComparisons(lst)
        RewriteApply(lst)
        RewriteForXmlPath(lst)
        RewriteValuesColumns(lst)
        If iFirst >= 0 AndAlso lst(iFirst).IsWord("UPDATE") Then RewriteUpdateFrom(lst, iFirst)
        If iFirst >= 0 AndAlso lst(iFirst).IsWord("DELETE") Then RewriteDeleteFrom(lst, iFirst)

        Dim i As Integer = 0
        While i < lst.Count
            Dim tok = lst(i)
            Dim iNext = NextSignificant(lst, i)
            Dim bCall As Boolean = iNext >= 0 AndAlso lst(iNext).IsSymbol("(")

            If tok.Kind = TokenKind.Text AndAlso _rgxIsoDate.IsMatch(tok.Text) Then
                ' '2024-01-31T10:00:00.000': SQL Server reads it as a date; SQLite compares dates as
                ' text, so it takes the form GETDATE and the parameters give, with a space.
                lst(i) = New Token(TokenKind.Text, tok.Text.Replace("T", " "))
            ElseIf tok.Kind = TokenKind.Text AndAlso _rgxSlashDate.IsMatch(tok.Text) Then
                ' '2026/03/02 10:00:00' (Format(..., "yyyy/MM/dd HH:mm:ss")): SQL Server reads it as a date too; as text,
                ' its / sorts after the - of the dates kept, so it takes their form (TSqlDates.DateFormat).
                lst(i) = New Token(TokenKind.Text, "'" & DateTime.Parse(tok.Text.Trim("'"c), Globalization.CultureInfo.InvariantCulture).ToString(TSqlDates.DateFormat, Globalization.CultureInfo.InvariantCulture) & "'")
            ElseIf tok.Kind = TokenKind.Word AndAlso tok.Text.StartsWith("#") Then
                ' #T: a temporary table, which SQLite finds by its name before the database's own.
                lst(i) = New Token(TokenKind.Name, "[" & tok.Text & "]")
            ElseIf tok.IsWord("@@IDENTITY") Then
                lst(i) = New Token(TokenKind.Word, "last_insert_rowid()")
            ElseIf tok.IsWord("@@ROWCOUNT") Then
                lst(i) = New Token(TokenKind.Word, "changes()")
            ElseIf tok.IsWord("@@SPID") Then
                ' @@SPID: the session's id, as SYS.DM_EXEC_SESSIONS holds it.
                lst(i) = New Token(TokenKind.Word, "1")
            ElseIf tok.IsWord("SCOPE_IDENTITY") AndAlso bCall Then
                lst(i) = New Token(TokenKind.Word, "last_insert_rowid")
            ElseIf tok.IsWord("RIGHT") AndAlso bCall Then
                ' RIGHT(text, n): SQLite takes RIGHT for a join word; quoted, it names the function.
                lst(i) = New Token(TokenKind.Word, """RIGHT""")
            ElseIf tok.IsWord("LIKE") AndAlso iNext >= 0 AndAlso lst(iNext).Kind = TokenKind.Text AndAlso lst(iNext).Text.Contains("[") AndAlso
                   (NextSignificant(lst, iNext) < 0 OrElse Not lst(NextSignificant(lst, iNext)).IsWord("ESCAPE")) Then
                ' LIKE 'SO[0-9]%': SQLite's LIKE knows no [ ] classes; the same test as a regular expression.
                lst(i) = New Token(TokenKind.Word, "REGEXP")
                lst(iNext) = New Token(TokenKind.Text, "'" & TSqlLikePattern.ToRegex(lst(iNext).Text.Substring(1, lst(iNext).Text.Length - 2).Replace("''", "'")).Replace("'", "''") & "'")
            ElseIf (tok.IsWord("dbo") OrElse (tok.Kind = TokenKind.Name AndAlso TSqlRoutines.PlainName(tok.Text).Equals("dbo", StringComparison.OrdinalIgnoreCase))) AndAlso
                   iNext >= 0 AndAlso lst(iNext).IsSymbol(".") Then
                Dim iName = NextSignificant(lst, iNext)
                Dim iParen = If(iName >= 0, NextSignificant(lst, iName), -1)
                Dim iBefore = PrevSignificant(lst, i)
                If iParen >= 0 AndAlso lst(iParen).IsSymbol("(") AndAlso iBefore >= 0 AndAlso lst(iBefore).IsWord("FROM", "JOIN") Then
                    ' A table function that the database doesn't hold (those it holds are its SELECT by now).
                    Throw New InvalidOperationException("Invalid object name 'dbo." & TSqlRoutines.PlainName(lst(iName).Text) & "': the database defines no table function of that name.")
                ElseIf iParen >= 0 AndAlso lst(iParen).IsSymbol("(") Then
                    ' dbo.F(args): a scalar function of the database, which the SQLite function TSQL_CALL runs.
                    Dim lstCall As New List(Of Token) From {New Token(TokenKind.Word, "TSQL_CALL"), New Token(TokenKind.Symbol, "("),
                                                            New Token(TokenKind.Text, "'" & TSqlRoutines.PlainName(lst(iName).Text).Replace("'", "''") & "'")}
                    If Not lst(NextSignificant(lst, iParen)).IsSymbol(")") Then lstCall.Add(New Token(TokenKind.Symbol, ","))
                    lst.RemoveRange(i, iParen - i + 1)
                    lst.InsertRange(i, lstCall)
                Else
                    ' dbo.[Param]: SQLite would take dbo for an attached database; the table is the main one's.
                    lst.RemoveRange(i, iNext - i + 1)
                End If
                Continue While
            ElseIf tok.IsWord("STRING_AGG") AndAlso bCall Then
                ' STRING_AGG(value, separator) [WITHIN GROUP (ORDER BY key [ASC|DESC], ...)]: SQLite's aggregates take no
                ' order, so TSQL_STRING_AGG(value, separator, 'A' or 'D' a key, key, ...) sorts the group's values itself.
                Dim iClose = MatchingParen(lst, iNext)
                Dim lstArgs = SplitTopLevel(lst, iNext + 1, iClose - 1)
                Dim iEnd As Integer = iClose
                Dim sDirections As String = ""
                Dim lstKeys As New List(Of List(Of Token))
                Dim iWithin = NextSignificant(lst, iClose)
                If iWithin >= 0 AndAlso lst(iWithin).IsWord("WITHIN") Then
                    Dim iOpen = lst.FindIndex(iWithin, Function(t) t.IsSymbol("("))
                    iEnd = MatchingParen(lst, iOpen)
                    Dim iBy = lst.FindIndex(iOpen, Function(t) t.IsWord("BY"))
                    For Each lstKey In SplitTopLevel(lst, iBy + 1, iEnd - 1)
                        Dim iLast = PrevSignificant(lstKey, lstKey.Count)
                        sDirections &= If(lstKey(iLast).IsWord("DESC"), "D", "A")
                        If lstKey(iLast).IsWord("ASC", "DESC") Then lstKey = lstKey.GetRange(0, iLast)
                        lstKeys.Add(lstKey)
                    Next
                End If
                Dim lstCall As New List(Of Token) From {New Token(TokenKind.Word, "TSQL_STRING_AGG"), New Token(TokenKind.Symbol, "(")}
                lstCall.AddRange(lstArgs(0))
                lstCall.Add(New Token(TokenKind.Symbol, ","))
                lstCall.AddRange(lstArgs(1))
                lstCall.Add(New Token(TokenKind.Symbol, ","))
                lstCall.Add(New Token(TokenKind.Text, "'" & sDirections & "'"))
                For Each lstKey In lstKeys
                    lstCall.Add(New Token(TokenKind.Symbol, ","))
                    lstCall.AddRange(lstKey)
                Next
                lstCall.Add(New Token(TokenKind.Symbol, ")"))
                lst.RemoveRange(i, iEnd - i + 1)
                lst.InsertRange(i, lstCall)
            ElseIf tok.IsWord("ISNULL") AndAlso bCall Then
                lst(i) = New Token(TokenKind.Word, "IFNULL")
                DateTextAsColumnsType(lst, iNext)
            ElseIf tok.IsWord("DATEADD", "DATEDIFF", "DATEPART") AndAlso bCall Then
                ' The date part is a bare word in T-SQL; the SQLite function takes it as text.
                Dim iPart = NextSignificant(lst, iNext)
                If iPart >= 0 AndAlso lst(iPart).Kind = TokenKind.Word Then lst(iPart) = New Token(TokenKind.Text, "'" & lst(iPart).Text & "'")
            ElseIf tok.IsWord("CONVERT") AndAlso bCall Then
                ' CONVERT(type, value [, style]): the type goes to the SQLite function as text.
                Dim iClose = MatchingParen(lst, iNext)
                Dim iComma = -1
                Dim iDepth = 0
                For j As Integer = iNext + 1 To iClose - 1
                    If lst(j).IsSymbol("(") Then iDepth += 1
                    If lst(j).IsSymbol(")") Then iDepth -= 1
                    If iDepth = 0 AndAlso lst(j).IsSymbol(",") Then iComma = j : Exit For
                Next
                If iComma > 0 Then
                    Dim sType = Join(lst, iNext + 1, iComma - 1).Trim()
                    ' CONVERT(VARCHAR(n), decimal column): the column's places (DecimalText).
                    If lst(NextSignificant(lst, iNext)).IsWord(_TextTypes) AndAlso SplitTopLevel(lst, iNext + 1, iClose - 1).Count = 2 Then DecimalText(lst, iComma + 1, iClose - 1)
                    lst.RemoveRange(iNext + 1, iComma - iNext - 1)
                    lst.Insert(iNext + 1, New Token(TokenKind.Text, "'" & sType & "'"))
                End If
            ElseIf tok.IsWord("CAST") AndAlso bCall Then
                ' CAST(x AS a date type): SQLite would make a number of it; CONVERT keeps the date.
                ' CAST('True' AS BIT): SQLite reads no 'True' as 1; CONVERT does, as SQL Server.
                Dim iClose = MatchingParen(lst, iNext)
                Dim iAs = -1
                Dim iDepth = 0
                For j As Integer = iNext + 1 To iClose - 1
                    If lst(j).IsSymbol("(") Then iDepth += 1
                    If lst(j).IsSymbol(")") Then iDepth -= 1
                    If iDepth = 0 AndAlso lst(j).IsWord("AS") Then iAs = j
                Next
                If iAs > 0 Then
                    Dim iType = NextSignificant(lst, iAs)
                    ' CAST(CAST(x AS DECIMAL(p, s)) AS NVARCHAR(n)): SQL Server writes the decimal with its s places (2.500).
                    Dim iInnerScale As Integer = -1
                    Dim iInner = NextSignificant(lst, iNext)
                    Dim iInnerOpen = If(iInner >= 0, NextSignificant(lst, iInner), -1)
                    If lst(iType).IsWord(_TextTypes) AndAlso lst(iInner).IsWord("CAST") AndAlso iInnerOpen >= 0 AndAlso lst(iInnerOpen).IsSymbol("(") AndAlso
                       PrevSignificant(lst, iAs) = MatchingParen(lst, iInnerOpen) Then
                        Dim iInnerAs = lst.FindLastIndex(MatchingParen(lst, iInnerOpen), Function(t) t.IsWord("AS"))
                        If iInnerAs > iInnerOpen Then iInnerScale = DecimalScale(lst, NextSignificant(lst, iInnerAs))
                    End If
                    Dim iScale = DecimalScale(lst, iType)
                    If iInnerScale >= 0 Then
                        lst.RemoveRange(iAs, iClose - iAs + 1)
                        lst.Insert(iAs, New Token(TokenKind.Word, " AS v) WHERE v IS NOT NULL)"))
                        lst(iNext) = New Token(TokenKind.Space, " ")
                        lst(i) = New Token(TokenKind.Word, "(SELECT printf('%." & iInnerScale & "f', v) FROM (SELECT")
                    ElseIf iScale >= 0 Then
                        ' CAST(x AS DECIMAL(p, s)): SQL Server rounds to s places and keeps the fraction in arithmetic
                        ' (CAST(7 AS DECIMAL(18,2)) / 2 = 3.5); SQLite's CAST keeps 7 an integer, and every place.
                        ' With no places (DECIMAL(18,0)) the value stays whole, and is written so (5, not 5.0).
                        lst.RemoveRange(iAs, iClose - iAs)
                        lst.Insert(iAs, New Token(TokenKind.Word, " AS REAL), " & iScale & If(iScale = 0, ") AS INTEGER", "")))
                        lst(i) = New Token(TokenKind.Word, If(iScale = 0, "CAST(ROUND(CAST", "ROUND(CAST"))
                    ElseIf lst(iType).IsWord(_TextTypes) Then
                        ' CAST(decimal column AS VARCHAR(n)): the column's places (DecimalText).
                        DecimalText(lst, iNext + 1, iAs - 1)
                    ElseIf lst(iType).IsWord(_DateTypes) OrElse lst(iType).IsWord("BIT") Then
                        If lst(iType).IsWord("DATE") Then DateLiteralCompared(lst, iClose)
                        Dim sType = Join(lst, iType, iClose - 1).Trim()
                        lst.RemoveRange(iAs, iClose - iAs)
                        lst.Insert(iNext + 1, New Token(TokenKind.Text, "'" & sType & "'"))
                        lst.Insert(iNext + 2, New Token(TokenKind.Symbol, ","))
                        lst(i) = New Token(TokenKind.Word, "CONVERT")
                    End If
                End If
            ElseIf tok.IsSymbol("(") AndAlso iNext >= 0 AndAlso lst(iNext).IsWord("MAX") Then
                ' VARCHAR(MAX): SQLite's type names take numbers only, and keep no length anyway.
                Dim iClose = NextSignificant(lst, iNext)
                Dim iPrev = PrevSignificant(lst, i)
                If iClose >= 0 AndAlso lst(iClose).IsSymbol(")") AndAlso iPrev >= 0 AndAlso lst(iPrev).Kind = TokenKind.Word Then
                    lst.RemoveRange(i, iClose - i + 1)
                    Continue While
                End If
            ElseIf tok.IsWord("DELETE") AndAlso iNext >= 0 AndAlso Not lst(iNext).IsWord("FROM") Then
                Dim iPrev = PrevSignificant(lst, i)
                If iPrev < 0 OrElse Not lst(iPrev).IsWord("ON", "FOR", "AFTER") Then
                    lst.Insert(i + 1, New Token(TokenKind.Word, " FROM"))
                End If
            ElseIf tok.IsWord("SELECT") Then
                i += RewriteTop(lst, i)
                RewriteAliases(lst, i)
            ElseIf tok.IsWord("SYS") AndAlso iNext >= 0 AndAlso lst(iNext).IsSymbol(".") AndAlso
                   NextSignificant(lst, iNext) >= 0 AndAlso lst(NextSignificant(lst, iNext)).IsWord("COLUMNS") Then
                ' SYS.COLUMNS: each column of each table and view, read from SQLite's own catalogue.
                lst.RemoveRange(i, NextSignificant(lst, iNext) - i + 1)
                lst.Insert(i, New Token(TokenKind.Word, "(SELECT c.name AS name, m.rowid AS object_id FROM sqlite_master AS m " &
                                                        "JOIN pragma_table_info(m.name) AS c WHERE m.type IN ('table', 'view'))"))
            ElseIf tok.IsWord("SYS") AndAlso iNext >= 0 AndAlso lst(iNext).IsSymbol(".") AndAlso
                   NextSignificant(lst, iNext) >= 0 AndAlso lst(NextSignificant(lst, iNext)).IsWord("TABLES") Then
                ' SYS.TABLES: each table of the database (not SQLite's own, nor the stand-in's StandIn_Routines).
                lst.RemoveRange(i, NextSignificant(lst, iNext) - i + 1)
                lst.Insert(i, New Token(TokenKind.Word, "(SELECT m.name AS name, m.rowid AS object_id FROM sqlite_master AS m WHERE m.type = 'table' " &
                                                        "AND m.name NOT LIKE 'sqlite!_%' ESCAPE '!' AND m.name <> '" & TSqlRoutines.RoutineTable & "')"))
            ElseIf tok.IsWord("SYS") AndAlso iNext >= 0 AndAlso lst(iNext).IsSymbol(".") AndAlso
                   NextSignificant(lst, iNext) >= 0 AndAlso lst(NextSignificant(lst, iNext)).IsWord("OBJECTS") Then
                lst.RemoveRange(i, NextSignificant(lst, iNext) - i + 1)
                lst.Insert(i, New Token(TokenKind.Word, SysObjects))
            ElseIf tok.IsWord("SYS") AndAlso iNext >= 0 AndAlso lst(iNext).IsSymbol(".") AndAlso
                   NextSignificant(lst, iNext) >= 0 AndAlso lst(NextSignificant(lst, iNext)).IsWord("DM_EXEC_SESSIONS") Then
                ' SYS.DM_EXEC_SESSIONS: the one session (@@SPID), at SQL Server's default isolation, READ COMMITTED (2).
                lst.RemoveRange(i, NextSignificant(lst, iNext) - i + 1)
                lst.Insert(i, New Token(TokenKind.Word, "(SELECT 1 AS session_id, 2 AS transaction_isolation_level)"))
            ElseIf tok.IsWord("SYSOBJECTS") AndAlso Not bCall Then
                ' sysobjects: SQL Server's older catalogue of the same objects (id, xtype, category).
                lst(i) = New Token(TokenKind.Word, "(SELECT o.name AS name, o.object_id AS id, o.type AS xtype, o.type AS type, 0 AS category, o.create_date AS crdate FROM " & SysObjects & " AS o)")
            ElseIf tok.IsWord("SYSCOMMENTS") AndAlso Not bCall Then
                ' syscomments: the text of each view, trigger and routine (SQLite's text of a view or trigger).
                lst(i) = New Token(TokenKind.Word, "(SELECT m.rowid AS id, m.sql AS text FROM sqlite_master AS m WHERE m.type IN ('view', 'trigger') " &
                                                   "UNION ALL SELECT " & RoutineObjectBase & " + r.rowid, r.[Definition] FROM [" & TSqlRoutines.RoutineTable & "] AS r)")
            ElseIf tok.IsWord("COL_LENGTH") AndAlso bCall Then
                ' COL_LENGTH('T', 'C'): NULL when T has no column C; SQLite keeps no byte length, so a
                ' column that exists gives 1.
                Dim iClose = MatchingParen(lst, iNext)
                Dim lstArgs = SplitTopLevel(lst, iNext + 1, iClose - 1)
                Dim sCall As String = "(SELECT CASE WHEN COUNT(*) > 0 THEN 1 END FROM pragma_table_info(" & Join(lstArgs(0), 0, lstArgs(0).Count - 1) &
                                      ") WHERE name = " & Join(lstArgs(1), 0, lstArgs(1).Count - 1) & " COLLATE NOCASE)"
                lst.RemoveRange(i, iClose - i + 1)
                lst.Insert(i, New Token(TokenKind.Word, sCall))
            ElseIf tok.IsWord("OBJECT_ID") AndAlso bCall Then
                ' OBJECT_ID('T'): the table's or view's row in SQLite's catalogue, as SYS.COLUMNS gives it.
                lst.Insert(MatchingParen(lst, iNext) + 1, New Token(TokenKind.Word, " COLLATE NOCASE)"))
                lst(i) = New Token(TokenKind.Word, "(SELECT rowid FROM sqlite_master WHERE type IN ('table', 'view') AND name = ")
            ElseIf tok.IsWord("DEFAULT") AndAlso bCreateTable AndAlso iNext >= 0 AndAlso lst(iNext).Kind = TokenKind.Word Then
                ' DEFAULT GETDATE(): SQLite takes an expression as a default only in parentheses.
                Dim iParen = NextSignificant(lst, iNext)
                If iParen >= 0 AndAlso lst(iParen).IsSymbol("(") Then
                    lst.Insert(MatchingParen(lst, iParen) + 1, New Token(TokenKind.Symbol, ")"))
                    lst.Insert(iNext, New Token(TokenKind.Symbol, "("))
                End If
            ElseIf tok.IsWord("CLUSTERED", "NONCLUSTERED") Then
                lst(i) = New Token(TokenKind.Space, " ")
            End If
            i += 1
        End While

        If bCreateTable Then RewriteColumns(lst)
        RewriteConcatenation(lst)
        Return Join(lst, 0, lst.Count - 1)
    End Function

    ''' <summary>The object_id of the routine in row r of StandIn_Routines: this plus r, apart from SQLite's own objects' row numbers.</summary>
    Private Const RoutineObjectBase As Integer = 1000000

    ''' <summary>
    ''' SYS.OBJECTS: each table (U), view (V) and trigger (TR) of SQLite's catalogue (not SQLite's own, nor StandIn_Routines),
    ''' and each procedure (P) and function (FN, IF, TF) of the database, with its name, object_id and dates.
    ''' </summary>
    Private ReadOnly SysObjects As String = "(SELECT m.name AS name, m.rowid AS object_id, CASE m.type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'TR' END AS type, " &
                                            "NULL AS create_date, NULL AS modify_date FROM sqlite_master AS m WHERE m.type IN ('table', 'view', 'trigger') " &
                                            "AND m.name NOT LIKE 'sqlite!_%' ESCAPE '!' AND m.name <> '" & TSqlRoutines.RoutineTable & "' " &
                                            "UNION ALL SELECT r.[Name], " & RoutineObjectBase & " + r.rowid, r.[Type], r.[Created], r.[Created] FROM [" & TSqlRoutines.RoutineTable & "] AS r)"

    Private ReadOnly _Comparisons As String() = {"<", ">", "<=", ">=", "=", "<>", "!="}

    ''' <summary>
    ''' column op (... CONVERT(varchar, x, style) ...): SQL Server reads the text as a date where the column is a datetime;
    ''' the text becomes TSQL_ASDATEOF(column, text), the stand-in's form of a date where the column's value is one.
    ''' </summary>
    Private Sub RewriteDateTextComparisons(lst As List(Of Token))
        For i As Integer = lst.Count - 1 To 0 Step -1
            If lst(i).Kind <> TokenKind.Symbol OrElse Array.IndexOf(_Comparisons, lst(i).Text) < 0 Then Continue For
            Dim iLeftEnd = PrevSignificant(lst, i)
            Dim iLeft = TermStart(lst, iLeftEnd)
            Dim iRight = NextSignificant(lst, i)
            Dim iRightEnd = TermEnd(lst, iRight)
            If iLeft < 0 OrElse iRightEnd < 0 Then Continue For
            ' An = that sets a column or names an item (SET c = ..., SELECT a = ...) compares nothing.
            Dim iBefore = PrevSignificant(lst, iLeft)
            If lst(i).Text = "=" AndAlso (iBefore < 0 OrElse Not (lst(iBefore).IsWord("WHERE", "ON", "AND", "OR", "WHEN", "NOT", "HAVING") OrElse lst(iBefore).IsSymbol("("))) Then Continue For
            Dim iText As Integer, iTextEnd As Integer, iColumn As Integer, iColumnEnd As Integer
            If IsDateText(lst, iRight, iRightEnd) AndAlso IsColumnReference(lst, iLeft, iLeftEnd) Then
                iText = iRight : iTextEnd = iRightEnd : iColumn = iLeft : iColumnEnd = iLeftEnd
            ElseIf IsDateText(lst, iLeft, iLeftEnd) AndAlso IsColumnReference(lst, iRight, iRightEnd) Then
                iText = iLeft : iTextEnd = iLeftEnd : iColumn = iRight : iColumnEnd = iRightEnd
            Else
                Continue For
            End If
            Dim lstColumn = lst.GetRange(iColumn, iColumnEnd - iColumn + 1)
            lst.Insert(iTextEnd + 1, New Token(TokenKind.Symbol, ")"))
            lst.Insert(iText, New Token(TokenKind.Symbol, ","))
            lst.InsertRange(iText, lstColumn)
            lst.InsertRange(iText, {New Token(TokenKind.Word, "TSQL_ASDATEOF"), New Token(TokenKind.Symbol, "(")})
        Next
    End Sub

    ''' <summary>
    ''' ISNULL(column or @variable, 'date text') (the parentheses opening at iOpen): SQL Server gives the first argument's
    ''' type, so where it is a DATETIME, ISNULL(MfgDate, '1900-01-01') is the date 1900-01-01 00:00:00.000; the text becomes
    ''' TSQL_DATEOFCOLUMN('column', 'text'), the text as the stand-in keeps such a date where the database declares the
    ''' column (or the batch or procedure the variable) DATETIME.
    ''' </summary>
    Private Sub DateTextAsColumnsType(lst As List(Of Token), iOpen As Integer)
        Dim iClose = MatchingParen(lst, iOpen)
        Dim iComma As Integer = -1, iDepth As Integer = 0
        For j As Integer = iOpen + 1 To iClose - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lst(j).IsSymbol(",") Then iComma = j : Exit For
        Next
        If iComma < 0 Then Exit Sub
        Dim iColumn = NextSignificant(lst, iOpen), iColumnEnd = PrevSignificant(lst, iComma)
        Dim iText = NextSignificant(lst, iComma)
        If iColumn < 0 OrElse iColumnEnd < iColumn Then Exit Sub
        If Not (IsColumnReference(lst, iColumn, iColumnEnd) OrElse (iColumn = iColumnEnd AndAlso lst(iColumn).Text.StartsWith("@") AndAlso Not lst(iColumn).Text.StartsWith("@@"))) Then Exit Sub
        If iText < 0 OrElse lst(iText).Kind <> TokenKind.Text OrElse NextSignificant(lst, iText) <> iClose OrElse Not _rgxDateText.IsMatch(lst(iText).Text) Then Exit Sub
        lst.Insert(iText + 1, New Token(TokenKind.Symbol, ")"))
        lst.Insert(iText, New Token(TokenKind.Word, "TSQL_DATEOFCOLUMN('" & TSqlRoutines.PlainName(lst(iColumnEnd).Text).Replace("'", "''") & "', "))
    End Sub

    ''' <summary>True where tokens iStart..iEnd hold CONVERT(a text type, x, a style number): a date written as text.</summary>
    Private Function IsDateText(lst As List(Of Token), iStart As Integer, iEnd As Integer) As Boolean
        For j As Integer = iStart To iEnd
            If Not lst(j).IsWord("CONVERT") Then Continue For
            Dim iOpen = NextSignificant(lst, j)
            If iOpen < 0 OrElse Not lst(iOpen).IsSymbol("(") Then Continue For
            Dim lstArgs = SplitTopLevel(lst, iOpen + 1, MatchingParen(lst, iOpen) - 1)
            If lstArgs.Count = 3 AndAlso lstArgs(0)(NextSignificant(lstArgs(0), -1)).IsWord(_TextTypes) AndAlso
               lstArgs(2)(NextSignificant(lstArgs(2), -1)).Kind = TokenKind.Number Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' CONVERT / CAST of a column to text, at tokens iStart..iEnd: SQL Server writes a decimal column with its declared
    ''' places (DECIMAL(18,4) 12.5 gives 12.5000, MONEY 2 places), where SQLite's REAL gives 12.5. The column becomes
    ''' TSQL_DECIMALTEXT(column, 'name'), which the database's declaration of that name formats (TSqlDecimalText).
    ''' </summary>
    Private Sub DecimalText(lst As List(Of Token), iStart As Integer, iEnd As Integer)
        Dim iFirst = NextSignificant(lst, iStart - 1)
        Dim iLast = PrevSignificant(lst, iEnd + 1)
        If iFirst < 0 OrElse iLast < iFirst OrElse iLast > iEnd OrElse Not IsColumnReference(lst, iFirst, iLast) Then Exit Sub
        Dim sColumn As String = TSqlRoutines.PlainName(lst(iLast).Text)
        lst.Insert(iLast + 1, New Token(TokenKind.Word, ", '" & sColumn.Replace("'", "''") & "')"))
        lst.Insert(iFirst, New Token(TokenKind.Word, "TSQL_DECIMALTEXT("))
    End Sub

    ''' <summary>
    ''' CAST(x AS DATE) op 'text' (the CAST ending at iClose): SQL Server reads the text as a date, so that
    ''' CAST(x AS DATE) = '2026-03-02T00:00:00.000' holds on that day; the stand-in's DATE is the text 2026-03-02, so the
    ''' text becomes CONVERT('DATE', 'text') too.
    ''' </summary>
    Private Sub DateLiteralCompared(lst As List(Of Token), iClose As Integer)
        Dim iOperator = NextSignificant(lst, iClose)
        If iOperator < 0 OrElse lst(iOperator).Kind <> TokenKind.Symbol OrElse Array.IndexOf(_Comparisons, lst(iOperator).Text) < 0 Then Exit Sub
        Dim iText = NextSignificant(lst, iOperator)
        If iText < 0 OrElse lst(iText).Kind <> TokenKind.Text Then Exit Sub
        lst.Insert(iText + 1, New Token(TokenKind.Symbol, ")"))
        lst.Insert(iText, New Token(TokenKind.Word, "CONVERT('DATE', "))
    End Sub

    ''' <summary>True where tokens iStart..iEnd name a column ([T.]col), not a variable or a literal.</summary>
    Private Function IsColumnReference(lst As List(Of Token), iStart As Integer, iEnd As Integer) As Boolean
        If lst(iStart).Text.StartsWith("@") Then Return False
        For j As Integer = iStart To iEnd
            If lst(j).Kind = TokenKind.Space OrElse lst(j).IsSymbol(".") OrElse lst(j).Kind = TokenKind.Name Then Continue For
            If lst(j).Kind <> TokenKind.Word OrElse lst(j).IsWord(_NotTerms) Then Return False
            Dim iNext = NextSignificant(lst, j)
            If iNext >= 0 AndAlso iNext <= iEnd AndAlso lst(iNext).IsSymbol("(") Then Return False
        Next
        Return True
    End Function

    ''' <summary>The first item of the SELECT list that starts at iSelect, after DISTINCT and TOP n.</summary>
    Friend Function FirstSelectItem(lst As List(Of Token), iSelect As Integer) As Integer
        Dim iItem = NextSignificant(lst, iSelect)
        If iItem >= 0 AndAlso lst(iItem).IsWord("DISTINCT", "ALL") Then iItem = NextSignificant(lst, iItem)
        If iItem >= 0 AndAlso lst(iItem).IsWord("TOP") Then
            iItem = NextSignificant(lst, iItem)
            If iItem >= 0 AndAlso lst(iItem).IsSymbol("(") Then iItem = MatchingParen(lst, iItem)
            iItem = NextSignificant(lst, iItem)
        End If
        Return iItem
    End Function

    ''' <summary>
    ''' (SELECT expr FROM ... FOR XML PATH('')): SQL Server joins the rows' text into one (NULL for no rows);
    ''' SQLite's group_concat does: (SELECT group_concat(__xml, '') FROM (SELECT expr AS __xml FROM ...)).
    ''' </summary>
    Private Sub RewriteForXmlPath(lst As List(Of Token))
        While True
            Dim iFor = lst.FindIndex(Function(t) t.IsWord("FOR"))
            While iFor >= 0
                Dim iXml = NextSignificant(lst, iFor)
                If iXml >= 0 AndAlso lst(iXml).IsWord("XML") Then Exit While
                iFor = lst.FindIndex(iFor + 1, Function(t) t.IsWord("FOR"))
            End While
            If iFor < 0 Then Exit Sub
            Dim iOpen = lst.FindIndex(iFor, Function(t) t.IsSymbol("("))
            Dim iClose = MatchingParen(lst, iOpen)
            ' The SELECT it ends, and that SELECT's FROM, at the same depth.
            Dim iSelect As Integer = -1, iFrom As Integer = -1, iDepth As Integer = 0
            For j As Integer = iFor - 1 To 0 Step -1
                If lst(j).IsSymbol(")") Then iDepth += 1
                If lst(j).IsSymbol("(") Then iDepth -= 1
                If iDepth = 0 AndAlso lst(j).IsWord("FROM") Then iFrom = j
                If iDepth = 0 AndAlso lst(j).IsWord("SELECT") Then iSelect = j : Exit For
            Next
            If iSelect < 0 OrElse iFrom < 0 Then Throw New NotSupportedException("FOR XML PATH needs SELECT ... FROM.")
            Dim lstNew As New List(Of Token)
            lstNew.AddRange(Tokenize("SELECT group_concat(__xml, '') FROM (SELECT "))
            lstNew.AddRange(lst.GetRange(iSelect + 1, iFrom - iSelect - 1))
            lstNew.AddRange(Tokenize(" AS __xml "))
            lstNew.AddRange(lst.GetRange(iFrom, iFor - iFrom))
            lstNew.AddRange(Tokenize(") "))
            lst.RemoveRange(iSelect, iClose - iSelect + 1)
            lst.InsertRange(iSelect, lstNew)
        End While
    End Sub

    ''' <summary>
    ''' X CROSS APPLY src [AS] a, X OUTER APPLY src [AS] a: SQLite has no lateral join, but its json_each
    ''' takes arguments from the rows before it. So src's rows, for each row of X, are made a JSON array:
    ''' a table function [dbo.]F(args) by TSQL_TABLE('F', args), a (SELECT ...) by json_group_array over it;
    ''' the APPLY becomes [LEFT] JOIN json_each(rows) AS a [ON 1], and each a.col json_extract(a.value, '$."col"').
    ''' A column of src must be named with its alias (a.col), as the given SQL does.
    ''' </summary>
    Private Sub RewriteApply(lst As List(Of Token))
        While True
            Dim iApply = lst.FindIndex(Function(t) t.IsWord("APPLY"))
            If iApply < 0 Then Exit Sub
            Dim iKind = PrevSignificant(lst, iApply)
            Dim bOuter As Boolean = lst(iKind).IsWord("OUTER")
            Dim iSource = NextSignificant(lst, iApply)
            Dim iSourceEnd As Integer
            Dim sName As String = Nothing
            Dim lstRows As New List(Of Token)
            If lst(iSource).IsSymbol("(") Then
                iSourceEnd = MatchingParen(lst, iSource)
                Dim lstSelect = lst.GetRange(iSource + 1, iSourceEnd - iSource - 1)
                Dim lstPairs As New List(Of String)
                For Each sColumn In SelectColumnNames(lstSelect)
                    lstPairs.Add("'" & sColumn.Replace("'", "''") & "', [" & sColumn & "]")
                Next
                lstRows.AddRange(Tokenize("(SELECT json_group_array(json_object(" & String.Join(", ", lstPairs) & ")) FROM ("))
                lstRows.AddRange(lstSelect)
                lstRows.AddRange(Tokenize("))"))
            Else
                Dim iName = iSource
                sName = TSqlRoutines.ReadName(lst, iName)
                Dim iOpen = NextSignificant(lst, iName)
                iSourceEnd = MatchingParen(lst, iOpen)
                lstRows.AddRange(Tokenize("TSQL_TABLE('" & sName.Replace("'", "''") & "'" & If(lst(NextSignificant(lst, iOpen)).IsSymbol(")"), "", ", ")))
                lstRows.AddRange(lst.GetRange(iOpen + 1, iSourceEnd - iOpen))
            End If
            Dim iAlias = NextSignificant(lst, iSourceEnd)
            If iAlias >= 0 AndAlso lst(iAlias).IsWord("AS") Then iAlias = NextSignificant(lst, iAlias)
            Dim sAlias As String
            If iAlias >= 0 AndAlso (lst(iAlias).Kind = TokenKind.Name OrElse (lst(iAlias).Kind = TokenKind.Word AndAlso Not lst(iAlias).IsWord(_NotTerms))) Then
                sAlias = lst(iAlias).Text
            Else
                ' No alias: the function's name names the rows.
                If sName Is Nothing Then Throw New NotSupportedException("APPLY (SELECT ...) needs an alias.")
                sAlias = "[" & sName & "]"
                iAlias = iSourceEnd
            End If
            Dim lstBefore = lst.GetRange(0, iKind)
            Dim lstAfter = lst.GetRange(iAlias + 1, lst.Count - iAlias - 1)
            RewriteApplyColumns(lstBefore, sAlias)
            RewriteApplyColumns(lstAfter, sAlias)
            lst.Clear()
            lst.AddRange(lstBefore)
            lst.AddRange(Tokenize(If(bOuter, " LEFT JOIN ", " JOIN ") & "json_each("))
            lst.AddRange(lstRows)
            lst.AddRange(Tokenize(") AS " & sAlias & If(bOuter, " ON 1 ", " ")))
            lst.AddRange(lstAfter)
        End While
    End Sub

    ''' <summary>Each a.col of the APPLY's alias becomes json_extract(a.value, '$."col"'), named col where it is a whole item of a SELECT list.</summary>
    Private Sub RewriteApplyColumns(lst As List(Of Token), sAlias As String)
        Dim sPlainAlias As String = TSqlRoutines.PlainName(sAlias)
        For j As Integer = lst.Count - 3 To 0 Step -1
            If (lst(j).Kind <> TokenKind.Word AndAlso lst(j).Kind <> TokenKind.Name) OrElse Not String.Equals(TSqlRoutines.PlainName(lst(j).Text), sPlainAlias, StringComparison.OrdinalIgnoreCase) Then Continue For
            If Not lst(j + 1).IsSymbol(".") OrElse (lst(j + 2).Kind <> TokenKind.Word AndAlso lst(j + 2).Kind <> TokenKind.Name) Then Continue For
            If j > 0 AndAlso lst(j - 1).IsSymbol(".") Then Continue For
            Dim sColumn As String = TSqlRoutines.PlainName(lst(j + 2).Text)
            Dim sValue As String = "json_extract(" & sAlias & ".value, '$.""" & sColumn.Replace("'", "''") & """')"
            If IsSelectItem(lst, j, j + 2) Then sValue &= " AS [" & sColumn & "]"
            lst.RemoveRange(j, 3)
            lst.InsertRange(j, Tokenize(sValue))
        Next
    End Sub

    ''' <summary>True where tokens iStart..iEnd are one whole item of a SELECT list (no alias of their own).</summary>
    Private Function IsSelectItem(lst As List(Of Token), iStart As Integer, iEnd As Integer) As Boolean
        Dim iPrev = PrevSignificant(lst, iStart)
        Dim iNext = NextSignificant(lst, iEnd)
        If iPrev < 0 OrElse Not (lst(iPrev).IsWord("SELECT", "DISTINCT") OrElse lst(iPrev).IsSymbol(",") OrElse lst(iPrev).Kind = TokenKind.Number) Then Return False
        If iNext >= 0 AndAlso Not (lst(iNext).IsSymbol(",") OrElse lst(iNext).IsSymbol(")") OrElse lst(iNext).IsWord(_SelectListEnds)) Then Return False
        Dim iDepth As Integer = 0
        For j As Integer = iStart - 1 To 0 Step -1
            If lst(j).IsSymbol(")") Then iDepth += 1
            If lst(j).IsSymbol("(") Then
                If iDepth = 0 Then Return False
                iDepth -= 1
            End If
            If iDepth = 0 AndAlso lst(j).IsWord("SELECT") Then Return True
            If iDepth = 0 AndAlso lst(j).IsWord("FROM", "WHERE", "BY", "HAVING", "ON", "SET", "VALUES", "JOIN") Then Return False
        Next
        Return False
    End Function

    ''' <summary>The names of the columns of a SELECT (tokens from the SELECT): each item's alias, or its column's name.</summary>
    Private Function SelectColumnNames(lst As List(Of Token)) As List(Of String)
        Dim lstNames As New List(Of String)
        Dim iItem = FirstSelectItem(lst, NextSignificant(lst, -1))
        While iItem >= 0
            Dim iEnd As Integer = lst.Count
            Dim bMore As Boolean = False
            Dim iDepth As Integer = 0
            For j As Integer = iItem To lst.Count - 1
                If lst(j).IsSymbol("(") Then iDepth += 1
                If lst(j).IsSymbol(")") Then iDepth -= 1
                If iDepth = 0 AndAlso lst(j).IsWord(_SelectListEnds) Then iEnd = j : Exit For
                If iDepth = 0 AndAlso lst(j).IsSymbol(",") Then iEnd = j : bMore = True : Exit For
            Next
            Dim iEquals = NextSignificant(lst, iItem)
            Dim iLast = PrevSignificant(lst, iEnd)
            If (lst(iItem).Kind = TokenKind.Name OrElse lst(iItem).Kind = TokenKind.Word) AndAlso iEquals >= 0 AndAlso iEquals < iEnd AndAlso lst(iEquals).IsSymbol("=") Then
                lstNames.Add(TSqlRoutines.PlainName(lst(iItem).Text))
            ElseIf lst(iLast).Kind = TokenKind.Name OrElse (lst(iLast).Kind = TokenKind.Word AndAlso Not lst(iLast).IsWord("END")) Then
                lstNames.Add(TSqlRoutines.PlainName(lst(iLast).Text))
            ElseIf lst(iLast).Kind = TokenKind.Text AndAlso lst(PrevSignificant(lst, iLast)).IsWord("AS") Then
                lstNames.Add(lst(iLast).Text.Trim("'"c))
            Else
                Throw New NotSupportedException("No column name was specified for column " & (lstNames.Count + 1) & " of the APPLY.")
            End If
            If Not bMore Then Exit While
            iItem = NextSignificant(lst, iEnd)
        End While
        Return lstNames
    End Function

    Private ReadOnly _UpdateSetEnds As String() = {"FROM", "WHERE", "OUTPUT", "OPTION"}

    ''' <summary>
    ''' A variable set inside a statement, row by row: SELECT @a = x, @b = y FROM ... and, in an UPDATE,
    ''' SET @v = col = x. Each assignment becomes TSQL_SETVAR('@a', x) (UPDATE: col = TSQL_SETVAR('@v', x)),
    ''' and each other use of the variable in the statement TSQL_GETVAR('@a'): SQLite evaluates them for
    ''' each row in turn, on the batch's variables.
    ''' </summary>
    Private Sub RewriteAssignments(lst As List(Of Token), iFirst As Integer)
        Dim bUpdate As Boolean = lst(iFirst).IsWord("UPDATE")
        Dim iItem As Integer
        Dim asEnds As String()
        If bUpdate Then
            Dim iSet As Integer = -1, iDepth As Integer = 0
            For j As Integer = iFirst To lst.Count - 1
                If lst(j).IsSymbol("(") Then iDepth += 1
                If lst(j).IsSymbol(")") Then iDepth -= 1
                If iDepth = 0 AndAlso lst(j).IsWord("SET") Then iSet = j : Exit For
            Next
            If iSet < 0 Then Exit Sub
            iItem = NextSignificant(lst, iSet)
            asEnds = _UpdateSetEnds
        ElseIf lst(iFirst).IsWord("SELECT") Then
            iItem = FirstSelectItem(lst, iFirst)
            asEnds = _SelectListEnds
        Else
            Exit Sub
        End If

        Dim lstVariables As New List(Of String)
        While iItem >= 0
            Dim iEnd As Integer = lst.Count
            Dim bMore As Boolean = False
            Dim iDepth As Integer = 0
            For j As Integer = iItem To lst.Count - 1
                If lst(j).IsSymbol("(") Then iDepth += 1
                If lst(j).IsSymbol(")") Then iDepth -= 1
                If iDepth < 0 OrElse (iDepth = 0 AndAlso lst(j).IsWord(asEnds)) Then iEnd = j : Exit For
                If iDepth = 0 AndAlso lst(j).IsSymbol(",") Then iEnd = j : bMore = True : Exit For
            Next
            Dim iEquals = NextSignificant(lst, iItem)
            If lst(iItem).Kind = TokenKind.Word AndAlso lst(iItem).Text.StartsWith("@") AndAlso iEquals >= 0 AndAlso iEquals < iEnd AndAlso lst(iEquals).IsSymbol("=") Then
                Dim iValue = NextSignificant(lst, iEquals)
                Dim lstNew As New List(Of Token)
                If bUpdate Then
                    ' @v = col = x: the column keeps its "col =".
                    Dim iColumnEquals = NextSignificant(lst, iValue)
                    If iColumnEquals < 0 OrElse iColumnEquals >= iEnd OrElse Not lst(iColumnEquals).IsSymbol("=") Then Throw New NotSupportedException("The stand-in sets a variable in an UPDATE only together with a column: SET @v = column = expression.")
                    lstNew.AddRange(lst.GetRange(iValue, iColumnEquals - iValue + 1))
                    iValue = NextSignificant(lst, iColumnEquals)
                End If
                lstNew.Add(New Token(TokenKind.Word, "TSQL_SETVAR"))
                lstNew.Add(New Token(TokenKind.Symbol, "("))
                lstNew.Add(New Token(TokenKind.Text, "'" & lst(iItem).Text & "'"))
                lstNew.Add(New Token(TokenKind.Symbol, ","))
                lstNew.AddRange(lst.GetRange(iValue, iEnd - iValue))
                lstNew.Add(New Token(TokenKind.Symbol, ")"))
                lstVariables.Add(lst(iItem).Text)
                lst.RemoveRange(iItem, iEnd - iItem)
                lst.InsertRange(iItem, lstNew)
                iEnd = iItem + lstNew.Count
            End If
            If Not bMore Then Exit While
            iItem = NextSignificant(lst, iEnd)
        End While
        If lstVariables.Count = 0 Then Exit Sub

        For j As Integer = lst.Count - 1 To 0 Step -1
            Dim tok = lst(j)
            If tok.Kind = TokenKind.Word AndAlso lstVariables.Exists(Function(v) String.Equals(v, tok.Text, StringComparison.OrdinalIgnoreCase)) Then
                lst.RemoveAt(j)
                lst.InsertRange(j, {New Token(TokenKind.Word, "TSQL_GETVAR"), New Token(TokenKind.Symbol, "("), New Token(TokenKind.Text, "'" & tok.Text & "'"), New Token(TokenKind.Symbol, ")")})
            End If
        Next
    End Sub

    Private ReadOnly _SelectListEnds As String() = {"FROM", "INTO", "WHERE", "GROUP", "HAVING", "ORDER", "UNION", "EXCEPT", "INTERSECT", "FOR", "OPTION"}

    ''' <summary>In the SELECT list from iSelect, T-SQL's "[alias] = expression" becomes "expression AS [alias]", and T.col "T.col AS col".</summary>
    Private Sub RewriteAliases(lst As List(Of Token), iSelect As Integer)
        Dim iItem = NextSignificant(lst, iSelect)
        If iItem >= 0 AndAlso lst(iItem).IsWord("DISTINCT", "ALL") Then iItem = NextSignificant(lst, iItem)
        While iItem >= 0
            ' The item runs to the next comma outside parentheses, or to the end of the list.
            Dim iEnd As Integer = lst.Count
            Dim bMore As Boolean = False
            Dim iDepth As Integer = 0
            For j As Integer = iItem To lst.Count - 1
                If lst(j).IsSymbol("(") Then iDepth += 1
                If lst(j).IsSymbol(")") Then iDepth -= 1
                If iDepth < 0 OrElse (iDepth = 0 AndAlso (lst(j).IsWord(_SelectListEnds) OrElse lst(j).Text.StartsWith(" LIMIT "))) Then
                    iEnd = j
                    Exit For
                End If
                If iDepth = 0 AndAlso lst(j).IsSymbol(",") Then
                    iEnd = j
                    bMore = True
                    Exit For
                End If
            Next
            ' "@v = expression" assigns a variable: not an alias.
            Dim iEquals = NextSignificant(lst, iItem)
            If (lst(iItem).Kind = TokenKind.Name OrElse (lst(iItem).Kind = TokenKind.Word AndAlso Not lst(iItem).Text.StartsWith("@"))) AndAlso
               iEquals >= 0 AndAlso iEquals < iEnd AndAlso lst(iEquals).IsSymbol("=") Then
                lst.Insert(iEnd, New Token(TokenKind.Word, " AS " & lst(iItem).Text & " "))
                lst(iItem) = New Token(TokenKind.Space, " ")
                lst(iEquals) = New Token(TokenKind.Space, " ")
                iEnd += 1
            ElseIf IsQualifiedColumn(lst, iItem, PrevSignificant(lst, iEnd)) Then
                ' T.col: SQL Server's ORDER BY finds col among the list's names first; SQLite's only among its aliases.
                lst.Insert(iEnd, New Token(TokenKind.Word, " AS " & lst(PrevSignificant(lst, iEnd)).Text & " "))
                iEnd += 1
            End If
            If Not bMore Then Exit Sub
            iItem = NextSignificant(lst, iEnd)
        End While
    End Sub

    ''' <summary>True where tokens iStart..iEnd are a column named with its table (T.col, dbo.T.col), and no more.</summary>
    Private Function IsQualifiedColumn(lst As List(Of Token), iStart As Integer, iEnd As Integer) As Boolean
        Dim iParts As Integer = 0
        Dim j As Integer = iStart
        While True
            If lst(j).Kind <> TokenKind.Name AndAlso (lst(j).Kind <> TokenKind.Word OrElse lst(j).IsWord(_NotTerms) OrElse lst(j).Text.StartsWith("@")) Then Return False
            iParts += 1
            If j = iEnd Then Return iParts > 1
            Dim iDot = NextSignificant(lst, j)
            If iDot < 0 OrElse iDot >= iEnd OrElse Not lst(iDot).IsSymbol(".") Then Return False
            j = NextSignificant(lst, iDot)
        End While
        Return False
    End Function

    ''' <summary>Words that end a term of an expression rather than name a column.</summary>
    Private ReadOnly _NotTerms As String() = {"SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "WHEN", "THEN", "ELSE", "CASE", "END",
                                              "AS", "ON", "IS", "IN", "LIKE", "BETWEEN", "SET", "VALUES", "BY", "ORDER", "GROUP",
                                              "HAVING", "EXISTS", "DISTINCT", "TOP", "INTO", "UNION", "ALL", "JOIN", "LEFT", "RIGHT",
                                              "INNER", "OUTER", "CROSS", "RETURN", "IF", "BEGIN", "PRINT", "ESCAPE", "WITH",
                                              "UPDATE", "INSERT", "DELETE", "DECLARE", "COLLATE"}
    Private ReadOnly _Arithmetic As String() = {"+", "-", "*", "/", "%", "&", "|", "^", "~"}

    ''' <summary>
    ''' T-SQL joins text with +, SQLite with ||. A chain of terms joined by + alone is text for certain when
    ''' one term is a text literal that SQL Server can't read as a number or a date (else SQL Server fails):
    ''' such chains take ||. Any other chain of + alone takes TSQL_ADD, which decides by the values; a + next
    ''' to other arithmetic stays.
    ''' </summary>
    Private Sub RewriteConcatenation(lst As List(Of Token))
        Dim i As Integer = 0
        While i < lst.Count
            If Not lst(i).IsSymbol("+") Then
                i += 1
                Continue While
            End If
            Dim lstPlus As New List(Of Integer)
            Dim bText As Boolean = False
            Dim bChain As Boolean = True
            Dim iLast As Integer = i
            Dim iLeft = TermStart(lst, PrevSignificant(lst, i))
            If iLeft < 0 Then
                bChain = False
            Else
                Dim iBefore = PrevSignificant(lst, iLeft)
                If iBefore >= 0 AndAlso lst(iBefore).Kind = TokenKind.Symbol AndAlso Array.IndexOf(_Arithmetic, lst(iBefore).Text) >= 0 Then bChain = False
                If IsTextForCertain(lst(iLeft), PrevSignificant(lst, i) - iLeft) OrElse IsTextCast(lst, iLeft, PrevSignificant(lst, i)) Then bText = True
            End If
            Dim iPlus As Integer = i
            While bChain
                lstPlus.Add(iPlus)
                Dim iTerm = NextSignificant(lst, iPlus)
                Dim iTermEnd = TermEnd(lst, iTerm)
                If iTermEnd < 0 Then
                    bChain = False
                    Exit While
                End If
                If IsTextForCertain(lst(iTerm), iTermEnd - iTerm) OrElse IsTextCast(lst, iTerm, iTermEnd) Then bText = True
                iLast = iTermEnd
                Dim iAfter = NextSignificant(lst, iTermEnd)
                If iAfter >= 0 AndAlso lst(iAfter).IsSymbol("+") Then
                    iPlus = iAfter
                    Continue While
                End If
                If iAfter >= 0 AndAlso lst(iAfter).Kind = TokenKind.Symbol AndAlso Array.IndexOf(_Arithmetic, lst(iAfter).Text) >= 0 Then bChain = False
                Exit While
            End While
            If bChain AndAlso bText Then
                For Each j In lstPlus
                    lst(j) = New Token(TokenKind.Symbol, "||")
                Next
            ElseIf bChain Then
                ' Unsure (columns, variables, functions): TSQL_ADD joins text to text and adds numbers, as
                ' SQL Server does by the values' types: a + b + c gives TSQL_ADD(TSQL_ADD(a, b), c).
                Dim lstNew As New List(Of Token)
                For Each j In lstPlus
                    lstNew.Add(New Token(TokenKind.Word, "TSQL_ADD"))
                    lstNew.Add(New Token(TokenKind.Symbol, "("))
                Next
                lstNew.AddRange(lst.GetRange(iLeft, lstPlus(0) - iLeft))
                For k As Integer = 0 To lstPlus.Count - 1
                    Dim iTermEnd As Integer = If(k = lstPlus.Count - 1, iLast, lstPlus(k + 1) - 1)
                    lstNew.Add(New Token(TokenKind.Symbol, ","))
                    lstNew.AddRange(lst.GetRange(lstPlus(k) + 1, iTermEnd - lstPlus(k)))
                    lstNew.Add(New Token(TokenKind.Symbol, ")"))
                Next
                lst.RemoveRange(iLeft, iLast - iLeft + 1)
                lst.InsertRange(iLeft, lstNew)
                i = iLeft
            End If
            ' On from the next token, not past the chain: a term's parentheses may hold a chain of their own.
            i += 1
        End While
    End Sub

    ''' <summary>True for a lone text literal (iSpan 0) that SQL Server would read neither as a number nor as a date.</summary>
    Private Function IsTextForCertain(tok As Token, iSpan As Integer) As Boolean
        If iSpan <> 0 OrElse tok.Kind <> TokenKind.Text Then Return False
        Dim sValue As String = tok.Text.Substring(1, tok.Text.Length - 2).Replace("''", "'").Trim()
        Dim dbl As Double
        Dim dte As DateTime
        Return sValue <> "" AndAlso
               Not Double.TryParse(sValue, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dbl) AndAlso
               Not DateTime.TryParse(sValue, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dte)
    End Function

    ''' <summary>True for a term CAST(x AS a text type) from iStart to iEnd: text, whatever x is.</summary>
    Private Function IsTextCast(lst As List(Of Token), iStart As Integer, iEnd As Integer) As Boolean
        If iStart < 0 OrElse iEnd <= iStart OrElse Not lst(iStart).IsWord("CAST") Then Return False
        Dim iOpen = NextSignificant(lst, iStart)
        If iOpen < 0 OrElse Not lst(iOpen).IsSymbol("(") OrElse MatchingParen(lst, iOpen) <> iEnd Then Return False
        Dim iDepth As Integer = 0
        For j As Integer = iOpen + 1 To iEnd - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lst(j).IsWord("AS") Then
                Dim iType = NextSignificant(lst, j)
                Return iType >= 0 AndAlso lst(iType).IsWord(_TextTypes)
            End If
        Next
        Return False
    End Function

    ''' <summary>The first token of the term that ends at iEnd, or -1 where it is no plain term.</summary>
    Private Function TermStart(lst As List(Of Token), iEnd As Integer) As Integer
        If iEnd < 0 Then Return -1
        Dim tok = lst(iEnd)
        If tok.Kind = TokenKind.Text OrElse tok.Kind = TokenKind.Number Then Return iEnd
        If tok.IsWord("END") Then
            Dim iNested As Integer = 0
            For j As Integer = iEnd To 0 Step -1
                If lst(j).IsWord("END") Then iNested += 1
                If lst(j).IsWord("CASE") Then
                    iNested -= 1
                    If iNested = 0 Then Return j
                End If
            Next
            Return -1
        End If
        Dim iStart As Integer
        If tok.IsSymbol(")") Then
            Dim iDepth As Integer = 0
            iStart = -1
            For j As Integer = iEnd To 0 Step -1
                If lst(j).IsSymbol(")") Then iDepth += 1
                If lst(j).IsSymbol("(") Then
                    iDepth -= 1
                    If iDepth = 0 Then iStart = j : Exit For
                End If
            Next
            If iStart < 0 Then Return -1
            ' A function's name before its parentheses.
            Dim iName = PrevSignificant(lst, iStart)
            ' f() OVER (...): a window function, no plain term.
            If iName >= 0 AndAlso lst(iName).IsWord("OVER") Then Return -1
            If iName < 0 OrElse lst(iName).Kind <> TokenKind.Word OrElse lst(iName).IsWord(_NotTerms) Then Return iStart
            iStart = iName
        ElseIf tok.Kind = TokenKind.Name OrElse (tok.Kind = TokenKind.Word AndAlso Not tok.IsWord(_NotTerms)) Then
            iStart = iEnd
        Else
            Return -1
        End If
        ' table.column, schema.function
        While True
            Dim iDot = PrevSignificant(lst, iStart)
            If iDot < 0 OrElse Not lst(iDot).IsSymbol(".") Then Exit While
            Dim iPart = PrevSignificant(lst, iDot)
            If iPart < 0 OrElse (lst(iPart).Kind <> TokenKind.Name AndAlso lst(iPart).Kind <> TokenKind.Word) Then Return -1
            iStart = iPart
        End While
        Return iStart
    End Function

    ''' <summary>The last token of the term that starts at iStart, or -1 where it is no plain term.</summary>
    Private Function TermEnd(lst As List(Of Token), iStart As Integer) As Integer
        If iStart < 0 Then Return -1
        Dim tok = lst(iStart)
        If tok.Kind = TokenKind.Text OrElse tok.Kind = TokenKind.Number Then Return iStart
        If tok.IsSymbol("(") Then Return MatchingParen(lst, iStart)
        If tok.IsWord("CASE") Then
            Dim iNested As Integer = 0
            For j As Integer = iStart To lst.Count - 1
                If lst(j).IsWord("CASE") Then iNested += 1
                If lst(j).IsWord("END") Then
                    iNested -= 1
                    If iNested = 0 Then Return j
                End If
            Next
            Return -1
        End If
        If tok.Kind <> TokenKind.Name AndAlso (tok.Kind <> TokenKind.Word OrElse tok.IsWord(_NotTerms)) Then Return -1
        Dim iEnd As Integer = iStart
        While True
            Dim iDot = NextSignificant(lst, iEnd)
            If iDot < 0 OrElse Not lst(iDot).IsSymbol(".") Then Exit While
            Dim iPart = NextSignificant(lst, iDot)
            If iPart < 0 OrElse (lst(iPart).Kind <> TokenKind.Name AndAlso lst(iPart).Kind <> TokenKind.Word) Then Return -1
            iEnd = iPart
        End While
        Dim iParen = NextSignificant(lst, iEnd)
        If lst(iEnd).Kind = TokenKind.Word AndAlso iParen >= 0 AndAlso lst(iParen).IsSymbol("(") Then iEnd = MatchingParen(lst, iParen)
        ' f() OVER (...): a window function, no plain term.
        If NextSignificant(lst, iEnd) >= 0 AndAlso lst(NextSignificant(lst, iEnd)).IsWord("OVER") Then Return -1
        Return iEnd
    End Function

    ''' <summary>
    ''' SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n, at the end of that SELECT. A SELECT
    ''' that is one part of a UNION/EXCEPT/INTERSECT becomes SELECT * FROM (SELECT ... LIMIT n), as SQLite
    ''' takes LIMIT only at the end of the whole compound. Returns the tokens inserted before iSelect.
    ''' </summary>
    Private Function RewriteTop(lst As List(Of Token), iSelect As Integer) As Integer
        Dim iTop = NextSignificant(lst, iSelect)
        If iTop >= 0 AndAlso lst(iTop).IsWord("DISTINCT", "ALL") Then iTop = NextSignificant(lst, iTop)
        If iTop < 0 OrElse Not lst(iTop).IsWord("TOP") Then Return 0
        Dim iCount = NextSignificant(lst, iTop)
        Dim iCountEnd As Integer = If(lst(iCount).IsSymbol("("), MatchingParen(lst, iCount), iCount)
        Dim iPercent = NextSignificant(lst, iCountEnd)
        If iPercent >= 0 AndAlso lst(iPercent).IsWord("PERCENT") Then
            ' TOP 100 PERCENT: every row, as with no TOP.
            Dim dPercent As Double
            If Not Double.TryParse(Join(lst, iCount, iCountEnd).Trim("("c, ")"c, " "c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dPercent) OrElse dPercent < 100 Then
                Throw New NotSupportedException("The stand-in takes TOP n PERCENT only for 100 percent: " & Join(lst, iTop, iPercent))
            End If
            For j As Integer = iTop To iPercent
                lst(j) = New Token(TokenKind.Space, " ")
            Next
            Return 0
        End If
        Dim sLimit As String = " LIMIT " & Join(lst, iCount, iCountEnd) & " "

        ' The SELECT ends at the ")" that closes its parentheses, or at the statement's end.
        Dim iEnd As Integer = lst.Count
        Dim iDepth As Integer = 0
        Dim iPrev = PrevSignificant(lst, iSelect)
        If iPrev >= 0 AndAlso lst(iPrev).IsWord("ALL") Then iPrev = PrevSignificant(lst, iPrev)
        Dim bCompound As Boolean = iPrev >= 0 AndAlso lst(iPrev).IsWord("UNION", "EXCEPT", "INTERSECT")
        For j As Integer = iCountEnd + 1 To lst.Count - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then
                iDepth -= 1
                If iDepth < 0 Then iEnd = j : Exit For
            End If
            If iDepth = 0 AndAlso lst(j).IsWord("UNION", "EXCEPT", "INTERSECT") Then iEnd = j : bCompound = True : Exit For
        Next
        lst.Insert(iEnd, New Token(TokenKind.Word, sLimit & If(bCompound, ") ", "")))
        For j As Integer = iTop To iCountEnd
            lst(j) = New Token(TokenKind.Space, " ")
        Next
        If Not bCompound Then Return 0
        lst.Insert(iSelect, New Token(TokenKind.Word, "SELECT * FROM ("))
        Return 1
    End Function

    ''' <summary>
    ''' In CREATE TABLE: an IDENTITY column becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT, and text
    ''' columns compare without case, as under SQL Server's default collation.
    ''' </summary>
    Private Sub RewriteColumns(lst As List(Of Token))
        Dim iOpen = lst.FindIndex(Function(t) t.IsSymbol("("))
        If iOpen < 0 Then Exit Sub
        Dim iClose = MatchingParen(lst, iOpen)

        ' Column definitions start after the "(" and after each comma outside inner parentheses.
        Dim lstStarts As New List(Of Integer) From {iOpen}
        Dim iDepth As Integer = 0
        For j As Integer = iOpen + 1 To iClose - 1
            If lst(j).IsSymbol("(") Then iDepth += 1
            If lst(j).IsSymbol(")") Then iDepth -= 1
            If iDepth = 0 AndAlso lst(j).IsSymbol(",") Then lstStarts.Add(j)
        Next

        ' From the last column back, so that inserted tokens leave earlier indexes alone.
        For k As Integer = lstStarts.Count - 1 To 0 Step -1
            Dim iEnd As Integer = If(k = lstStarts.Count - 1, iClose, lstStarts(k + 1))
            Dim iName = NextSignificant(lst, lstStarts(k))
            If iName < 0 OrElse iName >= iEnd OrElse lst(iName).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then Continue For
            Dim iType = NextSignificant(lst, iName)
            If iType < 0 OrElse iType >= iEnd Then Continue For
            Dim iTypeEnd = iType
            Dim iAfter = NextSignificant(lst, iType)
            If iAfter >= 0 AndAlso iAfter < iEnd AndAlso lst(iAfter).IsSymbol("(") Then iTypeEnd = MatchingParen(lst, iAfter)

            Dim iIdentity As Integer = -1
            Dim iKey As Integer = -1
            For j As Integer = iTypeEnd + 1 To iEnd - 1
                If lst(j).IsWord("IDENTITY") Then iIdentity = j
                If lst(j).IsWord("KEY") AndAlso lst(PrevSignificant(lst, j)).IsWord("PRIMARY") Then iKey = j
            Next

            If iIdentity >= 0 Then
                Dim iIdentityEnd = iIdentity
                Dim iParen = NextSignificant(lst, iIdentity)
                If iParen >= 0 AndAlso lst(iParen).IsSymbol("(") Then iIdentityEnd = MatchingParen(lst, iParen)
                If iKey >= 0 Then
                    lst.Insert(iKey + 1, New Token(TokenKind.Word, " AUTOINCREMENT"))
                    lst.RemoveRange(iIdentity, iIdentityEnd - iIdentity + 1)
                Else
                    lst.RemoveRange(iIdentity, iIdentityEnd - iIdentity + 1)
                    lst.Insert(iIdentity, New Token(TokenKind.Word, "PRIMARY KEY AUTOINCREMENT"))
                End If
                lst.RemoveRange(iType, iTypeEnd - iType + 1)
                lst.Insert(iType, New Token(TokenKind.Word, "INTEGER"))
            ElseIf lst(iType).IsWord(_TextTypes) Then
                lst.Insert(iTypeEnd + 1, New Token(TokenKind.Word, " COLLATE NOCASE"))
            ElseIf lst(iType).IsWord(_DecimalTypes) Then
                ' DECIMAL(18,6): SQLite would keep 10 as an integer and divide it as one (10 / 4 = 2); SQL Server's
                ' decimals keep their fraction (2.5). "DECIMAL REAL" gives SQLite's REAL affinity, and the command
                ' reads the column as a decimal again (DecimalColumn).
                lst.Insert(iType + 1, New Token(TokenKind.Word, " " & DecimalMarker))
            End If
        Next
    End Sub

    ''' <summary>SQL Server's exact numeric types, whose values keep their fraction in arithmetic.</summary>
    Private ReadOnly _DecimalTypes As String() = {"DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY"}

    ''' <summary>The word that follows a decimal column's type in SQLite's declaration (RewriteColumns).</summary>
    Public Const DecimalMarker As String = "REAL"

    ''' <summary>Whether SQLite's declared type of a result column is a decimal column's (RewriteColumns).</summary>
    Public Function DecimalColumn(sDeclared As String) As Boolean
        If String.IsNullOrEmpty(sDeclared) Then Return False
        Dim asWords = sDeclared.Split("("c)(0).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return asWords.Length = 2 AndAlso Array.IndexOf(_DecimalTypes, asWords(0).ToUpperInvariant()) >= 0 AndAlso asWords(1).Equals(DecimalMarker, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The scale of the decimal type at iType: DECIMAL(p, s) s, DECIMAL(p) and DECIMAL 0, MONEY 4; -1 for other types.</summary>
    Private Function DecimalScale(lst As List(Of Token), iType As Integer) As Integer
        If iType < 0 OrElse Not lst(iType).IsWord(_DecimalTypes) Then Return -1
        If lst(iType).IsWord("MONEY", "SMALLMONEY") Then Return 4
        Dim iOpen = NextSignificant(lst, iType)
        If iOpen < 0 OrElse Not lst(iOpen).IsSymbol("(") Then Return 0
        Dim lstArgs = SplitTopLevel(lst, iOpen + 1, MatchingParen(lst, iOpen) - 1)
        If lstArgs.Count < 2 Then Return 0
        Return CInt(Join(lstArgs(1), 0, lstArgs(1).Count - 1).Trim())
    End Function

End Module
