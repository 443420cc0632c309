''' <summary>Orders jobs: a quote accepted into a sales order, customer and stock order totals, last-cost receipts, minimum sales orders, supplier rankings, non-inventory order types, purchase cost details, delivery areas, bulk slips, till settings and purchase request lookups, on the stand-in database.</summary>
Partial Public Class OrderJobsTests

    ''' <summary>
    ''' Accepting a quote creates a sales order and links the two records. The new order copies the
    ''' quote's OrderNo and uses the quote number as its Reference. It points back through QuoteID
    ''' and starts with the confirmed physical status. The quote is re-read to show it now has the
    ''' accepted financial status and a SalesOrderID for the new order. Status IDs are looked up
    ''' from this database's parameter rows, so the checks do not depend on fixed row IDs.
    ''' </summary>
    <Fact>
    Public Sub AcceptedQuoteBecomesAConfirmedSalesOrderAndTheQuoteRecordsIt()
        Dim lCartonID, lEnteredID As Long
        ' ConnectWithStock returns the connection and fills the carton UOM ID through its ByRef
        ' argument; the quote line is built on that carton UOM.
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        ' The confirmed status is found through its NumField1 value, the enum member, and the
        ' lookup returns that row's ID for comparison with OperationalStatusID.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
        Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)
        Dim lAcceptedID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", eSalesOrdFinancialStatus.Accepted, ManageParameters.ReturnTypes.NumField1)
        Dim typQuote As cls_SalesOrder = SalesQuoteTests.NewOrder(lCartonID)
        ' This is the first quote in the database, so it is numbered SQ0001; the order's Reference
        ' must later carry this number.
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))

        ' Acceptance is given the quote as read back, so it has the ID and number that the insert
        ' assigned.
        Dim typReadQuote As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrderDetail(typQuote.ID, typConnection)
        ' The result is checked first, because a failed acceptance would leave no SalesOrder row
        ' for the query below.
        Assert.True(clsSalesOrder.AcceptQuote(False, False, Nothing, typReadQuote, False, typConnection))

        ' The database held no sales orders before acceptance, so the only row in SalesOrder is
        ' the one AcceptQuote created; reading Rows(0) relies on that.
        Dim typOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [SalesOrder]").Tables(0).Rows(0)(0)), typConnection)
        Assert.Equal(typReadQuote.OrderNo, typOrder.OrderNo)
        Assert.Equal("SQ0001", typOrder.Reference)
        Assert.Equal(typQuote.ID, typOrder.QuoteID)
        Assert.Equal(lConfirmedID, typOrder.OperationalStatusID)
        ' Single fails if acceptance dropped or duplicated the quote's one line; the quantity of 5
        ' cartons is compared to two decimal places.
        Assert.Equal(5, typOrder.SalesOrderLines.Single().QtyOrdered, 2)
        ' The quote is loaded again so its financial status and SalesOrderID show what AcceptQuote
        ' saved, not the in-memory copy.
        Dim typAccepted As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrder(typQuote.ID, typConnection)
        Assert.Equal(lAcceptedID, typAccepted.FinancialStatusID)
        Assert.Equal(typOrder.ID, typAccepted.SalesOrderID)
        ' With despatch after accepting left off, the user is only told the new order's number.
        Assert.EndsWith(" frmSalesOrder_84: " & typOrder.OrderNo, typConnection.chlHandler.GetMessageHistory())
        ' Checking for vbCrLf keeps the message history to the single line that ends with the
        ' order-number message.
        Assert.DoesNotContain(vbCrLf, typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A customer order's weight, volume and item totals come from the carton UOM's figures
    ''' multiplied by each line's quantity. StatusQuantity names the line field that is counted.
    ''' Once the order is despatched it switches to QtyShipped.
    ''' </summary>
    <Fact>
    Public Sub CustomerOrderIsTotalledFromItsLinesCountingShippedItemsOncePicking()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        CustomerOrderTests.AddStockRow(typConnection)
        Dim lCartonID As Long = CustomerOrderTests.AddCartonUOM(typConnection)
        ' The carton UOM gets a weight of 2.5 and a volume of 0.02; the totals below are multiples
        ' of these values.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [ProdAltUOM] SET [Weight] = 2.5, [Volume] = 0.02 WHERE [ID] = @ID", New Hashtable From {{"@ID", lCartonID}}))
        Dim lEnteredID As Long = CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered)
        Dim lDespatchedID As Long = CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Despatched)
        Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(lEnteredID, lCartonID)
        ' ChargeQuantity 5 is the count used before despatch: 5 × 2.5 gives a weight of 12.5, and
        ' 5 × 0.02 gives a volume of 0.1.
        typOrder.CustomerOrderLines(0).ChargeQuantity = 5
        ' The first customer order is numbered CO000001, which uses six digits where the sales and
        ' stock orders use four.
        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        ' Totals are taken from the reloaded order, so the line's UOM and quantities are the saved
        ' ones.
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrderAllDetails(typOrder.ID, typConnection)
        Assert.Equal(12.5D, typRead.GetTotalWeight(typConnection))
        Assert.Equal(0.1D, typRead.GetTotalCubic(typConnection))
        Assert.Equal(5, typRead.GetTotalItems(typConnection))
        ' Once despatched, the order counts what was shipped.
        typRead.OperationalStatusID = lDespatchedID
        typRead.CustomerOrderLines(0).QtyShipped = 4
        Assert.Equal("QtyShipped", typRead.StatusQuantity(typConnection))
        ' With 4 shipped against 5 charged, the total is 4, which shows the count now follows
        ' QtyShipped.
        Assert.Equal(4, typRead.GetTotalItems(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A stock order is totalled the same way: its UOM's weight of 1.5 and volume of 0.5 times 6
    ''' ordered give 9 and 3. Once the order has the receipted status, the item total uses
    ''' QtyReceived instead.
    ''' </summary>
    <Fact>
    Public Sub StockOrderIsTotalledFromItsLinesCountingReceivedItemsOnceReceipted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SeedTenInBinA returns IDs by position: slot 0 is used as the warehouse, slot 3 as the
        ' product and slot 4 as that product's UOM, so the order must use those same slots.
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [ProdAltUOM] SET [Weight] = 1.5, [Volume] = 0.5 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(4)}}))
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today, .CustomerReference = "Inbound 8"}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6, .ServiceQuantity = 6}}
        ' The first stock order is numbered SO0001.
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(typOrder.ID, typConnection)
        Assert.Equal(9D, typRead.GetTotalWeight(typConnection))
        Assert.Equal(3D, typRead.GetTotalCubic(typConnection))
        Assert.Equal(6, typRead.GetTotalItems(typConnection))
        ' Once receipted, the order counts what was received.
        typRead.StatusID = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'STOCK_ORDER_STATUS' AND [Code] = 'REC'").Tables(0).Rows(0)(0))
        typRead.StockOrderLines(0).QtyReceived = 5
        Assert.Equal("QtyReceived", typRead.StatusQuantity(typConnection))
        ' With 5 received out of 6 ordered, the total is 5.
        Assert.Equal(5, typRead.GetTotalItems(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' When the buy-cost update method is last cost, receipting a purchase order adds a product
    ''' cost dated the receipt day. That cost is the unit price paid. Dates before the receipt still
    ''' return the older cost. The preference is set through the parameter row found for the
    ''' LastCost enum member.
    ''' </summary>
    <Fact>
    Public Sub ReceiptUnderLastCostGivesTheProductTheCostItWasReceivedAt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This is called here and again in Finally, so preferences from other test databases
        ' cannot affect this test and the preference added here does not reach later tests.
        PurchaseOrderDetailsTests.ForgetPreferencesOfEarlierDatabases()
        Try
            Dim lProductID As Long
            ' SeedProductUOM fills lProductID and returns a UOM of 12 units, so a carton cost
            ' divided by 12 gives the unit cost.
            Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
            Dim lLastCostID As Long = clsParamVar.GetID(typConnection, "COST_UPDATE_METHOD", eCostUpdateMethod.LastCost, ManageParameters.ReturnTypes.NumField1)
            ProductTests.AddPreference(typConnection, "INVENTORY_PRICING", "BUY_COST_UPDATE_METHOD", lLastCostID)
            ' An existing cost of 2, dated thirty days earlier, is the price in force before the
            ' receipt.
            Insert(typConnection, "INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @Date, 2)", New Hashtable From {{"@ProductID", lProductID}, {"@Date", Today.AddDays(-30)}})
            ' 24 units are already on hand in warehouse 1; the new cost of 2.50 shows that this
            ' stock's older cost does not enter into it.
            Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (0, @ProductID, 1, 24)", New Hashtable From {{"@ProductID", lProductID}})
            Dim typOrder As cls_PurchaseOrder = PurchasingTests.NewOrder(typConnection, lProductID, lUOMID)
            Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))

            ' 3 cartons of 12 arrive for 90.00: 2.50 a unit, whatever the stock already held cost.
            typOrder._OrigStatusID = typOrder.StatusID
            ' The original status is kept in _OrigStatusID, the new status is receipted and
            ' _IsReceipt is set; this is the save the cost change below is checked against.
            typOrder.StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))
            typOrder._IsReceipt = True
            typOrder.ReceiptDate = Today
            With typOrder.PurchaseOrderLines(0)
                ' Worked: 30 a carton × 3 received = 90, and 90 ÷ (3 × 12 units) = 2.50 a unit.
                .UnitCost = 30
                .LineExtendedCost = 90
                .LocalExtendedCost = 90
                .QtyReceived = 3
            End With
            typOrder.SubTotal = 90
            typOrder.LocalSubTotal = 90
            Assert.True(clsPurchaseOrder.UpdatePurchaseOrder(typOrder, False, typConnection))

            ' Today returns the new 2.50 while yesterday still returns 2, so the receipt added a
            ' dated cost row and left the earlier one in place.
            Assert.Equal(2.5D, Pricing.clsProductCost.GetProductCost(Today, lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
            Assert.Equal(2D, Pricing.clsProductCost.GetProductCost(Today.AddDays(-1), lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            PurchaseOrderDetailsTests.ForgetPreferencesOfEarlierDatabases()
        End Try
    End Sub

    ''' <summary>
    ''' Two minimum sales orders are saved for customer 12 with successive start dates. IsExists
    ''' matches on customer and start date but does not count a record as its own duplicate.
    ''' Deactivating the later minimum is saved, and the earlier one is then checked for its end
    ''' date.
    ''' </summary>
    <Fact>
    Public Sub DeactivatedMinimumOrderHandsItsRangeBackToTheOneBeforeAndASameKeyIsFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFirst As New cls_WMS_MinSalesOrder With {.CustomerID = 12, .Quantity = 10, .EffectiveFrom = New Date(2026, 1, 1)}
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(typFirst, typConnection))
        Dim typSecond As New cls_WMS_MinSalesOrder With {.CustomerID = 12, .Quantity = 20, .EffectiveFrom = New Date(2026, 6, 1)}
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(typSecond, typConnection))
        ' This overload takes a WHERE clause as text and appends it to the query; here it picks
        ' the row by its quantity.
        Dim typSecondRead As cls_WMS_MinSalesOrder = clsMinSalesOrder.GetWMS_MinSalesOrder(" WHERE [Quantity] = 20", typConnection)

        ' Another minimum with the same customer and start is a duplicate; the saved one itself is not.
        Assert.True(clsMinSalesOrder.IsExists(New cls_WMS_MinSalesOrder With {.CustomerID = 12, .EffectiveFrom = New Date(2026, 6, 1)}, typConnection))
        ' The record read back carries its own ID, so the saved row it would match is itself and
        ' no duplicate is found; the unsaved object above has no ID and matches.
        Assert.False(clsMinSalesOrder.IsExists(typSecondRead, typConnection))
        ' The same start date with customer 13 finds nothing, so the customer is part of the key.
        Assert.False(clsMinSalesOrder.IsExists(New cls_WMS_MinSalesOrder With {.CustomerID = 13, .EffectiveFrom = New Date(2026, 6, 1)}, typConnection))

        typSecondRead.Active = 0
        Assert.True(clsMinSalesOrder.UpdateWMS_MinSalesOrder(typSecondRead, typConnection))
        Assert.Equal(0, clsMinSalesOrder.GetWMS_MinSalesOrder(typSecondRead.ID, typConnection).Active)
        ' After the later minimum is deactivated, the earlier minimum's EffectiveTo year reads
        ' 9998.
        Assert.Equal(9998, clsMinSalesOrder.GetWMS_MinSalesOrder(" WHERE [Quantity] = 10", typConnection).EffectiveTo.Year)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A minimum with no customer applies to product 31 for every customer: at least 6 cartons, in
    ''' multiples of 4. Entered orders are only warned. Confirmed orders that break the rule return
    ''' False and log a message: key 3 when the order is below the minimum, key 4 when it is off the
    ''' multiple.
    ''' </summary>
    <Fact>
    Public Sub SalesOrderBelowItsMinimumOrOffItsMultipleIsWarnedOrRefusedByItsStatus()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
        ' Every customer orders product 31 by at least 6 cartons, in fours.
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(New cls_WMS_MinSalesOrder With {.ProductID = 31, .Quantity = 6, .Multiple = 4, .EffectiveFrom = New Date(2026, 1, 1)}, typConnection))

        ' An entered order is only warned: without a message it may be saved.
        Assert.True(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lEnteredID, lCartonID, 5), False, typConnection, False))
        ' 8 cartons reaches the minimum of 6 and divides by 4 with no remainder, so a confirmed
        ' order passes without a message.
        Assert.True(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lConfirmedID, lCartonID, 8), False, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A confirmed order below the minimum, or off the multiple, is refused with its message.
        Assert.False(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lConfirmedID, lCartonID, 3, 2), False, typConnection))
        ' The first argument of message 3 is the minimum, 6.
        Assert.EndsWith(" clsMinSalesOrder_3: 6, 0, 0, ", typConnection.chlHandler.GetMessageHistory())
        ' 6 cartons meets the minimum, but 6 ÷ 4 leaves 2, so the multiple rule refuses it and
        ' message 4 names the multiple of 4.
        Assert.False(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lConfirmedID, lCartonID, 6), False, typConnection))
        Assert.EndsWith(" clsMinSalesOrder_4: 4, ", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Suppliers 7, 8 and 9 are ranked for product 31 in UOM 4, with ranking = supplier ID − 6,
    ''' giving 1, 2 and 3. Supplier 9 is then moved to ranking 1 with _UpdateOtherRankings set.
    ''' Suppliers 7 and 8 move down to 2 and 3, and GetBestSupplier then returns supplier 9.
    ''' </summary>
    <Fact>
    Public Sub SupplierMovedToAnotherRankingPushesTheOthersDownAndRankingsInUseAreFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each lSupplierID As Long In {7, 8, 9}
            Assert.True(clsSupplierProduct.InsertWMS_SupplierProduct(New cls_WMS_SupplierProduct With {.ProductID = 31, .SupplierID = lSupplierID, .UOMID = 4, .Ranking = CInt(lSupplierID - 6), .ProductCode = "S" & lSupplierID}, typConnection))
        Next
        ' The lookup takes supplier, product and UOM in that order, as the Select below also does.
        Dim typThird As cls_WMS_SupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(9, 31, 4, typConnection)
        Assert.Equal(3, clsSupplierProduct.GetBiggestRanking(31, 4, typConnection))
        ' UOM 5 has no supplier rows, so the biggest ranking comes back as 0.
        Assert.Equal(0, clsSupplierProduct.GetBiggestRanking(31, 5, typConnection))
        ' Ranking 1 is held by another supplier; the third's own ranking is not a clash.
        Assert.True(clsSupplierProduct.IsExistRanking(31, 1, 4, typThird.ID, typConnection))
        Assert.False(clsSupplierProduct.IsExistRanking(31, 3, 4, typThird.ID, typConnection))

        typThird.Ranking = 1
        ' The flag asks the update to renumber the other suppliers; the checks below confirm the
        ' shifted rankings.
        typThird._UpdateOtherRankings = True
        Assert.True(clsSupplierProduct.UpdateWMS_SupplierProduct(typThird, typConnection))
        Assert.Equal(9L, clsSupplierProduct.GetBestSupplier(31, 4, typConnection).SupplierID)
        ' Supplier 7 goes from 1 to 2 and supplier 8 from 2 to 3, filling the 3 that supplier 9
        ' left.
        Assert.Equal({2, 3}, {7L, 8L}.Select(Function(l) clsSupplierProduct.GetWMS_SupplierProduct(l, 31, 4, typConnection).Ranking).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' An order type's NumField2 refers to a non-inventory kind. Saving an order of that type sets
    ''' NonInventory on its lines according to that kind. IsNonInventoryOrderType and
    ''' GetLargestLineNo are checked against the same saved order.
    ''' </summary>
    <Fact>
    Public Sub OrderOfATypeWithDefinedNonInventoryLinesSavesEveryLineAfterTheFirstAsNonInventory()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        ' The order type's NumField2 names its non-inventory kind: 3, defined lines (all but the first).
        Dim lDefinedLinesID As Long = TestDatabase.AddParam(typConnection, "SALES_ORDER_NON_INVENTORY", "DEF", 3)
        Dim lTypeID As Long = Insert(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField2]) VALUES ('SALES_ORDER_TYPE', 'IND', 'Indent', @KindID)", New Hashtable From {{"@KindID", lDefinedLinesID}})
        ' Three lines are built, with quantities of 5, 2 and 1 cartons.
        Dim typOrder As cls_SalesOrder = SalesOrderTests.NewSalesOrder(lEnteredID, lCartonID, 5, 2, 1)
        typOrder.OrderTypeID = lTypeID
        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))

        Dim typRead As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(typOrder.ID, typConnection)
        Assert.Equal({DBConnector.YesNoType.No, DBConnector.YesNoType.Yes, DBConnector.YesNoType.Yes}, typRead.SalesOrderLines.OrderBy(Function(l) l.LineNumber).Select(Function(l) l.NonInventory).ToArray())
        Assert.True(clsSalesOrderLine.IsNonInventoryOrderType(lTypeID, typConnection))
        ' Order type 0 matches no type row and is reported as not non-inventory.
        Assert.False(clsSalesOrderLine.IsNonInventoryOrderType(0, typConnection))
        ' Three lines were saved, so the largest line number is 3.
        Assert.Equal(3, clsSalesOrderLine.GetLargestLineNo(typOrder.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Cost details are saved against order ID 7 and then recalculated for a separately built order
    ''' with the same ID. Freight: 0.50 × 32 units = 16.0, where the units are 20 ordered on the
    ''' first line and 12 received on the second in place of its 15 ordered. Insurance: 4% of 100 +
    ''' 60 = 6.4.
    ''' </summary>
    <Fact>
    Public Sub SavedCostDetailsOfAnOrderAreCostedFromItsLinesAndTotalled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFreightID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST", "FRT", 0)
        Dim lInsuranceID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST", "INS", 0)
        ' The saved details are keyed by this order's ID; the order read back below has no details
        ' of its own and gets them through the same ID 7.
        Dim typOrder As New cls_PurchaseOrder With {.ID = 7, .SupplierID = 3}
        ' Freight at 0.50 a unit and insurance at 4% of the products.
        typOrder.PurchaseOrderCostDetails.Add(New cls_PurchaseOrderCostDetail With {.PurchaseCostID = lFreightID, .CostMethodENum = ePurchaseCostMethod.RatePerUnit, .Rate1 = 0.5})
        typOrder.PurchaseOrderCostDetails.Add(New cls_PurchaseOrderCostDetail With {.PurchaseCostID = lInsuranceID, .CostMethodENum = ePurchaseCostMethod.PercentOnProductCost, .Rate1 = 4, .Rate1IsPercent = DBConnector.YesNoType.Yes})
        Assert.True(clsPurchaseOrderCostDetail.InsertPurchaseOrderCostDetail_List(typOrder, typConnection))

        ' 20 ordered for 100.00 and 12 received of another 60.00.
        Dim typRead As New cls_PurchaseOrder With {.ID = 7, .SupplierID = 3,
            .PurchaseOrderLines = {New cls_PurchaseOrderLine With {.QtyOrdered = 20, .LocalExtendedCost = 100}, New cls_PurchaseOrderLine With {.QtyOrdered = 15, .QtyReceived = 12, .LocalExtendedCost = 60}}}
        ' dtvCosts goes in as Nothing and comes back from RecalcCosts as the view the grid shows.
        Dim dtvCosts As DataView = Nothing
        ' An empty string return means RecalcCosts reported no error text.
        Assert.Equal("", clsPurchaseOrderCostDetail.RecalcCosts(typRead, dtvCosts, -1, typConnection))

        Assert.Equal({16.0, 6.4}, typRead.PurchaseOrderCostDetails.OrderBy(Function(c) c.PurchaseCostID).Select(Function(c) c.CostResult).ToArray())
        ' The grid's view shows each cost per unit.
        Assert.Equal({0.5, 0.2}, dtvCosts.Table.Rows.Cast(Of DataRow).OrderBy(Function(r) CLng(r("PurchaseCostID"))).Select(Function(r) CDbl(r("_CostPerUnit"))).ToArray())
        ' "cost_details_total" sums the costs, 16 + 6.4 = 22.4, and "QTY" gives the 32 units they
        ' were spread over.
        Assert.Equal(22.4D, clsPurchaseOrderCostDetail.Get_PO_Total(typRead, "cost_details_total", typConnection))
        Assert.Equal(32D, clsPurchaseOrderCostDetail.Get_PO_Total(typRead, "QTY", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A suburb and postcode are mapped to pickup area 5 and then changed to 6. A lookup for
    ''' customer 12 returns 6 because no customer-specific mapping is saved. After Make_Inactive,
    ''' the row reads as inactive and the same lookup returns an area of 0 instead of failing.
    ''' </summary>
    <Fact>
    Public Sub DeliveryAreaOfASuburbIsChangedAndOnceRetiredNoLongerFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typArea As New cls_PostCodeToDeliveryArea With {.Suburb = "Harbour", .PostCode = "2000", .PickupDeliveryAreaID = 5}
        Assert.True(clsPostcodeToDeliveryArea.InsertPostCodeToDeliveryArea(typArea, typConnection))
        typArea.PickupDeliveryAreaID = 6
        Assert.True(clsPostcodeToDeliveryArea.UpdatePostCodeToDeliveryArea(typArea, typConnection))
        ' Customer 12 has no area of its own for this suburb here, so the suburb's area is
        ' returned.
        Assert.Equal(6L, clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer("Harbour", "2000", 12, typConnection).PickupDeliveryAreaID)

        Assert.True(clsPostcodeToDeliveryArea.Make_Inactive(typArea.ID, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea(" WHERE [ID] = " & typArea.ID, typConnection).Active)
        ' The lookup still returns an object, with PickupDeliveryAreaID set to 0, once the only
        ' mapping is inactive.
        Assert.Equal(0L, clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer("Harbour", "2000", 12, typConnection).PickupDeliveryAreaID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The area's customer list is saved as a whole. Rows still in the list are updated by ID, a
    ''' customer removed from the list loses its row, and new entries are inserted. The final rows
    ''' are 12 in area 7 and 14 in area 4.
    ''' </summary>
    <Fact>
    Public Sub CustomersOwnAreasOfASuburbAreReplacedByItsList()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typArea As New cls_PostCodeToDeliveryArea With {.Suburb = "Harbour", .PostCode = "2000", .PickupDeliveryAreaID = 5}
        Assert.True(clsPostcodeToDeliveryArea.InsertPostCodeToDeliveryArea(typArea, typConnection))
        typArea.lstPostCodeToDeliveryAreaCustomer.AddRange({New cls_PostCodeToDeliveryAreaCustomer With {.CustomerID = 12, .PickupDeliveryAreaID = 9}, New cls_PostCodeToDeliveryAreaCustomer With {.CustomerID = 13, .PickupDeliveryAreaID = 8}})
        ' The first save gives each list entry its ID, and the customer 12 ID read next depends on
        ' that.
        Assert.True(clsPostCodeToDeliveryAreaCustomer.UpdatePostCodeToDeliveryAreaCustomer_FromLst(typArea, typConnection, 0))

        ' Customer 12 moves to area 7, customer 13 is dropped and customer 14 added.
        Dim lCustomer12ID As Long = typArea.lstPostCodeToDeliveryAreaCustomer(0).ID
        typArea.lstPostCodeToDeliveryAreaCustomer(0).PickupDeliveryAreaID = 7
        ' Replacing the second entry takes customer 13 out of the list entirely.
        typArea.lstPostCodeToDeliveryAreaCustomer(1) = New cls_PostCodeToDeliveryAreaCustomer With {.CustomerID = 14, .PickupDeliveryAreaID = 4}
        Assert.True(clsPostCodeToDeliveryAreaCustomer.UpdatePostCodeToDeliveryAreaCustomer_FromLst(typArea, typConnection, 0))

        Dim dtvCustomers As DataView = clsPostCodeToDeliveryAreaCustomer.GetPostCodeToDeliveryAreaCustomer_Dataview(" WHERE [PostCodeToDeliveryAreaID] = " & typArea.ID, typConnection)
        ' Rows are turned into "customer:area" strings and sorted, so the check does not depend on
        ' row order.
        Assert.Equal({"12:7", "14:4"}, dtvCustomers.Cast(Of DataRowView).Select(Function(r) r("CustomerID").ToString() & ":" & r("PickupDeliveryAreaID").ToString()).OrderBy(Function(x) x).ToArray())
        ' The same ID now holds area 7, so the row was updated rather than deleted and
        ' re-inserted.
        Assert.Equal(7L, clsPostCodeToDeliveryAreaCustomer.GetPostCodeToDeliveryAreaCustomer(lCustomer12ID, typConnection).PickupDeliveryAreaID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Ben is the connection's security user when the bulk slip is saved, and the slip is then
    ''' assigned to Anna. Only the assigned picker can unassign it. Ben's attempt returns False,
    ''' logs message 3 and leaves the slip unchanged. Anna's attempt clears AssignedToID to 0.
    ''' </summary>
    <Fact>
    Public Sub CustomerOrderBulkSlipAssignedToAPickerIsUnassignedOnlyByThatPicker()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAnnaID As Long = Insert(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('anna', 'Anna')", Nothing)
        Dim lBenID As Long = Insert(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ben', 'Ben')", Nothing)
        ' The security object is built for Ben's user ID before the slip is saved.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, lBenID)
        Dim typSlip As New cls_CustomerOrderBulkSlip With {.OrderDate = New Date(2026, 8, 3), .WarehouseID = 4}
        Assert.True(clsCustomerOrderBulkSlip.InsertCustomerOrderBulkSlip(typSlip, typConnection))
        Dim typRead As cls_CustomerOrderBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typSlip.ID, typConnection)
        typRead.AssignedToID = lAnnaID
        Assert.True(clsCustomerOrderBulkSlip.UpdateCustomerOrderBulkSlip(typRead, typConnection))
        Assert.Equal(lAnnaID, clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typSlip.ID, typConnection).AssignedToID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Ben can't take Anna's slip off her; the message names her.
        Assert.False(clsCustomerOrderBulkSlip.UnAssignBulkPick(typSlip.ID, lBenID, typConnection))
        ' The message carries the slip number CB0001 and the assignee's username, anna, not her
        ' display name.
        Assert.EndsWith(" clsCustomerOrderBulkSlip_3: CB0001, anna", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(lAnnaID, clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typSlip.ID, typConnection).AssignedToID)
        Assert.True(clsCustomerOrderBulkSlip.UnAssignBulkPick(typSlip.ID, lAnnaID, typConnection))
        ' Once Anna unassigns the slip, AssignedToID reads 0.
        Assert.Equal(0L, clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typSlip.ID, typConnection).AssignedToID)
    End Sub

    ''' <summary>
    ''' Till settings are lines of the form "[Key]=value" giving a till ID and a machine name.
    ''' GetSettings returns the till ID and the active register's ID through ByRef arguments when
    ''' both match. After the register is closed, the till ID comes back 0 and message 4 is logged.
    ''' A different machine name logs message 3.
    ''' </summary>
    <Fact>
    Public Sub TillSettingsOfThisMachineFindItsTillAndOpenRegisterUntilTheRegisterIsClosed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTillID As Long = TillTests.AddTill(typConnection, "T3")
        ' The register is saved under this machine's name and as active, which is what lets the
        ' settings below find it.
        Dim typRegister As New cls_TillRegister With {.TillID = lTillID, .MachineName = Environment.MachineName, .RegisterDateTime = New Date(2026, 8, 3, 8, 0, 0), .UserID = 1, .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsTillRegister.InsertTillRegister(typRegister, typConnection))
        ' The settings use Environment.MachineName so they match the register saved above.
        Dim sSettings As String = "[TillID]=" & lTillID & vbCrLf & "[MachineName]=" & Environment.MachineName & vbCrLf
        Dim lFoundTillID, lRegisterID As Long

        clsTillRegister.GetSettings(sSettings, lFoundTillID, typConnection, lRegisterID)
        Assert.Equal(lTillID, lFoundTillID)
        Assert.Equal(typRegister.ID, lRegisterID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Once the register is closed the till has none open, and settings of another machine are refused.
        Dim typRead As cls_TillRegister = clsTillRegister.GetTillRegister(typRegister.ID, typConnection)
        ' Closing the register means setting Active to No and saving it.
        typRead.Active = DBConnector.YesNoType.No
        Assert.True(clsTillRegister.UpdateTillRegister(typRead, typConnection))
        lRegisterID = 0
        clsTillRegister.GetSettings(sSettings, lFoundTillID, typConnection, lRegisterID)
        ' With no active register, the till is not returned and lFoundTillID is 0.
        Assert.Equal(0L, lFoundTillID)
        Assert.EndsWith(" clsTillRegister_4", typConnection.chlHandler.GetMessageHistory())
        ' The machine name is swapped in the settings text only, and the optional register
        ' argument is left out.
        clsTillRegister.GetSettings(sSettings.Replace(Environment.MachineName, "OTHER-PC"), lFoundTillID, typConnection)
        Assert.EndsWith(" clsTillRegister_3", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Purchase request types and line statuses are parameter rows found by code. GetTypeValue
    ''' returns the ID as text when asked for ReturnTypes.ID, and the description otherwise. The
    ''' EnumValue lookups map a row ID back to its enum member.
    ''' </summary>
    <Fact>
    Public Sub PurchaseRequestTypesAndLineStatusesAreFoundByNumberOrID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Seeded reads a parameter row's ID by name and code using query parameters; Rows(0)
        ' throws if the seeded row is missing.
        Dim Seeded = Function(sParam As String, sCode As String) CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = @Param AND [Code] = @Code", New Hashtable From {{"@Param", sParam}, {"@Code", sCode}}).Tables(0).Rows(0)(0))
        Dim lSundryID As Long = Seeded("PURCHASE_REQUEST_TYPE", "SUN")

        Assert.Equal(CStr(lSundryID), clsPurchaseRequestVar.GetTypeValue(ePurchaseRequestType.SundryRequest, typConnection, ManageParameters.ReturnTypes.ID))
        ' With no return type given, GetTypeValue returns the description.
        Assert.Equal("Sundry request", clsPurchaseRequestVar.GetTypeValue(ePurchaseRequestType.SundryRequest, typConnection))
        Assert.Equal(ePurchaseRequestType.SundryRequest, clsPurchaseRequestVar.GetTypeEnumValue(lSundryID, typConnection))
        ' The cancelled line status row, code CAN, maps back to the Cancelled member.
        Assert.Equal(ePurchaseRequestLineStatus.Cancelled, clsPurchaseRequestVar.GetLineStatusEnumValue(Seeded("PURCHASE_REQUEST_LINE_STATUS", "CAN"), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A bulk pick slip is asked to cover one order that is still entered. PrintBulkPickSlip
    ''' returns False and empties the list of order IDs. The slip object has been given an ID, yet
    ''' no SalesOrderBulkSlip row remains, and no message is logged.
    ''' </summary>
    <Fact>
    Public Sub SalesBulkSlipWithNoOrderReadyToPickIsNotKept()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        ' Only confirmed or part-picked orders are picked for a slip; this one is still entered.
        Dim typOrder As cls_SalesOrder = SalesOrderTests.NewSalesOrder(lEnteredID, lCartonID, 5)
        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))
        ' The list is passed as a reference, so the method empties the caller's list when it drops
        ' the order.
        Dim lstOrders As New List(Of Long) From {typOrder.ID}
        Dim typSlip As New cls_SalesOrderBulkSlip With {.DateCreated = New Date(2026, 8, 3), .WarehouseID = 4, .DateWanted = New Date(2026, 8, 4)}

        Assert.False(New clsSalesOrderBulkSlip().PrintBulkPickSlip(lstOrders, False, typSlip, False, 0, typConnection))

        Assert.Empty(lstOrders)
        ' The slip object has a nonzero ID even though the table holds no slip row afterwards.
        Assert.NotEqual(0L, typSlip.ID)
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [SalesOrderBulkSlip]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A minimum whose start date is the same day as the order's date applies to that order, so the
    ''' start date is inclusive. 3 cartons against a minimum of 6 is refused for a confirmed order,
    ''' and message 3 is logged with the minimum.
    ''' </summary>
    <Fact>
    Public Sub MinimumStartingOnTheOrdersOwnDateAppliesToIt()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
        ' Product 31 is ordered by at least 6 cartons from 1 July 2026, the order's date.
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(New cls_WMS_MinSalesOrder With {.ProductID = 31, .Quantity = 6, .EffectiveFrom = New Date(2026, 7, 1)}, typConnection))

        ' The order is confirmed, so the shortfall is refused rather than only warned.
        Assert.False(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lConfirmedID, lCartonID, 3), False, typConnection))
        Assert.EndsWith(" clsMinSalesOrder_3: 6, 0, 0, ", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
