''' <summary>Finance, documents updated, committed or cancelled: Thai tax from debtor invoices and the other documents, deposits allocated to invoices; on the stand-in database.</summary>
Public Class FinanceDocumentUpdateTests

    ''' <summary>Clears the process-wide list of installed modules, as the other tests that install one do.</summary>
    Private Shared Sub ClearModules()
        ' Reflection is needed because the field is private and Shared. If the field is renamed,
        ' GetField returns Nothing and the SetValue call throws a NullReferenceException, so every
        ' test that calls this fails in its Finally block.
        GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>Saves a manual invoice of 180.50 to the debtor of typOther: two lines at 7% (150.00 and 10.50 VAT) and one at 0% (20.00).</summary>
    Private Shared Function SavedManualInvoice(ByVal typConnection As clsConnectionVars, ByVal typOther As cls_FMS_InvoiceHeader, ByVal lVAT7ID As Long, ByVal lVAT0ID As Long) As cls_FMS_InvoiceHeader
        ' The header totals are the sums of the lines below: SubTotal 170 = 100 + 50 + 20,
        ' TotalTax 10.5 = 7 + 3.5 + 0, and TotalAmount 180.5 = 170 + 10.5. CustID and Type_InvCred
        ' are copied from typOther, so this invoice goes to the same debtor as the invoice
        ' ReceivablesTests set up. NumField10 takes the ID of the "MINV" run-type parameter.
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = typOther.CustID, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/12/2026#,
            .SubTotal = 170, .TotalTax = 10.5D, .TotalAmount = 180.5D, .ExchangeRate = 1, .Type_InvCred = typOther.Type_InvCred,
            .NumField10 = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "MINV").ID}
        ' The numbers show that NumField3 carries the line's tax code ID, NumField5 its tax and
        ' NumField7 its amount plus tax. For example, 100 at 7% gives 7 and 107, and 50 at 7%
        ' gives 3.5 and 53.5. The tests expect the two 7% lines to be merged into one tax row.
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .NumField3 = lVAT7ID, .NumField5 = 7, .NumField7 = 107, .LineID = 1, .Notes = "Pallets"},
                                   New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 50, .NumField3 = lVAT7ID, .NumField5 = 3.5, .NumField7 = 53.5, .LineID = 2, .Notes = "Wrap"},
                                   New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 20, .NumField3 = lVAT0ID, .NumField5 = 0, .NumField7 = 20, .LineID = 3, .Notes = "Export freight"}}
        ' The sales distribution is entered as a negative amount and the debtors distribution as a
        ' positive one.
        typInvoice.InvoiceDistributions = {New cls_FMS_InvoiceDistribution With {.GL_AccountID = 41, .Description = "Sales", .Amount = -170},
                                           New cls_FMS_InvoiceDistribution With {.GL_AccountID = 12, .Description = "Debtors", .Amount = 180.5}}
        ' Asserting the save here stops the calling test at the save itself. Callers then use the
        ' returned header's ID to find its tax rows.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        Return typInvoice
    End Function

    ''' <summary>
    ''' The test updates one manual invoice with the Thai tax module installed, then checks the VAT
    ''' rows and their reversal. The ordering of the parameter set-up below matters, because
    ''' clsInvoiceUpdate keeps the IDs for the process.
    ''' </summary>
    <Fact>
    Public Sub UpdatedInvoiceEntersItsVATByTaxCodeInTheThaiTaxDetailAndItsReversalMarksItReversed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order ReceivablesTests adds them: clsInvoiceUpdate keeps their IDs for the process.
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        ' The period, document type, transaction type and debtor IDs are returned through the
        ' ByRef arguments and used later as expected values. The returned invoice is used only as
        ' the template for the debtor and the invoice/credit type.
        Dim typOther As cls_FMS_InvoiceHeader = ReceivablesTests.InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        ' The rates 7 and 0 given here are the values the detail rows later report as Percentage.
        Dim lVAT7ID As Long = AddParam(typConnection, "TAX", "VAT7", 7)
        Dim lVAT0ID As Long = AddParam(typConnection, "TAX", "VAT0", 0)
        Dim typInvoice As cls_FMS_InvoiceHeader = SavedManualInvoice(typConnection, typOther, lVAT7ID, lVAT0ID)
        ' The module is installed only after both invoices are saved. Everything from here on is
        ' inside Try, so the module list is cleared even when an assertion fails.
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.Thai_Tax)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Thai_Tax, typConnection, True))

            ' The progress bar and label are new controls on no form. Passing the message history
            ' as the assertion message shows what the update reported if it returns False.
            Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' One VAT row a tax code, with the lines' amounts summed; no BAS detail.
            Const sSelect As String = "SELECT [TaxCodeID], [GLPeriodID], [DocTypeID], [NetAmount], [TaxAmount], [GrossAmount], [Percentage], [Status], [TaxIDCode] FROM [ThaiTax_Detail] WHERE [DocID] = @ID ORDER BY [Percentage] DESC"
            ' Sorting by Percentage in descending order puts the 7% row at index 0 and the 0% row
            ' at index 1.
            Dim dtaTax As DataTable = typConnection.dbcConnector.GetDataTable(sSelect, New Hashtable From {{"@ID", typInvoice.ID}})
            ' Three invoice lines give two rows because the two 7% lines are combined.
            Assert.Equal(2, dtaTax.Rows.Count)
            Assert.Equal(lVAT7ID, CLng(dtaTax.Rows(0)("TaxCodeID")))
            ' Net 150 = 100 + 50, tax 10.5 = 7 + 3.5, and gross 160.5 = 107 + 53.5.
            Assert.Equal(150D, CDec(dtaTax.Rows(0)("NetAmount")))
            Assert.Equal(10.5D, CDec(dtaTax.Rows(0)("TaxAmount")))
            Assert.Equal(160.5D, CDec(dtaTax.Rows(0)("GrossAmount")))
            Assert.Equal(7D, CDec(dtaTax.Rows(0)("Percentage")))
            Assert.Equal(lPeriodID, CLng(dtaTax.Rows(0)("GLPeriodID")))
            Assert.Equal(lInvoiceDocTypeID, CLng(dtaTax.Rows(0)("DocTypeID")))
            ' The tax ID is compared as stored text, spaces included.
            Assert.Equal("51 824 753 556", CStr(dtaTax.Rows(0)("TaxIDCode")))
            Assert.Equal(lVAT0ID, CLng(dtaTax.Rows(1)("TaxCodeID")))
            ' With no tax on the 0% line, its gross equals its 20.00 net.
            Assert.Equal(20D, CDec(dtaTax.Rows(1)("GrossAmount")))
            Assert.All(dtaTax.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(CLng(eThaiTaxStatus.Normal), CLng(r("Status"))))
            ' The BAS table is read without a filter, so any BAS row at all, from any document,
            ' fails the test.
            Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_Detail]").Rows)
            ' The report is kept so the reversal can later be shown to add no message.
            Dim sUpdateReport As String = typConnection.chlHandler.GetMessageHistory()
            Assert.Contains("clsInvoiceUpdate_18", sUpdateReport)

            ' Reversing the update marks the invoice's VAT rows reversed, and adds none.
            Assert.True(clsInvoiceUpdate.ReverseInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, typConnection), typConnection.chlHandler.GetMessageHistory())
            dtaTax = typConnection.dbcConnector.GetDataTable(sSelect, New Hashtable From {{"@ID", typInvoice.ID}})
            ' There are still two rows, so the reversal changes the status of the existing rows
            ' instead of adding reversing rows.
            Assert.Equal(2, dtaTax.Rows.Count)
            Assert.All(dtaTax.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(CLng(eThaiTaxStatus.Reversed), CLng(r("Status"))))
            ' The history is unchanged, so the reversal writes nothing to the message handler.
            Assert.Equal(sUpdateReport, typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearModules()
        End Try
    End Sub

    ''' <summary>
    ''' The test saves two identical invoices and updates the first. It then records the second as
    ''' its replacement and updates that, checking that the replacement's tax rows carry the
    ''' replacement status, the detail's ID and a note naming the original and the reason.
    ''' </summary>
    <Fact>
    Public Sub ReplacementInvoiceEntersItsVATAsAReplacementNamingTheInvoiceItReplacesAndWhy()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order ReceivablesTests adds them: clsInvoiceUpdate keeps their IDs for the process.
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        Dim typOther As cls_FMS_InvoiceHeader = ReceivablesTests.InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        Dim lVAT7ID As Long = AddParam(typConnection, "TAX", "VAT7", 7)
        Dim lVAT0ID As Long = AddParam(typConnection, "TAX", "VAT0", 0)
        Dim typOriginal As cls_FMS_InvoiceHeader = SavedManualInvoice(typConnection, typOther, lVAT7ID, lVAT0ID)
        ' Both invoices come from the same helper, so the replacement's amounts match the
        ' original's.
        Dim typReplacement As cls_FMS_InvoiceHeader = SavedManualInvoice(typConnection, typOther, lVAT7ID, lVAT0ID)
        ' The reason's code, "Wrong address", is the text the notes are later expected to contain.
        Dim lReasonID As Long = AddParam(typConnection, "REPLACEMENT_REASON", "Wrong address", 1)
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.Thai_Tax)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Thai_Tax, typConnection, True))
            ' The original is updated first, so its two tax rows exist in Normal status before the
            ' replacement refers to it.
            Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typOriginal.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' The replacement names the original, whose tax rows are already marked.
            Dim typDetail As New cls_FMS_ReplacementDetail With {.InvoiceID = typReplacement.ID, .OrigInvoiceID = typOriginal.ID, .OrigUpdated = DBConnector.YesNoType.Yes, .ReasonID = lReasonID, .ReplacementDate = #3/13/2026#}
            ' The insert fills typDetail.ID, which each replacement tax row must then carry in
            ' ReplDetailID.
            Assert.True(clsFMS_ReplacementDetail.InsertFMS_ReplacementDetail(typDetail, typConnection))

            Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typReplacement.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim dtaTax As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [Status], [ReplDetailID], [Notes], [GrossAmount] FROM [ThaiTax_Detail] WHERE [DocID] = @ID ORDER BY [Percentage] DESC", New Hashtable From {{"@ID", typReplacement.ID}})
            Assert.Equal(2, dtaTax.Rows.Count)
            ' The 7% row again merges 107 + 53.5 into 160.5.
            Assert.Equal(160.5D, CDec(dtaTax.Rows(0)("GrossAmount")))
            For Each rowTax As DataRow In dtaTax.Rows
                Assert.Equal(CLng(eThaiTaxStatus.Replacement), CLng(rowTax("Status")))
                Assert.Equal(typDetail.ID, CLng(rowTax("ReplDetailID")))
                ' The original's number is read back from the database for each row, and it must
                ' appear within the notes.
                Assert.Contains(clsInvoiceHeader.GetFMS_InvoiceHeader(typOriginal.ID, typConnection).InvoiceNo, CStr(rowTax("Notes")))
                Assert.Contains("Wrong address", CStr(rowTax("Notes")))
            Next
            ' The original's rows are left as they were, and no others are added.
            Assert.Equal(4L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [ThaiTax_Detail]").Rows(0)(0)))
            ' The two updates report what they posted, and nothing else.
            Assert.All(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries), Sub(sLine) Assert.Contains("clsInvoiceUpdate_18", sLine))
        Finally
            ClearModules()
        End Try
    End Sub

    ''' <summary>Inserts one row with parameterised values and returns its ID.</summary>
    Private Shared Function AddRow(ByVal typConnection As clsConnectionVars, ByVal sTable As String, ByVal sColumns As String, ParamArray oValues() As Object) As Long
        ' Values are bound as @p0, @p1 and so on, in the order they are passed, to match the
        ' column list. The table and column names are concatenated into the SQL as given.
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' Hashtable keys come back in no set order, so they are sorted by the number after "@p". A
        ' text sort would put @p10 before @p2 when there are eleven or more values, which would
        ' misplace the values against the columns.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [" & sTable & "] (" & sColumns & ") VALUES (" & String.Join(", ", colParameters.Keys.Cast(Of String).OrderBy(Function(k) CInt(k.Substring(2)))) & ")", colParameters))
        ' Identity is read straight after the insert on the same connector, so it returns the new
        ' row's ID.
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' The test records a 50.00 deposit taken against the invoice as a pro-forma and left
    ''' unallocated. It then updates the invoice and checks that the update allocates the deposit to
    ''' it through a zero-value receipt.
    ''' </summary>
    <Fact>
    Public Sub UpdatedInvoiceIsPaidByTheDepositReceivedAgainstItsProForma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order ReceivablesTests adds them: clsInvoiceUpdate keeps their IDs for the process.
        ' No receipt transaction type is added, so clsCashReceipt keeps none of this database's IDs.
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        Dim typInvoice As cls_FMS_InvoiceHeader = ReceivablesTests.InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        ' This gets the ID of the unallocated-cash document type, so the ledger row below can be
        ' tied to the deposit receipt.
        Dim lUnallocatedCashID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.UnAllocatedCash, ManageParameters.ReturnTypes.NumField1)
        ' Status 0 is looked up for the deposit receipt's StatusID.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, ManageParameters.ReturnTypes.NumField1)
        ' A deposit of 50.00 received against the pro-forma, still unallocated in the debtor's ledger.
        Dim lDepositID As Long = AddRow(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [ReceiptDate], [CustomerID], [BankAccountID], [TotalAmount], [GLPeriodID], [StatusID], [ProFormaInvoiceID]",
                                        "R0100", #3/5/2026#, lDebtorID, 1, 50, lPeriodID, lEnteredID, typInvoice.ID)
        ' The ledger row opens at 0 and closes at -50, recording the deposit as a credit of 50.00
        ' owed back to the debtor.
        AddRow(typConnection, "FMS_DebtorTransaction", "[DocumentTypeID], [DocumentReferenceID], [DebtorID], [RecordDate], [TransactionAmount], [GLPeriodID], [OriginalAmount], [OpeningBalanceAmount], [ClosingBalanceAmount]",
               lUnallocatedCashID, lDepositID, lDebtorID, #3/5/2026#, -50, lPeriodID, -50, 0, -50)
        ' The debtor's balance is set to -50 by hand so it agrees with the ledger row just added.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Debtor] SET [CurrentBalance] = -50 WHERE [ID] = @ID", New Hashtable From {{"@ID", lDebtorID}}))

        Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' A receipt of nothing moves the deposit onto the invoice.
        Dim typAllocation As cls_FMS_CashReceiptsHeader = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(" WHERE [ID] <> " & lDepositID, typConnection)
        ' The allocation is the only receipt other than the deposit. Its payment reference is the
        ' invoice number as saved.
        Assert.Equal(clsInvoiceHeader.GetFMS_InvoiceHeader(typInvoice.ID, typConnection).InvoiceNo, typAllocation.PaymentReference)
        ' The allocation moves existing money and brings in no new cash, so its total is 0.
        Assert.Equal(0D, CDec(typAllocation.TotalAmount))
        Assert.Equal(lPeriodID, typAllocation.GLPeriodID)
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocRefTypeID], [DocRefID], [AmountPaid] FROM [FMS_CashReceiptsLines] WHERE [CashReceiptsHeaderID] = @ID ORDER BY [ID]", New Hashtable From {{"@ID", typAllocation.ID}})
        ' Ordering by ID puts the line against the deposit first and the line against the invoice
        ' second.
        Assert.Equal({lDepositID, typInvoice.ID}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("DocRefID"))).ToArray())
        ' Paying -50 against the deposit and 50 against the invoice nets to the header's total of
        ' 0.
        Assert.Equal({-50D, 50D}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("AmountPaid"))).ToArray())
        ' The deposit is used up, the invoice is left owing 60.00, and so is the debtor.
        Const sClosing As String = "SELECT [ClosingBalanceAmount] FROM [FMS_DebtorTransaction] WHERE [DocumentTypeID] = @Type AND [DocumentReferenceID] = @ID ORDER BY [ID] DESC"
        ' Ordering by ID descending puts the newest ledger row at index 0, so this reads the
        ' deposit's latest closing balance.
        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataTable(sClosing, New Hashtable From {{"@Type", lUnallocatedCashID}, {"@ID", lDepositID}}).Rows(0)(0)))
        ' The invoice's newest ledger row closes at 60.00 once the 50.00 deposit is applied.
        Assert.Equal(60D, CDec(typConnection.dbcConnector.GetDataTable(sClosing, New Hashtable From {{"@Type", lInvoiceDocTypeID}, {"@ID", typInvoice.ID}}).Rows(0)(0)))
        ' The debtor's balance goes from the -50.00 set above to 60.00, matching the invoice's
        ' remaining balance.
        Assert.Equal(60.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        ' Assert.Single requires exactly one non-empty line in the message history: the update's
        ' report.
        Assert.Contains("clsInvoiceUpdate_18", Assert.Single(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)))
    End Sub

    ''' <summary>
    ''' The test commits a customer receipt on which 3% of a 100.00 service is withheld. It checks
    ''' the withholding row written to the Thai tax detail and the debtor's balance afterwards.
    ''' </summary>
    <Fact>
    Public Sub CommittedReceiptWithWithholdingTaxEntersItInTheThaiTaxDetail()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        FinanceTaxAndPostingTests.ClearReceiptTypes()
        ' The parameters in the order ReceivablesTests adds them: clsCashReceipt keeps their IDs for the process.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Receipt, ManageParameters.ReturnTypes.NumField1)
        ' The same period is passed to the invoice set-up and to the receipt insert, and it is
        ' expected again on the tax row.
        Const lPeriodID As Long = 3
        Dim lDebtorID As Long
        ' lDebtorID is filled through the ByRef argument, and the receipt and its line are then
        ' pointed at that debtor.
        Dim typInvoice As cls_FMS_InvoiceHeader = ReceivablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lDebtorID)
        Dim lWTaxID As Long = AddParam(typConnection, "WITHHOLDING_TAX", "WHT3", 3)
        ' The customer pays 107.00 and withholds 3% of the 100.00 service.
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ReceiptDate = #3/20/2026#, .CustomerID = lDebtorID, .TotalAmount = 107, .PaymentReference = "EFT 43", .ExchangeRate = 1,
            ._IsWithholdingTax = DBConnector.YesNoType.Yes, ._CustomerCode = "D001", ._CustomerName = "Acme Stores"}
        ' 107 paid plus 3 withheld equals the 110 opening balance, which is why the debtor is
        ' expected to end at 0.
        typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 107, .WithholdingTaxAmount = 3,
                              ._DebtorID = lDebtorID, ._OpeningBalance = 110, ._OriginalAmount = 110, ._OriginalDate = #3/10/2026#, ._DueDate = #4/9/2026#}}
        ' The withholding is worked on the 100.00 service (PaymentAmount), not on the 107.00
        ' received: 100 × 3% = 3.
        typReceipt.WithholdingTax.Add(New cls_FMS_WithholdingTax With {.TaxID = lWTaxID, .TaxRate = 3, .WTAmount = 3, .PaymentAmount = 100, .InvoiceID = typInvoice.ID})

        ' GetSQL_InsertCashReceipt only builds the statements, and CompleteTransaction runs them.
        ' The assertion checks that the whole set was carried out.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, True, lPeriodID, typConnection)))

        ' The receipt is the only row in the table, so index 0 is the one just committed.
        Dim lReceiptID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptsHeader]").Rows(0)("ID"))
        Dim typTax As cls_ThaiTax_Detail = clsThaiTax_Detail.GetThaiTax_Detail(" WHERE [DocID] = " & lReceiptID, typConnection)
        Assert.Equal(2, typTax.TaxCategory)
        Assert.Equal(lWTaxID, typTax.TaxCodeID)
        Assert.Equal(lReceiptDocTypeID, typTax.DocTypeID)
        Assert.Equal(lPeriodID, typTax.GLPeriodID)
        ' Withheld from a customer's payment, the amounts are negative.
        Assert.Equal(-100.0, typTax.GrossAmount)
        Assert.Equal(-3.0, typTax.TaxAmount)
        ' The net is the gross less the tax: -100 - (-3) = -97.
        Assert.Equal(-97.0, typTax.NetAmount)
        ' The reference code comes from the receipt's _CustomerCode.
        Assert.Equal("D001", typTax.RefCode)
        ' The receipt writes exactly one tax row in total, for its single withholding entry.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [ThaiTax_Detail]").Rows(0)(0)))
        ' The withholding settles the rest of the invoice.
        Assert.Equal(0.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        ' An empty history shows the commit reported nothing.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The test inserts a prompt payment with the withholding-tax module installed. It then cancels
    ''' the payment and checks that its tax row is marked cancelled and no longer claimable.
    ''' </summary>
    <Fact>
    Public Sub CancelledPromptPaymentMarksItsTaxDetailCancelled()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The parameters in the order PromptPaymentTests adds them: the payment and cheque statuses and clsThaiTax_Detail's document types are kept for the process.
        Dim lGSTID As Long = AddParam(typConnection, "TAX", "GST", 10)
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", lGSTID, enumParameterStatus.psACTIVE)
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Dim lChequeID As Long
        ' The cheque ID is filled through the ByRef argument.
        Dim typPayment As cls_FMS_PromptPayment = PromptPaymentTests.NewPayment(typConnection, lChequeID)
        typPayment.StatusID = lEnteredID
        typPayment.Lines(0).BASCategoryID = lGSTID
        ' The tax row is found by this document type together with the payment's ID.
        Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.PromptPayment, ManageParameters.ReturnTypes.NumField1)
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.WithholdingTax)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.WithholdingTax, typConnection, True))
            Assert.True(clsPromptPayment.InsertFMS_PromptPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' With the withholding-tax module installed, the insert alone writes a Thai tax detail
            ' row for the payment, and it starts as Normal.
            Dim typTax As cls_ThaiTax_Detail = clsThaiTax_Detail.GetThaiTax_Detail(" WHERE [DocTypeID] = " & lDocTypeID & " AND [DocID] = " & typPayment.ID, typConnection)
            Assert.Equal(CLng(eThaiTaxStatus.Normal), CLng(typTax.Status))

            ' Never distributed, the payment is cancelled outright and its tax detail with it.
            Assert.True(clsPromptPayment.CancelPayment(typPayment.ID, Nothing, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' The payment is read back from the database, so this checks the stored status rather
            ' than the in-memory object.
            Assert.Equal(lCancelledID, clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection).StatusID)
            ' The row is reloaded by its ID to see what the cancellation stored.
            typTax = clsThaiTax_Detail.GetThaiTax_Detail(typTax.ID, typConnection)
            Assert.Equal(CLng(eThaiTaxStatus.Cancelled), CLng(typTax.Status))
            Assert.Equal(DBConnector.YesNoType.No, typTax.Claimable)
            ' Only one row exists, so cancelling changes the payment's row instead of adding a
            ' reversing one.
            Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [ThaiTax_Detail]").Rows(0)(0)))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearModules()
        End Try
    End Sub

    ''' <summary>
    ''' The test commits a supplier payment with 3% withheld from a 100.00 service. It checks the
    ''' tax row written, including the individual flag and the creditor's tax ID, and the
    ''' auto-numbered withholding form.
    ''' </summary>
    <Fact>
    Public Sub CommittedSupplierPaymentWithWithholdingTaxEntersItInTheThaiTaxDetailWithItsForm()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A client library with PayablesTests' ledger is installed globally for the payment's
        ' postings. It is reset to Nothing in Finally so later tests do not inherit it.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            ' The parameters in the order DistributionTests adds them: clsCreditorPayment keeps their IDs for the process.
            Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
            Dim lPaymentDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Payment, ManageParameters.ReturnTypes.NumField1)
            ' The distribution set-up returns the period used for the invoice, the payment and the
            ' expected tax row.
            Dim lPeriodID As Long = DistributionTests.AddDistributionSetUp(typConnection)
            Dim lCreditorID As Long
            Dim typInvoice As cls_FMS_CreditorInvoice = PayablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lCreditorID)
            Dim lTaxID As Long = AddParam(typConnection, "WITHHOLDING_TAX", "WHT3", 3)
            ' The creditor type with values 1, 1 is assigned to the creditor below. Its Individual
            ' flag on the tax row is then expected to be Yes.
            Dim lIndividualID As Long = AddParam(typConnection, "CREDITOR_TYPE", "PERSON", 1, 1)
            Dim lPNDID As Long = AddParam(typConnection, "WTAX_PNDTYPE", "PND3", ePNDType.None)
            ' The number stored in ABN is the same one given as the form's TaxID, and it is
            ' expected back as the row's TaxIDCode.
            Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Creditor] SET [CreditorTypeID] = @TypeID, [ABN] = '3100500123456' WHERE [ID] = @ID", New Hashtable From {{"@TypeID", lIndividualID}, {"@ID", lCreditorID}}))
            ' The supplier is paid 107.00, and 3% of the 100.00 service is withheld.
            Dim typPayment As New cls_FMS_CreditorPaymentsHeader With {.PaymentDate = #3/25/2026#, .CreditorID = lCreditorID, .TotalAmount = 107, .PaymentReference = "EFT 8", .ExchangeRate = 1,
                ._IsWithholdingTax = DBConnector.YesNoType.Yes}
            ' With _AutoWTFormNumber set to Yes, the form receives a generated number, expected to
            ' be WT0001 on this otherwise empty database.
            typPayment.WithholdingTaxForm = New cls_FMS_WithholdingTaxForm With {.RefType = eWTReferenceType.Creditor_Payment, .PNDTypeID = lPNDID, .TaxID = "3100500123456", ._AutoWTFormNumber = DBConnector.YesNoType.Yes}
            typPayment.WithholdingTax.Add(New cls_FMS_WithholdingTax With {.RefType = eWTReferenceType.Creditor_Payment, .TaxID = lTaxID, .TaxRate = 3, .WTAmount = 3, .PaymentAmount = 100, .InvoiceID = typInvoice.ID})
            ' 107 paid plus 3 withheld clears the 110 balance, so the closing balance is 0.
            typPayment.Details = {New cls_FMS_CreditorPaymentsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 107, .WithholdingTaxAmount = 3,
                                  ._OpeningBalance = 110, ._ClosingBalance = 0, ._OriginalAmount = 110, ._OriginalDate = #3/5/2026#, ._DueDate = #4/4/2026#}}

            ' The insert returns the new payment's ID. The test treats a value above 0 as success
            ' and uses the ID to find the tax row and the form.
            Dim lPaymentID As Long = clsCreditorPayment.InsertCreditorPayment(typPayment, True, lPeriodID, typConnection)

            Assert.True(lPaymentID > 0, typConnection.chlHandler.GetMessageHistory())
            Dim typTax As cls_ThaiTax_Detail = clsThaiTax_Detail.GetThaiTax_Detail(" WHERE [DocID] = " & lPaymentID, typConnection)
            Assert.Equal(2, typTax.TaxCategory)
            Assert.Equal(lTaxID, typTax.TaxCodeID)
            Assert.Equal(lPaymentDocTypeID, typTax.DocTypeID)
            Assert.Equal(lPeriodID, typTax.GLPeriodID)
            ' Withheld from a payment to a supplier, the amounts keep their sign.
            Assert.Equal(100.0, typTax.GrossAmount)
            Assert.Equal(3.0, typTax.TaxAmount)
            ' Here the amounts stay positive: 100 - 3 = 97.
            Assert.Equal(97.0, typTax.NetAmount)
            ' The payment sets no code, so "C001" here is read from the creditor record.
            Assert.Equal("C001", typTax.RefCode)
            Assert.Equal("3100500123456", typTax.TaxIDCode)
            Assert.Equal(DBConnector.YesNoType.Yes, typTax.Individual)
            ' The form is found by the payment's ID as its RefID.
            Assert.Equal("WT0001", CStr(typConnection.dbcConnector.GetDataTable("SELECT [WTFormNumber] FROM [FMS_WithholdingTaxForm] WHERE [RefID] = @ID", New Hashtable From {{"@ID", lPaymentID}}).Rows(0)(0)))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Resetting in Finally runs even when an assertion above fails.
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

End Class
