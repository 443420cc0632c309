''' <summary>Receivables, cash receipts and statements: what a receipt can pay on each document of its invoices, a receipt read back with the documents it pays, and the debtor's statement; on the stand-in database.</summary>
Public Class ReceiptTests

    ''' <summary>An invoice billing two service charges (SC0001 of 60.00 in two lines, SC0002 of 40.00); returns its ID.</summary>
    Private Shared Function AddChargesInvoice(ByVal typConnection As clsConnectionVars, ByVal sInvoiceNo As String) As Long
        ' The header total of 100 equals the three line amounts (35 + 25 + 40), and Identity() is
        ' read straight after this insert so it returns this header's ID before any line rows are
        ' added.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [DateField1], [CustID], [TotalAmount]) VALUES (@No, '2026-03-10', 7, 100)", New Hashtable From {{"@No", sInvoiceNo}}))
        Dim lInvoiceID As Long = typConnection.dbcConnector.Identity()
        ' Two lines share document ID 501 and number SC0001, so that document bills 60 over two
        ' rows. Per-document results therefore show two documents, while a per-line file shows
        ' three rows.
        For Each objLine In {New With {.ID = 501, .No = "SC0001", .Amount = 35}, New With {.ID = 501, .No = "SC0001", .Amount = 25}, New With {.ID = 502, .No = "SC0002", .Amount = 40}}
            ' NumField1 holds the document ID that receipt allocations point at through
            ' DocumentRefID. The line date falls before the header date, and tests read it back as
            ' the charge's own document date.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceLines] ([InvoiceHeaderID], [Qty], [Amount], [TextField1], [NumField1], [NumField7], [DateField1]) VALUES (@InvoiceID, 1, @Amount, @No, @DocID, 3, '2026-03-08')",
                                                           New Hashtable From {{"@InvoiceID", lInvoiceID}, {"@Amount", objLine.Amount}, {"@No", objLine.No}, {"@DocID", objLine.ID}}))
        Next
        Return lInvoiceID
    End Function

    ''' <summary>A receipt dated dteDate with one allocation to a service charge of the invoice; returns the receipt's ID.</summary>
    Private Shared Function AddReceiptPaying(ByVal typConnection As clsConnectionVars, ByVal dteDate As Date, ByVal lInvoiceID As Long, ByVal lChargeID As Long, ByVal decAmount As Decimal, ByVal decDiscount As Decimal) As Long
        ' The header total is the single allocation's amount, so each receipt built here holds
        ' exactly one allocation. Its receipt, folio and batch numbers are left blank.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [BatchReferenceNo], [ReceiptDate], [CustomerID], [TotalAmount]) VALUES ('', '', '', @Date, 7, @Amount)", New Hashtable From {{"@Date", dteDate}, {"@Amount", decAmount}}))
        ' This is read before the sub-line insert, because that insert adds a row of its own.
        Dim lReceiptID As Long = typConnection.dbcConnector.Identity()
        ' The sub-line ties the receipt to one charge through DocumentRefID and to its invoice
        ' through InvoiceID. The discount is kept apart from the amount, and both reduce what is
        ' outstanding.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptSubLine] ([CashReceiptsHeaderID], [DocumentRefID], [DocumentType], [Amount], [DiscountAmount], [InvoiceID], [Notes]) VALUES (@ReceiptID, @ChargeID, 3, @Amount, @Discount, @InvoiceID, '')",
                                                       New Hashtable From {{"@ReceiptID", lReceiptID}, {"@ChargeID", lChargeID}, {"@Amount", decAmount}, {"@Discount", decDiscount}, {"@InvoiceID", lInvoiceID}}))
        Return lReceiptID
    End Function

    <Fact>
    Public Sub InvoiceDocumentsShowWhatTheReceiptHoldsAndWhatIsOutstandingAtItsDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only this invoice's ID is passed to GetInvoiceSubLines below. The second invoice carries
        ' the same document IDs 501 and 502, and it must not add rows.
        Dim lInvoiceID As Long = AddChargesInvoice(typConnection, "INV0001")
        AddChargesInvoice(typConnection, "INV0002")
        ' This receipt falls before the cut-off and pays 25 with 5 allowed on 501, so 30 of its 60
        ' stays outstanding.
        AddReceiptPaying(typConnection, #3/10/2026#, lInvoiceID, 501, 25, 5)
        ' This receipt is dated after the cut-off, so its 10 on 502 must not reduce what is
        ' outstanding.
        AddReceiptPaying(typConnection, #3/20/2026#, lInvoiceID, 502, 10, 0)
        ' The receipt being edited. Its own 20 on 502 appears as the row's Amount and is not taken
        ' off Outstanding.
        Dim lFolioID As Long = AddReceiptPaying(typConnection, #3/15/2026#, lInvoiceID, 502, 20, 0)

        ' The cut-off is a time on the edited receipt's own day. A receipt dated that day at
        ' midnight still falls before it.
        Dim dtvLines As DataView = clsCashReceiptSubLine.GetInvoiceSubLines(New List(Of Long) From {lInvoiceID}, #3/15/2026 10:15:00 AM#, lFolioID, typConnection)

        ' The result has one row per document: the two SC0001 lines merge into one row, and
        ' INV0002 adds none.
        Assert.Equal(2, dtvLines.Count)
        ' The query gives no order, so sorting by document ID puts 501 (SC0001) first and 502
        ' second.
        dtvLines.Sort = "DocumentRefID"
        ' SC0001 (60.00) less the earlier receipt's 25.00 paid and 5.00 allowed; this receipt holds nothing on it.
        Assert.Equal("SC0001", dtvLines(0)("DocReference"))
        ' 60 billed, less 25 paid and 5 discount on the earlier receipt, leaves 30.
        Assert.Equal(30D, CDec(dtvLines(0)("Outstanding")))
        Assert.Equal(0D, CDec(dtvLines(0)("Amount")))
        Assert.Equal("INV0001", dtvLines(0)("InvoiceNo"))
        ' SC0002 (40.00): the later receipt is after the cut-off, and this receipt's own 20.00 is shown as what it holds.
        Assert.Equal(40D, CDec(dtvLines(1)("Outstanding")))
        Assert.Equal(20D, CDec(dtvLines(1)("Amount")))
        ' The row for the edited receipt's allocation carries that receipt's header ID.
        Assert.Equal(lFolioID, CLng(dtvLines(1)("CashReceiptsHeaderID")))
        ' An empty message history means no call logged an error or warning during the test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReceiptIsReadBackWithTheDocumentsItsLinesAndAllocationsPay()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Receipt lines name their document type by a parameter ID, so the invoice type's ID is
        ' looked up rather than written as a literal.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        ' A debtor row is needed so the receipt line can be read back with a debtor number.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        Dim lInvoiceID As Long = AddChargesInvoice(typConnection, "INV0001")
        ' The invoice is re-pointed at the new debtor, and TextField13 is set because it is read
        ' back as the line's _Reference.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_InvoiceHeader] SET [CustID] = @DebtorID, [TextField13] = 'PO 88' WHERE [ID] = @InvoiceID", New Hashtable From {{"@DebtorID", lDebtorID}, {"@InvoiceID", lInvoiceID}}))
        ' The allocation pays all 60 of SC0001 (document 501).
        Dim lReceiptID As Long = AddReceiptPaying(typConnection, #3/15/2026#, lInvoiceID, 501, 60, 0)
        ' Alongside the allocation, a receipt line pays the invoice as a whole, so the receipt has
        ' one detail and one sub-line.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsLines] ([CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@ReceiptID, @DocTypeID, @InvoiceID, 60)",
                                                       New Hashtable From {{"@ReceiptID", lReceiptID}, {"@DocTypeID", lInvoiceDocTypeID}, {"@InvoiceID", lInvoiceID}}))

        ' Reading the receipt back fills the underscored fields from the debtor, the invoice
        ' header and the invoice lines.
        Dim typReceipt As cls_FMS_CashReceiptsHeader = clsCashReceipt.GetCashReceiptDetail(lReceiptID, typConnection)

        ' Assert.Single returns the only element and fails when there are none or several.
        Dim typLine As cls_FMS_CashReceiptsLines = Assert.Single(typReceipt.Details)
        Assert.Equal(60D, typLine.AmountPaid)
        Assert.Equal("D007", typLine._DebtorNo)
        Assert.Equal("INV0001", typLine._DocumentNo)
        Assert.Equal("PO 88", typLine._Reference)
        ' The detail's document date is the invoice header's date.
        Assert.Equal(#3/10/2026#, typLine._DocumentDate)
        Dim typSubLine As cls_FMS_CashReceiptSubLine = Assert.Single(typReceipt.SubLines)
        Assert.Equal("INV0001", typSubLine._InvoiceNo)
        Assert.Equal("SC0001", typSubLine._DocReference)
        ' The sub-line's document date is the charge line's date, which is earlier than the
        ' header's date.
        Assert.Equal(#3/8/2026#, typSubLine._DocumentDate)
        Assert.Equal(60D, typSubLine.Amount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorStatementOfAPeriodPrintsToPdf()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim typCompany As New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .ABN = "12 345 678 901"}
        typCompany.PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"}
        typCompany.OperationAddress = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}
        ' Company details and addresses are saved before printing, so the statement has a company
        ' record to head its page.
        Assert.True(clsCompanyInfo.SaveCompanyInfo(typCompany, typConnection))
        ' The statement is printed for a single period, so an open period is created and its ID
        ' passed to both the postings and the print call.
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Receipt, ManageParameters.ReturnTypes.NumField1)
        Dim lInvoiceTxnTypeID As Long = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptTxnTypeID As Long = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Receipt, ManageParameters.ReturnTypes.NumField1)
        ' The current balance of 60 matches the two postings below: 100 invoiced less 40 received.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [CurrentBalance]) VALUES ('D007', 'Acme Stores', 60)"))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        Dim lInvoiceID As Long = AddChargesInvoice(typConnection, "INV0001")
        Dim lReceiptID As Long = AddReceiptPaying(typConnection, #3/15/2026#, lInvoiceID, 501, 40, 0)
        ' The invoice of 100.00 and the receipt of 40.00 against it, both posted in March.
        For Each objPosting In {New With {.TxnType = lInvoiceTxnTypeID, .PayType = 0L, .PayID = 0L, .Amount = 100D}, New With {.TxnType = lReceiptTxnTypeID, .PayType = lReceiptDocTypeID, .PayID = lReceiptID, .Amount = -40D}}
            ' Both postings name the invoice as their document. The invoice posting has no payment
            ' type or reference, while the receipt posting is negative and names the receipt as
            ' its payment.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DebtorTransaction] ([TransactionTypeID], [DocumentTypeID], [DocumentReferenceID], [DebtorID], [RecordDate], [TransactionAmount], [GLPeriodID], [PaymentTypeID], [PaymentReferenceID]) VALUES (@TxnType, @DocType, @InvoiceID, @DebtorID, '2026-03-15', @Amount, @PeriodID, @PayType, @PayID)",
                                                           New Hashtable From {{"@TxnType", objPosting.TxnType}, {"@DocType", lInvoiceDocTypeID}, {"@InvoiceID", lInvoiceID}, {"@DebtorID", lDebtorID}, {"@Amount", objPosting.Amount}, {"@PeriodID", lPeriodID}, {"@PayType", objPosting.PayType}, {"@PayID", objPosting.PayID}}))
        Next
        ' A unique temporary folder keeps runs apart. The trailing separator matters because the
        ' print call takes folder and file name separately and the path is rebuilt by
        ' concatenation below.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)

        ' The PDF is written to the folder under the given file name.
        Assert.True(clsDebtorAccountPrint.PrintDebtorAccountToPDF(lDebtorID, lPeriodID, sFolder, "D007.pdf", typConnection))

        ' A null ErrorException means the print preview layer recorded no exception while
        ' rendering.
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The shipped layout heads the debtor's lines with its number and name, under the column titles.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "D007.pdf")(0), 10, 60, 40, 5))
        ' Printing must also leave nothing in the message history.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PrintedStatementMarksTheOpenPostingsOfTheDebtorAndItsChildrenUpToThePeriod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parent debtor is the one named when the flag is updated.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D001', 'Acme Group')"))
        Dim lParentID As Long = typConnection.dbcConnector.Identity()
        ' The child links to the parent through ParentID, so its postings are included when the
        ' parent's statement is marked.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [ParentID]) VALUES ('D002', 'Acme Stores', @ParentID)", New Hashtable From {{"@ParentID", lParentID}}))
        Dim lChildID As Long = typConnection.dbcConnector.Identity()
        ' Postings of period 3: open (1), paid off in period 2 (2), of period 4 (3), the child's open one (4), one hidden from statements (5).
        For Each objPosting In {New With {.DebtorID = lParentID, .PeriodID = 3, .PaidIn = 0, .Hide = 0}, New With {.DebtorID = lParentID, .PeriodID = 1, .PaidIn = 2, .Hide = 0},
                                New With {.DebtorID = lParentID, .PeriodID = 4, .PaidIn = 0, .Hide = 0}, New With {.DebtorID = lChildID, .PeriodID = 3, .PaidIn = 0, .Hide = 0},
                                New With {.DebtorID = lParentID, .PeriodID = 3, .PaidIn = 0, .Hide = 1}}
            ' Each posting is 10, and rows are inserted in list order, so their IDs follow that
            ' order.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DebtorTransaction] ([DebtorID], [GLPeriodID], [GLPeriodID_FullyPaid_Allocated], [HideOnStatement], [TransactionAmount]) VALUES (@DebtorID, @PeriodID, @PaidIn, @Hide, 10)",
                                                           New Hashtable From {{"@DebtorID", objPosting.DebtorID}, {"@PeriodID", objPosting.PeriodID}, {"@PaidIn", objPosting.PaidIn}, {"@Hide", objPosting.Hide}}))
        Next

        ' Passing the message history as the assertion message shows any logged error when the
        ' update fails.
        Assert.True(clsDebtorTransaction.UpdateStatementedFlag(lParentID, 3, True, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Expected, by insertion order: marked; not marked because it was fully paid in period 2,
        ' before period 3; not marked because it is of period 4, after the period; marked because
        ' it is the child's open posting; not marked because it is hidden from statements.
        Assert.Equal({1L, 0L, 0L, 1L, 0L}, typConnection.dbcConnector.GetDataTable("SELECT [ShownOnStatement] FROM [FMS_DebtorTransaction] ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RolledBackReceiptIsReversedAndReopensTheInvoiceItPaid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order the receivables tests add them: clsCashReceipt keeps their IDs for the process.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        ' The open period receives the invoice's and the receipt's postings.
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        ' The variable is declared without a value and handed to PostedInvoice before it is first
        ' read.
        Dim lDebtorID As Long
        Dim typInvoice As cls_FMS_InvoiceHeader = ReceivablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lDebtorID)
        ' The receipt's 110 matches the invoice's outstanding 110, so the receipt clears it.
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ReceiptDate = #3/20/2026#, .CustomerID = lDebtorID, .TotalAmount = 110, .PaymentReference = "EFT 42", .ExchangeRate = 1, .BatchReferenceNo = ""}
        ' The underscored values carry the invoice's opening balance, original amount and dates,
        ' which the insert builder uses alongside the amount paid.
        typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 110,
                              ._DebtorID = lDebtorID, ._OpeningBalance = 110, ._OriginalAmount = 110, ._OriginalDate = #3/10/2026#, ._DueDate = #4/9/2026#}}
        ' GetSQL_InsertCashReceipt only builds the statements; CompleteTransaction runs them.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, True, lPeriodID, typConnection)))
        ' At this point the receipt just saved is the only one, so the first row is its ID.
        Dim lReceiptID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptsHeader]").Rows(0)("ID"))

        Assert.True(clsCashReceipt.RollbackCommittedCashReceipt(lReceiptID, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The original receipt is read back by its ID.
        Dim typOriginal As cls_FMS_CashReceiptsHeader = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lReceiptID, typConnection)
        ' The reversal has no known ID, so it is found by its receipt number, which ends in R.
        Dim typReversal As cls_FMS_CashReceiptsHeader = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(" WHERE [ReceiptNo] = 'R0001R'", typConnection)
        ' After rollback the original is marked Corrected and the reversal Correcting, compared
        ' through the status parameter IDs.
        Assert.Equal(CLng(clsCashReceiptStatusVar.GetValue(e_CashReceiptStatus.Corrected, typConnection, ManageParameters.ReturnTypes.ID)), typOriginal.StatusID)
        Assert.Equal(CLng(clsCashReceiptStatusVar.GetValue(e_CashReceiptStatus.Correcting, typConnection, ManageParameters.ReturnTypes.ID)), typReversal.StatusID)
        ' The reversal negates the original: a total of 110 becomes -110.
        Assert.Equal(-110D, typReversal.TotalAmount)
        ' Its single line is negated the same way.
        Assert.Equal(-110D, Assert.Single(clsCashReceiptsLines.GetCashReceiptLines(typReversal.ID, typConnection, False)).AmountPaid)
        ' The reversal posts +110 against the invoice, which owes 110 again.
        Dim rowLast As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [TransactionAmount], [ClosingBalanceAmount] FROM [FMS_DebtorTransaction] WHERE [DocumentReferenceID] = " & typInvoice.ID & " ORDER BY [ID] DESC").Rows(0)
        ' The newest posting on the invoice is +110, undoing the receipt's -110.
        Assert.Equal(110D, CDec(rowLast("TransactionAmount")))
        ' The closing balance returns to the invoice's full 110.
        Assert.Equal(110D, CDec(rowLast("ClosingBalanceAmount")))
        ' The debtor's balance is read back fresh and must be 110 again. It is compared as a
        ' Double here.
        Assert.Equal(110.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReceiptsWithholdingTaxAndAdjustmentsAreSavedReadBackAndTotalled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTaxID As Long = AddParam(typConnection, "WITHHOLDING_TAX", "WHT3", 3)
        Dim lBankFeeID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "FEE", 1)
        Dim lRoundingID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "ROUND", 2)
        ' Two withholding rows at 3%: 3 on 100 and 1.5 on 50, for invoices 41 and 42.
        Dim lstTaxes As New List(Of cls_FMS_WithholdingTax) From {New cls_FMS_WithholdingTax With {.RefType = eWTReferenceType.Debtor_CashReceipt, .TaxID = lTaxID, .TaxRate = 3, .WTAmount = 3, .PaymentAmount = 100, .InvoiceID = 41},
                                                                   New cls_FMS_WithholdingTax With {.RefType = eWTReferenceType.Debtor_CashReceipt, .TaxID = lTaxID, .TaxRate = 3, .WTAmount = 1.5, .PaymentAmount = 50, .InvoiceID = 42}}
        ' A 2.5 fee counts as normal, and a 0.05 rounding is flagged Additional, so the totals can
        ' be split.
        Dim lstAdjustments As New List(Of cls_PaymentAdjustments) From {New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Debtor_CashReceipt, .AdjustmentTypeID = lBankFeeID, .Amount = 2.5},
                                                                         New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Debtor_CashReceipt, .AdjustmentTypeID = lRoundingID, .Amount = 0.05, .Additional = DBConnector.YesNoType.Yes}}

        ' Both saves run inside one transaction and become visible only at the commit.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        ' 9 is the receipt ID the rows are saved under, and it is the same ID every read below
        ' uses.
        Assert.True(clsWithholdingTax.SaveWithholdingTax(True, 9, eWTReferenceType.Debtor_CashReceipt, lstTaxes, typConnection))
        Assert.True(clsPaymentAdjustments.SaveAdjustments(9, ePaymentAdjustmentRefType.Debtor_CashReceipt, lstAdjustments, typConnection))
        ' Saving again replaces what the receipt held.
        Assert.True(clsWithholdingTax.SaveWithholdingTax(True, 9, eWTReferenceType.Debtor_CashReceipt, lstTaxes, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        ' Only two invoice IDs come back, not four, which shows the second save replaced the first
        ' rather than adding to it.
        Assert.Equal({41L, 42L}, clsWithholdingTax.GetWithholdingTax(9, eWTReferenceType.Debtor_CashReceipt, typConnection).Select(Function(t) t.InvoiceID).OrderBy(Function(i) i).ToArray())
        Dim decTax, decPaid As Decimal
        ' The tax total and the paid total come back through the two Decimal arguments.
        clsWithholdingTax.GetTotalWithholdingTax(9, eWTReferenceType.Debtor_CashReceipt, decTax, decPaid, typConnection)
        ' 3 + 1.5 = 4.5 withheld, on 100 + 50 = 150 paid.
        Assert.Equal(4.5D, decTax)
        Assert.Equal(150D, decPaid)
        Assert.Equal(2, clsPaymentAdjustments.GetPaymentAdjustments(9, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection).Count)
        Dim decTotal, decAdditional, decNormal As Decimal
        clsPaymentAdjustments.GetTotalPaymentAdjustments(9, ePaymentAdjustmentRefType.Debtor_CashReceipt, decTotal, decAdditional, decNormal, typConnection)
        ' 2.5 + 0.05 = 2.55 in all, split into 0.05 additional and 2.5 normal.
        Assert.Equal(2.55D, decTotal)
        Assert.Equal(0.05D, decAdditional)
        Assert.Equal(2.5D, decNormal)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WarehouseInvoicesLinesAreWrittenToTheFileAttachedToItsEmail()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceID As Long = AddChargesInvoice(typConnection, "INV0001")
        ' A unique temporary file name keeps runs from overwriting each other.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N") & ".csv")

        Assert.True(clsInvoiceAttachment.CreateAttachment(lInvoiceID, sFile, "frmWarehouseInvoice_FileAttachment", typConnection))

        ' A heading and one quoted row a line.
        Dim sLines() As String = File.ReadAllLines(sFile)
        ' The file is read fully and deleted before the asserts, so a failing assert leaves no
        ' file behind.
        File.Delete(sFile)
        ' Four lines: one heading plus one row for each of the three invoice lines, because the
        ' two SC0001 lines are not merged here.
        Assert.Equal(4, sLines.Length)
        Assert.StartsWith("""InvoiceNo"",""Line"",""Document""", sLines(0))
        Assert.StartsWith("""INV0001"",", sLines(1))
        ' The last row is the SC0002 line.
        Assert.Contains("""SC0002""", sLines(3))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InvoiceAttachmentKeepsAQuoteInALineDescriptionInsideItsField()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceID As Long = AddChargesInvoice(typConnection, "INV0001")
        ' In Visual Basic a doubled quote inside a literal is one quote character, so the note
        ' holds two quote characters of its own.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_InvoiceLines] SET [Notes] = @Notes WHERE [TextField1] = 'SC0002'", New Hashtable From {{"@Notes", "Pallet 48"" x 40"""}}))
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N") & ".csv")

        Assert.True(clsInvoiceAttachment.CreateAttachment(lInvoiceID, sFile, "frmWarehouseInvoice_FileAttachment", typConnection))

        ' Read back as a quoted comma-separated file: the last line's description is the whole note.
        Dim lstRows As New List(Of String())
        ' With quoted fields enabled, TextFieldParser reads a doubled quote inside a field back as
        ' one quote.
        Using objParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(sFile)
            objParser.SetDelimiters(",")
            objParser.HasFieldsEnclosedInQuotes = True
            While Not objParser.EndOfData
                lstRows.Add(objParser.ReadFields())
            End While
        End Using
        File.Delete(sFile)
        ' The description column is found by its heading rather than its position. Row 3 is the
        ' SC0002 line whose note was set.
        Assert.Equal("Pallet 48"" x 40""", lstRows(3)(Array.IndexOf(lstRows(0), "Description")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AmountPaidOnACopiedReceiptsLineLeavesTheOriginalsLineAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.TotalAmount = 50}
        typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefID = 501, .AmountPaid = 50}}

        ' Clone takes the connection and returns a separate header.
        Dim typCopy As cls_FMS_CashReceiptsHeader = typReceipt.Clone(typConnection)
        ' Only the copy's first line is changed.
        typCopy.Details(0).AmountPaid = 20

        ' The original's line keeps 50, so the copy's Details must hold their own line objects
        ' rather than the same ones.
        Assert.Equal(50D, typReceipt.Details(0).AmountPaid)
        Assert.Equal(20D, typCopy.Details(0).AmountPaid)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
