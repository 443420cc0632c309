''' <summary>Orders and purchasing jobs: purchase order and purchase credit details (extra charges, batches), cost updates, sales order lines and pick bins, customer order shipments, the order status lookups and the POS screen items, on the stand-in database.</summary>
Public Class OrderJobsTests

    ''' <summary>Runs an INSERT with its parameters and returns the new row's ID.</summary>
    Private Shared Function Insert(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal colValues As Hashtable) As Long
        ' A failed statement fails the test here, before Identity is read. Identity is read
        ' straight after on the same connector, so it is the key of this insert. Callers with no
        ' parameters pass Nothing for colValues.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colValues))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A Param row of the given kind; returns its ID.</summary>
    Private Shared Function AddCode(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sCode As String, ByVal sDescription As String) As Long
        ' Binds the kind, code and description by name and returns the new Param row's key, in the
        ' same way as Insert.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES (@Param, @Code, @Description)", New Hashtable From {{"@Param", sParam}, {"@Code", sCode}, {"@Description", sDescription}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>Empties the parameter views that these lookup classes keep in Shared fields for the life of the process, so they load from this test's database.</summary>
    Private Shared Sub ClearLookupCaches(ByVal ParamArray tLookups() As Type)
        ' Each given type is searched separately. Other types' caches are left alone, so every
        ' lookup class a test touches must be listed.
        For Each tLookup As Type In tLookups
            ' Only private or friend Shared fields declared exactly as DataView are matched,
            ' because "Is" compares the exact type. Instance fields and fields of any other type
            ' keep their values.
            For Each fldCache As Reflection.FieldInfo In tLookup.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Where(Function(f) f.FieldType Is GetType(DataView))
                ' Nothing is passed as the target because the fields are Shared. Afterwards each
                ' matched field is empty until its class fills it again.
                fldCache.SetValue(Nothing, Nothing)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Purchase order extra charges: a freight charge saved with the order is read back with its
    ''' code and comment, and a second save replaces the stored charge rather than adding one beside
    ''' it.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrderChargesAreSavedReadBackWithTheirCodeAndReplacedOnUpdate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        ' Seeds a product and its unit of measure with the figure 12. The unit ID is returned and
        ' lProductID is handed over to receive the product. The batch test below shows what 12
        ' does: 2 credited units come out as 24.
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        ' The FRT row's ID is what a charge stores; the code itself is only looked up on read.
        Dim lFreightID As Long = AddCode(typConnection, "PURCHASE_EXTRA_CHARGE", "FRT", "Freight")
        Dim typOrder As cls_PurchaseOrder = PurchasingTests.NewOrder(typConnection, lProductID, lUOMID)
        typOrder.PurchaseOrderExtraCharges = {New cls_PurchaseOrderExtraCharges With {.ChargeID = lFreightID, .ChargeQuantity = 1, .ChargeTotal = 15, .LocalChargeTotal = 15, .Comment = "Courier"}}
        ' A non-empty result counts as a successful insert. The later calls use typOrder.ID, so
        ' the insert must leave the new key on the object.
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))

        Dim typRead As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(typOrder.ID, typConnection)
        ' Single() fails on zero charges and on two or more, so this also proves the save stored
        ' exactly one row.
        Dim typCharge As cls_PurchaseOrderExtraCharges = typRead.PurchaseOrderExtraCharges.Single()
        ' Only ChargeID was given on insert, so _ChargeCode is filled in on read from the Param
        ' row added above.
        Assert.Equal("FRT", typCharge._ChargeCode)
        Assert.Equal("Courier", typCharge.Comment)
        ' The third argument is xUnit's precision, so both values are compared rounded to 2
        ' decimal places.
        Assert.Equal(15, typCharge.ChargeTotal, 2)

        ' Saving again replaces the order's charges with the ones it now holds.
        typCharge.ChargeTotal = 20
        ' Copying StatusID into _OrigStatusID makes the read copy present its status as unchanged
        ' before it is saved.
        typRead._OrigStatusID = typRead.StatusID
        Assert.True(clsPurchaseOrder.UpdatePurchaseOrder(typRead, False, typConnection))
        ' Reading again and taking Single() shows the 20 replaced the 15. The old charge was not
        ' kept alongside the new one.
        Assert.Equal(20, clsPurchaseOrder.GetPurchaseOrderDetails(typOrder.ID, typConnection).PurchaseOrderExtraCharges.Single().ChargeTotal, 2)
        ' An empty history means no message was raised to the handler at any point in the test.
        ' Every test ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Cost update extra charges are saved against their update. A later save updates, drops or
    ''' adds rows to match the list. Invoice lookups find an invoice held by another open update,
    ''' but not by the asking update itself or by a cancelled one.
    ''' </summary>
    <Fact>
    Public Sub CostUpdateChargesAreKeptChangedOrDroppedAndAnInvoiceInAnotherOpenUpdateIsFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCancelledID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST_UPDATE_STATUS", "CAN", 3)
        Dim lOpenID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST_UPDATE_STATUS", "ENT", 1)
        Dim lUpdateIDs As New List(Of Long)
        ' Three updates are created in array order. lUpdateIDs(0) and (1) are open and
        ' lUpdateIDs(2) is cancelled.
        For Each lStatusID As Long In {lOpenID, lOpenID, lCancelledID}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrderCostUpdate] ([UpdateNo], [StatusID]) VALUES ('CU', @StatusID)", New Hashtable From {{"@StatusID", lStatusID}}))
            lUpdateIDs.Add(typConnection.dbcConnector.Identity)
        Next
        ' The invoice has only a number. INV-77 is the text expected back from
        ' AreInvoicesInCostUpdate.
        Dim lInvoiceID As Long = Insert(typConnection, "INSERT INTO [FMS_CreditorInvoice] ([InvoiceNo]) VALUES ('INV-77')", Nothing)
        Dim typUpdate As New cls_PurchaseOrderCostUpdate With {.ID = lUpdateIDs(0)}
        ' Both charges use the same invoice, with charge IDs 5 and 6 and amounts 40 and 12.
        typUpdate.ExtraCharges.Add(New cls_PurchaseOrderCostUpdateExtraCharges With {.CreditorInvoiceID = lInvoiceID, .ExtraChargeID = 5, .ChargeAmount = 40})
        typUpdate.ExtraCharges.Add(New cls_PurchaseOrderCostUpdateExtraCharges With {.CreditorInvoiceID = lInvoiceID, .ExtraChargeID = 6, .ChargeAmount = 12})
        Assert.True(clsPurchaseOrderCostUpdateExtraCharges.SavePurchaseOrderCostUpdateExtraCharges(typUpdate, typConnection))

        ' Read back, the first charge is changed and kept, the second dropped and a third added.
        Dim sSelect As String = clsPurchaseOrderCostUpdateExtraCharges.GetSQL_PurchaseOrderCostUpdateExtraCharges(typConnection, " WHERE [PurchaseOrderCostUpdateID] = " & typUpdate.ID & " ORDER BY [ID]")
        Dim dtvCharges As DataView = typConnection.dbcConnector.GetDataView(sSelect)
        ' Populating from the row gives an object that carries its database ID. That ID is what
        ' lets the next save match it to the stored row.
        Dim typKept As cls_PurchaseOrderCostUpdateExtraCharges = clsPurchaseOrderCostUpdateExtraCharges.Populate_PurchaseOrderCostUpdateExtraCharges(dtvCharges(0), typConnection)
        typKept.ChargeAmount = 45
        ' The new list holds the kept charge with its ID and a new charge 7 with no ID. Charge 6
        ' is left out, so the save must delete it.
        typUpdate.ExtraCharges = New List(Of cls_PurchaseOrderCostUpdateExtraCharges) From {typKept, New cls_PurchaseOrderCostUpdateExtraCharges With {.ExtraChargeID = 7, .ChargeAmount = 3}}
        Assert.True(clsPurchaseOrderCostUpdateExtraCharges.SavePurchaseOrderCostUpdateExtraCharges(typUpdate, typConnection))
        dtvCharges = typConnection.dbcConnector.GetDataView(sSelect)
        ' Expected rows: charge 5 now at 45 and charge 7 at 3. Charge 6 is gone, which proves the
        ' save removes rows missing from the list.
        Assert.Equal({"5:45", "7:3"}, dtvCharges.Cast(Of DataRowView).Select(Function(r) CLng(r("ExtraChargeID")) & ":" & CDec(r("ChargeAmount"))).ToArray())
        ' The same ID shows charge 5 was updated in place and not deleted and inserted again.
        Assert.Equal(typKept.ID, CLng(dtvCharges(0)("ID")))

        ' The invoice is taken in the first update: the second may not take it too; a cancelled update holds nothing.
        Assert.True(clsPurchaseOrderCostUpdateExtraCharges.IsInvoiceInCostUpdate(lInvoiceID, lUpdateIDs(1), typConnection))
        ' Asked from update 0, which holds the invoice itself, the answer is False: the asking
        ' update is left out of the search.
        Assert.False(clsPurchaseOrderCostUpdateExtraCharges.IsInvoiceInCostUpdate(lInvoiceID, lUpdateIDs(0), typConnection))
        ' sFound starts empty and is filled by the next call through its ByRef argument.
        Dim sFound As String = ""
        ' This is the list form of the check. It returns True if any listed invoice is held
        ' elsewhere and appends each one found to sFound.
        Assert.True(clsPurchaseOrderCostUpdateExtraCharges.AreInvoicesInCostUpdate(New List(Of Long) From {lInvoiceID}, lUpdateIDs(1), typConnection, sFound))
        ' One invoice found gives one new line followed by its number, so each number is prefixed
        ' with vbNewLine.
        Assert.Equal(vbNewLine & "INV-77", sFound)
        ' Every charge row is moved to the cancelled update, so only a cancelled update now holds
        ' the invoice.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [PurchaseOrderCostUpdateExtraCharges] SET [PurchaseOrderCostUpdateID] = @ID", New Hashtable From {{"@ID", lUpdateIDs(2)}}))
        ' With the invoice only in a cancelled update, an open update may take it again.
        Assert.False(clsPurchaseOrderCostUpdateExtraCharges.IsInvoiceInCostUpdate(lInvoiceID, lUpdateIDs(1), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Purchase credit batch details are saved and read back with stock-unit quantities and their
    ''' bin. A second save with a larger quantity leaves only the new figure committed or reserved
    ''' at the product, batch and bin levels, with one detail row.
    ''' </summary>
    <Fact>
    Public Sub PurchaseCreditBatchesReserveTheirBinAndCommitTheirBatchOnceAndAreReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        ' colStock is shared by the stock inserts and the final query. @BinID is added to it once
        ' the bin exists.
        Dim colStock As New Hashtable From {{"@ProductID", lProductID}}
        ' Warehouse 1 gets one bin. The three stock rows below hold 100 each at the product, batch
        ' B1 and batch-bin levels, under principal -1.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')"))
        colStock.Add("@BinID", typConnection.dbcConnector.Identity)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 1, 100)", colStock))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatch] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [SOHQty]) VALUES (-1, @ProductID, 1, 'B1', 100)", colStock))
        Dim lBatchBinID As Long = Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 1, 'B1', @BinID, 100)", colStock)
        ' The credit header is written by hand, so its Entered status ID is fetched first.
        Dim lEnteredID As Long = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Entered, typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [SupplierID], [WarehouseID], [PrincipalID], [StatusID]) VALUES ('PC0001', 7, 1, -1, @StatusID)", New Hashtable From {{"@StatusID", lEnteredID}}))
        ' The object mirrors the inserted header. The ID is taken from Identity, and _OrigStatusID
        ' equals StatusID, so the status reads as unchanged.
        Dim typCredit As New cls_PurchaseCredit With {.ID = typConnection.dbcConnector.Identity, .WarehouseID = 1, .PrincipalID = -1, .StatusID = lEnteredID, ._OrigStatusID = lEnteredID}
        typCredit.PurchaseCreditLines = {New cls_PurchaseCreditLine With {.LineNumber = "1", .ProductID = lProductID, .ProductUOMID = lUOMID, .QtyCredited = 2, .UnitCost = 2.5}}
        ' The detail points at the batch-bin row from the seeding and carries the same bin ID.
        ' This is the bin the save reserves against.
        typCredit.PurchaseCreditLines(0).BatchDetailLines.Add(New cls_PurchaseCreditBatchDetail With {.ProdWHBatchBinID = lBatchBinID, .SerialBatch = "B1", .QtyCredited = 2, ._BinLocationID = CLng(colStock("@BinID"))})
        ' Only the lines and their batch details are saved here; the header was inserted directly.
        Assert.True(clsPurchaseCreditLine.SavePurchaseCreditLines(typCredit, typConnection))

        Dim typRead As cls_PurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(typCredit.ID, typConnection)
        ' Batch details are loaded by this separate call, after the credit and its lines have been
        ' read.
        clsPurchaseCreditBatchDetail.PopulatePurchaseCreditBatchDetails(typRead, typConnection)
        Dim typBatch As cls_PurchaseCreditBatchDetail = typRead.PurchaseCreditLines.Single().BatchDetailLines.Single()
        Assert.Equal("B1", typBatch.SerialBatch)
        ' 24 = 2 credited units × 12, the figure passed to SeedProductUOM. The detail stores the
        ' quantity in stock units.
        Assert.Equal(24, typBatch.SOHQtyCredited, 2)
        Assert.Equal(CLng(colStock("@BinID")), typBatch._BinLocationID)

        ' Saved again with 3 cartons, the credit's earlier quantities are taken off before the new ones are put on.
        typRead.PurchaseCreditLines(0).QtyCredited = 3
        typBatch.QtyCredited = 3
        Assert.True(clsPurchaseCreditLine.SavePurchaseCreditLines(typRead, typConnection))
        ' Each scalar subquery reads one row for the product: committed at product and batch
        ' level, reserved at bin level, plus the count of detail rows. This assumes a single stock
        ' row per level.
        Dim sStock As String = "SELECT (SELECT [CommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = @ProductID) AS [Product], (SELECT [CommittedQty] FROM [WMS_ProdWHBatch] WHERE [ProductID] = @ProductID) AS [Batch], (SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = @ProductID) AS [Bin], (SELECT COUNT(*) FROM [PurchaseCreditBatchDetail]) AS [Details]"
        Dim drStock As DataRow = typConnection.dbcConnector.GetDataSet(sStock, colStock).Tables(0).Rows(0)
        ' 36 = 3 × 12 at every level. Had the earlier 24 been kept, the figures would be 60.
        ' Details = 1 shows the detail was not duplicated.
        Assert.Equal({36D, 36D, 36D, 1D}, {CDec(drStock("Product")), CDec(drStock("Batch")), CDec(drStock("Bin")), CDec(drStock("Details"))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Shipment package labels for a customer order are saved and replaced, and the order's
    ''' shipment totals add up its package rows.
    ''' </summary>
    <Fact>
    Public Sub ShipmentLabelsOfACustomerOrderAreReplacedAndItsShipmentIsTotalled()
        ' The order tests' helpers seed the stock row, the order status and the carton unit this
        ' order needs.
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        CustomerOrderTests.AddStockRow(typConnection)
        ' The SHOW_CARRIER_TAB preference is set to Yes before any shipment detail is saved.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'SHOW_CARRIER_TAB', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
        ' A pallet, of no commodity (NumField8).
        Dim lPalletID As Long = Insert(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField8]) VALUES ('PACKAGE_TYPE', 'PLT', 'Pallet', 0)", Nothing)
        ' The order is built in Entered status with the carton unit returned by AddCartonUOM.
        Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), CustomerOrderTests.AddCartonUOM(typConnection))
        ' 2 pallets of 120.5 give the TotalWeight of 241, with a volume of 3.6.
        typOrder.CustomerOrderShipmentDetails.Add(New cls_CustomerOrderShipmentDetail With {.Qty = 2, .PackageTypeID = lPalletID, .PackageWeight = 120.5D, .TotalWeight = 241D, .Volume = 3.6D})
        ' A single 30 pallet with a volume of 0.4.
        typOrder.CustomerOrderShipmentDetails.Add(New cls_CustomerOrderShipmentDetail With {.Qty = 1, .PackageTypeID = lPalletID, .PackageWeight = 30D, .TotalWeight = 30D, .Volume = 0.4D})
        ' The order is inserted as a WMS system order. A non-empty result counts as success.
        Assert.NotEqual("", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        ' The order is read back, and GetOrderShipmentDetails fills its shipment details so that
        ' they carry their saved IDs.
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, True)
        Assert.True(clsCustomerOrder.GetOrderShipmentDetails(typRead, typConnection))

        ' The first package gets a label for each of its two pallets; saved again with one, its labels are replaced.
        Dim typDetail As cls_CustomerOrderShipmentDetail = typRead.CustomerOrderShipmentDetails(0)
        ' Item numbers 1 and 2 get barcodes SSCC0001 and SSCC0002. Each label points back to its
        ' detail object.
        For iItem As Integer = 1 To 2
            typDetail._CustomerOrderShipmentDetailLabels.Add(New cls_CustomerOrderShipmentDetailLabel With {.ItemNo = iItem, .Barcode = "SSCC000" & iItem, ._CustomerOrderShipmentDetail = typDetail})
        Next
        Assert.True(clsCustomerOrderShipmentDetail.SaveOrderShipmentDetailLabels(typRead, typConnection))
        ' The labels come back in item order with both barcodes, read through the detail's own ID.
        Assert.Equal({"SSCC0001", "SSCC0002"}, clsCustomerOrderShipmentDetail.GetOrderShipmentDetail(typDetail.ID, typConnection)._CustomerOrderShipmentDetailLabels.Select(Function(l) l.Barcode).ToArray())
        ' Item 1 is dropped from the list. The save after it must delete that stored label, not
        ' just add new ones.
        typDetail._CustomerOrderShipmentDetailLabels.RemoveAt(0)
        Assert.True(clsCustomerOrderShipmentDetail.SaveOrderShipmentDetailLabels(typRead, typConnection))
        ' Only item 2 remains, so the second save replaced the first set of labels.
        Assert.Equal(2, clsCustomerOrderShipmentDetail.GetOrderShipmentDetail(typDetail.ID, typConnection)._CustomerOrderShipmentDetailLabels.Single().ItemNo)

        ' PackageWeight 120.5 + 30 = 150.5: the per-package weights are summed without multiplying
        ' by Qty. TotalWeight 241 + 30 = 271 and volume 3.6 + 0.4 = 4.
        Dim typTotals As cls_CustomerOrderShipmentTotals = clsCustomerOrderShipmentDetail.GetShipmentTotals(ReferenceType.CUSTOMERORDER, typOrder.ID, typConnection)
        Assert.Equal({150.5D, 271D, 4D}, {typTotals.PackageWeight, typTotals.TotalWeight, typTotals.TotalVolume})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The shipment details are saved again inside a transaction, and the label is saved
    ''' afterwards. The label must still be read back under the order's single detail.
    ''' </summary>
    <Fact>
    Public Sub ShipmentLabelsSavedAfterTheirDetailsStayWithThem()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        CustomerOrderTests.AddStockRow(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'SHOW_CARRIER_TAB', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
        Dim lPalletID As Long = Insert(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField8]) VALUES ('PACKAGE_TYPE', 'PLT', 'Pallet', 0)", Nothing)
        Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), CustomerOrderTests.AddCartonUOM(typConnection))
        typOrder.CustomerOrderShipmentDetails.Add(New cls_CustomerOrderShipmentDetail With {.Qty = 1, .PackageTypeID = lPalletID, .PackageWeight = 30D, .TotalWeight = 30D, .Volume = 0.4D})
        Assert.NotEqual("", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, True)
        Assert.True(clsCustomerOrder.GetOrderShipmentDetails(typRead, typConnection))
        Dim typDetail As cls_CustomerOrderShipmentDetail = typRead.CustomerOrderShipmentDetails(0)
        ' The label refers to its detail object, not to a stored ID. The save that follows has to
        ' resolve it to the detail row as it stands after the details were saved again.
        typDetail._CustomerOrderShipmentDetailLabels.Add(New cls_CustomerOrderShipmentDetailLabel With {.ItemNo = 1, .Barcode = "SSCC0001", ._CustomerOrderShipmentDetail = typDetail})

        ' The order's details are saved, then their labels.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsCustomerOrderShipmentDetail.SaveOrderShipmentDetails(typRead, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        Assert.True(clsCustomerOrderShipmentDetail.SaveOrderShipmentDetailLabels(typRead, typConnection))

        Dim typAgain As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typOrder.ID, typConnection, True)
        Assert.True(clsCustomerOrder.GetOrderShipmentDetails(typAgain, typConnection))
        ' Nested Assert.Single demands exactly one detail and exactly one label, so the label was
        ' neither lost nor doubled.
        Assert.Equal("SSCC0001", Assert.Single(Assert.Single(typAgain.CustomerOrderShipmentDetails)._CustomerOrderShipmentDetailLabels).Barcode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Kit picking: a kit resolves to its component products and their bins. A short component
    ''' means nothing is picked at all. Pickable stock leaves out blocked bins, and negative picking
    ''' takes the quantity from one bin.
    ''' </summary>
    <Fact>
    Public Sub KitIsPickedAsItsComponentsFromTheirBinsOrNotAtAllWhenOneIsShort()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs As New Dictionary(Of String, Long)
        For Each sCode As String In {"KIT", "BOLT", "NUT"}
            ' Only KIT is flagged with IsKitProduct. All three products are active.
            lIDs(sCode) = Insert(typConnection, "INSERT INTO [Product] ([Code], [ShortDescription], [IsKitProduct], [Active]) VALUES (@Code, @Code, @Kit, 1)", New Hashtable From {{"@Code", sCode}, {"@Kit", If(sCode = "KIT", 1, 0)}})
        Next
        ' A kit of 3 bolts and a nut, picked as its parts.
        For Each kv In {New KeyValuePair(Of String, Decimal)("BOLT", 3), New KeyValuePair(Of String, Decimal)("NUT", 1)}
            ' As written here, ProductID holds the kit and KitProductID holds the part, with
            ' KitQuantity giving how many of that part go into one kit.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdKitProd] ([ProductID], [KitProductID], [KitQuantity]) VALUES (@KitID, @PartID, @Qty)", New Hashtable From {{"@KitID", lIDs("KIT")}, {"@PartID", lIDs(kv.Key)}, {"@Qty", kv.Value}}))
        Next
        ' Bins A and B are open; bin C's access rating blocks picking from it.
        Dim lBlockedID As Long = TestDatabase.AddParam(typConnection, "ACCESS_RATING", "BLOCKED", 0, 1)
        For Each sBin As String In {"A", "B", "C"}
            ' Bins A and B get access rating 0, and bin C gets the blocked rating. All three are
            ' active in warehouse 1.
            lIDs(sBin) = Insert(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description], [AccessRatingID], [Active]) VALUES (1, @Code, @Code, @Access, 1)", New Hashtable From {{"@Code", sBin}, {"@Access", If(sBin = "C", lBlockedID, 0)}})
        Next
        ' Bolts: 4 in A + 10 in B = 14. Nuts: 5 in A plus 7 in the blocked bin C, so only 5 can be
        ' picked.
        For Each sStock As String In {"BOLT A 4", "BOLT B 10", "NUT A 5", "NUT C 7"}
            Dim sPart() As String = sStock.Split(" "c)
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 1, @BinID, @Qty)", New Hashtable From {{"@ProductID", lIDs(sPart(0))}, {"@BinID", lIDs(sPart(1))}, {"@Qty", CDec(sPart(2))}}))
        Next

        ' The call asks for 2 kits in warehouse 1 with an empty ID list and a fresh reservations
        ' view. bShowErrors is False so no messages are raised.
        Dim dtsBins As DataSet = clsSalesOrderPickBin.GetPickBins_Kit(Today, New List(Of Long), lIDs("KIT"), 2, 1, clsSalesOrderPickBin.InitialiseReservationsView(typConnection), typConnection, bShowErrors:=False)
        ' Picked totals the SOHQty of the returned rows for one product, over however many bins
        ' they span.
        Dim Picked = Function(sCode As String) dtsBins.Tables(0).Rows.Cast(Of DataRow).Where(Function(r) CLng(r("ProductID")) = lIDs(sCode)).Sum(Function(r) CDec(r("SOHQty")))
        ' 6 = 2 kits × 3 bolts, and 2 = 2 kits × 1 nut.
        Assert.Equal(6D, Picked("BOLT"))
        Assert.Equal(2D, Picked("NUT"))
        ' Five kits need 15 bolts and only 14 are in stock: nothing is picked.
        Assert.Empty(clsSalesOrderPickBin.GetPickBins_Kit(Today, New List(Of Long), lIDs("KIT"), 5, 1, clsSalesOrderPickBin.InitialiseReservationsView(typConnection), typConnection, bShowErrors:=False).Tables(0).Rows)
        ' The nuts in the blocked bin can't be picked.
        Assert.Equal(5D, clsSalesOrderPickBin.GetTotalPickableSOH(lIDs("NUT"), 1, typConnection, -1))
        ' Picking below zero allowed, 3 bolts come from one bin that holds them; no other bin is added.
        Assert.Single(clsSalesOrderPickBin.GetPickBins(Today, New List(Of Long), lIDs("BOLT"), 3, 1, clsSalesOrderPickBin.InitialiseReservationsView(typConnection), typConnection, bPickNegative:=True).Tables(0).Rows)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Under a culture whose decimal separator is a comma, a quantity of 2.5 is still picked from
    ''' the one bin that holds the product.
    ''' </summary>
    <Fact>
    Public Sub AFractionalQuantityIsPickedFromItsBinWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long = Insert(typConnection, "INSERT INTO [Product] ([Code], [ShortDescription], [Active]) VALUES ('FLOUR', 'Flour', 1)", Nothing)
        Dim lBinID As Long = Insert(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description], [AccessRatingID], [Active]) VALUES (1, 'A', 'A', 0, 1)", Nothing)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 1, @BinID, 10)", New Hashtable From {{"@ProductID", lProductID}, {"@BinID", lBinID}}))
        Dim dtsBins As DataSet
        ' The thread's culture is saved first so that it can be put back later.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 2.5 formats as "2,5".
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            dtsBins = clsSalesOrderPickBin.GetPickBins(Today, New List(Of Long), lProductID, 2.5D, 1, clsSalesOrderPickBin.InitialiseReservationsView(typConnection), typConnection)
        Finally
            ' Restoring in Finally keeps de-DE from leaking into later tests on this thread, even
            ' if GetPickBins throws.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' Exactly one bin row comes back, the one seeded with 10, which covers the 2.5 asked for.
        Assert.Equal(lBinID, CLng(Assert.Single(dtsBins.Tables(0).Rows)("BinLocationID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Moving one sales line to another warehouse moves its commitment with it, while the other
    ''' line's commitment stays where it was.
    ''' </summary>
    <Fact>
    Public Sub LinesMovedToAnotherWarehouseTakeTheirCommitmentWithThem()
        Dim lCartonID, lEnteredID As Long
        ' The carton unit and Entered status IDs come back through the two variables declared
        ' above.
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        ' Warehouse 5 gets a stock row of 200 for product 31, so there is a row there to commit
        ' against.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, 31, 5, 200)"))
        ' Two lines, of 5 and 2 cartons. Both start in warehouse 4, as the check on the unmoved
        ' line shows.
        Dim typOrder As cls_SalesOrder = SalesOrderTests.NewSalesOrder(lEnteredID, lCartonID, 5, 2)
        Assert.NotEqual("", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))
        Dim lMovedLineID As Long = typOrder.SalesOrderLines(0).ID

        ' Only the first line's ID is passed, so only that line may move.
        clsSalesOrder.MoveSalesOrderLines(typOrder.ID, New List(Of Long) From {lMovedLineID}, 5, typConnection)

        ' Value reads the first column of the first row as a Decimal.
        Dim Value = Function(sSQL As String) CDec(typConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows(0)(0))
        Assert.Equal(5D, Value("SELECT [WarehouseID] FROM [SalesOrderLine] WHERE [ID] = " & lMovedLineID))
        Assert.Equal(4D, Value("SELECT [WarehouseID] FROM [SalesOrderLine] WHERE [ID] = " & typOrder.SalesOrderLines(1).ID))
        ' 5 cartons of 12 are now committed in warehouse 5, the other line's 2 still in warehouse 4.
        Assert.Equal(60D, Value("SELECT [CommittedQty] FROM [WMS_ProdWH] WHERE [WarehouseID] = 5"))
        Assert.Equal(24D, Value("SELECT [CommittedQty] FROM [WMS_ProdWH] WHERE [WarehouseID] = 4"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Status and type lookup classes translate between enum values, Param IDs, codes, descriptions
    ''' and flag tests. They are checked against this test's own Param rows after their cached views
    ''' are emptied.
    ''' </summary>
    <Fact>
    Public Sub OrderStatusAndTypeLookupsFindTheirParameterByNumberIDOrCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' These are the classes whose cached views could still hold rows from another test's
        ' database.
        Dim tLookups() As Type = {GetType(clsPurchaseCreditStatusVar), GetType(clsPurchaseCreditFinStatusVar), GetType(clsPurchaseCreditTypeVar), GetType(clsPurchaseOrderTypeVar), GetType(clsSalesPriceFieldVar), GetType(clsSalesOrderTypeVar), GetType(clsCustomerOrderPhysicalStatusVariables)}
        ' The caches are cleared before the first lookup, so each class loads from this
        ' connection. They are cleared again in Finally so later tests don't see this test's rows.
        ClearLookupCaches(tLookups)
        Try
            ' The generic lookup gives the expected ID for OrderDate, which is compared below with
            ' the class's own reverse lookup.
            Dim lPriceFieldID As Long = clsParamVar.GetID(typConnection, "SALES_PRICE_FIELD", eSalesPriceField.OrderDate, ManageParameters.ReturnTypes.NumField1)
            ' Sales order types: the default, the counter sales default, a made-to-order type that matches products, a unique-chassis type.
            Dim lTypeIDs As New Dictionary(Of String, Long)
            ' Each entry is a code followed by FlagField1 to FlagField5. STD sets flag 1, CS flag
            ' 4, MTO flags 2 and 3, and CHASSIS flag 5.
            For Each sType As String In {"STD 1 0 0 0 0", "CS 0 0 0 1 0", "MTO 0 1 1 0 0", "CHASSIS 0 0 0 0 1"}
                Dim sPart() As String = sType.Split(" "c)
                ' The five flags are written as integers, so each row sets only the flags its
                ' entry marks with 1.
                Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1], [FlagField2], [FlagField3], [FlagField4], [FlagField5]) VALUES ('SALES_ORDER_TYPE', @Code, @Code, @F1, @F2, @F3, @F4, @F5)",
                                                               New Hashtable From {{"@Code", sPart(0)}, {"@F1", CInt(sPart(1))}, {"@F2", CInt(sPart(2))}, {"@F3", CInt(sPart(3))}, {"@F4", CInt(sPart(4))}, {"@F5", CInt(sPart(5))}}))
                lTypeIDs(sPart(0)) = typConnection.dbcConnector.Identity
            Next

            ' STD is the only type with FlagField1 set, and CS the only one with FlagField4.
            Assert.Equal(lTypeIDs("STD"), clsSalesOrderTypeVar.GetDefaultID(typConnection))
            Assert.Equal(lTypeIDs("CS"), clsSalesOrderTypeVar.GetDefaultIDCounterSales(typConnection))
            Assert.Equal(lTypeIDs("MTO"), clsSalesOrderTypeVar.GetID(typConnection, "MTO"))
            ' GetCode and the flag tests below take the type ID as a string, hence CStr.
            Assert.Equal("CHASSIS", clsSalesOrderTypeVar.GetCode(typConnection, CStr(lTypeIDs("CHASSIS"))))
            ' Each flag test is paired with a type that lacks the flag, so a lookup that returns
            ' True for every type fails.
            Assert.Equal({True, False}, {clsSalesOrderTypeVar.UniqueChassisOrderType(typConnection, CStr(lTypeIDs("CHASSIS"))), clsSalesOrderTypeVar.UniqueChassisOrderType(typConnection, CStr(lTypeIDs("STD")))})
            Assert.Equal({True, False}, {clsSalesOrderTypeVar.MakeToOrderOrderType(typConnection, CStr(lTypeIDs("MTO"))), clsSalesOrderTypeVar.MakeToOrderOrderType(typConnection, CStr(lTypeIDs("STD")))})
            ' MTO sets two flags and answers True to both the make-to-order and the
            ' matching-product test. These asserts do not show which flag belongs to which test.
            Assert.Equal({True, False}, {clsSalesOrderTypeVar.MatchingProductSalesOrderType(typConnection, CStr(lTypeIDs("MTO"))), clsSalesOrderTypeVar.MatchingProductSalesOrderType(typConnection, CStr(lTypeIDs("CS")))})

            Assert.Equal("OrderDate", clsSalesPriceFieldVar.GetValue(eSalesPriceField.OrderDate, typConnection))
            ' The ID from the generic lookup maps back to the same enum member, so the two lookups
            ' agree.
            Assert.Equal(eSalesPriceField.OrderDate, clsSalesPriceFieldVar.GetEnumValue(lPriceFieldID, typConnection))

            ' Despatched, Entered, Priced, Invoiced, INDENT, SUNDRY and Picked are not added by
            ' this test, so they must already be in the database.
            Dim lDespatchedID As Long = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Despatched, typConnection)
            Assert.Equal(ePurchaseCreditStatus.Despatched, clsPurchaseCreditStatusVar.GetEnumValue(lDespatchedID, typConnection))
            ' This class's GetValue gives the description text.
            Assert.Equal("Entered", clsPurchaseCreditStatusVar.GetValue(ePurchaseCreditStatus.Entered, typConnection))
            ' For the financial status class, GetValue returns the ID as text, hence the CLng.
            Dim lPricedID As Long = CLng(clsPurchaseCreditFinStatusVar.GetValue(ePurchaseCreditFinStatus.Priced, typConnection))
            Assert.Equal(ePurchaseCreditFinStatus.Priced, clsPurchaseCreditFinStatusVar.GetEnumValue(lPricedID, typConnection))
            ' GetStatusID and GetEnumValue round-trip Invoiced.
            Assert.Equal(ePurchaseCreditFinStatus.Invoiced, clsPurchaseCreditFinStatusVar.GetEnumValue(clsPurchaseCreditFinStatusVar.GetStatusID(ePurchaseCreditFinStatus.Invoiced, typConnection), typConnection))

            Dim lIndentID As Long = clsPurchaseOrderTypeVar.GetID("INDENT", typConnection)
            Assert.Equal(ePurchaseOrderType.Indent, clsPurchaseOrderTypeVar.GetEnumValue(lIndentID, typConnection))
            ' The purchase order type's GetValue is also the row ID as text, so it is compared
            ' with the CStr of the ID found by code.
            Assert.Equal(CStr(clsPurchaseOrderTypeVar.GetID("SUNDRY", typConnection)), clsPurchaseOrderTypeVar.GetValue(ePurchaseOrderType.SundryOrder, typConnection))
            ' The credit type class takes a purchase order type enum and gives back the
            ' description.
            Assert.Equal("Stock transfer", clsPurchaseCreditTypeVar.GetValue(ePurchaseOrderType.StockTransfer, typConnection))

            Dim lPickedID As Long = CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Picked)
            Assert.Equal(lPickedID, clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection))
            Assert.Equal(eCustOrdPhysicalStatus.Picked, clsCustomerOrderPhysicalStatusVariables.GetEnumValue(lPickedID, typConnection))
            ' GetStatus returns whichever field the ReturnTypes argument names; here that is the
            ' description.
            Assert.Equal("Picked", clsCustomerOrderPhysicalStatusVariables.GetStatus(lPickedID, ManageParameters.ReturnTypes.Description, typConnection))
            ' The credit type lookup resolves the purchase order INDENT ID to the Indent member,
            ' so both classes read the same rows.
            Assert.Equal(ePurchaseOrderType.Indent, clsPurchaseCreditTypeVar.GetEnumValue(lIndentID, typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearLookupCaches(tLookups)
        End Try
    End Sub

    ''' <summary>
    ''' A POS label takes its position, size, colours, border and alignment from a designed WinForms
    ''' Label. A Text attribute set beforehand is kept, and the label is saved and read back as
    ''' attribute rows.
    ''' </summary>
    <Fact>
    Public Sub LabelTakesItsLayoutFromTheDesignedControlKeepingAttributesAlreadySet()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLabel As New cls_POSLabel(typConnection) With {.POSGroupID = 1, .Name = "lblTotal", .Description = "Total"}
        ' The Text attribute is set before the control is read, so the control's "Total" must not
        ' overwrite it.
        typLabel.UpdateAttribute("Text", "Grand total", 0)
        ' The Label sits in a Using block, so it is disposed once its attributes have been read.
        Using lblDesigned As New System.Windows.Forms.Label With {.Text = "Total", .Left = 5, .Top = 7, .Width = 120, .Height = 30, .BackColor = System.Drawing.Color.Red,
                                                                 .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle, .TextAlign = System.Drawing.ContentAlignment.MiddleRight}
            typLabel.GetAttributesFromNewObject(lblDesigned)
        End Using
        ' Save writes the label and its attributes and leaves the new ID on typLabel.
        typLabel.Save()

        Dim typRead As cls_POSLabel = clsPOSLabel.GetPOSLabel(typLabel.ID, typConnection)
        ' ReferenceTypeID comes from the label as read back. ToDictionary throws on a repeated
        ' attribute name, so each attribute must be stored once.
        Dim dicAttributes As Dictionary(Of String, String) = clsPOSAttribute.GetPOSAttributes("WHERE ReferenceID = " & typLabel.ID & " AND ReferenceTypeID = " & typRead.ReferenceTypeID, typConnection).ToDictionary(Function(a) a.AttributeName, Function(a) a.AttributeValue)
        ' Sizes are stored as plain numbers and the colour by name. BorderStyle.FixedSingle is
        ' stored as its enum value 1 and ContentAlignment.MiddleRight as 64.
        Assert.Equal({"120", "30", "5", "7", "Red", "1", "64"}, {"Width", "Height", "Left", "Top", "BackColor", "BorderStyle", "TextAlign"}.Select(Function(sName) dicAttributes(sName)).ToArray())
        ' The text set earlier survives; the control's "Total" was not taken.
        Assert.Equal("Grand total", dicAttributes("Text"))
        ' The font is stored as a pipe-separated value, and only its last field is checked.
        Assert.EndsWith("|0", dicAttributes("Font"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' An indent purchase order raised for a sales order links its line to the sales line. The link
    ''' check reports which of warehouse, line, product or quantity differs, and a link made with
    ''' quantity 0 clears the sales line's purchase line.
    ''' </summary>
    <Fact>
    Public Sub IndentOrderForASalesOrderIsLinkedToItsLineAndChecksOfALinkNameWhatDiffers()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        ' The sales order has one line of 5 cartons of product 31.
        Dim typSalesOrder As cls_SalesOrder = SalesOrderTests.NewSalesOrder(lEnteredID, lCartonID, 5)
        Assert.NotEqual("", clsSalesOrder.InsertSalesOrder(typSalesOrder, False, False, False, False, typConnection))
        Dim lSalesLineID As Long = typSalesOrder.SalesOrderLines(0).ID
        ' The INDENT type row is found by SQL, so it must already exist in the database.
        Dim lIndentID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'PURCHASE_ORDER_TYPE' AND [Code] = 'INDENT'").Tables(0).Rows(0)(0))
        ' Supplier 7, warehouse 4, and SalesOrderID pointing at the sales order. GetValue gives
        ' the Entered status ID as text.
        Dim typIndent As New cls_PurchaseOrder With {.SupplierID = 7, .WarehouseID = 4, .OrderDate = Today, .OrderTypeID = lIndentID, .SalesOrderID = typSalesOrder.ID, .StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}
        ' 5 cartons at 2 give the extended cost of 10, matching the sales line's product, unit and
        ' quantity.
        typIndent.PurchaseOrderLines = {New cls_PurchaseOrderLine With {.ProductID = 31, .ProductUOMID = lCartonID, .QtyOrdered = 5, .UnitCost = 2, .LineExtendedCost = 10, .LocalExtendedCost = 10}}

        ' Inserting the indent order is what writes the link into the sales line, as the next
        ' check shows.
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typIndent, False, typConnection))

        Dim lPurchaseLineID As Long = typIndent.PurchaseOrderLines(0).ID
        ' LinkedLine reads the sales line's PurchaseOrderLineID afresh each time it is called.
        Dim LinkedLine = Function() CLng(typConnection.dbcConnector.GetDataSet("SELECT [PurchaseOrderLineID] FROM [SalesOrderLine] WHERE [ID] = " & lSalesLineID).Tables(0).Rows(0)(0))
        Assert.Equal(lPurchaseLineID, LinkedLine())
        ' Called with False, the check returns an empty string when warehouse, purchase line,
        ' product and quantity all match the sales line. Otherwise it returns a code naming what
        ' differs.
        Dim Check = Function(lWarehouseID As Long, lLineID As Long, lProductID As Long, decQty As Decimal) clsSalesOrderLine.LinkPurchaseOrderToSalesOrderLine(typSalesOrder.ID, lWarehouseID, typIndent.ID, 0, lLineID, lProductID, decQty, False, typConnection)
        Assert.Equal("", Check(4, lPurchaseLineID, 31, 5))
        ' Warehouse 5 against the sales line's warehouse 4.
        Assert.Equal("WAREHOUSE", Check(5, lPurchaseLineID, 31, 5))
        ' Any line ID other than the one already linked gives LINKED_TO_OTHER.
        Assert.Equal("LINKED_TO_OTHER", Check(4, lPurchaseLineID + 1, 31, 5))
        ' 3 against the 5 ordered. The next case uses product 32 against 31.
        Assert.Equal("QUANTITY", Check(4, lPurchaseLineID, 31, 3))
        Assert.Equal("PRODUCT", Check(4, lPurchaseLineID, 32, 5))
        ' Linked with nothing ordered, the purchase line lets go of the sales line.
        clsSalesOrderLine.LinkPurchaseOrderToSalesOrderLine(typSalesOrder.ID, 4, typIndent.ID, 0, lPurchaseLineID, 31, 0, True, typConnection)
        ' 0L and not DBNull: the column is cleared to 0, which CLng reads without error.
        Assert.Equal(0L, LinkedLine())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A bulk slip's delivery runs are saved with it, replaced in full by a later save, and read
    ''' back by slip, by run row and as the slip's run codes.
    ''' </summary>
    <Fact>
    Public Sub BulkSlipDeliveryRunsAreReplacedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lRunIDs As New Dictionary(Of String, Long)
        ' Three active runs are added, keyed by code for the checks below.
        For Each sRun As String In {"NORTH", "EAST", "WEST"}
            lRunIDs(sRun) = Insert(typConnection, "INSERT INTO [DeliveryRun] ([Code], [Description], [Active]) VALUES (@Code, @Code, 1)", New Hashtable From {{"@Code", sRun}})
        Next
        Dim typSlip As New cls_SalesOrderBulkSlip With {.DateCreated = New Date(2026, 8, 3), .WarehouseID = 4, .DateWanted = New Date(2026, 8, 4)}
        typSlip.DeliveryRuns.Add(New cls_SalesOrderBulkSlipDelivRun With {.DeliveryRunID = lRunIDs("NORTH")})
        typSlip.DeliveryRuns.Add(New cls_SalesOrderBulkSlipDelivRun With {.DeliveryRunID = lRunIDs("EAST")})
        ' The slip is inserted with the NORTH and EAST runs.
        Assert.True(clsSalesOrderBulkSlip.InsertSalesOrderBulkSlip(typSlip, typConnection))

        ' The list is swapped for WEST alone. The save after it must remove NORTH and EAST.
        typSlip.DeliveryRuns = New List(Of cls_SalesOrderBulkSlipDelivRun) From {New cls_SalesOrderBulkSlipDelivRun With {.DeliveryRunID = lRunIDs("WEST")}}
        clsSalesOrderBulkSlipDelivRun.SaveDeliveryRuns(typSlip, typConnection)

        ' Single() proves both earlier runs were deleted.
        Dim typRun As cls_SalesOrderBulkSlipDelivRun = clsSalesOrderBulkSlipDelivRun.GetSalesBulkSlipDeliveryRuns(typSlip.ID, typConnection).Single()
        Assert.Equal(lRunIDs("WEST"), typRun.DeliveryRunID)
        ' The run row read by its own ID points back at the slip.
        Assert.Equal(typSlip.ID, clsSalesOrderBulkSlipDelivRun.GetSalesOrderBulkSlipDelivRun(typRun.ID, typConnection).SalesOrderBulkSlipID)
        ' With one run the codes text is just "WEST", with no separator.
        Assert.Equal("WEST", clsSalesOrderBulkSlip.GetSalesOrderBulkSlip(typSlip.ID, typConnection)._DeliveryRunCodes)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A quote saved again with a line marked deleted keeps only its other line.
    ''' </summary>
    <Fact>
    Public Sub QuoteSavedAgainLeavesOutTheLinesMarkedDeleted()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        ' NewOrder builds a quote with one line for the stocked product.
        Dim typQuote As cls_SalesOrder = SalesQuoteTests.NewOrder(SalesQuoteTests.AddStockedProduct(typConnection))
        Dim typFirst As cls_SalesOrderLine = typQuote.SalesOrderLines(0)
        ' The second line reuses the first line's unit and adds 1 unit of product 31 in warehouse
        ' 4 at 2.5.
        typQuote.SalesOrderLines = {typFirst, New cls_SalesOrderLine With {.LineNumber = "2", .ProductID = 31, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 1, .ProductUOMID = typFirst.ProductUOMID, .UnitPrice = 2.5, .LineExtension = 2.5}}
        Assert.NotEqual("", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))
        Dim typRead As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrderDetail(typQuote.ID, typConnection)
        ' Both lines are stored before the deletion is tried.
        Assert.Equal(2, typRead.SalesOrderLines.Length)

        ' Only the flag is set. The line stays in the array that is saved.
        typRead.SalesOrderLines.Single(Function(l) l.LineNumber = "1")._IsDeleted = True
        Assert.True(clsSalesOrder_Quote.UpdateSalesOrder(typRead, False, typConnection))

        Dim typLine As cls_SalesOrderLine = clsSalesOrderLine_Quote.GetSalesOrderLines(typQuote.ID, typConnection).Single()
        Assert.Equal("2", typLine.LineNumber)
        Assert.Equal(1, typLine.QtyOrdered, 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The bins to credit for a sales order line are the ones its batch details shipped from.
    ''' Packages not yet despatched and packages the caller excludes are left out.
    ''' </summary>
    <Fact>
    Public Sub BinsToCreditAreTheOnesTheOrderShippedFromLeavingOutPackagesNotDespatchedOrExcluded()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBinID As Long = Insert(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (4, 'A-01', 'Aisle A')", Nothing)
        ' The batch-bin row for B1 is in bin A-01, warehouse 4. Every shipment below points at it.
        Dim lBatchBinID As Long = Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID]) VALUES (-1, 31, 4, 'B1', @BinID)", New Hashtable From {{"@BinID", lBinID}})
        ' The line belongs to sales order 9. No order header is written.
        Dim lLineID As Long = Insert(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID]) VALUES (9, 31, 4)", Nothing)
        ' Shipped loose, on a despatched pallet, on a pallet not yet despatched, and on a despatched pallet the caller leaves out.
        Dim lPackageIDs As New List(Of Long)
        ' Package 0 is despatched, package 1 is not, and package 2 is despatched but is excluded
        ' by the caller.
        For Each iDespatched As Integer In {1, 0, 1}
            lPackageIDs.Add(Insert(typConnection, "INSERT INTO [WMS_Package] ([PalletNo], [IsDespatched]) VALUES ('P', @Despatched)", New Hashtable From {{"@Despatched", iDespatched}}))
        Next
        ' The quantities are 24 loose with PackageID 0, 12 on package 0, 6 on package 1 and 5 on
        ' package 2.
        For Each kv In {New KeyValuePair(Of Long, Decimal)(0, 24), New KeyValuePair(Of Long, Decimal)(lPackageIDs(0), 12), New KeyValuePair(Of Long, Decimal)(lPackageIDs(1), 6), New KeyValuePair(Of Long, Decimal)(lPackageIDs(2), 5)}
            Insert(typConnection, "INSERT INTO [SalesOrderBatchDetail] ([SalesOrderID], [SalesOrderLineID], [ProductID], [SerialBatch], [ProdWHBatchBinID], [SOHQtyShipped], [PackageID]) VALUES (9, @LineID, 31, 'B1', @BatchBinID, @Qty, @PackageID)",
                   New Hashtable From {{"@LineID", lLineID}, {"@BatchBinID", lBatchBinID}, {"@Qty", kv.Value}, {"@PackageID", kv.Key}})
        Next

        ' GetSalesOrderCreditBins returns SQL text, not rows; it is run on the next line. The
        ' exclusion list holds package 2.
        Dim sCreditBins As String = clsSalesOrderPickBin.GetSalesOrderCreditBins(9, New List(Of Long) From {lPackageIDs(2)}, 31, 4, typConnection)

        Dim dtvBins As DataView = typConnection.dbcConnector.GetDataView(sCreditBins)
        ' Only 24 (loose) and 12 (despatched) remain. The 6 not yet despatched and the 5 excluded
        ' are gone.
        Assert.Equal({24D, 12D}, dtvBins.Cast(Of DataRowView).Select(Function(r) CDec(r("SOHQty"))).ToArray())
        ' Each row carries the bin code and, as ID, the batch-bin row's key.
        Assert.Equal("A-01", dtvBins(0)("BinLocationCode").ToString())
        Assert.Equal(lBatchBinID, CLng(dtvBins(1)("ID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Under FIFO costing, a sales line is costed at the landed cost of the purchase receipt its
    ''' stock was drawn from. A line with a manual cost keeps its cost, and both lines lose their
    ''' provisional flag.
    ''' </summary>
    <Fact>
    Public Sub FifoCostsALineFromTheReceiptItsStockCameFromAndKeepsAManualCost()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' FIFO is made the client's sales order cost method through ClientPreferences.
        Dim lFifoID As Long = TestDatabase.AddParam(typConnection, "SALES_ORDER_COST_METHOD", "FIFO", 0)
        Insert(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'SALES_ORDER_COST_METHOD', @FifoID)", New Hashtable From {{"@FifoID", lFifoID}})
        ' Stock of product 31 received on a purchase order line at a landed cost of 3.20.
        Dim lReceiptTypeID As Long = TestDatabase.AddParam(typConnection, "RECEIPT_REFERENCE_TYPE", "PO", 1)
        ' CostsNotUpdated is 0 on the purchase order.
        Dim lPurchaseOrderID As Long = Insert(typConnection, "INSERT INTO [PurchaseOrder] ([OrderNo], [CostsNotUpdated]) VALUES ('PO0001', 0)", Nothing)
        ' LocalLandedUnitCost 3.2 is the figure the FIFO line is expected to take.
        Dim lPurchaseLineID As Long = Insert(typConnection, "INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [QtyReceived], [LocalLandedUnitCost]) VALUES (@OrderID, 31, 10, 3.2)", New Hashtable From {{"@OrderID", lPurchaseOrderID}})
        ' The receipt row ties 120 units to that purchase order and line through the PO reference
        ' type.
        Dim lReceiptID As Long = Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBinReceipt] ([ReferenceTypeID], [ReferenceID], [ReferenceDetailLineID], [SOHQty]) VALUES (@TypeID, @OrderID, @LineID, 120)",
                                        New Hashtable From {{"@TypeID", lReceiptTypeID}, {"@OrderID", lPurchaseOrderID}, {"@LineID", lPurchaseLineID}})
        ' A sales order of two lines despatched from that stock: the first costed as usual, the second at a cost the user typed in.
        Dim typOrder As New cls_SalesOrder With {.ID = 9, .OrderDate = New Date(2026, 7, 1), .DespatchDate = New Date(2026, 7, 2)}
        Dim lstLines As New List(Of cls_SalesOrderLine)
        ' Both lines start at UnitCost 9 with the provisional flag set. Only ManualCost differs:
        ' No for the first, Yes for the second.
        For Each eManualCost As DBConnector.YesNoType In {DBConnector.YesNoType.No, DBConnector.YesNoType.Yes}
            Dim typLine As New cls_SalesOrderLine With {.SalesOrderID = 9, .ProductID = 31, .WarehouseID = 4, .ManualCost = eManualCost, .UnitCost = 9}
            typLine.ID = Insert(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [ManualCost], [UnitCost], [ProductCostProvisionalFlag]) VALUES (9, 31, 4, @Manual, 9, 1)", New Hashtable From {{"@Manual", CInt(eManualCost)}})
            ' The batch detail shipping 24 is both stored and attached to the in-memory line.
            Dim typBatch As New cls_SalesOrderBatchDetail With {.SalesOrderID = 9, .SalesOrderLineID = typLine.ID, .ProductID = 31, .SOHQtyShipped = 24}
            typBatch.ID = Insert(typConnection, "INSERT INTO [SalesOrderBatchDetail] ([SalesOrderID], [SalesOrderLineID], [ProductID], [SOHQtyShipped]) VALUES (9, @LineID, 31, 24)", New Hashtable From {{"@LineID", typLine.ID}})
            ' The stock transaction takes 24 out against order 9 and the batch detail.
            Dim lTransactionID As Long = Insert(typConnection, "INSERT INTO [WMS_StockTransaction] ([PrincipalID], [ProductID], [WarehouseID], [Qty], [TransactionType], [ReferenceID], [ReferenceDetailLineID]) VALUES (-1, 31, 4, -24, 2, 9, @BatchID)", New Hashtable From {{"@BatchID", typBatch.ID}})
            ' The receipt transaction joins the stock transaction to the receipt. This completes
            ' the chain from line through batch detail and stock movement to the purchase line's
            ' landed cost.
            Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBinReceiptTransaction] ([ProdWHBatchBinReceiptID], [StockTransactionID], [SOHQty]) VALUES (@ReceiptID, @TransactionID, -24)", New Hashtable From {{"@ReceiptID", lReceiptID}, {"@TransactionID", lTransactionID}})
            typLine.BatchDetailLines.Add(typBatch)
            lstLines.Add(typLine)
        Next
        typOrder.SalesOrderLines = lstLines.ToArray()

        ' CalcLineUnitCost works from the order object, whose lines carry their IDs and batch
        ' details.
        Assert.True(clsSalesOrderLine.CalcLineUnitCost(typOrder, typConnection))

        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [UnitCost], [ProductCostProvisionalFlag] FROM [SalesOrderLine] ORDER BY [ID]")
        ' The FIFO line takes 3.2 from the purchase line, and the manual line keeps the 9 that was
        ' typed in.
        Assert.Equal({3.2D, 9D}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("UnitCost"))).ToArray())
        ' The provisional flag is cleared on both lines, including the manual one.
        Assert.Equal({0, 0}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ProductCostProvisionalFlag"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
