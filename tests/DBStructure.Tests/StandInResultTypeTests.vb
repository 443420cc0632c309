''' <summary>
''' The types of the columns that the stand-in gives back where SQL Server types an expression (a function's
''' RETURNS type, ISNULL's first argument's), the values of decimals (columns and CASTs), and one type for all rows of an expression's column, through the calls that read them.
''' </summary>
Public Class StandInResultTypeTests

    <Fact>
    Public Sub FatigueCheckCountsTheWorkOfTheDayBeforeFromItsDiary()
        ' The diary history is read through dbo.ConvertFromUTCDate (RETURNS DATETIME): date rows, merged with the new day's grid.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDriverID As Long
        Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
        Dim lStandardID As Long = clsParamVar.GetID(typConnection, "FATIGUE_SCHEME", eFatigueScheme.STD, ManageParameters.ReturnTypes.NumField1)
        Assert.True(clsFatigueRule.InsertTMS_FatigueRule(New cls_TMS_FatigueRule With {.FatigueSchemeID = lStandardID, .TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7}, typConnection))
        ' 1 March: work from 18:00 to midnight, saved as the driver's diary.
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = #2026-03-01#, .TimeZoneID = lTimeZoneID}
        Dim dtvDayBefore As DataView = clsWorkDiaryLine.GetWorkDiaryLines(0, typDiary.DiaryDate, typConnection)
        For iRow As Integer = 0 To dtvDayBefore.Count - 1
            dtvDayBefore(iRow)("WorkingFlag") = If(CDate(dtvDayBefore(iRow)("LineTime")).Hour >= 18, 1, 0)
            typDiary.DiaryLines.Add(clsWorkDiaryLine.Populate_TMS_WorkDiaryLine(dtvDayBefore, typConnection, iRow))
        Next
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))
        ' 2 March: work from midnight to 07:00, seven hours, twelve in 24 only with the evening before.
        Dim dtvLines As DataView = clsWorkDiaryLine.GetWorkDiaryLines(0, #2026-03-02#, typConnection)
        For Each drvLine As DataRowView In dtvLines
            drvLine("WorkingFlag") = If(CDate(drvLine("LineTime")).Hour < 7, 1, 0)
        Next

        Dim typResult As clsFatigueProcessor.ValidationResults = New clsFatigueProcessor().ValidateWorkDiaryLines(lDriverID, False, dtvLines, eFatigueScheme.STD, lTimeZoneID, #2026-03-02#, typConnection)

        Assert.False(typResult.ValidResult)
        Assert.Equal(eFatigueReason.OverMaxWorkHours, typResult.BreachReason)
        ' Six hours the evening before and six from midnight: the quarter hour from 06:00 is the first past twelve.
        Assert.Equal(#2026-03-02 06:00#, typResult.BreachTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ClientPreferenceFieldWithNoSavedValueIsShown()
        ' ISNULL(CP.LastUpdated, '19000101') takes LastUpdated's type: a date, 1 January 1900 where no value is saved.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "DELIVERY", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [Active], [LastUpdated]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'DEFAULT_STATE', 'Default state', @Group, 'STATE', 1, @Now)", New Hashtable From {{"@Group", lGroupID}, {"@Now", Now}}))

        Using frmPreferences As New frmClientPreferences(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.FormMode_EDIT, .GroupNameID = lGroupID, .GroupName = "Delivery"}
            frmPreferences.Show()
            Assert.Single(frmPreferences.Controls.Find("txtDefault_DEFAULT_STATE", True))
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReceiptListsTheSupplierWithItsMinimumInOrderUnitsRoundedUp()
        ' CEILING(WMS_ProdWH.MinOrderQty / ProdAltUOM.ConversionQty) over DECIMAL columns: 30 of stock in cartons of 12
        ' is 2.5 cartons, 3 rounded up (SQLite divided 30 by 12 as integers, 2).
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = PurchasingTests.NewOrder(typConnection, lProductID, lUOMID)
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWH] SET [MinOrderQty] = 30, [OrderMultiple] = 24 WHERE [ProductID] = @ProductID", New Hashtable From {{"@ProductID", lProductID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')"))
        Dim lBinID As Long = typConnection.dbcConnector.Identity
        typOrder._OrigStatusID = typOrder.StatusID
        typOrder.StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))
        typOrder._IsReceipt = True
        typOrder.ReceiptDate = Today
        With typOrder.PurchaseOrderLines(0)
            .QtyReceived = 3
            .BatchDetailLines.Add(New cls_PurchaseOrderBatchDetail With {.SerialBatch = "B1", .BinLocationID = lBinID, .QtyOrdered = 3, .QtyReceived = 3, .UnitCost = 2.5})
        End With

        Assert.True(clsPurchaseOrder.UpdatePurchaseOrder(typOrder, False, typConnection))

        Dim typSupplierProduct As cls_WMS_SupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(7, lProductID, lUOMID, typConnection)
        Assert.Equal(3D, CDec(typSupplierProduct.MinOrderQty))
        Assert.Equal(2D, CDec(typSupplierProduct.OrderMultiple))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardLineTargetIsReadInKilogramsToThreePlaces()
        ' CAST(CAST([TargetAmount] AS DECIMAL(10,3)) AS NVARCHAR(50)) + ' Kg': rounded to three places and written with all three.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typCard As New cls_FML_BatchCard With {.ID = 1}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = 5, .StdQuantity = 10, .TargetAmount = 2.5D, ._SOHConvQty = 1},
                              New cls_FML_BatchCardLine With {.ProductID = 6, .StdQuantity = 10, .TargetAmount = 1.23456D, ._SOHConvQty = 1}}
        Assert.True(clsBatchCardLine.SaveBatchCardLines(typCard, typConnection))

        Dim dtvLines As DataView = clsBatchCardLine.GetBatchCardLines(1, typConnection)

        dtvLines.Sort = "ProductID"
        Assert.Equal("2.500 Kg", dtvLines(0)("TargetAmount").ToString())
        Assert.Equal("1.235 Kg", dtvLines(1)("TargetAmount").ToString())
        Assert.Equal(1.235D, clsBatchCardLine.Populate_FML_BatchCardLine(dtvLines, typConnection, 1).TargetAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrderLinesShowTheStockOnHandOfEachInItsUnit()
        ' ISNULL((SELECT SUM(SOHQty) ...), 0) AS StockSOHQty: 0 on the first line (no stock) and 30 on the second; the
        ' column holds the second's 30 / 12 = 2.5 cartons (SQLite typed it by the first row's 0, a whole number: 2).
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        CustomerOrderTests.AddStockRow(typConnection)
        Dim lCartonID As Long = CustomerOrderTests.AddCartonUOM(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (3, 32, 4, 30)"))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) SELECT 32, [UOMID], 'Carton', 12 FROM [ProdAltUOM] WHERE [ID] = @ID", New Hashtable From {{"@ID", lCartonID}}))
        Dim lCarton32ID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code]) VALUES (4, 'A-01')"))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (3, 32, 4, @BinID, 30)", New Hashtable From {{"@BinID", typConnection.dbcConnector.Identity}}))
        Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), lCartonID)
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "2", .ProductID = 32, .QtyOrdered = 1, .ProductUOMID = lCarton32ID})
        Assert.NotEqual("", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        Dim dtLines As DataTable = clsCustomerOrderLine.GetCustomerLines(typOrder, typConnection).Tables(0)

        Assert.Equal({0D, 2.5D}, dtLines.Rows.Cast(Of DataRow).OrderBy(Function(r) CLng(r("ProductID"))).Select(Function(r) CDec(r("StockSOHQty"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AllocatedBatchShowsTheShareOfItsShelfLifeLeftAtDespatch()
        ' DATEDIFF(dd, despatch, UseByDate) / CAST(dbo.GetProductShelfLifeDays(...) AS DECIMAL(18,6)): 30 days left of a
        ' 120-day life is 25 percent (SQLite kept 120 a whole number and divided 30 by it as one: 0).
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDaysID As Long = clsParamVar.GetID(typConnection, "INTERVAL", 1, ManageParameters.ReturnTypes.NumField1)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [ShelfLifeInterval], [ShelfLifeIntervalID]) VALUES ('MILK', 120, @DaysID)", New Hashtable From {{"@DaysID", lDaysID}}))
        Dim lProductID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [UseByDate], [SOHQty]) VALUES (1, @ProductID, 1, 'B1', @UseBy, 10)", New Hashtable From {{"@ProductID", lProductID}, {"@UseBy", #2026-07-31#}}))
        Dim lBinID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [QtyOrdered]) VALUES (1, @ProductID, 2)", New Hashtable From {{"@ProductID", lProductID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [SalesOrderBatchDetail] ([SalesOrderID], [SalesOrderLineID], [ProductID], [ProdWHBatchBinID], [QtyOrdered]) VALUES (1, @LineID, @ProductID, @BinID, 2)", New Hashtable From {{"@LineID", typConnection.dbcConnector.Identity}, {"@ProductID", lProductID}, {"@BinID", lBinID}}))

        Dim dtDetails As DataTable = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(New cls_SalesOrder With {.ID = 1, .DespatchDate = #2026-07-01#}, typConnection, True).Tables(0)

        Assert.Equal(25, CInt(dtDetails.Rows(0)("ShelfLifeRemainingPerc")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
