''' <summary>The warehouse invoice print on the stand-in database: to PDF, and its labels in English where no translation is held.</summary>
Public Class WarehouseInvoiceTests

    ''' <summary>A saved warehouse invoice of one line, with its print layout's sections (TextField4 the section, NumField1 its height).</summary>
    Private Shared Function SavedInvoice(ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceHeader
        ' The printing reads dates through the handler's multilingual processor, which the suite's programs set.
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        Dim colSections As New Dictionary(Of String, String) From {
            {"SummaryHeader", "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""30""><LABEL X=""10"" Y=""5"" WIDTH=""150"" HEIGHT=""6"">%DocumentType% - %InvoiceLabel% %InvNo%</LABEL></HEADER>"},
            {"SummaryFooter", "<FOOTER HEIGHT=""10""/></REPORT>"},
            {"DocumentHeader", "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""30""><LABEL X=""10"" Y=""5"" WIDTH=""150"" HEIGHT=""6"">%DocumentType% %InvNo%</LABEL></HEADER>"},
            {"DocumentFooter", "<FOOTER HEIGHT=""10""/></REPORT>"}}
        For Each kvp In colSections
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [LastUpdated]) VALUES ('WMS_INVOICE_PRINT_FORMAT', @Code, @Code, @Section, 10, GETDATE())", New Hashtable From {{"@Code", kvp.Key}, {"@Section", kvp.Value}}))
        Next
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
        Assert.True(File.Exists(sFolder & "INV0001.pdf"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnInvoicesLabelsAreItsEnglishTextWhereNoTranslationIsHeld()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInvoice As cls_FMS_InvoiceHeader = SavedInvoice(typConnection)
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)

        Dim sPages() As String = New clsWMS_InvoicePrint(clsInvoice.GetInvoiceDetail(typInvoice.ID, typConnection), typConnection).PrintDocument(False, sFolder & "INV0001.pdf")

        Assert.Contains(">TAX INVOICE - Invoice INV0001<", sPages(0))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
