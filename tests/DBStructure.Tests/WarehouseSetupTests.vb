''' <summary>Warehouse set-up and records on the stand-in database: default areas, locked products, the cycle count setup, document batches, receipt transactions, a stock order's e-mail and its PDF, service charges, principals' charging defaults, a warehouse's GUID.</summary>
Public Class WarehouseSetupTests

    <Fact>
    Public Sub AWarehousesDefaultAreaIsMadeFromItsCodeFoundAndEdited()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The warehouse is inserted directly, so its ID is known before the area is made.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'Main store')"))
        Dim lWarehouseID As Long = typConnection.dbcConnector.Identity

        ' Only the warehouse Code is passed, and the area is found afterwards under lWarehouseID.
        ' The second argument shows the handler's history if the save fails.
        Assert.True(clsWarehouseArea.SaveDefaultWHArea(New cls_WMS_Warehouse With {.Code = "WH1"}, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim lAreaID As Long = clsWarehouseArea.GetDefaultWHArea(lWarehouseID, typConnection)
        Dim typArea As cls_WMS_WHArea = clsWarehouseArea.GetWMS_WHArea(lAreaID, typConnection)
        ' The area gets the code DEFAULT and takes its description from the warehouse.
        Assert.Equal({"DEFAULT", "Main store"}, {typArea.AreaCode, typArea.Description})
        Assert.True(clsWarehouseArea.IsExist_WarehouseArea("DEFAULT", lWarehouseID, typConnection))
        typArea.Description = "Front of store"
        ' The edited description is saved, then read back by ID from a fresh query.
        Assert.True(clsWarehouseArea.UpdateWMS_WHArea(typArea, typConnection))

        Assert.Equal("Front of store", clsWarehouseArea.GetWMS_WHArea(lAreaID, typConnection).Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsLockedReceiversAreReplacedWholeOnEachSave()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Product 7 is never inserted, because the locked-receiver rows only carry its ID.
        Dim typProduct As New cls_Product With {.ID = 7}
        typProduct.LockedProducts.Add(New cls_LockedProducts With {.SenderReceiverID = 3})
        ' The first save stores receiver 3. The list is then cleared and given receiver 5 for the
        ' second save.
        Assert.True(clsLockedProducts.SaveLockedProducts(typProduct, typConnection))
        typProduct.LockedProducts.Clear()
        typProduct.LockedProducts.Add(New cls_LockedProducts With {.SenderReceiverID = 5})

        Assert.True(clsLockedProducts.SaveLockedProducts(typProduct, typConnection))

        ' Filter strings begin with a space and are appended to the class's own SELECT.
        Assert.Equal(5L, clsLockedProducts.GetLockedProducts(" WHERE ProductID = 7", typConnection).SenderReceiverID)
        ' Exactly one row is left in the whole table, so the second save replaced receiver 3
        ' instead of adding to it.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [LockedProducts]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheCycleCountSetupIsSavedWithItsCountingDays()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSetup As New cls_WMS_CycleCountSetup With {.CycleLength = 30, .NumMonthsAnalysis = 6, .DefaultCategoryID = 2}
        ' One counting-day row for warehouse 2, with only Monday set.
        typSetup.CycleCountDays.Add(New cls_WMS_CycleCountDays With {.WarehouseID = 2, .MondayFlag = DBConnector.YesNoType.Yes})

        Assert.True(clsCycleCountSetup.SaveCycleCountSetup(typSetup, typConnection))

        Dim typRead As cls_WMS_CycleCountSetup = clsCycleCountSetup.GetWMS_CycleCountSetup(typConnection)
        Assert.Equal({30, 6}, {typRead.CycleLength, typRead.NumMonthsAnalysis})
        ' The days are read through the class's own SQL and populate method. Single() fails if the
        ' save wrote no row or more than one.
        Dim dtvDays As New DataView(typConnection.dbcConnector.GetDataSet(clsCycleCountDays.GetSQL_WMS_CycleCountDays(typConnection)).Tables(0))
        Dim typDays As cls_WMS_CycleCountDays = clsCycleCountDays.Populate_WMS_CycleCountDays(dtvDays.Cast(Of DataRowView).Single(), typConnection)
        ' Tuesday was never set and reads back as No. All three values are converted to Long so
        ' the array elements share one type.
        Assert.Equal({2L, CLng(DBConnector.YesNoType.Yes), CLng(DBConnector.YesNoType.No)}, {typDays.WarehouseID, CLng(typDays.MondayFlag), CLng(typDays.TuesdayFlag)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADocumentsBatchesAreSavedAndFoundByProduct()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A single batch row for document 5 and product 7, with quantity 3.
        Dim lstBatches As New List(Of cls_WMS_ProductBatch) From {New cls_WMS_ProductBatch With {.DocumentType = 1, .DocumentID = 5, .ProductID = 7, .SerialBatch = "B1", .TransactionDate = Today, .Quantity = 3}}

        Assert.True(clsProductBatch.InsertProductBatches(lstBatches, typConnection, False))

        Dim typRead As cls_WMS_ProductBatch = clsProductBatch.GetWMS_ProductBatch(" WHERE [ProductID] = 7", typConnection)
        ' The values are compared as strings, so fields of different types can sit in one array.
        Assert.Equal({"B1", "5", "3"}, {typRead.SerialBatch, CStr(typRead.DocumentID), CStr(typRead.Quantity)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiptsTransactionIsSavedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typTransaction As New cls_WMS_ReceiptTransaction With {.ReceiptID = 4, .DocumentDate = Today, .TransactionDate = Today, .TransactionQty = 3, .TransactionType = StockTransType.STOCKRECEIPT}

        Assert.True(clsWMS_ReceiptTransaction.InsertWMS_ReceiptTransaction(typTransaction, typConnection))

        Dim typRead As cls_WMS_ReceiptTransaction = clsWMS_ReceiptTransaction.GetWMS_ReceiptTransaction(" WHERE [ReceiptID] = 4", typConnection)
        ' Both sides are converted to Decimal, so Assert.Equal compares values of the same type.
        Assert.Equal({3D, CDec(StockTransType.STOCKRECEIPT)}, {CDec(typRead.TransactionQty), CDec(typRead.TransactionType)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderIsQueuedForE_MailToItsCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        With typConnection.dbcConnector
            ' An address stored as the default for reference 9, typed as a debtor, is the one the
            ' order's customer should use.
            Assert.True(.ExecSQL("INSERT INTO [Email] ([EmailTypeID], [ReferenceID], [ReferenceType], [EmailAddress], [IsDefault]) VALUES (0, 9, @Type, 'stores@example.test', 1)", New Hashtable From {{"@Type", CInt(ReferenceType.DEBTOR)}}))
        End With
        Dim typOrder As New cls_StockOrder With {.ID = 3}
        ' Customer ID 9 matches the e-mail row's ReferenceID.
        typOrder.Customer.ID = 9

        Assert.True(clsStockOrderEmail.StockOrderEmail(typOrder, typConnection))

        ' Exactly one e-mail log line is queued, and its RefID is the order's ID, 3.
        Assert.Equal("3", typConnection.dbcConnector.GetDataSet("SELECT [RefID] FROM [EmailLogLines]").Tables(0).Rows.Cast(Of DataRow).Single()(0).ToString)
        ' The one message kept is the notice naming the address the order goes to.
        Assert.Equal("frmInvoiceListing_8: stores@example.test", Text.RegularExpressions.Regex.Replace(typConnection.chlHandler.GetMessageHistory(), "^\d{4}-\d\d-\d\d \S+ ", "", Text.RegularExpressions.RegexOptions.Multiline))
    End Sub

    <Fact>
    Public Sub AServiceChargeIsNumberedAndReadBackWithItsLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The charge type's ID goes on the line, and its code "HANDLING" is expected back on read.
        Dim lHandlingID As Long = TestDatabase.AddParam(typConnection, "CHARGE_TYPE", "HANDLING", 1)
        Dim typCharge As New cls_WMS_ServiceCharge With {.PrincipalID = 4, .WarehouseID = 2, .ChargeDate = New Date(2024, 3, 3), .SubTotal = 30, .ChargeTotal = 33, .Tax = 3,
            .ServiceChargeLines = {New cls_WMS_ServiceChargeLine With {.ChargeTypeID = lHandlingID, .ChargeQuantity = 3, .ChargeRate = 10, .LineTotal = 30, .Tax = 3, .Notes = "Pallets in"}}}

        ' The first charge inserted is numbered SC0001. The insert also sets typCharge.ID, which
        ' the read below uses.
        Assert.Equal("SC0001", clsServiceCharge.InsertWMS_ServiceCharge(typCharge, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        ' The lines are expected to come back with this read, so the checks below can use them.
        Dim typRead As cls_WMS_ServiceCharge = clsServiceCharge.GetWMS_ServiceCharge(typCharge.ID, typConnection, True)
        Assert.Equal({"SC0001", "33"}, {typRead.ServiceChargeNo, CStr(typRead.ChargeTotal)})
        Dim typLine As cls_WMS_ServiceChargeLine = typRead.ServiceChargeLines.Single()
        ' _ChargeTypeCode is filled on read from the charge type parameter.
        Assert.Equal({"HANDLING", "30", "Pallets in"}, {typLine._ChargeTypeCode, CStr(typLine.LineTotal), typLine.Notes})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrincipalsOwnChargingDefaultComesBeforeTheDefaultForAll()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPalletID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "PALLET", 1)
        Dim lCartonID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "CARTON", 2)
        ' This default is given no PrincipalID, so it is the one for all principals. Principal 12
        ' then gets its own.
        Assert.True(clsPrincipalDefault.InsertWMS_PrincipalDefault(New cls_PrincipalDefault With {.CustOrderChargingUOM = lCartonID}, typConnection))
        Assert.True(clsPrincipalDefault.InsertWMS_PrincipalDefault(New cls_PrincipalDefault With {.PrincipalID = 12, .CustOrderChargingUOM = lPalletID}, typConnection))

        ' Principal 12 has its own default and gets PALLET. Principal 7 has none and falls back to
        ' CARTON, the default for all.
        Assert.Equal("PALLET", clsPrincipalDefault.GetPrincipalDefault(12, 3, 5, typConnection)._CO_ChargingUOMCode)
        Assert.Equal("CARTON", clsPrincipalDefault.GetPrincipalDefault(7, 3, 5, typConnection)._CO_ChargingUOMCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderPrintsToPdf()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        ' The printing reads dates through the handler's multilingual processor, which the suite's programs set.
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        Dim typCompany As New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .ABN = "12 345 678 901"}
        typCompany.PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"}
        ' The company record is saved before printing, so the layout has company details to read.
        Assert.True(clsCompanyInfo.SaveCompanyInfo(typCompany, typConnection))
        ' An order with no lines is enough to print a page. Its insert returns SO0001 and sets
        ' typOrder.ID.
        Dim typOrder As New cls_StockOrder With {.WarehouseID = 2, .OrderDate = Today, .StockOrderLines = {}}
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        ' A new, unique temp folder keeps runs apart. The trailing separator is needed because the
        ' file name is appended to it by plain concatenation.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)

        ' On failure the message carries both the handler's history and any exception the print
        ' preview recorded.
        Assert.True(clsStockOrderPrint.PrintStockOrderToPDF(typConnection, typOrder.ID, sFolder, "SO0001.pdf"), typConnection.chlHandler.GetMessageHistory() & Print_Preview.PrintPreview.ErrorException?.ToString)

        ' Printing may report success and still leave an exception behind, so the exception is
        ' checked separately.
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The shipped layout puts the order number at the page's top right.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "SO0001.pdf").Single(), 150, 9, 50, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseSavedByItsOwnInsertGetsAGuidFromTheDatabaseAndIsFoundByIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Neither warehouse is given a GUID here, so any GUID found must come from the database.
        Assert.True(clsWarehouse.InsertWarehouse(New cls_WMS_Warehouse With {.Code = "NTH", .Description = "North"}, typConnection))
        Assert.True(clsWarehouse.InsertWarehouse(New cls_WMS_Warehouse With {.Code = "STH", .Description = "South"}, typConnection))

        Dim lstGUIDs As List(Of Guid) = clsWarehouse.GetWarehouseGUID(typConnection, " WHERE [Code] IN ('NTH', 'STH')")

        Assert.Equal(2, lstGUIDs.Count)
        ' Guid.Empty would mean a warehouse was saved without a value filled in.
        Assert.DoesNotContain(Guid.Empty, lstGUIDs)
        ' Each GUID is looked up back to its warehouse. The codes are sorted because the list's
        ' order is not fixed.
        Assert.Equal({"NTH", "STH"}, lstGUIDs.Select(Function(g) clsWarehouse.GetWarehouseForGUID(typConnection, g).Code).OrderBy(Function(s) s).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
