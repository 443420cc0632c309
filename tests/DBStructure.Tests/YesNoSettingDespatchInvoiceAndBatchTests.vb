''' <summary>Yes/No client preferences (DefaultID = the chosen YESNO row's ID) set to Yes, as the jobs that read them run: a pallet load despatched, a stock order receipt, a creditor invoice imported, a batch completed.</summary>
Public Class YesNoSettingDespatchInvoiceAndBatchTests

    ''' <summary>
    ''' All three preferences are set to Yes before the load is saved, so one despatch checks
    ''' negative stock, tax taken from the inclusive price and the docket flag together.
    ''' </summary>
    <Fact>
    Public Sub PalletLoadDespatchedWithTheSettingsYesGoesBelowZeroTaxesTheInclusivePriceAndPrintsItsDocket()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ProductTests.AddPreference(typConnection, "WMS_GEN_DEFAULTS", "ALLOW_NEGATIVE", clsYesNoVar.Yes(typConnection))
        ProductTests.AddPreference(typConnection, "SALES_ORDER_PRICING", "CALC_GST_BEFORE_APPLY_QTY", clsYesNoVar.Yes(typConnection))
        ProductTests.AddPreference(typConnection, "PDA_WAREHOUSING", "PRINT_DESPATCH_DOCKET", clsYesNoVar.Yes(typConnection))
        ' Both variables are filled by SeedStockInBin and used below to build the order and to
        ' locate the batch bin.
        Dim lCartonID, lBatchBinID As Long
        ' 24 in the bin; a pallet of 60 (5 cartons at 2.75 with tax of 10%) goes out on the load.
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 24, lCartonID, lBatchBinID)
        Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5)
        ' Every order line gets the same price and rate. 5 × 2.75 = 13.75 inclusive, and taking
        ' 10% tax out of it gives 13.75 / 1.1 = 12.50 subtotal plus 1.25 tax, the figures the
        ' totals assertion expects.
        Assert.True(dbc.ExecSQL("UPDATE [SalesOrderLine] SET [UnitPriceInclTax] = 2.75, [TaxRate] = 10"))
        ' The package's bin is copied from the seeded batch bin row, so the despatch draws on that
        ' stock.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [WarehouseID], [BinLocationID]) SELECT 'P1', 4, [BinLocationID] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID))
        Dim lPackageID As Long = dbc.Identity
        ' Sixty units are packed against 24 on hand, so the despatch leaves 24 − 60 = −36.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_PackageLine] ([PackageID], [ProductID], [Quantity]) VALUES (@Package, @Product, 60)", New Hashtable From {{"@Package", lPackageID}, {"@Product", lProductID}}))
        ' A print format is stored under the despatch docket's format name, so the despatch has a
        ' report to print. Its SQL selects the order number that the header label shows.
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = clsSalesOrderPickSlip.DespatchDocketFormat, .LastUpdated = Now,
            .Report = "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""><LABEL X=""10"" Y=""5"" WIDTH=""190"" HEIGHT=""6"">Docket %OrderNo%</LABEL></HEADER><FOOTER HEIGHT=""10""/></REPORT>",
            .SQL_Statement = "<|START|=Table>SELECT [OrderNo] FROM [SalesOrder] WHERE [ID] = %SalesOrderID%<|END|>"}, typConnection))
        ' PrintPreview's shared error settings are changed before the save, which prints the
        ' docket. The stored exception is reset again afterwards so later tests start clear.
        Print_Preview.PrintPreview.SuppressErrors = True
        Print_Preview.PrintPreview.ErrorException = Nothing
        ' The load is inserted with no pallets and then read back, so the update works on the
        ' stored row.
        Dim lLoadID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [WMS_PalletLoad] ([LoadNo], [EnteredDate], [NumPallets]) VALUES ('PL00001', @p0, 0)", #7/2/2026#)
        Dim typLoad As cls_WMS_PalletLoad = clsPalletLoad.GetWMS_PalletLoad(lLoadID, typConnection)
        ' The line ties the package to both the order line and the order, with _SalesOrderID set
        ' directly rather than read.
        typLoad.PalletLines.Add(New cls_WMS_PalletLoadLine With {.PalletLoadID = lLoadID, .PackageID = lPackageID, .SalesOrderLineID = typOrder.SalesOrderLines(0).ID, ._SalesOrderID = typOrder.ID})
        ' Only with _IsDespatch set does this update move stock and print, which the asserts below
        ' depend on.
        typLoad._IsDespatch = True

        ' New, unshown controls stand in for progress display. The message history serves as the
        ' failure message, so a failing save shows the logged errors.
        Assert.True(clsPalletLoad.UpdateWMS_PalletLoad(typLoad, New Windows.Forms.ProgressBar, New Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal("-36", TransportManifestJobsTests.Rows(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID))
        ' Rows joins the columns with "|": subtotal 12.5, tax 1.25, total 13.75, and
        ' DespatchDockedPrinted 1 from the docket print.
        Assert.Equal("12.5|1.25|13.75|1", TransportManifestJobsTests.Rows(typConnection, "SELECT [SubTotal], [Tax], [TotalAmount], [DespatchDockedPrinted] FROM [SalesOrder]"))
        Print_Preview.PrintPreview.ErrorException = Nothing
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReducedStockOrderReceiptMayTakeABinBelowZeroWhenNegativeStockIsAllowed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ProductTests.AddPreference(typConnection, "WMS_GEN_DEFAULTS", "ALLOW_NEGATIVE", clsYesNoVar.Yes(typConnection))
        Dim lProductID As Long
        ' The unit converts at 12 per carton, which the quantities below match: 3 × 12 = 36 and 1
        ' × 12 = 12.
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        ' No stock is seeded in this bin, so the receipt's change is the only quantity posted
        ' there.
        Dim lBinID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')")
        ' A receipt of 3 cartons (36) edited down to 1 (12) after the bin was emptied: -24 is posted.
        Dim typOrig As New cls_StockOrderBatchDetail With {.SerialBatch = "B1", .BinLocationID = lBinID, .QtyReceived = 3, .SOHQtyReceived = 36}
        Dim typLine As New cls_StockOrderLine With {.ProductID = lProductID, .ProductUOMID = lUOMID}
        ' The edited line keeps the original quantity and original batch line, so the posting is
        ' the difference: 12 − 36 = −24.
        typLine.BatchDetailLines.Add(New cls_StockOrderBatchDetail With {.SerialBatch = "B1", .BinLocationID = lBinID, .QtyReceived = 1, .SOHQtyReceived = 12, ._OrigQtyReceived = 3, ._OrigBatchLine = typOrig})
        Dim typOrder As New cls_StockOrder With {.PrincipalID = 3, .WarehouseID = 1, .ReceiptDate = Today, .StockOrderLines = {typLine}}

        Assert.True(clsStockOrderBatchDetail.CreateTransactions(typOrder, 0, True, typConnection))

        ' The result is below zero because the bin started empty, the case that ALLOW_NEGATIVE
        ' permits.
        Assert.Equal("-24", TransportManifestJobsTests.Rows(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lBinID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorInvoiceImportedWithTheSettingsYesKeepsTheNumberAsReferenceAndTakesTaxOutOfTheInclusiveAmount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ProductTests.AddPreference(typConnection, "CREDITOR_INVOICE", "SHOW_TAXINCLUSIVE", clsYesNoVar.Yes(typConnection))
        ' A second preference of the same group (AddPreference would add the group again).
        TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_FIELDS", "AUTO_CREDITORINVOICENO", 0)
        ' The row joins the existing CREDITOR_INVOICE group by its Param and Code, with DefaultID
        ' set to Yes's ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) SELECT [ID], 'AUTO_CREDITORINVOICENO', @Yes FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'CREDITOR_INVOICE'", New Hashtable From {{"@Yes", clsYesNoVar.Yes(typConnection)}}))
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Creditor] ([Code], [Name]) VALUES ('ACME', 'Acme')")
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('HO', 'Head office')")
        Dim lAccountID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_Account] ([AccountName]) VALUES ('Freight')")
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_GL_Account] ([GL_AccountNo], [AccountID]) VALUES ('6100', @p0)", lAccountID)
        ' The GST rate of 10 is what takes tax out of the inclusive amount: 110 / 1.1 = 100.
        TestDatabase.AddParam(typConnection, "TAX", "GST", 10)
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, 1)
        ' A unique temp name keeps repeated or parallel runs from sharing the file, which is
        ' deleted after the import.
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "YesNoSettingMore-" & Guid.NewGuid().ToString("N") & ".csv")
        ' Gross, Nett, Tax and Line Amount are all 0, so only the Tax Incl Amount of 110 carries
        ' the value.
        IO.File.WriteAllText(sFile, "CR Code,Creditor,Invoice No,Invoice Date,Due Date,Gross,Nett,Tax,Location,Account No,Account Name,Description,Tax Incl Amount,Tax Code,Line Amount" & vbCrLf &
                                    "ACME,Acme,INV-7,01/07/2026,31/07/2026,0,0,0,HO,6100,Freight,Carriage,110,GST,0" & vbCrLf)
        Dim typInvoice As cls_FMS_CreditorInvoice

        ' The import runs in a fixed order: load the file, fill a grid, process the grid's view,
        ' then save. Only after saving is ImportedClass read.
        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.CreditorInvoice, typConnection)
            Assert.True(objImport.LoadInputFile(sFile))
            Dim grdImported As New ICSGrid.XtraDBGrid
            objImport.DisplayInGrid(grdImported)
            Assert.True(objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView)))
            Assert.True(objImport.SaveImportedTable(True))
            typInvoice = CType(objImport.ImportedClass, cls_FMS_CreditorInvoice)
        End Using
        IO.File.Delete(sFile)

        ' With AUTO_CREDITORINVOICENO at Yes, the file's number lands in InvoiceRef and InvoiceNo
        ' stays empty, giving "|INV-7".
        Assert.Equal("|INV-7", typInvoice.InvoiceNo & "|" & typInvoice.InvoiceRef)
        ' The distribution keeps 110 as its inclusive amount and 100 once the 10% tax is taken
        ' out.
        Assert.Equal({100D, 110D}, {CDec(typInvoice.InvoiceDistributions(0).Amount), CDec(typInvoice.InvoiceDistributions(0).TaxInclAmount)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CompletedBatchIsDatedByItsCompletionWhenTheSettingIsYes()
        ' clsBatchCard keeps the BATCH_CARD preferences it first reads for the process; the group itself is in the schema.
        Dim fldDefault As Reflection.FieldInfo = GetType(clsBatchCard).GetField("_typDefault", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' Clearing the cached field makes clsBatchCard read this database's preferences, including
        ' the POPULATE_MFG_DATE row added below.
        fldDefault.SetValue(Nothing, Nothing)
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The field name is registered as a parameter before a preference row uses it.
        TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_FIELDS", "POPULATE_MFG_DATE", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) SELECT [ID], 'POPULATE_MFG_DATE', @Yes FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'BATCH_CARD'", New Hashtable From {{"@Yes", clsYesNoVar.Yes(typConnection)}}))
        ' A rule of its own ID (rules are kept by ID for the process): the made date is entered.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField3]) VALUES (960031, 'PROD_TRACEABILITY', 'MADE', 'Made date', @Yes)", New Hashtable From {{"@Yes", clsYesNoVar.Yes(typConnection)}}))
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        ' Only the paint product gets the made-date rule, so only its finished batch is expected
        ' to carry a manufacturing date.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [TraceabilityID] = 960031 WHERE [ID] = " & lPaint))
        Dim lBinID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (3, 'A-01', 'Aisle A')")
        For Each lProductID As Long In {lPaint, lResin}
            ' Each product has 500 on hand in warehouse 3, more than the 36 of resin the batch
            ' line uses.
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (-1, @p0, 3, @p1, 500)", lProductID, lBinID)
        Next
        ' _IsCompletion makes the insert also post the completion lines, which creates the
        ' finished batch checked below.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 60, .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)), .WarehouseID = 3,
                                                   .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#, .BatchProcLines = {}, ._IsCompletion = True}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 36, .MixName = "Mix", ._SOHConvQty = 1}}
        ' The completion is at 10:00, yet the expected MfgDate below is that day with no time
        ' part.
        typCard.CompletionLines = {New cls_FML_BatchCardCompletion With {.ProductID = lPaint, .WarehouseID = 3, .EstimatedQty = 60, .ActualQty = 60, .CompletionDate = #1/6/2027 10:00:00 AM#, .SerialBatch = "B0001", ._TraceabilityID = 960031}}

        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True), typConnection.chlHandler.GetMessageHistory())

        ' The cache is cleared again so later tests don't keep this database's BATCH_CARD
        ' preferences.
        fldDefault.SetValue(Nothing, Nothing)
        ' The finished batch is dated by the day it was completed.
        Assert.Equal(#1/6/2027#, CDate(typConnection.dbcConnector.GetDataTable("SELECT [MfgDate] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = " & lPaint).Rows.Cast(Of DataRow).Single()(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
