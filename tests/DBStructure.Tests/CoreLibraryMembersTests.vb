Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Members of the core libraries that the method bodies call: reading a NULL column, a parameter
''' search that fills a lookup box, and an error reported with named arguments.
''' </summary>
Public Class CoreLibraryMembersTests

    Private Shared Function Connect(ByRef dbc As SQLServer) As Handler
        Dim chlHandler As New Handler("DBStructure.Tests", True, 15000, False, "Log.dat", "1.0")
        dbc = New SQLServer
        Assert.True(dbc.OpenConnection("localhost", "", TestDatabase.CreateDatabase(), "", ""))
        chlHandler.DatabaseObject = dbc
        Return chlHandler
    End Function

    <Fact>
    Public Sub NullColumnReadsAsTheEmptyValueOfItsType()
        Dim dbc As SQLServer = Nothing
        Connect(dbc)
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [SortOrder]) VALUES ('N', NULL, 7)"))
        Dim drw As DataRow = dbc.GetDataTable("SELECT [Code], [Description], [SortOrder] FROM [Param] WHERE [Param] = 'N'").Rows(0)
        Assert.Equal("", DBKnownNullData(drw("Code"), Types.DataTypeString))
        Assert.Equal(0L, DBKnownNullData(drw("Description"), Types.DataTypeLong))
        Assert.Equal(7, DBKnownNullData(drw("SortOrder"), Types.DataTypeInteger))
        Assert.Equal("1", CStr(BoolToInt(True)))
    End Sub

    <Fact>
    Public Sub SearchParamIDFillsTheLookupBoxOnlyForOneMatch()
        Dim dbc As SQLServer = Nothing
        Dim chlHandler = Connect(dbc)
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', 'BR', 'Bank reconciliation', 14)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', 'PP', 'Prompt payment', 17)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', 'PQ', 'Prompt payment 2', 17)"))
        Dim prm As New ManageParameters.clsManageParameters With {.CentralHandler = chlHandler}
        Using box As New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = chlHandler}
            Assert.Equal(ManageParameters.RecordsFound.OneOnly, prm.SearchParamID("JOURNAL_TYPE", , box, CStr(14)))
            Assert.True(box.ID > 0)
            Assert.Equal("BR", box.Code)
            Assert.Equal("Bank reconciliation", box.Description)
        End Using
        Using box As New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = chlHandler}
            Assert.Equal(ManageParameters.RecordsFound.MoreThanOne, prm.SearchParamID("JOURNAL_TYPE", ManageParameters.SearchParam_Types.NumField1, box, 17))
            Assert.Equal(0L, box.ID)
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ErrorReportedWithNamedArgumentsIsKept()
        Dim chlHandler As New Handler("DBStructure.Tests", True, 15000, False, "Log.dat", "1.0")
        chlHandler.Err_Handler("PrintTallySheet", ref_exException:=New InvalidOperationException("no manifest"), ref_enmMessageStyle:=MsgBoxStyle.Critical)
        Assert.Contains("PrintTallySheet: no manifest", chlHandler.GetMessageHistory())
    End Sub

End Class
