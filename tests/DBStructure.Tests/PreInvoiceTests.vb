''' <summary>Receivables before invoicing, and fixed assets' depreciation: pre-invoices with their lines and sublines, invoice runs of service charges, an asset's depreciation with its transaction and the bulk depreciation run; on the stand-in database.</summary>
Public Class PreInvoiceTests

    ''' <summary>
    ''' Saves a header first so it has an ID, then writes the lines and sublines and recomputes the
    ''' header totals. The read-back expects the totals to be taken from the lines, since none are
    ''' set on the header: TotalAmount 110 + 55 = 165 from Amount, SubTotal 100 + 50 = 150 from
    ''' NumField2, and TotalTax 10 + 5 = 15 from NumField3.
    ''' </summary>
    <Fact>
    Public Sub PreInvoiceIsSavedWithItsLinesAndSublinesAndTakesItsTotalsFromTheLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typPreInvoice As New cls_FMS_PreInvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/31/2026#, .Notes = "March storage"}
        Assert.True(clsPreInvoiceHeader.InsertFMS_PreInvoiceHeader(typPreInvoice, typConnection))
        ' The ID is read back with an unfiltered query, which picks the right row only because
        ' this header is the only pre-invoice in the table. The lines below need it set on
        ' typPreInvoice before they are saved.
        typPreInvoice.ID = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_PreInvoiceHeader]").Rows(0)(0))
        ' Two service charges: 100.00 + 10.00 tax in two charge lines, and 50.00 + 5.00 tax in one.
        typPreInvoice.InvoiceLines = {New cls_FMS_PreInvoiceLines With {.Qty = 1, .Amount = 110, .NumField2 = 100, .NumField3 = 10, .TextField1 = "SC0001",
                                          .InvoiceSublines = {New cls_FMS_PreInvoiceSublines With {.TextField1 = "Storage", .NumField1 = 60}, New cls_FMS_PreInvoiceSublines With {.TextField1 = "Handling", .NumField1 = 40}}},
                                      New cls_FMS_PreInvoiceLines With {.Qty = 1, .Amount = 55, .NumField2 = 50, .NumField3 = 5, .TextField1 = "SC0002",
                                          .InvoiceSublines = {New cls_FMS_PreInvoiceSublines With {.TextField1 = "Storage", .NumField1 = 50}}}}

        ' Saving the lines and updating the totals sit between BeginTransaction and
        ' CommitTransaction, so the totals update reads lines written in the same transaction.
        ' Each step's Boolean is asserted, so a failing step stops the test before the commit.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsPreInvoiceLines.SavePreInvoiceLines(typPreInvoice, typConnection))
        Assert.True(clsPreInvoiceHeader.UpdateTotalsFromLines(typPreInvoice.ID, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        ' GetPreInvoiceDetail reads the header back with its lines and each line's sublines, so
        ' every value checked below has made a round trip through the database.
        Dim typRead As cls_FMS_PreInvoiceHeader = clsPreInvoice_ServiceCharge.GetPreInvoiceDetail(typPreInvoice.ID, typConnection)
        Assert.Equal("March storage", typRead.Notes)
        Assert.Equal(165.0, typRead.TotalAmount)
        Assert.Equal(150.0, typRead.SubTotal)
        Assert.Equal(15.0, typRead.TotalTax)
        Assert.Equal({"SC0001", "SC0002"}, typRead.InvoiceLines.Select(Function(l) l.TextField1).ToArray())
        ' The objects never set LineID, yet the lines are expected to be numbered 1 and 2 in the
        ' order of the InvoiceLines array.
        Assert.Equal({1L, 2L}, typRead.InvoiceLines.Select(Function(l) l.LineID).ToArray())
        ' Sublines keep their array order within each line, and each line owns only its own
        ' sublines: the first line has two and the second has one.
        Assert.Equal({"Storage", "Handling"}, typRead.InvoiceLines(0).InvoiceSublines.Select(Function(s) s.TextField1).ToArray())
        Assert.Equal(50.0, Assert.Single(typRead.InvoiceLines(1).InvoiceSublines).NumField1)
        ' An empty message history shows that no step logged an error through the handler, which a
        ' True result alone would not prove.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The service charge statuses (3 ready for invoice, 4 pre-invoiced), the extra charge translation, a pallet UOM and a handling charge type; loaded for the invoice run.</summary>
    Private Shared Sub AddServiceChargeSetUp(ByVal typConnection As clsConnectionVars, ByRef lReadyID As Long, ByRef lPreInvoicedID As Long)
        ' Both status IDs are found by their NumField1 value from e_ServiceChargeStatus and handed
        ' back ByRef. Tests insert charges with the ready ID and compare the status to the
        ' pre-invoiced ID after a run.
        lReadyID = clsParamVar.GetID(typConnection, "SERVICE_CHARGE_STATUS", e_ServiceChargeStatus.ReadyToInvoice, ManageParameters.ReturnTypes.NumField1)
        lPreInvoicedID = clsParamVar.GetID(typConnection, "SERVICE_CHARGE_STATUS", e_ServiceChargeStatus.PreInvoice, ManageParameters.ReturnTypes.NumField1)
        ' The expected subline text of each charge line is 'Extra Charge', so this TRANSLATIONS
        ' row must exist before a charge is added to a pre-invoice.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('TRANSLATIONS', 'Extra Charge', 'Extra Charge')"))
        AddParam(typConnection, "UOM", "PLT", 0)
        AddParam(typConnection, "SERVICE_CHARGE_TYPE", "HANDLING", 0)
        ' Initialise runs after the UOM and charge type rows are added, so the WMS variables it
        ' loads include them.
        clsWMS_Variables.Initialise(typConnection)
    End Sub

    ''' <summary>A service charge of debtor 7 with a subtotal of dSubTotal plus 10% tax, and one handling line (2.00 a pallet) per line total; returns its ID.</summary>
    Private Shared Function AddServiceCharge(ByVal typConnection As clsConnectionVars, ByVal sChargeNo As String, ByVal lStatusID As Long, ByVal dSubTotal As Decimal, ByVal dLineTotals() As Decimal) As Long
        ' Tax is a tenth of the subtotal and the charge total is 1.1 times the subtotal. For a
        ' subtotal of 60 that gives 6 tax and 66 total, which the pre-invoice line and header are
        ' later expected to carry.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ServiceCharge] ([ServiceChargeNo], [DebtorID], [WarehouseID], [ChargeDate], [CustomerReference], [SubTotal], [Tax], [ChargeTotal], [Notes], [StatusID]) VALUES (@No, 7, 2, '2026-03-20', 'PO 88', @SubTotal, @Tax, @Total, 'Pallet handling', @StatusID)",
                                                       New Hashtable From {{"@No", sChargeNo}, {"@SubTotal", dSubTotal}, {"@Tax", dSubTotal / 10}, {"@Total", dSubTotal * 1.1D}, {"@StatusID", lStatusID}}))
        ' Identity returns the ID of the charge just inserted, and every line inserted below
        ' points back to it through ServiceChargeID.
        Dim lChargeID As Long = typConnection.dbcConnector.Identity()
        ' The UOM and charge type IDs are looked up by the codes that AddServiceChargeSetUp
        ' inserted, so that setup must run first.
        Dim lUOMID As Long = clsParamVar.GetClass(typConnection, "UOM", ManageParameters.ReturnTypes.Code, "PLT").ID
        Dim lHandlingID As Long = clsParamVar.GetClass(typConnection, "SERVICE_CHARGE_TYPE", ManageParameters.ReturnTypes.Code, "HANDLING").ID
        ' Each quantity is the line total halved, to match the fixed rate of 2; a 40.00 line is 20
        ' pallets. The line totals are never compared with dSubTotal here, so a caller can build a
        ' charge whose lines do not add up, as the invoice run test does.
        For Each dTotal As Decimal In dLineTotals
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ServiceChargeLine] ([ServiceChargeID], [ChargeTypeID], [UOMID], [ChargeQuantity], [ChargeRate], [LineTotal], [Tax], [Notes]) VALUES (@ChargeID, @TypeID, @UOMID, @Qty, 2, @Total, @Tax, 'Handling')",
                                                           New Hashtable From {{"@ChargeID", lChargeID}, {"@TypeID", lHandlingID}, {"@UOMID", lUOMID}, {"@Qty", dTotal / 2}, {"@Total", dTotal}, {"@Tax", dTotal / 10}}))
        Next
        Return lChargeID
    End Function

    ''' <summary>
    ''' Adds one ready charge twice to the same pre-invoice and expects a single line. The first
    ''' call moves the charge to the pre-invoiced status, so the second call still returns True but
    ''' finds nothing ready to add.
    ''' </summary>
    <Fact>
    Public Sub ServiceChargeReadyForInvoiceIsAddedOnceToAConsolidatedPreInvoiceWithItsChargeLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lReadyID, lPreInvoicedID As Long
        AddServiceChargeSetUp(typConnection, lReadyID, lPreInvoicedID)
        Dim typPreInvoice As New cls_FMS_PreInvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/31/2026#}
        Assert.True(clsPreInvoiceHeader.InsertFMS_PreInvoiceHeader(typPreInvoice, typConnection))
        Dim lPreInvoiceID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_PreInvoiceHeader]").Rows(0)(0))
        ' Service charge SC0007: 60.00 + 6.00 tax, in two handling lines of 40.00 and 20.00.
        Dim lChargeID As Long = AddServiceCharge(typConnection, "SC0007", lReadyID, 60, {40D, 20D})

        ' The handler's message history is passed as the assertion message, so a failure shows
        ' what was logged.
        Assert.True(clsPreInvoice_ServiceCharge.AddToConsolidatedPreInvoice(lChargeID, lPreInvoiceID, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' Added again, the charge, no longer ready for invoice, adds nothing.
        Assert.True(clsPreInvoice_ServiceCharge.AddToConsolidatedPreInvoice(lChargeID, lPreInvoiceID, typConnection))

        Dim typRead As cls_FMS_PreInvoiceHeader = clsPreInvoice_ServiceCharge.GetPreInvoiceDetail(lPreInvoiceID, typConnection)
        Dim typLine As cls_FMS_PreInvoiceLines = Assert.Single(typRead.InvoiceLines)
        Assert.Equal("SC0007", typLine.TextField1)
        ' The line's Amount is the charge total, 60 + 6 = 66, and TextField5 carries the charge's
        ' customer reference.
        Assert.Equal(66.0, typLine.Amount)
        Assert.Equal("PO 88", typLine.TextField5)
        Assert.Equal({"Extra Charge", "Extra Charge"}, typLine.InvoiceSublines.Select(Function(l) l.TextField1).ToArray())
        ' Each charge line becomes one subline with its LineTotal in NumField1, in insert order.
        ' TextField3 and TextField4 of a subline carry the UOM and charge type codes.
        Assert.Equal({40.0, 20.0}, typLine.InvoiceSublines.Select(Function(l) CDbl(l.NumField1)).ToArray())
        Assert.Equal({"PLT", "HANDLING"}, {typLine.InvoiceSublines(0).TextField3, typLine.InvoiceSublines(0).TextField4})
        ' The unfiltered query is enough because this test inserts only one charge.
        Assert.Equal(lPreInvoicedID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [StatusID] FROM [WMS_ServiceCharge]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Charges are fed to the run one index at a time. SC0001 is ready and its lines make 40 + 20 =
    ''' 60, so it is added. SC0002 has status 0, so it is skipped, with True and no message. SC0003
    ''' is ready, but its lines make 20 + 20 = 40 against a subtotal of 50, so the run returns False
    ''' with a message tagged clsPreInvoice_ServiceCharge_1.
    ''' </summary>
    <Fact>
    Public Sub InvoiceRunConsolidatesReadyChargesSkipsOthersAndStopsAtAChargeWhoseLinesDoNotAddUp()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lReadyID, lPreInvoicedID As Long
        AddServiceChargeSetUp(typConnection, lReadyID, lPreInvoicedID)
        ' GetDebtor below is called with 7, the DebtorID that AddServiceCharge gives every charge.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        AddServiceCharge(typConnection, "SC0001", lReadyID, 60, {40D, 20D})
        AddServiceCharge(typConnection, "SC0002", 0, 30, {30D})
        AddServiceCharge(typConnection, "SC0003", lReadyID, 50, {20D, 20D})
        ' The DataView lists the charge IDs in insert order, so row indexes 0, 1 and 2 select
        ' SC0001, SC0002 and SC0003.
        Dim dtvCharges As New DataView(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [WMS_ServiceCharge] ORDER BY [ID]"))
        Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(7, typConnection, True)
        ' InvoiceLines and _DocumentID start as empty arrays, and the run grows them on this
        ' object rather than in the database. ConsolidateInv Yes marks the header as consolidated.
        Dim typInvoice As New cls_FMS_PreInvoiceHeader With {.CustID = 7, .ConsolidateInv = DBConnector.YesNoType.Yes, .InvoiceLines = {}, ._DocumentID = {}}

        ' The run takes the charges in turn until one fails.
        Assert.True(clsPreInvoice_ServiceCharge.SetPreInvoice_Consolidated(typDebtor, typInvoice, dtvCharges, 0, typConnection))
        Assert.True(clsPreInvoice_ServiceCharge.SetPreInvoice_Consolidated(typDebtor, typInvoice, dtvCharges, 1, typConnection))
        ' The skipped charge at index 1 must log nothing; only the failing charge at index 2 adds
        ' a message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.False(clsPreInvoice_ServiceCharge.SetPreInvoice_Consolidated(typDebtor, typInvoice, dtvCharges, 2, typConnection))
        Assert.Contains("clsPreInvoice_ServiceCharge_1", typConnection.chlHandler.GetMessageHistory())

        ' Only SC0001 is on the pre-invoice, which totals its 66.00.
        Dim typLine As cls_FMS_PreInvoiceLines = Assert.Single(typInvoice.InvoiceLines)
        Assert.Equal("SC0001", typLine.TextField1)
        Assert.Equal(2, typLine.InvoiceSublines.Length)
        ' The totals hold only SC0001's 66 and 6, so the failing charge left nothing on the
        ' header.
        Assert.Equal(66.0, typInvoice.TotalAmount)
        Assert.Equal(6.0, typInvoice.TotalTax)
        Assert.True(clsPreInvoice_ServiceCharge.UpdateServiceChargeFinancialStatus(typInvoice, typConnection, 0))
        ' The expected statuses follow the charge order: pre-invoiced for SC0001, which is on the
        ' invoice; 0 for the skipped SC0002; and still ready for the failed SC0003.
        Assert.Equal({lPreInvoicedID, 0L, lReadyID}, typConnection.dbcConnector.GetDataTable("SELECT [StatusID] FROM [WMS_ServiceCharge] ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' Builds a consolidated pre-invoice holding SC0007 and runs CreateInvoice on it. The test
    ''' expects one invoice numbered INV0001 with the pre-invoice's date and total, and its line and
    ''' two sublines copied. It also expects the charge to move to the invoiced status and point at
    ''' the new invoice, and the pre-invoice header to be deleted.
    ''' </summary>
    <Fact>
    Public Sub WarehouseInvoiceRunTurnsAPreInvoiceIntoANumberedInvoiceAndMarksItsChargesInvoiced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lReadyID, lPreInvoicedID As Long
        AddServiceChargeSetUp(typConnection, lReadyID, lPreInvoicedID)
        ' The invoiced status is the SERVICE_CHARGE_STATUS row whose NumField1 is 5, used below to
        ' check the charge after invoicing.
        Dim lInvoicedID As Long = clsParamVar.GetID(typConnection, "SERVICE_CHARGE_STATUS", 5, ManageParameters.ReturnTypes.NumField1)
        clsWMS_Variables.Initialise(typConnection)
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "INVOICE_RECORD_TYPE", 1, ManageParameters.ReturnTypes.NumField1)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        ' Warehouse 2 raises the debtors' admin fees (none is priced for this debtor).
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'ADMIN_FEE_WAREHOUSE', 2)"))
        ' The run type is found by its code 'WMS', and the same ID goes into the run and into the
        ' pre-invoice's NumField10.
        Dim lRunTypeID As Long = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "WMS").ID
        Assert.True(clsInvoiceRun.InsertFMS_InvoiceRun(New cls_FMS_InvoiceRun With {.RunNo = "RUN-4", .RunTypeID = lRunTypeID, .RunDate = #3/31/2026#, .FromDate = #3/1/2026#, .UpToDate = #3/31/2026#}, typConnection))
        Dim lRunID As Long = clsInvoiceRun.GetFMS_InvoiceRun(" WHERE [RunNo] = 'RUN-4'", typConnection).ID
        ' The header's totals are set directly to 60, 6 and 66, and the invoice is expected to
        ' carry the 66 total.
        Dim typPreInvoice As New cls_FMS_PreInvoiceHeader With {.CustID = 7, .CustCode = "D007", .CustName = "Acme Stores", .DateField1 = #3/31/2026#, .Type_InvCred = lInvoiceTypeID, .ConsolidateInv = DBConnector.YesNoType.Yes, .NumField10 = lRunTypeID, .SubTotal = 60, .TotalTax = 6, .TotalAmount = 66}
        Assert.True(clsPreInvoiceHeader.InsertFMS_PreInvoiceHeader(typPreInvoice, typConnection))
        Dim lPreInvoiceID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_PreInvoiceHeader]").Rows(0)(0))
        Dim lChargeID As Long = AddServiceCharge(typConnection, "SC0007", lReadyID, 60, {40D, 20D})
        Assert.True(clsPreInvoice_ServiceCharge.AddToConsolidatedPreInvoice(lChargeID, lPreInvoiceID, typConnection))

        ' The one cls_InvoiceInfo names the pre-invoice to invoice. The ProgressBar and Label are
        ' new controls on no form, passed to fill the call's parameters.
        Assert.True(clsInvoice.CreateInvoice(lRunID, #3/31/2026#, {New cls_InvoiceInfo With {.ID = lPreInvoiceID, .ConsolidateInv = DBConnector.YesNoType.Yes}}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim rowInvoice As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID], [InvoiceNo] FROM [FMS_InvoiceHeader]").Rows)
        ' INV0001 is the number expected for the first invoice in an empty invoice table.
        Assert.Equal("INV0001", CStr(rowInvoice("InvoiceNo")))
        Dim typInvoice As cls_FMS_InvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(CLng(rowInvoice("ID")), typConnection)
        Assert.Equal(#3/31/2026#, typInvoice.DateField1)
        Assert.Equal(66.0, typInvoice.TotalAmount)
        ' The line and sublines are counted by their parent IDs, so only rows attached to the new
        ' invoice are checked.
        Dim rowLine As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID], [TextField1] FROM [FMS_InvoiceLines] WHERE [InvoiceHeaderID] = " & typInvoice.ID).Rows)
        Assert.Equal("SC0007", CStr(rowLine("TextField1")))
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_InvoiceSubLines] WHERE [InvoiceLineID] = " & CLng(rowLine("ID"))).Rows.Count)
        ' The charge is invoiced on the new invoice, and the pre-invoice is gone.
        Dim rowCharge As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [StatusID], [InvoiceID] FROM [WMS_ServiceCharge]").Rows(0)
        Assert.Equal(lInvoicedID, CLng(rowCharge("StatusID")))
        Assert.Equal(typInvoice.ID, CLng(rowCharge("InvoiceID")))
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_PreInvoiceHeader]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Rolling back invoice 9 must find the documents named by that invoice's lines, not match on
    ''' raw IDs. Credit note 1 goes back to the ready status with InvoiceID 0, while consignment 1,
    ''' which has the same ID but sits on invoice 8, keeps its invoiced status and invoice.
    ''' </summary>
    <Fact>
    Public Sub RollingBackAConsignmentInvoiceReopensItsCreditNoteAndLeavesTheConsignmentOfTheSameID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The consignment's invoiced status is the CONSIGN_FIN_STATUS row whose NumField1 is 5.
        ' The ready status for credit notes is looked up through e_ConsignCreditStatus.
        Dim lInvoicedID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", 5, ManageParameters.ReturnTypes.NumField1)
        Dim lCreditReadyID As Long = clsParamVar.GetID(typConnection, "CONSIGNMENT_CREDIT_STATUS", e_ConsignCreditStatus.ReadyToInvoice, ManageParameters.ReturnTypes.NumField1)
        ' Consignment 1 sits on invoice 8; credit note 1 was billed on invoice 9, whose one line (NumField7 2) names it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [FinancialStatusID], [InvoiceID]) VALUES ('CN0001', " & lInvoicedID & ", 8)"))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_CNCredit] ([ConsignCreditNo], [StatusID], [InvoiceID]) VALUES ('CR0001', 0, 9)"))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceLines] ([InvoiceHeaderID], [LineID], [NumField1], [NumField7]) VALUES (9, 1, 1, 2)"))

        ' GetSQL_RollbackTMSDocumentStatus only builds the SQL. It is run here through ExecSQL,
        ' and the handler history is the failure message.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsInvoice.GetSQL_RollbackTMSDocumentStatus(9, typConnection)), typConnection.chlHandler.GetMessageHistory())

        Dim rowCredit As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [StatusID], [InvoiceID] FROM [TMS_CNCredit]").Rows(0)
        Assert.Equal({lCreditReadyID, 0L}, {CLng(rowCredit("StatusID")), CLng(rowCredit("InvoiceID"))})
        Dim rowConsignment As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [FinancialStatusID], [InvoiceID] FROM [TMS_Consignment]").Rows(0)
        Assert.Equal({lInvoicedID, 8L}, {CLng(rowConsignment("FinancialStatusID")), CLng(rowConsignment("InvoiceID"))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' One year-0 row is inserted directly, then two monthly rows go through
    ''' InsertAMS_Depreciation. The sum is expected to cover only the GL year 1 rows: book 20 + 20 =
    ''' 40, tax 25 + 25 = 50, and the later month's date as LastDeprDate.
    ''' </summary>
    <Fact>
    Public Sub AssetDepreciationIsRecordedWithItsTransactionAndSummedOverTheYears()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typAsset As New cls_AMS_Asset With {.ProductID = 1, .LocationID = 3, .PurchaseDate = #7/1/2025#, .PurchaseCost = 1200}
        ' The test relies on the insert filling typAsset.ID, which every later insert and query
        ' uses.
        Assert.True(clsAsset.InsertAMS_Asset(typAsset, typConnection))
        ' Two months of 20.00 book and 25.00 tax depreciation in GL year 1, and the initial amounts brought in (year 0), which the sum leaves out.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [AMS_Depreciation] ([AssetID], [DeprDate], [GLYearID], [BookDepr], [TaxDepr]) VALUES (@AssetID, '2025-12-31', 0, 300, 300)", New Hashtable From {{"@AssetID", typAsset.ID}}))
        For Each dteMonth In {#1/31/2026#, #2/28/2026#}
            ' GLPeriodID is taken from each month's number, so the two rows get periods 1 and 2.
            Assert.True(clsAssetDepreciation.InsertAMS_Depreciation(typAsset, New cls_AMS_Depreciation With {.AssetID = typAsset.ID, .TranDate = dteMonth, .DeprDate = dteMonth, .GLYearID = 1, .GLPeriodID = dteMonth.Month, .BookDepr = 20, .TaxDepr = 25}, typConnection))
        Next

        Dim typSum As cls_SumDepreciation = clsAssetDepreciation.Get_AMS_SumDepreciation(typAsset, typConnection)

        Assert.Equal(40.0, typSum.BookDeprAccum)
        Assert.Equal(50.0, typSum.TaxDeprAccum)
        Assert.Equal(#2/28/2026#, typSum.LastDeprDate)
        ' The check is expected to be True from the start of the second month and False from the
        ' start of the third, after the last depreciation row.
        Assert.True(clsAssetDepreciation.CheckAMS_HasDepreciation(typAsset.ID, #2/1/2026#, typConnection))
        Assert.False(clsAssetDepreciation.CheckAMS_HasDepreciation(typAsset.ID, #3/1/2026#, typConnection))
        ' The year-0 row that the sum leaves out is still found as the initial depreciation, with
        ' its 300 book amount.
        Assert.Equal(300.0, clsAssetDepreciation.CheckAMS_HasInitialDepreciation(typAsset.ID, typConnection).BookDepr)
        ' Each month's depreciation is an asset transaction of type 4, beside the purchase.
        Dim lDeprTypeID As Long = clsParamVar.GetClass(typConnection, "ASSET_TRANSACTION_TYPE", ManageParameters.ReturnTypes.Code, "4").ID
        ' Only the two rows written through InsertAMS_Depreciation produced transactions of this
        ' type; the initial row, inserted by plain SQL, made none.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [AMS_Transaction] WHERE [AssetID] = " & typAsset.ID & " AND [TypeID] = " & lDeprTypeID).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A one-period GL year and a 365.00 asset depreciated over the calendar year are given to
    ''' CalculateBulkAsset. It is expected to report one asset done and write one row of 31.00 book
    ''' and 31.00 tax: 365 over 365 days is 1.00 a day, times the period's 31 days. The row is dated
    ''' at the period end and tied to the period.
    ''' </summary>
    <Fact>
    Public Sub BulkDepreciationWritesOffAStraightLineAssetByTheDaysOfThePeriod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typPeriod As New cls_FMS_GL_Calendar With {.GLPeriod = "202601", .PeriodStartDate = #1/1/2026#, .PeriodEndDate = #1/31/2026#, .PeriodName = "January", .PeriodShortName = "Jan"}
        Assert.True(clsGL_Year.InsertFMS_GL_Year(New cls_FMS_GL_Year With {.Name = "2026", .StartDate = #1/1/2026#, .EndDate = #12/31/2026#, .NoOfPeriods = 12}, typConnection))
        ' Identity gives the year's ID, which must be set on the period before the period is
        ' inserted; the period's own ID is read the same way afterwards.
        typPeriod.YearID = typConnection.dbcConnector.Identity()
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(typPeriod, typConnection))
        typPeriod.ID = typConnection.dbcConnector.Identity()
        ' A 365.00 asset written off straight line over 2026, nothing depreciated yet.
        Dim typAsset As New cls_AMS_Asset With {.ProductID = 1, .LocationID = 3, .PurchaseDate = #1/1/2026#, .PurchaseCost = 365}
        Assert.True(clsAsset.InsertAMS_Asset(typAsset, typConnection))
        ' The DataTable copies, by name and type, the columns the bulk run reads. Rows.Add fills
        ' them by position, so the order of these Add loops decides where each value below lands.
        Dim dtlAssets As New DataTable
        For Each sColumn As String In {"ID", "ProductID", "LocationID", "DepartmentID", "GLLocationID", "BookDeprMethodID", "TaxDeprMethodID", "InitialDeprID", "BookMethod", "TaxMethod"}
            dtlAssets.Columns.Add(sColumn, GetType(Long))
        Next
        For Each sColumn As String In {"PurchaseCost", "ResidualValue", "BookDeprRate", "BookDeprInitial", "BookDeprYTDInitial", "TaxDeprRate", "TaxDeprInitial", "TaxDeprYTDInitial", "BookDeprTotal", "BookDeprYTDTotal", "TaxDeprTotal", "TaxDeprYTDTotal"}
            dtlAssets.Columns.Add(sColumn, GetType(Double))
        Next
        For Each sColumn As String In {"PurchaseDate", "BookDeprStartDate", "BookDeprEndDate", "TaxDeprStartDate", "TaxDeprEndDate", "InitialDeprDate", "LastDeprDate"}
            dtlAssets.Columns.Add(sColumn, GetType(Date))
        Next
        For Each sColumn As String In {"HasDepreciation", "BookManual", "TaxManual"}
            dtlAssets.Columns.Add(sColumn, GetType(Boolean))
        Next
        dtlAssets.Columns.Add("AssetNo", GetType(String))
        ' In order: asset ID, product 1, location 3, zero department, GL location and method IDs,
        ' and BookMethod and TaxMethod 1. Then cost 365, residual 0, book and tax rates of 100,
        ' and zero initial and to-date amounts. Then the dates: purchase and start dates at the
        ' year's start, end dates at its end, no initial date, and LastDeprDate equal to the
        ' purchase date. Then three False flags and the asset number.
        dtlAssets.Rows.Add(typAsset.ID, 1, 3, 0, 0, 0, 0, 0, 1, 1, 365, 0, 100, 0, 0, 100, 0, 0, 0, 0, 0, 0,
                           #1/1/2026#, #1/1/2026#, #12/31/2026#, #1/1/2026#, #12/31/2026#, DBNull.Value, #1/1/2026#, False, False, False, typAsset.AssetNo)

        Assert.Equal(1, New clsCalculateDepreciation().CalculateBulkAsset(New DataView(dtlAssets), typPeriod, typConnection))

        ' 1.00 a day for January's 31 days, in book and tax.
        Dim rowDepr As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [BookDepr], [TaxDepr], [DeprDate], [GLPeriodID] FROM [AMS_Depreciation] WHERE [AssetID] = " & typAsset.ID).Rows)
        Assert.Equal(31D, CDec(rowDepr("BookDepr")))
        Assert.Equal(31D, CDec(rowDepr("TaxDepr")))
        Assert.Equal(#1/31/2026#, CDate(rowDepr("DeprDate")))
        ' The row's GLPeriodID must be the ID the calendar insert produced, not a period number.
        Assert.Equal(typPeriod.ID, CLng(rowDepr("GLPeriodID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
