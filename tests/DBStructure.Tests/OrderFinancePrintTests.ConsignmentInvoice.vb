' Checks that a consignment invoice prints end to end. A consignment and an invoice are saved, and
' the invoice's one line points at the consignment through TextField1 and NumField1. A charge
' subline is then added by SQL, and the preview markup must show the invoice number, the
' consignment number, the quantity with its unit and the formatted amount. The batch run then
' answers the printer dialog with OK. It must open only the Print dialog, leave an
' InvalidPrinterException in the shared ErrorException and log nothing.
Partial Class OrderFinancePrintTests

    <Fact>
    Public Sub ConsignmentInvoiceIsPreviewedAndABatchIsSentToThePrinterChosen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", .Consignment_Date = #3/9/2026#, ._UseSuppliedConsignmentNo = True, .ReceiverName = "Bolt Traders"}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/10/2026#, .InvoiceDistributions = {},
                                                          .InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .LineID = 1, .Notes = "Freight", .TextField1 = "CN000001", .NumField1 = typConsignment.ID}}}
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        ' A consignment invoice line prints its charges from its sublines (SaveInvoice saves none; a pre-invoice's are copied).
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceSublines] ([InvoiceLineID], [LineID], [TextField2], [NumField1], [NumField3]) SELECT [ID], 1, 'Cartons', 100, 2 FROM [FMS_InvoiceLines]"))

        Dim sMarkup As String = RunPrint(typConnection, Sub() clsDebtorInvoicePrinting.ConsignmentInvoice.PrintInvoice(typInvoice.ID, typConnection))

        Assert.Contains(">INV0001<", sMarkup)
        Assert.Contains(">CN000001<", sMarkup)
        Assert.Contains(">2 Cartons<", sMarkup)
        ' The expected amount goes through the connection's own FormatNumber with "Currency", so
        ' the check holds whatever currency format that processor uses.
        Assert.Contains(">" & typConnection.mlpProcessor.FormatNumber(100.0, "Currency") & "<", sMarkup)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The batch asks for the printer once; with OK the invoice (not of the detailed type, code 1) goes to a printer this machine lacks.
        TestDatabase.AddParam(typConnection, "INVOICE_TYPE", "1", 0)
        Dim lstShown As New List(Of String)
        RunPrint(typConnection, Sub() clsDebtorInvoicePrinting.ConsignmentInvoice.PrintBatchInvoices(New Dictionary(Of Long, String) From {{typInvoice.ID, "INV0001"}}, New Windows.Forms.ProgressBar, New Windows.Forms.Label, typConnection),
                 lstShown, Windows.Forms.DialogResult.OK)
        Assert.Equal({"Print"}, lstShown)
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
