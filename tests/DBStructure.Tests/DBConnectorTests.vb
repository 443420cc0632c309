' Tests the DBConnector connector that the jobs use; every test opens its connection through
' TestDatabase.Connect and works through iDatabaseInterface, and all but the last close it with
' CloseDatabase. They check that Str2SQL and Date2SQL quote text, nulls and dates so they come
' back as written, that a failure is kept on the connector rather than thrown until
' ClearErrorException, how nested transactions commit and roll back, that Identity and
' ScopeIdentity give the last inserted ID, that Hashtable values bind as parameters, and that DROP
' TABLE is refused unless BypassSafetyChecks is set.
Imports DBConnector

''' <summary>
''' The rules of DBConnector's SQL Server connector that the jobs rest on, on a fresh stand-in database.
''' </summary>
Public Class DBConnectorTests

    ''' <summary>
    ''' Counts the Param rows with a given Param value, quoted through Str2SQL; it shows what a
    ''' transaction left behind.
    ''' </summary>
    Private Shared Function CountParams(dbc As iDatabaseInterface, sParam As String) As Integer
        Return dbc.GetDataTable("SELECT ID FROM [Param] WHERE [Param] = " & dbc.Str2SQL(sParam)).Rows.Count
    End Function

    <Fact>
    Public Sub QuotedTextAndDateComeBackAsWritten()
        Dim dbc = TestDatabase.Connect().dbcConnector
        Dim dteWhen As New Date(2024, 2, 29, 13, 45, 10)
        ' The text holds a quote, a semicolon and a comment marker; Str2SQL quotes it so it is
        ' stored literally and the statement stays a single insert, and Str2SQL(DBNull.Value)
        ' stores a null.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [DateField1]) VALUES ('T', " &
                                dbc.Str2SQL("O'Brien; DROP TABLE [Param] --") & ", " & dbc.Str2SQL(DBNull.Value) & ", " & dbc.Date2SQL(dteWhen) & ")"))
        Dim drw As DataRow = dbc.GetDataTable("SELECT [Code], [Description], [DateField1] FROM [Param] WHERE [Param] = 'T'").Rows(0)
        Assert.Equal("O'Brien; DROP TABLE [Param] --", drw("Code"))
        Assert.True(IsDBNull(drw("Description")))
        ' The date comes back equal to the second.
        Assert.Equal(dteWhen, CDate(drw("DateField1")))
        ' Date.MinValue becomes the text NULL, so an unset date is stored as null.
        Assert.Equal("NULL", dbc.Date2SQL(Date.MinValue))
        Assert.Null(dbc.GetErrorException())
        dbc.CloseDatabase()
    End Sub

    <Fact>
    Public Sub DatasetIsEmptyTellsEmptyFromRowsFromFailed()
        Dim dbc = TestDatabase.Connect().dbcConnector
        ' True means the query ran and returned no rows.
        Assert.Equal(TrueFalseErrorType.True, dbc.DatasetIsEmpty(dbc.GetDataSet("SELECT ID FROM [Param] WHERE [Param] = 'none'")))
        dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code]) VALUES ('P', 'A')")
        Assert.Equal(TrueFalseErrorType.False, dbc.DatasetIsEmpty(dbc.GetDataSet("SELECT ID FROM [Param] WHERE [Param] = 'P'")))
        Assert.Null(dbc.GetErrorException())

        Dim dtsFailed As DataSet = dbc.GetDataSet("SELECT ID FROM [NoSuchTable]")
        ' A failed query returns Nothing instead of throwing.
        Assert.Null(dtsFailed)
        ' Nothing is reported as Error, not as empty.
        Assert.Equal(TrueFalseErrorType.Error, dbc.DatasetIsEmpty(dtsFailed))
        Assert.Contains("NoSuchTable", dbc.GetErrorException().Message)
        dbc.CloseDatabase()
    End Sub

    <Fact>
    Public Sub FailureIsKeptNotThrownUntilCleared()
        Dim dbc = TestDatabase.Connect().dbcConnector
        ' The statement fails on the missing table and ExecTransaction returns False without
        ' throwing.
        Assert.False(dbc.ExecTransaction("UPDATE [NoSuchTable] SET X = 1"))
        Dim exKept As Exception = dbc.GetErrorException()
        Assert.NotNull(exKept)
        ' A later success leaves the kept error for the caller that reports it.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param]) VALUES ('K')"))
        Assert.Same(exKept, dbc.GetErrorException())
        ' Only ClearErrorException resets the kept error.
        dbc.ClearErrorException()
        Assert.Null(dbc.GetErrorException())
        dbc.CloseDatabase()
    End Sub

    <Fact>
    Public Sub NestedTransactionCommitsOnlyAtTheOutermostLevel()
        Dim dbc = TestDatabase.Connect().dbcConnector
        Assert.True(dbc.BeginTransaction())
        Assert.True(dbc.ExecTransaction("INSERT INTO [Param] ([Param]) VALUES ('N')"))
        ' The second BeginTransaction opens an inner level of the same transaction.
        dbc.BeginTransaction()
        dbc.ExecTransaction("INSERT INTO [Param] ([Param]) VALUES ('N')")
        ' The inner commit returns True but only closes the inner level; the transaction stays
        ' open.
        Assert.True(dbc.CommitTransaction())
        Assert.True(dbc.IsInTransaction())
        ' Inside the open transaction both inserted rows are visible.
        Assert.Equal(2, CountParams(dbc, "N"))
        ' A rollback at the outer level undoes every statement, also what the inner level committed.
        Assert.True(dbc.RollbackTransaction())
        Assert.False(dbc.IsInTransaction())
        Assert.Equal(0, CountParams(dbc, "N"))
        ' With nothing open, commit fails and says why; rollback fails and keeps that error.
        Assert.False(dbc.CommitTransaction())
        Dim exCommit As Exception = dbc.GetErrorException()
        Assert.NotNull(exCommit)
        Assert.False(dbc.RollbackTransaction())
        Assert.Same(exCommit, dbc.GetErrorException())
        dbc.CloseDatabase()
    End Sub

    <Fact>
    Public Sub IdentityIsTheLastInsertedID()
        Dim dbc = TestDatabase.Connect().dbcConnector
        dbc.ExecSQL("INSERT INTO [Param] ([Param]) VALUES ('I')")
        dbc.ExecSQL("INSERT INTO [Param] ([Param]) VALUES ('I')")
        ' IDs rise with each insert, so MAX(ID) is the row inserted last.
        Dim lLast As Long = CLng(dbc.GetDataTable("SELECT MAX(ID) FROM [Param]").Rows(0)(0))
        Assert.Equal(lLast, dbc.Identity())
        ' ScopeIdentity gives the same ID as Identity().
        Assert.Equal(lLast, dbc.ScopeIdentity)
        dbc.CloseDatabase()
    End Sub

    <Fact>
    Public Sub HashtableValuesArePassedAsParameters()
        Dim dbc = TestDatabase.Connect().dbcConnector
        Dim hsh As New Hashtable
        ' The Hashtable key "?" is the parameter name; its value contains a quote and a question
        ' mark of its own.
        hsh("?") = "it's ? here"
        ' Only the bare ? is bound; the '?' inside quotes stays literal text.
        Assert.True(dbc.ExecTransaction("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('H', '?', ?)", hsh))
        Dim drw As DataRow = dbc.GetDataTable("SELECT [Code], [Description] FROM [Param] WHERE [Param] = 'H'").Rows(0)
        Assert.Equal("?", drw("Code"))
        Assert.Equal("it's ? here", drw("Description"))
        dbc.CloseDatabase()
    End Sub

    <Fact>
    Public Sub DroppingATableNeedsBypassSafetyChecks()
        Dim dbc = TestDatabase.Connect().dbcConnector
        ' DROP TABLE is refused: ExecSQL returns False and keeps an InvalidOperationException
        ' instead of throwing.
        Assert.False(dbc.ExecSQL("DROP TABLE [Param_ML]"))
        Assert.IsType(Of InvalidOperationException)(dbc.GetErrorException())
        ' The same words inside a quoted value are not refused, so the check ignores text in
        ' string literals.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code]) VALUES ('S', 'DROP TABLE x')"))
        ' With the flag set, the same drop goes through; the flag stays set on this connector.
        dbc.BypassSafetyChecks = True
        Assert.True(dbc.ExecSQL("DROP TABLE [Param_ML]"))
        dbc.CloseDatabase()
    End Sub

    <Fact>
    Public Sub ViewOfAQueryKeepsItsDataSet()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' The row count of Param is what the combo box should end up holding.
        Dim iParams As Integer = dbc.GetDataTable("SELECT ID FROM [Param]").Rows.Count
        ' The helper reads dtvView.Table.DataSet: a view out of its data set gave no items.
        Dim cboEditor As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        ' Fills the editor's items from [Param], using its Code and Description columns.
        Call New clsXtraGridEditorHelper(typConnection).InitTableObjectComboBox(cboEditor, "[Param]", "[Code]", "[Description]", "")
        Assert.True(iParams > 0)
        ' One item per Param row.
        Assert.Equal(iParams, cboEditor.Items.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
