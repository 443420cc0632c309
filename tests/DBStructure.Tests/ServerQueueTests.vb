''' <summary>
''' The server queue (clsServerQueue.ProcessQueue) applying what handhelds leave in its work tables: a customer order's pick (full,
''' in part, taken again, despatched), a bulk pick slip's pick with its cross-dock freight, and a stock order's receipt, on the
''' stand-in database.
''' </summary>
Public Class ServerQueueTests

    ''' <summary>Runs an INSERT with parameters and returns the new row's ID.</summary>
    Private Shared Function Insert(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal hshParameters As Hashtable) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>One value read back with parameters.</summary>
    Private Shared Function Value(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As Object
        Return typConnection.dbcConnector.GetDataSet(sSQL, hshParameters).Tables(0).Rows(0)(0)
    End Function

    ''' <summary>Stock on hand and reserved of product 31's batch L1 in a bin.</summary>
    Private Shared Function BinStock(ByVal typConnection As clsConnectionVars, ByVal lBinID As Long) As Decimal()
        Dim rowBin As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [SOHQty], [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = 31 AND [Serial_Batch] = 'L1' AND [BinLocationID] = @BinID",
                                                                       New Hashtable From {{"@BinID", lBinID}}).Tables(0).Rows(0)
        Return {CDec(rowBin("SOHQty")), CDec(rowBin("ReservedQty"))}
    End Function

    ''' <summary>
    ''' A connection with automatic geocoding off and the customer order statuses; product 31 of principal 3 in warehouse 4 with 500 on
    ''' hand, 100 of batch L1 in bin 10 and 30 in bin 11, and its carton of 12 (returns the carton's ProdAltUOM ID).
    ''' </summary>
    Private Shared Function ConnectWithStock(ByRef lCartonID As Long) As clsConnectionVars
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Insert(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
               New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}})
        TestDatabase.AddAutoNumber(typConnection, "CUSTOMER_ORDER", "CustomerOrder", "OrderNo", "CO")
        For Each eStatus As eCustOrdPhysicalStatus In {eCustOrdPhysicalStatus.Entered, eCustOrdPhysicalStatus.PickJobGenerated, eCustOrdPhysicalStatus.PartPicked, eCustOrdPhysicalStatus.Picked,
                                                       eCustOrdPhysicalStatus.Despatched, eCustOrdPhysicalStatus.Delivered, eCustOrdPhysicalStatus.Cancelled}
            TestDatabase.AddParam(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eStatus.ToString(), CInt(eStatus))
        Next
        Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (3, 31, 4, 500)", Nothing)
        Insert(typConnection, "INSERT INTO [WMS_ProdWHBatch] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [SOHQty]) VALUES (3, 31, 4, 'L1', 130)", Nothing)
        Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (3, 31, 4, 'L1', 10, 100)", Nothing)
        Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (3, 31, 4, 'L1', 11, 30)", Nothing)
        Dim lUOMID As Long = Insert(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UOM', 'CTN', 'Carton')", Nothing)
        lCartonID = Insert(typConnection, "INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) VALUES (31, @UOMID, 'Carton', 12)", New Hashtable From {{"@UOMID", lUOMID}})
        Return typConnection
    End Function

    ''' <summary>A saved order of principal 3 for customer 12 from warehouse 4, Entered: one line of product 31, iCartons cartons.</summary>
    Private Shared Function SaveOrder(ByVal typConnection As clsConnectionVars, ByVal lCartonID As Long, ByVal iCartons As Integer) As cls_CustomerOrder
        Dim typOrder As New cls_CustomerOrder With {.OrderDate = New Date(2026, 7, 1), .PrincipalID = 3, .CustomerID = 12, .CustomerReference = "PO-900", .WarehouseID = 4,
                                                    .OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1, False),
                                                    .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = 31, .QtyOrdered = iCartons, .ProductUOMID = lCartonID})
        Assert.NotEqual("", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        Return typOrder
    End Function

    ''' <summary>A handheld's pick of an order, queued: the header (dispatch bin 90) and one picked batch L1 of the line, in cartons, at the line's bin, taken from the stock bin.</summary>
    Private Shared Sub QueuePick(ByVal typConnection As clsConnectionVars, ByVal typOrder As cls_CustomerOrder, ByVal iAction As Integer, ByVal decCartons As Decimal, ByVal lBinID As Long, ByVal lStockBinID As Long)
        Dim hshPick As New Hashtable From {{"@OrderID", typOrder.ID}, {"@LineID", typOrder.CustomerOrderLines(0).ID}, {"@Ordered", typOrder.CustomerOrderLines(0).QtyOrdered}, {"@Picked", decCartons},
                                           {"@BinID", lBinID}, {"@StockBinID", lStockBinID}, {"@Type", CInt(eServerQueueReferenceType.CustomerOrder)}, {"@Action", iAction}}
        Insert(typConnection, "INSERT INTO [ServerCustomerOrderPick] ([CustomerOrderID], [DispatchBinID], [Notes], [UserID]) VALUES (@OrderID, 90, 'Left at dock 2', 1)", hshPick)
        Insert(typConnection, "INSERT INTO [ServerCustomerOrderPickBatches] ([CustomerOrderID], [CustomerOrderLineID], [SerialBatch], [BinLocationID], [StockBinLocationID], [QtyOrdered], [QtyPicked], [QtyShipped], [ScannedFlag]) VALUES (@OrderID, @LineID, 'L1', @BinID, @StockBinID, @Ordered, @Picked, @Picked, 1)", hshPick)
        Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen], [ActionEnum]) VALUES (@Type, @OrderID, 1, GETDATE(), @Action)", hshPick)
    End Sub

    <Fact>
    Public Sub PickTakenFromAnotherBinMovesItThereAndIntoTheDispatchBin()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        Dim typOrder As cls_CustomerOrder = SaveOrder(typConnection, lCartonID, 5)
        ' Two cartons of L1 for the line's bin 10 were taken from bin 11.
        QueuePick(typConnection, typOrder, 1, 2, 10, 11)

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, False)
        Assert.Equal(eCustOrdPhysicalStatus.Picked, CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typRead.OperationalStatusID, ManageParameters.ReturnTypes.NumField1, False), eCustOrdPhysicalStatus))
        Assert.Equal(90L, typRead.DispatchBinID)
        Assert.Equal(2D, CDec(Value(typConnection, "SELECT [QtyShipped] FROM [CustomerOrderLine]")))
        ' Bin 11 gave its 24 to bin 10, and bin 10 its 24 to the dispatch bin, where they are reserved.
        Assert.Equal({6D, 0D}, BinStock(typConnection, 11))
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
        QueuePick(typConnection, typOrder, 21, 1, 10, 0)
        clsServerQueue.ProcessQueue(typConnection)
        ' The part pick reserves its carton in bin 10 and releases the order part picked.
        Assert.Equal({100D, 12D}, BinStock(typConnection, 10))
        Assert.Equal(eCustOrdPhysicalStatus.PartPicked, CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", CLng(Value(typConnection, "SELECT [OperationalStatusID] FROM [CustomerOrder]")), ManageParameters.ReturnTypes.NumField1, False), eCustOrdPhysicalStatus))

        QueuePick(typConnection, typOrder, 1, 5, 10, 0)
        clsServerQueue.ProcessQueue(typConnection)

        ' The part pick's reservation and detail are gone; the 5 cartons are in the dispatch bin, committed once.
        Assert.Equal({40D, 0D}, BinStock(typConnection, 10))
        Assert.Equal({60D, 60D}, BinStock(typConnection, 90))
        Assert.Equal(60D, CDec(Value(typConnection, "SELECT [CommittedQty] FROM [WMS_ProdWH]")))
        Assert.Equal(5D, CDec(Value(typConnection, "SELECT SUM([QtyShipped]) FROM [CustomerOrderBatchDetail]")))
        Assert.Equal(5D, CDec(Value(typConnection, "SELECT [QtyShipped] FROM [CustomerOrderLine]")))
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerCustomerOrderPickBatches]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickedOrderIsDespatchedFromTheDispatchBinWhenThePreferenceQueuesIt()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID)
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Insert(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'AUTO_DESPATCH_ON_PICKCOMPLETE', @YesID)",
               New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}})
        Dim typOrder As cls_CustomerOrder = SaveOrder(typConnection, lCartonID, 5)
        QueuePick(typConnection, typOrder, 1, 5, 10, 0)
        clsServerQueue.ProcessQueue(typConnection)
        ' The pick queued the despatch, which the next run takes.
        Assert.Equal(3, CInt(Value(typConnection, "SELECT [ActionEnum] FROM [ServerQueue]")))

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(0L, CLng(Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, False)
        Assert.Equal(eCustOrdPhysicalStatus.Despatched, CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typRead.OperationalStatusID, ManageParameters.ReturnTypes.NumField1, False), eCustOrdPhysicalStatus))
        Assert.Equal({0D, 0D}, BinStock(typConnection, 90))
        Assert.Equal(440D, CDec(Value(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWH]")))
        Assert.Equal(0D, CDec(Value(typConnection, "SELECT [CommittedQty] FROM [WMS_ProdWH]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
