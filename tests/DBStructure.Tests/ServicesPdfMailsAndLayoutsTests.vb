''' <summary>
''' The services' jobs run from their public calls on the stand-in database: creditor invoice and sales order pro forma
''' mails printed to PDF, a user's printer for a report and a data map's design layout.
''' </summary>
Public Class ServicesPdfMailsAndLayoutsTests

    ''' <summary>Signs in under the company whose details head the printouts, then runs the queue and builds the attachments as ServicesMailAttachmentTests.SendAndAttach does.</summary>
    Private Shared Function SendAndAttach(typConnection As clsConnectionVars, sFolder As String) As String()
        ' The multilingual processor is attached to the handler before anything is printed.
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        ' The company name and postal address are saved for the printouts to show.
        Assert.True(clsCompanyInfo.SaveCompanyInfo(New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"}}, typConnection))
        ' Add returns the ID of the ANNA user row, and the security object is built for that user.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, TransportManifestJobsTests.Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        Return ServicesMailAttachmentTests.SendAndAttach(typConnection, sFolder)
    End Function

    ''' <summary>
    ''' A creditor invoice is queued by EmailCreditorInvoice and then sent. The expected "SUPP_CI-3"
    ''' is "&lt;&lt;CREDITORCODE&gt;&gt;_&lt;&lt;INVOICENO&gt;&gt;" filled with the creditor's code
    ''' and CI-3.
    ''' </summary>
    <Fact>
    Public Sub ACreditorInvoicesMailIsSentWithItsRecipientCreatedInvoicePrintedToPdf()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.CreditorInvoice, EnumEmailLogDetailRunType.CreditorInvoice)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.CreditorInvoice, "MAILMERGE_CREDITOR_INVOICE", "Invoice <<INVOICENO>>", "<<CREDITORCODE>>_<<INVOICENO>>")
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "accounts@supplies.test")
        ' Add binds lCreditorID to @p0 and returns the new invoice's ID. PurchaseOrderNo_FreeText
        ' is set to an empty string rather than left NULL.
        Dim lInvoiceID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_CreditorInvoice] ([InvoiceNo], [CreditorID], [PurchaseOrderNo_FreeText]) VALUES ('CI-3', @p0, '')", lCreditorID)
        Assert.True(New clsEmailLog.CreditorInvoices(typConnection).EmailCreditorInvoice(lInvoiceID, "CI-3"))

        ' Each entry is an attachment's file name followed by its opening bytes. "%PDF" shows the
        ' attachment was printed as a PDF.
        Assert.Equal({"SUPP_CI-3.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        ' The shipped layout puts the document's number alone at the top right of the page.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(Path.Combine(sFolder, "out", "SUPP_CI-3.pdf"))(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' A sales order's pro forma invoice is queued and sent. "PF_&lt;&lt;ORDERNO&gt;&gt;" with
    ''' order SO-5 and back order 1 gives "PF_SO-5-1".
    ''' </summary>
    <Fact>
    Public Sub ASalesOrdersProFormaInvoiceMailIsSentWithTheProFormaPrintedToPdf()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.ProFormaInvoice_SalesOrder, EnumEmailLogDetailRunType.ProFormaInvoice_SalesOrder)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.ProFormaInvoice_SalesOrder, "MAILMERGE_SALES_ORDER", "Pro forma invoice <<ORDERNO>>", "PF_<<ORDERNO>>")
        Dim lOrderID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo], [CustomerID]) VALUES ('SO-5', '1', @p0)", EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test"))
        Assert.True(New clsEmailLog.ProFormaInvoice_SalesOrder(typConnection).EmailProFormaInvoice_SalesOrder(lOrderID, "SO-5"))

        Assert.Equal({"PF_SO-5-1.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        ' The shipped layout puts the document's number alone at the top right of the page.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(Path.Combine(sFolder, "out", "PF_SO-5-1.pdf"))(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' A user's printer preference for a report is loaded by its user and report, changed, and
    ''' updated without adding a row.
    ''' </summary>
    <Fact>
    Public Sub AUsersPrinterForAReportIsChangedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The database's version, as the program reads it at start: preferences are kept from 1.65 on.
        sysInfo.SystemCurrentVersion = "1.65"
        ' The preferences are inserted together with one nested printer preference for report 12.
        Assert.True(clsUserPreferences.InsertUserPreferences(New cls_UserPreferences With {.UserID = 5, .ColourString = "255,0,0",
            .UserPrinterPreferences = New List(Of cls_UserPrinterPreferences) From {New cls_UserPrinterPreferences With {.UserID = 5, .ReportItemID = 12, .Destination = enumICSFormsOutputDestination.DirectToPrinter, .PrinterName = "Dock printer"}}}, typConnection))
        Dim typPrinter As cls_UserPrinterPreferences = clsUserPrinterPreferences.GetUserPrinterPreferences(" WHERE [ReportItemID] = 12 AND [UserID] = 5", typConnection)
        typPrinter.PrinterName = "Office printer"
        typPrinter.Destination = enumICSFormsOutputDestination.SaveToPDF

        ' The False flag is passed as the call takes it.
        Assert.True(clsUserPrinterPreferences.UpdateUserPrinterPreferences(typPrinter, False, typConnection))
        Dim typRead As cls_UserPrinterPreferences = clsUserPrinterPreferences.GetUserPrinterPreferences(typPrinter.ID, typConnection)
        Assert.Equal("Office printer", typRead.PrinterName)
        Assert.Equal(enumICSFormsOutputDestination.SaveToPDF, typRead.Destination)
        ' A count of 1 shows the update changed the existing row instead of adding another.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [UserPrinterPreferences]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A data map's design layout is saved, loaded, edited, and saved again through the same
    ''' list-based save.
    ''' </summary>
    <Fact>
    Public Sub ADataMapsSavedDesignLayoutIsEditedAndReadBackByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The save takes a list, and the same call is used again below for the edit.
        clsDataMapDesignLayout.SaveDataMapDesignLayout(New List(Of cls_DataMapDesignLayout) From {New cls_DataMapDesignLayout With {.DataMapSelectID = 9, .TableTypeEnum = 1, .TableName = "Debtor", .Attribute = "Left", .Value = "120"}}, typConnection)
        Dim typLayout As cls_DataMapDesignLayout = clsDataMapDesignLayout.GetDataMapDesignLayout(" WHERE [DataMapSelectID] = 9", typConnection)
        typLayout.Value = "240"

        ' The second save gets the loaded item, which carries its ID. The count of 1 below shows
        ' it updated that row rather than adding one.
        clsDataMapDesignLayout.SaveDataMapDesignLayout(New List(Of cls_DataMapDesignLayout) From {typLayout}, typConnection)
        Dim typRead As cls_DataMapDesignLayout = clsDataMapDesignLayout.GetDataMapDesignLayout(typLayout.ID, typConnection)
        Assert.Equal("Left=240", typRead.Attribute & "=" & typRead.Value)
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [DataMapDesignLayout]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
