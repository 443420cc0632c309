' Round-trip tests for order, purchasing and screen records. Most tests insert a record, take its
' ID from the connection's last identity, change one field, update it and read it back through its
' class. Others trace a rule through several rows: a service code found through a chain of Param
' rows, an order auto-picked onto bulk slip 9 with and without enough stock, a made product's
' batches cancelled while one is locked, make lines sorted by the date wanted, and cost details
' saved twice. Each test ends by requiring an empty message history on the connection, so nothing
' was reported to the user.
Imports DBConnector

''' <summary>Orders: a service code found through its pricing code, a sales order auto-picked onto a bulk slip, made products' batches cancelled with their order and sorted by the date wanted, on the stand-in database.</summary>
Public Class OrderAutoPickAndDetailTests

    ''' <summary>A Param row with its number fields; returns its ID.</summary>
    Private Shared Function AddParamRow(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sCode As String, ByVal sNumFields As String, ByVal sValues As String) As Long
        ' sNumFields and sValues are spliced into the SQL as raw text, each starting with a comma
        ' (for example ", [NumField1]" and ", 907"); Param and Code go as parameters, and Code
        ' doubles as the Description.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [Active]" & sNumFields & ") VALUES (@Param, @Code, @Code, 1" & sValues & ")",
                                                       New Hashtable From {{"@Param", sParam}, {"@Code", sCode}}))
        ' Identity is read straight after the insert, so it is this Param row's ID.
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub ServiceCodeIsFoundThroughThePricingCodeOfTheMatchingValue()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SERVICE_CODE (NumField5) -> its pricing code (NumField10) -> the row whose NumField1 is the value asked for.
        Dim lMatchID As Long = AddParamRow(typConnection, "PRICING_CODE_TYPE", "PALLET", ", [NumField1]", ", 907")
        ' The CARTON chain (908 -> CTN -> CTNFEE) is added alongside the PALLET one, and CTNFEE is
        ' inserted first, so the lookup must follow the chain and cannot just take the first
        ' service code.
        Dim lOtherID As Long = AddParamRow(typConnection, "PRICING_CODE_TYPE", "CARTON", ", [NumField1]", ", 908")
        Dim lPricingID As Long = AddParamRow(typConnection, "PRICING_CODE", "PAL", ", [NumField10]", ", " & lMatchID)
        Dim lOtherPricingID As Long = AddParamRow(typConnection, "PRICING_CODE", "CTN", ", [NumField10]", ", " & lOtherID)
        AddParamRow(typConnection, "SERVICE_CODE", "CTNFEE", ", [NumField2], [NumField3], [NumField4], [NumField5]", ", 1, 2, 3, " & lOtherPricingID)
        Dim lServiceID As Long = AddParamRow(typConnection, "SERVICE_CODE", "PALFEE", ", [NumField2], [NumField3], [NumField4], [NumField5]", ", 6, 7, 8, " & lPricingID)

        ' Trace for 907: the PALLET row has NumField1 907, PAL points to it through NumField10,
        ' and PALFEE points to PAL through NumField5, so PALFEE is returned.
        Dim typCharge As cls_CustomerOrderExtraCharges = clsCustomerOrderExtraCharges.GetExtraChargeServiceCode(907, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(lServiceID, typCharge.ChargeID)
        Assert.Equal("PALFEE", typCharge._ChargeCode)
        Assert.Equal(lPricingID, typCharge._PricingCodeID)
        ' The service row's NumField2, NumField3 and NumField4 (6, 7, 8) come back as the service
        ' code type, product group and charge unit of measure.
        Assert.Equal({6L, 7L, 8L}, {typCharge._ServiceCodeTypeID, typCharge.ProductGroupID, typCharge.ChargeUOMID})
        ' No pricing code type holds 909, and the lookup then returns an object whose ChargeID is
        ' 0 rather than Nothing.
        Assert.Equal(0L, clsCustomerOrderExtraCharges.GetExtraChargeServiceCode(909, typConnection).ChargeID)
    End Sub

    <Fact>
    Public Sub SalesOrderIsAutoPickedFromItsBinOntoTheBulkSlip()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        ' Seeds 100 stock units in one bin and hands back the carton unit's ID and the batch-bin
        ' row's ID by reference.
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        ' The order is for 5 cartons; the 60 stock units expected below show a carton holds 12.
        Dim lOrderID As Long = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5).ID
        ' The status rows hold their number in Value too (as PURCHASE_ORDER_STATUS's do): the pick looks Picked up by it.
        clsParamVar.Reset(typConnection)
        Dim bSkip As Boolean

        ' Arguments include slip 9 and bSkip by reference; the last flag before the connection is
        ' False here and True in the overpick test.
        Assert.True(New clsSalesOrderBulkSlip().AutoPickOrder(clsSalesOrder.GetSalesOrder(lOrderID, typConnection), 9, False, False, bSkip, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.False(bSkip)
        Dim typRead As cls_SalesOrder = clsSalesOrder.GetSalesOrder(lOrderID, typConnection, True)
        ' A full pick moves the order to Picked and records slip 9 on it.
        Assert.Equal(clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Picked, typConnection), typRead.OperationalStatusID)
        Assert.Equal(9L, typRead.BulkPickSlipID)
        Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ProdWHBatchBinID], [SOHQtyShipped] FROM [SalesOrderBatchDetail]").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(lBatchBinID, CLng(rowDetail("ProdWHBatchBinID")))
        ' 5 cartons × 12 = 60 stock units taken from the seeded bin.
        Assert.Equal(60D, CDec(rowDetail("SOHQtyShipped")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesOrderShortOfStockIsSkippedWhenPartialPicksAreNotAllowed()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        ' Only 30 units are in the bin, short of the 60 the 5 cartons need.
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 30, lCartonID, lBatchBinID)
        Dim lOrderID As Long = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5).ID
        Dim bSkip As Boolean

        ' The call still returns True; the short order is reported through bSkip, not through the
        ' result.
        Assert.True(New clsSalesOrderBulkSlip().AutoPickOrder(clsSalesOrder.GetSalesOrder(lOrderID, typConnection), 9, False, False, bSkip, False, typConnection))

        Assert.True(bSkip)
        Dim typRead As cls_SalesOrder = clsSalesOrder.GetSalesOrder(lOrderID, typConnection, True)
        ' A skipped order stays Entered and gets no batch detail rows.
        Assert.Equal(clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection), typRead.OperationalStatusID)
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [SalesOrderBatchDetail]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesOrderShortOfStockIsOverpickedInStockUnitsOntoItsBin()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 30, lCartonID, lBatchBinID)
        Dim lOrderID As Long = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5).ID
        clsParamVar.Reset(typConnection)
        Dim bSkip As Boolean

        ' 30 of the 60 units wanted are in the bin; overpicking takes the whole 5 cartons from it.
        Assert.True(New clsSalesOrderBulkSlip().AutoPickOrder(clsSalesOrder.GetSalesOrder(lOrderID, typConnection), 9, False, False, bSkip, True, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.False(bSkip)
        Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [QtyShipped], [SOHQtyShipped] FROM [SalesOrderBatchDetail]").Tables(0).Rows.Cast(Of DataRow).Single()
        ' QtyShipped is in order units (5 cartons), while SOHQtyShipped is in stock units (60),
        ' though the bin held only 30.
        Assert.Equal(5D, CDec(rowDetail("QtyShipped")))
        Assert.Equal(60D, CDec(rowDetail("SOHQtyShipped")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CancelledOrdersMadeProductCancelsTheMasterBatchMadeForItsLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        ' lResin is filled by reference and used as the second order line's product.
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        typMaster.SalesOrderLineID = 77
        ' An earlier batch for the line, open elsewhere, so its cancel fails.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_MasterBatch] ([BatchNumber], [SalesOrderLineID], [ProductID], [StatusID]) VALUES ('MX', 77, @ProductID, @StatusID)",
                                                       New Hashtable From {{"@ProductID", typMaster.ProductID}, {"@StatusID", typMaster.StatusID}}))
        ' The MX row is locked under its identity, so cancelling that batch fails and the cancel
        ' call returns False.
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.FML_MasterBatch, typConnection.dbcConnector.Identity, typConnection, "MX"))
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        ' The product is marked as a made item, so its order line's master batches are looked for
        ' on cancel.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [MakeItem] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", typMaster.ProductID}}))
        Dim typOrder As New cls_SalesOrder With {.SalesOrderLines = {New cls_SalesOrderLine With {.ID = 77, .ProductID = typMaster.ProductID, .QtyOrdered = 300},
                                                                    New cls_SalesOrderLine With {.ID = 78, .ProductID = lResin, .QtyOrdered = 5}}}

        ' The result is False because the locked MX batch could not be cancelled.
        Assert.False(clsSalesOrderMakeProduct.CancelAssocMasterBatches(typOrder, typConnection))

        ' The user is asked about both batches by their numbers and answers Yes; the later one is cancelled all the same.
        Assert.Contains("frmSalesOrder_97: MX" & vbCrLf & typMaster.BatchNumber & vbCrLf, typConnection.chlHandler.GetMessageHistory())
        ' The history ends with the clsMasterBatch_3 message and nothing after its colon.
        Assert.EndsWith("clsMasterBatch_3: ", typConnection.chlHandler.GetMessageHistory())
        ' The unlocked batch's status becomes the Cancelled row, found by its enum value in
        ' NumField1.
        Assert.Equal(clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Cancelled, ManageParameters.ReturnTypes.NumField1), clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection, False).StatusID)
    End Sub

    <Fact>
    Public Sub MadeProductsAreTakenLatestWantedFirst()
        Dim lstLines As New List(Of clsSalesOrderMakeProduct.cls_MakeOrderLine) From {
            New clsSalesOrderMakeProduct.cls_MakeOrderLine With {.ProductCode = "A", .DateWanted = #3/1/2027#},
            New clsSalesOrderMakeProduct.cls_MakeOrderLine With {.ProductCode = "B", .DateWanted = #3/5/2027#},
            New clsSalesOrderMakeProduct.cls_MakeOrderLine With {.ProductCode = "C", .DateWanted = #3/3/2027#}}

        ' Sort uses the line class's own comparison; B has the latest wanted date and A the
        ' earliest, giving B, C, A.
        lstLines.Sort()

        Assert.Equal({"B", "C", "A"}, lstLines.Select(Function(l) l.ProductCode).ToArray)
    End Sub

    <Fact>
    Public Sub ScreenItemsRenamedAreSavedUnderTheirNewNamesWithTheirChangedAttribute()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both groups sit on screen 3, so the product link can later be moved from one group to
        ' the other.
        Dim typGroup As New cls_POSGroup(typConnection) With {.Name = "Till", .Description = "Till keys", .POSScreenID = 3}
        Dim typOtherGroup As New cls_POSGroup(typConnection) With {.Name = "Deli", .Description = "Deli keys", .POSScreenID = 3}
        typGroup.Save()
        typOtherGroup.Save()
        Dim typGrid As New cls_POSGrid(typConnection) With {.POSGroupID = typGroup.ID, .Name = "grdLines", .Description = "Lines", .SQLStatementName = "grdPOSLines"}
        Dim typImage As New cls_POSImage(typConnection) With {.POSGroupID = typGroup.ID, .Name = "imgLogo", .Description = "Logo"}
        Dim typTextbox As New cls_POSTextbox(typConnection) With {.POSGroupID = typGroup.ID, .Name = "txtBarcode", .Description = "Barcode"}
        Dim typTreeList As New cls_POSTreeList(typConnection) With {.POSGroupID = typGroup.ID, .Name = "tlProducts", .Description = "Products"}
        Dim typProduct As New cls_POSProduct(typConnection) With {.ProductID = 31, .Name = "Bread", .Description = "White loaf", .SQLFilter = ""}
        ' The width attribute is set before the first save; setting it again to 200 later must
        ' change this row, not add one.
        typTextbox.UpdateAttribute("Width", "120", 0)
        ' The items are typed as Object, so Save (and later Name) are called late-bound on each
        ' concrete class.
        For Each typItem As Object In {typGrid, typImage, typTextbox, typTreeList, typProduct}
            typItem.Save()
        Next
        Dim typLink As New cls_POSProductGroup(typConnection) With {.POSGroupID = typGroup.ID, .POSProductID = typProduct.ID}
        ' The product-to-group link is saved through SaveObject rather than Save.
        typLink.SaveObject()

        For Each typItem As Object In {typGroup, typGrid, typImage, typTextbox, typTreeList, typProduct}
            ' Every item, the group included, is renamed by adding "2" and saved again under its
            ' existing ID.
            typItem.Name = typItem.Name & "2"
            typItem.Save()
        Next
        typTextbox.UpdateAttribute("Width", "200", 0)
        typTextbox.Save()
        typLink.POSGroupID = typOtherGroup.ID
        typLink.SaveObject()

        Assert.Equal("Till2", clsPOSGroup.GetPOSGroup(typGroup.ID, typConnection).Name)
        Assert.Equal("grdLines2", clsPOSGrid.GetPOSGrid(typGrid.ID, typConnection).Name)
        Assert.Equal("imgLogo2", clsPOSImage.GetPOSImage(typImage.ID, typConnection).Name)
        Assert.Equal("txtBarcode2", clsPOSTextbox.GetPOSTextbox(typTextbox.ID, typConnection).Name)
        Assert.Equal("tlProducts2", clsPOSTreeList.GetPOSTreeList(typTreeList.ID, typConnection).Name)
        Assert.Equal("Bread2", clsPOSProduct.GetPOSProduct(typProduct.ID, typConnection).Name)
        ' Single requires one attribute row for the textbox, so the second width was written over
        ' the first.
        Assert.Equal("200", clsPOSAttribute.GetPOSAttributes("WHERE ReferenceID = " & typTextbox.ID & " AND ReferenceTypeID = " & typTextbox.ReferenceTypeID, typConnection).Single().AttributeValue)
        ' The link now points at the second group, so SaveObject updated the existing row.
        Assert.Equal(typOtherGroup.ID, clsPOSProductGroup.GetPOSProductGroup(typLink.ID, typConnection).POSGroupID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ClickFunctionsOfAControlAreResequencedAndOneRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Control 40 gets OpenDrawer, PrintReceipt and Beep at sequences 1, 2 and 3.
        Assert.True(clsPOSClickFunction.SavePOSClickFunctions(40, 3, typConnection, New List(Of cls_POSClickFunction) From {
            New cls_POSClickFunction With {.Sequence = 1, .ClickFunction = "OpenDrawer", .ApplyToObject = "", .State = ePOSObjectState.Insert},
            New cls_POSClickFunction With {.Sequence = 2, .ClickFunction = "PrintReceipt", .ApplyToObject = "", .State = ePOSObjectState.Insert},
            New cls_POSClickFunction With {.Sequence = 3, .ClickFunction = "Beep", .ApplyToObject = "", .State = ePOSObjectState.Insert}}))
        Dim lstRead As List(Of cls_POSClickFunction) = clsPOSClickFunction.GetPOSClickFunctionList(" WHERE [ReferenceID] = 40 ORDER BY [Sequence]", typConnection)
        ' OpenDrawer moves from 1 to 5, PrintReceipt is marked for removal, and Beep is left at 3
        ' with no state change.
        lstRead(0).Sequence = 5
        lstRead(0).State = ePOSObjectState.Update
        lstRead(1).State = ePOSObjectState.Delete

        Assert.True(clsPOSClickFunction.SavePOSClickFunctions(40, 3, typConnection, lstRead))

        ' Ordered by sequence, Beep (3) comes before OpenDrawer (5), and PrintReceipt is gone.
        Assert.Equal({"Beep", "OpenDrawer"}, clsPOSClickFunction.GetPOSClickFunctionList(" WHERE [ReferenceID] = 40 ORDER BY [Sequence]", typConnection).Select(Function(f) f.ClickFunction).ToArray())
        ' lstRead(0) is OpenDrawer; its stored sequence is now 5.
        Assert.Equal(5, CInt(clsPOSClickFunction.GetPOSClickFunction(lstRead(0).ID, typConnection).Sequence))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrderChargesKeptOneByOneAreReadBackChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' The sales order's, the quote's and the template's charges, each inserted, repriced and read back by its ID.
        Dim arrSaves As (Insert As Func(Of cls_SalesOrderExtraCharge, clsConnectionVars, Boolean), Update As Func(Of cls_SalesOrderExtraCharge, clsConnectionVars, Boolean), Read As Func(Of Long, clsConnectionVars, cls_SalesOrderExtraCharge))() = {
            (AddressOf clsSalesOrderExtraCharge.InsertSalesOrderExtraCharge, AddressOf clsSalesOrderExtraCharge.UpdateSalesOrderExtraCharge, AddressOf clsSalesOrderExtraCharge.GetSalesOrderExtraCharge),
            (AddressOf clsSalesOrderExtraCharge_Quote.InsertSalesOrderExtraCharge, AddressOf clsSalesOrderExtraCharge_Quote.UpdateSalesOrderExtraCharge, AddressOf clsSalesOrderExtraCharge_Quote.GetSalesOrderExtraCharge),
            (AddressOf clsSalesOrderExtraCharge_Template.InsertSalesOrderExtraCharge, AddressOf clsSalesOrderExtraCharge_Template.UpdateSalesOrderExtraCharge, AddressOf clsSalesOrderExtraCharge_Template.GetSalesOrderExtraCharge)}
        For Each typSave In arrSaves
            Dim typCharge As New cls_SalesOrderExtraCharge With {.SalesOrderID = 5, .ChargeID = 3, .ChargeTotal = 9}
            Assert.True(typSave.Insert(typCharge, typConnection))
            ' The update and the read need the new row's ID, taken from the connection's last
            ' identity straight after the insert.
            typCharge.ID = dbc.Identity
            typCharge.ChargeTotal = 12
            Assert.True(typSave.Update(typCharge, typConnection))
            Dim typRead As cls_SalesOrderExtraCharge = typSave.Read(typCharge.ID, typConnection)
            ' Order 5 and charge 3 come back unchanged, and the total reads back as the updated 12
            ' rather than the inserted 9.
            Assert.Equal({5L, 3L}, {typRead.SalesOrderID, typRead.ChargeID})
            Assert.Equal(12D, typRead.ChargeTotal)
        Next
        ' The customer order's charge the same way.
        Dim typOrderCharge As New cls_CustomerOrderExtraCharges With {.CustomerOrderID = 6, .ChargeID = 3, .ChargeQuantity = 1, .ChargeTotal = 9}
        Assert.True(clsCustomerOrderExtraCharges.InsertCustomerOrderExtraCharges(typOrderCharge, typConnection))
        typOrderCharge.ID = dbc.Identity
        typOrderCharge.ChargeTotal = 12
        Assert.True(clsCustomerOrderExtraCharges.UpdateCustomerOrderExtraCharges(typOrderCharge, typConnection))
        Assert.Equal(12D, clsCustomerOrderExtraCharges.GetCustomerOrderExtraCharges(typOrderCharge.ID, typConnection).ChargeTotal)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrderLinesPackagesRunsAndChangeKeptOneByOneAreReadBackChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' A product row is inserted first, and its identity is read inside the line's initializer
        ' straight after the insert.
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code]) VALUES ('BREAD')"))
        Dim typLine As New cls_CustomerOrderLine With {.CustomerOrderID = 6, .LineNumber = "1", .ProductID = dbc.Identity, .QtyOrdered = 5}
        Assert.True(clsCustomerOrderLine.InsertCustomerOrderLine(typLine, typConnection))
        typLine.ID = dbc.Identity
        typLine.QtyOrdered = 7
        Assert.True(clsCustomerOrderLine.UpdateCustomerOrderLine(typLine, typConnection))
        Dim typReadLine As cls_CustomerOrderLine = clsCustomerOrderLine.GetCustomerOrderLine(typLine.ID, typConnection)
        Assert.Equal({6L, typLine.ProductID}, {typReadLine.CustomerOrderID, typReadLine.ProductID})
        Assert.Equal(7D, typReadLine.QtyOrdered)

        Dim typPackage As New cls_CustomerOrderPackage With {.CustomerOrderID = 6, .PackageID = 40}
        Assert.True(clsCustomerOrderPackage.InsertCustomerOrderPackage(typPackage, typConnection))
        typPackage.ID = dbc.Identity
        typPackage.PackageID = 41
        Assert.True(clsCustomerOrderPackage.UpdateCustomerOrderPackage(typPackage, typConnection))
        ' Packages are read by order ID 6; Single requires that the update changed the one row
        ' rather than adding a second.
        Assert.Equal(41L, clsCustomerOrderPackage.GetCustomerOrderPackage(6, typConnection).Single().PackageID)
        Dim typSalesPackage As New cls_SalesOrderPackage With {.SalesOrderID = 5, .PackageID = 40}
        Assert.True(clsSalesOrderPackage.InsertSalesOrderPackage(typSalesPackage, typConnection))
        typSalesPackage.ID = dbc.Identity
        typSalesPackage.PackageID = 42
        Assert.True(clsSalesOrderPackage.UpdateSalesOrderPackage(typSalesPackage, typConnection))
        Assert.Equal(42L, clsSalesOrderPackage.GetSalesOrderPackage(5, typConnection).Single().PackageID)
        Dim typRun As New cls_SalesOrderBulkSlipDelivRun With {.SalesOrderBulkSlipID = 3, .DeliveryRunID = 10}
        Assert.True(clsSalesOrderBulkSlipDelivRun.InsertSalesOrderBulkSlipDelivRun(typRun, typConnection))
        typRun.ID = dbc.Identity
        typRun.DeliveryRunID = 11
        Assert.True(clsSalesOrderBulkSlipDelivRun.UpdateSalesOrderBulkSlipDelivRun(typRun, typConnection))
        Assert.Equal(11L, clsSalesOrderBulkSlipDelivRun.GetSalesOrderBulkSlipDelivRun(typRun.ID, typConnection).DeliveryRunID)

        ' ReasonID is left out at insert and set only at the update, so reading back 8 shows the
        ' update wrote it.
        Dim typChange As New cls_CustomerOrderChangeLog With {.CustomerOrderID = 6, .ChangedFieldID = 2, .ValueBefore = "A", .ValueAfter = "B", .DateUpdated = #7/1/2026#}
        Assert.True(clsCustomerOrderChangeLog.InsertCustomerOrderChangeLog(typChange, typConnection))
        typChange.ID = dbc.Identity
        typChange.ReasonID = 8
        Assert.True(clsCustomerOrderChangeLog.UpdateCustomerOrderChangeLog(typChange, typConnection))
        Dim typReadChange As cls_CustomerOrderChangeLog = clsCustomerOrderChangeLog.GetCustomerOrderChangeLog(typChange.ID, typConnection)
        Assert.Equal({"A", "B"}, {typReadChange.ValueBefore, typReadChange.ValueAfter})
        Assert.Equal(8L, typReadChange.ReasonID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DespatchedPurchaseCreditTakesItsStockOutOfItsBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lProductID As Long
        ' The product's unit converts 12 stock units, so 2 credited units are 24 stock units.
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        Dim colStock As New Hashtable From {{"@ProductID", lProductID}}
        ' The bin's ID is kept in colStock, so the same parameter table serves the stock inserts
        ' below.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')"))
        colStock.Add("@BinID", dbc.Identity)
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 1, 100)", colStock))
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWHBatch] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [SOHQty]) VALUES (-1, @ProductID, 1, 'B1', 100)", colStock))
        ' Stock of 100 is seeded at warehouse, batch and bin level for batch B1; the bin row is
        ' the one the credit draws from.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 1, 'B1', @BinID, 100)", colStock))
        Dim lBatchBinID As Long = dbc.Identity
        Dim lDespatchedID As Long = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Despatched, typConnection)
        Assert.True(dbc.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [SupplierID], [WarehouseID], [PrincipalID], [StatusID]) VALUES ('PC0001', 7, 1, -1, @StatusID)", New Hashtable From {{"@StatusID", lDespatchedID}}))
        Dim typCredit As New cls_PurchaseCredit With {.ID = dbc.Identity, .WarehouseID = 1, .PrincipalID = -1, .StatusID = lDespatchedID, ._OrigStatusID = lDespatchedID, ._IsDespatch = True, .DespatchDate = #7/1/2026#}
        typCredit.PurchaseCreditLines = {New cls_PurchaseCreditLine With {.LineNumber = "1", .ProductID = lProductID, .ProductUOMID = lUOMID, .QtyCredited = 2, .UnitCost = 2.5}}
        typCredit.PurchaseCreditLines(0).BatchDetailLines.Add(New cls_PurchaseCreditBatchDetail With {.ProdWHBatchBinID = lBatchBinID, .SerialBatch = "B1", .QtyCredited = 2, .QtyDespatched = 2, ._BinLocationID = CLng(colStock("@BinID"))})

        Assert.True(clsPurchaseCreditLine.SavePurchaseCreditLines(typCredit, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Two cartons of 12 leave bin A-01 as a purchase credit transaction of the credit.
        Assert.Equal(76D, CDec(dbc.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
        Dim rowTransaction As DataRow = dbc.GetDataSet("SELECT [Qty], [TransactionType], [ReferenceID] FROM [WMS_StockTransaction]").Tables(0).Rows.Cast(Of DataRow).Single()
        ' The transaction carries -24, stock leaving the bin: 2 × 12.
        Assert.Equal(-24D, CDec(rowTransaction("Qty")))
        Assert.Equal(CInt(StockTransType.PURCHASECREDIT), CInt(rowTransaction("TransactionType")))
        Assert.Equal(typCredit.ID, CLng(rowTransaction("ReferenceID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseCreditsChargesAndPackagesAreSavedAndReadBackWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lEnteredID As Long = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Entered, typConnection)
        Assert.True(dbc.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [SupplierID], [WarehouseID], [PrincipalID], [StatusID]) VALUES ('PC0001', 7, 1, -1, @StatusID)", New Hashtable From {{"@StatusID", lEnteredID}}))
        Dim typCredit As New cls_PurchaseCredit With {.ID = dbc.Identity, .StatusID = lEnteredID}
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [WarehouseID]) VALUES ('PAL0001', 1)"))
        typCredit.PackageLines.Add(New cls_PurchaseCreditPackage With {.PackageID = dbc.Identity})
        ' One charge of 15 with a comment, read back below both through the credit and on its own.
        typCredit.PurchaseCreditExtraCharges = {New cls_PurchaseCreditExtraCharges With {.ChargeID = 3, .ChargeQuantity = 1, .ChargeTotal = 15, .Comment = "Return freight"}}

        Assert.True(clsPurchaseCreditExtraCharges.SavePurchaseCreditExtraCharges(typCredit, typConnection))
        ' Charges are saved before packages, and both are read back through
        ' GetPurchaseCreditDetails.
        Assert.True(clsPurchaseCreditPackage.SavePurchaseCreditPackages(typCredit, typConnection))

        Dim typRead As cls_PurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(typCredit.ID, typConnection)
        Assert.Equal("Return freight", typRead.PurchaseCreditExtraCharges.Single().Comment)
        Assert.Equal(typCredit.PackageLines(0).PackageID, typRead.PackageLines.Single().PackageID)
        ' The package is held for the credit.
        Assert.Equal(1, CInt(dbc.GetDataSet("SELECT [IsReserved] FROM [WMS_Package]").Tables(0).Rows(0)(0)))
        ' GetPurchaseCreditExtraCharges returns a DataSet, so the total is read from its first
        ' table's first row.
        Assert.Equal(15D, CDec(clsPurchaseCreditExtraCharges.GetPurchaseCreditExtraCharges(typCredit.ID, typConnection).Tables(0).Rows(0)("ChargeTotal")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseCreditRecordsKeptOneByOneAreReadBackChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [SupplierID], [WarehouseID], [PrincipalID]) VALUES ('PC0001', 7, 1, -1)"))
        Dim lCreditID As Long = dbc.Identity
        Dim typLine As New cls_PurchaseCreditLine With {.PurchaseCreditID = lCreditID, .LineNumber = "1", .ProductID = 31, .QtyCredited = 2}
        Assert.True(clsPurchaseCreditLine.InsertPurchaseCreditLine(typLine, typConnection))
        typLine.ID = dbc.Identity
        typLine.QtyCredited = 3
        Assert.True(clsPurchaseCreditLine.UpdatePurchaseCreditLine(typLine, typConnection))
        Dim typBatch As New cls_PurchaseCreditBatchDetail With {.PurchaseCreditID = lCreditID, .PurchaseCreditLineID = typLine.ID, .SerialBatch = "B1", .QtyCredited = 2}
        Assert.True(clsPurchaseCreditBatchDetail.InsertPurchaseCreditBatchDetail(typBatch, typConnection))
        typBatch.ID = dbc.Identity
        typBatch.QtyCredited = 3
        Assert.True(clsPurchaseCreditBatchDetail.UpdatePurchaseCreditBatchDetail(typBatch, typConnection))
        Dim typCharge As New cls_PurchaseCreditExtraCharges With {.PurchaseCreditID = lCreditID, .ChargeID = 3, .ChargeQuantity = 1, .ChargeTotal = 15}
        Assert.True(clsPurchaseCreditExtraCharges.InsertPurchaseCreditExtraCharges(typCharge, typConnection))
        typCharge.ID = dbc.Identity
        typCharge.ChargeTotal = 20
        Assert.True(clsPurchaseCreditExtraCharges.UpdatePurchaseCreditExtraCharges(typCharge, typConnection))
        Dim typPackage As New cls_PurchaseCreditPackage With {.PurchaseCreditID = lCreditID, .PackageID = 40}
        Assert.True(clsPurchaseCreditPackage.InsertPurchaseCreditPackage(typPackage, typConnection))
        typPackage.ID = dbc.Identity
        typPackage.PackageID = 41
        Assert.True(clsPurchaseCreditPackage.UpdatePurchaseCreditPackage(typPackage, typConnection))

        ' Each column is a scalar subquery over a whole table, which the database rejects if that
        ' table holds more than one row, so the read also shows that each update changed its row
        ' and added none.
        Dim sRead As String = "SELECT (SELECT [QtyCredited] FROM [PurchaseCreditLine]) AS [Line], (SELECT [QtyCredited] FROM [PurchaseCreditBatchDetail]) AS [Batch], (SELECT [ChargeTotal] FROM [PurchaseCreditExtraCharges]) AS [Charge], (SELECT [PackageID] FROM [PurchaseCreditPackage]) AS [Package]"
        Dim drRead As DataRow = dbc.GetDataSet(sRead).Tables(0).Rows(0)
        ' Every value is the updated one: quantities 3 and 3, charge 20 and package 41.
        Assert.Equal({3D, 3D, 20D, 41D}, {CDec(drRead("Line")), CDec(drRead("Batch")), CDec(drRead("Charge")), CDec(drRead("Package"))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrderAndRequestRecordsKeptOneByOneAreReadBackChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim typCharge As New cls_PurchaseOrderExtraCharges With {.PurchaseOrderID = 7, .ChargeID = 3, .ChargeQuantity = 1, .ChargeTotal = 15, .LocalChargeTotal = 15}
        Assert.True(clsPurchaseOrderExtraCharges.InsertPurchaseOrderExtraCharges(typCharge, typConnection))
        typCharge.ID = dbc.Identity
        typCharge.ChargeTotal = 20
        Assert.True(clsPurchaseOrderExtraCharges.UpdatePurchaseOrderExtraCharges(typCharge, typConnection))
        Dim typTest As New cls_PurchaseOrderLabTest With {.PurchaseOrderLineID = 8, .TestID = 31, .QtyOrdered = 1, .UnitCost = 40}
        Assert.True(clsPurchaseOrderLabTest.InsertPurchaseOrderLabTest(typTest, typConnection))
        typTest.ID = dbc.Identity
        typTest.UnitCost = 45
        Assert.True(clsPurchaseOrderLabTest.UpdatePurchaseOrderLabTest(typTest, typConnection))
        Dim typUpdateCharge As New cls_PurchaseOrderCostUpdateExtraCharges With {.PurchaseOrderCostUpdateID = 9, .CreditorInvoiceID = 4, .ExtraChargeID = 5, .ChargeAmount = 40}
        Assert.True(clsPurchaseOrderCostUpdateExtraCharges.InsertPurchaseOrderCostUpdateExtraCharges(typUpdateCharge, typConnection))
        typUpdateCharge.ID = dbc.Identity
        typUpdateCharge.ChargeAmount = 45
        Assert.True(clsPurchaseOrderCostUpdateExtraCharges.UpdatePurchaseOrderCostUpdateExtraCharges(typUpdateCharge, typConnection))
        Dim typRequestLine As New cls_PurchaseRequestLine With {.PurchaseRequestID = 6, .LineNumber = "1", .ProductID = 31, .QtyRequested = 2}
        Assert.True(clsPurchaseRequestLine.InsertPurchaseRequestLine(typRequestLine, typConnection))
        typRequestLine.ID = dbc.Identity
        typRequestLine.QtyRequested = 3
        Assert.True(clsPurchaseRequestLine.UpdatePurchaseRequestLine(typRequestLine, typConnection))
        ' The request-to-order line is only inserted and read back by its ID.
        Assert.True(clsPurchaseRequestToOrderLine.InsertPurchaseRequestToOrderLine(New cls_PurchaseRequestToOrderLine With {.RequestToOrderID = 2, .PurchaseRequestLineID = typRequestLine.ID, .SupplierID = 7, .CostPrice = 2.5D}, typConnection))
        Dim lToOrderLineID As Long = dbc.Identity

        Assert.Equal(20D, CDec(dbc.GetDataSet("SELECT [ChargeTotal] FROM [PurchaseOrderExtraCharges]").Tables(0).Rows(0)(0)))
        ' The lab test is read through its class; the other records are read straight from their
        ' tables.
        Assert.Equal(45D, CDec(clsPurchaseOrderLabTest.GetPurchaseOrderLabTest(typTest.ID, typConnection).UnitCost))
        Assert.Equal(45D, CDec(dbc.GetDataSet("SELECT [ChargeAmount] FROM [PurchaseOrderCostUpdateExtraCharges]").Tables(0).Rows(0)(0)))
        Assert.Equal(3D, CDec(dbc.GetDataSet("SELECT [QtyRequested] FROM [PurchaseRequestLine]").Tables(0).Rows(0)(0)))
        Assert.Equal(typRequestLine.ID, clsPurchaseRequestToOrderLine.GetPurchaseRequestToOrderLine(lToOrderLineID, typConnection).PurchaseRequestLineID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomersOwnDeliveryAreaOfAPostcodeIsChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [PostCodeToDeliveryAreaCustomer] ([PostCodeToDeliveryAreaID], [CustomerID], [PickupDeliveryAreaID]) VALUES (4, 12, 20)"))
        Dim typArea As New cls_PostCodeToDeliveryAreaCustomer With {.ID = dbc.Identity, .PostCodeToDeliveryAreaID = 4, .CustomerID = 12, .PickupDeliveryAreaID = 21}

        Assert.True(clsPostCodeToDeliveryAreaCustomer.UpdatePostCodeToDeliveryAreaCustomer(typArea, typConnection))

        ' The pickup area moves from the inserted 20 to 21 on the same row.
        Assert.Equal(21L, CLng(dbc.GetDataSet("SELECT [PickupDeliveryAreaID] FROM [PostCodeToDeliveryAreaCustomer] WHERE [ID] = " & typArea.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LinesOfAnOrderAQuoteAndATemplateAreReadBackByTheirID()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        ' The product is kept in units (its stock-on-hand unit, as every product has one).
        Dim lUnitID As Long = TestDatabase.AddParam(typConnection, "UOM", "EA", 0)
        ' The product's stock unit becomes EA, and the alternative unit row below converts it at
        ' 1.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [SOH_UOMID] = @UOMID WHERE [ID] = @ProductID", New Hashtable From {{"@UOMID", lUnitID}, {"@ProductID", lProductID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) VALUES (@ProductID, @UOMID, 'Each', 1)", New Hashtable From {{"@UOMID", lUnitID}, {"@ProductID", lProductID}}))
        Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5)
        Dim typQuote As cls_SalesOrder = SalesQuoteTests.NewOrder(lCartonID)
        Dim typTemplate As cls_SalesOrder = SalesQuoteTests.NewOrder(lCartonID)
        typQuote.SalesOrderLines(0).ProductID = lProductID
        typTemplate.SalesOrderLines(0).ProductID = lProductID
        typTemplate.SalesOrderLines(0).QtyOrdered = 7
        ' Insert returns each document's new number, SQ0001 for the quote and ST0001 for the
        ' template.
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))
        Assert.Equal("ST0001", clsSalesOrder_Template.InsertSalesOrder(typTemplate, typConnection))

        Dim typOrderLine As cls_SalesOrderLine = clsSalesOrderLine.GetSalesOrderLine(typOrder.SalesOrderLines(0).ID, typConnection)
        Dim typQuoteLine As cls_SalesOrderLine = clsSalesOrderLine_Quote.GetSalesOrderLine(typQuote.SalesOrderLines(0).ID, typConnection)
        Dim typTemplateLine As cls_SalesOrderLine = clsSalesOrderLine_Template.GetSalesOrderLine(typTemplate.SalesOrderLines(0).ID, typConnection)

        ' Each line is read by its own class and comes back with its own document's ID.
        Assert.Equal({typOrder.ID, typQuote.ID, typTemplate.ID}, {typOrderLine.SalesOrderID, typQuoteLine.SalesOrderID, typTemplateLine.SalesOrderID})
        ' Only the template line was set to 7; the order and quote keep the 5 set up for them.
        Assert.Equal({5D, 5D, 7D}, {CDec(typOrderLine.QtyOrdered), CDec(typQuoteLine.QtyOrdered), CDec(typTemplateLine.QtyOrdered)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomerOrderLineSavedWithItsBinKeepsItsBatchDetailAndReservesTheBin()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        CustomerOrderTests.AddStockRow(typConnection)
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (4, 'A-01', 'Aisle A')"))
        ' The bin row holds 100 units of product 31 in warehouse 4 for principal 3, and the batch
        ' detail below points at it.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (3, 31, 4, @BinID, 100)", New Hashtable From {{"@BinID", dbc.Identity}}))
        Dim lBatchBinID As Long = dbc.Identity
        Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), CustomerOrderTests.AddCartonUOM(typConnection))
        typOrder.CustomerOrderLines(0).QtyShipped = 5
        typOrder.CustomerOrderLines(0).BatchDetailLines.Add(New cls_CustomerOrderBatchDetail With {.ProductID = 31, .ProdWHBatchBinID = lBatchBinID, .QtyOrdered = 5, .QtyShipped = 5})

        ' The insert returns the order number CO000001 and fills the IDs of the order and its
        ' line.
        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        Dim rowDetail As DataRow = dbc.GetDataSet("SELECT [CustomerOrderID], [CustomerOrderLineID], [SOHQtyShipped] FROM [CustomerOrderBatchDetail]").Tables(0).Rows.Cast(Of DataRow).Single()
        ' The batch detail row is written with the new order's and line's IDs.
        Assert.Equal({typOrder.ID, typOrder.CustomerOrderLines(0).ID}, {CLng(rowDetail("CustomerOrderID")), CLng(rowDetail("CustomerOrderLineID"))})
        Assert.Equal(60D, CDec(rowDetail("SOHQtyShipped")))
        ' Five cartons of 12 are held in the bin for the order.
        Assert.Equal(60D, CDec(dbc.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CostDetailsSavedAgainUpdateTheirRowsAndDropTheRemovedOne()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFreightID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST", "FRT", 0)
        Dim lInsuranceID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST", "INS", 0)
        Dim typOrder As New cls_PurchaseOrder With {.ID = 7, .SupplierID = 3}
        typOrder.PurchaseOrderCostDetails.Add(New cls_PurchaseOrderCostDetail With {.PurchaseCostID = lFreightID, .CostMethodENum = ePurchaseCostMethod.RatePerUnit, .Rate1 = 0.5})
        typOrder.PurchaseOrderCostDetails.Add(New cls_PurchaseOrderCostDetail With {.PurchaseCostID = lInsuranceID, .CostMethodENum = ePurchaseCostMethod.RatePerUnit, .Rate1 = 0.1})
        ' Two cost details at rate per unit: freight at 0.5 and insurance at 0.1.
        Assert.True(clsPurchaseOrderCostDetail.InsertPurchaseOrderCostDetail_List(typOrder, typConnection))
        ' The freight row's ID is kept to show that the second save reuses it.
        Dim lFreightRowID As Long = clsPurchaseOrderCostDetail.GetPurchaseOrderCostDetail(" WHERE [PurchaseCostID] = " & lFreightID, typConnection).ID

        typOrder.PurchaseOrderCostDetails(0).Rate1 = 0.75
        ' The freight rate changes to 0.75 and insurance is dropped from the list before the list
        ' is saved again.
        typOrder.PurchaseOrderCostDetails.RemoveAt(1)
        Assert.True(clsPurchaseOrderCostDetail.InsertPurchaseOrderCostDetail_List(typOrder, typConnection))

        Dim rowCost As DataRow = clsPurchaseOrderCostDetail.GetPurchaseOrderCostDetail_Dataset(" WHERE [PurchaseOrderID] = 7", typConnection).Tables(0).Rows.Cast(Of DataRow).Single()
        ' One row remains, and it keeps the freight row's first ID, so the second save updated it
        ' in place and removed the insurance row.
        Assert.Equal(lFreightRowID, CLng(rowCost("ID")))
        Assert.Equal(0.75D, CDec(rowCost("Rate1")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
