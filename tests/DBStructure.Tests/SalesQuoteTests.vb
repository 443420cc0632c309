''' <summary>Sales quotes and sales order templates: saved with their lines and charges, numbered, and read back, on the stand-in database.</summary>
Public Class SalesQuoteTests

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so saving an address calls no geocoder.</summary>
    Friend Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        ' Each test opens its own connection from TestDatabase.Connect. The preference row goes
        ' under the group whose Code is ADDRESS, which is looked up by code rather than by a fixed
        ' ID. Its DefaultID is whatever ID clsYesNoVar.Yes returns.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
                                                       New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}))
        Return typConnection
    End Function

    ''' <summary>Product 31 in stock in warehouse 4 (principal -1) and its carton of 12; returns the carton's ProdAltUOM ID.</summary>
    Friend Shared Function AddStockedProduct(ByVal typConnection As clsConnectionVars) As Long
        ' Only a warehouse-level stock row is made here, with 500 on hand; these tests create no
        ' batch or bin rows.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, 31, 4, 500)"))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [Description], [ConversionQty]) VALUES (31, 'Carton', 12)"))
        ' Identity is read immediately after the ProdAltUOM insert, so the ID returned is the
        ' carton's and becomes the line's ProductUOMID.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A quote or template of customer 12 from warehouse 4: one line of 5 cartons of product 31 at 2.50 and a freight charge of 9.</summary>
    Friend Shared Function NewOrder(ByVal lCartonID As Long) As cls_SalesOrder
        Dim typOrder As New cls_SalesOrder With {.OrderDate = New Date(2026, 7, 1), .CustomerID = 12, .CustomerReference = "RFQ-12", .WarehouseID = 4,
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        ' LineExtension is set by hand to 5 × 2.50 = 12.50; nothing here computes it from quantity
        ' and price.
        typOrder.SalesOrderLines = {New cls_SalesOrderLine With {.LineNumber = "1", .ProductID = 31, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 5, .ProductUOMID = lCartonID, .UnitPrice = 2.5, .LineExtension = 12.5}}
        typOrder.SalesOrderExtraCharges = {New cls_SalesOrderExtraCharge With {.ChargeID = 3, .ChargeTotal = 9}}
        Return typOrder
    End Function

    <Fact>
    Public Sub QuoteIsNumberedAndReadBackWithItsLinesAndCharges()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typQuote As cls_SalesOrder = NewOrder(AddStockedProduct(typConnection))

        ' On an empty database the first quote number is SQ0001. The read below uses typQuote.ID,
        ' so it relies on InsertSalesOrder filling that ID in.
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))
        Dim typRead As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrderDetail(typQuote.ID, typConnection)

        Assert.Equal("RFQ-12", typRead.CustomerReference)
        Assert.Equal("Harbour", typRead.DestinationAddress.Suburb)
        ' The three-argument Assert.Equal compares doubles rounded to 2 decimal places, so a
        ' stored 5.00 matches 5.
        Assert.Equal(5, typRead.SalesOrderLines.Single().QtyOrdered, 2)
        Assert.Equal(9, typRead.SalesOrderExtraCharges.Single().ChargeTotal, 2)

        ' The edit is made on the read-back object rather than on typQuote, so the update works
        ' from what GetSalesOrderDetail loaded, line included.
        typRead.CustomerReference = "RFQ-12B"
        typRead.ProspectID = 7
        typRead.SalesOrderLines(0).QtyOrdered = 6
        Assert.True(clsSalesOrder_Quote.UpdateSalesOrder(typRead, False, typConnection))
        Dim typUpdated As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrderDetail(typQuote.ID, typConnection)
        Assert.Equal("RFQ-12B", typUpdated.CustomerReference)
        Assert.Equal(7L, typUpdated.ProspectID)
        Assert.Equal(6, typUpdated.SalesOrderLines.Single().QtyOrdered, 2)
        ' An empty message history shows that no message went through the handler during the
        ' insert, the reads or the update.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TemplateIsNumberedAndReadBackWithItsLinesAndCharges()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typTemplate As cls_SalesOrder = NewOrder(AddStockedProduct(typConnection))

        ' Templates are numbered with an ST prefix, and the first one on an empty database is
        ' ST0001.
        Assert.Equal("ST0001", clsSalesOrder_Template.InsertSalesOrder(typTemplate, typConnection))
        Dim typRead As cls_SalesOrder = clsSalesOrder_Template.GetSalesOrderDetail(typTemplate.ID, typConnection)

        Assert.Equal("RFQ-12", typRead.CustomerReference)
        Assert.Equal(5, typRead.SalesOrderLines.Single().QtyOrdered, 2)
        Assert.Equal(9, typRead.SalesOrderExtraCharges.Single().ChargeTotal, 2)

        ' Only the unit price changes; LineExtension stays at 12.50, and only the price is checked
        ' after the update.
        typRead.SalesOrderLines(0).UnitPrice = 2.4
        Assert.True(clsSalesOrder_Template.UpdateSalesOrder(typRead, False, typConnection))
        Assert.Equal(2.4, clsSalesOrder_Template.GetSalesOrderDetail(typTemplate.ID, typConnection).SalesOrderLines.Single().UnitPrice, 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
