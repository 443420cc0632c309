''' <summary>
''' The T-SQL that src/ sends and SQL Server runs, on a fresh stand-in database: each construct through the
''' call that sends it, or through the connector where the tables or functions it needs are an area's still
''' to write.
''' </summary>
Public Class StandInTests

    Private Shared Function Rows(ByVal dtbTable As DataTable) As String
        Dim lstRows As New List(Of String)
        For Each drwRow As DataRow In dtbTable.Rows
            lstRows.Add(String.Join("|", drwRow.ItemArray.Select(Function(o) Convert.ToString(o))))
        Next
        Return String.Join(";", lstRows)
    End Function

    <Fact>
    Public Sub ScalarAndTableFunctionsRunWhereAQueryNamesThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("CREATE FUNCTION [dbo].[ParamLabel] (@ParamID INT, @Prefix NVARCHAR(20))" & vbCrLf &
                                "RETURNS NVARCHAR(300)" & vbCrLf &
                                "AS" & vbCrLf &
                                "BEGIN" & vbCrLf &
                                "    DECLARE @Label NVARCHAR(255)" & vbCrLf &
                                "    SELECT @Label = [Code] FROM [Param] WHERE [ID] = @ParamID" & vbCrLf &
                                "    IF @Label IS NULL" & vbCrLf &
                                "        SET @Label = 'none'" & vbCrLf &
                                "    ELSE" & vbCrLf &
                                "        SET @Label = @Prefix + @Label" & vbCrLf &
                                "    RETURN @Label" & vbCrLf &
                                "END"))
        Assert.True(dbc.ExecSQL("CREATE FUNCTION dbo.ParamsOf (@Param NVARCHAR(100), @MinNum DECIMAL(18,4))" & vbCrLf &
                                "RETURNS TABLE" & vbCrLf &
                                "AS" & vbCrLf &
                                "RETURN (SELECT [ID], [Code], [NumField1] FROM [Param] WHERE [Param] = @Param AND [NumField1] >= @MinNum)"))
        Dim lRedID As Long = AddParam(typConnection, "COLOUR", "RED", 1)
        AddParam(typConnection, "COLOUR", "BLUE", 2)
        AddParam(typConnection, "SIZE", "S", 1)
        AddParam(typConnection, "SIZE", "M", 2)
        AddParam(typConnection, "SIZE", "L", 3)
        Dim hshColours As New Hashtable From {{"@Param", "COLOUR"}, {"@Prefix", "c:"}, {"@Sizes", "SIZE"}}

        ' A scalar function in the select list and in WHERE; its body reads, tests and sets its variables.
        Assert.Equal("c:RED;c:BLUE", Rows(dbc.GetDataTable("SELECT dbo.ParamLabel(P.ID, @Prefix) AS Label FROM [Param] P WHERE P.[Param] = @Param ORDER BY P.ID", hshColours)))
        Assert.Equal("none", Rows(dbc.GetDataTable("SELECT dbo.ParamLabel(0, @Prefix)", hshColours)))
        Assert.Equal(CStr(lRedID), Rows(dbc.GetDataTable("SELECT ID FROM [Param] WHERE dbo.ParamLabel(ID, @Prefix) = 'c:RED'", hshColours)))
        ' A table function in FROM and in JOIN.
        Assert.Equal("BLUE", Rows(dbc.GetDataTable("SELECT C.Code FROM dbo.ParamsOf(@Param, 2) C", hshColours)))
        Assert.Equal("RED", Rows(dbc.GetDataTable("SELECT P.Code FROM [Param] P INNER JOIN dbo.ParamsOf(@Param, 0) AS C ON C.ID = P.ID WHERE C.NumField1 < 2", hshColours)))
        ' APPLY takes the arguments from each row: CROSS drops the rows with none, OUTER keeps them.
        Assert.Equal("S|RED;S|BLUE;M|BLUE", Rows(dbc.GetDataTable("SELECT S.Code AS Size, C.Code FROM [Param] S CROSS APPLY dbo.ParamsOf(@Param, S.NumField1) C WHERE S.[Param] = @Sizes ORDER BY S.ID, C.ID", hshColours)))
        Assert.Equal("S|2;M|1;L|0", Rows(dbc.GetDataTable("SELECT S.Code, COUNT(C.Code) FROM [Param] S OUTER APPLY dbo.ParamsOf(@Param, [NumField1]) AS C WHERE S.[Param] = @Sizes GROUP BY S.ID, S.Code ORDER BY S.ID", hshColours)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProcedureTakesItsArgumentsByPositionOrNameElseTheirDefaults()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("CREATE PROCEDURE dbo.AddParamRow @Param NVARCHAR(100), @Code NVARCHAR(100), @NumField1 DECIMAL(18,4) = 1" & vbCrLf &
                                "AS" & vbCrLf &
                                "BEGIN" & vbCrLf &
                                "    SET NOCOUNT ON" & vbCrLf &
                                "    IF EXISTS (SELECT 1 FROM [Param] WHERE [Param] = @Param AND [Code] = @Code)" & vbCrLf &
                                "        RAISERROR('%s is there already', 16, 1, @Code)" & vbCrLf &
                                "    ELSE" & vbCrLf &
                                "        INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES (@Param, @Code, @NumField1)" & vbCrLf &
                                "    SELECT COUNT(*) AS [Rows] FROM [Param] WHERE [Param] = @Param" & vbCrLf &
                                "END"))
        Dim hshArguments As New Hashtable From {{"@P", "GRADE"}, {"@First", "A"}, {"@Second", "B"}}

        Assert.True(dbc.ExecSQL("EXEC AddParamRow @P, @First, 5", hshArguments))
        Assert.Equal("2", Rows(dbc.GetDataTable("EXEC dbo.AddParamRow @Code = @Second, @Param = @P", hshArguments)))
        Assert.Equal("A|5;B|1", Rows(dbc.GetDataTable("SELECT [Code], CAST([NumField1] AS INT) FROM [Param] WHERE [Param] = @P ORDER BY [Code]", hshArguments)))
        ' The body's RAISERROR fails the call; a parameter with no default must be given.
        Assert.False(dbc.ExecSQL("EXECUTE AddParamRow @P, @First", hshArguments))
        Assert.Contains("A is there already", dbc.GetErrorException().Message)
        Assert.False(dbc.ExecSQL("EXEC AddParamRow @P", hshArguments))
        Assert.Contains("@Code", dbc.GetErrorException().Message)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StatementBuilderThatFailsGivesAnErrorNamingItsMethod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Building the insert of no plan fails: the statement run is EXEC LogCriticalError 'GetSQL_Insert_FML_BatchCardPlan'.
        Assert.False(clsBatchCardPlan.InsertFML_BatchCardPlan(Nothing, typConnection))
        Assert.Contains("GetSQL_Insert_FML_BatchCardPlan", typConnection.dbcConnector.GetErrorException().Message)
        Assert.Contains("GetSQL_Insert_FML_BatchCardPlan", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
