''' <summary>Bulk pick slips of sales and customer orders, the orders short of stock for one, and the orders another user holds (named, and left out when the user agrees), on the stand-in database.</summary>
Public Class BulkSlipTests

    ''' <summary>Runs SQL with parameters and returns the new row's ID.</summary>
    Private Shared Function Insert(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal hshParameters As Hashtable) As Long
        ' The connector's error message becomes the failure text; the ?. operator gives Nothing
        ' when no exception is stored.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        ' Identity is the key of the row just inserted, so no other SQL may run between the insert
        ' and this read.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A product with decFree stock units free to pick (SOH less reserved) in warehouse 4 for principal 0; returns its ID.</summary>
    Private Shared Function AddStockedProduct(ByVal typConnection As clsConnectionVars, ByVal sCode As String, ByVal decSOH As Decimal, ByVal decReserved As Decimal) As Long
        ' The code is also used as the long description.
        Dim lProductID As Long = Insert(typConnection, "INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}})
        ' One stock row in warehouse 4 for principal 0, so BOLT below, with 15 on hand and 3
        ' reserved, has 12 free.
        Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty], [ReservedQty]) VALUES (0, @ProductID, 4, @SOH, @Reserved)",
               New Hashtable From {{"@ProductID", lProductID}, {"@SOH", decSOH}, {"@Reserved", decReserved}})
        Return lProductID
    End Function

    <Fact>
    Public Sub SalesOrderBulkSlipIsNumberedWithItsDeliveryRunsAndItsOrdersShortOfStockAreFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The slip is for warehouse 4, where the stock rows are made, which is what the orders
        ' below use.
        Dim typSlip As New cls_SalesOrderBulkSlip With {.DateCreated = New Date(2026, 8, 3), .WarehouseID = 4, .DateWanted = New Date(2026, 8, 4)}
        For Each sRun As String In {"NORTH", "EAST"}
            Dim lRunID As Long = Insert(typConnection, "INSERT INTO [DeliveryRun] ([Code], [Description], [Active]) VALUES (@Code, @Code, 1)", New Hashtable From {{"@Code", sRun}})
            ' Each run is attached by ID only; its code is read back later through the slip.
            typSlip.DeliveryRuns.Add(New cls_SalesOrderBulkSlipDelivRun With {.DeliveryRunID = lRunID})
        Next

        Assert.True(clsSalesOrderBulkSlip.InsertSalesOrderBulkSlip(typSlip, typConnection))

        Dim typRead As cls_SalesOrderBulkSlip = clsSalesOrderBulkSlip.GetSalesOrderBulkSlip(typSlip.ID, typConnection)
        ' The first slip gets the number BS0001.
        Assert.Equal("BS0001", typRead.SlipNumber)
        ' The run codes are joined with a comma and a space, in the order the runs were added. The
        ' slip list carries the same text.
        Assert.Equal("NORTH, EAST", typRead._DeliveryRunCodes)
        Assert.Equal("NORTH, EAST", clsSalesOrderBulkSlip.GetBulkSlipList("", False, typConnection).Single()._DeliveryRunCodes)

        ' Two orders want 8 and 5 of BOLT, of which 12 are free; 5 of NUT are wanted and 5 are free.
        Dim lBolt As Long = AddStockedProduct(typConnection, "BOLT", 15, 3)
        Dim lNut As Long = AddStockedProduct(typConnection, "NUT", 5, 0)
        Dim lstOrders As New List(Of Long)
        For Each decBolts As Decimal In {8D, 5D}
            ' Order numbers come from the bolt quantity, so the orders are SO8 and SO5.
            Dim lOrderID As Long = Insert(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo], [WarehouseID]) VALUES (@OrderNo, '00', 4)", New Hashtable From {{"@OrderNo", "SO" & decBolts}})
            ' Each order wants decBolts of BOLT and four fewer of NUT: SO8 wants 8 and 4, SO5
            ' wants 5 and 1. The totals are 13 BOLT against 12 free, and 5 NUT against 5 free.
            For Each kvpLine In {New KeyValuePair(Of Long, Decimal)(lBolt, decBolts), New KeyValuePair(Of Long, Decimal)(lNut, decBolts - 4)}
                Insert(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [SOHQtyOrdered]) VALUES (@OrderID, @ProductID, 4, @Qty)",
                       New Hashtable From {{"@OrderID", lOrderID}, {"@ProductID", kvpLine.Key}, {"@Qty", kvpLine.Value}})
            Next
            lstOrders.Add(lOrderID)
        Next

        ' Stock is judged across the listed orders together: neither order alone wants more than
        ' 12 BOLT, yet both are returned.
        Dim dvwShort As DataView = clsSalesOrderBulkSlip.FindInsufficientStock(lstOrders, typConnection)

        ' Both orders come back, SO5 ahead of SO8 and not in insert order. Only BOLT is short;
        ' NUT, wanted exactly as far as it is free, is not.
        Assert.Equal({"SO5", "SO8"}, dvwShort.Cast(Of DataRowView).Select(Function(r) r("OrderNo").ToString()).ToArray())
        Assert.All(dvwShort.Cast(Of DataRowView), Sub(r) Assert.Equal("BOLT", r("ProductCode").ToString()))
        ' The free quantity reported is the 12 left once the 3 reserved are taken off the 15.
        Assert.Equal(12D, CDec(dvwShort(0)("SOHQtyAvailable")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomerOrderBulkSlipIsCancelledFreeingItsOrdersAndItsOrdersShortOfStockAreFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The slip's statuses are looked up by their Value.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Entered)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled)
        Dim typSlip As New cls_CustomerOrderBulkSlip With {.OrderDate = New Date(2026, 8, 3), .StatusID = lEnteredID, .WarehouseID = 4}
        ' If the insert fails, the handler's history becomes the assert message.
        Assert.True(clsCustomerOrderBulkSlip.InsertCustomerOrderBulkSlip(typSlip, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim lBolt As Long = AddStockedProduct(typConnection, "BOLT", 6, 0)
        ' BulkPickSlipID ties the order to the new slip; the cancel below must undo this.
        Dim lOrderID As Long = Insert(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo], [WarehouseID], [PrincipalID], [BulkPickSlipID]) VALUES ('CO1', '00', 4, 0, @SlipID)",
                                      New Hashtable From {{"@SlipID", typSlip.ID}})
        Insert(typConnection, "INSERT INTO [CustomerOrderLine] ([CustomerOrderID], [ProductID], [SOHQuantity]) VALUES (@OrderID, @ProductID, 7)", New Hashtable From {{"@OrderID", lOrderID}, {"@ProductID", lBolt}})

        ' 7 of BOLT are wanted and 6 are free.
        Dim dvwShort As DataView = clsCustomerOrderBulkSlip.FindInsufficientStock(New List(Of Long) From {lOrderID}, typConnection)
        Assert.Equal("CO1", dvwShort.Cast(Of DataRowView).Single()("OrderNo").ToString())
        ' BOLT is one short: 7 wanted against 6 free, and the 6 is what is reported.
        Assert.Equal(6D, CDec(dvwShort(0)("SOHQtyAvailable")))

        Assert.True(clsCustomerOrderBulkSlip.CancelCustomerOrderBulkPickSlip(typSlip.ID, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_CustomerOrderBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typSlip.ID, typConnection)
        Assert.Equal("CB0001", typRead.SlipNumber)
        ' Cancelling moves the slip to the Cancelled status. The first customer order slip is
        ' numbered CB0001.
        Assert.Equal(lCancelledID, typRead.StatusID)
        ' The order is freed: its BulkPickSlipID is set back to 0.
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT [BulkPickSlipID] FROM [CustomerOrder] WHERE [ID] = " & lOrderID).Tables(0).Rows(0)(0)))
        ' A cancelled slip is not cancelled again.
        Assert.False(clsCustomerOrderBulkSlip.CancelCustomerOrderBulkPickSlip(typSlip.ID, typConnection))
        ' The refusal is logged under the message key clsCustomerOrderBulkSlip_2.
        Assert.Contains("clsCustomerOrderBulkSlip_2", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrdersLockedForABulkSlipByAnotherUserAreNamedAndHoldTheSlipBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAnnaID As Long = Insert(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('anna', 'Anna')", New Hashtable)
        Dim lBenID As Long = Insert(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ben', 'Ben')", New Hashtable)
        Dim lstOrderIDs As New List(Of Long)
        For Each sOrderNo In {"CO000001", "CO000002"}
            lstOrderIDs.Add(Insert(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo]) VALUES (@OrderNo, '00')", New Hashtable From {{"@OrderNo", sOrderNo}}))
        Next
        ' Anna is putting the second order on a slip.
        typConnection.chlHandler.UserID = CInt(lAnnaID)
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.Bulk_Pick_Slip_Creation, lstOrderIDs(1), typConnection))
        ' The checks below run as the second user, for whom the first user's lock counts.
        typConnection.chlHandler.UserID = CInt(lBenID)
        Dim sLockedOrders As String = ""

        ' The first order alone carries no lock, so the check passes. The same sLockedOrders
        ' variable is then used again.
        Assert.True(clsCustomerOrderBulkSlip.CheckBulkSlipOrders(New List(Of Long) From {lstOrderIDs(0)}, typConnection, True, sLockedOrders))
        ' Adding the locked order makes the check fail and fills sLockedOrders with that order's
        ' number and its holder's name.
        Assert.False(clsCustomerOrderBulkSlip.CheckBulkSlipOrders(lstOrderIDs, typConnection, True, sLockedOrders))

        Assert.Contains("CO000002", sLockedOrders)
        Assert.Contains("Anna", sLockedOrders)
        ' The unlocked order is not named.
        Assert.DoesNotContain("CO000001", sLockedOrders)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesOrdersLockedByAnotherUserAreTakenOffTheSlipWhenTheUserAgrees()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAnnaID As Long = Insert(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('anna', 'Anna')", New Hashtable)
        Dim lstOrderIDs As New List(Of Long)
        For Each sOrderNo In {"SO0001", "SO0002"}
            lstOrderIDs.Add(Insert(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo]) VALUES (@OrderNo, '00')", New Hashtable From {{"@OrderNo", sOrderNo}}))
        Next
        ' Anna has the second order open.
        typConnection.chlHandler.UserID = CInt(lAnnaID)
        ' This lock is of the SalesOrder type, not the slip creation type used in the test above.
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.SalesOrder, lstOrderIDs(1), typConnection))
        ' The check runs as a second user added here.
        typConnection.chlHandler.UserID = CInt(Insert(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ben', 'Ben')", New Hashtable))
        ' A copy of the list is passed in, because the check removes the locked orders from the
        ' list it is given.
        Dim lstSlipOrders As New List(Of Long)(lstOrderIDs)

        ' Asked whether to leave the locked orders out, the user answers Yes (the question's default).
        Assert.True(clsSalesOrderBulkSlip.CheckBulkSlipOrders(lstSlipOrders, typConnection))

        Assert.Equal({lstOrderIDs(0)}, lstSlipOrders.ToArray())
        ' The question, naming the order and its holder, is all the handler kept.
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory().Trim()
        ' Split on line feeds, the history holds exactly one message.
        Assert.Single(sHistory.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' The message gives the order as number, dash, back order number, then the holder's name,
        ' under the key clsSalesOrderBulkSlip_1.
        Assert.EndsWith("clsSalesOrderBulkSlip_1: stdLockedBy: SO0002-00, Anna", sHistory)
    End Sub

End Class
