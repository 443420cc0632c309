''' <summary>Orders: a quote line looked up by its description, on the stand-in database.</summary>
Public Class OrderQuoteLineLookupTests

    <Fact>
    Public Sub QuoteLineLookupByDescriptionFindsNoLineAsTheOrderAndTemplateLookupsDo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrder_Quote] ([OrderNo], [CustomerID]) VALUES ('SQ0001', 0)"))
        ' dbc.Identity is read while the hashtable is built, before this insert runs, so @QuoteID
        ' is the header's ID and the line belongs to quote SQ0001.
        Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrderLine_Quote] ([SalesOrderID], [ProductID]) VALUES (@QuoteID, 31)", New Hashtable From {{"@QuoteID", dbc.Identity}}))
        Dim lID As Long = 0
        Dim sCode As String = "", sDescription As String = ""

        ' With an ID of 0 and an empty code, a search by description returns False, leaves sCode
        ' empty and logs no message.
        Assert.False(New clsSalesOrderLine_Quote().GetDetails(lID, sCode, sDescription, "", "", AdvancedTextBox.eSearchField.Description, typConnection.chlHandler))
        Assert.Equal("", sCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
