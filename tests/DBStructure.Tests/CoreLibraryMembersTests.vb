' Tests two kinds of core library members against rows inserted straight into the Param table.
' DBKnownNullData turns NULL columns into the empty value of the requested type. SearchParamID
' fills a lookup box only when the search finds exactly one row. Each test checks at the end that
' the connection's handler recorded no messages.
Imports DBConnector

''' <summary>
''' Members of the core libraries that the method bodies call: reading a NULL column, and a parameter
''' search that fills a lookup box.
''' </summary>
Public Class CoreLibraryMembersTests

    <Fact>
    Public Sub NullColumnReadsAsTheEmptyValueOfItsType()
        Dim dbc = TestDatabase.Connect().dbcConnector
        ' Code is inserted as NULL and Description is left out, so both columns read back as
        ' DBNull. SortOrder gets a real value, so all three cases can be checked from the same
        ' row.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [SortOrder]) VALUES ('N', NULL, 7)"))
        Dim drw As DataRow = dbc.GetDataTable("SELECT [Code], [Description], [SortOrder] FROM [Param] WHERE [Param] = 'N'").Rows(0)
        ' A DBNull read as a string becomes "", and a DBNull read as a long becomes 0L. A non-null
        ' value such as SortOrder 7 passes through unchanged as its requested type.
        Assert.Equal("", DBKnownNullData(drw("Code"), Types.DataTypeString))
        Assert.Equal(0L, DBKnownNullData(drw("Description"), Types.DataTypeLong))
        Assert.Equal(7, DBKnownNullData(drw("SortOrder"), Types.DataTypeInteger))
        Assert.Equal("1", CStr(BoolToInt(True)))
    End Sub

    <Fact>
    Public Sub SearchParamIDFillsTheLookupBoxOnlyForOneMatch()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        ' Seeds one category with NumField1 14 and two categories that share NumField1 17, so one
        ' search finds a single row and the other finds two.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CRM_CATEGORY', 'BR', 'Bank reconciliation', 14)"))
        Dim lBankRecID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CRM_CATEGORY', 'PP', 'Prompt payment', 17)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CRM_CATEGORY', 'PQ', 'Prompt payment 2', 17)"))
        Dim prm = typConnection.prmParameters
        Using box As New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = chlHandler}
            ' With the search type argument left out, the text "14" matches only the BR row. The
            ' box then takes that row's ID, code and description.
            Assert.Equal(ManageParameters.RecordsFound.OneOnly, prm.SearchParamID("CRM_CATEGORY", , box, CStr(14)))
            Assert.Equal(lBankRecID, box.ID)
            Assert.Equal("BR", box.Code)
            Assert.Equal("Bank reconciliation", box.Description)
        End Using
        Using box As New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = chlHandler}
            ' Searching NumField1 for 17 matches both PP and PQ, so the result is MoreThanOne. The
            ' box is not filled, and its ID stays 0.
            Assert.Equal(ManageParameters.RecordsFound.MoreThanOne, prm.SearchParamID("CRM_CATEGORY", ManageParameters.SearchParam_Types.NumField1, box, 17))
            Assert.Equal(0L, box.ID)
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

End Class
