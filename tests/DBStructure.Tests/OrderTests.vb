''' <summary>Orders and what they rest on: record locks, document numbers, sales and purchase orders, on the stand-in database.</summary>
Public Class OrderTests

    ''' <summary>A user row, as the lock messages name its holder; returns its ID.</summary>
    Private Shared Function AddUser(ByVal typConnection As clsConnectionVars, ByVal sUsername As String, ByVal sName As String) As Long
        ' Name is the text the lock messages give for the holder. Identity is read straight after
        ' the insert, so it is the new user's ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES (@Username, @Name)", New Hashtable From {{"@Username", sUsername}, {"@Name", sName}}))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub LockedRecordIsHeldUntilUnlocked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' chlHandler.UserID is the user the lock calls act for, so it is set before LockRecord.
        typConnection.chlHandler.UserID = AddUser(typConnection, "anna", "Anna")

        ' The last argument, SO000042, is stored with the lock and handed back through sCode by
        ' CheckLock.
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.SalesOrder, 42, typConnection, "SO000042"))
        ' Checked for a save, the lock held by this user counts as found.
        Dim sHolder As String = ""
        Dim sCode As String = ""
        ' CheckLock fills sHolder with the holder's name and sCode with the code stored at lock
        ' time.
        Assert.Equal(DBConnector.TrueFalseErrorType.True, clsRecordLock.CheckLock(eRecordLockType.SalesOrder, 42, True, typConnection, sHolder, sCode))
        Assert.Equal("Anna", sHolder)
        Assert.Equal("SO000042", sCode)

        Assert.True(clsRecordLock.UnLockRecord(eRecordLockType.SalesOrder, 42, typConnection))
        ' After the unlock, a check not made for a save finds no lock on the record.
        Assert.Equal(DBConnector.TrueFalseErrorType.False, clsRecordLock.CheckLock(eRecordLockType.SalesOrder, 42, False, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RecordLockedByAnotherUserIsRefusedAndNamesTheHolder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAnnaID As Long = AddUser(typConnection, "anna", "Anna")
        ' The second user is given an empty name; the messages below must still name the first
        ' user, who holds the lock.
        Dim lBenID As Long = AddUser(typConnection, "ben", "")
        typConnection.chlHandler.UserID = lAnnaID
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.SalesOrder, 7, typConnection))

        ' Switching UserID makes the next calls act as the second user against the first user's
        ' lock.
        typConnection.chlHandler.UserID = lBenID
        Assert.False(clsRecordLock.LockRecord(eRecordLockType.SalesOrder, 7, typConnection))
        ' The refused lock leaves message RecordLock_1 in the handler, along with the holder's
        ' name.
        Assert.Contains("RecordLock_1", typConnection.chlHandler.GetMessageHistory())
        Assert.Contains("Anna", typConnection.chlHandler.GetMessageHistory())
        ' Another user's unlock removes nothing; the lock stays with its holder.
        Assert.False(clsRecordLock.UnLockRecord(eRecordLockType.SalesOrder, 7, typConnection))
        Dim sHolder As String = ""
        ' Checked by the second user without the save flag, the first user's lock is found and its
        ' holder is named.
        Assert.Equal(DBConnector.TrueFalseErrorType.True, clsRecordLock.CheckLock(eRecordLockType.SalesOrder, 7, False, typConnection, sHolder))
        Assert.Equal("Anna", sHolder)
        ' A different record of the same type is free.
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.SalesOrder, 8, typConnection))
    End Sub

    <Fact>
    Public Sub SalesOrderLockCheckNamesTheOrdersLockedByAnotherUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        typConnection.chlHandler.UserID = AddUser(typConnection, "anna", "Anna")
        ' The first user locks order 42 only.
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.SalesOrder, 42, typConnection))

        typConnection.chlHandler.UserID = AddUser(typConnection, "ben", "Ben")
        ' Orders 42 and 43 are checked as the second user. Only 42 is locked, so the check fails,
        ' and its message names 42 with its holder and leaves 43 out.
        Assert.False(clsSalesOrder.CheckSalesOrderLocks(New Dictionary(Of Long, String) From {{42, "SO000042"}, {43, "SO000043"}}, typConnection))
        Assert.Contains("clsSalesOrder_14", typConnection.chlHandler.GetMessageHistory())
        Assert.Contains("SO000042, Anna", typConnection.chlHandler.GetMessageHistory())
        Assert.DoesNotContain("SO000043", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so saving an order's address calls no geocoder.</summary>
    Private Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The ADDRESS group's ID is found by its code among the CLIENT_PREFERENCES_GROUPNAME
        ' params. The preference row's DefaultID is the Yes value's ID from clsYesNoVar.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
                                                       New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}))
        Return typConnection
    End Function

    ''' <summary>A sales order header of customer 12; returns its ID.</summary>
    Private Shared Function AddSalesOrder(ByVal typConnection As clsConnectionVars, ByVal sOrderNo As String, ByVal lStatusID As Long) As Long
        ' Every header is for customer 12, with reference PO-778 and a total of 150.5. The status
        ' comes from the caller, because the reference and forecast checks turn on it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo], [OrderDate], [CustomerID], [CustomerReference], [OperationalStatusID], [TotalAmount]) VALUES (@OrderNo, '00', @OrderDate, 12, 'PO-778', @StatusID, 150.5)",
                                                       New Hashtable From {{"@OrderNo", sOrderNo}, {"@OrderDate", New Date(2026, 3, 2)}, {"@StatusID", lStatusID}}))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub SalesOrderIsFoundByNumberAndItsCustomerReferenceCountsAsUsed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lOrderID As Long = AddSalesOrder(typConnection, "SO000007", lEnteredID)

        ' The order is fetched once by a WHERE clause on its number and again by its ID, and both
        ' must reach the same row.
        Dim typRead As cls_SalesOrder = clsSalesOrder.GetSalesOrder(" WHERE [OrderNo] = 'SO000007'", typConnection, True)

        Assert.Equal(lOrderID, typRead.ID)
        Assert.Equal(lEnteredID, typRead.OperationalStatusID)
        Assert.Equal(New Date(2026, 3, 2), typRead.OrderDate)
        Assert.Equal("PO-778", typRead.CustomerReference)
        Assert.Equal(150.5, typRead.TotalAmount)
        Assert.Equal(lOrderID, clsSalesOrder.GetSalesOrder(lOrderID, typConnection, True).ID)
        ' The customer's reference is taken, except by the order that holds it and for other customers.
        Assert.True(clsSalesOrder.IsExist_CustomerReference("PO-778", typConnection, 12))
        Assert.False(clsSalesOrder.IsExist_CustomerReference("PO-778", typConnection, 12, lOrderID))
        Assert.False(clsSalesOrder.IsExist_CustomerReference("PO-778", typConnection, 13))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ForecastSalesOrderLeavesItsCustomerReferenceFree()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lForecastID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Forecast, ManageParameters.ReturnTypes.NumField1)
        AddSalesOrder(typConnection, "SO000008", lForecastID)

        ' The only order holding PO-778 is a forecast, and the check still reports the reference
        ' as free.
        Assert.False(clsSalesOrder.IsExist_CustomerReference("PO-778", typConnection, 12))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ForecastSalesOrderIsListedAmongItsCustomersForecasts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lForecastID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Forecast, ManageParameters.ReturnTypes.NumField1)
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lForecastOrderID As Long = AddSalesOrder(typConnection, "SO000009", lForecastID)
        AddSalesOrder(typConnection, "SO000010", lEnteredID)
        ' There is no WHERE clause, so both orders get warehouse 3 and destination 5, and status
        ' is all that separates them in the list.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [SalesOrder] SET [WarehouseID] = 3, [DestinationID] = 5", New Hashtable))

        ' The forecast status found through eSalesOrdPhysicalStatus is the one the forecast list reads.
        Dim lstForecasts As List(Of cls_SalesOrder) = clsSalesOrder.GetForecastSalesOrders("", typConnection, 12, 3, 5)

        ' Of the two orders matching customer 12, warehouse 3 and destination 5, only the forecast
        ' one is listed.
        Assert.Equal(1, lstForecasts.Count)
        Assert.Equal(lForecastOrderID, lstForecasts(0).ID)
        ' Passing the forecast order's own ID as the last argument leaves that order out, which
        ' empties the list.
        Assert.Empty(clsSalesOrder.GetForecastSalesOrders("", typConnection, 12, 3, 5, lForecastOrderID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A sundry purchase request of one line, its receiver at a new address.</summary>
    Private Shared Function NewSundryRequest() As cls_PurchaseRequest
        ' The request is sundry and its line names no product: 12 requested and 10 approved.
        Dim typRequest As New cls_PurchaseRequest With {.Reference = "Workshop gloves", .RequestDate = New Date(2026, 5, 4), ._IsSundry = True,
                                                        .ReceiverAddress = New cls_Address With {.Address = "9 Mill Lane", .Suburb = "Hilltop", .Postcode = "4100"}}
        typRequest.PurchaseRequestLines = {New cls_PurchaseRequestLine With {.LineNumber = "1", .ProductDesc = "Gloves, size L", .QtyRequested = 12, .QtyApproved = 10}}
        Return typRequest
    End Function

    <Fact>
    Public Sub SavedPurchaseRequestIsNumberedAndFoundAgainWithItsLines()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typRequest As cls_PurchaseRequest = NewSundryRequest()

        ' InsertPurchaseRequest returns the new number and writes the new ID back into typRequest,
        ' which the reads below use.
        Dim sRequestNo As String = clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection)
        Dim typRead As cls_PurchaseRequest = clsPurchaseRequest.GetPurchaseRequest(typRequest.ID, typConnection)
        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [PurchaseRequestID], [ProductDesc], [SOHQtyRequested], [SOHQtyApproved] FROM [PurchaseRequestLine]")

        ' The first request in an empty table gets PR0001, the prefix followed by four digits.
        Assert.Equal("PR0001", sRequestNo)
        Assert.Equal("PR0001", typRead.RequestNo)
        Assert.Equal("Workshop gloves", typRead.Reference)
        Assert.Equal(New Date(2026, 5, 4), typRead.RequestDate)
        ' The receiver address is saved with the request and read back with it.
        Assert.Equal("Hilltop", typRead.ReceiverAddress.Suburb)
        Assert.Equal(1, dtsLines.Tables(0).Rows.Count)
        Assert.Equal(typRequest.ID, CLng(dtsLines.Tables(0).Rows(0)("PurchaseRequestID")))
        ' A sundry line has no unit of measure: its stock quantities are the quantities entered.
        Assert.Equal(12D, CDec(dtsLines.Tables(0).Rows(0)("SOHQtyRequested")))
        Assert.Equal(10D, CDec(dtsLines.Tables(0).Rows(0)("SOHQtyApproved")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NextDocumentNumberFollowsTheHighestNumberOfTheSameShape()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        ' The AUTO_NUMBER Param row for purchase requests holds the digit count in NumField1;
        ' setting it to 6 changes the shape of the numbers given.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField1] = @Digits WHERE [Param] = 'AUTO_NUMBER' AND [Code] = @Code", New Hashtable From {{"@Digits", 6}, {"@Code", clsAutoNumber.PurchaseRequest}}))
        ' Only numbers of the prefix and six digits count: a longer one and another prefix are passed over.
        For Each sNo In {"PR000041", "PR9999999", "PX000500", "PR00A900"}
            ' PR00A900 is passed over as well, because a letter sits among its digits. Of the
            ' four, only PR000041 qualifies.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseRequest] ([RequestNo]) VALUES (@No)", New Hashtable From {{"@No", sNo}}))
        Next

        ' The next number is the highest qualifying one plus one, so 41 + 1 gives PR000042. The
        ' number just saved then leads to PR000043.
        Assert.Equal("PR000042", clsPurchaseRequest.InsertPurchaseRequest(NewSundryRequest(), typConnection))
        Assert.Equal("PR000043", clsPurchaseRequest.InsertPurchaseRequest(NewSundryRequest(), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseRequestWithoutLinesIsNotSaved()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typRequest As cls_PurchaseRequest = NewSundryRequest()
        ' With no lines, the save must fail and return an empty number.
        typRequest.PurchaseRequestLines = Nothing

        Assert.Equal("", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))
        ' The header written before the lines is rolled back with them.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [PurchaseRequest]").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub PurchaseOrdersOfASupplierAreListedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lstIDs As New List(Of Long)
        ' The suppliers are 5, 6 and 5 in turn, so supplier 5 owns the first and third orders.
        For Each kv In {New KeyValuePair(Of String, Long)("PO000100", 5), New KeyValuePair(Of String, Long)("PO000101", 6), New KeyValuePair(Of String, Long)("PO000102", 5)}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [BackOrderNo], [SupplierID], [SupplierName], [Reference], [OrderDate], [TotalAmount]) VALUES (@OrderNo, '00', @SupplierID, 'Acme Supplies', 'Q-2231', @OrderDate, 99.95)",
                                                           New Hashtable From {{"@OrderNo", kv.Key}, {"@SupplierID", kv.Value}, {"@OrderDate", New Date(2026, 6, 1)}}))
            lstIDs.Add(typConnection.dbcConnector.Identity)
        Next

        Dim lstOrders As List(Of cls_PurchaseOrder) = clsPurchaseOrder.GetPurchaseOrderList(" WHERE [SupplierID] = 5 ORDER BY [OrderNo]", typConnection)
        ' The second order, which belongs to supplier 6, is read back by its ID.
        Dim typRead As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(lstIDs(1), typConnection, True)

        Assert.Equal({"PO000100", "PO000102"}, lstOrders.Select(Function(o) o.OrderNo).ToArray())
        ' The second order in the list is the third one inserted, matched by the ID kept at insert
        ' time.
        Assert.Equal(lstIDs(2), lstOrders(1).ID)
        Assert.Equal("PO000101", typRead.OrderNo)
        Assert.Equal(6L, typRead.SupplierID)
        Assert.Equal("Q-2231", typRead.Reference)
        Assert.Equal(New Date(2026, 6, 1), typRead.OrderDate)
        ' TotalAmount is a Double here and is compared to two decimal places.
        Assert.Equal(99.95, typRead.TotalAmount, 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockOrdersAssignedToAUserAreFoundUntilUnassigned()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lUserID As Long = AddUser(typConnection, "carl", "Carl")
        Dim lstIDs As New List(Of Long)
        For Each sOrderNo In {"ST000001", "ST000002", "ST000003"}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [StockOrder] ([OrderNo], [BackOrderNo], [PrincipalName], [Reference]) VALUES (@OrderNo, '00', 'Northwind', 'Inbound')", New Hashtable From {{"@OrderNo", sOrderNo}}))
            lstIDs.Add(typConnection.dbcConnector.Identity)
        Next

        ' The first and third orders are assigned to the user; the second stays unassigned.
        Assert.True(clsStockOrder.AssignOrder(New List(Of Long) From {lstIDs(0), lstIDs(2)}, lUserID, typConnection))
        Dim lstAssigned As List(Of cls_StockOrder) = clsStockOrder.GetStockOrderList(" WHERE [AssignedToID] = " & lUserID & " ORDER BY [OrderNo]", typConnection, True)

        Assert.Equal({"ST000001", "ST000003"}, lstAssigned.Select(Function(o) o.OrderNo).ToArray())
        Assert.Equal("Northwind", lstAssigned(0).PrincipalName)
        ' LastUpdated must hold a real time, not the default Date.
        Assert.True(lstAssigned(0).LastUpdated > Date.MinValue)
        ' Unassigning the first order sets its AssignedToID back to 0 and leaves the third order's
        ' assignment in place.
        Assert.True(clsStockOrder.UnAssignOrder(lstIDs(0), typConnection))
        Assert.Equal(0L, clsStockOrder.GetStockOrder(lstIDs(0), typConnection, True).AssignedToID)
        Assert.Equal(lstIDs(2), clsStockOrder.GetStockOrderList(" WHERE [AssignedToID] = " & lUserID, typConnection, True).Single().ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A stock row of product 31 in warehouse 4 (principal -1, as sales commitments match it); returns its ID.</summary>
    Private Shared Function AddStockRow(ByVal typConnection As clsConnectionVars) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, 31, 4, 500)"))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>The carton of product 31, 12 stock units; returns its ProdAltUOM ID.</summary>
    Private Shared Function AddCartonUOM(ByVal typConnection As clsConnectionVars) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [Description], [ConversionQty]) VALUES (31, 'Carton', 12)"))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A new sales order of customer 12 from warehouse 4 with one line of product 31: 5 cartons of 12.</summary>
    Private Shared Function NewSalesOrder(ByVal lStatusID As Long, ByVal lCartonID As Long) As cls_SalesOrder
        Dim typOrder As New cls_SalesOrder With {.OrderDate = New Date(2026, 7, 1), .CustomerID = 12, .CustomerReference = "PO-900", .WarehouseID = 4, .OperationalStatusID = lStatusID,
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        ' _UOMConvQty repeats the carton's 12, so the line's stock quantity is QtyOrdered × 12,
        ' here 5 × 12 = 60.
        typOrder.SalesOrderLines = {New cls_SalesOrderLine With {.LineNumber = "1", .ProductID = 31, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 5, .ProductUOMID = lCartonID, ._UOMConvQty = 12, .UnitPrice = 2.5}}
        Return typOrder
    End Function

    <Fact>
    Public Sub SavedSalesOrderIsNumberedAndCommitsItsStock()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lStockID As Long = AddStockRow(typConnection)
        Dim typOrder As cls_SalesOrder = NewSalesOrder(clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1), AddCartonUOM(typConnection))
        ' The statuses are cached for the process; a new instance reloads them, as after they change.
        Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)

        ' InsertSalesOrder returns the number, SO0001 for the first order, and writes the new ID
        ' into typOrder.
        Dim sOrderNo As String = clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection)
        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [SalesOrderID], [QtyOrdered], [SOHQuantity] FROM [SalesOrderLine]")

        Assert.Equal("SO0001", sOrderNo)
        Assert.Equal("PO-900", clsSalesOrder.GetSalesOrder(typOrder.ID, typConnection, True).CustomerReference)
        Assert.Equal(1, dtsLines.Tables(0).Rows.Count)
        Assert.Equal(typOrder.ID, CLng(dtsLines.Tables(0).Rows(0)("SalesOrderID")))
        ' SOHQuantity is the stock quantity: 5 cartons × 12 = 60.
        Assert.Equal(60D, CDec(dtsLines.Tables(0).Rows(0)("SOHQuantity")))
        ' The line's stock quantity is committed against the product in its warehouse.
        Assert.Equal(60D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CommittedQty] FROM [WMS_ProdWH] WHERE [ID] = " & lStockID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UpdatedSalesOrderMovesItsCommitmentToTheNewQuantityAndStatus()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lStockID As Long = AddStockRow(typConnection)
        Dim lForecastID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Forecast, ManageParameters.ReturnTypes.NumField1)
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)
        Dim typOrder As cls_SalesOrder = NewSalesOrder(lForecastID, AddCartonUOM(typConnection))
        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))
        Dim sCommitted As String = "SELECT [FcstCommittedQty], [CommittedQty] FROM [WMS_ProdWH] WHERE [ID] = " & lStockID
        ' A forecast order commits its stock as forecast only.
        Assert.Equal(60D, CDec(typConnection.dbcConnector.GetDataSet(sCommitted).Tables(0).Rows(0)("FcstCommittedQty")))

        ' GetSalesOrderDetail loads the lines as well, so SalesOrderLines(0) can be edited.
        Dim typRead As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(typOrder.ID, typConnection)
        typRead.OperationalStatusID = lEnteredID
        typRead.SalesOrderLines(0).QtyOrdered = 2
        ' The one update moves the status from forecast to entered and cuts the line to 2 cartons.
        Assert.True(clsSalesOrder.UpdateSalesOrder(typRead, False, False, False, False, typConnection))

        Dim rowStock As DataRow = typConnection.dbcConnector.GetDataSet(sCommitted).Tables(0).Rows(0)
        ' The forecast commitment of 60 is released entirely, and 2 × 12 = 24 is committed as an
        ' entered order.
        Assert.Equal(0D, CDec(rowStock("FcstCommittedQty")))
        Assert.Equal(24D, CDec(rowStock("CommittedQty")))
        ' The line's stored stock quantity is recalculated to 24 as well.
        Assert.Equal(24D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQuantity] FROM [SalesOrderLine]").Tables(0).Rows.Cast(Of DataRow).Single()(0)))
        Assert.Equal(lEnteredID, clsSalesOrder.GetSalesOrder(typOrder.ID, typConnection, True).OperationalStatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CancelledSalesOrderReleasesItsCommitmentAndItsVouchers()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lStockID As Long = AddStockRow(typConnection)
        Dim typOrder As cls_SalesOrder = NewSalesOrder(clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1), AddCartonUOM(typConnection))
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        ' A new instance of each status class is made before the save, as with the physical
        ' statuses above.
        Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)
        Dim typFinancialStatuses As New clsSalesOrderFinancialStatusVariables(typConnection)
        typOrder.FinancialStatusID = clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.NonInvoiced, typConnection)
        ' A voucher sold on the order's line.
        Dim typVoucher As New cls_Vouchers With {.VoucherNo = "V200", .VoucherValue = 30, .IssueDate = New Date(2026, 7, 1), .ExpiryDate = New Date(2027, 7, 1)}
        ' InsertVouchers fills typVoucher.ID, which the order line then carries.
        Assert.True(clsVouchers.InsertVouchers(typVoucher, typConnection))
        typOrder.SalesOrderLines(0).VoucherID = typVoucher.ID
        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))
        ' Activation comes after the save and is made against the saved order.
        Assert.True(clsVouchers.ActivateVoucher(typVoucher.ID, typOrder, False, typConnection))

        Assert.True(clsSalesOrder.CancelSalesOrder(typOrder.ID, typConnection))

        Assert.Equal(lCancelledID, clsSalesOrder.GetSalesOrder(typOrder.ID, typConnection, True).OperationalStatusID)
        ' The 60 committed at save falls back to 0.
        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CommittedQty] FROM [WMS_ProdWH] WHERE [ID] = " & lStockID).Tables(0).Rows(0)(0)))
        Assert.Equal(DBConnector.YesNoType.No, clsVouchers.GetVouchers(typVoucher.ID, typConnection).Active)
        ' The voucher is made inactive, and a Cancelled transaction records the negative of its
        ' value, so 30 becomes -30.
        Assert.Equal(-30, clsVoucherTxn.GetVoucherTxn(" WHERE [VoucherID] = " & typVoucher.ID & " AND [TxnType] = " & CInt(eVoucherTxnType.Cancelled), typConnection).TxnValue, 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CancelledPurchaseRequestAndItsLinesTakeTheCancelledStatus()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typRequest As cls_PurchaseRequest = NewSundryRequest()
        ' GetStatusValue with ReturnTypes.ID gives the Entered status ID for the new request.
        typRequest.StatusID = clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID)
        Assert.Equal("PR0001", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))

        Assert.True(clsPurchaseRequest.CancelPurchaseRequest(typRequest.ID, typConnection))

        ' The header's status value is converted with CLng to compare with StatusID. The line's
        ' status is compared as text against the column value's ToString.
        Dim lCancelledID As Long = CLng(clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID))
        Assert.Equal(lCancelledID, clsPurchaseRequest.GetPurchaseRequest(typRequest.ID, typConnection).StatusID)
        Assert.Equal(clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID),
                     typConnection.dbcConnector.GetDataSet("SELECT [LineStatusID] FROM [PurchaseRequestLine]").Tables(0).Rows(0)(0).ToString())
        ' A cancelled request is not cancelled again.
        Assert.False(clsPurchaseRequest.CancelPurchaseRequest(typRequest.ID, typConnection))
        ' The second attempt fails and leaves message CancelPurchaseRequest_1.
        Assert.Contains("CancelPurchaseRequest_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManualPriceChangeOnASavedOrderIsAudited()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        AddStockRow(typConnection)
        Dim typOrder As cls_SalesOrder = NewSalesOrder(clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1), AddCartonUOM(typConnection))
        Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)
        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))

        Dim typRead As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(typOrder.ID, typConnection)
        ' Marking the price as manual and lowering it from 2.5 to 2.2 is the change the update
        ' must audit.
        typRead.SalesOrderLines(0).ManualPrice = DBConnector.YesNoType.Yes
        typRead.SalesOrderLines(0).UnitPrice = 2.2
        Assert.True(clsSalesOrder.UpdateSalesOrder(typRead, False, False, False, False, typConnection))

        ' The audit row is found by the line's ID and holds both the previous and new prices,
        ' while the line itself is saved at the new price.
        Dim typAudit As cls_SalesOrderLineAudit = clsSalesOrderLineAudit.GetSalesOrderLineAudit(" WHERE [OrderLineID] = " & typRead.SalesOrderLines(0).ID, typConnection)
        Assert.Equal(2.5, typAudit.PreviousPrice, 2)
        Assert.Equal(2.2, typAudit.NewPrice, 2)
        Assert.Equal(2.2, CDbl(typConnection.dbcConnector.GetDataSet("SELECT [UnitPrice] FROM [SalesOrderLine]").Tables(0).Rows(0)(0)), 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub


End Class
