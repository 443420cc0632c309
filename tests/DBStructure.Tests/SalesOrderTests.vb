''' <summary>Sales orders: their extra charges and packages, the made products they order (collected to be made, their forecast batches confirmed), and orders edited in bulk (clsSalesOrderBulk: changed and deleted lines of a locked order and a new order), on the stand-in database.</summary>
Public Class SalesOrderTests

    ''' <summary>
    ''' A connection with automatic geocoding off, the Entered status, the sales order record lock type, a
    ''' user, and product 31 in warehouse 4 (500 on hand) with its carton of 12 (returns the carton's ProdAltUOM ID).
    ''' </summary>
    Friend Shared Function ConnectWithStock(ByRef lCartonID As Long, ByRef lEnteredID As Long) As clsConnectionVars
        ' The rows added below are what the tests in this class build on; the bulk test reads the
        ' first WMS_ProdWH row and takes it to be the one inserted here.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        With typConnection.dbcConnector
            ' The ADDRESS group is looked up by its code, and a DO_NOT_AUTOMATICALLY_GEOCODE
            ' preference set to Yes is stored under it, so the destination address each
            ' NewSalesOrder carries is saved without geocoding.
            Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
            Assert.True(.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
                                 New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}))
            ' The Entered status ID is found by matching the enum value against the parameter's
            ' NumField1, and is handed back for NewSalesOrder to set as each order's operational
            ' status.
            lEnteredID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1)
            Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)
            Assert.True(.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('anna', 'Anna')"))
            ' The handler's UserID is set to the new user's identity, so later calls through this
            ' connection carry that user's ID.
            typConnection.chlHandler.UserID = CInt(.Identity)
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, 31, 4, 500)"))
            ' The carton converts at 12 per unit, matching the _UOMConvQty of 12 and the
            ' SOHQuantity of cartons × 12 that NewSalesOrder sets on each line.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [Description], [ConversionQty]) VALUES (31, 'Carton', 12)"))
            lCartonID = .Identity
        End With
        Return typConnection
    End Function

    ''' <summary>A new sales order of customer 12 from warehouse 4 with a line of product 31 for each number of cartons given.</summary>
    Friend Shared Function NewSalesOrder(ByVal lStatusID As Long, ByVal lCartonID As Long, ParamArray iCartons() As Integer) As cls_SalesOrder
        ' No order number is set; the save assigns it, and the tests expect SO0001 for the first
        ' order saved and SO0002 for the next.
        Dim typOrder As New cls_SalesOrder With {.OrderDate = New Date(2026, 7, 1), .CustomerID = 12, .CustomerReference = "PO-900", .WarehouseID = 4, .OperationalStatusID = lStatusID,
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        ' Each count of cartons gives one line numbered from 1 by its position; cartons 5 and 2
        ' give lines "1" and "2" with SOHQuantity 60 and 24 and LineExtension 12.5 and 5.0, the D
        ' suffix keeping the product Decimal.
        typOrder.SalesOrderLines = iCartons.Select(Function(iQty, i) New cls_SalesOrderLine With {.LineNumber = CStr(i + 1), .ProductID = 31, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = iQty,
                                                                                                 .SOHQuantity = iQty * 12, .ProductUOMID = lCartonID, ._UOMConvQty = 12, .UnitPrice = 2.5, .LineExtension = iQty * 2.5D}).ToArray()
        Return typOrder
    End Function

    ''' <summary>
    ''' Saves a two-line order, locks it as SO0001, then hands the edited order, a new order and the
    ''' removed line to SaveBulkDetails in one call.
    ''' </summary>
    <Fact>
    Public Sub BulkEditOfALockedOrderChangesAndDeletesItsLinesAndAddsANewOrder()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID, lEnteredID)
        Dim typOrder As cls_SalesOrder = NewSalesOrder(lEnteredID, lCartonID, 5, 2)
        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.SalesOrder, typOrder.ID, typConnection, "SO0001"))
        ' The order is read back from the database, and its second line is kept aside as the one
        ' to delete before the array is cut down to the first.
        Dim typEdit As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(typOrder.ID, typConnection)
        ' The first line goes from 5 cartons to 3 and the second is deleted; a new order of 1 carton is added.
        Dim typDeleted As cls_SalesOrderLine = typEdit.SalesOrderLines(1)
        typEdit.SalesOrderLines = {typEdit.SalesOrderLines(0)}
        ' Quantity, stock quantity and extension are each set by hand to agree: 3 cartons × 12 =
        ' 36 and 3 × 2.50 = 7.5, the SubTotal checked below.
        typEdit.SalesOrderLines(0).QtyOrdered = 3
        typEdit.SalesOrderLines(0).SOHQuantity = 36
        typEdit.SalesOrderLines(0).LineExtension = 7.5D
        Dim typNew As cls_SalesOrder = NewSalesOrder(lEnteredID, lCartonID, 1)

        Assert.True(clsSalesOrderBulk.SaveBulkDetails(New List(Of cls_SalesOrder) From {typEdit, typNew}, New List(Of cls_SalesOrderLine) From {typDeleted}, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal("SO0002", clsSalesOrder.GetSalesOrder(typNew.ID, typConnection, True).OrderNo)
        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [QtyOrdered] FROM [SalesOrderLine] WHERE [SalesOrderID] = " & typOrder.ID)
        ' Only the changed line is left, at 3 cartons; the deleted line's row is gone.
        Assert.Equal({3D}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(rowLine) CDec(rowLine(0))).ToArray())
        ' The order's SubTotal is now the remaining line's extension alone, 7.5.
        Assert.Equal(7.5D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SubTotal] FROM [SalesOrder] WHERE [ID] = " & typOrder.ID).Tables(0).Rows(0)(0)))
        ' 3 and 1 cartons of 12 are committed.
        Assert.Equal(48D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CommittedQty] FROM [WMS_ProdWH]").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' An order never inserted is saved through UpdateSalesOrders, and the test expects it to get
    ''' an ID and the first order number SO0001.
    ''' </summary>
    <Fact>
    Public Sub OrdersSavedTogetherAreCommittedAndReportedSaved()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID, lEnteredID)
        Dim typOrder As cls_SalesOrder = NewSalesOrder(lEnteredID, lCartonID, 2)

        Assert.True(clsSalesOrder.UpdateSalesOrders(typConnection, New List(Of cls_SalesOrder) From {typOrder}), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal("SO0001", clsSalesOrder.GetSalesOrder(typOrder.ID, typConnection, True).OrderNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves an order with one freight charge and reads the charges back into a new order object,
    ''' expecting the charge's code and freight flag to come from its parameter rows.
    ''' </summary>
    <Fact>
    Public Sub OrderIsSavedWithItsExtraChargesAndReadBackWithTheirCodes()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID, lEnteredID)
        ' A freight charge: its charge type (NumField3) is a cost (FlagField1) of freight (FlagField2).
        Dim lFreightTypeID As Long = TestDatabase.AddParam(typConnection, "EXTRA_CHARGE_TYPE", "FRT", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [FlagField1] = 1, [FlagField2] = 1 WHERE [ID] = " & lFreightTypeID))
        ' AddParam is given only the group, code and 0, so the charge's link to its charge type in
        ' NumField3 is written afterwards with an UPDATE.
        Dim lFreightID As Long = TestDatabase.AddParam(typConnection, "SALES_EXTRA_CHARGE", "FREIGHT", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField3] = " & lFreightTypeID & " WHERE [ID] = " & lFreightID))
        Dim typOrder As cls_SalesOrder = NewSalesOrder(lEnteredID, lCartonID, 2)
        ' The charge total of 15 is also set as the order's TotalExtraCharges, so the order's
        ' figures agree with its one charge.
        typOrder.SalesOrderExtraCharges = {New cls_SalesOrderExtraCharge With {.ChargeID = lFreightID, .ChargeTotal = 15, .LocalChargeTotal = 15, .Tax = 1.5}}
        typOrder.TotalExtraCharges = 15

        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))

        ' An order object holding only the ID is filled by GetSalesOrderExtraCharges, so nothing
        ' read back can come from typOrder itself.
        Dim typRead As New cls_SalesOrder With {.ID = typOrder.ID}
        clsSalesOrderExtraCharge.GetSalesOrderExtraCharges(typRead, typConnection)
        Dim typCharge As cls_SalesOrderExtraCharge = typRead.SalesOrderExtraCharges.Single()
        Assert.Equal("FREIGHT", typCharge._ChargeCode)
        Assert.Equal(15.0, typCharge.ChargeTotal)
        Assert.Equal(DBConnector.YesNoType.Yes, typCharge._IsFreight)
        ' The order's freight cost charges are found by their charge type.
        Assert.Single(typConnection.dbcConnector.GetDataSet(clsSalesOrderExtraCharge.GetSQL_SalesOrderExtraCharge(typConnection, "WHERE SalesOrderID = " & typOrder.ID, "Freight_Cost")).Tables(0).Rows)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A pallet in the order's warehouse 4 is attached before the order's first save; the test
    ''' expects the package to be linked to the order and marked reserved.
    ''' </summary>
    <Fact>
    Public Sub PackagedStockGoesWithTheOrderAndIsReservedForIt()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = ConnectWithStock(lCartonID, lEnteredID)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [WarehouseID]) VALUES ('PAL0001', 4)"))
        Dim lPackageID As Long = typConnection.dbcConnector.Identity
        Dim typOrder As cls_SalesOrder = NewSalesOrder(lEnteredID, lCartonID, 2)
        typOrder.PackageLines.Add(New cls_SalesOrderPackage With {.PackageID = lPackageID})

        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))

        Assert.Equal(lPackageID, clsSalesOrderPackage.GetSalesOrderPackage(typOrder.ID, typConnection).Single().PackageID)
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataSet("SELECT [IsReserved] FROM [WMS_Package] WHERE [ID] = @ID", New Hashtable From {{"@ID", lPackageID}}).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ChangedLineOfAMadeProductIsCollectedAndItsForecastBatchConfirmed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lMadeID, lBoughtID As Long
        With typConnection.dbcConnector
            ' MakeItem 1 marks CAKE as made and 0 marks FLOUR as bought, the two cases
            ' OrderedAMakeProduct has to tell apart.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [MakeItem]) VALUES ('CAKE', 'Cake', 1)"))
            lMadeID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [MakeItem]) VALUES ('FLOUR', 'Flour', 0)"))
            lBoughtID = .Identity
            Dim colParameters As New Hashtable From {{"@ProductID", lMadeID}, {"@StatusID", clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Forecast, ManageParameters.ReturnTypes.NumField1)}}
            Assert.True(.ExecSQL("INSERT INTO [FML_MasterBatch] ([BatchNumber], [SalesOrderLineID], [ProductID], [StatusID], [Quantity]) VALUES ('MB0001', 41, @ProductID, @StatusID, 20)", colParameters))
        End With
        Dim lBatchID As Long = typConnection.dbcConnector.Identity
        Dim typOrder As New cls_SalesOrder With {.ID = 9}
        typOrder.SalesOrderLines = {New cls_SalesOrderLine With {.ID = 41, .ProductID = lMadeID, .QtyOrdered = 20, ._OrigQtyOrdered = 12, .DespatchDate = Today},
                                    New cls_SalesOrderLine With {.ID = 42, .ProductID = lBoughtID, .QtyOrdered = 5, .DespatchDate = Today}}
        Dim hstMakeProducts As New Hashtable

        ' Only the changed line of the made product is to be made.
        Assert.True(clsSalesOrderMakeProduct.OrderedAMakeProduct(typOrder, hstMakeProducts, 0, typConnection))
        Assert.Equal(New String() {"9|41"}, hstMakeProducts.Keys.Cast(Of String).ToArray())
        Assert.Equal("CAKE", CType(hstMakeProducts("9|41"), clsSalesOrderMakeProduct.cls_MakeOrderLine).ProductCode)
        ' The order is confirmed: the forecast master batch of its made line is scheduled.
        Assert.True(clsSalesOrderMakeProduct.ChangeStatusOfAssocMasterBatches(typOrder, True, typConnection))

        Assert.Equal(CLng(clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Scheduled, ManageParameters.ReturnTypes.NumField1)), clsMasterBatch.GetFML_MasterBatch(lBatchID, typConnection, False).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A later forecast batch for the line: it is confirmed, but the scheduled one's confirm fails, and so does the whole.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_MasterBatch] ([BatchNumber], [SalesOrderLineID], [ProductID], [StatusID], [Quantity]) VALUES ('MB0002', 41, @ProductID, @StatusID, 8)",
                                                       New Hashtable From {{"@ProductID", lMadeID}, {"@StatusID", clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Forecast, ManageParameters.ReturnTypes.NumField1)}}))
        lBatchID = typConnection.dbcConnector.Identity
        Assert.False(clsSalesOrderMakeProduct.ChangeStatusOfAssocMasterBatches(typOrder, True, typConnection))
        ' MB0002 stays Scheduled even though the whole call returns False.
        Assert.Equal(CLng(clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Scheduled, ManageParameters.ReturnTypes.NumField1)), clsMasterBatch.GetFML_MasterBatch(lBatchID, typConnection, False).StatusID)
        ' The failure is logged under the message code clsMasterBatch_5, so the history is no
        ' longer empty.
        Assert.Contains("clsMasterBatch_5", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
