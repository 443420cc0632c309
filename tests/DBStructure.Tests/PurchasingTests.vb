''' <summary>Purchasing on the stand-in database: saving a purchase order with its lines, receipting it into stock (whole or in part, with a back order), cancelling it, and putting received stock away.</summary>
Public Class PurchasingTests

    ''' <summary>A product with a unit of measure that holds ConversionQty of its stock unit; returns the unit's ID.</summary>
    Friend Shared Function SeedProductUOM(typConnection As clsConnectionVars, ByRef lProductID As Long, decConversionQty As Decimal) As Long
        ' The product is inserted without parameters, and its Identity is read straight after,
        ' before the next insert replaces it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('WIDGET', 'Widget')"))
        lProductID = typConnection.dbcConnector.Identity
        ' The UOM parameter's new ID is captured into the hashtable on the next line, before the
        ' ProdAltUOM insert changes Identity.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UOM', 'CTN', 'Carton')"))
        Dim colParameters As New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", typConnection.dbcConnector.Identity}, {"@Qty", decConversionQty}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, @Qty)", colParameters))
        ' Returns the ProdAltUOM row's ID, not the UOM parameter's. This is the value the tests
        ' pass as ProductUOMID.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A standard order type (PURCHASE_ORDER_TYPE with no special NumField1); returns its ID.</summary>
    Private Shared Function SeedStandardOrderType(typConnection As clsConnectionVars) As Long
        ' Each call adds another PURCHASE_ORDER_TYPE row, so every NewOrder call creates a fresh
        ' STD order type.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [Value], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', 'STD', 'Standard', '1', 0)"))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A new order from supplier 7 into warehouse 1, status Entered: one line of 3 cartons at 2.50.</summary>
    Friend Shared Function NewOrder(typConnection As clsConnectionVars, lProductID As Long, lUOMID As Long) As cls_PurchaseOrder
        ' The order's status is the Entered status ID, looked up from the enum. Its order type is
        ' newly seeded on each call.
        Dim typOrder As New cls_PurchaseOrder With {.SupplierID = 7, .SupplierName = "Acme Supplies", .WarehouseID = 1, .OrderDate = Today, .Reference = "Q-1", .OrderTypeID = SeedStandardOrderType(typConnection), .StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}
        ' 3 cartons at 2.50 make the line's 7.50, and both subtotals are set to match.
        typOrder.PurchaseOrderLines = {New cls_PurchaseOrderLine With {.ProductID = lProductID, .ProductUOMID = lUOMID, .QtyOrdered = 3, .UnitCost = 2.5, .LineExtendedCost = 7.5, .LocalExtendedCost = 7.5}}
        typOrder.SubTotal = 7.5
        typOrder.LocalSubTotal = 7.5
        Return typOrder
    End Function

    <Fact>
    Public Sub SavedPurchaseOrderIsNumberedWithItsLinesInStockUnits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)

        ' InsertPurchaseOrder returns the order number with its back order suffix. The first order
        ' is PO0001-00.
        Dim sOrderNo As String = clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection)

        Assert.Equal("PO0001-00", sOrderNo)
        Dim dsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ProductID], [QtyOrdered], [SOHQtyOrdered] FROM [PurchaseOrderLine] WHERE [PurchaseOrderID] = " & typOrder.ID)
        Assert.Equal(1, dsLines.Tables(0).Rows.Count)
        ' QtyOrdered is in cartons and SOHQtyOrdered in stock units: 3 × 12 = 36.
        Assert.Equal(36D, CDec(dsLines.Tables(0).Rows(0)("SOHQtyOrdered")))
        ' The ordered stock units are on order in the warehouse.
        Dim dsStock As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [OnOrderQty] FROM [WMS_ProdWH] WHERE [WarehouseID] = 1 AND [ProductID] = " & lProductID)
        ' No WMS_ProdWH row is inserted by the test, so saving the order creates the warehouse row
        ' that holds the 36 on order.
        Assert.Equal(36D, CDec(dsStock.Tables(0).Rows(0)("OnOrderQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReceiptedOrderPutsItsStockOnHandAndTakesItOffOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))

        ' The receipt: all 3 cartons arrive, in one batch, into bin A-01.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')"))
        Dim lBinID As Long = typConnection.dbcConnector.Identity
        ' Each receipt in these tests is set up with the same four settings: _OrigStatusID holding
        ' the status before the change, StatusID Receipted, _IsReceipt True and a ReceiptDate.
        typOrder._OrigStatusID = typOrder.StatusID
        typOrder.StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))
        typOrder._IsReceipt = True
        typOrder.ReceiptDate = Today
        With typOrder.PurchaseOrderLines(0)
            ' QtyReceived counts cartons. The batch records the same 3 cartons into the bin at the
            ' order's unit cost.
            .QtyReceived = 3
            .BatchDetailLines.Add(New cls_PurchaseOrderBatchDetail With {.SerialBatch = "B1", .BinLocationID = lBinID, .QtyOrdered = 3, .QtyReceived = 3, .UnitCost = 2.5})
        End With
        Dim bSaved As Boolean = clsPurchaseOrder.UpdatePurchaseOrder(typOrder, False, typConnection)

        Assert.True(bSaved)
        Dim dsStock As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [SOHQty], [OnOrderQty] FROM [WMS_ProdWH] WHERE [WarehouseID] = 1 AND [ProductID] = " & lProductID)
        ' 3 cartons of 12 become 36 on hand, and the whole 36 is taken off order.
        Assert.Equal(36D, CDec(dsStock.Tables(0).Rows(0)("SOHQty")))
        Assert.Equal(0D, CDec(dsStock.Tables(0).Rows(0)("OnOrderQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CancelledOrderIsNoLongerOnOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        ' The order is saved with a Priced financial status before it is cancelled.
        typOrder.FinancialStatusID = CLng(clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Priced, typConnection))
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))

        Assert.True(clsPurchaseOrder.CancelPurchaseOrder(typOrder.ID, typConnection))

        ' GetEnumValue maps the stored status ID back to the enum value.
        Assert.Equal(ePurchaseOrderStatus.Cancelled, clsPurchaseOrderStatusVar.GetEnumValue(clsPurchaseOrder.GetPurchaseOrder(typOrder.ID, typConnection, True).StatusID, typConnection))
        Dim dsStock As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [OnOrderQty] FROM [WMS_ProdWH] WHERE [WarehouseID] = 1 AND [ProductID] = " & lProductID)
        ' After the cancel, the 36 units that saving put on order are back at 0.
        Assert.Equal(0D, CDec(dsStock.Tables(0).Rows(0)("OnOrderQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EarlierQuantitiesReceivedComeFromTheReceiptedOrdersOfTheNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        ' Three orders under one number: a receipted one with 5 received, a cancelled one with 7, and the current one.
        Dim eStatuses() As ePurchaseOrderStatus = {ePurchaseOrderStatus.Receipted, ePurchaseOrderStatus.Cancelled, ePurchaseOrderStatus.Entered}
        Dim decReceived() As Decimal = {5D, 7D, 1D}
        Dim lOrderID As Long
        For i As Integer = 0 To eStatuses.Length - 1
            ' All three orders share OrderNo PO0001 with no BackOrderNo. Each order gets one line
            ' whose received quantity comes from decReceived.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [StatusID]) VALUES ('PO0001', @StatusID)", New Hashtable From {{"@StatusID", CLng(clsPurchaseOrderStatusVar.GetValue(eStatuses(i), typConnection))}}))
            ' After the loop lOrderID holds the last order's ID, which is the Entered one passed
            ' in as the current order.
            lOrderID = typConnection.dbcConnector.Identity
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [ProductUOMID], [QtyReceived], [UnitCost]) VALUES (@OrderID, @ProductID, @UOMID, @Qty, 2.5)",
                                                           New Hashtable From {{"@OrderID", lOrderID}, {"@ProductID", lProductID}, {"@UOMID", lUOMID}, {"@Qty", decReceived(i)}}))
        Next

        ' Only the receipted order's 5 comes back. The cancelled order's 7 and the current order's
        ' 1 are both left out.
        Dim dtvReceived As DataView = clsPurchaseOrder.GetOrigQtysReceived("PO0001", lOrderID, typConnection)

        Assert.Equal(1, dtvReceived.Count)
        Assert.Equal(5D, CDec(dtvReceived(0)("QtyReceived")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub IssuedPutawayMovesStockFromTheReceiptBinToItsBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Assert.True(db.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'RCV', 'Receiving')"))
        Dim lReceiptBinID As Long = db.Identity
        Assert.True(db.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')"))
        Dim lShelfBinID As Long = db.Identity
        ' 36 units of batch B1 wait in the receiving bin.
        Dim colStock As New Hashtable From {{"@ProductID", lProductID}, {"@BinID", lReceiptBinID}}
        ' The 36 units are inserted at three levels: the warehouse, the batch in the warehouse,
        ' and the batch in the receiving bin.
        Assert.True(db.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, 1, 36)", colStock))
        Assert.True(db.ExecSQL("INSERT INTO [WMS_ProdWHBatch] ([ProductID], [WarehouseID], [Serial_Batch], [SOHQty]) VALUES (@ProductID, 1, 'B1', 36)", colStock))
        Assert.True(db.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (@ProductID, 1, @BinID, 'B1', 36)", colStock))

        ' The put-away starts from the receiving bin and is saved directly with the Issued status.
        Dim typPutAway As New cls_WMS_PutAway With {.WarehouseID = 1, .BinLocationID = lReceiptBinID, .PutAwayDate = Today, .StatusID = clsPutAwayStatusVar.GetStatusID(ePutawayStatus.Issued, typConnection)}
        ' The batch line moves all 36 units of batch B1 to the shelf bin.
        typPutAway.BatchBins.Add(New cls_WMS_PutAwayBatchBin With {.ProductID = lProductID, .SerialBatch = "B1", .StockQty = 36, .PickedQty = 36, .BinLocationID = lShelfBinID, .UOMID = lUOMID})

        Dim bSaved As Boolean = clsPutAway.InsertWMS_PutAway(typPutAway, True, typConnection)

        Assert.True(bSaved)
        ' Saving numbers the first put-away PA0001 on the object passed in.
        Assert.Equal("PA0001", typPutAway.PutAwayNo)
        Dim dsBins As DataSet = db.GetDataSet("SELECT [BinLocationID], [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = " & lProductID & " ORDER BY [BinLocationID]")
        ' Rows come out ordered by BinLocationID, receiving bin first. Its row stays at 0 and is
        ' not removed, while the shelf bin now holds 36.
        Assert.Equal({lReceiptBinID & "=0", lShelfBinID & "=36"}, dsBins.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("BinLocationID")) & "=" & CDec(r("SOHQty")).ToString("0")).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PartReceiptLeavesTheRestOnABackOrderOfTheSameNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')"))
        Dim lBinID As Long = typConnection.dbcConnector.Identity

        ' 2 of the 3 cartons arrive; the third is back ordered.
        typOrder._OrigStatusID = typOrder.StatusID
        typOrder.StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))
        typOrder._IsReceipt = True
        ' The back order flag goes with QtyBackOrder 1 on the line, the one carton that did not
        ' arrive.
        typOrder._CreateBackOrder = True
        typOrder.ReceiptDate = Today
        With typOrder.PurchaseOrderLines(0)
            .QtyReceived = 2
            .QtyBackOrder = 1
            .BatchDetailLines.Add(New cls_PurchaseOrderBatchDetail With {.SerialBatch = "B1", .BinLocationID = lBinID, .QtyOrdered = 2, .QtyReceived = 2, .UnitCost = 2.5})
        End With
        Dim bSaved As Boolean = clsPurchaseOrder.UpdatePurchaseOrder(typOrder, False, typConnection)

        Assert.True(bSaved)
        Dim dsOrders As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ID], [OrderNo], [BackOrderNo] FROM [PurchaseOrder] ORDER BY [ID]")
        ' The original order keeps suffix 00 and the back order takes 01 under the same OrderNo.
        Assert.Equal({"PO0001-00", "PO0001-01"}, dsOrders.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("OrderNo").ToString & "-" & r("BackOrderNo").ToString).ToArray())
        Dim lBackOrderID As Long = CLng(dsOrders.Tables(0).Rows(1)("ID"))
        Dim dsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [QtyOrdered], [SOHQtyOrdered] FROM [PurchaseOrderLine] WHERE [PurchaseOrderID] = " & lBackOrderID)
        ' The back order's line is the 1 remaining carton, which is 12 stock units.
        Assert.Equal(12D, CDec(dsLines.Tables(0).Rows(0)("SOHQtyOrdered")))
        Dim dsStock As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [SOHQty], [OnOrderQty] FROM [WMS_ProdWH] WHERE [WarehouseID] = 1 AND [ProductID] = " & lProductID)
        ' 2 cartons × 12 = 24 are on hand. 36 − 24 = 12 stay on order, which is the back order's
        ' carton.
        Assert.Equal("24/12", CDec(dsStock.Tables(0).Rows(0)("SOHQty")).ToString("0") & "/" & CDec(dsStock.Tables(0).Rows(0)("OnOrderQty")).ToString("0"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrderReadBackInFullKeepsItsBatchesWhenSavedAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        ' The batch is given only a name and a quantity, with no bin or cost.
        typOrder.PurchaseOrderLines(0).BatchDetailLines.Add(New cls_PurchaseOrderBatchDetail With {.SerialBatch = "B7", .QtyOrdered = 3})
        Assert.Equal("PO0001-00", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))

        ' The True argument reads the order in full, and the line comes back with its product code
        ' and its batch.
        Dim typRead As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(typOrder.ID, typConnection, True)
        Assert.Equal(3D, typRead.PurchaseOrderLines.Single().QtyOrdered)
        Assert.Equal("WIDGET", typRead.PurchaseOrderLines(0)._ProductCode)
        Assert.Equal("B7", typRead.PurchaseOrderLines(0).BatchDetailLines.Single().SerialBatch)

        typRead.Reference = "Q-2"
        Assert.True(clsPurchaseOrder.UpdatePurchaseOrder(typRead, False, typConnection))
        Assert.Equal("Q-2", clsPurchaseOrder.GetPurchaseOrder(typOrder.ID, typConnection, True).Reference)
        Assert.Equal("B7", typConnection.dbcConnector.GetDataSet("SELECT [SerialBatch] FROM [PurchaseOrderBatchDetail] WHERE [PurchaseOrderID] = " & typOrder.ID).Tables(0).Rows.Cast(Of DataRow).Single()(0).ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchWithAFractionalCostIsSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        Dim typLine As cls_PurchaseOrderLine = typOrder.PurchaseOrderLines(0)
        ' The batch carries the saved order's and line's IDs, because SaveBatchDetails is called
        ' on its own, outside an order save.
        typLine.BatchDetailLines.Add(New cls_PurchaseOrderBatchDetail With {.PurchaseOrderID = typOrder.ID, .PurchaseOrderLineID = typLine.ID, .SerialBatch = "B1", .QtyOrdered = 3, .UnitCost = 2.5})

        ' The thread's culture is saved and then set to German, where 2.5 is written as 2,5. The
        ' Finally block puts the saved culture back even if the save throws.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsPurchaseOrderBatchDetail.SaveBatchDetails(typOrder, typLine, False, typConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' The UnitCost stored is 2.5 even though the save ran under the comma culture.
        Assert.Equal(2.5D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [UnitCost] FROM [PurchaseOrderBatchDetail] WHERE [SerialBatch] = 'B1'").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BestSupplierIsTheActiveOneRankedFirstAndANewFirstMovesTheOthersDown()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Supplier 7 is ranked 1 but inactive. Supplier 8 is ranked 2 and active.
        For Each typSupplierProduct In {New cls_WMS_SupplierProduct With {.ProductID = 31, .SupplierID = 7, .UOMID = 4, .Ranking = 1, .Active = DBConnector.YesNoType.No, .ProductCode = "AC-31", .CurrentPrice = 2.1D},
                                        New cls_WMS_SupplierProduct With {.ProductID = 31, .SupplierID = 8, .UOMID = 4, .Ranking = 2, .ProductCode = "BX-31", .ProductDescription = "Widget, boxed", .CurrentPrice = 2.3D, .LeadTime = 5}}
            Assert.True(clsSupplierProduct.InsertWMS_SupplierProduct(typSupplierProduct, typConnection))
        Next

        ' For product 31 in UOM 4, supplier 7 is passed over as inactive, so supplier 8 is
        ' returned with its code and lead time.
        Dim typBest As cls_WMS_SupplierProduct = clsSupplierProduct.GetBestSupplier(31, 4, typConnection)
        Assert.Equal(8L, typBest.SupplierID)
        Assert.Equal("BX-31", typBest.ProductCode)
        Assert.Equal(5D, typBest.LeadTime)

        ' A new supplier saved as first moves the others' rankings down.
        Assert.True(clsSupplierProduct.InsertWMS_SupplierProduct(New cls_WMS_SupplierProduct With {.ProductID = 31, .SupplierID = 9, .UOMID = 4, .Ranking = 1, .ProductCode = "CZ-31", ._UpdateOtherRankings = True}, typConnection))
        Assert.Equal(9L, clsSupplierProduct.GetBestSupplier(31, 4, typConnection).SupplierID)
        ' Supplier 8's ranking goes from 2 to 3 once supplier 9 is saved as first.
        Assert.Equal(3, clsSupplierProduct.GetWMS_SupplierProduct(8, 31, 4, typConnection).Ranking)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseCreditIsReadBackWithItsLinesChargesAndPackages()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('ACME', 'Acme Supplies')"))
        Dim lSupplierID As Long = typConnection.dbcConnector.Identity
        ' The same supplier ID fills both ChargedID and SupplierID, and Charged is 0.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [Charged], [ChargedID], [SupplierID], [WarehouseID], [Reference], [CreditDate]) VALUES ('PC0001', @Charged, @SupplierID, @SupplierID, 1, 'Damaged', @Date)",
                                                       New Hashtable From {{"@Charged", 0}, {"@SupplierID", lSupplierID}, {"@Date", New Date(2026, 9, 1)}}))
        Dim lCreditID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ExtraCharge] ([Code], [Description]) VALUES ('FRT', 'Freight')"))
        Dim lFreightID As Long = typConnection.dbcConnector.Identity
        ' 2 cartons of 12 are credited as 24 stock units, at 2.50 a carton for 5.00.
        Assert.True(clsPurchaseCreditLine.InsertPurchaseCreditLine(New cls_PurchaseCreditLine With {.LineNumber = "1", .PurchaseCreditID = lCreditID, .ProductID = lProductID, .ProductUOMID = lUOMID, .QtyCredited = 2, .SOHQtyCredited = 24, .UnitCost = 2.5, .LineExtendedCost = 5, .LineTotal = 5}, typConnection))
        Assert.True(clsPurchaseCreditExtraCharges.InsertPurchaseCreditExtraCharges(New cls_PurchaseCreditExtraCharges With {.PurchaseCreditID = lCreditID, .ChargeID = lFreightID, .ChargeQuantity = 1, .ChargeTotal = 8}, typConnection))
        Assert.True(clsPurchaseCreditPackage.InsertPurchaseCreditPackage(New cls_PurchaseCreditPackage With {.PurchaseCreditID = lCreditID, .PackageID = 55}, typConnection))

        ' The read brings back the credit with its supplier, its lines with product codes, its
        ' charges with charge codes, and its packages.
        Dim typCredit As cls_PurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lCreditID, typConnection)

        Assert.Equal("Damaged", typCredit.Reference)
        Assert.Equal("Acme Supplies", typCredit.Supplier.Name)
        Assert.Equal(24, typCredit.PurchaseCreditLines.Single().SOHQtyCredited, 2)
        Assert.Equal("WIDGET", typCredit.PurchaseCreditLines(0)._ProductCode)
        Assert.Equal("FRT", typCredit.PurchaseCreditExtraCharges.Single()._ChargeCode)
        Assert.Equal(55L, typCredit.PackageLines.Single().PackageID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BulkEditOfAnOrderNotLockedByTheUserIsRefused()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        Assert.Equal("PO0001-00", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        ' The order is read back but never locked, so the edit has no record lock behind it.
        Dim typEdit As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(typOrder.ID, typConnection)
        typEdit.PurchaseOrderLines(0).QtyOrdered = 5

        ' The second list holds the lines to delete, empty here. The save returns False.
        Assert.False(clsPurchaseOrderBulk.SaveBulkDetails(New List(Of cls_PurchaseOrder) From {typEdit}, New List(Of cls_PurchaseOrderLine), typConnection))

        ' The refusal logs the message keyed clsPurchaseOrderBulk_1, and the line keeps its 3
        ' cartons.
        Assert.Contains("clsPurchaseOrderBulk_1", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(3D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [QtyOrdered] FROM [PurchaseOrderLine]").Tables(0).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ReceiptScannedOnAHandheldIsAppliedByTheServerQueue()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        Assert.Equal("PO0001-00", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        ' Inserting the order set the line's ID, which ties the server bin line to it.
        Dim lLineID As Long = typOrder.PurchaseOrderLines(0).ID
        ' The handheld leaves the receipt of 2 cartons of batch B7 into bin 5.
        Dim hshReceipt As New Hashtable From {{"@OrderID", typOrder.ID}, {"@StatusID", typOrder.StatusID}, {"@When", New Date(2026, 6, 2)}, {"@LineID", lLineID}, {"@ProductID", lProductID}, {"@UOMID", lUOMID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ServerPurchaseOrder] ([PurchaseOrderID], [SupplierID], [WarehouseID], [Reference], [DeliveryDocketNo], [StatusID], [ReceiptDate], [UserID]) VALUES (@OrderID, 7, 1, 'Q-1', 'DD-5', @StatusID, @When, 1)", hshReceipt))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ServerPurchaseOrderBinLine] ([PurchaseOrderID], [PurchaseOrderLineID], [ProductID], [SerialBatch], [BinLocationID], [UOMID], [QtyReceived]) VALUES (@OrderID, @LineID, @ProductID, 'B7', 5, @UOMID, 2)", hshReceipt))
        ' The queue entry points to the order by its reference type and ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen]) VALUES (@Type, @OrderID, 1, GETDATE())",
                                                       New Hashtable From {{"@Type", CInt(eServerQueueReferenceType.PurchaseOrder)}, {"@OrderID", typOrder.ID}}))

        ' Processing the queue applies the receipt and empties both the queue and the server bin
        ' lines.
        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [ServerQueue]").Tables(0).Rows(0)(0)))
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [ServerPurchaseOrderBinLine]").Tables(0).Rows(0)(0)))
        Dim typRead As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(typOrder.ID, typConnection, True)
        Assert.Equal("DD-5", typRead.DeliveryDocketNo)
        ' 2 of the 3 cartons are received, in batch B7 into bin 5.
        Assert.Equal(2, typRead.PurchaseOrderLines.Single().QtyReceived, 2)
        Assert.Equal("B7", typRead.PurchaseOrderLines(0).BatchDetailLines.Single().SerialBatch)
        Assert.Equal(5L, typRead.PurchaseOrderLines(0).BatchDetailLines(0).BinLocationID)
        ' The carton still to come is on a back order.
        Assert.Equal(1D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [QtyOrdered] FROM [PurchaseOrderLine] WHERE [PurchaseOrderID] <> " & typOrder.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BulkEditOfALockedOrderChangesItsLinesAndWhatIsOnOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        Assert.Equal("PO0001-00", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        LockForBulkEdit(typConnection, typOrder.ID)
        Dim typEdit As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(typOrder.ID, typConnection)
        ' The line goes from 3 cartons to 5, and a new order of 1 carton is added.
        typEdit.PurchaseOrderLines(0).QtyOrdered = 5
        ' The test sets the stock quantity and costs to match 5 cartons: 60 = 5 × 12 and 12.5 = 5
        ' × 2.50.
        typEdit.PurchaseOrderLines(0).SOHQtyOrdered = 60
        typEdit.PurchaseOrderLines(0).LineExtendedCost = 12.5
        typEdit.PurchaseOrderLines(0).LocalExtendedCost = 12.5
        ' A second order from NewOrder has no ID yet, so the bulk save inserts it, changed here to
        ' 1 carton of 12 units.
        Dim typNew As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        typNew.PurchaseOrderLines(0).QtyOrdered = 1
        typNew.PurchaseOrderLines(0).SOHQtyOrdered = 12

        ' The empty second list means no lines are deleted.
        Assert.True(clsPurchaseOrderBulk.SaveBulkDetails(New List(Of cls_PurchaseOrder) From {typEdit, typNew}, New List(Of cls_PurchaseOrderLine), typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The new order is numbered PO0002 in its OrderNo.
        Assert.Equal("PO0002", clsPurchaseOrder.GetPurchaseOrder(typNew.ID, typConnection, True).OrderNo)
        ' The edited order's SubTotal follows its line's new 12.50.
        Assert.Equal(12.5D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SubTotal] FROM [PurchaseOrder] WHERE [ID] = " & typOrder.ID).Tables(0).Rows(0)(0)))
        ' 5 and 1 cartons of 12 are on order.
        Assert.Equal(72D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [OnOrderQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lProductID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LineDeletedFromABulkEditTakesOnlyItsOwnBatchesAndCommitment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        ' A second line of 2 cartons is added, so the order has two lines to choose from when one
        ' is deleted.
        typOrder.PurchaseOrderLines = {typOrder.PurchaseOrderLines(0), New cls_PurchaseOrderLine With {.ProductID = lProductID, .ProductUOMID = lUOMID, .QtyOrdered = 2, .UnitCost = 2.5, .LineExtendedCost = 5, .LocalExtendedCost = 5}}
        Assert.Equal("PO0001-00", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        ' Ordering by ID makes the first line the 3-carton one.
        Dim lstLines As List(Of Long) = typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [PurchaseOrderLine] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToList()
        For Each lLineID In lstLines
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrderBatchDetail] ([PurchaseOrderID], [PurchaseOrderLineID], [SerialBatch]) VALUES (@OrderID, @LineID, @Batch)",
                                                           New Hashtable From {{"@OrderID", typOrder.ID}, {"@LineID", lLineID}, {"@Batch", "B" & lLineID}}))
        Next
        LockForBulkEdit(typConnection, typOrder.ID)
        Dim typEdit As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(typOrder.ID, typConnection)
        ' The line to delete is taken out of the order's lines and passed in the deleted-lines
        ' list.
        Dim typLine As cls_PurchaseOrderLine = typEdit.PurchaseOrderLines.First(Function(l) l.ID = lstLines(0))
        typEdit.PurchaseOrderLines = typEdit.PurchaseOrderLines.Where(Function(l) l.ID <> lstLines(0)).ToArray()

        Assert.True(clsPurchaseOrderBulk.SaveBulkDetails(New List(Of cls_PurchaseOrder) From {typEdit}, New List(Of cls_PurchaseOrderLine) From {typLine}, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Only the remaining line's batch is left; the deleted line's batch is gone.
        Assert.Equal({"B" & lstLines(1)}, typConnection.dbcConnector.GetDataSet("SELECT [SerialBatch] FROM [PurchaseOrderBatchDetail]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
        ' The order's remaining line, 2 cartons of 12, stays on order.
        Assert.Equal(24D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [OnOrderQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lProductID).Tables(0).Rows(0)(0)))
        ' The SubTotal falls to the remaining line's 2 × 2.50 = 5.00.
        Assert.Equal(5D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SubTotal] FROM [PurchaseOrder] WHERE [ID] = " & typOrder.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrderIsSavedWithItsLabTestsAndTheAnswersOfItsBatches()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = SeedProductUOM(typConnection, lProductID, 12)
        Dim typOrder As cls_PurchaseOrder = NewOrder(typConnection, lProductID, lUOMID)
        typOrder.PurchaseOrderLines(0).PurchaseOrderLabTest.Add(New cls_PurchaseOrderLabTest With {.TestID = lProductID, .QtyOrdered = 1, .UnitCost = 40, .ExtCost = 40, .LineTotal = 40, .Notes = "Moisture"})
        Dim typBatch As New cls_PurchaseOrderBatchDetail With {.SerialBatch = "B7", .QtyOrdered = 3}
        ' The answer belongs to the batch, and saving the order ties it to both the order and that
        ' batch.
        typBatch.PurchaseOrderAnswers.Add(New cls_PurchaseOrderAnswer With {.QuestionID = 5, .NumericAnswer = 12.5, .TextAnswer = "Dry"})
        typOrder.PurchaseOrderLines(0).BatchDetailLines.Add(typBatch)

        Assert.Equal("PO0001-00", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))

        ' The lab test lines come back as rows that cast to DataRowView, and Single() proves there
        ' is exactly one.
        Dim rowTest As DataRowView = clsPurchaseOrderLabTest.GetPurchaseOrderLabTestLines(typOrder.ID, typConnection).Cast(Of DataRowView).Single()
        Assert.Equal("Moisture", rowTest("Notes").ToString())
        Assert.Equal("WIDGET", rowTest("TestCode").ToString())
        Dim rowAnswer As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [PurchaseOrderID], [PurchaseOrderBatchDetailID], [TextAnswer] FROM [PurchaseOrderAnswer]").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(typOrder.ID, CLng(rowAnswer("PurchaseOrderID")))
        ' The answer's batch ID must equal the ID of the only batch row.
        Assert.Equal(CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [PurchaseOrderBatchDetail]").Tables(0).Rows(0)(0)), CLng(rowAnswer("PurchaseOrderBatchDetailID")))
        Assert.Equal("Dry", rowAnswer("TextAnswer").ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The RECORD_LOCK_TYPE of purchase orders, and purchase order 1 locked by user 1 as a bulk edit holds it.</summary>
    Private Shared Sub LockForBulkEdit(typConnection As clsConnectionVars, lOrderID As Long)
        ' Makes a user and sets it as the handler's UserID, so the lock taken below is held by the
        ' current user.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('anna', 'Anna')"))
        typConnection.chlHandler.UserID = CInt(typConnection.dbcConnector.Identity)
        ' Locks the order as a purchase order record, with PO0001 as the lock's text.
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.PurchaseOrder, lOrderID, typConnection, "PO0001"))
    End Sub

End Class
