' Tests order, manufacturing and finance code through its public calls against a test database,
' and never by reaching into its internals. Each test opens its own connection and seeds rows,
' either through helpers of other test classes or through direct SQL. It then runs one call under
' test and reads the result back through the code's own read methods. Most tests finish by
' asserting that the connection's message history is empty, so any error the code logs fails the
' test even when the call returned success. PaintOnBase, PaintMaster and LiveCards build a
' two-level formula and read the batch cards it produces for the fixed-size batch tests.
Imports DBConnector

''' <summary>Orders, manufacturing and finance, each from its public call on the stand-in database.</summary>
Public Class OrdersManufacturingFinanceTests

#Region "Orders"

    <Fact>
    Public Sub ShipmentStagedWithAHandheldPickIsReadBackWithItsOrder()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ServerQueueTests.ConnectWithStock(lCartonID)
        Dim typOrder As cls_CustomerOrder = ServerQueueTests.SaveOrder(typConnection, lCartonID, 5)
        ' Five cartons of 40 x 30 x 20 weighing 12.5 between them.
        Dim lPackageID As Long = TestDatabase.AddParam(typConnection, "PACKAGE_TYPE", "CTN", 0)
        ' Gives the CTN package type its three dimensions, so the shipment totals can compute a
        ' volume: 5 cartons × 40 × 30 × 20 = 120,000, and 120,000 / 1,000,000 gives the 0.12
        ' asserted below.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField4] = 40, [NumField5] = 30, [NumField6] = 20 WHERE [ID] = @ID", New Hashtable From {{"@ID", lPackageID}}))
        ServerQueueTests.QueuePick(typConnection, typOrder, 1, 5, 10, 0)
        ' The staged shipment row is keyed only by the order ID, so ProcessQueue has to tie it to
        ' the queued pick of the same order; the single-row assertion below fails if the row is
        ' dropped or copied twice.
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerCustomerOrderPickShipment] ([CustomerOrderID], [PackageTypeID], [Qty], [Weight]) VALUES (@OrderID, @PackageID, 5, 12.5)",
                                New Hashtable From {{"@OrderID", typOrder.ID}, {"@PackageID", lPackageID}})

        clsServerQueue.ProcessQueue(typConnection)

        ' Checked straight after processing, so a message logged while the queue runs is told
        ' apart from one logged later by the read calls.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Assert.Single returns the one row and fails on none or more, so this also proves the
        ' five cartons were stored as one shipment line.
        Dim rowShipment As DataRow = Assert.Single(clsCustomerOrderShipmentDetail.GetCustomerOrderShipmentDetails(typOrder, typConnection).Tables(0).Rows.Cast(Of DataRow))
        Assert.Equal(5D, CDec(rowShipment("Qty")))
        Dim typTotals As cls_CustomerOrderShipmentTotals = clsCustomerOrderShipmentDetail.GetShipmentTotals(ReferenceType.CUSTOMERORDER, typOrder.ID, typConnection)
        Assert.Equal(12.5D, typTotals.TotalWeight)
        Assert.Equal(0.12D, typTotals.TotalVolume)
        ' Checked again because the totals calculation can log on its own, for example for a
        ' package type without dimensions.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrderMadeOnAHandheldIsSavedWithItsNumberDocketAndLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        ' Links the product to warehouse 1, the warehouse the staged order receives into.
        ServerQueueTests.Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID]) VALUES (@ProductID, 1)", New Hashtable From {{"@ProductID", lProductID}})
        ' The handheld's new order (staged as -7) HH-0007 from supplier 7 into warehouse 1: 2 cartons of batch B7 into bin 5.
        Dim hshOrder As New Hashtable From {{"@StatusID", CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}, {"@When", New Date(2026, 6, 2)},
                                            {"@ProductID", lProductID}, {"@UOMID", lUOMID}, {"@Type", CInt(eServerQueueReferenceType.PurchaseOrder)}}
        ' The negative PurchaseOrderID marks an order made on the handheld that has no
        ' PurchaseOrder row yet; the bin line and the queue entry below refer to it by the same
        ' -7.
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerPurchaseOrder] ([PurchaseOrderID], [OrderNo], [BackOrderNo], [OrderDate], [DateWanted], [SupplierID], [WarehouseID], [Reference], [DeliveryDocketNo], [StatusID], [ReceiptDate], [UserID]) " &
                                "VALUES (-7, 'HH-0007', '00', @When, @When, 7, 1, 'Q-7', 'DD-7', @StatusID, @When, 1)", hshOrder)
        ' PurchaseOrderLineID 0 means the line is new, so processing has to create the purchase
        ' order line itself from the bin line's product, UOM and quantity.
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerPurchaseOrderBinLine] ([PurchaseOrderID], [PurchaseOrderLineID], [ProductID], [SerialBatch], [BinLocationID], [UOMID], [QtyReceived]) VALUES (-7, 0, @ProductID, 'B7', 5, @UOMID, 2)", hshOrder)
        ' The queue entry's ReferenceTypeEnum chooses the purchase order handler, and ReferenceID
        ' -7 points it at the staged rows.
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen]) VALUES (@Type, -7, 1, GETDATE())", hshOrder)

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The staged bin lines are removed once processed, so an empty table shows the order was
        ' taken in rather than left staged.
        Assert.Equal(0L, CLng(ServerQueueTests.Value(typConnection, "SELECT COUNT(*) FROM [ServerPurchaseOrderBinLine]")))
        ' The database starts empty, so the only PurchaseOrder row is the one processing created
        ' from the staged order.
        Dim typRead As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(CLng(ServerQueueTests.Value(typConnection, "SELECT [ID] FROM [PurchaseOrder]")), typConnection, True)
        Assert.Equal("HH-0007", typRead.OrderNo)
        Assert.Equal("DD-7", typRead.DeliveryDocketNo)
        Assert.Equal(lProductID, typRead.PurchaseOrderLines.Single().ProductID)
        ' This overload of Assert.Equal compares the two values rounded to 2 decimal places, so a
        ' stored quantity of 2.0000 still matches.
        Assert.Equal(2, typRead.PurchaseOrderLines(0).QtyReceived, 2)
        ' The batch B7 from the staged bin line has to come back as the line's single batch
        ' detail.
        Assert.Equal("B7", typRead.PurchaseOrderLines(0).BatchDetailLines.Single().SerialBatch)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LabelCheckOfADeletedBulkSlipIsSkippedWithoutLeavingItsTransactionOpen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Looks up the Param ID of the Deleted physical status through its NumField1 value,
        ' because the slip's StatusID stores the Param row's ID and not the enum number.
        Dim hshCheck As New Hashtable From {{"@StatusID", clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Deleted, ManageParameters.ReturnTypes.NumField1)},
                                            {"@Type", CInt(eServerQueueReferenceType.LabelVerification)}}
        ' Insert returns the new row's ID; storing it in the same hashtable lets the verification
        ' and queue inserts below, and the final check, use it as @SlipID.
        hshCheck("@SlipID") = ServerQueueTests.Insert(typConnection, "INSERT INTO [CustomerOrderBulkSlip] ([SlipNumber], [StatusID], [WarehouseID], [PrincipalID], [ManifestID]) VALUES ('BP1', @StatusID, 4, 3, 77)", hshCheck)
        ' The verification row names manifest 77, the same manifest the slip carries.
        hshCheck("@CheckID") = ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerLabelVerification] ([BulkSlipID], [ManifestID]) VALUES (@SlipID, 77)", hshCheck)
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen]) VALUES (@Type, @CheckID, 1, GETDATE())", hshCheck)

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The deleted slip is skipped partway through processing, so this checks that the skip
        ' path also closed the transaction it opened.
        Assert.False(typConnection.dbcConnector.IsInTransaction())
        ' The queue entry is removed even though its slip was skipped, so it is not processed
        ' again on the next run.
        Assert.Equal(0L, CLng(ServerQueueTests.Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        ' The deleted slip's labels are not marked verified.
        Assert.Equal(0L, CLng(ServerQueueTests.Value(typConnection, "SELECT [LabelsVerifiedFlag] FROM [CustomerOrderBulkSlip] WHERE [ID] = @SlipID", hshCheck)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesTemplateGivesAnOrderWithItsCustomerStatusAndLines()
        Dim typConnection As clsConnectionVars = SalesQuoteTests.ConnectWithoutGeocoding()
        Dim lCartonID As Long = SalesQuoteTests.AddStockedProduct(typConnection)
        Dim typTemplate As cls_SalesOrder = SalesQuoteTests.NewOrder(lCartonID)
        ' Adds a second line of 2 at 2.5, whose LineExtension is 2 × 2.5 = 5, next to the first
        ' line from NewOrder, so the copy has to carry more than one line.
        typTemplate.SalesOrderLines = {typTemplate.SalesOrderLines(0), New cls_SalesOrderLine With {.LineNumber = "2", .ProductID = 31, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 2, .ProductUOMID = lCartonID, .UnitPrice = 2.5, .LineExtension = 5}}
        ' InsertSalesOrder returns the template's number; it is the first template in an empty
        ' database, so it gets ST0001.
        Assert.Equal("ST0001", clsSalesOrder_Template.InsertSalesOrder(typTemplate, typConnection))
        Dim typRead As cls_SalesOrder = clsSalesOrder_Template.GetSalesOrderDetail(typTemplate.ID, typConnection)

        ' Builds the order from the template as read back from the database, not from the object
        ' that was inserted; 77 is the status the new order is given.
        Dim typOrder As cls_SalesOrder = clsSalesOrder_Template.GetSalesOrderFromSalesTemplate(typRead, 77, typConnection)

        Assert.Equal(12L, typOrder.CustomerID)
        Assert.Equal(77L, typOrder.OperationalStatusID)
        ' Sorted in descending order before comparing, so the test does not depend on the order
        ' the lines come back in.
        Assert.Equal({5.0, 2.0}, typOrder.SalesOrderLines.Select(Function(l) CDbl(l.QtyOrdered)).OrderByDescending(Function(d) d).ToArray)
        ' The lines are new ones of the order, from its warehouse.
        Assert.All(typOrder.SalesOrderLines, Sub(l)
                                                 ' An ID of 0 shows each line is new and unsaved, not
                                                 ' a reference to the template's stored line.
                                                 Assert.Equal(0L, l.ID)
                                                 Assert.Equal(4L, l.WarehouseID)
                                             End Sub)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrderCostIsFoundByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The cost is tied to a PURCHASE_COST Param row with code FREIGHT, which the read below
        ' has to join back in as _CostCode.
        Dim typCost As New cls_PurchaseOrderCostDetail With {.PurchaseOrderID = 5, .PurchaseCostID = TestDatabase.AddParam(typConnection, "PURCHASE_COST", "FREIGHT", 0), .CostResult = 42.5}
        Assert.True(clsPurchaseOrderCostDetail.InsertPurchaseOrderCostDetail(typCost, typConnection))
        ' The table is empty before the insert, so its only row holds the ID the insert created.
        Dim lCostID As Long = CLng(ServerQueueTests.Value(typConnection, "SELECT [ID] FROM [PurchaseOrderCostDetail]"))

        Dim typRead As cls_PurchaseOrderCostDetail = clsPurchaseOrderCostDetail.GetPurchaseOrderCostDetail(lCostID, typConnection)

        Assert.Equal(lCostID, typRead.ID)
        Assert.Equal(42.5, typRead.CostResult)
        ' _CostCode is not stored on the cost row; it comes from the Param row that PurchaseCostID
        ' points to.
        Assert.Equal("FREIGHT", typRead._CostCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

#End Region

#Region "Manufacturing"

    <Fact>
    Public Sub CalendarPeriodWithoutItsOwnDailyFiguresTakesTheLinesQuantityAndStages()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The line makes 2 a day (NumField1) in 1 stage (NumField2).
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        Dim typYear As New cls_MFG_ProductionLineYear With {.Name = "2027", .StartDate = #1/4/2027#, .EndDate = #12/31/2027#, .NoOfPeriods = 1, .ProductionLineID = lLineID, .Active = 1, .RevisionNumber = 1}
        ' The single period has an empty _Day list, so it has no daily figures of its own and
        ' SaveCalendar has to fall back to the production line's figures.
        typYear._Calendar = {New cls_MFG_ProductionLineCalendar With {.PeriodCode = "P01", .PeriodName = "January", .PeriodShortName = "Jan", .PeriodStartDate = #1/4/2027#, .PeriodEndDate = #1/29/2027#, ._Day = {}}}

        Assert.True(clsMFGProductionLineYear.SaveCalendar(typYear, typConnection))

        ' Finds the year's ID through the list filtered to this production line, then reads the
        ' full year with its calendar by that ID.
        Dim typRead As cls_MFG_ProductionLineYear = clsMFGProductionLineYear.GetMFG_ProductionLineYear(clsMFGProductionLineYear.GetMFG_ProductionLineYearList(" WHERE [ProductionLineID] = " & lLineID, typConnection)(0).ID, typConnection)
        ' 2 is the line's daily quantity from NumField1, copied onto the period because the period
        ' had none.
        Assert.Equal(2D, CDec(typRead._Calendar.Single().DefaultDailyQty))
        Assert.Equal(1D, CDec(typRead._Calendar(0).DefaultDailyStages))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PropertySetListsAPropertyWithoutACategoryByTheIDItsInsertGave()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' No category is set, so the property set's read has to return the line even with no
        ' category to join to.
        Dim typGloss As New cls_QA_MasterProperties With {.SectionText = "Physical", .Property = "Gloss", .Description = "Gloss at 60 degrees", .DisplayOrder = 1}
        Assert.True(clsQAMasterProperties.InsertQA_MasterProperties(typGloss, typConnection))
        Dim typSet As New cls_QA_PropertySet With {.Code = "PAINT", .Description = "Paint properties"}
        ' Uses the ID that InsertQA_MasterProperties wrote back onto typGloss; the line would
        ' point at nothing if the insert left the ID unset.
        typSet.Lines.Add(New cls_QA_PropertySetLine With {.LineNo = 1, .MasterPropertyID = typGloss.ID, .DisplayOrder = 1})
        Assert.True(clsQA_PropertySet.InsertQA_PropertySet(typSet, typConnection))

        Dim typLine As cls_QA_PropertySetLine = Assert.Single(clsQA_PropertySet.GetQA_PropertySet(typSet.ID, typConnection).Lines)

        Assert.Equal("Gloss", typLine._Property)
        Assert.Equal("Gloss at 60 degrees", typLine._Description)
        ' An empty string, not Nothing, is what the read gives when there is no category.
        Assert.Equal("", typLine._CategoryText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LabTestLinkAndFormulaWorkCentreAreChangedThroughTheIDTheirInsertGave()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim typViscosity As New cls_QA_ProductLabTest With {.ProductID = lResin, .LabTestID = TestDatabase.AddParam(typConnection, "QAPL", "VISC", 0)}
        ' Inserts two lab tests on the same product, VISC and COLOUR, so the delete below has to
        ' remove only the one whose ID it holds.
        Assert.True(clsQA_ProductLabTest.InsertQA_ProductLabTest(typViscosity, typConnection))
        Assert.True(clsQA_ProductLabTest.InsertQA_ProductLabTest(New cls_QA_ProductLabTest With {.ProductID = lResin, .LabTestID = TestDatabase.AddParam(typConnection, "QAPL", "COLOUR", 0)}, typConnection))
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        Dim typFMWorkCentre As New cls_FML_FMWorkCentre With {.FormulaID = typFormula.ID, .WorkCentreID = typCentre.ID, .MaxQuantity = 500, .IsDefault = YesNoType.Yes}
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(typFMWorkCentre, typConnection))

        ' Deletes VISC through the object whose ID its insert filled in.
        Assert.True(clsQA_ProductLabTest.DeleteQA_ProductLabTest(typViscosity, typConnection))
        typFMWorkCentre.MaxQuantity = 800
        ' Updates through the ID InsertFML_FMWorkCentre set; the read below shows the change from
        ' 500 to 800 reached the stored row.
        Assert.True(clsFMWorkCentre.UpdateFML_FMWorkCentre(typFMWorkCentre, typConnection))

        ' Only COLOUR is left, which shows the delete removed one row and not every lab test of
        ' the product.
        Assert.Equal("COLOUR", Assert.Single(clsQA_ProductLabTest.GetProductLabTestDetail(lResin, typConnection).Tables(0).Rows.Cast(Of DataRow))("Code").ToString)
        Assert.Equal(800.0, CDbl(clsFMWorkCentre.GetFML_FMWorkCentre(typFMWorkCentre.ID, typConnection).MaxQuantity))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchWhoseStatusChangedSinceItWasReadIsNotDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))

        ' The caller read it as scheduled; it is entered.
        Assert.False(clsMasterBatch.DeleteMasterBatch(typMaster.ID, clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Scheduled, ManageParameters.ReturnTypes.NumField1), False, typConnection))

        ' The refusal is logged under the clsMasterBatch_1 code and not raised as an exception, so
        ' it is read from the message history.
        Assert.EndsWith("clsMasterBatch_1", typConnection.chlHandler.GetMessageHistory().Trim)
        ' The master batch and both its cards remain, so nothing was deleted before the status
        ' check refused.
        Assert.Equal(1L, CLng(ServerQueueTests.Value(typConnection, "SELECT COUNT(*) FROM [FML_MasterBatch]")))
        Assert.Equal(2L, CLng(ServerQueueTests.Value(typConnection, "SELECT COUNT(*) FROM [FML_BatchCard]")))
    End Sub

    <Fact>
    Public Sub MasterBatchListsTheWorkCentreOfEachOfItsFormulas()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))

        ' Returns the work centre of each formula, keyed by formula ID, so several cards on one
        ' formula give a single entry.
        Dim colCentres As SortedDictionary(Of Long, cls_FML_FMWorkCentre) = clsMasterBatch.GetMBFormulaWorkCentres(typMaster, typConnection)

        ' Its two cards share one formula, made on MIX1.
        Dim kvpCentre As KeyValuePair(Of Long, cls_FML_FMWorkCentre) = Assert.Single(colCentres)
        ' The one key is the cards' shared formula ID.
        Assert.Equal(typMaster.BatchLines(0).FormulaID, kvpCentre.Key)
        Assert.Equal("MIX1", kvpCentre.Value._WorkCentre.Code)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CardBelowItsWorkCentresMinimumIsToldInTheCapacityUnitsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        ' MIX1 makes at least 150 kilograms a batch: the card of 100 is too small.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FML_FMWorkCentre] SET [MinQuantity] = 150, [CapacityUOMID] = @KG",
                                                       New Hashtable From {{"@KG", TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "KG", 0)}}))
        ' Reads the only formula work centre again after the SQL update, so the list holds the new
        ' minimum of 150 and the KG capacity unit.
        Dim lstCentres As New List(Of cls_FML_FMWorkCentre) From {clsFMWorkCentre.GetFML_FMWorkCentre(CLng(ServerQueueTests.Value(typConnection, "SELECT [ID] FROM [FML_FMWorkCentre]")), typConnection, True)}
        ' FormulaQty is set equal to Quantity on every card, so the capacity check compares the
        ' card's 100 with the minimum of 150.
        For Each typCard As cls_FML_BatchCard In typMaster.BatchLines
            typCard.FormulaQty = typCard.Quantity
        Next

        ' The check returns False because 100 is below the minimum of 150.
        Assert.False(clsMasterBatch.CapacityCheckForNewMaster(typMaster, lstCentres, typConnection, 0D))

        ' The message gives the work centre code, the minimum to three decimals, the capacity
        ' unit's code and the card's quantity, in that order.
        Assert.Contains("clsBatchCard_13: MIX1, 150.000, KG, 100.000", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' PAINT (made on MIX1, no limits) takes 50 kilograms of BASE a 100; BASE is made on MIX2 in fixed batches of 100 (its minimum is its
    ''' maximum). Returns the paint formula with its lines; lPaint and lBase are the products.
    ''' </summary>
    Private Shared Function PaintOnBase(ByVal typConnection As clsConnectionVars, ByRef lPaint As Long, ByRef lBase As Long) As cls_FML_Formula
        lPaint = FormulaTests.SeedProduct(typConnection, "PAINT")
        lBase = FormulaTests.SeedProduct(typConnection, "BASE")
        Dim lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        ' The paint product's stock UOM is used as the kilogram unit of both formulas and of the
        ' capacities.
        Dim lKG As Long = CLng(ServerQueueTests.Value(typConnection, "SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = @ID", New Hashtable From {{"@ID", lPaint}}))
        Dim typBase As New cls_FML_Formula With {.Code = "BASE", .Description = "Base", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        typBase.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .SortingPosition = 1, .ProductID = lResin, .Quantity = 100, .UOMID = lKG})
        typBase.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lBase, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typBase, False, typConnection))
        Dim typPaint As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        ' OtherFormulaID links the paint's BASE line to the BASE formula, which is what lets a
        ' paint card make its base as a sub batch.
        typPaint.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .SortingPosition = 1, .ProductID = lBase, .Quantity = 50, .UOMID = lKG, .OtherFormulaID = typBase.ID})
        typPaint.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typPaint, False, typConnection))
        For Each typFormula As cls_FML_Formula In {typBase, typPaint}
            Assert.True(clsProcedure.InsertFML_Procedure(New cls_FML_Procedure With {.FormulaID = typFormula.ID, .Hours = 1}, typConnection))
            Dim typCentre As New cls_MFG_WorkCentre With {.Code = If(typFormula Is typBase, "MIX2", "MIX1"), .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
            Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
            ' The base work centre gets 100 as both minimum and maximum, so base is made only in
            ' whole batches of 100; paint gets 0 for both, meaning no limit.
            Dim decSize As Decimal = If(typFormula Is typBase, 100D, 0D)
            Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(New cls_FML_FMWorkCentre With {.FormulaID = typFormula.ID, .WorkCentreID = typCentre.ID, .IsDefault = YesNoType.Yes, .MinQuantity = decSize, .MaxQuantity = decSize, .CapacityUOMID = lKG}, typConnection))
        Next
        ' Procedures and wastage are cached a formula ID at a time for the process.
        clsProcedure.ClearProcedureCache(typConnection)
        ' Cleared after all the inserts, so the batch card calls that follow read the new
        ' procedures and wastage rather than anything cached before.
        clsFML_Wastage.ClearWastageCache(typConnection)
        ' The formula is read back from the database so its lines carry stored IDs, including the
        ' OtherFormulaID link to BASE.
        Return clsFormula.GetFML_Formula(typPaint.ID, typConnection)
    End Function

    ''' <summary>A master batch of paint, entered, with one card of the quantity in kilograms (making its base when bMakeBase).</summary>
    Private Shared Function PaintMaster(ByVal typConnection As clsConnectionVars, ByVal typPaint As cls_FML_Formula, ByVal lPaint As Long, ByVal decQuantity As Decimal, ByVal bMakeBase As Boolean) As cls_FML_MasterBatch
        Dim typMaster As New cls_FML_MasterBatch With {.ProductID = lPaint, .FormulaID = typPaint.ID, .Quantity = decQuantity, .UOMID = typPaint.UOMID, .ScheduleStartDate = #2/1/2027#, .ScheduleDueDate = #2/5/2027#,
                                                       .StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Entered, ManageParameters.ReturnTypes.NumField1)}
        ' The card's single BASE line is half the quantity, since paint takes 50 of base per 100:
        ' a card of 560 needs 280 of base.
        typMaster.BatchLines = {New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = decQuantity, .FormulaQty = decQuantity, .UOMID = typPaint.UOMID, .WarehouseID = 3,
                                                             .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)), .ScheduledDate = #2/1/2027#, .EnteredDate = #1/20/2027#,
                                                             .FormulaID = typPaint.ID, .Formula = typPaint, ._CreateSubBatches = bMakeBase, .BatchProcLines = {},
                                                             .BatchLines = {New cls_FML_BatchCardLine With {.ProductID = typPaint.FormulaLines(0).ProductID, .StdQuantity = decQuantity / 2, .MixName = "Mix", ._SOHConvQty = 1}}}}
        ' The message history is passed as the failure text, so a failed insert shows why.
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True), typConnection.chlHandler.GetMessageHistory())
        Return typMaster
    End Function

    ''' <summary>The live cards of a product, smallest first.</summary>
    Private Shared Function LiveCards(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long) As Decimal()
        ' Cancelled cards are excluded and the rest sorted by quantity ascending, so tests can
        ' compare the result with a fixed array.
        Return typConnection.dbcConnector.GetDataSet("SELECT [Quantity] FROM [FML_BatchCard] WHERE [ProductID] = @ProductID AND [StatusID] <> @CancelledID ORDER BY [Quantity]",
                                                     New Hashtable From {{"@ProductID", lProductID}, {"@CancelledID", CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection))}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray
    End Function

    <Fact>
    Public Sub FixedSizeWorkCentreMakesOneCardForEachWholeOrPartSize()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint, lBase As Long
        Dim typPaint As cls_FML_Formula = PaintOnBase(typConnection, lPaint, lBase)

        ' 560 of paint takes 280 of base: three batches of 100, not four.
        PaintMaster(typConnection, typPaint, lPaint, 560, True)

        ' 280 / 100 = 2.8 batches, rounded up to 3; each card takes the full fixed size, so the
        ' last part-batch of 80 becomes a card of 100.
        Assert.Equal({100D, 100D, 100D}, LiveCards(typConnection, lBase))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FixedSizeBaseCardOfTheSameMasterBatchIsKeptWhenItsNeedFitsOneBatch()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint, lBase As Long
        Dim typPaint As cls_FML_Formula = PaintOnBase(typConnection, lPaint, lBase)
        ' bMakeBase is False, so the insert makes no base card; the base card is added by hand
        ' below.
        Dim typMaster As cls_FML_MasterBatch = PaintMaster(typConnection, typPaint, lPaint, 160, False)
        ' The paint card's base is on a card of the same master batch.
        Dim typBaseCard As New cls_FML_BatchCard With {.ProductID = lBase, .Quantity = 100, .FormulaQty = 100, .UOMID = typPaint.UOMID, .WarehouseID = 3, .StatusID = typMaster.BatchLines(0).StatusID,
                                                       .ScheduledDate = #2/1/2027#, .EnteredDate = #1/20/2027#, .FormulaID = typPaint.FormulaLines(0).OtherFormulaID, .MasterBatchID = typMaster.ID,
                                                       .ParentBatchCardID = typMaster.BatchLines(0).ID, .BatchProcLines = {},
                                                       .BatchLines = {New cls_FML_BatchCardLine With {.ProductID = CLng(ServerQueueTests.Value(typConnection, "SELECT [ID] FROM [Product] WHERE [Code] = 'RESIN'")), .StdQuantity = 100, .MixName = "Mix", ._SOHConvQty = 1}}}
        ' The base card is a child of the paint card through ParentBatchCardID, inside the same
        ' master batch.
        Assert.True(clsBatchCard.InsertFML_BatchCard(typBaseCard, Nothing, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' Regenerated from its top card, the paint, which makes its base.
        Dim typRead As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection, True)
        ' Only the paint card is kept, so regeneration starts from the top card and has to decide
        ' what to do with the existing base card.
        typRead.BatchLines = {typRead.BatchLines.Single(Function(c) c.ProductID = lPaint)}
        typRead.BatchLines(0)._CreateSubBatches = True

        ' The paint card's need of 160 / 2 = 80 fits within one fixed batch of 100.
        Assert.True(clsMasterBatch.UpdateChildBatchCards(typRead, Nothing, typRead.ID, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' 160 of paint takes 80 of base: its one fixed batch of 100 stays on the card, and no master batch is split off for it.
        Assert.Equal({100D}, LiveCards(typConnection, lBase))
        ' A single master batch shows the kept base card was not moved into a master batch of its
        ' own.
        Assert.Equal(1L, CLng(ServerQueueTests.Value(typConnection, "SELECT COUNT(*) FROM [FML_MasterBatch]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

#End Region

#Region "Finance"

    <Fact>
    Public Sub PurchaseOrderReceiptIsDistributedFromItsDocumentTypesAccountToInventoryAndItsCancelledJournalUndistributesIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The shared distribution setup runs first; the two GL matrix names below are then added
        ' on top of it.
        DistributionTests.AddDistributionSetUp(typConnection)
        Dim lInventoryMatrixID As Long = TestDatabase.AddParam(typConnection, "GL_MATRIX_NAME", "INVENTORY_VALUE", 0)
        Dim lReceiptMatrixID As Long = TestDatabase.AddParam(typConnection, "GL_MATRIX_NAME", "GOODS_RECEIVED", 0)
        ' The shipped row of purchase order receipts, keyed (NumField1) by the number the stock rows' DocumentType holds, takes the site's GL matrix (NumField2).
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField2] = @MatrixID WHERE [Param] = 'STOCK_DISTRIBUTION_DOC_TYPE' AND [NumField1] = @Type", New Hashtable From {{"@MatrixID", lReceiptMatrixID}, {"@Type", CInt(eStockDistributionType.PurchaseOrderReceived)}}))
        ' Turns on storing stock value in the GL, so GenerateDistributions writes a journal rather
        ' than only updating stock rows.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'STORE_STOCK_VALUE_IN_GL', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
        ' The client ledger maps the inventory matrix to account 14 and the goods-received matrix
        ' to account 61, both at location 3; these are the numbers the journal lines are checked
        ' against.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger With {.WarehouseLocationID = 3,
            .MatrixAccounts = New Dictionary(Of Long, Long) From {{lInventoryMatrixID, 14}, {lReceiptMatrixID, 61}}}}, typConnection)
        ' Try/Finally makes sure the global client library is reset even when an assertion fails.
        Try
            ' 10 of product 7 received on order 55 at 2.50 into warehouse 1, not invoiced, its cost not changed.
            Dim dtlRows As New DataTable
            For Each sColumn As String In {"DistributionID", "ProductID", "DocumentID", "DocumentType", "Quantity", "ProductCost", "IsReversed", "DistributedAmount", "WarehouseID",
                                           "InvoiceDistributionAmount", "ReceivedDistributionAmount", "CostsNotUpdated"}
                dtlRows.Columns.Add(sColumn, GetType(Decimal))
            Next
            dtlRows.Columns.Add("DocumentDate", GetType(Date))
            ' The values follow the column order above; Quantity 10 × ProductCost 2.5 gives the 25
            ' distributed.
            dtlRows.Rows.Add(0, 7, 55, eStockDistributionType.PurchaseOrderReceived, 10, 2.5, 0, 0, 1, 0, 0, YesNoType.Yes, Today)
            Dim lstJournalIDs As New List(Of Long)

            Assert.True(New clsDistributions_Inventory().GenerateDistributions(dtlRows, lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(Assert.Single(lstJournalIDs), typConnection)
            ' Sorted by amount, so the credit of -25 comes before the debit of 25, matching the
            ' expected array.
            Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [GL_LocationID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & typJournal.ID & " ORDER BY [Amount]")
            ' Each line is formatted as account:location:amount; the receipt account 61 is
            ' credited and inventory 14 is debited by 25.
            Assert.Equal({"61:3:-25", "14:3:25"}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0)) & ":" & CLng(r(1)) & ":" & CDec(r(2)).ToString("0.##")).ToArray())
            Assert.Equal("Purchase order received", typJournal.JournalDescription)
            ' Its journal type is a JOURNAL_TYPE row: the general journal the shipped list gives.
            Assert.Equal(clsParamVar.GetID(typConnection, "JOURNAL_TYPE", eJournalType.GeneralJournal, ManageParameters.ReturnTypes.NumField1), typJournal.JournalTypeID)
            ' The amount is also written back to the stock distribution row, which is what the
            ' cancellation below has to undo.
            Assert.Equal(25D, CDec(ServerQueueTests.Value(typConnection, "SELECT [DistributedAmount] FROM [WMS_StockDistribution]")))

            ' Cancelling the journal takes the 25 back off the receipt's stock record and marks it to be distributed again.
            Assert.True(clsDistributions_Inventory.CancelJournal(typJournal, typConnection))
            ' Both columns are read in one scalar: DistributedAmount back to 0 and
            ' NeedsRedistributionFlag set to 1.
            Assert.Equal("0:1", CStr(ServerQueueTests.Value(typConnection, "SELECT CAST(CAST([DistributedAmount] AS INT) AS NVARCHAR(10)) + ':' + CAST([NeedsRedistributionFlag] AS NVARCHAR(10)) FROM [WMS_StockDistribution]")))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Passing Nothing puts the globals back to no client library, so later tests do not
            ' see this ledger.
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

#End Region

    <Fact>
    Public Sub APackageSheetOfTwoLinesPrintsBothLines()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo]) VALUES ('P-8')"))
        ' The package ID is read straight after its insert, before the product inserts change
        ' Identity.
        Dim lPackageID As Long = dbc.Identity
        For Each sCode As String In {"BOLT", "NUT"}
            Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES (@Code, @Code, @Code)", New Hashtable From {{"@Code", sCode}}))
            ' dbc.Identity is read while the hashtable is being built, before this ExecSQL runs,
            ' so it still holds the new product's ID.
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_PackageLine] ([PackageID], [ProductID], [Quantity]) VALUES (@PackageID, @ProductID, 5)", New Hashtable From {{"@PackageID", lPackageID}, {"@ProductID", dbc.Identity}}))
        Next

        Dim iPreviews As Integer
        ' Assert.Single fails unless exactly one page was previewed, so both lines have to fit on
        ' one page.
        Dim sPage As String = Assert.Single(ServicesPrintTests.PreviewMarkups(Sub() Assert.True(clsPackageSheetPrint.PrintPackage(lPackageID, False, typConnection)), iPreviews))

        ' Each line has its own row under the shipped header (50 mm), one line height (6 mm) apart.
        Assert.Contains("<LABEL Y=""50"" X=""10"">BOLT<", sPage)
        Assert.Contains("<LABEL Y=""56"" X=""10"">NUT<", sPage)
        ' Checks a 20 × 5 area at X 10, Y 56 of the rendered page for ink, so the NUT row is
        ' really drawn and not only present in the markup.
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 10, 56, 20, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
