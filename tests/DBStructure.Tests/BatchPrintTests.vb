' Tests manufacturing and forms printing by first seeding rows straight through the connector's
' SQL, taking each new key from Identity, and then running the print routine. Label and sheet
' printing run inside PreviewPages, which hands back the rendered pages as bitmaps and fills a
' markup string that is split into pages on the PAGE marker. The forms batch writes PDFs into a
' folder made for the run, which is checked and then deleted. The last test points a forms report
' item's next item at itself and expects the printout to fall back to the legacy format with a
' message.
Imports DBConnector
Imports System.IO

''' <summary>Manufacturing's printouts: batch card labels and the forms batch, on the stand-in database.</summary>
Public Class BatchPrintTests

    <Fact>
    Public Sub BatchCardLabelsPrintOnePageACompletion()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PAINT', 'White paint')"))
        ' Identity is read straight after each insert, before the next one, because it gives the
        ' key of the most recent new row.
        Dim lPaint As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCard] ([BatchNumber], [ProductID], [Quantity]) VALUES ('B0001', @ProductID, 200)", New Hashtable From {{"@ProductID", lPaint}}))
        Dim lCardID As Long = dbc.Identity
        For Each sLot As String In {"L1", "L2"}
            ' Two completions of 100 each, with lots L1 and L2, so the label print should make two
            ' pages.
            Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [ActualQty], [SerialBatch], [CompletionDate]) VALUES (@CardID, @ProductID, 100, @Lot, '2027-01-06T10:00:00')",
                                    New Hashtable From {{"@CardID", lCardID}, {"@ProductID", lPaint}, {"@Lot", sLot}}))
        Next
        Dim sMarkup As String = Nothing
        ' sMarkup starts as Nothing and comes back from PreviewPages filled with the markup of
        ' every page.
        Dim lstLabels As List(Of Drawing.Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsBatchCardLabelPrint.PrintBatchCardLabels(lCardID, typConnection, bSuppressErrors:=True), sMarkup, 100, 50)

        ' One label a completion (the shipped layout), each with the card's number and the completion's lot.
        Dim sPages() As String = sMarkup.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sPages.Length)
        Assert.All(sPages, Sub(sPage) Assert.Contains(">B0001<", sPage))
        Assert.DoesNotContain("%", sMarkup)
        Assert.Contains(">PAINT White paint<", sPages(0))
        ' The lot and the completed quantity print together, and the first page belongs to the
        ' first completion inserted.
        Assert.Contains(">L1 100", sPages(0))
        Assert.Contains(">L2 100", sPages(1))
        Assert.Equal(2, lstLabels.Count)
        Assert.All(lstLabels, Sub(bmpLabel) Assert.True(PrintedPage.HasInk(bmpLabel, 5, 4, 40, 4, 100)))
        ' Besides giving the expected pages, the preview must end with no stored exception.
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardLabelsAheadOfCompletionAreMadeFromTheCard()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Adds the unit L and returns its ID. The ProdAltUOM row below, with conversion 1, gives
        ' the product that unit.
        Dim lLitre As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "L", 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PAINT', 'White paint')"))
        Dim lPaint As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 1)", New Hashtable From {{"@ProductID", lPaint}, {"@UOMID", lLitre}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('RESIN', 'Resin')"))
        Dim lResin As Long = dbc.Identity
        ' The Entered status is looked up through the status variable and converted to a Long ID
        ' for the card.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .UOMID = lLitre, .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)),
                                                   .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .ScheduledEndDate = #1/6/2027 4:00:00 PM#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        ' The process lines are set to an empty array rather than left unset.
        typCard.BatchProcLines = {}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))
        ' The insert fills in typCard.ID. The card's number is never set here, yet the sheets show
        ' B0001.
        Dim lCardID As Long = typCard.ID
        ' The card has no completions yet.
        Dim sMarkup As String = Nothing
        ' With no completions to go by, iNumLabels sets the page count: two asked for, two sheets
        ' made.
        Dim lstSheets As List(Of Drawing.Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsBatchCardLabelPrint.PrintBatchCardSheets(lCardID, typConnection, iNumLabels:=2, bSuppressErrors:=True), sMarkup)

        ' Two sheets (the shipped layout), each with the card's number, product, planned quantity and unit; the product has no allergens.
        Dim sPages() As String = sMarkup.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sPages.Length)
        Assert.All(sPages, Sub(sPage) Assert.Contains(">B0001<", sPage))
        Assert.All(sPages, Sub(sPage) Assert.Contains(">PAINT White paint<", sPage))
        ' The planned 200 prints with two decimals and then the unit code, as 200.00 L.
        Assert.All(sPages, Sub(sPage) Assert.Contains(" 200.00 L<", sPage))
        Assert.All(sPages, Sub(sPage) Assert.Contains("Y=""42""></LABEL>", sPage))
        Assert.All(lstSheets, Sub(bmpSheet) Assert.True(PrintedPage.HasInk(bmpSheet, 10, 10, 60, 6)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormsBatchOfManualInvoicesWithoutAFormPrintsEachToPdf()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Maps each new invoice ID to the naming text that SetLegacyArguments receives.
        Dim dicInvoices As New Dictionary(Of Long, String)
        For Each sInvoiceNo As String In {"INV0001", "INV0002"}
            Assert.True(dbc.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [Type_InvCred]) VALUES (@No, 0)", New Hashtable From {{"@No", sInvoiceNo}}))
            ' The caller names each file: the invoice number, and the debtor after the second separator.
            dicInvoices.Add(dbc.Identity, sInvoiceNo & Chr(1) & "" & Chr(1) & "ACME")
        Next
        ' A GUID in N format makes the folder unique to this run. The trailing separator lets file
        ' names be joined on by plain concatenation, as done further down.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "BatchPrintTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        Dim typBatch As New clsICSForms.BatchVariables With {.OutputDestination = enumICSFormsOutputDestination.SaveToPDF, .PDFOutputFolder = sFolder}
        For Each lInvoiceID As Long In dicInvoices.Keys
            ' Each invoice becomes one batch item of the manual invoice report item, chosen by its
            ' InvoiceID criterion.
            typBatch.BatchItems.Add(New clsICSForms.BatchItem With {.ReportItem = enumICSFormsReportItem.Fin_DebtorManualInvoice, .Criteria = New Hashtable From {{"InvoiceID", lInvoiceID}}})
        Next
        ' No designed form is set up, so the invoices go to the manual invoice printout, to PDF in the folder.
        typBatch.SetLegacyArguments(typConnection, dicInvoices, True, sFolder)

        ' Nothing went through a designed form, so the batch reports no form printed.
        Assert.False(clsICSForms_Batch.Print(typBatch, typConnection, New Windows.Forms.ProgressBar, New Windows.Forms.Label, Nothing))

        ' Each file is named as number, space, dash, space, debtor, with a capital .PDF extension.
        ' The names are sorted because GetFiles promises no order.
        Assert.Equal({"INV0001 - ACME.PDF", "INV0002 - ACME.PDF"}, Directory.GetFiles(sFolder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray)
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "INV0001 - ACME.PDF")(0), 150, 10, 55, 6))
        ' Printing to PDF must also set InvoicePrintedFlag on both invoice headers.
        Assert.Equal(2, CInt(dbc.GetDataSet("SELECT COUNT(*) FROM [FMS_InvoiceHeader] WHERE [InvoicePrintedFlag] = 1").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Removes the folder together with the PDFs in it.
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>A forms report item set up to be followed by itself is refused when its printout is set up, so it is not appended to itself without end.</summary>
    <Fact>
    Public Sub AFormsReportItemFollowedByItselfIsRefused()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Setting NumField4 to the row's own ID makes the manual invoice item its own next item.
        ' Its Param row is found by the enum value stored in NumField1.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField4] = [ID] WHERE [Param] = 'ICS_FORMS_REPORT_ITEM' AND [NumField1] = @Item", New Hashtable From {{"@Item", CInt(enumICSFormsReportItem.Fin_DebtorManualInvoice)}}))

        Using frmInvoice As New clsICSForms(typConnection, enumICSFormsReportItem.Fin_DebtorManualInvoice)
            ' Building the object is enough: the refused setup leaves the report on the legacy
            ' format, and Using disposes of it.
            Assert.Equal(enumICSFormsReportFormat.Legacy, frmInvoice.ReportFormat)
        End Using

        Assert.Contains("The next report item cannot be the same as this report item", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
