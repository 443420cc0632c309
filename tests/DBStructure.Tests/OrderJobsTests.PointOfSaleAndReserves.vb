''' <summary>Orders jobs: the point-of-sale name checks, a receipt paid with a voucher, graded reserved quantities, recently ordered products and a purchase order for an outside movement of a job, on the stand-in database.</summary>
Partial Public Class OrderJobsTests

    <Fact>
    Public Sub PointOfSaleNamesInUseAreFoundExceptOnTheirOwnRecord()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The group is saved first, so its ID exists for the four controls that point to it.
        Dim typGroup As New cls_POSGroup(typConnection) With {.Name = "Till", .Description = "Till keys", .POSScreenID = 3}
        typGroup.Save()
        Dim typLabel As New cls_POSLabel(typConnection) With {.POSGroupID = typGroup.ID, .Name = "lblTotal"}
        Dim typImage As New cls_POSImage(typConnection) With {.POSGroupID = typGroup.ID, .Name = "imgLogo"}
        Dim typTextbox As New cls_POSTextbox(typConnection) With {.POSGroupID = typGroup.ID, .Name = "txtBarcode"}
        Dim typTreeList As New cls_POSTreeList(typConnection) With {.POSGroupID = typGroup.ID, .Name = "tlProducts"}
        ' typControl is typed Object, so Save is bound at run time for each of the four control
        ' types.
        For Each typControl As Object In {typLabel, typImage, typTextbox, typTreeList}
            typControl.Save()
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name]) VALUES ('E1', 'Dana')"))
        Dim lEmployeeID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO000044', '00')"))
        Dim typParked As New cls_POSParkedSalesOrder With {.MachineName = "TILL-1", .EmployeeID = lEmployeeID, .SalesOrderID = typConnection.dbcConnector.Identity, .ParkedDateTime = New Date(2026, 8, 3)}
        Assert.True(clsPOSParkedSalesOrder.InsertPOSParkedSalesOrder(typParked, typConnection))
        ' The parked order's ID is read back from its only row, to pass as the record to leave
        ' out.
        Dim lParkedID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [POSParkedSalesOrder]").Tables(0).Rows(0)(0))

        ' Each name is found, and not when it is the record being saved.
        Assert.Equal({True, False, True, False, True, False, True, False, True, False, True, False, False},
                     {clsPOSGroup.IsExist_POSGroup("Till", typConnection), _
                      clsPOSGroup.IsExist_POSGroup("Till", typConnection, typGroup.ID), _
                      clsPOSLabel.IsExist_POSLabel("lblTotal", typConnection), _
                      clsPOSLabel.IsExist_POSLabel("lblTotal", typConnection, typLabel.ID), _
                      clsPOSImage.IsExist_POSImage("imgLogo", typConnection), _
                      clsPOSImage.IsExist_POSImage("imgLogo", typConnection, typImage.ID), _
                      clsPOSTextbox.IsExist_POSTextbox("txtBarcode", typConnection), _
                      clsPOSTextbox.IsExist_POSTextbox("txtBarcode", typConnection, typTextbox.ID), _
                      clsPOSTreeList.IsExist_POSTreeList("tlProducts", typConnection), _
                      clsPOSTreeList.IsExist_POSTreeList("tlProducts", typConnection, typTreeList.ID), _
                      clsPOSParkedSalesOrder.IsExist_POSParkedSalesOrder("TILL-1", typConnection), _
                      clsPOSParkedSalesOrder.IsExist_POSParkedSalesOrder("TILL-1", typConnection, lParkedID), _
                      clsPOSLabel.IsExist_POSLabel("lblNone", typConnection)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CommittedReceiptPaidWithAVoucherSpendsItsValue()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The debtor invoice document type is looked up by its NumField1 value in
        ' DOCUMENT_REF_TYPE; the receipt line uses it to point at the invoice.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim lDebtorID As Long
        Dim typInvoice As cls_FMS_InvoiceHeader = ReceivablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lDebtorID)
        ' A voucher of 150 with all 150 remaining; the receipt takes 110, which should leave 40.
        Dim typVoucher As New cls_Vouchers With {.VoucherNo = "V300", .VoucherValue = 150, .RemainingValue = 150, .IssueDate = #3/1/2026#, .ExpiryDate = #3/1/2027#, .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsVouchers.InsertVouchers(typVoucher, typConnection))
        ' The receipt is tied to the voucher by VoucherID, and the voucher number is also its
        ' PaymentReference.
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ReceiptDate = #3/20/2026#, .CustomerID = lDebtorID, .TotalAmount = 110, .PaymentReference = "V300", .ExchangeRate = 1, .BatchReferenceNo = "", .VoucherID = typVoucher.ID}
        typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 110,
                              ._DebtorID = lDebtorID, ._OpeningBalance = 110, ._OriginalAmount = 110, ._OriginalDate = #3/10/2026#, ._DueDate = #4/9/2026#}}

        ' The receipt's SQL is built for the open period and run through CompleteTransaction,
        ' which must report success.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, True, lPeriodID, typConnection)))

        ' The voucher gives up what the receipt took, recorded as a payment of the receipt.
        Dim lReceiptID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptsHeader]").Rows(0)("ID"))
        ' The payment transaction is found by a raw WHERE clause built from the voucher ID and the
        ' numeric Payment type.
        Dim typTxn As cls_VoucherTxn = clsVoucherTxn.GetVoucherTxn(" WHERE [VoucherID] = " & typVoucher.ID & " AND [TxnType] = " & CInt(eVoucherTxnType.Payment), typConnection)
        Assert.Equal(lReceiptID, typTxn.TxnTypeID)
        ' The transaction holds -110 and the voucher drops from 150 to 40; the 2 is the decimal
        ' precision used in the comparison.
        Assert.Equal(-110, typTxn.TxnValue, 2)
        ' The transaction takes the receipt's date, not the day the test runs.
        Assert.Equal(#3/20/2026#, typTxn.TxnDate)
        Assert.Equal(40, clsVouchers.GetVouchers(typVoucher.ID, typConnection).RemainingValue, 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GradedReservedQuantityCountsTheGradesBatchesOnOrdersNotYetDespatched()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAllocatedID As Long = CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Allocated)
        Dim lDespatchedID As Long = CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Despatched)
        ' Product 31 of principal 3 in warehouse 4: grade 2 batches of 6 and 4 on an allocated order, 9 of grade 5 on it, 7 on a despatched order.
        For Each objOrder In {New With {.StatusID = lAllocatedID, .GradeID = 2, .Qty = 6D}, New With {.StatusID = lAllocatedID, .GradeID = 2, .Qty = 4D},
                              New With {.StatusID = lAllocatedID, .GradeID = 5, .Qty = 9D}, New With {.StatusID = lDespatchedID, .GradeID = 2, .Qty = 7D}}
            ' Each entry becomes one order, one line for product 31 and one batch detail, and
            ' Identity after each insert supplies the parent ID for the next insert.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [CustomerOrder] ([OperationalStatusID], [WarehouseID], [PrincipalID]) VALUES (@StatusID, 4, 3)", New Hashtable From {{"@StatusID", objOrder.StatusID}}))
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [CustomerOrderLine] ([CustomerOrderID], [ProductID]) VALUES (@OrderID, 31)", New Hashtable From {{"@OrderID", typConnection.dbcConnector.Identity}}))
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [CustomerOrderBatchDetail] ([CustomerOrderLineID], [GradeID], [SOHQtyAllocated]) VALUES (@LineID, @GradeID, @Qty)",
                                                           New Hashtable From {{"@LineID", typConnection.dbcConnector.Identity}, {"@GradeID", objOrder.GradeID}, {"@Qty", objOrder.Qty}}))
        Next

        ' Grade 2 counts 6 + 4 = 10 from the two allocated orders. The 7 on the despatched order
        ' and the 9 of grade 5 are left out.
        Assert.Equal(10D, clsCustomerOrderLine.GetGradedReservedQty(typConnection, 4, 3, 31, 2))
        ' A grade with no batch details gives 0.
        Assert.Equal(0D, clsCustomerOrderLine.GetGradedReservedQty(typConnection, 4, 3, 31, 8))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductsOfSavedSalesOrdersAreListedOnceAsRecentlyOrderedUntilRemoved()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        For Each iCartons In {5, 2}
            ' Both orders, of 5 and 2 cartons, carry product 31, which the list below holds only
            ' once.
            Assert.StartsWith("SO", clsSalesOrder.InsertSalesOrder(SalesOrderTests.NewSalesOrder(lEnteredID, lCartonID, iCartons), False, False, False, False, typConnection))
        Next

        ' The list is read by the key 4; key 5 has no entries.
        Assert.Equal({31L}, clsRecentOrderedProd.GetRecentlyOrderedProducts(4, typConnection).Select(Function(p) p.ProductID).ToArray())
        Assert.Empty(clsRecentOrderedProd.GetRecentlyOrderedProducts(5, typConnection))
        ' DeleteProducts removes product 31 under key 4, after which that list is empty.
        Assert.True(clsRecentOrderedProd.DeleteProducts(New List(Of Long) From {31}, 4, typConnection))
        Assert.Empty(clsRecentOrderedProd.GetRecentlyOrderedProducts(4, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrderForAnOutsideMovementCarriesItsQuantityAndCostToTheJob()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (0, @ProductID, 1, 24)", New Hashtable From {{"@ProductID", lProductID}})
        ' A job operation of 10 sent out for processing.
        Dim lOperationID As Long = Insert(typConnection, "INSERT INTO [MFG_JobOperation] ([Quantity]) VALUES (10)", New Hashtable)
        ' ReadyQty of 10 matches the operation's quantity of 10.
        Dim lMovementID As Long = Insert(typConnection, "INSERT INTO [MFG_JobExtMovement] ([OperationID], [ReadyQty]) VALUES (@OperationID, 10)", New Hashtable From {{"@OperationID", lOperationID}})
        Dim typOrder As cls_PurchaseOrder = PurchasingTests.NewOrder(typConnection, lProductID, lUOMID)
        typOrder.ExtMovementFlag = DBConnector.YesNoType.Yes
        typOrder.PurchaseOrderLines(0).JobExtMovementID = lMovementID
        ' ExtMovementFlag and the line's JobExtMovementID link the order to the movement;
        ' InsertPurchaseOrder returns the order number, which must not be empty.
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        Dim sMovement As String = "SELECT [OffsiteQty], [ProcessedQty], [TotalCosts] FROM [MFG_JobExtMovement] WHERE [ID] = " & lMovementID
        Dim sOperation As String = "SELECT [ProcessUnitCost], [ProcessTotalCost] FROM [MFG_JobOperation] WHERE [ID] = " & lOperationID
        ' While the order is entered its 3 are off site, and the operation is costed at the order's 2.50.
        Assert.Equal({3D, 0D, 0D}, typConnection.dbcConnector.GetDataTable(sMovement).Rows(0).ItemArray.Select(Function(o) CDec(o)).ToArray())
        ' The operation total is the order's unit cost times the operation's quantity: 2.50 × 10 =
        ' 25, not 2.50 × 3.
        Assert.Equal({2.5D, 25D}, typConnection.dbcConnector.GetDataTable(sOperation).Rows(0).ItemArray.Select(Function(o) CDec(o)).ToArray())

        ' Received at 30.00 for the 3: processed, and the operation costed from what was received.
        typOrder._OrigStatusID = typOrder.StatusID
        typOrder.StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))
        typOrder._IsReceipt = True
        typOrder.ReceiptDate = Today
        With typOrder.PurchaseOrderLines(0)
            ' 30 × 3 = 90, used alike for the extended, local extended, sub-total and local
            ' sub-total amounts.
            .UnitCost = 30
            .LineExtendedCost = 90
            .LocalExtendedCost = 90
            .QtyReceived = 3
        End With
        typOrder.SubTotal = 90
        typOrder.LocalSubTotal = 90
        Assert.True(clsPurchaseOrder.UpdatePurchaseOrder(typOrder, False, typConnection))
        ' Off site drops from 3 to 0, processed rises to 3 and total costs become the 90 received.
        Assert.Equal({0D, 3D, 90D}, typConnection.dbcConnector.GetDataTable(sMovement).Rows(0).ItemArray.Select(Function(o) CDec(o)).ToArray())
        ' The operation's unit cost becomes 90 / 3 = 30, and its total is 30 × 10 = 300.
        Assert.Equal({30D, 300D}, typConnection.dbcConnector.GetDataTable(sOperation).Rows(0).ItemArray.Select(Function(o) CDec(o)).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
