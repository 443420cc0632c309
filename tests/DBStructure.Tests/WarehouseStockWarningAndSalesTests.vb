''' <summary>Warehouse jobs on the stand-in database: the stock warning cache over the forecast,
''' a records transfer to another warehouse, the stocktake count sheet and a product's sales to date.</summary>
Public Class WarehouseStockWarningAndSalesTests

    ''' <summary>
    ''' Seeds one warehouse with 10 of a product on hand and one sales order line for 12, delivered
    ''' three days ahead. The test then runs the forecast over the next ten days and merges it into
    ''' the warning cache. It expects exactly one warning, on the delivery day, at 10 - 12 = -2, and
    ''' no warning when the search stops at today.
    ''' </summary>
    <Fact>
    Public Sub TheStockWarningCacheFindsTheDayASalesOrderTakesTheForecastStockBelowZero()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dteDelivery As Date = Today.AddDays(3)
        ' The Hashtable starts with the delivery date and then collects each new identity. Later
        ' inserts can then refer to the rows made before them through @WarehouseID, @ProductID and
        ' @OrderID.
        Dim colOrder As New Hashtable From {{"@Delivery", dteDelivery}}
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH7', 'Forecast warehouse')"))
            ' Identity is read straight after each insert, so the value stored belongs to the row
            ' just written and not to a later one.
            colOrder("@WarehouseID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PEAR', 'Pear')"))
            colOrder("@ProductID") = .Identity
            ' 10 on hand for this product in this warehouse, two fewer than the sales order line
            ' below orders.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, @WarehouseID, 10)", colOrder))
            Assert.True(.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [WarehouseID], [DeliveryDate]) VALUES ('S1', @WarehouseID, @Delivery)", colOrder))
            colOrder("@OrderID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [SOHQtyOrdered]) VALUES (@OrderID, @ProductID, @WarehouseID, 12)", colOrder))
        End With
        Dim lProductID As Long = CLng(colOrder("@ProductID"))
        ' Forecast for the new product and warehouse, with dates running from today to ten days
        ' ahead. The other arguments are zeros, False, Nothing or an empty string, and nothing
        ' here depends on them.
        Dim dtvForecast As DataView = New clsStockForecast().GetForecastData(lProductID, 0, 0, CLng(colOrder("@WarehouseID")), 0, Today.AddDays(10), Today, Today.AddDays(10), False, False, False, False,
                                                                              False, False, False, False, True, 0, 0, False, False, Nothing, False, False, "", typConnection)
        Dim typCache As New clsStockWarningCache

        ' The forecast is merged under the product and today's date. The indexer read below with
        ' that same product and day is expected to return True afterwards.
        typCache.MergeDataViewIntoCache(lProductID, Today, dtvForecast, typConnection)

        Assert.True(typCache(lProductID, Today, typConnection))
        ' The opening 10 less the 12 sold: the stock is short on the delivery day.
        Dim typWarning As cls_StockForecastWarningCacheLine = typCache.CollectStockForecastResults(lProductID, Today.AddDays(10), typConnection).Single()
        ' EndOfDay of the one warning is the order's delivery date, three days from today.
        Assert.Equal(dteDelivery, typWarning.EndOfDay)
        Assert.Equal(-2D, typWarning.SOHQty)
        ' Collecting only up to today finds nothing, because the stock is still the full 10 until
        ' the delivery day.
        Assert.Empty(typCache.CollectStockForecastResults(lProductID, Today, typConnection))
        ' Every test ends with this check: an empty message history means no step passed an error
        ' to the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Same seed as the test above, but with a minimum stock level of 5 and only 8 ordered. Stock
    ''' is 10 before the delivery day and 10 - 8 = 2 after it, which is below 5. The test expects
    ''' the delivery day as the low-stock date and a stored estimate of 2. Counting the opening
    ''' stock twice would give 10 + 10 - 8 = 12 instead.
    ''' </summary>
    <Fact>
    Public Sub TheLowStockDateWithAveragesStartsFromTheStockOnHandOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dteDelivery As Date = Today.AddDays(3)
        Dim colOrder As New Hashtable From {{"@Delivery", dteDelivery}}
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH9', 'Forecast warehouse')"))
            colOrder("@WarehouseID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('QUINCE', 'Quince')"))
            colOrder("@ProductID") = .Identity
            ' MinStockLevel 5 is the threshold the averaged stock of 2 drops below on the delivery
            ' day.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty], [MinStockLevel]) VALUES (@ProductID, @WarehouseID, 10, 5)", colOrder))
            Assert.True(.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [WarehouseID], [DeliveryDate]) VALUES ('S1', @WarehouseID, @Delivery)", colOrder))
            colOrder("@OrderID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [SOHQtyOrdered]) VALUES (@OrderID, @ProductID, @WarehouseID, 8)", colOrder))
        End With

        ' With no daily averages set, the averaged stock is the stock on hand, 10, less the 8 sold.
        Dim dteLow As Date = New clsStockForecast().GetProductForecastLowStockDate(typConnection, CLng(colOrder("@ProductID")), CLng(colOrder("@WarehouseID")), Today.AddDays(10), True, True)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(dteDelivery, dteLow)
        ' The low-stock call also writes EstimatedLowStockQty into WMS_ProdWH. The query has no
        ' filter and relies on the seeded row being the first one returned.
        Assert.Equal(2D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [EstimatedLowStockQty] FROM [WMS_ProdWH]").Tables(0).Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' A box holds one file through ParentID, and both are in storage at warehouse 2, location 5.
    ''' The test inserts a completed transfer of the box to warehouse 3, location 9, with
    ''' Descendants = 1. It expects both records to move and the file to get a transfer row of its
    ''' own.
    ''' </summary>
    <Fact>
    Public Sub ACompletedTransferOfABoxToAnotherWarehouseTakesTheFilesStoredWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The in-storage status ID is looked up from the database, then given to the box, the file
        ' and the transfer alike.
        Dim lInStorageID As Long = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection)
        Dim typBox As New cls_RMS_Records With {.Title = "Box 1", .WarehouseID = 2, .LocationID = 5, .CurStatusID = lInStorageID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typBox, typConnection))
        ' ParentID uses the ID that InsertRMS_Records set on the box, so the box must be inserted
        ' before the file.
        Dim typFile As New cls_RMS_Records With {.Title = "File A", .ParentID = typBox.ID, .WarehouseID = 2, .LocationID = 5, .CurStatusID = lInStorageID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typFile, typConnection))
        Dim typTransfer As New cls_RMS_Transfers With {.RecordID = typBox.ID, .OldWarehouseID = 2, .NewWarehouseID = 3, .OldLocationID = 5, .NewLocationID = 9,
            .TransferDate = Today, .CompletionDate = Today, .Status = eRMS_TransferStatus.Completed, .CurStatusID = lInStorageID, .Descendants = 1}

        Assert.True(clsRMS_Transfers.InsertRMS_Transfers(typTransfer, typConnection))

        ' The box and the file are each read back and must both show warehouse 3 and location 9.
        For Each lRecordID As Long In {typBox.ID, typFile.ID}
            Dim typRecord As cls_RMS_Records = clsRMS_Records.GetRMS_Records(lRecordID, typConnection)
            Assert.Equal(3L, typRecord.WarehouseID)
            Assert.Equal(9L, typRecord.LocationID)
        Next
        ' The file has a transfer of its own, to the box's new warehouse.
        Assert.Equal(3L, clsRMS_Transfers.GetRMS_Transfers(" WHERE [RecordID] = " & typFile.ID, typConnection).NewWarehouseID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A product in the HARDWARE group has 10 in bin A-01 of an active area and no stock unit set.
    ''' The count sheet of a full-warehouse stocktake must still list it, as exactly one line with
    ''' 10 on hand.
    ''' </summary>
    <Fact>
    Public Sub TheCountSheetListsAProductWithoutAStockUnit()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam creates the product group parameter, and its returned ID is used as @GroupID
        ' for the product insert.
        Dim colStock As New Hashtable From {{"@GroupID", TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "HARDWARE", 0)}}
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH8', 'Counted warehouse')"))
            colStock("@WarehouseID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_WHArea] ([WarehouseID], [AreaCode], [Description], [Active]) VALUES (@WarehouseID, 'MAIN', 'Main area', 1)", colStock))
            colStock("@AreaID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [WHAreaID], [Code], [Description]) VALUES (@WarehouseID, @AreaID, 'A-01', 'Aisle A')", colStock))
            colStock("@BinID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [ProductGroupID]) VALUES ('HINGE', 'Hinge', @GroupID)", colStock))
            colStock("@ProductID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, 10)", colStock))
        End With
        ' The stocktake exists only in memory. It is passed to GetStocktakeLines without being
        ' saved.
        Dim typStocktake As New cls_Stocktake With {.Description = "Full count", .WarehouseID = CLng(colStock("@WarehouseID")), .IsFullWarehouseStocktake = DBConnector.YesNoType.Yes, .DateCreated = Now}

        Dim dtsSheet As DataSet = clsStocktake.GetStocktakeLines(typStocktake, False, False, typConnection)

        ' Single fails the test if the product is missing from the sheet or listed more than once.
        Dim rowLine As DataRow = dtsSheet.Tables(0).Rows.Cast(Of DataRow)().Single()
        Assert.Equal("HINGE", rowLine("ProdCode").ToString())
        Assert.Equal(10D, CDec(rowLine("SOHQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two periods of year 2 each hold an invoiced order of the product, of 4 and of 3 units, at
    ''' 2.5 each. Month to date for the first period expects only its own 4 units worth 10. Year to
    ''' date expects 4 + 3 = 7 units worth 10 + 7.5 = 17.5.
    ''' </summary>
    <Fact>
    Public Sub AProductsSalesToDateTotalItsInvoicedOrdersInThePeriodOrInTheYear()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The invoiced status ID is found by its enum value through the NumField1 column of
        ' SALES_ORDER_FINANCIAL_STATUS. Orders carry it so they count as invoiced.
        Dim colSale As New Hashtable From {{"@InvoicedID", clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", eSalesOrdFinancialStatus.Invoiced, ManageParameters.ReturnTypes.NumField1)}}
        ' The financial statuses are kept for the process; a new instance loads them again from this database.
        Dim typFinancialStatuses As New clsSalesOrderFinancialStatusVariables(typConnection)
        ' Holds the periods in the order they were made; the first one is passed to both sales
        ' calls.
        Dim lstPeriods As New List(Of cls_FMS_GL_Calendar)
        With typConnection.dbcConnector
            ' The ID of INVOICE_RUN_TYPE code SO goes into each invoice header's NumField10.
            colSale("@RunTypeID") = CLng(.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'INVOICE_RUN_TYPE' AND [Code] = 'SO'").Tables(0).Rows(0)(0))
            ' PrincipalID 6 matches the 6 passed to GetProductSalesToDate below.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID]) VALUES ('PLUM', 'Plum', 6)"))
            colSale("@ProductID") = .Identity
            ' Two periods of one year, each with an invoiced order of the product.
            For Each decQty As Decimal In {4D, 3D}
                Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Calendar] ([YearID]) VALUES (2)"))
                ' The period object copies the new row's ID and year. The next line reads Identity
                ' again, and no insert has run in between.
                lstPeriods.Add(New cls_FMS_GL_Calendar With {.ID = typConnection.dbcConnector.Identity, .YearID = 2})
                colSale("@PeriodID") = .Identity
                colSale("@Qty") = decQty
                Assert.True(.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [WarehouseID], [FinancialStatusID]) VALUES ('S1', 1, @InvoicedID)", colSale))
                colSale("@OrderID") = .Identity
                ' LineExtension is the quantity times 2.5: 4 gives 10 and 3 gives 7.5.
                Assert.True(.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [SOHQtyShipped], [LineExtension]) VALUES (@OrderID, @ProductID, 1, @Qty, @Qty * 2.5)", colSale))
                ' The invoice header ties the order, through NumField1, to the period just made.
                Assert.True(.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([NumField1], [NumField10], [GLPeriodID]) VALUES (@OrderID, @RunTypeID, @PeriodID)", colSale))
            Next
        End With

        ' Only the first period is passed. Month to date keeps to its single order, while year to
        ' date reaches the second period through the shared year.
        Dim typMonth As cls_ProductSales = clsProductSales.GetProductSalesToDate(CLng(colSale("@ProductID")), 6, 1, lstPeriods(0), EnumProductSalesToDateType.MonthToDate, typConnection)
        Dim typYear As cls_ProductSales = clsProductSales.GetProductSalesToDate(CLng(colSale("@ProductID")), 6, 0, lstPeriods(0), EnumProductSalesToDateType.YearToDate, typConnection)

        Assert.Equal(4D, CDec(typMonth.TotalSalesQty))
        Assert.Equal(10D, CDec(typMonth.TotalSalesPrice))
        Assert.Equal(7D, CDec(typYear.TotalSalesQty))
        Assert.Equal(17.5D, CDec(typYear.TotalSalesPrice))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
