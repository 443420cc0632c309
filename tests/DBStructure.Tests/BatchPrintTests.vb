Imports DBConnector
Imports System.IO

''' <summary>Manufacturing's printouts: batch card labels and the forms batch, on the stand-in database.</summary>
Public Class BatchPrintTests

    <Fact>
    Public Sub BatchCardLabelsPrintOnePageACompletion()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PAINT', 'White paint')"))
        Dim lPaint As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCard] ([BatchNumber], [ProductID], [Quantity]) VALUES ('B0001', @ProductID, 200)", New Hashtable From {{"@ProductID", lPaint}}))
        Dim lCardID As Long = dbc.Identity
        For Each sLot As String In {"L1", "L2"}
            Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [ActualQty], [SerialBatch], [CompletionDate]) VALUES (@CardID, @ProductID, 100, @Lot, '2027-01-06T10:00:00')",
                                    New Hashtable From {{"@CardID", lCardID}, {"@ProductID", lPaint}, {"@Lot", sLot}}))
        Next
        ' The label layout and its data: one label a completion of the card.
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = "BatchCardLabels", .LastUpdated = Now,
            .Report = "<REPORT WIDTH=""100"" HEIGHT=""50""><HEADER HEIGHT=""40""><LABEL X=""5"" Y=""5"" WIDTH=""90"" HEIGHT=""6"">%ProductCode% %BatchNumber% %SerialBatch% %ActualQty%</LABEL></HEADER><FOOTER HEIGHT=""5""/></REPORT>",
            .SQL_Statement = "<|START|=Table>SELECT P.[Code] AS ProductCode, P.[LongDescription] AS ProductDesc, P.[Code] AS Barcode, BC.[BatchNumber], FML_BatchCardCompletion.[SerialBatch], FML_BatchCardCompletion.[UseByDate], FML_BatchCardCompletion.[MfgDate], FML_BatchCardCompletion.[ActualQty], P.[TraceabilityID] FROM [FML_BatchCardCompletion] INNER JOIN [FML_BatchCard] BC ON BC.[ID] = FML_BatchCardCompletion.[BatchCardID] INNER JOIN [Product] P ON P.[ID] = FML_BatchCardCompletion.[ProductID] WHERE FML_BatchCardCompletion.[BatchCardID] = %BatchCardID% %WhereCondition%<|END|>"}, typConnection))
        Dim bPreviewShown As Boolean
        Dim sMarkup As String = AreaPrintTests.PreviewMarkup(typConnection, Sub() clsBatchCardLabelPrint.PrintBatchCardLabels(lCardID, typConnection, bSuppressErrors:=True), bPreviewShown)

        ' One label a completion, each with the card's number and the completion's lot.
        Dim sPages() As String = sMarkup.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sPages.Length)
        Assert.Contains("PAINT B0001 L1", sPages(0))
        Assert.Contains("PAINT B0001 L2", sPages(1))
        Assert.True(bPreviewShown)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardLabelsAheadOfCompletionAreMadeFromTheCard()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lLitre As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "L", 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PAINT', 'White paint')"))
        Dim lPaint As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 1)", New Hashtable From {{"@ProductID", lPaint}, {"@UOMID", lLitre}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('RESIN', 'Resin')"))
        Dim lResin As Long = dbc.Identity
        TestDatabase.AddAutoNumber(typConnection, "BATCH_CARD", "FML_BatchCard", "BatchNumber", "B")
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .UOMID = lLitre, .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)),
                                                   .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .ScheduledEndDate = #1/6/2027 4:00:00 PM#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))
        Dim lCardID As Long = typCard.ID
        ' The sheet's layout and data, with the allergens column; the card has no completions yet.
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = "BatchCardSheets", .LastUpdated = Now,
            .Report = "<REPORT WIDTH=""100"" HEIGHT=""50""><HEADER HEIGHT=""40""><LABEL X=""5"" Y=""5"" WIDTH=""90"" HEIGHT=""6"">%ProductCode% %BatchNumber% %ActualQty% %UOMCode% [%Allergens%]</LABEL></HEADER><FOOTER HEIGHT=""5""/></REPORT>",
            .SQL_Statement = "<|START|=Table>SELECT P.[Code] AS ProductCode, P.[LongDescription] AS ProductDesc, P.[Code] AS Barcode, BC.[BatchNumber], '' AS UOMCode, FML_BatchCardCompletion.[SerialBatch], FML_BatchCardCompletion.[UseByDate], FML_BatchCardCompletion.[MfgDate], FML_BatchCardCompletion.[ActualQty], P.[TraceabilityID], '' AS Allergens FROM [FML_BatchCardCompletion] INNER JOIN [FML_BatchCard] BC ON BC.[ID] = FML_BatchCardCompletion.[BatchCardID] INNER JOIN [Product] P ON P.[ID] = FML_BatchCardCompletion.[ProductID] WHERE FML_BatchCardCompletion.[BatchCardID] = %BatchCardID% %WhereCondition%<|END|>"}, typConnection))

        Dim bPreviewShown As Boolean
        Dim sMarkup As String = AreaPrintTests.PreviewMarkup(typConnection, Sub() clsBatchCardLabelPrint.PrintBatchCardSheets(lCardID, typConnection, iNumLabels:=2, bSuppressErrors:=True), bPreviewShown)

        ' Two sheets, each with the card's product, number, planned quantity and unit; the product has no allergens.
        Dim sPages() As String = sMarkup.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sPages.Length)
        Assert.All(sPages, Sub(sPage) Assert.Contains("PAINT B0001 200.00 L []", sPage))
        Assert.True(bPreviewShown)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormsBatchOfManualInvoicesWithoutAFormPrintsEachToPdf()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim dicInvoices As New Dictionary(Of Long, String)
        For Each sInvoiceNo As String In {"INV0001", "INV0002"}
            Assert.True(dbc.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [Type_InvCred]) VALUES (@No, 0)", New Hashtable From {{"@No", sInvoiceNo}}))
            ' The caller names each file: the invoice number, and the debtor after the second separator.
            dicInvoices.Add(dbc.Identity, sInvoiceNo & Chr(1) & "" & Chr(1) & "ACME")
        Next
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "BatchPrintTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        Dim typBatch As New clsICSForms.BatchVariables With {.OutputDestination = enumICSFormsOutputDestination.SaveToPDF, .PDFOutputFolder = sFolder}
        For Each lInvoiceID As Long In dicInvoices.Keys
            typBatch.BatchItems.Add(New clsICSForms.BatchItem With {.ReportItem = enumICSFormsReportItem.Fin_DebtorManualInvoice, .Criteria = New Hashtable From {{"InvoiceID", lInvoiceID}}})
        Next
        ' No designed form is set up, so the invoices go to the manual invoice printout, to PDF in the folder.
        typBatch.SetLegacyArguments(typConnection, dicInvoices, True, sFolder)

        ' Nothing went through a designed form, so the batch reports no form printed.
        Assert.False(clsICSForms_Batch.Print(typBatch, typConnection, New Windows.Forms.ProgressBar, New Windows.Forms.Label, Nothing))

        Assert.Equal({"INV0001 - ACME.PDF", "INV0002 - ACME.PDF"}, Directory.GetFiles(sFolder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray)
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "INV0001 - ACME.PDF")(0), 150, 10, 55, 6))
        Assert.Equal(2, CInt(dbc.GetDataSet("SELECT COUNT(*) FROM [FMS_InvoiceHeader] WHERE [InvoicePrintedFlag] = 1").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
