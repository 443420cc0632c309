''' <summary>The services' documents and mails: a master document kept on the server, customer orders queued together, a remittance advice's attachment, and a widget line's code checked.</summary>
Partial Public Class ServicesTemplatesAndMailRunsTests

    <Fact>
    Public Sub AMasterDocumentIsCopiedFromDiskToTheServerAndLoadedBack()
        ' Saves a DOCUMENT_MASTER folder of /srv/documents/document_master and sends the handler's
        ' file calls to an in-memory server interface.
        Dim typConnection As clsConnectionVars = ConnectWithFileServer("DOCUMENT_MASTER")
        ' A GUID in "N" form, 32 hex digits with no hyphens, gives each run its own temporary
        ' folder.
        Dim sLocal As String = Path.Combine(Path.GetTempPath(), "ServicesTemplatesAndMailRunsTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sLocal)
        File.WriteAllText(Path.Combine(sLocal, "letter.rtf"), "{\rtf1\ansi Dear customer,}")

        ' The local file is stored under its new name in the documents' folder.
        Assert.True(clsDocumentTemplate.SaveRtfToServer(eDirectoryType.DocumentMaster, "letter.rtf", sLocal, "ACME_letter.rtf", typConnection))

        ' The RTF text is pure ASCII, so decoding the loaded bytes as ASCII must give back exactly
        ' the text written to disk.
        Assert.Equal("{\rtf1\ansi Dear customer,}", System.Text.Encoding.ASCII.GetString(clsDocumentTemplate.LoadDocumentMasterRTF("ACME_letter.rtf", typConnection).ToArray))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sLocal, True)
    End Sub

    <Fact>
    Public Sub CustomerOrdersQueuedTogetherAreEachMailedToTheirCustomerByTheGenericBuilder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' PrepareQueue returns the folder that the template is stored in and that AssertQueued
        ' later looks in.
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.CustomerOrder, EnumEmailLogDetailRunType.CustomerOrder)
        Dim lDebtorTypeID As Long = EmailJobsTests.AddEnumParam(typConnection, "CRM_REFERENCE_TYPE", "DEBTOR", ReferenceType.DEBTOR)
        ' The receiver statement holds the %DocumentID% placeholder for the order's ID and names
        ' its result column ReceiverID.
        Dim lStatementID As Long = Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('CUSTOMER_ORDER_RECEIVER', 'SELECT [CustomerID] AS [ReceiverID] FROM [CustomerOrder] WHERE [ID] = %DocumentID%', 'Customer order receiver')")
        ' Points the customer-order mailing type at the debtor reference type (NumField3) and the
        ' receiver statement (NumField4), and sets FlagField1. The row is picked by its enum value
        ' in NumField1, and Add's returned Identity is ignored for this UPDATE.
        Add(typConnection, "UPDATE [Param] SET [NumField3] = @p1, [NumField4] = @p2, [FlagField1] = 1 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0",
            CInt(EnumEmailAndExportType.CustomerOrder), lDebtorTypeID, lStatementID)
        Dim lMailTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.CustomerOrder, ManageParameters.ReturnTypes.NumField1)
        ' Subject and file name both carry <<ORDERNO>>, and the queued mail below expects CO-8 in
        ' both, with .pdf added to the file name.
        EmailJobsTests.AddTemplate(typConnection, sFolder, lMailTypeID, "Order <<ORDERNO>> despatched", "Docket_<<ORDERNO>>")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "orders@acme.test")
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [CustomerID], [Reference]) VALUES ('CO-8', @p0, 'PO 56')", lDebtorID)

        Assert.True(New clsEmailLog.CustomerOrder(typConnection).EmailCustomerOrder(New List(Of Long) From {lOrderID}))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Order CO-8 despatched", "Docket_CO-8.pdf", "orders@acme.test")
    End Sub

    <Fact>
    Public Sub ARemittanceAdvicesMailIsSentWithTheAdvicePrintedToPdfFromItsLayout()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Remittance, EnumEmailLogDetailRunType.RemittanceAdvice)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Remittance, "MAILMERGE_REMITTANCE", "Remittance <<PAYMENTNO>>", "RA_<<PAYMENTNO>>")
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "accounts@supplies.test")
        Dim lPaymentID As Long = Add(typConnection, "INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [CreditorID], [BatchReferenceNo]) VALUES ('PAY-8', @p0, '')", lCreditorID)
        ' Queuing only writes the run. CreateOutstandingEmail then builds the log line that the
        ' attachment is made from.
        Assert.True(New clsEmailLog.Remittance(typConnection).EmailRemittance(New List(Of Long) From {lPaymentID}))
        Dim objLog As New clsEmailLog(typConnection)
        Assert.True(objLog.CreateOutstandingEmail())

        ' Only one payment was queued, so the first EmailLogLines row is its line.
        Dim typLine As cls_EmailLogLines = clsEmailLogLines.GetEmailLogLines(CLng(db.GetDataTable("SELECT [ID] FROM [EmailLogLines]").Rows(0)(0)), typConnection)
        ' Ends with a separator because the PDF's path is built below by plain concatenation.
        Dim sOutput As String = Path.Combine(sFolder, "out") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sOutput)
        Dim lstAttachments As List(Of System.Net.Mail.Attachment) = objLog.GetEmailAttachment(sOutput, typLine)
        Assert.Equal({"RA_PAY-8.pdf"}, lstAttachments.Select(Function(a) a.Name).ToArray)
        ' Disposing the attachments releases their files before the PDF is opened and the folder
        ' is deleted.
        lstAttachments.ForEach(Sub(a) a.Dispose())
        ' On the shipped layout, the payment's number alone at the top right.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sOutput & "RA_PAY-8.pdf")(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AWidgetLinesCodeIsTakenOnlyByAnotherLineOfAnyWidget()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSales As New cls_Widget With {.Code = "SALES", .Description = "Sales today"}
        typSales.Lines.Add(New cls_WidgetLine With {.ProductID = 11, .Textifled1 = "WIDGETS"})
        Dim typStock As New cls_Widget With {.Code = "STOCK", .Description = "Stock on hand"}
        typStock.Lines.Add(New cls_WidgetLine With {.ProductID = 12, .Textifled1 = "BOLTS"})
        ' Each widget is inserted with its one line, and that line's Textifled1 holds the code
        ' checked below.
        Assert.True(clsWidget.InsertWidget(typSales, typConnection))
        Assert.True(clsWidget.InsertWidget(typStock, typConnection))
        ' The line's ID is read back from the saved widget so it can be passed as the line to
        ' leave out.
        Dim lLineID As Long = clsWidget.GetWidget(typSales.ID, typConnection).Lines(0).ID

        ' Given a line ID, that line itself is left out, so its own code WIDGETS is free, while
        ' the other widget's BOLTS still counts. Without an ID, any line with the code counts, and
        ' NUTS, held by no line, is not found.
        Assert.False(clsWidgetLine.IsExist_WidgetLine("WIDGETS", typConnection, lLineID))
        Assert.True(clsWidgetLine.IsExist_WidgetLine("BOLTS", typConnection, lLineID))
        Assert.True(clsWidgetLine.IsExist_WidgetLine("WIDGETS", typConnection))
        Assert.False(clsWidgetLine.IsExist_WidgetLine("NUTS", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
