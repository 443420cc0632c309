' Checks that a stock order reference already held by an entered order is warned of, while one
' held by a cancelled order, or never used, is not. The test first turns the warning on through
' parameter rows and a ClientPreferences row. That row points the stock direct receipt group's
' UNIQUE_WARNING_STOCKORDER_REFERENCE field at the WARNING parameter. It then inserts one entered
' and one cancelled order and asks clsUniqueFieldWarnings.CheckUniqueField about each reference
' and about one never inserted.
Imports DBConnector

''' <summary>Warnings on a reference already used by another order (clsUniqueFieldWarnings), on the stand-in database.</summary>
Public Class UniqueFieldWarningTests

    <Fact>
    Public Sub StockOrderReferenceUsedByAnOrderNotCancelledIsWarnedOf()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Stock receipts warn of a reference used before.
        Dim lWarningID As Long = TestDatabase.AddParam(typConnection, "UNIQUE_FIELD_WARNINGS", "WARNING", 0)
        ' The field parameter is registered under this group's ID, and the preference row below
        ' names the same group, field and warning level, so the three parameters line up.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "STOCK_DIRECT_RECEIPT", 0)
        TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_FIELDS", "UNIQUE_WARNING_STOCKORDER_REFERENCE", lGroupID)
        Assert.True(dbc.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'UNIQUE_WARNING_STOCKORDER_REFERENCE', @WarningID)", New Hashtable From {{"@GroupID", lGroupID}, {"@WarningID", lWarningID}}))
        ' Each anonymous object pairs a reference with a status, and the status ID is looked up
        ' from the STOCK_ORDER_STATUS parameters rather than written as a number.
        For Each oOrder In {New With {.Reference = "R1", .Status = StockOrderStatus.Entered}, New With {.Reference = "R2", .Status = StockOrderStatus.Cancelled}}
            Assert.True(dbc.ExecSQL("INSERT INTO [StockOrder] ([Reference], [StatusID]) VALUES (@Reference, @StatusID)",
                                    New Hashtable From {{"@Reference", oOrder.Reference}, {"@StatusID", clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", oOrder.Status)}}))
        Next

        ' R1 belongs to the order left in Entered status, so the check returns Warning.
        Assert.Equal(eUniqueFieldWarningReturnType.Warning, clsUniqueFieldWarnings.CheckUniqueField(eUniqueFieldWarningFieldToCheck.StockOrder_Reference, "R1", 0, typConnection))
        ' A cancelled order's reference and one never used are free.
        Assert.Equal(eUniqueFieldWarningReturnType.NoWarning, clsUniqueFieldWarnings.CheckUniqueField(eUniqueFieldWarningFieldToCheck.StockOrder_Reference, "R2", 0, typConnection))
        Assert.Equal(eUniqueFieldWarningReturnType.NoWarning, clsUniqueFieldWarnings.CheckUniqueField(eUniqueFieldWarningFieldToCheck.StockOrder_Reference, "R3", 0, typConnection))
        ' An empty message history shows that no call reported an error through the handler; every
        ' test in these files ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
