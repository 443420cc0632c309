' Stands in for SQL Server's user-defined functions and stored procedures. A CREATE (or ALTER) FUNCTION or
' PROCEDURE batch is kept as written in the database's own table [StandIn_Routines], so that a copy of the
' file carries it; each call reads the definition back into its parameters and body and runs it on SQLite:
' - an inline table-valued function (RETURNS TABLE AS RETURN (SELECT ...)) named in FROM or JOIN is
'   replaced by its SELECT, each parameter by the argument given; in CROSS / OUTER APPLY, where the
'   arguments take each row's columns, the SQLite function TSQL_TABLE('F', args) (TSqlTable) runs it;
' - a scalar function (RETURNS type AS BEGIN ... RETURN expr END), dbo.F(args) anywhere in an expression,
'   is the SQLite function TSQL_CALL('F', args) (TSqlCall), which runs the body on the same connection;
' - EXEC [dbo.]P args (by position or @name = value) runs the procedure's body in the caller's batch.
' The body of a function or procedure takes the parameters as variables and may use what the stand-in runs
' in any batch: DECLARE (also @t TABLE (...)), SET @v = ..., SELECT @v = ... FROM ..., IF ... [ELSE ...] and
' BEGIN ... END, WHILE, cursors (DECLARE c CURSOR FOR ..., OPEN, FETCH NEXT ... INTO, CLOSE, DEALLOCATE), INSERT / UPDATE /
' DELETE / SELECT, EXEC, RAISERROR and RETURN. Not TRY ... CATCH,
' transactions of its own, or multi-statement table functions (RETURNS @t TABLE).
' A CREATE TYPE batch (a table type, as a procedure's table-valued parameter names it) is kept the same way; it is not run.

Friend Class TSqlRoutineParameter
    Public Name As String
    ''' <summary>The declared type, as written (DATETIME, DECIMAL(18,4), ...).</summary>
    Public Type As String
    ''' <summary>The default value's tokens, or Nothing where the parameter has none.</summary>
    Public DefaultValue As List(Of Token)
End Class

''' <summary>A function's or procedure's definition, read from its CREATE batch.</summary>
Friend Class TSqlRoutine
    Public Name As String
    Public IsProcedure As Boolean
    Public IsTableFunction As Boolean
    ''' <summary>A scalar function's return type, as written.</summary>
    Public ReturnType As String
    Public Parameters As New List(Of TSqlRoutineParameter)
    ''' <summary>The statements of a procedure or scalar function; the SELECT of an inline table function.</summary>
    Public Body As List(Of Token)
End Class

''' <summary>An argument of EXEC: the parameter it names (Nothing: by position) and its value as SQLite SQL.</summary>
Friend Class TSqlArgument
    Public Name As String
    Public Sql As String
    Public IsDefault As Boolean
    Public IsOutput As Boolean
End Class

Friend Module TSqlRoutines

    Public Const RoutineTable As String = "StandIn_Routines"
    ''' <summary>The table of the routines: each one's name, sys.objects type (P, FN, IF, TF), CREATE text and when it was made.</summary>
    Public Const RoutineTableDefinition As String = "CREATE TABLE IF NOT EXISTS [" & RoutineTable & "] ([Name] TEXT PRIMARY KEY COLLATE NOCASE, [Type] TEXT, [Definition] TEXT, [Created] DATETIME)"

    Private ReadOnly _dicRead As New Dictionary(Of String, TSqlRoutine)

    ''' <summary>A name without its brackets or quotes.</summary>
    Public Function PlainName(sName As String) As String
        Return sName.Trim("["c, "]"c, """"c).Trim()
    End Function

    ''' <summary>The last part of the dotted name from i ([dbo].[F] gives F); i ends on that part.</summary>
    Friend Function ReadName(lst As List(Of Token), ByRef i As Integer) As String
        Dim sName As String = PlainName(lst(i).Text)
        While NextSignificant(lst, i) >= 0 AndAlso lst(NextSignificant(lst, i)).IsSymbol(".")
            i = NextSignificant(lst, NextSignificant(lst, i))
            sName = PlainName(lst(i).Text)
        End While
        Return sName
    End Function

    ''' <summary>
    ''' For a batch that is CREATE [OR ALTER] / ALTER FUNCTION or PROCEDURE, or CREATE TYPE (a table type, which a
    ''' procedure's READONLY parameter names; kept, not run): the statements that keep its text in [StandIn_Routines].
    ''' Nothing for any other batch.
    ''' </summary>
    Public Function DefinitionStatements(lst As List(Of Token)) As List(Of TSqlStatement)
        Dim i = NextSignificant(lst, -1)
        If i < 0 OrElse Not lst(i).IsWord("CREATE", "ALTER") Then Return Nothing
        Dim iStart = i
        While i >= 0 AndAlso lst(i).IsWord("CREATE", "OR", "ALTER")
            i = NextSignificant(lst, i)
        End While
        If i < 0 OrElse Not lst(i).IsWord("FUNCTION", "PROC", "PROCEDURE", "TYPE") Then Return Nothing
        Dim iKind As Integer = i
        i = NextSignificant(lst, i)
        Dim sName As String = ReadName(lst, i)
        Dim sText As String = TSqlBatch.Join(lst, iStart, lst.Count - 1)
        ' A function RETURNS TABLE (inline), RETURNS @t TABLE (multi-statement) or a value.
        Dim sType As String = If(lst(iKind).IsWord("TYPE"), "TT", "P")
        Dim iReturns = lst.FindIndex(i, Function(t) t.IsWord("RETURNS"))
        If lst(iKind).IsWord("FUNCTION") AndAlso iReturns >= 0 Then
            Dim iType = NextSignificant(lst, iReturns)
            sType = If(lst(iType).IsWord("TABLE"), "IF", If(lst(iType).Text.StartsWith("@"), "TF", "FN"))
        End If
        Return New List(Of TSqlStatement) From {
            New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = RoutineTableDefinition},
            New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = "INSERT OR REPLACE INTO [" & RoutineTable & "] ([Name], [Type], [Definition], [Created]) VALUES ('" & sName.Replace("'", "''") & "', '" & sType & "', '" & sText.Replace("'", "''") & "', GETDATE())"}}
    End Function

    ''' <summary>DROP FUNCTION / PROCEDURE [IF EXISTS] name: the statement that removes its row.</summary>
    Public Function DropStatement(lst As List(Of Token), iFirst As Integer) As TSqlStatement
        Dim i = NextSignificant(lst, iFirst)
        If i < 0 OrElse Not lst(i).IsWord("FUNCTION", "PROC", "PROCEDURE") Then Return Nothing
        i = NextSignificant(lst, i)
        If lst(i).IsWord("IF") Then i = NextSignificant(lst, NextSignificant(lst, i))
        Dim sName As String = ReadName(lst, i)
        ' Only where the table is there: with no routine kept, there is nothing to drop.
        Return New TSqlStatement With {
            .Kind = StatementKind.IfElse,
            .Sql = "SELECT EXISTS (SELECT 1 FROM sqlite_master WHERE name = '" & RoutineTable & "')",
            .ThenPart = New List(Of TSqlStatement) From {New TSqlStatement With {.Kind = StatementKind.Sql, .Sql = "DELETE FROM [" & RoutineTable & "] WHERE [Name] = '" & sName.Replace("'", "''") & "'"}}}
    End Function

    ''' <summary>Reads a definition kept in [StandIn_Routines] into its name, parameters and body.</summary>
    Public Function ReadRoutine(sDefinition As String) As TSqlRoutine
        SyncLock _dicRead
            Dim rtnKept As TSqlRoutine = Nothing
            If _dicRead.TryGetValue(sDefinition, rtnKept) Then Return rtnKept
        End SyncLock
        Dim lst = Tokenize(sDefinition)
        Dim rtn As New TSqlRoutine
        Dim i = NextSignificant(lst, -1)
        While lst(i).IsWord("CREATE", "OR", "ALTER")
            i = NextSignificant(lst, i)
        End While
        rtn.IsProcedure = lst(i).IsWord("PROC", "PROCEDURE")
        i = NextSignificant(lst, i)
        rtn.Name = ReadName(lst, i)

        Dim iParamsFrom As Integer = NextSignificant(lst, i)
        Dim iParamsTo As Integer
        Dim iAs As Integer
        If rtn.IsProcedure Then
            ' The body starts at the first AS outside parentheses that names no parameter's type (@p AS INT).
            iAs = iParamsFrom
            Dim iDepth As Integer = 0
            While iAs >= 0
                If lst(iAs).IsSymbol("(") Then iDepth += 1
                If lst(iAs).IsSymbol(")") Then iDepth -= 1
                If iDepth = 0 AndAlso lst(iAs).IsWord("AS") AndAlso Not lst(PrevSignificant(lst, iAs)).Text.StartsWith("@") Then Exit While
                iAs = NextSignificant(lst, iAs)
            End While
            iParamsTo = PrevSignificant(lst, iAs)
            ' The list may stand in parentheses; WITH RECOMPILE and the like may follow it.
            Dim iWith As Integer = iParamsFrom
            While iWith >= 0 AndAlso iWith <= iParamsTo AndAlso Not lst(iWith).IsWord("WITH")
                iWith = NextSignificant(lst, iWith)
            End While
            If iWith >= 0 AndAlso iWith <= iParamsTo Then iParamsTo = PrevSignificant(lst, iWith)
            If iParamsFrom <= iParamsTo AndAlso lst(iParamsFrom).IsSymbol("(") AndAlso MatchingParen(lst, iParamsFrom) = iParamsTo Then
                iParamsFrom = NextSignificant(lst, iParamsFrom)
                iParamsTo = PrevSignificant(lst, iParamsTo)
            End If
        Else
            Dim iClose = MatchingParen(lst, iParamsFrom)
            iParamsFrom = NextSignificant(lst, iParamsFrom)
            iParamsTo = PrevSignificant(lst, iClose)
            Dim iReturns = NextSignificant(lst, iClose)
            Dim iType = NextSignificant(lst, iReturns)
            If lst(iType).Text.StartsWith("@") Then Throw New NotSupportedException("The stand-in runs no multi-statement table function (RETURNS @table TABLE): " & rtn.Name)
            rtn.IsTableFunction = lst(iType).IsWord("TABLE")
            iAs = iType
            Dim iDepth As Integer = 0
            While iAs >= 0
                If lst(iAs).IsSymbol("(") Then iDepth += 1
                If lst(iAs).IsSymbol(")") Then iDepth -= 1
                If iDepth = 0 AndAlso lst(iAs).IsWord("AS", "WITH") Then Exit While
                iAs = NextSignificant(lst, iAs)
            End While
            rtn.ReturnType = TSqlBatch.Join(lst, iType, PrevSignificant(lst, iAs)).Trim()
            While Not lst(iAs).IsWord("AS")
                iAs = NextSignificant(lst, iAs)
            End While
        End If

        If iParamsFrom >= 0 AndAlso iParamsFrom <= iParamsTo Then
            For Each lstPart In SplitTopLevel(lst, iParamsFrom, iParamsTo)
                Dim iName = NextSignificant(lstPart, -1)
                If iName < 0 Then Continue For
                Dim prm As New TSqlRoutineParameter With {.Name = lstPart(iName).Text}
                Dim iEquals = lstPart.FindIndex(Function(t) t.IsSymbol("="))
                Dim iType = NextSignificant(lstPart, iName)
                If iType >= 0 AndAlso lstPart(iType).IsWord("AS") Then iType = NextSignificant(lstPart, iType)
                Dim iTypeEnd = lstPart.FindIndex(Math.Max(iType, 0), Function(t) t.IsSymbol("=") OrElse t.IsWord("OUTPUT", "OUT", "READONLY"))
                If iTypeEnd < 0 Then iTypeEnd = lstPart.Count
                If iType >= 0 AndAlso iType < iTypeEnd Then prm.Type = TSqlBatch.Join(lstPart, iType, iTypeEnd - 1).Trim()
                If iEquals >= 0 Then
                    Dim iEnd = lstPart.FindIndex(iEquals, Function(t) t.IsWord("OUTPUT", "OUT", "READONLY"))
                    If iEnd < 0 Then iEnd = lstPart.Count
                    prm.DefaultValue = lstPart.GetRange(iEquals + 1, iEnd - iEquals - 1)
                End If
                rtn.Parameters.Add(prm)
            Next
        End If

        Dim iBody = NextSignificant(lst, iAs)
        If rtn.IsTableFunction Then
            ' RETURN [(] SELECT ... [)]
            iBody = NextSignificant(lst, iBody)
            Dim iLast = PrevSignificant(lst, lst.Count)
            While iLast >= 0 AndAlso lst(iLast).IsSymbol(";")
                iLast = PrevSignificant(lst, iLast)
            End While
            If lst(iBody).IsSymbol("(") AndAlso MatchingParen(lst, iBody) = iLast Then
                iBody = NextSignificant(lst, iBody)
                iLast = PrevSignificant(lst, iLast)
            End If
            rtn.Body = lst.GetRange(iBody, iLast - iBody + 1)
        Else
            rtn.Body = lst.GetRange(iBody, lst.Count - iBody)
        End If
        SyncLock _dicRead
            _dicRead(sDefinition) = rtn
        End SyncLock
        Return rtn
    End Function

    ''' <summary>
    ''' Each inline table function named in FROM or JOIN ([dbo.]F(args) [alias]) becomes its SELECT in
    ''' parentheses, each parameter replaced by its argument; fnDefinition gives a routine's definition by name.
    ''' (In APPLY, the arguments may name the columns of the rows before it: TSqlBatch.RewriteApply.)
    ''' </summary>
    Public Function ExpandTableFunctions(lstIn As List(Of Token), fnDefinition As Func(Of String, String), Optional iDepth As Integer = 0) As List(Of Token)
        Dim lst As New List(Of Token)(lstIn)
        If iDepth > 32 Then Throw New InvalidOperationException("Table functions nest too deeply.")
        Dim i As Integer = -1
        While i < lst.Count - 1
            i += 1
            If Not lst(i).IsWord("FROM", "JOIN") Then Continue While
            Dim iStart = NextSignificant(lst, i)
            If iStart < 0 OrElse (lst(iStart).Kind <> TokenKind.Word AndAlso lst(iStart).Kind <> TokenKind.Name) Then Continue While
            Dim iName = iStart
            Dim sName As String = ReadName(lst, iName)
            Dim iOpen = NextSignificant(lst, iName)
            If iOpen < 0 OrElse Not lst(iOpen).IsSymbol("(") Then Continue While
            Dim sDefinition As String = fnDefinition(sName)
            If sDefinition Is Nothing Then Continue While
            Dim rtn = ReadRoutine(sDefinition)
            If Not rtn.IsTableFunction Then Continue While
            Dim iClose = MatchingParen(lst, iOpen)
            Dim lstBody = ExpandTableFunctions(Substitute(rtn, SplitTopLevel(lst, iOpen + 1, iClose - 1)), fnDefinition, iDepth + 1)
            lstBody.Insert(0, New Token(TokenKind.Symbol, "("))
            lstBody.Add(New Token(TokenKind.Symbol, ")"))
            ' With no alias after it, the rows are named after the function, as in SQL Server.
            Dim iAfter = NextSignificant(lst, iClose)
            If iAfter < 0 OrElse lst(iAfter).IsWord("WHERE", "INNER", "LEFT", "RIGHT", "FULL", "JOIN", "CROSS", "OUTER", "ON", "GROUP", "ORDER", "UNION") OrElse lst(iAfter).Kind = TokenKind.Symbol Then
                lstBody.Add(New Token(TokenKind.Word, " AS [" & sName & "]"))
            End If
            lst.RemoveRange(iStart, iClose - iStart + 1)
            lst.InsertRange(iStart, lstBody)
        End While
        Return lst
    End Function

    ''' <summary>The table function's SELECT with each parameter replaced by its argument (or default) in parentheses.</summary>
    Private Function Substitute(rtn As TSqlRoutine, lstArgs As List(Of List(Of Token))) As List(Of Token)
        If lstArgs.Count = 1 AndAlso NextSignificant(lstArgs(0), -1) < 0 Then lstArgs.Clear()
        If lstArgs.Count <> rtn.Parameters.Count Then Throw New InvalidOperationException("An insufficient number of arguments were supplied for the procedure or function " & rtn.Name & ".")
        Dim lstResult As New List(Of Token)
        For Each tok In rtn.Body
            Dim k = If(tok.Kind = TokenKind.Word AndAlso tok.Text.StartsWith("@"), rtn.Parameters.FindIndex(Function(p) String.Equals(p.Name, tok.Text, StringComparison.OrdinalIgnoreCase)), -1)
            If k < 0 Then
                lstResult.Add(tok)
                Continue For
            End If
            Dim lstValue = lstArgs(k)
            Dim iValue = NextSignificant(lstValue, -1)
            If iValue >= 0 AndAlso lstValue(iValue).IsWord("DEFAULT") Then lstValue = rtn.Parameters(k).DefaultValue
            lstResult.Add(New Token(TokenKind.Symbol, "("))
            lstResult.AddRange(lstValue)
            lstResult.Add(New Token(TokenKind.Symbol, ")"))
        Next
        Return lstResult
    End Function

    ''' <summary>EXEC[UTE] [dbo.]P [args] from iFirst: the procedure's name and arguments, each value rewritten for SQLite.</summary>
    Public Function ExecStatement(lst As List(Of Token), iFirst As Integer) As TSqlStatement
        Dim i = NextSignificant(lst, iFirst)
        Dim st As New TSqlStatement With {.Kind = StatementKind.Exec, .Routine = ReadName(lst, i)}
        If i + 1 > lst.Count - 1 OrElse NextSignificant(lst, i) < 0 Then Return st
        For Each lstPart In SplitTopLevel(lst, i + 1, lst.Count - 1)
            Dim iValue = NextSignificant(lstPart, -1)
            If iValue < 0 Then Continue For
            Dim arg As New TSqlArgument
            Dim iEquals = NextSignificant(lstPart, iValue)
            If lstPart(iValue).Text.StartsWith("@") AndAlso iEquals >= 0 AndAlso lstPart(iEquals).IsSymbol("=") Then
                arg.Name = lstPart(iValue).Text
                iValue = NextSignificant(lstPart, iEquals)
            End If
            Dim iEnd = lstPart.Count
            Dim iOutput = lstPart.FindIndex(iValue, Function(t) t.IsWord("OUTPUT", "OUT"))
            If iOutput >= 0 Then
                arg.IsOutput = True
                iEnd = iOutput
            End If
            arg.IsDefault = lstPart(iValue).IsWord("DEFAULT")
            arg.Sql = Rewrite(lstPart.GetRange(iValue, iEnd - iValue))
            st.Arguments.Add(arg)
        Next
        Return st
    End Function

End Module
