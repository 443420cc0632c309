''' <summary>Orders and point of sale records edited: till, voucher, loyalty, POS set-up, postcode and gathered-request records edited, on the stand-in database.</summary>
Public Class OrderEditedRecordsTests

    ''' <summary>
    ''' Each record kind here is inserted or fetched, edited and saved. Only afterwards is it read
    ''' back from the database by ID, so the final asserts prove the saved values rather than the
    ''' in-memory objects.
    ''' </summary>
    <Fact>
    Public Sub TillVoucherLoyaltyAndParkedSaleRecordsEditedAreReadBackChanged()
        ' The connection carries the connector used for raw SQL and Identity, and the message
        ' handler whose history must still be empty at the end.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The till created by TillTests.AddTill is fetched first, so the edit starts from the
        ' stored row and UpdateTill has its ID.
        Dim typTill As cls_Till = clsTill.GetTill(TillTests.AddTill(typConnection, "T1"), typConnection)
        typTill.Description = "Back counter"
        Assert.True(clsTill.UpdateTill(typTill, typConnection))
        ' The transaction is tied to this till's ID, which is how it is found again. Its amount of
        ' 40 is changed to 45 below.
        Assert.True(clsTillTransaction.InsertTillTransaction(New cls_TillTransaction With {.TillID = typTill.ID, .TillRegisterID = 3, .TransactionType = 2, .TenderType = 2, .Amount = 40, .TxnDateTime = New Date(2026, 8, 3, 9, 5, 0)}, False, typConnection))
        ' The filter is a raw WHERE clause built by concatenation. Only one transaction exists for
        ' this till, so the single getter returns it.
        Dim typTxn As cls_TillTransaction = clsTillTransaction.GetTillTransaction(" WHERE [TillID] = " & typTill.ID, typConnection)
        typTxn.Amount = 45
        Assert.True(clsTillTransaction.UpdateTillTransaction(typTxn, typConnection))
        ' The voucher is inserted as inactive. The test relies on InsertVouchers filling
        ' typVoucher.ID, because the next line reads the voucher back by that ID.
        Dim typVoucher As New cls_Vouchers With {.VoucherNo = "V100", .VoucherValue = 50, .IssueDate = New Date(2026, 8, 1), .ExpiryDate = New Date(2027, 8, 1), .Active = DBConnector.YesNoType.No}
        Assert.True(clsVouchers.InsertVouchers(typVoucher, typConnection))
        typVoucher = clsVouchers.GetVouchers(typVoucher.ID, typConnection)
        ' Moving the expiry date is the edit that leads to the Changed voucher transaction checked
        ' below.
        typVoucher.ExpiryDate = New Date(2028, 1, 1)
        Assert.True(clsVouchers.UpdateVouchers(typVoucher, typConnection))
        Dim typCustomer As New cls_LoyaltyCustomer With {.Code = "L001", .FirstName = "Ada", .Surname = "Byron", .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsLoyaltyCustomer.InsertLoyaltyCustomer(typCustomer, typConnection))
        ' Single fails the test unless exactly one customer has code L001, so a duplicate insert
        ' would show up here.
        typCustomer = clsLoyaltyCustomer.GetLoyaltyCustomerList(" WHERE [Code] = 'L001'", typConnection).Single()
        typCustomer.Surname = "Lovelace"
        Assert.True(clsLoyaltyCustomer.UpdateLoyaltyCustomer(typCustomer, typConnection))
        ' The card hangs off the customer ID read back above, and that ID is also the key the
        ' later list query uses.
        Assert.True(clsLoyaltyCustomerCard.InsertLoyaltyCustomerCard(New cls_LoyaltyCustomerCard With {.LoyaltyCustomerID = typCustomer.ID, .Barcode = "9300000000017", .StatusID = 1}, typConnection))
        Dim typCard As cls_LoyaltyCustomerCard = clsLoyaltyCustomerCard.GetLoyaltyCustomerCard(" WHERE [Barcode] = '9300000000017'", typConnection)
        ' The card's status moves from 1 to 2 through an update of the existing row.
        typCard.StatusID = 2
        Assert.True(clsLoyaltyCustomerCard.UpdateLoyaltyCustomerCard(typCard, typConnection))
        ' The Employee and SalesOrder rows are written by raw SQL. Identity is read straight after
        ' each ExecSQL, so the employee ID must be captured before the next insert replaces it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name]) VALUES ('E1', 'Dana')"))
        Dim lEmployeeID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO000044', '00')"))
        ' SalesOrderID takes Identity from the SalesOrder insert just above, so any insert between
        ' the two would change which ID is linked.
        Dim typParked As New cls_POSParkedSalesOrder With {.MachineName = "TILL-1", .EmployeeID = lEmployeeID, .SalesOrderID = typConnection.dbcConnector.Identity, .ParkedDateTime = New Date(2026, 8, 3, 10, 15, 0)}
        Assert.True(clsPOSParkedSalesOrder.InsertPOSParkedSalesOrder(typParked, typConnection))
        ' An empty filter lists every parked sale, and Single proves this is the only one.
        typParked = clsPOSParkedSalesOrder.GetPOSParkedSalesOrderList("", typConnection).Single()
        typParked.MachineName = "TILL-2"
        Assert.True(clsPOSParkedSalesOrder.UpdatePOSParkedSalesOrder(typParked, typConnection))

        Assert.Equal("Back counter", clsTill.GetTill(typTill.ID, typConnection).Description)
        ' CDec makes the check a decimal comparison against 45D.
        Assert.Equal(45D, CDec(clsTillTransaction.GetTillTransaction(typTxn.ID, typConnection).Amount))
        Assert.Equal(New Date(2028, 1, 1), clsVouchers.GetVouchers(typVoucher.ID, typConnection).ExpiryDate)
        ' The edit is logged against the voucher as a change worth nothing; the log entry itself can be corrected.
        Dim typChange As cls_VoucherTxn = clsVoucherTxn.GetVoucherTxn(" WHERE [VoucherID] = " & typVoucher.ID & " AND [TxnType] = " & CInt(eVoucherTxnType.Changed), typConnection)
        ' Assert.Equal with a precision of 2 rounds the logged value to two decimal places before
        ' comparing it with zero.
        Assert.Equal(0, typChange.TxnValue, 2)
        ' The log entry's employee is set to 41 and read back below by the entry's own ID, which
        ' shows the transaction row itself can be updated.
        typChange.EmployeeID = 41
        Assert.True(clsVoucherTxn.UpdateVoucherTxn(typChange, typConnection))
        Assert.Equal(41L, clsVoucherTxn.GetVoucherTxn(" WHERE [ID] = " & typChange.ID, typConnection).EmployeeID)
        Assert.Equal("Lovelace", clsLoyaltyCustomer.GetLoyaltyCustomer(typCustomer.ID, typConnection).Surname)
        ' The cards are listed by customer ID and Single is taken, which shows the update changed
        ' the existing card rather than adding a second one.
        Assert.Equal(2L, clsLoyaltyCustomerCard.GetLoyaltyCustomerCardList(" WHERE [LoyaltyCustomerID] = " & typCustomer.ID, typConnection).Single().StatusID)
        Assert.Equal("TILL-2", clsPOSParkedSalesOrder.GetPOSParkedSalesOrder(typParked.ID, typConnection).MachineName)
        ' An empty message history shows that none of the calls above reported anything through
        ' the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Screens, a terminal group, its screen and machine links, a group screen, employee group
    ''' members and functions, and a data binding are each created and then edited through their own
    ''' update call. Each is read back, and most are then deleted.
    ''' </summary>
    <Fact>
    Public Sub PointOfSaleSetUpLinksAreEditedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lstScreens As New List(Of cls_POSScreen)
        ' Two screens are made so the terminal group's screen link can later be moved from the
        ' first to the second.
        For Each sName In {"Front counter", "Drive through"}
            Assert.True(clsPOSScreen.InsertPOSScreen(New cls_POSScreen With {.ScreenName = sName, .Description = "Counter sales"}, typConnection))
            ' Each screen is read back by name, so lstScreens holds stored rows with IDs. Index 0
            ' is the front counter and index 1 is the drive-through.
            lstScreens.Add(clsPOSScreen.GetPOSScreens(" WHERE [Name] = '" & sName & "'", typConnection).Single())
        Next
        lstScreens(0).Description = "Walk-in sales"
        Assert.True(clsPOSScreen.UpdatePOSScreen(lstScreens(0), typConnection))
        Dim typTerminals As New cls_POSTerminalGroup With {.Name = "Counters", .Description = "Counter tills"}
        Assert.True(clsPOSTerminalGroup.InsertPOSTerminalGroup(typTerminals, typConnection))
        ' The empty filter with Single shows the terminal group just added is the only one, and
        ' the empty list after deletion relies on this too.
        typTerminals = clsPOSTerminalGroup.GetPOSTerminalGroups("", typConnection).Single()
        ' POSScreenGroupID is filled with the terminal group's ID, both here and in the machine
        ' link below.
        Assert.True(clsPOSTerminalGroupScreen.InsertPOSTerminalGroupScreen(New cls_POSTerminalGroupScreen With {.POSScreenGroupID = typTerminals.ID, .POSScreenID = lstScreens(0).ID}, typConnection))
        Assert.True(clsPOSTerminalGroupMachine.InsertPOSTerminalGroupMachine(New cls_POSTerminalGroupMachine With {.POSScreenGroupID = typTerminals.ID, .MachineName = "TILL-01", .FriendlyName = "Till one", .TillID = 5}, typConnection))
        ' Group 8, employee group 3 and reference IDs 9 and 12 have no parent rows created in this
        ' test. They serve only as keys for finding and editing the links.
        Assert.True(clsPOSGroupScreen.InsertPOSGroupScreen(New cls_POSGroupScreen With {.POSScreenID = lstScreens(0).ID, .POSGroupID = 8}, typConnection))
        Assert.True(clsPOSEmployeeGroupEmployee.InsertPOSEmployeeGroupEmployee(New cls_POSEmployeeGroupEmployee With {.POSEmployeeGroupID = 3, .EmployeeID = 41}, typConnection))
        Assert.True(clsPOSEmployeeGroupFunction.InsertPOSEmployeeGroupFunction(New cls_POSEmployeeGroupFunction With {.POSEmployeeGroupID = 3, .ReferenceTypeID = 3, .ReferenceID = 9}, typConnection))
        Assert.True(clsPOSDataBinding.InsertPOSDataBinding(New cls_POSDataBinding With {.ReferenceID = 12, .ReferenceTypeID = 4, .ReferencePropertyName = "Text", .BindingDataSource = "SalesOrder", .BindingMember = "TotalAmount"}, typConnection))

        ' Each link is moved or renamed and read back by its ID.
        Dim typTerminalScreen As cls_POSTerminalGroupScreen = clsPOSTerminalGroupScreen.GetPOSTerminalGroupScreen(" WHERE [ptgs].[POSTerminalGroupID] = " & typTerminals.ID, typConnection)
        ' Pointing the link at the second screen is checked below through the screen name the
        ' getter returns.
        typTerminalScreen.POSScreenID = lstScreens(1).ID
        Assert.True(clsPOSTerminalGroupScreen.UpdatePOSTerminalGroupScreen(typTerminalScreen, typConnection))
        Dim typMachine As cls_POSTerminalGroupMachine = clsPOSTerminalGroupMachine.GetPOSTerminalGroupMachines(" WHERE [MachineName] = 'TILL-01'", typConnection).Single()
        typMachine.FriendlyName = "Till 1"
        Assert.True(clsPOSTerminalGroupMachine.UpdatePOSTerminalGroupMachine(typMachine, typConnection))
        Dim typGroupScreen As cls_POSGroupScreen = clsPOSGroupScreen.GetPOSGroupScreen(" WHERE [POSScreenID] = " & lstScreens(0).ID, typConnection)
        typGroupScreen.POSGroupID = 9
        Assert.True(clsPOSGroupScreen.UpdatePOSGroupScreen(typGroupScreen, typConnection))
        ' This getter returns a list, hence Single. The function getter below returns one object
        ' for the same kind of filter.
        Dim typEmployee As cls_POSEmployeeGroupEmployee = clsPOSEmployeeGroupEmployee.GetPOSEmployeeGroupEmployee(" WHERE [POSEmployeeGroupID] = 3", typConnection).Single()
        typEmployee.EmployeeID = 42
        Assert.True(clsPOSEmployeeGroupEmployee.UpdatePOSEmployeeGroupEmployee(typEmployee, typConnection))
        Dim typFunction As cls_POSEmployeeGroupFunction = clsPOSEmployeeGroupFunction.GetPOSEmployeeGroupFunction(" WHERE [POSEmployeeGroupID] = 3", typConnection)
        typFunction.ReferenceID = 10
        Assert.True(clsPOSEmployeeGroupFunction.UpdatePOSEmployeeGroupFunction(typFunction, typConnection))
        Dim typBinding As cls_POSDataBinding = clsPOSDataBinding.GetPOSDataBinding(" WHERE [ReferenceID] = 12", typConnection)
        typBinding.BindingMember = "TaxAmount"
        Assert.True(clsPOSDataBinding.UpdatePOSDataBinding(typBinding, typConnection))

        Assert.Equal("Walk-in sales", clsPOSScreen.GetPOSScreen(lstScreens(0).ID, typConnection).Description)
        ' Reading "Drive through" through the link proves that ScreenName follows the updated
        ' POSScreenID, not the screen first linked.
        Assert.Equal("Drive through", clsPOSTerminalGroupScreen.GetPOSTerminalGroupScreen(typTerminalScreen.ID, typConnection).ScreenName)
        Assert.Equal("Till 1", clsPOSTerminalGroupMachine.GetPOSTerminalGroupMachine(" WHERE [MachineName] = 'TILL-01'", typConnection).FriendlyName)
        Assert.Equal(9L, clsPOSGroupScreen.GetPOSGroupScreen(typGroupScreen.ID, typConnection).POSGroupID)
        Assert.Equal(42L, clsPOSEmployeeGroupEmployee.GetPOSEmployeeGroupEmployee(" WHERE [ID] = " & typEmployee.ID, typConnection).Single().EmployeeID)
        Assert.Equal(10L, clsPOSEmployeeGroupFunction.GetPOSEmployeeGroupFunction(typFunction.ID, typConnection).ReferenceID)
        Assert.Equal("TaxAmount", clsPOSDataBinding.GetPOSDataBinding(typBinding.ID, typConnection).BindingMember)

        ' Then each is removed, and the terminal group with them.
        Assert.True(clsPOSTerminalGroupScreen.DeletePOSTerminalGroupScreen(typTerminalScreen, typConnection))
        Assert.True(clsPOSTerminalGroupMachine.DeletePOSTerminalGroupMachine(typMachine, typConnection))
        Assert.True(clsPOSTerminalGroup.DeletePOSTerminalGroup(typTerminals, typConnection))
        Assert.True(clsPOSGroupScreen.DeletePOSGroupScreen(typGroupScreen, typConnection))
        Assert.True(clsPOSEmployeeGroupEmployee.DeletePOSEmployeeGroupEmployee(typEmployee, typConnection))
        Assert.True(clsPOSDataBinding.DeletePOSDataBinding(typBinding, typConnection))
        ' A getter asked for a missing ID returns an object with ID 0 rather than Nothing, and
        ' this check and the group-screen check rely on that.
        Assert.Equal(0L, clsPOSTerminalGroupScreen.GetPOSTerminalGroupScreen(typTerminalScreen.ID, typConnection).ID)
        Assert.Empty(clsPOSTerminalGroupMachine.GetPOSTerminalGroupMachines(" WHERE [MachineName] = 'TILL-01'", typConnection))
        Assert.Empty(clsPOSTerminalGroup.GetPOSTerminalGroups("", typConnection))
        Assert.Equal(0L, clsPOSGroupScreen.GetPOSGroupScreen(typGroupScreen.ID, typConnection).ID)
        Assert.Empty(clsPOSEmployeeGroupEmployee.GetPOSEmployeeGroupEmployee(" WHERE [POSEmployeeGroupID] = 3", typConnection))
        ' A binding is only detached from its control.
        Assert.Equal(0L, clsPOSDataBinding.GetPOSDataBinding(typBinding.ID, typConnection).ReferenceID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two rows share postcode 2000, one plain and one typed as a post office box. The third
    ''' argument of GetPostcodes decides whether the box row is included.
    ''' </summary>
    <Fact>
    Public Sub PostcodeEditedIsFoundByItsCodeAndAPostOfficeBoxOnlyWhenNotAskingForPhysical()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The returned ID of the POBOX parameter marks the second row as a box. The first row
        ' leaves PostcodeTypeID unset.
        Dim lBoxTypeID As Long = TestDatabase.AddParam(typConnection, "POSTCODE_TYPE", "POBOX", 0)
        Assert.True(clsPostcode.InsertPostcode(New cls_Postcode With {.Postcode = "2000", .Suburb = "Harbour", .State = "NSW"}, typConnection))
        Assert.True(clsPostcode.InsertPostcode(New cls_Postcode With {.Postcode = "2000", .Suburb = "Harbour Boxes", .State = "NSW", .PostcodeTypeID = lBoxTypeID}, typConnection))
        ' The padded search text still matches 2000. With True the box row is left out, so Single
        ' finds just the street row.
        Dim typStreet As cls_Postcode = clsPostcode.GetPostcodes(" 2000 ", typConnection, True).Single()
        ' A clone taken before the edit keeps the old suburb for the inequality check below.
        Dim typBefore As cls_Postcode = CType(typStreet.Clone(), cls_Postcode)
        typStreet.Suburb = "Harbourside"
        Assert.True(clsPostcode.UpdatePostcode(typStreet, typConnection))

        ' With False both rows come back. Sorting the suburbs makes the comparison independent of
        ' the order they are returned in.
        Assert.Equal({"Harbour Boxes", "Harbourside"}, clsPostcode.GetPostcodes("2000", typConnection, False).Select(Function(p) p.Suburb).OrderBy(Function(s) s).ToArray())
        Dim typRead As cls_Postcode = clsPostcode.GetPostcodes("2000", typConnection, True).Single()
        ' typRead is a separate object fetched from the database, so Equals compares values rather
        ' than references. The pre-edit clone differs by its suburb and fails the check.
        Assert.True(typRead.Equals(typStreet))
        Assert.False(typRead.Equals(typBefore))
        ' The partial code 200 finds neither row, so the search does not match on a prefix.
        Assert.Empty(clsPostcode.GetPostcodes("200", typConnection, False))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GatheredRequestEditedReplacesItsLinesAndALineIsRepricedAndAllocatedItsOrderLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typGather As New cls_PurchaseRequestToOrder With {.SupplierID = 3, .WarehouseID = 4, .ProductID = 31}
        typGather.RequestToOrderLines = {New cls_PurchaseRequestToOrderLine With {.PurchaseRequestLineID = 51, .SupplierID = 3, .CostPrice = 2.5D},
                                         New cls_PurchaseRequestToOrderLine With {.PurchaseRequestLineID = 52, .SupplierID = 3, .CostPrice = 4D}}
        ' The insert fills typGather.ID, which every later lookup uses.
        Assert.True(clsPurchaseRequestToOrder.InsertPurchaseRequestToOrder(typGather, typConnection))
        Dim typEdit As cls_PurchaseRequestToOrder = clsPurchaseRequestToOrder.GetPurchaseRequestToOrder(typGather.ID, typConnection)
        typEdit.WarehouseID = 5
        ' Assigning a new array replaces the whole line set rather than editing lines in place.
        typEdit.RequestToOrderLines = {New cls_PurchaseRequestToOrderLine With {.PurchaseRequestLineID = 52, .SupplierID = 3, .CostPrice = 4D},
                                       New cls_PurchaseRequestToOrderLine With {.PurchaseRequestLineID = 53, .SupplierID = 3, .CostPrice = 6D}}

        Assert.True(clsPurchaseRequestToOrder.UpdatePurchaseRequestToOrder(typEdit, typConnection))

        Assert.Equal(5L, clsPurchaseRequestToOrder.GetPurchaseRequestToOrder(typGather.ID, typConnection).WarehouseID)
        Assert.Equal(0L, clsPurchaseRequestToOrderLine.GetPurchaseRequestToOrderLine(" WHERE [PurchaseRequestLineID] = 51", typConnection).ID)
        Dim typLine As cls_PurchaseRequestToOrderLine = clsPurchaseRequestToOrderLine.GetPurchaseRequestToOrderLine(" WHERE [PurchaseRequestLineID] = 53", typConnection)
        ' The added line carries the request's ID, so the update links new lines to their parent.
        Assert.Equal(typGather.ID, typLine.RequestToOrderID)
        ' The price of 6 is changed to 5.5 through the line's own update call, without touching
        ' the parent.
        typLine.CostPrice = 5.5D
        Assert.True(clsPurchaseRequestToOrderLine.UpdatePurchaseRequestToOrderLine(typLine, typConnection))
        Assert.Equal(5.5D, clsPurchaseRequestToOrderLine.GetPurchaseRequestToOrderLine(typLine.ID, typConnection).CostPrice)
        ' The purchase order line bought for it is allocated to the request line.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [QtyOrdered]) VALUES (7, 31, 5)"))
        Dim lOrderLineID As Long = typConnection.dbcConnector.Identity
        Assert.True(clsPurchaseOrderLine.AllocateRequestToLine(lOrderLineID, 53, typConnection))
        Assert.Equal(53L, clsPurchaseOrderLine.GetPurchaseOrderLine(lOrderLineID, False, typConnection).PurchaseRequestLineID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Freight and duty cost parameters are written, and a template gives product 31 from supplier
    ''' 3 its own rates. InitialiseCosts is then run on a 20-unit order, with and without the
    ''' template chosen.
    ''' </summary>
    <Fact>
    Public Sub SuppliersCostTemplateSetsTheRatesOfAnOrdersCostsUntilItsGroupIsDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Freight and duty are costed per unit; duty is listed on every order, freight only through a template.
        Dim lPerUnitID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_COST_METHOD", "UNIT", ePurchaseCostMethod.RatePerUnit)
        ' One parameterised insert serves both costs. @Code fills both Code and Description, @Rate
        ' is the cost's own rate, and @Listed is the flag that lists it on every order.
        Dim sCost As String = "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [NumField3], [NumField4], [NumField5], [NumField6], [NumField7], [FlagField1], [TextField1], [TextField2], [TextField3]) " &
                              "VALUES ('PURCHASE_COST', @Code, @Code, @MethodID, 1, @Seq, @Rate, 0, 0, @Listed, 0, 'Rate', '', '')"
        ' Freight gets its own rate of 1 and @Listed 0, so it reaches an order only when the
        ' template is chosen.
        Assert.True(typConnection.dbcConnector.ExecSQL(sCost, New Hashtable From {{"@Code", "FRT"}, {"@MethodID", lPerUnitID}, {"@Seq", 1}, {"@Rate", 1}, {"@Listed", 0}}))
        Dim lFreightID As Long = typConnection.dbcConnector.Identity
        ' Duty gets its own rate of 0.1 and @Listed set to the yes value, so it appears on every
        ' order.
        Assert.True(typConnection.dbcConnector.ExecSQL(sCost, New Hashtable From {{"@Code", "DUTY"}, {"@MethodID", lPerUnitID}, {"@Seq", 2}, {"@Rate", 0.1}, {"@Listed", clsYesNoVar.Yes(typConnection)}}))
        Dim lDutyID As Long = typConnection.dbcConnector.Identity
        ' Supplier 3's template for product 31: freight at 0.75 and duty at 0.20 a unit.
        For Each typRate In {New cls_PurchaseOrderCostDetailTemplate With {.ProductID = 31, .SupplierID = 3, .PurchaseCostID = lFreightID, .Rate1 = 0.75},
                             New cls_PurchaseOrderCostDetailTemplate With {.ProductID = 31, .SupplierID = 3, .PurchaseCostID = lDutyID, .Rate1 = 0.2}}
            Assert.True(clsPurchaseOrderCostDetailTemplate.InsertPurchaseOrderCostDetailTemplate(typRate, typConnection))
        Next
        ' The group is identified by product and supplier alone. The same object chooses the
        ' template and later deletes all its rows.
        Dim typGroup As New cls_PurchaseOrderCostDetailTemplate With {.ProductID = 31, .SupplierID = 3}
        ' Each call builds a fresh order of 20 units of product 31 from supplier 3 with an empty
        ' cost view, so no costs carry over from one call to the next.
        Dim fnCosts = Function(typChosen As cls_PurchaseOrderCostDetailTemplate) As Double()
                          Dim typOrder As New cls_PurchaseOrder With {.ID = 7, .SupplierID = 3, .PurchaseOrderLines = {New cls_PurchaseOrderLine With {.ProductID = 31, .QtyOrdered = 20, .LocalExtendedCost = 100}}}
                          ' Converting an empty list yields a table with the cost columns and no
                          ' rows, so InitialiseCosts starts from nothing.
                          Dim dtvCosts As New DataView(clsPurchaseOrderCostDetail.ConvertListToDataTable(New List(Of cls_PurchaseOrderCostDetail)))
                          Assert.True(clsPurchaseOrderCostDetail.InitialiseCosts(typOrder, dtvCosts, typChosen, typConnection))
                          ' Costs are ordered by PurchaseCostID. Freight was inserted first, so
                          ' its result comes before duty's.
                          Return typOrder.PurchaseOrderCostDetails.OrderBy(Function(c) c.PurchaseCostID).Select(Function(c) c.CostResult).ToArray()
                      End Function

        ' Chosen, the template brings both its costs at its rates; not chosen, the listed duty still takes the template's rate.
        Assert.Equal({15.0, 4.0}, fnCosts(typGroup))
        ' Without the template only the listed duty appears, still at the template's 0.20, giving
        ' 4. Freight's own rate of 1 never shows.
        Assert.Equal({4.0}, fnCosts(Nothing))
        Dim typDuty As cls_PurchaseOrderCostDetailTemplate = clsPurchaseOrderCostDetailTemplate.GetPurchaseOrderCostDetailTemplate(" WHERE [PurchaseCostID] = " & lDutyID, typConnection)
        typDuty.Rate1 = 0.3
        Assert.True(clsPurchaseOrderCostDetailTemplate.UpdatePurchaseOrderCostDetailTemplate(typDuty, typConnection))
        ' Raising the duty template rate to 0.30 gives 20 × 0.30 = 6.
        Assert.Equal({6.0}, fnCosts(Nothing))
        ' With the group deleted, the duty falls back to its own rate.
        Assert.True(clsPurchaseOrderCostDetailTemplate.Delete_PurchaseOrderCostDetailTemplate_Group(typGroup, typConnection))
        ' With no template rows left, duty uses its own rate of 0.1, giving 20 × 0.1 = 2.
        Assert.Equal({2.0}, fnCosts(Nothing))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The same order of 10 cartons is run against a bin of 130 units, which covers the 120 needed,
    ''' and a bin of 100, which does not.
    ''' </summary>
    <Fact>
    Public Sub PickGeneratedForAnOrderReservesItsBinWithoutShippingOrWarnsOfTheShortProduct()
        For Each decBinQty In {130D, 100D}
            ' Each pass opens its own connection and seeds its own product and bin, so the two
            ' passes don't share stock.
            Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
            Dim lCartonID, lBatchBinID As Long
            ' SeedStockInBin fills lCartonID and lBatchBinID, which are used for the order and for
            ' the bin checks.
            Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, decBinQty, lCartonID, lBatchBinID)
            ' The long description is set so the shortage warning can name the product. The
            ' message ends with that name in upper case.
            Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [LongDescription] = 'Widget' WHERE [ID] = @ID", New Hashtable From {{"@ID", lProductID}}))
            ' 10 cartons are 120 units.
            Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 10)

            ' The result says whether a pick was generated. The order's status is read back after
            ' either outcome.
            Dim bGenerated As Boolean = clsSalesOrderAutoDespatch.GenerateSalesOrderPick(typOrder.ID, False, typConnection)

            Dim lStatusID As Long = clsSalesOrder.GetSalesOrder(typOrder.ID, typConnection, True).OperationalStatusID
            If decBinQty = 130D Then
                Assert.True(bGenerated)
                Assert.Equal(clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.PickJobGenerated, typConnection), lStatusID)
                ' Single shows the pick made exactly one batch detail row, drawn from the seeded
                ' bin for all 120 units.
                Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ProdWHBatchBinID], [SOHQtyShipped] FROM [SalesOrderBatchDetail]").Tables(0).Rows.Cast(Of DataRow).Single()
                Assert.Equal(lBatchBinID, CLng(rowDetail("ProdWHBatchBinID")))
                Assert.Equal(120D, CDec(rowDetail("SOHQtyShipped")))
                ' Nothing has left the bin yet.
                Assert.Equal(130D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
                Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
            Else
                ' Short, the order stays entered and the user is told which product is short.
                Assert.False(bGenerated)
                Assert.Equal(clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection), lStatusID)
                ' The message is keyed clsSalesOrderAutoDespatch_2 and ends with the short
                ' product's description.
                Assert.EndsWith("clsSalesOrderAutoDespatch_2: WIDGET", typConnection.chlHandler.GetMessageHistory())
                ' Splitting on CRLF gives one piece, so exactly one message was logged.
                Assert.Single(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.None))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The bin starts empty, so the sales order for 5 cartons can be met only from stock received
    ''' on the indent purchase order raised for it.
    ''' </summary>
    <Fact>
    Public Sub IndentOrderReceivedDespatchesTheSalesOrderItWasBoughtForFromTheReceivedBatch()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 0, lCartonID, lBatchBinID)
        Dim typSalesOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5)
        ' The seeded bin's location is read so the receipt can put the batch there.
        Dim lBinID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [BinLocationID] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0))
        ' The INDENT order type is looked up from Param. Together with SalesOrderID, it ties this
        ' purchase order to the sales order.
        Dim lIndentID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'PURCHASE_ORDER_TYPE' AND [Code] = 'INDENT'").Tables(0).Rows(0)(0))
        Dim typIndent As New cls_PurchaseOrder With {.PrincipalID = -1, .SupplierID = 7, .WarehouseID = 4, .OrderDate = Today, .OrderTypeID = lIndentID, .SalesOrderID = typSalesOrder.ID, .StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}
        typIndent.PurchaseOrderLines = {New cls_PurchaseOrderLine With {.ProductID = lProductID, .ProductUOMID = lCartonID, .QtyOrdered = 5, .UnitCost = 2, .LineExtendedCost = 10, .LocalExtendedCost = 10}}
        ' InsertPurchaseOrder returns a string, and a non-empty one is taken as success.
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typIndent, False, typConnection))

        ' All 5 cartons arrive in batch B1, into bin A01.
        typIndent._OrigStatusID = typIndent.StatusID
        typIndent.StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))
        typIndent._IsReceipt = True
        typIndent.ReceiptDate = Today
        With typIndent.PurchaseOrderLines(0)
            .QtyReceived = 5
            .BatchDetailLines.Add(New cls_PurchaseOrderBatchDetail With {.SerialBatch = "B1", .BinLocationID = lBinID, .QtyOrdered = 5, .QtyReceived = 5, .UnitCost = 2})
        End With
        ' The handler's history is passed as the failure message, so a failed update shows what
        ' was reported.
        Assert.True(clsPurchaseOrder.UpdatePurchaseOrder(typIndent, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Receiving the indent moved the sales order straight to Despatched.
        Assert.Equal(clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Despatched, typConnection), clsSalesOrder.GetSalesOrder(typSalesOrder.ID, typConnection, True).OperationalStatusID)
        Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [SerialBatch], [SOHQtyShipped], [ProdWHBatchBinID] FROM [SalesOrderBatchDetail]").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("B1", rowDetail("SerialBatch").ToString())
        ' 5 cartons of 12 units each gives the 60 units shipped from batch B1.
        Assert.Equal(60D, CDec(rowDetail("SOHQtyShipped")))
        ' What came in for the order went straight out again.
        Dim rowBin As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [Serial_Batch], [BinLocationID], [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & CLng(rowDetail("ProdWHBatchBinID"))).Tables(0).Rows(0)
        Assert.Equal("B1", rowBin("Serial_Batch").ToString())
        Assert.Equal(lBinID, CLng(rowBin("BinLocationID")))
        ' SOHQty is 0 because the 60 units received were shipped in the same update.
        Assert.Equal(0D, CDec(rowBin("SOHQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Stock of product 31 is received against a purchase order line and shipped on two sales order
    ''' lines. Receipt transactions tie each shipment to the receipt, and LineUnitCost_Dataset
    ''' traces the lines back to the purchase.
    ''' </summary>
    <Fact>
    Public Sub CostBreakdownOfADespatchedLineNamesTheReceiptItsStockCameFrom()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' fnInsert runs a statement, asserts it succeeded and returns Identity, so each new ID is
        ' taken before the next insert.
        Dim fnInsert = Function(sSQL As String, colValues As Hashtable) As Long
                           Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colValues))
                           Return typConnection.dbcConnector.Identity
                       End Function
        ' Stock of product 31 received on purchase order PO0001 at a landed cost of 3.20, then shipped on two lines of sales order 9.
        Dim lPurchaseOrderID As Long = fnInsert("INSERT INTO [PurchaseOrder] ([OrderNo]) VALUES ('PO0001')", New Hashtable)
        Dim lPurchaseLineID As Long = fnInsert("INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [QtyReceived], [LocalLandedUnitCost]) VALUES (@OrderID, 31, 10, 3.2)", New Hashtable From {{"@OrderID", lPurchaseOrderID}})
        ' The receipt points at the purchase order and its line through a PO reference type
        ' parameter, and it holds 120 units.
        Dim lReceiptID As Long = fnInsert("INSERT INTO [WMS_ProdWHBatchBinReceipt] ([ReferenceTypeID], [ReferenceID], [ReferenceDetailLineID], [SOHQty]) VALUES (@TypeID, @OrderID, @LineID, 120)",
                                          New Hashtable From {{"@TypeID", TestDatabase.AddParam(typConnection, "RECEIPT_REFERENCE_TYPE", "PO", 1)}, {"@OrderID", lPurchaseOrderID}, {"@LineID", lPurchaseLineID}})
        Dim lLineIDs As New List(Of Long)
        ' The two lines ship 24 and 12 units.
        For Each iQty In {24, 12}
            lLineIDs.Add(fnInsert("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID]) VALUES (9, 31, 4)", New Hashtable))
            Dim lBatchID As Long = fnInsert("INSERT INTO [SalesOrderBatchDetail] ([SalesOrderID], [SalesOrderLineID], [ProductID], [SOHQtyShipped]) VALUES (9, @LineID, 31, @Qty)", New Hashtable From {{"@LineID", lLineIDs.Last()}, {"@Qty", iQty}})
            ' Each shipment is a stock transaction of minus its quantity, whose
            ' ReferenceDetailLineID is its batch detail row.
            Dim lTransactionID As Long = fnInsert("INSERT INTO [WMS_StockTransaction] ([PrincipalID], [ProductID], [WarehouseID], [Qty], [TransactionType], [ReferenceID], [ReferenceDetailLineID]) VALUES (-1, 31, 4, @Qty, 2, 9, @BatchID)", New Hashtable From {{"@Qty", -iQty}, {"@BatchID", lBatchID}})
            ' The receipt transaction links the receipt to that stock transaction, also at minus
            ' the quantity. This is the chain the cost query follows.
            fnInsert("INSERT INTO [WMS_ProdWHBatchBinReceiptTransaction] ([ProdWHBatchBinReceiptID], [StockTransactionID], [SOHQty]) VALUES (@ReceiptID, @TransactionID, @Qty)", New Hashtable From {{"@ReceiptID", lReceiptID}, {"@TransactionID", lTransactionID}, {"@Qty", -iQty}})
        Next

        ' Asking for the second line alone returns one row, for its 12 units.
        Dim rowLine As DataRow = clsSalesOrderLine.LineUnitCost_Dataset(9, lLineIDs(1), typConnection).Tables(0).Rows.Cast(Of DataRow).Single()
        ' A line ID of 0 returns rows for every line of order 9.
        Dim dtsOrder As DataSet = clsSalesOrderLine.LineUnitCost_Dataset(9, 0, typConnection)

        Assert.Equal(12D, CDec(rowLine("SOHQty")))
        Assert.Equal("PO0001", rowLine("PurchaseOrderNo").ToString())
        Assert.Equal(lPurchaseLineID, CLng(rowLine("PurchaseOrderLineID")))
        Assert.Equal(3.2D, CDec(rowLine("LocalLandedUnitCost")))
        ' The order's rows add up to 24 + 12 = 36.
        Assert.Equal(36D, dtsOrder.Tables(0).Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("SOHQty"))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' IsGPSActive is checked for a Pending line and a STARTED line of order 9, for the whole
    ''' order, and for order 8, which has no lines.
    ''' </summary>
    <Fact>
    Public Sub LineIsTrackedOnceItsOutsideConsignmentHasStarted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineIDs As New List(Of Long)
        For Each sStatus In {"Pending", "STARTED"}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [ExternalConsignmentStatus]) VALUES (9, 31, @Status)", New Hashtable From {{"@Status", sStatus}}))
            lLineIDs.Add(typConnection.dbcConnector.Identity)
        Next

        ' The Pending line is not tracked.
        Assert.False(clsSalesOrderLine.IsGPSActive(9, lLineIDs(0), typConnection))
        ' The line whose status is STARTED is tracked.
        Assert.True(clsSalesOrderLine.IsGPSActive(9, lLineIDs(1), typConnection))
        ' Line ID 0 asks about the whole order. It is true here because one of its lines has
        ' started.
        Assert.True(clsSalesOrderLine.IsGPSActive(9, 0, typConnection))
        ' Order 8 has no lines, so the result is false.
        Assert.False(clsSalesOrderLine.IsGPSActive(8, 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A sales order template is saved, then flagged as printed and given a new financial status. A
    ''' bulk slip is reprinted twice.
    ''' </summary>
    <Fact>
    Public Sub PrintedTemplateIsFlaggedAndGivenItsStatusAndAReprintedBulkSlipCountsItsVersions()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim typTemplate As cls_SalesOrder = SalesQuoteTests.NewOrder(SalesQuoteTests.AddStockedProduct(typConnection))
        ' The first template saved returns order number ST0001.
        Assert.Equal("ST0001", clsSalesOrder_Template.InsertSalesOrder(typTemplate, typConnection))
        ' The slip starts flagged as needing print.
        Dim typSlip As New cls_SalesOrderBulkSlip With {.DateCreated = New Date(2026, 8, 3), .WarehouseID = 4, .DateWanted = New Date(2026, 8, 4), .PrintNeededFlag = DBConnector.YesNoType.Yes}
        Assert.True(clsSalesOrderBulkSlip.InsertSalesOrderBulkSlip(typSlip, typConnection))

        Assert.True(clsSalesOrder_Template.UpdateOrderPrintedFlag(typTemplate.ID, DBConnector.YesNoType.Yes, typConnection))
        ' Financial status 14 is written directly and read back unchanged.
        Assert.True(clsSalesOrder_Template.UpdateFinancialStatusID(14, typTemplate.ID, False, 0, typConnection))
        ' Two increments are made, and PrintNumber reads back as 2.
        Assert.True(clsSalesOrderBulkSlip.IncrementPrintVersion(typSlip.ID, typConnection))
        Assert.True(clsSalesOrderBulkSlip.IncrementPrintVersion(typSlip.ID, typConnection))

        Dim typRead As cls_SalesOrder = clsSalesOrder_Template.GetSalesOrder(typTemplate.ID, typConnection, True)
        Assert.Equal(CInt(DBConnector.YesNoType.Yes), CInt(typRead.OrderPrinted))
        Assert.Equal(14L, typRead.FinancialStatusID)
        Dim typReadSlip As cls_SalesOrderBulkSlip = clsSalesOrderBulkSlip.GetSalesOrderBulkSlip(typSlip.ID, typConnection, True)
        Assert.Equal(2, typReadSlip.PrintNumber)
        ' Only the print increments touched the slip after its insert, so they are what cleared
        ' PrintNeededFlag.
        Assert.Equal(DBConnector.YesNoType.No, typReadSlip.PrintNeededFlag)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomerOrdersShipmentDetailAndImportExceptionAreEditedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' NumField8 of the pallet package type holds 5, which the shipment detail returns as
        ' _CommodityID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField8]) VALUES ('PACKAGE_TYPE', 'PLT', 'Pallet', 5)"))
        Dim lPalletID As Long = typConnection.dbcConnector.Identity
        ' Two pallets of 120.5 give a total weight of 241.
        Assert.True(clsCustomerOrderShipmentDetail.InsertOrderShipmentDetail(New cls_CustomerOrderShipmentDetail With {.ReferenceTypeID = ReferenceType.CustomerOrder, .ReferenceID = 7, .Qty = 2, .PackageTypeID = lPalletID, .PackageWeight = 120.5D, .TotalWeight = 241D}, typConnection))
        Dim typDetail As cls_CustomerOrderShipmentDetail = clsCustomerOrderShipmentDetail.GetCustomerOrderShipmentDetail(" WHERE [ReferenceID] = 7", typConnection)
        typDetail.Qty = 3
        ' Three pallets give 3 × 120.5 = 361.5.
        typDetail.TotalWeight = 361.5D
        Assert.True(clsCustomerOrderShipmentDetail.UpdateOrderShipmentDetail(typDetail, typConnection))
        Dim typException As New cls_CustomerOrderImportExceptions With {.CustomerOrderID = 7, .RawDataLine = "7;X9", .ErrorMessage = "Unknown product", .FileName = "orders.csv", .LogWhen = New Date(2026, 7, 1)}
        Assert.True(clsCustomerOrderImportException.InsertCustomerOrderImportExceptions(typException, typConnection))
        typException = clsCustomerOrderImportException.GetCustomerOrderImportExceptions(" WHERE [CustomerOrderID] = 7", typConnection)
        typException.IsExceptionCleared = DBConnector.YesNoType.Yes
        Assert.True(clsCustomerOrderImportException.UpdateCustomerOrderImportExceptions(typException, typConnection))

        Dim typRead As cls_CustomerOrderShipmentDetail = clsCustomerOrderShipmentDetail.GetCustomerOrderShipmentDetail(" WHERE [ID] = " & typDetail.ID, typConnection)
        Assert.Equal(3, typRead.Qty)
        Assert.Equal(361.5D, typRead.TotalWeight)
        ' _CommodityID is never set on the object. It comes from the pallet parameter's NumField8.
        Assert.Equal(5L, typRead._CommodityID)
        Assert.Equal(DBConnector.YesNoType.Yes, clsCustomerOrderImportException.GetCustomerOrderImportExceptions(typException.ID, typConnection).IsExceptionCleared)
        ' The only exception for order 7 is now cleared and IsExistExceptions reports none, so
        ' cleared exceptions are not counted.
        Assert.False(clsCustomerOrderImportException.IsExistExceptions(7, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseRequestEditedKeepsChangesAddsAndRemovesItsLines()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The request is marked sundry and carries a receiver address.
        Dim typRequest As New cls_PurchaseRequest With {.Reference = "Workshop", .RequestDate = New Date(2026, 5, 4), ._IsSundry = True, .ReceiverAddress = New cls_Address With {.Address = "9 Mill Lane", .Suburb = "Hilltop", .Postcode = "4100"}}
        typRequest.PurchaseRequestLines = {New cls_PurchaseRequestLine With {.LineNumber = "1", .ProductDesc = "Gloves", .QtyRequested = 12, .QtyApproved = 12, .WarehouseID = 1},
                                           New cls_PurchaseRequestLine With {.LineNumber = "2", .ProductDesc = "Goggles", .QtyRequested = 2, .QtyApproved = 2, .WarehouseID = 1}}
        Assert.NotEqual("", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))
        ' The insert fills in each line's ID, and the goggles line's ID is kept to check its
        ' removal.
        Dim lGogglesID As Long = typRequest.PurchaseRequestLines(1).ID
        typRequest.Reference = "Workshop and store"
        typRequest.PurchaseRequestLines(0).QtyApproved = 10
        ' _IsDeleted marks the goggles line for removal by the update while it stays in the array.
        typRequest.PurchaseRequestLines(1)._IsDeleted = True
        ' The masks line is appended with no ID, so the update inserts it.
        typRequest.PurchaseRequestLines = typRequest.PurchaseRequestLines.Concat({New cls_PurchaseRequestLine With {.LineNumber = "3", .ProductDesc = "Masks", .QtyRequested = 5, .QtyApproved = 5, .WarehouseID = 1}}).ToArray()

        Assert.True(clsPurchaseRequest.UpdatePurchaseRequest(typRequest, typConnection))

        Assert.Equal("Workshop and store", clsPurchaseRequest.GetPurchaseRequest(typRequest.ID, typConnection).Reference)
        ' The gloves' approved quantity, changed from 12 to 10, reads back through SOHQtyApproved.
        Assert.Equal(10D, CDec(clsPurchaseRequestLine.GetPurchaseRequestLine(typRequest.PurchaseRequestLines(0).ID, typConnection).SOHQtyApproved))
        ' ID 0 shows the goggles line is gone.
        Assert.Equal(0L, clsPurchaseRequestLine.GetPurchaseRequestLine(lGogglesID, typConnection).ID)
        ' The update fills in the new line's ID on the object in the array.
        Dim lMasksID As Long = typRequest.PurchaseRequestLines(2).ID
        Assert.Equal("Masks", clsPurchaseRequestLine.GetPurchaseRequestLine(" WHERE [PurchaseRequestID] = " & typRequest.ID & " AND [LineNumber] = '3'", typConnection).ProductDesc)
        ' A line's status is set on its own.
        Dim lCompletedID As Long = CLng(clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Completed, typConnection, ManageParameters.ReturnTypes.ID))
        ' The status is changed with its own call, without updating the request.
        Assert.True(clsPurchaseRequestLine.UpdateLineStatus(lMasksID, lCompletedID, False, typConnection))
        Assert.Equal(lCompletedID, clsPurchaseRequestLine.GetPurchaseRequestLine(lMasksID, typConnection).LineStatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
