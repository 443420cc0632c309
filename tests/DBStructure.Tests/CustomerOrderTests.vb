''' <summary>Customer orders (the warehouse's sales orders): saving an order with its lines and its stock commitment, its extra charges and packages, its shipment details, the exceptions its import left, and its despatch docket saved as a PDF, on the stand-in database.</summary>
Public Class CustomerOrderTests

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so saving an order's address calls no geocoder.</summary>
    Friend Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        ' Starts from a plain connection and adds one preference row to it.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Finds the ADDRESS group by its code in the CLIENT_PREFERENCES_GROUPNAME parameters; the
        ' preference below belongs to that group.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        ' Sets DO_NOT_AUTOMATICALLY_GEOCODE to the Yes value's ID; tests that save an order with
        ' an address connect through this function instead of TestDatabase.Connect.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
                                                       New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}))
        Return typConnection
    End Function

    ''' <summary>The shipped CUSTOMER_ORDER_PHYSICAL_STATUS row of a status (NumField1 holds eCustOrdPhysicalStatus); returns its ID.</summary>
    Friend Shared Function OrderStatus(ByVal typConnection As clsConnectionVars, ByVal eStatus As eCustOrdPhysicalStatus) As Long
        ' Finds the status row whose NumField1 equals the enum value and returns the ID that an
        ' order stores as its OperationalStatusID.
        Return clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eStatus, ManageParameters.ReturnTypes.NumField1)
    End Function

    ''' <summary>A stock row of product 31 of principal 3 in warehouse 4; returns its ID.</summary>
    Friend Shared Function AddStockRow(ByVal typConnection As clsConnectionVars) As Long
        ' Principal 3, product 31 and warehouse 4 match NewCustomerOrder, so an order's commitment
        ' lands on this row; 500 on hand covers the 60 units an order needs.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (3, 31, 4, 500)"))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>The carton (a UOM parameter) of product 31, 12 stock units; returns its ProdAltUOM ID.</summary>
    Friend Shared Function AddCartonUOM(ByVal typConnection As clsConnectionVars) As Long
        ' The Param ID of the carton must be read on the very next line, before the ProdAltUOM
        ' insert replaces Identity.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UOM', 'CTN', 'Carton')"))
        ' ConversionQty 12 makes one carton 12 stock units of product 31.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) VALUES (31, @UOMID, 'Carton', 12)", New Hashtable From {{"@UOMID", typConnection.dbcConnector.Identity}}))
        ' Identity is now the ProdAltUOM row's ID, which order lines use as their ProductUOMID.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A new order of principal 3 for customer 12 from warehouse 4 with one line of product 31: 5 cartons of 12.</summary>
    Friend Shared Function NewCustomerOrder(ByVal lStatusID As Long, ByVal lCartonID As Long) As cls_CustomerOrder
        ' Principal 3, customer 12 and warehouse 4 tie the order to the stock row and to the
        ' suburb lookups; the destination address is why callers connect without geocoding.
        Dim typOrder As New cls_CustomerOrder With {.OrderDate = New Date(2026, 7, 1), .PrincipalID = 3, .CustomerID = 12, .CustomerReference = "PO-900", .WarehouseID = 4, .OperationalStatusID = lStatusID,
                                                    .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        ' The line is ordered in cartons, so its stock quantity is 5 × 12 = 60.
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = 31, .QtyOrdered = 5, .ProductUOMID = lCartonID})
        Return typOrder
    End Function

    <Fact>
    Public Sub SavedCustomerOrderIsNumberedAndCommitsItsStock()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lStockID As Long = AddStockRow(typConnection)
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), AddCartonUOM(typConnection))

        ' InsertCustomerOrder returns the new order number and sets typOrder.ID, which the queries
        ' below use.
        Dim sOrderNo As String = clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection)
        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [CustomerOrderID], [SOHQuantity] FROM [CustomerOrderLine]")

        ' The first order is numbered CO000001, a prefix and a six-digit count.
        Assert.Equal("CO000001", sOrderNo)
        Assert.Equal("CO000001", typConnection.dbcConnector.GetDataSet("SELECT [OrderNo] FROM [CustomerOrder] WHERE [ID] = " & typOrder.ID).Tables(0).Rows(0)(0).ToString())
        Assert.Equal(1, dtsLines.Tables(0).Rows.Count)
        ' The line is saved under the order's new ID.
        Assert.Equal(typOrder.ID, CLng(dtsLines.Tables(0).Rows(0)("CustomerOrderID")))
        ' The line's stock quantity is 5 cartons × 12 = 60.
        Assert.Equal(60D, CDec(dtsLines.Tables(0).Rows(0)("SOHQuantity")))
        ' The line's stock quantity is committed against the product of the principal in its warehouse.
        Assert.Equal(60D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CommittedQty] FROM [WMS_ProdWH] WHERE [ID] = " & lStockID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UpdatedCustomerOrderMovesItsCommitmentToTheNewQuantity()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lStockID As Long = AddStockRow(typConnection)
        ' Both status IDs are looked up before the order is saved, so the update can switch from
        ' one to the other.
        Dim lEnteredID As Long = OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered)
        Dim lConfirmedID As Long = OrderStatus(typConnection, eCustOrdPhysicalStatus.Confirmed)
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(lEnteredID, AddCartonUOM(typConnection))
        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        ' The full read brings back the order with its lines, which the update then compares with
        ' what is saved.
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrderAllDetails(typOrder.ID, typConnection)
        typRead.OperationalStatusID = lConfirmedID
        ' 2 cartons × 12 gives the 24 stock units asserted below.
        typRead.CustomerOrderLines(0).QtyOrdered = 2
        Assert.True(clsCustomerOrder.UpdateCustomerOrder(typRead, False, False, typConnection))
        ' The old commitment of 60 is rolled back and the new line's 24 stock units committed in its place.
        Assert.Equal(24D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CommittedQty] FROM [WMS_ProdWH] WHERE [ID] = " & lStockID).Tables(0).Rows(0)(0)))
        Assert.Equal(24D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQuantity] FROM [CustomerOrderLine]").Tables(0).Rows.Cast(Of DataRow).Single()(0)))
        ' Reading the order back shows the new status was saved and the order number kept.
        Dim typSaved As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, True)
        Assert.Equal(lConfirmedID, typSaved.OperationalStatusID)
        Assert.Equal("CO000001", typSaved.OrderNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DeletedLineIsRemovedAndReleasesItsCommitment()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lStockID As Long = AddStockRow(typConnection)
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), AddCartonUOM(typConnection))
        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrderAllDetails(typOrder.ID, typConnection)
        ' The line is only flagged _IsDeleted and stays in the list; UpdateCustomerOrder removes
        ' it from the database.
        typRead.CustomerOrderLines(0)._IsDeleted = True
        Assert.True(clsCustomerOrder.UpdateCustomerOrder(typRead, False, False, typConnection))

        ' No line rows remain for the order.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [CustomerOrderLine]").Tables(0).Rows.Count)
        ' The 60 units committed at insert are released, leaving 0 committed.
        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CommittedQty] FROM [WMS_ProdWH] WHERE [ID] = " & lStockID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrderSavedWithTheCarrierTabKeepsItsShipmentDetails()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        ' The same stock row as the other order tests, for the line to commit against.
        AddStockRow(typConnection)
        ' The carrier tab is on: the order's packages for the carrier are saved with it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'SHOW_CARRIER_TAB', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
        ' The PLT package type parameter; its ID is what the shipment detail stores.
        Dim lPalletID As Long = TestDatabase.AddParam(typConnection, "PACKAGE_TYPE", "PLT", 0)
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), AddCartonUOM(typConnection))
        ' The values agree with one another: 2 × 120.5 = 241 kg in total, and 2 × 1.2 × 1 × 1.5 =
        ' 3.6 volume.
        typOrder.CustomerOrderShipmentDetails.Add(New cls_CustomerOrderShipmentDetail With {.Qty = 2, .PackageTypeID = lPalletID, .PackageWeight = 120.5D, .TotalWeight = 241D, .Length = 1.2D, .Width = 1D, .Height = 1.5D, .Volume = 3.6D})

        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, True)
        ' Shipment details are loaded into typRead by this separate call, which returns True when
        ' it succeeds.
        Assert.True(clsCustomerOrder.GetOrderShipmentDetails(typRead, typConnection))

        ' Single also proves exactly one detail row was saved.
        Dim typDetail As cls_CustomerOrderShipmentDetail = typRead.CustomerOrderShipmentDetails.Single()
        Assert.Equal(2, typDetail.Qty)
        Assert.Equal(lPalletID, typDetail.PackageTypeID)
        Assert.Equal(241D, typDetail.TotalWeight)
        Assert.Equal(3.6D, typDetail.Volume)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ImportExceptionsOfAnOrderAreKeptUntilCleared()
        ' A plain connection is enough, as no order with an address is saved here.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two exception types, so the address check below can be told apart from the general one.
        Dim lAddressTypeID As Long = TestDatabase.AddParam(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", "RECEIVER_ADDRESS_EXCEPTION", 0)
        Dim lProductTypeID As Long = TestDatabase.AddParam(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", "PRODUCT_EXCEPTION", 0)
        ' Only the order ID is set; the exceptions are saved under ID 7 without an order row being
        ' inserted.
        Dim typOrder As New cls_CustomerOrder With {.ID = 7}
        typOrder.CustomerOrderImportExceptions.Add(New cls_CustomerOrderImportExceptions With {.RawDataLine = "7;;Harbour", .ErrorMessage = "Street missing", .FileName = "orders.csv", .LogWhen = New Date(2026, 7, 1), .CustomerOrderImportExceptionTypeID = lAddressTypeID})
        typOrder.CustomerOrderImportExceptions.Add(New cls_CustomerOrderImportExceptions With {.RawDataLine = "7;X9", .ErrorMessage = "Unknown product", .FileName = "orders.csv", .LogWhen = New Date(2026, 7, 1), .CustomerOrderImportExceptionTypeID = lProductTypeID})

        ' Both exceptions are saved under order 7.
        clsCustomerOrderImportException.SaveCustomerOrderImportExceptions(typOrder, typConnection)

        Assert.True(clsCustomerOrderImportException.IsExistExceptions(7, typConnection))
        Assert.True(clsCustomerOrderImportException.IsExistAddressExceptions(7, typConnection))
        ' Order 8 has none, so the check is limited to the given order.
        Assert.False(clsCustomerOrderImportException.IsExistExceptions(8, typConnection))
        Dim typRead As New cls_CustomerOrder With {.ID = 7}
        ' Fills typRead's list from the rows saved under ID 7.
        clsCustomerOrderImportException.PopulateAllCustomerOrderImportExceptions(typConnection, typRead)
        ' The messages are sorted because the read order is not part of what is checked.
        Assert.Equal({"Street missing", "Unknown product"}, typRead.CustomerOrderImportExceptions.Select(Function(e) e.ErrorMessage).OrderBy(Function(m) m).ToArray())
        ' Once cleared the order has none outstanding.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsCustomerOrderImportException.GetSQL_Update_CustomerOrderImportExceptions_ClearAllByCustomerOrderID(7, typConnection)))
        ' The GetSQL call only builds the statement; running it through ExecSQL is what clears the
        ' rows, so both checks now return False.
        Assert.False(clsCustomerOrderImportException.IsExistExceptions(7, typConnection))
        Assert.False(clsCustomerOrderImportException.IsExistAddressExceptions(7, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ExtraChargeIsSavedOnTheOrderAndReadBackWithItsCode()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        AddStockRow(typConnection)
        ' SERVICE_CODE parameter PALLET; its ID goes in ChargeID and its Code comes back as
        ' _ChargeCode.
        Dim lServiceID As Long = TestDatabase.AddParam(typConnection, "SERVICE_CODE", "PALLET", 0)
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), AddCartonUOM(typConnection))
        ' The charges are set as a whole array; quantity 2 at rate 15 gives the total of 30.
        typOrder.CustomerOrderExtraCharges = {New cls_CustomerOrderExtraCharges With {.ChargeID = lServiceID, .ChargeQuantity = 2, .ChargeRate = 15, .ChargeTotal = 30, .Description = "Pallet handling", .ManualOverride = DBConnector.YesNoType.Yes}}

        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        Dim typRead As New cls_CustomerOrder With {.ID = typOrder.ID}
        ' Fills typRead's charges from the rows saved with the order.
        clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typRead, typConnection)
        Dim typReadCharge As cls_CustomerOrderExtraCharges = typRead.CustomerOrderExtraCharges.Single()
        ' _ChargeCode is read back as the Code of the parameter stored as ChargeID.
        Assert.Equal("PALLET", typReadCharge._ChargeCode)
        Assert.Equal(2D, typReadCharge.ChargeQuantity)
        Assert.Equal(30D, typReadCharge.ChargeTotal)
        Assert.Equal(DBConnector.YesNoType.Yes, typReadCharge.ManualOverride)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PackagedStockGoesWithTheOrderAndIsReservedForIt()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        AddStockRow(typConnection)
        ' The package is in warehouse 4, the order's warehouse.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [WarehouseID]) VALUES ('PAL0001', 4)"))
        Dim lPackageID As Long = typConnection.dbcConnector.Identity
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), AddCartonUOM(typConnection))
        ' The package is linked to the order through PackageLines and saved with it.
        typOrder.PackageLines.Add(New cls_CustomerOrderPackage With {.PackageID = lPackageID})

        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        ' GetCustomerOrderPackage returns the packages of the order ID; exactly one, the one
        ' linked above.
        Assert.Equal(lPackageID, clsCustomerOrderPackage.GetCustomerOrderPackage(typOrder.ID, typConnection).Single().PackageID)
        ' Saving the order marked the package reserved, with IsReserved set to 1.
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataSet("SELECT [IsReserved] FROM [WMS_Package] WHERE [ID] = @ID", New Hashtable From {{"@ID", lPackageID}}).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TwoLinesOfOneProductShareItsPickableStock()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        AddStockRow(typConnection)
        ' An active bin in warehouse 4; its Identity is used as BinLocationID in the next insert.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Active]) VALUES (4, 'A-01', 1)"))
        ' 120 stock units, 10 cartons, can be picked.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (3, 31, 4, @BinID, 120)", New Hashtable From {{"@BinID", typConnection.dbcConnector.Identity}}))
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), AddCartonUOM(typConnection))
        ' Each line asks for 6 cartons = 72 units, 144 in all against the 120 in the bin.
        typOrder.CustomerOrderLines(0).QtyOrdered = 6
        ' The second line uses the same carton UOM as the first.
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "2", .ProductID = 31, .QtyOrdered = 6, .ProductUOMID = typOrder.CustomerOrderLines(0).ProductUOMID})

        ' Allocates the pickable stock to the lines of the order object and sets their short-stock
        ' flags.
        Assert.True(clsCustomerOrder.PopulateAllocationsAndStatus(typOrder, typConnection))

        ' The first line gets its 6 cartons and the second the 4 left.
        Assert.Equal({72D, 48D}, typOrder.CustomerOrderLines.Select(Function(l) CDec(l.SOHQtyAllocated)).ToArray())
        Assert.Equal({DBConnector.YesNoType.No, DBConnector.YesNoType.Yes}, typOrder.CustomerOrderLines.Select(Function(l) l.ShortStockFlag).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrderTotalsWithCentsAreSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        AddStockRow(typConnection)
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), AddCartonUOM(typConnection))
        ' Both totals have a fractional part; under de-DE they format as 12,5 and 13,75.
        typOrder.SubTotal = 12.5
        typOrder.TotalAmount = 13.75
        ' The current culture is kept so the Finally block restores it even when the insert
        ' throws.
        Dim ciCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Only the insert runs under a culture whose decimal separator is a comma.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ciCulture
        End Try

        ' The total is read back after the culture is restored; 13.75 shows the fraction was saved
        ' intact.
        Assert.Equal(13.75D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [TotalAmount] FROM [CustomerOrder] WHERE [ID] = " & typOrder.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockShippedBeyondItsProductBatchGoesOutOnASecondDespatchTransaction()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The order exists only in memory; nothing is inserted before the transactions are built.
        Dim typOrder As New cls_CustomerOrder With {.ID = 7, .PrincipalID = 3, .WarehouseID = 4}
        Dim typLine As New cls_CustomerOrderLine With {.ProductID = 31, .QtyShipped = 30}
        ' The line shipped 30 stock units in one batch detail row.
        typLine.BatchDetailLines.Add(New cls_CustomerOrderBatchDetail With {.QtyShipped = 30, .SOHQtyShipped = 30})
        ' Batch B1 holds only 20 of the 30 shipped.
        typLine.ProductBatches.Add(New cls_WMS_ProductBatch With {.SerialBatch = "B1", .Quantity = 20})
        typOrder.CustomerOrderLines.Add(typLine)

        ' Builds the stock transactions of the order's shipped lines.
        Dim lstTrans As List(Of cls_WMS_StockTransaction) = clsCustomerOrderLine.PopulateStockTransactions(typOrder, False, typConnection)

        ' 20 leave from batch B1 and the other 10 without a batch, both as stock going out.
        Assert.Equal({-20.0, -10.0}, lstTrans.Select(Function(t) t.Qty).ToArray())
        ' TransactionQty carries the same signs and amounts as Qty: 20 from B1 and the 30 − 20 =
        ' 10 left with no batch.
        Assert.Equal({-20.0, -10.0}, lstTrans.Select(Function(t) t.TransactionQty).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DespatchDocketIsSavedAsAPdf()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        AddStockRow(typConnection)
        Dim typOrder As cls_CustomerOrder = NewCustomerOrder(OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), AddCartonUOM(typConnection))
        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        ' A GUID in the file name keeps each run's temporary PDF apart from others.
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "docket" & Guid.NewGuid().ToString("N") & ".pdf")

        ' The named argument sPDFOutputPath sends the docket to that file.
        clsCustomerOrderPickSlip.PrintDespatchDocket(typOrder.ID, typConnection, sPDFOutputPath:=sFile)

        ' An empty history shows printing reported no error before the page itself is checked.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The shipped layout puts the order number alone at the top right of the docket.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFile)(0), 150, 10, 50, 7))
        IO.File.Delete(sFile)
    End Sub

End Class
