''' <summary>
''' Lookup grids: ICSGrid.DBGrid built from its definition (GridInfo columns, SQL_Statements query)
''' and filled with its variables, on a fresh stand-in database.
''' </summary>
Public Class LookupTests

    <Fact>
    Public Sub DBGridTakesItsColumnsAndQueryFromItsDefinition()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Assert.True(dbc.ExecSQL("INSERT INTO [PickupDeliveryArea] ([Code], [Description]) VALUES ('B', 'Bravo'), ('A', 'Alpha'), ('C', 'Charlie')"))
        ' The stored query holds the token %Skip% inside a quoted literal, and the doubled quotes
        ' put single quotes around it in the saved SQL. Order_By [Code] is why the rows come back
        ' A, C even though they were inserted B, A, C.
        Assert.True(dbc.ExecSQL("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdAreas', 'SELECT [ID], [Code], [Description] FROM [PickupDeliveryArea] WHERE [Code] <> ''%Skip%''', '[Code]')"))
        ' The GridInfo rows go in out of Position order (2, 0, 1). ColIndex("Description") being 2
        ' shows that columns are placed by Position, not by insert order, and the zero-width ID
        ' column still counts among the 3.
        Assert.True(dbc.ExecSQL("INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth], [IsWideColumn]) VALUES ('grdAreas', 'Description', 'Area', 2, 200, 1)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('grdAreas', 'ID', '', 0, 0)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('grdAreas', 'Code', 'Code', 1, 60)"))
        Using grd As New ICSGrid.DBGrid
            Assert.True(grd.InitialiseGrid("grdAreas", dbc, chlHandler))
            Assert.Equal(3, grd.Columns_Count)
            Assert.Equal(2, grd.ColIndex("Description"))
            Assert.True(grd.GridColumnInfo(2).IsWideColumn)
            ' Setting %Skip% to B makes the WHERE exclude Bravo, so of 3 rows the view holds 2: A
            ' then C.
            grd.SQLVariables("%Skip%") = "B"
            Assert.True(grd.RefreshData())
            Dim dv = CType(grd.DataSource, DataView)
            Assert.Equal({"A", "C"}, dv.Cast(Of DataRowView).Select(Function(r) r("Code").ToString).ToArray)
            Assert.Equal(2, grd.Rows_Count)
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DBGridWithoutAQueryReportsIt()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Using grd As New ICSGrid.DBGrid
            ' InitialiseGrid still succeeds for a name that has no SQL_Statements row. Only
            ' RefreshData fails, and the handler's message history is expected to name the grid.
            Assert.True(grd.InitialiseGrid("grdMissing", dbc, chlHandler))
            Assert.False(grd.RefreshData())
        End Using
        Assert.Contains("grdMissing", chlHandler.GetMessageHistory())
    End Sub

End Class
