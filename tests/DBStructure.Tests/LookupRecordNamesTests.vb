''' <summary>Lookups, records looked up from the ID a job holds (loaded consignments' depots, a printed credit note's invoice and a line's debtor); on the stand-in database.</summary>
Public Class LookupRecordNamesTests

    <Fact>
    Public Sub ALoadedConsignmentNamesItsStoredDepots()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lSydneyID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')")
        Dim lMelbourneID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('MEL', 'Melbourne')")
        Dim typStored As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", ._UseSuppliedConsignmentNo = True, .SenderAreaID = 3, .ReceiverAreaID = 4, .PickupDepotID = lSydneyID, .DeliveryDepotID = lMelbourneID}
        Assert.True(clsConsignment.InsertConsignment(typStored, typConnection))

        Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(typStored.ID, typConnection)

        Assert.Equal("SYD Sydney MEL Melbourne", String.Join(" ", typConsignment._FromDepotCode, typConsignment._FromDepotDesc, typConsignment._ToDepotCode, typConsignment._ToDepotDesc))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrintedCreditNoteNamesTheInvoiceItCreditsAndTheDebtorOfItsLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A line raised against a parent names the debtor it was raised for.
        ProductTests.AddPreference(typConnection, "CONSIGNMENT_INVOICING", "CN_INV_RAISE_AGAINST_PARENT", clsYesNoVar.Yes(typConnection))
        Dim lDebtorID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D009', 'Bolt Traders')")
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .DateField1 = #3/10/2026#, .InvoiceDistributions = {}, .InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .LineID = 1}}}
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        Dim typCredit As New cls_FMS_InvoiceHeader With {.CustID = 7, .DateField1 = #3/11/2026#, .CreditNotesInvoiceID = typInvoice.ID, .InvoiceDistributions = {}, .InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = -100, .LineID = 1, .NumField8 = lDebtorID}}}
        Assert.True(clsInvoice.SaveInvoice(typCredit, typConnection))
        Dim bShown As Boolean

        Dim sMarkup As String = AreaPrintTests.PreviewMarkup(typConnection, Sub() clsDebtorInvoicePrinting.ConsignmentInvoice.PrintInvoice(typCredit.ID, typConnection), bShown)

        Assert.True(bShown)
        ' The shipped layout: the credit's number, the number of the invoice it credits below it, and the debtor's heading.
        Assert.Matches(">INV0002</LABEL><LABEL [^>]*>[^<]*</LABEL><LABEL [^>]*>INV0001<", sMarkup)
        Assert.Contains(">D009 Bolt Traders<", sMarkup)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
    End Sub

    <Fact>
    Public Sub AnOrderWhoseReplenishmentWasReceiptedIsNotReversedAndTheWarehouseIsNamed()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim lPricedID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", eSalesOrdFinancialStatus.Priced, ManageParameters.ReturnTypes.NumField1)
        ' Destination 77 is the sender and receiver of warehouse NORTH, which the despatch replenishes on a purchase order.
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [SenderReceiverID]) VALUES ('NORTH', 'North store', 77)")
        Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5, lPricedID)
        Dim bPicked As Boolean
        Assert.True(clsSalesOrderAutoDespatch.DespatchSalesOrder(typOrder.ID, True, typConnection, bPicked), typConnection.chlHandler.GetMessageHistory())
        ' The reversal reads the statuses by their Value (as PURCHASE_ORDER_STATUS's rows hold it).
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [PurchaseOrder] SET [StatusID] = (SELECT [ID] FROM [Param] WHERE [Param] = 'PURCHASE_ORDER_STATUS' AND [Code] = 'REC')"))
        clsParamVar.Reset(typConnection, "SALES_ORDER_PHYSICAL_STATUS")
        clsParamVar.Reset(typConnection, "PURCHASE_ORDER_STATUS")
        ' NORTH received all 60 and holds 20 of them now.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [PurchaseOrderLine] SET [SOHQtyReceived] = 60"))
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) SELECT [PrincipalID], @p0, [WarehouseID], 20 FROM [PurchaseOrder]", lProductID)

        Assert.False(clsSalesOrder.ReverseSalesOrder(typOrder.ID, lPricedID, False, 0, False, typConnection))

        ' Reversing would take the 60 received back out of NORTH's 20: the user is told where and which product.
        Assert.Matches("^\S+ \S+ clsSalesOrder_27: SO0001-00, NORTH, \tWIDGET\s*$", typConnection.chlHandler.GetMessageHistory())
        ' With 80 in NORTH the 60 can go back out: no product is short, and what stops the reversal now is
        ' that the replenishment is not set to be received automatically.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWH] SET [SOHQty] = 80 WHERE [WarehouseID] <> 4"))
        Dim iRefused As Integer = typConnection.chlHandler.GetMessageHistory().Length
        Assert.False(clsSalesOrder.ReverseSalesOrder(typOrder.ID, lPricedID, False, 0, False, typConnection))
        Assert.Matches("^\s*\S+ \S+ clsSalesOrder_26: SO0001-00\s*$", typConnection.chlHandler.GetMessageHistory().Substring(iRefused))
        clsParamVar.Reset(typConnection, "SALES_ORDER_PHYSICAL_STATUS")
        clsParamVar.Reset(typConnection, "PURCHASE_ORDER_STATUS")
    End Sub

End Class
