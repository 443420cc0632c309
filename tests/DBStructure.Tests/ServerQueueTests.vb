''' <summary>
''' The server queue (clsServerQueue.ProcessQueue) applying what handhelds leave in its work tables: a customer order's pick (full,
''' in part, taken again, despatched), a bulk pick slip's pick with its cross-dock freight, and a stock order's receipt, on the
''' stand-in database.
''' </summary>
Public Class ServerQueueTests

    ''' <summary>Runs an INSERT with parameters and returns the new row's ID.</summary>
    Friend Shared Function Insert(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal hshParameters As Hashtable) As Long
        ' Asserting on ExecSQL makes a failed insert fail the test at once. Identity is read right
        ' after it, so the value is the ID of the row just written.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>One value read back with parameters.</summary>
    Friend Shared Function Value(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As Object
        ' Returns column 0 of row 0 of the first table. A query with no rows throws on Rows(0)
        ' rather than returning Nothing, and a NULL comes back as DBNull, which the LastScanDate
        ' check relies on.
        Return typConnection.dbcConnector.GetDataSet(sSQL, hshParameters).Tables(0).Rows(0)(0)
    End Function

    ''' <summary>Stock on hand and reserved of product 31's batch L1 in a bin.</summary>
    Private Shared Function BinStock(ByVal typConnection As clsConnectionVars, ByVal lBinID As Long) As Decimal()
        ' There is no principal or warehouse filter, so the query assumes one batch L1 row per
        ' bin. Rows(0) throws if the bin has none, so bin 90 can only be read after stock has
        ' reached it.
        Dim rowBin As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [SOHQty], [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = 31 AND [Serial_Batch] = 'L1' AND [BinLocationID] = @BinID",
                                                                       New Hashtable From {{"@BinID", lBinID}}).Tables(0).Rows(0)
        ' The pair is {on hand, reserved} and is compared as a whole array by the tests, e.g.
        ' {24D, 24D}.
        Return {CDec(rowBin("SOHQty")), CDec(rowBin("ReservedQty"))}
    End Function

    ''' <summary>
    ''' A connection with automatic geocoding off and the customer order statuses; product 31 of principal 3 in warehouse 4 with 500 on
    ''' hand, 100 of batch L1 in bin 10 and 30 in bin 11, and its carton of 12 (returns the carton's ProdAltUOM ID).
    ''' </summary>
    Friend Shared Function ConnectWithStock(ByRef lCartonID As Long) As clsConnectionVars
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This is the same geocoding switch as in SalesQuoteTests.ConnectWithoutGeocoding, written
        ' through Insert, so the returned row ID is simply ignored.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Insert(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
               New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}})

        ' The totals line up: 500 on hand in the warehouse, of which batch L1 holds 130, split as
        ' 100 in bin 10 and 30 in bin 11. Bin 90 has no row yet.
        Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (3, 31, 4, 500)", Nothing)
        Insert(typConnection, "INSERT INTO [WMS_ProdWHBatch] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [SOHQty]) VALUES (3, 31, 4, 'L1', 130)", Nothing)
        Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (3, 31, 4, 'L1', 10, 100)", Nothing)
        Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (3, 31, 4, 'L1', 11, 30)", Nothing)
        ' A UOM parameter row is made first so that the carton's ProdAltUOM row can point at it by
        ' UOMID. One carton converts to 12 units, so every carton count below appears ×12 in the
        ' stock figures.
        Dim lUOMID As Long = Insert(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UOM', 'CTN', 'Carton')", Nothing)
        ' ByRef hands the carton ID back to the caller alongside the returned connection.
        lCartonID = Insert(typConnection, "INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) VALUES (31, @UOMID, 'Carton', 12)", New Hashtable From {{"@UOMID", lUOMID}})
        Return typConnection
    End Function

    ''' <summary>A saved order of principal 3 for customer 12 from warehouse 4, Entered: one line of product 31, iCartons cartons.</summary>
    Friend Shared Function SaveOrder(ByVal typConnection As clsConnectionVars, ByVal lCartonID As Long, ByVal iCartons As Integer) As cls_CustomerOrder
        ' Entered is found by its NumField1 value under CUSTOMER_ORDER_PHYSICAL_STATUS, not by a
        ' fixed ID, so the order gets whatever ID the parameter table holds.
        Dim typOrder As New cls_CustomerOrder With {.OrderDate = New Date(2026, 7, 1), .PrincipalID = 3, .CustomerID = 12, .CustomerReference = "PO-900", .WarehouseID = 4,
                                                    .OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1, False),
                                                    .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = 31, .QtyOrdered = iCartons, .ProductUOMID = lCartonID})
        ' QueuePick reads typOrder.ID and the line's ID from this returned object, so both must be
        ' filled in by InsertCustomerOrder.
        Assert.NotEqual("", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        Return typOrder
    End Function

    ''' <summary>A handheld's pick of an order, queued: the header (dispatch bin 90) and one picked batch L1 of the line, in cartons, at the line's bin, taken from the stock bin.</summary>
    Friend Shared Sub QueuePick(ByVal typConnection As clsConnectionVars, ByVal typOrder As cls_CustomerOrder, ByVal iAction As Integer, ByVal decCartons As Decimal, ByVal lBinID As Long, ByVal lStockBinID As Long)
        ' One hashtable serves all three inserts below. QtyOrdered is taken from the line in
        ' cartons, and QtyShipped is set equal to QtyPicked.
        Dim hshPick As New Hashtable From {{"@OrderID", typOrder.ID}, {"@LineID", typOrder.CustomerOrderLines(0).ID}, {"@Ordered", typOrder.CustomerOrderLines(0).QtyOrdered}, {"@Picked", decCartons},
                                           {"@BinID", lBinID}, {"@StockBinID", lStockBinID}, {"@Type", CInt(eServerQueueReferenceType.CustomerOrder)}, {"@Action", iAction}}
        Insert(typConnection, "INSERT INTO [ServerCustomerOrderPick] ([CustomerOrderID], [DispatchBinID], [Notes], [UserID]) VALUES (@OrderID, 90, 'Left at dock 2', 1)", hshPick)
        Insert(typConnection, "INSERT INTO [ServerCustomerOrderPickBatches] ([CustomerOrderID], [CustomerOrderLineID], [SerialBatch], [BinLocationID], [StockBinLocationID], [QtyOrdered], [QtyPicked], [QtyShipped], [ScannedFlag]) VALUES (@OrderID, @LineID, 'L1', @BinID, @StockBinID, @Ordered, @Picked, @Picked, 1)", hshPick)
        ' The queue row points at the order by ID and carries the caller's action number. The
        ' tests expect ProcessQueue to consume it and check that ServerQueue is empty afterwards.
        Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen], [ActionEnum]) VALUES (@Type, @OrderID, 1, GETDATE(), @Action)", hshPick)
    End Sub

    <Fact>
    Public Sub PickTakenFromAnotherBinMovesItThereAndIntoTheDispatchBin()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        Dim typOrder As cls_CustomerOrder = SaveOrder(typConnection, lCartonID, 5)
        ' Two cartons of L1 for the line's bin 10 were taken from bin 11.
        QueuePick(typConnection, typOrder, 1, 2, 10, 11)

        ' One run handles the queued pick. The message history is checked straight after, so a
        ' message from processing shows up here first.
        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A count of 0 shows that the queue entry was consumed, not left behind.
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, False)
        Assert.Equal(eCustOrdPhysicalStatus.Picked, CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typRead.OperationalStatusID, ManageParameters.ReturnTypes.NumField1, False), eCustOrdPhysicalStatus))
        Assert.Equal(90L, typRead.DispatchBinID)
        ' QtyShipped on the line is in cartons: 2 of the 5 ordered. The status read above is
        ' nevertheless Picked, not PartPicked.
        Assert.Equal(2D, CDec(Value(typConnection, "SELECT [QtyShipped] FROM [CustomerOrderLine]")))
        ' Bin 11 gave its 24 to bin 10, and bin 10 its 24 to the dispatch bin, where they are reserved.
        Assert.Equal({6D, 0D}, BinStock(typConnection, 11))
        ' Worked numbers: bin 11 has 30 − 24 = 6 left, and bin 10 has 100 + 24 − 24 = 100, with
        ' nothing reserved in either.
        Assert.Equal({100D, 0D}, BinStock(typConnection, 10))
        Assert.Equal({24D, 24D}, BinStock(typConnection, 90))
        ' The order still commits its 5 cartons.
        Assert.Equal(60D, CDec(Value(typConnection, "SELECT [CommittedQty] FROM [WMS_ProdWH]")))
        Assert.Equal(2L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [WMS_StockTransaction] WHERE [TransactionType] = 3")))
        Assert.Equal(2L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [WMS_StockTransaction] WHERE [TransactionType] = 11")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PartPickTakenAgainAsAFullPickIsRolledBackFirst()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        Dim typOrder As cls_CustomerOrder = SaveOrder(typConnection, lCartonID, 5)
        ' The first entry is action 21 with one carton at bin 10 and stock bin 0. The asserts
        ' after the run show 12 units reserved in bin 10 and the order PartPicked.
        QueuePick(typConnection, typOrder, 21, 1, 10, 0)
        clsServerQueue.ProcessQueue(typConnection)
        ' The part pick reserves its carton in bin 10 and releases the order part picked.
        Assert.Equal({100D, 12D}, BinStock(typConnection, 10))
        ' The status ID is read straight from the CustomerOrder row, which works because this
        ' database holds only the one order.
        Assert.Equal(eCustOrdPhysicalStatus.PartPicked, CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", CLng(Value(typConnection, "SELECT [OperationalStatusID] FROM [CustomerOrder]")), ManageParameters.ReturnTypes.NumField1, False), eCustOrdPhysicalStatus))

        ' The same order is queued again, with action 1 for all 5 cartons, while the first pick's
        ' reservation and batch detail are still in place.
        QueuePick(typConnection, typOrder, 1, 5, 10, 0)
        clsServerQueue.ProcessQueue(typConnection)

        ' The part pick's reservation and detail are gone; the 5 cartons are in the dispatch bin, committed once.
        Assert.Equal({40D, 0D}, BinStock(typConnection, 10))
        ' Bin 10 goes to 100 − 60 = 40 on hand, and its reserved figure drops to 0 rather than 12
        ' + 60. The dispatch bin holds 5 × 12 = 60, all of it reserved.
        Assert.Equal({60D, 60D}, BinStock(typConnection, 90))
        ' Committed stays at 60, not 72, and the batch detail sums to 5 rather than 1 + 5 = 6;
        ' these figures are how the rollback of the first pick shows.
        Assert.Equal(60D, CDec(Value(typConnection, "SELECT [CommittedQty] FROM [WMS_ProdWH]")))
        Assert.Equal(5D, CDec(Value(typConnection, "SELECT SUM([QtyShipped]) FROM [CustomerOrderBatchDetail]")))
        Assert.Equal(5D, CDec(Value(typConnection, "SELECT [QtyShipped] FROM [CustomerOrderLine]")))
        ' The handheld's staged batch rows are cleared once they have been applied.
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerCustomerOrderPickBatches]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickedOrderIsDespatchedFromTheDispatchBinWhenThePreferenceQueuesIt()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        ' The despatch preference is written under the same ADDRESS group as the geocoding switch,
        ' with the Yes ID as its default.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Insert(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'AUTO_DESPATCH_ON_PICKCOMPLETE', @YesID)",
               New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}})
        Dim typOrder As cls_CustomerOrder = SaveOrder(typConnection, lCartonID, 5)
        QueuePick(typConnection, typOrder, 1, 5, 10, 0)
        clsServerQueue.ProcessQueue(typConnection)
        ' The pick queued the despatch, which the next run takes.
        Assert.Equal(3, CInt(Value(typConnection, "SELECT [ActionEnum] FROM [ServerQueue]")))

        ' Value read only the first queue row above; this second run takes that despatch entry,
        ' and the count of 0 below shows that nothing is left.
        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, False)
        Assert.Equal(eCustOrdPhysicalStatus.Despatched, CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typRead.OperationalStatusID, ManageParameters.ReturnTypes.NumField1, False), eCustOrdPhysicalStatus))
        Assert.Equal({0D, 0D}, BinStock(typConnection, 90))
        ' Despatch takes 5 × 12 = 60 off the warehouse, so 500 − 60 = 440, and commitment drops
        ' from 60 to 0.
        Assert.Equal(440D, CDec(Value(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWH]")))
        Assert.Equal(0D, CDec(Value(typConnection, "SELECT [CommittedQty] FROM [WMS_ProdWH]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LabelsVerifiedOnTheManifestDespatchItsPickedOrderWhenThePreferenceSaysSo()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        ' This uses the same group lookup as before, this time for DESPATCH_ORDERS_VERIFICATION.
        Insert(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DESPATCH_ORDERS_VERIFICATION', @YesID)",
               New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}})
        Dim typOrder As cls_CustomerOrder = SaveOrder(typConnection, lCartonID, 5)
        QueuePick(typConnection, typOrder, 1, 5, 10, 0)
        ' The pick is applied first, so the order is Picked with 60 in dispatch bin 90 before its
        ' labels are checked.
        clsServerQueue.ProcessQueue(typConnection)
        ' The order's consignment is on manifest 77, and its labels were checked there.
        Dim hshManifest As New Hashtable From {{"@OrderID", typOrder.ID}, {"@LineID", typOrder.CustomerOrderLines(0).ID}, {"@Type", CInt(eServerQueueReferenceType.LabelVerification)}}
        ' The chain is built link by link: a consignment for the order, its line, an item line
        ' tied to the order line with LabelVerified 1, and a manifest line joining them. Each new
        ' ID is stored back into the same hashtable for the next insert.
        hshManifest("@ConsignmentID") = Insert(typConnection, "INSERT INTO [TMS_Consignment] ([CustomerOrderID]) VALUES (@OrderID)", hshManifest)
        hshManifest("@ConsignmentLineID") = Insert(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@ConsignmentID)", hshManifest)
        hshManifest("@ItemID") = Insert(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [CustomerOrderLineID], [LabelVerified]) VALUES (@ConsignmentLineID, @LineID, 1)", hshManifest)
        Insert(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [OrderPosition]) VALUES (77, @ConsignmentID, @ItemID, 1)", hshManifest)
        ' The verification row names manifest 77 with bulk slip 0. The queue row below references
        ' this check's ID and leaves ActionEnum unset.
        hshManifest("@CheckID") = Insert(typConnection, "INSERT INTO [ServerLabelVerification] ([BulkSlipID], [ManifestID]) VALUES (0, 77)", hshManifest)
        Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen]) VALUES (@Type, @CheckID, 1, GETDATE())", hshManifest)

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, False)
        Assert.Equal(eCustOrdPhysicalStatus.Despatched, CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typRead.OperationalStatusID, ManageParameters.ReturnTypes.NumField1, False), eCustOrdPhysicalStatus))
        ' The 60 leave the dispatch bin, the warehouse and the batch; nothing is committed or reserved any more.
        Assert.Equal({0D, 0D}, BinStock(typConnection, 90))
        Assert.Equal(440D, CDec(Value(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWH]")))
        ' Batch L1 loses the same 60, so 130 − 60 = 70, and the type 2 transaction rows total −60.
        Assert.Equal(70D, CDec(Value(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWHBatch]")))
        Assert.Equal(0D, CDec(Value(typConnection, "SELECT [CommittedQty] FROM [WMS_ProdWH]")))
        Assert.Equal(-60D, CDec(Value(typConnection, "SELECT SUM([Qty]) FROM [WMS_StockTransaction] WHERE [TransactionType] = 2")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A bulk pick slip of principal 3 in warehouse 4 on manifest 77 holding two saved orders of 2 and 3 cartons, given to user 1 to
    ''' pick; the handheld's header (dispatch bin 90) and the queue entry of the action. Returns the slip's ID.
    ''' </summary>
    Private Shared Function QueueBulkSlip(ByVal typConnection As clsConnectionVars, ByVal lCartonID As Long, ByVal iAction As Integer) As Long
        ' The slip starts in PickJobGenerated, found by NumField1 like the order statuses. It is
        ' tied to manifest 77, which the cross-dock freight line also uses.
        Dim lSlipID As Long = Insert(typConnection, "INSERT INTO [CustomerOrderBulkSlip] ([SlipNumber], [StatusID], [WarehouseID], [PrincipalID], [ManifestID]) VALUES ('BP1', @StatusID, 4, 3, 77)",
                                     New Hashtable From {{"@StatusID", clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PickJobGenerated, ManageParameters.ReturnTypes.NumField1, False)}})
        ' The two orders of 2 and 3 cartons put 24 + 36 = 60 units on the slip. Each is saved and
        ' then added to the slip, and the test fails if AddToBulkPick returns False.
        For Each iCartons As Integer In {2, 3}
            Assert.True(clsCustomerOrder.AddToBulkPick(SaveOrder(typConnection, lCartonID, iCartons).ID, lSlipID, typConnection))
        Next
        Dim hshSlip As New Hashtable From {{"@SlipID", lSlipID}, {"@Type", CInt(eServerQueueReferenceType.CustomerOrderBulkPick)}, {"@Action", iAction}}
        ' Assignment to user 1 is set only after both orders are on the slip. The bulk tests then
        ' check that AssignedToID is 0 after processing.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [CustomerOrderBulkSlip] SET [AssignedToID] = 1 WHERE [ID] = @SlipID", hshSlip))
        Insert(typConnection, "INSERT INTO [ServerCustomerOrderBulkPick] ([BulkPickSlipID], [DispatchBinID], [UserID]) VALUES (@SlipID, 90, 1)", hshSlip)
        ' The queue row references the slip, not an order.
        Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen], [ActionEnum]) VALUES (@Type, @SlipID, 1, GETDATE(), @Action)", hshSlip)
        Return lSlipID
    End Function

    ''' <summary>A scanned batch L1 of product 31 on the slip, in cartons, at a bin, taken from the stock bin (0: the same).</summary>
    Private Shared Sub StageBulkBatch(ByVal typConnection As clsConnectionVars, ByVal lSlipID As Long, ByVal lCartonID As Long, ByVal decCartons As Decimal, ByVal lBinID As Long, ByVal lStockBinID As Long)
        ' QtyShipped equals QtyPicked. The batch is keyed to the slip and product, with no order
        ' or order line named.
        Insert(typConnection, "INSERT INTO [ServerCustomerOrderBulkPickBatches] ([BulkPickSlipID], [ProductID], [ProductUOMID], [SerialBatch], [BinLocationID], [StockBinLocationID], [QtyPicked], [QtyShipped], [PickedFlag]) VALUES (@SlipID, 31, @CartonID, 'L1', @BinID, @StockBinID, @Cartons, @Cartons, 1)",
               New Hashtable From {{"@SlipID", lSlipID}, {"@CartonID", lCartonID}, {"@Cartons", decCartons}, {"@BinID", lBinID}, {"@StockBinID", lStockBinID}})
    End Sub

    <Fact>
    Public Sub BulkPickIsSharedOverTheSlipsOrdersAndPicksThemIntoTheDispatchBin()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        Dim lSlipID As Long = QueueBulkSlip(typConnection, lCartonID, 22)
        ' Five cartons of L1 for bin 11 were taken from bin 10.
        StageBulkBatch(typConnection, lSlipID, lCartonID, 5, 11, 10)

        ' The staged batch names no order, yet the asserts below show the 5 cartons shared as 2
        ' and 3 over the slip's orders, in line ID order.
        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [QtyOrdered], [QtyShipped] FROM [CustomerOrderLine] ORDER BY [ID]")
        Assert.Equal({2D, 3D}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(rowLine) CDec(rowLine("QtyShipped"))).ToArray())
        Dim lPickedID As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Picked, ManageParameters.ReturnTypes.NumField1, False)
        ' Both orders end up Picked, with dispatch bin 90 taken from the slip's header.
        Assert.Equal(2L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [CustomerOrder] WHERE [OperationalStatusID] = @StatusID AND [DispatchBinID] = 90", New Hashtable From {{"@StatusID", lPickedID}})))
        Dim typSlip As cls_CustomerOrderBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lSlipID, typConnection)
        Assert.Equal(lPickedID, typSlip.StatusID)
        Assert.Equal(0L, typSlip.AssignedToID)
        ' Bin 10 gave its 60 to bin 11 and bin 11 to the dispatch bin, where they are reserved.
        Assert.Equal({40D, 0D}, BinStock(typConnection, 10))
        ' Worked numbers: bin 10 has 100 − 60 = 40 left, and bin 11 has 30 + 60 − 60 = 30.
        Assert.Equal({30D, 0D}, BinStock(typConnection, 11))
        Assert.Equal({60D, 60D}, BinStock(typConnection, 90))
        Assert.Equal(60D, CDec(Value(typConnection, "SELECT [CommittedQty] FROM [WMS_ProdWH]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BulkPartPickReservesItsStockAndScansItsCrossDockFreight()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        Dim lSlipID As Long = QueueBulkSlip(typConnection, lCartonID, 23)
        ' Three cartons are staged at bin 10 with stock bin 0, so they are taken from bin 10
        ' itself.
        StageBulkBatch(typConnection, lSlipID, lCartonID, 3, 10, 0)
        ' A freight item of another depot's consignment on the slip's manifest, picked across the dock.
        Dim lItemID As Long = Insert(typConnection, "INSERT INTO [TMS_CNItemLine] ([ItemNo], [Items]) VALUES (1, 1)", Nothing)
        Insert(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [CNItemLineID]) VALUES (77, @ItemID)", New Hashtable From {{"@ItemID", lItemID}})
        ' The cross-dock row carries no product or quantity, only the freight item's ID and the
        ' picked and cross-dock flags.
        Insert(typConnection, "INSERT INTO [ServerCustomerOrderBulkPickBatches] ([BulkPickSlipID], [CNItemLineID], [PickedFlag], [CrossDockFlag]) VALUES (@SlipID, @ItemID, 1, 1)",
               New Hashtable From {{"@SlipID", lSlipID}, {"@ItemID", lItemID}})

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The first order has its 2 cartons, the second 1 of its 3; both orders and the slip are part picked and released.
        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [QtyShipped] FROM [CustomerOrderLine] ORDER BY [ID]")
        ' The 3 cartons fill the first order's 2 and leave 3 − 2 = 1 for the second, short of its
        ' 3.
        Assert.Equal({2D, 1D}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(rowLine) CDec(rowLine("QtyShipped"))).ToArray())
        Dim lPartPickedID As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PartPicked, ManageParameters.ReturnTypes.NumField1, False)
        Assert.Equal(2L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [CustomerOrder] WHERE [OperationalStatusID] = @StatusID AND [AssignedToID] = 0", New Hashtable From {{"@StatusID", lPartPickedID}})))
        Assert.Equal(lPartPickedID, clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lSlipID, typConnection).StatusID)
        ' The part picked cartons stay in bin 10, reserved.
        Assert.Equal({100D, 36D}, BinStock(typConnection, 10))
        ' Bin 10 keeps 100 on hand with 3 × 12 = 36 reserved. The freight item's insert set no
        ' LastScanDate, and after the run it is not NULL.
        Assert.False(IsDBNull(Value(typConnection, "SELECT [LastScanDate] FROM [TMS_CNItemLine] WHERE [ID] = @ItemID", New Hashtable From {{"@ItemID", lItemID}})))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A saved stock order of principal 3 into warehouse 4 (4 cartons of product 31 on order) and a handheld's receipt of it queued:
    ''' 3 cartons of batch L2 into bin 12, with delivery docket DD-9. With bNew the receipt is of an order made on the handheld
    ''' (placeholder ID -5, a line the order did not have). Returns the order's ID (-5 for a new one).
    ''' </summary>
    Private Shared Function QueueStockReceipt(ByVal typConnection As clsConnectionVars, ByVal lCartonID As Long, ByVal iAction As Integer, ByVal bNew As Boolean) As Long
        Dim lOrderID As Long = -5
        Dim lLineID As Long = 0
        If Not bNew Then
            ' Entered is found under STOCK_ORDER_STATUS by NumField1. The order date is Today,
            ' unlike the fixed date used for customer orders.
            Dim typOrder As New cls_StockOrder With {.PrincipalID = 3, .WarehouseID = 4, .OrderDate = Today, .StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Entered, ManageParameters.ReturnTypes.NumField1, False)}
            typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = 31, .ProductUOMID = lCartonID, .QtyOrdered = 4}}
            ' On an empty database the first stock order is SO0001. Its 4 cartons put 4 × 12 = 48
            ' on order in WMS_ProdWH, which the receipt test checks before processing.
            Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
            lOrderID = typOrder.ID
            lLineID = typOrder.StockOrderLines(0).ID
        End If
        Dim hshReceipt As New Hashtable From {{"@OrderID", lOrderID}, {"@LineID", lLineID}, {"@CartonID", lCartonID}, {"@IsNew", If(bNew, 1, 0)},
                                              {"@Type", CInt(eServerQueueReferenceType.StockOrder)}, {"@Action", iAction}}
        Insert(typConnection, "INSERT INTO [ServerStockOrderReceipt] ([StockOrderID], [IsNew], [PrincipalID], [WarehouseID], [Reference], [DeliveryDocketNo], [UserID]) VALUES (@OrderID, @IsNew, 3, 4, 'R1', 'DD-9', 1)", hshReceipt)
        ' The quantities are given by hand: 3 of the 4 cartons received, and SOHQtyReceived of 36
        ' = 3 × 12 units. Batch L2 and bin 12 have no stock rows yet.
        Insert(typConnection, "INSERT INTO [ServerStockOrderReceiptBatches] ([StockOrderID], [StockOrderLineID], [ProductID], [SerialBatch], [BinLocationID], [UOMID], [QtyOrdered], [QtyReceived], [SOHQtyReceived], [ScannedFlag]) VALUES (@OrderID, @LineID, 31, 'L2', 12, @CartonID, 4, 3, 36, 1)", hshReceipt)
        ' ReferenceID is the order's ID, or -5 for an order made on the handheld.
        Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen], [ActionEnum]) VALUES (@Type, @OrderID, 1, GETDATE(), @Action)", hshReceipt)
        Return lOrderID
    End Function

    <Fact>
    Public Sub StockReceiptScannedOnAHandheldPutsItsStockInTheBinAndTakesItOffOrder()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        Dim lOrderID As Long = QueueStockReceipt(typConnection, lCartonID, 1, False)
        ' Before processing, all 4 cartons (48 units) are on order.
        Assert.Equal(48D, CDec(Value(typConnection, "SELECT [OnOrderQty] FROM [WMS_ProdWH]")))

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        Assert.Equal(StockOrderStatus.ReceiptedInternally, CType(clsParamVar.GetEnum(typConnection, "STOCK_ORDER_STATUS", typRead.StatusID, ManageParameters.ReturnTypes.NumField1, False), StockOrderStatus))
        Assert.Equal("DD-9", typRead.DeliveryDocketNo)
        ' QtyReceived on the line is in cartons (3), while the batch detail below holds the units
        ' (36).
        Assert.Equal(3.0, typRead.StockOrderLines.Single().QtyReceived)
        Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [SerialBatch], [BinLocationID], [QtyReceived], [SOHQtyReceived] FROM [StockOrderBatchDetail]").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("L2", rowDetail("SerialBatch").ToString())
        Assert.Equal(36D, CDec(rowDetail("SOHQtyReceived")))
        ' The 36 received are on hand in bin 12 and no longer on order.
        Assert.Equal(36D, CDec(Value(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [Serial_Batch] = 'L2' AND [BinLocationID] = 12")))
        ' Warehouse stock rises to 500 + 36 = 536, and on order drops from 48 to 0 even though
        ' only 3 of the 4 cartons arrived.
        Assert.Equal(536D, CDec(Value(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWH]")))
        Assert.Equal(0D, CDec(Value(typConnection, "SELECT [OnOrderQty] FROM [WMS_ProdWH]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockReceiptOfAnOrderMadeOnTheHandheldMakesTheOrderWithItsLine()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        ' The returned -5 is not used; the new order's real ID is read from the only StockOrder
        ' row.
        QueueStockReceipt(typConnection, lCartonID, 1, True)

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The staged receipt batches are cleared once the new order and its line exist.
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerStockOrderReceiptBatches]")))
        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(CLng(Value(typConnection, "SELECT [ID] FROM [StockOrder]")), typConnection)
        Assert.Equal(3L, typRead.PrincipalID)
        Assert.Equal("R1", typRead.Reference)
        Assert.Equal(StockOrderStatus.ReceiptedInternally, CType(clsParamVar.GetEnum(typConnection, "STOCK_ORDER_STATUS", typRead.StatusID, ManageParameters.ReturnTypes.NumField1, False), StockOrderStatus))
        ' The line is built from the staged batch's product 31, since the receipt named no
        ' existing line.
        Assert.Equal(31L, typRead.StockOrderLines.Single().ProductID)
        Assert.Equal(3.0, typRead.StockOrderLines(0).QtyReceived)
        Assert.Equal(36D, CDec(Value(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [Serial_Batch] = 'L2' AND [BinLocationID] = 12")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockReceiptRolledBackKeepsTheScanAndPutsTheOrderBackOnOrder()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        ' Action 2 is queued with the same receipt data, and the asserts below show what it
        ' leaves.
        Dim lOrderID As Long = QueueStockReceipt(typConnection, lCartonID, 2, False)

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        Assert.Equal(StockOrderStatus.Entered, CType(clsParamVar.GetEnum(typConnection, "STOCK_ORDER_STATUS", typRead.StatusID, ManageParameters.ReturnTypes.NumField1, False), StockOrderStatus))
        ' The status is back to Entered, and the line shows nothing received.
        Assert.Equal(0.0, typRead.StockOrderLines.Single().QtyReceived)
        ' The scanned 3 cartons wait on the batch detail; nothing is on hand yet and the 48 are on order again.
        Assert.Equal(3D, CDec(Value(typConnection, "SELECT [PDAQtyReceived] FROM [StockOrderBatchDetail]")))
        ' No bin row for batch L2 is created at all, so the count is 0 rather than a row with 0 on
        ' hand.
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [WMS_ProdWHBatchBin] WHERE [Serial_Batch] = 'L2'")))
        Assert.Equal(48D, CDec(Value(typConnection, "SELECT [OnOrderQty] FROM [WMS_ProdWH]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
