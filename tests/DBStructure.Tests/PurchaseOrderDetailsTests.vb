''' <summary>What a purchase order carries beside its lines: instructions, shipping details, cost details and their templates, cost updates, requests gathered into orders, completed, reversed and read back with their lines, the product cost a receipt averages, and a purchase credit's invoice printed to a PDF, on the stand-in database.</summary>
Public Class PurchaseOrderDetailsTests

    ''' <summary>Runs SQL with parameters and returns the new row's ID.</summary>
    Private Shared Function Insert(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal hshParameters As Hashtable) As Long
        ' The null-conditional operator leaves the assertion message as Nothing when the connector
        ' holds no exception. Identity must be read straight after ExecSQL, before any other
        ' insert replaces it.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub PurchaseOrderInstructionIsFoundByItsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInstruction As New cls_PurchaseOrderInstruction With {.Code = "FRAGILE", .Description = "Fragile goods", .Instruction = "Stack no more than two high", .Sorting = 1, .Active = 1, .WarehouseID = 4, .IsAutoPrint = DBConnector.YesNoType.Yes}

        Assert.True(clsPurchaseOrderInstruction.InsertPurchaseOrderInstruction(typInstruction, typConnection))

        ' The read takes a raw WHERE clause, leading space included, and returns the first match
        ' as an object.
        Dim typRead As cls_PurchaseOrderInstruction = clsPurchaseOrderInstruction.GetPurchaseOrderInstruction(" WHERE [Code] = 'FRAGILE'", typConnection)
        Assert.Equal("Stack no more than two high", typRead.Instruction)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.IsAutoPrint)
        ' With no ID to exclude, the saved instruction itself counts, so its code is reported as
        ' existing.
        Assert.True(clsPurchaseOrderInstruction.IsExist_Instruction("FRAGILE", typConnection))
        ' The instruction being edited does not count as a second one with its code.
        Assert.False(clsPurchaseOrderInstruction.IsExist_Instruction("FRAGILE", typConnection, typRead.ID))
        typRead.Description = "Fragile"
        ' The object read back carries its ID, so the update writes over the same row and does not
        ' add a second one.
        Assert.True(clsPurchaseOrderInstruction.UpdatePurchaseOrderInstruction(typRead, typConnection))
        ' GetInstructionDetails returns a DataSet. Single() proves that warehouse 4 has exactly
        ' one instruction and that it holds the updated description.
        Assert.Equal("Fragile", clsPurchaseOrderInstruction.GetInstructionDetails(typConnection, " WHERE [WarehouseID] = 4").Tables(0).Rows.Cast(Of DataRow).Single()("Description").ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ShippingDetailOfAPurchaseOrderIsSavedChangedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typShipping As New cls_PurchaseOrderShippingDetail With {.PurchaseOrderID = 7, .VesselName = "Southern Star", .DespatchDate = New Date(2026, 3, 1), .ETADate = New Date(2026, 4, 2),
                                                                  .BillOfLadingNumber = "BL-100", .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsPurchaseOrderShippingDetail.InsertPurchaseOrderShippingDetail(typShipping, typConnection))
        Dim typRead As cls_PurchaseOrderShippingDetail = clsPurchaseOrderShippingDetail.GetPurchaseOrderShippingDetail(" WHERE [PurchaseOrderID] = 7", typConnection)
        Assert.Equal("Southern Star", typRead.VesselName)
        Assert.Equal(New Date(2026, 4, 2), typRead.ETADate)
        ' Only ArrivalDate changes; the other fields keep what was read, so the update has to
        ' write them back unchanged.
        typRead.ArrivalDate = New Date(2026, 4, 5)

        Assert.True(clsPurchaseOrderShippingDetail.UpdatePurchaseOrderShippingDetail(typRead, typConnection))
        Assert.Equal(New Date(2026, 4, 5), clsPurchaseOrderShippingDetail.GetPurchaseOrderShippingDetail(typRead.ID, typConnection).ArrivalDate)

        Assert.True(clsPurchaseOrderShippingDetail.DeletePurchaseOrderShippingDetail(typRead, typConnection))
        ' A read that finds no row returns an object whose ID is 0. That is how the tests here
        ' detect a missing record.
        Assert.Equal(0L, clsPurchaseOrderShippingDetail.GetPurchaseOrderShippingDetail(" WHERE [PurchaseOrderID] = 7 AND [Active] = 1", typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CostDetailsOfAnOrderAreSavedAndKeptAsItsSuppliersTemplate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFreightID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST", "FRT", 0)
        Dim lDutyID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST", "DUTY", 0)
        ' The order is never saved: ID 7 and SupplierID 3 serve only as the keys the cost details
        ' and the template are written and read under.
        Dim typOrder As New cls_PurchaseOrder With {.ID = 7, .SupplierID = 3}
        ' Freight at 5% is kept; duty with no rate is left out.
        typOrder.PurchaseOrderCostDetails.Add(New cls_PurchaseOrderCostDetail With {.PurchaseCostID = lFreightID, .CostMethodENum = 1, .Rate1 = 5, .Rate1IsPercent = DBConnector.YesNoType.Yes})
        ' CostMethodENum is 1 like the freight line, but no Rate1 is set. Rate1 is the only
        ' difference the test gives between the kept and the dropped detail.
        typOrder.PurchaseOrderCostDetails.Add(New cls_PurchaseOrderCostDetail With {.PurchaseCostID = lDutyID, .CostMethodENum = 1})

        Assert.True(clsPurchaseOrderCostDetail.InsertPurchaseOrderCostDetail_List(typOrder, typConnection))
        clsPurchaseOrderCostDetailTemplate.InsertPurchaseOrderCostDetail_List(typOrder, New cls_PurchaseOrderCostDetailTemplate With {.ProductID = 31, .SupplierID = 3}, typConnection)

        Dim typCost As cls_PurchaseOrderCostDetail = clsPurchaseOrderCostDetail.GetPurchaseOrderCostDetail(" WHERE [PurchaseOrderID] = 7", typConnection)
        Assert.Equal("FRT", typCost._CostCode)
        ' The third argument compares the Double rate to 2 decimal places.
        Assert.Equal(5, typCost.Rate1, 2)
        Assert.Single(clsPurchaseOrderCostDetail.GetPurchaseOrderCostDetail_Dataset(" WHERE [PurchaseOrderID] = 7", typConnection).Tables(0).Rows)
        Dim typTemplate As cls_PurchaseOrderCostDetailTemplate = clsPurchaseOrderCostDetailTemplate.GetPurchaseOrderCostDetailTemplate(" WHERE [ProductID] = 31 AND [SupplierID] = 3", typConnection)
        Assert.Equal(lFreightID, typTemplate.PurchaseCostID)
        Assert.Equal(5, typTemplate.Rate1, 2)
        ' The template is saved Active even though no Active value was set on the template object
        ' passed in.
        Assert.Equal(DBConnector.YesNoType.Yes, typTemplate.Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrderInAnOpenCostUpdateIsFoundUntilTheUpdateIsDone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two cost update statuses, OPEN with value 1 and DONE with value 3. Whether the order
        ' counts as being in a cost update depends on which one the update has.
        Dim lOpenID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST_UPDATE_STATUS", "OPEN", 1)
        Dim lDoneID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST_UPDATE_STATUS", "DONE", 3)
        ' The order is inserted directly. Its OrderNo and BackOrderNo are what
        ' ArePurchaseOrdersInCostUpdate reports, joined by a hyphen as PO0009-00.
        Dim lOrderID As Long = Insert(typConnection, "INSERT INTO [PurchaseOrder] ([OrderNo], [BackOrderNo]) VALUES ('PO0009', '00')", New Hashtable)
        ' The update row is inserted directly with the OPEN status, and its new ID becomes the
        ' update object's ID.
        Dim typUpdate As New cls_PurchaseOrderCostUpdate With {.ID = Insert(typConnection, "INSERT INTO [PurchaseOrderCostUpdate] ([UpdateNo], [StatusID]) VALUES ('CU0001', @StatusID)", New Hashtable From {{"@StatusID", lOpenID}})}
        ' The charge line's PurchaseOrderID is what ties the order to this cost update. The line,
        ' charge and cost values are not checked.
        typUpdate.LineExtraCharges.Add(New cls_PurchaseOrderCostUpdateLineExtraCharge With {.PurchaseOrderID = lOrderID, .PurchaseOrderLineID = 21, .ExtraChargeID = 2, .ProductCost = 12.5})

        Assert.True(clsPurchaseOrderCostUpdateLineExtraCharge.SavePurchaseOrderCostUpdateLineExtraCharges(typUpdate, typConnection))

        ' An update ID of 0 excludes no update, so the open update holding the order is found.
        Assert.True(clsPurchaseOrderCostUpdateLineExtraCharge.IsPurchaseOrderInCostUpdate(lOrderID, 0, typConnection))
        ' The update itself is left out when it is the one being edited.
        Assert.False(clsPurchaseOrderCostUpdateLineExtraCharge.IsPurchaseOrderInCostUpdate(lOrderID, typUpdate.ID, typConnection))
        Dim sFound As String = ""
        ' The order IDs go in as a list, and sFound is filled with the numbers of the orders that
        ' were found.
        Assert.True(clsPurchaseOrderCostUpdateLineExtraCharge.ArePurchaseOrdersInCostUpdate(New List(Of Long) From {lOrderID}, 0, typConnection, sFound))
        Assert.Contains("PO0009-00", sFound)
        ' The UPDATE has no WHERE clause, so it moves every cost update to DONE. There is only one
        ' here, and once it is done the order is no longer reported.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [PurchaseOrderCostUpdate] SET [StatusID] = @StatusID", New Hashtable From {{"@StatusID", lDoneID}}))
        Assert.False(clsPurchaseOrderCostUpdateLineExtraCharge.IsPurchaseOrderInCostUpdate(lOrderID, 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseRequestsGatheredForOrderingAreNumberedWithTheirLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typGather As New cls_PurchaseRequestToOrder With {.SupplierID = 3, .WarehouseID = 4, .ProductID = 31}
        typGather.RequestToOrderLines = {New cls_PurchaseRequestToOrderLine With {.PurchaseRequestLineID = 51, .SupplierID = 3, .CostPrice = 2.5D},
                                         New cls_PurchaseRequestToOrderLine With {.PurchaseRequestLineID = 52, .SupplierID = 3, .CostPrice = 4D}}

        Assert.True(clsPurchaseRequestToOrder.InsertPurchaseRequestToOrder(typGather, typConnection))

        Dim typRead As cls_PurchaseRequestToOrder = clsPurchaseRequestToOrder.GetPurchaseRequestToOrder(typGather.ID, typConnection)
        Assert.Equal("RO0001", typRead.RequestToOrderNo)
        Assert.Equal(4L, typRead.WarehouseID)
        Dim typLine As cls_PurchaseRequestToOrderLine = clsPurchaseRequestToOrderLine.GetPurchaseRequestToOrderLine(" WHERE [PurchaseRequestLineID] = 52", typConnection)
        Assert.Equal(typGather.ID, typLine.RequestToOrderID)
        Assert.Equal(4D, typLine.CostPrice)
        ' After the delete, a read by the same ID returns an object with ID 0, meaning no row was
        ' found.
        Assert.True(clsPurchaseRequestToOrder.DeletePurchaseRequestToOrder(typGather.ID, typConnection))
        Assert.Equal(0L, clsPurchaseRequestToOrder.GetPurchaseRequestToOrder(typGather.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An approved sundry request for warehouse 1 with two approved lines (gloves, goggles), saved (numbered PR); returns the request.</summary>
    Private Shared Function SaveApprovedRequest(ByVal typConnection As clsConnectionVars) As cls_PurchaseRequest
        ' The Approved line status ID is returned as a value and converted with CLng. Both lines
        ' of the request share it.
        Dim lApprovedID As Long = CLng(clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Approved, typConnection, ManageParameters.ReturnTypes.ID))
        Dim typRequest As New cls_PurchaseRequest With {.Reference = "Workshop", .RequestDate = Today, ._IsSundry = True, .ReceiverAddress = New cls_Address With {.Address = "9 Mill Lane", .Suburb = "Hilltop", .Postcode = "4100"},
                                                        .StatusID = CLng(clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Approved, typConnection, ManageParameters.ReturnTypes.ID))}
        typRequest.PurchaseRequestLines = {New cls_PurchaseRequestLine With {.LineNumber = "1", .ProductDesc = "Gloves", .QtyRequested = 12, .QtyApproved = 12, .LineStatusID = lApprovedID, .WarehouseID = 1},
                                           New cls_PurchaseRequestLine With {.LineNumber = "2", .ProductDesc = "Goggles", .QtyRequested = 2, .QtyApproved = 2, .LineStatusID = lApprovedID, .WarehouseID = 1}}
        ' InsertPurchaseRequest returns a String that is not empty when the request is saved. The
        ' request object comes back with its ID set, which the callers use.
        Assert.NotEqual("", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))
        Return typRequest
    End Function

    <Fact>
    Public Sub ApprovedRequestIsReversedToEnteredUntilALineIsOrdered()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        Dim typRequest As cls_PurchaseRequest = SaveApprovedRequest(typConnection)
        Dim sEnteredLine As String = clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID)

        ' Reversing an approved request that has no ordered line succeeds, returning the request
        ' to Entered and every line to the Entered line status.
        Assert.True(clsPurchaseRequest.ReversePurchaseRequest(typRequest.ID, typConnection))

        Dim typRead As cls_PurchaseRequest = clsPurchaseRequest.GetPurchaseRequestDetails(typRequest.ID, typConnection)
        Assert.Equal(ePurchaseRequestStatus.Entered, clsPurchaseRequestVar.GetStatusEnumValue(typRead.StatusID, typConnection))
        Assert.All(typRead.PurchaseRequestLines, Sub(l) Assert.Equal(CLng(sEnteredLine), l.LineStatusID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Approved again, with one line ordered: it is no longer reversed.
        Dim typOrdered As cls_PurchaseRequest = SaveApprovedRequest(typConnection)
        Assert.True(clsPurchaseRequestLine.CompleteLine(clsPurchaseRequest.GetPurchaseRequestDetails(typOrdered.ID, typConnection).PurchaseRequestLines(0).ID, 70, False, typConnection))
        ' With one line ordered the reversal is refused: it returns False and the request keeps
        ' its Approved status.
        Assert.False(clsPurchaseRequest.ReversePurchaseRequest(typOrdered.ID, typConnection))
        Assert.Equal(ePurchaseRequestStatus.Approved, clsPurchaseRequestVar.GetStatusEnumValue(clsPurchaseRequest.GetPurchaseRequest(typOrdered.ID, typConnection).StatusID, typConnection))
    End Sub

    <Fact>
    Public Sub RequestIsCompletedWhenItsLastOpenLineIsOrderedAndReadBackWithItsLines()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        Dim typRequest As cls_PurchaseRequest = SaveApprovedRequest(typConnection)
        ' Ordering the IDs by LineNumber makes index 0 the gloves line and index 1 the goggles
        ' line.
        Dim lstLineIDs As List(Of Long) = typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [PurchaseRequestLine] ORDER BY [LineNumber]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToList()

        ' The goggles come from warehouse 2; the gloves are ordered first and the request stays open.
        Assert.True(clsPurchaseRequestLine.ChangeWarehouse(lstLineIDs(1), 2, typConnection))
        Assert.True(clsPurchaseRequestLine.CompleteLine(lstLineIDs(0), 70, False, typConnection))
        ' One line is still open, so completing the other leaves the request Approved.
        Assert.Equal(ePurchaseRequestStatus.Approved, clsPurchaseRequestVar.GetStatusEnumValue(clsPurchaseRequest.GetPurchaseRequest(typRequest.ID, typConnection).StatusID, typConnection))
        Assert.True(clsPurchaseRequestLine.CompleteLine(lstLineIDs(1), 71, False, typConnection))

        ' GetMaxLineStatus returns the highest line status of the request as an enum value, not as
        ' a parameter ID.
        Assert.Equal(ePurchaseRequestLineStatus.Completed, clsPurchaseRequestLine.GetMaxLineStatus(typRequest.ID, typConnection))
        Dim typRead As cls_PurchaseRequest = clsPurchaseRequest.GetPurchaseRequestDetails(typRequest.ID, typConnection)
        Assert.Equal(CLng(clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Completed, typConnection, ManageParameters.ReturnTypes.ID)), typRead.StatusID)
        ' The lines are read back in line-number order. The goggles line keeps both the order ID
        ' it was completed against and the warehouse it was moved to.
        Assert.Equal({"Gloves", "Goggles"}, typRead.PurchaseRequestLines.Select(Function(l) l.ProductDesc).ToArray())
        Assert.Equal(71L, typRead.PurchaseRequestLines(1).PurchaseOrderID)
        Assert.Equal(2L, typRead.PurchaseRequestLines(1).WarehouseID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub HighestLineStatusPassesOverALineSavedWithoutAStatus()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        Dim typRequest As New cls_PurchaseRequest With {.Reference = "Workshop", .RequestDate = Today, ._IsSundry = True, .ReceiverAddress = New cls_Address With {.Address = "9 Mill Lane", .Suburb = "Hilltop", .Postcode = "4100"},
                                                        .StatusID = CLng(clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Approved, typConnection, ManageParameters.ReturnTypes.ID))}
        ' The gloves are ordered; the goggles line has no status yet.
        typRequest.PurchaseRequestLines = {New cls_PurchaseRequestLine With {.LineNumber = "1", .ProductDesc = "Gloves", .QtyRequested = 12, .QtyApproved = 12, .WarehouseID = 1,
                                                                             .LineStatusID = CLng(clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Completed, typConnection, ManageParameters.ReturnTypes.ID))},
                                           New cls_PurchaseRequestLine With {.LineNumber = "2", .ProductDesc = "Goggles", .QtyRequested = 2, .WarehouseID = 1}}
        Assert.NotEqual("", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))

        ' The line without a status is passed over, and the highest status is the gloves line's
        ' Completed.
        Assert.Equal(ePurchaseRequestLineStatus.Completed, clsPurchaseRequestLine.GetMaxLineStatus(typRequest.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseCreditInvoicePrintsToPdf()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        Dim lCreditID As Long = Insert(typConnection, "INSERT INTO [PurchaseCredit] ([CreditNo], [SupplierID], [WarehouseID], [Reference], [CreditDate]) VALUES ('PC0001', 7, 1, 'Damaged', @Date)", New Hashtable From {{"@Date", New Date(2026, 9, 1)}})
        Assert.True(clsPurchaseCreditLine.InsertPurchaseCreditLine(New cls_PurchaseCreditLine With {.LineNumber = "1", .PurchaseCreditID = lCreditID, .ProductID = lProductID, .ProductUOMID = lUOMID, .QtyCredited = 2, .SOHQtyCredited = 24, .UnitCost = 2.5, .LineExtendedCost = 5, .LineTotal = 5}, typConnection))
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sFolder)
        ' The credit's invoice (the credit in its NumField1) with its one line.
        Dim lInvoiceID As Long = Insert(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [TextField1], [CustID], [NumField1], [DateField1]) VALUES ('INV0043', 'PC0001', 7, @CreditID, @Date)", New Hashtable From {{"@CreditID", lCreditID}, {"@Date", Today}})
        ' The invoice gets one line row, tied to it by InvoiceHeaderID.
        Insert(typConnection, "INSERT INTO [FMS_InvoiceLines] ([InvoiceHeaderID], [NumField4]) VALUES (@InvoiceID, 2)", New Hashtable From {{"@InvoiceID", lInvoiceID}})

        Assert.True(clsDebtorInvoicePrinting.PurchaseCreditInvoice.PrintInvoicePDF(lInvoiceID, sFolder, "PC0001.pdf", typConnection))

        ' The shipped layout puts the invoice number alone at the top right.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "PC0001.pdf")(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The purchase order classes keep the inventory and purchasing preferences and the cost update methods in
    ''' Shared fields, loaded once from the first database a process uses; each test has a database of its own.
    ''' </summary>
    Friend Shared Sub ForgetPreferencesOfEarlierDatabases()
        ' Each field is fetched by its exact private name. If a name does not match, GetField
        ' returns Nothing and the SetValue call below throws a NullReferenceException.
        For Each typField As Reflection.FieldInfo In {GetType(clsPurchaseOrder).GetField("_typINVDefaults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static),
                                                     GetType(clsPurchaseOrder).GetField("_typPODefaults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static),
                                                     GetType(clsPurchaseOrderLine).GetField("_typProdPricingDefault", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static),
                                                     GetType(clsCostUpdateMethodVar).GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)}
            ' A Nothing target writes a Shared field through reflection, and each of the four
            ' fields is reset to Nothing.
            typField.SetValue(Nothing, Nothing)
        Next
    End Sub

    <Fact>
    Public Sub ReceiptAveragesTheProductCostWithTheStockAlreadyHeldAndRevaluesOtherWarehouses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Clearing before the test lets the averaging preference added below take effect. The
        ' Finally block clears again so that later tests do not inherit it.
        ForgetPreferencesOfEarlierDatabases()
        Try
            Dim lProductID As Long
            Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
            ' Costs are averaged on receipt (INVENTORY_PRICING's BUY_COST_UPDATE_METHOD).
            Dim lAverageID As Long = clsParamVar.GetID(typConnection, "COST_UPDATE_METHOD", eCostUpdateMethod.Average, ManageParameters.ReturnTypes.NumField1)
            ProductTests.AddPreference(typConnection, "INVENTORY_PRICING", "BUY_COST_UPDATE_METHOD", lAverageID)
            ' 24 units at 2.00 in the receiving warehouse 1 and 12 in warehouse 2.
            Insert(typConnection, "INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @Date, 2)", New Hashtable From {{"@ProductID", lProductID}, {"@Date", Today.AddDays(-30)}})
            ' One insert adds both warehouse rows, 24 units in warehouse 1 and 12 in warehouse 2,
            ' giving 36 held before the receipt.
            Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (0, @ProductID, 1, 24), (0, @ProductID, 2, 12)", New Hashtable From {{"@ProductID", lProductID}})
            Dim typOrder As cls_PurchaseOrder = PurchasingTests.NewOrder(typConnection, lProductID, lUOMID)
            Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))

            ' 3 cartons of 12 arrive at 30.00 a carton: 36 units for 90.00.
            typOrder._OrigStatusID = typOrder.StatusID
            ' The receipt is signalled the same way as in PurchasingTests: the old status in
            ' _OrigStatusID, StatusID set to Receipted, _IsReceipt True and a ReceiptDate.
            typOrder.StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))
            typOrder._IsReceipt = True
            typOrder.ReceiptDate = Today
            With typOrder.PurchaseOrderLines(0)
                ' The unit cost is per carton: 3 cartons × 30.00 = 90.00, the extended costs set
                ' here.
                .UnitCost = 30
                .LineExtendedCost = 90
                .LocalExtendedCost = 90
                .QtyReceived = 3
            End With
            ' Both subtotals are set to the receipt's 90.00 to match the single line.
            typOrder.SubTotal = 90
            typOrder.LocalSubTotal = 90

            Assert.True(clsPurchaseOrder.UpdatePurchaseOrder(typOrder, False, typConnection))

            ' (36 units held at 2.00 + 90.00) over 72 units.
            Assert.Equal(2.25D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CostPrice] FROM [Product] WHERE [ID] = @ID", New Hashtable From {{"@ID", lProductID}}).Tables(0).Rows(0)(0)))
            ' The same averaged 2.25 comes back through GetProductCost for Today, not only from
            ' the Product row.
            Assert.Equal(2.25D, Pricing.clsProductCost.GetProductCost(Today, lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
            ' Single() proves that the receipt writes exactly one revaluation row. That row is for
            ' warehouse 2, not for the receiving warehouse 1.
            Dim rowRevalue As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [WarehouseID], [SOHQty], [PrevCostPrice], [NewCostPrice] FROM [WMS_StockRevaluation] WHERE [PurchaseOrderID] = @ID", New Hashtable From {{"@ID", typOrder.ID}}).Tables(0).Rows.Cast(Of DataRow).Single()
            Assert.Equal(2, CInt(rowRevalue("WarehouseID")))
            ' Warehouse 2's 12 units are revalued from the old 2.00 to the new average of 2.25.
            Assert.Equal(12D, CDec(rowRevalue("SOHQty")))
            Assert.Equal(2D, CDec(rowRevalue("PrevCostPrice")))
            Assert.Equal(2.25D, CDec(rowRevalue("NewCostPrice")))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetPreferencesOfEarlierDatabases()
        End Try
    End Sub

End Class
