''' <summary>Finance documents beside invoices and payments: invoice finance batches, bulk creditor payments, the purchase orders a supplier invoice pays, creditor invoice exports, receipt allocation notes and distribution detail lines; on the stand-in database.</summary>
Public Class FinanceDocumentTests

    <Fact>
    Public Sub InvoiceFinanceBatchIsSavedWithItsLinesAndCommittedWithANumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' StatusID starts at 1 and is set to 2 before the committing update, and the asserts
        ' expect 2 to be stored.
        Dim typBatch As New cls_FMS_InvoiceFinanceHeader With {.StatusID = 1, .CreatedBy = 3}
        Dim lstLines As New List(Of cls_FMS_InvoiceFinanceLine) From {New cls_FMS_InvoiceFinanceLine With {.InvoiceHeaderID = 41, .ReleaseNo = "RL-1", .FloorPlanID = 2, .PaymentDate = #4/1/2026#},
                                                                     New cls_FMS_InvoiceFinanceLine With {.InvoiceHeaderID = 42, .ReleaseNo = "RL-2", .FloorPlanID = 2, .PaymentDate = #4/2/2026#}}

        ' False saves the batch uncommitted, so it takes folio IFF0001 (the first on an empty
        ' table) and no number; its two lines are written with it.
        Assert.True(clsInvoiceFinanceHeader.InsertFMS_InvoiceFinance(typBatch, False, lstLines, typConnection))
        Dim typRead As cls_FMS_InvoiceFinanceHeader = clsInvoiceFinanceHeader.GetFMS_InvoiceFinance(" WHERE [FolioNo] = 'IFF0001'", typConnection)
        Assert.Equal("", typRead.Number)
        ' The lines come back in the order they were saved, each with its release number.
        Assert.Equal({"RL-1", "RL-2"}, clsInvoiceFinanceLine.GetFMS_InvoiceFinanceLines(typRead.ID, typConnection).Select(Function(l) l.ReleaseNo).ToArray())

        ' Committing numbers the batch; a line whose invoice is cleared is dropped, the others are saved again.
        typRead.StatusID = 2
        ' The lines are read again so that they carry their stored IDs into the update.
        lstLines = clsInvoiceFinanceLine.GetFMS_InvoiceFinanceLines(typRead.ID, typConnection)
        ' Setting the second line's invoice to 0 is what makes the update drop that line.
        lstLines(1).InvoiceHeaderID = 0
        ' True commits the batch: it gets number IF0001, and the status set above is stored.
        Assert.True(clsInvoiceFinanceHeader.UpdateFMS_InvoiceFinance(typRead, True, lstLines, typConnection))

        Dim typCommitted As cls_FMS_InvoiceFinanceHeader = clsInvoiceFinanceHeader.GetFMS_InvoiceFinance(typRead.ID, typConnection)
        Assert.Equal("IF0001", typCommitted.Number)
        Assert.Equal(2L, typCommitted.StatusID)
        ' Only the line for invoice 41 is left, and its payment date is kept.
        Dim typLine As cls_FMS_InvoiceFinanceLine = Assert.Single(clsInvoiceFinanceLine.GetFMS_InvoiceFinanceLines(typRead.ID, typConnection))
        Assert.Equal(41L, typLine.InvoiceHeaderID)
        Assert.Equal(#4/1/2026#, typLine.PaymentDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DraftBulkPaymentTakesAFolioNumberAndIsRolledBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBulk As New cls_FMS_CreditorPayment_Bulk With {.PaymentDate = #3/25/2026#, .PaymentsDueUptoDate = #3/31/2026#, .PaymentReference = "March run", .TotalAmount = 350, .Cheque_Auto_AccountID = 5, .CreatedBy = 3}

        ' False builds a draft insert, and CompleteTransaction runs it in one transaction.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCreditorPayment_Bulk.GetSQL_InsertCreditorPayment_Bulk(typBulk, False, typConnection)))

        Dim typRead As cls_FMS_CreditorPayment_Bulk = clsCreditorPayment_Bulk.GetFMS_CreditorPayment_Bulk(" WHERE [PaymentReference] = 'March run'", typConnection)
        ' The draft takes folio BF0001 and no payment number.
        Assert.Equal("BF0001", typRead.FolioNo)
        Assert.Equal("", typRead.PaymentNo)
        Assert.Equal(350.0, typRead.TotalAmount)
        Assert.Equal(5L, typRead.Cheque_Auto_AccountID)
        Assert.Equal(#3/31/2026#, typRead.PaymentsDueUptoDate)
        ' Rolling back the draft deletes its row, which leaves the table empty.
        Assert.True(clsCreditorPayment_Bulk.RollbackPreBulkPayment(typRead.ID, typConnection))
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorPayment_Bulk]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrdersASupplierInvoicePaysAreLinkedAndReleased()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        ' _AutoInvoiceNo lets the insert number the invoice; the creditor key comes from the
        ' Identity of the insert just above.
        Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = typConnection.dbcConnector.Identity(), .InvoiceRef = "SUP-9", .InvoiceDate = #3/5/2026#, .DueDate = #4/4/2026#, .GrossAmount = 300, .NettAmount = 300, .ExchangeRate = 1, ._AutoInvoiceNo = True}
        typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Stock", .Amount = 300}}
        ' The insert sets typInvoice.ID, which the order links below use.
        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        Dim lOrderIDs As New List(Of Long)
        For Each sOrderNo In {"PO-1", "PO-2"}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo]) VALUES (@No)", New Hashtable From {{"@No", sOrderNo}}))
            ' Each order's key is read straight after its own insert.
            lOrderIDs.Add(typConnection.dbcConnector.Identity())
        Next

        For i As Integer = 0 To 1
            ' The links are for 100 and 200, from 100 × (i + 1) with i equal to 0 and then 1.
            Assert.True(clsCreditorInvoicePurchaseOrder.InsertFMS_CreditorInvoicePurchaseOrder(New cls_FMS_CreditorInvoicePurchaseOrder With {.CreditorInvoiceID = typInvoice.ID, .PurchaseOrderID = lOrderIDs(i), .Amount = 100 * (i + 1)}, typConnection))
        Next

        Dim lstLinks As List(Of cls_FMS_CreditorInvoicePurchaseOrder) = clsCreditorInvoicePurchaseOrder.GetFMS_CreditorInvoicePurchaseOrder_List(typInvoice.ID, typConnection)
        Assert.Equal({100D, 200D}, lstLinks.Select(Function(l) l.Amount).ToArray())
        ' Inserting a link also writes the invoice's ID onto each linked PurchaseOrder row.
        Assert.Equal({typInvoice.ID, typInvoice.ID}, typConnection.dbcConnector.GetDataTable("SELECT [InvoiceID] FROM [PurchaseOrder] ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("InvoiceID"))).ToArray())
        ' Deleting the links for both order IDs puts each order's InvoiceID back to 0 and removes
        ' the link rows.
        Assert.True(clsCreditorInvoicePurchaseOrder.DeleteFMS_CreditorInvoicePurchaseOrders(typInvoice.ID, lOrderIDs, typConnection))
        Assert.Equal({0L, 0L}, typConnection.dbcConnector.GetDataTable("SELECT [InvoiceID] FROM [PurchaseOrder] ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("InvoiceID"))).ToArray())
        Assert.Empty(clsCreditorInvoicePurchaseOrder.GetFMS_CreditorInvoicePurchaseOrder_List(typInvoice.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AllocationNoteIsKeptForItsDocumentWhenTheReceiptIsCommitted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only the header ID is needed to build the sublines' SQL; the test writes no header row.
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ID = 9}
        ' The subline for document 501 carries an invoice ID, a note and a new balance of zero;
        ' the invoice ID goes onto the note too.
        typReceipt.SubLines.Add(New cls_FMS_CashReceiptSubLine With {.DocumentRefID = 501, .DocumentType = CType(3, eReceiptSubLineDoctype), .InvoiceID = 41, .Amount = 60, .Notes = "Paid in full", ._NewBalance = 0})

        ' The same subline is saved twice, so the second save has to replace the allocation and
        ' the note and not add to them.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceiptSubLine.GetSQL_SaveCashReceiptSubLines(typReceipt, True, typConnection)))
        typReceipt.SubLines(0).Notes = "Paid, short 5.00"
        typReceipt.SubLines(0)._NewBalance = 5
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceiptSubLine.GetSQL_SaveCashReceiptSubLines(typReceipt, True, typConnection)))

        ' One allocation and one note for the document: the second save replaced both.
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptSubLine] WHERE [CashReceiptsHeaderID] = 9").Rows)
        ' The note is found by document type and reference, and it keeps the invoice ID from the
        ' subline.
        Dim rowNote As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [Notes], [InvoiceID], [PaidFlag] FROM [FMS_DebtorPaymentNote] WHERE [DocumentType] = 3 AND [DocumentRefID] = 501").Rows)
        Assert.Equal("Paid, short 5.00", rowNote("Notes"))
        Assert.Equal(41L, CLng(rowNote("InvoiceID")))
        ' A note blanked since it was read is removed.
        typReceipt.SubLines(0)._OrigNotes = "Paid, short 5.00"
        typReceipt.SubLines(0).Notes = ""
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceiptSubLine.GetSQL_SaveCashReceiptSubLines(typReceipt, True, typConnection)))
        Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorPaymentNote]").Rows)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DistributionDetailLinesAreSavedReadByTheirDetailAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' DocumentDetailID takes the amount's value, 40 or 60, so each line has its own detail ID.
        For Each decAmount In {40D, 60D}
            Assert.True(clsDistributionDetailLine.InsertFMS_DistributionDetailLine(New cls_FMS_DistributionDetailLine With {.DistributionDetailID = 7, .Amount = decAmount, .DocumentDetailID = CLng(decAmount)}, typConnection))
        Next

        ' The filter is passed as a WHERE clause with a leading space.
        Dim lstLines As List(Of cls_FMS_DistributionDetailLine) = clsDistributionDetailLine.GetFMS_DistributionDetailLineList(" WHERE [DistributionDetailID] = 7", typConnection)
        Assert.Equal({40D, 60D}, lstLines.Select(Function(l) l.Amount).ToArray())
        lstLines(0).Amount = 45
        ' The update is by the line's ID, so only the first line changes, from 40 to 45.
        Assert.True(clsDistributionDetailLine.UpdateFMS_DistributionDetailLine(lstLines(0), typConnection))
        Assert.Equal(45D, clsDistributionDetailLine.GetFMS_DistributionDetailLine(lstLines(0).ID, typConnection).Amount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADistributionDetailLineOfNoAmountIsNotWrittenAndReportsNoFailure()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A zero amount returns True yet writes nothing; the message history is the failure text.
        Assert.True(clsDistributionDetailLine.InsertFMS_DistributionDetailLine(New cls_FMS_DistributionDetailLine With {.DistributionDetailID = 7, .Amount = 0, .DocumentDetailID = 40}, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.Empty(clsDistributionDetailLine.GetFMS_DistributionDetailLineList(" WHERE [DistributionDetailID] = 7", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ExportedSupplierInvoiceLinesAreWrittenInTheOutsideLedgersAccounts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The global library gets the general ledger from PayablesTests, which the export uses for
        ' outside accounts; Finally resets it so later tests do not inherit it.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            ' The TextField1 values of these three export parameters appear in the file: 1 as the
            ' doc type, "Supplier invoice" as the description, and "Freight in" as the line's
            ' reference.
            For Each kvp In New Dictionary(Of String, String) From {{"Desc_Invoice", "Supplier invoice"}, {"Doc_Type_Invoice", "1"}, {"DIST_REFERENCE_INVOICE", "Freight in"}}
                Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CREDITOR_INVOICE_EXPORT', @Code, @Code, @Text)", New Hashtable From {{"@Code", kvp.Key}, {"@Text", kvp.Value}}))
            Next
            Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
            Dim lFreightID As Long = LedgerTests.AddGLAccount(typConnection, "6200")
            Dim lCreditorsID As Long = LedgerTests.AddGLAccount(typConnection, "2100")
            Dim typMapping As New cls_FMS_GLMappingHeader With {.TypeDescription = "Outside ledger"}
            ' The mapping is keyed by account code 6200 and sends it to outside account FRT01 at
            ' location 10; the file writes the location and then the account, giving 10FRT01.
            typMapping.GLMappingDetail.Add("6200", New cls_FMS_GLMappingDetail With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Extrend_GL_Acct = "FRT01", .Extrend_GL_Loc = "10"})
            Assert.True(clsGLMappingHeader.SaveGLMapping(typMapping, 0, ICS_Enums.enumFormOpeningMode.New_Mode, typConnection))
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
            Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = typConnection.dbcConnector.Identity(), .InvoiceRef = "SUP-9", .InvoiceDate = #3/5/2026#, .DueDate = #4/4/2026#, .GrossAmount = 100, .NettAmount = 100, .ExchangeRate = 1, ._AutoInvoiceNo = True}
            ' There is a debit of 100 to freight and a credit of -100 to creditors, and account
            ' 2100 has no mapping.
            typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Description = "Freight", .Amount = 100},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = lCreditorsID, .GL_LocationID = lLocationID, .Description = "Creditors", .Amount = -100}}
            Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
            ' The first export on an empty table is numbered EX0001, and the next line looks the
            ' export up by that number.
            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsFMS_CreditorInvoiceExportHeader.GetSQL_Insert_FMS_CreditorInvoiceExportHeader(New cls_FMS_CreditorInvoiceExportHeader With {.Invoice_Type = 1}, typConnection)))
            Dim lExportID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInvoiceExportHeader] WHERE [Export_Number] = 'EX0001'").Rows(0)(0))
            ' The export line ties the invoice to the export.
            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsFMS_CreditorInvoiceExportLines.GetSQL_Insert_FMS_CreditorInvoiceExportLines(New cls_FMS_CreditorInvoiceExportLines With {.HeaderID = lExportID, .CreditorInvID = typInvoice.ID}, typConnection)))

            ' GetSampleFile returns the text of the export's file.
            Dim sFile As String = clsCreditorInvoiceExport.GetSampleFile(lExportID, "EX0001.csv", typConnection)

            ' A heading and the invoice's one debit line, in the mapped location and account; the credit to creditors is not written.
            Dim sLines() As String = sFile.Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(2, sLines.Length)
            Assert.StartsWith("Doc Type,Doc Date,", sLines(0))
            ' The fields are the doc type, the date written day first in quotes, the description
            ' parameter, the creditor code, and CI0001, the auto number given to the first
            ' creditor invoice.
            Assert.StartsWith("1,""05/03/2026"",Supplier invoice,C001,CI0001,", sLines(1))
            ' Taking out ".00" lets the check pass whether the amount is written as 100 or as
            ' 100.00.
            Assert.EndsWith(",10FRT01,100,Freight in", sLines(1).Replace(".00", ""))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
            ' Once the 'GP' mapping type exists, only its mapping is used, though another mapping holds the same account.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('GL_MAPPING_TYPE', 'GP', 'GP')"))
            ' The new GL_MAPPING_TYPE row's key is set on every mapping header, and at this point
            ' there is only the first one.
            Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_GL_MappingHeader] SET [GLMappingTypeID] = " & typConnection.dbcConnector.Identity()))
            Dim typOther As New cls_FMS_GLMappingHeader With {.TypeDescription = "Other ledger"}
            typOther.GLMappingDetail.Add("6200", New cls_FMS_GLMappingDetail With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Extrend_GL_Acct = "OTH01", .Extrend_GL_Loc = "20"})
            ' A second mapping for 6200, to OTH01 at 20, is saved without the GP type, so two
            ' mappings now hold the same account.
            Assert.True(clsGLMappingHeader.SaveGLMapping(typOther, 0, ICS_Enums.enumFormOpeningMode.New_Mode, typConnection))
            sLines = clsCreditorInvoiceExport.GetSampleFile(lExportID, "EX0001.csv", typConnection).Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(2, sLines.Length)
            Assert.EndsWith(",10FRT01,100,Freight in", sLines(1).Replace(".00", ""))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub OutsideWarehousePurchaseOrderIsReceiptedWithAnAdviceAndMarkedProcessed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typOrder As New cls_GM_PurchaseOrder With {.PurchaseOrderNo = "GM-77", .SupplierCode = "S01", .SupplierName = "Bolt Supplies", .ProductCode = "BOLT10", .ProductDescription = "Bolts", .QtyOrdered = 100}
        Assert.True(clsGMPurchaseOrder.InsertGM_PurchaseOrder(typOrder, typConnection))
        ' The order is looked up by its order number and product code to get its ID.
        Dim lOrderID As Long = clsGMPurchaseOrder.GetGM_PurchaseOrder("GM-77", "BOLT10", typConnection).ID

        Assert.True(typConnection.dbcConnector.BeginTransaction())
        ' A receipt advice for 60 of the 100 ordered is added inside a transaction, with an empty
        ' invoice number and docket DD-5.
        Assert.True(clsGMStockTransactionAdvice.AddStockReceiptAdvice(lOrderID, 60, "", "DD-5", typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        ' The order is marked processed by order number and product code, after the commit.
        Assert.True(clsGMStockTransactionAdvice.SetPurchaseOrderProcessed("GM-77", "BOLT10", typConnection))

        Assert.True(clsGMPurchaseOrder.IsExist_GM_PurchaseOrder("GM-77", "BOLT10", typConnection))
        ' The quantity received is the total of the order's receipt advices, here the single 60.
        Assert.Equal(60D, clsGMStockTransactionAdvice.GetPurchaseOrderTotalQtyReceived("GM-77", "BOLT10", typConnection))
        Assert.Equal(1, clsGMPurchaseOrder.GetGM_PurchaseOrder(lOrderID, typConnection).Processed)
        ' The receipt advice (message A) takes the docket as its invoice number when none is given.
        Dim typAdvice As cls_GM_StockTransactionAdvice = clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(" WHERE [POrderNumber] = 'GM-77'", typConnection)
        Assert.Equal("A", typAdvice.MessageType)
        Assert.Equal("DD-5", typAdvice.InvoiceNumber)
        Assert.Equal(60.0, typAdvice.TransactionQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OutsideWarehouseRequestIsAnsweredWithOneAdviceOfEachKindAndMarkedProcessed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typRequest As New cls_GM_StockTransactionRequest With {.BatchNo = "B12", .LineNumber = 3, .MessageType = "O", .CustomerOrderNo = "CO-9", .CustomerOrderType = "S", .ProductCode = "BOLT10", .DocumentDate = #3/16/2026#, .TransactionQty = 5}
        Assert.True(clsGMStockTransactionRequest.InsertGM_StockTransactionRequest(typRequest, typConnection))
        ' The request is looked up by its batch number to get its ID.
        Dim lRequestID As Long = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(" WHERE [BatchNo] = 'B12'", typConnection).ID

        ' The advices and the processed mark are written in one transaction.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        ' An error notification (E) is sent once for a request line; a second one is not written again.
        Assert.True(clsGMStockTransactionAdvice.AddTransactionAdvice(lRequestID, "E", 0, "", "", "", "No stock", typConnection))
        Assert.True(clsGMStockTransactionAdvice.AddTransactionAdvice(lRequestID, "E", 0, "", "", "", "No stock", typConnection))
        Assert.True(clsGMStockTransactionAdvice.AddTransactionAdvice(lRequestID, "D", 5, "CN000001", "DD-7", "INV0003", "", typConnection))
        Assert.True(clsGMStockTransactionRequest.SetProcessed("B12", 3, typConnection, 44, 0, True))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        Dim dtaAdvices As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [MessageType], [CustOrderNo], [LineNumber] FROM [GM_StockTransactionAdvice] ORDER BY [ID]")
        ' In ID order there is one E and then the D, so the repeated E wrote nothing.
        Assert.Equal({"E", "D"}, dtaAdvices.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MessageType"))).ToArray())
        ' Each advice copies the request's customer order number and line number.
        Assert.True(dtaAdvices.Rows.Cast(Of DataRow).All(Function(r) CStr(r("CustOrderNo")) = "CO-9" AndAlso CInt(r("LineNumber")) = 3))
        Dim typRead As cls_GM_StockTransactionRequest = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(lRequestID, typConnection)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.Processed)
        Assert.Equal(44L, typRead.OrderID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
