''' <summary>Warehouse jobs: a bin's room for a product, a stock order made from a customer order, a reservation edited and a receipt reverted to part received, on the stand-in database.</summary>
Partial Public Class WarehousePackagesAndWarehousesTests

    ''' <summary>
    ''' Bin A's volume is 1 × 2 × 1.5 = 3, and each unit is 0.2 under the product's stock-on-hand
    ''' unit, so the bin holds 3 / 0.2 = 15 units. The seeded 10 units leave room for the 5 that the
    ''' first assertion expects.
    ''' </summary>
    <Fact>
    Public Sub ABinsRoomForAProductIsWhatItsVolumeLeavesAfterTheStockInIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Going by how the IDs are used in these tests, lIDs(0) is the warehouse, (1) bin A, (2)
        ' bin B, (3) the product and (4) its ProdAltUOM row.
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        With typConnection.dbcConnector
            Dim colProduct As New Hashtable From {{"@ProductID", lIDs(3)}, {"@RowID", lIDs(4)}, {"@BinID", lIDs(1)}}
            ' The product's stock unit is pointed at the alternate-UOM row so that row's Volume is
            ' the per-unit volume the capacity calculation divides by.
            Assert.True(.ExecSQL("UPDATE [Product] SET [SOH_UOMID] = (SELECT [UOMID] FROM [ProdAltUOM] WHERE [ID] = @RowID) WHERE [ID] = @ProductID", colProduct))
            Assert.True(.ExecSQL("UPDATE [ProdAltUOM] SET [Volume] = 0.2 WHERE [ID] = @RowID", colProduct))
            Assert.True(.ExecSQL("UPDATE [WMS_BinLocation] SET [HeightDim] = 1, [Width] = 2, [Length] = 1.5 WHERE [ID] = @BinID", colProduct))
        End With

        Assert.Equal(5D, clsBinUsage.BinCapacityAvailableAsQty(lIDs(1), lIDs(3), typConnection))
        ' Filling bin A to exactly its 15-unit capacity makes the method return -1, not 0. Bin B,
        ' with no dimensions and no range yet, returns 0.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = 15 WHERE [BinLocationID] = @BinID", New Hashtable From {{"@BinID", lIDs(1)}}))
        Assert.Equal(-1D, clsBinUsage.BinCapacityAvailableAsQty(lIDs(1), lIDs(3), typConnection))
        Assert.Equal(0D, clsBinUsage.BinCapacityAvailableAsQty(lIDs(2), lIDs(3), typConnection))
        ' A range's MaxStockLevel alone limits bin B, which has no volume or weight.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWH] SET [PrincipalID] = -1"))
        ' The range covers only bin B (from and to are the same bin) and caps it at 8. With no
        ' volume or weight on bin B, that cap is the whole answer.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBinRange] ([ProductWarehouseID], [BinLocationFromID], [BinLocationToID], [MaxStockLevel]) SELECT [ID], @BinID, @BinID, 8 FROM [WMS_ProdWH]", New Hashtable From {{"@BinID", lIDs(2)}}))
        Assert.Equal(8D, clsBinUsage.BinCapacityAvailableAsQty(lIDs(2), lIDs(3), typConnection))
        ' An empty message history shows the handler logged nothing during the test. Each test
        ' ends with this check unless it expects a message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderMadeFromACustomerOrderTakesItsLinesAndIsReceivedByTheWarehouse()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' The customer order's destination and notes become the stock order's principal name and
        ' receipt notes. Its warehouse ID decides the receiver name.
        Dim typCustomerOrder As New cls_CustomerOrder With {.WarehouseID = lIDs(0), .DestinationName = "Corner store", .Notes = "Returned unopened"}
        typCustomerOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 3})

        Dim typStockOrder As cls_StockOrder = clsStockOrder.CreateFromCustomerOrder(typCustomerOrder, typConnection)

        Assert.Equal("Corner store", typStockOrder.PrincipalName)
        ' Per the seeded data, the receiver name is the description of the warehouse in lIDs(0),
        ' not the customer's destination.
        Assert.Equal("Fourth warehouse", typStockOrder.ReceiverName)
        Assert.Equal("Returned unopened", typStockOrder.ReceiptNotes)
        ' The status is stored as an ID, so it is mapped back to the enum before comparing. A new
        ' stock order starts as Entered.
        Assert.Equal(StockOrderStatus.Entered, clsStockOrderStatusVar.GetEnumValue(typStockOrder.StatusID, typConnection))
        ' Single also proves exactly one stock-order line was made from the one customer-order
        ' line. The product code is filled in from the product ID.
        With typStockOrder.StockOrderLines.Single()
            Assert.Equal("NUT", ._ProductCode)
            Assert.Equal(3.0, .QtyOrdered)
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReservationEditedPassesItsNewReceiverAndDatesToTheFilesInTheBox()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A box and a file whose ParentID is the box form the parent–child pair that a reservation
        ' on the box spreads to.
        Dim typBox As New cls_RMS_Records With {.Title = "Box 1"}
        Assert.True(clsRMS_Records.InsertRMS_Records(typBox, typConnection))
        Dim typFile As New cls_RMS_Records With {.Title = "File A", .ParentID = typBox.ID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typFile, typConnection))
        ' The same criteria object is passed to insert and update. Its record and parent IDs are
        ' the box, and its dates and status IDs match the reservation.
        Dim typCriteria As New cls_RMS_ReservationSearchCriteria With {.lRecordID = typBox.ID, .lParentID = typBox.ID, .dteFromDate = Today.AddDays(1), .dteToDate = Today.AddDays(3),
            .lResStatusID_Active = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.Active, typConnection),
            .lResStatusID_SignedOut = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.SignedOut, typConnection)}
        ' _IsParentReservation makes the insert also create a reservation for each child record.
        ' The lookup on the file's RecordID below relies on that child row.
        Assert.True(clsRMS_Reservations.InsertRMS_Reservations(New cls_RMS_Reservations With {.RecordID = typBox.ID, .FromDate = typCriteria.dteFromDate, .ToDate = typCriteria.dteToDate,
            .StatusID = typCriteria.lResStatusID_Active, .ReceiverName = "Legal", ._IsParentReservation = True}, typCriteria, typConnection))
        Dim typReservation As cls_RMS_Reservations = clsRMS_Reservations.GetRMS_Reservations(" WHERE [RecordID] = " & typBox.ID, typConnection)
        typReservation.ReceiverName = "Audit"

        ' With only the receiver changed and _DatesChanged left unset, the update must still pass
        ' "Audit" down to the file's reservation.
        Assert.True(clsRMS_Reservations.UpdateRMS_Reservations(typReservation, typCriteria, eRMS_TransactionType.ResEntry, typConnection))
        Assert.Equal("Audit", clsRMS_Reservations.GetRMS_Reservations(" WHERE [RecordID] = " & typFile.ID, typConnection).ReceiverName)

        typReservation.ToDate = Today.AddDays(6)
        ' The flag and the criteria's end date are both set before updating. The test expects the
        ' child's ToDate to follow only with the flag set.
        typReservation._DatesChanged = True
        typCriteria.dteToDate = typReservation.ToDate
        Assert.True(clsRMS_Reservations.UpdateRMS_Reservations(typReservation, typCriteria, eRMS_TransactionType.ResEntry, typConnection))

        Dim typChild As cls_RMS_Reservations = clsRMS_Reservations.GetRMS_Reservations(" WHERE [RecordID] = " & typFile.ID, typConnection)
        Assert.Equal(Today.AddDays(6), typChild.ToDate.Date)
        ' The child reservation points back to the box's reservation through ParentResID, and only
        ' the box's reservation reports as a parent.
        Assert.Equal(typReservation.ID, typChild.ParentResID)
        Assert.True(clsRMS_Reservations.IsParentReservation(typReservation.ID, typConnection))
        Assert.False(clsRMS_Reservations.IsParentReservation(typChild.ID, typConnection))
        ' The window of days 5 to 8 overlaps only the extended range of days 1 to 6, so the box's
        ' reservation counts once. Before the edit, at day 3, it would not have overlapped.
        Assert.Equal(1, clsRMS_Reservations.CountRMS_Reservations(New cls_RMS_ReservationSearchCriteria With {.lRecordID = typBox.ID, .dteFromDate = Today.AddDays(5), .dteToDate = Today.AddDays(8),
            .lResStatusID_Active = typCriteria.lResStatusID_Active, .lResStatusID_SignedOut = typCriteria.lResStatusID_SignedOut}, typConnection))
        ' Nothing has been signed out or otherwise processed, so the reservation reports no
        ' processed entries.
        Assert.False(clsRMS_Reservations.CheckProcessedReservations(typReservation.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiptRevertedToPartReceivedTakesItsStockBackButKeepsWhatWasReceived()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' The helper's order is for six units, matching the six received below.
        Dim lOrderID As Long = WarehouseOrdersProductsAndBinsTests.OrderSix(typConnection, lIDs)
        Dim typReceipt As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        typReceipt._IsReceipt = True
        typReceipt.ReceiptDate = Today
        ' Marking the order Receipted and flagging it as a receipt makes UpdateStockOrder book the
        ' received batch lines into stock.
        typReceipt.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)
        With typReceipt.StockOrderLines(0)
            .QtyReceived = 6
            ' The six units go into bin B, on top of the ten seeded in bin A, so warehouse stock
            ' becomes 10 + 6 = 16.
            .BatchDetailLines.Add(New cls_StockOrderBatchDetail With {.QtyOrdered = 6, .QtyReceived = 6, .BinLocationID = lIDs(2)})
        End With
        Assert.True(clsStockOrder.UpdateStockOrder(typReceipt, False, typConnection))
        ' Passing 0 as the first argument reads the product's total across the whole warehouse,
        ' not one bin.
        Assert.Equal(16D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))

        ' Reverting is expected to take back the 6 units booked in, while the line keeps its
        ' received quantity of 6. Status moves to PartReceived.
        Assert.True(clsStockOrder.RevertToPartReceived(lOrderID, typConnection))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        Assert.Equal(StockOrderStatus.PartReceived, clsStockOrderStatusVar.GetEnumValue(typRead.StatusID, typConnection))
        Assert.Equal(6.0, typRead.StockOrderLines(0).QtyReceived)
        Assert.Equal(10D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductStyleEditedRenamesItsSizesAddsTheNewOneAndRetiresTheOneDropped()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Three size parameters are made. S and L go on the style now, and M is added by the edit.
        Dim lSizes() As Long = {TestDatabase.AddParam(typConnection, "PRODUCT_SIZE", "S", 0), TestDatabase.AddParam(typConnection, "PRODUCT_SIZE", "L", 0), TestDatabase.AddParam(typConnection, "PRODUCT_SIZE", "M", 0)}
        ' The format strings build each size product's code and description from tokens, so size L
        ' of TEE is "TEE-L" and "T-shirt L".
        Dim typStyle As New cls_Product With {.Code = "TEE", .LongDescription = "T-shirt", ._ProductStyleCodeFormat = "<<STYLE_CODE>>-<<SIZE_CODE>>", ._ProductStyleDescriptionFormat = "<<STYLE_DESCRIPTION>> <<SIZE_CODE>>"}
        typStyle.ProductStyleLines.Add(New cls_ProductStyleLine With {.SizeID = lSizes(0)})
        typStyle.ProductStyleLines.Add(New cls_ProductStyleLine With {.SizeID = lSizes(1)})
        Assert.True(clsProductStyle.InsertProductStyle(typStyle, typConnection, False))
        Dim typEdit As cls_Product = clsProductStyle.GetProductStyleProductDetails(typStyle.ID, typConnection)
        Assert.Equal("TEE", typEdit.Code)
        typEdit.LongDescription = "Tee shirt"
        typEdit._ProductStyleCodeFormat = typStyle._ProductStyleCodeFormat
        typEdit._ProductStyleDescriptionFormat = typStyle._ProductStyleDescriptionFormat
        ' The edit reuses the lines from the insert, since those lines carry the product IDs the
        ' insert created. The assertions below read those IDs through typEdit.
        typEdit.ProductStyleLines = typStyle.ProductStyleLines
        typEdit.ProductDescription = New cls_ProductDescription With {.FileContents = "Cotton"}
        typEdit.ProductStyleLines(0).Active = DBConnector.YesNoType.No
        ' A line without a product ID yet is a new size, for which the update creates product
        ' "TEE-M" linked to the style.
        typEdit.ProductStyleLines.Add(New cls_ProductStyleLine With {.SizeID = lSizes(2)})

        Assert.True(clsProductStyle.UpdateProductStyle(typEdit, typConnection, False))

        Assert.Equal("Tee shirt", clsProductStyle.GetProductStyle(typStyle.ID, typConnection).Description)
        Assert.Equal(DBConnector.YesNoType.No, clsProduct.GetProduct(typConnection, typEdit.ProductStyleLines(0).ProductID).Active)
        ' Renaming the style re-applies the description format to the existing sizes, so L becomes
        ' "Tee shirt" + " L".
        Assert.Equal("Tee shirt L", clsProduct.GetProduct(typConnection, typEdit.ProductStyleLines(1).ProductID).LongDescription)
        ' The description text given on the style is copied to each size's product.
        Assert.Equal("Cotton", clsProductDescription.GetProductDescription(typEdit.ProductStyleLines(1).ProductID, typConnection).FileContents)
        Dim typMedium As cls_Product = clsProduct.GetProduct(typConnection, typEdit.ProductStyleLines(2).ProductID)
        Assert.Equal("TEE-M", typMedium.Code)
        Assert.Equal(typStyle.ID, typMedium.ProductStyleID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABatchRenameIsHeldBackWhileTheBatchIsCountedOrAssignedAndWhileTheNewBatchHoldsStock()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' PickJobGenerated is the operational status that makes an order count as assigned in the
        ' last part of the test.
        Dim lPickingID As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PickJobGenerated, ManageParameters.ReturnTypes.NumField1)
        Dim lProductID, lBinID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('CHEESE', 'Cheese')"))
            lProductID = .Identity
            ' A stock row for batch B1 with 10 units is flagged as in stock take. Its identity is
            ' kept to link a customer order to it later.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [SOHQty], [InStockTake]) VALUES (2, @ProductID, 3, 'B1', 10, 1)", New Hashtable From {{"@ProductID", lProductID}}))
            lBinID = .Identity
        End With
        Dim clsRename As New clsModifyTraceabilityFunction(typConnection) With {.ModifyType = clsModifyTraceabilityFunction.enumModifyType.BatchTraceability}
        With clsRename.BatchChangeInfo
            .ProductID = lProductID
            .Traceability = New cls_ProductTraceability With {.BatchSerialRequired = True}
            .typSerial.SerialBatch = "B1"
            .typNewSerial.SerialBatch = "B2"
        End With

        ' True here means the rename must wait, because batch B1's stock row is in a stock take.
        Assert.True(clsRename.AnyRecordsInStocktake())
        ' This check passes (True) while the new batch B2 holds no stock. Once the new batch is
        ' B1, which holds 10 units, it fails (False).
        Assert.True(clsRename.CheckExistingStockForSerialisedProduct())
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [InStockTake] = 0"))
        Assert.False(clsRename.AnyRecordsInStocktake())
        ' No customer order references the stock row yet, so it does not count as assigned.
        Assert.False(clsRename.AnyRecordsInAssignedCustomerOrder())
        clsRename.BatchChangeInfo.typNewSerial.SerialBatch = "B1"
        Assert.False(clsRename.CheckExistingStockForSerialisedProduct())
        ' Up to this point the checks have logged nothing, so the message asserted at the end
        ' comes only from the assigned-order check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        With typConnection.dbcConnector
            ' The new order is assigned and in PickJobGenerated status, and its batch detail
            ' points at the B1 stock row. That is what makes the rename be held back.
            Assert.True(.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo], [AssignedToID], [OperationalStatusID]) VALUES ('CO7', '00', 4, @StatusID)", New Hashtable From {{"@StatusID", lPickingID}}))
            Assert.True(.ExecSQL("INSERT INTO [CustomerOrderBatchDetail] ([CustomerOrderID], [ProdWHBatchBinID]) VALUES (@OrderID, @BinID)", New Hashtable From {{"@OrderID", .Identity}, {"@BinID", lBinID}}))
        End With
        Assert.True(clsRename.AnyRecordsInAssignedCustomerOrder())
        ' The message names the blocking order as order number and back-order number joined by a
        ' dash, "CO7-00".
        Assert.Contains("clsModifyTraceabilityFunction_7: CO7-00", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductStyleEditWhoseSizeCannotBeSavedIsRolledBackAndReportedAsFailed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typStyle As New cls_Product With {.Code = "CAP", .LongDescription = "Cap", ._ProductStyleCodeFormat = "<<STYLE_CODE>>-<<SIZE_CODE>>", ._ProductStyleDescriptionFormat = "<<STYLE_DESCRIPTION>> <<SIZE_CODE>>"}
        typStyle.ProductStyleLines.Add(New cls_ProductStyleLine With {.SizeID = TestDatabase.AddParam(typConnection, "PRODUCT_SIZE", "S", 0)})
        Assert.True(clsProductStyle.InsertProductStyle(typStyle, typConnection, False))
        Dim typEdit As cls_Product = clsProductStyle.GetProductStyleProductDetails(typStyle.ID, typConnection)
        typEdit.LongDescription = "Sun cap"
        typEdit._ProductStyleCodeFormat = typStyle._ProductStyleCodeFormat
        typEdit._ProductStyleDescriptionFormat = typStyle._ProductStyleDescriptionFormat
        ' Unlike the previous style test, no ProductDescription is assigned to this edit. The test
        ' expects the update to fail while saving its child groups.
        typEdit.ProductStyleLines = typStyle.ProductStyleLines

        Assert.False(clsProductStyle.UpdateProductStyle(typEdit, typConnection, False))

        ' The failure is logged under UpdateOtherChildGroups, and the style and its size product
        ' keep their old descriptions. This shows the rename was rolled back, not half applied.
        Assert.Contains("UpdateOtherChildGroups", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal("Cap", clsProductStyle.GetProductStyle(typStyle.ID, typConnection).Description)
        Assert.Equal("Cap S", clsProduct.GetProduct(typConnection, typStyle.ProductStyleLines(0).ProductID).LongDescription)
    End Sub

    <Fact>
    Public Sub APrincipalsWarehouseCodeMapsToOursAndBackAndTheAllocationOrderIsSavedFromTheList()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs(1) As Long
        For nWarehouse As Integer = 0 To 1
            ' Two warehouses are made. Only NORTH gets a mapping, so SOUTH shows what happens with
            ' no mapping.
            Dim typWarehouse As New cls_WMS_Warehouse With {.Code = {"NORTH", "SOUTH"}(nWarehouse), .Description = "Depot", .Active = 1}
            Assert.True(clsWarehouse.InsertWarehouse(typWarehouse, typConnection))
            lIDs(nWarehouse) = typWarehouse.ID
        Next
        ' In the mapping row, TextField1 is the principal's warehouse code, NumField1 our
        ' warehouse ID and NumField2 the principal ID (3).
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [NumField1], [NumField2], [Active]) VALUES ('EDI_WAREHOUSECODE_MAPPING', 'M1', 'M1', 'DC-N', @WarehouseID, 3, 1)", New Hashtable From {{"@WarehouseID", lIDs(0)}}))

        Assert.Equal("NORTH", clsWarehouse.GetICSWarehouseCode("DC-N", 3, typConnection))
        ' A mapping belongs to one principal, so principal 4 gets an empty string for the same
        ' code.
        Assert.Equal("", clsWarehouse.GetICSWarehouseCode("DC-N", 4, typConnection))
        Assert.Equal("DC-N", clsWarehouse.GetPrincipalWarehouseCode(lIDs(0), 3, typConnection))
        ' With no mapping for SOUTH, the principal's code falls back to the warehouse's own code.
        Assert.Equal("SOUTH", clsWarehouse.GetPrincipalWarehouseCode(lIDs(1), 3, typConnection))

        ' The view passed in needs the warehouse ID and its new AllocationSequence in columns of
        ' those names. Each row's sequence is saved to that warehouse.
        Dim tblOrder As New DataTable
        tblOrder.Columns.Add("ID", GetType(Long))
        tblOrder.Columns.Add("AllocationSequence", GetType(Integer))
        tblOrder.Rows.Add(lIDs(0), 2)
        tblOrder.Rows.Add(lIDs(1), 1)
        Assert.True(clsWarehouse.UpdateAllocationSequence(New DataView(tblOrder), typConnection))
        Assert.Equal(2, clsWarehouse.GetWarehouse(typConnection, lIDs(0), True).AllocationSequence)
        Assert.Equal(1, clsWarehouse.GetWarehouse(typConnection, lIDs(1), True).AllocationSequence)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStorageChargeEditedReplacesItsDaysAndSummaryWithTheNewOnes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typCharge As New cls_WMS_StorageCharge With {.PrincipalID = 3, .WarehouseID = 2, .StartDate = New Date(2024, 3, 1), .EndDate = New Date(2024, 3, 31), .ChargeTotal = 3}
        ' The first save has one day's detail, 1 unit at rate 3, and one summary row totalling 3.
        typCharge.StorageChargeDetail.Add(New cls_WMS_StorageChargeDetail With {.PrincipalID = 3, .ChargeDate = New Date(2024, 3, 1), .BinLocationID = 5, .ProductID = 7, .Qty = 1, .ChargeQty = 1, .ChargeRate = 3})
        typCharge.StorageChargeSummary.Add(New cls_WMS_StorageChargeSummary With {.PrincipalID = 3, .ChargeDate = New Date(2024, 3, 1), .NumBins = 1, .ChargeQty = 1, .ChargeRate = 3, .ChargeTotal = 3})
        Assert.True(clsStorageCharge.InsertWMS_StorageCharge(typCharge, False, typConnection))
        typCharge.ChargeTotal = 9
        ' The first day's detail is still in the list, so the update sends both days. Day 2 adds 2
        ' units, making 3 units and 3 × 3 = 9.
        typCharge.StorageChargeDetail.Add(New cls_WMS_StorageChargeDetail With {.PrincipalID = 3, .ChargeDate = New Date(2024, 3, 2), .BinLocationID = 5, .ProductID = 7, .Qty = 2, .ChargeQty = 2, .ChargeRate = 3})
        typCharge.StorageChargeSummary(0).ChargeQty = 3
        typCharge.StorageChargeSummary(0).ChargeTotal = 9

        ' After the update the charge holds 2 detail rows, not 3. This shows the detail rows saved
        ' before were replaced rather than added to.
        Assert.True(clsStorageCharge.UpdateWMS_StorageCharge(typCharge, False, typConnection))

        Assert.Equal(9.0, CDbl(clsStorageCharge.GetWMS_StorageCharge(typCharge.ID, typConnection).ChargeTotal))
        Dim dvDays As DataView = clsStorageChargeDetail.GetStorageChargeDetail(typCharge.ID, typConnection)
        Assert.Equal(2, dvDays.Count)
        Assert.Equal(3D, dvDays.Cast(Of DataRowView).Sum(Function(r) CDec(r("ChargeQty"))))
        ' Single proves the summary was replaced by one row, not appended, and that row carries
        ' the new total of 9.
        Assert.Equal(9D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ChargeTotal] FROM [WMS_StorageChargeSummary] WHERE [StorageChargeID] = " & typCharge.ID).Tables(0).Rows.Cast(Of DataRow).Single()(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
