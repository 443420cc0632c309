' Tests the payment and receipt screen helpers and the remittance export against the test
' database. Each test seeds rows, drives the grid, export or print calls, then checks the results
' and that the handler's message history holds no unexpected messages. Grid tests swap the
' language handler's shared format table and put it back in Finally. Export tests clear
' clsRemittanceExport's static cache by reflection before and after, and answer the save or folder
' dialog the export opens so it runs without a user. The last test stops a statement batch from
' inside its own progress event.
Imports System.Windows.Forms

''' <summary>Finance, screens and dialogs: adjustments ticked as additional on the payment screens, payments' remittance advice exported through the save and folder dialogs; on the stand-in database.</summary>
Public Class FinanceScreenAndDialogTests

    <Fact>
    Public Sub AdjustmentTickedAsAdditionalIsTotalledAsAdditionalOnTheScreen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam returns the new parameter's id, and those ids become each adjustment's
        ' AdjustmentTypeID, so the grid can show the type codes.
        Dim lBankFeeID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "FEE", 1)
        Dim lRoundingID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "ROUND", 2)
        ' Worked numbers: the fee of 7 is normal and the rounding of 0.05 is flagged Additional,
        ' so the expected totals are 7.05 overall, 0.05 additional and 7 normal.
        Dim lstAdjustments As New List(Of cls_PaymentAdjustments) From {New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Creditor_Payment, .AdjustmentTypeID = lBankFeeID, .Amount = 7},
                                                                         New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Creditor_Payment, .AdjustmentTypeID = lRoundingID, .Amount = 0.05, .Additional = DBConnector.YesNoType.Yes}}
        ' The adjustments are saved against reference 4 inside a transaction that is committed
        ' before the grid loads them back from the database.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsPaymentAdjustments.SaveAdjustments(4, ePaymentAdjustmentRefType.Creditor_Payment, lstAdjustments, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        ' The payment screen's adjustments grid with the additional option: the ticked one counts as additional, as the saved totals say.
        Dim hstFormats As Hashtable = typConnection.chlHandler.Language.Formats
        ' The table is shared through the connection's language handler, so the test replaces it
        ' with a single Currency pattern and restores the saved table in Finally.
        typConnection.chlHandler.Language.Formats = New Hashtable From {{"Currency", "#,##0.00"}}
        Try
            ' A grid that is not placed on a form has no BindingContext of its own, so one is
            ' supplied for the table style and the data binding.
            Dim grdGrid As New ICSGrid.StdGrid With {.BindingContext = New System.Windows.Forms.BindingContext}
            ' The True argument asks for the additional column; the two Nothing arguments are left
            ' unset.
            Assert.True(New clsPaymentAdjustments().SetTableStyle_Adjustments(grdGrid, Nothing, Nothing, True, typConnection))
            Assert.True(clsPaymentAdjustments.LoadAdjustmentsToGrid(grdGrid, 4, ePaymentAdjustmentRefType.Creditor_Payment, typConnection))
            Dim decTotal, decAdditional, decNormal As Decimal
            Assert.True(clsPaymentAdjustments.GetTotalAdjustmentsAmount(grdGrid, decTotal, decAdditional, decNormal, typConnection))
            Assert.Equal({7.05D, 0.05D, 7D}, {decTotal, decAdditional, decNormal})
            Dim decSavedTotal, decSavedAdditional, decSavedNormal As Decimal
            clsPaymentAdjustments.GetTotalPaymentAdjustments(4, ePaymentAdjustmentRefType.Creditor_Payment, decSavedTotal, decSavedAdditional, decSavedNormal, typConnection)
            Assert.Equal({decSavedTotal, decSavedAdditional, decSavedNormal}, {decTotal, decAdditional, decNormal})
            ' An empty history means none of the grid or total calls reported a message.
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            typConnection.chlHandler.Language.Formats = hstFormats
        End Try
    End Sub

    ''' <summary>Forgets clsRemittanceExport's export formats and company details, kept for the process.</summary>
    Private Shared Sub ForgetRemittanceFormats()
        ' Both fields are static, so values cached by an earlier test would survive; setting them
        ' to Nothing makes the next export read the formats and company row this test inserts.
        For Each sField As String In {"_dtvFormats", "_typCompanyInfo"}
            GetType(clsRemittanceExport).GetField(sField, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
    End Sub

    <Fact>
    Public Sub PaymentsRemittanceIsExportedToTheFileTheUserChoosesWithItsSupplierAndTheInvoicePaid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ForgetRemittanceFormats()
        Dim lCreditorID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Creditor] ([Code], [Name], [Active]) VALUES ('S001', 'Pallet Co', 1)")
        ' Looks up the parameter id for the creditor invoice document type, which becomes the
        ' payment line's DocRefTypeID so the export can describe the paid document.
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [CompanyInfo] ([Name]) VALUES ('Acme Freight')")
        ' Each row's TextField4 holds a template: CHEQUE_HEADER gives the payment's line and
        ' DETAIL gives one line per paid document, with %name% placeholders filled at export.
        For Each sFormat As String() In {New String() {"CHEQUE_HEADER", "%CompanyName%,%CreditorCode%,%CreditorName%,%PaymentDate%,%ChequeNo%"}, New String() {"DETAIL", "%TypeDesc%,%DocumentNo%,%ReferenceNo%,%Amount%"}}
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField4]) VALUES ('REMITTANCE_EXPORT_FORMAT', @p0, @p0, @p1)", sFormat(0), sFormat(1))
        Next
        ' The header total of 60 matches the single line of 60 inserted below.
        Dim lPaymentID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [PaymentDate], [CreditorID], [TotalAmount], [BatchReferenceNo]) VALUES ('CP0001', '2026-03-20', @p0, 60, '')", lCreditorID)
        Dim lInvoiceID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_CreditorInvoice] ([InvoiceNo], [Reference], [InvoiceDate], [CreditorID]) VALUES ('CI0001', 'SUP-881', '2026-03-02', @p0)", lCreditorID)
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@p0, @p1, @p2, 60)", lPaymentID, lInvoiceTypeID, lInvoiceID)
        ' A fresh folder named by a new Guid keeps runs apart; the file name is the one the export
        ' is expected to propose.
        Dim sFile As String = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "remittance-" & Guid.NewGuid().ToString("N"))).FullName, "REMITT_S001.csv")
        Try
            ' The helper takes a Function, so the lambda returns True after the export, and the
            ' helper answers the save dialog with sFile.
            TransportScreenJobsTests.RunAnsweringSaveDialog(Function() As Boolean
                                                                ' "EFT 9" is passed as the cheque number and fills
                                                                ' %ChequeNo%.
                                                                clsRemittanceExport.ExportRemittance(lPaymentID, typConnection, "EFT 9")
                                                                Return True
                                                            End Function, sFile)

            ' The date and amount are formatted through the connection's processor, so the
            ' expectation follows the configured formats. ReferenceNo comes from the invoice's
            ' Reference column, and the empty third entry is a blank line the export writes. The
            ' file is read as UTF-16.
            Assert.Equal({"Acme Freight,S001,Pallet Co," & typConnection.mlpProcessor.FormatDate(#3/20/2026#, "DATE_Medium") & ",EFT 9", "Creditor invoice,CI0001,SUP-881," & typConnection.mlpProcessor.FormatNumber(60, "Currency"), ""},
                         IO.File.ReadAllLines(sFile, Text.Encoding.Unicode))
        Finally
            ' Removes the temp folder recursively and clears the cache again, so later tests never
            ' see this test's formats.
            IO.Directory.Delete(IO.Path.GetDirectoryName(sFile), True)
            ForgetRemittanceFormats()
        End Try
        ' Checked after the cleanup, so it covers the whole export.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Runs a job that opens a FolderBrowserDialog and answers it with sFolder and OK, as a user would, from Application.Idle (a timer keeps the loop waking).</summary>
    Private Shared Sub RunAnsweringFolderDialog(ByVal subJob As Action, ByVal sFolder As String)
        ' The dialog runs modally, so the job blocks inside its message loop. Application.Idle
        ' still fires there, and the handler finds the dialog's form through a private "owner"
        ' field, sets the private selectedPath, then clicks the private OK button.
        Const eFlags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim hdlUser As EventHandler = Sub()
                                          ' The list is a copy, because clicking OK closes the
                                          ' form and changes OpenForms during the loop.
                                          For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList()
                                              Dim fldOwner As Reflection.FieldInfo = frmOpen.GetType().GetField("owner", eFlags)
                                              Dim dlgFolder As FolderBrowserDialog = If(fldOwner Is Nothing, Nothing, TryCast(fldOwner.GetValue(frmOpen), FolderBrowserDialog))
                                              ' Forms that are not shown yet are skipped and tried
                                              ' again on a later Idle.
                                              If dlgFolder Is Nothing OrElse Not frmOpen.Visible Then Continue For
                                              GetType(FolderBrowserDialog).GetField("selectedPath", eFlags).SetValue(dlgFolder, sFolder)
                                              CType(GetType(FolderBrowserDialog).GetField("okButton", eFlags).GetValue(dlgFolder), Button).PerformClick()
                                          Next
                                      End Sub
        ' Idle only fires after the loop handles a message, and this WinForms timer posts one
        ' every 100 ms, so the handler keeps running while the dialog waits.
        Dim tmrWake As New Timer With {.Interval = 100}
        AddHandler Application.Idle, hdlUser
        tmrWake.Start()
        ' The handler is removed even if the job throws, so later dialogs are not answered by it.
        Try
            subJob()
        Finally
            tmrWake.Stop()
            tmrWake.Dispose()
            RemoveHandler Application.Idle, hdlUser
        End Try
    End Sub

    <Fact>
    Public Sub PaymentsRemittancesAreExportedIntoTheFolderTheUserChoosesASecondOfTheSameDayNumbered()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ForgetRemittanceFormats()
        Dim lCreditorID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Creditor] ([Code], [Name], [Active]) VALUES ('S001', 'Pallet Co', 1)")
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [CompanyInfo] ([Name]) VALUES ('Acme Freight')")
        For Each sFormat As String() In {New String() {"CHEQUE_HEADER", "%CreditorCode%,%ChequeNo%"}, New String() {"DETAIL", "%DocumentNo%,%Amount%"}}
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField4]) VALUES ('REMITTANCE_EXPORT_FORMAT', @p0, @p0, @p1)", sFormat(0), sFormat(1))
        Next
        Dim lPaymentIDs As New List(Of Long)
        ' Two payments of the same creditor on the same date, each paying one invoice of 60;
        ' payment numbers reuse the invoice numbers.
        For Each sInvoiceNo As String In {"CI0001", "CI0002"}
            lPaymentIDs.Add(TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [PaymentDate], [CreditorID], [TotalAmount], [BatchReferenceNo]) VALUES (@p0, '2026-03-20', @p1, 60, '')", sInvoiceNo, lCreditorID))
            Dim lInvoiceID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_CreditorInvoice] ([InvoiceNo], [Reference], [InvoiceDate], [CreditorID]) VALUES (@p0, '', '2026-03-02', @p1)", sInvoiceNo, lCreditorID)
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@p0, @p1, @p2, 60)", lPaymentIDs.Last(), lInvoiceTypeID, lInvoiceID)
        Next
        Dim sFolder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "remittances-" & Guid.NewGuid().ToString("N"))).FullName
        Try
            ' The cheque numbers are matched to the payment ids by position: 000101 to the first
            ' and 000102 to the second.
            RunAnsweringFolderDialog(Sub() clsRemittanceExport.ExportBatchRemittance(lPaymentIDs.ToArray(), typConnection, {"000101", "000102"}), sFolder)

            Dim sAmount As String = typConnection.mlpProcessor.FormatNumber(60, "Currency")
            ' Both files get the same name, built from the creditor code and the payment date, so
            ' the second payment's file gets "_1" appended instead of overwriting the first.
            Assert.Equal({"S001,000101", "CI0001," & sAmount, ""}, IO.File.ReadAllLines(IO.Path.Combine(sFolder, "REMITT_S001_20 Mar 2026.csv"), Text.Encoding.Unicode))
            Assert.Equal({"S001,000102", "CI0002," & sAmount, ""}, IO.File.ReadAllLines(IO.Path.Combine(sFolder, "REMITT_S001_20 Mar 2026_1.csv"), Text.Encoding.Unicode))
        Finally
            IO.Directory.Delete(sFolder, True)
            ForgetRemittanceFormats()
        End Try
        ' The job's own word that the files are written, and nothing else.
        Assert.EndsWith(" clsRemittanceExport_1", typConnection.chlHandler.GetMessageHistory())
        ' Splitting on CrLf gives exactly one line, so the job wrote no other message.
        Assert.Single(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub ReceiptScreensGridsStartEmptyUnderTheirColumnsAndTheWithholdingGridShowsASavedReceiptsTaxes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' One withholding tax type, WHT3, with 3 as its numeric value.
        Dim lTaxID As Long = AddParam(typConnection, "WTAX", "WHT3", 3)
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        ' Worked numbers: a rate of 3 on a payment of 100 gives a WTAmount of 3, saved against
        ' receipt 9.
        Assert.True(clsWithholdingTax.SaveWithholdingTax(True, 9, eWTReferenceType.Debtor_CashReceipt, New List(Of cls_FMS_WithholdingTax) From {New cls_FMS_WithholdingTax With {.RefType = eWTReferenceType.Debtor_CashReceipt, .TaxID = lTaxID, .TaxRate = 3, .WTAmount = 3, .PaymentAmount = 100, .InvoiceID = 41}}, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        ' The display formats the program loads at start (one table for the process, put back after).
        Dim hstFormats As Hashtable = typConnection.chlHandler.Language.Formats
        typConnection.chlHandler.Language.Formats = New Hashtable From {{"Currency", "#,##0.00"}, {"DecimalTwo", "0.00"}}
        Try
            ' A receipt with no debtor chosen yet: the allocation grid is empty, with the columns the screen reads.
            Dim grdAllocation As New ICSGrid.StdGrid
            ' Passing 0 as both ids stands for a receipt with no debtor chosen, which still yields
            ' a bound DataView with no rows.
            Assert.True(clsCashReceipt.LoadDebtorTxnToGrid(grdAllocation, 0, 0, #3/31/2026#, Nothing, False, typConnection))
            Dim dtvAllocation As DataView = CType(grdAllocation.DataSource, DataView)
            Assert.Equal(0, dtvAllocation.Count)
            ' These columns must exist even when empty, because the screen reads them.
            Assert.True(dtvAllocation.Table.Columns.Contains("AmountPaid_Allocated") AndAlso dtvAllocation.Table.Columns.Contains("WithholdingTaxAmount"))
            ' The withholding tax grid as the screen styles it: empty for a new receipt, a saved receipt's taxes read through its columns.
            Dim grdTaxes As New ICSGrid.StdGrid With {.BindingContext = New BindingContext}
            Assert.True(New clsWithholdingTax().SetTableStyle_WithholdingTax(grdTaxes, Nothing, typConnection))
            ' Receipt 0 has no saved taxes, so the grid is empty and reading it back gives an
            ' empty list.
            Assert.True(clsWithholdingTax.LoadWithholdingTaxToGrid(grdTaxes, 0, eWTReferenceType.Debtor_CashReceipt, typConnection))
            Assert.Equal(0, grdTaxes.Rows_Count)
            Assert.Empty(clsWithholdingTax.GetWithholdingTax(grdTaxes, eWTReferenceType.Debtor_CashReceipt, typConnection))
            Assert.True(clsWithholdingTax.LoadWithholdingTaxToGrid(grdTaxes, 9, eWTReferenceType.Debtor_CashReceipt, typConnection))
            ' Cells are read by column name from row 0; CStr yields "3" and "100", so the cells
            ' hold the raw values, not strings in the DecimalTwo format.
            Assert.Equal({"WHT3", "3", "100"}, {"TaxCode", "WTAmount", "PaymentAmount"}.Select(Function(s) CStr(grdTaxes.Item(0, grdTaxes.ColIndex(s)))).ToArray())
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            typConnection.chlHandler.Language.Formats = hstFormats
        End Try
    End Sub

    <Fact>
    Public Sub StatementBatchStoppedByItsCallerEndsAfterTheDebtorInHand()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        ' Two debtors, so stopping after the first leaves one unprocessed.
        Dim lDebtorIDs As Long() = {"D007", "D008"}.Select(Function(s) TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [CurrentBalance]) VALUES (@p0, 'Store', 60)", s)).ToArray()
        Dim prtBatch As New clsDebtorAccountPrint(typConnection)
        Dim lstDone As New List(Of Integer)
        Dim iJobs As Integer = 0
        ' Counts FinishedGenerate, to show whether the batch reached its end after the stop.
        AddHandler prtBatch.FinishedGenerate, Sub(sender, e) iJobs += 1
        ' The caller's Stop button, pressed while the first debtor is reported done.
        AddHandler prtBatch.StatementProcesed, Sub(sender, e)
                                                    lstDone.Add(e.NumProcessed)
                                                    ' AbortProcess is called from inside the progress
                                                    ' event, as a Stop button pressed mid-run would.
                                                    prtBatch.AbortProcess()
                                                End Sub

        prtBatch.PrintBatchDebtorAccounts(lDebtorIDs, lPeriodID, True, New Drawing.Printing.PrinterSettings, typConnection)

        ' Only the first debtor was reported, so the batch stopped before the second.
        Assert.Equal({1}, lstDone)
        ' The stopped batch never raised FinishedGenerate.
        Assert.Equal(0, iJobs)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
