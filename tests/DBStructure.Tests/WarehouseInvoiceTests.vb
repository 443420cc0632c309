''' <summary>The warehouse invoice print on the stand-in database: to PDF, and its labels in English where no translation is held.</summary>
Public Class WarehouseInvoiceTests

    ''' <summary>A saved warehouse invoice of one line (its print layout is the one db/schema.sql ships).</summary>
    Private Shared Function SavedInvoice(ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceHeader
        ' The printing reads dates through the handler's multilingual processor, which the suite's programs set.
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/10/2026#, .SubTotal = 100, .TotalTax = 10, .TotalAmount = 110, .ExchangeRate = 1}
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 2, .Amount = 50, .LineID = 1, .Notes = "Pallet storage"}}
        typInvoice.InvoiceDistributions = {}
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection), typConnection.chlHandler.GetMessageHistory())
        Return typInvoice
    End Function

    <Fact>
    Public Sub AWarehouseInvoicePrintsToPdf()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInvoice As cls_FMS_InvoiceHeader = SavedInvoice(typConnection)
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)

        Assert.True(clsWMS_InvoicePrint.PrintInvoiceToPDF(typInvoice.ID, False, sFolder, "INV0001.pdf", typConnection), typConnection.chlHandler.GetMessageHistory() & Print_Preview.PrintPreview.ErrorException?.ToString)

        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The summary page and the invoice's page, each with the invoice number where the layout puts it.
        Dim lstPages As List(Of Drawing.Bitmap) = PrintedPage.PdfPages(sFolder & "INV0001.pdf")
        Assert.Equal(2, lstPages.Count)
        Assert.True(PrintedPage.HasInk(lstPages(0), 150, 10, 50, 5))
        Assert.True(PrintedPage.HasInk(lstPages(1), 150, 9, 50, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnInvoicesLabelsAreItsEnglishTextWhereNoTranslationIsHeld()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInvoice As cls_FMS_InvoiceHeader = SavedInvoice(typConnection)
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)

        Dim sPages() As String = New clsWMS_InvoicePrint(clsInvoice.GetInvoiceDetail(typInvoice.ID, typConnection), typConnection).PrintDocument(False, sFolder & "INV0001.pdf")

        Assert.Contains(">INV0001<", sPages(0))
        Assert.Matches(">TAX INVOICE +Invoice ", sPages(0))
        ' Every field of the shipped layout is filled in.
        Assert.All(sPages, Sub(sPage) Assert.DoesNotContain("%", sPage))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
